' Stands in for Microsoft ActiveX Data Objects (ADODB, a COM library; there is no COM here): the Stream a
' CDO message is read through, only the members DBStructure calls.
Namespace ADODB
    Public Enum StreamTypeEnum
        adTypeBinary = 1
        adTypeText = 2
    End Enum

    ''' <summary>
    ''' A stream of bytes. One got from CDO.Message.GetStream is a copy of the message's source: what is
    ''' loaded into it becomes the message when the stream is flushed.
    ''' </summary>
    Public Class Stream
        Private _abData As Byte() = New Byte() {}
        Private ReadOnly _msgOwner As CDO.Message

        Public Property Type As StreamTypeEnum = StreamTypeEnum.adTypeText

        Friend Sub New(msgOwner As CDO.Message, abData As Byte())
            _msgOwner = msgOwner
            _abData = abData
        End Sub

        ''' <summary>Replaces the stream's contents with the bytes of the file.</summary>
        Public Sub LoadFromFile(sFileName As String)
            _abData = IO.File.ReadAllBytes(sFileName)
        End Sub

        ''' <summary>Writes the stream's contents back to the message it came from.</summary>
        Public Sub Flush()
            If _msgOwner IsNot Nothing Then _msgOwner.Load(_abData)
        End Sub
    End Class
End Namespace
