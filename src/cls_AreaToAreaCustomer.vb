' Public-field record of one link row; the underscore fields come from joined debtor columns and
' are never saved.
Imports System
Imports CentralHandlerLibrary

Public Class cls_AreaToAreaCustomer


    Public ID As Long
    Public AreaToAreaID As Long
    Public DebtorID As Long
    Public _DebtorNo As String
    Public _DebtorName As String


    Public Sub New()

    End Sub


End Class
