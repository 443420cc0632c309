' Reads and writes rows of the TimeZone table as cls_TimeZone objects and converts dates between
' zones using each zone's base offset plus one hour inside any of its DST windows. Reads go
' through GetTimeZone, which selects the header with GetSQL_TimeZone, fills it with
' Populate_TimeZone, then loads the zone's DST rows in StartDate order. Results fetched by ID with
' full detail are kept in a shared dictionary, and the three date-conversion functions reach that
' data through GetOffset. Inserts and updates run the generated SQL and the DST-date save inside
' one connector transaction, committing only when both succeed. Exceptions are caught and passed
' to the connection's handler, after which the functions fall through to their default return
' values.
Option Strict On
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' Implements iGetDetails so AdvancedTextBox can resolve a typed ID, code or description to a
''' single TimeZone row; the remaining members are Shared and need no instance.
''' </summary>
Public Class clsTimeZone
    Implements AdvancedTextBox.iGetDetails

#Region "variables"

    ''' <summary>
    ''' Per-process cache keyed by time zone ID, filled only by GetTimeZone(Long) when full detail
    ''' was requested; nothing in this class removes or replaces an entry, so a zone keeps the
    ''' values it had when first loaded.
    ''' </summary>
    Private Shared _dicTimeZones As Dictionary(Of Long, cls_TimeZone) = New Dictionary(Of Long, cls_TimeZone)

#End Region

#Region "Populate"


    ''' <summary>
    ''' Retrieves values from the specified Row and puts them into the type variable defined
    ''' </summary>
    ''' <returns>Populated type</returns>
    Public Shared Function Populate_TimeZone(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TimeZone

        Dim dtrdatarow As DataRow
        Dim typTimeZone As New cls_TimeZone

        Try

            ' DatasetIsEmpty gives a three-way answer: False means rows exist and are read, Error
            ' is reported, and True (no rows) leaves the freshly constructed object untouched,
            ' which is what the caller receives.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    'Pull DataTable out of the DataSet
                    dtrdatarow = dtsDataset.Tables(0).Rows(CInt(lRow))

                    With typTimeZone

                        ' ID and Offset are converted without a DBNull check, so a null in either
                        ' throws and lands in the Catch below; only LastUpdated is allowed to be
                        ' null.
                        .ID = CType(dtrdatarow.Item("ID"), Long)
                        .Code = dtrdatarow.Item("Code").ToString
                        .Description = dtrdatarow.Item("Description").ToString
                        .TimeZoneID = dtrdatarow.Item("TimeZoneID").ToString
                        .Offset = CType(dtrdatarow.Item("Offset"), Double)
                        ' The stored number is cast directly to YesNoType, so the column must hold
                        ' values matching that enum's members.
                        .DSTUsedFlag = CType(dtrdatarow.Item("DSTUsedFlag"), YesNoType)
                        If Not IsDBNull(dtrdatarow.Item("LastUpdated")) Then .LastUpdated = CDate(dtrdatarow.Item("LastUpdated"))

                    End With

                    dtrdatarow = Nothing

                Case TrueFalseErrorType.Error

                    ' The connector failed to examine the DataSet, so its own stored exception is
                    ' reported rather than a thrown one.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    'An empty DataSet was found.

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTimeZone

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Updates Data in the Supplied Type
    ''' </summary>
    ''' <returns>True for success, False for failure</returns>
    Public Shared Function UpdateTimeZone(ByVal typTimeZone As cls_TimeZone, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnUpdated As Boolean = False

        Try
            'Get the SQL statement
            Dim strSQL As String = ""

            ' The SQL is built before the transaction opens; if building fails the returned text
            ' is the LogCriticalError call, which is then executed in its place.
            strSQL = GetSQL_Update_TimeZone(typTimeZone, typConnection)

            'Start a transaction
            If typConnection.dbcConnector.BeginTransaction = False Then
                ' No transaction was opened, so there is nothing to roll back and no error is
                ' reported here.
                Return False
            End If

            blnUpdated = typConnection.dbcConnector.ExecTransaction(strSQL)

            If blnUpdated = True Then
                ' DST dates are saved inside the same transaction as the header row, so the zone
                ' and its dates commit or roll back together.
                blnUpdated = clsTimeZoneDSTDate.SaveTimeZoneDSTDates(typTimeZone, typConnection)
            End If

            If blnUpdated Then
                ' The commit's own result decides success, so a failed commit still reaches the
                ' rollback below.
                blnUpdated = typConnection.dbcConnector.CommitTransaction
            End If

            ' Any failed step (execute, DST save or commit) leads here, and the connector's last
            ' error is reported after rolling back.
            If Not blnUpdated Then

                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            ' An exception at any point after BeginTransaction also rolls back; if it came before
            ' the transaction began, the rollback runs with no open transaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return blnUpdated

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts the Supplied Type into the Database
    ''' </summary>
    ''' <returns>True for success, False for failure</returns>
    Public Shared Function InsertTimeZone(ByVal typTimeZone As cls_TimeZone, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnInserted As Boolean = False

        Try

            'Get the SQL statement
            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_TimeZone(typTimeZone, typConnection)

            'Start a transaction
            If typConnection.dbcConnector.BeginTransaction = False Then
                Return False
            End If

            blnInserted = typConnection.dbcConnector.ExecTransaction(strSQL)

            'Set the Type's _ID property with the last Identity value from the database
            If blnInserted = True Then
                ' Identity is read straight after the INSERT and assigned before the DST save,
                ' which receives this same object; the assignment is not undone if a later step
                ' rolls back.
                typTimeZone.ID = typConnection.dbcConnector.Identity
                blnInserted = clsTimeZoneDSTDate.SaveTimeZoneDSTDates(typTimeZone, typConnection)
            End If

            If blnInserted Then
                blnInserted = typConnection.dbcConnector.CommitTransaction
            End If

            If Not blnInserted Then

                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception

            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return blnInserted

    End Function

#End Region

#Region "SQL Generator Functions"

#Region "SQL Insert Function"

    ''' <summary>
    ''' Text fields go through Str2SQL, Offset is written with the invariant culture so 5.5 becomes
    ''' "5.5" rather than "5,5" under a comma-decimal locale, and CStr on the DSTUsedFlag enum
    ''' writes its numeric value. LastUpdated is set by the server's getdate(), not taken from the
    ''' object, and on an exception the caller receives an EXEC LogCriticalError statement instead
    ''' of the INSERT.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TimeZone(ByVal typTimeZone As cls_TimeZone, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typTimeZone

                strSQL = " INSERT INTO [TimeZone] "
                strSQL &= " ( "
                strSQL &= "  [Code] "
                strSQL &= ", [Description] "
                strSQL &= ", [TimeZoneID] "
                strSQL &= ", [Offset] "
                strSQL &= ", [DSTUsedFlag] "
                strSQL &= ", [LastUpdated] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TimeZoneID)
                strSQL &= ", " & .Offset.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & CStr(.DSTUsedFlag)
                strSQL &= ", getdate() "
                strSQL &= " ) "

            End With

        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

#End Region

#Region "SQL Update Function"

    ''' <summary>
    ''' Writes every editable column back and stamps LastUpdated on the server; the row is chosen by
    ''' the object's ID alone, using the same quoting and culture rules as the INSERT builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_TimeZone(ByVal typTimeZone As cls_TimeZone, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typTimeZone

                strSQL = " UPDATE [TimeZone] "
                strSQL &= " SET "
                strSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= ", [TimeZoneID] = " & typConnection.dbcConnector.Str2SQL(.TimeZoneID)
                strSQL &= ", [Offset] = " & .Offset.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [DSTUsedFlag] = " & CStr(.DSTUsedFlag)
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= CStr(.ID)

            End With

        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

