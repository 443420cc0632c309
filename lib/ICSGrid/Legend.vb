''' <summary>One line of a grid's colour legend: a colour and what it means.</summary>
Public Class LegendItem
    Public Property Colour As Color
    Public Property Description As String
    Public Property Detail As String
    Public Sub New(clColour As Color, sDescription As String, sDetail As String)
        Colour = clColour
        Description = sDescription
        Detail = sDetail
    End Sub
End Class

''' <summary>A button that shows a grid's colour legend in a small window.</summary>
Public Class LegendButton
    Inherits Button
    Public Property LegendStartPosition As eLegendWindowStartupLocation
    Public Property LegendItems As New List(Of LegendItem)

    Protected Overrides Sub OnClick(e As EventArgs)
        ' The base call comes first so Click handlers run even when the legend is empty and no
        ' window opens.
        MyBase.OnClick(e)
        If LegendItems.Count = 0 Then Return
        Using frm As New Form
            frm.FormBorderStyle = FormBorderStyle.FixedToolWindow
            frm.StartPosition = FormStartPosition.Manual
            frm.Text = Text
            ' Each item gets a 20x16 colour swatch and its Description, in rows 20 pixels apart
            ' from y = 4; three items end at y = 64, giving a client height of 68. Detail is not
            ' shown.
            Dim y = 4
            For Each itm In LegendItems
                frm.Controls.Add(New Label With {.BackColor = itm.Colour, .Left = 4, .Top = y, .Width = 20, .Height = 16})
                frm.Controls.Add(New Label With {.Text = itm.Description, .Left = 28, .Top = y, .AutoSize = True})
                y += 20
            Next
            frm.ClientSize = New Size(360, y + 4)
            ' The window goes to a corner of the working area of the screen holding the button,
            ' and Case Else covers BottomRight.
            Dim scr = Screen.FromControl(Me).WorkingArea
            Select Case LegendStartPosition
                Case eLegendWindowStartupLocation.TopLeft : frm.Location = scr.Location
                Case eLegendWindowStartupLocation.TopRight : frm.Location = New Point(scr.Right - frm.Width, scr.Top)
                Case eLegendWindowStartupLocation.BottomLeft : frm.Location = New Point(scr.Left, scr.Bottom - frm.Height)
                Case Else : frm.Location = New Point(scr.Right - frm.Width, scr.Bottom - frm.Height)
            End Select
            ' Shown modally, owned by the button's form, and disposed by the Using block when
            ' closed.
            frm.ShowDialog(FindForm())
        End Using
    End Sub
End Class

''' <summary>What a listing asks for the extra filter of its grid's query.</summary>
Public Interface iQueryGeneration
    Function Generate_Where() As String
End Interface
