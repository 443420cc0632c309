' Defines plain data holders for pre-delivery confirmation headers and lines, plus a class of
' shared methods that moves line records between those holders and the
' TMS_PreDeliveryConfirmationLine table. Reads pass a caller's WHERE clause through
' GetSQL_TMS_PreDeliveryConfirmationLine to the connector's GetDataSet, then through
' Populate_TMS_PreDeliveryConfirmationLine, one object per row. Writes build a SQL string with a
' GetSQL_ method and run it through the connector's transaction calls, opening and committing
' their own transaction only when the caller says none is active. Each data access method catches
' its exceptions and reports them through the connection's handler instead of throwing, so callers
' learn of failure only through the value returned.
Option Explicit On
Option Strict On
Imports CentralHandlerLibrary

''' <summary>
''' Header record whose lines live in CNPreDeliveryLines; that list is created with the object, so
''' lines can be added straight away without a Nothing check.
''' </summary>
Public Class cls_TMS_CNPreDelivery
    Public ID As Long
    Public DateCreated As Date
    Public CreatedByID As Long
    Public LastUpdated As Date
    Public UpdatedByID As Long
    Public BookedWith As String = ""
    Public ConfirmationResultID As Long
    Public BookinDate As Date
    Public SenderReceiverID As Long
    Public CNPreDeliveryLines As New List(Of cls_TMS_CNPreDeliveryLine)
End Class
''' <summary>
''' One line of a cls_TMS_CNPreDelivery, tied to its header through CNPreDeliveryID; Notes starts as
''' an empty string rather than Nothing.
''' </summary>
Public Class cls_TMS_CNPreDeliveryLine
    Public ID As Long
    Public ConsignmentID As Long
    Public CNPreDeliveryID As Long
    Public ConfirmedDeliveryDate As Date
    Public Notes As String = ""
End Class
Public Class cls_TMS_PreDeliveryConfirmation
    Public ID As Long
    Public SenderReceiverID As Long
    Public ManifestID As Long
    Public ManifestStartDate As Date
    Public ManifestFinishDate As Date
    Public ConsignmentDeliveryDate As Date
    Public DateCreated As Date
    Public CreatedByID As Long
    Public LastUpdated As Date
    Public UpdatedByID As Long
    Public BookedWith As String = ""
    ''' <summary>
    ''' Unlike CNPreDeliveryLines on the other header class, this list is not created with the
    ''' object and is Nothing until a caller assigns one.
    ''' </summary>
    Public Lines As List(Of cls_TMS_PreDeliveryConfirmationLine)
    ''' <summary>
    ''' The underscore-prefixed fields are not read or written by any SQL in this file; callers fill
    ''' them for display.
    ''' </summary>
    Public _SenderReceiverCode As String = ""
    Public _SenderReceiverName As String = ""
    Public _ManifestNumber As String = ""

    ''' <summary>
    ''' Returns True when the calendar day of dtThisDate falls between ManifestStartDate and
    ''' ManifestFinishDate, inclusive at both ends. Only the argument has its time stripped, so the
    ''' bounds are compared with whatever time of day they hold: with a finish of 17:00 on some day,
    ''' any time on that day passes, because the argument is reduced to midnight.
    ''' </summary>
    Public Function IsWithinManifestDeliveryDates(dtThisDate As Date) As Boolean
        IsWithinManifestDeliveryDates = False
        If dtThisDate.Date >= Me.ManifestStartDate And dtThisDate.Date <= Me.ManifestFinishDate Then
            IsWithinManifestDeliveryDates = True
        End If
    End Function
End Class

