' Saves a ten-step data transfer job, reads it back and runs it end to end. The steps work on
' temporary local folders and on an FTP server started on the loopback address. The nested
' FtpServer class owns the server process and its root folder for the length of a Using block. Its
' Port goes into each FTP step, and its Root lets the asserts inspect the server's side directly.
' The steps pass files along in sequence order: local folder work and zipping, then upload, a move
' on the server, download and removal, then unzip and a local move. The asserts after the run
' check what each step left on disk.
Imports System.Net.Sockets

''' <summary>
''' Data transfer jobs (clsDT_Job): a job's steps saved, read back and run against local folders
''' and an FTP server on this machine (Debian's python3-pyftpdlib, started here on 127.0.0.1).
''' </summary>
Public Class DataTransferTests

    ''' <summary>An FTP server on 127.0.0.1 serving a temporary folder to one user, stopped on Dispose.</summary>
    Private NotInheritable Class FtpServer
        Implements IDisposable
        ''' <summary>
        ''' A fresh GUID in the folder name keeps each server's folder apart from any other run's;
        ''' Dispose deletes it along with everything uploaded into it.
        ''' </summary>
        Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "DataTransferTests-ftp-" & Guid.NewGuid().ToString("N"))
        Public ReadOnly Port As Integer
        Private ReadOnly _prcServer As Process

        Public Sub New()
            Directory.CreateDirectory(Root)
            ' Binding to port 0 makes the system choose a free loopback port, which is read back
            ' from the endpoint; the listener is stopped at once so that the FTP server can bind
            ' the same number.
            Dim lstFree As New TcpListener(Net.IPAddress.Loopback, 0)
            lstFree.Start()
            Port = CType(lstFree.LocalEndpoint, Net.IPEndPoint).Port
            lstFree.Stop()
            _prcServer = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & Port & " -d """ & Root & """ -u mover -P secret -w") With {
                                           .UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
            ' Both output streams are redirected and read asynchronously, so the server's log
            ' output is drained and cannot fill the pipe and stall the process.
            _prcServer.BeginErrorReadLine()
            _prcServer.BeginOutputReadLine()
            ' Polls up to 100 times at 100 ms, about ten seconds in all, until a TCP connect
            ' succeeds; the Return inside the Using leaves the constructor as soon as the server
            ' accepts, otherwise the loop falls through to the exception.
            For i = 1 To 100
                Try
                    Using cli As New TcpClient("127.0.0.1", Port)
                        Return
                    End Using
                Catch ex As SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            Throw New InvalidOperationException("The FTP server did not start.")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Kills the server only if it is still running, then waits for it to exit so that the
            ' process has let go of Root before the folder is deleted.
            If Not _prcServer.HasExited Then _prcServer.Kill()
            _prcServer.WaitForExit()
            Directory.Delete(Root, True)
        End Sub
    End Class

    <Fact>
    Public Sub SavedJobRunsItsFileZipAndFtpStepsInOrder()
        Dim typConnection As clsConnectionVars = TestDatabase.Connect()
        ' Each run gets its own work folder under the temp path, with in, out, zip, back, unzipped
        ' and done below it, and the whole folder is deleted after the final assert.
        Dim sWork As String = Path.Combine(Path.GetTempPath(), "DataTransferTests-" & Guid.NewGuid().ToString("N"))
        Dim sIn As String = Path.Combine(sWork, "in")
        Directory.CreateDirectory(sIn)
        File.WriteAllText(Path.Combine(sIn, "orders.csv"), "1,2,3")
        File.WriteAllText(Path.Combine(sIn, "stock.csv"), "4,5,6")
        ' readme.txt does not match *.csv, so neither the copy nor the zip step takes it.
        File.WriteAllText(Path.Combine(sIn, "readme.txt"), "not sent")
        Using ftp As New FtpServer()
            Dim iSeq As Integer = 0
            ' Builds one step with the next sequence number, 1 to 10 in the order the steps are
            ' added; only FTP steps get the server's address, port and user, while local steps get
            ' empty strings and port 0.
            Dim fnStep = Function(eAction As EnumActionType, eTransfer As EnumTransferType, sSourceDir As String, sSourceFile As String, sTargetDir As String, sTargetFile As String) As cls_DT_Action
                             iSeq += 1
                             Return New cls_DT_Action With {.Action = eAction, .TransferType = eTransfer, .SequenceNo = iSeq,
                                                            .SourceDirectory = sSourceDir, .SourceFile = sSourceFile, .TargetDirectory = sTargetDir, .TargetFile = sTargetFile,
                                                            .IPAddress = If(eTransfer = EnumTransferType.FTP, "127.0.0.1", ""), .PortNo = If(eTransfer = EnumTransferType.FTP, ftp.Port, 0),
                                                            .Username = If(eTransfer = EnumTransferType.FTP, "mover", ""), .Password = If(eTransfer = EnumTransferType.FTP, "secret", "")}
                         End Function
            Dim typJob As New cls_DT_Job With {.Code = "NIGHTLY", .Description = "Nightly orders to the warehouse", .Active = DBConnector.YesNoType.Yes}
            typJob.Actions.Add(fnStep(EnumActionType.Folder_Create, EnumTransferType.Local_PC, "", "", Path.Combine(sWork, "out"), ""))
            typJob.Actions.Add(fnStep(EnumActionType.File_Copy, EnumTransferType.Local_PC, sIn, "*.csv", Path.Combine(sWork, "out"), ""))
            typJob.Actions.Add(fnStep(EnumActionType.File_Zip, EnumTransferType.Local_PC, Path.Combine(sWork, "out"), "*.csv", Path.Combine(sWork, "zip"), "batch.zip"))
            ' Deletes orders.csv from out after it was zipped, so out ends with stock.csv alone
            ' while the archive still holds both files.
            typJob.Actions.Add(fnStep(EnumActionType.File_Delete, EnumTransferType.Local_PC, "", "", Path.Combine(sWork, "out"), "orders.csv"))
            typJob.Actions.Add(fnStep(EnumActionType.FTP_Folder_Create, EnumTransferType.FTP, "", "", "inbox/today", ""))
            typJob.Actions.Add(fnStep(EnumActionType.FTP_Upload_And_Save, EnumTransferType.FTP, Path.Combine(sWork, "zip"), "batch.zip", "inbox/today", ""))
            ' Moves batch.zip from inbox/today to inbox as sent.zip; the next step fetches *.zip
            ' from inbox and removes it there, so no file is left in either server folder while
            ' inbox/today itself remains.
            typJob.Actions.Add(fnStep(EnumActionType.FTP_File_Move, EnumTransferType.FTP, "inbox/today", "batch.zip", "inbox", "sent.zip"))
            typJob.Actions.Add(fnStep(EnumActionType.FTP_Download_And_Remove, EnumTransferType.FTP, "inbox", "*.zip", Path.Combine(sWork, "back"), ""))
            typJob.Actions.Add(fnStep(EnumActionType.File_Unzip, EnumTransferType.Local_PC, Path.Combine(sWork, "back"), "*.zip", Path.Combine(sWork, "unzipped"), ""))
            typJob.Actions.Add(fnStep(EnumActionType.File_Move, EnumTransferType.Local_PC, Path.Combine(sWork, "unzipped"), "stock.csv", Path.Combine(sWork, "done"), "stock-done.csv"))

            ' With ID 0 the saved code counts as existing; passing the read-back job's own ID
            ' excludes that row, so a job is never reported as a duplicate of itself.
            Assert.True(clsDT_Job.InsertDT_Job(typConnection, typJob))
            Assert.True(clsDT_Job.IsExist_DT_Job(typConnection, "NIGHTLY", 0))
            Dim typRead As cls_DT_Job = clsDT_Job.GetDT_Job(typConnection, " WHERE [Code] = 'NIGHTLY'")
            Assert.False(clsDT_Job.IsExist_DT_Job(typConnection, "NIGHTLY", typRead.ID))
            ' The grid names each step's action and transfer type.
            Dim dtbGrid As DataTable = clsDT_Action.GetDTAction_Grid(typConnection, typRead.ID)
            Assert.Equal(10, dtbGrid.Rows.Count)
            Assert.Contains("FTP_UPLOAD_AND_SAVE", dtbGrid.Rows.Cast(Of DataRow).Select(Function(r) r("Action_Description").ToString))

            ' The job is run by its code from what was saved, not from typJob in memory, and the
            ' test expects the text True back.
            Dim sResult As String = clsDT_Job.ExecuteDataTransferJob(typConnection, "NIGHTLY")

            Assert.Equal("True", sResult)
            ' The read-back job lists its actions by sequence number, 1 to 10.
            Assert.Equal(Enumerable.Range(1, 10).ToArray(), typRead.Actions.Select(Function(x) x.SequenceNo).ToArray())
            Assert.Equal({"stock.csv"}, Directory.GetFiles(Path.Combine(sWork, "out")).Select(Function(f) Path.GetFileName(f)).ToArray())
            ' The uploaded archive was kept locally, moved and renamed on the server, then fetched and removed there.
            Assert.True(File.Exists(Path.Combine(sWork, "zip", "batch.zip")))
            Assert.True(Directory.Exists(Path.Combine(ftp.Root, "inbox", "today")))
            Assert.Empty(Directory.GetFiles(Path.Combine(ftp.Root, "inbox"), "*", SearchOption.AllDirectories))
            Assert.True(File.Exists(Path.Combine(sWork, "back", "sent.zip")))
            Assert.Equal("1,2,3", File.ReadAllText(Path.Combine(sWork, "unzipped", "orders.csv")))
            Assert.Equal("4,5,6", File.ReadAllText(Path.Combine(sWork, "done", "stock-done.csv")))
            ' stock.csv was moved and renamed into done rather than copied, so unzipped no longer
            ' holds it.
            Assert.False(File.Exists(Path.Combine(sWork, "unzipped", "stock.csv")))
        End Using
        Assert.Equal("", typConnection.chlHandler.GetMessageHistory())
        Directory.Delete(sWork, True)
    End Sub

End Class
