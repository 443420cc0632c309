' Shared helpers used across the program: a radio-button setter that works across nested
' containers, a marker attribute with its reader, allocation of a logged common number, the
' connection bundle passed to nearly every method, a cached reader of client preferences for one
' group, and a process-wide cache of installed modules. Most methods take a clsConnectionVars and
' send any exception to its chlHandler.Err_Handler with vbCritical instead of rethrowing, so
' callers get a default value rather than an exception. The database, parameter and preference
' calls all go through that connection bundle.
Imports DBConnector
Imports ICS_Security
Imports CentralHandlerLibrary
Imports Multilingual
Imports ICS_Enums
Imports PrintPreview
Imports DevExpress.XtraEditors
Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraPrinting
Imports System.Drawing.Printing
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports ManageParameters
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.Utils
Imports DBStructure.clsCommonFunctions
Imports DevExpress.DataAccess.Wizard.Model

Partial Public Class clsCommonFunctions

    ''' <summary>
    ''' Checks or clears one radio button the way a WinForms group would, even when its siblings
    ''' have AutoCheck off. Every sibling in the same parent is first forced to AutoCheck True so
    ''' that checking this button clears the others. Each sibling's own AutoCheck setting is then
    ''' restored afterwards.
    ''' </summary>
    Public Shared Sub SetRadioButtonValue(ByVal rdoRadioButton As RadioButton, ByVal bValue As Boolean, ByVal typConnection As clsConnectionVars)
        Try

            ' EXTENSION USED TO SET THE INDIVIDUAL RADIO BUTTON (IF YOU SET THE BVALUE TO TRUE).
            ' NEEDS THIS TO WORK WHEN THE RADIOBUTTONS ARE CONNTAINED IN VARIOUS PANELS ETC.
            
            Dim dctAutoCheckKeep As New Dictionary(Of Control, Boolean)
            ' First pass. It records each sibling's AutoCheck, keyed by the control, before
            ' forcing it True. The target button is itself one of the parent's controls, so its
            ' original setting is recorded here too and restored later. A button with no parent
            ' raises here, and the handler reports it.
            For Each aChildControl As Control In rdoRadioButton.Parent.Controls
                If TypeOf aChildControl Is System.Windows.Forms.RadioButton Then
                    dctAutoCheckKeep.Add(CType(aChildControl, RadioButton), CType(aChildControl, RadioButton).AutoCheck)
                    CType(aChildControl, System.Windows.Forms.RadioButton).AutoCheck = True
                End If
            Next

            rdoRadioButton.AutoCheck = True
            ' With AutoCheck on, setting True clears every other radio button in the same parent.
            ' Setting False clears only this one.
            rdoRadioButton.Checked = bValue

            ' Second pass. It restores each sibling from the dictionary, looked up by the same
            ' control keys. The parent's controls must not change between the two passes, or the
            ' lookup throws KeyNotFoundException and the handler reports it.
            For Each aChildControl As Control In rdoRadioButton.Parent.Controls
                If TypeOf aChildControl Is System.Windows.Forms.RadioButton Then
                    CType(aChildControl, System.Windows.Forms.RadioButton).AutoCheck = dctAutoCheckKeep(aChildControl)
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    ''' <summary>
    ''' Marked as flags, so the values combine bitwise. IPv4 Or IPv6 gives 3, and SysPrefDefault (0)
    ''' is the empty combination.
    ''' </summary>
    <Flags()> _
    Public Enum enumIPAddressType
        SysPrefDefault = 0
        IPv4 = 1
        IPv6 = 2
    End Enum

End Class

