' Loads, compares and saves routing records, which are rows of MFG_RoutingDetail tied to a BOM, by
' building SQL text and running it through the data layer and error handler carried in a
' clsConnectionVars. Reads build a SELECT, map the first row with Populate_MFG_RoutingDetail, and
' then the full loader adds BOM details, job-usage markers and operation lines from
' clsRoutingOperation. Writes first settle which routing is the BOM's default, put a DefaultEntry
' reset ahead of the row's own statement, and save the operation lines after the header inside one
' transaction, which is opened only when the caller has not already opened one. Failures are
' reported through the handler and usually come back as False, zero or a default object rather
' than as exceptions. The class also answers a text box's lookup interface, resolving a routing by
' its ID or by its BOM's name.
Imports CentralHandlerLibrary
Imports DBConnector
Imports CommonLibrary

''' <summary>
''' Every member except GetDetails is Shared, and the class holds no fields, so no state survives
''' between calls; an instance is needed only to serve the lookup interface.
''' </summary>
Public Class clsRoutingDetail
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Maps row lRow of the first table into a new object. When the data layer reports an error or
    ''' the data set is empty, nothing is mapped and the caller gets an object with its constructor
    ''' defaults, so the return value alone does not show whether a row was found.
    ''' </summary>
    Public Shared Function Populate_MFG_RoutingDetail(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_MFG_RoutingDetail
        Dim typMFG_RoutingDetail As New cls_MFG_RoutingDetail
        Dim dclsDataLayer As iDatabaseInterface
        Dim chlErrorHandler As Handler

        Try
            'Set the local variable to the global library.
            dclsDataLayer = typConnection.dbcConnector
            chlErrorHandler = typConnection.chlHandler

            ' DatasetIsEmpty answers with three states: Error (the data layer failed), True (no
            ' rows) and False (at least one row). Only False leads to mapping.
            Select Case dclsDataLayer.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlErrorHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dclsDataLayer.GetErrorException)
                Case TrueFalseErrorType.False
                    ' Only the requested row is read. An lRow past the last row throws, and the
                    ' Catch reports it and still returns the object as far as it was filled.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' These columns are assigned with no null check, so a DBNull in any of
                        ' them fails the conversion and leaves the remaining fields unmapped.
                        ' Notes and LastUpdated are the only columns that tolerate nulls.
                        typMFG_RoutingDetail.ID = .Item("ID")

                        typMFG_RoutingDetail.BOMID = .Item("BOMID")
                        typMFG_RoutingDetail.DefaultEntry = .Item("DefaultEntry")
                        typMFG_RoutingDetail.IssueNo = .Item("IssueNo")
                        typMFG_RoutingDetail.BatchSize = .Item("BatchSize")
                        typMFG_RoutingDetail.WarehouseID = .Item("WarehouseID")
                        typMFG_RoutingDetail.FGWarehouseID = .Item("FGWarehouseID")
                        typMFG_RoutingDetail.BudgetHours = .Item("BudgetHours")
                        typMFG_RoutingDetail.BudgetAmount = .Item("BudgetAmount")
                        typMFG_RoutingDetail.DebitMaterial = .Item("DebitMaterial")
                        typMFG_RoutingDetail.CreditFinishedGoods = .Item("CreditFinishedGoods")
                        ' ToString turns a DBNull note into an empty string instead of failing.
                        typMFG_RoutingDetail.Notes = .Item("Notes").ToString

                        ' A null LastUpdated leaves the property at its default rather than
                        ' failing the assignment.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typMFG_RoutingDetail.LastUpdated = .Item("LastUpdated")
                        End If

                        typMFG_RoutingDetail.Active = .Item("Active")
                        typMFG_RoutingDetail.WorkCentreID = .Item("WorkCentreID")
                        ' The header never carries operation lines. It gets an empty, non-Nothing
                        ' array, and GetMFG_RoutingDetail fills it separately.
                        typMFG_RoutingDetail.OperationLines = Array.CreateInstance(GetType(cls_MFG_RoutingOperation), 0)
                    End With
                Case TrueFalseErrorType.True
                    'Exit it.

                Case Else
                    'Do Nothing
            End Select
        Catch ex As Exception
            ' Reports through typConnection.chlHandler itself, because the local handler variable
            ' is still unassigned if the failure came from reading the connection.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        ' The object is returned on every path, including after an error.
        Return typMFG_RoutingDetail
    End Function

    ''' <summary>
    ''' Compares an edited routing with its original and answers whether anything differs. Most
    ''' fields count as changed only when the new value is "given" (a positive ID, a non-zero number
    ''' or a non-blank string) and differs from the original, so clearing such a field is not
    ''' treated as a change. With bChangeOriginal set, each differing value is also copied onto the
    ''' original and its operation objects, which turns the call into a merge. iCompareNumberOfOPs
    ''' decides whether operation lines are compared and how many.
    ''' </summary>
    Public Shared Function IsBOMRoutingChanged(ByVal typRoutingDetail As cls_MFG_RoutingDetail, ByVal typRoutingDetailOrig As cls_MFG_RoutingDetail, ByVal iCompareNumberOfOPs As Integer, ByVal bChangeOriginal As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bChanged As Boolean = False
        Dim typOldMFG_RoutingOperation As cls_MFG_RoutingOperation
        Dim typNewMFG_RoutingOperation As cls_MFG_RoutingOperation
        Dim lCount As Integer

        Try
            With typRoutingDetail

                ' IDs of zero or below mean "not set" and are ignored. For example, a new
                ' WarehouseID of 0 against an original of 4 reports no change.
                If .WarehouseID > 0 And .WarehouseID <> typRoutingDetailOrig.WarehouseID Then
                    If bChangeOriginal Then
                        typRoutingDetailOrig.WarehouseID = .WarehouseID
                    End If

                    bChanged = True
                End If

                If .FGWarehouseID > 0 And .FGWarehouseID <> typRoutingDetailOrig.FGWarehouseID Then
                    If bChangeOriginal Then
                        typRoutingDetailOrig.FGWarehouseID = .FGWarehouseID
                    End If

                    bChanged = True
                End If

                If .WorkCentreID > 0 And .WorkCentreID <> typRoutingDetailOrig.WorkCentreID Then
                    If bChangeOriginal Then
                        typRoutingDetailOrig.WorkCentreID = .WorkCentreID
                    End If

                    bChanged = True
                End If

                ' Quantities use <> 0 rather than > 0, so a negative batch size still counts as
                ' given and can register a change.
                If .BatchSize <> 0 And .BatchSize <> typRoutingDetailOrig.BatchSize Then
                    If bChangeOriginal Then
                        typRoutingDetailOrig.BatchSize = .BatchSize
                    End If

                    bChanged = True
                End If

                If .BudgetHours <> 0 And .BudgetHours <> typRoutingDetailOrig.BudgetHours Then
                    If bChangeOriginal Then
                        typRoutingDetailOrig.BudgetHours = .BudgetHours
                    End If

                    bChanged = True
                End If

                If .DebitMaterial <> 0 And .DebitMaterial <> typRoutingDetailOrig.DebitMaterial Then
                    If bChangeOriginal Then
                        typRoutingDetailOrig.DebitMaterial = .DebitMaterial
                    End If

                    bChanged = True
                End If

                If .CreditFinishedGoods <> 0 And .CreditFinishedGoods <> typRoutingDetailOrig.CreditFinishedGoods Then
                    If bChangeOriginal Then
                        typRoutingDetailOrig.CreditFinishedGoods = .CreditFinishedGoods
                    End If

                    bChanged = True
                End If

            End With

            ' With 0 only the header is compared. With 1, lines are compared only when both lists
            ' have the same length. Any other value compares lines and also treats a difference in
            ' length as a change.
            Select Case iCompareNumberOfOPs

                Case 0
                    'no need to do anything
                    Return bChanged

                Case 1
                    ' With 1 and lists of different lengths, the result is the header comparison
                    ' alone. The length difference itself is not counted.
                    If typRoutingDetail.OperationLines.Count <> typRoutingDetailOrig.OperationLines.Count Then
                        Return bChanged
                    End If

            End Select

            ' A longer or shorter list marks a change here, but the loop below still runs so that
            ' matching positions can be merged when bChangeOriginal is set.
            If typRoutingDetail.OperationLines.Count <> typRoutingDetailOrig.OperationLines.Count Then
                bChanged = True
            End If

            ' lCount starts at -1 so that the increment at the top of the loop makes it a 0-based
            ' index into both lists.
            lCount = -1
            For Each typNewMFG_RoutingOperation In typRoutingDetail.OperationLines
                lCount = lCount + 1
                ' New lines beyond the end of the original list mark a change and end the loop.
                ' Original lines beyond the end of the new list are never visited, so they are
                ' caught only by the length check above.
                If typRoutingDetailOrig.OperationLines.Count - 1 < lCount Then
                    bChanged = True
                    Exit For
                End If

                ' Lines are paired by position, not by any key, so reordering the same operations
                ' reads as a change on every moved position.
                typOldMFG_RoutingOperation = typRoutingDetailOrig.OperationLines(lCount)

                With typNewMFG_RoutingOperation
                    ' The rules for operation lines match the header rules: IDs must be positive
                    ' and hours non-zero to count as given.
                    If .WorkCentreID > 0 And .WorkCentreID <> typOldMFG_RoutingOperation.WorkCentreID Then
                        If bChangeOriginal Then
                            typOldMFG_RoutingOperation.WorkCentreID = .WorkCentreID
                        End If

                        bChanged = True
                    End If

                    If .SetupHours <> 0 And .SetupHours <> typOldMFG_RoutingOperation.SetupHours Then
                        If bChangeOriginal Then
                            typOldMFG_RoutingOperation.SetupHours = .SetupHours
                        End If

                        bChanged = True
                    End If

                    If .FabricationHours <> 0 And .FabricationHours <> typOldMFG_RoutingOperation.FabricationHours Then
                        If bChangeOriginal Then
                            typOldMFG_RoutingOperation.FabricationHours = .FabricationHours
                        End If

                        bChanged = True
                    End If

                    If .OperationTypeID > 0 And .OperationTypeID <> typOldMFG_RoutingOperation.OperationTypeID Then
                        If bChangeOriginal Then
                            typOldMFG_RoutingOperation.OperationTypeID = .OperationTypeID
                        End If

                        bChanged = True
                    End If

                    ' ProductID, OperationDesc and Quantity have no "given" guard, so clearing
                    ' them to zero or empty does count as a change, unlike the other fields.
                    If .ProductID <> typOldMFG_RoutingOperation.ProductID Then
                        If bChangeOriginal Then
                            typOldMFG_RoutingOperation.ProductID = .ProductID
                        End If

                        bChanged = True
                    End If

                    If .OperationDesc <> typOldMFG_RoutingOperation.OperationDesc Then
                        If bChangeOriginal Then
                            typOldMFG_RoutingOperation.OperationDesc = .OperationDesc
                        End If

                        bChanged = True
                    End If

                    If .Quantity <> typOldMFG_RoutingOperation.Quantity Then
                        If bChangeOriginal Then
                            typOldMFG_RoutingOperation.Quantity = .Quantity
                        End If

                        bChanged = True
                    End If

                    ' UnitCount must be positive, so a zero or negative unit count is ignored even
                    ' though Quantity is not.
                    If .UnitCount > 0 And .UnitCount <> typOldMFG_RoutingOperation.UnitCount Then
                        If bChangeOriginal Then
                            typOldMFG_RoutingOperation.UnitCount = .UnitCount
                        End If

                        bChanged = True
                    End If

                    ' A blank or whitespace-only new reference is ignored. A non-blank one is
                    ' compared untrimmed, so a difference only in surrounding spaces still counts
                    ' as a change.
                    If .DrawingReference.Trim <> "" And .DrawingReference <> typOldMFG_RoutingOperation.DrawingReference Then
                        If bChangeOriginal Then
                            typOldMFG_RoutingOperation.DrawingReference = .DrawingReference
                        End If

                        bChanged = True
                    End If

                    If .MoveTo.Trim <> "" And .MoveTo <> typOldMFG_RoutingOperation.MoveTo Then
                        If bChangeOriginal Then
                            typOldMFG_RoutingOperation.MoveTo = .MoveTo
                        End If

                        bChanged = True
                    End If
                End With

                ' When only detecting, the first difference found is enough. When merging, the
                ' loop keeps going so that every differing value on every compared line is copied.
                If Not bChangeOriginal And bChanged Then
                    Return True
                End If

                ' Stops after index iCompareNumberOfOPs. For example, a value of 2 compares the
                ' lines at positions 0, 1 and 2, while any value of at least the line count
                ' compares them all.
                If lCount >= iCompareNumberOfOPs Then
                    Exit For
                End If

            Next

            ' Reached when the loop finished or was cut short by the length or count limits.
            Return bChanged

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        ' Reached only after an exception. A comparison that failed is reported as "changed", so
        ' callers treat it as needing a save.
        Return True
    End Function

    ''' <summary>
    ''' Saves an existing routing. It first settles the default flag against other routings on the
    ''' same BOM, which may show a message or a yes/no question. It then runs the default reset and
    ''' the header UPDATE as one batch, and saves the operation lines through clsRoutingOperation.
    ''' When bWithinTxn is False this method begins, commits or rolls back its own transaction;
    ''' otherwise the caller owns all three. Returns True only when every step succeeded.
    ''' </summary>
    Public Shared Function UpdateMFG_RoutingDetail(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bComplete As Boolean = False
        Dim sSQL As String

        Try
            sSQL = ""

            ' The check runs only when the row claims to be the default or is active. An inactive,
            ' non-default row is saved as is.
            If typMFG_RoutingDetail.DefaultEntry = YesNoType.Yes Or typMFG_RoutingDetail.Active = YesNoType.Yes Then
                sSQL = "SELECT TOP 1 ID FROM MFG_RoutingDetail WHERE BOMID = " & typMFG_RoutingDetail.BOMID
                ' An active row looks for another default. An inactive row that claims to be the
                ' default looks for any other active row that could hold the default instead.
                If typMFG_RoutingDetail.Active = YesNoType.Yes Then
                    ' The & operator turns the enum into its numeric value, so the SQL compares
                    ' the column against the stored number.
                    sSQL = sSQL & " AND DefaultEntry = " & YesNoType.Yes
                Else
                    sSQL = sSQL & " AND Active = " & YesNoType.Yes
                End If
                ' Excludes the row being saved, so its own current flags never count as "another"
                ' routing.
                sSQL = sSQL & " AND ID <> " & typMFG_RoutingDetail.ID
                Dim dtsDefault = typConnection.dbcConnector.GetDataSet(sSQL)
                ' Error stops the save. True (no other row found) makes this row the default.
                ' False means another row exists, and the outcome depends on whether this row is
                ' active.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDefault)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.True
                        ' For example, an active routing on a BOM that has no other default
                        ' becomes the default automatically, with no question asked.
                        typMFG_RoutingDetail.DefaultEntry = YesNoType.Yes
                    Case TrueFalseErrorType.False
                        ' An inactive routing may not stay the default while another active
                        ' routing exists on the BOM, so the save is refused with message
                        ' clsRoutingDetail_2.
                        If typMFG_RoutingDetail.Active = YesNoType.No Then
                            typConnection.chlHandler.MLMsg_Handler("clsRoutingDetail_2", MsgBoxStyle.Exclamation)
                            Return False
                        End If

                        ' Another default exists. The user chooses whether this active routing
                        ' takes over, and answering No clears this row's default flag even if it
                        ' was set before.
                        If typConnection.chlHandler.MLMsg_Handler("clsRoutingDetail_1", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                            typMFG_RoutingDetail.DefaultEntry = YesNoType.Yes
                        Else
                            typMFG_RoutingDetail.DefaultEntry = YesNoType.No
                        End If
                    Case Else
                End Select
            End If

            'If we have selected to make this the default, make sure the other entries are reset.
            sSQL = ""
            ' The reset covers every routing on the BOM, including this one. That works because
            ' the row's own UPDATE runs later in the same batch and writes DefaultEntry back.
            ' Reversing the order would leave the BOM with no default.
            If typMFG_RoutingDetail.DefaultEntry = YesNoType.Yes Then
                sSQL = "UPDATE MFG_RoutingDetail SET DefaultEntry = 0 WHERE BOMID = " & typMFG_RoutingDetail.BOMID & vbNewLine
            End If

            ' The UPDATE text begins with a space, so it stays a separate statement after the
            ' reset line.
            sSQL = sSQL & GetSQL_Update_MFG_RoutingDetail(typMFG_RoutingDetail, typConnection)

            bComplete = True
            ' Inside a caller's transaction, this method only executes statements and leaves the
            ' outcome to the caller.
            If Not bWithinTxn Then
                bComplete = typConnection.dbcConnector.BeginTransaction
                ' Exit Try skips the result assignment below, so the function returns False
                ' without running any SQL.
                If Not bComplete Then Exit Try
            End If

            ' The reset and the header update travel in one call, so both succeed or fail
            ' together.
            bComplete = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bComplete Then
                ' Operation lines are saved only after the header succeeded and inside the same
                ' transaction, so a failure here also rolls back the header when this method owns
                ' the transaction.
                bComplete = clsRoutingOperation.SaveRoutingOperations(typMFG_RoutingDetail, typConnection)
            End If

            If Not bWithinTxn Then
                If bComplete Then
                    bComplete = typConnection.dbcConnector.CommitTransaction
                End If

                ' Any failed step, including a failed commit, ends in a rollback and a report of
                ' the data layer's last exception.
                If Not bComplete Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            UpdateMFG_RoutingDetail = bComplete
        Catch ex As Exception
            ' Inside a caller's transaction the rollback is left to the caller. The function
            ' result is still False because it is assigned only at the end of the Try.
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Inserts a new routing. It decides the default flag, computes the next issue number inside
    ''' the SQL batch, reads back the new identity, saves the operation lines and can optionally
    ''' deactivate the routing this one was copied from. Transaction ownership follows bWithinTxn as
    ''' in UpdateMFG_RoutingDetail. Returns bComplete, which is True only when every step that ran
    ''' succeeded.
    ''' </summary>
    Public Shared Function InsertMFG_RoutingDetail(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bComplete As Boolean = False
        Dim sSQL As String

        Try
            sSQL = ""

            ' Any existing routing on the BOM, active or not, leads to the question below. Only
            ' the first routing of a BOM becomes the default automatically.
            sSQL = "SELECT TOP 1 ID FROM MFG_RoutingDetail WHERE BOMID = " & typMFG_RoutingDetail.BOMID
            Dim dtsDefault = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDefault)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    typMFG_RoutingDetail.DefaultEntry = YesNoType.Yes
                Case TrueFalseErrorType.False
                    ' For example, adding a second routing to BOM 7 asks whether the new one
                    ' should become the default. Answering Yes causes the reset below to clear the
                    ' flag on the existing routings.
                    If typConnection.chlHandler.MLMsg_Handler("clsRoutingDetail_1", MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                        typMFG_RoutingDetail.DefaultEntry = YesNoType.Yes
                    Else
                        typMFG_RoutingDetail.DefaultEntry = YesNoType.No
                    End If
                Case Else
            End Select

            'If we have selected to make this the default, make sure the other entries are reset.
            sSQL = "DECLARE @IssueNo AS Int " & vbNewLine
            ' The reset runs before the INSERT, so the new row is the only default on the BOM once
            ' the batch succeeds.
            If typMFG_RoutingDetail.DefaultEntry = YesNoType.Yes Then
                sSQL = sSQL & "UPDATE MFG_RoutingDetail SET DefaultEntry = 0 WHERE BOMID = " & typMFG_RoutingDetail.BOMID & vbNewLine
            End If
            ' The next issue number is computed by the server inside the same batch. For example,
            ' existing issues 1, 2 and 3 on the BOM give @IssueNo = 4, and a BOM with no routings
            ' gives 1. The INSERT text begins with a space, which separates it from the closing
            ' parenthesis.
            sSQL = sSQL & "SET @IssueNo = (" & GetSQL_LargestIssue(typMFG_RoutingDetail, typConnection) & ")"
            ' The variable name is passed as text, so the INSERT reads the computed @IssueNo and
            ' ignores the object's IssueNo property.
            sSQL = sSQL & GetSQL_Insert_MFG_RoutingDetail(typMFG_RoutingDetail, "@IssueNo", typConnection)

            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            ' The whole batch is a single call: declare, optional reset, issue number and insert.
            bComplete = typConnection.dbcConnector.ExecSQL(sSQL)

            If bComplete Then
                ' The new ID is read straight after the insert and stored on the object before the
                ' operation lines are saved, so that save sees the new routing's ID.
                typMFG_RoutingDetail.ID = typConnection.dbcConnector.Identity
                bComplete = clsRoutingOperation.SaveRoutingOperations(typMFG_RoutingDetail, typConnection)
            End If

            ' _MakeOldInactive is honoured only after the insert and the lines succeeded. The
            ' routing deactivated is _OriginalID, which GetMFG_RoutingDetail sets when the loaded
            ' routing is already used by a job.
            If bComplete And typMFG_RoutingDetail._MakeOldInactive Then
                bComplete = MakeOldInactive(typMFG_RoutingDetail, typConnection)
            End If

            ' Commit or roll back only when this method opened the transaction.
            If Not bWithinTxn Then
                If bComplete Then
                    bComplete = typConnection.dbcConnector.CommitTransaction
                End If

                If Not bComplete Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            ' Inside a caller's transaction the rollback is left to the caller.
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return bComplete
    End Function

    Public Shared Function GetSQL_Insert_MFG_RoutingDetail(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal sSQL_IssueNo As String, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_MFG_RoutingDetail = ""

        Try
            With typMFG_RoutingDetail
                ' The statement begins with a space, so it can be appended directly after other
                ' SQL text in a batch.
                GetSQL_Insert_MFG_RoutingDetail = " INSERT INTO [MFG_RoutingDetail] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & " ( "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & "  [BOMID] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [IssueNo] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [DefaultEntry] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [BatchSize] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [WarehouseID] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [FGWarehouseID] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [BudgetHours] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [BudgetAmount] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [DebitMaterial] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [CreditFinishedGoods] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [Notes] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [Active] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [WorkCentreID] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", [LastUpdated] "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & " ) "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & " VALUES "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & " ( "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & "  " & .BOMID
                ' The IssueNo value is inserted unquoted, exactly as the caller supplied it.
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & sSQL_IssueNo
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & .DefaultEntry
                ' Decimal values are formatted with InvariantCulture. On a machine that uses a
                ' comma for decimals, a value like 1.5 would otherwise become "1,5" and be read as
                ' two separate values.
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & .BatchSize.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & .WarehouseID
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & .FGWarehouseID
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & .BudgetHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & .BudgetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & .DebitMaterial
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & .CreditFinishedGoods
                ' Notes is the only text column and goes through the data layer's Str2SQL instead
                ' of being concatenated directly.
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & .Active
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", " & .WorkCentreID
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & ", getdate() "
                GetSQL_Insert_MFG_RoutingDetail = GetSQL_Insert_MFG_RoutingDetail & " ) "

            End With
        Catch ex As Exception
            ' On failure the caller gets a LogCriticalError call in place of the INSERT, so a
            ' batch that includes this text runs that call rather than a partial statement.
            GetSQL_Insert_MFG_RoutingDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return GetSQL_Insert_MFG_RoutingDetail
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every stored column of the row matched by ID, including
    ''' BOMID and IssueNo from the object, and stamps LastUpdated with the server time. It uses the
    ''' same number formatting and error text conventions as the INSERT builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_RoutingDetail(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_MFG_RoutingDetail = ""

        Try
            With typMFG_RoutingDetail
                GetSQL_Update_MFG_RoutingDetail = " UPDATE [MFG_RoutingDetail] "
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & " SET "
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & "  [BOMID] = " & .BOMID
                ' Unlike the INSERT, the issue number here comes from the object, so an update
                ' never renumbers a routing.
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [IssueNo] = " & .IssueNo
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [DefaultEntry] = " & .DefaultEntry
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [BatchSize] = " & .BatchSize.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [WarehouseID] = " & .WarehouseID
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [FGWarehouseID] = " & .FGWarehouseID
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [BudgetHours] = " & .BudgetHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [BudgetAmount] = " & .BudgetAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [DebitMaterial] = " & .DebitMaterial
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [CreditFinishedGoods] = " & .CreditFinishedGoods
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [Active] = " & .Active
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [WorkCentreID] = " & .WorkCentreID
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & ", [LastUpdated] = getdate() "
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & " WHERE "
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & " [ID] "
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & " = "
                GetSQL_Update_MFG_RoutingDetail = GetSQL_Update_MFG_RoutingDetail & .ID

            End With
        Catch ex As Exception
            GetSQL_Update_MFG_RoutingDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return GetSQL_Update_MFG_RoutingDetail
    End Function

    ''' <summary>
    ''' Builds a DELETE for one row by ID only. The routing's operation lines are not part of this
    ''' statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_RoutingDetail(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_MFG_RoutingDetail = ""

        Try
            GetSQL_Delete_MFG_RoutingDetail = " DELETE [MFG_RoutingDetail] "
            GetSQL_Delete_MFG_RoutingDetail = GetSQL_Delete_MFG_RoutingDetail & " WHERE "
            GetSQL_Delete_MFG_RoutingDetail = GetSQL_Delete_MFG_RoutingDetail & " [ID] = " & typMFG_RoutingDetail.ID

        Catch ex As Exception
            GetSQL_Delete_MFG_RoutingDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return GetSQL_Delete_MFG_RoutingDetail
    End Function

    ''' <summary>
    ''' Builds the SELECT whose column list matches the fields Populate_MFG_RoutingDetail reads.
    ''' sCondition is appended verbatim and must supply its own leading space and keyword, for
    ''' example " WHERE [ID] = 12".
    ''' </summary>
    Public Shared Function GetSQL_MFG_RoutingDetail(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_MFG_RoutingDetail = ""

        Try
            GetSQL_MFG_RoutingDetail = " SELECT "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & "  [ID] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [BOMID] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [DefaultEntry] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [IssueNo] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [BatchSize] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [WarehouseID] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [FGWarehouseID] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [BudgetHours] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [BudgetAmount] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [DebitMaterial] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [CreditFinishedGoods] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [Notes] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [LastUpdated] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [Active] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & ", [WorkCentreID] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & " FROM [MFG_RoutingDetail] "
            GetSQL_MFG_RoutingDetail = GetSQL_MFG_RoutingDetail & sCondition
        Catch ex As Exception
            GetSQL_MFG_RoutingDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return GetSQL_MFG_RoutingDetail
    End Function

    ''' <summary>
    ''' Despite its name, the query returns the next issue number for the routing's BOM:
    ''' MAX(IssueNo) + 1, or 1 when the BOM has no routings. For example, issues 2 and 5 give 6. It
    ''' has no terminator, so it can be placed inside parentheses as a subquery or run on its own.
    ''' </summary>
    Public Shared Function GetSQL_LargestIssue(ByVal typMFG_RoutingDetail As cls_MFG_RoutingDetail, ByVal typConnection As clsConnectionVars) As String
        GetSQL_LargestIssue = ""

        Try
            GetSQL_LargestIssue = " SELECT CASE WHEN MAX(IssueNo) IS NULL THEN " & vbNewLine
            GetSQL_LargestIssue = GetSQL_LargestIssue & "   1 " & vbNewLine
            GetSQL_LargestIssue = GetSQL_LargestIssue & " ELSE " & vbNewLine
            GetSQL_LargestIssue = GetSQL_LargestIssue & "   MAX(IssueNo) + 1 " & vbNewLine
            GetSQL_LargestIssue = GetSQL_LargestIssue & " END AS IssueNo " & vbNewLine
            GetSQL_LargestIssue = GetSQL_LargestIssue & " FROM " & vbNewLine
            GetSQL_LargestIssue = GetSQL_LargestIssue & " MFG_RoutingDetail " & vbNewLine
            ' Only BOMID is read from the object, so a new object that carries just a BOMID is
            ' enough.
            GetSQL_LargestIssue = GetSQL_LargestIssue & " WHERE BOMID = " & typMFG_RoutingDetail.BOMID & vbNewLine

        Catch ex As Exception
            GetSQL_LargestIssue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return GetSQL_LargestIssue
    End Function

    Public Shared Function GetSQL_CopyRouting(ByVal lBOMID As Long, ByVal lRoutingID As Long, ByVal bCopyExistDefault As Boolean, ByVal typConnection As clsConnectionVars) As String
        GetSQL_CopyRouting = ""

        Try
            GetSQL_CopyRouting = GetSQL_CopyRouting & "INSERT INTO MFG_RoutingDetail("
            GetSQL_CopyRouting = GetSQL_CopyRouting & "  [BOMID] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [IssueNo] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [DefaultEntry] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [BatchSize] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [WarehouseID] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [FGWarehouseID] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [BudgetHours] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [BudgetAmount] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [DebitMaterial] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [CreditFinishedGoods] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [Notes] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [LastUpdated] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [Active] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [WorkCentreID] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & " ) " & vbNewLine
            GetSQL_CopyRouting = GetSQL_CopyRouting & " SELECT "
            GetSQL_CopyRouting = GetSQL_CopyRouting & "  " & lBOMID
            ' @IssueNo is not declared here and comes from the surrounding batch, as built by
            ' CopyRoutingDetails.
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", @IssueNo "
            If bCopyExistDefault Then
                GetSQL_CopyRouting = GetSQL_CopyRouting & ", [DefaultEntry] "
            Else
                ' A forced default is written without clearing other defaults on the target BOM.
                GetSQL_CopyRouting = GetSQL_CopyRouting & ", " & YesNoType.Yes
            End If
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [BatchSize] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [WarehouseID] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [FGWarehouseID] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [BudgetHours] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [BudgetAmount] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [DebitMaterial] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [CreditFinishedGoods] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [Notes] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", GetDate() "
            ' This value fills the Active column, because the SELECT list follows the INSERT
            ' column order (Notes, LastUpdated, Active, WorkCentreID).
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", " & YesNoType.Yes
            GetSQL_CopyRouting = GetSQL_CopyRouting & ", [WorkCentreID] "
            GetSQL_CopyRouting = GetSQL_CopyRouting & " FROM MFG_RoutingDetail WHERE ID = " & lRoutingID & vbNewLine

        Catch ex As Exception
            GetSQL_CopyRouting = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return GetSQL_CopyRouting
    End Function

    ''' <summary>
    ''' This overload only reorders the arguments and passes them to the overload that takes the
    ''' connection first.
    ''' </summary>
    Public Shared Function GetSQL_GetProductDefaultRoutingID(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars, Optional lBOMID As Long = 0) As String

        GetSQL_GetProductDefaultRoutingID = ""
        Try
            ' The argument types (connection, Long, Long) select the other overload, not this one,
            ' so the call does not recurse.
            GetSQL_GetProductDefaultRoutingID = GetSQL_GetProductDefaultRoutingID(typConnection, lProductID, lBOMID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return GetSQL_GetProductDefaultRoutingID
    End Function

    ''' <summary>
    ''' Builds a query for routing IDs of a product, joined through MFG_BOM so that the product's ID
    ''' must match.
    ''' </summary>
    Public Shared Function GetSQL_GetProductDefaultRoutingID(ByVal typConnection As clsConnectionVars, ByVal lProductID As Long, Optional lBOMID As Long = 0) As String
        GetSQL_GetProductDefaultRoutingID = ""

        Try
            Dim sSQL As String = ""

            sSQL = "SELECT MFG_RoutingDetail.ID FROM MFG_RoutingDetail "
            sSQL = sSQL & " INNER JOIN MFG_BOM ON MFG_BOM.ID = MFG_RoutingDetail.BOMID "
            sSQL = sSQL & " WHERE MFG_BOM.ProductID = " & lProductID
            ' With no BOM given, both the BOM and the routing must be the defaults. With a BOM
            ' given, every routing of that BOM matches, and since there is no ORDER BY, the
            ' database decides which comes first.
            If lBOMID = 0 Then
                sSQL = sSQL & " AND MFG_BOM.DefaultEntry = " & YesNoType.Yes
                sSQL = sSQL & " AND MFG_RoutingDetail.DefaultEntry = " & YesNoType.Yes
            Else
                sSQL = sSQL & " AND MFG_RoutingDetail.BOMID = " & lBOMID
            End If

            GetSQL_GetProductDefaultRoutingID = sSQL

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return GetSQL_GetProductDefaultRoutingID
    End Function

    ''' <summary>
    ''' This overload only reorders the arguments and passes them to the overload that takes the
    ''' connection first.
    ''' </summary>
    Public Shared Function GetProductDefaultRoutingID(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars, Optional lBOMID As Long = 0) As Long
        GetProductDefaultRoutingID = 0

        Try
            GetProductDefaultRoutingID = GetProductDefaultRoutingID(typConnection, lProductID, lBOMID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return GetProductDefaultRoutingID
    End Function

    ''' <summary>
    ''' Runs the query above and returns the first ID, or 0 when nothing matched or the query
    ''' failed.
    ''' </summary>
    Public Shared Function GetProductDefaultRoutingID(ByVal typConnection As clsConnectionVars, ByVal lProductID As Long, Optional lBOMID As Long = 0) As Long
        GetProductDefaultRoutingID = 0

        Try
            Dim dclsDataLayer As iDatabaseInterface = typConnection.dbcConnector
            Dim chlErrorHandler As Handler = typConnection.chlHandler
            Dim sSQL As String
            Dim dtsRoutingDetails As DataSet

            sSQL = GetSQL_GetProductDefaultRoutingID(typConnection, lProductID, lBOMID)

            With dclsDataLayer
                dtsRoutingDetails = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dtsRoutingDetails)
                    Case TrueFalseErrorType.Error
                        chlErrorHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException)
                    Case TrueFalseErrorType.False
                        ' Val on the text form turns a non-numeric value into 0 instead of
                        ' throwing.
                        GetProductDefaultRoutingID = Val(dtsRoutingDetails.Tables(0).Rows(0).Item("ID").ToString)
                    Case TrueFalseErrorType.True
                        'Exit it.
                    Case Else
                        'Do Nothing
                End Select
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return GetProductDefaultRoutingID
    End Function

    ''' <summary>
    ''' This overload reorders the arguments and, through the next overload, loads by ID with the
    ''' same flags.
    ''' </summary>
    Public Shared Function GetMFG_RoutingDetail(ByVal lMFG_RoutingDetailID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bHeaderDetailsOnly As Boolean = False, Optional ByVal bApplyWastage As Boolean = False) As cls_MFG_RoutingDetail
        'This function will exit  with the MFG_RoutingDetail Type filled in for the selected MFG_RoutingDetail
        Dim typMFG_RoutingDetail As New cls_MFG_RoutingDetail

        Try
            typMFG_RoutingDetail = GetMFG_RoutingDetail(typConnection, lMFG_RoutingDetailID, bHeaderDetailsOnly, bApplyWastage)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return (typMFG_RoutingDetail)
    End Function

    ''' <summary>
    ''' Turns the ID into a " WHERE [ID] = n" condition and passes it to the loader that takes a
    ''' search clause.
    ''' </summary>
    Public Shared Function GetMFG_RoutingDetail(ByVal typConnection As clsConnectionVars, ByVal lMFG_RoutingDetailID As Long, Optional ByVal bHeaderDetailsOnly As Boolean = False, Optional ByVal bApplyWastage As Boolean = False) As cls_MFG_RoutingDetail
        'This function will exit  with the MFG_RoutingDetail Type filled in for the selected MFG_RoutingDetail
        Dim typMFG_RoutingDetail As New cls_MFG_RoutingDetail

        Try
            typMFG_RoutingDetail = GetMFG_RoutingDetail(typConnection, " WHERE [ID] = " & lMFG_RoutingDetailID, bHeaderDetailsOnly, bApplyWastage)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return (typMFG_RoutingDetail)
    End Function

    ''' <summary>
    ''' Search-clause form without the wastage flag. It always passes False for bApplyWastage.
    ''' </summary>
    Public Shared Function GetMFG_RoutingDetail(sSearchClause As String, typConnection As clsConnectionVars, Optional ByVal bHeaderDetailsOnly As Boolean = False) As cls_MFG_RoutingDetail
        Dim typMFG_RoutingDetail As New cls_MFG_RoutingDetail

        Try
            typMFG_RoutingDetail = GetMFG_RoutingDetail(typConnection, sSearchClause, bHeaderDetailsOnly, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return typMFG_RoutingDetail
    End Function
    ''' <summary>
    ''' Full loader. It maps the header from the first row that matches sSearchClause. Unless
    ''' bHeaderDetailsOnly is set, it also loads the BOM, marks the routing when any job uses it,
    ''' and appends its operation lines. Every path returns an object whose OperationLines array is
    ''' not Nothing.
    ''' </summary>
    Public Shared Function GetMFG_RoutingDetail(ByVal typConnection As clsConnectionVars, ByVal sSearchClause As String, Optional ByVal bHeaderDetailsOnly As Boolean = False, Optional ByVal bApplyWastage As Boolean = False) As cls_MFG_RoutingDetail
        'This function will exit  with the MFG_RoutingDetail Type filled in for the selected MFG_RoutingDetail
        Dim typMFG_RoutingDetail As New cls_MFG_RoutingDetail

        Try
            Dim dclsDataLayer As iDatabaseInterface = typConnection.dbcConnector
            Dim chlErrorHandler As Handler = typConnection.chlHandler
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_RoutingDetail(typConnection, sSearchClause)

            'Now that we have selected a MFG_RoutingDetail we want to go get the details.
            Dim dtsRoutingDetails As DataSet = dclsDataLayer.GetDataSet(sSQL)
            ' Only the first matching row is used, even when the clause matches several rows.
            typMFG_RoutingDetail = Populate_MFG_RoutingDetail(dtsRoutingDetails, typConnection)

            'Now get the MFG_RoutingDetail Lines.
            With typMFG_RoutingDetail

                ' Populate_MFG_RoutingDetail does not touch OperationLines when no row matched, so
                ' resetting it here keeps the array non-Nothing for callers either way.
                .OperationLines = Array.CreateInstance(GetType(cls_MFG_RoutingOperation), 0)
                If Not bHeaderDetailsOnly Then
                    If .BOMID > 0 Then
                        ' bApplyWastage is passed on to both the BOM load and the operation-line
                        ' load, so the BOM and the lines are calculated the same way.
                        .BOMDetails = clsBOM.GetMFG_BOM("WHERE ID = " & typMFG_RoutingDetail.BOMID, False, typConnection, False, " ", bApplyWastage)

                        ' One matching job row is enough, so TOP 1 avoids reading more.
                        sSQL = "SELECT TOP 1 ID FROM MFG_Job WHERE RoutingID = " & typMFG_RoutingDetail.ID
                        dtsRoutingDetails = dclsDataLayer.GetDataSet(sSQL)
                        Select Case dclsDataLayer.DatasetIsEmpty(dtsRoutingDetails)
                            Case TrueFalseErrorType.Error
                                chlErrorHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dclsDataLayer.GetErrorException, MsgBoxStyle.Critical)
                            Case TrueFalseErrorType.False
                                ' The original ID and issue number are kept so that
                                ' InsertMFG_RoutingDetail can later deactivate this routing when
                                ' it is saved as a new issue. When no job uses the routing, the
                                ' markers stay at their defaults.
                                ._UsedInJob = True
                                ._OriginalID = .ID
                                ._OriginalIssueNo = .IssueNo
                        End Select
                    End If

                    ' Lines are loaded only when a positive ID was read, so a search with no match
                    ' never queries operation lines.
                    If typMFG_RoutingDetail.ID > 0 Then
                        Dim dtvDetails = clsRoutingOperation.GetRoutingOperationLines(typMFG_RoutingDetail.ID, typConnection, bApplyWastage)
                        For lCount As Integer = 0 To dtvDetails.Count - 1
                            ' The array grows by one slot for each line, keeping earlier entries.
                            ' For example, three lines take it through lengths 1, 2 and 3, and
                            ' each new line fills the last slot.
                            ReDim Preserve typMFG_RoutingDetail.OperationLines(typMFG_RoutingDetail.OperationLines.Length)
                            typMFG_RoutingDetail.OperationLines(typMFG_RoutingDetail.OperationLines.Length - 1) = clsRoutingOperation.Populate_MFG_RoutingOperation(dtvDetails, typConnection, lCount)
                        Next
                    End If
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typMFG_RoutingDetail
    End Function

    ''' <summary>
    ''' Picks one routing for a BOM and loads it, by default as header only. Rows are ranked active
    ''' first, then default, then by the highest issue number. For example, among (active, not
    ''' default, issue 5), (active, default, issue 2) and (inactive, default, issue 9), the routing
    ''' with issue 2 is chosen. When nothing matches, the caller gets a new empty object.
    ''' </summary>
    Public Shared Function GetMFG_RoutingDetailDefault(ByVal typConnection As clsConnectionVars, ByVal lBOMID As Long, Optional ByVal bActiveOnly As Boolean = True, Optional ByVal bHeaderOnly As Boolean = True) As cls_MFG_RoutingDetail
        GetMFG_RoutingDetailDefault = New cls_MFG_RoutingDetail
        Try
            Dim dclsDataLayer As iDatabaseInterface = typConnection.dbcConnector
            Dim chlErrorHandler As Handler = typConnection.chlHandler
            Dim sSQL As String = ""
            Dim dtsDefaultDetail As DataSet
            Dim lRoutingID As Long = 0
            'Find the default Routing for the current BOM / product linked.
            'If there is no default set then just get the latest Routing.
            sSQL = " SELECT TOP 1 MFG_RoutingDetail.ID "
            sSQL = sSQL & " FROM MFG_RoutingDetail "
            sSQL = sSQL & " WHERE BOMID = " & lBOMID
            ' With bActiveOnly cleared, inactive routings can be chosen, but only when the BOM has
            ' no active routing, because of the ordering.
            If bActiveOnly Then sSQL = sSQL & " AND Active = 1 "
            sSQL = sSQL & " Order by Active DESC, DefaultEntry DESC, IssueNo DESC"

            dtsDefaultDetail = dclsDataLayer.GetDataSet(sSQL)
            Select Case dclsDataLayer.DatasetIsEmpty(dtsDefaultDetail)
                Case TrueFalseErrorType.Error
                    chlErrorHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dclsDataLayer.GetErrorException)
                Case TrueFalseErrorType.False
                    ' The ID column is converted into a Long here. Any value of 0 or less is
                    ' treated as "none found" below.
                    lRoutingID = dtsDefaultDetail.Tables(0).Rows(0).Item("ID")
                Case TrueFalseErrorType.True
                    'Do nothing.
                Case Else
                    'Do Nothing
            End Select

            If lRoutingID > 0 Then
                ' Only the header is loaded unless the caller passes False for bHeaderOnly.
                GetMFG_RoutingDetailDefault = GetMFG_RoutingDetail(typConnection, lRoutingID, bHeaderOnly)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Makes one routing the only default of its BOM in one transaction. An inactive routing is
    ''' refused with message clsRoutingDetail_3. An ID with no row passes the check and the updates
    ''' still run.
    ''' </summary>
    Public Shared Function MakeRoutingDefault(ByVal lRoutingID As Long, ByVal lBOMID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String
        Dim bComplete As Boolean

        Try
            sSQL = ""
            sSQL = " SELECT Active FROM MFG_RoutingDetail WHERE ID = " & lRoutingID
            Dim dtsRoutings = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRoutings)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
                Case TrueFalseErrorType.True

                Case Else
                    ' Case Else is reached when a row was found, and the default is allowed only
                    ' when that row is active.
                    If dtsRoutings.Tables(0).Rows(0).Item("Active") = YesNoType.No Then
                        typConnection.chlHandler.MLMsg_Handler("clsRoutingDetail_3", MsgBoxStyle.Exclamation)
                        Return False
                    End If
            End Select

            ' The reset comes first, so the second statement leaves this routing as the BOM's only
            ' default, provided it belongs to lBOMID.
            sSQL = "UPDATE MFG_RoutingDetail SET DefaultEntry = 0 WHERE BOMID = " & lBOMID & vbNewLine
            sSQL = sSQL & " UPDATE MFG_RoutingDetail SET DefaultEntry = 1 WHERE ID = " & lRoutingID

            ' The two statements are passed together to clsCommonFunctions.CompleteTransaction,
            ' and its result is returned.
            bComplete = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bComplete
    End Function

    ''' <summary>
    ''' Activates or deactivates a routing. Deactivating the current default is refused while
    ''' another active routing exists on the BOM, so the default must be moved first. Activating
    ''' always proceeds. Returns the transaction's result, or False when it is refused or the check
    ''' fails.
    ''' </summary>
    Public Shared Function SetRoutingActiveFlag(ByVal lRoutingID As Long, ByVal lBOMID As Long, ByVal iDefaultEntry As Integer, ByVal bActive As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String
        Dim bComplete As Boolean

        Try
            sSQL = ""

            Dim eActive As YesNoType
            If bActive Then
                eActive = YesNoType.Yes
            Else
                eActive = YesNoType.No
                ' Only a default routing being deactivated needs the check. A non-default routing
                ' can be switched off freely.
                If iDefaultEntry = 1 Then
                    sSQL = "SELECT TOP 1 ID FROM MFG_RoutingDetail WHERE BOMID = " & lBOMID
                    sSQL = sSQL & " AND Active = " & YesNoType.Yes
                    sSQL = sSQL & " AND ID <> " & lRoutingID
                    Dim dtsDefault = typConnection.dbcConnector.GetDataSet(sSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDefault)
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                        Case TrueFalseErrorType.False
                            ' Another active routing exists, so the default may not be
                            ' deactivated. The user sees message clsRoutingDetail_2 and nothing is
                            ' written.
                            typConnection.chlHandler.MLMsg_Handler("clsRoutingDetail_2", MsgBoxStyle.Exclamation)
                            Return False
                        Case Else
                    End Select
                End If
            End If

            ' When no other active routing exists, the default is deactivated and keeps its
            ' DefaultEntry flag.
            sSQL = sSQL & " UPDATE MFG_RoutingDetail SET Active = " & eActive & " WHERE ID = " & lRoutingID

            bComplete = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bComplete
    End Function

    ''' <summary>
    ''' Copies routings and their operations onto a newly saved BOM, according to _ExistRoutingID. A
    ''' value of 0 means there is nothing to copy. A value of -1 copies every active routing of the
    ''' BOM's _OriginalID and keeps their default flags. Any other value copies that single routing
    ''' and makes the copy the default.
    ''' </summary>
    Public Shared Function CopyRoutingDetails(ByVal typBOM As cls_MFG_BOM, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim bComplete As Boolean
        Dim typRoutingDetail As New cls_MFG_RoutingDetail

        Try
            ' Returning True here means that skipping the copy counts as success.
            If typBOM._ExistRoutingID = 0 Then
                Return True
            End If
            typRoutingDetail.BOMID = typBOM.ID
            ' Only BOMID is set on this temporary object, which is all GetSQL_LargestIssue needs
            ' to number issues on the target BOM.
            If typBOM._ExistRoutingID = -1 Then
                sSQL = "SELECT ID FROM MFG_RoutingDetail WHERE BOMID = " & typBOM._OriginalID
                sSQL = sSQL & " AND MFG_RoutingDetail.Active = " & YesNoType.Yes
                Dim dtsDefault = typConnection.dbcConnector.GetDataSet(sSQL)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDefault)
                    Case TrueFalseErrorType.Error
                        Return False
                    Case TrueFalseErrorType.True
                        'Do Nothing
                    Case Else
                        'Do Nothing.
                End Select
                ' Each routing is copied in its own batch, and @IssueNo is recomputed every time.
                ' For example, copying three routings onto a BOM with none gives issues 1, 2 and
                ' 3, because each batch sees the rows inserted before it. The loop stops at the
                ' first failure and returns False.
                For i As Integer = 0 To dtsDefault.Tables(0).Rows.Count - 1
                    sSQL = " DECLARE @IssueNo AS Int "
                    sSQL = sSQL & " DECLARE @RoutingID as bigint "
                    sSQL = sSQL & " SET @IssueNo = (" & GetSQL_LargestIssue(typRoutingDetail, typConnection) & ")"
                    ' True keeps each source routing's default flag on its copy.
                    sSQL = sSQL & GetSQL_CopyRouting(typBOM.ID, dtsDefault.Tables(0).Rows(i).Item("ID"), True, typConnection)
                    sSQL = sSQL & clsRoutingOperation.GetSQL_CopyRoutingOperation(dtsDefault.Tables(0).Rows(i).Item("ID"), typConnection)
                    bComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not bComplete Then Return False
                Next
            Else
                ' Single-routing copy. Same batch layout, with the default forced on the copy.
                sSQL = " DECLARE @IssueNo AS Int "
                sSQL = sSQL & " DECLARE @RoutingID as bigint "
                sSQL = sSQL & " SET @IssueNo = (" & GetSQL_LargestIssue(typRoutingDetail, typConnection) & ")"
                sSQL = sSQL & GetSQL_CopyRouting(typBOM.ID, typBOM._ExistRoutingID, False, typConnection)
                sSQL = sSQL & clsRoutingOperation.GetSQL_CopyRoutingOperation(typBOM._ExistRoutingID, typConnection)
                bComplete = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return bComplete
    End Function

    ''' <summary>
    ''' Runs the next-issue query on its own and returns that number (the BOM's highest issue plus
    ''' one, or 1 when the BOM has none). It returns 0 when the data layer reports an error.
    ''' </summary>
    Public Shared Function GetLargestIssue(ByVal typRouting As cls_MFG_RoutingDetail, ByVal typConnection As clsConnectionVars) As Integer

        Dim sSQL As String
        Dim iIssue As Integer

        Try
            sSQL = ""

            sSQL = GetSQL_LargestIssue(typRouting, typConnection)
            Dim dtsRoutingDetail = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsRoutingDetail)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return 0
                Case TrueFalseErrorType.True
                Case Else
                    ' The column alias IssueNo comes from GetSQL_LargestIssue, so both must keep
                    ' the same name.
                    iIssue = dtsRoutingDetail.Tables(0).Rows(0).Item("IssueNo")
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

        Return iIssue
    End Function

    ''' <summary>
    ''' Marks the routing recorded in _OriginalID as inactive. InsertMFG_RoutingDetail calls it
    ''' inside its own transaction after a new issue has been saved. Returns the data layer's
    ''' result, or False when an exception is reported.
    ''' </summary>
    Public Shared Function MakeOldInactive(ByVal typRouting As cls_MFG_RoutingDetail, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String

        Try
            sSQL = ""

            sSQL = " UPDATE MFG_RoutingDetail SET Active = " & YesNoType.No
            sSQL = sSQL & " WHERE ID = " & typRouting._OriginalID

            MakeOldInactive = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Lookup for the advanced text box. It finds exactly one routing by ID or by its BOM's name
    ''' and writes back the ID and name through the ByRef arguments. It returns False when nothing
    ''' matches, when several rows match or when the query fails. This instance method queries
    ''' through chlHandler.DatabaseObject instead of a connection object.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            'Initialise the variables.
            Dim sSQL As String = ""

            ' A code search with an empty code is answered False before any query runs.
            If eSearch = AdvancedTextBox.eSearchField.Code And sCode = "" Then
                Return False
            End If

            'Build the SQL statement.
            sSQL = sSQL & " SELECT "
            ' The routing itself has no code column, so the BOM's Name is returned as the code.
            ' The LEFT JOIN keeps routings whose BOM row is missing.
            sSQL = sSQL & "    MFG_RoutingDetail.[ID] "
            sSQL = sSQL & "  , MFG_BOM.Name "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "   [MFG_RoutingDetail] "
            sSQL = sSQL & "   LEFT JOIN [MFG_BOM] ON [MFG_BOM].[ID] = [MFG_RoutingDetail].[BOMID] "

            'Is the search based on the (non-editable) ID field.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID search matches the routing's own ID, not the BOM's.
                sSQL = sSQL & " WHERE MFG_RoutingDetail.[ID] = " & lID
            Else
                ' "WHERE 1 = 1" lets each branch below add its condition as "AND ..." without
                ' checking whether a WHERE clause already exists.
                sSQL = sSQL & " WHERE 1 = 1 "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        ' A code search matches the BOM name exactly, so every routing of that BOM
                        ' matches, and a BOM with more than one routing ends as a failed lookup.
                        sSQL = sSQL & " AND [Name] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case AdvancedTextBox.eSearchField.Code
                        sSQL = sSQL & " AND [ID] = 0 "

                    ' A description search adds no filter, so it succeeds only when the table
                    ' holds a single routing.
                    Case AdvancedTextBox.eSearchField.Description

                    Case AdvancedTextBox.eSearchField.Description

                    Case AdvancedTextBox.eSearchField.ID
                        'Do nothing specific.

                    Case Else

                End Select
            End If

            'Now get the details.
            Dim dtsMFGRouting = chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' Error reports and fails, and True (no rows) fails quietly. False carries on to check
            ' that the match is unique.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsMFGRouting)

                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    'No records exist
                    Return False

                Case TrueFalseErrorType.False
                    ' More than one row is ambiguous. Returning False keeps the text box from
                    ' choosing a routing at random.
                    If dtsMFGRouting.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    'Only one record found - this is good.
                    sCode = dtsMFGRouting.Tables(0).Rows(0).Item("Name").ToString
                    ' Routings have no description, so the description is always cleared.
                    sDescription = ""
                    ' The ByRef arguments are updated only on a unique match, so a failed lookup
                    ' leaves the caller's values unchanged.
                    lID = dtsMFGRouting.Tables(0).Rows(0).Item("ID")
                    Return True

                Case Else
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try
        ' Reached after an exception, or when DatasetIsEmpty returns a state the Select does not
        ' handle.
        Return False
    End Function

End Class
