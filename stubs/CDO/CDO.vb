' Stands in for Collaboration Data Objects (CDO for Windows 2000, a COM library; there is no COM here):
' a MIME message and its attachments, only the members DBStructure calls. MimeKit parses the MIME.
Imports MimeKit

Namespace CDO
    ''' <summary>One part of a message.</summary>
    Public Interface IBodyPart
        ''' <summary>The part's file name (Content-Disposition filename, else Content-Type name), or "".</summary>
        ReadOnly Property FileName As String
        ''' <summary>Saves the part's decoded content to the file, overwriting it.</summary>
        Sub SaveToFile(sFileName As String)
    End Interface

    ''' <summary>A MIME message.</summary>
    Public Class Message
        Private _mmsMessage As New MimeMessage

        ''' <summary>A copy of the whole message in wire format; what is loaded into it becomes this message when it is flushed.</summary>
        Public Function GetStream() As ADODB.Stream
            Using mstOut As New System.IO.MemoryStream
                _mmsMessage.WriteTo(mstOut)
                Return New ADODB.Stream(Me, mstOut.ToArray())
            End Using
        End Function

        ''' <summary>The message's attachments.</summary>
        Public ReadOnly Property Attachments As IList(Of IBodyPart)
            Get
                Return _mmsMessage.Attachments.Select(Function(ent) CType(New BodyPart(ent), IBodyPart)).ToList().AsReadOnly()
            End Get
        End Property

        Friend Sub Load(abData As Byte())
            Using mstIn As New System.IO.MemoryStream(abData)
                _mmsMessage = MimeMessage.Load(mstIn)
            End Using
        End Sub
    End Class

    Friend Class BodyPart
        Implements IBodyPart
        Private ReadOnly _entPart As MimeEntity

        Public Sub New(entPart As MimeEntity)
            _entPart = entPart
        End Sub

        Public ReadOnly Property FileName As String Implements IBodyPart.FileName
            Get
                Dim sName = _entPart.ContentDisposition?.FileName
                If String.IsNullOrEmpty(sName) Then sName = _entPart.ContentType.Name
                Return If(sName, "")
            End Get
        End Property

        Public Sub SaveToFile(sFileName As String) Implements IBodyPart.SaveToFile
            Using fstOut As New System.IO.FileStream(sFileName, System.IO.FileMode.Create)
                If TypeOf _entPart Is MimePart Then
                    CType(_entPart, MimePart).Content.DecodeTo(fstOut)
                ElseIf TypeOf _entPart Is MessagePart Then
                    CType(_entPart, MessagePart).Message.WriteTo(fstOut)
                End If
            End Using
        End Sub
    End Class
End Namespace
