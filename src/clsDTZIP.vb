Imports System.IO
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
        Return clsDTFTP.RunStep(typConnection, "Zip", False, Function()
            With typAction
                If Not Directory.Exists(.SourceDirectory) OrElse .TargetFile.Trim = "" Then Return False
                If Not Directory.Exists(.TargetDirectory) Then Directory.CreateDirectory(.TargetDirectory)
                Dim fz As New FastZip()
                fz.CreateZip(Path.Combine(.TargetDirectory, .TargetFile.Trim), .SourceDirectory, False, FileFilter(.SourceFile))
            End With
            Return True
        End Function)
    End Function

    Public Shared Function Unzip(ByVal typConnection As clsConnectionVars, ByVal typAction As cls_DT_Action) As Boolean
        Return clsDTFTP.RunStep(typConnection, "Unzip", False, Function()
            With typAction
                If Not Directory.Exists(.SourceDirectory) Then Return False
                If Not Directory.Exists(.TargetDirectory) Then Directory.CreateDirectory(.TargetDirectory)
                Dim sPattern As String = clsDTFTP.FilePattern(.SourceFile)
                Dim fz As New FastZip()
                For Each sZipFile As String In Directory.GetFiles(.SourceDirectory)
                    If Path.GetFileName(sZipFile) Like sPattern Then fz.ExtractZip(sZipFile, .TargetDirectory, Nothing)
                Next
            End With
            Return True
        End Function)
    End Function

    ''' <summary>A file name with * and ? wildcards as the regular expression FastZip filters the file paths by; blank takes every file.</summary>
    Private Shared Function FileFilter(ByVal sFile As String) As String
        sFile = sFile.Trim
        If sFile = "" OrElse sFile = "*.*" OrElse sFile = "*" Then Return Nothing
        Return "(^|[\\/])" & Text.RegularExpressions.Regex.Escape(sFile).Replace("\*", ".*").Replace("\?", ".") & "$"
    End Function

End Class

#End Region
