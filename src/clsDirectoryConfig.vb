' Reads and writes DirectoryConfig rows keyed by DirectoryTypeID for a connection supplied by the
' caller. An eDirectoryType value is mapped to a database type ID through the parameter store, and
' the mapping is cached in a shared dictionary. GetDirectoryConfig builds a SELECT, runs it on the
' connector and maps the first row. GetDirectoryPath reduces that row to a path that ends in a
' backslash. SaveDirectoryConfig wraps the INSERT and UPDATE builders in one IF NOT EXISTS batch.
' Failures go to the connection's error handler, and each method then returns its default value.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ManageParameters
Imports System.Reflection

Public Class clsDirectoryConfig
    Implements IDisposable

    ''' <summary>
    ''' Read and set only in Dispose(disposing).
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ''' <summary>
    ''' Shared by every instance and connection; each enum value is resolved once and kept for the
    ''' life of the process.
    ''' </summary>
    Private Shared _dicDirectoryType As New Dictionary(Of Integer, Long)

    ''' <summary>
    ''' Passes the enum value as the NumField1 search value and caches Val of the result, so a
    ''' result read as 0 is never looked up again; an exception yields 0, since the catch has no
    ''' Return.
    ''' </summary>
    Private Shared Function GetDirectoryTypeID(ByVal eType As eDirectoryType, ByVal typConnection As clsConnectionVars) As Long
        Try
            If _dicDirectoryType.ContainsKey(eType) = False Then _dicDirectoryType.Add(eType, Val(typConnection.prmParameters.GetParamID("DIRECTORY_TYPE", ManageParameters.SearchParam_Types.NumField1, eType, ManageParameters.SearchParam_SortByTypes.ID)))
            Return _dicDirectoryType.Item(eType)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' " C:\Data " becomes "C:\Data\"; an unset path or any error gives an empty string.
    ''' </summary>
    Public Shared Function GetDirectoryPath(ByVal eType As eDirectoryType, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""
        Try
            Dim typConfig As cls_DirectoryConfig = Nothing

            typConfig = GetDirectoryConfig(eType, typConnection)
            typConfig.DirectoryPath = typConfig.DirectoryPath.Trim
            If typConfig.DirectoryPath <> "" Then
                sResult = typConfig.DirectoryPath
                If sResult.EndsWith("\") = False Then sResult &= "\"
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Inserts when no row has this DirectoryTypeID and updates otherwise, returning
    ''' CompleteTransaction's result, or False if building the batch throws.
    ''' </summary>
    Public Shared Function SaveDirectoryConfig(ByVal typConfig As cls_DirectoryConfig, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            ' The type ID is concatenated as a number, so the existence test and the UPDATE's
            ' WHERE clause both key on it.
            sSQL = "IF NOT EXISTS(SELECT ID FROM DirectoryConfig WHERE DirectoryTypeID = " & typConfig.DirectoryTypeID & ")" & vbNewLine
            sSQL &= " BEGIN " & vbNewLine
            sSQL &= clsDirectoryConfig.GetSQL_Insert_DirectoryConfig(typConfig, typConnection) & vbNewLine
            sSQL &= " END ELSE BEGIN" & vbNewLine
            sSQL &= clsDirectoryConfig.GetSQL_Update_DirectoryConfig(typConfig, typConnection) & vbCr
            sSQL &= "END "

            SaveDirectoryConfig = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' GetDirectoryTypeID returns Long, so this call binds to the Long overload, not to itself.
    ''' </summary>
    Public Shared Function GetDirectoryConfig(ByVal eType As eDirectoryType, ByVal typConnection As clsConnectionVars) As cls_DirectoryConfig
        Dim typDirectoryConfig As New cls_DirectoryConfig
        Try
            typDirectoryConfig = GetDirectoryConfig(clsDirectoryConfig.GetDirectoryTypeID(eType, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDirectoryConfig
    End Function

    ''' <summary>
    ''' No matching row gives a blank cls_DirectoryConfig (ID 0, empty path); when several rows
    ''' share the type ID, only the first is used.
    ''' </summary>
    Public Shared Function GetDirectoryConfig(ByVal lTypeID As Long, ByVal typConnection As clsConnectionVars) As cls_DirectoryConfig
        Dim typDirectoryConfig As New cls_DirectoryConfig
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            sSQL = clsDirectoryConfig.GetSQL_DirectoryConfig(typConnection, " WHERE DirectoryTypeID = " & lTypeID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            typDirectoryConfig = clsDirectoryConfig.Populate_DirectoryConfig(dtsDataset, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDirectoryConfig
    End Function

    ''' <summary>
    ''' DatasetIsEmpty has three outcomes: only False reads row lRow of the first table, an empty
    ''' result keeps the defaults, and Error reports the connector's exception.
    ''' </summary>
    Friend Shared Function Populate_DirectoryConfig(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_DirectoryConfig
        Dim typDirectoryConfig As New cls_DirectoryConfig
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False
                    Dim rowData As DataRow
                    rowData = dtsDataset.Tables(0).Rows(lRow)
                    typDirectoryConfig.ID = rowData.Item("ID")

                    typDirectoryConfig.DirectoryTypeID = rowData.Item("DirectoryTypeID")


                    ' ToString turns a DBNull path into an empty string, so the Trim in
                    ' GetDirectoryPath always has a string.
                    typDirectoryConfig.DirectoryPath = rowData.Item("DirectoryPath").ToString()


                    ' Only LastUpdated is checked for DBNull; when left unset it stays
                    ' Date.MinValue.
                    If IsDBNull(rowData.Item("LastUpdated")) = False Then typDirectoryConfig.LastUpdated = rowData.Item("LastUpdated")

                    typDirectoryConfig.LastUserID = rowData.Item("LastUserID")

                    rowData = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDirectoryConfig
    End Function

    ''' <summary>
    ''' The columns and values are listed in the same order; getdate() stamps LastUpdated on the
    ''' server, and LastUserID comes from the object.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_DirectoryConfig(ByVal typDirectoryConfig As cls_DirectoryConfig, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""
        Try

            With typDirectoryConfig
                sResult = " INSERT INTO [DirectoryConfig] "
                sResult &= " ( "
                sResult &= "  [DirectoryTypeID] "
                sResult &= ", [DirectoryPath] "
                sResult &= ", [LastUpdated] "
                sResult &= ", [LastUserID] "
                sResult &= " ) "
                sResult &= " VALUES "
                sResult &= " ( "
                sResult &= "  " & .DirectoryTypeID
                sResult &= ", " & typConnection.dbcConnector.Str2SQL(.DirectoryPath)
                sResult &= ", " & "getdate() "
                sResult &= ", " & .LastUserID
                sResult &= " ) "
            End With
        Catch ex As Exception
            ' On failure the statement becomes a LogCriticalError call with the method name, so
            ' SaveDirectoryConfig's batch still runs and logs instead of writing.
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' Changes every row with this DirectoryTypeID; unlike the INSERT, LastUserID comes from the
    ''' handler's UserID.
    ''' </summary>
    Friend Shared Function GetSQL_Update_DirectoryConfig(ByVal typDirectoryConfig As cls_DirectoryConfig, ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""
        Try

            With typDirectoryConfig
                sResult = " UPDATE [DirectoryConfig] "
                sResult &= " SET "
                sResult &= "  [DirectoryTypeID] = " & .DirectoryTypeID
                sResult &= ", [DirectoryPath] = " & typConnection.dbcConnector.Str2SQL(.DirectoryPath)
                sResult &= ", [LastUpdated] = " & "getdate() "
                sResult &= ", [LastUserID] = " & typConnection.chlHandler.UserID
                sResult &= " WHERE "
                sResult &= " [DirectoryTypeID] "
                sResult &= " = "
                sResult &= .DirectoryTypeID
            End With
        Catch ex As Exception
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' The column names match those Populate_DirectoryConfig reads; sCondition is appended as
    ''' given, so it needs its own leading space and WHERE.
    ''' </summary>
    Friend Shared Function GetSQL_DirectoryConfig(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sResult As String = ""
        Try
            sResult = " SELECT "
            sResult &= "  [ID] "
            sResult &= ", [DirectoryTypeID] "
            sResult &= ", [DirectoryPath] "
            sResult &= ", [LastUpdated] "
            sResult &= ", [LastUserID] "
            sResult &= " FROM [DirectoryConfig] "
            sResult &= sCondition

        Catch ex As Exception
            sResult = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' There is nothing to release, so disposing only sets the flag.
        If Not Me.disposedValue Then
        End If
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Plain holder with one field per DirectoryConfig column; a new instance doubles as the not-found
''' result.
''' </summary>
Public Class cls_DirectoryConfig
    Public ID As Long
    Public DirectoryTypeID As Long
    ''' <summary>
    ''' Starts empty so GetDirectoryPath can Trim a config never filled from a row.
    ''' </summary>
    Public DirectoryPath As String = ""
    Public LastUpdated As Date
    Public LastUserID As Long

    Public Sub New()
    End Sub

End Class
