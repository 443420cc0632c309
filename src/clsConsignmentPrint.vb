Option Explicit On
Imports CentralHandlerLibrary.Handler
Imports DBConnector.clsExtendedSqlConnection
Imports CommonLibrary
Imports ICS_Security.ICS_Security
Imports DBStructure.clsParamVar


''' <summary>
''' Shared entry points that fill a stored print template for one consignment, then send it to
''' preview, a printer or a PDF file.
''' </summary>
Public Class clsConsignmentPrint
#Region "Properties to control printing behaviour"
#End Region

#Region "Private Properties"
#End Region
#Region "public methods"

    Private Shared Function GetPdfFilename(ByVal sDelimitedContent As String, ByVal chrDelimiter As Char, ByVal typConnection As clsConnectionVars) As String

        Dim sTrimmedFilename As String = ""

        Try
            Dim arrDelimitedContent() As String _
            = sDelimitedContent.Split(chrDelimiter)

            If Not IsArray(arrDelimitedContent) Then Exit Function

            If arrDelimitedContent.Length > 2 Then

                'Concatenate the first and third entries to create the filename.
                sTrimmedFilename = arrDelimitedContent(0) & " - " _
                                    & arrDelimitedContent(2).ToString

                sTrimmedFilename = sTrimmedFilename & ".PDF"

                sTrimmedFilename = clsCommonFunctions.GetValidFilename(sTrimmedFilename, typConnection)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
            (System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return sTrimmedFilename


    End Function


    ''' <summary>
    ''' Print a consignment
    ''' </summary>
    ''' <param name="lConsignmentID">Id of the consignment to print</param>
    ''' <param name="typConnection">The connection information to use</param>
    ''' <returns>True if the report was printed successfully, false otherwise</returns>
    ''' <remarks>Doesn't print documents or labels, just the consignment.</remarks>
    Public Shared Function PrintConsignment(ByVal lConsignmentID As Long, _
                                   ByVal typConnection As clsConnectionVars _
                                   ) As Boolean
        Try

            ' With no printer settings and no file name, PrintConsign opens a preview.
            Return PrintConsign(lConsignmentID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
            (System.Reflection.MethodBase.GetCurrentMethod.Name, ex _
            )
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Print a consignment to the supplied printer
    ''' </summary>
    ''' <param name="lConsignmentID">Id of the consignment to print</param>
    ''' <param name="pstSettings">The printer and print settings to print to</param>
    ''' <param name="typConnection">The connection information to use</param>
    ''' <returns>True if the report was printed successfully, false otherwise</returns>
    ''' <remarks>Doesn't print documents or labels, just the consignment.</remarks>
    Public Shared Function PrintConsignmentToPrinter(ByVal lConsignmentID As Long, _
                                   ByVal pstSettings As System.Drawing.Printing.PrinterSettings, _
                                   ByVal typConnection As clsConnectionVars) As Boolean
        Try

            ' No file name is passed, so PrintConsign takes the printer branch. If pstSettings is
            ' Nothing it falls back to preview.
            Return PrintConsign(lConsignmentID, typConnection, pstSettings)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
            (System.Reflection.MethodBase.GetCurrentMethod.Name, ex _
            )
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Print a consignment to a pdf file
    ''' </summary>
    ''' <param name="lConsignmentID">Id of the consignment to print</param>
    ''' <param name="typConnection">The connection information to use</param>
    ''' <returns>True if the report was printed successfully, false otherwise</returns>
    ''' <remarks>Doesn't print documents or labels, just the consignment.</remarks>
    Public Shared Function PrintConsignmentToPdf(ByVal lConsignmentID As Long, _
                                   ByVal sFileName As String, _
                                   ByVal typConnection As clsConnectionVars, _
                                   Optional ByVal stmOutput As System.IO.Stream = Nothing _
                                   ) As Boolean
        Try

            ' A non-empty sFileName, or else stmOutput, makes PrintConsign write a PDF. Neither gives
            ' a preview instead.
            Return PrintConsign(lConsignmentID, typConnection, , sFileName, stmOutput)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
            (System.Reflection.MethodBase.GetCurrentMethod.Name, ex _
            )
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Print a consignment
    ''' </summary>
    ''' <param name="lConsignmentID">Id of the consignment to print</param>
    ''' <param name="typConnection">The connection information to use</param>
    ''' <returns>True if the report was printed successfully, false otherwise</returns>
    ''' <remarks>Doesn't print documents or labels, just the consignment.</remarks>
    Private Shared Function PrintConsign(ByVal lConsignmentID As Long, _
                                   ByVal typConnection As clsConnectionVars, _
                                   Optional ByVal pstSettings As System.Drawing.Printing.PrinterSettings = Nothing, _
                                   Optional ByVal sFileName As String = "", _
                                   Optional ByVal stmOutput As System.IO.Stream = Nothing _
                                   ) As Boolean
        ' Shared body of the three public consignment print methods. Output choice: a file name
        ' wins over printer settings, and preview is the fallback. Errors are logged through
        ' Err_Handler and give False.
        Try
            Dim dtsPrintData As New DataSet
            Dim sPrintingFormat As String = ""
            '========================================
            Dim hshAssocArrayList As New Hashtable
            '========================================
            Dim sToday As String = ""
            '========================================
            Dim prtDoc As New Print_Preview.PrintPreview(False)
            Dim hshParams As New Hashtable
            Dim sFreightType As String = " "
            Dim lFreightTypeID As Long = 0
            Dim objConsignment As New cls_TMS_Consignment
            ' Do they want to add an image pic to the 
            ' print output (for eg. barcode)?
            hshParams("%consignmentid%") = lConsignmentID
            ' Fills the data set, the template text and the image list for the "tms_consignment"
            ' format. The return value is ignored here, so an empty template is the only failure
            ' signal checked.
            Call clsPrinting.GetPrintingData("tms_consignment", _
                                               dtsPrintData, _
                                               sPrintingFormat, _
                                               hshAssocArrayList, typConnection, _
                                               hshParams)


            ' Leaves with False and nothing logged. The printed flag is not set.
            If sPrintingFormat = "" Then
                Exit Function
            End If

            ' Reads row 0 of the first table. An empty result throws, and the outer Catch logs it
            ' and returns False.
            hshAssocArrayList("BARCODE_NUMBER") = clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT", _
                                                                             dtsPrintData.Tables(0).Rows(0).Item("Consignment_Number"), _
                                                                             typConnection)

            hshAssocArrayList("BARCODE_REFERENCE") = clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT", _
                                                                             dtsPrintData.Tables(0).Rows(0).Item("Consignment_Reference"), _
                                                                             typConnection)

            ' The date is formatted once and reused. The Replace calls below use
            ' CompareMethod.Text, so placeholders match in any letter case.
            sToday = typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")

            ' Replace any references to current user 
            ' with the current user's name.
            sPrintingFormat = Replace(sPrintingFormat, "%UserName%", _
                        typConnection.chlHandler.UserName, , , CompareMethod.Text)

            ' Replace any references to current date
            ' with the current date and time 
            ' This should be in a consistent format
            ' as defined in the national format stuff.
            sPrintingFormat = Replace(sPrintingFormat, "%PrintedOn%", _
                        sToday, , , CompareMethod.Text)

            ' Loads the consignment a second time, only for its FreightTypeID.
            lFreightTypeID = clsConsignment.GetConsignment(lConsignmentID, typConnection).FreightTypeID
            ' Turns the freight type ID into its description, looked up by primary key.
            sFreightType = clsParamVar.GetValue(typConnection, "FREIGHT_TYPE", ManageParameters.ReturnTypes.ID, lFreightTypeID, ManageParameters.ReturnTypes.ID)

            sPrintingFormat = Replace(sPrintingFormat, "%FreightType%", _
                        sFreightType, , , CompareMethod.Text)

            ' Put the report into print preview.
            clsConsignment.UpdatePrintedFlag(lConsignmentID, DBConnector.YesNoType.Yes, typConnection)

            ' The printed flag above is already set. It stays Yes even if the output call below
            ' throws. Super users can edit in the preview.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                prtDoc.EditingMode = True
            End If

            ' SuppressErrors and ErrorException are Shared on PrintPreview. With suppression on,
            ' the check below reports any error left in ErrorException.
            If typConnection.chlHandler.SuppressMessages Then
                Print_Preview.PrintPreview.SuppressErrors = True
            End If

            If sFileName <> "" OrElse stmOutput IsNot Nothing Then
                prtDoc.PrintToPDF(sPrintingFormat, dtsPrintData, Nothing, hshAssocArrayList, sFileName, , stmOutput)
            ElseIf Not (pstSettings Is Nothing) Then
                prtDoc.PrintToPrinter(sPrintingFormat, dtsPrintData, _
                                               hshAssocArrayList, pstSettings)
            Else
                prtDoc.PrintPreview(sPrintingFormat, dtsPrintData, typConnection.chlHandler.ApplicationObject, _
                                                hshAssocArrayList)
            End If
            ' The stored exception is logged, then cleared, so a later print does not report it
            ' again. True is still returned.
            If Print_Preview.PrintPreview.SuppressErrors AndAlso Not (Print_Preview.PrintPreview.ErrorException Is Nothing) Then
                typConnection.chlHandler.Err_Handler _
                    (System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    Print_Preview.PrintPreview.ErrorException)
                Print_Preview.PrintPreview.ErrorException = Nothing
            End If
            Return True


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
            (System.Reflection.MethodBase.GetCurrentMethod.Name, ex _
            )
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same flow as PrintConsign, using the "TMS_Consignment_ReturnRequest" format. Only the
    ''' reference barcode is added, there is no freight type and no PDF option. The printed flag is
    ''' set through clsCNPickupRequest.
    ''' </summary>
    Public Shared Function PrintConsignReturnRequest( _
                                    ByVal lConsignmentID As Long, _
                                   ByVal typConnection As clsConnectionVars, _
                                   Optional ByVal pstSettings As System.Drawing.Printing.PrinterSettings = Nothing _
                                   ) As Boolean
        Try
            Dim dtsPrintData As New DataSet
            Dim sPrintingFormat As String = ""
            '========================================
            Dim hshAssocArrayList As New Hashtable
            '========================================
            Dim sToday As String = ""
            '========================================
            Dim prtDoc As New Print_Preview.PrintPreview(False)
            Dim hshParams As New Hashtable
            Dim objReturnRequest As New clsCNPickupRequest(typConnection)
            ' Do they want to add an image pic to the 
            ' print output (for eg. barcode)?
            hshParams("%consignmentid%") = lConsignmentID
            Call clsPrinting.GetPrintingData("TMS_Consignment_ReturnRequest", _
                                               dtsPrintData, _
                                               sPrintingFormat, _
                                               hshAssocArrayList, typConnection, _
                                               hshParams)


            ' Empty template: leaves with False without logging or setting the printed flag.
            If sPrintingFormat = "" Then
                Exit Function
            End If

            ' Row 0 of the first table must exist. Otherwise the outer Catch logs the error and
            ' returns False.
            hshAssocArrayList("BARCODE_REFERENCE") = clsBarCodeInfo.GetBarCodeImage("CONSIGNMENT", _
                                                                             dtsPrintData.Tables(0).Rows(0).Item("Consignment_Reference"), _
                                                                             typConnection)

            sToday = typConnection.mlpProcessor.FormatDate(Now, "DATE_AndTime")

            ' Replace any references to current user 
            ' with the current user's name.
            sPrintingFormat = Replace(sPrintingFormat, "%UserName%", _
                        typConnection.chlHandler.UserName, , , CompareMethod.Text)

            ' Replace any references to current date
            ' with the current date and time 
            ' This should be in a consistent format
            ' as defined in the national format stuff.
            sPrintingFormat = Replace(sPrintingFormat, "%PrintedOn%", _
                        sToday, , , CompareMethod.Text)
            ' Put the report into print preview.
            objReturnRequest.UpdatePrintedFlag(lConsignmentID, DBConnector.YesNoType.Yes)

            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                prtDoc.EditingMode = True
            End If

            If typConnection.chlHandler.SuppressMessages Then
                Print_Preview.PrintPreview.SuppressErrors = True
            End If

            ' A printer is used only when settings are given; otherwise the request opens in
            ' preview.
            If Not (pstSettings Is Nothing) Then
                prtDoc.PrintToPrinter(sPrintingFormat, dtsPrintData, _
                                               hshAssocArrayList, pstSettings)
            Else
                prtDoc.PrintPreview(sPrintingFormat, dtsPrintData, typConnection.chlHandler.ApplicationObject, _
                                                hshAssocArrayList)
            End If

            ' Clears the Shared ErrorException after logging so the next print starts clean.
            If Print_Preview.PrintPreview.SuppressErrors AndAlso Not (Print_Preview.PrintPreview.ErrorException Is Nothing) Then
                typConnection.chlHandler.Err_Handler _
                    (System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    Print_Preview.PrintPreview.ErrorException)
                Print_Preview.PrintPreview.ErrorException = Nothing
            End If
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
            (System.Reflection.MethodBase.GetCurrentMethod.Name, ex _
            )
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Direct PDF export for the "TMS_Consignment" format through clsPrinting.PrintToPDF. The
    ''' barcodes, placeholder replacement and printed flag of PrintConsign are not applied here.
    ''' </summary>
    Public Shared Function PrintConsignmentToPdf(ByVal lConsignmentID As Long, _
                                   ByVal sPdfOutputFolder As String, _
                                   ByVal sFilename As String, _
                                   ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' An empty file name gives False and nothing is logged.
            If sFilename = "" Then Exit Function
            Dim sFormatKey As String = ""
            Dim hshCriteria As New Hashtable
            sFormatKey = "TMS_Consignment"
            hshCriteria("%consignmentid%") = lConsignmentID

            ' Folder and name are joined as plain text, so the folder must end with a separator.
            ' For example "Out\" & "CN1.PDF" gives "Out\CN1.PDF", but "Out" & "CN1.PDF" gives
            ' "OutCN1.PDF".
            If clsPrinting.PrintToPDF(sPdfOutputFolder & sFilename, sFormatKey, typConnection, hshCriteria) Then
                bReturn = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
            (System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bReturn
    End Function
    ''' <summary>
    ''' Same as the direct PDF export, but the format comes from the WEB default
    ''' PRINT_ONLINE_PICKUP_REQUEST.
    ''' </summary>
    Public Shared Function PrintOnline_Pickup_RequestToPDF(ByVal lConsignmentID As Long, _
                                   ByVal sPdfOutputFolder As String, _
                                   ByVal sFilename As String, _
                                   ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            ' An empty file name gives False and nothing is logged.
            If sFilename = "" Then Exit Function
            Dim sFormatKey As String = ""
            Dim hshCriteria As New Hashtable
            Dim defaultValue = New clsDefaultValueVar(typConnection, "WEB")
            Dim sPrintBooking As String = defaultValue.GetValue("PRINT_ONLINE_PICKUP_REQUEST", clsDefaultValueVar.EnumReturnValue.DefaultValue)
            ' Both sides go through Val, so this is a numeric comparison. Text that does not start
            ' with a number counts as 0.
            If Val(sPrintBooking) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then
                sFormatKey = "Online_Pickup_Request"
            Else
                sFormatKey = "TMS_Consignment"
            End If
            hshCriteria("%consignmentid%") = lConsignmentID

            ' The folder must end with a path separator, because it is joined to the file name as
            ' plain text.
            If clsPrinting.PrintToPDF(sPdfOutputFolder & sFilename, sFormatKey, typConnection, hshCriteria) Then
                bReturn = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
            (System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bReturn
    End Function
#End Region
End Class
