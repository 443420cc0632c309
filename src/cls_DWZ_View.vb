''' <summary>
''' Holds one DWZ view record: its name, description, SQL statement and notes, plus entry and update
''' details.
''' </summary>
Public Class cls_DWZ_View

#Region "Declarations"

    Public ID As Long
    ''' <summary>
    ''' Shared, so every instance sees the same prefix.
    ''' </summary>
    Public Shared Prefix As String = "_iv"

    Public Name As String = ""
    Public Description As String = ""
    Public SQL_Statement As String = ""
    Public Notes As String = ""

    Public EnteredByID As Long
    Public LastUserID As Long
    Public LastUpdated As Date
    Public DateEntered As Date

#End Region

End Class