#End Region

#Region "SQL Delete Function"

    ''' <summary>
    ''' Builds the DELETE text only; executing it is left to the caller, and it removes the header
    ''' row by ID without touching the zone's DST dates.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TimeZone(ByVal typTimeZone As cls_TimeZone, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [TimeZone] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & CStr(typTimeZone.ID)

        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function

#End Region

#Region "SQL Select Function"

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must begin with a space and a clause such
    ''' as " WHERE ..." or " ORDER BY ..."; the default empty string selects every time zone.
    ''' </summary>
    Public Shared Function GetSQL_TimeZone(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [Code] "
            strSQL &= ", [Description] "
            strSQL &= ", [TimeZoneID] "
            strSQL &= ", [Offset] "
            strSQL &= ", [DSTUsedFlag] "
            strSQL &= ", [LastUpdated] "
            strSQL &= " FROM [TimeZone] "
            strSQL &= sCondition

        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return strSQL

    End Function


#End Region

#End Region

#Region "Get Function"

    Public Shared Function GetTimeZone(ByVal lTimeZoneID As Long, ByVal bHeaderOnly As Boolean, ByVal typConnection As clsConnectionVars) As cls_TimeZone

        Dim typTimeZone As New cls_TimeZone

        Try
            ' A cached full entry is returned even when bHeaderOnly is True, since it already
            ' holds the DST dates.
            If _dicTimeZones.ContainsKey(lTimeZoneID) Then
                Return _dicTimeZones(lTimeZoneID)
            End If
            ' Delegates to the String overload with an ID filter, so both lookups share one
            ' loading path.
            typTimeZone = GetTimeZone(" WHERE [ID] = " & CStr(lTimeZoneID), bHeaderOnly, typConnection)
            ' Header-only results are not cached, so a later full request does not get an entry
            ' lacking DST dates. A full request for an ID with no row caches the unfilled object
            ' as well, and later calls return it without querying again.
            If Not bHeaderOnly Then
                ' Guards against a duplicate-key exception from Add.
                If Not _dicTimeZones.ContainsKey(lTimeZoneID) Then
                    _dicTimeZones.Add(lTimeZoneID, typTimeZone)
                End If
            End If
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTimeZone

    End Function

    Public Shared Function GetTimeZone(ByVal sSearchClause As String, ByVal bHeaderOnly As Boolean, ByVal typConnection As clsConnectionVars) As cls_TimeZone

        Dim typTimeZone As New cls_TimeZone

        Try

            'Get the SQL statement
            Dim strSQL As String = ""

            strSQL = GetSQL_TimeZone(typConnection, sSearchClause)

            ' Populate_TimeZone reads only row 0, so a clause matching several zones yields
            ' whichever row the database returns first.
            typTimeZone = Populate_TimeZone(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

            ' An ID above zero shows a row was actually read; an unfilled object skips the DST
            ' query.
            If typTimeZone.ID > 0 Then

                ' Ordering by StartDate means GetOffset meets the earliest matching DST window
                ' first.
                strSQL = clsTimeZoneDSTDate.GetSQL_TimeZoneDSTDate(typConnection, " WHERE TimeZoneID = " & CStr(typTimeZone.ID) & " ORDER BY StartDate")
                Dim dtvView As DataView = typConnection.dbcConnector.GetDataView(strSQL)

                ' If the view could not be built the zone is still returned, but with no DST
                ' dates, so GetOffset will apply only the base offset.
                If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Else

                    For lTimeZone As Integer = 0 To dtvView.Count - 1
                        ' Each DST row is read by its index within the view and appended in
                        ' StartDate order.
                        typTimeZone.DSTDates.Add(clsTimeZoneDSTDate.Populate_TimeZoneDSTDate(dtvView, typConnection, lTimeZone))
                    Next

                End If

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTimeZone

    End Function

#End Region
    
#Region "IsExist Function"

    ''' <summary>
    ''' Returns True when another row already uses sCode; lExceptID excludes the zone being edited,
    ''' and a new zone can pass an ID no row has. A query error is reported and answered with False,
    ''' as is an empty result.
    ''' </summary>
    Public Shared Function IsExist_TimeZone(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnReturn As Boolean = False

        Try

            'Get the SQL statement
            Dim strSQL As String = ""
            Dim dtsDataset As DataSet

            strSQL = GetSQL_TimeZone(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & CStr(lExceptID))

            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Reached only after an exception, since every Select Case branch returns.
        Return blnReturn

    End Function

#End Region

#Region "GetDetails Function"

    ''' <summary>
    ''' Looks up by the field eSearch names: ID reads lID, Code reads sCode, Description reads
    ''' sDescription. It queries through chlHandler.DatabaseObject, not a clsConnectionVars, and
    ''' overwrites all three ByRef values only when exactly one row matches.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, _
                               ByVal sSearch1 As String, ByVal sSearch2 As String, _
                               ByVal eSearch As AdvancedTextBox.eSearchField, _
                               ByVal chlHandler As Handler) As Boolean _
                               Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim strSQL As String = ""

            'Header columns
            strSQL = ""
            strSQL &= " SELECT "
            strSQL &= "  [TimeZone].[ID] "
            strSQL &= ", [TimeZone].[Code] "
            strSQL &= ", [TimeZone].[Description] "
            strSQL &= " FROM [TimeZone] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                strSQL &= " WHERE [TimeZone].[ID] = " & CStr(lID)
            Else
                strSQL &= " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        strSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.DESCRIPTION
                        strSQL &= " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)

                End Select
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(strSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False

                    ' Several matches make the input ambiguous, so the ByRef values are left as
                    ' passed and False is returned.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False

                    'Only load when a single record was returned

                    sCode = dtsDataset.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("Description").ToString
                    lID = CLng(dtsDataset.Tables(0).Rows(0).Item("ID"))

                    Return True

            End Select

        Catch ex As Exception

            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return False

    End Function

#End Region

#Region "Get DateInUTC function"

    ''' <summary>
    ''' Converts a local time in the given zone to UTC by subtracting the zone's offset, checking
    ''' DST against the local date. For example, with a base offset of -5 and the date inside a DST
    ''' window the offset becomes -4, so 10:00 local gives 14:00 UTC.
    ''' </summary>
    Public Shared Function GetDateInUTC(ByVal dteDate As Date, _
                                      ByVal lTimeZoneID As Long, _
                                      ByVal typConnection As clsConnectionVars) As Date

        Try

            ' A date in year 1 is treated as unset; Exit Function returns the default Date, so the
            ' value passes through unconverted.
            If dteDate.Year = 1 Then Exit Function

            Dim decOffset As Decimal = GetOffset(dteDate, _
                                                 lTimeZoneID, _
                                                 typConnection)

            Return dteDate.AddHours(CDec(decOffset * -1))

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

#End Region

#Region "Get FromUTCDate function"

    ''' <summary>
    ''' The reverse of GetDateInUTC: it adds the offset, and the DST window is tested against the
    ''' UTC date passed in. With an offset of -5 and no DST window covering it, 14:00 UTC gives
    ''' 09:00.
    ''' </summary>
    Public Shared Function GetFromUTCDate(ByVal dteDate As Date, _
                                      ByVal lTimeZoneID As Long, _
                                      ByVal typConnection As clsConnectionVars) As Date

        Try

            If dteDate.Year = 1 Then Exit Function

            Dim decOffset As Decimal = GetOffset(dteDate, _
                                                 lTimeZoneID, _
                                                 typConnection)

            Return dteDate.AddHours(decOffset)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

#End Region

#Region "Convert Date function"

    ''' <summary>
    ''' Converts via UTC: it subtracts the source zone's offset, then adds the target zone's offset
    ''' checked at the UTC instant. From +2 without DST to -5 with DST active (-4), 12:00 becomes
    ''' 10:00 UTC and then 06:00. Unlike the UTC functions it has no year-1 check, and on an
    ''' exception it returns the default Date.
    ''' </summary>
    Public Shared Function ConvertDate(ByVal dteDate As Date, _
                                       ByVal lFromTimeZoneID As Long, _
                                       ByVal lToTimeZoneID As Long, _
                                       ByVal typConnection As clsConnectionVars) As Date

        Dim dteConvertedDate As Date

        Try

            ' Equal IDs need no conversion and skip both offset lookups.
            If lFromTimeZoneID = lToTimeZoneID Then Return dteDate

            Dim decOffset As Decimal = GetOffset(dteDate, _
                                                 lFromTimeZoneID, _
                                                 typConnection)

            dteConvertedDate = dteDate.AddHours(CDec(decOffset * -1))

            decOffset = GetOffset(dteConvertedDate, _
                                                 lToTimeZoneID, _
                                                 typConnection)

            dteConvertedDate = dteConvertedDate.AddHours(CDec(decOffset))

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return dteConvertedDate

    End Function

#End Region

#Region "Get offset Function"

    ''' <summary>
    ''' Starts from the zone's stored Offset and, when DSTUsedFlag is Yes, adds exactly one hour for
    ''' the first DST window containing the date, with both ends inclusive. An offset of 5.5 inside
    ''' a window gives 6.5. The zone comes from the cached full lookup, and on an exception the
    ''' result is 0.
    ''' </summary>
    Private Shared Function GetOffset(ByVal dteDate As Date, _
                             ByVal lTimeZoneID As Long, _
                             ByVal typConnection As clsConnectionVars) As Decimal

        Dim decOffset As Decimal

        Try

            Dim ttzTimeZone As cls_TimeZone = GetTimeZone(lTimeZoneID, False, typConnection)

            decOffset = CDec(ttzTimeZone.Offset)

            If ttzTimeZone.DSTUsedFlag = YesNoType.Yes Then

                For lDST As Integer = 0 To ttzTimeZone.DSTDates.Count - 1

                    With ttzTimeZone.DSTDates(lDST)

                        ' The loop stops at the first match, so overlapping windows never add more
                        ' than one hour.
                        If .StartDate <= dteDate And .EndDate >= dteDate Then

                            decOffset += 1

                            Exit For

                        End If

                    End With

                Next

            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return decOffset

    End Function

#End Region


End Class
