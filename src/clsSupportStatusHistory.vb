' Reads and writes the status-change history of a support note, building its SQL as strings.
' GetSQL_SupportStatusHistory supplies a joined SELECT, and GetSupportStatusHistory filters it by
' note. Populate_SupportStatusHistory maps one row of the result to a cls_SupportStatusHistory.
' SaveSupportStatusHistorys joins the delete builder's SQL and one insert per history entry into a
' single batch, while InsertSupportStatusHistory runs one insert on its own. Exceptions in every
' method go to typConnection.chlHandler.Err_Handler.
Option Strict Off
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports CommonLibrary

Public Class clsSupportStatusHistory


    Public Shared Function GetSupportStatusHistory(lSupportNoteID As Long, typConnection As clsConnectionVars) As DataSet
        Dim dtsDataset As DataSet

        Try
            Dim sSql As String = ""

            ' The condition filters on the note alone and no ORDER BY is added, so entries come
            ' back in whatever order the database returns them.
            sSql = GetSQL_SupportStatusHistory(typConnection, "WHERE SupportNoteID = " & lSupportNoteID)


            ''get the data set - no localised field names
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSql)

            ' An Error result is reported, but the dataset is still defaulted and returned. After
            ' an exception the function exits without assigning a result and returns Nothing.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
            End If
            Call Mod_GlobalVariables.gcmlFunction.SetDefault(dtsDataset, "")
            GetSupportStatusHistory = dtsDataset

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
            Exit Function
        End Try
    End Function


    Public Shared Function Populate_SupportStatusHistory(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_SupportStatusHistory
        ' The new object is returned on every path. It stays at its defaults when the dataset is
        ' empty or failed, and is partly filled if a conversion throws midway.
        Dim typSupportStatusHistory As New cls_SupportStatusHistory
        Try
            With typConnection.dbcConnector
                Select Case .DatasetIsEmpty(dtsDataset)

                    Case TrueFalseErrorType.False
                        ''take the given row
                        With dtsDataset.Tables(0).Rows(lRow)


                            ' The requested row must exist. A DBNull in ID, SupportNoteID,
                            ' StatusID or StatusChangedByID makes CLng throw, while the two date
                            ' columns are guarded and keep their defaults when null.
                            typSupportStatusHistory.ID = CLng(.Item("ID"))
                            typSupportStatusHistory.SupportNoteID = CLng(.Item("SupportNoteID"))
                            typSupportStatusHistory.StatusID = CLng(.Item("StatusID"))
                            If Not IsDBNull(.Item("StatusChangedDate")) Then typSupportStatusHistory.StatusChangedDate = CDate(.Item("StatusChangedDate"))
                            typSupportStatusHistory.StatusChangedByID = CLng(.Item("StatusChangedByID"))
                            If Not IsDBNull(.Item("LastUpdated")) Then typSupportStatusHistory.LastUpdated = CDate(.Item("LastUpdated"))
                        End With
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                                 .GetErrorException,
                                                                 MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try
        Return typSupportStatusHistory
    End Function

    ''' <summary>
    ''' Inserts one history entry through ExecTransaction, unlike clsSupportLine.InsertSupportLine,
    ''' which uses ExecSQL. A False result is reported with the connector's stored exception and
    ''' returned.
    ''' </summary>
    Public Shared Function InsertSupportStatusHistory(typSupportStatusHistory As cls_SupportStatusHistory, typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False

        Try
            Dim sSql As String = ""
            sSql = GetSQL_Insert_SupportStatusHistory(typSupportStatusHistory, typConnection)

            ''execute SQL
            bRet = typConnection.dbcConnector.ExecTransaction(sSql)

            ''if SQL failed/didn't affect anything
            If bRet = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try

        InsertSupportStatusHistory = bRet
    End Function

    Public Shared Function GetSQL_Insert_SupportStatusHistory(typSupportStatusHistory As cls_SupportStatusHistory, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typSupportStatusHistory
                ''build SQL
                strSQL = " INSERT INTO [SupportStatusHistory] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [SupportNoteID] "
                strSQL = strSQL & ", [StatusID] "
                strSQL = strSQL & ", [StatusChangedDate] "
                strSQL = strSQL & ", [StatusChangedByID] "
                strSQL = strSQL & ", [LastUpdated] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & .SupportNoteID
                strSQL = strSQL & ", " & .StatusID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.StatusChangedDate)
                ' The changer's ID is taken from the object rather than from the current user, so
                ' the caller must set StatusChangedByID. Only LastUpdated is filled by the server
                ' with getdate().
                strSQL = strSQL & ", " & .StatusChangedByID
                strSQL = strSQL & ", getdate() "
                strSQL = strSQL & " ) "
            End With
        Catch ex As Exception
            ' A builder failure returns an EXEC LogCriticalError call naming this method, and that
            ' call is executed instead of the insert.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds an update of every column of the entry whose ID matches the object's. For example, ID
    ''' 9 ends the statement with "WHERE  [ID]  = 9".
    ''' </summary>
    Public Shared Function GetSQL_Update_SupportStatusHistory(typSupportStatusHistory As cls_SupportStatusHistory, typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            With typSupportStatusHistory
                ''build SQL
                sSql = " UPDATE [SupportStatusHistory] "
                sSql = sSql & " SET "
                sSql = sSql & "  [SupportNoteID] = " & .SupportNoteID
                sSql = sSql & ", [StatusID] = " & .StatusID
                sSql = sSql & ", [StatusChangedDate] = " & typConnection.dbcConnector.Date2SQL(.StatusChangedDate)
                sSql = sSql & ", [StatusChangedByID] = " & .StatusChangedByID
                sSql = sSql & ", [LastUpdated] = getdate() "
                sSql = sSql & " WHERE "
                sSql = sSql & " [ID] "
                sSql = sSql & " = "
                sSql = sSql & .ID
            End With

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function


    ''' <summary>
    ''' Deletes the whole history of a note. SaveSupportStatusHistorys puts this statement at the
    ''' head of its batch so the inserts that follow replace every stored entry.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SupportStatusHistory(lSupportNoteID As Long, typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try


            sSql = " DELETE [SupportStatusHistory] "
            sSql = sSql & " WHERE "
            sSql = sSql & " [SupportNoteID] = " & lSupportNoteID


        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function


    ''' <summary>
    ''' sCondition is appended directly after the last JOIN, so it must be empty or start with
    ''' WHERE. The User join exposes the changer's Username as StatusChangedByName.
    ''' </summary>
    Public Shared Function GetSQL_SupportStatusHistory(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSql As String = ""

        Try
            sSql = " SELECT "
            ' ID is qualified because Param, Param_ML and User also have ID columns.
            sSql = sSql & "  [SupportStatusHistory].[ID] "
            sSql = sSql & ", [SupportNoteID] "
            sSql = sSql & ", [StatusID] "
            sSql = sSql & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Status", "P_Status_ML", "StatusCode")
            sSql = sSql & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Status", "P_Status_ML", "StatusDesc")
            sSql = sSql & ", [StatusChangedDate] "
            sSql = sSql & ", [StatusChangedByID] "
            sSql = sSql & ", [SupportStatusHistory].[LastUpdated] "
            sSql = sSql & ", [User].[Username] as StatusChangedByName"

            sSql = sSql & " FROM [SupportStatusHistory] "
            ' LEFT JOINs keep history rows whose status or user has no matching record; those
            ' joined columns are then null.
            sSql = sSql & " LEFT JOIN [Param] as [P_Status] on [P_Status].[ID] = [SupportStatusHistory].[StatusID]"
            sSql = sSql & " LEFT JOIN [Param_ML] as [P_Status_ML] on [P_Status_ML].ID = [P_Status].[ID]"
            sSql = sSql & " LEFT JOIN [User] on [User].[ID] = [SupportStatusHistory].[StatusChangedByID]"

            sSql = sSql & sCondition
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    Public Shared Function SaveSupportStatusHistorys(typSupportNote As cls_Support_Notes, typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean
        Dim iLoop As Integer
        Try
            Dim sSql As String = ""
            ' The batch starts with the delete and gains one CRLF-separated insert per entry. Two
            ' entries give three statements, and an empty history leaves only the delete, which
            ' clears the stored history.
            sSql = GetSQL_Delete_SupportStatusHistory(typSupportNote.ID, typConnection)

            With typSupportNote
                ' A Nothing array throws here, before any SQL is executed, so the stored history
                ' is left as it was.
                For iLoop = 0 To .SupportStatusHistory.Length - 1
                    ' SupportNoteID must be set before the insert SQL is built, because the
                    ' builder reads it from the object. This also updates the caller's entries.
                    typSupportNote.SupportStatusHistory(iLoop).SupportNoteID = typSupportNote.ID
                    ' If an insert builder throws, its LogCriticalError statement goes into the
                    ' batch in place of that insert.
                    sSql = sSql & vbCrLf & GetSQL_Insert_SupportStatusHistory(typSupportNote.SupportStatusHistory(iLoop), typConnection)
                Next
            End With

            ''execute the delete and all inserts as one transaction: the caller's when it holds one,
            ''otherwise one that CompleteTransaction begins, and that a failure anywhere in the batch
            ''rolls back and reports
            If typConnection.dbcConnector.IsInTransaction() Then
                bRet = typConnection.dbcConnector.ExecTransaction(sSql)
            Else
                bRet = clsCommonFunctions.CompleteTransaction(typConnection, sSql)
            End If

            ''if SQL failed/didn't affect anything
            If bRet = False Then
                ' This method makes no report of its own for a False result, so any further
                ' reporting is left to the caller.
                Return False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
            Return False
        End Try

        SaveSupportStatusHistorys = bRet
    End Function

End Class
