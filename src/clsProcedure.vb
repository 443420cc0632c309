Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports System.Reflection
Imports AdvancedTextBox
Imports ICS_Enums.ECommonGetDetails


''' <summary>
''' Shared data-access routines for FML_Procedure rows. The only instance member is GetDetails, for
''' the iGetDetails lookup.
''' </summary>
Public Class clsProcedure
    Implements AdvancedTextBox.iGetDetails

    ' Cache of a Procedure search clause.  To avoid repetitive calls to the DB during procedure stock checks
    Private Shared dicCachedProcedure As Dictionary(Of String, cls_FML_Procedure) = New Dictionary(Of String, cls_FML_Procedure)

#Region "Functions"

    ''' <summary>
    ''' Builds a procedure from row lRow of the first table. A database error is reported and, like
    ''' an empty dataset, returns a blank object with the class defaults. Null columns keep their
    ''' defaults. lRow is converted to Integer for the row index.
    ''' </summary>
    Public Shared Function Populate_FML_Procedure(ByVal dtsDataset As DataSet, _
                                                  ByVal typConnection As clsConnectionVars, _
                                                  Optional ByVal lRow As Long = 0) As cls_FML_Procedure

        Dim typFML_Procedure As New cls_FML_Procedure

        Try
            'populates the structure typFML_Procedure with the row lRow from the dataaset dtsDataset

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)

                Case TrueFalseErrorType.False
                    If Not dtsDataset.Tables(0).Rows(CInt(lRow)).IsNull("ID") Then typFML_Procedure.ID = CLng(dtsDataset.Tables(0).Rows(CInt(lRow))("ID"))
                    If Not dtsDataset.Tables(0).Rows(CInt(lRow)).IsNull("FormulaID") Then typFML_Procedure.FormulaID = CLng(dtsDataset.Tables(0).Rows(CInt(lRow))("FormulaID"))
                    If Not dtsDataset.Tables(0).Rows(CInt(lRow)).IsNull("DefaultEntry") Then typFML_Procedure.DefaultEntry = CType(dtsDataset.Tables(0).Rows(CInt(lRow))("DefaultEntry"), YesNoType)
                    If Not dtsDataset.Tables(0).Rows(CInt(lRow)).IsNull("IssueNo") Then typFML_Procedure.IssueNo = CInt((dtsDataset.Tables(0).Rows(CInt(lRow))("IssueNo")))
                    If Not dtsDataset.Tables(0).Rows(CInt(lRow)).IsNull("WarehouseID") Then typFML_Procedure.WarehouseID = CLng(dtsDataset.Tables(0).Rows(CInt(lRow))("WarehouseID"))
                    If Not dtsDataset.Tables(0).Rows(CInt(lRow)).IsNull("FGWarehouseID") Then typFML_Procedure.FGWarehouseID = CLng(dtsDataset.Tables(0).Rows(CInt(lRow))("FGWarehouseID"))
                    If Not dtsDataset.Tables(0).Rows(CInt(lRow)).IsNull("Notes") Then typFML_Procedure.Notes = dtsDataset.Tables(0).Rows(CInt(lRow))("Notes").ToString
                    If IsDBNull(dtsDataset.Tables(0).Rows(CInt(lRow))("LastUpdated")) = False Then typFML_Procedure.LastUpdated = CDate(dtsDataset.Tables(0).Rows(CInt(lRow))("LastUpdated"))
                    If Not dtsDataset.Tables(0).Rows(CInt(lRow)).IsNull("Active") Then typFML_Procedure.Active = CType(dtsDataset.Tables(0).Rows(CInt(lRow))("Active"), YesNoType)
                    If Not dtsDataset.Tables(0).Rows(CInt(lRow)).IsNull("Hours") Then typFML_Procedure.Hours = CDbl((dtsDataset.Tables(0).Rows(CInt(lRow))("Hours")))
                    If Not dtsDataset.Tables(0).Rows(CInt(lRow)).IsNull("OverheadHours") Then typFML_Procedure.OverheadHours = CDbl((dtsDataset.Tables(0).Rows(CInt(lRow))("OverheadHours")))
                    If Not dtsDataset.Tables(0).Rows(CInt(lRow)).IsNull("LastUpdatedByID") Then typFML_Procedure.LastUpdatedByID = CLng(dtsDataset.Tables(0).Rows(CInt(lRow))("LastUpdatedByID"))

                    ' Load the original values
                    typFML_Procedure._OrigHours = typFML_Procedure.Hours
                    typFML_Procedure._OrigOverheadHours = typFML_Procedure.OverheadHours
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typFML_Procedure

    End Function

    ''' <summary>
    ''' Saves an existing procedure. It returns True only after everything is committed. A refused
    ''' default or active change returns False before anything is written.
    ''' </summary>
    Public Shared Function UpdateFML_Procedure(ByVal typFML_Procedure As cls_FML_Procedure, _
                               ByVal typConnection As clsConnectionVars) As Boolean


        'updates the record in the db whose details match those in typFML_Procedure

        Dim bOK As Boolean = False

        Try
            Dim sSQLCmd As String = ""
            Dim dtsDataset As DataSet

            ' Catch the situation where trying to set a procedure to be default - it 
            ' should make the last used procedure default again.  If there is no procedure
            ' available, then allow it to silently go default.
            ' This code is copied on the Insert code, so if it is altered in any way, the Insert code must 
            ' be altered to be consistent.
            ' SOURCE CODE COPIED FROM HERE DOWN .........................
            If (typFML_Procedure.DefaultEntry = DBConnector.YesNoType.Yes) Or (typFML_Procedure.Active = DBConnector.YesNoType.Yes) Then

                ' Find out if the same procedure (based on entry AND INactive status) exists already
                sSQLCmd = "SELECT TOP 1 ID" & _
                      " FROM FML_Procedure" & _
                      " WHERE FormulaID = " & typFML_Procedure.FormulaID

                ' NOTE - OK to leave as the negative of the other one for YesNo Type
                ' Check the default first if it is this entry within the procedure being saved
                If typFML_Procedure.Active = DBConnector.YesNoType.Yes Then
                    ' OK, if this one is being saved as default, then the other procedure must 
                    ' be active else put this back to non-default.
                    sSQLCmd = sSQLCmd & " AND DefaultEntry = " & DBConnector.YesNoType.Yes
                Else
                    ' If trying to set this one as Active, then the other one must not be default else 
                    ' it won't allow this change to be saved
                    sSQLCmd = sSQLCmd & " AND Active = " & DBConnector.YesNoType.Yes
                End If
                ' Leaving this row out means the lookup only sees the other procedures of the same
                ' formula, so a row never blocks its own save.
                sSQLCmd = sSQLCmd & " AND ID <> " & typFML_Procedure.ID

                ' With Active set, the lookup looks for another default procedure. Otherwise (only
                ' DefaultEntry set) it looks for another active one. The cases below use literals:
                ' -1 is an error, 0 means a row was found, 1 means none was.
                dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLCmd)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case -1
                        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
                        Return False

                        ' 0 means a record was returned and should not be the default anymore
                    Case 0
                        ' If we are trying to make this one Inactive, then no worries.
                        If typFML_Procedure.Active = DBConnector.YesNoType.No Then
                            ' This is reached only when the procedure is default, is being saved
                            ' inactive, and another active procedure exists. The save is refused
                            ' with clsProcedure_2 before any transaction is opened, so nothing is
                            ' written.
                            typConnection.chlHandler.MLMsg_Handler("clsProcedure_2", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation)
                            Return False
                        End If

                        ' Another default exists. Yes keeps this one default, and the clearing
                        ' below then removes the flag from the others. No saves this one as
                        ' non-default.
                        If typConnection.chlHandler.MLMsg_Handler("clsProcedure_1", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            typFML_Procedure.DefaultEntry = DBConnector.YesNoType.Yes
                        Else
                            typFML_Procedure.DefaultEntry = DBConnector.YesNoType.No
                        End If

                        ' 1 means no record was returned and this one should be or remain default
                    Case 1
                        ' No other default was found, so this one is made default whatever the
                        ' caller set, and the formula keeps a default.
                        typFML_Procedure.DefaultEntry = DBConnector.YesNoType.Yes
                End Select
            End If
            ' SOURCE CODE COPIED FROM HERE UP .........................

            ' If the procedure is default, then remove defaults from any other procedures.
            sSQLCmd = ""
            ' This clears DefaultEntry on every procedure of the formula, this one included. The
            ' UPDATE appended next sets this row back, so the clearing statement must come first
            ' in the batch.
            If typFML_Procedure.DefaultEntry = DBConnector.YesNoType.Yes Then
                sSQLCmd = "UPDATE FML_Procedure SET DefaultEntry = 0 WHERE FormulaID = " & typFML_Procedure.FormulaID & vbNewLine
            End If
            sSQLCmd = sSQLCmd & GetSQL_Update_FML_Procedure(typFML_Procedure, typConnection)

            ' The transaction opens only after every prompt and check above, so the early returns
            ' leave no transaction open.
            typConnection.dbcConnector.BeginTransaction()
            ' Header, lines, finished products, history and product costs all run in this one
            ' transaction. The first False skips every later step and rolls back all of them.
            bOK = typConnection.dbcConnector.ExecTransaction(sSQLCmd)
            If bOK = True Then bOK = clsProcedureLine.SaveProcedureLines(typFML_Procedure, typConnection)
            If bOK = True Then bOK = clsProcedureFinProduct.SaveProcedureFinProducts(typFML_Procedure, typConnection)

            ' Insert into the history table to monitor the change
            Dim typHistory As New cls_FML_ProcedureHistory
            If bOK = True Then
                typHistory.ProcedureID = typFML_Procedure.ID
                typHistory.Action = CType(eHistoryAction.Updated, eHistoryAction)
                typHistory.UserID = typConnection.chlHandler.UserID
                ' LogWhen takes the client clock, while LastUpdated on the procedure row comes
                ' from the server's getdate().
                typHistory.LogWhen = Now
                sSQLCmd = clsProcedureHistory.GetSQL_Insert_FML_ProcedureHistory( typHistory, typConnection)
                bOK = typConnection.dbcConnector.ExecTransaction(sSQLCmd)
            End If

            ' A failure while updating product costs also rolls back the procedure save.
            If bOK = True Then bOK = clsUpdateProductCosts.UpdateProductCosts(typFML_Procedure.UpdateProductCost, typConnection)
            If bOK = True Then bOK = typConnection.dbcConnector.CommitTransaction
            If bOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException())
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Inserts a new procedure with the next issue number for its formula. The first procedure of a
    ''' formula is made default without asking. When any procedure already exists for the formula,
    ''' default or not, active or not, the user is asked.
    ''' </summary>
    Public Shared Function InsertFML_Procedure(ByVal typFML_Procedure As cls_FML_Procedure, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean = False

        'Inserts the record in the db whose details match those in typFML_Procedure

        Try
            Dim sSQLCmd As String = ""
            Dim dtsDataset As DataSet
            Dim typHistory As New cls_FML_ProcedureHistory


            ' Catch the situation where trying to set a procedure to be default - it 
            ' should make the last used procedure default again.  If there is no procedure
            ' available, then allow it to silently go default.
            ' This code is copied on the Update code, so if it is altered in any way, the Update code must 
            ' be altered to be consistent.
            ' SOURCE CODE COPIED FROM HERE DOWN .........................
            ' Find out if the same procedure (based on entry AND INactive status) exists already
            sSQLCmd = "SELECT TOP 1 ID" & _
                  " FROM FML_Procedure" & _
                  " WHERE FormulaID = " & typFML_Procedure.FormulaID

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLCmd)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
                    Return False

                    ' 1 means no record was returned and this one should be or remain default
                Case 1
                    typFML_Procedure.DefaultEntry = DBConnector.YesNoType.Yes

                ' Any other result means at least one procedure already exists for the formula; a
                ' database error has already returned above.
                Case Else
                    If typConnection.chlHandler.MLMsg_Handler("clsProcedure_1", MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        typFML_Procedure.DefaultEntry = DBConnector.YesNoType.Yes
                    Else
                        typFML_Procedure.DefaultEntry = DBConnector.YesNoType.No
                    End If
            End Select
            ' SOURCE CODE COPIED FROM HERE UP .........................

            ' If the procedure is being updated to be defaulted, then the other one will have to be 
            ' updated to be non-default. Otherwise, the inserted one will just be a new Non default
            ' with The default being deleted.  This will be the latest one as required.
            sSQLCmd = "DECLARE @IssueNo AS Int " & vbNewLine

            If typFML_Procedure.DefaultEntry = DBConnector.YesNoType.Yes Then
                sSQLCmd = sSQLCmd & "UPDATE FML_Procedure SET DefaultEntry = 0 WHERE FormulaID = " & typFML_Procedure.FormulaID & vbNewLine
            End If
            ' @IssueNo is worked out in the same batch as the insert, from the rows already stored
            ' for this formula. No rows gives 1; issues 1, 2 and 4 give 5. The DECLARE must stay
            ' ahead of this line, and the insert must follow it.
            sSQLCmd = sSQLCmd & "SET @IssueNo = (" & GetSQL_LargestIssue(typFML_Procedure, typConnection) & ")"

            ' "@IssueNo" is passed as SQL text, not as a value, so this insert only works in a
            ' batch that has already declared and set that variable.
            sSQLCmd = sSQLCmd & GetSQL_Insert_FML_Procedure(typFML_Procedure, "@IssueNo", typConnection)

            typConnection.dbcConnector.BeginTransaction()
            bOK = typConnection.dbcConnector.ExecSQL(sSQLCmd)
            If bOK = True Then
                ' The new ID is read from the connector straight after the header insert, before
                ' any other statement runs. The lines and finished products saved next hang off
                ' this ID.
                typFML_Procedure.ID = typConnection.dbcConnector.Identity
                bOK = clsProcedureLine.SaveProcedureLines(typFML_Procedure, typConnection)
            End If

            If bOK = True Then bOK = clsProcedureFinProduct.SaveProcedureFinProducts(typFML_Procedure, typConnection)

            ' Insert into the history table to monitor the change
            If bOK = True Then
                typHistory.ProcedureID = typFML_Procedure.ID
                typHistory.Action = CType(eHistoryAction.InsertedManual, eHistoryAction)
                typHistory.UserID = typConnection.chlHandler.UserID
                typHistory.LogWhen = Now
                sSQLCmd = clsProcedureHistory.GetSQL_Insert_FML_ProcedureHistory( typHistory, typConnection)
                bOK = typConnection.dbcConnector.ExecTransaction(sSQLCmd)
            End If

            ' This deactivates the row at _OriginalID, the procedure this one was loaded from,
            ' inside the same transaction. A failure here therefore undoes the insert as well.
            If (bOK = True And typFML_Procedure._MakeOldInactive = True) Then
                bOK = MakeOldInactive(typFML_Procedure, typConnection)
            End If

            If bOK = True Then bOK = clsUpdateProductCosts.UpdateProductCosts(typFML_Procedure.UpdateProductCost, typConnection)
            If bOK = True Then bOK = typConnection.dbcConnector.CommitTransaction
            If bOK = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bOK

    End Function


    Public Shared Function GetSQL_Insert_FML_Procedure(ByVal typFML_Procedure As cls_FML_Procedure, _
                                                       ByVal sIssueNoSQL As String, _
                                                       ByVal typConnection As clsConnectionVars) As String

        'Builds the SQL to insert the values in typFML_Procedure
        Dim sSQLCmd As String = ""
        Try
            With typFML_Procedure
                'Insert the statement:
                sSQLCmd = " INSERT INTO [FML_Procedure] "
                sSQLCmd = sSQLCmd & " ( "
                sSQLCmd = sSQLCmd & "  [FormulaID] "
                sSQLCmd = sSQLCmd & ", [DefaultEntry] "
                sSQLCmd = sSQLCmd & ", [IssueNo] "
                sSQLCmd = sSQLCmd & ", [WarehouseID] "
                sSQLCmd = sSQLCmd & ", [FGWarehouseID] "
                sSQLCmd = sSQLCmd & ", [Notes] "
                sSQLCmd = sSQLCmd & ", [LastUpdated] "
                sSQLCmd = sSQLCmd & ", [Active] "
                sSQLCmd = sSQLCmd & ", [Hours] "
                sSQLCmd = sSQLCmd & ", [OverheadHours] "
                sSQLCmd = sSQLCmd & ", [LastUpdatedByID] "
                sSQLCmd = sSQLCmd & " ) "
                sSQLCmd = sSQLCmd & " VALUES "
                sSQLCmd = sSQLCmd & " ( "
                sSQLCmd = sSQLCmd & "  " & .FormulaID
                sSQLCmd = sSQLCmd & ", " & CInt(.DefaultEntry)
                sSQLCmd = sSQLCmd & ", " & sIssueNoSQL
                sSQLCmd = sSQLCmd & ", " & .WarehouseID
                sSQLCmd = sSQLCmd & ", " & .FGWarehouseID
                sSQLCmd = sSQLCmd & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' LastUpdated always takes the server time, not the object's LastUpdated.
                sSQLCmd = sSQLCmd & ", getdate() "
                sSQLCmd = sSQLCmd & ", " & CInt(.Active)
                sSQLCmd = sSQLCmd & ", " & .Hours
                sSQLCmd = sSQLCmd & ", " & .OverheadHours
                ' LastUpdatedByID is always the logged-in user, not the value held on the object.
                sSQLCmd = sSQLCmd & ", " & typConnection.chlHandler.UserID
                sSQLCmd = sSQLCmd & " ) "
            End With

        Catch ex As Exception
            sSQLCmd = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQLCmd

    End Function

    ''' <summary>
    ''' Overwrites every column of the row with ID = .ID, including FormulaID and IssueNo, so those
    ''' must already hold the stored values unless they are meant to change. On failure it returns
    ''' the same EXEC LogCriticalError text as the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_Procedure(ByVal typFML_Procedure As cls_FML_Procedure, _
                                                       ByVal typConnection As clsConnectionVars) As String

        'Builds the SQL to update the record with the values in typFML_Procedure
        Dim sSQLCmd As String = ""
        Try
            With typFML_Procedure
                'Build SQL script:
                sSQLCmd = " UPDATE [FML_Procedure] "
                sSQLCmd = sSQLCmd & " SET "
                sSQLCmd = sSQLCmd & "  [FormulaID] = " & .FormulaID
                sSQLCmd = sSQLCmd & ", [DefaultEntry] = " & CInt(.DefaultEntry)
                sSQLCmd = sSQLCmd & ", [IssueNo] = " & .IssueNo
                sSQLCmd = sSQLCmd & ", [WarehouseID] = " & .WarehouseID
                sSQLCmd = sSQLCmd & ", [FGWarehouseID] = " & .FGWarehouseID
                sSQLCmd = sSQLCmd & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQLCmd = sSQLCmd & ", [LastUpdated] = getdate() "
                sSQLCmd = sSQLCmd & ", [Active] = " & CInt(.Active)
                sSQLCmd = sSQLCmd & ", [Hours] = " & .Hours
                sSQLCmd = sSQLCmd & ", [OverheadHours] = " & .OverheadHours
                sSQLCmd = sSQLCmd & ", [LastUpdatedByID] = " & typConnection.chlHandler.UserID

                'Condition:
                sSQLCmd = sSQLCmd & " WHERE "
                sSQLCmd = sSQLCmd & " [ID] " & vbNewLine
                sSQLCmd = sSQLCmd & " = " & .ID
            End With

        Catch ex As Exception
            sSQLCmd = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQLCmd

    End Function

    ''' <summary>
    ''' Deletes only the header row; procedure lines and finished products are not part of this
    ''' statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_Procedure(ByVal typFML_Procedure As cls_FML_Procedure, ByVal typConnection As clsConnectionVars) As String

        Dim sSQLCmd As String = ""
        Try
            'Delete the record in the database whose details are passed in by the structure typFML_Procedure

            sSQLCmd = " DELETE [FML_Procedure] "
            sSQLCmd = sSQLCmd & " WHERE "
            sSQLCmd = sSQLCmd & " [ID] = " & typFML_Procedure.ID

        Catch ex As Exception
            sSQLCmd = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQLCmd

    End Function

    ''' <summary>
    ''' sCondition is appended as it is after the FROM, for example " WHERE [ID] = 5". It must be a
    ''' complete clause, and an empty string selects every procedure.
    ''' </summary>
    Public Shared Function GetSQL_FML_Procedure(ByVal typConnection As clsConnectionVars, _
                                                Optional ByVal sCondition As String = "") As String

        Dim sSQLCmd As String = ""
        Try
            'Select the database record(s) whose details should be returned in the structure typFML_Procedure

            sSQLCmd = " SELECT "
            sSQLCmd = sSQLCmd & "  [ID] "
            sSQLCmd = sSQLCmd & ", [FormulaID] "
            sSQLCmd = sSQLCmd & ", [DefaultEntry] "
            sSQLCmd = sSQLCmd & ", [IssueNo] "
            sSQLCmd = sSQLCmd & ", [WarehouseID] "
            sSQLCmd = sSQLCmd & ", [FGWarehouseID] "
            sSQLCmd = sSQLCmd & ", [Notes] "
            sSQLCmd = sSQLCmd & ", [LastUpdated] "
            sSQLCmd = sSQLCmd & ", [Active] "
            sSQLCmd = sSQLCmd & ", [Hours] "
            sSQLCmd = sSQLCmd & ", [OverheadHours] "
            sSQLCmd = sSQLCmd & ", [LastUpdatedByID] "
            sSQLCmd = sSQLCmd & " FROM [FML_Procedure] "

            sSQLCmd = sSQLCmd & sCondition
        Catch ex As Exception
            sSQLCmd = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQLCmd

    End Function

    Public Shared Function GetSQL_LargestIssue(ByVal typProcedure As cls_FML_Procedure, ByVal typConnection As clsConnectionVars) As String

        Dim sSQLCmd As String = ""
        Try
            ' MAX over no rows is NULL, so a formula's first issue is 1.
            sSQLCmd = " SELECT CASE WHEN MAX(IssueNo) IS NULL THEN " & vbNewLine
            sSQLCmd = sSQLCmd & "   1 " & vbNewLine
            sSQLCmd = sSQLCmd & " ELSE " & vbNewLine
            sSQLCmd = sSQLCmd & "   MAX(IssueNo) + 1 " & vbNewLine
            sSQLCmd = sSQLCmd & " END AS IssueNo " & vbNewLine
            sSQLCmd = sSQLCmd & " FROM " & vbNewLine
            sSQLCmd = sSQLCmd & " FML_Procedure " & vbNewLine
            sSQLCmd = sSQLCmd & " WHERE FormulaID = " & typProcedure.FormulaID & vbNewLine

        Catch ex As Exception
            sSQLCmd = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQLCmd

    End Function

    ' THERE IS A LOT OF QA CODE associated with this creation which should be kept in sync.
    ' Use the code from CreateFML_Formula.
    Public Shared Function GetSQL_CopyExistProcedure(ByVal lFormulaID As Long, ByVal lProcedureID As Long, ByVal bCopyExistDefault As Boolean, ByVal typConnection As clsConnectionVars) As String

        ' Builds an INSERT ... SELECT that copies row lProcedureID into formula lFormulaID. The
        ' batch must declare and set @IssueNo before this text. The copy is always active, dated
        ' with today's date and stamped with the current user. If lProcedureID matches no row,
        ' nothing is inserted.
        Dim sSQLCmd As String = ""
        Try
            sSQLCmd = sSQLCmd & "INSERT INTO FML_Procedure("
            sSQLCmd = sSQLCmd & "  [FormulaID] "
            sSQLCmd = sSQLCmd & ", [DefaultEntry] "
            sSQLCmd = sSQLCmd & ", [IssueNo] "
            sSQLCmd = sSQLCmd & ", [WarehouseID] "
            sSQLCmd = sSQLCmd & ", [FGWarehouseID] "
            sSQLCmd = sSQLCmd & ", [Notes] "
            sSQLCmd = sSQLCmd & ", [LastUpdated] "
            sSQLCmd = sSQLCmd & ", [Active] "
            sSQLCmd = sSQLCmd & ", [Hours] "
            sSQLCmd = sSQLCmd & ", [OverheadHours] "
            sSQLCmd = sSQLCmd & ", [LastUpdatedByID] "
            sSQLCmd = sSQLCmd & " ) " & vbNewLine
            sSQLCmd = sSQLCmd & " SELECT "
            sSQLCmd = sSQLCmd & "  " & lFormulaID
            If bCopyExistDefault Then
                sSQLCmd = sSQLCmd & ", [DefaultEntry] "
            Else
                ' Without bCopyExistDefault the copy is always made default. Nothing in this
                ' statement clears DefaultEntry on the other procedures of lFormulaID.
                sSQLCmd = sSQLCmd & ", " & CInt(YesNoType.Yes)
            End If
            sSQLCmd = sSQLCmd & ", @IssueNo "
            sSQLCmd = sSQLCmd & ", [WarehouseID] "
            sSQLCmd = sSQLCmd & ", [FGWarehouseID] "
            sSQLCmd = sSQLCmd & ", [Notes] "
            sSQLCmd = sSQLCmd & ", " & typConnection.dbcConnector.Date2SQL(Today)
            sSQLCmd = sSQLCmd & ", " & CInt(YesNoType.Yes)
            sSQLCmd = sSQLCmd & ", [Hours] "
            sSQLCmd = sSQLCmd & ", [OverheadHours] "
            sSQLCmd = sSQLCmd & ", " & typConnection.chlHandler.UserID
            sSQLCmd = sSQLCmd & " FROM FML_Procedure WHERE ID = " & lProcedureID & vbNewLine
        Catch ex As Exception
            sSQLCmd = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return sSQLCmd

    End Function

    ' Copy the existing procedure.  
    Public Shared Function CopyProcedure(ByVal typFormula As cls_FML_Formula, _
                                         ByVal typConnection As clsConnectionVars) As Boolean

        ' _ExistProcedureID decides what is copied. 0 copies nothing and returns True. -1 copies
        ' every active procedure of the formula _OriginalID. Any other value copies that single
        ' procedure, whatever its active flag. If -1 finds no active procedure, no copy runs and
        ' bOK stays False.
        Dim bOK As Boolean
        Try
            Dim typNewProcedure As New cls_FML_Procedure
            Dim sSQLCmd As String = ""

            ' ==================================================================
            ' CHECK TO SEE IF IS EMPTY FIRST, MIGHT NOT NEED A PROCEDURE
            ' ==================================================================
            If typFormula._ExistProcedureID = 0 Then
                ' No copy, invalid selection result.  It should be re-selected.
                Return True
            End If

            ' Set up the SQL command here.  It will be either a new procedure or copying 
            ' existing with setting the default of the copied one as default too.
            typNewProcedure.FormulaID = typFormula.ID
            ' typNewProcedure carries only the new FormulaID, which is all GetSQL_LargestIssue
            ' reads, so issue numbers are counted within the new formula.
            If typFormula._ExistProcedureID = -1 Then

                ' ==================================================================
                ' NOW TO SET UP A NEW PROCEDURE
                ' ==================================================================
                ' So first, find out if any procedures are associated with this formula
                sSQLCmd = "SELECT ID " & _
                                    "FROM FML_Procedure " & _
                                    "WHERE FormulaID = " & typFormula._OriginalID

                ' Has to be active (even when it is not being used)
                sSQLCmd = sSQLCmd & " AND FML_Procedure.Active = " & CInt(YesNoType.Yes)
                Dim dtsRecord As DataSet = typConnection.dbcConnector.GetDataSet(sSQLCmd)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRecord)
                    Case TrueFalseErrorType.Error
                        Return False

                    Case Else
                        ' Have to name the issue number the same as the formula when it was first
                        ' copied - that is why the _OriginalID is used.
                        ' Multi-Issue Types can have same procedures for more than one issue, so for each
                        ' existing procedure, create another similar one 
                        For n As Integer = 0 To dtsRecord.Tables(0).Rows.Count - 1

                            ' Each copy is a separate batch with its own DECLAREs, and @IssueNo is
                            ' worked out afresh for each one.
                            sSQLCmd = " DECLARE @IssueNo AS Int "
                            sSQLCmd = sSQLCmd & " DECLARE @ProcedureID as bigint "
                            sSQLCmd = sSQLCmd & " SET @IssueNo = (" & GetSQL_LargestIssue(typNewProcedure, typConnection) & ")"

                            ' True carries the source's DefaultEntry across, so the copy of the
                            ' default procedure is the new formula's default.
                            sSQLCmd = sSQLCmd & GetSQL_CopyExistProcedure(typFormula.ID, CLng(dtsRecord.Tables(0).Rows(n)("ID")), True, typConnection)

                            ' @ProcedureID has to be taken right after the INSERT, before the line
                            ' and finished-product copies append more inserts that would change
                            ' @@IDENTITY.
                            sSQLCmd = sSQLCmd & vbNewLine & " SET @ProcedureID = @@IDENTITY " & vbNewLine

                            ' Copy the procedure lines and warehouses:
                            sSQLCmd = sSQLCmd & clsProcedureLine.GetSQL_CopyProcedureLines(CLng(dtsRecord.Tables(0).Rows(n)("ID")), typConnection)
                            sSQLCmd = sSQLCmd & clsProcedureFinProduct.GetSQL_CopyProcedureFinProduct(CLng(dtsRecord.Tables(0).Rows(n)("ID")), typConnection)

                            bOK = typConnection.dbcConnector.ExecTransaction(sSQLCmd)
                            ' Stops at the first failed copy; copies made by earlier passes have
                            ' already been executed.
                            If bOK = False Then Return False
                        Next
                End Select
            Else
                ' ==================================================================
                ' NOW FOR COPYING FROM AN EXISTING PROCEDURE STORED IN THE DB
                ' ==================================================================
                ' This action copies from the original procedure selected
                sSQLCmd = " DECLARE @IssueNo AS Int "
                sSQLCmd = sSQLCmd & " DECLARE @ProcedureID as bigint "
                sSQLCmd = sSQLCmd & " SET @IssueNo = (" & GetSQL_LargestIssue(typNewProcedure, typConnection) & ")"

                ' False makes this copy the default.
                sSQLCmd = sSQLCmd & GetSQL_CopyExistProcedure(typFormula.ID, typFormula._ExistProcedureID, False, typConnection)

                sSQLCmd = sSQLCmd & vbNewLine & " SET @ProcedureID = @@IDENTITY " & vbNewLine

                ' Copy the procedure lines and warehouses:
                sSQLCmd = sSQLCmd & clsProcedureLine.GetSQL_CopyProcedureLines(typFormula._ExistProcedureID, typConnection)
                sSQLCmd = sSQLCmd & clsProcedureFinProduct.GetSQL_CopyProcedureFinProduct(typFormula._ExistProcedureID, typConnection)

                bOK = typConnection.dbcConnector.ExecTransaction(sSQLCmd)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bOK

    End Function

    Public Shared Function GetFML_Procedure(ByVal lFML_ProcedureID As Long, _
                             ByVal typConnection As clsConnectionVars, _
                             Optional ByVal bHeaderOnly As Boolean = False) As cls_FML_Procedure

        Dim typFML_Procedure As New cls_FML_Procedure

        Try
            'Returns the record from the db whose ID matches lFML_ProcedureID

            typFML_Procedure = GetFML_Procedure(" WHERE [ID] = " & lFML_ProcedureID, typConnection, bHeaderOnly)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typFML_Procedure

    End Function

    ''' <summary>
    ''' The cache key is the exact search-clause text, so clauses that differ only in spacing are
    ''' loaded and stored separately. Entries stay until ClearProcedureCache. Every caller gets the
    ''' same object, so changing it changes the cached copy. The full object is always loaded,
    ''' whatever the third argument says. A search that finds no row caches the blank object. An
    ''' exception returns Nothing.
    ''' </summary>
    Public Shared Function GetFML_Procedure_Cached(ByVal sSearchClause As String, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal bHeaderOnlyIgnoredAlwaysLoadsAll As Boolean = False) As cls_FML_Procedure

        Try
            ' ClearProcedureCache sets the dictionary to Nothing, so it is recreated here on first
            ' use.
            If dicCachedProcedure Is Nothing Then dicCachedProcedure = New Dictionary(Of String, cls_FML_Procedure)
            If dicCachedProcedure.Keys.Contains(sSearchClause) = True Then Return dicCachedProcedure.Item(sSearchClause)

            dicCachedProcedure.Add(sSearchClause, GetFML_Procedure(sSearchClause, typConnection, False))
            Return dicCachedProcedure.Item(sSearchClause)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

    End Function

    Public Shared Function ClearProcedureCache(ByVal typConnection As clsConnectionVars) As Boolean

        Try
            If dicCachedProcedure IsNot Nothing Then
                dicCachedProcedure.Clear()
                dicCachedProcedure = Nothing
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Only the first row of the result is used. A full load also fills Formula, _UsedInBatchCard,
    ''' _OriginalID and _OriginalIssueNo. With bHeaderOnly these are left unset, and MakeOldInactive
    ''' reads _OriginalID.
    ''' </summary>
    Public Shared Function GetFML_Procedure(ByVal sSearchClause As String, _
                                       ByVal typConnection As clsConnectionVars, _
                                       Optional ByVal bHeaderOnly As Boolean = False) As cls_FML_Procedure

        Dim typFML_Procedure As New cls_FML_Procedure

        Try
            Dim sSQLCmd As String = ""
            Dim dtsDataset As DataSet

            sSQLCmd = GetSQL_FML_Procedure(typConnection, sSearchClause)

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLCmd)
            typFML_Procedure = Populate_FML_Procedure(dtsDataset, typConnection)

            ' Populate the associated objects:
            If typFML_Procedure.FormulaID > 0 And bHeaderOnly = False Then
                ' The FormulaID > 0 test skips this block for a blank result where no row was
                ' found.
                typFML_Procedure.Formula = clsFormula.GetFML_Formula("WHERE ID = " & typFML_Procedure.FormulaID, typConnection, False, False, False)

                ' Also, find out if there is a batch card using this procedure
                ' If so, it is considered to be a permanent procedure and should deal with that when 
                ' deleting for example.
                '  NOTE - Instead of looking to see if a batchcard exists, you could just as easily look at 
                '  the current Active flag combined with whether it is the latest.  However, this would be worse
                '  if the use of it changed.
                sSQLCmd = "SELECT TOP 1 * FROM FML_BatchCard WHERE ProcedureID = " & typFML_Procedure.ID
                dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLCmd)
                ' -1 is an error, and 0 means at least one batch card uses the procedure. No rows
                ' leaves _UsedInBatchCard as the class set it.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case -1
                        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
                    Case 0
                        typFML_Procedure._UsedInBatchCard = True
                End Select

                ' Set the original ID
                typFML_Procedure._OriginalID = typFML_Procedure.ID
                typFML_Procedure._OriginalIssueNo = typFML_Procedure.IssueNo
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typFML_Procedure

    End Function

    ''' <summary>
    ''' Makes one procedure the only default of its formula. An inactive procedure is refused with
    ''' clsProcedure_3; an empty result skips that check.
    ''' </summary>
    Public Shared Function MakeProcedureDefault(ByVal lProcedureID As Long, _
                                                ByVal lFormulaID As Long, _
                                                ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean

        Try
            Dim sSQLCmd As String = ""
            Dim dtsDataset As DataSet

            'First check if the Procedure has been made inactive - can NOT make inactive items default
            sSQLCmd = " SELECT Active FROM FML_Procedure WHERE ID = " & lProcedureID
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLCmd)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
                    Return False

                Case TrueFalseErrorType.False
                    If dtsDataset.Tables(0).Rows(0).Item("Active") = YesNoType.No Then
                        typConnection.chlHandler.MLMsg_Handler("clsProcedure_3", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly)
                        Return False
                    End If
            End Select

            ' Clearing has to run before setting, or the chosen row would be cleared as well.
            sSQLCmd = "UPDATE FML_Procedure SET DefaultEntry = 0 WHERE FormulaID = " & lFormulaID & vbNewLine
            sSQLCmd = sSQLCmd & " UPDATE FML_Procedure SET DefaultEntry = 1 WHERE ID = " & lProcedureID

            bOK = clsCommonFunctions.CompleteTransaction(typConnection, sSQLCmd)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' iDefaultEntry is the caller's view of the procedure's default flag; it is not read back from
    ''' the table. Activating is never checked. Deactivating the default is refused with
    ''' clsProcedure_2 when another active procedure exists for the formula, and allowed when none
    ''' does.
    ''' </summary>
    Public Shared Function SetProcedureActiveFlag(ByVal lProcedureID As Long, _
                                                  ByVal lFormulaID As Long, _
                                                  ByVal iDefaultEntry As Integer, _
                                                  ByVal bActive As Boolean, _
                                                  ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean

        Try
            Dim sSQLCmd As String = ""
            Dim dtsDataset As DataSet
            Dim YorN As YesNoType

            If bActive Then
                ' Can never be default as well.
                YorN = YesNoType.Yes
            Else
                YorN = YesNoType.No
                'Note: If we deleted the default one, then check to see if there is another active one
                'else we'd loose the default procedure. If not, it is perfectly OK though to delete the default.
                If CInt(iDefaultEntry) = YesNoType.Yes Then
                    sSQLCmd = "SELECT TOP 1 ID" & _
                              " FROM FML_Procedure" & _
                              " WHERE FormulaID = " & lFormulaID

                    sSQLCmd = sSQLCmd & " AND Active = " & YesNoType.Yes
                    sSQLCmd = sSQLCmd & " AND ID <> " & lProcedureID
                    dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLCmd)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                        Case -1
                            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
                            Return False

                        Case 0
                            typConnection.chlHandler.MLMsg_Handler("clsProcedure_2", MsgBoxStyle.OkOnly Or MsgBoxStyle.Exclamation)
                            Return False
                    End Select
                End If
            End If

            ' When the default check above has run, sSQLCmd still holds its SELECT, so that SELECT
            ' is sent ahead of this UPDATE in the same batch. The leading space is what keeps the
            ' two statements apart.
            sSQLCmd = sSQLCmd & " UPDATE FML_Procedure SET Active = " & YorN & " WHERE ID = " & lProcedureID
            bOK = clsCommonFunctions.CompleteTransaction(typConnection, sSQLCmd)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Returns the next free issue number, not the largest existing one: 4 when issues 1 to 3
    ''' exist, 1 for a formula with none. It returns 0 on a database error or an exception.
    ''' </summary>
    Public Shared Function GetLargestIssue(ByVal typProcedure As cls_FML_Procedure, ByVal typConnection As clsConnectionVars) As Integer

        Dim iIssue As Integer

        Try
            Dim sSQLCmd As String = ""
            Dim dtsDataset As DataSet

            sSQLCmd = GetSQL_LargestIssue(typProcedure, typConnection)

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLCmd)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return 0
                Case Else
                    ' The aggregate always yields one row, so Rows(0) exists even for a formula
                    ' with no procedures.
                    iIssue = CInt(dtsDataset.Tables(0).Rows(0)("IssueNo"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return iIssue

    End Function

    ' Update the current procedure to inactive
    Public Shared Function MakeOldInactive(ByVal typProcedure As cls_FML_Procedure, _
                                           ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean

        Try
            Dim sSQLCmd As String = ""

            ' _OriginalID is set only by a full GetFML_Procedure load. InsertFML_Procedure calls
            ' this between BeginTransaction and the commit.
            sSQLCmd = " UPDATE FML_Procedure SET Active = " & CStr(YesNoType.No)
            sSQLCmd = sSQLCmd & " WHERE ID = " & typProcedure._OriginalID
            bOK = typConnection.dbcConnector.ExecTransaction(sSQLCmd)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return bOK

    End Function

#End Region

#Region "Implemented Functions"
    ''' <summary>
    ''' Lookup for AdvancedTextBox search boxes. It finds a procedure by ID or by formula Code. With
    ''' sSearch2 = 1 the code is matched against IssueNo instead and returned as the issue number.
    ''' sSearch1 above zero restricts the search to one formula. It succeeds only when exactly one
    ''' row matches.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            'Returns the ID, Code and Description for a procedure
            'By the code or description or returns the details from the ID.
            Dim sSQLCmd As String
            sSQLCmd = ""
            ' An empty code search returns False without querying.
            If eSearch = eSearchField.Code And sCode = "" Then Return False

            sSQLCmd = sSQLCmd & " SELECT "
            sSQLCmd = sSQLCmd & "    FML_Procedure.[ID] "
            sSQLCmd = sSQLCmd & "  , FML_Procedure.[IssueNo] "
            sSQLCmd = sSQLCmd & "  , FML_Procedure.FormulaID "
            sSQLCmd = sSQLCmd & "  , FML_Formula.Code "
            sSQLCmd = sSQLCmd & "  , FML_Formula.Description "
            sSQLCmd = sSQLCmd & " FROM "
            sSQLCmd = sSQLCmd & "   [FML_Procedure] "
            sSQLCmd = sSQLCmd & "   LEFT JOIN [FML_Formula] ON [FML_Formula].[ID] = [FML_Procedure].[FormulaID] "

            'Selects the record matching the passed in id:
            If eSearch = eSearchField.ID Then
                sSQLCmd = sSQLCmd & " WHERE [FML_Procedure].[ID] = " & lID
            Else
                'Selects the record whose Code or Description matches:
                sSQLCmd = sSQLCmd & " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        'If the second search value is 1, then search by the issue number instead of the formula code
                        If Val(sSearch2) = 1 Then
                            sSQLCmd = sSQLCmd & " [IssueNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                        Else
                            sSQLCmd = sSQLCmd & " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                        End If
                    Case eSearchField.Description
                        sSQLCmd = sSQLCmd & " [FML_Procedure].[ID] = 0 "
                End Select

                ' Issue numbers repeat across formulas, so without a FormulaID in sSearch1 an
                ' issue search can match several rows and then fails below.
                If Val(sSearch1) > 0 Then
                    sSQLCmd = sSQLCmd & " AND FormulaID = " & CLng(Val(sSearch1))
                End If
            End If

            Dim dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQLCmd)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
            End Select

            ' More than one match counts as no match, so an ambiguous entry fills nothing in.
            If dtsDataset.Tables(0).Rows.Count > 1 Then
                Return False
            Else
                If Val(sSearch2) = 1 Then
                    sCode = dtsDataset.Tables(0).Rows(0).Item("IssueNo").ToString
                    sDescription = ""
                Else
                    sCode = dtsDataset.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("Description").ToString
                End If

                lID = CLng(dtsDataset.Tables(0).Rows(0).Item("ID"))
                Return True
            End If
        Catch ex As Exception
            chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly)
        End Try

        Return False
    End Function