''' <summary>
''' A marker attribute for classes, fields and properties. The constructor leaves Ignore False, so a
''' member counts as ignored only when Ignore is set to True explicitly. IsIgnore below reads it.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Field Or AttributeTargets.Property)> _
Public Class CompareAttribute
    Inherits Attribute

    Private _Ignore As Boolean

    Public Property Ignore() As Boolean
        Get
            Return _Ignore
        End Get
        Set(ByVal value As Boolean)
            _Ignore = value
        End Set
    End Property

    Public Sub New()
        Ignore = False
    End Sub

End Class

Public Class clsAttributeResults

    ''' <summary>
    ''' obj is typed as Object, so GetCustomAttributes(True) is bound at run time. Any member object
    ''' that has that method works, for example a Type, FieldInfo or PropertyInfo. Passing True
    ''' includes inherited attributes. The function returns True at the first CompareAttribute whose
    ''' Ignore is True. It returns False when there is none, or on any error.
    ''' </summary>
    Public Shared Function IsIgnore(ByVal obj As Object, ByVal typConnection As clsConnectionVars) As Boolean

        Dim retVal As Boolean

        Try
            For Each oAttribute As Object In obj.GetCustomAttributes(True)
                ' Matches by the simple type name rather than by type identity. Any attribute
                ' class named CompareAttribute passes this test before the cast.
                If oAttribute.GetType().Name = "CompareAttribute" Then
                    If CType(oAttribute, CompareAttribute).Ignore = True Then
                        Return True
                    End If
                End If
            Next
            retVal = False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            retVal = False
        End Try
        Return retVal
    End Function

End Class

Public Class clsCommonNumber
    ''' <summary>
    ''' Builds SQL text from GenerateNumber for the COMMON_NUMBER key and has the database evaluate
    ''' it in a one-column SELECT. It then takes AutoNum from the first row and records that number
    ''' in CommonNumber. The result is "" when the query errors, returns no rows, or throws.
    ''' </summary>
    Public Shared Function GenerateCommonNumber(ByVal typConnection As clsConnectionVars) As String
        Dim sGeneratedNumber As String = ""

        Try
            Dim strSQL As String = ""
            Dim dstGeneratedNumber As DataSet

            Dim SQLReturn As TrueFalseErrorType

            ' GenerateNumber's result is concatenated into the SELECT list, so it must return an
            ' SQL expression rather than a finished number.
            strSQL = "SELECT (" & GenerateNumber(typConnection, "COMMON_NUMBER", "", "", True, "", 0, False) & ") AS AutoNum "
            dstGeneratedNumber = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty answers in three states. False means rows came back and is the only
            ' branch that reads a number. Error is reported through the handler. True leaves the
            ' result empty.
            SQLReturn = typConnection.dbcConnector.DatasetIsEmpty(dstGeneratedNumber)
            Select Case SQLReturn
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.False
                    sGeneratedNumber = dstGeneratedNumber.Tables(0).Rows(0).Item("AutoNum").ToString
                    ' The number is passed through Str2SQL as a literal and logged with the
                    ' database server's current time from GetDate().
                    strSQL = "INSERT INTO CommonNumber(DocNumber, WhenGenerated) VALUES(" & typConnection.dbcConnector.Str2SQL(sGeneratedNumber) & ", GetDate())"
                    typConnection.dbcConnector.ExecTransaction(strSQL)
                Case TrueFalseErrorType.True
                    'nothing to do here
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sGeneratedNumber

    End Function
End Class

''' <summary>
''' The bundle handed to nearly every method: database connector, error handler, multilingual
''' processor and parameters. Disposing closes the database only when the object was built with True
''' and the connector reports Connected. In every other case the connection stays open for other
''' holders.
''' </summary>
<Serializable()> _
Public Class clsConnectionVars
    Implements IDisposable

    Public dbcConnector As iDatabaseInterface
    Public chlHandler As Handler
    Public mlpProcessor As Processor
    Public prmParameters As clsManageParameters

    ''' <summary>
    ''' Set only by the Boolean constructor. The parameterless constructor leaves it False, so
    ''' disposal never closes the database in that case.
    ''' </summary>
    Private _bCloseConnectonOnDispose As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal bCloseConnectionOnDispose As Boolean)
        _bCloseConnectonOnDispose = bCloseConnectionOnDispose
    End Sub

    ''' <summary>
    ''' Makes a second Dispose call do nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                If _bCloseConnectonOnDispose = True Then
                    ' When the close flag is set, dbcConnector must already be assigned before
                    ' Dispose runs, because its status is read here.
                    If dbcConnector.ConnectionStatus = ConnectStatusType.Connected Then
                        dbcConnector.CloseDatabase()
                    End If
                End If

                ' All four references are cleared whatever the flag, so the object cannot be used
                ' after disposal.
                dbcConnector = Nothing
                chlHandler = Nothing
                mlpProcessor = Nothing
                prmParameters = Nothing

            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Gives access to the client preferences of one group, identified by its group code. The
