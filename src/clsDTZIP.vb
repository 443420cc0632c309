Imports System.IO
Imports System.Reflection
Imports ICSharpCode.SharpZipLib.Zip

#Region "clsDTZIP"

''' <summary>
''' Zip steps of a data transfer job. Zip packs the files of SourceDirectory that match
''' SourceFile (blank takes every file) into the archive TargetDirectory\TargetFile; Unzip
''' unpacks each archive of SourceDirectory that matches SourceFile into TargetDirectory. The
''' target folder is created when missing.
''' </summary>
Public Class clsDTZIP

    Public Shared Function Zip(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Dim bResult As Boolean = False
        Try
            With typAction
                If Not Directory.Exists(.SourceDirectory) OrElse .TargetFile.Trim = "" Then Exit Try
                If Not Directory.Exists(.TargetDirectory) Then Directory.CreateDirectory(.TargetDirectory)
                Dim fz As New FastZip()
                fz.CreateZip(Path.Combine(.TargetDirectory, .TargetFile.Trim), .SourceDirectory, False, FileFilter(.SourceFile))
            End With
            bResult = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    Public Shared Function Unzip(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Dim bResult As Boolean = False
        Try
            With typAction
                If Not Directory.Exists(.SourceDirectory) Then Exit Try
                If Not Directory.Exists(.TargetDirectory) Then Directory.CreateDirectory(.TargetDirectory)
                Dim sPattern As String = If(.SourceFile.Trim = "" OrElse .SourceFile.Trim = "*.*", "*", .SourceFile.Trim)
                Dim fz As New FastZip()
                For Each sZipFile As String In Directory.GetFiles(.SourceDirectory)
                    If Path.GetFileName(sZipFile) Like sPattern Then fz.ExtractZip(sZipFile, .TargetDirectory, Nothing)
                Next
            End With
            bResult = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>A file name with * and ? wildcards as the regular expression FastZip filters the file paths by; blank takes every file.</summary>
    Private Shared Function FileFilter(ByVal sFile As String) As String
        sFile = sFile.Trim
        If sFile = "" OrElse sFile = "*.*" OrElse sFile = "*" Then Return Nothing
        Return "(^|[\\/])" & Text.RegularExpressions.Regex.Escape(sFile).Replace("\*", ".*").Replace("\?", ".") & "$"
    End Function

End Class

#End Region
