Imports DevExpress.XtraPrinting

''' <summary>Text helpers the report builders share.</summary>
Public NotInheritable Class PrintPreview_CommonFunction
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The part of sText that fits, word-wrapped, in a box dWidth wide and dHeight high (in the graphics'
    ''' page unit). szfSize receives the size that part takes and iCharsFitted how many characters of
    ''' sText it holds, so the caller can go on from there. A word wider than the box is broken, and
    ''' at least one line is always taken, so a caller that goes on from iCharsFitted always moves on.
    ''' </summary>
    Public Shared Function GetWrapText(ByRef szfSize As SizeF, sText As String, dWidth As Double, dHeight As Double, grpGraph As BrickGraphics, fntFont As Font, ByRef iCharsFitted As Integer) As String
        iCharsFitted = 0
        szfSize = SizeF.Empty
        If String.IsNullOrEmpty(sText) Then Return ""
        Dim sngLineHeight = grpGraph.MeasureString("Ag", fntFont).Height
        Dim sngMaxWidth As Single = 0
        Dim iLines As Integer = 0
        Dim iPos As Integer = 0
        Do While iPos < sText.Length AndAlso (iLines = 0 OrElse (iLines + 1) * sngLineHeight <= dHeight)
            ' One line: whole words while they fit, up to a line break.
            Dim iLineEnd = iPos
            Dim sngLineWidth As Single = 0
            Do While iLineEnd < sText.Length AndAlso sText(iLineEnd) <> vbLf(0)
                Dim iWordEnd = iLineEnd
                Do While iWordEnd < sText.Length AndAlso sText(iWordEnd) = " "c
                    iWordEnd += 1
                Loop
                Do While iWordEnd < sText.Length AndAlso sText(iWordEnd) <> " "c AndAlso sText(iWordEnd) <> vbLf(0)
                    iWordEnd += 1
                Loop
                Dim sngWidth = grpGraph.MeasureString(sText.Substring(iPos, iWordEnd - iPos).TrimEnd(), fntFont).Width
                If sngWidth > dWidth Then
                    If iLineEnd = iPos Then
                        ' A word wider than the box: as many characters as fit, at least one.
                        iLineEnd = iPos + 1
                        Do While iLineEnd < iWordEnd AndAlso grpGraph.MeasureString(sText.Substring(iPos, iLineEnd - iPos + 1), fntFont).Width <= dWidth
                            iLineEnd += 1
                        Loop
                        sngLineWidth = grpGraph.MeasureString(sText.Substring(iPos, iLineEnd - iPos), fntFont).Width
                    End If
                    Exit Do
                End If
                iLineEnd = iWordEnd
                sngLineWidth = sngWidth
            Loop
            ' The spaces and the line break that end the line belong to it.
            Do While iLineEnd < sText.Length AndAlso sText(iLineEnd) = " "c
                iLineEnd += 1
            Loop
            If iLineEnd < sText.Length AndAlso sText(iLineEnd) = vbLf(0) Then iLineEnd += 1
            sngMaxWidth = Math.Max(sngMaxWidth, sngLineWidth)
            iLines += 1
            iPos = iLineEnd
        Loop
        iCharsFitted = iPos
        szfSize = New SizeF(sngMaxWidth, iLines * sngLineHeight)
        Return sText.Substring(0, iPos)
    End Function
End Class