''' constructor resolves the code to a Param ID and loads a DataView. Each getter calls LoadData
''' again, which does nothing once the view exists. It then filters the view by FieldName and reads
''' the single matching row. If no row matches, or several do, the getter returns its default.
''' </summary>
Public Class clsDefaultValueVar

    ''' <summary>
    ''' Every getter overwrites RowFilter, so the view stays filtered to whichever code was
    ''' requested last.
    ''' </summary>
    Private _dtvDataview As DataView = Nothing
    Private _typConnection As clsConnectionVars
    Private _sGroupName As String

    Public Sub New(ByVal typConnection As clsConnectionVars, ByVal sClientPreferencesGroupNameCode As String)
        Try
            _typConnection = typConnection
            _sGroupName = sClientPreferencesGroupNameCode
            LoadData(sClientPreferencesGroupNameCode)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    Private Sub LoadData(ByVal sGroupNameCode As String)
        Try

            ' Once the view and its table exist, the method returns early. If a first load failed,
            ' the view stays Nothing and the next getter retries the load.
            If Not _dtvDataview Is Nothing AndAlso Not _dtvDataview.Table Is Nothing Then
                'nothing if already loaded
                Exit Sub
            End If

            ' The group row is found by its code in the CLIENT_PREFERENCES_GROUPNAME parameter
            ' list. Its ID then selects the preferences. Any exception here leaves the view
            ' unloaded.
            Dim parGroupName As ManageParameters.cls_Param = clsParamVar.GetClass(_typConnection, "CLIENT_PREFERENCES_GROUPNAME", ManageParameters.ReturnTypes.Code, sGroupNameCode)
            Dim iGroupNameID As Long = parGroupName.ID

            _dtvDataview = clsClientPreferences.GetClientPreferencesDataview(_typConnection, iGroupNameID)


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub


    ''' <summary>
    ''' Chooses which column GetValue returns. The values are used only in GetValue's Select Case,
    ''' so the gap after 3 has no effect.
    ''' </summary>
    Public Enum EnumReturnValue
        DefaultValue = 1
        Hide = 2
        Mandatory = 3
        Description = 10
        GroupNameCode = 11
        GroupNameDesc = 12
        Notes = 13
    End Enum

    ''' <summary>
    ''' Preference field names (FieldName) that callers pass to GetValue.
    ''' </summary>
    Public Class DefaultVar
        Public Const DO_NOT_COUNT_WIP As String = "DO_NOT_COUNT_WIP"
        Public Const RELEASE_ON_UPDATE As String = "RELEASE_ON_UPDATE"
        Public Const SORT_STOCKTAKE_BY_AISLE_BAY_HEIGHT As String = "SORT_STOCKTAKE_BY_AISLE_BAY_HEIGHT"
    End Class

    Public Function GetValue(ByVal sCode As String, ByVal eReturnField As EnumReturnValue) As String
        Dim sReturnValue As String = ""
        Try

            LoadData(_sGroupName)

            With _dtvDataview

                ' Apostrophes are doubled so the code remains a valid filter literal. For example,
                ' O'Brien becomes 'O''Brien'.
                .RowFilter = " [FieldName] = '" & Replace(sCode, "'", "''") & "'"
                ' Exactly one matching row is required. A missing FieldName, or a duplicated one,
                ' returns "".
                If .Count = 1 Then
                    Select Case eReturnField
                        Case EnumReturnValue.DefaultValue
                            sReturnValue = .Item(0)("DefaultID").ToString
                        Case EnumReturnValue.Hide
                            sReturnValue = .Item(0)("Hide").ToString
                        Case EnumReturnValue.Mandatory
                            sReturnValue = .Item(0)("Mandatory").ToString
                        Case EnumReturnValue.Description
                            sReturnValue = .Item(0)("Description").ToString
                        Case EnumReturnValue.GroupNameCode
                            sReturnValue = .Item(0)("GroupNameCode").ToString
                        Case EnumReturnValue.GroupNameDesc
                            sReturnValue = .Item(0)("GroupNameDesc").ToString
                        Case EnumReturnValue.Notes
                            sReturnValue = .Item(0)("Notes").ToString
                    End Select

                End If

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sReturnValue
    End Function

    ''' <summary>
    ''' Returns DefaultID as a number. Val reads the leading numeric part, so "42" gives 42, while
    ''' blank or non-numeric text gives 0. No single match also gives 0.
    ''' </summary>
    Public Function GetValue_DefaultValue(ByVal sClientPreferencesName As String) As Long
        Dim lReturnValue As Long = 0
        Try

            LoadData(_sGroupName)

            With _dtvDataview

                .RowFilter = " [FieldName] = '" & Replace(sClientPreferencesName, "'", "''") & "'"
                If .Count = 1 Then
                    lReturnValue = Val(.Item(0)("DefaultID").ToString)
                End If

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lReturnValue
    End Function

    Public Function GetValue_HideValue(ByVal sClientPreferencesName As String) As Boolean
        Dim bReturnValue As Boolean = False
        Try

            LoadData(_sGroupName)

            With _dtvDataview

                .RowFilter = " [FieldName] = '" & Replace(sClientPreferencesName, "'", "''") & "'"
                If .Count = 1 Then
                    ' Val yields 0 for "0", for blank and for non-numeric text such as "True", and
                    ' any of these gives False. Any other number, such as "1" or "-1", gives True.
                    bReturnValue = IIf(Val(.Item(0)("Hide").ToString) = 0, False, True)
                End If

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bReturnValue
    End Function

    Public Function GetValue_MandatoryValue(ByVal sClientPreferencesName As String) As Boolean
        Dim bReturnValue As Boolean = False
        Try

            LoadData(_sGroupName)

            With _dtvDataview

                .RowFilter = " [FieldName] = '" & Replace(sClientPreferencesName, "'", "''") & "'"
                If .Count = 1 Then
                    ' Read the same way as Hide. A zero, blank or non-numeric Mandatory value
                    ' means not mandatory.
                    bReturnValue = IIf(Val(.Item(0)("Mandatory").ToString) = 0, False, True)
                End If

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bReturnValue
    End Function

End Class

''' <summary>
''' Answers whether a module is installed. A process-wide table maps enumICSModules values to
''' Boolean. IsModuleInst fills the table on first use, or on a forced refresh, from the
''' ICS_SYSTEM_MODULE parameters. GetModuleNamesActive queries the database on every call and keys
''' its result by preference field name.
''' </summary>
Public Class clsModulesInstalled

    ''' <summary>
    ''' Shared by every caller and connection. The connection that first triggers a load decides
    ''' what is cached until a forced refresh.
    ''' </summary>
    Private Shared _hstModulesInstalled As Hashtable

    ''' <summary>
    ''' load and process module access
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function IsModuleInst(ByVal eModule As enumICSModules, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional bForceRefresh As Boolean = False) As Boolean
        Dim rtnValue As Boolean

        Try
            ' A forced refresh overwrites the entries present in the parameter rows but removes
            ' nothing. A module that has disappeared from the parameters keeps its old value.
            If _hstModulesInstalled Is Nothing Or bForceRefresh = True Then
                LoadDataFromParam(typConnection)
                If _hstModulesInstalled Is Nothing Then
                    'nothing, modules not loaded
                    Return False
                End If
            End If

            ' A module with no entry counts as not installed, because the Hashtable indexer
            ' returns Nothing for a missing key.
            If _hstModulesInstalled(eModule) Is Nothing Then
                rtnValue = False
            Else
                rtnValue = CType(_hstModulesInstalled(eModule), Boolean)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' If an exception occurs, rtnValue is still its default, False.
        Return rtnValue

    End Function

    Private Shared Sub LoadDataFromParam(ByVal typConnection As clsConnectionVars)
        Try

            If _hstModulesInstalled Is Nothing Then
                _hstModulesInstalled = New Hashtable
            End If

            Dim dstParam As DataSet
            ' Each parameter row describes one module. Numfield1 is converted to the enum key, and
            ' Flagfield1 equal to 1 marks the module installed. Any other flag value stores False.
            dstParam = typConnection.prmParameters.GetParamDataset("ICS_SYSTEM_MODULE", True, True)

            For Each drwModule As DataRow In dstParam.Tables(0).Rows
                Dim eModuleType As enumICSModules = drwModule("Numfield1")
                Dim bIsInstalled As Boolean = (drwModule("Flagfield1") = 1)

                _hstModulesInstalled(eModuleType) = bIsInstalled
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    Private Shared Sub LoadDataFromClientPref(ByVal typConnection As clsConnectionVars)
        Try

            Dim lGroupNameID As Long
            ' Resolves the MODULES_INSTALLED group to its Param ID, then loads that group's
            ' preferences.
            lGroupNameID = typConnection.prmParameters.GetParamID("CLIENT_PREFERENCES_GROUPNAME", SearchParam_Types.Code, "MODULES_INSTALLED", SearchParam_SortByTypes.Code)
            Dim dtvClientPreferences As DataView
            dtvClientPreferences = clsClientPreferences.GetClientPreferencesDataview(typConnection, lGroupNameID)

            With dtvClientPreferences
                For i As Integer = 0 To .Count - 1
                    If _hstModulesInstalled Is Nothing Then
                        _hstModulesInstalled = New Hashtable
                    End If

                    ' A module counts as installed when its preference's DefaultID equals the ID
                    ' of the Yes entry returned by clsYesNoVar.
                    Dim bIsInstalled As Boolean = (.Item(i)("DefaultID") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes))

                    ' Maps known preference field names to modules. Any name not listed here is
                    ' ignored.
                    Select Case .Item(i)("FieldName").ToString
                        Case "icsTransport"
                            _hstModulesInstalled(enumICSModules.Transport) = bIsInstalled
                        Case "icsRepairsMaint"
                            _hstModulesInstalled(enumICSModules.RepairsAndMaintenance) = bIsInstalled
                        Case "icsCRM"
                            _hstModulesInstalled(enumICSModules.CRM) = bIsInstalled
                        Case "icsPurchasing"
                            _hstModulesInstalled(enumICSModules.Purchasing) = bIsInstalled
                        Case "icsManufacturing"
                            _hstModulesInstalled(enumICSModules.Manufacturing) = bIsInstalled
                        Case "icsFormulations"
                            _hstModulesInstalled(enumICSModules.Formulation) = bIsInstalled
                        Case "icsInventory"
                            _hstModulesInstalled(enumICSModules.Inventory) = bIsInstalled
                        Case "icsWarehouse"
                            _hstModulesInstalled(enumICSModules.Warehouse) = bIsInstalled
                        Case "icsFinancial"
                            _hstModulesInstalled(enumICSModules.Financial) = bIsInstalled
                        Case "icsAssets"
                            _hstModulesInstalled(enumICSModules.Assets) = bIsInstalled
                        Case "icsSupport"
                            _hstModulesInstalled(enumICSModules.Support) = bIsInstalled
                        Case "icsMobile"
                            _hstModulesInstalled(enumICSModules.MobileInterface) = bIsInstalled
                        Case "icsFatigue"
                            _hstModulesInstalled(enumICSModules.Fatigue) = bIsInstalled
                        Case "icsBulkEmailing"
                            _hstModulesInstalled(enumICSModules.BulkEmailing) = bIsInstalled
                        Case "icsThaiFinance"
                            _hstModulesInstalled(enumICSModules.ThaiFinance) = bIsInstalled
                        Case "icsRecords"
                            _hstModulesInstalled(enumICSModules.Records) = bIsInstalled
                        Case "icsSMS"
                            _hstModulesInstalled(enumICSModules.ICS_SMS) = bIsInstalled
                    End Select
                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Sub

    Public Shared Function GetModuleNamesActive(ByVal typConnection As clsConnectionVars) As Hashtable
        Dim hshModules As New Hashtable
        Try
            Dim strSql = ""

            strSql = " SELECT  " & vbCrLf
            strSql &= " CP.FieldName AS ModuleName "
            strSql &= " ,Param_1.NumField1 AS ModuleActive "
            strSql &= " FROM ClientPreferences CP " & vbCrLf
            ' Param picks the group row by code MODULES_INSTALLED. Param_1 resolves each
            ' preference's DefaultID, a YESNO row whose NumField1 = 1 (Yes) marks the module active.
            strSql &= " INNER JOIN Param ON CP.GroupNameID = Param.ID " & vbCrLf
            ' Each preference row is joined twice to Param: once for its group and once for the
            ' row its DefaultID points to. A preference whose DefaultID has no Param row is
            ' dropped by the inner join.
            strSql &= " INNER JOIN Param AS Param_1 ON CP.DefaultID = Param_1.ID " & vbCrLf
            strSql &= "    WHERE Param.Code = 'MODULES_INSTALLED' "
            strSql &= "    ORDER BY CP.FieldName " & vbCrLf
            Dim dstModules As DataSet = typConnection.dbcConnector.GetDataSet(strSql)
            Dim SQLReturn As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstModules)

            Select Case SQLReturn
                ' The result is compared with numeric literals rather than named members. Only the
                ' branch whose literal equals TrueFalseErrorType.False's value reads rows, so the
                ' literals must match the enum's underlying values.
                Case -1
                    'error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case 0
                    For Each drwModule As DataRow In dstModules.Tables(0).Rows
                        ' For example, a row with ModuleName icsCRM and ModuleActive 1 sets
                        ' hshModules("icsCRM") to True. Duplicate names keep the value of the last
                        ' row.
                        hshModules(drwModule("ModuleName")) = (drwModule("ModuleActive") = 1)
                    Next
                Case 1
                    'nothing
            End Select

        Catch ex As Exception
            ' Errors here are shown to the user in a message box rather than sent to the
            ' connection's handler. Whatever was filled before the error is still returned.
            MessageBox.Show("Error has occurred, error was: " & vbCrLf & ex.ToString())
        End Try
        Return hshModules
    End Function

End Class
