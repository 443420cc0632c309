''' <summary>
''' The suite's modules. A module is installed when its ICS_SYSTEM_MODULE parameter row, whose
''' Numfield1 holds this value, has Flagfield1 = 1 (clsModulesInstalled.IsModuleInst).
''' Names that the callers spell in several ways share one value.
''' </summary>
Public Enum enumICSModules
    Transport = 1
    TMS = Transport
    RepairsAndMaintenance = 2
    CRM = 3
    Purchasing = 4
    Manufacturing = 5
    MFG = Manufacturing
    ICSMFG = Manufacturing
    Formulation = 6
    Formulations = Formulation
    Inventory = 7
    Warehouse = 8
    enumWarehouse = Warehouse
    WMS = Warehouse
    Financial = 9
    IcsFinancial = Financial
    FMS = Financial
    AccountingFMS = Financial
    Assets = 10
    Support = 11
    MobileInterface = 12
    Fatigue = 13
    ''' <summary>Electronic transmission: invoices sent by e-mail (clsSalesOrder.BulkInvoicingAndFreight asks for 14).</summary>
    ET = 14
    BulkEmailing = 15
    ThaiFinance = 16
    Records = 17
    ICS_SMS = 18
    SMS = ICS_SMS
    GlobalDirectory = 19
    enumICSThaiGST = 20
    BOOKKEEPER_AU = 21
    Sales = 22
    Thai_Tax = 23
    ThaiTax = Thai_Tax
    SelrerixThailand1_6_2_168 = 24
    CurrencyModule = 25
    Currency = CurrencyModule
    MULTICURRENCY = CurrencyModule
    mdlFinancials_Foreign_Currency = CurrencyModule
    Payroll = 26
    Logistics = 27
    modDivisions_Activated = 28
    Credit = 29
    Insurance_Repair = 30
    Accounting_Australia = 31
    THAILAND = 32
    intModule_Company_Link = 33
    Envoy = 34
    CONFIRM_PRINT_POST = 35
    WithholdingTax = 36
    FinancialSuite_WithholdingTax = WithholdingTax
    SA_CashRegister = 37
    AddressMng = 38
    Taxation = 39
End Enum

''' <summary>
''' The module names under the library's earlier name. clsModulesInstalled.IsModuleInst takes them
''' as enumICSModules, so a module named in both enums has the same value in each.
''' </summary>
Public Enum enumLANTAVIAModules
    MFG = enumICSModules.MFG
    WithholdingTax = enumICSModules.WithholdingTax
    mod_Fin_GL = 40
    MFGJOBBING = 41
End Enum
