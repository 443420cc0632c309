Public Class clsQuestionBox

    ''' <summary>
    ''' Returns the 1-based number of the clicked button, or -1 for Cancel or an empty button
    ''' list. After a handled error it returns 0, because Load is never assigned.
    ''' </summary>
    Public Shared Function Load(sMessage As String, bShowCancel As Boolean, sHeading As String, typConnection As clsConnectionVars, ParamArray sButtonText() As String) As Integer
        'Returns the Response when clicked, or "-1" for Cancel or when there are no buttons
        '==================================================================================
        Dim frmBox As frmQuestionBox

        Try
            If sButtonText.Length = 0 Then Return -1

            Dim iStartLeft As Integer = 10

            frmBox = New DBStructure.frmQuestionBox
            frmBox.ConnectionObject = typConnection
            frmBox.Size = New Size(300, 150)
            frmBox.Text = sHeading
            frmBox.LoadMessage(sMessage)                                'Load the message
            ' Keeps a 25 pixel margin. A message wider than MaxFormWidth-25 is given a fixed
            ' width and a height of 20 pixels per line. A message narrower than the minimum
            ' form is centred instead.
            If frmBox.lblMessage.Right > frmBox.MinFormWidth - 25 Then
                If frmBox.lblMessage.Width > frmBox.MaxFormWidth - 25 Then
                    Dim iHeight As Integer = ((Int(frmBox.lblMessage.Width / (frmBox.MaxFormWidth - 25)) + 1) * 20)
                    frmBox.lblMessage.AutoSize = False
                    frmBox.lblMessage.Width = frmBox.MaxFormWidth - 25
                    frmBox.lblMessage.Height = iHeight
                    frmBox.Width = frmBox.MaxFormWidth
                Else
                    frmBox.Width = frmBox.lblMessage.Width + 25
                End If
            Else
                'Centre the heading message
                frmBox.lblMessage.Left = Int((frmBox.MinFormWidth - 25 - frmBox.lblMessage.Width) / 2)
            End If

            frmBox.LoadButtons(bShowCancel, iStartLeft, sButtonText)    'Load the buttons
            ' Centres the buttons. For example, a form 300 wide with 148 of buttons starts
            ' them at 76.
            If frmBox.TotalButtonWidth < frmBox.Width Then
                'Buttons are not as wide as the form, we should centre them
                iStartLeft = Int((frmBox.Width - frmBox.TotalButtonWidth) / 2)
                frmBox.RepositionButtons(bShowCancel, iStartLeft, sButtonText.Length + 1)
            End If

            ' AutoSize grows the form to the spacer, so placing it at the buttons' bottom
            ' keeps them inside the form.
            frmBox.lblSpacer.Top = frmBox.ButtonBottom  'Do an auto-size of the form based on the spacer at the bottom
            frmBox.ShowDialog()

            Load = frmBox.ButtonResponse                        'Returns the response when the form is closed
            frmBox = Nothing                                        'Release the form reference
        Catch Excep As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
