' Turns the validated rows of the imported table into ledger records, and also offers two fleet
' helpers. A row counts as valid when its error-description column is empty. Fuel rows become one
' creditor invoice: header totals, then distribution lines added one by one through
' SaveDistributionLine. Budget rows are upserted per month column into FMS_GL_MonthlyMovement and
' FMS_GL_Budget inside one database transaction. UpdateGLLocationInFleet and CheckFleetRecordLocks
' take their own connection and do not touch the imported table.
Imports System.IO
Imports System.Web
Imports CentralHandlerLibrary.clsCentralHandler
Imports System.Data.OleDb
Imports System.Windows.Forms

Partial Public Class clsImport
  Implements IDisposable



#Region "set and put the credit invoice"

  ''' <summary>
  ''' Builds one creditor invoice from every valid fuel row and inserts it, returning the insert
  ''' result. The result is False if any GL setup call fails or an exception occurs, because the
  ''' return value is assigned only by the insert call.
  ''' </summary>
  Private Function WriteFuelTransactionsToCreditorInvoice() As Boolean
    Try

      Dim typCredInvoice As New cls_FMS_CreditorInvoice
      Dim typCredInvoiceType As New clsCreditorInvoiceTypeVar(Me._typConnection)
      Dim typDefaultValue As New clsDefaultValueVar(Me._typConnection, "CREDITOR_INVOICE")

      Dim decDefaultTaxPercent As Decimal = clsTax.GetDefaultTaxRate(Me._typConnection)
      Dim decMaxGSTAmount As Decimal
      Dim decUpperDollarValue As Decimal
      Dim decLowerDollarValue As Decimal
      Dim decTotalInclusiveValue As Decimal = 0
      Dim decTotalInclusiveGST As Decimal = 0
      Dim bAutoInvoiceNo As Boolean = False

      Dim drRow As DataRow

      Dim lBasCategoryID As Long

      Dim lCreditorDebtor_GL_Account As Long
      Dim lCreditorDebtor_GL_Location As Long

      Dim lTaxAccountID As Long
      Dim lTaxLocationID As Long

      Dim lDiscountGL_AccountID As Long
      Dim lDiscountGL_LocationID As Long

      Dim sLineDescription As String


      ' Auto numbering is on only when the stored default, read through Val, equals the value
      ' clsYesNoVar returns for 1.
      bAutoInvoiceNo = (Val(typDefaultValue.GetValue("AUTO_CREDITORINVOICENO", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(Me._typConnection, 1))

      'Calculate the total invoice amount
      For Each drRow In Me._dtImportedData.Rows
        ' Header totals use the same empty-error filter as the line loop below, so the
        ' distribution lines net to zero. For example, totals 110 and 55 with GST 10 and 5 give
        ' lines -165, 15, 0, 100 and 50, which sum to 0.
        If drRow(Me._sErrDescColumnName) = "" Then
          decTotalInclusiveValue += drRow("_Total_")
          decTotalInclusiveGST += drRow("_GST_")
        End If
      Next

      ' The progress bar is sized to _lValidRows and advanced once per valid row in the line loop.
      ProgressReset(Me._lValidRows)

      lBasCategoryID = Val(typDefaultValue.GetValue("GST_CATEGORY", clsDefaultValueVar.EnumReturnValue.DefaultValue))

      ' Each Set...GLDetails call fills its account and location pair ByRef. If any call returns
      ' False, the function leaves before anything is built or saved.
      If Not gcsiClient.GeneralLedger.SetTradeCreditor_GLDetails(lCreditorDebtor_GL_Account, lCreditorDebtor_GL_Location) Then
        Exit Function
      End If

      'Set the tax account
      If Not gcsiClient.GeneralLedger.SetCreditorTax_GLDetails(lTaxAccountID, lTaxLocationID) Then
        Exit Function
      End If

      'Set the discount account
      If Not gcsiClient.GeneralLedger.SetCreditorDisc_GLDetails(lDiscountGL_AccountID, lDiscountGL_LocationID) Then
        Exit Function
      End If

      With typCredInvoice
        .AdjustNoteFlag = eCreditorInvoiceRecType.Invoice
        ' With auto numbering, _sExtraText1 is stored as InvoiceRef and InvoiceNo is not set here;
        ' otherwise it becomes InvoiceNo.
        ._AutoInvoiceNo = bAutoInvoiceNo
        If bAutoInvoiceNo Then
          .InvoiceRef = Me._sExtraText1
        Else
          .InvoiceNo = Me._sExtraText1
        End If
        .AdjustNoteInvoiceID = 0
        .InvoiceDate = Now
        .CreditorID = Me._lExtraID1
        ' The due date is derived from the creditor and the invoice date just set, so InvoiceDate
        ' must be assigned first.
        .DueDate = clsDocumentAgeing.GetDueDate(.CreditorID, .InvoiceDate, Me._typConnection, 0)
        .Reference = Me._sExtraText2
        .DocReferenceTypeID = clsCreditorInvoiceTypeVar.GetValue(e_Creditor_Invoice_Type.ManualInvoice, ManageParameters.ReturnTypes.ID, Me._typConnection)
        .GrossAmount = decTotalInclusiveValue
        .TaxAmount = decTotalInclusiveGST
        .Discount = 0
        ' Discount is fixed at 0, so NettAmount always equals GrossAmount.
        .NettAmount = .GrossAmount - .Discount
        .BasCategoryID = lBasCategoryID
        'Calculate the BAS amounts
        decMaxGSTAmount = .NettAmount - (.NettAmount / (1 + (decDefaultTaxPercent / 100)))

        ' The maximum GST is the tax contained in a fully taxable inclusive amount, for example
        ' nett 110 at 10 gives 110 - 100 = 10. The comparison is exact Decimal equality, so a
        ' rounded tax such as 9.09 against 9.0909... from nett 100 takes the grossing-up branch.
        ' With a default rate of 0 the maximum is 0.
        If .TaxAmount = decMaxGSTAmount Then
          decUpperDollarValue = .NettAmount
        Else
          ' For example, at a rate of 10 and tax of 5 this gives 5 * (100 / 10) + 5 = 55. With
          ' no default rate (0) it is the tax alone.
          decUpperDollarValue = (.TaxAmount * If(decDefaultTaxPercent = 0, 0, 100 / decDefaultTaxPercent)) + .TaxAmount
        End If

        ' The lower value is the taxable amount without tax. For nett 165 at 10 with tax 10, the
        ' maximum is 15, upper is 110, lower is 100, and the GST-free amount is 165 - 110 = 55.
        decLowerDollarValue = decUpperDollarValue - .TaxAmount
        If .TaxAmount < decMaxGSTAmount Then
          .BasGSTFreeAmount = .NettAmount - decUpperDollarValue
        Else
          ' Since upper minus lower equals the tax, this expression evaluates to 0.
          .BasGSTFreeAmount = (decUpperDollarValue - decLowerDollarValue) - .TaxAmount
        End If
        .RecipientCreated = 1
        .EnteredDate = Now
        .EnteredByID = Me._typConnection.chlHandler.UserID
        .LastUpdatedByID = Me._typConnection.chlHandler.UserID
        .DoNotBackCalcTax = DBConnector.YesNoType.No
        .StatusID = clsInvoiceStatus.InvoiceStatusID(eInvoiceStatus.Entered, Me._typConnection)
        ' The note records the importing user's name, today's short date and the source file name.
        .Notes = "Imported by " & ICS_Security.clsUser.GetUser(Me._typConnection.chlHandler.UserID).Username & " on " & Me._typConnection.mlpProcessor.FormatDate(Now, "DATE_Short") & " using file: " & Me._sFileNameOnly

        ' The trade creditor takes the negative gross and the tax account takes the positive tax.
        ' These two lines plus the zero discount line always come first, ahead of the per-row
        ' lines.
        Call SaveDistributionLine(typCredInvoice, ((-1 * .GrossAmount)), lCreditorDebtor_GL_Account, lCreditorDebtor_GL_Location)

        Call SaveDistributionLine(typCredInvoice, .TaxAmount, lTaxAccountID, lTaxLocationID)

        Call SaveDistributionLine(typCredInvoice, 0, lDiscountGL_AccountID, lDiscountGL_LocationID)

        For Each drRow In Me._dtImportedData.Rows
          If drRow(Me._sErrDescColumnName) = "" Then
            ' The description combines litres, the "Vehicle registration" column and the
            ' transaction date formatted with time.
            sLineDescription = drRow("_Litres_") & " litres for '" & drRow("Vehicle registration") & "' on " & Me._typConnection.mlpProcessor.FormatDate(drRow("_TranDate_"), "DATE_AndTime")
            Dim decReducedTaxableAmount As Decimal = drRow("_Total_") - drRow("_GST_")
            ' Each line uses the GL account and location stored on its own row, posting the amount
            ' net of that row's GST.
            SaveDistributionLine(typCredInvoice, decReducedTaxableAmount, drRow("_GLAccountID_"), drRow("_GLLocationID_"), sLineDescription)
            ProgressIncrement()
          End If
        Next

      End With

      ' ImportedClass is set before the insert, so it holds the built invoice even when the insert
      ' returns False.
      Me.ImportedClass = typCredInvoice

      WriteFuelTransactionsToCreditorInvoice = clsCreditorInvoice.InsertFMS_CreditorInvoice(typCredInvoice, Me._typConnection)

    Catch ex As Exception
      ' Exceptions are reported through the handler and not rethrown.
      Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Appends one distribution to the invoice array, so lines keep the order of the calls. ReDim
  ''' Preserve to upper bound n adds a slot at index n: a Nothing array becomes length 1, and a
  ''' length-3 array becomes length 4 with index 3 filled. The three header lines pass no message
  ''' and get an empty description.
  ''' </summary>
  Private Sub SaveDistributionLine(ByVal typCredInvoice As cls_FMS_CreditorInvoice, ByVal decAmount As Decimal, ByVal lGLAccountID As Long, ByVal lGLLocationID As Long, Optional ByVal sMessage As String = "")
    Try
      Dim lArrayNewSize As Integer

      With typCredInvoice
        If IsNothing(.InvoiceDistributions) Then
          lArrayNewSize = 0
        Else
          lArrayNewSize = .InvoiceDistributions.Length
        End If
        ReDim Preserve .InvoiceDistributions(lArrayNewSize)

        .InvoiceDistributions(lArrayNewSize) = New cls_FMS_CreditorInvoiceDist

        With .InvoiceDistributions(lArrayNewSize)
          .Amount = decAmount
          .GL_AccountID = lGLAccountID
          .GL_LocationID = lGLLocationID
          .Description = sMessage
        End With
      End With

    Catch ex As Exception
      ' Errors are reported, not rethrown, so the caller continues with its next line.
      Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

#End Region

#Region "Update GL_Location in Fleet"

  ''' <summary>
  ''' Get the current GL_location of  Operating Depot of a Fleet
  ''' If current GL_location is different than GL_Location in Fleet then update it
  ''' </summary>
  ''' <returns>Number of fleets updated</returns>
  Public Function UpdateGLLocationInFleet(ByVal typConnection As clsConnectionVars, Optional ByRef ListOfChangedFleets As String = "") As Long

    Dim sSQL As String
    Dim dsData As DataSet

    Dim typFleet As cls_Fleet

    Dim drRow As DataRowView

    Dim lOperatingDepotID As Long
    Dim lGL_LocationID As Long

    ' -1 means a query error or exception, 0 means no qualifying fleets or no changes, and
    ' anything else is the count of fleets saved.
    Dim lRecordsUpdated As Long = -1

    Try


      ' The ByRef list is cleared on entry, so the caller sees only this run's fleet numbers,
      ' comma separated.
      ListOfChangedFleets = String.Empty

      sSQL = " SELECT " & vbNewLine
      sSQL += " ID " & vbNewLine
      sSQL += " ,OperatingDepotID " & vbNewLine
      sSQL += " ,GL_Location " & vbNewLine
      sSQL += " FROM [Fleet] " & vbNewLine
      ' Only fleets that have an operating depot are checked.
      sSQL += " WHERE OperatingDepotID>0 " & vbNewLine
      sSQL += " ORDER BY OperatingDepotID " & vbNewLine

      Dim AuditLogText As String


      dsData = typConnection.dbcConnector.GetDataSet(sSQL)

      ' DatasetIsEmpty is three-way: Error reports and returns -1, True (no rows) gives 0, and
      ' False walks the rows.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)

        Case DBConnector.TrueFalseErrorType.Error
          Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
          Return lRecordsUpdated

        Case DBConnector.TrueFalseErrorType.True
          lRecordsUpdated = 0

        Case DBConnector.TrueFalseErrorType.False

          lRecordsUpdated = 0

          For Each drRow In dsData.Tables(0).DefaultView

            lOperatingDepotID = drRow("OperatingDepotID")
            ' The expected GL location is the general ledger's sales location for the fleet's
            ' operating depot.
            lGL_LocationID = Mod_GlobalVariables.gcsiClient.GeneralLedger.GetSalesLocationID(lOperatingDepotID)

            If lGL_LocationID <> drRow("GL_Location") Then

              ' The full fleet record is reloaded so that UpdateFleet saves it with only
              ' GL_Location changed in memory.
              typFleet = clsFleet.GetFleet(drRow("ID"), typConnection)

              typFleet.GL_Location = lGL_LocationID

              ' A fleet whose update returns False is left out of the count, the list and the
              ' audit log. Each update is saved on its own, not inside a shared transaction.
              If clsFleet.UpdateFleet(typFleet, typConnection) Then

                lRecordsUpdated += 1

                If ListOfChangedFleets <> "" Then
                  ListOfChangedFleets &= ", "
                End If

                ListOfChangedFleets &= typFleet.FleetNo

                ' The audit text takes the form "Fleet No : X", a new line, then "GL_Location
                ' |old|new", so a move from 3 to 7 reads "GL_Location |3|7".
                AuditLogText = "GL_Location |" & drRow("GL_Location").ToString & "|" & lGL_LocationID.ToString

                AuditLogText = "Fleet No : " & typFleet.FleetNo & vbNewLine & AuditLogText

                Call clsAuditLog.AuditLog(EnumAuditLog_SourceName.Fleet, _
                                                                 EnumAuditLog_Action.Edit, _
                                                                 typFleet.ID, _
                                                                 AuditLogText, _
                                                                 typConnection _
                                                                 )

              End If
            End If

          Next

      End Select


    Catch ex As Exception
      ' An exception mid-loop returns -1 even though fleets saved earlier in the loop stay saved.
      lRecordsUpdated = -1
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return lRecordsUpdated


  End Function

