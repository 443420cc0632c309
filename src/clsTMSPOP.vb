' Maps TMS_POP table rows to cls_TMSPOP objects and back, builds the SELECT, INSERT, UPDATE and
' DELETE text for that table, and runs a batch pass over rows not yet processed. Reads go through
' GetSQL_TMS_POP, the connector's GetDataSet and then Populate_TMS_POP or Populate_TMS_POPs;
' writes wrap the generated SQL in a connector transaction and bind signature bytes to a "?"
' placeholder. ProcessPDAPickups reads unprocessed rows with their unprocessed item lines, runs
' each under the driver's user ID, updates consignment and manifest-line state, logs barcode
' scans, stamps processed times, then handles rejections and next-job SMS checks.
' StartProcessPDAPickups wraps that run, closes and disposes the connection, and raises
' ProcessingComplete. The methods catch exceptions, pass them to chlHandler.Err_Handler and return
' a default value instead.
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports DBConnector
Public Class clsTMSPOP
    ''' <summary>
    ''' Raised by StartProcessPDAPickups on both its success path and its exception path, so a
    ''' listener is told the run ended either way.
    ''' </summary>
    Public Event ProcessingComplete As EventHandler

#Region "Enums"

#End Region

#Region "Constants"

#End Region

#Region "Properties"

#End Region