''' <summary>
''' In-memory form of one TMS_PreDeliveryConfirmationLine row. Fields ID through CreatedByID map one
''' to one onto the columns used by the SELECT, INSERT and UPDATE builders below.
''' </summary>
Public Class cls_TMS_PreDeliveryConfirmationLine
    Public ID As Long
    Public PreDeliveryConfirmationID As Long
    ''' <summary>
    ''' The pair ReferenceTableTypeID and ReferenceTableID identifies the record being confirmed;
    ''' GetPreDeliveryAttempts filters on exactly this pair.
    ''' </summary>
    Public ReferenceTableTypeID As Long
    Public ReferenceTableID As Long
    Public ConfirmResultID As Long
    ''' <summary>
    ''' Per-record attempt counter; GetPreDeliveryAttempts returns the highest stored value for a
    ''' given reference pair.
    ''' </summary>
    Public AttemptNumber As Integer
    Public Notes As String
    Public ConfirmedDeliveryDate As Date
    Public DateCreated As Date
    Public CreatedByID As Long
    ''' <summary>
    ''' Fields from here down are never loaded or saved by the methods in this file; they carry
    ''' values set by callers.
    ''' </summary>
    Public _eResult As clsPreDeliveryConfirmation.enumResult
    Public _eDocumentType As clsPreDeliveryConfirmation.enumDocumentType
    Public _DocumentTypeDesc As String
    Public _ConsignmentID As Long
    Public _ConsignmentNumber As String
    Public _RemoveFromManifest As Boolean
    Public _OriginalNotes As String
End Class

