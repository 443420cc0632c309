''' <summary>
''' Holds one step of a data-transfer job: its action type, source and target paths, connection
''' settings, run order and owning JobID. clone returns a shallow copy made by MemberwiseClone, so
''' changing the copy's fields leaves the original unchanged.
''' </summary>
Public Class cls_DT_Action
    Public ID As Long
    Public TransferType As EnumTransferType
    Public IPAddress As String = ""
    Public PortNo As Integer
    Public Username As String = ""
    Public Password As String = ""

    Public Action As EnumActionType = EnumActionType.None
    Public SourceDirectory As String = ""
    Public SourceFile As String = ""
    Public TargetDirectory As String = ""
    Public TargetFile As String = ""
    Public SequenceNo As Integer
    Public JobID As Long
    Public UseSSLEncryption As Integer

    Public _Action_Description As String = ""
    Public _TransferType_Description As String = ""

    Function clone() As cls_DT_Action
        Return DirectCast(MemberwiseClone(), cls_DT_Action)
    End Function
End Class
