''' <summary>
''' Decides whether a value entered for a customer order, stock order or consignment reference field
''' duplicates an existing record, and what the caller should do about it. CheckUniqueField stores
''' its inputs in Shared fields and calls LogicCheckUniqueField, which routes to one per-table
''' routine. That routine reads the warning settings, checks the mandatory rule, and searches its
''' own table. If nothing is found and the common-number preference is on, SystemWideCheck searches
''' the other tables. The searches and checks write the verdict into _eReturnType, which
''' CheckUniqueField returns, so every Shared field only holds state for the latest call.
''' </summary>
Public Class clsUniqueFieldWarnings

  ''' <summary>
  ''' Connection used for all lookups and error reporting.
  ''' </summary>
  Private Shared _typConnection As clsConnectionVars
  ''' <summary>
  ''' Selected field; LogicCheckUniqueField maps it to _eDatabaseTable and _eReferenceType.
  ''' </summary>
  Private Shared _eFieldToCheck As eUniqueFieldWarningFieldToCheck
  ''' <summary>
  ''' Verdict of the current call. It starts at NoWarning and only MandatoryCheckPassed,
  ''' CheckForWarning and DuplicateFound change it.
  ''' </summary>
  Private Shared _eReturnType As eUniqueFieldWarningReturnType
  ''' <summary>
  ''' Trimmed value already passed through Str2SQL, ready to follow "=" in a WHERE clause; empty
  ''' when the input was blank.
  ''' </summary>
  Private Shared _sFieldValue As String
  Private Shared _lCustomerID As Long
  ''' <summary>
  ''' Own-record exclusion appended to searches of the record's own table. The system-wide searches
  ''' empty it.
  ''' </summary>
  Private Shared _sFromUpdateCheck As String
  Private Shared _eReferenceType As ReferenceType
  Private Shared _eDatabaseTable As DatabaseTable
  ''' <summary>
  ''' Edited record's ID, or 0 for a new record. The system-wide searches use it to skip rows linked
  ''' to that record.
  ''' </summary>
  Private Shared _lDatabaseRecordID As Long
#Region " Public Function CheckUniqueField "
  ''' <summary>
  ''' PRE: _eFieldToCheck (the client preference for unique field warnings)
  ''' </summary>
  Public Shared Function CheckUniqueField(eFieldToCheck As eUniqueFieldWarningFieldToCheck, sFieldValue As String, lCustomerID As Long, typConnection As clsConnectionVars, Optional lDatabaseRecordID As Long = 0) As eUniqueFieldWarningReturnType
    Try
      ' Reset first, because the Shared field still holds the previous call's verdict.
      _eReturnType = eUniqueFieldWarningReturnType.NoWarning

      _sFromUpdateCheck = ""  'Only used when this check is performed from within the relevant browse (customer order, stock order etc)

      _eFieldToCheck = eFieldToCheck
      _typConnection = typConnection
      ' Whitespace-only input becomes empty, which the per-table routines test after the mandatory
      ' check.
      _sFieldValue = If(sFieldValue.Trim = "", "", _typConnection.dbcConnector.Str2SQL(sFieldValue.Trim))
      _lCustomerID = lCustomerID
      _lDatabaseRecordID = lDatabaseRecordID

      ' For example, editing record 57 adds " AND ID <> 57", so the record does not match its own
      ' saved value. A value of 0 or less means a new record and adds no filter.
      If lDatabaseRecordID > 0 Then
        _sFromUpdateCheck = " AND ID <> " & lDatabaseRecordID
      End If
      LogicCheckUniqueField()

    Catch ex As Exception
      ' After an error is reported, the verdict stays at whatever was set before the failure,
      ' often NoWarning.
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return _eReturnType

  End Function

