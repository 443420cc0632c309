''' <summary>
''' Loads and saves a financial year together with its calendar periods. GetFinancialYear reads the
''' year by ID and then attaches that year's periods. SaveCalendar concatenates the SQL for the year
''' and all its periods into one batch and returns what clsCommonFunctions.CompleteTransaction
''' reports for it.
''' </summary>
Public Class clsCalendar

    ''' <summary>
    ''' If either lookup throws, the error is reported and the object is returned as it stands:
    ''' either the fresh instance or the loaded year without its periods.
    ''' </summary>
    Public Shared Function GetFinancialYear(ByVal lFinancialYearID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Year
        Dim typFinancialYear As New cls_FMS_GL_Year
        Try
            typFinancialYear = clsGL_Year.GetFMS_GL_Year(" WHERE [ID] = " & lFinancialYearID, typConnection)
            typFinancialYear._GL_Calendar = clsGL_Calendar.GetFMS_GL_CalendarByYearID(lFinancialYearID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFinancialYear
    End Function

    Public Shared Function SaveCalendar(ByVal typGLYear As cls_FMS_GL_Year, ByVal typConnection As clsConnectionVars) As Boolean
        SaveCalendar = False
        Try
            Dim sSQLcmd As String = ""
            With typGLYear
                ' ID 0 marks a new year. The batch declares @GLYearID, inserts the year, and
                ' captures @@IDENTITY right after that insert and before any period insert. Each
                ' period then receives " @GLYearID " as its year reference, so in the same batch
                ' it links to the year just created.
                If .ID = 0 Then
                    'Insert financial year
                    sSQLcmd = "DECLARE @GLYearID AS BIGINT " & vbNewLine
                    sSQLcmd = sSQLcmd & clsGL_Year.GetSQL_Insert_FMS_GL_Year(typGLYear, typConnection) & vbNewLine
                    sSQLcmd = sSQLcmd & " SET  @GLYearID  = @@IDENTITY " & vbNewLine & vbNewLine
                    'Loop through the periods 
                    For iPeriod As Integer = 0 To ._GL_Calendar.Length - 1
                        'Insert period
                        sSQLcmd = sSQLcmd & clsGL_Calendar.GetSQL_Insert_FMS_GL_Calendar(._GL_Calendar(iPeriod), typConnection, " @GLYearID ") & vbNewLine & vbNewLine
                    Next
                Else
                    'Update Financial year & insert/update the new/already available calendar periods
                    sSQLcmd = clsGL_Year.GetSQL_Update_FMS_GL_Year(typGLYear, typConnection) & vbNewLine & vbNewLine
                    ' For an existing year, statements that adjust the following financial years'
                    ' start date are added after the year's own update.
                    sSQLcmd = sSQLcmd & clsGL_Year.GetSQL_UpdateNextFinancialYearsStartDate(typGLYear, typConnection) & vbNewLine & vbNewLine
                    For iPeriod As Integer = 0 To ._GL_Calendar.Length - 1
                        ' Periods with ID 0 are new and are inserted with an empty year argument;
                        ' the others are updated in place.
                        If ._GL_Calendar(iPeriod).ID = 0 Then
                            sSQLcmd = sSQLcmd & clsGL_Calendar.GetSQL_Insert_FMS_GL_Calendar(._GL_Calendar(iPeriod), typConnection, "") & vbNewLine & vbNewLine
                        Else
                            sSQLcmd = sSQLcmd & clsGL_Calendar.GetSQL_Update_FMS_GL_Calendar(._GL_Calendar(iPeriod), typConnection) & vbNewLine & vbNewLine
                            'if the last period is updated, update the next period start date 
                            If iPeriod = (._GL_Calendar.Length - 1) Then
                                sSQLcmd = sSQLcmd & clsGL_Calendar.GetSQL_UpdateNextPeriodStartDate(._GL_Calendar(iPeriod), typConnection) & vbNewLine & vbNewLine
                            End If
                        End If
                    Next
                End If
            End With
            ' Nothing reaches the database until this call, which sends the whole batch at once.
            ' If _GL_Calendar is Nothing, .Length throws, the error is reported, and the result
            ' stays False.
            SaveCalendar = clsCommonFunctions.CompleteTransaction(typConnection, sSQLcmd)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
