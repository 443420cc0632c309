' Reads, writes and posts manual BAS entries in the FMS_BAS_ManualEntry table by building SQL text
' and running it through the connection's DBConnector. The GetSQL_* functions only build
' statements. The Insert, Update and Get functions execute them, and Populate_FMS_BAS_ManualEntry
' turns a result row into a cls_FMS_BAS_ManualEntry. SaveManualBAS is the posting path: it expands
' the entry into one or two BAS detail records, then sends the entry insert and the detail inserts
' as one batch, linked through a SQL variable that holds the new identity. Every function reports
' exceptions through typConnection.chlHandler.Err_Handler and returns its default or partial
' result instead of rethrowing.
Imports CommonLibrary
Imports System.Globalization

Public Class clsManualBAS

    ''' <summary>
    ''' Returns a new entry filled from row lRow of the first table. When the dataset is empty (the
    ''' True case has no branch) or on error, the unfilled object comes back, so the result alone
    ''' does not tell "not found" apart from a failure.
    ''' </summary>
    Public Shared Function Populate_FMS_BAS_ManualEntry(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_BAS_ManualEntry

        Dim typFMS_BAS_ManualEntry As New cls_FMS_BAS_ManualEntry
        Dim dtrDataRow As DataRow

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' CInt narrows the Long index. A row number beyond the table raises an
                    ' exception that the Catch reports, and the entry is returned blank.
                    dtrDataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With typFMS_BAS_ManualEntry
                        ' Numeric and ID columns are converted with no DBNull check, so a null in
                        ' any of them throws and the entry keeps only the fields set before it.
                        ' ToString turns a null in a string column into an empty string.
                        .ID = CLng(dtrDataRow.Item("ID"))
                        .BASPeriodID = CLng(dtrDataRow.Item("BASPeriodID"))
                        .BASCategoryID = CLng(dtrDataRow.Item("BASCategoryID"))
                        .BASNo = dtrDataRow.Item("BASNo").ToString
                        .DocTypeID = CLng(dtrDataRow.Item("DocTypeID"))
                        .DocNo = dtrDataRow.Item("DocNo").ToString
                        ' Only the three date columns are null-checked; a null leaves that field
                        ' at Date's default value.
                        If Not IsDBNull(dtrDataRow.Item("DocDate")) Then .DocDate = CDate(dtrDataRow.Item("DocDate"))
                        .RefCode = dtrDataRow.Item("RefCode").ToString
                        .RefName = dtrDataRow.Item("RefName").ToString
                        .ABNNo = dtrDataRow.Item("ABNNo").ToString
                        .Description = dtrDataRow.Item("Description").ToString
                        .GrossAmount = CDbl(dtrDataRow.Item("GrossAmount"))
                        .NetAmount = CDbl(dtrDataRow.Item("NetAmount"))
                        .GSTAmount = CDbl(dtrDataRow.Item("GSTAmount"))
                        .GSTFreeAmount = CDbl(dtrDataRow.Item("GSTFreeAmount"))
                        .CreatedByUserID = CLng(dtrDataRow.Item("CreatedByUserID"))
                        If Not IsDBNull(dtrDataRow.Item("CreatedDate")) Then .CreatedDate = CDate(dtrDataRow.Item("CreatedDate"))
                        If Not IsDBNull(dtrDataRow.Item("LastUpdated")) Then .LastUpdated = CDate(dtrDataRow.Item("LastUpdated"))
                    End With
            End Select
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_BAS_ManualEntry
    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL reports success. A failed execution is reported with the
    ''' connector's stored exception, not a .NET exception, and False is returned.
    ''' </summary>
    Public Shared Function UpdateFMS_BAS_ManualEntry(ByVal typFMS_BAS_ManualEntry As cls_FMS_BAS_ManualEntry, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bFMS_BAS_ManualEntryUpdate As Boolean = False

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_BAS_ManualEntry(typFMS_BAS_ManualEntry, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bFMS_BAS_ManualEntryUpdate = True
            Else
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bFMS_BAS_ManualEntryUpdate
    End Function

    ''' <summary>
    ''' Follows the same flow as the update but uses the insert builder, so the BAS number is
    ''' generated while the SQL text is built, before anything is executed.
    ''' </summary>
    Public Shared Function InsertFMS_BAS_ManualEntry(ByVal typFMS_BAS_ManualEntry As cls_FMS_BAS_ManualEntry, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bInserted As Boolean = False

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_BAS_ManualEntry(typFMS_BAS_ManualEntry, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bInserted = True
            Else
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bInserted
    End Function

    ''' <summary>
    ''' Asks the shared number generator for a number under the key MANUAL_BAS. Returns an empty
    ''' string if that call throws.
    ''' </summary>
    Public Shared Function GetManualBASNo(ByVal typConnection As clsConnectionVars) As String

        Dim strBASNo As String = ""

        Try
            strBASNo = clsCommonFunctions.GenerateNumber(typConnection, "MANUAL_BAS", "", "", False, "", 0, False)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strBASNo

    End Function

    Public Shared Function GetSQL_Insert_FMS_BAS_ManualEntry(ByVal typFMS_BAS_ManualEntry As cls_FMS_BAS_ManualEntry, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            'Preset the auto number (if any) to be used in multiple sql stmts
            strSQL = strSQL & " DECLARE  @ManualBASNo  AS NVARCHAR(50) "
            ' The generated number is placed inside parentheses as raw SQL rather than passed
            ' through Str2SQL, so the text from GetManualBASNo becomes part of the statement as it
            ' stands.
            strSQL = strSQL & " SET  @ManualBASNo  = (" & GetManualBASNo(typConnection) & ") " & vbNewLine

            With typFMS_BAS_ManualEntry
                strSQL = strSQL & " INSERT INTO [FMS_BAS_ManualEntry] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [BASPeriodID] "
                strSQL = strSQL & ", [BASCategoryID] "
                strSQL = strSQL & ", [BASNo] "
                strSQL = strSQL & ", [DocTypeID] "
                strSQL = strSQL & ", [DocNo] "
                strSQL = strSQL & ", [DocDate] "
                strSQL = strSQL & ", [RefCode] "
                strSQL = strSQL & ", [RefName] "
                strSQL = strSQL & ", [ABNNo] "
                strSQL = strSQL & ", [Description] "
                strSQL = strSQL & ", [GrossAmount] "
                strSQL = strSQL & ", [NetAmount] "
                strSQL = strSQL & ", [GSTAmount] "
                strSQL = strSQL & ", [GSTFreeAmount] "
                strSQL = strSQL & ", [CreatedByUserID] "
                strSQL = strSQL & ", [CreatedDate] "
                strSQL = strSQL & ", [LastUpdated] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                ' IDs are concatenated as plain numbers, strings go through Str2SQL and the
                ' document date through Date2SQL. The values follow the same order as the column
                ' list above, so a new column must be added to both lists at the same position.
                strSQL = strSQL & "  " & .BASPeriodID
                strSQL = strSQL & ", " & .BASCategoryID
                strSQL = strSQL & ",  @ManualBASNo "
                strSQL = strSQL & ", " & .DocTypeID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.DocNo)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.DocDate)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.RefCode)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.RefName)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.ABNNo)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' The Double amounts are concatenated using the invariant culture's number format,
                ' so the decimal separator is always a period.
                strSQL = strSQL & ", " & .GrossAmount.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .NetAmount.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .GSTAmount.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .GSTFreeAmount.ToString(CultureInfo.InvariantCulture)
                ' The creator is the handler's current user, not the CreatedByUserID held on the
                ' object.
                strSQL = strSQL & ", " & typConnection.chlHandler.UserID
                strSQL = strSQL & ", getdate() "
                strSQL = strSQL & ", getdate() "
                strSQL = strSQL & " ) "
            End With

        Catch ex As Exception
            ' A caller that executes the returned text runs this logging call instead of the
            ' insert.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row whose ID matches the object and stamps LastUpdated
    ''' with server time. Unlike the insert, BASNo is written from the object's own value.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_BAS_ManualEntry(ByVal typFMS_BAS_ManualEntry As cls_FMS_BAS_ManualEntry, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            With typFMS_BAS_ManualEntry
                strSQL = " UPDATE [FMS_BAS_ManualEntry] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & " [BASPeriodID] = " & .BASPeriodID & ", "
                strSQL = strSQL & " [BASCategoryID] = " & .BASCategoryID & ", "
                strSQL = strSQL & " [BASNo] = " & typConnection.dbcConnector.Str2SQL(.BASNo) & ", "
                strSQL = strSQL & " [DocTypeID] = " & .DocTypeID & ", "
                strSQL = strSQL & " [DocNo] = " & typConnection.dbcConnector.Str2SQL(.DocNo) & ", "
                strSQL = strSQL & " [DocDate] = " & typConnection.dbcConnector.Date2SQL(.DocDate) & ", "
                strSQL = strSQL & " [RefCode] = " & typConnection.dbcConnector.Str2SQL(.RefCode) & ", "
                strSQL = strSQL & " [RefName] = " & typConnection.dbcConnector.Str2SQL(.RefName) & ", "
                strSQL = strSQL & " [ABNNo] = " & typConnection.dbcConnector.Str2SQL(.ABNNo) & ", "
                strSQL = strSQL & " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & ", "
                strSQL = strSQL & " [GrossAmount] = " & .GrossAmount.ToString(CultureInfo.InvariantCulture) & ", "
                strSQL = strSQL & " [NetAmount] = " & .NetAmount.ToString(CultureInfo.InvariantCulture) & ", "
                strSQL = strSQL & " [GSTAmount] = " & .GSTAmount.ToString(CultureInfo.InvariantCulture) & ", "
                strSQL = strSQL & " [GSTFreeAmount] = " & .GSTFreeAmount.ToString(CultureInfo.InvariantCulture) & ", "
                ' Every update leaves CreatedByUserID and CreatedDate untouched.
                strSQL = strSQL & " [LastUpdated] = getdate()  "
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                ' ID is appended as a bare number; an object whose ID is still 0 targets the row
                ' with ID 0.
                strSQL = strSQL & .ID
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Deletes by ID only; no other field of the object is read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_BAS_ManualEntry(ByVal typFMS_BAS_ManualEntry As cls_FMS_BAS_ManualEntry, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [FMS_BAS_ManualEntry] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typFMS_BAS_ManualEntry.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must carry its own WHERE or
    ''' ORDER BY keyword. The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_BAS_ManualEntry(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [BASPeriodID] "
            strSQL = strSQL & ", [BASCategoryID] "
            strSQL = strSQL & ", [BASNo] "
            strSQL = strSQL & ", [DocTypeID] "
            strSQL = strSQL & ", [DocNo] "
            strSQL = strSQL & ", [DocDate] "
            strSQL = strSQL & ", [RefCode] "
            strSQL = strSQL & ", [RefName] "
            strSQL = strSQL & ", [ABNNo] "
            strSQL = strSQL & ", [Description] "
            strSQL = strSQL & ", [GrossAmount] "
            strSQL = strSQL & ", [NetAmount] "
            strSQL = strSQL & ", [GSTAmount] "
            strSQL = strSQL & ", [GSTFreeAmount] "
            strSQL = strSQL & ", [CreatedByUserID] "
            strSQL = strSQL & ", [CreatedDate] "
            strSQL = strSQL & ", [LastUpdated] "
            strSQL = strSQL & " FROM [FMS_BAS_ManualEntry] "
            strSQL = strSQL & sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload. For example, ID 42
    ''' gives " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetFMS_BAS_ManualEntry(ByVal lFMS_BAS_ManualEntryID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_ManualEntry

        Dim datFMS_BAS_ManualEntry As New cls_FMS_BAS_ManualEntry

        Try
            datFMS_BAS_ManualEntry = GetFMS_BAS_ManualEntry(" WHERE [ID] = " & lFMS_BAS_ManualEntryID, typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return datFMS_BAS_ManualEntry
    End Function

    ''' <summary>
    ''' Runs the select with the given clause and populates from row 0 only. When several rows
    ''' match, the rest are ignored; when none match, a blank entry is returned.
    ''' </summary>
    Public Shared Function GetFMS_BAS_ManualEntry(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_ManualEntry

        Dim datFMS_BAS_ManualEntry As New cls_FMS_BAS_ManualEntry

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_FMS_BAS_ManualEntry(typConnection, sSearchClause)
            datFMS_BAS_ManualEntry = Populate_FMS_BAS_ManualEntry(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return datFMS_BAS_ManualEntry
    End Function

    ''' <summary>
    ''' Copies the entry's reference fields into a detail record for one BAS category, with the
    ''' amounts supplied by the caller, so one entry can produce several details. DocID is whatever
    ''' ID the object holds when this runs, and TxnDate is the client clock at build time.
    ''' </summary>
    Private Shared Function GetSingleBasDetail(ByVal typManualBAS As cls_FMS_BAS_ManualEntry,
                                                ByVal lBasCategoryID As Long,
                                                ByVal decGrossAmount As Decimal,
                                                ByVal decNetAmount As Decimal,
                                                ByVal decGSTAmount As Decimal,
                                                ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_Detail

        Dim typBasDetail As New cls_FMS_BAS_Detail

        Try
            With typBasDetail
                .ABN = typManualBAS.ABNNo
                .BASCategoryID = lBasCategoryID
                .BASPeriodID = typManualBAS.BASPeriodID
                .DocDate = typManualBAS.DocDate
                .DocID = typManualBAS.ID
                .DocTypeID = typManualBAS.DocTypeID
                .GrossAmount = decGrossAmount
                .GSTAmount = decGSTAmount
                .NetAmount = decNetAmount
                .RefCode = typManualBAS.RefCode
                .RefName = typManualBAS.RefName
                .TxnDate = Now
            End With
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typBasDetail

    End Function

    ''' <summary>
    ''' Expands one manual entry into BAS detail records: one for the entry's own category, plus a
    ''' G14 record when the category is G10 or G11 and the GST-free amount is not zero. For example,
    ''' a G11 entry with gross 110, net 100, GST 10 and GST-free 30 yields (G11, 110, 100, 10) and
    ''' (G14, 30, 30, 0). On an exception, the array holds whatever was added before it.
    ''' </summary>
    Private Shared Function GetBasDetail(ByVal typManualBAS As cls_FMS_BAS_ManualEntry, ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_Detail()

        ' Starts as a zero-length array. Each ReDim Preserve below grows it by one slot, and the
        ' new record goes in the last index.
        Dim typBasDetail(-1) As cls_FMS_BAS_Detail

        Try
            ' The category IDs are looked up at run time, so the Select Case compares them as
            ' values, not constants.
            Dim lBasCategoryIDG10 As Long = clsBASCategory.GetBASCategoryID(eBASCategories.G10, typConnection)
            Dim lBasCategoryIDG11 As Long = clsBASCategory.GetBASCategoryID(eBASCategories.G11, typConnection)
            Dim lBasCategoryIDG14 As Long = clsBASCategory.GetBASCategoryID(eBASCategories.G14, typConnection)

            Dim bIsGForGST As Boolean

            With typManualBAS
                Select Case .BASCategoryID
                    Case lBasCategoryIDG10, lBasCategoryIDG11
                        ' Any non-zero GST-free amount triggers the extra record, including a
                        ' negative one.
                        bIsGForGST = (.GSTFreeAmount <> 0)
                    Case Else
                        'We dont deal with other categories (yet)
                        bIsGForGST = False
                End Select

                ReDim Preserve typBasDetail(typBasDetail.Length)
                ' The Double amounts from the entry are converted to Decimal as they are passed
                ' in.
                typBasDetail(typBasDetail.Length - 1) = GetSingleBasDetail(typManualBAS, .BASCategoryID, .GrossAmount, .NetAmount, .GSTAmount, typConnection)
                If bIsGForGST Then
                    ReDim Preserve typBasDetail(typBasDetail.Length)
                    ' The G14 record carries the GST-free amount as both gross and net, with zero
                    ' GST.
                    typBasDetail(typBasDetail.Length - 1) = GetSingleBasDetail(typManualBAS, lBasCategoryIDG14, .GSTFreeAmount, .GSTFreeAmount, 0, typConnection)
                End If

            End With

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typBasDetail

    End Function

    Public Shared Function SaveManualBAS(ByVal typManualBAS As cls_FMS_BAS_ManualEntry, ByVal bInTransaction As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim sAutoIDVar As String = " @ManBAS_AutoID "
            Dim typBasDetail() As cls_FMS_BAS_Detail = GetBasDetail(typManualBAS, typConnection)
            Dim i As Integer

            sSQL = "DECLARE " & sAutoIDVar & " AS BIGINT "
            sSQL &= GetSQL_Insert_FMS_BAS_ManualEntry(typManualBAS, typConnection)
            ' This must stay directly after the entry insert: @@IDENTITY returns the last identity
            ' value created in the session, so another insert placed before this line would change
            ' what the variable holds.
            sSQL &= " SET " & sAutoIDVar & " = @@IDENTITY "

            For i = 0 To typBasDetail.Length - 1
                ' Each detail insert is built by clsBASDetail with the same variable name and is
                ' followed by a blank line. With the G14 split, there are two.
                sSQL = sSQL & clsBASDetail.GetSQL_Insert_FMS_BAS_Detail(typBasDetail(i), typConnection, sAutoIDVar) & ControlChars.NewLine & ControlChars.NewLine
            Next i

            ' With bInTransaction set, the batch goes straight to ExecTransaction; otherwise
            ' CompleteTransaction is used. Either result becomes the return value.
            If bInTransaction Then
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                bSuccess = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

End Class
