' Maps rows of the [SYN_Job] table to cls_SYN_Job objects and back by building SQL text and
' running it through the connector held in a clsConnectionVars. Reads go from GetSYN_Job through
' GetSQL_SYN_Job and the connector's GetDataSet into Populate_SYN_Job, which copies one row into a
' new object. Writes go from InsertSYN_Job or UpdateSYN_Job through the matching GetSQL_ builder
' to ExecSQL. Each method catches its own exceptions and reports them through the handler instead
' of throwing, so callers see failure only as False, an empty string or a default object.
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports DBConnector


Public Class clsSYN_Job
  Implements iGetDetails

#Region "Populate"

  ''' <summary>
  ''' Copies the row at index lRow (default 0) of the first table into a new object and always
  ''' returns that object, never Nothing.
  ''' </summary>
  Public Shared Function Populate_SYN_Job(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SYN_Job
    Dim typSYN_Job As New cls_SYN_Job
    Try

      ' Only a result of 0 reads the row and -1 reports the connector's error; any other result
      ' returns the object untouched.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case 0
          ' lRow is narrowed with CInt, so it must fit an Integer and lie inside the row count;
          ' otherwise the Catch reports the exception.
          With dtsDataset.Tables(0).Rows(CInt(lRow))
            typSYN_Job.ID = CType(.Item("ID"), Long)
            ' ToString turns a DBNull text column into an empty string, so Code, Description,
            ' SQLStatement and Notes tolerate nulls.
            typSYN_Job.Code = .Item("Code").ToString()
            typSYN_Job.Description = .Item("Description").ToString()
            ' The Long and enum casts throw on DBNull; the Catch reports it, and the object comes
            ' back holding only the fields set before the failing column.
            typSYN_Job.DBReferenceTypeID = CType(.Item("DBReferenceTypeID"), Long)
            typSYN_Job.DBReferenceID = CType(.Item("DBReferenceID"), Long)
            typSYN_Job.ReferenceTypeID = CType(.Item("ReferenceTypeID"), Long)
            typSYN_Job.SQLStatement = .Item("SQLStatement").ToString()
            typSYN_Job.Notes = .Item("Notes").ToString()
            typSYN_Job.Active = CType(.Item("Active"), YesNoType)
            ' LastUpdated is the only cast column checked for null; a null leaves the object's own
            ' default in place.
            If Not IsDBNull(.Item("LastUpdated")) Then typSYN_Job.LastUpdated = CType(.Item("LastUpdated"), Date)
            typSYN_Job.UserID = CType(.Item("UserID"), Long)
          End With
        Case -1
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
      End Select
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return typSYN_Job
  End Function

  ''' <summary>
  ''' Returns ExecSQL's result for the text from GetSQL_Update_SYN_Job, reporting the connector's
  ''' error when that result is False.
  ''' </summary>
  Public Shared Function UpdateSYN_Job(ByVal typSYN_Job As cls_SYN_Job, ByVal typConnection As clsConnectionVars) As Boolean
    Dim blnUpdateSYN_Job As Boolean = False
    Try
      Dim strSQL As String = ""

      ' When Code is empty the builder reports it and returns an empty string, and that string is
      ' still passed to ExecSQL.
      strSQL = GetSQL_Update_SYN_Job(typSYN_Job, typConnection)
      blnUpdateSYN_Job = typConnection.dbcConnector.ExecSQL(strSQL)
      If blnUpdateSYN_Job = False Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End If
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return blnUpdateSYN_Job
  End Function

  Public Shared Function InsertSYN_Job(ByVal typSYN_Job As cls_SYN_Job, ByVal typConnection As clsConnectionVars) As Boolean
    Dim blnUpdateSYN_Job As Boolean = False
    Try
      Dim strSQL As String = ""

      strSQL = GetSQL_Insert_SYN_Job(typSYN_Job, typConnection)
      blnUpdateSYN_Job = typConnection.dbcConnector.ExecSQL(strSQL)
      If blnUpdateSYN_Job = False Then
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End If
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
    Return blnUpdateSYN_Job
  End Function

  ''' <summary>
  ''' Returns the INSERT text, or an empty string after a report when Code is empty. On an exception
  ''' it returns a LogCriticalError call carrying this method's name, which a caller running the
  ''' result executes in place of the insert.
  ''' </summary>
  Public Shared Function GetSQL_Insert_SYN_Job(ByVal typSYN_Job As cls_SYN_Job, _
                                            ByVal typConnection As clsConnectionVars) As String
    GetSQL_Insert_SYN_Job = ""
    Try
      Dim SQL As String = ""
      With typSYN_Job

        If .Code = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
          Exit Function
        End If
        SQL = " INSERT INTO [SYN_Job] "
        SQL &= " ( "

        SQL &= "  [Code] "
        SQL &= ", [Description] "
        SQL &= ", [DBReferenceTypeID] "
        SQL &= ", [DBReferenceID] "
        SQL &= ", [ReferenceTypeID] "
        SQL &= ", [SQLStatement] "
        SQL &= ", [Notes] "
        SQL &= ", [Active] "
        SQL &= ", [LastUpdated] "
        SQL &= ", [UserID] "
        SQL &= " ) "
        SQL &= " VALUES "
        SQL &= " ( "

        ' Text fields go through Str2SQL; the ID fields, Active and UserID are joined in as plain
        ' values with no quoting.
        SQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
        SQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
        SQL &= ", " & .DBReferenceTypeID
        SQL &= ", " & .DBReferenceID
        SQL &= ", " & .ReferenceTypeID
        SQL &= ", " & typConnection.dbcConnector.Str2SQL(.SQLStatement)
        SQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
        SQL &= ", " & .Active
        ' LastUpdated is stamped with the server's getdate(); the object's LastUpdated is never
        ' sent, and its ID is not written either.
        SQL &= ", getdate() "
        SQL &= ", " & .UserID
        SQL &= " ) "
      End With

      GetSQL_Insert_SYN_Job = SQL
    Catch Exc As Exception
      GetSQL_Insert_SYN_Job = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function
  ''' <summary>
  ''' Rewrites every column but ID for the row whose [ID] equals the object's ID, with the same Code
  ''' check and fallback as the insert builder; an ID matching no row changes nothing.
  ''' </summary>
  Public Shared Function GetSQL_Update_SYN_Job(ByVal typSYN_Job As cls_SYN_Job, _
                                            ByVal typConnection As clsConnectionVars) As String
    GetSQL_Update_SYN_Job = ""
    Try
      Dim SQL As String = ""
      With typSYN_Job

        If .Code = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
          Exit Function
        End If
        SQL = " UPDATE [SYN_Job] "
        SQL &= " SET "

        SQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
        SQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
        SQL &= ", [DBReferenceTypeID] = " & .DBReferenceTypeID
        SQL &= ", [DBReferenceID] = " & .DBReferenceID
        SQL &= ", [ReferenceTypeID] = " & .ReferenceTypeID
        SQL &= ", [SQLStatement] = " & typConnection.dbcConnector.Str2SQL(.SQLStatement)
        SQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
        SQL &= ", [Active] = " & .Active
        SQL &= ", [LastUpdated] = getdate() "
        SQL &= ", [UserID] = " & .UserID
        SQL &= " WHERE "

        SQL &= " [ID] "
        SQL &= " = "
        SQL &= .ID
      End With

      GetSQL_Update_SYN_Job = SQL
    Catch Exc As Exception
      GetSQL_Update_SYN_Job = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Keys the DELETE on ID alone, with no Code check; the text is only returned, so the caller must
  ''' execute it.
  ''' </summary>
  Public Shared Function GetSQL_Delete_SYN_Job(ByVal typSYN_Job As cls_SYN_Job, _
                                           ByVal typConnection As clsConnectionVars) As String
    GetSQL_Delete_SYN_Job = ""
    Try
      Dim SQL As String = ""
      SQL = " DELETE [SYN_Job] "
      SQL &= " WHERE "
      SQL &= " [ID] = " & typSYN_Job.ID

      GetSQL_Delete_SYN_Job = SQL
    Catch Exc As Exception
      GetSQL_Delete_SYN_Job = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function

#End Region

  ''' <summary>
  ''' sCondition is appended verbatim, so it needs its own leading space and keyword, such as "
  ''' WHERE [ID] = 42"; an empty condition selects every row.
  ''' </summary>
  Public Shared Function GetSQL_SYN_Job(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
    GetSQL_SYN_Job = ""
    Try
      Dim SQL As String = ""

      SQL = " SELECT "
      SQL &= "  [ID] "
      SQL &= ", [Code] "
      SQL &= ", [Description] "
      SQL &= ", [DBReferenceTypeID] "
      SQL &= ", [DBReferenceID] "
      SQL &= ", [ReferenceTypeID] "
      SQL &= ", [SQLStatement] "
      SQL &= ", [Notes] "
      SQL &= ", [Active] "
      SQL &= ", [LastUpdated] "
      SQL &= ", [UserID] "
      SQL &= " FROM [SYN_Job] "
      SQL &= sCondition

      GetSQL_SYN_Job = SQL
    Catch Exc As Exception
      GetSQL_SYN_Job = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Passes " WHERE [ID] = n" to the string overload; an ID with no row yields a default object.
  ''' </summary>
  Public Shared Function GetSYN_Job(ByVal lSYN_JobID As Long, typConnection As clsConnectionVars) As cls_SYN_Job
    GetSYN_Job = New cls_SYN_Job
    Try
      GetSYN_Job = GetSYN_Job(" WHERE [ID] = " & lSYN_JobID, typConnection)
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Populates from row 0 only, so a clause matching several rows returns whichever one the server
  ''' lists first.
  ''' </summary>
  Public Shared Function GetSYN_Job(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SYN_Job
    GetSYN_Job = New cls_SYN_Job
    Try
      Dim strSQL As String = ""

      strSQL = GetSQL_SYN_Job(typConnection, sSearchClause)
      GetSYN_Job = Populate_SYN_Job(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function

  ''' <summary>
  ''' Returns True only when the first job with Code sCode and an ID other than lExceptID has an ID
  ''' above zero. When editing record 7, pass 7 so that record does not count against itself; the
  ''' default 0 excludes no positive ID.
  ''' </summary>
  Public Shared Function IsExist_SYN_Job(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
    IsExist_SYN_Job = False
    Try
      If GetSYN_Job(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [SYN_Job].[ID] <> " & lExceptID, typConnection).ID > 0 Then
        IsExist_SYN_Job = True
      End If
    Catch Exc As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exc, MsgBoxStyle.Critical)
    End Try
  End Function

#Region "IinterfacegGetDetails"

  ''' <summary>
  ''' Succeeds only on exactly one match: it then writes ID, Code and Description back through the
  ''' ByRef arguments and returns True. No match, several matches, a connector error or an exception
  ''' give False.
  ''' </summary>
  Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, _
                      ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, _
                      chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails

    Try
      Dim strSQL As String = ""

      ' For a Code or Description search, TOP 2 over a derived table is enough to tell one match
      ' from several. Two jobs with Code "J1" return two rows, giving False.
      If eSearch <> eSearchField.ID Then
        strSQL &= " SELECT TOP 2 * FROM ("
      End If

      strSQL &= " SELECT "
      strSQL &= "  [SYN_Job].[ID] "
      strSQL &= ", [SYN_Job].[Code] "
      strSQL &= ", [SYN_Job].[Description] "

      strSQL &= " FROM [SYN_Job] "

      Select Case eSearch
        Case eSearchField.ID
          strSQL &= " WHERE [SYN_Job].[ID] = " & lID
        Case Else
          strSQL &= " ) As [SYN_Job] "

          strSQL &= " WHERE "
          Select Case eSearch
            Case eSearchField.Code
              strSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
            Case eSearchField.Description
              strSQL &= " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
          End Select

      End Select

      Dim datRecords As DataSet = chlHandler.DatabaseObject.GetDataSet(strSQL)

      ' A result of -1 is reported, a result of 1 gives False silently, and only 0 goes on to read
      ' the rows.
      Select Case chlHandler.DatabaseObject.DatasetIsEmpty(datRecords)
        Case -1
          chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
          Return False
        Case 1
          Return False
        Case 0
          If datRecords.Tables(0).Rows.Count > 1 Then
            Return False
          Else
            ' These casts throw on a null column before any ByRef argument is assigned, so the
            ' Catch path returns False with the arguments unchanged.
            Dim strCode As String = CType(datRecords.Tables(0).Rows(0)("Code"), String)
            Dim strDescription As String = CType(datRecords.Tables(0).Rows(0)("Description"), String)
            Dim lngID As Long = CType(datRecords.Tables(0).Rows(0)("ID"), Long)
            sCode = strCode
            sDescription = strDescription
            lID = lngID
            Return True
          End If
      End Select

    Catch ex As Exception
      chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
    End Try
    Return False
  End Function

#End Region

End Class
