' Loads, saves and checks task column mapping headers in the TaskColumnMappingHeader table, each
' holding a list of cls_TaskColumnMapping child rows. Reads go from GetTaskColumnMappingHeader by
' ID to the search-clause overload, then to GetSQL_TaskColumnMappingHeader for the SELECT text,
' then to the connector's GetDataSet, and finally to Populate_TaskColumnMappingHeader, which fills
' one object. Writes build SQL text with the GetSQL_ functions and the child statements from
' DBStructure.clsTaskColumnMapping. They run it all in one transaction on the shared connector, so
' a header and its mappings are committed or rolled back together. Failures are reported through
' chlHandler.Err_Handler instead of being thrown.
Imports CentralHandlerLibrary
Imports System.Data
Imports DBConnector

Public Class clsTaskColumnMappingHeader

#Region "TaskColumnMappingHeader Populate Methods"

    ''' <summary>
    ''' Fills a header from row iRow of the first table. The child TaskColumnMapping list is not
    ''' loaded here and stays empty. On an empty dataset or an error, the default object with ID 0
    ''' is returned.
    ''' </summary>
    Public Shared Function Populate_TaskColumnMappingHeader(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TaskColumnMappingHeader
        Dim typTaskColumnMappingHeader As New cls_TaskColumnMappingHeader

        Try
            'make sure the dataset is not empty
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.True
                ' Do nothing, just return an empty typTaskColumnMappingHeader object

                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        typTaskColumnMappingHeader.ID = .Item("ID")
                        typTaskColumnMappingHeader.ScheduledTaskID = .Item("ScheduledTaskID")
                        typTaskColumnMappingHeader.PrincipalID = .Item("PrincipalID")
                        ' ToString turns a DBNull FileFormat into an empty string, and the two
                        ' dates below keep the default Date value on DBNull. A DBNull in any other
                        ' column raises an exception, which the Catch reports, and the object
                        ' comes back filled only up to that column.
                        typTaskColumnMappingHeader.FileFormat = .Item("FileFormat").ToString
                        If Not IsDBNull(.Item("CreatedDate")) Then
                            typTaskColumnMappingHeader.CreatedDate = .Item("CreatedDate")
                        End If
                        typTaskColumnMappingHeader.CreatedByID = .Item("CreatedByID")
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typTaskColumnMappingHeader.LastUpdated = .Item("LastUpdated")
                        End If
                        typTaskColumnMappingHeader.LastUpdatedByID = .Item("LastUpdatedByID")
                        typTaskColumnMappingHeader.Active = .Item("Active")
                    End With

                Case TrueFalseErrorType.Error
                    'the function encountered an error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskColumnMappingHeader
    End Function

#End Region

#Region "TaskColumnMappingHeader Insert Update Delete Methods"

    ''' <summary>
    ''' Rewrites a header and replaces all its mappings in one transaction. It updates the header
    ''' row, deletes every mapping for the header's ID, then inserts each mapping in the list. Each
    ''' step runs only if the previous one succeeded, and any failure, including a failed commit,
    ''' rolls everything back. An empty list leaves the header with no mappings. Children are
    ''' inserted with the HeaderID they already carry, since it is not set here.
    ''' </summary>
    Public Shared Function UpdateTaskColumnMappingHeader(ByVal typTaskColumnMappingHeader As cls_TaskColumnMappingHeader, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_TaskColumnMappingHeader(typTaskColumnMappingHeader, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bSuccess Then
                'first remove all the items 
                strSQL = DBStructure.clsTaskColumnMapping.GetSQL_Delete_TaskColumnMapping(typTaskColumnMappingHeader.ID, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bSuccess Then
                With typTaskColumnMappingHeader
                    'now add the items that are still there
                    For i = 0 To .TaskColumnMapping.Count - 1
                        strSQL = DBStructure.clsTaskColumnMapping.GetSQL_Insert_TaskColumnMapping(.TaskColumnMapping(i), typConnection)
                        bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                        ' Stops at the first failed insert. bSuccess stays False, so the commit is
                        ' skipped and the rollback below runs.
                        If Not bSuccess Then
                            Exit For
                        End If
                    Next
                End With
            End If

            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            bSuccess = False
            ' An exception can occur after BeginTransaction, so rolling back here keeps anything
            ' written before it from being committed.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Inserts a header and its mappings in one transaction. The new header ID is read from the
    ''' connector's Identity right after the header insert and copied into each mapping's HeaderID
    ''' before that mapping is inserted, so the header must go first. The caller's object is changed
    ''' in place. Its ID and the children's HeaderID keep the new value even if a later step fails
    ''' and the rows are rolled back.
    ''' </summary>
    Public Shared Function InsertTaskColumnMappingHeader(ByVal typTaskColumnMappingHeader As cls_TaskColumnMappingHeader, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_TaskColumnMappingHeader(typTaskColumnMappingHeader, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bSuccess Then
                With typTaskColumnMappingHeader
                    .ID = typConnection.dbcConnector.Identity
                    For i = 0 To .TaskColumnMapping.Count - 1
                        .TaskColumnMapping(i).HeaderID = typTaskColumnMappingHeader.ID
                        strSQL = DBStructure.clsTaskColumnMapping.GetSQL_Insert_TaskColumnMapping(.TaskColumnMapping(i), typConnection)
                        bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
                        If Not bSuccess Then
                            Exit For
                        End If
                    Next
                End With
            End If

            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error after reporting it;
                ' UpdateTaskColumnMappingHeader does not do this.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            bSuccess = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds the INSERT for one header. ID is not listed, so the database supplies it. CreatedDate
    ''' and LastUpdated both come from the server's getdate(), and both user columns come from the
    ''' handler's UserID, so the object's own date and user fields are ignored. On an exception an
    ''' empty string is returned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TaskColumnMappingHeader(ByVal typTaskColumnMappingHeader As cls_TaskColumnMappingHeader, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTaskColumnMappingHeader
                ' CREATE THE SQL INSERT STRING FOR THE TASKCOLUMNMAPPINGHEADER PARAMETER 
                sSQL = " INSERT INTO [TaskColumnMappingHeader] "
                sSQL &= " ( "
                sSQL &= "  [ScheduledTaskID] "
                sSQL &= ", [PrincipalID] "
                sSQL &= ", [FileFormat] "
                sSQL &= ", [CreatedDate] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUpdatedByID] "
                sSQL &= ", [Active] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ScheduledTaskID
                sSQL &= ", " & .PrincipalID
                ' FileFormat is the only value passed through Str2SQL; the numbers and the Active
                ' enum are concatenated as they are.
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FileFormat)
                sSQL &= ", getdate() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", getdate() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & .Active
                sSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Updates the row whose ID is the object's ID. CreatedDate and CreatedByID are left out, so
    ''' the creation stamp survives edits, while LastUpdated and LastUpdatedByID are refreshed.
    ''' </summary>
    Public Shared Function GetSQL_Update_TaskColumnMappingHeader(ByVal typTaskColumnMappingHeader As cls_TaskColumnMappingHeader, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTaskColumnMappingHeader
                ' CREATE THE SQL UPDATE STRING FOR THE TASKCOLUMNMAPPINGHEADER PARAMETER 
                sSQL = " UPDATE [TaskColumnMappingHeader] "
                sSQL &= " SET "
                sSQL &= "  [ScheduledTaskID] = " & .ScheduledTaskID
                sSQL &= ", [PrincipalID] = " & .PrincipalID
                sSQL &= ", [FileFormat] = " & typConnection.dbcConnector.Str2SQL(.FileFormat)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL &= ", [Active] = " & .Active
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Removes only the header row by ID; its mappings are not touched by this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TaskColumnMappingHeader(ByVal typTaskColumnMappingHeader As cls_TaskColumnMappingHeader, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' CREATE THE SQL DELETE STRING FOR THE TASKCOLUMNMAPPINGHEADER PARAMETER 
            sSQL = " DELETE [TaskColumnMappingHeader] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTaskColumnMappingHeader.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

#End Region

#Region "TaskColumnMappingHeader Select Methods"

    ''' <summary>
    ''' sCondition is appended as is after the FROM clause, so it must supply its own keyword, as in
    ''' " WHERE [ID] = 5". These column names are the ones Populate_TaskColumnMappingHeader reads,
    ''' so both must change together.
    ''' </summary>
    Public Shared Function GetSQL_TaskColumnMappingHeader(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ScheduledTaskID] "
            sSQL &= ", [PrincipalID] "
            sSQL &= ", [FileFormat] "
            sSQL &= ", [CreatedDate] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUpdatedByID] "
            sSQL &= ", [Active] "
            sSQL &= " FROM [TaskColumnMappingHeader] "
            sSQL &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Turns an ID into a clause, e.g. 42 gives " WHERE [ID] = 42", and passes it to the
    ''' search-clause overload. An unknown ID returns the default object with ID 0.
    ''' </summary>
    Public Shared Function GetTaskColumnMappingHeader(ByVal lTaskColumnMappingHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_TaskColumnMappingHeader
        Dim typTaskColumnMappingHeader As New cls_TaskColumnMappingHeader

        Try
            typTaskColumnMappingHeader = GetTaskColumnMappingHeader( _
                    " WHERE [ID] = " & lTaskColumnMappingHeaderID _
            , typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskColumnMappingHeader
    End Function

    ''' <summary>
    ''' Only the first row of the result is used, so if several headers match, the rest are ignored.
    ''' </summary>
    Public Shared Function GetTaskColumnMappingHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TaskColumnMappingHeader
        Dim typTaskColumnMappingHeader As New cls_TaskColumnMappingHeader

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_TaskColumnMappingHeader(typConnection, sSearchClause)
            typTaskColumnMappingHeader = Populate_TaskColumnMappingHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTaskColumnMappingHeader
    End Function

    ''' <summary>
    ''' Tells whether another header has the same ScheduledTaskID, PrincipalID and FileFormat.
    ''' lExceptID excludes one row so that a header being edited does not match itself: editing
    ''' header 7 passes 7, and only a different row with the same three values gives True. A
    ''' database error or an exception also yields False.
    ''' </summary>
    Public Shared Function IsExist_TaskColumnMapping(ByVal lScheduledTaskID As Long, _
                                                     ByVal lPrincipalID As Long, _
                                                     ByVal sFileFormat As String, _
                                                     ByVal typConnection As clsConnectionVars, _
                                                     Optional ByVal lExceptID As Long = 0) As Boolean

        ' Assigning to the function name sets the value returned when the Catch runs and control
        ' reaches the end.
        IsExist_TaskColumnMapping = False

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            sCondition &= " WHERE [ScheduledTaskID] = " & lScheduledTaskID
            sCondition &= " AND   [PrincipalID] = " & lPrincipalID
            sCondition &= " AND   [FileFormat] = " & typConnection.dbcConnector.Str2SQL(sFileFormat)
            sCondition &= " AND   [ID] <> " & lExceptID

            sSQL = GetSQL_TaskColumnMappingHeader(typConnection, sCondition)
            Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Case TrueFalseErrorType.Error
                    'the function encountered an error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    'no records were returned from the database so no such mapping exists
                    Return False

                Case TrueFalseErrorType.False
                    'the mapping exists in the database
                    Return True

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return IsExist_TaskColumnMapping

    End Function

#End Region

End Class

''' <summary>
''' One mapping row. HeaderID links it to cls_TaskColumnMappingHeader.ID and is set by
''' InsertTaskColumnMappingHeader.
''' </summary>
Public Class cls_TaskColumnMapping
    Public ID As Long
    Public HeaderID As Long
    Public ColumnID As Long
    Public ColumnIn As String = ""
End Class

Public Class cls_TaskColumnMappingHeader
    Public ID As Long
    Public ScheduledTaskID As Long
    Public PrincipalID As Long
    Public FileFormat As String = ""
    Public CreatedDate As Date
    Public CreatedByID As Long
    Public LastUpdated As Date
    Public LastUpdatedByID As Long
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    ''' <summary>
    ''' Created with the object, so the insert and update loops never meet a Nothing list.
    ''' </summary>
    Public TaskColumnMapping As New List(Of cls_TaskColumnMapping)
End Class
