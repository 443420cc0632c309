''' <summary>
''' Builds and runs the SQL for TMS_Driver_ML, which holds a driver's language-dependent text fields
''' (EmployeeNo, Name, Position, Comments, EmployeeNotes) as one row per driver and language. The
''' insert and update statements take DriverID from the driver's ID and LanguageID from the current
''' language of the connection's chlHandler, so a save touches only the text for the language in
''' use. Update_TMS_Driver_ML is the save entry point. It asks IsExist_TMS_Driver_ML whether a row
''' exists for that driver and language, then runs either the update or the insert statement. Errors
''' go to Err_Handler, and the builders fall back to an EXEC LogCriticalError statement.
''' </summary>
Public Class clsDriver_ML

    ''' <summary>
    ''' This function creates an SQL statement for inserting a TMS_Driver_ML record
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Driver_ML( _
            typTMS_Driver_ML As cls_TMS_Driver, _
            typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""

        Try
            With typTMS_Driver_ML
                ' The row's own ID is left out and filled by the database. The driver object's ID
                ' becomes DriverID and the current language becomes LanguageID, so the same driver
                ' saved under two languages produces two rows.
                mySQL = " INSERT INTO [TMS_Driver_ML] "
                mySQL += " ( "
                mySQL += "  [EmployeeNo] "
                mySQL += ", [Name] "
                mySQL += ", [Position] "
                mySQL += ", [Comments] "
                mySQL += ", [EmployeeNotes] "
                mySQL += ", [DriverID] "
                mySQL += ", [LanguageID] "
                mySQL += " ) "
                mySQL += " VALUES "
                mySQL += " ( "
                mySQL += "  " & typConnection.dbcConnector.Str2SQL(.EmployeeNo)
                mySQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                mySQL += ", " & typConnection.dbcConnector.Str2SQL(.Position)
                mySQL += ", " & typConnection.dbcConnector.Str2SQL(.Comments)
                mySQL += ", " & typConnection.dbcConnector.Str2SQL(.EmployeeNotes)
                mySQL += ", " & .ID
                mySQL += ", " & typConnection.chlHandler.Language.CurrentLanguageID
                mySQL += " ) "
            End With
        Catch ex As Exception
            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        ex, _
                        MsgBoxStyle.Critical)
        End Try

        Return mySQL

    End Function

    ''' <summary>
    ''' This function creates an SQL statement for updating a TMS_Driver_ML record
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Driver_ML( _
            typTMS_Driver_ML As cls_TMS_Driver, _
            typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""

        Try
            With typTMS_Driver_ML
                mySQL = " UPDATE [TMS_Driver_ML] "
                mySQL += " SET "
                ' Only the text columns are set. DriverID and LanguageID stay fixed because they
                ' identify the row in the WHERE clause below.
                mySQL += " [EmployeeNo] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNo) & ", "
                mySQL += " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
                mySQL += " [Position] = " & typConnection.dbcConnector.Str2SQL(.Position) & ", "
                mySQL += " [Comments] = " & typConnection.dbcConnector.Str2SQL(.Comments) & ", "
                mySQL += " [EmployeeNotes] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNotes) & " "
                mySQL += " WHERE "
                ' Both keys are needed. Matching on DriverID alone would overwrite the driver's
                ' text in every language with the current language's values.
                mySQL += " [DriverID] = " & .ID
                mySQL += " AND "
                mySQL += " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With

        Catch ex As Exception
            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                           ex, _
                           MsgBoxStyle.Critical)
        End Try

        Return mySQL

    End Function

    ''' <summary>
    ''' This function creates an SQL statement for deleting a TMS_Driver_ML record
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_Driver_ML(typTMS_Driver_ML As cls_TMS_Driver, typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""

        Try
            ' Unlike the update, this matches on DriverID alone, so it removes the driver's rows
            ' for all languages.
            mySQL = " DELETE [TMS_Driver_ML] "
            mySQL += " WHERE "
            mySQL += " [DriverID] = " & typTMS_Driver_ML.ID
        Catch ex As Exception
            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return mySQL

    End Function

    ''' <summary>
    ''' This function creates an SQL statement for retrieving TMS_Driver_ML records
    ''' </summary>
    Public Shared Function GetSQL_TMS_Driver_ML(sCondition As String, typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""
        Try
            mySQL = " SELECT "
            mySQL += "  [ID] "
            mySQL += ", [EmployeeNo] "
            mySQL += ", [Name] "
            mySQL += ", [Position] "
            mySQL += ", [Comments] "
            mySQL += ", [EmployeeNotes] "
            mySQL += ", [DriverID] "
            mySQL += ", [LanguageID] "
            mySQL += " FROM [TMS_Driver_ML] "
            ' sCondition is appended as given and must carry its own leading space and WHERE.
            ' IsExist_TMS_Driver_ML builds one from a driver ID and a language ID.
            mySQL += sCondition
        Catch ex As Exception
            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return mySQL
    End Function

    ''' <summary>
    ''' This function saves the language-dependent field values for the current language and returns a Boolean value stating if they were set
    ''' </summary>
    Public Shared Function Update_TMS_Driver_ML(typTMS_Driver_ML As cls_TMS_Driver, typConnection As clsConnectionVars) As Boolean
        Dim bIsSet As Boolean = False
        Try
            Dim mySQL As String = ""

            ' The existence check chooses between update and insert, so each driver and language
            ' pair keeps a single row. If the check itself fails it returns False, and an insert
            ' is attempted.
            If IsExist_TMS_Driver_ML(typTMS_Driver_ML.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                mySQL = clsDriver_ML.GetSQL_Update_TMS_Driver_ML(typTMS_Driver_ML, typConnection)
            Else
                mySQL = clsDriver_ML.GetSQL_Insert_TMS_Driver_ML(typTMS_Driver_ML, typConnection)
            End If
            ' ExecSQL is used here, not ExecTransaction. On failure the connector's last error is
            ' reported and False is returned.
            If typConnection.dbcConnector.ExecSQL(mySQL) Then
                bIsSet = True
            Else
                typConnection.chlHandler.Err_Handler( _
                        System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        typConnection.dbcConnector.GetErrorException(), _
                        MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsSet

    End Function

    ''' <summary>
    ''' This function returns a Boolean value telling if the language-specific record already exists
    ''' </summary>
    Public Shared Function IsExist_TMS_Driver_ML(lTMS_DriverID As Long, iLanguageID As Integer, typConnection As clsConnectionVars) As Boolean
        Try
            Dim mySQL As String = ""
            ' Selects the row for one driver in one language. For driver 12 in language 2 the
            ' condition is " WHERE [DriverID] = 12 AND [LanguageID] = 2".
            mySQL = clsDriver_ML.GetSQL_TMS_Driver_ML(" WHERE [DriverID] = " & lTMS_DriverID & " AND [LanguageID] = " & iLanguageID, typConnection)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(mySQL)
            ' DatasetIsEmpty answers whether the result is empty, so its meaning is inverted here.
            ' False (rows found) means the record exists, and True (no rows) means it does not.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' A read error is reported and then treated as the record not existing.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' This line is reached after an exception or after any result not matched above, and both
        ' also count as not existing.
        Return False
    End Function

End Class
