' Keeps consolidated charge headers in WMS_ConsolCharge and builds their child rows from customer
' and stock orders of one principal and warehouse within a date range. Insert, update and cancel
' each run inside one database transaction; the generate and clear helpers only add statements to
' that open transaction and never commit or roll back themselves. Generating runs four SQL
' builders twice: once to list the distinct documents, and once as an INSERT...SELECT that sums
' quantities into WMS_ConsolChargeSummary. After that it links each document and advances its
' financial status. Clearing reverses those status changes and deletes the child rows, which makes
' regeneration and cancellation possible.
Option Strict Off
Option Explicit On
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports CommonLibrary
Imports ICS_Enums
Imports ManageParameters

''' <summary>
''' All data members are Shared and take an explicit clsConnectionVars, so no state is kept between
''' calls. The one instance member, GetDetails, serves the AdvancedTextBox lookup and uses the
''' handler's own DatabaseObject instead.
''' </summary>
Public Class clsWMSConsolCharge
    Implements AdvancedTextBox.iGetDetails

#Region "Select Functions"
    ''' <summary>
    ''' Maps row lRow of the first table (row 0 by default) onto a new object. When the dataset is
    ''' empty or an error occurs, the object is returned just as it was constructed, so callers
    ''' cannot tell "not found" from "failed" by the return value alone.
    ''' </summary>
    Public Shared Function Populate_WMS_ConsolCharge(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_ConsolCharge
        Dim typWMS_ConsolCharge As New cls_WMS_ConsolCharge
        Try
            ' DatasetIsEmpty returns one of three states. False means rows are present, True means
            ' no rows, and Error means the query failed. Only False fills the object.
            Dim tefState As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tefState <> DBConnector.TrueFalseErrorType.Error Then
                If tefState = DBConnector.TrueFalseErrorType.False Then
                    ' An lRow past the last row throws here, and the Catch reports it.
                    Dim dtrRecord As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    typWMS_ConsolCharge.ID = dtrRecord("ID")
                    typWMS_ConsolCharge.ChargeNo = dtrRecord("ChargeNo").ToString
                    ' Only the four date columns are guarded against DBNull, and they keep their
                    ' constructed value when null. A DBNull in any other column makes the
                    ' late-bound assignment throw, and the Catch handles it.
                    If Not IsDBNull(dtrRecord("FromDate")) Then typWMS_ConsolCharge.FromDate = dtrRecord("FromDate")
                    If Not IsDBNull(dtrRecord("ToDate")) Then typWMS_ConsolCharge.ToDate = dtrRecord("ToDate")
                    typWMS_ConsolCharge.PrincipalID = dtrRecord("PrincipalID")
                    typWMS_ConsolCharge.WarehouseID = dtrRecord("WarehouseID")
                    typWMS_ConsolCharge.ServiceChargeID = dtrRecord("ServiceChargeID")
                    If Not IsDBNull(dtrRecord("DateEntered")) Then typWMS_ConsolCharge.DateEntered = dtrRecord("DateEntered")
                    typWMS_ConsolCharge.EnteredByID = dtrRecord("EnteredByID")
                    If Not IsDBNull(dtrRecord("LastUpdated")) Then typWMS_ConsolCharge.LastUpdated = dtrRecord("LastUpdated")
                    typWMS_ConsolCharge.LastUserID = dtrRecord("LastUserID")
                    typWMS_ConsolCharge.ChargeTotal = dtrRecord("ChargeTotal")
                    dtrRecord = Nothing

                End If
            Else
                ' This reports the connector's stored exception from the failed query, not a local
                ' exception.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        ' The return happens after the Try, so a partly filled object can come back if an
        ' assignment throws part way through.
        Return typWMS_ConsolCharge
    End Function


#End Region

#Region "Update Functions"

    ''' <summary>
    ''' Saves the header and can rebuild its children. With bWithinTxn True the caller owns the
    ''' transaction: this method neither begins, commits nor rolls back, and a False result leaves
    ''' the rollback to the caller. With bIsRegenerate True the old child rows are cleared and
    ''' generated again from the header's saved principal, warehouse and dates.
    ''' </summary>
    Public Shared Function UpdateWMS_ConsolCharge(ByVal typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars _
                                          , Optional ByVal bWithinTxn As Boolean = False, Optional ByVal bIsRegenerate As Boolean = False) As Boolean
        ' The function name serves as the running success flag. Each later step runs only while it
        ' is still True.
        UpdateWMS_ConsolCharge = False
        Try
            Dim strSQL As String = ""

            ' Inside a caller's transaction the flag starts True, so the UPDATE runs without
            ' opening a second transaction.
            If bWithinTxn Then
                UpdateWMS_ConsolCharge = True
            Else
                UpdateWMS_ConsolCharge = typConnection.dbcConnector.BeginTransaction
            End If

            ' The UPDATE goes first, so the regenerate step reads the new PrincipalID,
            ' WarehouseID, FromDate and ToDate from the object when it rebuilds its queries.
            If UpdateWMS_ConsolCharge Then
                strSQL = GetSQL_Update_WMS_ConsolCharge(typWMS_ConsolCharge, typConnection)
                UpdateWMS_ConsolCharge = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' Clearing must come before generating. The clear step returns the orders linked to
            ' this charge to their earlier financial status, so the document search, which needs
            ' that status, can find them again.
            If bIsRegenerate And UpdateWMS_ConsolCharge Then
                UpdateWMS_ConsolCharge = ClearConsolChargeRecords(typWMS_ConsolCharge, typConnection)
                If UpdateWMS_ConsolCharge Then
                    UpdateWMS_ConsolCharge = GenerateConsolCharge(typWMS_ConsolCharge, typConnection)
                End If
            End If

            ' Commit and rollback apply only to a transaction this call opened. A failed commit
            ' also falls through to the rollback block below.
            If bWithinTxn = False Then
                If UpdateWMS_ConsolCharge = True Then
                    UpdateWMS_ConsolCharge = typConnection.dbcConnector.CommitTransaction
                End If

                ' On any failed step, the whole transaction is undone, so the header UPDATE is
                ' never kept without its regenerated children.
                If UpdateWMS_ConsolCharge = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Insert Functions"

    ''' <summary>
    ''' Creates the header, reads back its identity, and generates its children, all in one
    ''' transaction. On success only ID is copied back to the object; ChargeNo stays as it was in
    ''' memory, even though the database row gets the generated number.
    ''' </summary>
    Public Shared Function InsertWMS_ConsolCharge(ByVal typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As Boolean
        InsertWMS_ConsolCharge = False
        Try
            Dim strSQL As String = ""

            ' The INSERT built below refers to @ChargeNo, so this DECLARE must come first in the
            ' same batch. The text from GenerateNumber is wrapped in parentheses and assigned, so
            ' it has to be a single scalar SQL expression.
            strSQL = "DECLARE @ChargeNo AS Varchar(50) " & vbNewLine
            strSQL = strSQL & " SET @ChargeNo = (" & clsCommonFunctions.GenerateNumber("WMS_CONSOL_CHARGE", typConnection, "", "", False, "", 0, False) & ")"

            ' The transaction opens before anything runs. The numbering, the INSERT and every
            ' generated child row therefore commit or roll back together.
            InsertWMS_ConsolCharge = typConnection.dbcConnector.BeginTransaction
            If InsertWMS_ConsolCharge Then
                strSQL = strSQL & GetSQL_Insert_WMS_ConsolCharge(typWMS_ConsolCharge, typConnection)
                InsertWMS_ConsolCharge = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' The ID must be set before GenerateConsolCharge, because both the summary INSERT and
            ' the document links write this ID as their ConsolChargeID.
            If InsertWMS_ConsolCharge Then
                typWMS_ConsolCharge.ID = typConnection.dbcConnector.Identity
            End If

            ' If no qualifying documents exist, or any of them is locked, generation returns
            ' False. The new header is then rolled back too, so an empty charge is never saved.
            If InsertWMS_ConsolCharge Then
                InsertWMS_ConsolCharge = GenerateConsolCharge(typWMS_ConsolCharge, typConnection)
            End If

            If InsertWMS_ConsolCharge = True Then
                InsertWMS_ConsolCharge = typConnection.dbcConnector.CommitTransaction
            End If

            ' This single block covers failure at any stage: the transaction begin, the INSERT,
            ' generation or the commit.
            If InsertWMS_ConsolCharge = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clearing the stored exception keeps it from being reported again by a later,
                ' unrelated call.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch exError As Exception
            ' An exception can come before BeginTransaction, for example while GenerateNumber
            ' builds its text, and the rollback is still called in that case.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                exError, MsgBoxStyle.Critical)

        End Try
    End Function

#End Region

#Region "Cancel Functions"

    ''' <summary>
    ''' Deletes a charge and undoes its effect on orders. This is refused while the record is locked
    ''' or once ServiceChargeID is above zero. Both refusals show a message and return False before
    ''' any transaction is opened.
    ''' </summary>
    Public Shared Function CancelWMS_ConsolCharge(lConsolChargeID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            CancelWMS_ConsolCharge = False
            Dim strSQL As String = ""
            Dim strLockedBy As String = ""
            ' The lock type is the parameter ID that GetParamID returns for RECORD_LOCK_TYPE with
            ' NumField1 202. A result of True or Error both count as blocked; only False lets the
            ' cancel go on.
            If clsRecordLock.CheckLock(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, 202, SearchParam_SortByTypes.ID), _
                                      lConsolChargeID, False, typConnection, strLockedBy, "", 0) <> DBConnector.TrueFalseErrorType.False Then
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, strLockedBy)
                CancelWMS_ConsolCharge = False
                Exit Function
            End If

            ' The record is reloaded from the database by ID, so the ServiceChargeID test and the
            ' clearing both use stored values.
            Dim typWMS_ConsolCharge As cls_WMS_ConsolCharge = GetWMS_ConsolCharge(lConsolChargeID, typConnection)
            ' A positive ServiceChargeID blocks the cancel. Zero or a negative value lets it go
            ' on.
            If typWMS_ConsolCharge.ServiceChargeID > 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsWMSConsolCharge_3", MsgBoxStyle.Exclamation)
                Return False
            End If

            ' The clear and the delete share this transaction, so the orders never return to their
            ' earlier status without the header being removed, and the header is never removed
            ' without them.
            CancelWMS_ConsolCharge = typConnection.dbcConnector.BeginTransaction

            If CancelWMS_ConsolCharge Then
                ' Child rows must go before the header, because clearing finds the orders to
                ' revert through the WMS_ConsolChargeDoc rows that carry this ID.
                CancelWMS_ConsolCharge = ClearConsolChargeRecords(typWMS_ConsolCharge, typConnection)
            End If

            If CancelWMS_ConsolCharge Then
                strSQL = GetSQL_Delete_WMS_ConsolCharge(typWMS_ConsolCharge, typConnection)
                CancelWMS_ConsolCharge = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If CancelWMS_ConsolCharge = True Then
                CancelWMS_ConsolCharge = typConnection.dbcConnector.CommitTransaction
            End If

            ' As in the insert, any failed step, including the commit, lands here.
            If CancelWMS_ConsolCharge = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch exError As Exception
            ' CancelWMS_ConsolCharge is set to False here, so an exception always gives False,
            ' even if a step before it had set the flag to True.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                  exError, MsgBoxStyle.Critical)
            CancelWMS_ConsolCharge = False
        End Try

    End Function
