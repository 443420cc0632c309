
''' <summary>
''' Maps each eJournalStatus value to the ID of a JOURNAL_STATUS parameter, found through
''' typConnection.prmParameters by searching NumField1 for 0 (Entered), 1 (Cancelled), 2 (Updated)
''' or 3 (Distributed). Each ID is cached in a shared field after its first successful lookup. Later
''' calls then skip the search and ignore the connection they pass.
''' </summary>
Public Class clsJournalStatus
    ''' <summary>
    ''' These IDs are shared by every caller for the life of the process, and 0 marks an ID not yet
    ''' looked up.
    ''' </summary>
    Private Shared _lJournalStatus_Entered As Long
    Private Shared _lJournalStatus_Cancel As Long
    Private Shared _lJournalStatus_Update As Long
    Private Shared _lJournalStatus_Distributed As Long
    
    ''' <summary>
    ''' A lookup that returns 0 is not cached, so it is repeated on every call. A status outside the
    ''' four cases returns Nothing, which is 0 for a Long.
    ''' </summary>
    Public Shared ReadOnly Property JournalStatusID(ByVal eStatus As eJournalStatus, ByVal typConnection As clsConnectionVars) As Long
        Get
            Select Case eStatus
                Case eJournalStatus.Cancelled
                    If _lJournalStatus_Cancel = 0 Then
                        _lJournalStatus_Cancel = typConnection.prmParameters.GetParamID("JOURNAL_STATUS", ManageParameters.SearchParam_Types.NumField1, 1, ManageParameters.SearchParam_SortByTypes.Value)
                    End If
                    JournalStatusID = _lJournalStatus_Cancel
                Case eJournalStatus.Distributed
                    If _lJournalStatus_Distributed = 0 Then
                        _lJournalStatus_Distributed = typConnection.prmParameters.GetParamID("JOURNAL_STATUS", ManageParameters.SearchParam_Types.NumField1, 3, ManageParameters.SearchParam_SortByTypes.Value)
                    End If
                    JournalStatusID = _lJournalStatus_Distributed
                Case eJournalStatus.Entered
                    If _lJournalStatus_Entered = 0 Then
                        _lJournalStatus_Entered = typConnection.prmParameters.GetParamID("JOURNAL_STATUS", ManageParameters.SearchParam_Types.NumField1, 0, ManageParameters.SearchParam_SortByTypes.Value)
                    End If
                    JournalStatusID = _lJournalStatus_Entered
                Case eJournalStatus.Updated
                    If _lJournalStatus_Update = 0 Then
                        _lJournalStatus_Update = typConnection.prmParameters.GetParamID("JOURNAL_STATUS", ManageParameters.SearchParam_Types.NumField1, 2, ManageParameters.SearchParam_SortByTypes.Value)
                    End If
                    JournalStatusID = _lJournalStatus_Update
                Case Else
                    JournalStatusID = Nothing
            End Select
        End Get
    End Property
    
End Class
