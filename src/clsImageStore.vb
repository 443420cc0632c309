' Maps rows of the ImageStore table to cls_ImageStore objects and writes them back, using static
' helpers that share one clsConnectionVars for database access and error reporting. Reads go from
' GetImageStore or GetImageStoreList to GetSQL_ImageStore, which builds the SELECT, and then to
' Populate_ImageStoreList, which turns the DataSet into objects. Writes start at SaveImageStore,
' which picks InsertImageStore or UpdateImageStore. Each of those gets its statement from a
' GetSQL_ builder and runs it inside its own transaction. The image bytes do not appear in the SQL
' text: the builders write the object's _ImageContent_VarName as a placeholder, and the write
' methods bind the bytes under that same name. Failures are reported through the handler and not
' thrown, so callers see False, an empty or partial list, or a default object or Nothing.
Option Strict On

Imports DBConnector
Imports CentralHandlerLibrary
Imports ICS_Enums

Public Class clsImageStore

    ' Returns List of ImageStore (cls_ImageStore) objects.
    Public Shared Function Populate_ImageStoreList(ByVal dtsDataset As DataSet, _
            ByVal typConnection As clsConnectionVars) As List(Of cls_ImageStore)

        ' Created before the Try, so any rows added before a failing row are still returned.
        Dim typResult As New List(Of cls_ImageStore)

        Try
            ' Only the first table of the DataSet is read. The True (empty) case adds nothing, so
            ' no rows gives an empty list, not Nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typNewImageStore As New cls_ImageStore
                        With typNewImageStore
                            ' Every column except the two dates is converted without a DBNull
                            ' check, so a null there throws and ends the loop through the Catch.
                            .ID = CLng(drwRow.Item("ID"))
                            .ReferenceTypeID = CLng(drwRow.Item("ReferenceTypeID"))
                            .ReferenceID = CLng(drwRow.Item("ReferenceID"))
                            ' DirectCast does not convert, so the column must already hold a byte
                            ' array.
                            .ImageContent = DirectCast(drwRow.Item("ImageContent"), Byte())
                            .EnteredByID = CLng(drwRow.Item("EnteredByID"))
                            ' A null date leaves the field at Date's default value.
                            If Not IsDBNull(drwRow.Item("EnteredDate")) Then
                                .EnteredDate = CDate(drwRow.Item("EnteredDate"))
                            End If
                            .LastUserID = CLng(drwRow.Item("LastUserID"))
                            If Not IsDBNull(drwRow.Item("LastUpdated")) Then
                                .LastUpdated = CDate(drwRow.Item("LastUpdated"))
                            End If
                            ' The stored integer is cast straight to YesNoType, matching the
                            ' numeric value the write builders put into the SQL.
                            .Active = CType(CInt(drwRow.Item("Active")), YesNoType)
                        End With
                        typResult.Add(typNewImageStore)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult

    End Function


    ''' <summary>
    ''' Runs the UPDATE built from the object inside a transaction and returns True only when both
    ''' the statement and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateImageStore(ByVal typImageStore As cls_ImageStore, _
            ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnResult As Boolean = False

        Dim strSQL As String

        Try
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_ImageStore(typImageStore, typConnection)

            ' The key must equal the placeholder written into strSQL so the bytes bind to it; both
            ' come from the same _ImageContent_VarName field.
            Dim hsParameters As New Hashtable
            hsParameters(typImageStore._ImageContent_VarName) = typImageStore.ImageContent
            blnResult = typConnection.dbcConnector.ExecTransaction(strSQL, hsParameters)

            ' Commit is tried only after a successful execute, and its result replaces the execute
            ' result, so a failed commit also counts as failure.
            If blnResult Then
                blnResult = typConnection.dbcConnector.CommitTransaction
            End If

            ' One rollback and report covers both an execute failure and a commit failure; the
            ' reported error is whatever the connector last recorded.
            If Not blnResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception at any step, BeginTransaction included, leads to a rollback and a
            ' report.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Uses the same transaction pattern as UpdateImageStore with the INSERT statement. The new
    ''' row's ID is not read back, so a later SaveImageStore on the same object still sees ID 0 and
    ''' inserts again.
    ''' </summary>
    Public Shared Function InsertImageStore(ByVal typImageStore As cls_ImageStore, _
                ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnResult As Boolean = False

        Dim strSQL As String

        Try
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_ImageStore(typImageStore, typConnection)

            Dim hsParameters As New Hashtable
            hsParameters(typImageStore._ImageContent_VarName) = typImageStore.ImageContent
            blnResult = typConnection.dbcConnector.ExecTransaction(strSQL, hsParameters)

            If blnResult Then
                blnResult = typConnection.dbcConnector.CommitTransaction
            End If

            If Not blnResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' The connector's recorded error is cleared here after it is reported, while the
                ' update path leaves it in place.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult

    End Function
    ''' <summary>
    ''' Chooses insert or update by checking whether the row exists first. An unsaved object (ID 0)
    ''' or a missing row is inserted. If the check fails, nothing is written and False is returned.
    ''' </summary>
    Public Shared Function SaveImageStore(ByVal typImageStore As cls_ImageStore, _
                ByVal typConnection As clsConnectionVars) As Boolean

        ' Stays False when the existence check reports an error or throws.
        Dim blnResult As Boolean

        If typImageStore.ID = 0 Then
            blnResult = InsertImageStore(typImageStore, typConnection)
        Else
            Try
                ' Example: ID 42 runs the full SELECT with " WHERE [ID] = 42". An empty result
                ' means there is no such row, so the object is inserted, and because [ID] is not
                ' in the insert's column list, 42 is not kept.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(GetSQL_ImageStore(typConnection, " WHERE [ID] = " & CStr(typImageStore.ID))))
                    Case TrueFalseErrorType.True
                        blnResult = InsertImageStore(typImageStore, typConnection)
                    Case TrueFalseErrorType.False
                        blnResult = UpdateImageStore(typImageStore, typConnection)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        End If

        Return blnResult

    End Function

    ''' <summary>
    ''' Builds the INSERT text. It returns an empty string when the placeholder name is empty, and a
    ''' LogCriticalError call if building throws, in which case the caller executes that call in
    ''' place of the insert.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ImageStore(ByVal typImageStore As cls_ImageStore, _
                ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            With typImageStore
                ' Without a placeholder there is nowhere to bind the image bytes, so no statement
                ' is built.
                If ._ImageContent_VarName = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[ImageContent] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                strSQL = " INSERT INTO [ImageStore] "
                strSQL &= " ( "

                ' [ID] is not listed, so the table supplies it.
                strSQL &= "  [ReferenceTypeID] "
                strSQL &= ", [ReferenceID] "
                strSQL &= ", [ImageContent] "
                strSQL &= ", [EnteredByID] "
                strSQL &= ", [EnteredDate] "
                strSQL &= ", [LastUserID] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [Active] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "

                strSQL &= "  " & CStr(.ReferenceTypeID)
                strSQL &= ", " & CStr(.ReferenceID)
                strSQL &= ", " & ._ImageContent_VarName
                strSQL &= ", " & CStr(.EnteredByID)
                ' EnteredDate goes through Date2SQL for its SQL form; if it was never set, it
                ' holds Date's default value.
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                strSQL &= ", " & CStr(.LastUserID)
                ' LastUpdated is taken from the server clock, so the object's LastUpdated field is
                ' ignored here.
                strSQL &= ", GETDATE() "
                ' CStr on the enum gives its underlying number, which is what
                ' Populate_ImageStoreList reads back with CInt.
                strSQL &= ", " & CStr(.Active)

                strSQL &= " ) "

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function


    ''' <summary>
    ''' Builds the UPDATE for the row with the object's ID, with the same empty-placeholder and
    ''' LogCriticalError fallbacks as the insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_ImageStore(ByVal typImageStore As cls_ImageStore, _
            ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            With typImageStore
                If ._ImageContent_VarName = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[ImageContent] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                strSQL = " UPDATE [ImageStore] "
                strSQL &= " SET "

                ' EnteredByID and EnteredDate are not in the SET list, so the original entry
                ' details are kept on every update.
                strSQL &= " [ReferenceTypeID]" & " = " & CStr(.ReferenceTypeID)
                strSQL &= ", [ReferenceID]" & " = " & CStr(.ReferenceID)
                strSQL &= ", [ImageContent]" & " = " & ._ImageContent_VarName
                strSQL &= ", [LastUserID]" & " = " & CStr(.LastUserID)
                ' As on insert, LastUpdated comes from the server clock and the object's value is
                ' not used.
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [Active]" & " = " & CStr(.Active)

                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                ' SaveImageStore sends objects with ID 0 to insert, so this WHERE is reached from
                ' there only with a nonzero ID.
                strSQL &= CStr(.ID)

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function


    ''' <summary>
    ''' Only builds the DELETE text keyed on the object's ID; nothing in this class runs it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ImageStore(ByVal typImageStore As cls_ImageStore, _
            ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String

        Try
            strSQL = " DELETE [ImageStore] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & CStr(typImageStore.ID)

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must start with a space and a
    ''' keyword, e.g. " WHERE [ReferenceID] = 7"; an empty value selects every row. ImageContent is
    ''' always fetched, so listing many rows loads all their images.
    ''' </summary>
    Public Shared Function GetSQL_ImageStore(ByVal typConnection As clsConnectionVars, _
            Optional ByVal sCondition As String = "") As String

        Dim strSQL As String

        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [ReferenceTypeID] "
            strSQL &= ", [ReferenceID] "
            strSQL &= ", [ImageContent] "
            strSQL &= ", [EnteredByID] "
            strSQL &= ", [EnteredDate] "
            strSQL &= ", [LastUserID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [Active] "
            strSQL &= " FROM [ImageStore] "
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function


    ''' <summary>
    ''' When nothing matches, returns an object with ID 0, the same as when the read fails.
    ''' </summary>
    Public Shared Function GetImageStore(ByVal lImageStoreID As Long, _
            ByVal typConnection As clsConnectionVars) As cls_ImageStore

        Dim typResult As New cls_ImageStore

        Try
            typResult = GetImageStore(" WHERE [ID] = " & CStr(lImageStoreID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typResult

    End Function

    ''' <summary>
    ''' Returns the first mapped row, in whatever order the query yields unless the clause adds
    ''' ORDER BY, and a new object when nothing matches. If an exception reaches the Catch, the
    ''' function ends without a Return and yields Nothing.
    ''' </summary>
    Public Shared Function GetImageStore(ByVal sSearchClause As String, _
            ByVal typConnection As clsConnectionVars) As cls_ImageStore

        Try
            Dim strSQL As String = GetSQL_ImageStore(typConnection, sSearchClause)
            Dim typList As List(Of cls_ImageStore) = Populate_ImageStoreList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            If typList.Count > 0 Then Return typList.Item(0)
            Return New cls_ImageStore

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' On failure this returns the list created above, so callers get an empty list, not Nothing.
    ''' </summary>
    Public Shared Function GetImageStoreList(ByVal sSearchClause As String, _
            ByVal typConnection As clsConnectionVars) As List(Of cls_ImageStore)

        Dim typResult As New List(Of cls_ImageStore)

        Try
            Dim strSQL As String = GetSQL_ImageStore(typConnection, sSearchClause)
            typResult = Populate_ImageStoreList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult

    End Function


End Class


Public Class cls_ImageStore

    ''' <summary>
    ''' 0 marks an object that is not yet saved, which SaveImageStore inserts.
    ''' </summary>
    Public ID As Long
    Public ReferenceTypeID As Long
    Public ReferenceID As Long
    ''' <summary>
    ''' Bound under _ImageContent_VarName on every insert and update, so the image is rewritten even
    ''' when unchanged.
    ''' </summary>
    Public ImageContent As Byte() = Nothing
    Public EnteredByID As Long
    Public EnteredDate As Date
    Public LastUserID As Long
    Public LastUpdated As Date
    ''' <summary>
    ''' New objects start active.
    ''' </summary>
    Public Active As YesNoType = YesNoType.Yes

    ''' <summary>
    ''' Not read or written by any query in this file.
    ''' </summary>
    Public ImageDocType As eImageDocType

    ' Specific
    Public _ImageContent_VarName As String = "?"

End Class
