' Builds the SQL text for inserting, updating, deleting and selecting rows of the Images table,
' and runs it through the connection's database connector. It maps a result row back onto a
' cls_Images object, and it converts, scales, fits and merges System.Drawing images. The insert
' and update statements never contain the image bytes: they hold the object's
' _ImageContent_VarName token, and the save methods pass the bytes in a Hashtable keyed by that
' same token, so the SQL text and the key must stay in step. Reads run GetImages(ID) →
' GetImages(clause) → GetSQL_Images → GetDataSet → Populate_Images, and callers treat ID > 0 on
' the returned object as "row found". Failures are reported through typConnection.chlHandler
' instead of being rethrown.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
#Region "Images"
''' <summary>
''' Keeps no state of its own: every member except SaveImages is Shared and gets its database
''' connector and error handler through the typConnection argument.
''' </summary>
Public Class clsImages

#Region "Form Variables"


#End Region

#Region "SQL Functions"


#Region "GetSQL_Insert_Images : String(typImages:cls_Images,typConnection:clsConnectionVars)"
    '''<summary>Creates an SQL statement to insert the given cls_Images object</summary>
    Friend Shared Function GetSQL_Insert_Images(ByVal typImages As cls_Images _
        , ByVal typConnection As clsConnectionVars) As String
        'initialize
        GetSQL_Insert_Images = ""
        ' Name, image variable name and filename are required; if any is empty the error is
        ' reported and the function returns "", which InsertImages takes as a signal to stop.
        Try
            With typImages
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                ' The token is written straight into the VALUES list, so it must be a parameter
                ' name that ExecSQL can bind from the colParam Hashtable built by the caller.
                If ._ImageContent_VarName = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Image Variable Name] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                If .Filename = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Filename] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If


                ' Appends to the "" set above; the twelve columns listed here must stay in the
                ' same order as the twelve values appended further down.
                GetSQL_Insert_Images = GetSQL_Insert_Images & " INSERT INTO [Images] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & " ( "
                GetSQL_Insert_Images = GetSQL_Insert_Images & "  [Name] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", [ImageContent] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", [Width] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", [Height] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", [Size] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", [Filename] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", [Active] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", [ReleaseTypeID] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", [LastUpdated] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", [LastUserID] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", [EnteredByID] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", [DateEntered] "
                GetSQL_Insert_Images = GetSQL_Insert_Images & " ) "
                GetSQL_Insert_Images = GetSQL_Insert_Images & " VALUES "
                GetSQL_Insert_Images = GetSQL_Insert_Images & " ( "
                ' Text values go through Str2SQL, while numeric values and the token are appended
                ' as they stand.
                GetSQL_Insert_Images = GetSQL_Insert_Images & "  " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", " & ._ImageContent_VarName
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", " & .Width
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", " & .Height
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", " & .Size
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", " & typConnection.dbcConnector.Str2SQL(.Filename)
                ' Writes the numeric value of Active (read back as DBConnector.YesNoType in
                ' Populate_Images).
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", " & CInt(.Active)
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", " & .ReleaseTypeID
                ' Both LastUpdated and DateEntered take the server's GetDate(), so any dates
                ' already set on the object are ignored on insert.
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", GetDate() "
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", " & CStr(.LastUserID)
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", " & CStr(.EnteredByID)
                GetSQL_Insert_Images = GetSQL_Insert_Images & ", GetDate() "
                GetSQL_Insert_Images = GetSQL_Insert_Images & " ) "
            End With
        Catch Excep As Exception
            ' On an exception the result is a LogCriticalError call with the method name, not "",
            ' so callers that only test for "" will still execute it.
            GetSQL_Insert_Images = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "GetSQL_Update_Images : String(typImages:cls_Images,typConnection:clsConnectionVars)"
    '''<summary>Creates an SQL statement to update the given cls_Images object</summary>
    Friend Shared Function GetSQL_Update_Images(ByVal typImages As cls_Images _
        , ByVal typConnection As clsConnectionVars) As String
        'initialize
        GetSQL_Update_Images = ""
        ' Only Name and Filename are validated here; an empty image token is not checked before it
        ' is placed in the SET list.
        Try
            With typImages
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                If .Filename = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[Filename] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If


                ' Assigns rather than appends, replacing the "" initial value.
                GetSQL_Update_Images = " UPDATE [Images] "
                GetSQL_Update_Images = GetSQL_Update_Images & " SET "
                GetSQL_Update_Images = GetSQL_Update_Images & "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Update_Images = GetSQL_Update_Images & ", [ImageContent] = " & ._ImageContent_VarName
                GetSQL_Update_Images = GetSQL_Update_Images & ", [Width] = " & .Width
                GetSQL_Update_Images = GetSQL_Update_Images & ", [Height] = " & .Height
                GetSQL_Update_Images = GetSQL_Update_Images & ", [Size] = " & .Size
                GetSQL_Update_Images = GetSQL_Update_Images & ", [Filename] = " & typConnection.dbcConnector.Str2SQL(.Filename)
                GetSQL_Update_Images = GetSQL_Update_Images & ", [Active] = " & CInt(.Active)
                GetSQL_Update_Images = GetSQL_Update_Images & ", [ReleaseTypeID] = " & .ReleaseTypeID
                ' EnteredByID and DateEntered are not in the SET list, so an update keeps the
                ' original creator and entry date and refreshes only LastUpdated and LastUserID.
                GetSQL_Update_Images = GetSQL_Update_Images & ", [LastUpdated] = GetDate() "
                GetSQL_Update_Images = GetSQL_Update_Images & ", [LastUserID] = " & CStr(.LastUserID)
                GetSQL_Update_Images = GetSQL_Update_Images & " WHERE "
                GetSQL_Update_Images = GetSQL_Update_Images & " [ID] "
                GetSQL_Update_Images = GetSQL_Update_Images & " = "
                ' Targets the single row whose ID equals the object's ID.
                GetSQL_Update_Images = GetSQL_Update_Images & .ID
            End With
        Catch Excep As Exception
            GetSQL_Update_Images = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "GetSQL_Delete_Images : string(lImageID:Long,typConnection:clsConnectionVars)"
    ''' <summary>
    ''' Creates the Sql statement that deletes the selected image.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_Images(ByVal lImageID As Long _
                                                , ByVal typConnection As clsConnectionVars) As String

        'initialize
        GetSQL_Delete_Images = ""
        Try
            ' No validation is done; for example lImageID 5 gives " DELETE [Images]  WHERE  [ID] =
            ' 5".
            GetSQL_Delete_Images = " DELETE [Images] "
            GetSQL_Delete_Images = GetSQL_Delete_Images & " WHERE "
            GetSQL_Delete_Images = GetSQL_Delete_Images & " [ID] = " & lImageID
        Catch Excep As Exception
            GetSQL_Delete_Images = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "GetSQL_Images : String(typConnection:clsConnectionVars,Optional sCondition:String)"
    ''' <summary>
    ''' Gets the sql used to load Images objects
    ''' </summary>
    Friend Shared Function GetSQL_Images(ByVal typConnection As clsConnectionVars _
        , Optional ByVal sCondition As String = "") As String
        'initialize
        GetSQL_Images = ""
        Try
            ' The column names here are the names Populate_Images reads from the row by name.
            GetSQL_Images = " SELECT "
            GetSQL_Images = GetSQL_Images & "  [ID] "
            GetSQL_Images = GetSQL_Images & ", [Name] "
            GetSQL_Images = GetSQL_Images & ", [ImageContent] "
            GetSQL_Images = GetSQL_Images & ", [Width] "
            GetSQL_Images = GetSQL_Images & ", [Height] "
            GetSQL_Images = GetSQL_Images & ", [Size] "
            GetSQL_Images = GetSQL_Images & ", [Filename] "
            GetSQL_Images = GetSQL_Images & ", [Active] "
            GetSQL_Images = GetSQL_Images & ", [ReleaseTypeID] "
            GetSQL_Images = GetSQL_Images & ", [LastUpdated] "
            GetSQL_Images = GetSQL_Images & ", [LastUserID] "
            GetSQL_Images = GetSQL_Images & ", [EnteredByID] "
            GetSQL_Images = GetSQL_Images & ", [DateEntered] "
            GetSQL_Images = GetSQL_Images & " FROM [Images] "
            ' The condition is appended verbatim, so it must carry its own keyword and leading
            ' space, for example " WHERE [ID] = 7"; an empty condition selects every row.
            GetSQL_Images = GetSQL_Images & sCondition

        Catch Excep As Exception
            GetSQL_Images = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Populate_Images : cls_Images(dtsDataset:DataSet,typConnection:clsConnectionVars,Optional lRow:long)"
    ''' <summary>
    ''' Populates the Images object from the given dataset.
    ''' </summary>
    ''' <returns>Returns a Images object.</returns>
    Friend Shared Function Populate_Images(ByVal dtsDataset As DataSet _
        , ByVal typConnection As clsConnectionVars _
        , Optional ByVal lRow As Long = 0) As cls_Images
        'Initialize
        Dim typImages As New cls_Images
        ' DatasetIsEmpty returns one of three states, and each state is handled separately below.
        Try
            'value found
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' No rows: nothing is assigned, so a new, unfilled cls_Images is returned and
                ' callers see it as not found through its ID.
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the row at lRow is mapped (the first by default); an index past the
                    ' last row throws and is reported by the Catch below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typImages.ID = CLng(.Item("ID"))
                        typImages.Name = .Item("Name").ToString
                        typImages.ImageContent = CType(.Item("ImageContent"), Byte())
                        typImages.Width = CDbl(.Item("Width"))
                        typImages.Height = CDbl(.Item("Height"))
                        typImages.Size = CDbl(.Item("Size"))
                        typImages.Filename = .Item("Filename").ToString
                        typImages.Active = CType(.Item("Active"), DBConnector.YesNoType)
                        typImages.ReleaseTypeID = CLng(.Item("ReleaseTypeID"))
                        ' LastUpdated and DateEntered are the only columns checked for DBNull; the
                        ' other columns are converted directly, and a failed conversion lands in
                        ' the Catch with the object only partly filled.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typImages.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typImages.LastUserID = CLng(.Item("LastUserID"))
                        typImages.EnteredByID = CLng(.Item("EnteredByID"))
                        If Not IsDBNull(.Item("DateEntered")) Then
                            typImages.DateEntered = CDate(.Item("DateEntered"))
                        End If

                    End With
                ' Connector failure: reports the exception stored by the connector and returns the
                ' unfilled object.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        'return results
        Return typImages

    End Function
#End Region
#End Region

#Region "Update/Save Functions"

    ''' <summary>
    ''' Builds the update statement, binds the image bytes under the token that statement uses, and
    ''' executes it; returns True only when ExecSQL succeeds.
    ''' </summary>
    Public Shared Function UpdateImages(ByVal typImages As cls_Images _
        , ByVal typConnection As clsConnectionVars) As Boolean
        'initialize
        UpdateImages = False
        Try
            Dim sSql As String = ""
            sSql = clsImages.GetSQL_Update_Images(typImages, typConnection)
            ' "" means validation failed and was already reported, so nothing is executed.
            If sSql = "" Then Exit Function

            'PICTURE
            Dim colParam As New Hashtable()
            ' The key must equal the token GetSQL_Update_Images wrote into the SET list, or the
            ' image parameter cannot be matched.
            colParam.Item(typImages._ImageContent_VarName) = typImages.ImageContent

            If typConnection.dbcConnector.ExecSQL(sSql, colParam) Then
                Return True
            Else
                ' ExecSQL reported failure: the connector's stored exception is passed to the
                ' handler and the result stays False.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same steps as UpdateImages but uses the insert statement.
    ''' </summary>
    Public Shared Function InsertImages(ByVal typImages As cls_Images _
        , ByVal typConnection As clsConnectionVars) As Boolean
        'initialize
        InsertImages = False
        Try
            Dim sSql As String = ""
            Dim colParam As New Hashtable()

            sSql = clsImages.GetSQL_Insert_Images(typImages, typConnection)
            ' Stops without executing when the insert builder rejected the object.
            If sSql = "" Then Exit Function
            'PICTURE

            colParam.Item(typImages._ImageContent_VarName) = typImages.ImageContent

            If typConnection.dbcConnector.ExecSQL(sSql, colParam) Then
                Return True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get Functions"

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload, for example 12 becomes
    ''' " WHERE [ID] = 12".
    ''' </summary>
    Public Shared Function GetImages(ByVal lImagesID As Long _
        , ByVal typConnection As clsConnectionVars) As cls_Images
        ' Preset to a blank object so a caught exception still returns an object instead of
        ' Nothing.
        GetImages = New cls_Images
        Try
            GetImages = clsImages.GetImages(" WHERE [ID] = " & lImagesID, typConnection)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetImages(ByVal sSearchClause As String _
        , ByVal typConnection As clsConnectionVars) As cls_Images
        GetImages = New cls_Images
        Try
            'initialize
            Dim sSql As String = ""
            sSql = clsImages.GetSQL_Images(typConnection, sSearchClause)
            ' Populate_Images is called without lRow, so only the first matching row is returned
            ' even when the clause matches several.
            GetImages = clsImages.Populate_Images(typConnection.dbcConnector.GetDataSet(sSql), typConnection)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "SaveImages : Boolean (typImages:cls_Images, typConnection:clsConnectionVars)"
    Private Function SaveImages(ByVal typImg As cls_Images, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnRetVal As Boolean = False

        Try
            clsImages.GetSQL_Insert_Images(typImg, typConnection)

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return blnRetVal
    End Function
#End Region

#Region "Update_Images : Boolean (typImages: cls_Images, typConnection:clsConnectionVars)"

    ''' <summary>
    ''' Updates Images object given.
    ''' </summary>
    Friend Shared Function Update_Images(ByVal typImages As cls_Images, ByVal typConnection As clsConnectionVars) As Boolean

        ' clear Function
        Update_Images = False

        Try
            ' Create SQL string
            Dim sSql As String = ""

            ' Chooses the statement by looking the ID up first: if a stored row comes back (ID >
            ' 0) it updates, otherwise it inserts; for example, a new object with ID 0 finds no
            ' row and is inserted.
            If clsImages.GetImages(typImages.ID, typConnection).ID > 0 Then
                sSql = clsImages.GetSQL_Update_Images(typImages, typConnection)
            Else
                sSql = clsImages.GetSQL_Insert_Images(typImages, typConnection)
            End If

            'PICTURE
            Dim colParam As New Hashtable()
            ' The same token is used by both builders, so one parameter binding serves either
            ' branch.
            colParam.Item(typImages._ImageContent_VarName) = typImages.ImageContent

            ' test sSql
            If typConnection.dbcConnector.ExecSQL(sSql, colParam) Then
                Return True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "IsExist_Images : Boolean(sName:String, lExceptID:Long, typConnection:clsConnectionVars)"
    ''' <summary>
    ''' Reports whether a row other than lExceptID already uses sName; pass the record's own ID when
    ''' editing so it is not counted, for example renaming ID 4 to a name held only by ID 4 returns
    ''' False.
    ''' </summary>
    Public Shared Function IsExist_Images(ByVal sName As String _
                                 , ByVal lExceptID As Long _
                                 , ByVal typConnection As clsConnectionVars) As Boolean
        'initialize
        IsExist_Images = False
        Try
            ' Relies on GetImages returning an object with ID > 0 only when a matching row was
            ' read.
            If GetImages(" WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sName) & " AND [ID] <> " & lExceptID, typConnection).ID > 0 Then Return True
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the selected images.
    ''' </summary>
    Public Shared Function DeleteImage(ByVal lImageID As Long _
                                , ByVal typConnection As clsConnectionVars) As Boolean

        'initialize
        DeleteImage = False
        ' Delete needs no binary parameter, so ExecSQL is called without a Hashtable and its
        ' result is returned directly.
        Try
            Dim sSQL As String = ""
            sSQL = clsImages.GetSQL_Delete_Images(lImageID, typConnection)

            'execute
            Return typConnection.dbcConnector.ExecSQL(sSQL)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Image functions"

    ''' <summary>
    ''' Converts an image object (System.Drawing.Image) to an array of bytes
    ''' </summary>
    Public Shared Function ImageToBytes(ByVal img As Image _
                                        , ByVal eDocumentType As eImageDocType _
                                        , ByVal typConnection As clsConnectionVars) As Byte()
        'initialize
        ImageToBytes = Nothing
        ' Returns Nothing for a null image and after any reported error.
        Try
            If img Is Nothing Then Exit Function

            Dim stm As New IO.MemoryStream
            Dim bytImages() As Byte

            ' Other keeps the image's own format and size; every other document type is scaled to
            ' that type's configured size and saved in its configured format.
            If eDocumentType = eImageDocType.Other Then
                img.Save(stm, img.RawFormat)
            Else
                Dim typImgSize As cls_ImageSize = clsImageSize.GetDocumentImageSize(eDocumentType, typConnection)

                ' GetScaledImage takes height before width; Using disposes the scaled copy once it
                ' is written to the stream, while the caller's img is left as it is.
                Using imgScaled As Image = clsImages.GetScaledImage(img, typImgSize.ImageHeight, typImgSize.ImageWidth, typConnection)
                    imgScaled.Save(stm, typImgSize.Format)
                End Using
            End If


            ' Copies the stream into an array of exactly its length, for example 2048 bytes gives
            ' ReDim(2047), which is 2048 elements; the Seek is needed because Save leaves the
            ' position at the end, where Read would copy nothing.
            ReDim bytImages(CInt(stm.Length - 1))
            stm.Seek(0, IO.SeekOrigin.Begin)
            stm.Read(bytImages, 0, CInt(stm.Length))
            Return bytImages

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Converts an image in array of bytes in byte array to a System.Drawing.Image object
    ''' </summary>
    Public Shared Function BytesToImage(ByVal bytData() As Byte, ByVal typConnection As clsConnectionVars) As Image
        'init normal size picture
        BytesToImage = New Bitmap(1, 1)

        ' Null or empty data, and any failure while decoding, leave the 1x1 placeholder bitmap as
        ' the result, so callers always get an Image back.
        Try
            ' The MemoryStream is left open because Image.FromStream needs its stream for as long
            ' as the image is used.
            If Not IsNothing(bytData) AndAlso bytData.Length > 0 Then
                'Instantiate a stream object based on a buffer
                'waiting from a database
                Dim ms As New System.IO.MemoryStream(bytData)

                'Read the stream to an image object
                Return System.Drawing.Image.FromStream(ms)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Fits the image inside a canvas of exactly iWidth by iHeight, keeps its aspect ratio, and
    ''' centres it on white.
    ''' </summary>
    Public Shared Function GetResizedImage(ByVal imgImage As Image _
        , ByVal iHeight As Integer _
        , ByVal iWidth As Integer _
        , ByVal typConnection As clsConnectionVars) As Image
        Dim xOffset As Integer
        Dim yOffset As Integer
        Dim imgNewImage As Bitmap = Nothing

        Try
            ' Returns Nothing for a null image or a non-positive target size, before any division
            ' by these values.
            If imgImage Is Nothing Then Return Nothing
            If iWidth <= 0 Then Return Nothing
            If iHeight <= 0 Then Return Nothing

            'get ratio
            Dim decYRatio As Decimal = New Decimal(imgImage.Size.Height / iHeight)
            Dim decXRatio As Decimal = New Decimal(imgImage.Size.Width / iWidth)

            'get ratio to Divide
            Dim decDivisor As Decimal
            ' The larger ratio is the divisor so that both sides fit; for example, 800x400 into
            ' 200x200 gives ratios 2 and 4, a divisor of 4, and a 200x100 drawing.
            If decYRatio > decXRatio Then decDivisor = decYRatio Else decDivisor = decXRatio

            'get new height and width of Divided image
            Dim iNewHeight As Integer = CInt(Fix(New Decimal(imgImage.Size.Height) / decDivisor))
            Dim iNewWidth As Integer = CInt(Fix(New Decimal(imgImage.Size.Width) / decDivisor))

            'get offset to move real image to center
            If iNewHeight < iHeight Then
                ' Continuing the example, the 200x100 drawing gets yOffset (200-100)/2 = 50, and
                ' xOffset stays 0 because the width already fills the canvas.
                yOffset = CInt(Fix((iHeight - iNewHeight) / 2))
            End If

            If iNewWidth < iWidth Then
                xOffset = CInt(Fix((iWidth - iNewWidth) / 2))
            End If

            'draw image
            imgNewImage = New Bitmap(iWidth, iHeight)
            Dim gr As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(imgNewImage)
            ' White fills the bands the fitted image leaves uncovered.
            gr.Clear(Color.White)

            gr.DrawImage(imgImage, xOffset, yOffset, iNewWidth, iNewHeight)

            gr.Dispose()

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return imgNewImage

    End Function

    ''' <summary>
    ''' Uses the same divisor as GetResizedImage, but the result is exactly the scaled size with no
    ''' padding; for example, 1000x500 into 100x100 gives ratios 5 and 10 and a 100x50 bitmap.
    ''' </summary>
    Public Shared Function GetScaledImage(ByVal imgImage As Image _
        , ByVal iHeight As Integer _
        , ByVal iWidth As Integer _
        , ByVal typConnection As clsConnectionVars) As Image
        Dim imgNewImage As Bitmap = Nothing

        Try
            If imgImage Is Nothing Then Return Nothing

            'get ratio
            Dim decYRatio As Decimal = New Decimal(imgImage.Size.Height / iHeight)
            Dim decXRatio As Decimal = New Decimal(imgImage.Size.Width / iWidth)

            'get ratio to Divide
            Dim decDivisor As Decimal
            If decYRatio > decXRatio Then decDivisor = decYRatio Else decDivisor = decXRatio

            'get new height and width of Divided image
            Dim iNewHeight As Integer = CInt(Fix(New Decimal(imgImage.Size.Height) / decDivisor))
            Dim iNewWidth As Integer = CInt(Fix(New Decimal(imgImage.Size.Width) / decDivisor))

            'draw image
            imgNewImage = New Bitmap(imgImage, iNewWidth, iNewHeight)

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return imgNewImage

    End Function

    ''' <summary>
    ''' Merge 2 images together
    ''' </summary>
    ''' <param name="imgPicture1">Image</param>
    ''' <param name="imgPicture2">Image</param>
    ''' <param name="eMergeType">Type of Merging. You can join vertically ,horizontally or replace the first image by the second(takes the first 2 parameters only for the size)</param>
    Public Shared Function CombineImages(ByVal imgPicture1 As Image _
        , ByVal imgPicture2 As Image _
        , ByVal eMergeType As eCombineImageMethod _
        , ByVal typConnection As clsConnectionVars) As Image

        ' Stays Nothing for an unknown merge type or after a reported error.
        CombineImages = Nothing
        Try
            Dim iResultPictureWidth As Integer
            Dim iResultPictureHeight As Integer

            ' If one input is Nothing the other is returned as the same instance, without copying
            ' or resizing.
            If imgPicture1 Is Nothing Then
                CombineImages = imgPicture2
                Exit Function
            End If

            If imgPicture2 Is Nothing Then
                CombineImages = imgPicture1
                Exit Function
            End If

            ' Works out the canvas size: Vertical adds the heights and takes the wider width, so
            ' 100x50 over 80x30 gives 100x80; Horizontal adds the widths and takes the taller
            ' height.
            Select Case eMergeType
                Case eCombineImageMethod.Vertical
                    iResultPictureHeight = imgPicture1.Height + imgPicture2.Height
                    If imgPicture1.Width >= imgPicture2.Width Then iResultPictureWidth = imgPicture1.Width Else iResultPictureWidth = imgPicture2.Width
                Case eCombineImageMethod.Horizontal
                    iResultPictureWidth = imgPicture1.Width + imgPicture2.Width
                    If imgPicture1.Height >= imgPicture2.Height Then iResultPictureHeight = imgPicture1.Height Else iResultPictureHeight = imgPicture2.Height
                ' Replace sizes the canvas to the second picture only; the first picture is used
                ' only in the null check.
                Case eCombineImageMethod.Replace
                    iResultPictureWidth = imgPicture2.Width
                    iResultPictureHeight = imgPicture2.Height
                Case Else
                    Exit Function
            End Select

            ' A new Bitmap starts out transparent, so any area that neither picture covers stays
            ' transparent in the result.
            Dim imgFinalImage As Bitmap = New Bitmap(iResultPictureWidth, iResultPictureHeight) 'final image
            Dim imgGraphic As Graphics = Graphics.FromImage(imgFinalImage)

            Select Case eMergeType
                Case eCombineImageMethod.Vertical
                    imgGraphic.DrawImage(imgPicture1, 0, 0)
                    ' The second picture is placed directly below the first by starting it at the
                    ' first picture's height.
                    imgGraphic.DrawImage(imgPicture2, 0, imgPicture1.Height)
                Case eCombineImageMethod.Horizontal
                    imgGraphic.DrawImage(imgPicture1, 0, 0)
                    imgGraphic.DrawImage(imgPicture2, imgPicture1.Width, 0)
                Case eCombineImageMethod.Replace
                    imgGraphic.DrawImage(imgPicture2, 0, 0)
            End Select

            'return Image
            CombineImages = imgFinalImage
            ' The Graphics object is disposed after the result is assigned; the bitmap itself is
            ' handed to the caller.
            imgGraphic.Dispose()

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
#End Region
