''' <summary>
''' Maps the SQL_Statements table for icsSync synchronisation: a named query with its ordering,
''' title, notes and display flags. It also keeps _OriginalNotes, which NotesChanged compares
''' against Notes. Clone gives a shallow copy of the whole object.
''' </summary>
<icsSync.cls_Sync.Table("SQL_Statements", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_SQLStatements
    Inherits icsSync.cls_Sync
    Implements System.ICloneable

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public ID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Name As String = String.Empty

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public SQL_Statement As String = String.Empty

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Order_By As String = String.Empty

    '
    ' Decides whether the list is manually executed.
    '
    <icsSync.cls_Sync.Field(Sync:=True)>
    Public ManualList As DBConnector.YesNoType = DBConnector.YesNoType.No

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public LastUpdated As Date

    <icsSync.cls_Sync.Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="User", DependantClass:="ICS_Security.cls_User")>
    Public UserID As Long

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public IncludeSummary As DBConnector.YesNoType = DBConnector.YesNoType.No

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public IsModified As DBConnector.YesNoType = DBConnector.YesNoType.No

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public PreventInstantSearch As DBConnector.YesNoType = DBConnector.YesNoType.No

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Notes As String = String.Empty

    <icsSync.cls_Sync.Field(Sync:=True)>
    Public Title As String = String.Empty

    <icsSync.cls_Sync.Field(Sync:=False)>
    Public _OriginalNotes As String = String.Empty

    Public Function NotesChanged(ByVal typConnection As clsConnectionVars) As Boolean

        Try
            ' Spaces and full stops are removed from both sides first, so an edit such as 'Check
            ' stock.' becoming 'Check  stock' counts as unchanged, while case and all other
            ' characters still matter.
            If _OriginalNotes.Replace(" ", "").Replace(".", "") = Notes.Replace(" ", "").Replace(".", "") Then
                Return False
            End If
            Return True

        Catch ex As Exception
            ' If either string is Nothing, the Replace call throws; the error is reported and the
            ' method falls through to return False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone copies declared and inherited fields alike. The fields declared here are
        ' strings, Dates and enums, so the copy can change them without affecting the original.
        Return MemberwiseClone()
    End Function

End Class
