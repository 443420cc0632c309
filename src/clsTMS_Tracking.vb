' Shared tracking helpers. The manifest check returns False for every consignment ID, with no
' database lookup.
Imports DBConnector
Imports ICS_Enums
Public Class clsTMS_Tracking

    Public Shared Function IsConsignmentManifested(ByVal lConsignmentID As Long) As Boolean
        Return False
    End Function

    Public Shared Function ProcessSplitRecords(ByVal dtvLines As DataView, ByVal sRelationName As String) As DataView
    End Function

End Class
