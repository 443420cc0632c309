Imports System.Reflection

Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Holds only shared functions that build SQL text for the FMS_ReplacementDetail table, run it
''' through typConnection.dbcConnector, and map result rows onto cls_FMS_ReplacementDetail; every
''' error goes to typConnection.chlHandler.Err_Handler.
''' </summary>
Public Class clsFMS_ReplacementDetail
    ''' <summary>
    ''' Copies row lRow of the first table into a new object; when bAllDetails is set, it also reads
    ''' the three joined columns that GetSQL_FMS_ReplacementDetail adds under the same flag.
    ''' </summary>
    Public Shared Function Populate_FMS_ReplacementDetail(ByVal dtsDataset As DataSet, _
                                 ByVal typConnection As clsConnectionVars, _
                                 Optional ByVal lRow As Long = 0, _
                                 Optional ByVal bAllDetails As Boolean = False) As cls_FMS_ReplacementDetail
        ' Created before the Try, so the caller always gets an object back, even when an error
        ' leaves some fields at their defaults.
        Dim typFMS_ReplacementDetail As New cls_FMS_ReplacementDetail
        Try
            ' Only the Error and False results are handled; any other result skips mapping and
            ' returns the fresh object with ID 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' A row index past the end throws, and the Catch below handles it; the default
                    ' of 0 takes the first row of a multi-row result.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' ID through UserID are read with no DBNull check, so those columns must
                        ' hold values; a null throws, and the fields after it keep their defaults.
                        typFMS_ReplacementDetail.ID = .Item("ID")
                        typFMS_ReplacementDetail.InvoiceID = .Item("InvoiceID")
                        typFMS_ReplacementDetail.OrigInvoiceID = .Item("OrigInvoiceID")
                        typFMS_ReplacementDetail.OrigUpdated = .Item("OrigUpdated")
                        typFMS_ReplacementDetail.ReasonID = .Item("ReasonID")
                        typFMS_ReplacementDetail.UserID = .Item("UserID")
                        ' When ReplacementDate is null, the field keeps DateTime's default, which
                        ' UpdateFMS_ReplacementDetail would later write back through Date2SQL.
                        If Not IsDBNull(.Item("ReplacementDate")) Then typFMS_ReplacementDetail.ReplacementDate = .Item("ReplacementDate")
                        ' These aliases exist only in the SELECT built with bAllDetails = True, so
                        ' the flag must match the one used to build the query.
                        If bAllDetails Then
                            If Not IsDBNull(.Item("ReplInvoiceNo")) Then typFMS_ReplacementDetail._ReplInvoiceNo = .Item("ReplInvoiceNo")
                            If Not IsDBNull(.Item("OrigInvoiceNo")) Then typFMS_ReplacementDetail._OrigInvoiceNo = .Item("OrigInvoiceNo")
                            If Not IsDBNull(.Item("ReasonDesc")) Then typFMS_ReplacementDetail._ReasonDesc = .Item("ReasonDesc")
                        End If
                    End With
            End Select
        Catch ex As Exception
            ' Reached for conversion errors and bad row indexes alike; the partly filled object is
            ' still returned.
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_ReplacementDetail
    End Function

    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_FMS_ReplacementDetail as a single statement, outside any
    ''' transaction, and returns the connector's success flag.
    ''' </summary>
    Public Shared Function UpdateFMS_ReplacementDetail(ByVal typFMS_ReplacementDetail As cls_FMS_ReplacementDetail, _
                                  ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRes As Boolean = False

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_FMS_ReplacementDetail(typFMS_ReplacementDetail, typConnection)
            bRes = typConnection.dbcConnector.ExecSQL(strSQL)
            ' A False result from ExecSQL is reported here; an exception is reported by the Catch
            ' instead, and both cases return False.
            If Not bRes Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' With bWithinTxn = False this call owns the transaction: it begins, commits or rolls back.
    ''' With True, the caller must begin the transaction first and then commit or roll back, and a
    ''' False result is not reported here.
    ''' </summary>
    Public Shared Function InsertFMS_ReplacementDetail(ByVal typFMS_ReplacementDetail As cls_FMS_ReplacementDetail, _
                                  ByVal typConnection As clsConnectionVars, _
                                  Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bRes As Boolean = False

        Try
            Dim strSQL As String = ""
            ' Begins the transaction before the insert, so the insert and both invoice updates
            ' commit or roll back together.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_FMS_ReplacementDetail(typFMS_ReplacementDetail, typConnection)
            ' Uses ExecTransaction rather than ExecSQL so the statement runs inside the
            ' transaction begun above or by the caller.
            bRes = typConnection.dbcConnector.ExecTransaction(strSQL)
            'If ok then get the new ID
            If bRes Then
                With typFMS_ReplacementDetail
                    ' Identity is read straight after the insert on the same connection, so the
                    ' object's ID comes from the database, not from the caller.
                    .ID = typConnection.dbcConnector.Identity
                    ' Links both invoices to the new detail in one batch, for example ID 57,
                    ' InvoiceID 10 and OrigInvoiceID 4 give two UPDATEs that set
                    ' ReplacementDetailID = 57 on invoices 10 and 4; the leading space in each
                    ' statement keeps them apart.
                    strSQL = GetSQL_UpdateInvoice(.InvoiceID, .ID, typConnection)
                    strSQL += GetSQL_UpdateInvoice(.OrigInvoiceID, .ID, typConnection)
                    bRes = typConnection.dbcConnector.ExecTransaction(strSQL)
                End With
            End If
            ' If the insert or the invoice updates fail, bRes stays False, so the commit is
            ' skipped and the rollback runs.
            If Not bWithinTxn Then
                If bRes Then
                    bRes = typConnection.dbcConnector.CommitTransaction()
                End If
                ' Also covers a failed commit, because bRes then holds CommitTransaction's result.
                If Not bRes Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Column values are joined in unquoted, so every value must be numeric. UserID comes from the
    ''' handler's current user and ReplacementDate from the server's getdate(), so the object's own
    ''' UserID and ReplacementDate are not used for an insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_ReplacementDetail(ByVal typFMS_ReplacementDetail As cls_FMS_ReplacementDetail, _
                                         ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typFMS_ReplacementDetail
                strSQL = " INSERT INTO [FMS_ReplacementDetail] "
                strSQL += " ( "
                strSQL += "  [InvoiceID] "
                strSQL += ", [OrigInvoiceID] "
                strSQL += ", [OrigUpdated] "
                strSQL += ", [ReasonID] "
                strSQL += ", [UserID] "
                strSQL += ", [ReplacementDate] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                strSQL += "  " & .InvoiceID
                strSQL += ", " & .OrigInvoiceID
                strSQL += ", " & .OrigUpdated
                strSQL += ", " & .ReasonID
                strSQL += ", " & typConnection.chlHandler.UserID
                strSQL += ", getdate() "
                strSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the result is a call to LogCriticalError that names this method, not a
            ' partial statement, so a caller that runs the text logs the failure instead of
            ' running broken SQL.
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Unlike the insert, this writes the object's own UserID and ReplacementDate, and it matches
    ''' the row by ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_ReplacementDetail(ByVal typFMS_ReplacementDetail As cls_FMS_ReplacementDetail, _
                                         ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_ReplacementDetail
                strSQL = " UPDATE [FMS_ReplacementDetail] "
                strSQL += " SET "
                strSQL += "  [InvoiceID] = " & .InvoiceID
                strSQL += ", [OrigInvoiceID] = " & .OrigInvoiceID
                strSQL += ", [OrigUpdated] = " & .OrigUpdated
                strSQL += ", [ReasonID] = " & .ReasonID
                strSQL += ", [UserID] = " & .UserID
                ' Date2SQL formats the date for the SQL text; the other values here are numbers
                ' and are joined in unquoted.
                strSQL += ", [ReplacementDate] = " & typConnection.dbcConnector.Date2SQL(.ReplacementDate)
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL += CStr(.ID)

            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE by ID only; no method in this class runs it, so the caller chooses whether
    ''' to run it in a transaction.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_ReplacementDetail(ByVal typFMS_ReplacementDetail As cls_FMS_ReplacementDetail, _
                                          ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [FMS_ReplacementDetail] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typFMS_ReplacementDetail.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended as-is after the FROM and JOIN clauses, so it must supply its own
    ''' leading space and keyword, as " WHERE ..." in the ID overload below; an empty string selects
    ''' every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_ReplacementDetail(ByVal typConnection As clsConnectionVars,
                                    Optional ByVal sCondition As String = "",
                                    Optional ByVal bAllDetails As Boolean = False) As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            ' Columns are qualified with the table name because the joined tables also have an ID
            ' column, which would make a bare [ID] ambiguous.
            sSQL += "  [FMS_ReplacementDetail].[ID] "
            sSQL += ", [FMS_ReplacementDetail].[InvoiceID] "
            sSQL += ", [FMS_ReplacementDetail].[OrigInvoiceID] "
            sSQL += ", [FMS_ReplacementDetail].[OrigUpdated] "
            sSQL += ", [FMS_ReplacementDetail].[ReasonID] "
            sSQL += ", [FMS_ReplacementDetail].[UserID] "
            sSQL += ", [FMS_ReplacementDetail].[ReplacementDate] "
            If bAllDetails Then
                ' These aliases, and ReasonDesc below, are the names
                ' Populate_FMS_ReplacementDetail reads when bAllDetails is set.
                sSQL += ", [ReplInvoice].[InvoiceNo] AS ReplInvoiceNo "
                sSQL += ", [OrigInvoice].[InvoiceNo] AS OrigInvoiceNo "
                sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ReplReason", "ReplReason_ML", "ReasonDesc")
            End If
            sSQL += " FROM [FMS_ReplacementDetail] "
            If bAllDetails Then
                ' LEFT JOINs keep the detail row even when an invoice or reason is missing; the
                ' missing values come back as NULL, which Populate skips.
                sSQL += " LEFT JOIN FMS_InvoiceHeader AS ReplInvoice ON ReplInvoice.ID = FMS_ReplacementDetail.InvoiceID "
                sSQL += " LEFT JOIN FMS_InvoiceHeader AS OrigInvoice ON OrigInvoice.ID = FMS_ReplacementDetail.OrigInvoiceID "
                sSQL += " LEFT JOIN Param AS ReplReason ON ReplReason.ID = FMS_ReplacementDetail.ReasonID "
                sSQL += " LEFT JOIN Param_ML AS ReplReason_ML "
                ' Matches reason text only for the handler's current language, so a reason with no
                ' text in that language still returns its row.
                sSQL += "     ON ReplReason_ML.ParamID = ReplReason.ID AND ReplReason_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            End If
            ' Conditions on joined tables, such as ReplInvoice, work only when bAllDetails is
            ' True, because the joins exist only then.
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Sets the back-reference from an invoice header to a replacement detail;
    ''' InsertFMS_ReplacementDetail calls it once for the new invoice and once for the original.
    ''' </summary>
    Public Shared Function GetSQL_UpdateInvoice(ByVal lInvoiceID As Long, ByVal lReplacementID As Long, _
                                   ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            sSql = " UPDATE [FMS_InvoiceHeader] "
            sSql += " SET "
            sSql += "  [ReplacementDetailID] = " & lReplacementID
            sSql += " WHERE [ID] = " & lInvoiceID
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql
    End Function


    ''' <summary>
    ''' Wraps the ID in a WHERE clause and calls the String overload; which overload runs depends on
    ''' whether a Long or a String is passed.
    ''' </summary>
    Public Shared Function GetFMS_ReplacementDetail(ByVal lFMS_ReplacementDetailID As Long, ByVal typConnection As clsConnectionVars, _
                                          Optional ByVal bAllDetails As Boolean = False) As cls_FMS_ReplacementDetail
        Dim typFMS_ReplacementDetail As New cls_FMS_ReplacementDetail

        Try
            typFMS_ReplacementDetail = GetFMS_ReplacementDetail(" WHERE [FMS_ReplacementDetail].[ID] = " & lFMS_ReplacementDetailID, typConnection, bAllDetails)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_ReplacementDetail
    End Function

    ''' <summary>
    ''' Maps only the first row of the result, even when sSearchClause matches several.
    ''' </summary>
    Public Shared Function GetFMS_ReplacementDetail(ByVal sSearchClause As String, _
                                         ByVal typConnection As clsConnectionVars, _
                                         Optional ByVal bAllDetails As Boolean = False) As cls_FMS_ReplacementDetail
        Dim typFMS_ReplacementDetail As New cls_FMS_ReplacementDetail

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_FMS_ReplacementDetail(typConnection, sSearchClause, bAllDetails)
            ' The skipped argument is lRow, so it takes its default of 0; bAllDetails is passed to
            ' both the SQL builder and the mapper so the columns they use match.
            typFMS_ReplacementDetail = Populate_FMS_ReplacementDetail(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, , bAllDetails)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_ReplacementDetail
    End Function

End Class

''' <summary>
''' Fields without an underscore map to table columns and are written by insert and update; fields
''' with an underscore are filled only from joined lookups and are never written back.
''' </summary>
Public Class cls_FMS_ReplacementDetail
    Public ID As Long
    Public InvoiceID As Long
    Public OrigInvoiceID As Long
    ''' <summary>
    ''' Starts at No, so a new object inserted without setting this field stores No.
    ''' </summary>
    Public OrigUpdated As YesNoType = YesNoType.No
    Public ReasonID As Long
    Public UserID As Long
    Public ReplacementDate As DateTime

    ''' <summary>
    ''' Stays Nothing unless the object was loaded with bAllDetails = True and the joined invoice
    ''' row exists.
    ''' </summary>
    Public _ReplInvoiceNo As String
    Public _OrigInvoiceNo As String
    Public _ReasonDesc As String

    Public _Message As String
End Class
