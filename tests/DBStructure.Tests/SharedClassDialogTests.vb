Imports System.Windows.Forms

''' <summary>
''' The shared classes' dialogs (issue 18, other.tsv): the date, number and text prompts and the question box,
''' opened as their callers open them, under Xvfb.
''' </summary>
Public Class SharedClassDialogTests

    Private Shared Function Find(Of T As Control)(frmForm As Form, sName As String) As T
        Return CType(frmForm.Controls.Find(sName, True).Single(), T)
    End Function

    <Fact>
    Public Sub ADateIsChosenWithinItsRange()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Using frmDate As New frmDateSelection(typConnection) With {.HeaderText = "Delivery", .MinimumDate = #2026-03-01#, .MaximumDate = #2026-03-31#}
            frmDate.Show()
            Find(Of DateTimePicker)(frmDate, "dtpSelectDate").Value = #2026-03-15 10:30#
            Find(Of Button)(frmDate, "btnSelect").PerformClick()

            Assert.True(frmDate.Successful)
            Assert.Equal(#2026-03-15#, frmDate.SelectedDate)
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ANumberOutsideItsRangeIsRefusedAndOneWithinIsTaken()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Using frmNumber As New frmNumberSelection(typConnection) With {.HeaderText = "Copies", .MinimumNumber = 1, .MaximumNumber = 10}
            frmNumber.Show()
            Find(Of TextBox)(frmNumber, "txtNumber").Text = "12"
            Find(Of Button)(frmNumber, "btnSave").PerformClick()
            Assert.False(frmNumber.Successful)
            ' The refusal is the dialog's own warning, kept as the history's only message.
            Assert.Matches("^\S+ \S+ stdNumberInvalid$", typConnection.chlHandler.GetMessageHistory())

            Find(Of TextBox)(frmNumber, "txtNumber").Text = "3"
            Find(Of Button)(frmNumber, "btnSave").PerformClick()
            Assert.True(frmNumber.Successful)
            Assert.Equal(3.0, frmNumber.EnteredNumber)
        End Using
    End Sub

    <Fact>
    Public Sub AReasonIsEntered()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Using frmText As New frmTextSelection(typConnection) With {.HeaderText = "Reprint", .SelectionText = "Reason"}
            frmText.Show()
            Find(Of TextBox)(frmText, "txtText").Text = "Customer lost the copy"
            Find(Of Button)(frmText, "btnSave").PerformClick()

            Assert.True(frmText.Successful)
            Assert.Equal("Customer lost the copy", frmText.EnteredText)
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub TheQuestionBoxAnswersWithTheNumberOfTheButtonClicked()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Dim sShown As String = ""
        ' As the user does: once the box is up, read its buttons and click the second.
        Dim tmrUser As New Timer With {.Interval = 100}
        AddHandler tmrUser.Tick, Sub()
                                     Dim frmBox As frmQuestionBox = Application.OpenForms.OfType(Of frmQuestionBox)().FirstOrDefault()
                                     If frmBox Is Nothing Then Return
                                     tmrUser.Stop()
                                     Dim btnButtons = frmBox.Controls.OfType(Of Button)().Where(Function(b) b.Visible).OrderBy(Function(b) b.Left).ToList()
                                     sShown = frmBox.Controls("lblMessage").Text & ": " & String.Join("/", btnButtons.Select(Function(b) b.Text))
                                     btnButtons(1).PerformClick()
                                 End Sub
        tmrUser.Start()

        Dim iAnswer As Integer = clsQuestionBox.Load("Print the labels now?", True, "Labels", typConnection, "Print", "Later")

        Assert.Equal(2, iAnswer)
        Assert.Matches("^Print the labels now\?: Print/Later/\S+$", sShown)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
