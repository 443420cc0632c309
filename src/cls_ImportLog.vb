''' <summary>
''' One record per spreadsheet import. The notes on ErrorPrinted and ErrorExported mean
''' ErrorExported = 1 should come with ErrorPrinted = 1; nothing in this class enforces that.
''' </summary>
Public Class cls_ImportLog
    Public ID As Long 'ID
    Public UserID As Long 'ID of the user who did this
    Public FilePathName As String = "" 'full path and file name of the excel file which was imported
    Public ActionEnum As Integer 'action done. Add/ Modify / delete
    Public ErrorSummary As String = "" 'comma delimited string with the summary of various errors
    Public ErrorPrinted As Integer '0 - the file is not printed. 1 - the file was printed/ exported - it the file was exported, the file is also printed. it cannot be exported if not printed
    Public ErrorExported As Integer '0 - the file is not exported. 1 - the file was exported - it the file was exported, the file is also printed. it cannot be exported if not printed
    Public CreatedDateTime As DateTime 'the date / time when the import was started
End Class
