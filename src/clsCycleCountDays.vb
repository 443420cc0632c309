''' <summary>
''' Maps WMS_CycleCountDays rows to and from cls_WMS_CycleCountDays objects. It builds SELECT,
''' INSERT, UPDATE and DELETE text by concatenating object values, fills an object from a
''' DataRowView by column name, and saves a setup's day list by choosing insert or update for each
''' item. Every method reports exceptions through typConnection.chlHandler and returns a fallback:
''' an empty string for SQL text, False for the save, and the partly filled object for populate. The
''' column names in the SELECT must match those that Populate_WMS_CycleCountDays reads.
''' </summary>
Public Class clsCycleCountDays

    ''' <summary>
    ''' Reads each column by name, so the row must come from a query with these names, such as the
    ''' one from GetSQL_WMS_CycleCountDays. If a read fails, for example on a DBNull that will not
    ''' convert, the error is reported and the object is returned with the fields set before the
    ''' failure and defaults for the rest.
    ''' </summary>
    Public Shared Function Populate_WMS_CycleCountDays(rowCountDays As DataRowView, typConnection As clsConnectionVars) As cls_WMS_CycleCountDays
        Dim typWMS_CycleCountDays As New cls_WMS_CycleCountDays
        Try
            With rowCountDays

                typWMS_CycleCountDays.ID = .Item("ID")
                typWMS_CycleCountDays.WarehouseID = .Item("WarehouseID")
                typWMS_CycleCountDays.PrincipalID = .Item("PrincipalID")
                typWMS_CycleCountDays.MondayFlag = .Item("MondayFlag")
                typWMS_CycleCountDays.TuesdayFlag = .Item("TuesdayFlag")
                typWMS_CycleCountDays.WednesdayFlag = .Item("WednesdayFlag")
                typWMS_CycleCountDays.ThursdayFlag = .Item("ThursdayFlag")
                typWMS_CycleCountDays.FridayFlag = .Item("FridayFlag")
                typWMS_CycleCountDays.SaturdayFlag = .Item("SaturdayFlag")
                typWMS_CycleCountDays.SundayFlag = .Item("SundayFlag")

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_CycleCountDays
    End Function

    ''' <summary>
    ''' Each row is sent in its own ExecTransaction call, so a failure stops the later rows while
    ''' earlier ones have already run. An empty list returns True. An exception returns False.
    ''' </summary>
    Public Shared Function SaveCycleCountDays(typCycleCountSetup As cls_WMS_CycleCountSetup, typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = True
        Try
            Dim strSQL As String = ""
            For Each typWMS_CycleCountDays In typCycleCountSetup.CycleCountDays
                ' A positive ID marks a row already stored and gets an UPDATE, while zero or below
                ' gets an INSERT. The ID the database gives a new row is not copied back to the
                ' object here.
                If typWMS_CycleCountDays.ID > 0 Then
                    strSQL = GetSQL_Update_WMS_CycleCountDays(typWMS_CycleCountDays, typConnection)
                Else
                    strSQL = GetSQL_Insert_WMS_CycleCountDays(typWMS_CycleCountDays, typConnection)
                End If
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                If Not bResult Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

    Public Shared Function GetSQL_Insert_WMS_CycleCountDays(typWMS_CycleCountDays As cls_WMS_CycleCountDays, typConnection As clsConnectionVars) As String
        'HOPEFULLY ANY CHANGES MADE TO THE STRUCTURE OF CycleCountDays WILL AUTOMAGICALLY UPDATE THE FOLLOWING SQL STRING
        Dim strSQL As String = ""
        Try
            With typWMS_CycleCountDays
                ' Values are concatenated as text in the same order as the column list, so the two
                ' lists must change together. ID is not written; only the other nine columns are.
                strSQL = " INSERT INTO [WMS_CycleCountDays] "
                strSQL &= " ( "
                strSQL &= "  [WarehouseID] "
                strSQL &= ", [PrincipalID] "
                strSQL &= ", [MondayFlag] "
                strSQL &= ", [TuesdayFlag] "
                strSQL &= ", [WednesdayFlag] "
                strSQL &= ", [ThursdayFlag] "
                strSQL &= ", [FridayFlag] "
                strSQL &= ", [SaturdayFlag] "
                strSQL &= ", [SundayFlag] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & .WarehouseID
                strSQL &= ", " & .PrincipalID
                strSQL &= ", " & .MondayFlag
                strSQL &= ", " & .TuesdayFlag
                strSQL &= ", " & .WednesdayFlag
                strSQL &= ", " & .ThursdayFlag
                strSQL &= ", " & .FridayFlag
                strSQL &= ", " & .SaturdayFlag
                strSQL &= ", " & .SundayFlag
                strSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Clearing the text makes a failure return an empty string rather than a partial
            ' statement, and the other builders below do the same.
            strSQL = ""
        End Try
        Return strSQL
    End Function

    Public Shared Function GetSQL_Update_WMS_CycleCountDays(typWMS_CycleCountDays As cls_WMS_CycleCountDays, typConnection As clsConnectionVars) As String
        'HOPEFULLY ANY CHANGES MADE TO THE STRUCTURE OF CycleCountDays WILL AUTOMAGICALLY UPDATE THE FOLLOWING SQL STRING
        Dim strSQL As String = ""
        Try
            With typWMS_CycleCountDays
                strSQL = " UPDATE [WMS_CycleCountDays] "
                strSQL &= " SET "
                ' Every column is rewritten, WarehouseID and PrincipalID included, for the row
                ' whose ID matches. For ID 7 the statement ends in " WHERE  [ID]  = 7".
                strSQL &= "  [WarehouseID] = " & .WarehouseID
                strSQL &= ", [PrincipalID] = " & .PrincipalID
                strSQL &= ", [MondayFlag] = " & .MondayFlag
                strSQL &= ", [TuesdayFlag] = " & .TuesdayFlag
                strSQL &= ", [WednesdayFlag] = " & .WednesdayFlag
                strSQL &= ", [ThursdayFlag] = " & .ThursdayFlag
                strSQL &= ", [FridayFlag] = " & .FridayFlag
                strSQL &= ", [SaturdayFlag] = " & .SaturdayFlag
                strSQL &= ", [SundayFlag] = " & .SundayFlag

                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    Public Shared Function GetSQL_Delete_WMS_CycleCountDays(typWMS_CycleCountDays As cls_WMS_CycleCountDays, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            ' Uses the T-SQL form without FROM, so for ID 12 it gives " DELETE
            ' [WMS_CycleCountDays]  WHERE  [ID] = 12".
            strSQL = " DELETE [WMS_CycleCountDays] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typWMS_CycleCountDays.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    Public Shared Function GetSQL_WMS_CycleCountDays(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        'HOPEFULLY ANY CHANGES MADE TO THE STRUCTURE OF CycleCountDays WILL AUTOMAGICALLY UPDATE THE FOLLOWING SQL STRING
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [WarehouseID] "
            strSQL &= ", [PrincipalID] "
            strSQL &= ", [MondayFlag] "
            strSQL &= ", [TuesdayFlag] "
            strSQL &= ", [WednesdayFlag] "
            strSQL &= ", [ThursdayFlag] "
            strSQL &= ", [FridayFlag] "
            strSQL &= ", [SaturdayFlag] "
            strSQL &= ", [SundayFlag] "

            strSQL &= " FROM [WMS_CycleCountDays] "

            ' sCondition is appended with no separator, so it must start with a space and its own
            ' keyword, as in " WHERE WarehouseID = 3". The default empty string selects every row.
            strSQL &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

End Class
