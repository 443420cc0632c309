' Validates a spreadsheet import for the Creditor Invoice Register and supplies two column helpers
' for the import. One helper pairs code and description column types, and another renames a
' clashing column name. PrepareCreditorInvoiceColumns adds typed helper columns (wrapped in
' underscores) to _dtImportedData and fills _lstEssentialColumns and _bImportLines.
' ProcessCreditorInvoiceImportData then writes into those helper columns, so it must run
' afterwards. It also needs the table to already hold the column named by _sErrDescColumnName. It
' walks every row, resolves codes against cached lookup views, parses dates and amounts, and
' builds per-row error text. The valid and problem row counts it leaves behind decide whether the
' import may go ahead.
Imports System.Data.OleDb

Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraGrid.Views.Grid
Imports Newtonsoft.Json
Imports System.ComponentModel

Partial Public Class clsImport : Implements System.IDisposable


#Region "Members"

  '### For validation

  '### Lookups

#End Region

#Region "FUNCTIONS"

  '### Handle swapped (twin) columns like ProductCode and ProductShortDesc
  '### Return the twin column type name for the input type
  '### Not for user-define columns
  Private Function GetObviousTwinColumn(ByVal eColType As enumImportTemplateColumnType) As enumImportTemplateColumnType

    ' Unknown is what callers get for any type without a case below, including user-defined
    ' columns, so Unknown means "no twin".
    Dim eResult As enumImportTemplateColumnType = enumImportTemplateColumnType.Unknown

    Try
      ' Pairs map both ways, so applying the function twice returns the input: ProductCode gives
      ' ProductShortDesc, which gives ProductCode again.
      Select Case eColType

        Case enumImportTemplateColumnType.PrincipalCode
          eResult = enumImportTemplateColumnType.PrincipalName

        Case enumImportTemplateColumnType.PrincipalName
          eResult = enumImportTemplateColumnType.PrincipalCode

        Case enumImportTemplateColumnType.DebtorCode
          eResult = enumImportTemplateColumnType.DebtorName

        Case enumImportTemplateColumnType.DebtorName
          eResult = enumImportTemplateColumnType.DebtorCode

        Case enumImportTemplateColumnType.CreditorCode
          eResult = enumImportTemplateColumnType.CreditorName

        Case enumImportTemplateColumnType.CreditorName
          eResult = enumImportTemplateColumnType.CreditorCode


        Case enumImportTemplateColumnType.CustomerGroupCode
          eResult = enumImportTemplateColumnType.CustomerGroupDesc

        Case enumImportTemplateColumnType.CustomerGroupDesc
          eResult = enumImportTemplateColumnType.CustomerGroupCode

        Case enumImportTemplateColumnType.ChargeTypeCode
          eResult = enumImportTemplateColumnType.ChargeTypeDesc

        Case enumImportTemplateColumnType.ChargeTypeDesc
          eResult = enumImportTemplateColumnType.ChargeTypeCode

        Case enumImportTemplateColumnType.CommodityCode
          eResult = enumImportTemplateColumnType.CommodityDesc

        Case enumImportTemplateColumnType.CommodityDesc
          eResult = enumImportTemplateColumnType.CommodityCode

        Case enumImportTemplateColumnType.UnitOfMeasureCode
          eResult = enumImportTemplateColumnType.UnitOfMeasureDesc

        Case enumImportTemplateColumnType.UnitOfMeasureDesc
          eResult = enumImportTemplateColumnType.UnitOfMeasureCode

        Case enumImportTemplateColumnType.ProductCode
          eResult = enumImportTemplateColumnType.ProductShortDesc

        Case enumImportTemplateColumnType.ProductShortDesc
          eResult = enumImportTemplateColumnType.ProductCode

        Case enumImportTemplateColumnType.ProductGroupCode
          eResult = enumImportTemplateColumnType.ProductGroupDesc

        Case enumImportTemplateColumnType.ProductGroupDesc
          eResult = enumImportTemplateColumnType.ProductGroupCode

        Case enumImportTemplateColumnType.ProductTypeCode
          eResult = enumImportTemplateColumnType.ProductTypeDesc

        Case enumImportTemplateColumnType.ProductTypeDesc
          eResult = enumImportTemplateColumnType.ProductTypeCode

        Case enumImportTemplateColumnType.ProductStyleCode
          eResult = enumImportTemplateColumnType.ProductStyleDesc

        Case enumImportTemplateColumnType.ProductStyleDesc
          eResult = enumImportTemplateColumnType.ProductStyleCode


        Case enumImportTemplateColumnType.WarehouseCode
          eResult = enumImportTemplateColumnType.WarehouseDesc

        Case enumImportTemplateColumnType.WarehouseDesc
          eResult = enumImportTemplateColumnType.WarehouseCode


        Case enumImportTemplateColumnType.ServiceCode
          eResult = enumImportTemplateColumnType.ServiceDesc

        Case enumImportTemplateColumnType.ServiceDesc
          eResult = enumImportTemplateColumnType.ServiceCode


        Case enumImportTemplateColumnType.ServiceCodeTypeCode
          eResult = enumImportTemplateColumnType.ServiceCodeTypeDesc

        Case enumImportTemplateColumnType.ServiceCodeTypeDesc
          eResult = enumImportTemplateColumnType.ServiceCodeTypeCode

        Case enumImportTemplateColumnType.DepotFromCode
          eResult = enumImportTemplateColumnType.DepotFromName

        Case enumImportTemplateColumnType.DepotFromName
          eResult = enumImportTemplateColumnType.DepotFromCode

        Case enumImportTemplateColumnType.ChargeZoneCode
          eResult = enumImportTemplateColumnType.ChargeZoneDesc

        Case enumImportTemplateColumnType.ChargeZoneDesc
          eResult = enumImportTemplateColumnType.ChargeZoneCode

        Case enumImportTemplateColumnType.PricingItemCode
          eResult = enumImportTemplateColumnType.PricingItemDesc

        Case enumImportTemplateColumnType.PricingItemDesc
          eResult = enumImportTemplateColumnType.PricingItemCode

        Case enumImportTemplateColumnType.TransportModeCode
          eResult = enumImportTemplateColumnType.TransportModeDesc

        Case enumImportTemplateColumnType.TransportModeDesc
          eResult = enumImportTemplateColumnType.TransportModeCode

        Case enumImportTemplateColumnType.SubcontractorCode
          eResult = enumImportTemplateColumnType.SubcontractorDesc

        Case enumImportTemplateColumnType.SubcontractorDesc
          eResult = enumImportTemplateColumnType.SubcontractorCode

        Case enumImportTemplateColumnType.SubcontractorZoneCode
          eResult = enumImportTemplateColumnType.SubcontractorZoneDesc

        Case enumImportTemplateColumnType.SubcontractorZoneDesc
          eResult = enumImportTemplateColumnType.SubcontractorZoneCode

        Case enumImportTemplateColumnType.PackageTypeCode
          eResult = enumImportTemplateColumnType.PackageTypeDesc

        Case enumImportTemplateColumnType.PackageTypeDesc
          eResult = enumImportTemplateColumnType.PackageTypeCode

        Case enumImportTemplateColumnType.LoadTypeCode
          eResult = enumImportTemplateColumnType.LoadTypeDesc

        Case enumImportTemplateColumnType.LoadTypeDesc
          eResult = enumImportTemplateColumnType.LoadTypeCode

        Case enumImportTemplateColumnType.VehicleTypeCode
          eResult = enumImportTemplateColumnType.VehicleTypeDesc

        Case enumImportTemplateColumnType.VehicleTypeDesc
          eResult = enumImportTemplateColumnType.VehicleTypeCode

        Case enumImportTemplateColumnType.RouteCode
          eResult = enumImportTemplateColumnType.RouteDesc

        Case enumImportTemplateColumnType.RouteDesc
          eResult = enumImportTemplateColumnType.RouteCode

        Case enumImportTemplateColumnType.FreightTypeCode
          eResult = enumImportTemplateColumnType.FreightTypeDesc

        Case enumImportTemplateColumnType.FreightTypeDesc
          eResult = enumImportTemplateColumnType.FreightTypeCode

        Case enumImportTemplateColumnType.CarrierCode
          eResult = enumImportTemplateColumnType.CarrierDesc

        Case enumImportTemplateColumnType.CarrierDesc
          eResult = enumImportTemplateColumnType.CarrierCode

        Case enumImportTemplateColumnType.DriverCode
          eResult = enumImportTemplateColumnType.DriverDesc

        Case enumImportTemplateColumnType.DriverDesc
          eResult = enumImportTemplateColumnType.DriverCode

        ' This mapping is one-way: ProdCostPrice has no case of its own, so asking for its twin
        ' returns Unknown.
        Case enumImportTemplateColumnType.ProdUOMCostPrice
          eResult = enumImportTemplateColumnType.ProdCostPrice

      End Select

    Catch ex As Exception
      ' On an exception the handler is told the method name and the result stays Unknown.
      Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

    End Try

    Return eResult

  End Function

  '### Rename error description column name to avoid duplications
  Private Sub RenameErrorDescColumn(ByVal columnNames As List(Of String))

    ' The error column name itself is not changed here. A list entry equal to it (ignoring case)
    ' gets a numeric suffix so the error column can keep its name. For example, if the name is
    ' "Errors" and the list holds "ERRORS" and "Errors1", that entry becomes "Errors2".
    Try
      For Each sColumnName As String In columnNames
        ' ToUpper on both sides makes the match case-insensitive, since column names differing
        ' only in case would still clash.
        If _sErrDescColumnName.ToUpper = sColumnName.ToUpper Then
          Dim iTrailingCounter As Integer = 1

          Dim sNextName As String = ""
          sNextName = _sErrDescColumnName & iTrailingCounter.ToString

          ' Each candidate is checked against the whole list case-insensitively, and the first
          ' unused suffix wins, starting at 1.
          While columnNames.Where(Function(s) s.ToUpper = sNextName.ToUpper).Count > 0
            iTrailingCounter += 1
            sNextName = _sErrDescColumnName & iTrailingCounter.ToString
          End While

          ' IndexOf on the copied list finds the entry by exact string, which is the entry being
          ' looped over. Exit For then leaves the loop before the enumerator moves on over the
          ' changed list.
          columnNames(columnNames.ToList.IndexOf(sColumnName)) = sNextName
          sColumnName = sNextName
          ' Only the first matching entry is renamed. Any later entry with the same name is not
          ' visited.
          Exit For
        End If
      Next

    Catch ex As Exception
      Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

    End Try

  End Sub

  '### Finalise column setup for Creditor Invoice Register
  Private Function PrepareCreditorInvoiceColumns() As Boolean

    ' Stays False if any step throws. For example, Columns.Add raises an error when a helper
    ' column already exists, so a second call on the same table returns False.
    Dim bResult As Boolean = False

    ' Columns with underscores are filled with parsed, typed values by
    ' ProcessCreditorInvoiceImportData. The spreadsheet's own text columns stay as loaded.
    Try

      '### Add needed columns
      _dtImportedData.Columns.Add(New DataColumn("_CreditorID_", GetType(Long)))
      _dtImportedData.Columns.Add(New DataColumn("_InvoiceDate_", GetType(Date)))
      _dtImportedData.Columns.Add(New DataColumn("_DueDate_", GetType(Date)))
      _dtImportedData.Columns.Add(New DataColumn("_BASCategoryID_", GetType(Long)))
      _dtImportedData.Columns.Add(New DataColumn("_Gross_", GetType(Decimal)))
      _dtImportedData.Columns.Add(New DataColumn("_Discount_", GetType(Decimal)))
      _dtImportedData.Columns.Add(New DataColumn("_Tax_", GetType(Decimal)))
      _dtImportedData.Columns.Add(New DataColumn("_Nett_", GetType(Decimal)))

      ' These helper columns hold line-level values: GL location, GL account and its name,
      ' tax-inclusive amount, tax code and rate, and line amount.
      _dtImportedData.Columns.Add(New DataColumn("_GLLocationID_", GetType(Long)))
      _dtImportedData.Columns.Add(New DataColumn("_GLAccountID_", GetType(Long)))
      _dtImportedData.Columns.Add(New DataColumn("_AccountName_", GetType(String)))
      _dtImportedData.Columns.Add(New DataColumn("_LineInclTaxAmt_", GetType(Decimal)))
      _dtImportedData.Columns.Add(New DataColumn("_TaxCodeID_", GetType(Long)))
      _dtImportedData.Columns.Add(New DataColumn("_TaxPerc_", GetType(Decimal)))
      _dtImportedData.Columns.Add(New DataColumn("_LineAmount_", GetType(Decimal)))

      '***** Identify essential columns

      '### Header items
      _lstEssentialColumns.Add("CR Code")
      ' The eight header names from "CR Code" to "Tax" are added whether or not the sheet has
      ' them. The later names are added only when the table already contains that column.
      _lstEssentialColumns.Add("Creditor")
      _lstEssentialColumns.Add("Invoice No")
      _lstEssentialColumns.Add("Invoice Date")
      _lstEssentialColumns.Add("Due Date")
      _lstEssentialColumns.Add("Gross")
      _lstEssentialColumns.Add("Nett")
      _lstEssentialColumns.Add("Tax")
      If _dtImportedData.Columns.Contains("Reference") Then _lstEssentialColumns.Add("Reference")
      If _dtImportedData.Columns.Contains("Discount") Then _lstEssentialColumns.Add("Discount")
      If _dtImportedData.Columns.Contains("Invoice Ref") Then _lstEssentialColumns.Add("Invoice Ref")
      If _dtImportedData.Columns.Contains("BAS Category") Then _lstEssentialColumns.Add("BAS Category")

      '### Line items
      If _dtImportedData.Columns.Contains("Location") Then
        ' Any one line column present turns on line import. Nothing here sets _bImportLines back
        ' to False.
        _bImportLines = True
        _lstEssentialColumns.Add("Location")
      End If
      If _dtImportedData.Columns.Contains("Account No") Then
        _bImportLines = True
        _lstEssentialColumns.Add("Account No")
      End If
      If _dtImportedData.Columns.Contains("Account Name") Then
        _bImportLines = True
        _lstEssentialColumns.Add("Account Name")
      End If
      If _dtImportedData.Columns.Contains("Description") Then
        _bImportLines = True
        _lstEssentialColumns.Add("Description")
      End If
      If _dtImportedData.Columns.Contains("Tax Incl Amount") Then
        _bImportLines = True
        _lstEssentialColumns.Add("Tax Incl Amount")
      End If
      If _dtImportedData.Columns.Contains("Tax Code") Then
        _bImportLines = True
        _lstEssentialColumns.Add("Tax Code")
      End If
      If _dtImportedData.Columns.Contains("Line Amount") Then
        _bImportLines = True
        _lstEssentialColumns.Add("Line Amount")
      End If

      '***** _lstEssential columns is created to perform validation routine

      bResult = True

    Catch ex As Exception
      Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

    End Try

    ' True means the helper columns were added and the essential list was built.
    Return bResult

  End Function

  '### Conduct final validations on creditor invoice import data
  Private Function ProcessCreditorInvoiceImportData() As Boolean

    ' Ends True only if the loop completes with no problem rows and at least one valid row. An
    ' empty table or an exception leaves it False.
    Dim bResult As Boolean = False

    Try
      Dim sHeaderCreditorCode As String = ""
      ' The first row's creditor code, invoice date, gross and nett become the reference that
      ' every later valid row must repeat.
      Dim dtHeaderInvoiceDate As Date
      Dim decHeaderGross As Decimal
      Dim decHeaderNett As Decimal
      Dim dtParsedDate As Date

      ' Counters restart on each call. _lFirstRowIndexWithError is only set when it is -1 and is
      ' not reset here.
      _lValidRows = 0
      _lProblemRows = 0

      '******** For lookups

      If _dtvCreditor Is Nothing Then _dtvCreditor = _typConnection.dbcConnector.GetDataView("SELECT ID, Code, Name FROM Creditor")
      ' Lookup views are loaded once and cached in fields. Later calls reuse them and do not see
      ' database changes made after the first load.
      If _dtvGLLocation Is Nothing Then _dtvGLLocation = _typConnection.dbcConnector.GetDataView("SELECT ID, Code, Description FROM FMS_GL_Location")
      If _dtvGLAccount Is Nothing Then _dtvGLAccount = _typConnection.dbcConnector.GetDataView("SELECT GLAcc.ID, GL_AccountNo, AccountName FROM FMS_GL_Account GLAcc LEFT JOIN FMS_Account Acc ON Acc.ID = GLAcc.AccountID")
      If _dtvParamBASCategory Is Nothing Then _dtvParamBASCategory = _typConnection.dbcConnector.GetDataView("SELECT ID, Code, Description FROM Param WHERE Param = 'BAS_CATEGORY'")
      If _dtvParamTaxCode Is Nothing Then _dtvParamTaxCode = _typConnection.dbcConnector.GetDataView("SELECT ID, Code, Description, NumField1 FROM Param WHERE Param = 'TAX'")

      ' The CREDITOR_INVOICE defaults object is also created once and then reused.
      If _typDefaultCreditorInvoice Is Nothing Then _typDefaultCreditorInvoice = New clsDefaultValueVar(_typConnection, "CREDITOR_INVOICE")
      ' Each setting holds the ID of the chosen YESNO row, so it is Yes when it equals the Yes
      ' row's ID.
      _bShowTaxInclusive = Val(_typDefaultCreditorInvoice.GetValue("SHOW_TAXINCLUSIVE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)

      _bAutoInvoice = Val(_typDefaultCreditorInvoice.GetValue("AUTO_CREDITORINVOICENO", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(_typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)

      ' The progress total equals the row count, matching one ProgressIncrement per row at the end
      ' of the loop.
      ProgressReset(_dtImportedData.Rows.Count)

      For Each drwData As DataRow In _dtImportedData.Rows
        Dim decTempNumValue As Decimal = 0

        ' Clearing first means errors from an earlier run do not carry over, because
        ' AppendErrorDescColumn adds to whatever text is there.
        drwData.Item(_sErrDescColumnName) = ""

        '### Header portion: creditor code
        _dtvCreditor.RowFilter = " Code = " & _typConnection.dbcConnector.Str2RowFilter(drwData.Item("CR Code"))
        ' Exactly one match is required. No match, or several creditors sharing the code, both
        ' count as an error, and _CreditorID_ stays DBNull.
        If _dtvCreditor.Count = 1 Then
          drwData.Item("_CreditorID_") = _dtvCreditor(0)("ID")
        Else
          AppendErrorDescColumn(drwData, "Creditor code '" & drwData.Item("CR Code") & "' not matched")
        End If

        '### Header portion: invoice date
        If ParseDate(drwData.Item("Invoice Date"), dtParsedDate, New String() {"dd/MM/yyyy"}) Then
          ' Only the day-first pattern dd/MM/yyyy is offered to ParseDate. A row whose date fails
          ' keeps _InvoiceDate_ as DBNull and gets an error.
          drwData.Item("_InvoiceDate_") = dtParsedDate
        Else
          AppendErrorDescColumn(drwData, "Invoice Date '" & drwData.Item("Invoice Date") & "' not parsed")
        End If


        ' Due Date is optional. A missing column or blank cell leaves _DueDate_ as DBNull with no
        ' error, while a value that will not parse is an error.
        If _dtImportedData.Columns.Contains("Due Date") AndAlso Not drwData.Item("Due Date").ToString = "" Then
          If ParseDate(drwData.Item("Due Date"), dtParsedDate, New String() {"dd/MM/yyyy"}) Then
            drwData.Item("_DueDate_") = dtParsedDate
          Else
            AppendErrorDescColumn(drwData, "Invoice Due Date '" & drwData.Item("Due Date") & "' not parsed")
          End If
        End If


        '### Header portion: BAS Category
        If _dtImportedData.Columns.Contains("BAS Category") AndAlso Not drwData.Item("BAS Category").ToString = "" Then
          ' The category is trimmed before lookup, unlike CR Code, which is filtered as read.
          _dtvParamBASCategory.RowFilter = " Code = " & _typConnection.dbcConnector.Str2RowFilter(drwData.Item("BAS Category").ToString.Trim)
          If _dtvParamBASCategory.Count = 1 Then
            drwData.Item("_BASCategoryID_") = _dtvParamBASCategory(0)("ID")
          Else
            AppendErrorDescColumn(drwData, "BAS Category '" & drwData.Item("BAS Category") & "' not matched")
          End If
        Else
          ' A missing or blank category stores 0 rather than DBNull.
          drwData.Item("_BASCategoryID_") = 0
        End If

        '### Header portion: gross
        If _dtImportedData.Columns.Contains("Gross") Then
          ' Gross, Nett and Tax follow the same rule. A value that will not parse adds an error
          ' and leaves the helper column DBNull, and a missing column stores 0.
          If Decimal.TryParse(drwData.Item("Gross"), decTempNumValue) Then
            drwData.Item("_Gross_") = decTempNumValue
          Else
            AppendErrorDescColumn(drwData, "Gross value '" & drwData.Item("Gross") & "' not parsed")
          End If
        Else
          drwData.Item("_Gross_") = 0
        End If
        '### Header portion: nett
        If _dtImportedData.Columns.Contains("Nett") Then
          If Decimal.TryParse(drwData.Item("Nett"), decTempNumValue) Then
            drwData.Item("_Nett_") = decTempNumValue
          Else
            AppendErrorDescColumn(drwData, "Nett value '" & drwData.Item("Nett") & "' not parsed")
          End If
        Else
          drwData.Item("_Nett_") = 0
        End If

        '### Header portion: tax
        If _dtImportedData.Columns.Contains("Tax") Then
          If Decimal.TryParse(drwData.Item("Tax"), decTempNumValue) Then
            drwData.Item("_Tax_") = decTempNumValue
          Else
            AppendErrorDescColumn(drwData, "Tax value '" & drwData.Item("Tax") & "' not parsed")
          End If
        Else
          drwData.Item("_Tax_") = 0
        End If

        '### Header portion: discount
        If _dtImportedData.Columns.Contains("Discount") Then
          ' Discount differs: a value that will not parse adds no error and simply leaves
          ' _Discount_ as DBNull.
          If Decimal.TryParse(drwData.Item("Discount"), decTempNumValue) Then
            drwData.Item("_Discount_") = decTempNumValue
          End If
        Else
          drwData.Item("_Discount_") = 0
        End If

        '### Line items: location
        If _dtImportedData.Columns.Contains("Location") AndAlso Not drwData.Item("Location").ToString = "" Then
          ' The location code is trimmed and must match exactly one FMS_GL_Location row. A missing
          ' column or blank cell stores 0.
          _dtvGLLocation.RowFilter = " Code = " & _typConnection.dbcConnector.Str2RowFilter(drwData.Item("Location").ToString.Trim)
          If _dtvGLLocation.Count = 1 Then
            drwData.Item("_GLLocationID_") = _dtvGLLocation(0)("ID")
          Else
            AppendErrorDescColumn(drwData, "GL Location '" & drwData.Item("Location") & "' not matched")
          End If
        Else
          drwData.Item("_GLLocationID_") = 0
        End If

        '### Line items: account no
        If _dtImportedData.Columns.Contains("Account No") AndAlso Not drwData.Item("Account No").ToString = "" Then
          ' The account is matched on GL_AccountNo, and a single hit also supplies the account
          ' name.
          _dtvGLAccount.RowFilter = " GL_AccountNo = " & _typConnection.dbcConnector.Str2RowFilter(drwData.Item("Account No").ToString.Trim)
          If _dtvGLAccount.Count = 1 Then
            drwData.Item("_GLAccountID_") = _dtvGLAccount(0)("ID")
            drwData.Item("_AccountName_") = _dtvGLAccount(0)("AccountName")
          Else
            AppendErrorDescColumn(drwData, "GL Account No '" & drwData.Item("Account No") & "' not matched")
          End If
        Else
          ' With no account number only the ID is set to 0, and _AccountName_ stays DBNull.
          drwData.Item("_GLAccountID_") = 0
        End If

        ' Tax-inclusive amount and tax code are only read when the CREDITOR_INVOICE default
        ' SHOW_TAXINCLUSIVE is Yes. Otherwise _LineInclTaxAmt_, _TaxCodeID_ and
        ' _TaxPerc_ stay empty, even when the spreadsheet has those columns.
        If _bShowTaxInclusive Then

          '### Line items: tax inclusive amount

          If _dtImportedData.Columns.Contains("Tax Incl Amount") Then
            ' As with Discount, a tax-inclusive amount that will not parse is skipped silently.
            If Decimal.TryParse(drwData.Item("Tax Incl Amount"), decTempNumValue) Then
              drwData.Item("_LineInclTaxAmt_") = decTempNumValue
            End If
          Else
            drwData.Item("_LineInclTaxAmt_") = 0
          End If

          '### Line items: tax code
          If _dtImportedData.Columns.Contains("Tax Code") AndAlso Not drwData.Item("Tax Code").ToString = "" Then
            ' A tax code is resolved only when the cell is not blank, and a single match supplies
            ' both the ID and the rate.
            _dtvParamTaxCode.RowFilter = " Code = " & _typConnection.dbcConnector.Str2RowFilter(drwData.Item("Tax Code").ToString.Trim)
            If _dtvParamTaxCode.Count = 1 Then
              drwData.Item("_TaxCodeID_") = _dtvParamTaxCode(0)("ID")
              ' DataRow column lookup ignores case when the name is unique, so "Numfield1" reads
              ' the NumField1 column of the query.
              drwData.Item("_TaxPerc_") = _dtvParamTaxCode(0)("Numfield1")
            Else
              AppendErrorDescColumn(drwData, "Tax Code '" & drwData.Item("Tax Code") & "' not matched")
            End If
          Else
            ' A missing or blank tax code gives both ID and rate 0, not DBNull.
            drwData.Item("_TaxCodeID_") = 0
            drwData.Item("_TaxPerc_") = 0
          End If

        End If

        '### Line items: line amount
        If _dtImportedData.Columns.Contains("Line Amount") Then
          ' Line Amount is read whatever the tax-inclusive setting is, and a value that will not
          ' parse is skipped without an error.
          If Decimal.TryParse(drwData.Item("Line Amount"), decTempNumValue) Then
            drwData.Item("_LineAmount_") = decTempNumValue
          End If
        Else
          drwData.Item("_LineAmount_") = 0
        End If

        '*** Validate header section
        If _lValidRows + _lProblemRows = 0 Then
          sHeaderCreditorCode = drwData.Item("CR Code")
          ' These DBNull guards keep a failed parse on the first row from throwing. The date stays
          ' at its default and the amounts stay at zero.
          If Not IsDBNull(drwData.Item("_InvoiceDate_")) Then dtHeaderInvoiceDate = drwData.Item("_InvoiceDate_")
          If Not IsDBNull(drwData.Item("_Gross_")) Then decHeaderGross = CDec(drwData.Item("_Gross_"))
          If Not IsDBNull(drwData.Item("_Nett_")) Then decHeaderNett = CDec(drwData.Item("_Nett_"))
        Else
          ' Only rows still error-free are compared, so their date, gross and nett are already
          ' filled. Or evaluates all four tests. For example, if the first row has gross 110 and a
          ' later row has gross 100, the later row is flagged.
          If drwData.Item(_sErrDescColumnName).ToString = "" AndAlso (sHeaderCreditorCode <> drwData.Item("CR Code") Or dtHeaderInvoiceDate <> drwData.Item("_InvoiceDate_") Or decHeaderGross <> drwData.Item("_Gross_") Or decHeaderNett <> drwData.Item("_Nett_")) Then
            AppendErrorDescColumn(drwData, "Header fields do not match")
          End If
        End If

        '### Tally results
        If drwData.Item(_sErrDescColumnName).ToString = "" Then
          _lValidRows += 1
        Else
          _lProblemRows += 1
          ' Only the first problem row's position in the table is recorded.
          If _lFirstRowIndexWithError = -1 Then _lFirstRowIndexWithError = _dtImportedData.Rows.IndexOf(drwData)
        End If

        ' Advances once per row, so the progress total set by ProgressReset is reached when the
        ' loop ends.
        ProgressIncrement()

      Next

      '# Only count data with no error rows
      bResult = (_lProblemRows = 0 And _lValidRows > 0)

    Catch ex As Exception
      ' Any exception ends validation early, and the method returns False whatever the counters
      ' hold.
      Call _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

    End Try

    Return bResult

  End Function

#End Region


End Class
