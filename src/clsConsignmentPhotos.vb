' Reads, builds SQL for and deletes consignment photo records, and moves photos uploaded from
' handheld devices out of a queue table into image files and permanent records. Every query goes
' through the connector held by clsConnectionVars. Its three-way DatasetIsEmpty result (Error,
' False, True) decides whether rows are mapped, an error is reported through chlHandler, or an
' empty result is returned. GetConsignmentPhotos chains GetSQL_ConsignmentPhoto to
' Populate_TMS_ConsignmentPhotos. The queue processor first resolves the photo folder, then
' handles each queue row in its own transaction, temporarily switching the handler's UserID, and
' raises ProcessingComplete whenever it exits.
Imports System.Xml.Serialization
Imports System.IO
Imports System.Data.SqlClient

Public Class clsConsignmentPhotos
    ''' <summary>
    ''' Returns the photo rows matching sSearchClause, or an empty list when the query fails, finds
    ''' nothing or throws; failures are reported through chlHandler and not passed to the caller.
    ''' </summary>
    Public Shared Function GetConsignmentPhotos(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_TMS_ConsignmentPhotos)

        Dim dtsDataset As DataSet
        Dim glConsignmentEpod As New List(Of cls_TMS_ConsignmentPhotos)
        Try
            Dim sSQL As String = ""
            ' sSearchClause is appended as given after the derived-table alias, so it must carry
            ' its own WHERE keyword, for example " WHERE [ConsignmentID] = 42".
            sSQL = GetSQL_ConsignmentPhoto(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' Populate_TMS_ConsignmentPhotos repeats the emptiness check, so it can also
                    ' be called directly with any dataset.
                    glConsignmentEpod = Populate_TMS_ConsignmentPhotos(dtsDataset, typConnection)
                Case DBConnector.TrueFalseErrorType.True
                    'do nothing
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return glConsignmentEpod
    End Function

    ''' <summary>
    ''' Maps the first table of dtsDataset to one object per row; the result is empty unless
    ''' DatasetIsEmpty reports False.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentPhotos(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_TMS_ConsignmentPhotos)
        Dim glConsignmentEpod As New List(Of cls_TMS_ConsignmentPhotos)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' Resets the connector's stored error after it has been reported here.
                    typConnection.dbcConnector.ClearErrorException()

                Case DBConnector.TrueFalseErrorType.False

                    For Each Dtr As DataRow In dtsDataset.Tables(0).Rows
                        Dim typConsignmentEpod As New cls_TMS_ConsignmentPhotos

                        ' ID, ConsignmentID, EventTypeID, Latitude and Longitude are converted
                        ' without a DBNull check. A null in any of them throws and the Catch
                        ' reports it, so the list returned holds only the rows mapped before that
                        ' row. PDAUID is selected by the query but not copied.
                        typConsignmentEpod.ID = CLng(Dtr.Item("ID"))
                        typConsignmentEpod.ConsignmentID = CLng(Dtr.Item("ConsignmentID"))
                        typConsignmentEpod.EventTypeID = CInt(Dtr.Item("EventTypeID"))
                        typConsignmentEpod.FileName = Dtr.Item("FileName").ToString
                        typConsignmentEpod.Latitude = CDbl(Dtr.Item("Latitude"))
                        typConsignmentEpod.Longitude = CDbl(Dtr.Item("Longitude"))

                        ' These two columns may be null; when they are, the properties keep
                        ' whatever value a new cls_TMS_ConsignmentPhotos starts with.
                        If Not IsDBNull(Dtr.Item("LastUpdated")) Then typConsignmentEpod.LastUpdated = CDate(Dtr.Item("LastUpdated"))
                        If Not IsDBNull(Dtr.Item("LastUserID")) Then typConsignmentEpod.LastUserID = CLng(Dtr.Item("LastUserID"))
                        glConsignmentEpod.Add(typConsignmentEpod)
                    Next

                Case DBConnector.TrueFalseErrorType.True
                    'Do Nothing
            End Select
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return glConsignmentEpod
    End Function


    ''' <summary>
    ''' Builds a DELETE for the one row whose ID matches typConsignmentPhoto.ID; the text is only
    ''' returned, not executed. With ID 17 it ends in " [ID] = 17".
    ''' </summary>
    Public Shared Function GetSQL_Delete_ConsignmentPhoto(typConsignmentPhoto As cls_TMS_ConsignmentPhotos, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE FROM [TMS_ConsignmentPhotos] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typConsignmentPhoto.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


    ''' <summary>
    ''' Selects from a derived table aliased back to [TMS_ConsignmentPhotos], so sCondition can
    ''' filter or sort on the plain column names of the outer query. With the default empty
    ''' condition every photo row is returned.
    ''' </summary>
    Public Shared Function GetSQL_ConsignmentPhoto(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= " * FROM ( SELECT " & vbNewLine
            sSQL &= "  Photo.[ID] " & vbNewLine
            sSQL &= ", Photo.[PDAUID] " & vbNewLine
            sSQL &= ", Photo.[ConsignmentID] " & vbNewLine
            sSQL &= ", Photo.[EventTypeID] " & vbNewLine
            sSQL &= ", Photo.[FileName] " & vbNewLine
            sSQL &= ", Photo.[Latitude] " & vbNewLine
            sSQL &= ", Photo.[Longitude] " & vbNewLine
            sSQL &= ", Photo.[LastUpdated] " & vbNewLine
            sSQL &= ", Photo.[LastUserID] " & vbNewLine
            sSQL &= "  FROM [TMS_ConsignmentPhotos] Photo " & vbNewLine
            sSQL &= "  ) AS [TMS_ConsignmentPhotos] "
            ' Nothing is inserted before sCondition, so a filter must begin with a space and its
            ' own WHERE.
            sSQL &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the configured consignment photo folder ending in exactly one backslash, or an empty
    ''' string when the lookup fails or finds no row; the queue processor stops on that empty
    ''' string.
    ''' </summary>
    Public Function GetConsignmentPhotoDirectoryPath(typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Dim sDirectoryPath As String = ""
        Dim dtsRecords As DataSet

        sSQL = "SELECT DirectoryPath from DirectoryConfig Where DirectoryTypeID = (select ID from Param where Param = 'DIRECTORY_TYPE' and Code = 'CONSIGNMENT_PHOTO')"

        With typConnection.dbcConnector
            dtsRecords = .GetDataSet(sSQL)
            Select Case .DatasetIsEmpty(dtsRecords)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Return sDirectoryPath

                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first row is used if several DirectoryConfig rows match.
                    sDirectoryPath = dtsRecords.Tables(0).Rows(0)("DirectoryPath").ToString
                    ' Normalises the ending: "D:\Images" and "D:\Images\\" both become
                    ' "D:\Images\", so a file name can be appended directly.
                    sDirectoryPath = sDirectoryPath.TrimEnd("\") & "\"
            End Select
        End With
        Return sDirectoryPath
    End Function


    ''' <summary>
    ''' Moves each queued device photo into a .jpeg file under the photo folder and a
    ''' TMS_ConsignmentPhotos record, then removes it from the queue. Each row gets its own
    ''' transaction. A failed statement rolls back that row and ends the whole run, leaving later
    ''' rows queued for the next call.
    ''' </summary>
    Public Sub ProcessPDAConsignmentPhotoQueue(typConnection As clsConnectionVars)
        Dim sSQL As String = ""
        Dim bSuccess As Boolean = False
        Dim bInTransaction As Boolean = False
        Dim lUserID As Long = 0
        Dim bUserIDSaved As Boolean = False

        Try
            Dim sPDAID As String = ""
            Dim glPDAConsignmentIDList As New List(Of Long)
            Dim glNewConsignmentIDList As New List(Of Long)
            Dim glConsignmentEventTypeIDList As New List(Of Long)
            Dim dsDataSet As DataSet
            ' Each row may switch the handler's UserID to the device user. The original value is
            ' restored when the sub exits.
            lUserID = typConnection.chlHandler.UserID
            ' bUserIDSaved guards the restore in Finally, so the UserID is put back only once the
            ' original has actually been captured.
            bUserIDSaved = True
            Dim sPDALastUserID As String = 0

            Dim oDirectoryPath As Object = Nothing

            typConnection.dbcConnector.ClearErrorException()
            oDirectoryPath = GetConsignmentPhotoDirectoryPath(typConnection)
            ' No folder, or a failed lookup, means no work: the queue is left untouched.
            If String.IsNullOrEmpty(oDirectoryPath) Then Return

            '--------------------------------------------------------------------------
            '   First get PDA Queue
            '--------------------------------------------------------------------------
            sSQL = "SELECT * FROM PDA_ConsignmentPhotoQueue" & vbCrLf

            ' Reads the whole queue, including the image bytes in FileContent; an error or an
            ' empty queue ends the run without a report.
            dsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    Return
                Case DBConnector.TrueFalseErrorType.True
                    Return
            End Select

            '--------------------------------------------------------------------------
            '      Process the PDa Queue
            '--------------------------------------------------------------------------
            Dim sPDAUID As String = ""
            For Each Dtr As DataRow In dsDataSet.Tables(0).Rows
                sPDAUID = Dtr.Item("PDAUID")
                sPDALastUserID = Dtr.Item("LastUserID")
                ' A positive LastUserID makes that device user the handler's UserID for this row;
                ' zero or less keeps the user left by the previous row, which is not necessarily
                ' the original one.
                If CDbl(sPDALastUserID) > 0 Then
                    typConnection.chlHandler.UserID = CInt(sPDALastUserID)
                End If

                bSuccess = typConnection.dbcConnector.BeginTransaction
                If Not bSuccess Then Return
                bInTransaction = True
                '--------------------------------------------------------------------------
                '      create a temp update just to increment the status in the DB
                '      To warn other users of the DB that we are processing.
                '--------------------------------------------------------------------------
                sSQL = "UPDATE PDA_ConsignmentPhotoQueue SET PDAUID = PDAUID where id = " & Dtr.Item("ID")
                ' The no-op UPDATE writes the queue row inside the new transaction before any file
                ' or record is produced, so other sessions writing the same row wait until this
                ' transaction ends.
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    Return
                End If

                ' Write the image to the directory path
                Dim sFileName As String = oDirectoryPath + Dtr.Item("FileName") + ".jpeg"
                ' A FileName that resolves outside the folder, for example one containing "..\",
                ' is skipped: its transaction is rolled back and the row stays in the queue.
                If Not IsPathInsideDirectory(CStr(oDirectoryPath), sFileName) Then
                    typConnection.dbcConnector.RollbackTransaction()
                    bInTransaction = False
                    Continue For
                End If
                Dim FileContent As Byte() = TryCast(Dtr.Item("FileContent"), Byte())

                ' Creates the folder on first use; if it still cannot be confirmed the sub exits,
                ' and Finally restores the user and raises ProcessingComplete.
                If Not Directory.Exists(oDirectoryPath) Then
                    If Not Directory.CreateDirectory(oDirectoryPath).Exists Then
                        Exit Sub
                    End If
                End If

                ' A row with no image bytes writes no file but still gets a record and is removed
                ' from the queue. Otherwise the bytes are decoded with Image.FromStream and saved
                ' to sFileName.
                If Not FileContent Is Nothing Then                                                  ' Prepare the file for copying
                    If File.Exists(sFileName) Then File.Delete(sFileName)                           ' Check if the file exists
                    Using ms As Stream = New MemoryStream(FileContent)                              ' Copy the file
                        Using bitmap As Image = Image.FromStream(ms)
                            bitmap.Save(sFileName)
                        End Using
                    End Using
                End If

                ' IF NOT EXISTS on PDAUID stops a photo already moved from being inserted twice;
                ' the stored FileName is the full path just written, not the queued name.
                sSQL = "IF NOT EXISTS (SELECT ID FROM TMS_ConsignmentPhotos WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(sPDAUID) & ") " & vbCrLf &
                        "BEGIN " & vbCrLf &
                        " INSERT INTO TMS_ConsignmentPhotos " & vbCrLf &
                        " Select PDAUID, ConsignmentID, EventTypeID, " & typConnection.dbcConnector.Str2SQL(sFileName) & " as FileName, Latitude, Longitude, LastUpdated, LastUserID " & vbCrLf &
                        " FROM PDA_ConsignmentPhotoQueue WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(sPDAUID) & vbCrLf &
                        "END " & vbCrLf
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    Return
                End If

                ' Deletes by PDAUID rather than by ID, so every queue row sharing that PDAUID is
                ' removed along with this one.
                sSQL = "DELETE FROM PDA_ConsignmentPhotoQueue WHERE PDAUID = " & typConnection.dbcConnector.Str2SQL(sPDAUID)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    Return
                End If

                ' The file write above is not part of this transaction, so a rollback at any point
                ' leaves the saved image on disk.
                If (bSuccess) Then
                    bSuccess = typConnection.dbcConnector.CommitTransaction
                End If
                bInTransaction = False

                ' A failed commit is reported through chlHandler only when the connector holds an
                ' exception; the loop then goes on to the next row.
                If Not bSuccess Then
                    typConnection.dbcConnector.RollbackTransaction
                    If (typConnection.dbcConnector.GetErrorException IsNot Nothing) Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            Next

            ' Restores the original user after the loop; Finally does the same on every other exit
            ' path.
            typConnection.chlHandler.UserID = lUserID

        Catch ex As Exception
            ' Rolls back only a transaction that is still open; bInTransaction is cleared after
            ' each commit or skipped row, so a finished row is not rolled back again.
            If bInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            ' Without a handler, the error goes to the Windows Application event log under the
            ' source "ICS", which is registered first if it does not exist.
            If typConnection Is Nothing OrElse typConnection.chlHandler Is Nothing Then
                Dim sLogEntry As String = ""
                sLogEntry = System.Reflection.MethodInfo.GetCurrentMethod.Name & vbCrLf
                sLogEntry &= My.Application.Info.DirectoryPath & vbCrLf
                sLogEntry &= " Unable to use chlHandler, typConnection "
                If typConnection IsNot Nothing Then
                    sLogEntry &= " is not nothing "
                Else
                    sLogEntry &= " is nothing "
                End If
                sLogEntry &= ", error received is: " + vbCrLf + ex.ToString
                If Not EventLog.SourceExists("ICS", ".") Then
                    EventLog.CreateEventSource(New EventSourceCreationData("ICS", "Application"))
                End If
                Dim LogInstance As New EventLog("Application", ".", "ICS")
                LogInstance.WriteEntry(sLogEntry, EventLogEntryType.Error)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If
        Finally
            ' Runs on every exit, including the early Return paths, so a device user's ID is not
            ' left on the handler.
            If bUserIDSaved Then typConnection.chlHandler.UserID = lUserID
            ' Listeners learn that the run is over whether it finished, stopped early or failed.
            RaiseEvent ProcessingComplete(Me, New EventArgs())
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when sPath, once fully resolved, lies under sDirectory; the comparison
    ''' ignores case.
    ''' </summary>
    Private Shared Function IsPathInsideDirectory(sDirectory As String, sPath As String) As Boolean
        Try
            ' Forcing exactly one trailing separator stops a sibling folder from matching: with
            ' base "D:\Images\", the path "D:\Images2\a.jpeg" does not start with it.
            Dim sBase As String = Path.GetFullPath(sDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(sPath)
            Return sFull.StartsWith(sBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Paths that cannot be resolved, such as ones with invalid characters, count as
            ' outside.
            Return False
        End Try
    End Function

#Region "Events"

    ''' <summary>
    ''' Raised once at the end of every ProcessPDAConsignmentPhotoQueue call.
    ''' </summary>
    Public Event ProcessingComplete As EventHandler

#End Region


End Class
