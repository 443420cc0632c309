''' <summary>
''' Builds SQL text for the TMS_CNPreDeliveryLine table, runs it, and maps query rows back into
''' cls_TMS_CNPreDeliveryLine objects. Reads flow from GetTMS_CNPreDeliveryLine through
''' GetSQL_TMS_CNPreDeliveryLine and the connector's GetDataSet into Populate_TMS_CNPreDeliveryLine.
''' Writes go through InsertPreDeliveryLines, which pairs each line's INSERT with a status UPDATE on
''' its consignment and runs that pair as one transaction. Each method catches exceptions, reports
''' them to the connection's error handler and returns a default instead of throwing: a new object,
''' an empty string or False.
''' </summary>
Public Class clsCNPreDeliveryLine

    ''' <summary>
    ''' Populate cls_TMS_CNPreDeliveryLine
    ''' </summary>
    Public Shared Function Populate_TMS_CNPreDeliveryLine(ByVal dtsDataset As DataSet,
     ByVal typConnection As clsConnectionVars,
     Optional ByVal iRow As Integer = 0) As cls_TMS_CNPreDeliveryLine

        ' The object is created before the Try, so callers always get a non-null instance. On an
        ' empty dataset or an error, its fields keep their defaults.
        Populate_TMS_CNPreDeliveryLine = New cls_TMS_CNPreDeliveryLine

        Try
            ' Check for errors
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' Only the not-empty result reads a row. An empty dataset matches no case and
                ' falls through silently, returning the default object.
                Case DBConnector.TrueFalseErrorType.False

                    ' iRow defaults to 0, so only the first row is mapped unless the caller passes
                    ' an index. An out-of-range index throws and is caught below.
                    With dtsDataset.Tables(0).Rows(iRow)
                        Populate_TMS_CNPreDeliveryLine.ID = .Item("ID")
                        Populate_TMS_CNPreDeliveryLine.ConsignmentID = .Item("ConsignmentID")
                        Populate_TMS_CNPreDeliveryLine.CNPreDeliveryID = .Item("CNPreDeliveryID")
                        ' The column may hold DBNull. In that case the assignment is skipped and
                        ' the property keeps its default value.
                        If Not IsDBNull(.Item("ConfirmedDeliveryDate")) Then Populate_TMS_CNPreDeliveryLine.ConfirmedDeliveryDate = .Item("ConfirmedDeliveryDate")
                        ' ToString turns a DBNull into an empty string, so Notes never receives
                        ' DBNull.
                        Populate_TMS_CNPreDeliveryLine.Notes = .Item("Notes").ToString
                    End With

                ' On a connector error there is no thrown exception, so the connector's stored
                ' exception is passed to the handler instead.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                 typConnection.dbcConnector.GetErrorException,
                                                 MsgBoxStyle.Critical)
            End Select

        Catch oEX As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                          oEX,
                                          MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Saves every line of a pre-delivery and updates each line's consignment according to the
    ''' parent's ConfirmationResultID. Returns True only if every per-line transaction succeeded.
    ''' </summary>
    Public Shared Function InsertPreDeliveryLines(typCNPreDelivery As cls_TMS_CNPreDelivery, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            InsertPreDeliveryLines = False
            Dim sSql As String = ""
            Dim blnResult As Boolean
            For Each typCNPreDeliveryLine In typCNPreDelivery.CNPreDeliveryLines
                ' The parent's ID is stamped onto each line before its INSERT is built. The parent
                ' must therefore already hold its saved ID when this runs.
                typCNPreDeliveryLine.CNPreDeliveryID = typCNPreDelivery.ID
                ' vbCrLf separates the INSERT from any UPDATE appended below, so both run in the
                ' same batch.
                sSql = GetSQL_Insert_TMS_CNPreDeliveryLine(typCNPreDeliveryLine, typConnection) & vbCrLf
                ' The parameter ID is fetched again on every loop pass. When the result matches
                ' entry 1, the consignment is marked completed, its booking date is set from this
                ' line's confirmed date, and the rejected flag is cleared.
                If typCNPreDelivery.ConfirmationResultID = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", 1, ManageParameters.ReturnTypes.NumField1, False) Then
                    sSql &= "UPDATE TMS_Consignment SET PreDeliveryCompleted = 1, PreDeliveryBookinDate = " & typConnection.dbcConnector.Date2SQL(typCNPreDeliveryLine.ConfirmedDeliveryDate)
                    sSql &= ", PreDeliveryRejected = 0 "
                    sSql &= " WHERE ID = " & CStr(typCNPreDeliveryLine.ConsignmentID)
                End If
                ' This check is independent of the one above. A match on entry 9 clears the
                ' completed flag and sets the rejected flag. A result matching neither entry
                ' leaves only the INSERT in the batch.
                If typCNPreDelivery.ConfirmationResultID = clsParamVar.GetID(typConnection, "PREDELIVERY_CONFIRM_RESULT", 9, ManageParameters.ReturnTypes.NumField1, False) Then
                    sSql &= "UPDATE TMS_Consignment SET PreDeliveryCompleted = 0, PreDeliveryRejected = 1 WHERE ID = " & CStr(typCNPreDeliveryLine.ConsignmentID)
                End If
                ' Each line runs in its own transaction. Lines committed earlier stay saved if a
                ' later line fails.
                blnResult = typConnection.dbcConnector.ExecTransaction(sSql)
                ' Stops at the first failed line, so any remaining lines are not inserted.
                If Not blnResult Then Return False
            Next
            ' With an empty CNPreDeliveryLines collection the loop never sets blnResult, so its
            ' Boolean default of False is returned.
            Return blnResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                            ex,
                                            MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Get the SQL INSERT for table [TMS_CNPreDeliveryLine]
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_CNPreDeliveryLine(ByVal typTMS_CNPreDeliveryLine As cls_TMS_CNPreDeliveryLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_CNPreDeliveryLine = ""

        Try
            With typTMS_CNPreDeliveryLine

                ' Numeric fields are embedded with CStr, while the date and text go through the
                ' connector's Date2SQL and Str2SQL. ID is left out of the column list.
                GetSQL_Insert_TMS_CNPreDeliveryLine = " INSERT INTO [TMS_CNPreDeliveryLine] "
                GetSQL_Insert_TMS_CNPreDeliveryLine &= " ( "
                GetSQL_Insert_TMS_CNPreDeliveryLine &= "  [ConsignmentID] "
                GetSQL_Insert_TMS_CNPreDeliveryLine &= ", [CNPreDeliveryID] "
                GetSQL_Insert_TMS_CNPreDeliveryLine &= ", [ConfirmedDeliveryDate] "
                GetSQL_Insert_TMS_CNPreDeliveryLine &= ", [Notes] "
                GetSQL_Insert_TMS_CNPreDeliveryLine &= " ) "
                GetSQL_Insert_TMS_CNPreDeliveryLine &= " VALUES "
                GetSQL_Insert_TMS_CNPreDeliveryLine &= " ( "
                GetSQL_Insert_TMS_CNPreDeliveryLine &= "  " & CStr(.ConsignmentID)
                GetSQL_Insert_TMS_CNPreDeliveryLine &= ", " & CStr(.CNPreDeliveryID)
                GetSQL_Insert_TMS_CNPreDeliveryLine &= ", " & typConnection.dbcConnector.Date2SQL(.ConfirmedDeliveryDate)
                GetSQL_Insert_TMS_CNPreDeliveryLine &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_TMS_CNPreDeliveryLine &= " ) "

            End With
        Catch oEX As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                            oEX,
                                            MsgBoxStyle.Critical)
            ' On an exception the caller receives an empty string rather than a partial statement.
            GetSQL_Insert_TMS_CNPreDeliveryLine = ""
        End Try

    End Function

    ''' <summary>
    ''' Get the SQL UPDATE for table [TMS_CNPreDeliveryLine]
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_CNPreDeliveryLine(ByVal typTMS_CNPreDeliveryLine As cls_TMS_CNPreDeliveryLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_CNPreDeliveryLine = ""

        Try
            With typTMS_CNPreDeliveryLine

                ' All four data columns are overwritten from the object, and the row is matched
                ' only by the object's ID.
                GetSQL_Update_TMS_CNPreDeliveryLine = " UPDATE [TMS_CNPreDeliveryLine] "
                GetSQL_Update_TMS_CNPreDeliveryLine &= " SET "
                GetSQL_Update_TMS_CNPreDeliveryLine &= "  [ConsignmentID] = " & CStr(.ConsignmentID)
                GetSQL_Update_TMS_CNPreDeliveryLine &= ", [CNPreDeliveryID] = " & CStr(.CNPreDeliveryID)
                GetSQL_Update_TMS_CNPreDeliveryLine &= ", [ConfirmedDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.ConfirmedDeliveryDate)
                GetSQL_Update_TMS_CNPreDeliveryLine &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_TMS_CNPreDeliveryLine &= " WHERE "
                GetSQL_Update_TMS_CNPreDeliveryLine &= " [ID] "
                GetSQL_Update_TMS_CNPreDeliveryLine &= " = "
                GetSQL_Update_TMS_CNPreDeliveryLine &= CStr(.ID)

            End With
        Catch oEX As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                            oEX,
                                            MsgBoxStyle.Critical)
            GetSQL_Update_TMS_CNPreDeliveryLine = ""
        End Try

    End Function

    ''' <summary>
    ''' Get the SQL DELETE for table [TMS_CNPreDeliveryLine]
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_CNPreDeliveryLine(ByVal typTMS_CNPreDeliveryLine As cls_TMS_CNPreDeliveryLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_CNPreDeliveryLine = ""

        Try

            ' Only the ID of the passed object is used. Its other fields are ignored.
            GetSQL_Delete_TMS_CNPreDeliveryLine = " DELETE [TMS_CNPreDeliveryLine] "
            GetSQL_Delete_TMS_CNPreDeliveryLine &= " WHERE "
            GetSQL_Delete_TMS_CNPreDeliveryLine &= " [ID] = " & CStr(typTMS_CNPreDeliveryLine.ID)

        Catch oEX As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                            oEX,
                                            MsgBoxStyle.Critical)
            GetSQL_Delete_TMS_CNPreDeliveryLine = ""
        End Try

    End Function

    ''' <summary>
    ''' Get the SQL SELECT for table [TMS_CNPreDeliveryLine] based on search
    ''' </summary>
    Public Shared Function GetSQL_TMS_CNPreDeliveryLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' Builds a SELECT of all five columns, which Populate_TMS_CNPreDeliveryLine then reads by
        ' name.
        GetSQL_TMS_CNPreDeliveryLine = ""

        Try
            GetSQL_TMS_CNPreDeliveryLine = " SELECT "
            GetSQL_TMS_CNPreDeliveryLine &= "  [ID] "
            GetSQL_TMS_CNPreDeliveryLine &= ", [ConsignmentID] "
            GetSQL_TMS_CNPreDeliveryLine &= ", [CNPreDeliveryID] "
            GetSQL_TMS_CNPreDeliveryLine &= ", [ConfirmedDeliveryDate] "
            GetSQL_TMS_CNPreDeliveryLine &= ", [Notes] "
            GetSQL_TMS_CNPreDeliveryLine &= " FROM [TMS_CNPreDeliveryLine] "
            ' sCondition is appended verbatim after the FROM clause, so it must carry its own
            ' keyword, such as " WHERE [ID] = 5". Left empty, the query returns every row.
            GetSQL_TMS_CNPreDeliveryLine &= sCondition
        Catch oEX As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                            oEX,
                                            MsgBoxStyle.Critical)
            GetSQL_TMS_CNPreDeliveryLine = ""
        End Try

    End Function

    ''' <summary>
    ''' Return a cls_TMS_CNPreDeliveryLine for record lTMS_CNPreDeliveryLineID
    ''' </summary>
    Public Shared Function GetTMS_CNPreDeliveryLine(ByVal lTMS_CNPreDeliveryLineID As Long,
                                         ByVal typConnection As clsConnectionVars) As cls_TMS_CNPreDeliveryLine
        ' Builds a clause for the string overload. For example, ID 42 becomes " WHERE [ID] = 42".
        ' Because the argument is a String, overload resolution calls the search version, not this
        ' one again.
        GetTMS_CNPreDeliveryLine = New cls_TMS_CNPreDeliveryLine

        Try
            GetTMS_CNPreDeliveryLine = GetTMS_CNPreDeliveryLine(" WHERE [ID] = " & CStr(lTMS_CNPreDeliveryLineID), typConnection)
        Catch oEX As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                          oEX,
                                          MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Return a cls_TMS_CNPreDeliveryLine based on a search
    ''' </summary>
    Public Shared Function GetTMS_CNPreDeliveryLine(ByVal sSearchClause As String,
                                         ByVal typConnection As clsConnectionVars) As cls_TMS_CNPreDeliveryLine
        GetTMS_CNPreDeliveryLine = New cls_TMS_CNPreDeliveryLine

        Try

            Dim sSqlSelect As String = ""

            sSqlSelect = GetSQL_TMS_CNPreDeliveryLine(typConnection, sSearchClause)

            ' Only the first row of the result is mapped. Any further matches are ignored, and no
            ' match yields a default object.
            GetTMS_CNPreDeliveryLine = Populate_TMS_CNPreDeliveryLine(typConnection.dbcConnector.GetDataSet(sSqlSelect), typConnection)

        Catch oEX As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                             oEX,
                                             MsgBoxStyle.Critical)
        End Try

    End Function

End Class
