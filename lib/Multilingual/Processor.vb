''' <summary>
''' Formats numbers and dates for display by the name of a format (the names of the database's
''' FormatType table, such as "Currency" or "DATE_Short", in any letter case). The format string of
''' a name comes from the language formats loaded at start (CentralHandlerLibrary.clsLanguage.Formats);
''' a name the database has not given one uses the standard format below. A name that is itself a
''' format string (holding 0, #, d, M, y, H or m placeholders) is used as written, and a whole number
''' gives that many decimals.
''' </summary>
Public Class Processor

    Private Shared ReadOnly _dicStandardFormats As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Currency", "#,##0.00"},
        {"CurrencySix", "#,##0.000000"},
        {"Decimal", "#,##0.00"},
        {"DecimalFloat", "#,##0.##########"},
        {"DecimalTwo", "0.00"},
        {"Integer", "#,##0"},
        {"Percentage", "0.00"},
        {"Round_1", "0.0"},
        {"Round_2", "0.00"},
        {"Round_3", "0.000"},
        {"Round_4", "0.0000"},
        {"SignedCurrency", "+#,##0.00;-#,##0.00;0.00"},
        {"SignedDecimalTwo", "+0.00;-0.00;0.00"},
        {"Thousand_2", "#,##0.00"},
        {"Thousand_3", "#,##0.000"},
        {"DATE_AndTime", "dd/MM/yyyy HH:mm"},
        {"DATE_CreditCard", "MM/yy"},
        {"DATE_Day", "dddd"},
        {"DATE_DayandTime", "ddd dd/MM/yyyy HH:mm"},
        {"DATE_DayOnly", "dd"},
        {"DATE_DDMMYY", "ddMMyy"},
        {"DATE_Export", "yyyy-MM-dd"},
        {"DATE_FullDay", "dddd, dd MMMM yyyy"},
        {"DATE_Long", "dd MMMM yyyy"},
        {"DATE_LongTime", "HH:mm:ss"},
        {"DATE_Medium", "dd MMM yyyy"},
        {"DATE_Short", "dd/MM/yyyy"},
        {"DATE_Time", "HH:mm"}
    }

    Public Function FormatNumber(ByVal dblValue As Double, ByVal sFormatName As String) As String
        Dim iDecimals As Integer
        If Integer.TryParse(sFormatName, iDecimals) AndAlso iDecimals >= 0 Then
            Return dblValue.ToString("N" & iDecimals, CultureInfo.CurrentCulture)
        End If
        Dim sFormat As String = GetFormatString(sFormatName, "0#")
        If sFormat Is Nothing Then Return dblValue.ToString(CultureInfo.CurrentCulture)
        Return dblValue.ToString(sFormat, CultureInfo.CurrentCulture)
    End Function

    Public Function FormatDate(ByVal dteValue As Date, ByVal sFormatName As String) As String
        Dim sFormat As String = GetFormatString(sFormatName, "dMyHm")
        If sFormat Is Nothing Then Return dteValue.ToString(CultureInfo.CurrentCulture)
        Return dteValue.ToString(sFormat, CultureInfo.CurrentCulture)
    End Function

    ''' <summary>The format string of a name: the loaded language's, else the standard one, else the name itself when it holds one of sPlaceholders.</summary>
    Private Shared Function GetFormatString(ByVal sFormatName As String, ByVal sPlaceholders As String) As String
        If String.IsNullOrEmpty(sFormatName) Then Return Nothing
        Dim hstFormats As Hashtable = CentralHandlerLibrary.clsLanguage.SharedFormats
        If hstFormats IsNot Nothing Then
            For Each entFormat As DictionaryEntry In hstFormats
                If String.Equals(CStr(entFormat.Key), sFormatName, StringComparison.OrdinalIgnoreCase) AndAlso Convert.ToString(entFormat.Value) <> "" Then
                    Return Convert.ToString(entFormat.Value)
                End If
            Next
        End If
        Dim sFormat As String = Nothing
        If _dicStandardFormats.TryGetValue(sFormatName, sFormat) Then Return sFormat
        If sFormatName.IndexOfAny(sPlaceholders.ToCharArray) >= 0 Then Return sFormatName
        Return Nothing
    End Function

End Class
