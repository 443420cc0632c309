' Caches the TYREREPAIR_STATUS parameter rows in a shared DataView and translates between
' eTyreRepairStatus values and those rows by matching the row's Numfield1. GetValue returns one
' chosen field of a row as a string, and GetEnumValue maps a row ID back to the enum. Initialise,
' called directly or through the constructor, fills the four shared StatusID fields once per
' process. The view is reloaded whenever the handler's current language ID differs from the one it
' was loaded under.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

Public Class clsTyreRepairStatusVar

    ''' <summary>
    ''' Parameter row IDs for each status, filled by Initialise through GetValue; they stay 0 until
    ''' Initialise has run.
    ''' </summary>
    Public Shared StatusID_Entered As Long
    Public Shared StatusID_Repaired As Long
    Public Shared StatusID_Completed As Long
    Public Shared StatusID_Cancelled As Long

    ''' <summary>
    ''' After the first successful run, _bInitialised makes later calls return at once. The StatusID
    ''' fields are therefore not refreshed after a language change, even though LoadData would
    ''' reload the view.
    ''' </summary>
    Public Shared Sub Initialise(ByVal typConnection As clsConnectionVars)

        Try
            ' Have variables been initialised this session ?
            If _bInitialised Then Exit Sub

            ' Have variables been initialised prior ?
            LoadData(typConnection)

            ' Set status ids
            StatusID_Entered = Val(GetValue(eTyreRepairStatus.Entered, ReturnTypes.ID, typConnection))
            StatusID_Repaired = Val(GetValue(eTyreRepairStatus.Repaired, ReturnTypes.ID, typConnection))
            StatusID_Completed = Val(GetValue(eTyreRepairStatus.Completed, ReturnTypes.ID, typConnection))
            StatusID_Cancelled = Val(GetValue(eTyreRepairStatus.Cancelled, ReturnTypes.ID, typConnection))

            ' Set Initalised Flag so not to perform Startup again for this run of the Funcs DLL
            _bInitialised = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ' CONSTRUCTOR
    Public Sub New(ByVal typConnection As clsConnectionVars)

        Try
            ' Initial Class
            Initialise(typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads only when no view exists yet or the current language ID differs from
    ''' lLastLanguageID. The language ID is recorded before the fetch.
    ''' </summary>
    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)

        Try
            If dtvDataview Is Nothing _
            Or lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                dtvDataview = typConnection.prmParameters.GetParamDataView("TYREREPAIR_STATUS", True, False)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Sets RowFilter on the shared view, and the filter stays in place after the call. A field is
    ''' returned only when exactly one row matches the enum value; otherwise the result stays empty.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As eTyreRepairStatus, ByVal eReturnField As ReturnTypes, ByVal typConnection As clsConnectionVars) As String

        GetValue = ""

        Try
            LoadData(typConnection)

            With dtvDataview
                ' Val of the enum gives its underlying number, so a member with value 2 filters "
                ' [Numfield1] = 2".
                .RowFilter = " [Numfield1] = " & Val(eStatus)
                If .Count = 1 Then
                    Select Case eReturnField
                        Case ReturnTypes.Code : GetValue = .Item(0)("Code").ToString
                        Case ReturnTypes.Description : GetValue = .Item(0)("Description").ToString
                        Case ReturnTypes.ID : GetValue = .Item(0)("ID").ToString
                        Case ReturnTypes.NumField1 : GetValue = .Item(0)("NumField1").ToString
                        Case ReturnTypes.NumField2 : GetValue = .Item(0)("NumField2").ToString
                        Case ReturnTypes.NumField3 : GetValue = .Item(0)("NumField3").ToString
                        Case ReturnTypes.NumField4 : GetValue = .Item(0)("NumField4").ToString
                        Case ReturnTypes.NumField5 : GetValue = .Item(0)("NumField5").ToString
                        Case ReturnTypes.FlagField1 : GetValue = .Item(0)("FlagField1").ToString
                        Case ReturnTypes.FlagField2 : GetValue = .Item(0)("FlagField2").ToString
                        Case ReturnTypes.FlagField3 : GetValue = .Item(0)("FlagField3").ToString
                        Case ReturnTypes.FlagField4 : GetValue = .Item(0)("FlagField4").ToString
                        Case ReturnTypes.FlagField5 : GetValue = .Item(0)("FlagField5").ToString
                        Case ReturnTypes.TextField1 : GetValue = .Item(0)("TextField1").ToString
                        Case ReturnTypes.TextField2 : GetValue = .Item(0)("TextField2").ToString
                        Case ReturnTypes.TextField3 : GetValue = .Item(0)("TextField3").ToString
                        Case ReturnTypes.TextField4 : GetValue = .Item(0)("TextField4").ToString
                        Case ReturnTypes.TextField5 : GetValue = .Item(0)("TextField5").ToString
                    End Select
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Reverse lookup from a parameter row ID to the enum through that row's NumField1. An unknown
    ''' ID, or a view that could not be loaded, returns 0. Unlike GetValue, it loads data only when
    ''' no view exists, so a language change does not trigger a reload here. It replaces any filter
    ''' GetValue left behind.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As eTyreRepairStatus

        GetEnumValue = 0

        Try
            If dtvDataview Is Nothing Then LoadData(typConnection)
            If dtvDataview Is Nothing Then Exit Function

            dtvDataview.RowFilter = "ID = " & lStatusID
            If dtvDataview.Count > 0 Then GetEnumValue = CInt(dtvDataview(0).Item("NumField1"))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Cached status rows, together with the language ID they were loaded under; every lookup
    ''' overwrites the view's RowFilter.
    ''' </summary>
    Private Shared dtvDataview As DataView
    Private Shared lLastLanguageID As Long

    Private Shared _bInitialised As Boolean = False  ' Class Is Initialised ?

End Class
