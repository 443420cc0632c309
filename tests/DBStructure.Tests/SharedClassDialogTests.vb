' Drives the shared dialogs and entry controls the way a user would: each test builds a form,
' shows it, sets its child controls found by name, clicks buttons with PerformClick and then reads
' the form's result properties. The question box is modal, so a WinForms timer started before the
' call finds the open box and clicks a button from inside its message loop. The date-time box
' parses its text when focus leaves it, so those tests move focus and pump events with DoEvents
' before reading. Most tests end by asserting an empty message history, so any warning fails them.
Imports System.Windows.Forms

''' <summary>
''' The shared classes' dialogs: the date, number and text prompts and the question box,
''' opened as their callers open them, under Xvfb.
''' </summary>
Public Class SharedClassDialogTests

    ''' <summary>
    ''' Controls.Find searches nested containers too; Single throws if the name matches no control
    ''' or more than one, and CType throws if the control is of another type.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(frmForm As Form, sName As String) As T
        Return CType(frmForm.Controls.Find(sName, True).Single(), T)
    End Function

    <Fact>
    Public Sub ADateIsChosenWithinItsRange()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Using frmDate As New frmDateSelection(typConnection) With {.HeaderText = "Delivery", .MinimumDate = #2026-03-01#, .MaximumDate = #2026-03-31#}
            frmDate.Show()
            ' The chosen value carries a time of day, which the selection below drops.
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
            ' 12 is above the maximum of 10, so saving is refused.
            Find(Of TextBox)(frmNumber, "txtNumber").Text = "12"
            Find(Of Button)(frmNumber, "btnSave").PerformClick()
            Assert.False(frmNumber.Successful)
            ' The refusal is the dialog's own warning, kept as the history's only message.
            Assert.Matches("^\S+ \S+ stdNumberInvalid$", typConnection.chlHandler.GetMessageHistory())

            ' The same open form is used again after the refusal, as a user would retry.
            Find(Of TextBox)(frmNumber, "txtNumber").Text = "3"
            Find(Of Button)(frmNumber, "btnSave").PerformClick()
            Assert.True(frmNumber.Successful)
            ' The accepted number comes back as a Double.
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
        ' Each tick returns until a question box is open; the timer is then stopped before the
        ' click, so the handler runs its work only once.
        AddHandler tmrUser.Tick, Sub()
                                     Dim frmBox As frmQuestionBox = Application.OpenForms.OfType(Of frmQuestionBox)().FirstOrDefault()
                                     If frmBox Is Nothing Then Return
                                     tmrUser.Stop()
                                     ' Only visible buttons count, sorted left to right, so index
                                     ' 1 is the second button on screen.
                                     Dim btnButtons = frmBox.Controls.OfType(Of Button)().Where(Function(b) b.Visible).OrderBy(Function(b) b.Left).ToList()
                                     sShown = frmBox.Controls("lblMessage").Text & ": " & String.Join("/", btnButtons.Select(Function(b) b.Text))
                                     btnButtons(1).PerformClick()
                                 End Sub
        tmrUser.Start()

        ' Load blocks until the box is answered; the timer ticks inside its modal loop, and the
        ' returned number counts buttons from 1, so the second button gives 2.
        Dim iAnswer As Integer = clsQuestionBox.Load("Print the labels now?", True, "Labels", typConnection, "Print", "Later")

        Assert.Equal(2, iAnswer)
        ' After the two given captions the box shows one more button of its own, matched here as
        ' any single word.
        Assert.Matches("^Print the labels now\?: Print/Later/\S+$", sShown)
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AFormsFieldsTakeTheirSetLengthsAndASaveWithinThemPasses()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The validation type IDs come from NumField1 of FIELD_VALIDATION_TYPE, by enum.
        Dim lMaxID As Long = clsParamVar.GetID(typConnection, "FIELD_VALIDATION_TYPE", eFieldValidationType.MaxLength, ManageParameters.ReturnTypes.NumField1)
        Dim lMinID As Long = clsParamVar.GetID(typConnection, "FIELD_VALIDATION_TYPE", eFieldValidationType.MinLength, ManageParameters.ReturnTypes.NumField1)
        For Each kv In {New KeyValuePair(Of Long, Integer)(lMaxID, 6), New KeyValuePair(Of Long, Integer)(lMinID, 3)}
            ' Each row names the form in TextField1 and the control in TextField2, with the
            ' validation type in NumField2 and the length in NumField3.
            Assert.True(typConnection.dbcConnector.ExecSQL("INSERT INTO [Param] ([Param], [Code], [Description], [TextField1], [TextField2], [NumField2], [NumField3]) VALUES ('FIELD_VALIDATION', 'CODE', 'frmDebtor', 'txtCode', 'Code length', @Type, @Length)",
                                                           New Hashtable From {{"@Type", kv.Key}, {"@Length", kv.Value}}))
        Next
        ' The form's Name must equal the TextField1 value so its rules are found.
        Using frmDebtor As New Form With {.Name = "frmDebtor"}
            ' The text box sits inside a panel, which checks that rules reach controls nested in
            ' containers.
            Dim pnlFields As New Panel
            Dim txtCode As New AdvancedTextBox.StdTextBox With {.Name = "txtCode"}
            pnlFields.Controls.Add(txtCode)
            frmDebtor.Controls.Add(pnlFields)

            ' Opened: the field inside its panel takes its lengths.
            Assert.True(clsFieldValidation.SetFormControls(frmDebtor, typConnection))
            Assert.Equal(6, txtCode.MaxLength)
            Assert.Equal(3, txtCode.MinLength)
            ' ACME has 4 characters, within the range of 3 to 6, so the save check passes.
            txtCode.Text = "ACME"
            Assert.True(clsFieldValidation.ValidateSave(frmDebtor, typConnection))
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub ATimeAndDateTypedShortAreReadBackWhenTheFieldIsLeft()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        Using frmEntry As New Form
            Dim txtWhen As New DateTimeTextBox With {.ConnectionObject = typConnection}
            Dim txtNext As New TextBox With {.Top = 40}
            frmEntry.Controls.AddRange({txtWhen, txtNext})
            frmEntry.Show()
            ' As the user does: into the field, "1430 020326", then on to the next one.
            txtWhen.Focus()
            ' Read as hours and minutes 1430, then day 02, month 03 and two-digit year 26.
            txtWhen.Text = "1430 020326"
            txtNext.Focus()
            ' DoEvents lets the focus change be handled, which is when the text is parsed.
            Application.DoEvents()

            Assert.Equal(#2026-03-02 14:30#, txtWhen.GetValue())
            Assert.Equal(#2026-03-02#, txtWhen.GetDateOnly())
            ' The time-only value carries the earliest date, year 1, day 1 of month 1.
            Assert.Equal(New Date(1, 1, 1, 14, 30, 0), txtWhen.GetTimeOnly())
            ' The current time is put in with today's date.
            txtWhen.SetCurrentTimeToText()
            Assert.Equal(Today, txtWhen.GetDateOnly())
            ' A time typed with am/pm is followed by its date, whatever the time's length; a pm time is 12 hours later,
            ' 12pm is noon and 12am hour 0.
            Dim dtmRead As New List(Of Date)
            ' For example, 230pm gives 2:30 plus 12 hours, that is 14:30, and 1130pm gives 23:30;
            ' each is followed by day 12, month 05 and year 26.
            For Each sTyped As String In {"230pm120526", "1130pm120526", "12pm120526", "12am120526"}
                txtWhen.Focus()
                txtWhen.Text = sTyped
                txtNext.Focus()
                Application.DoEvents()
                dtmRead.Add(txtWhen.GetValue())
            Next
            Assert.Equal({#2026-05-12 14:30#, #2026-05-12 23:30#, #2026-05-12 12:00#, #2026-05-12#}, dtmRead)
            ' Eight digits are day, month and a four-digit year, for a day before the 10th too.
            txtWhen.Focus()
            ' Eight digits are read as 02, 03 and a four-digit year, 2026.
            txtWhen.Text = "1430 02032026"
            txtNext.Focus()
            Application.DoEvents()
            Assert.Equal(#2026-03-02 14:30#, txtWhen.GetValue())
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

    <Fact>
    Public Sub AFractionalDefaultIsTakenAsItIsWhereTheDecimalSeparatorIsAComma()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' The current culture is saved so the Finally block can restore it and later tests run
        ' under the original culture.
        Dim cltCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' German formatting uses a comma as the decimal separator, so 2.5 is written as 2,5.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Using frmNumber As New frmNumberSelection(typConnection) With {.HeaderText = "Weight", .DefaultNumber = 2.5}
                frmNumber.Show()
                ' Nothing is typed, so the save takes the default value.
                Find(Of Button)(frmNumber, "btnSave").PerformClick()

                Assert.True(frmNumber.Successful)
                ' The default comes back as 2.5, not as 25 or as a refusal.
                Assert.Equal(2.5, frmNumber.EnteredNumber)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = cltCulture
        End Try
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
    End Sub

End Class
