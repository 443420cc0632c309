''' <summary>
''' Decodes quoted-printable text (RFC 2045) of a saved mail's part.
''' </summary>
Public Class clsDTEmail_QuotedPrintable

    ''' <summary>
    ''' The text with each "=XX" (two hex digits) turned back into its byte and the bytes read as
    ''' UTF-8. Soft line breaks ("=" at a line's end) are dropped; an "=" not followed by two hex
    ''' digits is kept as it is. Nothing on failure, which is reported.
    ''' </summary>
    Public Shared Function Decode(ByVal typConnection As clsConnectionVars, ByVal chrContent() As Char) As String
        Try
            Dim lstBytes As New List(Of Byte)
            Dim i As Integer = 0
            Do While i < chrContent.Length
                Dim c As Char = chrContent(i)
                If c = "="c Then
                    If i + 2 < chrContent.Length AndAlso IsHex(chrContent(i + 1)) AndAlso IsHex(chrContent(i + 2)) Then
                        lstBytes.Add(Convert.ToByte(chrContent(i + 1) & chrContent(i + 2), 16))
                        i += 3
                        Continue Do
                    ElseIf i + 1 < chrContent.Length AndAlso chrContent(i + 1) = vbLf Then
                        i += 2
                        Continue Do
                    ElseIf i + 2 < chrContent.Length AndAlso chrContent(i + 1) = vbCr AndAlso chrContent(i + 2) = vbLf Then
                        i += 3
                        Continue Do
                    End If
                End If
                lstBytes.AddRange(Text.Encoding.UTF8.GetBytes(c.ToString))
                i += 1
            Loop
            Return Text.Encoding.UTF8.GetString(lstBytes.ToArray)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    Private Shared Function IsHex(ByVal c As Char) As Boolean
        Return Uri.IsHexDigit(c)
    End Function

End Class
