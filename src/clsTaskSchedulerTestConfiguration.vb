' Maps rows of the SYS_TaskScheduleAutomatedTestConfiguration table to
' TaskSchedulerTestConfiguration objects and back, and also compares two files byte by byte. Reads
' go from a GetSYS_ function to GetSQL_SYS_ (which builds the SELECT), then to the connector's
' GetDataSet, then to one of the two Populate_ functions, which copy columns into objects by
' column name. Writes go from Update or Insert to the matching GetSQL_ builder and run as a single
' transaction on the connector held by the shared clsConnectionVars. Each database method catches
' its own exceptions, reports them through chlHandler.Err_Handler, and returns an empty string, an
' empty list, a default object or False instead of throwing.
Imports System.Data
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports DBConnector.DBConnector
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography
Imports icsSync.cls_Sync

''' <summary>
''' The table named in this attribute is the same one the SQL builders in
''' clsTaskSchedulerTestConfiguration hard-code, so renaming it means changing both places.
''' </summary>
<icsSync.cls_Sync.Table("SYS_TaskScheduleAutomatedTestConfiguration", IsSync:=False, SyncType:="icsSync.cls_Sync")>
Public Class TaskSchedulerTestConfiguration
    Inherits clsSync
    ''' <summary>
    ''' This is the key column. The update and delete statements use it in their WHERE clause, and
    ''' the insert never writes it, so after InsertSYS_ the object still holds whatever ID it had
    ''' before.
    ''' </summary>
    Public Property ID As Long
    Public Property TestName As String
    Public Property XMLSettingsFileName As String
    Public Property Database As String
    Public Property SchedulerInstance As String
    Public Property TaskName As String
    Public Property ClassName As String
    Public Property InputFilePath As String
    Public Property OutputFilePath As String
    Public Property CompareOutputFilePath As String
    ''' <summary>
    ''' Result is not a column in any statement here, and neither Populate_ function sets it, so it
    ''' keeps its default value after a load.
    ''' </summary>
    Public Property Result As TaskResult
    Public Property ClientName As String
End Class
''' <summary>
''' All members are Shared and take a clsConnectionVars whose dbcConnector runs the SQL and whose
''' chlHandler receives errors; no state is kept between calls.
''' </summary>
Public Class clsTaskSchedulerTestConfiguration
    ''' <summary>
    ''' Populate_' Populate a variable with SYS_TaskScheduleAutomatedTestConfigurations data
    ''' </summary>
    ''' <param name="dtsDataset">SYS_TaskScheduleAutomatedTestConfigurations Dataset</param>
    ''' <param name="typConnection">SQL Connection</param>
    ''' <returns>SYS_TaskScheduleAutomatedTestConfigurations Populated Object Otherwise Empty</returns>
    Public Shared Function Populate_SYS_TaskScheduleAutomatedTestConfigurations(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of TaskSchedulerTestConfiguration)
        ' The list is created before the Try so the caller always gets one, even when the dataset
        ' is Nothing or has no tables. If a row fails partway through, the rows already added stay
        ' in the list.
        Dim optSYS_TaskScheduleAutomatedTestConfigurations = New List(Of TaskSchedulerTestConfiguration)

        Try
            Dim typSYS_TaskScheduleAutomatedTestConfiguration As New TaskSchedulerTestConfiguration

            ' Only the first table is read. An empty table gives an empty list and no error
            ' report.
            For Each myRow As DataRow In dtsDataset.Tables(0).Rows
                ' A new object is needed for each row; reusing one instance would add the same
                ' reference to the list again and again, and every entry would show the last row's
                ' values.
                typSYS_TaskScheduleAutomatedTestConfiguration = New TaskSchedulerTestConfiguration
                With typSYS_TaskScheduleAutomatedTestConfiguration
                    ' CLng throws on a DBNull ID, which ends the loop through the Catch. The
                    ' string columns below instead turn DBNull into an empty string through
                    ' ToString.
                    .ID = CLng(myRow.Item("ID"))
                    .TestName = myRow.Item("TestName").ToString
                    .XMLSettingsFileName = myRow.Item("XMLSettingsFileName").ToString
                    .Database = myRow.Item("Database").ToString
                    .SchedulerInstance = myRow.Item("SchedulerInstance").ToString
                    .TaskName = myRow.Item("TaskName").ToString
                    .ClassName = myRow.Item("ClassName").ToString
                    .InputFilePath = myRow.Item("InputFilePath").ToString
                    .OutputFilePath = myRow.Item("OutputFilePath").ToString
                    .CompareOutputFilePath = myRow.Item("CompareOutputFilePath").ToString
                    .ClientName = myRow.Item("ClientName").ToString
                End With
                optSYS_TaskScheduleAutomatedTestConfigurations.Add(typSYS_TaskScheduleAutomatedTestConfiguration)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return optSYS_TaskScheduleAutomatedTestConfigurations
    End Function

    ''' <summary>
    ''' Populate_' Populate a variable with SYS_TaskScheduleAutomatedTestConfiguration data
    ''' </summary>
    ''' <param name="dtsDataset">SYS_TaskScheduleAutomatedTestConfiguration Dataset</param>
    ''' <param name="typConnection">SQL Connection</param>
    ''' <returns>SYS_TaskScheduleAutomatedTestConfiguration Populated Object Otherwise Empty</returns>
    Public Shared Function Populate_SYS_TaskScheduleAutomatedTestConfiguration(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As TaskSchedulerTestConfiguration
        ' The object is returned unchanged (ID 0, strings Nothing) when the dataset has no rows,
        ' when the connector reports an error, or when iRow is out of range.
        Dim typSYS_TaskScheduleAutomatedTestConfiguration As New TaskSchedulerTestConfiguration

        Try
            ' DatasetIsEmpty gives a three-way answer: False means rows exist, True means there
            ' are none (not handled here, so the default object comes back with no report), and
            ' Error means the connector itself failed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case Is = TrueFalseErrorType.False
                    ' iRow is not checked against the row count. For example, iRow 3 on a two-row
                    ' table throws, the Catch below reports it, and the default object is
                    ' returned.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typSYS_TaskScheduleAutomatedTestConfiguration.ID = CLng(.Item("ID"))
                        typSYS_TaskScheduleAutomatedTestConfiguration.TestName = .Item("TestName").ToString
                        typSYS_TaskScheduleAutomatedTestConfiguration.XMLSettingsFileName = .Item("XMLSettingsFileName").ToString
                        typSYS_TaskScheduleAutomatedTestConfiguration.Database = .Item("Database").ToString
                        typSYS_TaskScheduleAutomatedTestConfiguration.SchedulerInstance = .Item("SchedulerInstance").ToString
                        typSYS_TaskScheduleAutomatedTestConfiguration.TaskName = .Item("TaskName").ToString
                        typSYS_TaskScheduleAutomatedTestConfiguration.ClassName = .Item("ClassName").ToString
                        typSYS_TaskScheduleAutomatedTestConfiguration.InputFilePath = .Item("InputFilePath").ToString
                        typSYS_TaskScheduleAutomatedTestConfiguration.OutputFilePath = .Item("OutputFilePath").ToString
                        typSYS_TaskScheduleAutomatedTestConfiguration.CompareOutputFilePath = .Item("CompareOutputFilePath").ToString
                        typSYS_TaskScheduleAutomatedTestConfiguration.ClientName = .Item("ClientName").ToString
                    End With
                Case Is = TrueFalseErrorType.Error
                    ' The exception passed on here is the one the connector has stored, not one
                    ' thrown inside this method.
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSYS_TaskScheduleAutomatedTestConfiguration
    End Function

    ''' <summary>
    ''' Runs the generated UPDATE in its own transaction and returns True only when both the
    ''' statement and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateSYS_TaskScheduleAutomatedTestConfiguration(ByVal typSYS_TaskScheduleAutomatedTestConfiguration As TaskSchedulerTestConfiguration, ByVal typConnection As clsConnectionVars) As Boolean
        '-Initialize the Dataset value
        Dim blnResult As Boolean = False
        Try
            Dim sSQL = ""
            ' The transaction is opened before ExecTransaction so the statement runs inside it;
            ' the lines below then either commit it or roll it back.
            typConnection.dbcConnector.BeginTransaction()

            '-Update SQL for SYS_TaskScheduleAutomatedTestConfiguration
            sSQL = GetSQL_Update_SYS_TaskScheduleAutomatedTestConfiguration(typSYS_TaskScheduleAutomatedTestConfiguration, typConnection)

            blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit runs only if the statement succeeded. A failed commit also sets blnResult
            ' to False and so falls into the rollback branch.
            If blnResult Then blnResult = typConnection.dbcConnector.CommitTransaction()
            If Not blnResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' Any exception, including one raised while building the SQL, rolls back the open
            ' transaction before it is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Follows the same transaction steps as UpdateSYS_. The new row's ID is not read back, so the
    ''' passed object keeps its old ID.
    ''' </summary>
    Public Shared Function InsertSYS_TaskScheduleAutomatedTestConfiguration(ByVal typSYS_TaskScheduleAutomatedTestConfiguration As TaskSchedulerTestConfiguration, ByVal typConnection As clsConnectionVars) As Boolean
        '-Initialize the Dataset value
        Dim blnResult As Boolean = False
        Try
            Dim sSQL = ""
            typConnection.dbcConnector.BeginTransaction()

            '-Insert SQL for SYS_TaskScheduleAutomatedTestConfiguration
            sSQL = GetSQL_Insert_SYS_TaskScheduleAutomatedTestConfiguration(typSYS_TaskScheduleAutomatedTestConfiguration, typConnection)
            blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnResult Then blnResult = typConnection.dbcConnector.CommitTransaction()
            If Not blnResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' This is called only after the failure has been reported, so Err_Handler still
                ' receives the stored exception.
                typConnection.dbcConnector.ClearErrorException()
            End If


        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Builds an INSERT that lists ten columns and then ten values, in the same order, each passed
    ''' through Str2SQL. ID is left out of both lists.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SYS_TaskScheduleAutomatedTestConfiguration(ByVal typSYS_TaskScheduleAutomatedTestConfiguration As TaskSchedulerTestConfiguration, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSYS_TaskScheduleAutomatedTestConfiguration
                ' Table and column names are bracketed, so a column named Database is read as a
                ' plain identifier.
                sSQL = " INSERT INTO [SYS_TaskScheduleAutomatedTestConfiguration] "
                sSQL &= " ( "
                sSQL &= "  [TestName] "
                sSQL &= ", [XMLSettingsFileName] "
                sSQL &= ", [Database] "
                sSQL &= ", [SchedulerInstance] "
                sSQL &= ", [TaskName] "
                sSQL &= ", [ClassName] "
                sSQL &= ", [InputFilePath] "
                sSQL &= ", [OutputFilePath] "
                sSQL &= ", [CompareOutputFilePath] "
                sSQL &= ", [ClientName] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Each value must sit at the same position as its column above; a missing or
                ' swapped entry shifts every later value into the wrong column.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.TestName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.XMLSettingsFileName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Database)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SchedulerInstance)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TaskName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ClassName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.InputFilePath)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.OutputFilePath)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CompareOutputFilePath)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ClientName)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Reset so a half-built statement is never returned; callers get an empty string on
            ' failure.
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets all ten non-key columns and is keyed on the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_SYS_TaskScheduleAutomatedTestConfiguration(ByVal typSYS_TaskScheduleAutomatedTestConfiguration As TaskSchedulerTestConfiguration, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typSYS_TaskScheduleAutomatedTestConfiguration
                sSQL = " UPDATE [SYS_TaskScheduleAutomatedTestConfiguration] "
                sSQL &= " SET "
                sSQL &= "  [TestName] = " & typConnection.dbcConnector.Str2SQL(.TestName)
                sSQL &= ", [XMLSettingsFileName] = " & typConnection.dbcConnector.Str2SQL(.XMLSettingsFileName)
                sSQL &= ", [Database] = " & typConnection.dbcConnector.Str2SQL(.Database)
                sSQL &= ", [SchedulerInstance] = " & typConnection.dbcConnector.Str2SQL(.SchedulerInstance)
                sSQL &= ", [TaskName] = " & typConnection.dbcConnector.Str2SQL(.TaskName)
                sSQL &= ", [ClassName] = " & typConnection.dbcConnector.Str2SQL(.ClassName)
                sSQL &= ", [InputFilePath] = " & typConnection.dbcConnector.Str2SQL(.InputFilePath)
                sSQL &= ", [OutputFilePath] = " & typConnection.dbcConnector.Str2SQL(.OutputFilePath)
                sSQL &= ", [CompareOutputFilePath] = " & typConnection.dbcConnector.Str2SQL(.CompareOutputFilePath)
                sSQL &= ", [ClientName] = " & typConnection.dbcConnector.Str2SQL(.ClientName)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The Long is appended as decimal text without Str2SQL. For example, ID 42 ends
                ' the statement with " WHERE  [ID]  = 42".
                sSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the statement; no method in this class runs it. For ID 42 the text is " DELETE
    ''' [SYS_TaskScheduleAutomatedTestConfiguration]  WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_SYS_TaskScheduleAutomatedTestConfiguration(ByVal typSYS_TaskScheduleAutomatedTestConfiguration As TaskSchedulerTestConfiguration, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [SYS_TaskScheduleAutomatedTestConfiguration] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typSYS_TaskScheduleAutomatedTestConfiguration.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Column order here does not affect the Populate_ functions, which read by column name. The
    ''' default empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_SYS_TaskScheduleAutomatedTestConfiguration(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [TestName] "
            sSQL &= ", [XMLSettingsFileName] "
            sSQL &= ", [Database] "
            sSQL &= ", [SchedulerInstance] "
            sSQL &= ", [TaskName] "
            sSQL &= ", [ClassName] "
            sSQL &= ", [InputFilePath] "
            sSQL &= ", [OutputFilePath] "
            sSQL &= ", [CompareOutputFilePath] "
            sSQL &= ", [ClientName] "
            sSQL &= " FROM [SYS_TaskScheduleAutomatedTestConfiguration] "
            ' The condition is appended as it stands. The FROM text already ends with a space, so
            ' the condition needs no leading space, but it must bring its own WHERE or ORDER BY
            ' keyword.
            sSQL &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' GetSYS_TaskScheduleAutomatedTestConfiguration' Populate a variable with SYS_TaskScheduleAutomatedTestConfigurations data based on the Key field ID
    ''' </summary>
    ''' <param name="lSYS_TaskScheduleAutomatedTestConfigurationID">SYS_TaskScheduleAutomatedTestConfigurations ID field</param>
    ''' <param name="typConnection">SQL Connection</param>
    ''' <returns>SYS_TaskScheduleAutomatedTestConfigurations Populated Object Otherwise Empty</returns>
    Public Shared Function GetSYS_TaskScheduleAutomatedTestConfiguration(ByVal lSYS_TaskScheduleAutomatedTestConfigurationID As Long, ByVal typConnection As clsConnectionVars) As TaskSchedulerTestConfiguration
        ' Builds " WHERE [ID] = 5" for ID 5 and passes it to the String overload, which keeps only
        ' the first row returned. Which overload runs depends on the argument type: a Long comes
        ' here, and a String goes to the search-clause version.
        Dim typSYS_TaskScheduleAutomatedTestConfiguration As New TaskSchedulerTestConfiguration
        Try
            '-Create SQL
            typSYS_TaskScheduleAutomatedTestConfiguration = GetSYS_TaskScheduleAutomatedTestConfiguration(" WHERE [ID] = " & lSYS_TaskScheduleAutomatedTestConfigurationID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSYS_TaskScheduleAutomatedTestConfiguration
    End Function

    ''' <summary>
    ''' GetSYS_TaskScheduleAutomatedTestConfigurations Gets SQL statement for SYS_TaskScheduleAutomatedTestConfigurations Condition
    ''' </summary>
    ''' <param name="sSearchClause">SYS_TaskScheduleAutomatedTestConfigurations Search Condition</param>
    ''' <param name="typConnection">SQL Connection</param>
    ''' <returns>Array of SYS_TaskScheduleAutomatedTestConfigurations Populated Object Otherwise Empty</returns>
    Public Shared Function GetSYS_TaskScheduleAutomatedTestConfigurations(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of TaskSchedulerTestConfiguration)
        ' Returns an empty list when the query fails or finds nothing. sSearchClause goes
        ' unchanged into GetSQL_SYS_, so the same format rules apply.
        Dim optSYS_TaskScheduleAutomatedTestConfigurations = New List(Of TaskSchedulerTestConfiguration)
        Try
            Dim sSQL = ""

            '-Create SQL
            sSQL = GetSQL_SYS_TaskScheduleAutomatedTestConfiguration(typConnection, sSearchClause)

            '-Populate Class with data
            optSYS_TaskScheduleAutomatedTestConfigurations = Populate_SYS_TaskScheduleAutomatedTestConfigurations(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return optSYS_TaskScheduleAutomatedTestConfigurations
    End Function

    ''' <summary>
    ''' Runs the same SELECT as the list version but keeps only row 0. A clause that matches several
    ''' rows returns whichever the database yields first, unless the clause includes an ORDER BY.
    ''' </summary>
    Public Shared Function GetSYS_TaskScheduleAutomatedTestConfiguration(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As TaskSchedulerTestConfiguration
        Dim typSYS_TaskScheduleAutomatedTestConfiguration As New TaskSchedulerTestConfiguration
        Try
            Dim sSQL = ""

            '-Create SQL
            sSQL = GetSQL_SYS_TaskScheduleAutomatedTestConfiguration(typConnection, sSearchClause)
            '-Populate Class with data
            typSYS_TaskScheduleAutomatedTestConfiguration = Populate_SYS_TaskScheduleAutomatedTestConfiguration(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typSYS_TaskScheduleAutomatedTestConfiguration
    End Function

    ''' <summary>
    ''' IsExist_SYS_TaskScheduleAutomatedTestConfiguration Checks if an SYS_TaskScheduleAutomatedTestConfiguration Exists
    ''' </summary>
    ''' <param name="sCode">SYS_TaskScheduleAutomatedTestConfiguration Code</param>
    ''' <param name="typConnection">SQL Connection</param>
    ''' <param name="lExceptID">SYS_TaskScheduleAutomatedTestConfiguration ID Exception for Search</param>
    ''' <returns>True if Exists, False otherwise</returns>
    Public Shared Function IsExist_SYS_TaskScheduleAutomatedTestConfiguration(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        ' This value is returned only when an exception is caught; every branch of the Select
        ' returns directly.
        Dim blnResult As Boolean = False
        Try
            ' Matches on TestName and leaves out the row whose ID is lExceptID. For example, when
            ' saving an edited row 7, passing 7 stops row 7 from counting as its own duplicate;
            ' with the default 0, every row with that TestName counts.
            Dim sSQL = ""

            '-Create SQL
            sSQL = GetSQL_SYS_TaskScheduleAutomatedTestConfiguration(typConnection, " WHERE [TestName] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            '-Populate Class with data
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                Case Is = TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A connector error also gives False, so False does not prove that the name is
                    ' unused.
                    Return False

                Case Is = TrueFalseErrorType.True '-No Records
                    Return False

                Case Is = TrueFalseErrorType.False '-Records Exist
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Compares the contents of two files byte by byte and returns True only when the content is
    ''' identical or the two path strings are equal. Any I/O error, such as a missing file or denied
    ''' access, gives False.
    ''' </summary>
    Public Shared Function FileCompare(ByVal file1 As String, ByVal file2 As String) As Boolean
        Dim int1 As Integer
        Dim int2 As Integer
        Dim fs1 As FileStream = Nothing
        Dim fs2 As FileStream = Nothing
        ' Determine if the same file was referenced two times.
        Try
            ' This is a plain string check: two different spellings of the same path skip this
            ' shortcut and are compared byte by byte.
            If (file1 = file2) Then
                ' Return true to indicate that the files are the same.
                Return True
            End If

            ' Open the two files.
            fs1 = New FileStream(file1, FileMode.Open, FileAccess.Read, FileShare.Read)
            ' FileShare.Read lets other readers open the files while these streams are open.
            fs2 = New FileStream(file2, FileMode.Open, FileAccess.Read, FileShare.Read)

            ' Check the file sizes. If they are not the same, the files 
            ' are not the same.
            If (fs1.Length <> fs2.Length) Then
                ' Close the file
                fs1.Close()
                ' The Finally block closes both streams again; calling Close on an already closed
                ' FileStream has no effect.
                fs2.Close()

                ' Return false to indicate files are different
                Return False
            End If

            ' Read and compare a byte from each file until either a
            ' non-matching set of bytes is encountered or until the end of
            ' file1 is reached.
            Do
                ' Read one byte from each file.
                int1 = fs1.ReadByte()
                ' ReadByte returns -1 at end of file, and since the lengths already match, both
                ' streams reach -1 on the same pass. For example, "AB" against "AC" reads 65/65,
                ' then 66/67, stops, and returns False because 66 - 67 is not 0.
                int2 = fs2.ReadByte()
            Loop Until ((int1 <> int2) Or (int1 = -1))

            ' Close the files.
            fs1.Close()
            fs2.Close()

            ' Return the success of the comparison. "int1" is equal to "int2" 
            ' only if both files are the same.
            Return ((int1 - int2) = 0)

        Catch ex As Exception
            ' Exceptions here are swallowed without going to Err_Handler, unlike the rest of the
            ' class; the Finally block still runs after this and after every earlier Return.
            Return False

        Finally
            ' Runs on every exit, including the early Return paths, so no file handle is left
            ' open.
            If fs1 IsNot Nothing Then fs1.Close()
            If fs2 IsNot Nothing Then fs2.Close()
        End Try

    End Function

End Class
