''' <summary>
''' The application server's public interface, which the central handler holds as its
''' ServerInterface: files kept on the server and the questions other companies' servers answer.
''' </summary>
Public Interface iPublicInterface

    ''' <summary>The file at sPath on the server; Nothing when it cannot be read (see GetErrorMessage).</summary>
    Function GetFile(ByVal sPath As String) As cls_FileStructure

    ''' <summary>Writes typFile's content to its DirectoryFullPath and Filename on the server.</summary>
    Function SaveFile(ByVal typFile As cls_FileStructure) As Boolean

    ''' <summary>Deletes the file at sPath on the server.</summary>
    Function DeleteFile(ByVal sPath As String) As Boolean

    ''' <summary>The stored document lDocStorageID of company sDatabaseCode, read for user lUserID.</summary>
    Function GetDocumentStorage(ByVal lDocStorageID As Long, ByVal lUserID As Long, ByVal sDatabaseCode As String) As cls_FileStructure

    ''' <summary>The message of the last call that failed.</summary>
    Function GetErrorMessage() As String

    ''' <summary>
    ''' Asks the subsidiary companies of company sDatabaseCode whether GL period sGLPeriod (its code)
    ''' may be closed.
    ''' </summary>
    Function IsOkClosePeriod(ByVal sDatabaseCode As String, ByVal sGLPeriod As String) As cls_IsOkToClosePeriod_Result

End Interface

''' <summary>Why a GL period may or may not be closed, as IsOkClosePeriod answers.</summary>
Public Enum EnumIsOkToClosePeriod
    OK = 0
    ''' <summary>A subsidiary company has the period still open.</summary>
    GLPeriodOpen = 1
    ''' <summary>A subsidiary company has no journals in the period.</summary>
    NoJournals = 2
    ''' <summary>Another reason, given in Reason.</summary>
    NotOK = 3
End Enum

''' <summary>IsOkClosePeriod's answer: the result, and for a refusal the company and its reason.</summary>
Public Class cls_IsOkToClosePeriod_Result
    Public Result As EnumIsOkToClosePeriod = EnumIsOkToClosePeriod.OK
    ''' <summary>The code of the subsidiary company that refused.</summary>
    Public ChildCode As String = ""
    Public Reason As String = ""
End Class
