Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsCNWebBatch

    'This is the function used to populate the class
    Public Shared Function Populate_TMS_CNWebBatch(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_CNWebBatch
        'This function will read all of the data from the supplied dataset into the relevant instance of the cls_TMS_CNWebBatch class
        'The datset must be of the correct format eg. Select * from TMS_CNWebBatch

        Dim typTMS_CNWebBatch As New cls_TMS_CNWebBatch

        Try
            'If the correct Dataset parameters are passed then populate the class variables with data from the dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' lRow must be an existing row index that fits in an Integer. Otherwise the
                    ' exception is caught and the blank instance is returned.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' A DBNull in ID, Sequence or CreatedByWebUserID throws here and leaves a
                        ' partly filled instance.
                        typTMS_CNWebBatch.ID = .Item("ID")
                        typTMS_CNWebBatch.Sequence = .Item("Sequence")
                        ' ToString turns a DBNull batch number into an empty string.
                        typTMS_CNWebBatch.WebBatchNumber = .Item("WebBatchNumber").ToString
                        ' A null DateCreated leaves the field at its default.
                        If Not IsDBNull(.Item("DateCreated")) Then typTMS_CNWebBatch.DateCreated = .Item("DateCreated")
                        typTMS_CNWebBatch.CreatedByWebUserID = .Item("CreatedByWebUserID")

                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch excError As Exception
            'Call the Library error handler function to log and display the error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        'Return the updated instance of the cls_TMS_CNWebBatch class
        Return typTMS_CNWebBatch
    End Function

    'This is the procedure used to update a TMS_CNWebBatch on the database
    Public Shared Function UpdateTMS_CNWebBatch(ByVal typTMS_CNWebBatch As cls_TMS_CNWebBatch, ByVal typConnection As clsConnectionVars) As Boolean
        'This function will update an existing TMS_CNWebBatch on the database with the instance of cls_TMS_CNWebBatch passed
        Dim bReturn As Boolean = False
        Dim sSQL As String

        Try
            'Get the SQL to update the TMS_CNWebBatch
            sSQL = ""
            sSQL = GetSQL_Update_TMS_CNWebBatch(typTMS_CNWebBatch, typConnection)

            'Execute the SQL
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            ' The connector's last error is passed on, and the False result is still returned.
            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            'Call the Library error handler function to log and display the error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    'This is the procedure used to insert a new TMS_CNWebBatch to the database
    Public Shared Function InsertTMS_CNWebBatch(ByVal typTMS_CNWebBatch As cls_TMS_CNWebBatch, ByVal typConnection As clsConnectionVars) As Boolean
        'This function will insert the instance of cls_TMS_CNWebBatch passed to a new record on the database
        Dim bReturn As Boolean = False
        Dim sSQL As String

        Try
            'Get the SQL to insert the TMS_CNWebBatch
            sSQL = ""
            sSQL = GetSQL_Insert_TMS_CNWebBatch(typTMS_CNWebBatch, typConnection)

            'Execute the SQL
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            Else
                'Now load the new ID field from the database into the relevant class variable
                typTMS_CNWebBatch.ID = typConnection.dbcConnector.Identity
                sSQL = ""
                For Each LineD As cls_TMS_CNWebBatchLine In typTMS_CNWebBatch.Lines
                    LineD.TMS_CNWebBatchID = typTMS_CNWebBatch.ID

                    ' All line inserts are joined into one text and sent as a second
                    ' ExecTransaction call, separate from the header's.
                    sSQL = sSQL & clsCNWebBatchLine.GetSQL_Insert_TMS_CNWebBatchLine(LineD, typConnection) & vbNewLine

                Next

                ' A batch with no lines skips the second call, and bReturn keeps the header's
                ' result.
                If sSQL <> "" Then
                    'Execute the SQL
                    bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If bReturn = False Then
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        typConnection.dbcConnector.ExecSQL(GetSQL_Delete_TMS_CNWebBatch(typTMS_CNWebBatch, typConnection))

                    End If
                End If
            End If

        Catch excError As Exception
            'Call the Library error handler function to log and display the error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    'This is the procedure used to get the SQL for adding a new TMS_CNWebBatch to the database
    Public Shared Function GetSQL_Insert_TMS_CNWebBatch(ByVal typTMS_CNWebBatch As cls_TMS_CNWebBatch, ByVal typConnection As clsConnectionVars) As String
        'This funtion will create an Insert SQL statement for the cls_TMS_CNWebBatch class passed and will return that statement as a string

        Dim sSQL As String = ""
        ' If building fails, the returned text is an EXEC LogCriticalError call rather than empty,
        ' so a caller that executes it runs that procedure instead of an insert.
        Try
            'Create the SQL to insert the record
            With typTMS_CNWebBatch
                ' An empty batch number is reported and returns an empty string, not an insert.
                If .WebBatchNumber = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[WebBatchNumber] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [TMS_CNWebBatch] "
                sSQL &= " ( "
                sSQL &= "  [Sequence] "
                sSQL &= ", [WebBatchNumber] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [CreatedByWebUserID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .Sequence
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.WebBatchNumber)
                ' The insert stamps the database server's time and ignores .DateCreated. The
                ' update below writes .DateCreated as held.
                sSQL &= ", GETDATE() "
                sSQL &= ", " & .CreatedByWebUserID
                sSQL &= " ) "

            End With

        Catch excError As Exception
            'Call the Library error handler function to log and display the error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    'This is the procedure used to get the SQL for updating a TMS_CNWebBatch on the database
    Public Shared Function GetSQL_Update_TMS_CNWebBatch(ByVal typTMS_CNWebBatch As cls_TMS_CNWebBatch, ByVal typConnection As clsConnectionVars) As String
        'This funtion will create an Update SQL statement for the cls_TMS_CNWebBatch class passed and will return that statement as a string

        Dim sSQL As String = ""
        Try
            'Create the SQL to update the record
            With typTMS_CNWebBatch
                ' As with the insert, an empty batch number is reported and yields an empty
                ' string.
                If .WebBatchNumber = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[WebBatchNumber] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [TMS_CNWebBatch] "
                sSQL &= " SET "
                sSQL &= "  [Sequence] = " & .Sequence
                sSQL &= ", [WebBatchNumber] = " & typConnection.dbcConnector.Str2SQL(.WebBatchNumber)
                sSQL &= ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL &= ", [CreatedByWebUserID] = " & .CreatedByWebUserID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With

        Catch excError As Exception
            'Call the Library error handler function to log and display the error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    'This is the procedure used to get the SQL for deleting a cls_TMS_CNWebBatch instance from the database
    Public Shared Function GetSQL_Delete_TMS_CNWebBatch(ByVal typTMS_CNWebBatch As cls_TMS_CNWebBatch, ByVal typConnection As clsConnectionVars) As String
        'This funtion will create an Delete SQL statement for the cls_TMS_CNWebBatch class passed and will return that statement as a string

        Dim sSQL As String = ""
        Try
            'Create the SQL to Delete the record
            sSQL = " DELETE [TMS_CNWebBatch] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTMS_CNWebBatch.ID

        Catch excError As Exception
            'Call the Library error handler function to log and display the error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    'This is the procedure used to get the SQL for selecting CNWebBatch from the database
    Public Shared Function GetSQL_TMS_CNWebBatch(ByVal lTopRows As Long, ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        'This funtion will create an Select SQL statement which will return TMS_CNWebBatch rows from the database based in the Conditions passed
        'The Select statement will be return for the number of rows passed
        Dim sSQL As String = ""
        Try
            'Create the SQL to select the records
            sSQL = " SELECT "
            ' A zero or negative lTopRows adds no TOP, so every matching row is returned.
            If lTopRows > 0 Then sSQL &= " TOP " & lTopRows.ToString
            sSQL &= "  [ID] "
            sSQL &= ", [Sequence] "
            sSQL &= ", [WebBatchNumber] "
            sSQL &= ", [DateCreated] "
            sSQL &= ", [CreatedByWebUserID] "
            sSQL &= " FROM [TMS_CNWebBatch] "
            ' sCondition is appended as given, so it must begin with a space and include its own
            ' WHERE or ORDER BY.
            sSQL &= sCondition

        Catch excError As Exception
            'Call the Library error handler function to log and display the error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    'This is the function used to return an instance of the TMS_CNWebBatch class
    Public Shared Function GetCNWebBatch(ByVal lTMS_CNWebBatchID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_CNWebBatch
        'This function will return an instance of the TMS_CNWebBatch class based on the lTMS_CNWebBatchID passed
        Dim typTMS_CNWebBatch As New cls_TMS_CNWebBatch

        Try


            ' Passing 0 omits TOP for this ID lookup.
            typTMS_CNWebBatch = GetCNWebBatch(0, " WHERE [ID] = " & lTMS_CNWebBatchID, typConnection)

        Catch excError As Exception
            'Call the Library error handler function to log and display the error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNWebBatch
    End Function

    'This is the function used to return a instance of the TMS_CNWebBatch class
    Public Shared Function GetCNWebBatch(ByVal lTopRows As Long, ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_CNWebBatch
        'This function will return an instance of the TMS_CNWebBatchs class based on the Search Clause passed
        Dim typTMS_CNWebBatch As New cls_TMS_CNWebBatch

        Try
            'Get the SQL to select the required TMS_CNWebBatchs
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_CNWebBatch(lTopRows, sSearchClause, typConnection)

            'Get the required TMS_CNWebBatchs from the database
            typTMS_CNWebBatch = Populate_TMS_CNWebBatch(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

            ' Lines are looked up even when no batch row was found, using the blank instance's ID.
            typTMS_CNWebBatch.Lines = clsCNWebBatchLine.GetWebBatchLines(typTMS_CNWebBatch.ID, typConnection)

        Catch excError As Exception
            'Call the Library error handler function to log and display the error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNWebBatch
    End Function

    Public Shared Function GetConsignmentsInBatch(ByVal lTMS_CNWebBatchID As Long, ByVal typConnection As clsConnectionVars) As List(Of Long)
        Dim alConsignmentIDs As New List(Of Long)

        Try
            Dim typCNWebBatch As cls_TMS_CNWebBatch = clsCNWebBatch.GetCNWebBatch(lTMS_CNWebBatchID, typConnection)

            ' The IDs come back in the order the lines were loaded.
            For Each Line As cls_TMS_CNWebBatchLine In typCNWebBatch.Lines
                alConsignmentIDs.Add(Line.ConsignmentID)
            Next


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return alConsignmentIDs
    End Function

    Public Shared Function GetMatchingWebBatch(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_CNWebBatch
        Dim typCNWebBatch As New cls_TMS_CNWebBatch

        Try
            Dim typCNWebBatchLine As cls_TMS_CNWebBatchLine = clsCNWebBatchLine.GetTMS_CNWebBatchLine(" WHERE ConsignmentID = " & lConsignmentID.ToString, typConnection)

            ' A zero batch ID is taken to mean the consignment has no line, and a blank batch is
            ' returned.
            If typCNWebBatchLine.TMS_CNWebBatchID <> 0 Then
                typCNWebBatch = clsCNWebBatch.GetCNWebBatch(typCNWebBatchLine.TMS_CNWebBatchID, typConnection)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typCNWebBatch
    End Function

    ''' <summary>
    ''' Puts the listed consignments that are not yet batched into one new batch with the next
    ''' number for the prefix. Returns False on failure.
    ''' </summary>
    Public Shared Function StampNextBatchNumber(ByVal alConsignmentIDs As List(Of Long), ByVal sConsignmentPrefix As String, ByVal lWebUserID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQL As String
        Dim typCNWebBatch As cls_TMS_CNWebBatch
        Dim typCNWebBatchLine As cls_TMS_CNWebBatchLine

        Try
            ' A Nothing or empty list returns False without touching the database.
            If alConsignmentIDs Is Nothing OrElse alConsignmentIDs.Count = 0 Then
                Return bReturn
            End If

            sSQL = ""
            sSQL = " WHERE "
            ' Only quotes in the prefix are doubled, so a % or _ in the prefix still acts as a
            ' LIKE wildcard. A prefix that starts another prefix shares its sequence, because
            ' "WB%" also matches "WBX…" numbers.
            sSQL &= " [WebBatchNumber] LIKE '" & Replace(sConsignmentPrefix, "'", "''") & "%' "
            ' TOP 1 with Sequence DESC picks the highest sequence so far for this prefix. Sequence
            ' is compared as a number, not as the padded text.
            sSQL &= " ORDER BY [Sequence] DESC "
            'this will get the latest batch with the correct prefix
            typCNWebBatch = GetCNWebBatch(1, sSQL, typConnection)

            ' When no batch has this prefix, the blank instance's Sequence is used, so numbering
            ' starts one above that default.
            Dim lNewSequence As Integer = typCNWebBatch.Sequence + 1

            'generate the next batch number
            Dim sNewWebBatchNumber As String = sConsignmentPrefix & Right("00000000" & lNewSequence.ToString, 8)

            ' Right keeps the last 8 characters, so prefix "WB" with sequence 42 gives
            ' "WB00000042". Above 99999999 the leading digits are cut off.
            typCNWebBatch = New cls_TMS_CNWebBatch
            typCNWebBatch.Sequence = lNewSequence
            typCNWebBatch.WebBatchNumber = sNewWebBatchNumber
            typCNWebBatch.CreatedByWebUserID = lWebUserID

            For Each lID As Long In alConsignmentIDs
                typCNWebBatchLine = New cls_TMS_CNWebBatchLine
                sSQL = clsCNWebBatchLine.GetSQL_TMS_CNWebBatchLine(" Where ConsignmentID = " & lID, typConnection)
                Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

                ' Only consignments with no line in any batch are added. Consignments already
                ' batched are skipped silently.
                Dim tfeEmpty As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                If tfeEmpty = DBConnector.TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
                If tfeEmpty = DBConnector.TrueFalseErrorType.True Then
                    typCNWebBatchLine.ConsignmentID = lID
                    typCNWebBatch.Lines.Add(typCNWebBatchLine)
                End If
            Next

            ' If every consignment was already batched, no batch is created and the call still
            ' counts as success.
            If typCNWebBatch.Lines.Count > 0 Then
                bReturn = InsertTMS_CNWebBatch(typCNWebBatch, typConnection)
            Else
                bReturn = True
            End If


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function
End Class
