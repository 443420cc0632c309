' Reads and writes proof-of-delivery data for consignments: delivery date and time, physical
' status and an image or PDF filename held in TMS_Consignment, with the file itself stored through
' the handler's ServerInterface. SavePOD renames the file to a POD_<consignment no>_1<ext> form,
' builds the UPDATE with GetSQL_SavePOD, stores the file first (a PDF from a local path via
' SavePDFToServer and GetFileContent, other images as bytes), and only then runs the UPDATE.
' GetPODDetail goes the other way: LoadImagePath resolves the image folder, GetPODClass reads the
' row, and the image is fetched from the server or replaced by the PDF icon. The image folder and
' the PDF icon are shared fields that are filled on first use and reused by later calls. Failures
' go to the handler's Err_Handler, and the method returns its default value.
Option Explicit On

Imports System.IO
Imports CentralHandlerLibrary
Imports System.Xml.Serialization
Imports ICS_Enums
Imports SystemPublicInterface

Public Class clsPOD
    ''' <summary>
    ''' Image folder ending in a backslash, set by LoadImagePath only while it is still Nothing, so
    ''' the first caller's choice of web or default location holds for all later calls.
    ''' </summary>
    Private Shared _sImagePath As String
    ''' <summary>
    ''' Cached PDF icon, loaded on demand by GetPDFIcon from the image row named PDF_ICON.
    ''' </summary>
    Friend Shared _imgPDFIcon As Image

    ''' <summary>
    ''' Builds the UPDATE for the row whose ID is the POD's ConsignmentID; if building fails, it
    ''' returns an EXEC LogCriticalError call naming this method, so the caller still gets runnable
    ''' SQL.
    ''' </summary>
    Public Shared Function GetSQL_SavePOD(ByVal typPOD As cls_POD, ByVal bPodUpdateFlag As Boolean, ByVal typConnection As clsConnectionVars) As String
        GetSQL_SavePOD = ""

        Try
            Dim typThisPOD As cls_POD = typPOD
            GetSQL_SavePOD = "UPDATE [TMS_Consignment]"
            GetSQL_SavePOD &= " SET "
            GetSQL_SavePOD &= " [ActualDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(typThisPOD.ActualDeliveryDate)
            GetSQL_SavePOD &= " ,[ActualDeliveryTime] = " & typConnection.dbcConnector.Date2SQL(typThisPOD.ActualDeliveryTime)

            ' When the client preference is Yes, DeliveryDate is also overwritten, and it takes
            ' its value from ActualDeliveryTime rather than ActualDeliveryDate.
            If clsClientPreferences.GetClientPrefDefaultID("USE_ACTUAL_PICKUP_DELIVERY_DATES", typConnection) = clsYesNoVar.Yes(typConnection) Then
                GetSQL_SavePOD &= ", [DeliveryDate] = " & typConnection.dbcConnector.Date2SQL(typThisPOD.ActualDeliveryTime)
            End If

            GetSQL_SavePOD &= " ,[PhysicalStatusID] = " & typThisPOD.PhysicalStatusID

            ' A PDF filename is only written when bPodUpdateFlag is set, so an existing value is
            ' left unchanged otherwise; any other name is always written, and an empty name clears
            ' the column.
            If typThisPOD.PODImageFilename.ToLower.EndsWith(".pdf") Then
                If bPodUpdateFlag Then
                    GetSQL_SavePOD &= " ,[PODImageFilename] = " & typConnection.dbcConnector.Str2SQL(typThisPOD.PODImageFilename)
                End If

            Else
                GetSQL_SavePOD &= " ,[PODImageFilename] = " & typConnection.dbcConnector.Str2SQL(typThisPOD.PODImageFilename)
            End If


            GetSQL_SavePOD &= " WHERE [ID] = " & typThisPOD.ConsignmentID

            typThisPOD = Nothing
        Catch ex As Exception
            ' Replaces the partly built UPDATE, so a failure logs an error instead of changing the
            ' consignment.
            GetSQL_SavePOD = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Selects the five POD columns for one consignment; GetPODClass reads them back by these
    ''' column names.
    ''' </summary>
    Public Shared Function GetSQL_GetPOD(ByVal lConsignmentID As Long, typConnection As clsConnectionVars) As String
        GetSQL_GetPOD = ""

        Try
            GetSQL_GetPOD = "SELECT "
            GetSQL_GetPOD &= " [ActualDeliveryDate] "
            GetSQL_GetPOD &= " ,[ActualDeliveryTime]"
            GetSQL_GetPOD &= " ,[PhysicalStatusID] "
            GetSQL_GetPOD &= " ,[PODImageFilename] "
            GetSQL_GetPOD &= " ,[PODID] "
            GetSQL_GetPOD &= " FROM [TMS_Consignment] "
            GetSQL_GetPOD &= " WHERE [ID] = " & lConsignmentID
        Catch ex As Exception
            GetSQL_GetPOD = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a fresh cls_POD; an ID below 1 skips the query, and a missing row leaves
    ''' ConsignmentID unset, which GetPODDetail treats as "nothing found".
    ''' </summary>
    Private Shared Function GetPODClass(ByVal lConsignmentID As Long, typConnection As clsConnectionVars) As cls_POD
        GetPODClass = New cls_POD

        Try
            If lConsignmentID < 1 Then GoTo CleanUp

            Dim sSQL As String = ""
            Dim dsPODInfo As DataSet

            sSQL = GetSQL_GetPOD(lConsignmentID, typConnection)

            With typConnection.dbcConnector

                dsPODInfo = .GetDataSet(sSQL)

                ' False means at least one row came back, and only the first row is used; True (no
                ' row) falls through, leaving the empty object, and Error is reported through the
                ' handler.
                Select Case .DatasetIsEmpty(dsPODInfo)
                    Case DBConnector.TrueFalseErrorType.False
                        With dsPODInfo.Tables(0).Rows(0)
                            GetPODClass.ConsignmentID = lConsignmentID
                            ' Only the two date columns are checked for DBNull, and a null leaves
                            ' that property at its default.
                            If Not IsDBNull(.Item("ActualDeliveryDate")) Then
                                GetPODClass.ActualDeliveryDate = CType(.Item("ActualDeliveryDate"), Date)
                            End If
                            If Not IsDBNull(.Item("ActualDeliveryTime")) Then
                                GetPODClass.ActualDeliveryTime = CType(.Item("ActualDeliveryTime"), Date)
                            End If
                            GetPODClass.PhysicalStatusID = .Item("PhysicalStatusID")
                            GetPODClass.PODImageFilename = .Item("PODImageFilename")
                            GetPODClass.PODID = CLng(.Item("PODID"))
                        End With
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException(), MsgBoxStyle.Critical)
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

