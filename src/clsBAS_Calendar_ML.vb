Imports DBConnector

''' <summary>
''' This class builds and runs SQL for a calendar's period names per language. Every statement keys
''' on calendar ID plus the current language ID.
''' </summary>
Public Class clsBAS_Calendar_ML

#Region "Public Methods"

#Region "Get Methods"
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:		    GetSQL_FMS_BAS_Calendar_ML
    ' Inputs:	       Connection vars, optional condition
    ' Returns:	        SQL String
    ' Description:	    Returns an SQL select string
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetSQL_FMS_BAS_Calendar_ML( _
                ByVal typConnection As clsConnectionVars, _
                Optional ByVal sCondition As String = "") As String

        GetSQL_FMS_BAS_Calendar_ML = ""
        Try
            'get the SQL for this view
            GetSQL_FMS_BAS_Calendar_ML += " SELECT "
            GetSQL_FMS_BAS_Calendar_ML += "  [ID] "

            GetSQL_FMS_BAS_Calendar_ML += ", [FMS_BAS_CalendarID] "
            GetSQL_FMS_BAS_Calendar_ML += ", [PeriodName] "
            GetSQL_FMS_BAS_Calendar_ML += ", [PeriodShortName] "
            GetSQL_FMS_BAS_Calendar_ML += ", [LanguageID] "

            GetSQL_FMS_BAS_Calendar_ML += " FROM [FMS_BAS_Calendar_ML] "
            ' add condition on the end
            GetSQL_FMS_BAS_Calendar_ML += sCondition
        Catch ex As Exception
            ' On an exception this returns an EXEC LogCriticalError statement naming the method,
            ' not an empty or partial select. A caller that runs the result executes that
            ' statement instead.
            GetSQL_FMS_BAS_Calendar_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Insert Methods"
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:		    GetSQL_Insert_FMS_BAS_Calendar_ML
    ' Inputs:	       Calendar object, connection vars
    ' Returns:	        SQL String
    ' Description:	    Gets the SQL that inserts an FMS_BAS_Calendar_ML with the given values
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetSQL_Insert_FMS_BAS_Calendar_ML( _
                    ByVal typFMS_BAS_Calendar As cls_FMS_BAS_Calendar, _
                    ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_FMS_BAS_Calendar_ML = ""
        Try
            With typFMS_BAS_Calendar
                ' make a SQL statement to add the FMS_BAS_Calendar_ML record
                GetSQL_Insert_FMS_BAS_Calendar_ML = " INSERT INTO [FMS_BAS_Calendar_ML] "
                GetSQL_Insert_FMS_BAS_Calendar_ML += " ( "

                GetSQL_Insert_FMS_BAS_Calendar_ML += "  [FMS_BAS_CalendarID] "
                GetSQL_Insert_FMS_BAS_Calendar_ML += ", [PeriodName] "
                GetSQL_Insert_FMS_BAS_Calendar_ML += ", [PeriodShortName] "
                GetSQL_Insert_FMS_BAS_Calendar_ML += ", [LanguageID] "

                GetSQL_Insert_FMS_BAS_Calendar_ML += " ) "
                GetSQL_Insert_FMS_BAS_Calendar_ML += " VALUES "
                GetSQL_Insert_FMS_BAS_Calendar_ML += " ( "
                ' The calendar object's ID goes into FMS_BAS_CalendarID, not into the ML row's own
                ' [ID] column, which the insert leaves out.
                GetSQL_Insert_FMS_BAS_Calendar_ML += "  " & CStr(.ID)

                GetSQL_Insert_FMS_BAS_Calendar_ML += ", " & typConnection.dbcConnector.Str2SQL(.PeriodName)
                GetSQL_Insert_FMS_BAS_Calendar_ML += ", " & typConnection.dbcConnector.Str2SQL(.PeriodShortName)
                ' LanguageID is taken from the connection's current language, not from the object,
                ' so the row is written for whichever language is active when the SQL is built.
                GetSQL_Insert_FMS_BAS_Calendar_ML += ", " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)

                GetSQL_Insert_FMS_BAS_Calendar_ML += " ) "

            End With
        Catch ex As Exception
            GetSQL_Insert_FMS_BAS_Calendar_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:		    GetSQL_Update_FMS_BAS_Calendar_ML
    ' Inputs:	       Calendar object, connection vars
    ' Returns:	        SQL String
    ' Description:	    Gets the SQL that updates an FMS_BAS_Calendar_ML with the given values
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function GetSQL_Update_FMS_BAS_Calendar_ML( _
                        ByVal typFMS_BAS_Calendar_ML As cls_FMS_BAS_Calendar, _
                        ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_FMS_BAS_Calendar_ML = ""
        Try
            With typFMS_BAS_Calendar_ML
                ' make a SQL statement to update the FMS_BAS_Calendar_ML record
                GetSQL_Update_FMS_BAS_Calendar_ML = " UPDATE [FMS_BAS_Calendar_ML] "
                GetSQL_Update_FMS_BAS_Calendar_ML += " SET "
                ' FMS_BAS_CalendarID and LanguageID are set to the same values the WHERE clause
                ' matches on, so the update never moves a row to another calendar or language.
                GetSQL_Update_FMS_BAS_Calendar_ML += " [FMS_BAS_CalendarID] = " & CStr(.ID) & ", "
                GetSQL_Update_FMS_BAS_Calendar_ML += " [PeriodName] = " & typConnection.dbcConnector.Str2SQL(.PeriodName) & ", "
                GetSQL_Update_FMS_BAS_Calendar_ML += " [PeriodShortName] = " & typConnection.dbcConnector.Str2SQL(.PeriodShortName) & ", "
                GetSQL_Update_FMS_BAS_Calendar_ML += " [LanguageID] = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID) & " "
                GetSQL_Update_FMS_BAS_Calendar_ML += " WHERE "
                GetSQL_Update_FMS_BAS_Calendar_ML += " [FMS_BAS_CalendarID] "
                GetSQL_Update_FMS_BAS_Calendar_ML += " = "
                GetSQL_Update_FMS_BAS_Calendar_ML += CStr(.ID)
                ' The language filter limits the update to the current language's row. Without it,
                ' every language's names for this calendar would be overwritten with this
                ' language's text.
                GetSQL_Update_FMS_BAS_Calendar_ML += " AND [LanguageID] = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID)

            End With
        Catch ex As Exception
            GetSQL_Update_FMS_BAS_Calendar_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:		    Update_FMS_BAS_Calendar_ML
    ' Inputs:	       Calendar object, connection vars
    ' Returns:	        Boolean: true if successful
    ' Description:	    Inserts or updates an FMS_BAS_Calendar_ML
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function Update_FMS_BAS_Calendar_ML( _
                        ByVal typFMS_BAS_Calendar_ML As cls_FMS_BAS_Calendar, _
                        ByVal typConnection As clsConnectionVars) As Boolean

        Update_FMS_BAS_Calendar_ML = False
        Try

            Dim sSQL As String = ""

            ' if an ML record already exists for the current language, then we just
            ' need to update it. if not, we add it.
            If IsExist_FMS_BAS_Calendar_ML(typFMS_BAS_Calendar_ML.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                ' Make the SQL
                sSQL = GetSQL_Update_FMS_BAS_Calendar_ML(typFMS_BAS_Calendar_ML, typConnection)
            Else

                ' make SQL to add (insert) new ML record
                sSQL = GetSQL_Insert_FMS_BAS_Calendar_ML(typFMS_BAS_Calendar_ML, typConnection)
            End If

            ' run the query
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                ' Failures are reported through Err_Handler rather than thrown, so callers must
                ' check the returned Boolean.
                Update_FMS_BAS_Calendar_ML = True
            Else
                ' throw an error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "IsExist methods"

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Name:		    IsExist_FMS_BAS_Calendar_ML
    ' Inputs:	       Calendar ID, language ID, connection vars
    ' Returns:	        Boolean
    ' Description:	    Checks the db for the existence of this FMS_BAS_Calendar_ML
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Friend Shared Function IsExist_FMS_BAS_Calendar_ML( _
                ByVal lFMS_BAS_CalendarID As Long, _
                ByVal iLanguageID As Integer, _
                ByVal typConnection As clsConnectionVars) As Boolean

        Try
            ' use an SQL statement to see if there is already a ML record for this
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            ' here we add the condition to find the particular record to test
            sCondition = " WHERE [FMS_BAS_CalendarID] = " & CStr(lFMS_BAS_CalendarID)
            ' Both IDs are numeric and converted with CStr, so they need no quoting in the
            ' condition.
            sCondition += " AND [LanguageID] = " & CStr(iLanguageID)

            sSQL = GetSQL_FMS_BAS_Calendar_ML(typConnection, sCondition)

            Dim dtsFMS_BAS_Calendar_ML As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty has three outcomes. A query error is reported and then treated as
            ' "not found", so the caller goes on to build an insert.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsFMS_BAS_Calendar_ML)
                Case TrueFalseErrorType.Error
                    ' we got an error, let's tell them
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    ' the dataset is empty, so it doesn't exist
                    Return False
                Case TrueFalseErrorType.False
                    ' it exists already
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        ' This is reached only if DatasetIsEmpty returns a value outside the three cases handled
        ' above.
        Return False
    End Function

#End Region


#End Region

End Class
