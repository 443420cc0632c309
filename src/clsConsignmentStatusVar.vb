' Converts consignment operational statuses between their enum values and the database IDs in the
' parameters table, and caches both the parameter view and the IDs in shared state. Initialise
' loads the view through LoadData, then asks GetValue for the ID of each known status and stores
' the results in the public StatusID fields; a shared flag makes later calls return at once. The
' constructor only records the connection and calls Initialise, so creating any instance fills
' those fields. GetValue maps an enum to a column value, and GetEnumValue maps an ID back to the
' enum. Both work by setting a row filter on the one shared view, and each call sets its own
' filter before reading.
Option Strict Off
Option Explicit On

Imports DBConnector
Imports ManageParameters
Imports System.Linq
Imports Newtonsoft.Json
Imports ICS_Enums

''' ---------------------------------------------------------------
''' Class      : clsConsignmentStatusVar
''' 
''' Description: Determines the status of a consignment
''' 
''' ---------------------------------------------------------------
Public Class clsConsignmentStatusVar

    ''' <summary>
    ''' Kept so that the constructor's error handler has a connection to report through; no other
    ''' shown code reads it.
    ''' </summary>
    Private _typConnection As clsConnectionVars

    ''' <summary>
    ''' Shared by all instances and both lookup methods; its RowFilter is rewritten on every lookup.
    ''' </summary>
    Private Shared dtvDataview As DataView
    ''' <summary>
    ''' Language ID the cached view belongs to, compared on each LoadData call.
    ''' </summary>
    Private Shared lLastLanguageID As Long

    ''' <summary>
    ''' Once True, Initialise does no more work, even after a language change reloads the view.
    ''' </summary>
    Private Shared _bInitialised As Boolean = False

    ''' ---------------------------------------------------------------
    '''  Function Name : Initialise
    ''' ---------------------------------------------------------------
    '''   
    '''  Description   : Initialises this class object
    '''                                                          
    ''' ---------------------------------------------------------------
    Public Shared Sub Initialise(ByVal typConnection As clsConnectionVars)
        Try
            ' Returns at once after the first successful run, so the StatusID fields keep the
            ' values read at that time.
            If _bInitialised = True Then Return

            ' Loads the view up front so the flag below can tell whether it exists. Each
            ' assignment below reads the ID column as text and parses it with Val, which reads the
            ' leading number, so "17" becomes 17 and then Long 17. GetValue catches its own
            ' errors, so one failed lookup does not stop the rest.
            LoadData(typConnection)

            'cancelled 
            StatusID_Cancelled = CType(Val(GetValue(eConsignOperStatus.Cancelled, ReturnTypes.ID, typConnection)), Long)
            'Confirmed 
            StatusID_Confirmed = CType(Val(GetValue(eConsignOperStatus.Confirmed, ReturnTypes.ID, typConnection)), Long)
            'Delivered 
            StatusID_Delivered = CType(Val(GetValue(eConsignOperStatus.Delivered, ReturnTypes.ID, typConnection)), Long)
            'Entered 
            StatusID_Entered = CType(Val(GetValue(eConsignOperStatus.Entered, ReturnTypes.ID, typConnection)), Long)
            'Exception 
            StatusID_Exception = CType(Val(GetValue(eConsignOperStatus.Exception, ReturnTypes.ID, typConnection)), Long)
            'No Pod 
            StatusID_NoPOD = CType(Val(GetValue(eConsignOperStatus.NoPOD, ReturnTypes.ID, typConnection)), Long)
            'POD 
            StatusID_POD = CType(Val(GetValue(eConsignOperStatus.POD, ReturnTypes.ID, typConnection)), Long)
            'Run Sheet 
            StatusID_Runsheet = CType(Val(GetValue(eConsignOperStatus.Runsheet, ReturnTypes.ID, typConnection)), Long)
            'Scheduled 
            StatusID_Scheduled = CType(Val(GetValue(eConsignOperStatus.Scheduled, ReturnTypes.ID, typConnection)), Long)
            'Pending
            StatusID_Pending = CType(Val(GetValue(eConsignOperStatus.Pending, ReturnTypes.ID, typConnection)), Long)
            'Manifested
            StatusID_Manifested = CType(Val(GetValue(eConsignOperStatus.Manifested, ReturnTypes.ID, typConnection)), Long)
            'Arrived
            StatusID_Arrived = CType(Val(GetValue(eConsignOperStatus.Arrived, ReturnTypes.ID, typConnection)), Long)
            'Accounting Only
            StatusID_AccountingOnly = CType(Val(GetValue(eConsignOperStatus.AccountingOnly, ReturnTypes.ID, typConnection)), Long)
            'Web Draft
            StatusID_WebDraft = CType(Val(GetValue(eConsignOperStatus.WebDraft, ReturnTypes.ID, typConnection)), Long)
            'StuckUp
            StatusID_StuckUp = CType(Val(GetValue(eConsignOperStatus.StuckUp, ReturnTypes.ID, typConnection)), Long)
            'OnHold
            StatusID_OnHold = CType(Val(GetValue(eConsignOperStatus.OnHold, ReturnTypes.ID, typConnection)), Long)
            'Containers Required
            StatusID_ContainersRequired = CType(Val(GetValue(eConsignOperStatus.ContainersRequired, ReturnTypes.ID, typConnection)), Long)
            'Containers Supplied
            StatusID_ContainersSupplied = CType(Val(GetValue(eConsignOperStatus.ContainersSupplied, ReturnTypes.ID, typConnection)), Long)
            'Container Return Required
            StatusID_ContainerReturnRequired = CType(Val(GetValue(eConsignOperStatus.ContainerReturnRequired, ReturnTypes.ID, typConnection)), Long)

            ' Set only if no exception reaches this method and the view was loaded. A status that was not found still
            ' counts as done, with ID 0, and that zero is kept from then on.
            _bInitialised = (dtvDataview IsNot Nothing)
        Catch ex As Exception
            ' Reached only for errors raised here rather than inside LoadData or GetValue, which
            ' catch their own; the flag then stays False, so the next call tries again.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' ---------------------------------------------------------------
    '''  Function Name : New
    ''' ---------------------------------------------------------------
    '''   
    '''  Description   : Initialises this class object
    '''                                                          
    ''' ---------------------------------------------------------------
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
            ' The first instance, or an earlier direct call, does the loading; later instances
            ' only store their connection.
            Initialise(_typConnection)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try

            ' Same cache rule as the financial status class, but on this class's own shared
            ' fields, so the two caches reload independently.
            If dtvDataview Is Nothing Or lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
                dtvDataview = typConnection.prmParameters.GetParamDataView("CONSIGN_OPER_STATUS", True, False)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' ---------------------------------------------------------------
    '''  Function Name : GetValue
    ''' ---------------------------------------------------------------
    '''   
    '''  Description   : Returns the status value.
    '''                                                          
    ''' ---------------------------------------------------------------
    Public Shared Function GetValue(ByVal eStatus As eConsignOperStatus,
                                    ByVal eReturnField As ReturnTypes,
                                    ByVal typConnection As clsConnectionVars) As String
        Dim sTemp As String = ""

        Try

            ' Called on every lookup so that a language switch reloads the view before filtering;
            ' this does not refresh the StatusID fields.
            LoadData(typConnection)

            With dtvDataview
                ' Val gives the enum's number, so a status of 5 filters on [Numfield1] = 5.
                .RowFilter = " [Numfield1] = " & Val(eStatus)

                ' Only a single match counts; no match or duplicates return the empty string.
                If .Count = 1 Then
                    'Parameter was found

                    Select Case eReturnField
                        Case ReturnTypes.Description
                            sTemp = .Item(0).Item("Description").ToString()
                        Case ReturnTypes.ID
                            sTemp = .Item(0).Item("ID").ToString()
                        Case ReturnTypes.Numfield1
                            sTemp = .Item(0).Item("NumField1").ToString()
                        Case ReturnTypes.Numfield2
                            sTemp = .Item(0).Item("NumField2").ToString()
                        Case ReturnTypes.Numfield3
                            sTemp = .Item(0).Item("NumField3").ToString()
                        Case ReturnTypes.Numfield4
                            sTemp = .Item(0).Item("NumField4").ToString()
                        Case ReturnTypes.Numfield5
                            sTemp = .Item(0).Item("NumField5").ToString()
                        Case ReturnTypes.Flagfield1
                            sTemp = .Item(0).Item("FlagField1").ToString()
                        Case ReturnTypes.Flagfield2
                            sTemp = .Item(0).Item("FlagField2").ToString()
                        Case ReturnTypes.Flagfield3
                            sTemp = .Item(0).Item("FlagField3").ToString()
                        Case ReturnTypes.Flagfield4
                            sTemp = .Item(0).Item("FlagField4").ToString()
                        Case ReturnTypes.Flagfield5
                            sTemp = .Item(0).Item("FlagField5").ToString()
                        Case ReturnTypes.Textfield1
                            sTemp = .Item(0).Item("TextField1").ToString()
                        Case ReturnTypes.Textfield2
                            sTemp = .Item(0).Item("TextField2").ToString()
                        Case ReturnTypes.Textfield3
                            sTemp = .Item(0).Item("TextField3").ToString()
                        Case ReturnTypes.Textfield4
                            sTemp = .Item(0).Item("TextField4").ToString()
                        Case ReturnTypes.Textfield5
                            sTemp = .Item(0).Item("TextField5").ToString()
                        Case Else
                    End Select
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Empty if the status was not found, the field was not listed, or an error was handled;
        ' Initialise turns that empty string into ID 0 through Val.
        Return sTemp

    End Function

    ''' ---------------------------------------------------------------
    '''  Function Name : GetEnumValue
    ''' ---------------------------------------------------------------
    '''   
    '''  Description   : Returns the status enumerator value from the 
    '''                  database ID. 
    '''                                                          
    ''' ---------------------------------------------------------------
    Public Shared Function GetEnumValue(ByVal lStatusID As Long,
                                        ByVal typConnection As clsConnectionVars) As eConsignOperStatus

        Dim eStatus As eConsignOperStatus

        Try

            ' Unlike GetValue, this loads only when no view is held, so a language change is not
            ' noticed here.
            If dtvDataview Is Nothing Then LoadData(typConnection)
            ' If loading failed, the result is the enum's default, value 0.
            If dtvDataview Is Nothing Then Exit Try

            ' Replaces whatever filter GetValue left; a status ID of 12 gives the filter ID = 12.
            dtvDataview.RowFilter = "ID = " & lStatusID

            ' Takes the first match even when several rows share the ID; a null NumField1 makes
            ' CInt throw, and the handled error leaves the default.
            If dtvDataview.Count > 0 Then eStatus = CInt(dtvDataview.Item(0).Item("NumField1"))


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Returns 0 cast to the enum for an unknown ID, a missing view or any handled error.
        Return eStatus

    End Function


    ''' <summary>
    ''' Filled by Initialise with the parameter-row ID for each status. All stay 0 until Initialise
    ''' completes. They are public so callers can compare a status ID against them without a lookup.
    ''' </summary>
    Public Shared StatusID_Cancelled As Long
    Public Shared StatusID_Confirmed As Long
    Public Shared StatusID_Delivered As Long
    Public Shared StatusID_Entered As Long
    Public Shared StatusID_Exception As Long
    Public Shared StatusID_NoPOD As Long
    Public Shared StatusID_Pending As Long
    Public Shared StatusID_POD As Long
    Public Shared StatusID_Runsheet As Long
    Public Shared StatusID_Scheduled As Long
    Public Shared StatusID_Manifested As Long
    Public Shared StatusID_Arrived As Long
    Public Shared StatusID_AccountingOnly As Long
    Public Shared StatusID_WebDraft As Long
    Public Shared StatusID_StuckUp As Long
    Public Shared StatusID_OnHold As Long
    Public Shared StatusID_ContainersRequired As Long
    Public Shared StatusID_ContainersSupplied As Long
    Public Shared StatusID_ContainerReturnRequired As Long

End Class