#End Region
#Region " Private Functions "

  Private Shared Sub LogicCheckUniqueField()
    Try

      ' Any field value not listed here leaves the verdict at NoWarning.
      Select Case _eFieldToCheck
        Case eUniqueFieldWarningFieldToCheck.CustomerOrder_Reference, eUniqueFieldWarningFieldToCheck.CustomerOrder_CustomerReference
          _eDatabaseTable = DatabaseTable.CustomerOrder
          _eReferenceType = If(_eFieldToCheck = eUniqueFieldWarningFieldToCheck.CustomerOrder_Reference, ReferenceType.Reference, ReferenceType.CustomerReference)
          ' The common-number preference decides whether the other tables are searched too. It is
          ' read as No when unset.
          LogicCustomerOrder(clsClientPreferences.GetClientPrefYesNo("CUSTORD_USE_COMMON_NUMBER", _typConnection, DBConnector.YesNoType.No) = DBConnector.YesNoType.Yes)
        Case eUniqueFieldWarningFieldToCheck.StockOrder_Reference, eUniqueFieldWarningFieldToCheck.StockOrder_CustomerReference, eUniqueFieldWarningFieldToCheck.StockOrder_DeliveryDocketNumber
          _eDatabaseTable = DatabaseTable.StockOrder
          If _eFieldToCheck = eUniqueFieldWarningFieldToCheck.StockOrder_Reference Then
            _eReferenceType = ReferenceType.Reference
          ElseIf _eFieldToCheck = eUniqueFieldWarningFieldToCheck.StockOrder_CustomerReference Then
              _eReferenceType = ReferenceType.CustomerReference
          ElseIf _eFieldToCheck = eUniqueFieldWarningFieldToCheck.StockOrder_DeliveryDocketNumber Then
            _eReferenceType = ReferenceType.DeliveryDocketNo
          End If
          LogicStockOrder(clsClientPreferences.GetClientPrefYesNo("STOCKORD_USE_COMMON_NUMBER", _typConnection, DBConnector.YesNoType.No) = DBConnector.YesNoType.Yes)
        Case eUniqueFieldWarningFieldToCheck.Consignment_ConsignmentReference, eUniqueFieldWarningFieldToCheck.Consignment_CustomerReference, eUniqueFieldWarningFieldToCheck.Consignment_JobReference
          _eDatabaseTable = DatabaseTable.Consignment
          Select Case _eFieldToCheck
            Case eUniqueFieldWarningFieldToCheck.Consignment_ConsignmentReference
              _eReferenceType = ReferenceType.Reference
            Case eUniqueFieldWarningFieldToCheck.Consignment_CustomerReference
              _eReferenceType = ReferenceType.CustomerReference
            Case eUniqueFieldWarningFieldToCheck.Consignment_JobReference
              _eReferenceType = ReferenceType.JobReference
          End Select
          LogicConsignment(clsClientPreferences.GetClientPrefYesNo("CONS_USE_COMMON_NUMBER", _typConnection, DBConnector.YesNoType.No) = DBConnector.YesNoType.Yes)
      End Select


    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try


  End Sub

  ''' <summary>
  ''' Steps, in order: look up the warning type and stop if none applies, enforce the mandatory
  ''' rule, skip blank values, search customer orders, then search the other tables only when no
  ''' match was found here.
  ''' </summary>
  Private Shared Sub LogicCustomerOrder(bCheckSystemWide As Boolean)
    'This check is only for customer order creation.

    Try
      Dim typDefVals As New clsDefaultValueVar(_typConnection, "CUSTOMER_ORDER")

      'We are only dealing with reference and customer reference type checks here.
      Dim sTab As String = If(_eReferenceType = ReferenceType.Reference, "Reference", "CustomerReference")
      Dim sDefValueCode As String = "UNIQUE_WARNING_CUSTOMERORDER_" & If(_eReferenceType = ReferenceType.Reference, "REFERENCE", "CUSTREFERENCE") 'MLHIDE
      ' Val of a missing or non-numeric setting gives 0, which CheckForWarning treats as no
      ' warning.
      Dim lWarningTypeID As Long = CLng(Val(typDefVals.GetValue(sDefValueCode, clsDefaultValueVar.EnumReturnValue.DefaultValue)))

      If CheckForWarning(lWarningTypeID) = False Then Exit Sub
      If MandatoryCheckPassed(sDefValueCode, typDefVals) = False Then Exit Sub
      ' Only reached when the field is blank and not mandatory, so the verdict stays NoWarning.
      If _sFieldValue.Trim = "" Then Exit Sub 'Mandatory check already done above.

      ' The setting's hidden value acts as a per-customer flag. Any nonzero value limits matches
      ' to the same principal.
      Dim bPerCustomer As Boolean = Val(typDefVals.GetValue_HideValue(sDefValueCode)) <> 0
      ' The customer ID is converted to its principal ID. For example, if customer 12 maps to
      ' principal 5, the filter becomes " AND PrincipalID = 5".
      Dim sPerCustomerCheck As String = If(bPerCustomer, " AND PrincipalID = " & clsPrincipal.GetPrincipalID(_lCustomerID, _typConnection), "")
      ' Stopping at the first match keeps the own-table verdict and skips the system-wide search.
      If CustomerOrderTableHasDuplicate(sTab, sPerCustomerCheck, lWarningTypeID) = True Then Exit Sub

      If bCheckSystemWide = True Then
        SystemWideCheck(bPerCustomer, lWarningTypeID)
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

  Private Shared Sub LogicStockOrder(bCheckSystemWide As Boolean)
    'This check is only for stock order creation.
    Try
      ' Stock order settings come from the STOCK_DIRECT_RECEIPT default-value group.
      Dim typDefVals As New clsDefaultValueVar(_typConnection, "STOCK_DIRECT_RECEIPT")

      Dim sTab As String = ""
      Dim sDefValueCode As String = ""
      ' For a delivery docket, the column name and the code suffix are the same text. For example,
      ' the search column is DELIVERYDOCKETNO and the setting code is
      ' UNIQUE_WARNING_STOCKORDER_DELIVERYDOCKETNO.
      If _eReferenceType <> ReferenceType.DeliveryDocketNo Then
        sDefValueCode = If(_eReferenceType = ReferenceType.Reference, "REFERENCE", "CUSTREFERENCE") 'MLHIDE
        sTab = If(_eReferenceType = ReferenceType.Reference, "Reference", "CustomerReference")
      Else
        sDefValueCode = "DELIVERYDOCKETNO"
        sTab = sDefValueCode
      End If

      sDefValueCode = "UNIQUE_WARNING_STOCKORDER_" & sDefValueCode
      Dim lWarningTypeID As Long = CLng(Val(typDefVals.GetValue(sDefValueCode, clsDefaultValueVar.EnumReturnValue.DefaultValue)))

      If CheckForWarning(lWarningTypeID) = False Then Exit Sub
      If MandatoryCheckPassed(sDefValueCode, typDefVals) = False Then Exit Sub
      If _sFieldValue.Trim = "" Then Exit Sub 'Mandatory check already done above.

      Dim bPerCustomer As Boolean = Val(typDefVals.GetValue_HideValue(sDefValueCode)) <> 0
      Dim sPerCustomerCheck As String = If(bPerCustomer, " AND PrincipalID = " & clsPrincipal.GetPrincipalID(_lCustomerID, _typConnection), "")

      If StockOrderTableHasDuplicate(sTab, sPerCustomerCheck, lWarningTypeID) = True Then Exit Sub

      ' Delivery dockets stay within stock orders, because SystemWideCheck only searches the
      ' reference and customer reference columns.
      If bCheckSystemWide = True And _eReferenceType <> ReferenceType.DeliveryDocketNo Then
        SystemWideCheck(bPerCustomer, lWarningTypeID)
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

  ''' <summary>
  ''' Follows the same steps as LogicCustomerOrder. The difference is that the per-customer filter
  ''' compares DebtorID directly with the customer ID rather than a principal ID.
  ''' </summary>
  Private Shared Sub LogicConsignment(bCheckSystemWide As Boolean)
    'This check is only for consignment creation (stock consignment and goods in consignment).

    Try
      Dim typDefVals As New clsDefaultValueVar(_typConnection, "CONSIGNMENT")

      'We are only dealing with reference and customer reference type checks here.
      Dim sTab As String = ""
      Dim sDefValueCode As String = "UNIQUE_WARNING_CONSIGNMENT_"
      Select Case _eReferenceType
        Case ReferenceType.Reference
          sTab = "Consignment_Reference"
          sDefValueCode &= "REFERENCE"
        Case ReferenceType.CustomerReference
          sTab = "CustomerReference"
          sDefValueCode &= "CUSTREFERENCE"
        Case ReferenceType.JobReference
          sTab = "Job_Reference"
          sDefValueCode &= "JOBREFERENCE"
          ' Job references are only searched within consignments.
          bCheckSystemWide = False 'There are no related tables to check
      End Select

      Dim lWarningTypeID As Long = CLng(Val(typDefVals.GetValue(sDefValueCode, clsDefaultValueVar.EnumReturnValue.DefaultValue)))

      If CheckForWarning(lWarningTypeID) = False Then Exit Sub
      If MandatoryCheckPassed(sDefValueCode, typDefVals) = False Then Exit Sub
      If _sFieldValue.Trim = "" Then Exit Sub 'Mandatory check already done above.

      Dim bPerCustomer As Boolean = Val(typDefVals.GetValue_HideValue(sDefValueCode)) <> 0
      ' For example, customer 12 gives " AND DebtorID = 12".
      Dim sPerCustomerCheck As String = If(bPerCustomer, " AND DebtorID = " & _lCustomerID, "")

      If ConsignmentTableHasDuplicate(sTab, sPerCustomerCheck, lWarningTypeID) = True Then Exit Sub

      If bCheckSystemWide = True Then
        SystemWideCheck(bPerCustomer, lWarningTypeID)
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

  End Sub

  ''' <summary>
  ''' Searches the two tables other than the record's own table, in the order customer orders, stock
  ''' orders, consignments, and stops at the first match. Each table gets its own per-customer
  ''' filter column: PrincipalID for orders and DebtorID for consignments.
  ''' </summary>
  Private Shared Sub SystemWideCheck(bPerCustomer As Boolean, lWarningTypeID As Long)
    Try
      Dim sPerCustomerCheck As String = ""
      If _eDatabaseTable <> DatabaseTable.CustomerOrder Then
        sPerCustomerCheck = If(bPerCustomer, " AND PrincipalID = " & clsPrincipal.GetPrincipalID(_lCustomerID, _typConnection), "")
        ' Any reference type other than Reference searches CustomerReference, which is only
        ' reached for customer references because delivery dockets and job references never get
        ' here.
        If CustomerOrderTableHasDuplicate(If(_eReferenceType = ReferenceType.Reference, "Reference", "CustomerReference"), sPerCustomerCheck, lWarningTypeID, True) = True Then Exit Sub
      End If

      If _eDatabaseTable <> DatabaseTable.StockOrder Then
        sPerCustomerCheck = If(bPerCustomer, " AND PrincipalID = " & clsPrincipal.GetPrincipalID(_lCustomerID, _typConnection), "")
        If StockOrderTableHasDuplicate(If(_eReferenceType = ReferenceType.Reference, "Reference", "CustomerReference"), sPerCustomerCheck, lWarningTypeID, True) = True Then Exit Sub
      End If

      If _eDatabaseTable <> DatabaseTable.Consignment Then
        sPerCustomerCheck = If(bPerCustomer, " AND DebtorID = " & _lCustomerID, "")
        ' The result is not needed because this is the last search.
        ConsignmentTableHasDuplicate(If(_eReferenceType = ReferenceType.Reference, "Consignment_Reference", "CustomerReference"), sPerCustomerCheck, lWarningTypeID, True)
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try


  End Sub

  ''' <summary>
  ''' Builds a WHERE clause from the search field and value, excludes cancelled orders, and adds the
  ''' per-customer, own-record and link filters. A returned order with a nonzero ID counts as a
  ''' duplicate, and DuplicateFound sets the verdict from the warning type.
  ''' </summary>
  Private Shared Function CustomerOrderTableHasDuplicate(sSearchField As String, sPerCustomerCheck As String, lWarningTypeID As Long, Optional bFromSystemWideCheck As Boolean = False) As Boolean

    Dim bHasInvalid As Boolean = False
    Try
      Dim sIDCheck As String = ""
      If bFromSystemWideCheck = True Then
        ' Once cleared here, _sFromUpdateCheck stays empty for the rest of this call, because it
        ' is Shared. That is why the system-wide passes run only after the record's own table has
        ' been checked. From here on, an edited consignment is excluded through the link column
        ' in sIDCheck instead.
        _sFromUpdateCheck = "" 'Never check current record for duplicates if it is the first field check (as opposed to the system wide check)
        ' When editing a consignment, customer orders linked to it through ConsignmentID are not
        ' counted as duplicates.
        If _lDatabaseRecordID > 0 AndAlso _eDatabaseTable = DatabaseTable.Consignment Then sIDCheck = " AND ConsignmentID <> " & _lDatabaseRecordID

      End If

      ' For example: "WHERE Reference = <value> AND  OperationalStatusID <> <cancelled id> AND
      ' PrincipalID = 5 AND ID <> 57".
      Dim clsTempCustOrder As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder("WHERE " & sSearchField & " = " & _sFieldValue & _
                                                                                   " AND  OperationalStatusID <> " & clsCustomerOrderPhysicalStatusVariables.GetStatusID(eCustOrdPhysicalStatus.Cancelled, _typConnection) & _
                                                                                   sPerCustomerCheck & _sFromUpdateCheck & sIDCheck, _typConnection, False)

      If clsTempCustOrder.ID <> 0 Then
        DuplicateFound(lWarningTypeID)
        bHasInvalid = True
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    ' Errors leave the result False, so the caller goes on to the next search.
    Return bHasInvalid

  End Function

  ''' <summary>
  ''' Works like CustomerOrderTableHasDuplicate, except that orders with either Cancelled or
  ''' Exception status are ignored.
  ''' </summary>
  Private Shared Function StockOrderTableHasDuplicate(sSearchField As String, sPerCustomerCheck As String, lWarningTypeID As Long, Optional bFromSystemWideCheck As Boolean = False) As Boolean

    Dim bHasInvalid As Boolean = False
    Try
      Dim sIDCheck As String = ""
      If bFromSystemWideCheck = True Then
        _sFromUpdateCheck = "" 'Never check current record for duplicates if it is the first field check (as opposed to the system wide check)
        ' When editing a consignment, stock orders linked to it through ConsignmentID are skipped.
        If _lDatabaseRecordID > 0 AndAlso _eDatabaseTable = DatabaseTable.Consignment Then sIDCheck = " AND ConsignmentID <> " & _lDatabaseRecordID

      End If

      Dim clsTempStockOrder As cls_StockOrder = clsStockOrder.GetStockOrder("WHERE " & sSearchField & " = " & _sFieldValue & _
                                                                                  " AND  StatusID <> " & clsStockOrderStatusVar.GetValue(StockOrderStatus.Cancelled, _typConnection, ManageParameters.ReturnTypes.ID) & _
                                                                                  " AND StatusID <> " & clsStockOrderStatusVar.GetValue(StockOrderStatus.Exception, _typConnection, ManageParameters.ReturnTypes.ID) & _
                                                                                  sPerCustomerCheck & _sFromUpdateCheck & sIDCheck, _typConnection, False)

      If clsTempStockOrder.ID <> 0 Then
        DuplicateFound(lWarningTypeID)
        bHasInvalid = True
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bHasInvalid

  End Function

  ''' <summary>
  ''' Works like the order searches, except that cancelled consignments are ignored. When called
  ''' from the system-wide search, consignments linked to the edited customer order or stock order
  ''' are excluded.
  ''' </summary>
  Private Shared Function ConsignmentTableHasDuplicate(sSearchField As String, sPerCustomerCheck As String, lWarningTypeID As Long, Optional bFromSystemWideCheck As Boolean = False) As Boolean

    Dim bHasInvalid As Boolean = False
    Try
      Dim sIDCheck As String = ""
      If bFromSystemWideCheck = True Then
        _sFromUpdateCheck = "" 'Never check current record for duplicates if it is the first field check (as opposed to the system wide check)
        ' The own table is Consignment only when the system-wide search is not running, so there
        ' is no link filter for it here.
        If _lDatabaseRecordID > 0 Then
          If _eDatabaseTable = DatabaseTable.CustomerOrder Then
            sIDCheck = " AND CustomerOrderID <> " & _lDatabaseRecordID
          ElseIf _eDatabaseTable = DatabaseTable.StockOrder Then
            sIDCheck = " AND StockOrderID <> " & _lDatabaseRecordID
          End If
        End If

      End If

      Dim clsTempConsign As cls_TMS_Consignment = clsConsignment.GetConsignment("WHERE " & sSearchField & " = " & _sFieldValue & _
                                                                                  " AND  PhysicalStatusID <> " & clsConsignmentStatusVar.GetValue(eConsignOperStatus.Cancelled, ManageParameters.ReturnTypes.Code, _typConnection) & _
                                                                                  sPerCustomerCheck & _sFromUpdateCheck & sIDCheck, _typConnection, False)

      If clsTempConsign.ID <> 0 Then
        DuplicateFound(lWarningTypeID)
        bHasInvalid = True
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bHasInvalid

  End Function

  ''' <summary>
  ''' Returns False when no warning type is configured (ID 0) or when the configured parameter code
  ''' is NO_WARNING. Any other code lets the search go ahead.
  ''' </summary>
  Private Shared Function CheckForWarning(lWarningTypeID As Long) As Boolean
    Dim bPerform As Boolean = True
    Try
      Dim sWarningType As String = clsParamVar.GetClass(_typConnection, "UNIQUE_FIELD_WARNINGS", ManageParameters.ReturnTypes.ID, lWarningTypeID, False).Code

      ' An ID of 0 skips the check even if the lookup returned a code.
      If lWarningTypeID = 0 OrElse sWarningType = "NO_WARNING" Then
        _eReturnType = eUniqueFieldWarningReturnType.NoWarning
        bPerform = False
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    ' If the lookup fails, the result stays True and the check goes ahead.
    Return bPerform

  End Function

  ''' <summary>
  ''' Fails only when the setting's mandatory value is nonzero and the field is blank, and then sets
  ''' the verdict to MandatoryCheckFailed. A non-mandatory blank value passes here and is skipped
  ''' later by the caller.
  ''' </summary>
  Private Shared Function MandatoryCheckPassed(sClientPrefCode As String, typClientPref As clsDefaultValueVar) As Boolean
    Dim bPass As Boolean = True

    Try
      If Val(typClientPref.GetValue_MandatoryValue(sClientPrefCode)) <> 0 AndAlso _sFieldValue.Trim = "" Then
        _eReturnType = eUniqueFieldWarningReturnType.MandatoryCheckFailed
        bPass = False
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try

    Return bPass
  End Function

  ''' <summary>
  ''' Converts the configured warning code into the verdict. Codes other than WARNING and
  ''' WARN_AND_STOP leave the verdict unchanged, even though the caller still counts the match as a
  ''' duplicate and stops searching.
  ''' </summary>
  Private Shared Sub DuplicateFound(lWarningTypeID As Long)
    Try
      Dim sWarningCode As String = clsParamVar.GetClass(_typConnection, "UNIQUE_FIELD_WARNINGS", ManageParameters.ReturnTypes.ID, lWarningTypeID, False).Code

      If sWarningCode = "WARNING" Then
        _eReturnType = eUniqueFieldWarningReturnType.Warning
      ElseIf sWarningCode = "WARN_AND_STOP" Then
        _eReturnType = eUniqueFieldWarningReturnType.WarnAndStop
      End If

    Catch ex As Exception
      _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
  End Sub

#End Region

#Region " Private Enums "

  ''' <summary>
  ''' Identifies the record's own table, which selects the per-table routine and is skipped by
  ''' SystemWideCheck.
  ''' </summary>
  Private Enum DatabaseTable
    CustomerOrder 'The table on which the inital uniqueness check is being performed on
    StockOrder
    Consignment
  End Enum

  ''' <summary>
  ''' The field kind being checked. Each table maps it to its own column name and setting code
  ''' suffix.
  ''' </summary>
  Private Enum ReferenceType
    Reference
    CustomerReference
    DeliveryDocketNo
    JobReference
  End Enum

#End Region

End Class