Public Class clsPreDeliveryConfirmationLine
    ''' <summary>
    ''' Copies row iRow of the first table into a new line object. An empty dataset gives back a
    ''' fresh object with ID 0, and a connector error is reported, not thrown, so callers cannot
    ''' tell the two apart from the result alone.
    ''' </summary>
    Public Shared Function Populate_TMS_PreDeliveryConfirmationLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_PreDeliveryConfirmationLine

        Populate_TMS_PreDeliveryConfirmationLine = New cls_TMS_PreDeliveryConfirmationLine

        Try
            ' DatasetIsEmpty answers with a three-way value: Error is reported, False means rows
            ' exist and are read, and True falls through, leaving the blank object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' iRow must be a valid index into the first table; GetLines passes each index
                    ' in turn, and the lookups by ID or clause pass 0.
                    With dtsDataset.Tables(0).Rows(iRow)
                        Populate_TMS_PreDeliveryConfirmationLine.ID = CLng(.Item("ID"))
                        Populate_TMS_PreDeliveryConfirmationLine.PreDeliveryConfirmationID = CLng(.Item("PreDeliveryConfirmationID"))
                        Populate_TMS_PreDeliveryConfirmationLine.ReferenceTableTypeID = CLng(.Item("ReferenceTableTypeID"))
                        Populate_TMS_PreDeliveryConfirmationLine.ReferenceTableID = CLng(.Item("ReferenceTableID"))
                        Populate_TMS_PreDeliveryConfirmationLine.ConfirmResultID = CLng(.Item("ConfirmResultID"))
                        Populate_TMS_PreDeliveryConfirmationLine.AttemptNumber = CInt(.Item("AttemptNumber"))
                        ' ToString turns a DBNull column into an empty string, so Notes is never
                        ' Nothing after a load.
                        Populate_TMS_PreDeliveryConfirmationLine.Notes = CStr(.Item("Notes").ToString())
                        ' A NULL date column is skipped, leaving the field at the default Date
                        ' value.
                        If Not IsDBNull(.Item("ConfirmedDeliveryDate")) Then Populate_TMS_PreDeliveryConfirmationLine.ConfirmedDeliveryDate = CDate(.Item("ConfirmedDeliveryDate"))
                        If Not IsDBNull(.Item("DateCreated")) Then Populate_TMS_PreDeliveryConfirmationLine.DateCreated = CDate(.Item("DateCreated"))
                        Populate_TMS_PreDeliveryConfirmationLine.CreatedByID = CLng(.Item("CreatedByID"))

                    End With
            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Runs the UPDATE for one line. With IsInTransaction False the method begins, commits or rolls
    ''' back its own transaction; with True it only executes and leaves commit to the caller.
    ''' Returns True only when execution, and commit when it owns one, both succeed.
    ''' </summary>
    Public Shared Function UpdateTMS_PreDeliveryConfirmationLine(ByVal typTMS_PreDeliveryConfirmationLine As cls_TMS_PreDeliveryConfirmationLine, ByVal typConnection As clsConnectionVars, ByVal IsInTransaction As Boolean) As Boolean
        UpdateTMS_PreDeliveryConfirmationLine = False
        Try
            Dim sSQL As String = ""

            If Not IsInTransaction Then typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_PreDeliveryConfirmationLine(typTMS_PreDeliveryConfirmationLine, typConnection)

            UpdateTMS_PreDeliveryConfirmationLine = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' When the method owns the transaction, the commit result replaces the execution
            ' result, so a failed commit also leads into the rollback branch below.
            If Not IsInTransaction Then If UpdateTMS_PreDeliveryConfirmationLine Then UpdateTMS_PreDeliveryConfirmationLine = typConnection.dbcConnector.CommitTransaction()

            If Not UpdateTMS_PreDeliveryConfirmationLine Then
                ' This rollback is not conditioned on IsInTransaction, so a failed statement also
                ' rolls back a transaction the caller opened.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clearing the stored error keeps a later call from reporting this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch Ex As Exception
            ' In the exception path, only a transaction this method opened is rolled back.
            If Not IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

        Return UpdateTMS_PreDeliveryConfirmationLine

    End Function

    ''' <summary>
    ''' Runs the INSERT for one line with the same transaction rules as the update, and writes the
    ''' new identity back into the object's ID so the caller can use the key at once.
    ''' </summary>
    Public Shared Function InsertTMS_PreDeliveryConfirmationLine(ByVal typTMS_PreDeliveryConfirmationLine As cls_TMS_PreDeliveryConfirmationLine, ByVal typConnection As clsConnectionVars, ByVal IsInTransaction As Boolean) As Boolean
        InsertTMS_PreDeliveryConfirmationLine = False

        Try
            Dim sSQL As String = ""

            If Not IsInTransaction Then typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_TMS_PreDeliveryConfirmationLine(typTMS_PreDeliveryConfirmationLine, typConnection)

            InsertTMS_PreDeliveryConfirmationLine = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Identity is read right after execution on the same connector, before any commit, so
            ' it refers to the row just inserted.
            typTMS_PreDeliveryConfirmationLine.ID = typConnection.dbcConnector.Identity()

            If Not IsInTransaction Then If InsertTMS_PreDeliveryConfirmationLine Then InsertTMS_PreDeliveryConfirmationLine = typConnection.dbcConnector.CommitTransaction()

            If Not InsertTMS_PreDeliveryConfirmationLine Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch Ex As Exception
            If Not IsInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the INSERT text. The column list and the VALUES list must stay in the same order;
    ''' adding a column means editing both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_PreDeliveryConfirmationLine(ByVal typTMS_PreDeliveryConfirmationLine As cls_TMS_PreDeliveryConfirmationLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_PreDeliveryConfirmationLine = ""

        Try
            With typTMS_PreDeliveryConfirmationLine
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine = " INSERT INTO [TMS_PreDeliveryConfirmationLine] "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= " ( "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= "  [PreDeliveryConfirmationID] "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", [ReferenceTableTypeID] "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", [ReferenceTableID] "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", [ConfirmResultID] "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", [AttemptNumber] "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", [Notes] "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", [ConfirmedDeliveryDate] "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", [DateCreated] "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", [CreatedByID] "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= " ) "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= " VALUES "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= " ( "

                ' Numeric fields are concatenated unquoted, so a Long such as 42 lands in the
                ' statement as the digits 42.
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= "  " & .PreDeliveryConfirmationID
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", " & .ReferenceTableTypeID
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", " & .ReferenceTableID
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", " & .ConfirmResultID
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", " & .AttemptNumber
                ' Text and dates go through the connector's Str2SQL and Date2SQL helpers, which
                ' produce the literal form for the statement rather than raw concatenation.
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", " & typConnection.dbcConnector.Date2SQL(.ConfirmedDeliveryDate)
                ' DateCreated and CreatedByID come from server time and the handler's UserID, not
                ' from the object's fields.
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", GETDATE() "
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= ", " & typConnection.chlHandler.UserID
                GetSQL_Insert_TMS_PreDeliveryConfirmationLine &= " ) "

            End With

        Catch Ex As Exception
            ' On failure the builder returns a statement that calls LogCriticalError with this
            ' method's name, so whatever executes the string runs that call instead of partial
            ' SQL.
            GetSQL_Insert_TMS_PreDeliveryConfirmationLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the UPDATE text for the row whose ID matches the object's ID. DateCreated and
    ''' CreatedByID are set the same way as on insert, to server time and the handler's UserID, not
    ''' from the object.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_PreDeliveryConfirmationLine(ByVal typTMS_PreDeliveryConfirmationLine As cls_TMS_PreDeliveryConfirmationLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_PreDeliveryConfirmationLine = ""

        Try
            With typTMS_PreDeliveryConfirmationLine
                GetSQL_Update_TMS_PreDeliveryConfirmationLine = " UPDATE [TMS_PreDeliveryConfirmationLine] "
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= " SET "

                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= "  [PreDeliveryConfirmationID] = " & .PreDeliveryConfirmationID
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= ", [ReferenceTableTypeID] = " & .ReferenceTableTypeID
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= ", [ReferenceTableID] = " & .ReferenceTableID
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= ", [ConfirmResultID] = " & .ConfirmResultID
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= ", [AttemptNumber] = " & .AttemptNumber
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= ", [ConfirmedDeliveryDate] = " & typConnection.dbcConnector.Date2SQL(.ConfirmedDeliveryDate)
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= ", [DateCreated] = GETDATE() "
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= ", [CreatedByID] = " & typConnection.chlHandler.UserID
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= " WHERE "
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= " [ID] "
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= " = "
                GetSQL_Update_TMS_PreDeliveryConfirmationLine &= .ID

            End With

        Catch Ex As Exception
            GetSQL_Update_TMS_PreDeliveryConfirmationLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds, but does not run, a DELETE for the row matching the object's ID; the caller executes
    ''' the text.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_PreDeliveryConfirmationLine(ByVal typTMS_PreDeliveryConfirmationLine As cls_TMS_PreDeliveryConfirmationLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_PreDeliveryConfirmationLine = ""

        Try
            GetSQL_Delete_TMS_PreDeliveryConfirmationLine = " DELETE [TMS_PreDeliveryConfirmationLine] "
            GetSQL_Delete_TMS_PreDeliveryConfirmationLine &= " WHERE "
            GetSQL_Delete_TMS_PreDeliveryConfirmationLine &= " [ID] = " & typTMS_PreDeliveryConfirmationLine.ID

        Catch Ex As Exception
            GetSQL_Delete_TMS_PreDeliveryConfirmationLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the SELECT for all line columns. sCondition is appended as given, so it must carry
    ''' its own WHERE keyword, as the callers here do; an empty string selects every row. The column
    ''' names here must match the names Populate reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_PreDeliveryConfirmationLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_TMS_PreDeliveryConfirmationLine = ""

        Try
            GetSQL_TMS_PreDeliveryConfirmationLine = " SELECT "
            GetSQL_TMS_PreDeliveryConfirmationLine &= "  [ID] "
            GetSQL_TMS_PreDeliveryConfirmationLine &= ", [PreDeliveryConfirmationID] "
            GetSQL_TMS_PreDeliveryConfirmationLine &= ", [ReferenceTableTypeID] "
            GetSQL_TMS_PreDeliveryConfirmationLine &= ", [ReferenceTableID] "
            GetSQL_TMS_PreDeliveryConfirmationLine &= ", [ConfirmResultID] "
            GetSQL_TMS_PreDeliveryConfirmationLine &= ", [AttemptNumber] "
            GetSQL_TMS_PreDeliveryConfirmationLine &= ", [Notes] "
            GetSQL_TMS_PreDeliveryConfirmationLine &= ", [ConfirmedDeliveryDate] "
            GetSQL_TMS_PreDeliveryConfirmationLine &= ", [DateCreated] "
            GetSQL_TMS_PreDeliveryConfirmationLine &= ", [CreatedByID] "
            GetSQL_TMS_PreDeliveryConfirmationLine &= " FROM [TMS_PreDeliveryConfirmationLine] "
            GetSQL_TMS_PreDeliveryConfirmationLine &= sCondition

        Catch Ex As Exception
            GetSQL_TMS_PreDeliveryConfirmationLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Lookup by primary key; delegates to the overload that takes a clause.
    ''' </summary>
    Public Shared Function GetTMS_PreDeliveryConfirmationLine(ByVal lTMS_PreDeliveryConfirmationLineID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_PreDeliveryConfirmationLine
        GetTMS_PreDeliveryConfirmationLine = New cls_TMS_PreDeliveryConfirmationLine

        Try
            GetTMS_PreDeliveryConfirmationLine = GetTMS_PreDeliveryConfirmationLine(" WHERE [ID] = " & lTMS_PreDeliveryConfirmationLineID, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Runs the select with the given clause and populates from row 0 only; extra matching rows are
    ''' ignored and no match yields a blank object with ID 0.
    ''' </summary>
    Public Shared Function GetTMS_PreDeliveryConfirmationLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_PreDeliveryConfirmationLine
        GetTMS_PreDeliveryConfirmationLine = New cls_TMS_PreDeliveryConfirmationLine

        Try
            Dim sSQL As String = ""

            sSQL = clsPreDeliveryConfirmationLine.GetSQL_TMS_PreDeliveryConfirmationLine(typConnection, sSearchClause)

            GetTMS_PreDeliveryConfirmationLine = clsPreDeliveryConfirmationLine.Populate_TMS_PreDeliveryConfirmationLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns all lines belonging to one header, selected by PreDeliveryConfirmationID.
    ''' </summary>
    Public Shared Function GetLines(lPreDeliveryConfirmationID As Long, typConnection As clsConnectionVars) As List(Of cls_TMS_PreDeliveryConfirmationLine)
        GetLines = New List(Of cls_TMS_PreDeliveryConfirmationLine)

        Try
            GetLines = GetLines(" WHERE PreDeliveryConfirmationID = " & lPreDeliveryConfirmationID, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns one object per row the clause matches, in the order the database returns them, since
    ''' the select adds no ORDER BY. An empty table gives an empty list.
    ''' </summary>
    Public Shared Function GetLines(ByVal sWhere As String, typConnection As clsConnectionVars) As List(Of cls_TMS_PreDeliveryConfirmationLine)
        GetLines = New List(Of cls_TMS_PreDeliveryConfirmationLine)

        Try
            Dim sSQL As String = ""
            sSQL = clsPreDeliveryConfirmationLine.GetSQL_TMS_PreDeliveryConfirmationLine(typConnection, sWhere)
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            For I As Integer = 0 To ds.Tables(0).Rows.Count - 1
                ' Populate re-checks the dataset on each call and reads only the row at index I.
                Dim t As cls_TMS_PreDeliveryConfirmationLine = Populate_TMS_PreDeliveryConfirmationLine(ds, typConnection, I)
                GetLines.Add(t)
            Next
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the highest AttemptNumber stored for a reference type and ID pair, and through the
    ''' ByRef argument that row's ConfirmedDeliveryDate. With no matching rows it returns 1 and
    ''' leaves the caller's date untouched.
    ''' </summary>
    Public Shared Function GetPreDeliveryAttempts(lTableTypeID As Long, lReferenceTableID As Long, typConnection As clsConnectionVars, ByRef dteConfirmedDeliveryDate As Date) As Integer
        ' 1 is the result when nothing is found, or when an exception happens before a row is
        ' read.
        GetPreDeliveryAttempts = 1

        Try
            Dim sSQL As String = ""

            ' ISNULL turns a NULL attempt number into 0 so CInt below gets a number.
            sSQL = "SELECT ISNULL(AttemptNumber,0) as AttemptNumber, ConfirmedDeliveryDate FROM TMS_PreDeliveryConfirmationLine WHERE "
            sSQL &= " ReferenceTableTypeID = " & lTableTypeID
            sSQL &= " AND ReferenceTableID = " & lReferenceTableID
            ' Sorting descending puts the highest attempt in row 0: stored attempts 1, 3 and 2
            ' return 3 together with the date from the attempt-3 row.
            sSQL &= " ORDER BY AttemptNumber DESC"

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    GetPreDeliveryAttempts = CInt(dtsDataset.Tables(0).Rows(0).Item("AttemptNumber"))
                    ' The ByRef date is written only in this branch, so callers should set a
                    ' starting value before the call.
                    dteConfirmedDeliveryDate = CDate(dtsDataset.Tables(0).Rows(0).Item("ConfirmedDeliveryDate"))
            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
