' Maps a cheque, found by its number and bank account, to one of four status records whose ID and
' description come from the CHEQUE_STATUS parameter list. The four shared fields act as a cache
' that Initialise fills on first use. GetChequeStatus then compares the cheque's StatusID against
' the cached IDs. Each status is chosen by its NumField1 value, from 1 to 4.
Imports CentralHandlerLibrary
Imports ICS_Enums

Public Class clsChequeStatus

    ''' <summary>
    ''' These fields are shared by all callers and are filled from whichever connection first
    ''' reaches Initialise; they are kept after that.
    ''' </summary>
    Public Shared Available As cls_ChequeStatusInfo
    Public Shared Reserved As cls_ChequeStatusInfo
    Public Shared Void As cls_ChequeStatusInfo
    Public Shared Used As cls_ChequeStatusInfo

    ''' <summary>
    ''' Holds one status's parameter ID and description; the constructor makes two parameter lookups
    ''' with the same NumField1 value, one returning the ID and one the description.
    ''' </summary>
    Public Class cls_ChequeStatusInfo
        Public ID As Long = 0
        Public Description As String = ""
        Sub New(ByVal eStatus As eChequeStatus, ByVal typConnection As clsConnectionVars)
            Select Case eStatus
                Case eChequeStatus.Reserved
                    ID = CLng(typConnection.prmParameters.GetParamID("CHEQUE_STATUS", ManageParameters.SearchParam_Types.NumField1,
                     "2", ManageParameters.SearchParam_SortByTypes.ID))
                    Description = typConnection.prmParameters.GetParamID("CHEQUE_STATUS", ManageParameters.SearchParam_Types.NumField1,
                     "2", ManageParameters.SearchParam_SortByTypes.Description)
                Case eChequeStatus.Used
                    ID = CLng(typConnection.prmParameters.GetParamID("CHEQUE_STATUS", ManageParameters.SearchParam_Types.NumField1,
                     "3", ManageParameters.SearchParam_SortByTypes.ID))
                    Description = typConnection.prmParameters.GetParamID("CHEQUE_STATUS", ManageParameters.SearchParam_Types.NumField1,
                     "3", ManageParameters.SearchParam_SortByTypes.Description)
                Case eChequeStatus.Void
                    ID = CLng(typConnection.prmParameters.GetParamID("CHEQUE_STATUS", ManageParameters.SearchParam_Types.NumField1,
                     "4", ManageParameters.SearchParam_SortByTypes.ID))
                    Description = typConnection.prmParameters.GetParamID("CHEQUE_STATUS", ManageParameters.SearchParam_Types.NumField1,
                     "4", ManageParameters.SearchParam_SortByTypes.Description)
                ' Available and any other enum value end up here, so NumField1 "1" is the fallback
                ' status.
                Case Else
                    ID = CLng(typConnection.prmParameters.GetParamID("CHEQUE_STATUS", ManageParameters.SearchParam_Types.NumField1,
                     "1", ManageParameters.SearchParam_SortByTypes.ID))
                    Description = typConnection.prmParameters.GetParamID("CHEQUE_STATUS", ManageParameters.SearchParam_Types.NumField1,
                     "1", ManageParameters.SearchParam_SortByTypes.Description)
            End Select
        End Sub
    End Class

    Public Shared Function GetChequeStatus(ByVal sChequeNo As String, ByVal lBankAccountID As Long, ByVal typConnection As clsConnectionVars) As cls_ChequeStatusInfo
        Dim lChequeStatusID As Long
        ' The default is a new Available record rather than the shared one. It is returned when
        ' the StatusID matches no cached ID or when anything below throws.
        GetChequeStatus = New cls_ChequeStatusInfo(eChequeStatus.Available, typConnection)
        Try
            ' The cache is loaded while any of the four statuses is missing, using the connection
            ' of the current caller.
            If Available Is Nothing OrElse Reserved Is Nothing OrElse Void Is Nothing OrElse Used Is Nothing Then
                Initialise(typConnection)
            End If
            ' The filter uses both cheque number and bank account, so the same number under
            ' another account does not match.
            lChequeStatusID = clsCheque.GetCheque(" WHERE " & vbCrLf &
                                                   " ChequeNo = " & typConnection.dbcConnector.Str2SQL(sChequeNo) & " AND " & vbCrLf &
                                                   " BankAccountID = " & lBankAccountID, typConnection).StatusID
            ' IDs are checked in the order Reserved, Void, Used. For example, a StatusID equal to
            ' Void.ID returns the shared Void object, while Available's ID falls through to the
            ' default.
            If lChequeStatusID = Reserved.ID Then
                GetChequeStatus = Reserved
            ElseIf lChequeStatusID = Void.ID Then
                GetChequeStatus = Void
            ElseIf lChequeStatusID = Used.ID Then
                GetChequeStatus = Used
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' If one constructor throws, the fields set before it stay filled and the later ones stay
    ''' Nothing, so the next GetChequeStatus call runs Initialise again.
    ''' </summary>
    Private Shared Sub Initialise(ByVal typConnection As clsConnectionVars)
        Try
            Available = New cls_ChequeStatusInfo(eChequeStatus.Available, typConnection)
            Reserved = New cls_ChequeStatusInfo(eChequeStatus.Reserved, typConnection)
            Void = New cls_ChequeStatusInfo(eChequeStatus.Void, typConnection)
            Used = New cls_ChequeStatusInfo(eChequeStatus.Used, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