CleanUp:

    End Function

    ''' <summary>
    ''' Returns True only when the file step succeeded (or was not needed) and the UPDATE built from
    ''' the renamed POD completed.
    ''' </summary>
    Public Shared Function SavePOD(ByVal typPOD As cls_POD, ByVal sPDFFilePath As String, ByVal bPodUpdateFlag As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        SavePOD = False

        Try
            'Initialize a true value for bSuccess incase the POD is a pdf as the
            'successful completion of the transaction is the only thing dictating return value
            Dim bSuccess As Boolean = True
            Dim sSQL As String = ""
            Dim sExt As String = ""

            'Filename name wrtitten as "Consignment No" + "_1" + "." + "Extension"

            Dim iDotLocation = InStrRev(typPOD.PODImageFilename, ".")
            ' The extension keeps its dot and case, e.g. "scan.JPG" gives ".JPG"; a name without a
            ' dot gives "".
            If iDotLocation > 0 Then
                sExt = Mid(typPOD.PODImageFilename, iDotLocation)
            End If

            ' Renames the file, so ConsignmentNo "C100" with "scan.JPG" becomes "POD_C100_1.JPG";
            ' a blank name stays empty, and the caller's typPOD object is changed in place.
            If typPOD.PODImageFilename.Trim = "" Then
                typPOD.PODImageFilename = ""
            Else
                typPOD.PODImageFilename = "POD_" & typPOD.ConsignmentNo & "_1" & sExt
            End If
            ' The SQL is built after the rename so the stored filename matches the file written
            ' below, but it runs only after that file is saved.
            sSQL = GetSQL_SavePOD(typPOD, bPodUpdateFlag, typConnection)

            Dim typFile As New cls_FileStructure

            ' A PDF is only uploaded when bPodUpdateFlag is set; otherwise bSuccess stays True and
            ' the UPDATE omits the filename.
            If sExt.ToLower = ".pdf" Then
                If bPodUpdateFlag Then
                    bSuccess = SavePDFToServer(sPDFFilePath, typPOD, typConnection)
                End If
            Else
                'Not PDF so get the images location and Save on the server
                'using interface 
                LoadImagePath(typConnection)

                With typFile
                    .DirectoryFullPath = _sImagePath

                    ' With no image, a 1x1 32-bit ARGB bitmap is encoded as GIF and used as the
                    ' file content; it is also assigned back to typPOD.PODImage.
                    If IsNothing(typPOD.PODImage) Then
                        Dim arr_ms As MemoryStream = New MemoryStream()
                        typPOD.PODImage = New Bitmap(1, 1, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                        typPOD.PODImage.Save(arr_ms, System.Drawing.Imaging.ImageFormat.Gif)
                        ' The array's upper bound is Length - 1 because VB array bounds are
                        ' inclusive; the Seek is needed because Save leaves the stream position at
                        ' the end.
                        Dim imgDataTemp(arr_ms.Length - 1) As Byte
                        arr_ms.Seek(0, SeekOrigin.Begin)
                        arr_ms.Read(imgDataTemp, 0, CType(arr_ms.Length, Integer))
                        .FileContent = imgDataTemp
                    Else
                        .FileContent = clsImages.ImageToBytes(typPOD.PODImage, eImageDocType.POD, typConnection)
                    End If
                    .Filename = typPOD.PODImageFilename
                End With
                ' Nothing is uploaded when there is no extension, including a blank filename, and
                ' bSuccess stays True, so the UPDATE still runs.
                If sExt.Length > 0 Then
                    bSuccess = typConnection.chlHandler.ServerInterface.SaveFile(typFile)
                End If
            End If

            ' Running the UPDATE only after a successful file save keeps the row from naming a
            ' file that was never stored.
            If bSuccess Then
                If clsCommonFunctions.CompleteTransaction(typConnection, sSQL) Then
                    SavePOD = True
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads the icon once and returns the cached copy after that; if loading fails, the method
    ''' returns Nothing and the next call tries again.
    ''' </summary>
    Public Shared Function GetPDFIcon(typConnection As clsConnectionVars) As Image
        Try
            If IsNothing(_imgPDFIcon) Then
                _imgPDFIcon = clsImages.BytesToImage(clsImages.GetImages(" WHERE [Name] = " & typConnection.dbcConnector.Str2SQL("PDF_ICON"), typConnection).ImageContent, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        GetPDFIcon = _imgPDFIcon

    End Function

    ''' <summary>
    ''' Always returns an object; callers can tell whether a row was found by checking ConsignmentID
    ''' &gt; 0.
    ''' </summary>
    Public Shared Function GetPODDetail(ByVal lConsignmentID As Long, typConnection As clsConnectionVars, Optional ByVal bFromWeb As Boolean = False) As cls_POD
        GetPODDetail = New cls_POD

        Try

            Dim sFullImagePath As String = ""
            ' Must run before sFullImagePath is built from _sImagePath; bFromWeb only has an
            ' effect if no earlier call has already set the path.
            LoadImagePath(typConnection, bFromWeb)
            'Get the POD class information from the database
            GetPODDetail = GetPODClass(lConsignmentID, typConnection)

            'Now use the ConsignmentPODInfo to look for the image if there is an image lodged against the
            'consignment.
            With GetPODDetail
                If .ConsignmentID > 0 Then
                    'IF a consignment ID is set for the pod info then the instance that was returned from
                    'The database lookup contained information for the passed in ConsignmentID entry
                    'So we can check if there is an ImageFilename set.  If so we then go to the servers
                    'image folder (located in the FileSystem and get the image.
                    If .PODImageFilename.Trim <> "" Then
                        sFullImagePath = _sImagePath

                        ' This matches "PDF" anywhere in the upper-cased name, not only the
                        ' extension, so "POD_PDF7_1.JPG" would also show the icon.
                        If InStrRev(UCase(.PODImageFilename), "PDF") <> 0 Then
                            sFullImagePath = ""
                            .PODImage = GetPDFIcon(typConnection)
                        Else
                            'Set the path where the image should be retrieved from
                            sFullImagePath &= GetPODDetail.PODImageFilename

                            'Get the file from the server using the System Interface
                            Dim typFile As cls_FileStructure = typConnection.chlHandler.ServerInterface.GetFile(sFullImagePath)

                            ' A missing server file clears both the image and the filename;
                            ' otherwise the filename is replaced by the name the server returned.
                            If IsNothing(typFile.FileContent) Then
                                .PODImage = Nothing
                                .PODImageFilename = ""
                            Else
                                .PODImage = clsImages.BytesToImage(typFile.FileContent, typConnection)
                                .PODImageFilename = typFile.Filename
                            End If
                        End If

                    End If
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The target folder comes straight from the "Default" POD_IMAGE_LOCATION parameter, not from
    ''' _sImagePath, and the method returns False when the local file cannot be read.
    ''' </summary>
    Public Shared Function SavePDFToServer(ByVal sFilePathAndName As String, ByVal typPOD As cls_POD, typConnection As clsConnectionVars) As Boolean
        SavePDFToServer = False

        Try
            Dim typFileStruct As New cls_FileStructure

            typFileStruct.DirectoryFullPath = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION", SearchParam_SortByTypes.Code, "Default").TextField1

            typFileStruct.FileContent = GetFileContent(sFilePathAndName, typConnection)
            If IsNothing(typFileStruct.FileContent) Then Exit Function

            ' The stored name always ends in .pdf, whatever the local file's extension, and
            ' matches the name SavePOD wrote into the SQL for a PDF.
            typFileStruct.Filename = "POD_" & typPOD.ConsignmentNo & "_1.pdf"

            SavePDFToServer = typConnection.chlHandler.ServerInterface.SaveFile(typFileStruct)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' FileShare.ReadWrite allows the file to be opened even while another process has it open for
    ''' writing; the whole file is read in one call.
    ''' </summary>
    Public Shared Function GetFileContent(ByVal sFilePathAndName As String, typConnection As clsConnectionVars) As Byte()
        Try
            Dim fsPDFFile As New FileStream(sFilePathAndName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim brPDFFile As New BinaryReader(fsPDFFile)
            Dim bBytes As Byte() = brPDFFile.ReadBytes(fsPDFFile.Length)
            brPDFFile.Close()
            fsPDFFile.Close()

            GetFileContent = bBytes

        Catch ex As Exception
            ' Any read failure is reported and returns Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' When bFromWeb is False, _sImagePath is still Nothing, and in VB Nothing = "" is True, so the
    ''' DEFAULT lookup runs; that lookup also runs when the WEB parameter is empty.
    ''' </summary>
    Private Shared Sub LoadImagePath(typConnection As clsConnectionVars, Optional bFromWeb As Boolean = False)
        Try
            If IsNothing(_sImagePath) Then
                If bFromWeb = True Then
                    _sImagePath = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION", SearchParam_SortByTypes.Code, "WEB").TextField1
                End If

                If _sImagePath = "" Then
                    _sImagePath = typConnection.prmParameters.GetParamClass("POD_IMAGE_LOCATION", SearchParam_SortByTypes.Code, "DEFAULT").TextField1
                End If

                'Check if a path delimiter is required
                If Right(_sImagePath, 1) <> "\" Then _sImagePath = _sImagePath & "\"
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Sets only the physical status to the No-POD status and returns ExecSQL's result; dates and
    ''' filename are left unchanged.
    ''' </summary>
    Public Shared Function SetConsignmentToNoPOD(ByVal lConsignmentID As Long, typConnection As clsConnectionVars) As Boolean
        SetConsignmentToNoPOD = False

        Try
            Dim cspConsignments As New clsConsignmentStatusVar(typConnection)
            Dim sSQL As String = ""

            sSQL = " UPDATE [TMS_Consignment] SET "
            sSQL &= " [PhysicalStatusID] = " & clsConsignmentStatusVar.StatusID_NoPOD
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lConsignmentID

            SetConsignmentToNoPOD = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
