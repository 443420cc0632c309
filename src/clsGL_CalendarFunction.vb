' Reads general-ledger calendar periods from the FMS_GL_Calendar table and its per-language
' FMS_GL_Calendar_ML companion, and checks whether a period may be closed. GetSQL_FMS_GL_Calendar
' is the one builder of the base query. The period lookups wrap it as a derived table, run it
' through the connector in typConnection, and turn the first row into a cls_FMS_GL_Calendar with
' Populate_FMS_GL_Calendar. The close checks run in a fixed chain: creditors, debtors, journal
' headers, then child companies. The chain stops at the first blocking check after showing a
' multilingual message. The lookup and check functions are all Shared, catch their own exceptions
' and pass them to typConnection.chlHandler, so callers get an empty object, an empty string or
' False rather than an exception.
Imports CentralHandlerLibrary
Imports DBConnector.modFunctions

''' <summary>
''' Apart from the disposal flag it holds no state, and all working members are Shared, so callers
''' need no instance to use them.
''' </summary>
Public Class clsGL_CalendarFunction
    Implements IDisposable

    ''' <summary>
    ''' Copies one row of the first table of dtsDataset into a new cls_FMS_GL_Calendar, with lRow
    ''' narrowed to Integer by CInt before indexing. The column names read here must match those
    ''' produced by GetSQL_FMS_GL_Calendar, including the PeriodName and PeriodShortName aliases of
    ''' the language fields. When the dataset has no rows or the connector reports an error, the
    ''' newly constructed object is returned unfilled. The other methods here treat an ID of 0 as no
    ''' period.
    ''' </summary>
    Public Shared Function Populate_FMS_GL_Calendar(dtsDataset As DataSet, _
                                                    typConnection As clsConnectionVars, _
                                                    Optional ByVal lRow As Long = 0, _
                                                    Optional ByVal bBasicDetailsOnly As Boolean = False) As cls_FMS_GL_Calendar
        Dim typReturn As New cls_FMS_GL_Calendar

        Try
            ' The connector answers with a three-way value. False is the case that has rows to
            ' read, True means no rows, and Error means the connector failed and holds the
            ' exception returned by GetErrorException.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow must be a valid row index. An index past the last row throws before any
                    ' field is copied, and the Catch below reports it.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' CLng on a DBNull value throws an InvalidCastException, so ID, YearID and
                        ' every status column must be non-null. A null in any of them stops the
                        ' copy at that field, and the partly filled object is still returned after
                        ' the error is logged.
                        typReturn.ID = CLng(.Item("ID"))
                        typReturn.YearID = CLng(.Item("YearID"))
                        typReturn.GLPeriod = .Item("GLPeriod").ToString
                        ' Both dates may be DBNull and are skipped in that case, so the properties
                        ' keep whatever value a new cls_FMS_GL_Calendar starts with.
                        If Not IsDBNull(.Item("PeriodStartDate")) Then
                            typReturn.PeriodStartDate = CDate(.Item("PeriodStartDate"))
                        End If
                        If Not IsDBNull(.Item("PeriodEndDate")) Then
                            typReturn.PeriodEndDate = CDate(.Item("PeriodEndDate"))
                        End If
                        ' ToString turns a DBNull name into an empty string instead of throwing,
                        ' unlike the CLng conversions around it.
                        typReturn.PeriodName = .Item("PeriodName").ToString
                        typReturn.PeriodShortName = .Item("PeriodShortName").ToString
                        typReturn.PeriodStatusID = CLng(.Item("PeriodStatusID"))
                        typReturn.DebtorsReceiptsStatusID = CLng(.Item("DebtorsReceiptsStatusID"))
                        typReturn.DebtorsInvoicingStatusID = CLng(.Item("DebtorsInvoicingStatusID"))
                        typReturn.CreditorsInvoicesStatusID = CLng(.Item("CreditorsInvoicesStatusID"))
                        typReturn.CreditorsPaymentsStatusID = CLng(.Item("CreditorsPaymentsStatusID"))
                        typReturn.CreditorStatusID = CLng(.Item("CreditorStatusID"))
                        typReturn.DebtorStatusID = CLng(.Item("DebtorStatusID"))
                    End With
                ' No rows: typReturn goes back exactly as constructed.
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    ' A connector error is logged under this method's name, and the empty object
                    ' is still returned.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Constructs the FMS_GL_Calendar SQL (BASIC & ML)
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="sCondition">(Optional) Condition appended to the FMS_GL_Calendar SQL</param>
    ''' <returns>SQL String</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_FMS_GL_Calendar(ByVal typConnection As clsConnectionVars, _
                                                  Optional ByVal sCondition As String = "", _
                                                  Optional ByVal iTopRows As Integer = -1) As String
        ' The query is a derived table [TB] wrapped in an outer SELECT, so sCondition applies to
        ' the inner select's output columns. A WHERE or ORDER BY passed in can therefore name
        ' PeriodName and PeriodShortName by their aliases. sCondition is appended as given, so the
        ' caller must pass valid SQL that starts with its own WHERE keyword.
        Dim strReturnString As String = ""

        Try
            strReturnString += "  SELECT " & vbNewLine
            ' TOP is added only for a positive iTopRows, so the default -1, or 0, returns all
            ' rows. With iTopRows = 1 the text reads SELECT, a line break, TOP 1, then *.
            ' GetLastEOYPeriod and GetPreviousPeriod combine this with an ORDER BY in sCondition
            ' to pick a single neighbouring row.
            If iTopRows > 0 Then
                strReturnString += " TOP " & iTopRows
            End If
            strReturnString += "  * " & vbNewLine
            strReturnString += "  FROM " & vbNewLine
            strReturnString += "   ( " & vbNewLine
            strReturnString += "     SELECT " & vbNewLine

            '( Basic )
            strReturnString += "       C.[ID] " & vbNewLine
            strReturnString += "       , C.[YearID] " & vbNewLine
            strReturnString += "       , C.[GLPeriod] " & vbNewLine
            strReturnString += "       , C.[PeriodStartDate] " & vbNewLine
            strReturnString += "       , C.[PeriodEndDate] " & vbNewLine

            ' GetSQL_MLField supplies the select expression for a language-dependent column from
            ' the C and C_ML aliases, named by its last argument. The exact expression is decided
            ' in clsCommonFunctions.
            strReturnString += "       , " & clsCommonFunctions.GetSQL_MLField(typConnection, "PeriodName", "C", "C_ML", "PeriodName") & vbNewLine
            strReturnString += "       , " & clsCommonFunctions.GetSQL_MLField(typConnection, "PeriodShortName", "C", "C_ML", "PeriodShortName") & vbNewLine

            strReturnString += "       , C.[PeriodStatusID] " & vbNewLine
            strReturnString += "       , C.[DebtorsReceiptsStatusID] " & vbNewLine
            strReturnString += "       , C.[DebtorsInvoicingStatusID] " & vbNewLine
            strReturnString += "       , C.[CreditorsInvoicesStatusID] " & vbNewLine
            strReturnString += "       , C.[CreditorsPaymentsStatusID] " & vbNewLine
            strReturnString += "       , C.[CreditorStatusID] " & vbNewLine
            strReturnString += "       , C.[DebtorStatusID] " & vbNewLine

            strReturnString += "    FROM " & vbNewLine
            strReturnString += "    [FMS_GL_Calendar] [C] " & vbNewLine
            ' The LEFT JOIN keeps calendar rows that have no translation in the current language.
            ' The row count therefore matches FMS_GL_Calendar alone as long as there is at most
            ' one ML row per calendar ID and language.
            strReturnString += "    LEFT JOIN " & vbNewLine
            strReturnString += "    [FMS_GL_Calendar_ML] [C_ML] " & vbNewLine
            ' The language ID is read from the handler when the text is built, so SQL that is
            ' built once and reused after a language change still asks for the old language.
            strReturnString += "    ON ( C.ID = C_ML.FMS_GL_CalendarID AND C_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) " & vbNewLine

            'Create The Entire SQL from the Previouse Basic and ML SQL's
            strReturnString += "   ) AS [TB] " & vbNewLine
            ' sCondition follows the derived-table alias directly. With the default empty string
            ' the outer SELECT returns every period.
            strReturnString += "  " & sCondition & vbNewLine


        Catch ex As Exception
            ' On failure the method still returns runnable text: a call to LogCriticalError with
            ' this method's name. Callers that pass the result to GetDataSet therefore run that
            ' call instead of half-built SQL.
            strReturnString = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                        ex, _
                                        MsgBoxStyle.Critical)
        End Try

        Return strReturnString
    End Function

    ''' <summary>
    ''' Builds, without running it, the query that finds the GL period for dteDate. GetGLPeriod
    ''' executes it, and GetGLPeriodID builds the same condition inline. Without bOnlyOpen the
    ''' result is the period whose start and end dates enclose dteDate. With bOnlyOpen the
    ''' candidates are that period plus every later-starting one, kept only if the chosen status
    ''' column equals the open status, and the earliest start date wins.
    ''' </summary>
    Public Shared Function GetSQL_GetGLPeriod(ByVal dteDate As Date, ByVal bOnlyOpen As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal eStatusField_ForCheckingOpen As eGLPeriodStatusField = eGLPeriodStatusField.PeriodStatus) As String
        Dim sReturn As String = ""
        Try
            ' The open status value is read from the GL_PERIOD_STATUS parameter's NumField1. Val
            ' yields 0 for text that does not start with a number, so such a value would make the
            ' filter match status 0.
            Dim lOpenStatus As Long = CLng(Val(clsParamVar.GetValue(typConnection, "GL_PERIOD_STATUS", ReturnTypes.NumField1, eGL_Period_Status.OPEN)))
            With typConnection.dbcConnector
                Dim sCondition As String = "", sSQL As String = ""

                sCondition = " WHERE " & vbNewLine
                If bOnlyOpen = True Then
                    ' The opening double parenthesis is closed in the OR block below. Both If
                    ' blocks test the same flag, so the brackets always balance.
                    sCondition = sCondition & " ( (" & vbNewLine
                End If
                ' Both bounds are inclusive, so a date equal to a period's start or end date falls
                ' inside that period. Date2SQL formats the date as a literal for the connector's
                ' database.
                sCondition = sCondition & " [PeriodStartDate] <= " & .Date2SQL(dteDate) & vbNewLine
                sCondition = sCondition & " AND " & vbNewLine
                sCondition = sCondition & " [PeriodEndDate] >= " & .Date2SQL(dteDate) & vbNewLine
                If bOnlyOpen = True Then
                    ' Example with bOnlyOpen true: January is closed, February is open, and
                    ' dteDate is 15 January. January matches the date range but fails the status
                    ' test. February matches PeriodStartDate > date and is open, so TOP 1 by start
                    ' date returns February.
                    sCondition = sCondition & "  ) OR ( " & vbNewLine
                    sCondition = sCondition & " [PeriodStartDate] > " & .Date2SQL(dteDate) & vbNewLine
                    sCondition = sCondition & " ) ) " & vbNewLine
                    ' The status filter is added after the grouped OR, so it applies to both
                    ' branches. An enum value not listed here adds no status filter at all.
                    Select Case eStatusField_ForCheckingOpen
                        Case eGLPeriodStatusField.PeriodStatus
                            sCondition = sCondition & " AND [PeriodStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.DebtorsReceiptsStatus
                            sCondition = sCondition & " AND [DebtorsReceiptsStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.DebtorsInvoicingStatus
                            sCondition = sCondition & " AND [DebtorsInvoicingStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.CreditorsPaymentsStatus
                            sCondition = sCondition & " AND [CreditorsPaymentsStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.CreditorsInvoicesStatus
                            sCondition = sCondition & " AND [CreditorsInvoicesStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.CreditorStatus
                            sCondition = sCondition & " AND [CreditorStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.DebtorStatus
                            sCondition = sCondition & " AND [DebtorStatusID] = " & lOpenStatus & vbNewLine
                    End Select
                End If

                ' The builder's query is nested once more as [MAINTABLE], so the ORDER BY runs in
                ' the outer query where TOP 1 keeps the earliest start date. If two periods both
                ' enclose the date, the one starting first is returned.
                sSQL = " SELECT " & _
                    " TOP 1 " & _
                    " * " & _
                    " FROM " & _
                    " ( " & _
                    (GetSQL_FMS_GL_Calendar(typConnection, sCondition)) & _
                       " ) AS [MAINTABLE] " & _
                       " ORDER BY [PeriodStartDate] ASC "

                sReturn = sSQL
            End With
        Catch ex As Exception

            ' On failure sReturn stays empty, and callers receive the empty string.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Runs the same lookup as GetSQL_GetGLPeriod, but fills typPeriod with the whole period found
    ''' and returns True only when a row came back. The open status here comes from
    ''' prmParameters.GetParamID rather than clsParamVar.GetValue. The two lookups can disagree if
    ''' those sources give different numbers for the OPEN entry.
    ''' </summary>
    Public Shared Function GetGLPeriodID(ByVal dteDate As Date, ByRef typPeriod As cls_FMS_GL_Calendar, ByVal bOnlyOpen As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal eStatusField As eGLPeriodStatusField = eGLPeriodStatusField.PeriodStatus) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            ' typPeriod is replaced before any query runs. On no match or on error, the caller's
            ' variable holds a new empty period rather than its previous value.
            typPeriod = New cls_FMS_GL_Calendar

            Dim lOpenStatus As Long = CLng(typConnection.prmParameters.GetParamID("GL_PERIOD_STATUS", , eGL_Period_Status.OPEN))

            With typConnection.dbcConnector

                ' Same condition shape as in GetSQL_GetGLPeriod: an inclusive date range, widened
                ' to later periods and filtered on the chosen status column when bOnlyOpen is set.
                sCondition = " WHERE " & vbNewLine
                If bOnlyOpen = True Then
                    sCondition = sCondition & " ( (" & vbNewLine
                End If
                sCondition = sCondition & " [PeriodStartDate] <= " & .Date2SQL(dteDate) & vbNewLine
                sCondition = sCondition & " AND " & vbNewLine
                sCondition = sCondition & " [PeriodEndDate] >= " & .Date2SQL(dteDate) & vbNewLine
                If bOnlyOpen = True Then
                    sCondition = sCondition & "  ) OR ( " & vbNewLine
                    sCondition = sCondition & " [PeriodStartDate] > " & .Date2SQL(dteDate) & vbNewLine
                    sCondition = sCondition & " ) ) " & vbNewLine
                    Select Case eStatusField
                        Case eGLPeriodStatusField.PeriodStatus
                            sCondition = sCondition & " AND [PeriodStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.DebtorsReceiptsStatus
                            sCondition = sCondition & " AND [DebtorsReceiptsStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.DebtorsInvoicingStatus
                            sCondition = sCondition & " AND [DebtorsInvoicingStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.CreditorsPaymentsStatus
                            sCondition = sCondition & " AND [CreditorsPaymentsStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.CreditorsInvoicesStatus
                            sCondition = sCondition & " AND [CreditorsInvoicesStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.CreditorStatus
                            sCondition = sCondition & " AND [CreditorStatusID] = " & lOpenStatus & vbNewLine
                        Case eGLPeriodStatusField.DebtorStatus
                            sCondition = sCondition & " AND [DebtorStatusID] = " & lOpenStatus & vbNewLine
                    End Select
                End If


                sSQL = " SELECT "
                sSQL = sSQL & " TOP 1 "
                sSQL = sSQL & " * "
                sSQL = sSQL & " FROM "
                sSQL = sSQL & " ( "
                ' The builder is called without a TOP value. The single row comes from the outer
                ' TOP 1 and ORDER BY.
                sSQL = sSQL & (GetSQL_FMS_GL_Calendar(typConnection, sCondition))
                sSQL = sSQL & " ) AS [MAINTABLE] "
                sSQL = sSQL & " ORDER BY [PeriodStartDate] ASC "

                Dim dts As DataSet = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dts)
                    Case DBConnector.TrueFalseErrorType.False
                        ' Populate_FMS_GL_Calendar reads row 0 by default, which is the earliest
                        ' matching period after the outer ORDER BY.
                        typPeriod = Populate_FMS_GL_Calendar(dts, typConnection)
                        ' bReturn is set after the copy. A conversion failure inside
                        ' Populate_FMS_GL_Calendar is logged there and does not stop this flag
                        ' from becoming True.
                        bReturn = True
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException)
                End Select
            End With

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns only the GLPeriod text of the period found. The result is an empty string both when
    ''' no period matches and when the query fails, so callers cannot tell those cases apart from
    ''' the result.
    ''' </summary>
    Public Shared Function GetGLPeriod(ByVal dteDate As Date, ByVal bOnlyOpen As Boolean, ByVal typConnection As clsConnectionVars, Optional ByVal eStatusField_ForCheckingOpen As eGLPeriodStatusField = eGLPeriodStatusField.PeriodStatus) As String
        Dim sReturn As String = ""
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_GetGLPeriod(dteDate, bOnlyOpen, typConnection, eStatusField_ForCheckingOpen)

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            With typConnection.dbcConnector
                Select Case .DatasetIsEmpty(dts)
                    Case DBConnector.TrueFalseErrorType.False
                        ' Row 0 is the earliest match because of the ORDER BY built in
                        ' GetSQL_GetGLPeriod.
                        sReturn = dts.Tables(0).Rows(0)("GLPeriod").ToString
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException)
                End Select
            End With
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Returns glperiod last year
    ''' 1. If module 15 is installed
    '''    take GLPeriod - 1 year from the GLPeriod field
    ''' 2. If module 15 is NOT installed
    '''    add 15 days to store date and
    '''    remove one year from the result
    ''' </summary>
    ''' <param name="typGLPeriod"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>cls_FMS_GL_Calendar</returns>
    ''' <remarks>ref</remarks>
    Public Shared Function GetLastYearPeriod(ByVal typGLPeriod As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Calendar
        Dim typReturn As New cls_FMS_GL_Calendar

        Try
            ' A period with ID 0 is treated as no period and returns an empty result without
            ' querying.
            If typGLPeriod.ID = 0 Then Return New cls_FMS_GL_Calendar

            Dim sGLPeriod As String = "", sCondition As String = ""

            ' The GLPeriod code for the same period one year earlier is derived in one of two
            ' ways, chosen by whether the mod_Fin_GL module is installed.
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumLANTAVIAModules.mod_Fin_GL, typConnection) Then
                ' Subtraction binds tighter than &, so the numeric value of the first four
                ' characters, less one, is joined to the last two. GLPeriod "202403" gives 2023
                ' and "03", which makes "202303". This relies on a code whose first four
                ' characters are a year.
                sGLPeriod = Val(Left(typGLPeriod.GLPeriod, 4)) - 1 & Right(typGLPeriod.GLPeriod, 2)
            Else
                ' The year of the date fifteen days after the period start is used. A period
                ' starting 20 Dec 2023 gives 4 Jan 2024, so every "2024" in the GLPeriod text
                ' becomes "2023", because Replace changes all occurrences.
                Dim dteStoreDate As Date = typGLPeriod.PeriodStartDate.AddDays(15)
                sGLPeriod = typGLPeriod.GLPeriod.Replace(CStr(dteStoreDate.Year), CStr(dteStoreDate.Year - 1))
            End If
            ' Single quotes are doubled so the code forms a valid SQL string literal. The lookup
            ' itself is done by clsGL_Calendar.GetFMS_GL_Calendar.
            sCondition = " WHERE [GLPeriod] = '" & sGLPeriod.Replace("'", "''") & "'"
            typReturn = clsGL_Calendar.GetFMS_GL_Calendar(sCondition, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Get the last EOY GL Period (if found)
    ''' based on the given period
    ''' </summary>
    ''' <param name="typGLPeriod"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>cls_FMS_GL_Calendar</returns>
    ''' <remarks>ref</remarks>
    Public Shared Function GetLastEOYPeriod(ByVal typGLPeriod As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Calendar
        Dim typReturn As New cls_FMS_GL_Calendar

        Try
            If typGLPeriod.ID = 0 Then Return New cls_FMS_GL_Calendar

            Dim sGLPeriod As String = "", sSQL As String = ""

            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumLANTAVIAModules.mod_Fin_GL, typConnection) Then
                sGLPeriod = Val(Left(typGLPeriod.GLPeriod, 4)) - 1 & Right(typGLPeriod.GLPeriod, 2)
            Else
                Dim dteStoreDate As Date = typGLPeriod.PeriodStartDate.AddDays(15)
                typGLPeriod.GLPeriod.Replace(CStr(dteStoreDate.Year), CStr(dteStoreDate.Year - 1))
            End If
            ' Picks the row with the highest ID among all rows whose YearID is lower than the
            ' given period's. That row is the last period of the nearest earlier year only if IDs
            ' rise with dates. The ORDER BY lands after the derived table and works with the TOP
            ' passed on the next line.
            sSQL = " WHERE YearID < " & typGLPeriod.YearID & " Order by ID Desc "
            ' Passing 1 as iTopRows makes the outer SELECT return just that one row.
            sSQL = GetSQL_FMS_GL_Calendar(typConnection, sSQL, 1)

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            With typConnection.dbcConnector
                Select Case .DatasetIsEmpty(dts)
                    Case DBConnector.TrueFalseErrorType.False
                        ' When no earlier year exists, the empty period created at the start is
                        ' returned.
                        typReturn = Populate_FMS_GL_Calendar(dts, typConnection)
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException)
                End Select
            End With

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Returns the calendar row with the next lower ID than typGLPeriod, so "previous" here means
    ''' by ID, not by start date. The period with the lowest ID, or an input with ID 0, yields an
    ''' empty period.
    ''' </summary>
    Public Shared Function GetPreviousPeriod(ByVal typGLPeriod As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Calendar
        Dim typReturn As New cls_FMS_GL_Calendar

        Try
            If typGLPeriod.ID = 0 Then Return New cls_FMS_GL_Calendar

            Dim sCondition As String = "", sSQL As String = ""

            ' Example: for a period with ID 37, WHERE ID < 37 Order by ID Desc plus TOP 1 from the
            ' builder returns the row with ID 36. If 36 is absent, it returns the highest ID below
            ' 37.
            sCondition = " WHERE ID < " & typGLPeriod.ID & " Order by ID Desc "
            sSQL = GetSQL_FMS_GL_Calendar(typConnection, sCondition, 1)

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            With typConnection.dbcConnector
                Select Case .DatasetIsEmpty(dts)
                    Case DBConnector.TrueFalseErrorType.False
                        typReturn = Populate_FMS_GL_Calendar(dts, typConnection)
                    Case DBConnector.TrueFalseErrorType.True
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException)
                End Select
            End With

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Checks if there are any undistributed/updated Creditors Payment/Invoies/Journal transactions present in the system
    ''' </summary>
    ''' <param name="typGLPeriod">typGLPeriod</param>
    ''' <param name="typConnection">typConnection</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>ref</remarks>
    Public Shared Function IsCreditorsOKToClose(ByVal typGLPeriod As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As Boolean
        ' Runs three queries in order (payments, invoices, journals) for this period's ID. The
        ' first that returns any row shows its message with the GLPeriod code and returns False.
        ' The later checks are then skipped and only one message appears.
        Dim sSQL As String = ""
        Try
            'VALIDATE AGAINST ALL AP tables and raise an error (System close)
            'CHECK FOR ANY UNDISTRIBUTED PAYMENT
            sSQL = "SELECT [ID] FROM [FMS_CreditorPaymentsHeader] "
            sSQL = sSQL & " WHERE [GLPeriodID] = " & typGLPeriod.ID
            ' A payment blocks the close when its FolioNo is an empty string and IsDistributed is
            ' 0. A NULL FolioNo does not satisfy = ''.
            sSQL = sSQL & " AND [FolioNo] = '' "
            sSQL = sSQL & " AND [IsDistributed] = " & 0

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' An empty result is the passing case and falls through to the next check. A connector
            ' error also returns False after being logged, so a failed query does not let the
            ' period close.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("frmGLPeriodClose_11", MsgBoxStyle.Exclamation, typGLPeriod.GLPeriod)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
            End Select


            'CHECK FOR ANY UNDISTRIBUTED UPDATED INVOICES
            sSQL = "SELECT [ID] FROM [FMS_CreditorInvoice] "
            sSQL = sSQL & " WHERE [GLPeriodID] = " & typGLPeriod.ID
            ' Invoices, like the journals below, block only when updated (flag 1) but not yet
            ' distributed. Entries that are not updated do not stop the close.
            sSQL = sSQL & " AND [InvoiceUpdated] = " & 1
            sSQL = sSQL & " AND [IsDistributed] = " & 0

            dts = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("frmGLPeriodClose_12", MsgBoxStyle.Exclamation, typGLPeriod.GLPeriod)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
            End Select

            'CHECK FOR ANY UNDISTRIBUTED UPDATED JOURNAL TRANS
            sSQL = "SELECT [ID] FROM [FMS_CreditorJournal] "
            sSQL = sSQL & " WHERE [GLPeriodID] = " & typGLPeriod.ID
            sSQL = sSQL & " AND [JournalUpdated] = " & 1
            sSQL = sSQL & " AND [IsDistributed] = " & 0

            dts = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("frmGLPeriodClose_13", MsgBoxStyle.Exclamation, typGLPeriod.GLPeriod)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
            End Select
            ' Reached only when all three queries came back empty.
            Return True
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            ' Any exception also counts as not OK to close.
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Checks if there are any undistributed/updated transactions present in the system
    ''' </summary>
    ''' <param name="typGLPeriod">typGLPeriod</param>
    ''' <param name="typConnection">typConnection</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>ref</remarks>
    Public Shared Function IsDebtorsOKToClose(ByVal typGLPeriod As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As Boolean
        ' Same three-step pattern as IsCreditorsOKToClose, against the cash receipts, debtor
        ' invoice and debtor journal tables. Its messages are frmGLPeriodClose_14 to
        ' frmGLPeriodClose_16.
        Dim sSQL As String = ""
        Try
            'CHECK FOR ANY UNDISTRIBUTED RECEIPT
            sSQL = "SELECT [ID] FROM [FMS_CashReceiptsHeader] "
            sSQL = sSQL & " WHERE [GLPeriodID] = " & typGLPeriod.ID
            sSQL = sSQL & " AND [FolioNo] = '' "
            sSQL = sSQL & " AND [IsDistributed] = " & 0

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("frmGLPeriodClose_14", MsgBoxStyle.Exclamation, typGLPeriod.GLPeriod)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
            End Select


            'CHECK FOR ANY UNDISTRIBUTED UPDATED INVOICES
            sSQL = "SELECT [ID] FROM [FMS_InvoiceHeader] "
            sSQL = sSQL & " WHERE [GLPeriodID] = " & typGLPeriod.ID
            sSQL = sSQL & " AND [InvoiceUpdated] = " & 1
            sSQL = sSQL & " AND [IsDistributed] = " & 0

            dts = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("frmGLPeriodClose_15", MsgBoxStyle.Exclamation, typGLPeriod.GLPeriod)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
            End Select

            'CHECK FOR ANY UNDISTRIBUTED UPDATED JOURNAL TRANS
            sSQL = "SELECT [ID] FROM [FMS_DebtorJournal] "
            sSQL = sSQL & " WHERE [GLPeriodID] = " & typGLPeriod.ID
            sSQL = sSQL & " AND [JournalUpdated] = " & 1
            sSQL = sSQL & " AND [IsDistributed] = " & 0

            dts = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.False
                    typConnection.chlHandler.MLMsg_Handler("frmGLPeriodClose_16", MsgBoxStyle.Exclamation, typGLPeriod.GLPeriod)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
            End Select
            Return True
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a GL period may be closed by running every close check in a fixed order:
    ''' creditors, debtors, journal headers with a folio number, unposted and unapproved journals,
    ''' then child companies. Each check shows its own message, and the first False ends the chain,
    ''' so the user sees one reason at a time.
    ''' </summary>
    Public Shared Function IsOKToCloseGLPeriod(ByVal typGLPeriod As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""
        Try
            Dim dts As DataSet
            ' The approved review status ID is read before any check, from
            ' JOURNAL_REVIEW_PROCESS_STATUS. Only the unposted-journal query below uses it.
            Dim lReviewedStatus As Long = clsParamVar.GetID(typConnection, "JOURNAL_REVIEW_PROCESS_STATUS", eJournalReviewProcessStatus.Approved, ReturnTypes.NumField1)

            If IsCreditorsOKToClose(typGLPeriod, typConnection) = False Then Return False

            If IsDebtorsOKToClose(typGLPeriod, typConnection) = False Then Return False

            'CHECK FOR ANY JOURNAL TRANSACTIONS THAT HAVE A FOLIO NO
            sSQL = " SELECT [ID] FROM [FMS_JournalHeader] "
            ' FMS_JournalHeader names its period column GL_PeriodID, unlike the GLPeriodID used by
            ' the creditor and debtor tables.
            sSQL = sSQL & " WHERE [GL_PeriodID] = " & typGLPeriod.ID
            ' Rows with a NULL FolioNo do not satisfy <> '' and so do not block the close.
            sSQL = sSQL & " AND [FolioNo] <> '' "

            dts = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.True
                    'OK
                Case DBConnector.TrueFalseErrorType.False
                    'ERR
                    typConnection.chlHandler.MLMsg_Handler("frmGLPeriodClose_17", MsgBoxStyle.Exclamation, typGLPeriod.GLPeriod)
                    Return False
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
            End Select

            'CHECK FOR ANY UNPOSTED AND UNREVIEWED JOURNAL TRANSACTIONS
            sSQL = " SELECT [ID] FROM [FMS_JournalHeader] "
            sSQL = sSQL & " WHERE [GL_PeriodID] = " & typGLPeriod.ID
            ' A journal blocks the close only when it is both unposted (PostedByID 0) and not in
            ' the approved review status. An approved but unposted journal lets the period close.
            sSQL = sSQL & " AND [PostedByID] = 0 AND [ReviewProcessStatusID] <> " & lReviewedStatus

            dts = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.True
                    'OK
                Case DBConnector.TrueFalseErrorType.False
                    'ERR
                    typConnection.chlHandler.MLMsg_Handler("frmGLPeriodClose_18", MsgBoxStyle.Exclamation, typGLPeriod.GLPeriod)
                    Return False
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException)
                    Return False
            End Select

            ' The child-company check runs last, only after every local database check has passed.
            If IsChildCompaniesClosed(typGLPeriod, typConnection) = False Then Return False

            'IF NOT WE CAN CLOSE!
            Return True
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True at once for a company without children. Otherwise it asks the server interface
    ''' whether the period may be closed, and turns each non-OK answer into a message that names the
    ''' child code from the result.
    ''' </summary>
    Public Shared Function IsChildCompaniesClosed(ByVal typGLPeriod As cls_FMS_GL_Calendar, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""

        Try

            If clsCompanyChild.HasChildren(typConnection) = False Then
                'Has no children
                Return True
            End If

            Dim iRes As SystemPublicInterface.cls_IsOkToClosePeriod_Result
            ' The request carries sysInfo.DatabaseCode and the GLPeriod code, not the period's ID.
            iRes = typConnection.chlHandler.ServerInterface.IsOkClosePeriod(sysInfo.DatabaseCode, _
                                                                            typGLPeriod.GLPeriod)
            If iRes.Result = SystemPublicInterface.EnumIsOkToClosePeriod.OK Then
                Return True
            Else

                ' Only the three listed results show a message. Any other non-OK value returns
                ' False without one.
                Select Case iRes.Result
                    Case SystemPublicInterface.EnumIsOkToClosePeriod.GLPeriodOpen
                        'Child has GL Period unopen!
                        typConnection.chlHandler.MLMsg_Handler("frmGLPeriodClose_21", MsgBoxStyle.Exclamation, iRes.ChildCode, typGLPeriod.GLPeriod)
                    Case SystemPublicInterface.EnumIsOkToClosePeriod.NoJournals
                        'Child has no Journals
                        typConnection.chlHandler.MLMsg_Handler("frmGLPeriodClose_22", MsgBoxStyle.Exclamation, iRes.ChildCode, typGLPeriod.GLPeriod)
                    Case SystemPublicInterface.EnumIsOkToClosePeriod.NotOK
                        'Generic Error
                        typConnection.chlHandler.MLMsg_Handler("frmGLPeriodClose_23", MsgBoxStyle.Exclamation, iRes.ChildCode, iRes.Reason)
                End Select

                Return False
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            Return False
        End Try
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Set by Dispose so that repeated calls do nothing more. The class holds no resources, so
    ''' there is nothing else to release.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
End Class
