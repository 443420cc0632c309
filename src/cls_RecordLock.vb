''' <summary>
''' Plain record of a lock on a referenced record. It adds a shallow-copy Clone and an IEquatable
''' test that compares only the lock's reference, type, date and user fields.
''' </summary>
Public Class cls_RecordLock : Inherits System.Object
    Implements System.ICloneable, IEquatable(Of cls_RecordLock)

    Public ID As Long
    Public RefTypeID As Long
    Public ReferenceID As Long
    Public ReferenceCode As String = ""
    Public WhenSet As Date
    Public UserID As Long
    Public SessionName As String
    Public IsDisconnected As Integer
    Public DisconnectedDate As Date
    Public ReferenceDate As Date
    Public ReferenceID_2 As Long
    Public ReferenceID_3 As Long
    Public ReferenceID_4 As Long
    Public ReferenceID_5 As Long

    ''' <summary>
    ''' MemberwiseClone copies each field; all of them are value types or immutable strings, so the
    ''' copy shares no changeable state with the original.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone
    End Function

    ''' <summary>
    ''' Matches on ReferenceID, RefTypeID, ReferenceDate, UserID and ReferenceID_2 to _5, ignoring
    ''' ID, ReferenceCode, WhenSet, SessionName and the disconnect fields, so locks differing only
    ''' in when they were set compare equal. A Nothing argument gives False.
    ''' </summary>
    Public Function Equals(ByVal typOther As DBStructure.cls_RecordLock) As Boolean Implements IEquatable(Of cls_RecordLock).Equals
        Dim lOK As Boolean = False
        Try
            If typOther IsNot Nothing Then
                If (ReferenceID = typOther.ReferenceID _
                    And RefTypeID = typOther.RefTypeID _
                    And ReferenceDate = typOther.ReferenceDate _
                    And UserID = typOther.UserID _
                    And ReferenceID_2 = typOther.ReferenceID_2 _
                    And ReferenceID_3 = typOther.ReferenceID_3 _
                    And ReferenceID_4 = typOther.ReferenceID_4 _
                    And ReferenceID_5 = typOther.ReferenceID_5) Then
                    lOK = True
                End If
            Else
                If Me Is Nothing Then
                    lOK = True
                End If
            End If

        Catch ex As Exception

        End Try
        Return lOK
    End Function

End Class