#Region "Methods"

    Public Shared Function Get_Unprocessed_POPs() As List(Of clsTMSPOP)

    End Function

    ' <summary>
    ''' Fill a dataset from pre-run query
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <param name="typConnection"></param>
    ''' <returns> </returns>
    Public Shared Function Populate_TMS_POPs(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_TMSPOP)
        ' Returned empty when the dataset has no rows, when the connector reports an error, or
        ' when the first row fails to convert.
        Dim lstResult As New List(Of cls_TMSPOP)
        Try
            ' DatasetIsEmpty is three-valued: True leaves the list empty, False maps the rows, and
            ' any other value means the query itself failed, so the connector's stored exception
            ' is reported.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typNew As New cls_TMSPOP
                        With dtrRow
                            ' Item returns Object and these assignments rely on implicit
                            ' conversion; a DBNull in a column not guarded below throws, and the
                            ' Catch returns only the rows added before that one.
                            typNew.ID = .Item("ID")
                            typNew.DriverID = .Item("DriverID")
                            typNew.ReasonID = .Item("ReasonID")
                            ' ToString turns a DBNull note into an empty string, so ReasonNote is
                            ' never Nothing after loading.
                            typNew.ReasonNote = .Item("ReasonNote").ToString()
                            typNew.Lat = .Item("Lat")
                            typNew.Long = .Item("Long")
                            ' The image is built from the stored bytes only when the column holds
                            ' data; a null column leaves Signature as Nothing, which later decides
                            ' whether writes include the signature.
                            If Not IsDBNull(.Item("Signature")) Then
                                typNew.Signature = clsImages.BytesToImage(.Item("Signature"), typConnection)
                            Else
                                typNew.Signature = Nothing
                            End If
                            typNew.ConsignmentID = .Item("ConsignmentID")
                            typNew.ManifestID = .Item("ManifestID")
                            ' Null dates are skipped and keep the default Date value (year 1);
                            ' ProcessPDAPickups tests DateArrived.Year > 1 to tell a real arrival
                            ' from this default.
                            If Not IsDBNull(.Item("DateTime")) Then typNew.DateTime = .Item("DateTime")
                            If Not IsDBNull(.Item("DateArrived")) Then typNew.DateArrived = .Item("DateArrived")
                            If Not IsDBNull(.Item("ProcessedDatetime")) Then typNew.ProcessedDatetime = .Item("ProcessedDatetime")

                            ' Each row triggers its own query for item lines of this POP whose
                            ' ProcessedDateTime is still null. Only this list loader fills
                            ' POPCNItemLines, so ProcessPDAPickups depends on reading through
                            ' GetTMS_POPs.
                            typNew.POPCNItemLines = clsTMSPOPCNItemLine.GetTMS_POP_CNItemLines(" WHERE TMS_POP_CNItemLine.POPID = " & typNew.ID & " AND TMS_POP_CNItemLine.ProcessedDateTime IS NULL", typConnection)

                            lstResult.Add(typNew)
                        End With
                    Next
                Case Else
                    ' Reached when the query failed, not when it found nothing.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch merr As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
        End Try
        ' Callers cannot tell an empty result from a failed one except through the error handler.
        Return lstResult
    End Function

    ''' <summary>
    ''' Fill a class from a manualy run query
    ''' </summary>
    ''' <param name="dtsDataset"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="iRow"></param>
    ''' <returns> </returns>
    Public Shared Function Populate_TMS_POP(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMSPOP
        ' An empty dataset or an error returns this newly constructed object with default fields
        ' rather than Nothing, so callers should check its ID.
        Dim typNew As New cls_TMSPOP
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' iRow must be a valid row index; an out-of-range index throws before any
                    ' field is set, and the blank object is returned.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typNew.ID = .Item("ID")
                        typNew.DriverID = .Item("DriverID")
                        typNew.ReasonID = .Item("ReasonID")
                        typNew.ReasonNote = .Item("ReasonNote").ToString()
                        typNew.Lat = .Item("Lat")
                        typNew.Long = .Item("Long")
                        If Not IsDBNull(.Item("Signature")) Then
                            typNew.Signature = clsImages.BytesToImage(.Item("Signature"), typConnection)
                        Else
                            typNew.Signature = Nothing
                        End If
                        typNew.ConsignmentID = .Item("ConsignmentID")
                        typNew.ManifestID = .Item("ManifestID")
                        If Not IsDBNull(.Item("DateTime")) Then typNew.DateTime = .Item("DateTime")
                        If Not IsDBNull(.Item("DateArrived")) Then typNew.DateArrived = .Item("DateArrived")
                        ' Unlike Populate_TMS_POPs, POPCNItemLines is not loaded here, so
                        ' single-record reads come back without item lines.
                        If Not IsDBNull(.Item("ProcessedDatetime")) Then typNew.ProcessedDatetime = .Item("ProcessedDatetime")

                    End With
                Case Else
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch merr As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
        End Try
        Return typNew
    End Function

    ' <summary>
    ''' Update a single record passed in, returns no or sets variables on true as the record will only ever be one row
    ''' </summary>
    ''' <param name="typTMS_POP"></param>
    ''' <param name="typConnection"></param>
    ''' <returns> </returns>
    Public Shared Function UpdateTMS_POP(ByVal typTMS_POP As cls_TMSPOP, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            ' The transaction is opened before the SQL is built, so every exit path below must
            ' either commit or roll back.
            typConnection.dbcConnector.BeginTransaction()
            ' Returns an empty string if building failed; that failure has already been reported
            ' by the builder.
            strSQL = GetSQL_Update_TMS_POP(typTMS_POP, typConnection)

            ' The placeholder "?" appears in the UPDATE text under the same Signature check, so
            ' the parameter is only supplied when the SQL expects it; the two conditions must stay
            ' in step.
            If typTMS_POP.Signature IsNot Nothing Then
                Dim oHash As New Hashtable
                ' The image is converted back to bytes for binding instead of being concatenated
                ' into the SQL text.
                oHash("?") = clsImages.ImageToBytes(typTMS_POP.Signature, eImageDocType.Other, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL, oHash)
            Else
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            ' Commit runs only after a successful execute, and its result replaces bResult, so a
            ' failed commit also counts as failure.
            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If
            ' A False here comes from either the execute or the commit; both cases roll back and
            ' report the connector's stored exception.
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch merr As Exception
            ' Rollback on the exception path as well, so the transaction opened above is not left
            ' open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Insert a single record passed in, returns no or sets variables on true as the record will only ever be one row
    ''' </summary>
    ''' <param name="typTMS_POP"></param>
    ''' <param name="typConnection"></param>
    ''' <returns> </returns>
    Public Shared Function InsertTMS_POP(ByVal typTMS_POP As cls_TMSPOP, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            ' When ReasonNote is empty this is an empty string, with the error already reported by
            ' GetSQL_Insert_TMS_POP.
            strSQL = GetSQL_Insert_TMS_POP(typTMS_POP, typConnection)

            ' Same signature binding as UpdateTMS_POP: the "?" value is added only when the INSERT
            ' text contains the Signature column.
            If typTMS_POP.Signature IsNot Nothing Then
                Dim oHash As New Hashtable
                oHash("?") = clsImages.ImageToBytes(typTMS_POP.Signature, eImageDocType.Other, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL, oHash)
            Else
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Unlike UpdateTMS_POP, the stored exception is cleared after reporting, so later
                ' GetErrorException checks on this connector do not pick up this failure.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch merr As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ' <summary>
    ''' Returns the SQL (or inline SQL equivalent) for a record
    ''' </summary>
    ''' <param name="typTMS_POP"></param>
    ''' <param name="typConnection"></param>
    ''' <returns> </returns>
    Public Shared Function GetSQL_Insert_TMS_POP(ByVal typTMS_POP As cls_TMSPOP, ByVal typConnection As clsConnectionVars) As String
        ' Returns an empty string when validation fails or building throws.
        Dim strResult As String = ""
        Try
            With typTMS_POP
                ' Insert requires a note but update does not. In VB a Nothing string also compares
                ' equal to "", so a missing note is rejected too.
                If .ReasonNote = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, "[ReasonNote] cannot be empty.", MsgBoxStyle.Critical)
                    Return strResult
                End If
                ' ID is left out of the column list, so the object's ID is not sent on insert.
                strResult &= " INSERT INTO [TMS_POP] "
                strResult &= " ( "
                strResult &= "  [DriverID] "
                strResult &= ", [ReasonID] "
                strResult &= ", [ReasonNote] "
                strResult &= ", [Lat] "
                strResult &= ", [Long] "
                strResult &= ", [ConsignmentID] "
                strResult &= ", [ManifestID] "
                strResult &= ", [DateTime] "
                strResult &= ", [DateArrived] "
                strResult &= ", [ProcessedDatetime] "
                ' The column and its "?" value are added under the same condition so the counts
                ' match: with a signature there are 11 columns and 11 values, without one there
                ' are 10 and 10.
                If .Signature IsNot Nothing Then strResult &= ", [Signature] "
                strResult &= " ) "
                strResult &= " VALUES "
                strResult &= " ( "
                ' Numeric fields are concatenated as literal text; only the note passes through
                ' Str2SQL and only the dates pass through Date2SQL.
                strResult &= "  " & .DriverID
                strResult &= ", " & .ReasonID
                strResult &= ", " & typConnection.dbcConnector.Str2SQL(.ReasonNote)
                strResult &= ", " & .Lat
                strResult &= ", " & .Long
                strResult &= ", " & .ConsignmentID
                strResult &= ", " & .ManifestID
                ' Dates that were never set still hold the default year-1 value when they reach
                ' Date2SQL.
                strResult &= ", " & typConnection.dbcConnector.Date2SQL(.DateTime)
                strResult &= ", " & typConnection.dbcConnector.Date2SQL(.DateArrived)
                strResult &= ", " & typConnection.dbcConnector.Date2SQL(.ProcessedDatetime)
                If .Signature IsNot Nothing Then strResult &= ", ? "
                strResult &= " ) "
            End With
        Catch merr As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
            strResult = ""
        End Try
        Return strResult
    End Function

    ' <summary>
    ''' Returns the SQL (or inline SQL equivalent) for a record
    ''' </summary>
    ''' <param name="typTMS_POP"></param>
    ''' <param name="typConnection"></param>
    ''' <returns> </returns>
    Public Shared Function GetSQL_Update_TMS_POP(ByVal typTMS_POP As cls_TMSPOP, ByVal typConnection As clsConnectionVars) As String
        Dim strResult As String = ""
        Try
            With typTMS_POP
                ' Every column is overwritten from the object, so callers should start from a
                ' fully loaded record rather than a partly filled one.
                strResult &= " UPDATE [TMS_POP] "
                strResult &= " SET "
                strResult &= "  [DriverID] = " & .DriverID
                strResult &= ", [ReasonID] = " & .ReasonID
                strResult &= ", [ReasonNote] = " & typConnection.dbcConnector.Str2SQL(.ReasonNote)
                strResult &= ", [Lat] = " & .Lat
                strResult &= ", [Long] = " & .Long
                ' With no signature the column is left out of SET, so the stored signature is kept
                ' rather than cleared.
                If .Signature IsNot Nothing Then
                    strResult &= ", [Signature] " & " = ?"
                End If
                strResult &= ", [ConsignmentID] = " & .ConsignmentID
                strResult &= ", [ManifestID] = " & .ManifestID
                strResult &= ", [DateTime] = " & typConnection.dbcConnector.Date2SQL(.DateTime)
                strResult &= ", [DateArrived] = " & typConnection.dbcConnector.Date2SQL(.DateArrived)
                strResult &= ", [ProcessedDatetime] = " & typConnection.dbcConnector.Date2SQL(.ProcessedDatetime)

                strResult &= " WHERE "
                strResult &= " [ID] "
                strResult &= " = "
                ' Matches on the object's ID, which must be the ID loaded from the table.
                strResult &= .ID
            End With
        Catch merr As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
            strResult = ""
        End Try
        Return strResult
    End Function

    ''' <summary>
    ''' Returns the SQL (or inline SQL equivalent) for a record
    ''' </summary>
    ''' <param name="typTMS_POP"></param>
    ''' <param name="typConnection"></param>
    ''' <returns> </returns>
    Public Shared Function GetSQL_Delete_TMS_POP(ByVal typTMS_POP As cls_TMSPOP, ByVal typConnection As clsConnectionVars) As String
        Dim strResult As String = ""
        Try
            ' Only the ID is used; the other fields of the object play no part in the DELETE.
            strResult &= " DELETE [TMS_POP] "
            strResult &= " WHERE "
            strResult &= " [ID] = " & typTMS_POP.ID
        Catch merr As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
            strResult = ""
        End Try
        Return strResult
    End Function

    ' <summary>
    ''' Returns the SQL for the data fields for a record
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns> </returns>
    Public Shared Function GetSQL_TMS_POP(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' Column names match the ones the Populate methods read, so a column added here also needs
        ' mapping there.
        Dim strResult As String = ""
        Try
            strResult &= " SELECT "
            strResult &= "  [ID] "
            strResult &= ", [DriverID] "
            strResult &= ", [ReasonID] "
            strResult &= ", [ReasonNote] "
            strResult &= ", [Lat] "
            strResult &= ", [Long] "
            strResult &= ", [Signature] "
            strResult &= ", [ConsignmentID] "
            strResult &= ", [ManifestID] "
            strResult &= ", [DateTime] "
            strResult &= ", [DateArrived] "
            strResult &= ", [ProcessedDatetime] "

            strResult &= " FROM [TMS_POP] "
            ' sCondition is appended verbatim and must be a full clause starting with WHERE. The
            ' FROM text ends with a space, so "WHERE ProcessedDateTime IS NULL" produces "... FROM
            ' [TMS_POP] WHERE ProcessedDateTime IS NULL".
            strResult &= sCondition
        Catch merr As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
            strResult = ""
        End Try
        Return strResult
    End Function

    ' <summary>
    ''' Returns a single record using the record id passed in
    ''' </summary>
    ''' <param name="lTMS_POPID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns> </returns>
    Public Shared Function GetTMS_POP(ByVal lTMS_POPID As Long, ByVal typConnection As clsConnectionVars) As cls_TMSPOP
        Dim typResult As New cls_TMSPOP
        Try
            ' For ID 42 this passes " WHERE [ID] = 42" to the string overload.
            typResult = GetTMS_POP(" WHERE [ID] = " & lTMS_POPID, typConnection)
        Catch merr As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    ' <summary>
    ''' Returns a structure containing a single record for a given search clause
    ''' </summary>
    ''' <param name="sSearchClause"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>cls_TMSPOP Structure, nothing if no record found or an error occurred</returns>
    Public Shared Function GetTMS_POP(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMSPOP
        Dim typResult As New cls_TMSPOP
        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_POP(typConnection, sSearchClause)
            ' Only row 0 is mapped, and the SELECT has no ORDER BY, so if the clause matches
            ' several rows, which one is returned is not fixed. No match yields the blank object
            ' from Populate_TMS_POP.
            typResult = Populate_TMS_POP(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch merr As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    Public Shared Function GetTMS_POPs(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_TMSPOP)
        Dim lstResult As New List(Of cls_TMSPOP)
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_TMS_POP(typConnection, sSearchClause)
            ' Goes through Populate_TMS_POPs, so each returned POP carries its unprocessed item
            ' lines.
            lstResult = Populate_TMS_POPs(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch merr As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
        End Try
        Return lstResult
    End Function

    ''' <summary>
    ''' Returns a boxed Boolean from ProcessPDAPickups on success and Nothing after an exception.
    ''' The connection passed in is closed and disposed here, so the caller must not reuse it
    ''' afterwards.
    ''' </summary>
    Public Function StartProcessPDAPickups(ByVal typConnection As clsConnectionVars) As Object
        Try

            Dim bReturn As Boolean = ProcessPDAPickups(typConnection)
            ' With no connector left to close, the condition is written to the Windows Application
            ' event log under the "ICS" source, creating the source if it does not yet exist.
            If typConnection.dbcConnector IsNot Nothing Then
                typConnection.dbcConnector.CloseDatabase()
                typConnection.Dispose()
            Else
                If Not Diagnostics.EventLog.SourceExists("ICS", ".") Then Diagnostics.EventLog.CreateEventSource(New Diagnostics.EventSourceCreationData("ICS", "Application"))
                Dim m_objLog As New Diagnostics.EventLog("Application", ".", "ICS")
                m_objLog.WriteEntry(Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf & My.Application.Info.DirectoryPath & vbCrLf & " Connection was already disposed", EventLogEntryType.Error)

            End If
            ' VB events run their handlers synchronously, so every listener finishes before
            ' bReturn reaches the caller.
            RaiseEvent ProcessingComplete(Me, New EventArgs)
            Return bReturn
        Catch merr As Exception
            ' Err_Handler cannot be used without a handler, so the exception text is sent to the
            ' event log, noting whether typConnection itself was Nothing.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim strError As String = ""
                strError = Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf &
                    My.Application.Info.DirectoryPath & vbCrLf &
                    " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    strError &= " is not nothing "
                Else
                    strError &= " is nothing "
                End If
                strError &= ", error received is: " & vbCrLf & merr.ToString()
                If Not Diagnostics.EventLog.SourceExists("ICS", ".") Then Diagnostics.EventLog.CreateEventSource(New Diagnostics.EventSourceCreationData("ICS", "Application"))
                Dim m_objLog As New Diagnostics.EventLog("Application", ".", "ICS")
                m_objLog.WriteEntry(strError, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
            End If
            RaiseEvent ProcessingComplete(Me, New EventArgs)

        End Try
        ' Only reached after the exception path; the success path returns inside the Try.
        Return Nothing
    End Function
    Public Shared Function ProcessPDAPickups(ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        ' Saved so that the handler's UserID, which is changed to each driver's user below, can be
        ' restored on both the normal path and the exception path.
        Dim lUserID As Long = typConnection.chlHandler.UserID
        Try
            Dim lstManifestIDs As New List(Of Long)
            Dim lDriverUserID As Long = 0
            Dim lLastDriverID As Long = 0
            Dim typTP As New clsTrackingParams(typConnection)
            Dim lstManifestLines_Rejected As New List(Of Long)
            Dim lstPOPs_Rejected As New List(Of Long)
            ' Clears any earlier error so the GetErrorException check after the loop reflects only
            ' this run.
            typConnection.dbcConnector.ClearErrorException()
            ' Each row comes with its item lines that are also still unprocessed, loaded by
            ' Populate_TMS_POPs.
            Dim lstRows As List(Of cls_TMSPOP) = clsTMSPOP.GetTMS_POPs("WHERE ProcessedDateTime IS NULL", typConnection)
            For Each Row As cls_TMSPOP In lstRows
                ' Distinct manifest IDs are collected for the next-job SMS check at the end.
                If Not lstManifestIDs.Contains(Row.ManifestID) Then lstManifestIDs.Add(Row.ManifestID)

                ' The user is looked up again only when the driver changes, when DriverID is 0, or
                ' when the last lookup found no user. With drivers 5, 5, 7 and a user found each
                ' time, rows 1 and 3 trigger lookups and row 2 reuses the result.
                If Row.DriverID <> lLastDriverID Or Row.DriverID = 0 Or lDriverUserID = 0 Then
                    ' to get the user_id to enter
                    Dim lManifestLineID As Long
                    ' The first item line's manifest line matters only when DriverID is 0;
                    ' GetUserID_FromDriver then finds the driver through that line's manifest.
                    If Row.POPCNItemLines.Count > 0 Then
                        lManifestLineID = Row.POPCNItemLines(0).ManifestLineID
                    Else
                        lManifestLineID = 0
                    End If
                    lDriverUserID = GetUserID_FromDriver(Row.DriverID, lManifestLineID, typConnection)
                    lLastDriverID = Row.DriverID
                    ' The handler's UserID is switched to the driver's user for every later row
                    ' until the reset after the loop. If an exception reaches the Catch, the
                    ' Catch restores the original user.
                    typConnection.chlHandler.UserID = lDriverUserID
                End If

                ' A year above 1 means DateArrived was read from a non-null column, because an
                ' unset Date has year 1.
                If Row.DateArrived.Year > 1 Then
                    ' The arrival time is written as a literal in yyyy/MM/dd HH:mm:ss form, and
                    ' the arrival is credited to the driver's user ID.
                    Dim strSql As String = "Update TMS_Consignment Set PickupArrivedDate = '" & Format(Row.DateArrived, "yyyy/MM/dd HH:mm:ss") & "'"
                    strSql &= ", PickupArrivedUserID = " & lDriverUserID
                    strSql &= " Where ID = " & Row.ConsignmentID

                    ' bReturn is overwritten by each later step, so the method's result reflects
                    ' only the last operation attempted.
                    bReturn = typConnection.dbcConnector.ExecSQL(strSql)
                    If bReturn = False Then typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)


                End If


                For Each pcil In Row.POPCNItemLines 'we are assuming that lines will only be added IF the pick up is ok.
                    ' Fetched for every line, though its Barcode is only used when CNItemLineID is
                    ' positive.
                    Dim typCNItemLine As cls_TMS_CNItemLine = clsCNItemLine.GetTMS_CNItemLine(pcil.CNItemLineID, typConnection)
                    ' Reason 0 sets the line Active. Otherwise the reason's parameter name picks
                    ' the branch: not-picked-up sets UnableToPickup, reject defers the line to
                    ' after the loop, and any other name changes no status but still stamps the
                    ' line as processed.
                    If pcil.ReasonID = 0 Then ' a reason id of zero means pickup OK

                        bReturn = clsTMS_Manifest.SetManifestLineTo(pcil.ManifestLineID, e_TrackingStatus.Active, typTP, pcil._FreightTypeID, typConnection, False, 0)
                        If bReturn Then
                            ' A CNItemLineID of zero or less is logged at consignment level
                            ' through clsTMSPOD with a zero value; a positive one logs the item
                            ' line's barcode through InsertBarcodeScanLog below.
                            If pcil.CNItemLineID <= 0 Then
                                'Coming in from the complete collection button which has no cnitemlines to be scanned
                                bReturn = clsTMSPOD.InsertBarcodeScanLog(typConnection, typConnection.dbcConnector.IsInTransaction(), Row.ConsignmentID, Row.ManifestID, eBarcodeScanAction.PickedUp, 0)
                            Else
                                ' log scanning of all barcodes on cnitemline
                                bReturn = InsertBarcodeScanLog(typConnection, typCNItemLine.Barcode, Row.ConsignmentID, Row.ManifestID, pcil.ManifestLineID, eBarcodeScanAction.PickedUp, lLastDriverID, lDriverUserID)

                            End If
                        End If
                    ElseIf clsParamVar.GetParamName(typConnection, pcil.ReasonID) = "PDA_NOT_PICKEDUP_REASON" Then
                        ' Same flow as the pickup branch, but the status is UnableToPickup and the
                        ' scan action is NotPickedUp.
                        bReturn = clsTMS_Manifest.SetManifestLineTo(pcil.ManifestLineID, e_TrackingStatus.UnableToPickup, typTP, pcil._FreightTypeID, typConnection, False, 0)
                        If bReturn Then
                            If pcil.CNItemLineID <= 0 Then
                                'Coming in from the complete collection button which has no cnitemlines to be scanned
                                bReturn = clsTMSPOD.InsertBarcodeScanLog(typConnection, typConnection.dbcConnector.IsInTransaction(), Row.ConsignmentID, Row.ManifestID, eBarcodeScanAction.NotPickedUp, 0)
                            Else
                                ' log scanning of all barcodes on cnitemline
                                bReturn = InsertBarcodeScanLog(typConnection, typCNItemLine.Barcode, Row.ConsignmentID, Row.ManifestID, pcil.ManifestLineID, eBarcodeScanAction.NotPickedUp, lLastDriverID, lDriverUserID)
                            End If
                        End If
                    ElseIf clsParamVar.GetParamName(typConnection, pcil.ReasonID) = "PDA_REJECT_PICKUP_REASON" Then
                        ' Rejected lines are gathered so status tracking is removed in one call
                        ' after the loop; POP IDs are added only once for the depot alert.
                        lstManifestLines_Rejected.Add(pcil.ManifestLineID)
                        If Not lstPOPs_Rejected.Contains(Row.ID) Then lstPOPs_Rejected.Add(Row.ID)
                    End If
                    ' Stamped whatever the branch or the result of the status and log calls, so
                    ' the next run's IS NULL filter skips this line even if those steps failed;
                    ' the update's own result is not checked.
                    pcil.ProcessedDatetime = Now
                    clsTMSPOPCNItemLine.UpdateTMS_POP_CNItemLine(pcil, typConnection)
                Next
                ' Stamping the POP row keeps it out of the next run's query. UpdateTMS_POP also
                ' rewrites every column, including the signature loaded earlier.
                Row.ProcessedDatetime = Now
                clsTMSPOP.UpdateTMS_POP(Row, typConnection)
            Next
            ' Both lists are filled together in the reject branch, so in practice they are empty
            ' or non-empty together.
            If lstManifestLines_Rejected.Count > 0 And lstPOPs_Rejected.Count > 0 Then 'something is selected
                'Remove status tracking
                bReturn = clsTMS_Manifest.RemoveAnyStatusTrackingFromManifest(lstManifestLines_Rejected, 0, typTP, typConnection, False)
                ' The depot alert is sent only when tracking removal succeeds; a failure reports
                ' the connector exception if one was stored.
                If Not bReturn Then
                    If typConnection.dbcConnector.GetErrorException IsNot Nothing Then typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Else
                    clsTMSPOD.SendDepotRejectPickupAlert(lstPOPs_Rejected, typConnection)
                End If

            End If

            ' Runs once per distinct manifest seen, including manifests whose rows had failed
            ' steps.
            For Each manifestID As Long In lstManifestIDs
                clsTMS_Manifest.CheckForNextJobSMSAfterPickupOrDelivery(manifestID, typConnection)
            Next

            'reset
            typConnection.chlHandler.UserID = lUserID

        Catch merr As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, merr, MsgBoxStyle.Critical)
            ' Restores the original user when an exception stops the loop while a driver's user is
            ' set.
            typConnection.chlHandler.UserID = lUserID
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the log record with GetBarcodeScanLog, then inserts it through clsTMSPOD, following
    ''' whether the connector is currently inside a transaction.
    ''' </summary>
    Protected Shared Function InsertBarcodeScanLog(ByVal typConnection As clsConnectionVars, ByVal sBarcode As String, ByVal lConsignmentID As Long,
                                                   ByVal lManifestID As Long, ByVal lManifestLineID As Long, ByVal eAction As eBarcodeScanAction, ByVal lDriverID As Long,
                                                   ByVal lUserID As Long) As Boolean
        Dim bReturn As Boolean = True
        Try

            Dim typLog As New cls_BarcodeScanLog
            bReturn = GetBarcodeScanLog(typConnection, typLog, sBarcode, lConsignmentID, lManifestID, lManifestLineID, eAction, lDriverID, lUserID)
            If bReturn Then
                ' Reached only when the record was built without error.
                bReturn = clsTMSPOD.InsertBarcodeScanLog(typLog, typConnection, typConnection.dbcConnector.IsInTransaction())
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bReturn = False
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Fills the caller's record in place through ByRef and returns False if building throws.
    ''' </summary>
    Protected Shared Function GetBarcodeScanLog(ByVal typConnection As clsConnectionVars, ByRef typLog As cls_BarcodeScanLog, ByVal sBarcode As String, ByVal lConsignmentID As Long,
                                                ByVal lManifestID As Long, ByVal lManifestLineID As Long, ByVal eAction As eBarcodeScanAction, ByVal lDriverID As Long, ByVal lUserID As Long) As Boolean
        Dim bReturn As Boolean = True
        Try
            With typLog
                .Barcode = sBarcode
                .ScanDate = Date.Now
                .UserID = lUserID
                ' Warehouse and depot are always written as 0 for scans logged from this pass.
                .WarehouseID = 0
                .DepotID = 0
                .ManifestID = lManifestID
                ' The scan action ID is read from the BARCODE_SCAN_ACTION parameter group using
                ' the enum value eAction.
                .ScanActionID = clsParamVar.GetID(typConnection, "BARCODE_SCAN_ACTION", eAction,,)

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Returns the user ID for a driver, or 0 when none is found or an error occurs. A 0 result
    ''' makes ProcessPDAPickups look the user up again on the next row.
    ''' </summary>
    Protected Shared Function GetUserID_FromDriver(ByVal lDriverID As Long, ByVal lManifestLineID As Long, ByVal typConnection As clsConnectionVars) As Long
        Dim lUserID As Long = 0
        Try
            Dim strSql As String = ""
            Dim dtsRead As Data.DataSet
            ' When the POP has no driver but a manifest line is known, the driver comes from that
            ' line's manifest, and a subquery picks its user.
            If lManifestLineID > 0 And lDriverID = 0 Then
                ' Ordering by Active DESC then PDAUserFlag DESC prefers active users, and among
                ' those users flagged for PDA use, when several users share a driver.
                strSql = "select  (Select top 1 ID FROM [User] WHERE DriverID = MNF.DriverID Order by Active DESC, PDAUserFlag DESC) as UserID "
                strSql &= ", MNF.DriverID "
                strSql &= " FROM TMS_ManifestLine MFL"
                strSql &= " JOIN TMS_Manifest MNF on MNF.ID = MFL.ManifestID"
                strSql &= " WHERE MFL.ID = " & lManifestLineID
                dtsRead = typConnection.dbcConnector.GetDataSet(strSql)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsRead) = TrueFalseErrorType.False Then
                    ' A manifest driver with no matching user gives a null UserID; the conversion
                    ' throws, the Catch reports it, and 0 is returned.
                    lUserID = dtsRead.Tables(0).Rows(0).Item("UserID")
                    lDriverID = dtsRead.Tables(0).Rows(0).Item("DriverID")

                End If
                ' Returns here even when nothing was found, leaving lUserID at 0.
                Return lUserID
            Else
                ' No driver and no manifest line leaves nothing to search on, so 0 is returned
                ' without a query.
                If lDriverID <= 0 Then Return 0

                strSql = "SELECT ID " &
                         " FROM [User]" &
                         " WHERE DriverID = " & lDriverID &
                         " Order by Active DESC, PDAUserFlag DESC "
                dtsRead = typConnection.dbcConnector.GetDataSet(strSql)
                If typConnection.dbcConnector.DatasetIsEmpty(dtsRead) = TrueFalseErrorType.False Then
                    ' The first row follows the same Active then PDAUserFlag preference; Item(0)
                    ' is the selected ID column.
                    lUserID = dtsRead.Tables(0).Rows(0).Item(0)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lUserID
    End Function
#End Region


End Class
