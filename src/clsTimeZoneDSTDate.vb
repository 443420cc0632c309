' Reads, writes and builds SQL for the daylight-saving date rows of a time zone. Each GetSQL_
' function builds its statement by joining text with the fields of a cls_TimeZoneDSTDate. The
' Insert, Update and Save methods pass that text to the connector. The two GetTimeZoneDSTDate
' overloads run the SELECT and give the resulting view to Populate_TimeZoneDSTDate, which fills a
' single object. Connector failures and exceptions go to the connection's error handler and are
' not thrown, so callers see a blank object or a False result.
Imports System.Runtime.CompilerServices
Public Class clsTimeZoneDSTDate

  ''' <summary>
  ''' Copies row lRow of the view into a new object. If the view or its table is missing, it reports
  ''' the connector's last error. If lRow is at or past the row count, it returns the blank object;
  ''' for example, an empty view with lRow 0 gives ID 0.
  ''' </summary>
  Public Shared Function Populate_TimeZoneDSTDate(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TimeZoneDSTDate

    Dim typTimeZoneDSTDate As New cls_TimeZoneDSTDate

    Try

      'Check Data Returned

      If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then

        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

      Else
        If dtvView.Count > lRow Then

          ' ID and TimeZoneID are assigned without a null check, so a DBNull in either raises an
          ' exception that the Catch reports. A null date keeps the default Date value.
          With dtvView(CInt(lRow))
            typTimeZoneDSTDate.ID = .Item("ID")
            typTimeZoneDSTDate.TimeZoneID = .Item("TimeZoneID")
            If Not IsDBNull(.Item("StartDate")) Then typTimeZoneDSTDate.StartDate = .Item("StartDate")
            If Not IsDBNull(.Item("EndDate")) Then typTimeZoneDSTDate.EndDate = .Item("EndDate")
          End With
        End If

      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try


    'Return data
    Return typTimeZoneDSTDate

  End Function

  ''' <summary>
  ''' Returns the connector's result for the UPDATE. A False result is reported with the connector's
  ''' error, and an exception leaves the result False.
  ''' </summary>
  Public Shared Function UpdateTimeZoneDSTDate(ByVal typTimeZoneDSTDate As cls_TimeZoneDSTDate, ByVal typConnection As clsConnectionVars) As Boolean

    UpdateTimeZoneDSTDate = False

    Try
      Dim strSQL As String = ""


      'Get SQL
      strSQL = GetSQL_Update_TimeZoneDSTDate(typTimeZoneDSTDate, typConnection)

      'Execute
      UpdateTimeZoneDSTDate = typConnection.dbcConnector.ExecSQL(strSQL)

      'Error Check
      If Not UpdateTimeZoneDSTDate Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Follows the same pattern as UpdateTimeZoneDSTDate, but for an INSERT. The new row's ID is not
  ''' read back, so the object's ID field is left as it was.
  ''' </summary>
  Public Shared Function InsertTimeZoneDSTDate(ByVal typTimeZoneDSTDate As cls_TimeZoneDSTDate, ByVal typConnection As clsConnectionVars) As Boolean

    InsertTimeZoneDSTDate = False

    Try

      Dim strSQL As String = ""

      'Get SQL
      strSQL = GetSQL_Insert_TimeZoneDSTDate(typTimeZoneDSTDate, typConnection)

      'Execute
      InsertTimeZoneDSTDate = typConnection.dbcConnector.ExecSQL(strSQL)

      'Error Check
      If Not InsertTimeZoneDSTDate Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function
  ''' <summary>
  ''' Replaces all stored DST dates of the zone: it deletes every row with its TimeZoneID, then
  ''' inserts each DSTDates entry in list order. Each step's result overwrites the return value, and
  ''' the loop stops at the first failed insert. True therefore means the delete and every insert
  ''' succeeded. With an empty list, the result is that of the delete alone.
  ''' </summary>
  Public Shared Function SaveTimeZoneDSTDates(ByVal typTimeZone As cls_TimeZone, ByVal typConnection As clsConnectionVars) As Boolean
    Try
      Dim lLoop As Integer
      Dim sSQL As String = ""
      sSQL = GetSQL_Delete_TimeZoneDSTDate(typTimeZone.ID, typConnection)
      SaveTimeZoneDSTDates = typConnection.dbcConnector.ExecTransaction(sSQL)
      If SaveTimeZoneDSTDates = False Then
        Exit Function
      Else
        For lLoop = 0 To typTimeZone.DSTDates.Count - 1 Step 1

          ' Stamps the parent's ID on each child before its INSERT is built, so the dates are
          ' written under this zone whatever TimeZoneID they held before.
          typTimeZone.DSTDates(lLoop).TimeZoneID = typTimeZone.ID

          'Get SQL
          sSQL = GetSQL_Insert_TimeZoneDSTDate(typTimeZone.DSTDates(lLoop), typConnection)
          SaveTimeZoneDSTDates = typConnection.dbcConnector.ExecTransaction(sSQL)
          If SaveTimeZoneDSTDates = False Then Exit For
        Next
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Leaves out the ID column. TimeZoneID is written unquoted, and both dates are formatted by the
  ''' connector's Date2SQL.
  ''' </summary>
  Public Shared Function GetSQL_Insert_TimeZoneDSTDate(ByVal typTimeZoneDSTDate As cls_TimeZoneDSTDate, ByVal typConnection As clsConnectionVars) As String

    GetSQL_Insert_TimeZoneDSTDate = ""

    Try

      With typTimeZoneDSTDate

        'SQL Statement
        GetSQL_Insert_TimeZoneDSTDate = " INSERT INTO [TimeZoneDSTDate] "
        GetSQL_Insert_TimeZoneDSTDate &= " ( "
        GetSQL_Insert_TimeZoneDSTDate &= "  [TimeZoneID] "
        GetSQL_Insert_TimeZoneDSTDate &= ", [StartDate] "
        GetSQL_Insert_TimeZoneDSTDate &= ", [EndDate] "
        GetSQL_Insert_TimeZoneDSTDate &= " ) "
        GetSQL_Insert_TimeZoneDSTDate &= " VALUES "
        GetSQL_Insert_TimeZoneDSTDate &= " ( "
        GetSQL_Insert_TimeZoneDSTDate &= "  " & .TimeZoneID
        GetSQL_Insert_TimeZoneDSTDate &= ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
        GetSQL_Insert_TimeZoneDSTDate &= ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
        GetSQL_Insert_TimeZoneDSTDate &= " ) "

      End With

    Catch ex As Exception
      ' On an exception, the caller receives a call to LogCriticalError with this method's name in
      ' place of a half-built INSERT.
      GetSQL_Insert_TimeZoneDSTDate = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Rewrites all three data columns of the row whose ID equals the object's ID. An object still
  ''' holding ID 0 matches no row unless one has ID 0.
  ''' </summary>
  Public Shared Function GetSQL_Update_TimeZoneDSTDate(ByVal typTimeZoneDSTDate As cls_TimeZoneDSTDate, ByVal typConnection As clsConnectionVars) As String

    GetSQL_Update_TimeZoneDSTDate = ""

    Try

      With typTimeZoneDSTDate

        'SQL Statement
        GetSQL_Update_TimeZoneDSTDate = " UPDATE [TimeZoneDSTDate] "
        GetSQL_Update_TimeZoneDSTDate &= " SET "
        GetSQL_Update_TimeZoneDSTDate &= "  [TimeZoneID] = " & .TimeZoneID
        GetSQL_Update_TimeZoneDSTDate &= ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
        GetSQL_Update_TimeZoneDSTDate &= ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)

        GetSQL_Update_TimeZoneDSTDate &= " WHERE "
        GetSQL_Update_TimeZoneDSTDate &= " [ID] "
        GetSQL_Update_TimeZoneDSTDate &= " = "
        GetSQL_Update_TimeZoneDSTDate &= .ID

      End With

    Catch ex As Exception
      GetSQL_Update_TimeZoneDSTDate = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Matches on TimeZoneID, not on the row's own ID, so it removes every DST date of one zone at
  ''' once.
  ''' </summary>
  Public Shared Function GetSQL_Delete_TimeZoneDSTDate(ByVal lTimeZoneID As Long, ByVal typConnection As clsConnectionVars) As String

    GetSQL_Delete_TimeZoneDSTDate = ""

    Try

      'SQL Statement
      GetSQL_Delete_TimeZoneDSTDate = " DELETE [TimeZoneDSTDate] "
      GetSQL_Delete_TimeZoneDSTDate &= " WHERE "
      GetSQL_Delete_TimeZoneDSTDate &= " [TimeZoneID] = " & lTimeZoneID


    Catch ex As Exception
      GetSQL_Delete_TimeZoneDSTDate = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' sCondition is appended as given after the FROM clause's trailing space. For example,
  ''' GetTimeZoneDSTDate(5, ...) yields "... FROM [TimeZoneDSTDate]  WHERE [ID] = 5".
  ''' </summary>
  Public Shared Function GetSQL_TimeZoneDSTDate(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

    'Initialise
    GetSQL_TimeZoneDSTDate = ""

    Try

      'SQL Statement
      GetSQL_TimeZoneDSTDate = " SELECT "
      GetSQL_TimeZoneDSTDate &= "  [ID] "
      GetSQL_TimeZoneDSTDate &= ", [TimeZoneID] "
      GetSQL_TimeZoneDSTDate &= ", [StartDate] "
      GetSQL_TimeZoneDSTDate &= ", [EndDate] "
      GetSQL_TimeZoneDSTDate &= " FROM [TimeZoneDSTDate] "
      GetSQL_TimeZoneDSTDate &= sCondition

    Catch ex As Exception
      GetSQL_TimeZoneDSTDate = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

  End Function

  ''' <summary>
  ''' Turns the row ID into a WHERE clause and delegates to the string overload.
  ''' </summary>
  Public Shared Function GetTimeZoneDSTDate(ByVal lTimeZoneDSTDateID As Long, ByVal typConnection As clsConnectionVars) As cls_TimeZoneDSTDate

    Dim typTimeZoneDSTDate As New cls_TimeZoneDSTDate

    Try

      'Get Data
      typTimeZoneDSTDate = GetTimeZoneDSTDate(" WHERE [ID] = " & lTimeZoneDSTDateID, typConnection)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    Return typTimeZoneDSTDate

  End Function

  ''' <summary>
  ''' Keeps only row 0 of the view. A clause matching several rows returns whichever the database
  ''' lists first, and one matching none returns a blank object.
  ''' </summary>
  Public Shared Function GetTimeZoneDSTDate(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TimeZoneDSTDate

    Dim CurrentTimeZoneDSTDate As New cls_TimeZoneDSTDate

    Try
      Dim strSQL As String

      strSQL = ""

      'Get SQL
      strSQL = GetSQL_TimeZoneDSTDate(typConnection, sSearchClause)

      'Populate Field
      CurrentTimeZoneDSTDate = Populate_TimeZoneDSTDate(typConnection.dbcConnector.GetDataView(strSQL), typConnection, 0)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    'Output
    Return CurrentTimeZoneDSTDate

  End Function


End Class
