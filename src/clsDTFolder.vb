' Creates and deletes directories named in a cls_DT_Action's TargetDirectory. Both methods trim
' the path, and a blank path returns False. Deletion goes through WMI rather than System.IO; a
' directory that is already missing counts as success. Exceptions are sent to Err_Handler, and the
' method returns False.
Imports System.Reflection
Imports System.IO
Imports System.Management

#Region "clsDTFolder"

Public Class clsDTFolder

    Public Shared Function CreateFolder(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean

        Dim blnResult As Boolean = False
        Try

            With typAction

                .TargetDirectory = .TargetDirectory.Trim
                If .TargetDirectory = "" Then Exit Try

                If Not Directory.Exists(.TargetDirectory) Then
                    ' CreateDirectory also creates any missing parent directories.
                    Directory.CreateDirectory(.TargetDirectory)
                End If

            End With

            blnResult = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult

    End Function

    Public Shared Function DeleteFolder(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean

        Dim blnResult As Boolean = False
        Try

            With typAction

                .TargetDirectory = .TargetDirectory.Trim
                If .TargetDirectory = "" Then Exit Try

                If Directory.Exists(.TargetDirectory) Then
                    ' The WMI object path needs backslashes doubled and single quotes escaped. For
                    ' example, C:\Temp\A becomes Win32_Directory.Name='C:\\Temp\\A'.
                    Using wmiDirectory As ManagementObject = New ManagementObject("Win32_Directory.Name='" & .TargetDirectory.Replace("\", "\\").Replace("'", "\'") & "'")
                        wmiDirectory.Get()
                        Using wmiResult As ManagementBaseObject = wmiDirectory.InvokeMethod("Delete", Nothing, Nothing)
                            ' WMI's Delete reports success as ReturnValue 0; any other code makes
                            ' the method return False without raising an error.
                            blnResult = Val(wmiResult.Properties("ReturnValue").Value) = 0
                        End Using
                    End Using
                Else
                    blnResult = True
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult

    End Function

End Class

#End Region
