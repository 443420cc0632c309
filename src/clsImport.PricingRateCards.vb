' Turns the validated rows of imported rate-card data into pricing parcels, then writes those
' parcels to the database. WritePricingRateCardsToClass reads the import table in template sort
' order. It builds parcels for the main pricing code and for each linked extra charge, then passes
' them to ProcessPricingParcels, which sorts them and folds matching neighbours together through
' AddOrMergePricingParcel. The result is stored in ImportedClass, the state shared with
' WritePricingRateCardsToDB, so the class step must run before the database step.
' WritePricingRateCardsToDB turns each distinct parcel into a cls_Pricing, generates its save SQL
' and runs it all inside one transaction that is committed or rolled back as a whole.
Imports Newtonsoft.Json
Imports System.Web.HttpUtility
Imports DBConnector
Imports AdvancedSearch
Imports CentralHandlerLibrary
Imports ManageParameters
Imports CommonLibrary
Imports DevExpress.Utils
Imports icsSync
Imports ICSharpCode.SharpZipLib.Core
Imports Pricing
Imports StdGrid


Partial Public Class clsImport
    Implements IDisposable

    ''' <summary>
    ''' Returns True only when every parcel's SQL ran and the commit succeeded. A cancelled
    ''' confirmation, an empty or Nothing ImportedClass, or any failure returns False.
    ''' </summary>
    Private Function WritePricingRateCardsToDB(ByVal bSuppressConfirmationMessage As Boolean) As Boolean

        Dim bReturnValue As Boolean = False
        Dim sSQL_Main As String
        Dim bInTransaction As Boolean = False

        Try

            Dim lstNewPPList As List(Of clsPriceParcel)
            Dim lngNewPricingCode As Long
            Dim objPricing As cls_Pricing

            lstNewPPList = ImportedClass

            sSQL_Main = ""

            If Not lstNewPPList Is Nothing Then
                If lstNewPPList.Count > 0 Then

                    If Not bSuppressConfirmationMessage Then
                        ' Cancelling leaves through Exit Try before any transaction starts, so the
                        ' method returns False with nothing written.
                        If _typConnection.chlHandler.MLMsg_Handler("You are about to write directly to the Database" & vbNewLine & "Are you sure?", MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical Or MsgBoxStyle.Question) = MsgBoxResult.Cancel Then Exit Try

                    End If


                    bReturnValue = _typConnection.dbcConnector.BeginTransaction()
                    ' bInTransaction tells the Catch block whether a rollback is still owed; it is
                    ' cleared once commit or rollback has been attempted.
                    bInTransaction = bReturnValue

                    If bReturnValue Then


                        Dim lngRecordCount As Integer

                        ' remove duplicates
                        Dim lstNewPPListUnique As List(Of clsPriceParcel)
                        ' Distinct relies on DefaultPPComparer for equality, so parcels it judges
                        ' equal are saved once, and the progress total counts only the
                        ' de-duplicated parcels.
                        lstNewPPListUnique = lstNewPPList.Distinct(New DefaultPPComparer).ToList()

                        ProgressReset(lstNewPPListUnique.Count)

                        lngRecordCount = 0
                        sSQL_Main = ""

                        For Each typPricingParcel As clsPriceParcel In lstNewPPListUnique

                            ' #NewPricingSaveProcess
                            lngNewPricingCode = typPricingParcel.typPricingHeader._PricingCodeEnum

                            objPricing = New cls_Pricing


                            ' Works on clones of the header and effective date rather than the
                            ' parcel's own objects, since _UseEndDate and QuantityBreak are set on
                            ' them below.
                            objPricing.Pricing = typPricingParcel.typPricingHeader.Clone
                            objPricing.Pricing.PricingEffectiveDate = typPricingParcel.typEffDate.Clone

                            ' we don't have anywhere to set the UseEndDate flag in the template, so by definition I'll only set
                            '  it to be True here by default if we actually have a variance between Start and End date
                            If Not IsDBNull(typPricingParcel.typEffDate.EndDate) AndAlso IsDate(typPricingParcel.typEffDate.EndDate) _
                                            AndAlso typPricingParcel.typEffDate.EndDate.Date > typPricingParcel.typEffDate.EffectiveDate.Date Then
                                ' For example, an end date one day after the effective date sets
                                ' the flag, while an end date on the same day leaves the cloned
                                ' value unchanged.
                                objPricing.Pricing.PricingEffectiveDate._UseEndDate = True
                            End If


                            ' A parcel without breaks still gets an empty SortedList. Otherwise
                            ' three breaks become keys 1, 2 and 3 in list order, each holding a
                            ' clone.
                            If typPricingParcel.typQBList Is Nothing Then
                                objPricing.Pricing.PricingEffectiveDate.QuantityBreak = New SortedList
                            Else

                                ' the list of quantity breaks is numbered from 1
                                ' and then converted to a SortedList

                                objPricing.Pricing.PricingEffectiveDate.QuantityBreak = New SortedList( _
                                typPricingParcel.typQBList _
                                .Select(Function(x, index) New With {.Index = index + 1, .QB = x.Clone}) _
                                .ToDictionary(Function(key) key.Index, Function(value) value.QB))

                            End If

                            ' add to the SQL string the next SQL command
                            sSQL_Main = sSQL_Main & Pricing.clsPricing.GetSQL_SavePricing(objPricing, _typConnection.chlHandler, _typConnection.prmParameters, False) & vbNewLine
                            lngRecordCount += 1

                            ' With a threshold of 1, each parcel's SQL is executed on its own
                            ' right after it is generated. A higher threshold would send several
                            ' statements per ExecSQL call and leave a partial batch for the call
                            ' after the loop. The first failure stops the loop, so no further SQL
                            ' runs before the rollback.
                            If lngRecordCount = 1 Then
                                bReturnValue = _typConnection.dbcConnector.ExecSQL(sSQL_Main)
                                If Not bReturnValue Then Exit For
                                lngRecordCount = 0
                                sSQL_Main = ""
                            End If
                            ProgressIncrement()
                        Next

                        ' execute any unexecuted rows
                        If sSQL_Main <> "" And bReturnValue Then
                            ' Runs whatever statements are left in sSQL_Main, and only if nothing
                            ' has failed so far.
                            bReturnValue = _typConnection.dbcConnector.ExecSQL(sSQL_Main)
                        End If


                        If bReturnValue Then
                            bReturnValue = _typConnection.dbcConnector.CommitTransaction
                        Else
                            ' bReturnValue is forced to False after the rollback, so the import is
                            ' still reported as failed even when the rollback itself succeeds.
                            bReturnValue = _typConnection.dbcConnector.RollbackTransaction
                            bReturnValue = False
                        End If
                        bInTransaction = False

                        If Not bReturnValue Then
                            ' Shows the connector's stored error and then clears it, so a later
                            ' call does not report it again.
                            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
                            _typConnection.dbcConnector.ClearErrorException()
                        End If

                    End If
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
            If bInTransaction Then
                ' Rollback is attempted only when BeginTransaction succeeded and neither commit
                ' nor rollback has run yet.
                _typConnection.dbcConnector.RollbackTransaction()
                bReturnValue = False
            End If
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Builds the parcel list in ImportedClass from the rows of _dtImportedData whose
    ''' error-description column is empty. Returns False if the template check fails or an exception
    ''' is raised, otherwise True.
    ''' </summary>
    Private Function WritePricingRateCardsToClass(ByVal bSuppressWarningMessage As Boolean) As Boolean

        Dim bReturnValue As Boolean = False

        ' here we are going to write to a Class structure (a List of clsPriceParcel classes) and for each Pricing Code create
        ' a parcel holding the Pricing header, its Effective Date and its Quantity Breaks.

        Try
            Dim typPCVars As clsNewPricingCodeVariables
            Dim typAllPCVars As clsNewPricingCodeVariables
            Dim lstPriceParcels As New List(Of clsPriceParcel)

            Dim bWriteToClass As Boolean = True

            ' The view applies GetSortOrderString and includes only current rows, so deleted rows
            ' are skipped and parcels are produced in template order.
            Dim dt As DataView = New DataView(_dtImportedData, "", GetSortOrderString(), DataViewRowState.CurrentRows)

            ProgressReset(dt.Count)


            Dim bCheckEventEnabled As Boolean = False
            ' CheckTemplateWithMessage must pass first; otherwise nothing is built and
            ' ImportedClass keeps its previous value.
            If Not (CheckTemplateWithMessage(bSuppressWarningMessage, bCheckEventEnabled, True)) Then Exit Try
            For Each x As DataRowView In dt

                If x(_sErrDescColumnName).ToString = "" Then

                    ' gets the parameter calculated variables (Pricing Code type, Pricing Table #1 code, table, HubServiceGroup etc)
                    typPCVars = GetPricingCodeVars(x.Row)  ' .row is a 'DataRow' item
                    bWriteToClass = True
                    If typPCVars Is Nothing Then
                        bWriteToClass = False
                    Else

                        ' a template linked to this pricing code blocks writing the row here
                        Dim lngPricingCodeID As Long = typPCVars.prmPricingCode.ID

                        ' Any template map whose pricing belongs to the same pricing code turns
                        ' bWriteToClass off. One match is enough, and later matches change
                        ' nothing.
                        For Each y As TemplateMap In _TemplateMaps.Where(Function(pc) pc.Pricing IsNot Nothing AndAlso pc.Pricing.PricingCodeID = lngPricingCodeID).ToList()

                            bWriteToClass = False

                        Next

                    End If

                    If bWriteToClass Then
                        ' turn data into a class
                        PushDataIntoPCodeandPParcel(x.Row, typPCVars, lstPriceParcels, "MAIN PRICING CODE")
                    End If

                    ' Progress advances only for error-free rows, so the bar can stop short of the
                    ' count given to ProgressReset.
                    ProgressIncrement()

                End If
            Next

            ' now the extra charge columns, for each incoming field linked to at least one extra charge pricing code
            For Each typExtraField As IncomingField In _lstInFields.Where(Function(x) x.MapMatrix IsNot Nothing) _
                                                                   .Where(Function(x) x.MapMatrix.Pricing IsNot Nothing) _
                                                                   .Where(Function(x)
                                                                              ' A field qualifies only when at least one of its
                                                                              ' extra charge links has a positive PricingCodeID; a
                                                                              ' field whose links are all zero or negative is left
                                                                              ' out.
                                                                              If x.MapMatrix.Pricing.ExtraChargeLinks IsNot Nothing Then
                                                                                  Return x.MapMatrix.Pricing.ExtraChargeLinks.Where(Function(y) y.PricingCodeID > 0).Count > 0
                                                                              End If
                                                                              Return False
                                                                          End Function).ToList()

                ' Progress restarts for each qualifying field and is measured against every row of
                ' the table.
                ProgressReset(_dtImportedData.Rows.Count)

                For Each drvRow As DataRowView In dt

                    If drvRow(_sErrDescColumnName).ToString = "" Then

                        ' Every link of the field is tried, not only those with a positive ID. The
                        ' row is pushed once for each link whose CheckRestrictiveFilter accepts
                        ' it, so one row can yield several extra-charge parcels.
                        For Each typExtraCharge As TemplateMap.PricingLinks.ExtraCharge In typExtraField.MapMatrix.Pricing.ExtraChargeLinks
                            bWriteToClass = False
                            typAllPCVars = clsPricingCode.GetPricingCodeVars(typExtraCharge.PricingCodeID, _typConnection.chlHandler, _typConnection.prmParameters, False)
                            If typExtraCharge.CheckRestrictiveFilter(_typConnection, drvRow.Row) Then bWriteToClass = True

                            If bWriteToClass Then
                                PushDataIntoPCodeandPParcel(drvRow.Row, typAllPCVars, lstPriceParcels, "Extra Charge columns")
                            End If
                        Next

                        ProgressIncrement()

                    End If
                Next
            Next

            ' sort, merge and set up the parcels ready for the database
            ImportedClass = ProcessPricingParcels(lstPriceParcels)
            ' ProcessPricingParcels returns Nothing when it fails, which leaves ImportedClass as
            ' Nothing and makes the database step write nothing, while this method still returns
            ' True.
            bReturnValue = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Sorts the parcels so that those with the same type, code and table IDs sit together, ordered
    ''' by the first break's QtyFrom (0 when a parcel has no breaks), then merges each run of
    ''' matching parcels into one.
    ''' </summary>
    Private Function ProcessPricingParcels(ByVal lstPricingParcels As List(Of clsPriceParcel)) As List(Of clsPriceParcel)

        Dim lstNewPricingParcels As List(Of clsPriceParcel) = New List(Of clsPriceParcel)
        Dim lstPricingParcelsSorted As List(Of clsPriceParcel)
        Dim typPriceParcel As clsPriceParcel
        Dim typParentPriceParcel As clsPriceParcel

        Try

            ' sort by PC Type, PC, Table IDs and the first quantity break
            ' then merge each parcel into the parent parcel

            lstPricingParcelsSorted = lstPricingParcels.OrderBy(Function(x) x.typPricingHeader.PricingTypeID).ThenBy(Function(x) x.typPricingHeader.PricingCodeID).ThenBy(Function(x) x.typPricingHeader.PricingTableID_1).ThenBy(Function(x) x.typPricingHeader.PricingTableID_2).ThenBy(Function(x) x.typPricingHeader.PricingTableID_3).ThenBy(Function(x) x.typPricingHeader.PricingTableID_4).ThenBy(Function(x) x.typPricingHeader.PricingTableID_5).ThenBy(Function(x) x.typPricingHeader.PricingTableID_6).ThenBy(Function(x) x.typPricingHeader.PricingTableID_7).ThenBy(Function(x) x.typPricingHeader.PricingTableID_8).ThenBy(Function(x) x.typPricingHeader.PricingTableID_9).ThenBy(Function(x) If(x.typQBList Is Nothing OrElse x.typQBList.Count = 0, 0, x.typQBList.First.QtyFrom)).ToList()
            ' typParentPriceParcel is the open parcel carried across calls by reference.
            ' AddOrMergePricingParcel either extends it, or pushes it to the output and replaces
            ' it.
            typParentPriceParcel = Nothing
            For Each typPriceParcel In lstPricingParcelsSorted
                ' Parcels with a PricingCodeID of 0 are dropped.
                If typPriceParcel.typPricingHeader.PricingCodeID <> 0 Then
                    ' #NewPricingSaveProcess
                    AddOrMergePricingParcel(typParentPriceParcel, typPriceParcel, lstNewPricingParcels)
                End If
            Next
            ' The open parcel is pushed only when a different parcel follows it, so the last one
            ' has to be added here after the loop.
            If Not typParentPriceParcel Is Nothing Then
                lstNewPricingParcels.Add(typParentPriceParcel)
            End If

            Return lstNewPricingParcels

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
        End Try

        ' Reached only after an exception, so callers get Nothing rather than a partial list.
        Return Nothing

    End Function
    ''' <summary>
    ''' Compares the two parcels, passing the comparer, quantity break and notes member names so the
    ''' comparison can leave them out. A mismatch closes typLastPP by adding a clone to
    ''' lstReadyForDB and opens a clone of typThisPP as the new parent. A match appends typThisPP's
    ''' breaks and notes to typLastPP.
    ''' </summary>
    Private Sub AddOrMergePricingParcel(ByRef typLastPP As clsPriceParcel, ByRef typThisPP As clsPriceParcel, ByRef lstReadyForDB As List(Of clsPriceParcel))
        ' adds or merges thePP into Last PP
        Try
            Dim lstDiffs As List(Of String) = New List(Of String)
            Dim NewPPFlag As Boolean = False
            If Not typLastPP Is Nothing Then
                If Not clsCommonFunctions.EqualClassValues(_typConnection, typLastPP, typThisPP, lstDiffs, {"comparer", "typQBList", "QuantityBreak", "Notes"}) Then NewPPFlag = True
            End If

            If Not NewPPFlag Then
                ' the quantity breaks of this parcel are added to typLastPP.typQBList
                If (Not typThisPP.typQBList Is Nothing) AndAlso typThisPP.typQBList.Count > 0 Then
                    If typLastPP Is Nothing Then
                        typLastPP = typThisPP.Clone
                        typLastPP.typQBList = New List(Of cls_PricingQuantityBreak)
                    End If
                    If typLastPP.typQBList Is Nothing Then typLastPP.typQBList = New List(Of cls_PricingQuantityBreak)
                    ' Clones are appended, so the QtyTo edits below act on the merged list's
                    ' breaks and not on typThisPP's own objects.
                    typLastPP.typQBList.AddRange(typThisPP.typQBList.Select(Function(x) x.Clone).Cast(Of cls_PricingQuantityBreak).ToList)
                    ' logical 'end date' needs to be filled in so that later code can compare rows to rows and decide whether to add records (are they different) or else join the next row to the original row

                    If typLastPP.typQBList.Count > 1 Then
                        ' this code goes from one before the last record (2nd last) to the first row
                        ' if a lower record's value is a 'potential infinity' (2,147,483,647) make sure
                        ' we don't confuse it with a real base value.
                        Dim intQBCounter As Integer

                        ' Example: breaks 0-2147483647, 10-2147483647 and 50-2147483647 become
                        ' 0-10, 10-50 and 50-2147483647. A lower break with any other QtyTo is
                        ' left as it is, and the last break always keeps its own QtyTo.
                        For intQBCounter = typLastPP.typQBList.Count - 2 To 0 Step -1
                            If typLastPP.typQBList.Item(intQBCounter).QtyTo = 2147483647 Then
                                typLastPP.typQBList.Item(intQBCounter).QtyTo = typLastPP.typQBList.Item(intQBCounter + 1).QtyFrom
                            End If
                        Next

                        ' the 2nd last QB always ends where the last one starts
                        intQBCounter = typLastPP.typQBList.Count - 1
                        ' This overrides the second-last break's QtyTo even when it held a real
                        ' value; for example, 10-40 followed by a break starting at 50 becomes
                        ' 10-50.
                        typLastPP.typQBList.Item(intQBCounter - 1).QtyTo = typLastPP.typQBList.Item(intQBCounter).QtyFrom

                    End If

                    ' Notes are joined with a new line only when both sides have text. They are
                    ' merged only on this path, where typThisPP brings breaks.
                    If typThisPP.typEffDate.Notes <> "" Then
                        If typLastPP.typEffDate.Notes <> "" Then
                            typLastPP.typEffDate.Notes &= vbNewLine & typThisPP.typEffDate.Notes
                        Else
                            typLastPP.typEffDate.Notes &= typThisPP.typEffDate.Notes
                        End If

                    End If

                Else
                    ' A first parcel without breaks becomes the open parent, and a clone of it is
                    ' also added to lstReadyForDB at once. A matching parcel without breaks, when
                    ' a parent already exists, is absorbed with no change.
                    If typLastPP Is Nothing Then
                        typLastPP = typThisPP.Clone
                        typLastPP.typQBList = New List(Of cls_PricingQuantityBreak)
                        lstReadyForDB.Add(typLastPP.Clone)
                    End If
                End If

            Else
                If Not typLastPP Is Nothing Then lstReadyForDB.Add(typLastPP.Clone)
                ' The new clsPriceParcel is replaced straight away by the clone of typThisPP,
                ' which starts the next group with its own breaks.
                typLastPP = New clsPriceParcel
                typLastPP = typThisPP.Clone
            End If

        Catch ex As Exception
            ' Errors are reported and swallowed, leaving typLastPP and lstReadyForDB as they were
            ' at the failing step.
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly)
        End Try

    End Sub


End Class
