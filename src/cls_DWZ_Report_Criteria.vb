' Stores one search criterion of a report and turns it into a SQL filter fragment through
' FilterString. FilterString resolves the overall data type from SqlDataType. In Auto mode it
' routes by that type to the date, text or number generator; in List mode it builds an IN list
' from the comma-separated SearchString. Each generator reads the criterion fields, formats values
' through the connection's Str2SQL and Date2SQL, and returns an empty string when the criterion
' yields no condition. Exceptions go to the connection's error handler, and the text built so far
' is returned. The connection comes only from the parameterized constructor, and SqlDataType is
' not synced, so callers must set both before reading FilterString.
Imports DBConnector
Imports icsSync

<cls_Sync.Table("DWZ_Report_Criteria", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_DWZ_Report_Criteria
    Inherits cls_Sync

    <Field(Sync:=False)>
    Public ID As Long

    <Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Report", GUIDLookup:=True, GUIDLookupTable:="DWZ_Report")>
    Public DWZReportID As Long

    <Field(Sync:=True)> Public IsMainCriteria As YesNoType = YesNoType.No
    <Field(Sync:=True)> Public FieldAlias As String = ""
    <Field(Sync:=True)> Public SearchTypeEnum As enumSearchType = enumSearchType.Unknown
    <Field(Sync:=True)> Public SearchString As String = ""
    <Field(Sync:=True)> Public RangeFrom As String = ""
    <Field(Sync:=True)> Public RangeTo As String = ""
    <Field(Sync:=True)> Public UseFromDate As YesNoType = YesNoType.No
    ''' <summary>
    ''' DateFrom and DateTo only take effect for Between and NotBetween, and only when the matching
    ''' Use flag is not No.
    ''' </summary>
    <Field(Sync:=True)> Public DateFrom As Date
    <Field(Sync:=True)> Public UseToDate As YesNoType = YesNoType.No
    <Field(Sync:=True)> Public DateTo As Date
    ''' <summary>
    ''' Not synced, so it stays Unknown after loading unless the caller sets it. FilterString
    ''' produces a filter only when the overall type derived from it is Text, Number or Date.
    ''' </summary>
    <Field(Sync:=False)> Public SqlDataType As cls_DWZ_Builder_Field.enumSQLDataType = cls_DWZ_Builder_Field.enumSQLDataType.Unknown
    <Field(Sync:=True)> Public AdvancedSearchType As cls_DWZ_Builder_Field.enumAdvancedSearchType = cls_DWZ_Builder_Field.enumAdvancedSearchType.Auto

    ''' <summary>
    ''' Set only by the parameterized constructor; the parameterless constructor leaves it Nothing,
    ''' and every filter generator calls through it.
    ''' </summary>
    <Field(Sync:=False)> Private _typConnection As clsConnectionVars

    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub New()
    End Sub

    Public ReadOnly Property FilterString As String
        Get
            Dim strFilterString As String = String.Empty
            ' Computed outside the Try, so a failure here propagates to the caller instead of
            ' reaching the error handler.
            Dim eType As cls_DWZ_Builder_Field.enumOverallDataType = clsDWZ_Builder_Field.GetOverallTypeFromSQLType(SqlDataType, _typConnection)
            Try
                ' Auto picks a generator by data type and honours SearchTypeEnum. List ignores
                ' SearchTypeEnum and always builds an IN list. Binary and Unknown types give an
                ' empty string in both modes.
                Select Case AdvancedSearchType
                    Case cls_DWZ_Builder_Field.enumAdvancedSearchType.Auto
                        Select Case eType
                            Case cls_DWZ_Builder_Field.enumOverallDataType.Number
                                strFilterString = GenerateNumberFilter()
                            Case cls_DWZ_Builder_Field.enumOverallDataType.Text
                                strFilterString = GenerateTextFilter()
                            Case cls_DWZ_Builder_Field.enumOverallDataType.Date
                                strFilterString = GenerateDateFilter()
                        End Select

                    Case cls_DWZ_Builder_Field.enumAdvancedSearchType.List
                        If SearchString = "" Then Exit Select

                        Select Case eType
                            Case cls_DWZ_Builder_Field.enumOverallDataType.Text, cls_DWZ_Builder_Field.enumOverallDataType.Number, cls_DWZ_Builder_Field.enumOverallDataType.Date
                                Dim strListValues As String = GenerateListValues(eType)
                                If strListValues <> "" Then
                                    ' For example, a Text type with SearchString "a,b" gives
                                    ' "[Alias] IN (", then Str2SQL("a") and Str2SQL("b") joined by
                                    ' a comma, then ") ".
                                    strFilterString = "[" & FieldAlias & "] IN ("
                                    strFilterString &= strListValues & ") "
                                End If
                        End Select
                End Select
            Catch ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End Try
            Return strFilterString
        End Get
    End Property

    Private Function GenerateDateFilter() As String
        Dim strFilterString As String = String.Empty

        Try
            ' An empty SearchString only stops the two list types; every other date search type
            ' ignores SearchString.
            If SearchString = "" Then
                Select Case SearchTypeEnum
                    Case enumSearchType.IsOneOf, enumSearchType.NotIsOneOf
                        Return strFilterString
                End Select
            End If
            ' DATEADD(dd, n, DATEDIFF(dd, 0, x)) truncates x to midnight and adds n days, so
            ' "today" is the latest midnight and "tomorrow" is the next one.
            Dim strActualTimeToday As String = " DATEADD(dd, 0, DATEDIFF(dd, 0, GETDATE())) "
            Dim strActualTimeTomorrow As String = " DATEADD(dd, 1, DATEDIFF(dd, 0, GETDATE())) "
            Dim strActualTimeFrom As String = " DATEADD(dd, 0, DATEDIFF(dd, 0, " & _typConnection.dbcConnector.Date2SQL(DateFrom) & ")) "
            ' The upper bound is the midnight after DateTo, so a "<" test covers the whole DateTo
            ' day. DateFrom on day 3 and DateTo on day 5 give ">= day 3 00:00 AND < day 6 00:00".
            Dim strActualTimeTo As String = " DATEADD(dd, 1, DATEDIFF(dd, 0, " & _typConnection.dbcConnector.Date2SQL(DateTo) & ")) "

            Select Case SearchTypeEnum
                ' Each bound is added only when its Use flag is set. With neither flag set the
                ' result is empty; with one set, the range is open on the other side.
                Case enumSearchType.Between
                    If UseFromDate <> YesNoType.No Then
                        strFilterString = "[" & FieldAlias & "] >= " & strActualTimeFrom
                    End If
                    If UseToDate <> YesNoType.No Then
                        If strFilterString <> "" Then strFilterString &= " AND "
                        strFilterString &= "[" & FieldAlias & "] < " & strActualTimeTo
                    End If

                ' The complement of Between: before the start midnight, OR at or after the
                ' midnight following DateTo.
                Case enumSearchType.NotBetween
                    If UseFromDate <> YesNoType.No Then
                        strFilterString = "[" & FieldAlias & "] < " & strActualTimeFrom
                    End If
                    If UseToDate <> YesNoType.No Then
                        If strFilterString <> "" Then strFilterString &= " OR "
                        strFilterString &= "[" & FieldAlias & "] >= " & strActualTimeTo
                    End If

                Case enumSearchType.Today
                    strFilterString = " ([" & FieldAlias & "] >= " & strActualTimeToday & " AND [" & FieldAlias & "] < " & strActualTimeTomorrow & ") "

                Case enumSearchType.Yesterday
                    ' Both bounds of the Today range are shifted back one day.
                    strFilterString = " ([" & FieldAlias & "] >= DATEADD(day, -1, " & strActualTimeToday & ")" & " AND  [" & FieldAlias & "] < DATEADD(day, -1, " & strActualTimeTomorrow & ")) "

                Case enumSearchType.Tomorrow
                    strFilterString = " ([" & FieldAlias & "] >= DATEADD(day, 1, " & strActualTimeToday & ")" & " AND [" & FieldAlias & "] < DATEADD(day, 1, " & strActualTimeTomorrow & ")) "

                Case enumSearchType.CurrentMonth
                    ' Month and year of GETDATE are compared separately, so only the current month
                    ' of the current year matches.
                    strFilterString = " (MONTH([" & FieldAlias & "]) = MONTH(GETDATE()) " & " AND YEAR([" & FieldAlias & "]) = YEAR(GETDATE())) "

                ' The lower bound is midnight seven days before today and the upper bound is
                ' midnight tomorrow, so today is included.
                Case enumSearchType.Last7Days
                    strFilterString = " ([" & FieldAlias & "] >= DATEADD(day, -7, " & strActualTimeToday & ") AND [" & FieldAlias & "] < " & strActualTimeTomorrow & ") "

                ' Month and year of one month ago are taken from the same shifted date, so in
                ' January this matches December of the previous year.
                Case enumSearchType.LastMonth
                    strFilterString = " (MONTH([" & FieldAlias & "]) = MONTH(DATEADD(month, -1, GETDATE())) AND YEAR([" & FieldAlias & "]) = YEAR(DATEADD(month, -1, GETDATE()))) "

                Case enumSearchType.LastYear
                    strFilterString = " (YEAR([" & FieldAlias & "]) = YEAR(DATEADD(year,-1,GETDATE()))) "

                ' Matches any date in the current calendar year.
                Case enumSearchType.YearToDate
                    strFilterString = " (YEAR([" & FieldAlias & "]) = YEAR(GETDATE())) "

                ' Converting to varchar and mapping NULL to '' lets one test catch both NULL and
                ' empty values.
                Case enumSearchType.Empty
                    strFilterString = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') = '' "

                Case enumSearchType.NotEmpty
                    strFilterString = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') <> '' "

                Case enumSearchType.IsOneOf, enumSearchType.NotIsOneOf
                    Dim searchListString = String.Empty
                    ' Parts that Date.TryParse rejects are dropped; if none parse, no filter is
                    ' produced.
                    Dim splittedString = SearchString.Split(","c).ToList()
                    For Each element In splittedString
                        Dim parsedDate As Date
                        If Date.TryParse(element, parsedDate) Then
                            If searchListString <> "" Then
                                searchListString = searchListString & ","
                            End If
                            searchListString = searchListString & (_typConnection.dbcConnector.Date2SQL(parsedDate))
                        End If
                    Next

                    If searchListString <> "" Then
                        If Me.SearchTypeEnum = enumSearchType.IsOneOf Then
                            strFilterString = "[" & FieldAlias & "] IN (" & searchListString & ") "
                        Else
                            strFilterString = "[" & FieldAlias & "] NOT IN (" & searchListString & ") "
                        End If
                    End If

            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strFilterString
    End Function

    Private Function GenerateTextFilter() As String
        Dim strFilterString As String = String.Empty

        Try
            ' With an empty SearchString, only Empty and NotEmpty proceed; every other text search
            ' type returns an empty filter.
            If SearchString = "" Then
                Select Case SearchTypeEnum
                    Case enumSearchType.Empty, enumSearchType.NotEmpty
                    Case Else
                        Return strFilterString
                End Select
            End If

            Select Case SearchTypeEnum
                Case enumSearchType.Contains
                    ' The % wildcards are added before Str2SQL, so a % or _ typed in SearchString
                    ' also acts as a LIKE wildcard.
                    strFilterString = "[" & FieldAlias & "] LIKE " & _typConnection.dbcConnector.Str2SQL("%" & SearchString & "%") & " "

                Case enumSearchType.NotContains
                    strFilterString = "[" & FieldAlias & "] NOT LIKE " & _typConnection.dbcConnector.Str2SQL("%" & SearchString & "%") & " "

                Case enumSearchType.ExactMatch
                    strFilterString = "[" & FieldAlias & "] = " & _typConnection.dbcConnector.Str2SQL(SearchString)

                Case enumSearchType.NotExactMatch
                    strFilterString = "[" & FieldAlias & "] <> " & _typConnection.dbcConnector.Str2SQL(SearchString)

                Case enumSearchType.StartsWith
                    strFilterString = "[" & FieldAlias & "] LIKE " & _typConnection.dbcConnector.Str2SQL(SearchString & "%") & " "

                Case enumSearchType.EndsWith
                    strFilterString = "[" & FieldAlias & "] LIKE " & _typConnection.dbcConnector.Str2SQL("%" & SearchString) & " "

                Case enumSearchType.IsOneOf, enumSearchType.NotIsOneOf
                    Dim searchListString = String.Empty
                    ' Parts are neither trimmed nor parsed, and blank parts are kept, so "a, b"
                    ' gives Str2SQL("a") and Str2SQL(" b").
                    Dim splittedString = SearchString.Split(","c).ToList()
                    For Each element In splittedString
                        If searchListString <> "" Then
                            searchListString = searchListString & ","
                        End If
                        searchListString = searchListString & (_typConnection.dbcConnector.Str2SQL(element))
                    Next
                    If Me.SearchTypeEnum = enumSearchType.IsOneOf Then
                        strFilterString = "[" & FieldAlias & "] IN (" & searchListString & ") "
                    Else
                        strFilterString = "[" & FieldAlias & "] NOT IN (" & searchListString & ") "
                    End If

                Case enumSearchType.Empty
                    strFilterString = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') = '' "

                Case enumSearchType.NotEmpty
                    strFilterString = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') <> '' "
            End Select
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strFilterString
    End Function

    Private Function GenerateNumberFilter() As String
        Dim strFilterString As String = String.Empty

        Try
            ' With an empty SearchString, only Between, NotBetween, Empty and NotEmpty continue,
            ' since the range types read RangeFrom and RangeTo instead.
            If SearchString = "" Then
                Select Case SearchTypeEnum
                    Case enumSearchType.Between, enumSearchType.NotBetween, enumSearchType.Empty, enumSearchType.NotEmpty
                    Case Else
                        Return strFilterString
                End Select
            End If

            ' SearchString is spliced into the SQL unquoted, so the comparison and list types stop
            ' here unless it passes IsNumericList. The Equal To LessOrEqual range relies on values
            ' 100 to 105 being contiguous.
            If Not IsNumericList(SearchString) Then
                Select Case SearchTypeEnum
                    Case enumSearchType.Equal To enumSearchType.LessOrEqual, enumSearchType.IsOneOf, enumSearchType.NotIsOneOf
                        Return strFilterString
                End Select
            End If

            Select Case SearchTypeEnum
                Case enumSearchType.Equal
                    strFilterString = "[" & FieldAlias & "] = " & SearchString

                Case enumSearchType.NotEqual
                    strFilterString = "[" & FieldAlias & "] <> " & SearchString

                Case enumSearchType.Greater
                    strFilterString = "[" & FieldAlias & "] > " & SearchString

                Case enumSearchType.GreaterOrEqual
                    strFilterString = "[" & FieldAlias & "] >= " & SearchString

                Case enumSearchType.Less
                    strFilterString = "[" & FieldAlias & "] < " & SearchString

                Case enumSearchType.LessOrEqual
                    strFilterString = "[" & FieldAlias & "] <= " & SearchString

                Case enumSearchType.IsOneOf
                    strFilterString = "[" & FieldAlias & "] IN (" & SearchString & ") "

                Case enumSearchType.NotIsOneOf
                    strFilterString = "[" & FieldAlias & "] NOT IN (" & SearchString & ") "

                Case enumSearchType.Empty
                    strFilterString = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') = ''"

                Case enumSearchType.NotEmpty
                    strFilterString = " ISNULL(convert(varchar(max),([" & FieldAlias & "])),'') <> ''"
            End Select

            ' Runs after the Select and only changes the result for Between and NotBetween, both
            ' of which use exclusive bounds. A blank side is written back into the field as "0":
            ' RangeFrom "" and RangeTo "20" with alias A give " ([A] < 20 AND [A] > 0) ", and
            ' RangeFrom becomes "0" on the object.
            If RangeFrom <> "" Or RangeTo <> "" Then
                If RangeFrom = "" Then RangeFrom = 0
                If RangeTo = "" Then RangeTo = 0
                ' A non-numeric bound returns the text built so far, which is empty for Between
                ' and NotBetween.
                If Not IsNumeric(RangeFrom) OrElse Not IsNumeric(RangeTo) Then Return strFilterString
                Select Case SearchTypeEnum
                    Case enumSearchType.Between
                        strFilterString = " ([" & FieldAlias & "] < " & RangeTo & " AND [" & FieldAlias & "] > " & RangeFrom & ") "

                    Case enumSearchType.NotBetween
                        strFilterString = " ([" & FieldAlias & "] > " & RangeTo & " OR [" & FieldAlias & "] < " & RangeFrom & ") "
                End Select
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strFilterString
    End Function

    ''' <summary>
    ''' Builds the comma-separated values for List mode. For numbers, SearchString is kept whole
    ''' when it is a numeric list and otherwise gives an empty string. Text parts go through Str2SQL
    ''' untrimmed. Date parts that fail Date.TryParse are skipped.
    ''' </summary>
    Private Function GenerateListValues(ByVal eType As cls_DWZ_Builder_Field.enumOverallDataType) As String
        Dim strList As String = String.Empty
        Select Case eType
            Case cls_DWZ_Builder_Field.enumOverallDataType.Number
                If IsNumericList(SearchString) Then strList = SearchString

            Case cls_DWZ_Builder_Field.enumOverallDataType.Text
                For Each element As String In SearchString.Split(","c)
                    If strList <> "" Then strList &= ","
                    strList &= _typConnection.dbcConnector.Str2SQL(element)
                Next

            Case cls_DWZ_Builder_Field.enumOverallDataType.Date
                For Each element As String In SearchString.Split(","c)
                    Dim parsedDate As Date
                    If Date.TryParse(element, parsedDate) Then
                        If strList <> "" Then strList &= ","
                        strList &= _typConnection.dbcConnector.Date2SQL(parsedDate)
                    End If
                Next
        End Select
        Return strList
    End Function

    ''' <summary>
    ''' Empty input counts as numeric and returns True, but a blank part, as in "1,,2", returns
    ''' False. Non-blank parts are checked with IsNumeric.
    ''' </summary>
    Private Shared Function IsNumericList(ByVal strValue As String) As Boolean
        If String.IsNullOrEmpty(strValue) Then Return True
        For Each strPart As String In strValue.Split(","c)
            If strPart.Trim() = "" OrElse Not IsNumeric(strPart) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Describes one selectable search type: its code, its description, per-data-type tooltips and
    ''' which data types it applies to.
    ''' </summary>
    Public Class CriteriaSearchType
        Public Code As String
        Public Description As String
        Public TextTooltip As String
        Public NumberTooltip As String
        Public DateTooltip As String
        Public AppliesToText As Boolean
        Public AppliesToNumber As Boolean
        Public AppliesToDate As Boolean
        Public SearchTypeEnum As enumSearchType = enumSearchType.Unknown

        ''' <summary>
        ''' Number and Date fall back to TextTooltip when their own tooltip is empty; any other data
        ''' type returns Nothing.
        ''' </summary>
        Public Function GetToolTipText(ByVal eval As cls_DWZ_Builder_Field.enumOverallDataType) As String
            Dim strReturnValue As String
            Select Case eval
                Case cls_DWZ_Builder_Field.enumOverallDataType.Text
                    strReturnValue = TextTooltip

                Case cls_DWZ_Builder_Field.enumOverallDataType.Number
                    If NumberTooltip = "" Then
                        strReturnValue = TextTooltip
                    Else
                        strReturnValue = NumberTooltip
                    End If
                Case cls_DWZ_Builder_Field.enumOverallDataType.Date
                    If DateTooltip = "" Then
                        strReturnValue = TextTooltip
                    Else
                        strReturnValue = DateTooltip
                    End If
            End Select
            Return strReturnValue
        End Function
    End Class

    ''' <summary>
    ''' Members are grouped in numbered blocks starting at 1, 100, 150, 200 and 300, with implicit
    ''' numbering inside each block. GenerateNumberFilter tests Equal To LessOrEqual as a range, so
    ''' any member inserted between 100 and 105 would join that test.
    ''' </summary>
    Public Enum enumSearchType
        Unknown = 0

        '-- Text commands
        Contains = 1            'String
        NotContains             'String
        ExactMatch              'String
        NotExactMatch           'String
        StartsWith              'String
        EndsWith                'String

        '-- Numeric Commands
        Equal = 100             'Numeric
        NotEqual                'Numeric
        Greater                 'Numeric
        GreaterOrEqual          'Numeric
        Less                    'Numeric
        LessOrEqual             'Numeric
        Between = 150
        NotBetween

        'Relative Date
        RelativeDate = 200
        Last7Days
        CurrentMonth
        LastMonth
        LastYear
        YearToDate
        Today
        Yesterday
        Tomorrow

        ''' <summary>
        ''' Empty, NotEmpty, IsOneOf and NotIsOneOf are handled by the text, number and date filters
        ''' alike.
        ''' </summary>
        Empty = 300
        NotEmpty
        IsOneOf
        NotIsOneOf
    End Enum
End Class
