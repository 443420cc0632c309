''' <summary>
''' Maps rows of the FML_PositiveReleaseHeader table to cls_FML_PositiveReleaseHeader objects and
''' writes them back. A read by ID goes to the search-clause overload, which gets the SELECT text
''' from GetSQL_FML_PositiveReleaseHeader, runs it through dbcConnector.GetDataSet, and passes the
''' result to Populate_FML_PositiveReleaseHeader to copy one row. Inserts and updates build their
''' SQL with the GetSQL_ helpers, run it with ExecSQL, and then stamp a clsUserUpdateLog entry for
''' the record's ID. Each method catches exceptions, hands them to chlHandler.Err_Handler with
''' vbCritical, and still returns a value: a fresh object, False, or a fallback SQL string.
''' </summary>
Public Class clsFMLPositiveReleaseHeader
  ''' <summary>
  ''' Copies row lRow (0 by default) of the first table into a new object. An empty dataset returns
  ''' the fresh, unfilled object with no error. When DatasetIsEmpty reports Error, the connector's
  ''' stored exception is reported and the unfilled object is still returned.
  ''' </summary>
  Public Shared Function Populate_FML_PositiveReleaseHeader(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_PositiveReleaseHeader
    Dim typFML_PositiveReleaseHeader As New cls_FML_PositiveReleaseHeader
    Try
      ' DatasetIsEmpty gives one of three results: True for no rows, False for rows present, or
      ' Error, and the branches below handle each one.
      Dim eIsEmpty As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
      If eIsEmpty <> DBConnector.TrueFalseErrorType.Error Then
        If eIsEmpty = DBConnector.TrueFalseErrorType.False Then
          With dtsDataset.Tables(0).Rows(lRow)
            ' Columns assigned without an IsDBNull check must hold a value. A DBNull in one of
            ' them raises a conversion exception, the Catch reports it, and the caller gets an
            ' object filled only up to that column.
            typFML_PositiveReleaseHeader.ID = .Item("ID")
            typFML_PositiveReleaseHeader.ProductID = .Item("ProductID")
            ' ToString turns a DBNull into an empty string, so SerialBatch and CustomerOrderNo
            ' need no null check.
            typFML_PositiveReleaseHeader.SerialBatch = .Item("SerialBatch").ToString
            ' Nullable columns are skipped when DBNull, so those properties keep whatever value
            ' the new object started with.
            If Not IsDBNull(.Item("MfgDate")) Then typFML_PositiveReleaseHeader.MfgDate = .Item("MfgDate")
            If Not IsDBNull(.Item("UseByDate")) Then typFML_PositiveReleaseHeader.UseByDate = .Item("UseByDate")
            typFML_PositiveReleaseHeader.CustomerID = .Item("CustomerID")
            typFML_PositiveReleaseHeader.CustomerOrderNo = .Item("CustomerOrderNo").ToString
            typFML_PositiveReleaseHeader.Printed = .Item("Printed")
            typFML_PositiveReleaseHeader.Released = .Item("Released")
            If Not IsDBNull(.Item("Notes")) Then typFML_PositiveReleaseHeader.Notes = .Item("Notes")
            If Not IsDBNull(.Item("EnteredDate")) Then typFML_PositiveReleaseHeader.EnteredDate = .Item("EnteredDate")
            typFML_PositiveReleaseHeader.EnteredByID = .Item("EnteredByID")
            If Not IsDBNull(.Item("LastUpdatedDate")) Then typFML_PositiveReleaseHeader.LastUpdatedDate = .Item("LastUpdatedDate")
            typFML_PositiveReleaseHeader.LastUpdatedByID = .Item("LastUpdatedByID")
          End With
        End If
      Else
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
      End If
    Catch ex As System.Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return typFML_PositiveReleaseHeader
  End Function

  ''' <summary>
  ''' Runs the UPDATE for the object's ID and then records an UpdateSaved stamp for it. The result
  ''' is True only when both the statement and the stamp succeed. If the statement fails, no stamp
  ''' is written and the connector's error is reported.
  ''' </summary>
  Public Shared Function UpdateFML_PositiveReleaseHeader(ByVal typFML_PositiveReleaseHeader As cls_FML_PositiveReleaseHeader, ByVal typConnection As clsConnectionVars) As Boolean
    Dim bIsSuccessful As Boolean = False
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_Update_FML_PositiveReleaseHeader(typFML_PositiveReleaseHeader, typConnection)
      bIsSuccessful = typConnection.dbcConnector.ExecSQL(sSQL)
      If bIsSuccessful Then
        Dim typUserUpdateLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QA_PositiveReleaseHeader, typConnection)
        bIsSuccessful = typUserUpdateLog.StampUserUpdate(eUserUpdateType.UpdateSaved, typFML_PositiveReleaseHeader.ID)
      Else
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
      End If
    Catch ex As System.Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return bIsSuccessful
  End Function

  ''' <summary>
  ''' Inserts the object as a new row and then records a Created stamp. The result is True only when
  ''' both steps succeed.
  ''' </summary>
  Public Shared Function InsertFML_PositiveReleaseHeader(ByVal typFML_PositiveReleaseHeader As cls_FML_PositiveReleaseHeader, ByVal typConnection As clsConnectionVars) As Boolean
    Dim bIsSuccessful As Boolean = False
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_Insert_FML_PositiveReleaseHeader(typFML_PositiveReleaseHeader, typConnection)
      bIsSuccessful = typConnection.dbcConnector.ExecSQL(sSQL)
      If bIsSuccessful Then
        ' The new key is read back right after the INSERT and stored on the caller's object, so
        ' the stamp on the next lines and the caller both use the new row's ID.
        typFML_PositiveReleaseHeader.ID = typConnection.dbcConnector.Identity()
        Dim typUserUpdateLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QA_PositiveReleaseHeader, typConnection)
        bIsSuccessful = typUserUpdateLog.StampUserUpdate(eUserUpdateType.Created, typFML_PositiveReleaseHeader.ID)
      Else
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
      End If
    Catch ex As System.Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return bIsSuccessful
  End Function

  ''' <summary>
  ''' Leaves out ID because the database assigns it, and InsertFML_PositiveReleaseHeader reads it
  ''' back through Identity. Strings go through Str2SQL and dates through Date2SQL. Numeric IDs and
  ''' the Printed and Released flags are joined in as Visual Basic converts them to text.
  ''' </summary>
  Public Shared Function GetSQL_Insert_FML_PositiveReleaseHeader(ByVal typFML_PositiveReleaseHeader As cls_FML_PositiveReleaseHeader, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typFML_PositiveReleaseHeader
        sSQL = " INSERT INTO [FML_PositiveReleaseHeader] "
        sSQL += " ( "
        sSQL += "  [ProductID] "
        sSQL += ", [SerialBatch] "
        sSQL += ", [MfgDate] "
        sSQL += ", [UseByDate] "
        sSQL += ", [CustomerID] "
        sSQL += ", [CustomerOrderNo] "
        sSQL += ", [Printed] "
        sSQL += ", [Released] "
        sSQL += ", [Notes] "
        sSQL += ", [EnteredDate] "
        sSQL += ", [EnteredByID] "
        sSQL += ", [LastUpdatedDate] "
        sSQL += ", [LastUpdatedByID] "
        sSQL += " ) "
        sSQL += " VALUES "
        sSQL += " ( "
        sSQL += "  " & .ProductID
        sSQL += ", " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
        sSQL += ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
        sSQL += ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
        sSQL += ", " & .CustomerID
        sSQL += ", " & typConnection.dbcConnector.Str2SQL(.CustomerOrderNo)
        sSQL += ", " & .Printed
        sSQL += ", " & .Released
        sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
        ' EnteredDate and LastUpdatedDate both take server time from getdate(), and EnteredByID
        ' fills both EnteredByID and LastUpdatedByID. A new row therefore starts out last updated
        ' by the user who created it.
        sSQL += ", getdate() "
        sSQL += ", " & .EnteredByID
        sSQL += ", getdate() "
        sSQL += ", " & .EnteredByID
        sSQL += " ) "
      End With
    Catch ex As System.Exception
      ' If the build fails, the returned text becomes a call to LogCriticalError naming this
      ' method. A caller that runs it logs the failure instead of running a half-built statement.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Sets every editable column but leaves EnteredDate and EnteredByID alone, and LastUpdatedDate
  ''' is taken from getdate(). The row is chosen by .ID alone; for example, ID 42 ends the text with
  ''' " WHERE [ID] = 42".
  ''' </summary>
  Public Shared Function GetSQL_Update_FML_PositiveReleaseHeader(ByVal typFML_PositiveReleaseHeader As cls_FML_PositiveReleaseHeader, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typFML_PositiveReleaseHeader
        sSQL = " UPDATE [FML_PositiveReleaseHeader] "
        sSQL += " SET "
        sSQL += "  [ProductID] = " & .ProductID
        sSQL += ", [SerialBatch] = " & typConnection.dbcConnector.Str2SQL(.SerialBatch)
        sSQL += ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
        sSQL += ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
        sSQL += ", [CustomerID] = " & .CustomerID
        sSQL += ", [CustomerOrderNo] = " & typConnection.dbcConnector.Str2SQL(.CustomerOrderNo)
        sSQL += ", [Printed] = " & .Printed
        sSQL += ", [Released] = " & .Released
        sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
        sSQL += ", [LastUpdatedDate] = getdate() "
        sSQL += ", [LastUpdatedByID] = " & .LastUpdatedByID
        sSQL += " WHERE "
        sSQL += " [ID] "
        sSQL += " = "
        sSQL += CStr(.ID)
      End With
    Catch ex As System.Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Only builds the DELETE text and runs nothing; the caller must pass it to the connector itself.
  ''' </summary>
  Public Shared Function GetSQL_Delete_FML_PositiveReleaseHeader(ByVal typFML_PositiveReleaseHeader As cls_FML_PositiveReleaseHeader, ByVal typConnection As clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [FML_PositiveReleaseHeader] "
      sSQL += " WHERE "
      sSQL += " [ID] = " & typFML_PositiveReleaseHeader.ID
    Catch ex As System.Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' sCondition is appended directly after the FROM clause, so it needs its own leading space and
  ''' keyword, as in " WHERE [ID] = 5". The empty default selects every row. The column names match
  ''' the ones Populate_FML_PositiveReleaseHeader reads.
  ''' </summary>
  Public Shared Function GetSQL_FML_PositiveReleaseHeader(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      sSQL += "  [ID] "
      sSQL += ", [ProductID] "
      sSQL += ", [SerialBatch] "
      sSQL += ", [MfgDate] "
      sSQL += ", [UseByDate] "
      sSQL += ", [CustomerID] "
      sSQL += ", [CustomerOrderNo] "
      sSQL += ", [Printed] "
      sSQL += ", [Released] "
      sSQL += ", [Notes] "
      sSQL += ", [EnteredDate] "
      sSQL += ", [EnteredByID] "
      sSQL += ", [LastUpdatedDate] "
      sSQL += ", [LastUpdatedByID] "
      sSQL += " FROM [FML_PositiveReleaseHeader] "
      sSQL += sCondition
    Catch ex As System.Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Turns the ID into a search clause and passes it to the string overload; an ID of 17 becomes "
  ''' WHERE [ID] = 17". If nothing matches, the returned object is unfilled.
  ''' </summary>
  Public Shared Function GetFML_PositiveReleaseHeader(ByVal lFML_PositiveReleaseHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_PositiveReleaseHeader
    Dim typFML_PositiveReleaseHeader As New cls_FML_PositiveReleaseHeader
    Try
      typFML_PositiveReleaseHeader = GetFML_PositiveReleaseHeader(" WHERE [ID] = " & lFML_PositiveReleaseHeaderID, typConnection)
    Catch ex As System.Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return typFML_PositiveReleaseHeader
  End Function

  ''' <summary>
  ''' The clause goes straight into the SELECT text.
  ''' </summary>
  Public Shared Function GetFML_PositiveReleaseHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_PositiveReleaseHeader
    Dim typFML_PositiveReleaseHeader As New cls_FML_PositiveReleaseHeader
    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_FML_PositiveReleaseHeader(typConnection, sSearchClause)
      ' lRow is left at 0, so only the first row is used when the clause matches several rows, and
      ' an empty result yields an unfilled object.
      typFML_PositiveReleaseHeader = Populate_FML_PositiveReleaseHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
    Catch ex As System.Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
    End Try
    Return typFML_PositiveReleaseHeader
  End Function

End Class