#End Region

#Region "SQL Functions"

    Public Shared Function GetSQL_Insert_WMS_ConsolCharge(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_WMS_ConsolCharge = ""
        Try

            Dim typRecord As cls_WMS_ConsolCharge = typWMS_ConsolCharge
            'Begin the SQL statement.
            GetSQL_Insert_WMS_ConsolCharge = " INSERT INTO [WMS_ConsolCharge] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & " ( "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & "  [ChargeNo] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", [FromDate] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", [ToDate] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", [PrincipalID] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", [WarehouseID] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", [ServiceChargeID] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", [DateEntered] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", [EnteredByID] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", [LastUpdated] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", [LastUserID] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", [ChargeTotal] "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & " ) "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & " VALUES "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & " ( "
            ' This refers to the batch variable, not a literal, so the statement fails if it runs
            ' on its own.
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & " @ChargeNo "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", " & typConnection.dbcConnector.Date2SQL(typRecord.FromDate)
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", " & typConnection.dbcConnector.Date2SQL(typRecord.ToDate)
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", " & typRecord.PrincipalID
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", " & typRecord.WarehouseID
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", " & typRecord.ServiceChargeID
            ' Creation and last-update times both come from the database server's clock, and both
            ' user columns take the current handler's UserID.
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", GetDate() "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", " & typConnection.chlHandler.UserID
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", getdate() "
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", " & typConnection.chlHandler.UserID
            ' Invariant formatting keeps the decimal point as "." under every Windows locale. For
            ' example, 1234.5 is written as 1234.5 rather than 1234,5, which SQL would read as two
            ' values.
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & ", " & Convert.ToString(typRecord.ChargeTotal, System.Globalization.CultureInfo.InvariantCulture)
            GetSQL_Insert_WMS_ConsolCharge = GetSQL_Insert_WMS_ConsolCharge & " ) "

            typRecord = Nothing
        Catch exError As Exception
            ' When building fails, the caller gets this procedure call in place of the statement.
            ' Executing that text runs the logging procedure instead of the intended change.
            GetSQL_Insert_WMS_ConsolCharge = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                  exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row whose ID matches the object. ChargeNo is written
    ''' back from the object, so it must hold the stored number, not a blank value.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ConsolCharge(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_WMS_ConsolCharge = ""
        Try

            Dim typRecord As cls_WMS_ConsolCharge = typWMS_ConsolCharge
            'Begin the SQL statement.
            GetSQL_Update_WMS_ConsolCharge = " UPDATE [WMS_ConsolCharge] "
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & " SET "
            ' ChargeNo is the only string column, so it is the only one passed through Str2SQL.
            ' The numeric IDs are concatenated as they are.
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & "  [ChargeNo] = " & typConnection.dbcConnector.Str2SQL(typRecord.ChargeNo)
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & ", [FromDate] = " & typConnection.dbcConnector.Date2SQL(typRecord.FromDate)
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & ", [ToDate] = " & typConnection.dbcConnector.Date2SQL(typRecord.ToDate)
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & ", [PrincipalID] = " & typRecord.PrincipalID
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & ", [WarehouseID] = " & typRecord.WarehouseID
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & ", [ServiceChargeID] = " & typRecord.ServiceChargeID
            'DateEntered
            'EnteredByID
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & ", [LastUpdated] = getdate() "
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & ", [LastUserID] = " & typConnection.chlHandler.UserID
            ' This uses the same invariant formatting as the insert, so the SQL number never
            ' carries a locale comma.
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & ", [ChargeTotal] = " & Convert.ToString(typRecord.ChargeTotal, System.Globalization.CultureInfo.InvariantCulture)
            ' The row is matched by ID alone. An object whose ID was never set from the database
            ' matches whatever row has the constructed default value, or none.
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & " WHERE "
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & " [ID] "
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & " = "
            GetSQL_Update_WMS_ConsolCharge = GetSQL_Update_WMS_ConsolCharge & typRecord.ID

            typRecord = Nothing

        Catch exError As Exception
            GetSQL_Update_WMS_ConsolCharge = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                  exError, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Removes only the header row. Cancel must clear the summary rows, the document rows and the
    ''' order statuses first.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ConsolCharge(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_WMS_ConsolCharge = ""
        Try
            GetSQL_Delete_WMS_ConsolCharge = " DELETE [WMS_ConsolCharge] "
            GetSQL_Delete_WMS_ConsolCharge = GetSQL_Delete_WMS_ConsolCharge & " WHERE "
            GetSQL_Delete_WMS_ConsolCharge = GetSQL_Delete_WMS_ConsolCharge & " [ID] = " & typWMS_ConsolCharge.ID

        Catch exError As Exception
            GetSQL_Delete_WMS_ConsolCharge = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                  exError, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended straight after the FROM clause with no separator added, so it must
    ''' start with a space and its own keyword, such as " WHERE ...". An empty string selects every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ConsolCharge(ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal sCondition As String = "") As String
        GetSQL_WMS_ConsolCharge = ""
        Try
            GetSQL_WMS_ConsolCharge = " SELECT "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & "  [ID] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & ", [ChargeNo] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & ", [FromDate] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & ", [ToDate] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & ", [PrincipalID] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & ", [WarehouseID] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & ", [ServiceChargeID] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & ", [DateEntered] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & ", [EnteredByID] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & ", [LastUpdated] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & ", [LastUserID] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & ", [ChargeTotal] "
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & " FROM [WMS_ConsolCharge] "
            ' The column names selected above are the ones Populate_WMS_ConsolCharge reads by
            ' name, so renaming one here means renaming it there too.
            GetSQL_WMS_ConsolCharge = GetSQL_WMS_ConsolCharge & sCondition
        Catch exError As Exception
            GetSQL_WMS_ConsolCharge = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                  exError, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and calls the string overload. Because the argument is now a
    ''' String, overload resolution picks the other version, not this one again.
    ''' </summary>
    Public Overloads Shared Function GetWMS_ConsolCharge(ByVal lWMS_ConsolChargeID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_ConsolCharge
        GetWMS_ConsolCharge = New cls_WMS_ConsolCharge
        Try
            GetWMS_ConsolCharge = GetWMS_ConsolCharge(" WHERE [ID] = " & lWMS_ConsolChargeID, typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Any matching row set is accepted, but only its first row is mapped, so a clause that matches
    ''' several charges quietly yields the first one the database returns.
    ''' </summary>
    Public Overloads Shared Function GetWMS_ConsolCharge(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_ConsolCharge

        GetWMS_ConsolCharge = New cls_WMS_ConsolCharge
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_WMS_ConsolCharge(typConnection, sSearchClause)
            ' No matching row gives back an object just as it was constructed, with no error
            ' raised.
            GetWMS_ConsolCharge = Populate_WMS_ConsolCharge(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

            ' The debtor lookup runs only for a positive PrincipalID, so an empty result or a zero
            ' principal never triggers it.
            If GetWMS_ConsolCharge.PrincipalID > 0 Then
                GetWMS_ConsolCharge._DebtorID = clsPrincipal.GetDebtorID(GetWMS_ConsolCharge.PrincipalID, typConnection)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                               exError, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Generate Consol Charge"
    ''' <summary>
    ''' Fills the child records of a charge whose ID is already set, inside the caller's open
    ''' transaction. First it finds the distinct documents, then refuses if none exist or any is
    ''' locked. If they pass, it writes the grouped summary and links each document, then advances
    ''' each document's financial status. It returns False on any failure and relies on the caller
    ''' to roll back the rows it has already written.
    ''' </summary>
    Public Shared Function GenerateConsolCharge(ByVal typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""

            Dim dtsFindDocsToInclude As DataSet
            Dim lCustomerOrderRecordLockType As Long
            Dim lStockOrderRecordLockType As Long
            Dim lRecordLockType As Long
            Dim strLockedBy As String = ""
            Dim strReference As String = ""
            Dim strDocuments As String = ""
            Dim bOK As Boolean

            ' A single object is reused for every document: its three fields are overwritten on
            ' each pass before the insert.
            Dim typConsolChargeDoc As New cls_WMS_ConsolChargeDoc

            ' The document list is read with GetDataSet before any writes. Locks are checked on
            ' the whole set, so a single locked document stops everything with nothing written.
            strSQL = GetSQL_FindDocumentsToInclude(typWMS_ConsolCharge, typConnection)
            dtsFindDocsToInclude = typConnection.dbcConnector.GetDataSet(strSQL)
            ' Error, True and False here mean query failed, no rows and rows found. Only the last
            ' goes on to the lock checks.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFindDocsToInclude)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ' This case is the empty period. Without it, an empty header would be saved with
                ' no documents or summary rows.
                Case DBConnector.TrueFalseErrorType.True
                    'No Documents can be found! Spit an error message out.
                    typConnection.chlHandler.MLMsg_Handler("clsWMSConsolCharge_1", MsgBoxStyle.Exclamation)
                    Return False

                Case Else
                    'Check for documents that are currently locked.  If they are, spit out an error message.

                    lCustomerOrderRecordLockType = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", _
                                                                                               SearchParam_Types.NumField1, _
                                                                                               33, _
                                                                                               SearchParam_SortByTypes.ID))

                    ' The two lock types are parameter IDs looked up once before the loop, with
                    ' NumField1 values 33 and 59, and shared by every row of the matching document
                    ' type.
                    lStockOrderRecordLockType = Val(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", _
                                                                                               SearchParam_Types.NumField1, _
                                                                                               59, _
                                                                                               SearchParam_SortByTypes.ID))
                    ' DocumentType is "1" for rows from the customer order queries and "2" for
                    ' rows from the stock order queries, which are the only values the document
                    ' query produces.
                    For Each typDocument As DataRow In dtsFindDocsToInclude.Tables(0).Rows
                        Select Case typDocument("DocumentType").ToString
                            Case "1"
                                lRecordLockType = lCustomerOrderRecordLockType
                            Case "2"
                                lRecordLockType = lStockOrderRecordLockType
                        End Select

                        ' Every document is checked even after one is found locked, so the message
                        ' lists all blocking documents at once.
                        If clsRecordLock.CheckLock(lRecordLockType, typDocument("DocumentID"), False, typConnection, _
                                              strLockedBy, "", 0) <> DBConnector.TrueFalseErrorType.False Then
                            ' Each entry shows the text that GetValue returns for the row's
                            ' DocumentType under WMS_DOCUMENT_TYPE, followed by the lock holder.
                            strReference = clsParamVar.GetValue(typConnection, "WMS_DOCUMENT_TYPE", _
                                                              ReturnTypes.ID, _
                                                              Val(typDocument("DocumentType").ToString), _
                                                              ReturnTypes.Value, False, False)
                            'Build up a string for the error message. List each document number that's locked.
                            strDocuments = strDocuments & vbTab & strReference & " locked by " & strLockedBy & vbNewLine
                        End If
                    Next

                    If strDocuments <> "" Then
                        ' vbNewLine is two characters, so this strips the final line break. For
                        ' example, a tab, then "X locked by Y", then CR LF, becomes the tab and "X
                        ' locked by Y".
                        strDocuments = strDocuments.Substring(0, strDocuments.Length - 2)
                        typConnection.chlHandler.MLMsg_Handler("clsWMSConsolCharge_2", MsgBoxStyle.Exclamation, strDocuments)
                        Return False
                    End If

                    ' Summaries must be written before the statuses change below. The summary
                    ' source queries select only orders still at the starting financial status, so
                    ' changing a status first would drop that order's quantities.
                    bOK = CreateChargeSummaryRecords(typWMS_ConsolCharge, typConnection)

                    If bOK Then
                        ' The loop walks the same in-memory row set used for the lock check, not a
                        ' fresh query, so it links exactly the documents that were checked.
                        For Each typDocument As DataRow In dtsFindDocsToInclude.Tables(0).Rows
                            typConsolChargeDoc.ConsolChargeID = typWMS_ConsolCharge.ID
                            typConsolChargeDoc.DocumentID = typDocument("DocumentID")
                            typConsolChargeDoc.DocumentType = typDocument("DocumentType")

                            ' The status update runs only if the link insert succeeded, so a
                            ' document's status never changes without a matching
                            ' WMS_ConsolChargeDoc row.
                            bOK = clsWMSConsolChargeDoc.InsertWMS_ConsolChargeDoc(typConsolChargeDoc, typConnection)
                            If bOK Then
                                ' Customer orders use the customer order status builder and stock
                                ' orders the stock order one, each passed the Processed and Priced
                                ' members of its own enum.
                                Select Case typConsolChargeDoc.DocumentType
                                    Case 1
                                        strSQL = clsCustomerOrder.GetSQL_Update_CustomerOrderFinStatus(typConsolChargeDoc.DocumentID, _
                                                                                      eCustOrdFinancialStatus.Processed, eCustOrdFinancialStatus.Priced, _
                                                                                      typConnection)
                                    Case 2
                                        strSQL = clsStockOrder.GetSQL_Update_StockOrderFinStatus(typConsolChargeDoc.DocumentID, _
                                                                                      eStockOrderFinStatus.Processed, eStockOrderFinStatus.Priced, _
                                                                                      typConnection)
                                End Select

                                ' Every statement goes through ExecTransaction, so it joins the
                                ' transaction the caller opened.
                                bOK = typConnection.dbcConnector.ExecTransaction(strSQL)

                            End If

                            ' The first failure stops the loop. Earlier links and status changes
                            ' stay in the open transaction until the caller rolls back.
                            If bOK = False Then
                                Exit For
                            End If

                        Next
                    End If
                    ' If CreateChargeSummaryRecords failed, the loop is skipped and this returns
                    ' False.
                    Return bOK


            End Select

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, MsgBoxStyle.Critical)
        End Try

        ' This is reached only after an exception in the Try.
        Return False

    End Function

    ''' <summary>
    ''' Lists each qualifying document once. The four sources are combined with UNION ALL, and the
    ''' outer GROUP BY then collapses repeats. For example, a customer order with three lines and
    ''' one extra charge gives four inner rows but one outer row.
    ''' </summary>
    Public Shared Function GetSQL_FindDocumentsToInclude(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As String
        GetSQL_FindDocumentsToInclude = ""
        Try

            ' UNION ALL matches columns by position. All four builders must keep the same nine
            ' columns in the same order, even though only DocumentID and DocumentType are read out
            ' here.
            GetSQL_FindDocumentsToInclude = GetSQL_FindDocumentsToInclude & "SELECT DocumentID, DocumentType FROM (" & vbNewLine
            GetSQL_FindDocumentsToInclude = GetSQL_FindDocumentsToInclude & GetSQL_CustomerOrderLines(typWMS_ConsolCharge, typConnection)
            GetSQL_FindDocumentsToInclude = GetSQL_FindDocumentsToInclude & "UNION ALL " & vbNewLine
            GetSQL_FindDocumentsToInclude = GetSQL_FindDocumentsToInclude & GetSQL_CustomerOrderExtraCharges(typWMS_ConsolCharge, typConnection)
            GetSQL_FindDocumentsToInclude = GetSQL_FindDocumentsToInclude & "UNION ALL " & vbNewLine
            GetSQL_FindDocumentsToInclude = GetSQL_FindDocumentsToInclude & GetSQL_StockOrderLines(typWMS_ConsolCharge, typConnection)
            GetSQL_FindDocumentsToInclude = GetSQL_FindDocumentsToInclude & "UNION ALL " & vbNewLine
            GetSQL_FindDocumentsToInclude = GetSQL_FindDocumentsToInclude & GetSQL_StockOrderExtraCharges(typWMS_ConsolCharge, typConnection)
            ' Each builder ends its text with vbNewLine, so the "UNION ALL" joins and this closing
            ' parenthesis land on clean boundaries.
            GetSQL_FindDocumentsToInclude = GetSQL_FindDocumentsToInclude & ") AS Lines GROUP BY DocumentID, DocumentType "

        Catch exError As Exception
            GetSQL_FindDocumentsToInclude = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 exError, MsgBoxStyle.Critical)

        End Try


    End Function

    ''' <summary>
    ''' Returns the customer order line rows that count toward a charge. Each row gives the quantity
    ''' and grouping keys for one order line with a positive charging method. The order must belong
    ''' to the charge's principal and warehouse, carry the required financial and operational
    ''' statuses, and have been despatched within the date range.
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderLines(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As String
        GetSQL_CustomerOrderLines = ""
        Try

            Dim typRecord As cls_WMS_ConsolCharge = typWMS_ConsolCharge

            GetSQL_CustomerOrderLines = " SELECT CustomerOrder.ID AS DocumentID " & vbNewLine
            ' The literal 1 marks customer orders. GenerateConsolCharge and the customer rollback
            ' query both depend on this value.
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & ", " & 1 & " AS DocumentType " & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & ", CustomerOrder.OrderNo + '-' + CustomerOrder.BackOrderNo AS DocumentNo " & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & ", Product.ProductGroupID " & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & ", CustomerOrderLine.ChargingMethodID AS ChargeTypeID " & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & ", CustomerOrderLine.ChargingUOMID AS UOMID " & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & ", CustomerOrderLine.ChargeQuantity " & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & ", CustomerOrder.ChargeZoneID " & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & ", CustomerOrder.DespatchDate AS ChargeDate " & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & " FROM " & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & " CustomerOrderLine" & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & " INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderLine.CustomerOrderID " & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & " INNER JOIN Product ON Product.ID= CustomerOrderLine.ProductID " & vbNewLine
            ' PrincipalID and WarehouseID are concatenated as numbers from the charge header.
            ' These are the same values the UPDATE saves, so regeneration follows any edit to
            ' them.
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & " WHERE CustomerOrder.PrincipalID = " & typRecord.PrincipalID & vbNewLine
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & " AND CustomerOrder.WarehouseID = " & typRecord.WarehouseID & vbNewLine
            ' Lines with a charging method of zero or less add nothing, so the lines counted here
            ' match the lines that get priced.
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & " AND CustomerOrderLine.ChargingMethodID > 0 " & vbNewLine
            ' Only orders at the ID that GetID returns for CUSTOMER_ORDER_FINANCIAL_STATUS 2
            ' qualify. The rollback query sets orders back to this same ID, which lets a cleared
            ' charge find them again.
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & " AND CustomerOrder.FinancialStatusID = " & _
                                         clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", 2, ReturnTypes.NumField1, False) & vbNewLine
            ' The IN list holds three operational status IDs from separate GetID calls, for
            ' NumField1 values 6, 9 and 7. The list's parentheses open here and close after the
            ' third value.
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & " AND CustomerOrder.OperationalStatusID IN(" & _
                                         clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 6, ReturnTypes.NumField1, False)
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & ", " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 9, ReturnTypes.NumField1, False)
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & ", " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 7, ReturnTypes.NumField1, False) & ")" & vbNewLine
            ' .Date removes the time part, so the whole first day is included. A FromDate holding
            ' 14:30 becomes 00:00 of that day.
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & " AND CustomerOrder.DespatchDate >= " & typConnection.dbcConnector.Date2SQL(typRecord.FromDate.Date) & vbNewLine
            ' The upper bound is stretched to the end of ToDate's day, so orders despatched late
            ' on the last day still count.
            GetSQL_CustomerOrderLines = GetSQL_CustomerOrderLines & " AND CustomerOrder.DespatchDate <= " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(typRecord.ToDate, typConnection)) & vbNewLine

            typRecord = Nothing
        Catch exError As Exception
            GetSQL_CustomerOrderLines = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the same columns for customer order extra charges. These rows take their product
    ''' group, charge, unit and quantity from the extra charge row instead of a product line. They
    ''' use the same principal, warehouse, status and despatch date filters as the order lines
    ''' query, so both sources cover the same orders.
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderExtraCharges(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As String
        GetSQL_CustomerOrderExtraCharges = ""
        Try

            Dim typRecord As cls_WMS_ConsolCharge = typWMS_ConsolCharge
            'Begin the SQL statement.

            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & " SELECT CustomerOrder.ID AS DocumentID " & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & ", " & 1 & " AS DocumentType " & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & ", CustomerOrder.OrderNo + '-' + CustomerOrder.BackOrderNo AS DocumentNo " & vbNewLine
            ' ProductGroupID comes from the extra charge row itself, so no Product join is needed
            ' here.
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & ", CustomerOrderExtraCharges.ProductGroupID " & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & ", CustomerOrderExtraCharges.ChargeID AS ChargeTypeID " & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & ", CustomerOrderExtraCharges.ChargeUOMID AS UOMID " & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & ", CustomerOrderExtraCharges.ChargeQuantity " & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & ", CustomerOrder.ChargeZoneID " & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & ", CustomerOrder.DespatchDate AS ChargeDate " & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & " FROM " & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & " CustomerOrderExtraCharges" & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & " INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderExtraCharges.CustomerOrderID " & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & " WHERE CustomerOrder.PrincipalID = " & typRecord.PrincipalID & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & " AND CustomerOrder.WarehouseID = " & typRecord.WarehouseID & vbNewLine
            ' Extra charges with a ChargeID of zero or less are left out, just as order lines need
            ' a positive charging method.
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & " AND CustomerOrderExtraCharges.ChargeID > 0 " & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & " AND CustomerOrder.FinancialStatusID = " & _
                                                clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", 2, ReturnTypes.NumField1, False) & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & " AND CustomerOrder.OperationalStatusID IN(" & _
                                                clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 6, ReturnTypes.NumField1, False)
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & ", " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 9, ReturnTypes.NumField1, False)
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & ", " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 7, ReturnTypes.NumField1, False) & ")" & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & " AND CustomerOrder.DespatchDate >= " & typConnection.dbcConnector.Date2SQL(typRecord.FromDate.Date) & vbNewLine
            GetSQL_CustomerOrderExtraCharges = GetSQL_CustomerOrderExtraCharges & " AND CustomerOrder.DespatchDate <= " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(typRecord.ToDate, typConnection)) & vbNewLine

            typRecord = Nothing
        Catch exError As Exception
            GetSQL_CustomerOrderExtraCharges = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns stock order line rows in the shared column order. Service fields are renamed to
    ''' ChargeTypeID, UOMID and ChargeQuantity, and the receipt date stands in as ChargeDate. The
    ''' literal 2 marks these as stock orders.
    ''' </summary>
    Public Shared Function GetSQL_StockOrderLines(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As String
        GetSQL_StockOrderLines = ""
        Try

            Dim typRecord As cls_WMS_ConsolCharge = typWMS_ConsolCharge

            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " SELECT StockOrder.ID AS DocumentID " & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & ", " & 2 & " AS DocumentType " & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & ", StockOrder.OrderNo + '-' + StockOrder.BackOrderNo AS DocumentNo " & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & ", Product.ProductGroupID " & vbNewLine
            ' These aliases must match the customer order column names, because the outer queries
            ' group and sum by name after the UNION ALL.
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & ", StockOrderLine.ServiceID AS ChargeTypeID " & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & ", StockOrderLine.ServiceUOMID AS UOMID " & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & ", StockOrderLine.ServiceQuantity AS ChargeQuantity " & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & ", StockOrder.ChargeZoneID " & vbNewLine
            ' Stock orders are dated and filtered by ReceiptDate, while customer orders use
            ' DespatchDate.
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & ", StockOrder.ReceiptDate AS ChargeDate " & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " FROM " & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " StockOrderLine" & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " INNER JOIN StockOrder ON StockOrder.ID = StockOrderLine.StockOrderID " & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " INNER JOIN Product ON Product.ID = StockOrderLine.ProductID " & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " WHERE StockOrder.PrincipalID = " & typRecord.PrincipalID & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " AND StockOrder.WarehouseID = " & typRecord.WarehouseID & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " AND StockOrderLine.ServiceID > 0 " & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " AND StockOrder.FinancialStatusID = " & _
                                        clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", 2, ReturnTypes.NumField1, False) & vbNewLine
            ' Stock orders need one status ID, from STOCK_ORDER_STATUS 2, rather than the
            ' three-value IN list used for customer orders.
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " AND StockOrder.StatusID =" & _
                                        clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 2, ReturnTypes.NumField1, False) & vbNewLine
            ' The period bounds are trimmed the same way as in the customer order builders: start
            ' of FromDate's day to end of ToDate's day.
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " AND StockOrder.ReceiptDate >= " & typConnection.dbcConnector.Date2SQL(typRecord.FromDate.Date) & vbNewLine
            GetSQL_StockOrderLines = GetSQL_StockOrderLines & " AND StockOrder.ReceiptDate <= " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(typRecord.ToDate, typConnection)) & vbNewLine

            typRecord = Nothing
        Catch exError As Exception
            GetSQL_StockOrderLines = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns stock order extra charge rows in the shared column order. Its filters match the
    ''' stock order lines query.
    ''' </summary>
    Public Shared Function GetSQL_StockOrderExtraCharges(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As String
        GetSQL_StockOrderExtraCharges = ""
        Try

            Dim typRecord As cls_WMS_ConsolCharge = typWMS_ConsolCharge
            'Begin the SQL statement.

            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & " SELECT StockOrder.ID AS DocumentID " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & ", " & 2 & " AS DocumentType " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & ", StockOrder.OrderNo + '-' + StockOrder.BackOrderNo AS DocumentNo " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & ", StockOrderExtraCharges.ProductGroupID " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & ", StockOrderExtraCharges.ChargeID AS ChargeTypeID " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & ", StockOrderExtraCharges.ChargeUOMID AS UOMID " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & ", StockOrderExtraCharges.ChargeQuantity " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & ", StockOrder.ChargeZoneID " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & ", StockOrder.ReceiptDate AS ChargeDate " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & " FROM " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & " StockOrderExtraCharges" & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & " INNER JOIN StockOrder ON StockOrder.ID = StockOrderExtraCharges.StockOrderID " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & " WHERE StockOrder.PrincipalID = " & typRecord.PrincipalID & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & " AND StockOrder.WarehouseID = " & typRecord.WarehouseID & vbNewLine
            ' Only extra charges with a positive ChargeID count.
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & " AND StockOrderExtraCharges.ChargeID > 0 " & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & " AND StockOrder.FinancialStatusID = " & _
                                            clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", 2, ReturnTypes.NumField1, False) & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & " AND StockOrder.StatusID =" & _
                                            clsParamVar.GetID(typConnection, "STOCK_ORDER_STATUS", 2, ReturnTypes.NumField1, False) & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & " AND StockOrder.ReceiptDate >= " & typConnection.dbcConnector.Date2SQL(typRecord.FromDate.Date) & vbNewLine
            GetSQL_StockOrderExtraCharges = GetSQL_StockOrderExtraCharges & " AND StockOrder.ReceiptDate <= " & typConnection.dbcConnector.Date2SQL(clsCommonFunctions.DateEndofDay(typRecord.ToDate, typConnection)) & vbNewLine

            typRecord = Nothing
        Catch exError As Exception
            GetSQL_StockOrderExtraCharges = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Writes one summary row for each distinct combination of charge type, product group, unit,
    ''' charge zone and charge date across all four sources. It adds up the quantities, all in one
    ''' INSERT...SELECT inside the open transaction.
    ''' </summary>
    Private Shared Function CreateChargeSummaryRecords(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            strSQL = " INSERT INTO [WMS_ConsolChargeSummary] "
            ' The target columns match the SELECT list below by position: the constant ID first,
            ' then the six grouped or summed values.
            strSQL = strSQL & " (ConsolChargeID, ChargeTypeID, ProductGroupID, ChargeQuantity, UOMID ,ChargeZoneID, ChargeDate) "
            ' The charge's ID is written as a literal, so it must already hold the new identity
            ' before this SQL is built.
            strSQL = strSQL & "SELECT " & typWMS_ConsolCharge.ID & " AS ConsolChargeID"
            strSQL = strSQL & " , ChargeTypeID, ProductGroupID, SUM(ChargeQuantity) AS ChargeQuantity, UOMID, ChargeZoneID, ChargeDate "
            strSQL = strSQL & " FROM ( "

            strSQL = strSQL & GetSQL_CustomerOrderLines(typWMS_ConsolCharge, typConnection)
            strSQL = strSQL & "UNION ALL " & vbNewLine
            strSQL = strSQL & GetSQL_CustomerOrderExtraCharges(typWMS_ConsolCharge, typConnection)
            strSQL = strSQL & "UNION ALL " & vbNewLine
            strSQL = strSQL & GetSQL_StockOrderLines(typWMS_ConsolCharge, typConnection)
            strSQL = strSQL & "UNION ALL " & vbNewLine
            strSQL = strSQL & GetSQL_StockOrderExtraCharges(typWMS_ConsolCharge, typConnection)
            strSQL = strSQL & " ) AS ChargeLines "
            ' For example, two source rows with the same five keys and quantities 5 and 3 become
            ' one row with quantity 8. ChargeDate is grouped exactly as stored, so any difference
            ' in the date value keeps rows apart.
            strSQL = strSQL & " GROUP BY ChargeTypeID, ProductGroupID, UOMID, ChargeZoneID, ChargeDate "
            ' An empty source produces no rows rather than an error, but GenerateConsolCharge has
            ' already refused an empty period before this is called.
            Return typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Undoes a charge's children in one batch: first the two status reverts, then the summary and
    ''' document deletes. The caller must keep this order of operations, and the reverts must stay
    ''' ahead of the deletes.
    ''' </summary>
    Private Shared Function ClearConsolChargeRecords(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            'Assign the rollback orders back to their previous status.
            strSQL = GetSQL_RollbackCustomerOrders(typWMS_ConsolCharge, typConnection) & vbNewLine
            strSQL = strSQL & GetSQL_RollbackStockOrders(typWMS_ConsolCharge, typConnection) & vbNewLine
            ' The deletes come after the reverts because both revert statements find their orders
            ' by joining on WMS_ConsolChargeDoc rows for this ID. Deleting those rows first would
            ' leave the orders at their advanced status.
            strSQL = strSQL & "DELETE FROM WMS_ConsolChargeSummary WHERE ConsolChargeID = " & typWMS_ConsolCharge.ID & vbNewLine
            strSQL = strSQL & "DELETE FROM WMS_ConsolChargeDoc WHERE ConsolChargeID = " & typWMS_ConsolCharge.ID & vbNewLine

            Return typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a T-SQL UPDATE...FROM that sets linked customer orders back to the starting financial
    ''' status ID. Only orders linked to this charge as type 1 are changed.
    ''' </summary>
    Private Shared Function GetSQL_RollbackCustomerOrders(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As String
        GetSQL_RollbackCustomerOrders = ""
        Try
            ' The new value is the same ID the customer order source queries need, so these orders
            ' become eligible again for regeneration.
            GetSQL_RollbackCustomerOrders = "UPDATE CustomerOrder SET FinancialStatusID = " & _
                                                    clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", 2, ReturnTypes.NumField1, False)
            GetSQL_RollbackCustomerOrders = GetSQL_RollbackCustomerOrders & " FROM WMS_ConsolChargeDoc "
            GetSQL_RollbackCustomerOrders = GetSQL_RollbackCustomerOrders & " INNER JOIN CustomerOrder ON CustomerOrder.ID = WMS_ConsolChargeDoc.DocumentID "
            GetSQL_RollbackCustomerOrders = GetSQL_RollbackCustomerOrders & " WHERE WMS_ConsolChargeDoc.ConsolChargeID = " & typWMS_ConsolCharge.ID
            GetSQL_RollbackCustomerOrders = GetSQL_RollbackCustomerOrders & " AND WMS_ConsolChargeDoc.DocumentType = " & 1
            ' Only orders still at the ID from CUSTOMER_ORDER_FINANCIAL_STATUS 7 are reverted. An
            ' order whose status has moved elsewhere since linking is left as it is.
            GetSQL_RollbackCustomerOrders = GetSQL_RollbackCustomerOrders & " AND CustomerOrder.FinancialStatusID = " & _
                                                                                     clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_FINANCIAL_STATUS", 7, ReturnTypes.NumField1, False)
        Catch exError As Exception
            GetSQL_RollbackCustomerOrders = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the stock order version of the revert. Stock orders linked to this charge as type 2
    ''' go back to the ID from STOCK_ORDER_FIN_STATUS 2.
    ''' </summary>
    Private Shared Function GetSQL_RollbackStockOrders(typWMS_ConsolCharge As cls_WMS_ConsolCharge, ByVal typConnection As clsConnectionVars) As String
        GetSQL_RollbackStockOrders = ""
        Try
            GetSQL_RollbackStockOrders = "UPDATE StockOrder SET FinancialStatusID = " & _
                                        clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", 2, ReturnTypes.NumField1, False)
            GetSQL_RollbackStockOrders = GetSQL_RollbackStockOrders & " FROM WMS_ConsolChargeDoc "
            GetSQL_RollbackStockOrders = GetSQL_RollbackStockOrders & " INNER JOIN StockOrder ON StockOrder.ID = WMS_ConsolChargeDoc.DocumentID "
            GetSQL_RollbackStockOrders = GetSQL_RollbackStockOrders & " WHERE WMS_ConsolChargeDoc.ConsolChargeID = " & typWMS_ConsolCharge.ID
            GetSQL_RollbackStockOrders = GetSQL_RollbackStockOrders & " AND WMS_ConsolChargeDoc.DocumentType = " & 2
            ' This condition uses the enum's Processed member as the NumField1 lookup key, so only
            ' stock orders still at that status are reverted.
            GetSQL_RollbackStockOrders = GetSQL_RollbackStockOrders & " AND StockOrder.FinancialStatusID = " & _
                                        clsParamVar.GetID(typConnection, "STOCK_ORDER_FIN_STATUS", eStockOrderFinStatus.Processed, ReturnTypes.NumField1, False)
        Catch exError As Exception
            GetSQL_RollbackStockOrders = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region


#Region "IGetDetails Implementation"
    ''' <summary>
    ''' Resolves one charge for the lookup text box. An ID search fills in ChargeNo, and a code
    ''' search fills in the ID. The method returns True only when exactly one row matches.
    ''' sDescription is always cleared, since a charge has no description column here.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements IGetDetails.GetDetails
        Try
            Dim strSQL As String
            strSQL = ""
            ' A non-ID search is wrapped as a derived table with TOP 2. Two rows are enough to
            ' tell a unique match from an ambiguous one without reading every duplicate.
            If eSearch <> eSearchField.ID Then
                strSQL = " SELECT TOP 2 * FROM ("
            End If

            strSQL = strSQL & " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [ChargeNo] "
            strSQL = strSQL & " FROM "
            strSQL = strSQL & "   [WMS_ConsolCharge] "

            Dim dtsDataSet As DataSet
            If eSearch = eSearchField.ID Then
                ' An ID lookup queries the table directly with no TOP. ID values are expected to
                ' be unique.
                strSQL = strSQL & " WHERE [WMS_ConsolCharge].[ID] = " & lID
            Else
                ' The alias on the derived table keeps the outer WHERE's column names valid.
                strSQL = strSQL & " ) As [WMS_ConsolCharge] "
                strSQL = strSQL & " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        ' Code searches compare the whole ChargeNo for equality, not a prefix, so
                        ' partial input finds nothing.
                        strSQL = strSQL & " [ChargeNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
            End If

            dtsDataSet = chlHandler.DatabaseObject.GetDataSet(strSQL)
            ' A query error is reported and gives False. No row also gives False, but without a
            ' message.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows from the TOP 2 query mean the code is shared, so nothing is filled
                    ' in and the caller gets False.
                    If dtsDataSet.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' The ByRef parameters are filled only on a unique match. On every False
                        ' path, lID and sCode keep the values the caller passed in.
                        sCode = dtsDataSet.Tables(0).Rows(0)("ChargeNo")
                        sDescription = ""
                        lID = dtsDataSet.Tables(0).Rows(0)("ID")
                        Return True
                    End If
            End Select

        Catch exError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)

        End Try
        Return False
    End Function
#End Region

End Class
