''' <summary>
''' Reads, inserts and updates rows of the SignatureImage table and maps them to and from
''' cls_SignatureImage objects. GetSignatureImage builds a SELECT with GetSQL_SignatureImage,
''' fetches a dataset through the connection's connector, and hands it to Populate_SignatureImage,
''' which copies one row into a new object and turns the stored bytes back into an Image. Insert and
''' update write the image column as a named placeholder in the SQL text and pass the image bytes to
''' ExecSQL in a Hashtable keyed by that same name. Every method catches its exceptions and passes
''' them to chlHandler.Err_Handler, so on failure the caller gets the method's initial default: an
''' empty object, False, or a LogCriticalError statement.
''' </summary>
Public Class clsSignatureImage

    ''' <summary>
    ''' lRow selects a row in the first table of the dataset and defaults to 0. If lRow is out of
    ''' range, Rows(lRow) throws before any field is set, so the empty object created above is what
    ''' gets returned.
    ''' </summary>
    Public Shared Function Populate_SignatureImage(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SignatureImage
        Populate_SignatureImage = New cls_SignatureImage
        Try

            ' DatasetIsEmpty returns one of three values. True means there are no rows, and the
            ' default object is returned unchanged. Any value other than True or False counts as a
            ' connector error, and the connector's last exception is reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    Dim drwRow As System.Data.DataRow
                    drwRow = dtsDataset.Tables(0).Rows(lRow)

                    Populate_SignatureImage.ID = drwRow("ID")

                    ' ImageContent may be NULL in the table. In that case it stays Nothing, and
                    ' BytesToImage is only called on real content.
                    If IsDBNull(drwRow("ImageContent")) Then
                        Populate_SignatureImage.ImageContent = Nothing
                    Else
                        Populate_SignatureImage.ImageContent = DBStructure.clsImages.BytesToImage(drwRow("ImageContent"), typConnection)
                    End If

                    ' These columns are assigned without a DBNull check. A NULL in any of them
                    ' throws, the exception is caught below, and the returned object keeps the
                    ' fields already copied.
                    Populate_SignatureImage.ReferenceID = drwRow("ReferenceID")
                    Populate_SignatureImage.ReferenceTypeEnum = drwRow("ReferenceTypeEnum")
                    Populate_SignatureImage.InvoiceID = drwRow("InvoiceID")

                    drwRow = Nothing
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL reports success. sImageName is both the placeholder written
    ''' into the SQL text and the key of the Hashtable entry, so the two always match. The default
    ''' "?" is used for both.
    ''' </summary>
    Public Shared Function UpdateSignatureImage(ByVal typSignatureImage As cls_SignatureImage, ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal sImageName As String = "?") As Boolean
        UpdateSignatureImage = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_SignatureImage(typSignatureImage, sImageName, typConnection)

            Dim hshParams As New Hashtable

            ' The image is converted to bytes as eImageDocType.Other and stored under the
            ' placeholder name, so ExecSQL can bind it to the image column.
            hshParams.Item(sImageName) = DBStructure.clsImages.ImageToBytes(typSignatureImage.ImageContent, eImageDocType.Other, typConnection)

            UpdateSignatureImage = typConnection.dbcConnector.ExecSQL(sSQL, hshParams)

            ' A False result from ExecSQL is reported using the connector's last exception. The
            ' method still returns False.
            If Not UpdateSignatureImage Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as UpdateSignatureImage. ID is not in the INSERT column list, so the new
    ''' row's ID comes from the database, and typSignatureImage.ID is not changed here.
    ''' </summary>
    Public Shared Function InsertSignatureImage(ByVal typSignatureImage As cls_SignatureImage, ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal sImageName As String = "?") As Boolean
        InsertSignatureImage = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_SignatureImage(typSignatureImage, sImageName, typConnection)

            Dim hshParams As New Hashtable

            hshParams.Item(sImageName) = DBStructure.clsImages.ImageToBytes(typSignatureImage.ImageContent, eImageDocType.Other, typConnection)

            InsertSignatureImage = typConnection.dbcConnector.ExecSQL(sSQL, hshParams)

            If Not InsertSignatureImage Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Insert_SignatureImage(ByVal typSignatureImage As cls_SignatureImage, ByVal sImageName As String, ByVal typConnection As DBStructure.clsConnectionVars) As String
        GetSQL_Insert_SignatureImage = ""
        Try
            With typSignatureImage
                GetSQL_Insert_SignatureImage = " INSERT INTO [SignatureImage] "
                GetSQL_Insert_SignatureImage &= " ( "
                GetSQL_Insert_SignatureImage &= "  [ImageContent] "
                GetSQL_Insert_SignatureImage &= ", [ReferenceID] "
                GetSQL_Insert_SignatureImage &= ", [ReferenceTypeEnum] "
                GetSQL_Insert_SignatureImage &= ", [InvoiceID] "
                GetSQL_Insert_SignatureImage &= " ) "
                GetSQL_Insert_SignatureImage &= " VALUES "
                GetSQL_Insert_SignatureImage &= " ( "
                GetSQL_Insert_SignatureImage &= "  " & sImageName
                GetSQL_Insert_SignatureImage &= ", " & .ReferenceID
                GetSQL_Insert_SignatureImage &= ", " & .ReferenceTypeEnum
                GetSQL_Insert_SignatureImage &= ", " & .InvoiceID
                GetSQL_Insert_SignatureImage &= " ) "
            End With
        Catch ex As Exception
            ' On failure the method returns a call to LogCriticalError with the method name. A
            ' caller that executes the result then logs the failure instead of running a
            ' half-built statement.
            GetSQL_Insert_SignatureImage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the image and all three reference columns of the one row whose ID equals .ID. For
    ''' example, ID 12 ends the text with "WHERE [ID] = 12".
    ''' </summary>
    Public Shared Function GetSQL_Update_SignatureImage(ByVal typSignatureImage As cls_SignatureImage, ByVal sImageName As String, ByVal typConnection As DBStructure.clsConnectionVars) As String
        GetSQL_Update_SignatureImage = ""
        Try
            With typSignatureImage
                GetSQL_Update_SignatureImage = " UPDATE [SignatureImage] "
                GetSQL_Update_SignatureImage &= " SET "
                GetSQL_Update_SignatureImage &= "  [ImageContent] = " & sImageName
                GetSQL_Update_SignatureImage &= ", [ReferenceID] = " & .ReferenceID
                GetSQL_Update_SignatureImage &= ", [ReferenceTypeEnum] = " & .ReferenceTypeEnum
                GetSQL_Update_SignatureImage &= ", [InvoiceID] = " & .InvoiceID
                GetSQL_Update_SignatureImage &= " WHERE "
                GetSQL_Update_SignatureImage &= " [ID] "
                GetSQL_Update_SignatureImage &= " = "
                GetSQL_Update_SignatureImage &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_SignatureImage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only builds the DELETE text. Nothing in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SignatureImage(ByVal typSignatureImage As cls_SignatureImage, ByVal typConnection As DBStructure.clsConnectionVars) As String
        GetSQL_Delete_SignatureImage = ""
        Try
            GetSQL_Delete_SignatureImage = " DELETE [SignatureImage] "
            GetSQL_Delete_SignatureImage &= " WHERE "
            GetSQL_Delete_SignatureImage &= " [ID] = " & typSignatureImage.ID

        Catch ex As Exception
            GetSQL_Delete_SignatureImage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must bring its own leading
    ''' space and keyword, such as " WHERE ...". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_SignatureImage(ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_SignatureImage = ""
        Try
            GetSQL_SignatureImage = " SELECT "
            GetSQL_SignatureImage &= "  [ID] "
            GetSQL_SignatureImage &= ", [ImageContent] "
            GetSQL_SignatureImage &= ", [ReferenceID] "
            GetSQL_SignatureImage &= ", [ReferenceTypeEnum] "
            GetSQL_SignatureImage &= ", [InvoiceID] "
            GetSQL_SignatureImage &= " FROM [SignatureImage] "
            GetSQL_SignatureImage &= sCondition
        Catch ex As Exception
            GetSQL_SignatureImage = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload. For example, 42 becomes
    ''' " WHERE [ID] = 42".
    ''' </summary>
    Friend Shared Function GetSignatureImage(ByVal lSignatureImageID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As cls_SignatureImage
        GetSignatureImage = New cls_SignatureImage
        Try
            GetSignatureImage = GetSignatureImage(" WHERE [ID] = " & lSignatureImageID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 of the result is read. If several rows match, the rest are ignored; if none
    ''' match, an empty object is returned.
    ''' </summary>
    Friend Shared Function GetSignatureImage(ByVal sSearchClause As String, ByVal typConnection As DBStructure.clsConnectionVars) As cls_SignatureImage
        GetSignatureImage = New cls_SignatureImage
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_SignatureImage(typConnection, sSearchClause)
            GetSignatureImage = Populate_SignatureImage(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