#End Region
#Region "Check if any record is locked in fleet"

  ''' <summary>
  ''' Check if any record is locked in Fleet. If yes, inform the user
  ''' </summary>
  ''' <returns>True/False</returns>
  Public Function CheckFleetRecordLocks(ByVal typConnection As clsConnectionVars) As Boolean

    ' Returns True only when no fleet record locks exist. It returns False after listing the locks
    ' to the user, or after a query error.
    Dim sSQL As String
    Dim dsData As DataSet

    Dim drRow As DataRowView

    Dim sMessage As String
    Dim sUser As String
    Try

      sSQL = ""

      sSQL = " SELECT " & vbNewLine
      sSQL += " RL.ID " & vbNewLine
      sSQL += " ,RL.ReferenceID " & vbNewLine
      sSQL += " ,RL.UserID " & vbNewLine
      sSQL += " ,F.FleetNo " & vbNewLine
      sSQL += " ,U.Username " & vbNewLine
      sSQL += " ,U.Name " & vbNewLine
      sSQL += " FROM [RecordLock] RL" & vbNewLine
      ' The Param join maps each lock's type to its NumField1. Because the WHERE filters on P,
      ' locks without a matching Param row are dropped.
      sSQL += " LEFT JOIN Param P ON P.ID = RL.RefTypeID AND P.Param = 'RECORD_LOCK_TYPE' " & vbNewLine
      ' The fleet and user joins are LEFT joins, so a lock row is kept even when its fleet or user
      ' row is absent.
      sSQL += " LEFT JOIN Fleet F ON F.ID = RL.ReferenceID " & vbNewLine
      sSQL += " LEFT JOIN [User] U ON U.ID = RL.UserID " & vbNewLine
      sSQL += " WHERE P.NumField1 = " & eRecordLockType.Fleet & vbNewLine

      dsData = typConnection.dbcConnector.GetDataSet(sSQL)

      Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)

        Case DBConnector.TrueFalseErrorType.Error
          Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
          ' Leaving here returns False, the default, after the error is reported.
          Exit Function

        Case DBConnector.TrueFalseErrorType.True
          CheckFleetRecordLocks = True

        Case DBConnector.TrueFalseErrorType.False

          sMessage = String.Empty
          sUser = ""

          For Each drRow In dsData.Tables(0).DefaultView

            ' Prefers the user's full name and falls back to Username when Name is blank or null,
            ' since ToString of a null gives "".
            sUser = drRow("Name").ToString.Trim

            If sUser = "" Then
              sUser = drRow("Username").ToString.Trim
            End If


            ' Adds one "clsImport_10" line per lock, then shows all of them together in a single
            ' "clsImport_11" exclamation message.
            sMessage &= typConnection.chlHandler.GetMLMessage("clsImport_10", _
                                                               drRow("FleetNo"), _
                                                               sUser) & vbNewLine

          Next

          Call typConnection.chlHandler.MLMsg_Handler("clsImport_11", _
                                                      MsgBoxStyle.Exclamation, _
                                                      sMessage)


      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try


  End Function

