' Shared helpers for a Windows Forms data application: record locking, DataRow comparison, grid
' selection and totals, building SQL WHERE fragments, yes/no conversion, and date and number
' formatting. The lock path starts in PopulateRecordLock, which fills a cls_RecordLock.
' CanObtainLock and ObtainRecordLock test that lock with clsRecordLock.CheckLock, ObtainRecordLock
' then calls LockRecord, and StillHaveLock re-checks a held lock later. The condition builders
' each return a fragment or an empty string, and GenerateListOfConditionsWithAnds drops the blanks
' and joins the rest with AND. Most methods take clsConnectionVars only to pass exceptions to
' chlHandler.Err_Handler, and then return their default result.
Option Explicit On

Imports Microsoft.VisualBasic.CompilerServices
Imports ICSGrid

Partial Public Class clsCommonFunctions

    ''' <summary>
    ''' Character class matching any character outside printable ASCII, the U+0100 to U+FFFE range,
    ''' line feed, carriage return and tab, so characters from U+0080 to U+00FF count as matches
    ''' too.
    ''' </summary>
    Private Const BAD_CHAR_REGEX As String = "[^\u0020-\u007E\u0100-\uFFFE\u000A\u000D\u0009]"

    Private Shared _sMinNumber As String = ""

    Private Shared _sLastUpdatedTooltip As String = String.Empty
    Private Shared _sLastUpdatedOnlyTooltip As String = String.Empty
    Private Shared _sLastUpdatedEnteredOnlyTooltip As String = String.Empty
    Public Shared Function GetCentreLocationForDialogBoxOnParent(typParent As ContainerControl, typChild As ContainerControl, typConnection As clsConnectionVars) As Point
        GetCentreLocationForDialogBoxOnParent = New Drawing.Point
        Try
            ' X is half the parent width minus half the child width, plus the extra width of the
            ' parent's form; Y is half the form height minus half the child height. Example:
            ' parent 800, child 200 and form 1000 wide give 400 - 100 + 200 = 500. Form height 600
            ' and child height 150 give 300 - 75 = 225. The Double results are converted
            ' implicitly to Point's Integer arguments.
            GetCentreLocationForDialogBoxOnParent = New Drawing.Point((0.5 * typParent.Width -
                                                                        0.5 * typChild.Width +
                                                                        (typParent.ParentForm.Width - typParent.Width)),
                                                                      0.5 * typParent.ParentForm.Height - 0.5 * typChild.Height)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function


    Public Shared Function GetServerDate(ByVal typConnection As clsConnectionVars) As Date
        Try
            ' Asks the database server for its own clock with SELECT GETDATE() and takes the first
            ' cell of the first row. If this fails, the function returns the default Date value,
            ' since nothing is assigned.
            GetServerDate = CDate(typConnection.dbcConnector.GetDataSet("SELECT GETDATE()").Tables(0).Rows(0).Item(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function StillHaveLock(ByVal typRecordLock As cls_RecordLock, ByVal typConnection As clsConnectionVars) As Boolean
        'Purpose: Checks that the record is still locked because...
        '         May need to refresh lock and we need to be certain that someone else
        '         hasn't requested the record while we were not looking
        StillHaveLock = False
        Try
            ' Only an exact True result counts as still locked; False and the error value both
            ' show the stdNotLockedError message and leave the result False.
            If clsRecordLock.CheckLock(typRecordLock, True, typConnection) <> DBConnector.TrueFalseErrorType.True Then
                typConnection.chlHandler.MLMsg_Handler("stdNotLockedError", MsgBoxStyle.Exclamation)
            Else
                StillHaveLock = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function CanObtainLock(ByVal lReferenceID As Long,
                                         ByVal sReferenceCode As String,
                                         ByVal lLockTypeID As Long,
                                         ByVal typConnection As clsConnectionVars,
                                         Optional ByVal sLockType As String = "") As Boolean

        Dim sLockedBy As String = ""

        CanObtainLock = False
        Try
            ' The record is free only when CheckLock reports False. sLockedBy goes to CheckLock
            ' here and is then shown in the message. No user ID is passed, so the lock object
            ' carries UserID 0.
            CanObtainLock = (clsRecordLock.CheckLock(PopulateRecordLock(lReferenceID, lLockTypeID, sReferenceCode, typConnection), False, typConnection, sLockedBy) = DBConnector.TrueFalseErrorType.False)
            If CanObtainLock = False Then
                'Not available for editing
                If sLockType <> "" Then
                    typConnection.chlHandler.MLMsg_Handler("stdRecordLocked_2", MsgBoxStyle.Exclamation, {sLockType, sReferenceCode, sLockedBy})
                Else
                    typConnection.chlHandler.MLMsg_Handler("stdrecordlocked", MsgBoxStyle.Exclamation, {sLockedBy})
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function ObtainRecordLock(ByVal lReferenceID As Long,
                                            ByVal sReferenceCode As String,
                                            ByVal lUserID As Long,
                                            ByVal lLockTypeID As Long,
                                            ByVal typConnection As clsConnectionVars) As cls_RecordLock
        Dim bOK As Boolean = False
        Dim sLockedBy As String = ""
        Dim typLock As cls_RecordLock = Nothing

        ObtainRecordLock = Nothing
        Try
            ' Unlike the lock built in CanObtainLock, this one carries the caller's user ID, so
            ' LockRecord stores who holds it.
            typLock = PopulateRecordLock(lReferenceID, lLockTypeID, sReferenceCode, typConnection, lUserID)
            ' Locking goes ahead only when the check reports False; a True or error result both
            ' lead to the locked message.
            bOK = (clsRecordLock.CheckLock(typLock, False, typConnection, sLockedBy) = DBConnector.TrueFalseErrorType.False)
            'Check the lock and get the lock number if an error etc.
            'Make sure that no-one else has the lock
            If bOK = True Then
                bOK = clsRecordLock.LockRecord(typLock, typConnection)
            Else
                'Not available for editing
                typConnection.chlHandler.MLMsg_Handler("stdRecordLocked", MsgBoxStyle.Exclamation, {sLockedBy})
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        ' On failure the caller gets a new, unfilled cls_RecordLock instead of Nothing, so the
        ' result is never Nothing and callers must look at its contents to tell success from
        ' failure.
        If bOK = False Then
            Return New cls_RecordLock
        Else
            Return typLock
        End If
    End Function

    Private Shared Function PopulateRecordLock(ByVal lReferenceID As Long,
                                               ByVal lLockTypeID As Long,
                                               ByVal sReference As String,
                                               ByVal typConnection As clsConnectionVars,
                                               Optional ByVal lUserID As Long = 0) As cls_RecordLock
        'Purpose: Fills a record lock object ready for locking / unlocking
        PopulateRecordLock = New cls_RecordLock
        Try
            PopulateRecordLock.RefTypeID = lLockTypeID
            PopulateRecordLock.ReferenceID = lReferenceID
            PopulateRecordLock.UserID = lUserID
            PopulateRecordLock.ReferenceCode = sReference
            ' WhenSet is taken from the local machine clock, not from GetServerDate.
            PopulateRecordLock.WhenSet = Now()
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

#Region "Data Comparison Functions"
    Public Shared Function FieldsAreIdenticalMultiRow(ByVal dtrRow1() As DataRow, ByVal sColumn1 As String, ByVal dtrRow2() As DataRow, ByVal sColumn2 As String, ByVal typConnection As clsConnectionVars, Optional ByRef lChangedRecordNumber As Long = 0) As Boolean
        FieldsAreIdenticalMultiRow = False
        Try
            ' Arrays of different lengths are never identical. Two empty arrays are identical, and
            ' lChangedRecordNumber is left untouched in that case.
            If dtrRow1.Length <> dtrRow2.Length Then Exit Function
            If dtrRow1.Length = 0 AndAlso dtrRow2.Length = 0 Then
                FieldsAreIdenticalMultiRow = True
                Exit Function
            End If

            ' Rows are paired by index, so both arrays must be in the same order. The loop stops
            ' at the first pair that differs and reports its zero-based index. Example: if rows 0
            ' and 1 match and row 2 differs, the result is False and lChangedRecordNumber is 2.
            For i As Integer = 0 To dtrRow1.Count - 1
                FieldsAreIdenticalMultiRow = FieldsAreIdentical(dtrRow1(i), sColumn1, dtrRow2(i), sColumn2, typConnection)
                If FieldsAreIdenticalMultiRow = False Then
                    lChangedRecordNumber = i
                    Exit Function
                End If
            Next
        Catch ex As Exception
            FieldsAreIdenticalMultiRow = False
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
    Public Shared Function FieldsAreIdentical(ByVal dtrRow1 As DataRow, ByVal sColumn1 As String, ByVal dtrRow2 As DataRow, ByVal sColumn2 As String, ByVal typConnection As clsConnectionVars) As Boolean
        'Purpose: Function returns whether two data rows containing strings are identical
        FieldsAreIdentical = False
        Try
            ' Two DBNull values count as equal, and a single DBNull against a value counts as
            ' different. This check must come before the = comparison, which is not meant for
            ' DBNull.
            If IsDBNull(dtrRow1.Item(sColumn1)) OrElse IsDBNull(dtrRow2.Item(sColumn2)) Then
                FieldsAreIdentical = (IsDBNull(dtrRow1.Item(sColumn1)) AndAlso IsDBNull(dtrRow2.Item(sColumn2)))
            Else
                ' With Option Strict off, Object = Object is resolved at run time according to the
                ' values' actual types.
                FieldsAreIdentical = (dtrRow1.Item(sColumn1) = dtrRow2.Item(sColumn2))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

#End Region

    

#Region "ICS Grid Related"
    Public Shared Function GetArrayOfDataRowsFromXtraDBGridView(ByRef gdvView As XtraDBGridView, ByVal typConnection As clsConnectionVars, Optional ByVal sFilter As String = "", Optional ByVal sSort As String = "") As DataRow()
        'Purpose:   To return a subset of datarows from an XtraDBGridView control, optionally supplying a filter to use
        GetArrayOfDataRowsFromXtraDBGridView = {}
        Try
            ' Select runs on the DataTable behind the view, not on the rows the grid shows. An
            ' empty filter returns every row of the table, and sSort orders them. On error the
            ' result stays an empty array.
            GetArrayOfDataRowsFromXtraDBGridView = CType(gdvView.DataController.DataSource.Table, DataTable).Select(sFilter, sSort)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function CalculateTotalForSelectedCheckboxes(ByVal bFormLoaded As Boolean, ByVal dgListing As DBGrid, ByVal sFormat As String, ByVal sCheckboxColumnName As String, ByVal sToAddColumnName As String, ByVal typConnection As clsConnectionVars) As Decimal
        CalculateTotalForSelectedCheckboxes = 0D
        Try
            ' Before the form has loaded, the total stays 0.
            If bFormLoaded = True Then
                Dim decTotalValue As Decimal = 0D
                With dgListing
                    For i As Integer = 0 To CType(.Rows_Count - 1, Integer)
                        ' Rows whose ID cell is DBNull are skipped, for example a blank new row.
                        If Not IsDBNull(CType(dgListing, DataGrid).Item(i, CType(dgListing, DBGrid).ColIndex("ID"))) Then
                            ' If the checkbox column does not exist, ColIndex returns a negative
                            ' number and every row with an ID is added. Otherwise only ticked rows
                            ' are added.
                            If .ColIndex(sCheckboxColumnName) < 0 OrElse CType(dgListing, DataGrid).Item(i, CType(dgListing, DBGrid).ColIndex(sCheckboxColumnName)) = True Then
                                decTotalValue += gcmlFunction.GetValue(CType(dgListing, DataGrid).Item(i, CType(dgListing, DBGrid).ColIndex(sToAddColumnName)).ToString, -1)
                            End If
                        End If
                    Next i
                    ' The sum is passed through FormatNumber with sFormat as a Double, and that
                    ' result is what the function returns.
                    CalculateTotalForSelectedCheckboxes = typConnection.mlpProcessor.FormatNumber(Convert.ToDouble(decTotalValue), sFormat)
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Sub SelectRowsByRowNumber(ByVal lstRowsToSelect As ArrayList, ByRef dtvView As XtraDBGridView, ByVal typConnection As clsConnectionVars, Optional iOffSet As Integer = 0)
        'Purpose: Selects the rows of the view whose row numbers are in the list, shifted by an optional offset
        Try
            ' Any earlier selection is cleared, so afterwards only the listed rows are selected.
            dtvView.ClearSelection()
            For Each iRow As Integer In lstRowsToSelect
                ' Row numbers that fall past the last row after the offset is added are skipped.
                ' Example: with RowCount 10 and offset 2, row 8 becomes 10, which is greater than
                ' 9, so it is not selected.
                If iRow + iOffSet <= dtvView.RowCount - 1 Then
                    dtvView.SelectRow(iRow + iOffSet)
                End If
            Next iRow
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    Public Shared Function GetSQLStatus(ByVal checkedCollection As System.Windows.Forms.CheckedListBox.CheckedItemCollection, ByVal sStatusTableAlias As String, ByVal sStatusTableColumnName As String, ByVal sCheckCollectionColumn As String, ByVal typConnection As clsConnectionVars, Optional ByVal sNothingSelectValue As String = "-999") As String
        GetSQLStatus = String.Empty
        Try
            Dim sStatusCodeList As String = String.Empty
            sStatusCodeList = BuildSQLStatusList(checkedCollection, sCheckCollectionColumn, typConnection)
            ' Column names are wrapped in brackets; the alias prefix is added only when one is
            ' given. Example: alias s, column StatusID and codes 1 and 3 give " [s].[StatusID]
            ' IN(1, 3)".
            If sStatusTableAlias <> "" Then
                GetSQLStatus = " [" & sStatusTableAlias & "].[" & sStatusTableColumnName & "] "
            Else
                GetSQLStatus = " [" & sStatusTableColumnName & "] "
            End If
            ' With nothing ticked, the column is compared to sNothingSelectValue, giving "
            ' [StatusID] =-999" by default, instead of producing an empty IN list. The codes here
            ' are inserted without Str2SQL encoding.
            If checkedCollection.Count > 0 Then
                GetSQLStatus &= "IN(" & sStatusCodeList & ")"
            Else
                GetSQLStatus &= "=" & sNothingSelectValue
            End If
        Catch ex As Exception
            GetSQLStatus = ""
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
    Public Shared Function BuildSQLStatusListWithInClause(ByVal checkedCollection As System.Windows.Forms.CheckedListBox.CheckedItemCollection, ByVal sCheckedCollectionField As String, ByVal sDataBaseFieldName As String, ByVal typConnection As clsConnectionVars, Optional ByVal bSQLEncode As Boolean = False) As String
        'Purpose: Joins together the code for the status as part of IN in SQL Where clause.  Caters for empty or full statuses selected
        BuildSQLStatusListWithInClause = String.Empty
        Try

            Dim sStatusList As String = BuildSQLStatusList(checkedCollection, sCheckedCollectionField, typConnection, bSQLEncode)
            ' An empty list gives an empty string rather than a bare "IN ( )", so
            ' GenerateListOfConditionsWithAnds drops it when joining.
            If sStatusList <> "" Then
                BuildSQLStatusListWithInClause &= sDataBaseFieldName & " IN ( " & sStatusList & ")"
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function BuildSQLStatusList(ByVal checkedCollection As System.Windows.Forms.CheckedListBox.CheckedItemCollection, ByVal sCheckedCollectionField As String, ByVal typConnection As clsConnectionVars, Optional ByVal bSQLEncode As Boolean = False) As String
        'Purpose: Joins together the code for the status in IN in SQL where clause
        BuildSQLStatusList = String.Empty
        Try
            Dim drvStatuses As System.Data.DataRowView
            ' Each checked item is treated as a DataRowView, and the chosen field is read from it.
            ' Items that are not DataRowViews make the cast fail, and the result is then an empty
            ' string.
            For Each drvStatuses In checkedCollection
                ' A separator is added before every item except the first. Example: codes 1, 3 and
                ' 7 give "1, 3, 7".
                If BuildSQLStatusList <> "" Then BuildSQLStatusList &= ", "
                Dim sStatus As String = drvStatuses.Item(sCheckedCollectionField)
                ' Values pass through Str2SQL only when bSQLEncode is set, which suits text codes.
                ' Numeric codes are joined as they stand.
                If bSQLEncode = True Then
                    sStatus = typConnection.dbcConnector.Str2SQL(sStatus)
                End If
                BuildSQLStatusList &= sStatus
            Next

        Catch ex As Exception
            BuildSQLStatusList = ""
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
    Public Shared Function BuildSQLTextBoxCondition(ByVal txtTextBox As AdvancedTextBox.AdvancedTextBox, ByVal dbField As String, ByVal typConnection As clsConnectionVars) As String

        BuildSQLTextBoxCondition = String.Empty
        Try
            ' An ID of 0 gives an empty condition. Otherwise the result is, for example, "dbField
            ' = 42".
            If txtTextBox.ID <> 0 Then
                BuildSQLTextBoxCondition = dbField & " = " & CType(txtTextBox.ID, String)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
#End Region


#Region "Advanced Search Helper Functions"

    Public Shared Function GenerateListOfConditionsWithAnds(ByVal lstConditions As List(Of String), ByVal typConnection As clsConnectionVars) As String
        GenerateListOfConditionsWithAnds = String.Empty
        Try
            ' Blank entries are removed from the caller's own list, so the list the caller passed
            ' in is changed. Nothing entries are removed too, because Nothing equals String.Empty
            ' in a VB string comparison.
            lstConditions.RemoveAll(AddressOf StringEqualsBlank)

            ' Each condition is followed by a space, and " AND " goes between conditions. Example:
            ' {"A=1", "", "B=2"} gives "A=1  AND B=2 ". An empty or all-blank list gives "".
            For i As Integer = 0 To lstConditions.Count - 1
                If i <> 0 Then
                    GenerateListOfConditionsWithAnds &= " AND "
                End If
                GenerateListOfConditionsWithAnds &= lstConditions(i) & " "
            Next
        Catch ex As Exception
            GenerateListOfConditionsWithAnds = ""
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Private Shared Function StringEqualsBlank(sString As String) As Boolean
        ' Starts as True, so an entry that somehow throws during the comparison is treated as
        ' blank and removed.
        StringEqualsBlank = True
        Try
            StringEqualsBlank = (sString = String.Empty)
        Catch ex As Exception

        End Try
    End Function

#End Region

#Region "Yes / No Functions"
    Public Shared Function DetermineYesNo(ByVal sValue As String, ByVal typConnection As clsConnectionVars) As DBConnector.YesNoType
        Try
            ' Val reads only the leading number, so "1abc" reads as 1 and text that does not start
            ' with a number reads as 0. The value counts as Yes only when it equals NumField1 of
            ' entry 1 in the YESNO parameter list.
            If Val(sValue) = clsParamVar.GetID(typConnection, "YESNO", 1, ManageParameters.ReturnTypes.NumField1) Then
                DetermineYesNo = DBConnector.YesNoType.Yes
            Else
                DetermineYesNo = DBConnector.YesNoType.No
            End If
            ' Leaves the function here so the No default below is reached only after an exception.
            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        DetermineYesNo = DBConnector.YesNoType.No
    End Function

    Public Shared Function DetermineYesNoFromBoolean(ByVal bBooleanYesNo As Boolean, ByVal typConnection As clsConnectionVars) As DBConnector.YesNoType
        Try
            If bBooleanYesNo = True Then
                DetermineYesNoFromBoolean = DBConnector.YesNoType.Yes
            Else
                DetermineYesNoFromBoolean = DBConnector.YesNoType.No
            End If
            Exit Function
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        DetermineYesNoFromBoolean = DBConnector.YesNoType.No
    End Function

    Public Shared Function DetermineYesNoBoolean(ByVal sValue As String, ByVal typConnection As clsConnectionVars) As Boolean
        DetermineYesNoBoolean = False
        Try
            DetermineYesNoBoolean = (DetermineYesNo(sValue, typConnection) = DBConnector.YesNoType.Yes)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function DetermineYesNoFromInteger(ByVal iValue As Integer, ByVal typConnection As clsConnectionVars) As DBConnector.YesNoType
        DetermineYesNoFromInteger = 0
        Try
            ' Only exactly 1 maps to Yes; every other integer, including negative ones, maps to
            ' No.
            If iValue = 1 Then
                DetermineYesNoFromInteger = DBConnector.YesNoType.Yes
            Else
                DetermineYesNoFromInteger = DBConnector.YesNoType.No
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
#End Region

    Public Shared Function DateLessThan(ByVal dtp1 As Date, ByVal dtp2 As Date, ByVal typConnection As clsConnectionVars, Optional ByVal dTest As DateInterval = DateInterval.Minute) As Boolean
        DateLessThan = False
        Try
            ' In minute mode, the seconds are removed from both values, so two times within the
            ' same minute give a difference of 0 and the result is False. Milliseconds are not
            ' removed.
            If dTest = DateInterval.Minute Then
                dtp1 = dtp1.AddSeconds(-1 * dtp1.Second)
                dtp2 = dtp2.AddSeconds(-1 * dtp2.Second)
            End If

            ' DateDiff counts dtp2 minus dtp1 in the chosen unit, so the result is True only when
            ' dtp2 lies at least one unit before dtp1.
            If DateDiff(dTest, dtp1, dtp2) < 0 Then
                DateLessThan = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

#Region "Day Formatters"
    Public Shared Function DateStartofDay(ByVal dte1 As Date, typConnection As clsConnectionVars) As Date
        Try
            Return New Date(dte1.Year, dte1.Month, dte1.Day, 0, 0, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return Nothing
    End Function
    Public Shared Function DateEndofDay(ByVal dte1 As Date, typConnection As clsConnectionVars) As Date
        Try
            ' The end of day stops at 23:59:59 with no milliseconds, so a time later within that
            ' last second compares greater than this value.
            Return New Date(dte1.Year, dte1.Month, dte1.Day, 23, 59, 59)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return Nothing
    End Function

#End Region

#Region "Date Format Functions"
    Public Shared Function GetDateFormat(ByVal dteDate As DateTime, ByVal typConnection As clsConnectionVars, Optional ByVal sFormat As String = "ddMMyy") As String
        GetDateFormat = ""
        Try
            ' The default mask ddMMyy gives six digits with no separators: day, month and
            ' two-digit year.
            GetDateFormat = Format(dteDate, sFormat)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    Public Shared Function ConvertDateToBlankIfNewDateOrFormattedToFormatStringOtherWise(ByVal dteDate As DateTime, ByVal typConnection As clsConnectionVars, Optional ByVal sFormat As String = "dd/MM/yyyy") As String
        ConvertDateToBlankIfNewDateOrFormattedToFormatStringOtherWise = ""
        Try
            ' CDate(Nothing) is Date.MinValue, the value of an unset Date, so unset dates become
            ' an empty string instead of the year 0001.
            If dteDate <> CDate(Nothing) Then
                ConvertDateToBlankIfNewDateOrFormattedToFormatStringOtherWise = GetDateFormat(dteDate, typConnection, sFormat)
            Else
                ConvertDateToBlankIfNewDateOrFormattedToFormatStringOtherWise = ""
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
#End Region

    Public Shared Function AddWorkingDays(ByVal dteDate As Date, ByVal iDaysToAdd As Integer, Optional ByVal iNumWorkingDays As Integer = 5) As Date
        'Purpose: Add the appropriate number of working days to the date
        Dim dteWorkingDate As Date = dteDate
        ' Whole weeks of working days become blocks of 7 calendar days, and the leftover working
        ' days are added on top. Example: starting on a Wednesday (DayOfWeek 3), adding 7 days
        ' jumps one week to the next Wednesday, and 3 + 2 = 5 does not exceed 5, so the result is
        ' that Friday. From a Thursday, 4 + 2 = 6, so 2 more days are added and the result is the
        ' following Monday. Mod runs before the zero check, so iNumWorkingDays of 0 throws, and
        ' with no Try the exception reaches the caller.
        Dim iDaysExtra As Integer = iDaysToAdd Mod iNumWorkingDays
        If iDaysToAdd = 0 Then
            Return dteWorkingDate
        End If
        dteWorkingDate = dteWorkingDate.AddDays(Int(iDaysToAdd / iNumWorkingDays) * 7)
        ' DayOfWeek counts from Sunday as 0, so passing the working-day count means the leftover
        ' days cross a weekend, and 2 extra days are added to skip it.
        If dteWorkingDate.DayOfWeek + iDaysExtra > iNumWorkingDays Then
            iDaysExtra += 2
        End If
        dteWorkingDate = dteWorkingDate.AddDays(iDaysExtra)
        Return dteWorkingDate
    End Function

    Public Shared Function GetIntervalDate(ByVal dteFromDate As Date, ByVal iInterval As EnumIntervalType, ByVal iIntervalMultiple As Integer, ByVal typConnection As clsConnectionVars) As Date
        Try
            Select Case iInterval
                Case EnumIntervalType.Day
                    Return dteFromDate.AddDays(iIntervalMultiple)
                Case EnumIntervalType.Week
                    Return dteFromDate.AddDays(7 * iIntervalMultiple)
                Case EnumIntervalType.Month
                    ' AddMonths and AddYears clamp to the last day of the target month, so day 31
                    ' plus one month lands on the last day of a shorter month.
                    Return dteFromDate.AddMonths(iIntervalMultiple)
                Case EnumIntervalType.Year
                    Return dteFromDate.AddYears(iIntervalMultiple)
                ' An interval type not listed here returns the start date unchanged.
                Case Else
                    Return dteFromDate
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
            Return dteFromDate
        End Try
    End Function

    Public Shared Function GetNumberFormat(ByVal decNumber As Decimal,
                                           ByVal iDigits As Integer,
                                           ByVal iDecimals As Integer,
                                           ByVal typConnection As clsConnectionVars,
                                           Optional ByVal bShowPoint As Boolean = True) As String
        GetNumberFormat = ""
        Try
            Dim sMask As String = ""
            ' One 0 is added per whole digit, so the number is zero-padded to at least that width.
            ' Example: iDigits 3 and iDecimals 2 give the mask 000.00, and 5.678 formats as
            ' 005.68.
            For i As Integer = 1 To iDigits
                sMask &= "0"
            Next
            If iDecimals > 0 Then
                sMask &= "."
                For j As Integer = 1 To iDecimals
                    sMask &= "0"
                Next
            End If
            GetNumberFormat = Format(decNumber, sMask)
            ' Removing the point keeps the implied decimals. Example: 005.68 becomes 00568.
            If Not bShowPoint Then
                GetNumberFormat = Replace(GetNumberFormat, ".", "")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function
End Class
