' Runs file actions described by a cls_DT_Action: copying, moving and deleting files and running a
' program. Each public method first adds a trailing backslash to the directories and turns a blank
' file name into "*.*". It then passes each file, or each file found by a wildcard search, to a
' private single-file helper. When a helper hits an I/O error, it asks the user whether to
' continue: Yes counts that file as done, and No returns False, which ends the caller's loop.
' Other exceptions go to Err_Handler, and the method returns False.
#Region "clsDTFile"

Public Class clsDTFile

    Public Shared Function CopyFile(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean

        Dim blnResult As Boolean = False
        Try

            With typAction

                ' Paths below are built by plain string joining, so both directories must end with
                ' a backslash before a file name is appended.
                If Not .SourceDirectory.EndsWith("\") Then .SourceDirectory &= "\"
                If Not .TargetDirectory.EndsWith("\") Then .TargetDirectory &= "\"
                If .SourceFile.Trim = "" Then .SourceFile = "*.*"
                If .TargetFile.Trim = "" Then .TargetFile = "*.*"

                ' A missing source directory is not an error here: nothing runs and the method
                ' returns False without a message. A missing target directory is created, along
                ' with any missing parent directories.
                If System.IO.Directory.Exists(.SourceDirectory) Then
                    If Not System.IO.Directory.Exists(.TargetDirectory) Then
                        System.IO.Directory.CreateDirectory(.TargetDirectory)
                    End If
                    ' Only "*" starts the search. A name that holds only "?" wildcards is passed
                    ' to the single-file helper as a literal name.
                    If .SourceFile.IndexOf("*") >= 0 Then
                        Dim sFilename As String = ""
                        ' The match is copied under its own name, so TargetFile is not used here.
                        ' For example, SourceDirectory "C:\In", SourceFile "*.txt" and
                        ' TargetDirectory "D:\Out" copy C:\In\a.txt to D:\Out\a.txt. With
                        ' vbNormal, hidden and system files are not listed.
                        sFilename = Dir(.SourceDirectory & .SourceFile, vbNormal)
                        ' If nothing matches, blnResult stays False. Otherwise it holds the last
                        ' helper's result, because the loop stops at the first file the user chose
                        ' not to continue past.
                        Do Until sFilename = ""
                            If sFilename <> "." And sFilename <> ".." Then
                                blnResult = CopyFile(typConnection, .SourceDirectory & sFilename, .TargetDirectory & sFilename)
                                If Not blnResult Then Exit Do
                            End If
                            ' Dir() with no arguments continues the search begun above. The
                            ' helpers called inside this loop must not call Dir themselves, or the
                            ' search would be reset.
                            sFilename = Dir()
                        Loop
                    Else
                        blnResult = CopyFile(typConnection, .SourceDirectory & .SourceFile, .TargetDirectory & .TargetFile)
                    End If
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult

    End Function

    Public Shared Function MoveFile(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean

        Dim blnResult As Boolean = False
        Try

            With typAction

                If Not .SourceDirectory.EndsWith("\") Then .SourceDirectory &= "\"
                If Not .TargetDirectory.EndsWith("\") Then .TargetDirectory &= "\"
                If .SourceFile.Trim = "" Then .SourceFile = "*.*"
                If .TargetFile.Trim = "" Then .TargetFile = "*.*"

                If System.IO.Directory.Exists(.SourceDirectory) Then
                    If Not System.IO.Directory.Exists(.TargetDirectory) Then
                        System.IO.Directory.CreateDirectory(.TargetDirectory)
                    End If
                    If .SourceFile.IndexOf("*") >= 0 Then
                        Dim sFilename As String = ""
                        ' Moves follow the same search as CopyFile. Each match is removed from the
                        ' source, so the next Dir() call only walks the remaining listing.
                        sFilename = Dir(.SourceDirectory & .SourceFile, vbNormal)
                        Do Until sFilename = ""
                            If sFilename <> "." And sFilename <> ".." Then
                                blnResult = MoveFile(typConnection, .SourceDirectory & sFilename, .TargetDirectory & sFilename)
                                If Not blnResult Then Exit Do
                            End If
                            sFilename = Dir()
                        Loop
                    Else
                        blnResult = MoveFile(typConnection, .SourceDirectory & .SourceFile, .TargetDirectory & .TargetFile)
                    End If
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult

    End Function

    Public Shared Function DeleteFile(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean

        Dim blnResult As Boolean = False
        Try

            With typAction

                If Not .SourceDirectory.EndsWith("\") Then .SourceDirectory &= "\"
                If Not .TargetDirectory.EndsWith("\") Then .TargetDirectory &= "\"
                If .SourceFile.Trim = "" Then .SourceFile = "*.*"
                If .TargetFile.Trim = "" Then .TargetFile = "*.*"

                ' Deletion works on TargetDirectory and TargetFile; the source fields are
                ' normalised but not used. A missing target directory returns False.
                If System.IO.Directory.Exists(.TargetDirectory) Then
                    If .TargetFile.IndexOf("*") >= 0 Then
                        Dim sFilename As String = ""
                        sFilename = Dir(.TargetDirectory & .TargetFile, vbNormal)
                        Do Until sFilename = ""
                            If sFilename <> "." And sFilename <> ".." Then
                                blnResult = DeleteFile(typConnection, .TargetDirectory & sFilename)
                                If Not blnResult Then Exit Do
                            End If
                            sFilename = Dir()
                        Loop
                    Else
                        blnResult = DeleteFile(typConnection, .TargetDirectory & .TargetFile)
                    End If
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult

    End Function

    Public Shared Function ExecuteFile(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean

        Dim blnResult As Boolean = False
        Try

            With typAction
                ' The program runs hidden, and Shell waits for it to exit. True means only that it
                ' was started and finished, not that it succeeded. A missing directory returns
                ' False without a message.
                If Not .TargetDirectory.EndsWith("\") Then .TargetDirectory &= "\"
                If Not System.IO.Directory.Exists(.TargetDirectory) Then Exit Try
                Shell("""" & .TargetDirectory & .TargetFile & """", AppWinStyle.Hide, True)
            End With
            blnResult = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult

    End Function

    Private Shared Function CopyFile(ByVal typConnection As clsConnectionVars, ByVal sSource As String, ByVal sTarget As String) As Boolean

        Dim blnResult As Boolean = False
        Try

            Try
                ' File.Copy cannot overwrite a read-only file, so the target's attributes are
                ' reset to Normal before copying with overwrite on.
                If System.IO.File.Exists(sTarget) Then
                    System.IO.File.SetAttributes(sTarget, System.IO.FileAttributes.Normal)
                End If
                System.IO.File.Copy(sSource, sTarget, True)
            Catch ex As Exception
                Dim sErrMsg As String = ""
                sErrMsg &= ex.Message
                sErrMsg &= vbCrLf & vbCrLf & "Are you sure you want to continue?"
                ' Any answer other than Yes returns False at once, skipping the outer handler.
                If typConnection.chlHandler.Msg_Handler(sErrMsg, vbYesNo) <> vbYes Then Return False
            End Try

            blnResult = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult

    End Function

    Private Shared Function MoveFile(ByVal typConnection As clsConnectionVars, ByVal sSource As String, ByVal sTarget As String) As Boolean

        Dim blnResult As Boolean = False
        Try

            Try
                ' File.Move will not replace an existing file, so the target is deleted first.
                ' That delete's result is ignored; if it fails, Move throws and the user is asked
                ' a second time.
                If System.IO.File.Exists(sTarget) Then
                    DeleteFile(typConnection, sTarget)
                End If
                System.IO.File.Move(sSource, sTarget)
            Catch ex As Exception
                Dim sErrMsg As String = ""
                sErrMsg &= ex.Message
                sErrMsg &= vbCrLf & vbCrLf & "Are you sure you want to continue?"
                If typConnection.chlHandler.Msg_Handler(sErrMsg, vbYesNo) <> vbYes Then Return False
            End Try

            blnResult = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult

    End Function

    Private Shared Function DeleteFile(ByVal typConnection As clsConnectionVars, ByVal sPathAndFilename As String) As Boolean

        Dim blnResult As Boolean = False
        Try

            Try
                ' Attributes are reset so that read-only or hidden files can be deleted.
                System.IO.File.SetAttributes(sPathAndFilename, System.IO.FileAttributes.Normal)
                System.IO.File.Delete(sPathAndFilename)
            Catch ex As Exception
                Dim sErrMsg As String = ""
                sErrMsg &= ex.Message
                sErrMsg &= vbCrLf & vbCrLf & "Are you sure you want to continue?"
                If typConnection.chlHandler.Msg_Handler(sErrMsg, vbYesNo) <> vbYes Then Return False
            End Try

            blnResult = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult

    End Function

End Class

#End Region