#End Region

#Region "Save GL Budget Monthly Movement amounts"

  ''' <summary>
  ''' Upserts budget amounts from every valid row into monthly movements and yearly budgets inside
  ''' one transaction. It commits only if every statement succeeds, otherwise it rolls back and
  ''' reports, returning True only after a successful commit.
  ''' </summary>
  Private Function SaveGLBudgetAmount() As Boolean
    Dim sSQL As String
    Dim typGLBudget As cls_FMS_GL_Budget
    Dim typGLMonthlyMovement As cls_FMS_GL_MonthlyMovement
    Dim AmountFld As Integer

    Dim drRow As DataRow

    Try

      sSQL = ""
      typGLBudget = New cls_FMS_GL_Budget

      ' GLYearID comes from the first valid row and is reused for every budget upsert in this run.
      For Each drRow In Me._dtImportedData.Rows
        If drRow(Me._sErrDescColumnName) = "" Then
          typGLBudget.GLYearID = drRow("_GLYearID_")
          Exit For
        End If
      Next

      ' Every ExecTransaction below runs inside this transaction, so a single failure undoes all
      ' rows.
      Me._typConnection.dbcConnector.BeginTransaction()

      Dim _dtParseDate As Date
      Dim sCaption As String

      For lRowIDX = 0 To Me._dtImportedData.Rows.Count - 1
        If Me._dtImportedData.Rows(lRowIDX)(Me._sErrDescColumnName) = "" Then

          AmountFld = 0
          ' Only the columns read from the file are scanned. Helper columns appended after them,
          ' such as the period and GL ID columns, are not treated as months.
          For lColIDX = 0 To Me._lActualColumnsInFile - 1

            ' The caption is prefixed with a day of 1 so that a month abbreviation plus a
            ' two-digit year, joined by a hyphen or a space, parses as a date. Captions that are
            ' not dates fail to parse and are skipped.
            sCaption = "1 " & Me._dtImportedData.Columns(lColIDX).Caption

            If ParseDate(sCaption, _dtParseDate, {"d MMM-yy", "d MMM yy"}) Then

              ' Dates in 1900 or earlier are skipped and do not advance the month counter.
              If _dtParseDate.Year > 1900 Then
                ' The counter numbers date columns 1, 2, 3 from left to right, so the third month
                ' column reads its period from "_GLPeriodID3_". Each date column needs a matching
                ' period column on the row.
                AmountFld = AmountFld + 1

                typGLMonthlyMovement = New cls_FMS_GL_MonthlyMovement
                typGLMonthlyMovement.GLPeriodID = Me._dtImportedData.Rows(lRowIDX)("_GLPeriodID" & AmountFld.ToString & "_")
                typGLMonthlyMovement.GLLocationID = Me._dtImportedData.Rows(lRowIDX)("_GLLocationID_")
                typGLMonthlyMovement.GLAccountID = Me._dtImportedData.Rows(lRowIDX)("_GLAccountID_")
                ' The budget amount is the row's cell under the current month column.
                typGLMonthlyMovement.BudgetAmount = Me._dtImportedData.Rows(lRowIDX)(lColIDX)

                'insert update GL Monthly movement data
                '--------------------------------------
                sSQL = " IF EXISTS( "
                sSQL += " SELECT ID FROM FMS_GL_MonthlyMovement WHERE "
                sSQL += " GLLocationID = " & typGLMonthlyMovement.GLLocationID
                sSQL += " AND GLAccountID = " & typGLMonthlyMovement.GLAccountID
                sSQL += " AND GLPeriodID = " & typGLMonthlyMovement.GLPeriodID
                sSQL += " ) " & vbNewLine
                sSQL += "    BEGIN " & vbNewLine
                sSQL += "          UPDATE FMS_GL_MonthlyMovement " & vbNewLine
                ' If a movement exists for this location, account and period, only BudgetAmount is
                ' updated; otherwise the helper's full insert statement runs.
                sSQL += "             SET [BudgetAmount] = " & typGLMonthlyMovement.BudgetAmount & vbNewLine
                sSQL += "          WHERE GLLocationID = " & typGLMonthlyMovement.GLLocationID
                sSQL += "                AND GLAccountID = " & typGLMonthlyMovement.GLAccountID
                sSQL += "                AND GLPeriodID = " & typGLMonthlyMovement.GLPeriodID
                sSQL += "    END" & vbNewLine
                sSQL += " ELSE " & vbNewLine
                sSQL += "    BEGIN " & vbNewLine
                sSQL += "        " & clsGLMonthlyMovement.GetSQL_Insert_GL_MonthlyMovement(typGLMonthlyMovement, Me._typConnection) & vbNewLine
                sSQL += "    END " & vbNewLine

                ' The function's return variable doubles as the success flag. False leaves the
                ' column loop here and the row loop at the check after it.
                SaveGLBudgetAmount = Me._typConnection.dbcConnector.ExecTransaction(sSQL)

                If SaveGLBudgetAmount = False Then
                  Exit For
                End If

                ' The yearly budget upsert runs once per month column, repeating the same
                ' location, account and year each time.
                typGLBudget.GLLocationID = Me._dtImportedData.Rows(lRowIDX)("_GLLocationID_")
                typGLBudget.GLAccountID = Me._dtImportedData.Rows(lRowIDX)("_GLAccountID_")

                'insert update GL Budget data
                '----------------------------
                sSQL = " IF EXISTS( "
                sSQL += " SELECT ID FROM FMS_GL_Budget WHERE "
                sSQL += " GLLocationID = " & typGLBudget.GLLocationID
                sSQL += " AND GLAccountID = " & typGLBudget.GLAccountID
                sSQL += " AND GLYearID = " & typGLBudget.GLYearID
                sSQL += " ) " & vbNewLine
                sSQL += "    BEGIN " & vbNewLine
                sSQL += "        " & clsGLBudget.GetSQL_Update_FMS_GL_Budget(typGLBudget, Me._typConnection) & vbNewLine
                sSQL += "    END" & vbNewLine
                sSQL += " ELSE " & vbNewLine
                sSQL += "    BEGIN " & vbNewLine
                sSQL += "        " & clsGLBudget.GetSQL_Insert_FMS_GL_Budget(typGLBudget, Me._typConnection) & vbNewLine
                sSQL += "    END " & vbNewLine

                SaveGLBudgetAmount = Me._typConnection.dbcConnector.ExecTransaction(sSQL)

                If SaveGLBudgetAmount = False Then
                  Exit For
                End If
              End If
            End If

          Next

          If SaveGLBudgetAmount = False Then
            Exit For
          End If

        End If

        ' Progress advances for every row, including rows with errors.
        ProgressIncrement()

      Next

      ' If there are no valid rows or no date columns, the flag is never assigned and stays False,
      ' so the rollback path below runs.
      If SaveGLBudgetAmount = True Then
        SaveGLBudgetAmount = Me._typConnection.dbcConnector.CommitTransaction()
      End If

      If SaveGLBudgetAmount = False Then
        Me._typConnection.dbcConnector.RollbackTransaction()
        ' The error reported is the connector's last error, not an exception.
        Call Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Me._typConnection.dbcConnector.GetErrorException)
      End If

    Catch ex As Exception
      ' Any exception rolls back everything written in this run before it is reported.
      Me._typConnection.dbcConnector.RollbackTransaction()
      Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

#End Region

#Region "Save GL Budget Monthly Movement Revised amounts"

  ''' <summary>
  ''' Mirrors SaveGLBudgetAmount but writes revised amounts instead. Existing movements get Revised
  ''' = 1 and the new RevisedAmount, while missing ones are inserted from an object with only
  ''' RevisedAmount set. The transaction, upsert and commit-or-rollback rules are the same.
  ''' </summary>
  Private Function SaveGLBudgetRevisedAmount() As Boolean
    Dim sSQL As String
    Dim typGLBudget As cls_FMS_GL_Budget
    Dim typGLMonthlyMovement As cls_FMS_GL_MonthlyMovement
    Dim RevisedAmountFld As Integer

    Dim drRow As DataRow

    Try

      sSQL = ""
      typGLBudget = New cls_FMS_GL_Budget


      ' As with the budget import, the year of the first valid row applies to every budget upsert.
      For Each drRow In Me._dtImportedData.Rows
        If drRow(Me._sErrDescColumnName) = "" Then
          typGLBudget.GLYearID = drRow("_GLYearID_")
          Exit For
        End If
      Next

      Me._typConnection.dbcConnector.BeginTransaction()

      Dim _dtParseDate As Date
      Dim sCaption As String

      For lRowIDX = 0 To Me._dtImportedData.Rows.Count - 1
        If Me._dtImportedData.Rows(lRowIDX)(Me._sErrDescColumnName) = "" Then
          RevisedAmountFld = 0
          For lColIDX = 0 To Me._lActualColumnsInFile - 1

            sCaption = "1 " & Me._dtImportedData.Columns(lColIDX).Caption

            If ParseDate(sCaption, _dtParseDate, {"d MMM-yy", "d MMM yy"}) Then

              If _dtParseDate.Year > 1900 Then
                ' The counter links the nth date column to "_GLPeriodIDn_", the same numbering as
                ' the budget import.
                RevisedAmountFld = RevisedAmountFld + 1

                typGLMonthlyMovement = New cls_FMS_GL_MonthlyMovement

                typGLMonthlyMovement.GLPeriodID = Me._dtImportedData.Rows(lRowIDX)("_GLPeriodID" & RevisedAmountFld.ToString & "_")
                typGLMonthlyMovement.GLLocationID = Me._dtImportedData.Rows(lRowIDX)("_GLLocationID_")
                typGLMonthlyMovement.GLAccountID = Me._dtImportedData.Rows(lRowIDX)("_GLAccountID_")
                typGLMonthlyMovement.RevisedAmount = Me._dtImportedData.Rows(lRowIDX)(lColIDX)

                'insert update GL Monthly movement data
                '--------------------------------------
                sSQL = " IF EXISTS( "
                sSQL += " SELECT ID FROM FMS_GL_MonthlyMovement WHERE "
                sSQL += " GLLocationID = " & typGLMonthlyMovement.GLLocationID
                sSQL += " AND GLAccountID = " & typGLMonthlyMovement.GLAccountID
                sSQL += " AND GLPeriodID = " & typGLMonthlyMovement.GLPeriodID
                sSQL += " ) " & vbNewLine
                sSQL += "    BEGIN " & vbNewLine
                sSQL += "          UPDATE FMS_GL_MonthlyMovement " & vbNewLine
                ' Only Revised and RevisedAmount are updated, so an existing BudgetAmount is left
                ' as it was.
                sSQL += "             SET Revised = 1, " & "[RevisedAmount] = " & typGLMonthlyMovement.RevisedAmount & vbNewLine
                sSQL += "          WHERE GLLocationID = " & typGLMonthlyMovement.GLLocationID
                sSQL += "                AND GLAccountID = " & typGLMonthlyMovement.GLAccountID
                sSQL += "                AND GLPeriodID = " & typGLMonthlyMovement.GLPeriodID
                sSQL += "    END" & vbNewLine
                sSQL += " ELSE " & vbNewLine
                sSQL += "    BEGIN " & vbNewLine
                sSQL += "        " & clsGLMonthlyMovement.GetSQL_Insert_GL_MonthlyMovement(typGLMonthlyMovement, Me._typConnection) & vbNewLine
                sSQL += "    END " & vbNewLine

                SaveGLBudgetRevisedAmount = Me._typConnection.dbcConnector.ExecTransaction(sSQL)

                If SaveGLBudgetRevisedAmount = False Then
                  Exit For
                End If

                typGLBudget.GLLocationID = Me._dtImportedData.Rows(lRowIDX)("_GLLocationID_")
                typGLBudget.GLAccountID = Me._dtImportedData.Rows(lRowIDX)("_GLAccountID_")

                'insert update GL Budget data
                '----------------------------
                sSQL = " IF EXISTS( "
                sSQL += " SELECT ID FROM FMS_GL_Budget WHERE "
                sSQL += " GLLocationID = " & typGLBudget.GLLocationID
                sSQL += " AND GLAccountID = " & typGLBudget.GLAccountID
                sSQL += " AND GLYearID = " & typGLBudget.GLYearID
                sSQL += " ) " & vbNewLine
                sSQL += "    BEGIN " & vbNewLine
                sSQL += "        " & clsGLBudget.GetSQL_Update_FMS_GL_Budget(typGLBudget, Me._typConnection) & vbNewLine
                sSQL += "    END" & vbNewLine
                sSQL += " ELSE " & vbNewLine
                sSQL += "    BEGIN " & vbNewLine
                sSQL += "        " & clsGLBudget.GetSQL_Insert_FMS_GL_Budget(typGLBudget, Me._typConnection) & vbNewLine
                sSQL += "    END " & vbNewLine

                ' The yearly budget row is upserted once per month column with the same key
                ' values.
                SaveGLBudgetRevisedAmount = Me._typConnection.dbcConnector.ExecTransaction(sSQL)

                If SaveGLBudgetRevisedAmount = False Then
                  Exit For
                End If
              End If
            End If
          Next

          If SaveGLBudgetRevisedAmount = False Then
            Exit For
          End If

        End If

        ' Progress advances for every row, valid or not.
        ProgressIncrement()

      Next

      ' A run with no valid rows or no date columns leaves the flag False and falls through to
      ' rollback and error reporting.
      If SaveGLBudgetRevisedAmount = True Then
        SaveGLBudgetRevisedAmount = Me._typConnection.dbcConnector.CommitTransaction()
      End If

      If SaveGLBudgetRevisedAmount = False Then
        Me._typConnection.dbcConnector.RollbackTransaction()
        Call Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Me._typConnection.dbcConnector.GetErrorException)
      End If

    Catch ex As Exception
      Me._typConnection.dbcConnector.RollbackTransaction()
      Call Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

#End Region


End Class