#Region "Wastage Routines"

    ''' <summary>
    ''' Loads the stored wastage for lFormulaID and makes sure there is a row for every processed
    ''' formula line and every finished product. Rows come from typFinProducts.Table, so the view's
    ''' filter and sort are ignored. Returns Nothing on an exception, and returns the loaded view
    ''' unchanged when it has no table.
    ''' </summary>
    Public Shared Function PopulateWastageDataView(ByVal hstIncomingFormulaLines As Hashtable, ByVal lFormulaID As Long, ByVal typFinProducts As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal dDefaultWastageAmount As Decimal = 0) As DataView

        Try
            Dim typFormLine As New cls_FML_FormulaLine
            Dim dtvWastage As New DataView

            ' Get the data from the DB, setting the filter to the requested FormulaID only
            dtvWastage = clsFML_Wastage.GetFML_WastageLinesForFormula(lFormulaID, typConnection)
            If dtvWastage.Table Is Nothing Then Return dtvWastage

            ' Populate a wastage record for each ingredient and each finished product 
            For Each typRow As DataRow In typFinProducts.Table.Rows

                ' Find all the formula lines (and therefore formulas) and Insert the fomula Lines
                InsertWastageRowIntoDataView(hstIncomingFormulaLines, CLng(typRow("ProductID")), _
                                             typFormLine, dtvWastage, typConnection, _
                                             dDefaultWastageAmount)
            Next

            Return dtvWastage

        Catch ex As Exception
            ' The reported name includes the declaring type as well as the method.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.DeclaringType.Name & "." & MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ' Find each formula for each finished product and Write those formula lines with the correct 
    ' information into the wastage table. Remember each line has to have a 
    ' FinishedProduct ID and FormulaID.  This could be done the other way around with each 
    ' formula by ID corresponding to each finished product.  It's the same thing except that the
    ' inside loop cycles through all the formula and for each formula it cycles through all the
    ' finished products. However, the way it's done here is more efficient.
    Public Shared Sub InsertWastageRowIntoDataView(ByVal hstIncomingFormulaLines As Hashtable, ByVal lFinishedProductID As Long, _
                                  ByVal typFormLine As cls_FML_FormulaLine, _
                                  ByVal dtvWastage As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal dDefaultWastageAmount As Decimal = 0)

        ' typFormLine is reassigned from each Hashtable entry, so its incoming value does not
        ' matter. Entries are visited in Hashtable order, which is not defined, so new wastage
        ' rows are added in no set order.
        Try
            Dim typEntry As DictionaryEntry
            Dim sWhere As String = ""

            For Each typEntry In hstIncomingFormulaLines
                typFormLine = CType(typEntry.Value, cls_FML_FormulaLine)

                ' Only include ingredients that are also processed
                ' Don't include lines where there is no formula, in which case the ProductID will not correspond to an 
                ' ingredient that has a formula, including lines which contain added formula lines
                If (typFormLine._IsAddedFormula = False And typFormLine.FormulaID > 0) Then

                    ' The new wastage object
                    Dim typWastage As New cls_FML_Wastage
                    typWastage.ProductID = CLng(typFormLine.ProductID) ' This is serial numbered. Zero means use the default
                    typWastage.FormulaLineID = typFormLine.ID
                    typWastage.FormulaID = typFormLine.FormulaID
                    typWastage.FinishedProductID = lFinishedProductID
                    typWastage.Wastage = CDec(dDefaultWastageAmount)
                    typWastage.TargetAmount = CDec(typFormLine._dTargetAmount)
                    typWastage.TargetUOMID = CLng(typFormLine._lTargetUOMID)

                    ' If the wastage line exists, then get the wastage amount (from the dataview) 
                    ' and put into cls_FML_Wastage object.
                    ' Otherwise, create a new line in the dataview.

                    ' Does this object already have a row in the dataview? If so, put the wastage amount
                    ' into the wastage object.
                    ' The FormulaLineID is included, in case two lines have the formula and therefore needs to
                    ' differentiate between them. Also, for multi-issue formula, each issue is in a different
                    ' formula line, so that its corresponding key and wastage will be different from that of 
                    ' the previous issue.
                    sWhere = " FormulaID = " & typFormLine.FormulaID.ToString & " AND FormulaLineID = " & typFormLine.ID
                    sWhere = sWhere & " AND FinishedProductID = " & lFinishedProductID

                    ' FOR NOW, DON"T INCLUDE THE SERIALNUMBERED INGREDIENT IN THE WASTAGE.
                    dtvWastage.RowFilter = sWhere

                    ' The filter is cleared in both branches, so the view is left unfiltered for
                    ' the next entry and for the caller.
                    If dtvWastage.Count = 0 Then
                        ' Create a new wastage line in the Dataview
                        dtvWastage.RowFilter = ("")

                        clsFML_Wastage.CreateNewWastageDVRow(dtvWastage, typWastage, typFormLine, typConnection)
                    Else
                        ' Get the existing wastage line to update the dataview 
                        dtvWastage.RowFilter = ("")
                        typWastage.Wastage = CDec(dtvWastage.Item(0).Item("Wastage"))
                    End If
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.DeclaringType.Name & "." & MethodInfo.GetCurrentMethod.Name, ex)
        End Try

    End Sub

#End Region

#End Region

End Class
