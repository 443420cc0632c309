''' <summary>
''' Builds the one-line range text for report headers, either from a pair of codes or from a pair of
''' date pickers. FromToHeaderString joins the code range with the caller's labels.
''' GenerateDateStringFromTo passes its pickers to GenerateDateStringFromToPlusDateTypeCombo with an
''' empty prefix, so both date routines share one formatting path. Each method catches its own
''' errors, reports them through the connection's handler and returns whatever text was built so
''' far.
''' </summary>
Public Class clsReportHeaderFunctions

    Public Shared Function FromToHeaderString(ByVal typConnection As DBStructure.clsConnectionVars, _
            Optional ByVal sFromCode As String = "", Optional ByVal sToCode As String = "", _
            Optional ByVal sFromDescription As String = "", Optional ByVal sToDescription As String = "", _
            Optional ByVal sMSGFrom As String = "", Optional ByVal sMSGTo As String = "") As String
        Dim sString As String = ""

        Try
            ' When both codes match and are not blank, only the from half is shown and the to
            ' description is ignored. For example, sMSGFrom "From", codes "A1"/"A1" and
            ' description "Widget" give "From:A1 - Widget".
            If sFromCode = sToCode And sFromCode <> "" Then
                sString = sMSGFrom & ":" & sFromCode & " - " & sFromDescription
            Else
                If sFromCode <> "" Then
                    sString = sMSGFrom & ":" & sFromCode & " - " & sFromDescription
                End If
                ' A blank code drops its half, so a to code alone gives "To:Z9 - Desc". The
                ' separating space is added only when a from half came before it.
                If sToCode <> "" Then
                    If sFromCode <> "" Then
                        sString &= " "
                    End If
                    sString &= sMSGTo & ":" & sToCode & " - " & sToDescription
                End If
                ' Trim strips only outer spaces, so a blank description still leaves its dash:
                ' "To:Z9 - " becomes "To:Z9 -". The equal-codes branch above is not trimmed.
                sString = sString.Trim
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sString
    End Function

    Public Shared Function GenerateDateStringFromToPlusDateTypeCombo(ByVal dtpDateFrom As AdvancedTextBox.StdDatePicker, ByVal dtpDateTo As AdvancedTextBox.StdDatePicker, _
            ByVal sComboText As String, ByVal sFromWord As String, ByVal sToWord As String, ByVal typConnection As DBStructure.clsConnectionVars)
        Dim sString As String = ""

        Try
            ' Text is built only when a picker is checked; two unchecked pickers return an empty
            ' string.
            If dtpDateFrom?.Checked Or dtpDateTo?.Checked Then
                sString = sComboText
                If dtpDateFrom.Checked Then
                    ' Each date is formatted with the pattern held in that picker's Tag, so
                    ' callers must set Tag. With combo text "Invoice", words "from"/"to" and only
                    ' the from picker checked, the result reads "Invoice from " followed by the
                    ' formatted date.
                    sString &= " " & sFromWord & " " & Format(dtpDateFrom.Value.Date, dtpDateFrom.Tag)
                End If
                If dtpDateTo.Checked Then
                    sString &= " " & sToWord & " " & Format(dtpDateTo.Value.Date, dtpDateTo.Tag)
                End If
                ' Trim removes the leading space left when sComboText is empty, which is how
                ' GenerateDateStringFromTo calls this method.
                sString = sString.Trim
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sString
    End Function

    Public Shared Function GenerateDateStringFromTo(ByVal dtpDateFrom As AdvancedTextBox.StdDatePicker, ByVal dtpDateTo As AdvancedTextBox.StdDatePicker, _
            ByVal sFromWord As String, ByVal sToWord As String, ByVal typConnection As DBStructure.clsConnectionVars)
        Dim sString As String = ""

        Try
            sString = GenerateDateStringFromToPlusDateTypeCombo(dtpDateFrom, dtpDateTo, "", sFromWord, sToWord, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sString
    End Function

End Class
