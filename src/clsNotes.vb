' Turns rows of the FML_Notes table, joined to work centre, shift, product and batch card codes,
' into cls_FML_Notes objects, and builds INSERT, UPDATE, DELETE and SELECT text for that table by
' string concatenation. Reads run from GetFML_Notes by ID, to GetFML_Notes by clause, to
' GetSQL_FML_Notes, then to dbcConnector.GetDataSet, and finally to Populate_FML_Notes. Writes run
' from InsertFML_Notes or UpdateFML_Notes to their GetSQL builder and then to
' dbcConnector.ExecSQL. Each method catches its own exceptions and passes them to
' chlHandler.Err_Handler, so callers get a default cls_FML_Notes, False, or a fallback
' LogCriticalError statement rather than an exception. cls_FML_Notes also carries
' underscore-prefixed code strings, which only the joined SELECT fills and which its description
' methods read.
Imports System.Data.SqlClient
Public Class clsNotes

    ''' <summary>
    ''' Copies one row, by default the first, of the dataset's first table into a new cls_FML_Notes.
    ''' When the dataset is empty or the check reports an error, the new object comes back with ID 0
    ''' and default fields, and IsExist relies on that.
    ''' </summary>
    Public Shared Function Populate_FML_Notes(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_Notes
        Dim r As New cls_FML_Notes
        Try
            ' DatasetIsEmpty returns a three-way result, so an error in the check is reported
            ' separately from an empty result.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    'Do Nothing
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Val(...ToString) turns a DBNull into 0, so null ID, WorkCentreID,
                        ' BatchCardID, ProductID and UpdatedByID columns become 0 rather than
                        ' failing.
                        r.ID = Val(.Item("ID").ToString)
                        ' Null dates leave the field at the default DateTime, whose year is 1;
                        ' Describe tests Year > 1900 to skip such dates.
                        If Not IsDBNull(.Item("DateCreated")) Then r.DateCreated = .Item("DateCreated")
                        If Not IsDBNull(.Item("DateUpdated")) Then r.DateUpdated = .Item("DateUpdated")
                        If Not IsDBNull(.Item("ShiftStartDate")) Then r.ShiftStartDate = .Item("ShiftStartDate")
                        r.WorkCentreID = Val(.Item("WorkCentreID").ToString)
                        r.BatchCardID = Val(.Item("BatchCardID").ToString)
                        r.ProductID = Val(.Item("ProductID").ToString)
                        ' ShiftID, CreatedByID and NoteType are assigned without Val, so those
                        ' columns must be non-null here; a null raises an exception that the Catch
                        ' reports, and r is returned only partly filled.
                        r.ShiftID = .Item("ShiftID")
                        r.CreatedByID = .Item("CreatedByID")
                        r.UpdatedByID = Val(.Item("UpdatedByID").ToString)
                        r.NoteType = .Item("NoteType")
                        r.Notes = .Item("Notes").ToString
                        ' These columns exist only as aliases in the joined SELECT from
                        ' GetSQL_FML_Notes, so a dataset from other SQL without them fails at this
                        ' point.
                        r._WorkCentreCode = .Item("WorkCentreCode").ToString
                        r._ShiftCode = .Item("ShiftCode").ToString
                        r._ProductCode = .Item("ProductCode").ToString
                        r._BatchNumber = .Item("BatchNumber").ToString
                    End With
                Case DBConnector.TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' r is returned even after an error, so callers always receive an object, never Nothing.
        Populate_FML_Notes = r
    End Function 'Populate_FML_Notes
    ''' <summary>
    ''' Returns True only when ExecSQL reports success; on failure, the connector's stored exception
    ''' is passed to the error handler.
    ''' </summary>
    Public Shared Function UpdateFML_Notes(ByVal typFML_Notes As cls_FML_Notes, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            ' When the builder itself failed, it returns a LogCriticalError statement, and that
            ' statement is what gets executed here.
            sSQL = GetSQL_Update_FML_Notes(typFML_Notes, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function 'UpdateFML_Notes

    ''' <summary>
    ''' The new row's ID is not read back, so typFML_Notes.ID keeps whatever value it had before the
    ''' insert.
    ''' </summary>
    Public Shared Function InsertFML_Notes(ByVal typFML_Notes As cls_FML_Notes, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FML_Notes(typFML_Notes, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function


    ''' <summary>
    ''' ID is not in the column list, so the object's ID is never written. DateCreated comes from
    ''' the server's GETDATE(), and CreatedByID comes from the current chlHandler.UserID, not from
    ''' the object's fields.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_Notes(ByVal typFML_Notes As cls_FML_Notes, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_FML_Notes = ""
        Try
            With typFML_Notes
                GetSQL_Insert_FML_Notes = " INSERT INTO [FML_Notes] "
                GetSQL_Insert_FML_Notes &= " ( "
                GetSQL_Insert_FML_Notes &= "  [DateCreated] "
                GetSQL_Insert_FML_Notes &= ", [DateUpdated] "
                GetSQL_Insert_FML_Notes &= ", [ShiftStartDate] "
                GetSQL_Insert_FML_Notes &= ", [WorkCentreID] "
                GetSQL_Insert_FML_Notes &= ", [BatchCardID] "
                GetSQL_Insert_FML_Notes &= ", [ProductID] "
                GetSQL_Insert_FML_Notes &= ", [ShiftID] "
                GetSQL_Insert_FML_Notes &= ", [CreatedByID] "
                GetSQL_Insert_FML_Notes &= ", [UpdatedByID] "
                GetSQL_Insert_FML_Notes &= ", [NoteType] "
                GetSQL_Insert_FML_Notes &= ", [Notes] "
                GetSQL_Insert_FML_Notes &= " ) "
                GetSQL_Insert_FML_Notes &= " VALUES "
                GetSQL_Insert_FML_Notes &= " ( "
                GetSQL_Insert_FML_Notes &= "  GETDATE() "
                GetSQL_Insert_FML_Notes &= ", " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                GetSQL_Insert_FML_Notes &= ", " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
                ' Numeric fields are concatenated as their plain digits; only the dates go through
                ' Date2SQL and only Notes goes through Str2SQL.
                GetSQL_Insert_FML_Notes &= ", " & .WorkCentreID
                GetSQL_Insert_FML_Notes &= ", " & .BatchCardID
                GetSQL_Insert_FML_Notes &= ", " & .ProductID
                GetSQL_Insert_FML_Notes &= ", " & .ShiftID
                GetSQL_Insert_FML_Notes &= ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_FML_Notes &= ", " & .UpdatedByID
                ' Concatenating the enum writes its underlying numeric value into the statement.
                GetSQL_Insert_FML_Notes &= ", " & .NoteType
                GetSQL_Insert_FML_Notes &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_FML_Notes &= " ) "
            End With
        Catch ex As Exception
            GetSQL_Insert_FML_Notes = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' DateCreated and CreatedByID are written back from the object, so it should come from
    ''' Populate_FML_Notes. An object made with New would overwrite them with a default date and 0.
    ''' DateUpdated and UpdatedByID are always taken from the server time and the current user.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_Notes(ByVal typFML_Notes As cls_FML_Notes, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_FML_Notes = ""
        Try
            With typFML_Notes
                GetSQL_Update_FML_Notes = " UPDATE [FML_Notes] "
                GetSQL_Update_FML_Notes &= " SET "
                GetSQL_Update_FML_Notes &= "  [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                GetSQL_Update_FML_Notes &= ", [DateUpdated] = GETDATE() "
                GetSQL_Update_FML_Notes &= ", [ShiftStartDate] = " & typConnection.dbcConnector.Date2SQL(.ShiftStartDate)
                GetSQL_Update_FML_Notes &= ", [WorkCentreID] = " & .WorkCentreID
                GetSQL_Update_FML_Notes &= ", [BatchCardID] = " & .BatchCardID
                GetSQL_Update_FML_Notes &= ", [ProductID] = " & .ProductID
                GetSQL_Update_FML_Notes &= ", [ShiftID] = " & .ShiftID
                GetSQL_Update_FML_Notes &= ", [CreatedByID] = " & .CreatedByID
                GetSQL_Update_FML_Notes &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_FML_Notes &= ", [NoteType] = " & .NoteType
                GetSQL_Update_FML_Notes &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_FML_Notes &= " WHERE "
                GetSQL_Update_FML_Notes &= " [ID] "
                GetSQL_Update_FML_Notes &= " = "
                ' The target row is chosen by the object's ID alone.
                GetSQL_Update_FML_Notes &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_FML_Notes = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only builds the statement; nothing here executes it, so the caller must run it through the
    ''' connector.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_Notes(ByVal typFML_Notes As cls_FML_Notes, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_FML_Notes = ""
        Try
            GetSQL_Delete_FML_Notes = " DELETE [FML_Notes] "
            GetSQL_Delete_FML_Notes &= " WHERE "
            GetSQL_Delete_FML_Notes &= " [ID] = " & typFML_Notes.ID
        Catch ex As Exception
            GetSQL_Delete_FML_Notes = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the joined query in a derived table named [FML_Notes]. That lets sCondition refer to
    ''' plain column names, including the WorkCentreCode, ShiftCode, ProductCode and BatchNumber
    ''' aliases. sCondition is appended as is, so it must carry its own leading space and keyword,
    ''' for example " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_FML_Notes(ByVal typConnection As clsConnectionVars, _
                                      Optional ByVal sCondition As String = "") As String
        GetSQL_FML_Notes = ""
        Try
            'Set the Return Clauses
            GetSQL_FML_Notes = " SELECT "
            GetSQL_FML_Notes &= " * FROM "
            GetSQL_FML_Notes &= " ( "
            GetSQL_FML_Notes &= "  SELECT "
            GetSQL_FML_Notes &= "  N.[ID] "
            GetSQL_FML_Notes &= ", N.[DateCreated] "
            GetSQL_FML_Notes &= ", N.[DateUpdated] "
            GetSQL_FML_Notes &= ", N.[ShiftStartDate] "
            GetSQL_FML_Notes &= ", N.[WorkCentreID] "
            GetSQL_FML_Notes &= ", N.[BatchCardID] "
            GetSQL_FML_Notes &= ", N.[ProductID] "
            GetSQL_FML_Notes &= ", N.[ShiftID] "
            GetSQL_FML_Notes &= ", N.[CreatedByID] "
            GetSQL_FML_Notes &= ", N.[UpdatedByID] "
            GetSQL_FML_Notes &= ", N.[NoteType] "
            GetSQL_FML_Notes &= ", N.[Notes] "
            GetSQL_FML_Notes &= ", WC.[Code] AS WorkCentreCode "
            GetSQL_FML_Notes &= ", [Shift].[Code] AS ShiftCode "
            GetSQL_FML_Notes &= ", P.[Code] AS ProductCode "
            GetSQL_FML_Notes &= ", BC.[BatchNumber] "
            'Set the table
            GetSQL_FML_Notes &= " FROM [FML_Notes] N "
            ' LEFT JOINs keep notes whose referenced rows are missing or whose IDs are 0. Their
            ' codes come back null and become empty strings in Populate_FML_Notes.
            GetSQL_FML_Notes &= " LEFT JOIN [MFG_WorkCentre] WC ON WC.ID = N.WorkCentreID "
            GetSQL_FML_Notes &= " LEFT JOIN [Shift] ON [Shift].ID = N.ShiftID "
            GetSQL_FML_Notes &= " LEFT JOIN [Product] P ON P.ID = N.ProductID "
            GetSQL_FML_Notes &= " LEFT JOIN [FML_BatchCard] BC ON BC.ID = N.BatchCardID "
            GetSQL_FML_Notes &= " ) AS [FML_Notes] "
            GetSQL_FML_Notes &= sCondition
        Catch ex As Exception
            GetSQL_FML_Notes = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#Region "Functions to read the Table and return a single value"
    ''' <summary>
    ''' Convenience overload: an ID of 42 becomes the clause " WHERE [ID] = 42" for the string
    ''' overload.
    ''' </summary>
    Public Shared Function GetFML_Notes(ByVal lFML_NotesID As Long, _
                           ByVal typConnection As clsConnectionVars) As cls_FML_Notes
        GetFML_Notes = New cls_FML_Notes
        Try
            GetFML_Notes = GetFML_Notes(" WHERE [ID] = " & lFML_NotesID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the first matching row is mapped; further matches in the dataset are ignored.
    ''' </summary>
    Public Shared Function GetFML_Notes(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_Notes
        Dim typTemp As New cls_FML_Notes
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FML_Notes(typConnection, sSearchClause)
            typTemp = Populate_FML_Notes(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        GetFML_Notes = typTemp
    End Function

    ''' <summary>
    ''' DATEDIFF in days compares calendar dates only, so a shift starting at 22:00 matches a
    ''' reporting date given at 00:00 of the same day.
    ''' </summary>
    Public Shared Function IsExist(ByVal dtReportingDate As DateTime, _
                                    ByVal lWorkCentreID As Long, _
                                    ByVal lShiftID As Long, _
                                    ByVal typConnection As clsConnectionVars) As Boolean
        IsExist = False
        Try
            Dim iID As Long = GetFML_Notes(" WHERE " & _
                            " DATEDIFF(d,[ShiftStartDate]," & typConnection.dbcConnector.Date2SQL(dtReportingDate) & ") = 0 " & _
                            " AND [WorkCentreID] = " & lWorkCentreID.ToString & _
                            " AND [ShiftID] = " & lShiftID.ToString, typConnection).ID
            ' Existence is inferred from the ID, because an empty result leaves the returned
            ' object's ID at 0.
            IsExist = iID > 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Same test as the overload above, narrowed further by product.
    ''' </summary>
    Public Shared Function IsExist(ByVal dtReportingDate As DateTime, _
                                  ByVal lWorkCentreID As Long, _
                                  ByVal lShiftID As Long, _
                                  ByVal lProductID As Long, _
                                  ByVal typConnection As clsConnectionVars) As Boolean
        IsExist = False
        Try
            Dim iID As Long = GetFML_Notes(" WHERE " & _
                            " DATEDIFF(d,[ShiftStartDate]," & typConnection.dbcConnector.Date2SQL(dtReportingDate) & ") = 0 " & _
                            " AND [WorkCentreID] = " & lWorkCentreID.ToString & _
                            " AND [ShiftID] = " & lShiftID.ToString & _
                            " AND [ProductID] = " & lProductID.ToString, typConnection).ID
            IsExist = iID > 0
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region
End Class 'clsNotes
''' <summary>
''' A field holder for one note row. The underscore-prefixed codes are filled only when reading
''' through the joined SELECT, and the insert and update builders never write them.
''' </summary>
Public Class cls_FML_Notes
    Public ID As Long
    Public DateCreated As DateTime
    Public DateUpdated As DateTime
    Public ShiftStartDate As DateTime
    Public WorkCentreID As Long
    Public BatchCardID As Long
    Public ShiftID As Long
    Public CreatedByID As Long
    Public UpdatedByID As Long
    Public Notes As String = ""
    ''' <summary>
    ''' Starts as Undefined, which GetAddedDescription rejects until a real type is set.
    ''' </summary>
    Public NoteType As eNoteType = eNoteType.Undefined
    Public ProductID As Long
    Public _ShiftCode As String
    Public _WorkCentreCode As String
    Public _ProductCode As String
    Public _BatchNumber As String


    ''' <summary>
    ''' Builds a one-line label for BatchCard and ShiftNotes types and returns an empty string for
    ''' any other type. The date part uses the "DATE_Medium" format through mlpProcessor and is left
    ''' out when the date is still the default, so such a label starts with ", Shift ...".
    ''' </summary>
    Public Function Describe(ByVal typConnection As clsConnectionVars) As String
        Describe = String.Empty
        Try
            Select Case NoteType
                Case eNoteType.BatchCard
                    If ShiftStartDate.Year > 1900 Then
                        Describe = typConnection.mlpProcessor.FormatDate(ShiftStartDate, "DATE_Medium")
                    End If
                    Describe &= ", Shift " & _ShiftCode
                    Describe &= ", Batch " & _BatchNumber
                Case eNoteType.ShiftNotes
                    If ShiftStartDate.Year > 1900 Then
                        Describe = typConnection.mlpProcessor.FormatDate(ShiftStartDate, "DATE_Medium")
                    End If
                    Describe &= ", Shift " & _ShiftCode
                Case Else
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a multi-line label. The first line is the shift start date in "d/MM/yyyy", where "/"
    ''' is the culture's date separator. For ShiftNotes, each part appears only when its ID is above
    ''' 0; for example, WorkCentreID 0, ShiftID 3 and ProductID 0 give the date line followed by "
    ''' Shift " and the shift code. Any type other than BatchCard or ShiftNotes throws, and the
    ''' Catch reports it, so an empty string is returned.
    ''' </summary>
    Public Function GetAddedDescription(ByVal typConnection As clsConnectionVars) As String
        GetAddedDescription = String.Empty
        Try
            Select Case NoteType
                Case eNoteType.BatchCard
                    GetAddedDescription = ShiftStartDate.Date.ToString("d/MM/yyyy") & vbNewLine
                    GetAddedDescription &= _WorkCentreCode & " Shift " & _ShiftCode & vbNewLine
                    GetAddedDescription &= _BatchNumber
                Case eNoteType.ShiftNotes
                    GetAddedDescription = ShiftStartDate.Date.ToString("d/MM/yyyy") & vbNewLine
                    If WorkCentreID > 0 Then
                        GetAddedDescription &= _WorkCentreCode
                    End If
                    If ShiftID > 0 Then
                        GetAddedDescription &= " Shift " & _ShiftCode & vbNewLine
                    End If
                    If ProductID > 0 Then
                        GetAddedDescription &= " Product " & _ProductCode & vbNewLine
                    End If
                Case eNoteType.Undefined
                    Throw New Exception("NoteType not handled")
                Case Else
                    Throw New Exception("NoteType not handled")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
