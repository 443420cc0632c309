' Builds and runs SQL for the per-language rows of TMS_Driver_ML, where each row is keyed by a
' driver ID and a language ID. The statement builders assemble plain strings. Text fields are
' passed through the connector's Str2SQL, while numeric IDs are appended directly. If building a
' statement throws, the builder reports the error and returns an EXEC LogCriticalError call naming
' the method, so a caller that runs the result logs the failure instead of running partial SQL.
' Update_TMS_Driver_ML combines IsExist_TMS_Driver_ML with the insert or update builder to save a
' driver's text either way.
Imports CentralHandlerLibrary

Public Class clsRMS_Records_ML
    ''' <summary>
    ''' Creates the row for the driver's ID in the language given by sysInfo.CurrentLanguageID. The
    ''' column list and the VALUES list must stay in the same order.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Driver_ML(typTMS_Driver_ML As cls_TMS_Driver, typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_Driver_ML = ""

        Try
            With typTMS_Driver_ML
                GetSQL_Insert_TMS_Driver_ML = " INSERT INTO [TMS_Driver_ML] "
                GetSQL_Insert_TMS_Driver_ML += " ( "
                GetSQL_Insert_TMS_Driver_ML += "  [EmployeeNo] "
                GetSQL_Insert_TMS_Driver_ML += ", [Name] "
                GetSQL_Insert_TMS_Driver_ML += ", [Position] "
                GetSQL_Insert_TMS_Driver_ML += ", [Comments] "
                GetSQL_Insert_TMS_Driver_ML += ", [EmployeeNotes] "
                GetSQL_Insert_TMS_Driver_ML += ", [DriverID] "
                GetSQL_Insert_TMS_Driver_ML += ", [LanguageID] "
                GetSQL_Insert_TMS_Driver_ML += " ) "
                GetSQL_Insert_TMS_Driver_ML += " VALUES "
                GetSQL_Insert_TMS_Driver_ML += " ( "
                GetSQL_Insert_TMS_Driver_ML += "  " & typConnection.dbcConnector.Str2SQL(.EmployeeNo)
                GetSQL_Insert_TMS_Driver_ML += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Insert_TMS_Driver_ML += ", " & typConnection.dbcConnector.Str2SQL(.Position)
                GetSQL_Insert_TMS_Driver_ML += ", " & typConnection.dbcConnector.Str2SQL(.Comments)
                GetSQL_Insert_TMS_Driver_ML += ", " & typConnection.dbcConnector.Str2SQL(.EmployeeNotes)
                ' DriverID takes the driver object's own ID. The row's separate [ID] column is not
                ' written here.
                GetSQL_Insert_TMS_Driver_ML += ", " & .ID
                GetSQL_Insert_TMS_Driver_ML += ", " & sysInfo.CurrentLanguageID
                GetSQL_Insert_TMS_Driver_ML += " ) "
            End With
        Catch ex As Exception
            GetSQL_Insert_TMS_Driver_ML = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetSQL_Update_TMS_Driver_ML(typTMS_Driver_ML As cls_TMS_Driver, typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_Driver_ML = ""

        Try
            With typTMS_Driver_ML
                GetSQL_Update_TMS_Driver_ML = " UPDATE [TMS_Driver_ML] "
                GetSQL_Update_TMS_Driver_ML += " SET "
                ' Every text column is overwritten, including with whatever Str2SQL produces for
                ' empty values.
                GetSQL_Update_TMS_Driver_ML += " [EmployeeNo] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNo) & ", "
                GetSQL_Update_TMS_Driver_ML += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
                GetSQL_Update_TMS_Driver_ML += " [Position] = " & typConnection.dbcConnector.Str2SQL(.Position) & ", "
                GetSQL_Update_TMS_Driver_ML += " [Comments] = " & typConnection.dbcConnector.Str2SQL(.Comments) & ", "
                GetSQL_Update_TMS_Driver_ML += " [EmployeeNotes] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNotes) & " "
                ' Only the row for the current sysInfo language changes, and rows in other
                ' languages are left as they are.
                GetSQL_Update_TMS_Driver_ML += " WHERE "
                GetSQL_Update_TMS_Driver_ML += " [DriverID] = " & .ID
                GetSQL_Update_TMS_Driver_ML += " AND "
                GetSQL_Update_TMS_Driver_ML += " [LanguageID] = " & sysInfo.CurrentLanguageID
            End With
        Catch ex As Exception
            GetSQL_Update_TMS_Driver_ML = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The filter is on DriverID alone, so this removes the driver's rows in every language, not
    ''' just the current one.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_Driver_ML(typTMS_Driver_ML As cls_TMS_Driver, typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_Driver_ML = ""

        Try
            GetSQL_Delete_TMS_Driver_ML = " DELETE [TMS_Driver_ML] "
            GetSQL_Delete_TMS_Driver_ML += " WHERE "
            GetSQL_Delete_TMS_Driver_ML += " [DriverID] = " & typTMS_Driver_ML.ID
        Catch ex As Exception
            GetSQL_Delete_TMS_Driver_ML = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must start with a space and
    ''' carry its own WHERE.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Driver_ML(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_TMS_Driver_ML = ""
        Try
            GetSQL_TMS_Driver_ML = " SELECT "
            GetSQL_TMS_Driver_ML += "  [ID] "
            GetSQL_TMS_Driver_ML += ", [EmployeeNo] "
            GetSQL_TMS_Driver_ML += ", [Name] "
            GetSQL_TMS_Driver_ML += ", [Position] "
            GetSQL_TMS_Driver_ML += ", [Comments] "
            GetSQL_TMS_Driver_ML += ", [EmployeeNotes] "
            GetSQL_TMS_Driver_ML += ", [DriverID] "
            GetSQL_TMS_Driver_ML += ", [LanguageID] "
            GetSQL_TMS_Driver_ML += " FROM [TMS_Driver_ML] "
            GetSQL_TMS_Driver_ML += sCondition
        Catch ex As Exception
            GetSQL_TMS_Driver_ML = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Saves the driver's text in the current language by updating the existing row or inserting a
    ''' new one. Returns True only when ExecSQL succeeds. A failed execution is reported using the
    ''' connector's stored exception, and the result stays False.
    ''' </summary>
    Public Shared Function Update_TMS_Driver_ML(typTMS_Driver_ML As cls_TMS_Driver, typConnection As clsConnectionVars) As Boolean
        Update_TMS_Driver_ML = False

        Try
            Dim l_sSQL As String = ""

            ' The existence check takes its language ID from the handler's Language object, while
            ' the insert and update statements read sysInfo.CurrentLanguageID.
            If IsExist_TMS_Driver_ML(typTMS_Driver_ML.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                l_sSQL = GetSQL_Update_TMS_Driver_ML(typTMS_Driver_ML, typConnection)
            Else
                l_sSQL = GetSQL_Insert_TMS_Driver_ML(typTMS_Driver_ML, typConnection)
            End If

            If typConnection.dbcConnector.ExecSQL(l_sSQL) Then
                Return True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reports whether a row exists for this driver and language. DatasetIsEmpty answers the
    ''' opposite question, so its result is inverted below.
    ''' </summary>
    Public Shared Function IsExist_TMS_Driver_ML(lTMS_DriverID As Long, iLanguageID As Integer, typConnection As clsConnectionVars) As Boolean
        Try
            Dim l_sSql As String = ""
            l_sSql = GetSQL_TMS_Driver_ML(typConnection, " WHERE [DriverID] = " & lTMS_DriverID & " AND [LanguageID] = " & iLanguageID)
            Dim l_eRet As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(l_sSql))
            Select Case l_eRet
                ' A query error is reported and counts as "not found". Update_TMS_Driver_ML would
                ' then try an insert.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' "Not empty" means a matching row exists.
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after an exception, or if DatasetIsEmpty returns a value the Select does not
        ' handle.
        Return False
    End Function
End Class
