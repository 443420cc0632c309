''' <summary>
''' Builds and runs the SQL for the per-language name rows of a BAS year in FMS_BAS_Year_ML, keyed
''' by FMS_BAS_YearID and LanguageID. The GetSQL_ functions only compose statement text from a
''' cls_FMS_BAS_Year and the connection's current language. When they hit an exception, they return
''' an EXEC LogCriticalError call instead, so a caller that runs the result logs the failure.
''' Update_FMS_BAS_Year_ML is the method that acts: it asks IsExist_FMS_BAS_Year_ML whether a row
''' exists for the current language, then runs the update or the insert. Execution failures are
''' reported through the central handler and come back as False.
''' </summary>
Public Class clsBAS_Year_ML

    ''' <summary>
    ''' The year's own ID goes into FMS_BAS_YearID, and Name passes through Str2SQL to become a SQL
    ''' literal, so the new row is tagged with the current language.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_FMS_BAS_Year_ML(ByVal typFMS_BAS_Year As cls_FMS_BAS_Year, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typFMS_BAS_Year

                sSQL = " INSERT INTO [FMS_BAS_Year_ML] "
                sSQL &= " ( "
                sSQL &= "  [FMS_BAS_YearID] "
                sSQL &= ", [Name] "
                sSQL &= ", [LanguageID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSQL &= " ) "

            End With

        Catch ex As Exception
            ' Replaces any partly built text with the logging call, so a caller never executes
            ' half a statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Sets all three columns, but FMS_BAS_YearID and LanguageID get the same values the WHERE
    ''' clause already requires, so in effect only Name changes.
    ''' </summary>
    Friend Shared Function GetSQL_Update_FMS_BAS_Year_ML(ByVal typFMS_BAS_Year As cls_FMS_BAS_Year, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typFMS_BAS_Year

                sSQL = " UPDATE [FMS_BAS_Year_ML] "
                sSQL &= " SET "
                sSQL &= " [FMS_BAS_YearID] = " & .ID & ", "
                sSQL &= " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name) & ", "
                sSQL &= " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "


                sSQL &= " WHERE "
                sSQL &= " [FMS_BAS_YearID] "
                sSQL &= " = "
                sSQL &= .ID
                ' The language filter leaves the names stored for the same year in other languages
                ' untouched.
                sSQL &= " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Unlike the update, this has no LanguageID filter, so it removes the year's name rows in
    ''' every language.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_FMS_BAS_Year_ML(ByVal typFMS_BAS_Year As cls_FMS_BAS_Year, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [FMS_BAS_Year_ML] "
            sSQL &= " WHERE "
            sSQL &= " [FMS_BAS_YearID] = " & typFMS_BAS_Year.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim, so it needs its own leading space and keyword, such as "
    ''' WHERE ...". An empty condition selects all rows.
    ''' </summary>
    Friend Shared Function GetSQL_FMS_BAS_Year_ML(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [FMS_BAS_YearID] "
            sSQL &= ", [Name] "
            sSQL &= ", [LanguageID] "
            sSQL &= " FROM [FMS_BAS_Year_ML] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Chooses update or insert by checking for an existing row first, so saving again in the same
    ''' language rewrites that row rather than adding a second one.
    ''' </summary>
    Friend Shared Function Update_FMS_BAS_Year_ML(ByVal typFMS_BAS_Year_ML As cls_FMS_BAS_Year, ByVal typConnection As clsConnectionVars) As Boolean

        Dim col_Return As Boolean = False

        Try
            Dim sSQL As String = ""

            'Έλεγχος αν υπάρχει εγγραφή στην εν λόγω γλώσσα.
            If IsExist_FMS_BAS_Year_ML(typFMS_BAS_Year_ML.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) = True Then
                sSQL = GetSQL_Update_FMS_BAS_Year_ML(typFMS_BAS_Year_ML, typConnection)
            Else
                sSQL = GetSQL_Insert_FMS_BAS_Year_ML(typFMS_BAS_Year_ML, typConnection)
            End If

            ' ExecSQL signals failure by returning False rather than throwing, so the connector's
            ' stored exception is passed to the handler.
            If typConnection.dbcConnector.ExecSQL(sSQL) = True Then
                col_Return = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return col_Return

    End Function

    ''' <summary>
    ''' Returns True only when a row exists for this year and language. A query error and an empty
    ''' result both give False.
    ''' </summary>
    Friend Shared Function IsExist_FMS_BAS_Year_ML(ByVal lFMS_BAS_YearID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            sCondition = " WHERE [FMS_BAS_YearID] = " & lFMS_BAS_YearID
            sCondition &= " AND [LanguageID] = " & iLanguageID


            sSQL = GetSQL_FMS_BAS_Year_ML(typConnection, sCondition)

            Dim dst As DataSet
            dst = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty returns -1 for an error, 1 for no rows and 0 for rows. Any other
            ' value leaves bReturn False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case -1   'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    bReturn = False

                Case 1  'Empty recordset
                    bReturn = False

                Case 0  'Not Empty recordset
                    bReturn = True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

End Class
