' Builds and runs SQL text for the ChargeZone_ML table, which holds a Code and Description per
' charge zone and language. Update_ChargeZone_ML asks IsExist_ChargeZone_ML, which reads a SELECT
' from GetSQL_ChargeZone_ML into a DataSet, and then runs either the UPDATE or the INSERT text
' through the connector. Rows are keyed by the zone's ID together with the handler's current
' language ID, so each language is stored separately. Exceptions are caught and passed to
' chlHandler.Err_Handler.
Option Explicit On
Option Strict On

Imports CentralHandlerLibrary
Imports DBConnector
Public Class clsChargeZone_ML
#Region "General Functions"
    ''' <summary>
    ''' Builds the INSERT from Code and Description, each passed through Str2SQL, plus the zone ID
    ''' and the current language ID; the ID column is not written.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ChargeZone_ML(ByVal typChargeZone As cls_ChargeZone, ByVal typConnection As clsConnectionVars) As String
        'Init Method
        Dim sSQL_Command As String = ""
        ' If building fails, the text returned is an EXEC LogCriticalError call naming this
        ' method, so a caller that runs it executes that instead.
        Try
            With typChargeZone
                'Build SQL
                sSQL_Command = " INSERT INTO [ChargeZone_ML] "
                sSQL_Command &= " ( "
                sSQL_Command &= "  [Code] "
                sSQL_Command &= ", [Description] "
                sSQL_Command &= ", [ChargeZoneID] "
                sSQL_Command &= ", [LanguageID] "
                sSQL_Command &= " ) "
                sSQL_Command &= " VALUES "
                sSQL_Command &= " ( "
                sSQL_Command &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL_Command &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' The numbers are appended as text, so with ID 42 and language 1 the tail reads ",
                ' 42, 1 )".
                sSQL_Command &= ", " & .ID
                sSQL_Command &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSQL_Command &= " ) "
            End With
        Catch ex As Exception
            'Error Occured
            sSQL_Command = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sSQL_Command)
    End Function

    ''' <summary>
    ''' Rewrites Code and Description only on the row matching both the zone ID and the current
    ''' language, leaving other languages untouched.
    ''' </summary>
    Public Shared Function GetSQL_Update_ChargeZone_ML(ByVal typChargeZone As cls_ChargeZone, ByVal typConnection As clsConnectionVars) As String
        'Init Method
        Dim sSQL_Command As String = ""
        Try
            With typChargeZone
                'Init Update
                sSQL_Command = " UPDATE [ChargeZone_ML] "
                sSQL_Command &= " SET "
                sSQL_Command &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL_Command &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL_Command &= " WHERE [ChargeZoneID] = " & .ID
                sSQL_Command &= " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With
        Catch ex As Exception
            'Error Occured
            sSQL_Command = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sSQL_Command)
    End Function

    ''' <summary>
    ''' sCondition is appended with no separator, so it must begin with a space, as in " WHERE ...";
    ''' an empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_ChargeZone_ML(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        'Init Method
        Dim sSQL_Command As String = ""
        Try
            'Build SQL
            sSQL_Command = " SELECT "
            sSQL_Command &= "  [ID] "
            sSQL_Command &= ", [Code] "
            sSQL_Command &= ", [Description] "
            sSQL_Command &= ", [ChargeZoneID] "
            sSQL_Command &= ", [LanguageID] "
            sSQL_Command &= " FROM [ChargeZone_ML] "
            sSQL_Command &= sCondition
        Catch ex As Exception
            'Error Occured
            sSQL_Command = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sSQL_Command)
    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL reports success; a failed execute reports the connector's
    ''' stored exception.
    ''' </summary>
    Public Shared Function Update_ChargeZone_ML(ByVal typChargeZone As cls_ChargeZone, ByVal typConnection As clsConnectionVars) As Boolean
        'Init Method
        Dim bRet As Boolean = False
        Try
            Dim sQuery As String = ""
            ' CInt is required under Option Strict; a lookup error makes IsExist return False,
            ' which leads to the insert path.
            If (IsExist_ChargeZone_ML(typChargeZone.ID, CInt(typConnection.chlHandler.Language.CurrentLanguageID), typConnection)) Then
                sQuery = GetSQL_Update_ChargeZone_ML(typChargeZone, typConnection)
            Else
                sQuery = GetSQL_Insert_ChargeZone_ML(typChargeZone, typConnection)
            End If

            If (typConnection.dbcConnector.ExecSQL(sQuery) = True) Then
                bRet = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (bRet)
    End Function

    ''' <summary>
    ''' For zone 42 and language 1 the condition passed is " WHERE [ChargeZoneID] = 42 AND
    ''' [LanguageID] = 1".
    ''' </summary>
    Public Shared Function IsExist_ChargeZone_ML(ByVal lChargeZoneID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        'Init Method
        Dim bRet As Boolean = False
        ' bRet is never changed, so any path leaving the Select, including a caught exception,
        ' returns False.
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ChargeZone_ML(" WHERE [ChargeZoneID] = " & lChargeZoneID & " AND [LanguageID] = " & iLanguageID, typConnection)
            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                             typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return (False)
                ' Only False (rows found) yields True. Error is reported and then ends like True (empty).
                Case TrueFalseErrorType.False
                    Return (True)
                Case TrueFalseErrorType.True
                    Return (False)
            End Select
        Catch ex As Exception
            'Error Occured
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                 ex, MsgBoxStyle.Critical)
        End Try
        'Exit Method
        Return (bRet)
    End Function

#End Region


End Class
