' Builds SQL text that inserts and deletes FMS_DistributionDetail rows. The insert looks up the GL
' calendar period that contains the document date and writes its ID as DocumentPeriodID, next to
' the GL_PeriodID the caller already set on the object. A zero amount gives an empty string, so
' callers must skip empty SQL rather than run it. If an error is raised, either builder returns an
' EXEC LogCriticalError statement naming the method and passes the exception to the connection's
' error handler.
Imports System.Reflection
Imports System.Globalization
Imports CentralHandlerLibrary

Public Class clsDistributionDetailFunction

       Public Shared Function GetSQL_Insert_FMS_DistributionDetail(ByVal typFMS_DistributionDetail As cls_FMS_DistributionDetail, ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String = ""

           Try
               ' An amount of exactly zero returns the empty string before any lookup runs, so no
               ' calendar query is made for such rows.
               If typFMS_DistributionDetail.Amount = 0 Then
                   ' There is no point saving records with a zero value so stop it happening
                   Return ""
               End If

               With typFMS_DistributionDetail
                   ' Read same Period logic as I couldnt find a function in FMS for getting the Budget Period record

                   Dim lPeriod As Long
                   ' The period whose start and end dates bracket the document date supplies
                   ' DocumentPeriodID; this can differ from the GL_PeriodID already set on the
                   ' object.
                   Dim ocPeriod As cls_FMS_GL_Calendar = clsGL_Calendar.GetFMS_GL_Calendar("WHERE " & typConnection.dbcConnector.Date2SQL(.DocumentDate) & " BETWEEN PeriodStartDate AND PeriodEndDate", typConnection)
                   lPeriod = ocPeriod.ID

                   sSQL = " INSERT INTO [FMS_DistributionDetail] "
                   sSQL &= " ( "
                   sSQL &= "  [GL_LocationID] "
                   sSQL &= ", [GL_AccountID] "
                   sSQL &= ", [Amount] "
                   sSQL &= ", [DocumentRefID] "
                   sSQL &= ", [DocumentTypeID] "
                   sSQL &= ", [DocumentDate] "
                   sSQL &= ", [GL_PeriodID] "
                   sSQL &= ", [JournalHeaderID] "
                   sSQL &= ", [JournalLineID] "
                   sSQL &= ", [ExchangeRate] "
                   sSQL &= ", [CurrencyID] "
                   sSQL &= ", [DocumentPeriodID] "
                   sSQL &= " ) "
                   sSQL &= " VALUES "
                   sSQL &= " ( "
                   sSQL &= "  " & .GL_LocationID
                   sSQL &= ", " & .GL_AccountID
                   ' Invariant culture keeps the decimal separator a dot on any machine locale.
                   ' For example, 1234.5 stays "1234.5"; a comma form such as "1234,5" would split
                   ' into two values in the VALUES list.
                   sSQL &= ", " & Convert.ToString(.Amount, CultureInfo.InvariantCulture)
                   sSQL &= ", " & .DocumentRefID
                   sSQL &= ", " & .DocumentTypeID
                   ' The connector's Date2SQL formats the date here, the same way as in the period
                   ' lookup above.
                   sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                   sSQL &= ", " & .GL_PeriodID
                   sSQL &= ", " & .JournalHeaderID
                   sSQL &= ", " & .JournalLineID
                   sSQL &= ", " & Convert.ToString(.ExchangeRate, CultureInfo.InvariantCulture)
                   sSQL &= ", " & .CurrencyID
                   sSQL &= ", " & lPeriod
                   sSQL &= " ) "
               End With

           Catch ex As Exception
               ' The partial statement is thrown away and replaced by a call to LogCriticalError
               ' with this method's name, so running the returned text records the failure
               ' instead.
               sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
           End Try

           Return sSQL
       End Function

       Public Shared Function GetSQL_Delete_FMS_DistributionDetail(ByVal lJournalID As Long, ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String = ""

           Try
               sSQL = " DELETE [FMS_DistributionDetail] "
               sSQL &= " WHERE "
               ' Matches only on JournalHeaderID, so every line of that journal header is removed
               ' together.
               sSQL &= " [JournalHeaderID] = " & lJournalID

           Catch ex As Exception
               sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex)
           End Try

           Return sSQL
       End Function

   End Class
