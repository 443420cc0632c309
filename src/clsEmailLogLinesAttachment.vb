' Reads and writes rows of the EmailLogLinesAttachment table, each holding one file's name, size
' and bytes tied to an email log line, and moves those bytes between disk and memory. The GetSQL_
' functions only build SQL text; InsertEmailLogLinesAttachment and the GetEmailLogLinesAttachment
' functions run it through typConnection.dbcConnector, and Populate_EmailLogLinesAttachment turns
' a returned DataSet row into a cls_EmailLogLinesAttachment. Every function reports failures
' through typConnection.chlHandler.Err_Handler instead of rethrowing, so callers get a default or
' partly filled result rather than an exception. GetFileContent and SaveToLocalDisk let attachment
' bytes be loaded from a file before an insert and written back to disk after a read.
Imports System.IO
Public Class clsEmailLogLinesAttachment

#Region "Insert Update"
    ''' <summary>
    ''' Copies the row at index lRow of the first table into a new object; lRow defaults to 0, so
    ''' callers get the first row. CLng, CDbl and DirectCast throw on a DBNull in ID,
    ''' EmaiLlogLinesID, FileSzie or Attachment, and the object comes back partly filled after the
    ''' handler reports it.
    ''' </summary>
    Friend Shared Function Populate_EmailLogLinesAttachment(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_EmailLogLinesAttachment

        Dim typReturn As New cls_EmailLogLinesAttachment
        Try

            ' A result of 0 is the only case that reads a row and -1 is reported as an error; any
            ' other result falls through and returns the unfilled new object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case 0

                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typReturn.ID = CLng(.Item("ID"))
                        typReturn.EmaiLlogLinesID = CLng(.Item("EmaiLlogLinesID"))
                        typReturn.FileName = .Item("FileName").ToString
                        typReturn.FileSzie = CDbl(.Item("FileSzie"))
                        typReturn.Attachment = DirectCast(.Item("Attachment"), Byte())
                    End With
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)


            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        Return typReturn

    End Function

    ''' <summary>
    ''' Builds the INSERT text and runs it with the attachment bytes supplied separately, returning
    ''' True only when ExecSQL succeeds. The ID column is not written, so its value is left to the
    ''' database.
    ''' </summary>
    Public Shared Function InsertEmailLogLinesAttachment(ByVal typEmailLogLinesAttachment As cls_EmailLogLinesAttachment, ByVal typConnection As clsConnectionVars) As Boolean
        InsertEmailLogLinesAttachment = False
        Try
            Dim sSQLCmd As String = ""
            Dim ht As New Hashtable
            sSQLCmd = GetSQL_Insert_EmailLogLinesAttachment(typEmailLogLinesAttachment, typConnection)
            ' Only an empty string stops here; the LogCriticalError text the builder returns on
            ' failure is not empty, so it would still be executed.
            If sSQLCmd = "" Then Exit Function
            ' The INSERT text names _Attachment_VarName in its VALUES list, and this table entry
            ' maps that name to the byte array, so the binary content reaches ExecSQL as a value
            ' instead of being spliced into the SQL text.
            ht(typEmailLogLinesAttachment._Attachment_VarName) = typEmailLogLinesAttachment.Attachment
            If typConnection.dbcConnector.ExecSQL(sSQLCmd, ht) Then
                InsertEmailLogLinesAttachment = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Numbers are concatenated as literals and FileName goes through Str2SQL. Attachment is
    ''' written as the parameter name rather than its bytes, so the text only works together with a
    ''' matching parameter table like the one built in InsertEmailLogLinesAttachment.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_EmailLogLinesAttachment(ByVal typEmailLogLinesAttachment As cls_EmailLogLinesAttachment, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_EmailLogLinesAttachment = ""
        Try

            With typEmailLogLinesAttachment
                GetSQL_Insert_EmailLogLinesAttachment = " INSERT INTO [EmailLogLinesAttachment] "
                GetSQL_Insert_EmailLogLinesAttachment &= " ( "
                GetSQL_Insert_EmailLogLinesAttachment &= "  [EmaiLlogLinesID] "
                GetSQL_Insert_EmailLogLinesAttachment &= ", [FileName] "
                GetSQL_Insert_EmailLogLinesAttachment &= ", [FileSzie] "
                GetSQL_Insert_EmailLogLinesAttachment &= ", [Attachment] "
                GetSQL_Insert_EmailLogLinesAttachment &= " ) "
                GetSQL_Insert_EmailLogLinesAttachment &= " VALUES "
                GetSQL_Insert_EmailLogLinesAttachment &= " ( "
                GetSQL_Insert_EmailLogLinesAttachment &= "  " & .EmaiLlogLinesID
                GetSQL_Insert_EmailLogLinesAttachment &= ", " & typConnection.dbcConnector.Str2SQL(.FileName)
                ' InvariantCulture keeps a period as the decimal separator: a size of 1234.5 is
                ' written as 1234.5 even where the current culture would give 1234,5, whose comma
                ' would split the VALUES list into an extra value.
                GetSQL_Insert_EmailLogLinesAttachment &= ", " & .FileSzie.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_EmailLogLinesAttachment &= ", " & ._Attachment_VarName
                GetSQL_Insert_EmailLogLinesAttachment &= " ) "
            End With
        Catch ex As Exception
            ' On failure the text becomes a call to LogCriticalError with this method's name, so a
            ' caller that executes it runs that procedure instead of the insert.
            GetSQL_Insert_EmailLogLinesAttachment = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Matches on ID alone, e.g. ID 7 gives a WHERE clause of [ID] = 7. The text is only returned,
    ''' not executed.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_EmailLogLinesAttachment(ByVal typEmailLogLinesAttachment As cls_EmailLogLinesAttachment, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_EmailLogLinesAttachment = ""
        Try
            With typEmailLogLinesAttachment
                GetSQL_Delete_EmailLogLinesAttachment = " DELETE [EmailLogLinesAttachment] "
                GetSQL_Delete_EmailLogLinesAttachment &= " WHERE "
                GetSQL_Delete_EmailLogLinesAttachment &= " [ID] = " & .ID
            End With
        Catch ex As Exception
            GetSQL_Delete_EmailLogLinesAttachment = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get Parameter"
    ''' <summary>
    ''' sCondition is appended unchanged after the FROM clause, so it must begin with a space and
    ''' its own keyword, e.g. ' WHERE [ID] = 5'. With the default empty string, every row is
    ''' selected.
    ''' </summary>
    Friend Shared Function GetSQL_EmailLogLinesAttachment(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_EmailLogLinesAttachment = ""
        Try
            GetSQL_EmailLogLinesAttachment = " SELECT "
            GetSQL_EmailLogLinesAttachment &= "  [ID] "
            GetSQL_EmailLogLinesAttachment &= ", [EmaiLlogLinesID] "
            GetSQL_EmailLogLinesAttachment &= ", [FileName] "
            GetSQL_EmailLogLinesAttachment &= ", [FileSzie] "
            GetSQL_EmailLogLinesAttachment &= ", [Attachment] "
            GetSQL_EmailLogLinesAttachment &= " FROM [EmailLogLinesAttachment] "
            GetSQL_EmailLogLinesAttachment &= sCondition
        Catch ex As Exception
            GetSQL_EmailLogLinesAttachment = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in a clause, e.g. 42 becomes ' WHERE [ID] = 42', and delegates to the string
    ''' overload; when nothing matches, an unfilled object is returned.
    ''' </summary>
    Public Shared Function GetEmailLogLinesAttachment(ByVal lEmailLogLinesAttachmentID As Long, ByVal typConnection As clsConnectionVars) As cls_EmailLogLinesAttachment
        Dim typEmailLogLinesAttachment As New cls_EmailLogLinesAttachment
        Try
            Dim sSearchClause As String = " WHERE [ID] = " & lEmailLogLinesAttachmentID
            typEmailLogLinesAttachment = GetEmailLogLinesAttachment(sSearchClause, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typEmailLogLinesAttachment
    End Function

    ''' <summary>
    ''' Only row 0 is read, so when a log line has several attachments just one comes back, in
    ''' whatever order the database returns them.
    ''' </summary>
    Public Shared Function GetEmailLogLinesAttachment_EmailLogLinesID(ByVal lEmailLogLinesID As Long, ByVal typConnection As clsConnectionVars) As cls_EmailLogLinesAttachment
        Dim typEmailLogLinesAttachment As New cls_EmailLogLinesAttachment
        Try
            Dim sSearchClause As String = " WHERE [EmailLogLinesID] = " & lEmailLogLinesID
            typEmailLogLinesAttachment = GetEmailLogLinesAttachment(sSearchClause, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typEmailLogLinesAttachment
    End Function

    Friend Shared Function GetEmailLogLinesAttachment(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_EmailLogLinesAttachment

        Dim typReturn As cls_EmailLogLinesAttachment = New cls_EmailLogLinesAttachment

        Try
            Dim sSQLCmd As String = ""
            sSQLCmd = GetSQL_EmailLogLinesAttachment(typConnection, sSearchClause)
            typReturn = Populate_EmailLogLinesAttachment(typConnection.dbcConnector.GetDataSet(sSQLCmd), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function
#End Region

    ''' <summary>
    ''' The function value is assigned only after a full read, so any failure, such as a missing
    ''' file under FileMode.Open, returns Nothing.
    ''' </summary>
    Public Shared Function GetFileContent(ByVal sFileName As String, ByVal typConnection As clsConnectionVars) As Byte()
        Try

            Dim sourceStream As FileStream
            sourceStream = New FileStream(sFileName, FileMode.Open)
            Using sourceStream
                Dim reader As New BinaryReader(sourceStream)
                ' CInt caps the length at Int32.MaxValue; a longer file overflows here, and the
                ' error is reported through the handler.
                Dim contentAsByteArray As Byte() = reader.ReadBytes(CInt(sourceStream.Length))
                reader.Close()
                sourceStream.Close()
                GetFileContent = contentAsByteArray
            End Using


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function

    ''' <summary>
    ''' FileMode.Create replaces any existing file at the path; True is returned only after the
    ''' bytes are written and the stream is closed.
    ''' </summary>
    Public Shared Function SaveToLocalDisk(ByVal sOutputPathFile As String, ByVal bytFileContent As Byte(), ByVal typConnection As clsConnectionVars) As Boolean
        SaveToLocalDisk = False
        Try
            Using sourceStream As New FileStream(sOutputPathFile, FileMode.Create)
                Dim reader As New BinaryWriter(sourceStream)
                reader.Write(bytFileContent)
                reader.Close()
                sourceStream.Close()
                sourceStream.Dispose()
            End Using
            SaveToLocalDisk = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function
End Class
