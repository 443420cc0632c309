''' <summary>
''' Maps the FML_QCIntervalRecordLine table to and from cls_FML_QCIntervalRecordLine objects by
''' building SQL text and running it through typConnection.dbcConnector. For reads, the ID overload
''' of GetFML_QCIntervalRecordLine builds a WHERE clause and passes it to the string overload, which
''' builds the SELECT, fetches a DataSet and hands row 0 to Populate_FML_QCIntervalRecordLine. For
''' writes, Insert and Update get their statement from the matching GetSQL_ builder, execute it,
''' then stamp the user update log. The interval readings live in columns t0 to t23, and every
''' builder loops over kiNumberIntervalColumns to list them. Exceptions go to chlHandler.Err_Handler
''' instead of propagating, so callers get a default object, False, or a fallback SQL string.
''' </summary>
Public Class clsQCIntervalRecordLine

	''' <summary>
	''' Copies row lRow of the first table into a new object; when the dataset is empty the object
	''' comes back with default values.
	''' </summary>
	Public Shared Function Populate_FML_QCIntervalRecordLine(ByVal dtsDataset As DataSet, _
																												ByVal typConnection As clsConnectionVars, _
																												Optional ByVal lRow As Long = 0) As cls_FML_QCIntervalRecordLine

		Dim typFML_QCIntervalRecordLine As New cls_FML_QCIntervalRecordLine
		Dim datarow As DataRow

    Try

      ' The check has three outcomes, and True (empty) has no branch, so an empty result silently
      ' yields the new default object.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case DBConnector.TrueFalseErrorType.False
          datarow = dtsDataset.Tables(0).Rows(lRow)

          With typFML_QCIntervalRecordLine
            ' Val over ToString turns a DBNull into 0, because DBNull's text is empty and Val of
            ' an empty string is 0; the other numeric fields rely on the same pattern.
            .ID = Val(datarow.Item("ID").ToString)
            .FML_QCIntervalRecordID = Val(datarow.Item("FML_QCIntervalRecordID").ToString)
            .EnteredByID = Val(datarow.Item("EnteredByID").ToString)
            ' A null date is skipped, leaving the field at its default Date value.
            If IsDBNull(datarow.Item("EnteredDate")) Then
            Else
              .EnteredDate = datarow.Item("EnteredDate")
            End If

            .LastUpdatedByID = Val(datarow.Item("LastUpdatedByID").ToString)
            ' Unlike its neighbours this is not passed through Val, so a null here raises an
            ' exception, which the Catch reports, leaving the later fields at their defaults.
            .QuestionSetLineID = datarow.Item("QuestionSetLineID")
            .QuestionSetLineNo = Val(datarow.Item("QuestionSetLineNo").ToString)
            .QuestionID = Val(datarow.Item("QuestionID").ToString)
            .Question = datarow.Item("Question").ToString

            If IsDBNull(datarow.Item("LastUpdated")) Then
            Else
              .LastUpdated = datarow.Item("LastUpdated")
            End If

            Dim iLoop As Integer
            Dim sColName As String

            ' Index 0 maps to column t0 and index 23 to t23; each slot needs a fresh clsQCReading
            ' because the array starts out holding Nothing.
            For iLoop = 0 To cls_FML_QCIntervalRecordLine.kiNumberIntervalColumns - 1

              sColName = ""
              sColName = "t" + iLoop.ToString
              .atypInterval(iLoop) = New cls_FML_QCIntervalRecordLine.clsQCReading
              .atypInterval(iLoop).Text = datarow.Item(sColName).ToString

              sColName = "tChanged" + iLoop.ToString
              ' The tChanged columns are optional: the SELECT from GetSQL_FML_QCIntervalRecordLine
              ' does not list them, so on that path the flags stay False and only a dataset built
              ' elsewhere can set them.
              If dtsDataset.Tables(0).Columns.Contains(sColName) Then
                ' Only a value of exactly 1 marks the slot changed; "1" gives True, while "2", "0"
                ' or null give False.
                ._abValueChanged(iLoop) = (Val(datarow.Item(sColName).ToString) = 1)
              End If

            Next

          End With

        Case DBConnector.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
      End Select

    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

    ' Returned even after an exception, so the caller may receive a partly filled object.
    Populate_FML_QCIntervalRecordLine = typFML_QCIntervalRecordLine

	End Function


  ''' <summary>
  ''' Saves every column of an existing row by ID, then logs one UpdateSaved stamp for the line plus
  ''' one per changed interval.
  ''' </summary>
  Public Shared Function UpdateFML_QCIntervalRecordLine(ByVal typFML_QCIntervalRecordLine As cls_FML_QCIntervalRecordLine, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean
    Dim blnReturn As Boolean = False
    Dim sSQL As String

    Try

        sSQL = ""
        sSQL = GetSQL_Update_FML_QCIntervalRecordLine(typFML_QCIntervalRecordLine, typConnection)

        blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        If blnReturn Then

          'record user updates
          Dim typUpdateLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QC_IntervalLine, typConnection)
          ' Each stamp is combined into blnReturn, so the result is True only when every
          ' StampUserUpdate call succeeds.
          blnReturn = typUpdateLog.StampUserUpdate(eUserUpdateType.UpdateSaved, typFML_QCIntervalRecordLine.ID)

          ' Positions run 1 to 24 and read flag iPos - 1, so interval slot 0 is logged as position
          ' 1; the upper bound is written as 24 rather than taken from kiNumberIntervalColumns.
          For iPos As Integer = 1 To 24
            If typFML_QCIntervalRecordLine._abValueChanged(iPos - 1) Then
              blnReturn = typUpdateLog.StampUserUpdate(eUserUpdateType.UpdateSaved, typFML_QCIntervalRecordLine.ID, iPos) And blnReturn
            End If
          Next

        Else
          ' Reached when ExecSQL returns False; the connector's stored exception is reported and
          ' the result stays False.
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        End If

      Catch excError As Exception
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try

		UpdateFML_QCIntervalRecordLine = blnReturn

	End Function

  ''' <summary>
  ''' Inserts a new row, copies the generated key into the object's ID, and logs a Created stamp
  ''' against that ID.
  ''' </summary>
  Public Shared Function InsertFML_QCIntervalRecordLine(ByVal typFML_QCIntervalRecordLine As cls_FML_QCIntervalRecordLine, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean

    Dim blnReturn As Boolean = False
    Dim sSQL As String

    Try

        sSQL = ""
        sSQL = GetSQL_Insert_FML_QCIntervalRecordLine(typFML_QCIntervalRecordLine, typConnection)

        blnReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        If blnReturn Then
          ' Identity is read straight after the insert so that the Created stamp below refers to
          ' the new row.
          typFML_QCIntervalRecordLine.ID = typConnection.dbcConnector.Identity

          'record user updates
          Dim typUpdateLog As New clsUserUpdateLog(eUserUpdateReferenceType.FML_QC_IntervalLine, typConnection)
          ' The result becomes the stamp's result, so a row that was inserted but not stamped
          ' still returns False.
          blnReturn = typUpdateLog.StampUserUpdate(eUserUpdateType.Created, typFML_QCIntervalRecordLine.ID)
        Else
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        End If

      Catch excError As Exception
        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
      End Try

		InsertFML_QCIntervalRecordLine = blnReturn

	End Function

	''' <summary>
	''' Builds an INSERT whose column list and VALUES list must stay in the same order; both
	''' interval loops share one bound to keep them aligned.
	''' </summary>
	Public Shared Function GetSQL_Insert_FML_QCIntervalRecordLine(ByVal typFML_QCIntervalRecordLine As cls_FML_QCIntervalRecordLine, _
                                                ByVal typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""

    Try

      With typFML_QCIntervalRecordLine

        sSQL = " INSERT INTO [FML_QCIntervalRecordLine] "
        sSQL = sSQL + " ( "
        sSQL = sSQL + "  [FML_QCIntervalRecordID] "
        sSQL = sSQL + ", [EnteredByID] "
        sSQL = sSQL + ", [EnteredDate] "
        sSQL = sSQL + ", [LastUpdatedByID] "
        sSQL = sSQL + ", [LastUpdated] "
        sSQL = sSQL + ", [QuestionSetLineID] "
        sSQL = sSQL + ", [QuestionSetLineNo] "
        sSQL = sSQL + ", [QuestionID] "
        sSQL = sSQL + ", [Question] "

        Dim sColName As String
        For iLoop As Integer = 0 To cls_FML_QCIntervalRecordLine.kiNumberIntervalColumns - 1
          sColName = ""
          sColName = "[t" + iLoop.ToString + "]"
          sSQL = sSQL + ", " + sColName
        Next

        sSQL = sSQL + " ) "
        sSQL = sSQL + " VALUES "
        sSQL = sSQL + " ( "
        sSQL = sSQL + "  " + CStr(.FML_QCIntervalRecordID)
        ' The four audit columns are always written as 0 and NULL, whatever the object holds; user
        ' activity is recorded through clsUserUpdateLog instead.
        sSQL = sSQL + ", 0 "
        sSQL = sSQL + ", NULL "
        sSQL = sSQL + ", 0 "
        sSQL = sSQL + ", NULL "
        sSQL = sSQL + ", " + CStr(.QuestionSetLineID)
        sSQL = sSQL + ", " + CStr(.QuestionSetLineNo)
        sSQL = sSQL + ", " + CStr(.QuestionID)
        ' Text goes through Str2SQL, while the numeric fields above are inserted with CStr.
        sSQL = sSQL + ", " + typConnection.dbcConnector.Str2SQL(.Question)

        For iLoop As Integer = 0 To cls_FML_QCIntervalRecordLine.kiNumberIntervalColumns - 1
          sSQL = sSQL + ", " + typConnection.dbcConnector.Str2SQL(.atypInterval(iLoop).Text)
        Next

        sSQL = sSQL + " ) "

      End With

    Catch excError As Exception
      ' On failure the caller gets an EXEC LogCriticalError statement naming this method, so
      ' executing the returned text runs that call instead of partial SQL.
      sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

		GetSQL_Insert_FML_QCIntervalRecordLine = sSQL

	End Function

  ''' <summary>
  ''' Builds an UPDATE that rewrites every column of the row whose ID matches the object's ID.
  ''' </summary>
  Public Shared Function GetSQL_Update_FML_QCIntervalRecordLine(ByVal typFML_QCIntervalRecordLine As cls_FML_QCIntervalRecordLine, _
                                                    ByVal typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""

    Try

      With typFML_QCIntervalRecordLine

        sSQL = " UPDATE [FML_QCIntervalRecordLine] "
        sSQL = sSQL + " SET "
        sSQL = sSQL + "  [FML_QCIntervalRecordID] = " + CStr(.FML_QCIntervalRecordID)
        ' As with insert, the audit columns are reset to 0 and NULL on each save.
        sSQL = sSQL + ", [EnteredByID] = 0 "
        sSQL = sSQL + ", [EnteredDate] = NULL "
        sSQL = sSQL + ", [LastUpdatedByID] = 0 "
        sSQL = sSQL + ", [LastUpdated] = NULL "
        sSQL = sSQL + ", [QuestionSetLineID] = " + CStr(.QuestionSetLineID)
        sSQL = sSQL + ", [QuestionSetLineNo] = " + CStr(.QuestionSetLineNo)
        sSQL = sSQL + ", [QuestionID] = " + CStr(.QuestionID)
        sSQL = sSQL + ", [Question] = " + typConnection.dbcConnector.Str2SQL(.Question)

        Dim sColName As String
        For iLoop As Integer = 0 To cls_FML_QCIntervalRecordLine.kiNumberIntervalColumns - 1
          sColName = ""
          sColName = "[t" + iLoop.ToString + "]"
          ' Column names and values share one loop, giving pairs such as [t0] = value through
          ' [t23] = value.
          sSQL = sSQL + ", " + sColName + " = " + typConnection.dbcConnector.Str2SQL(.atypInterval(iLoop).Text)
        Next

        sSQL = sSQL + " WHERE "
        sSQL = sSQL + " [ID] "
        sSQL = sSQL + " = "
        sSQL = sSQL + CStr(.ID)

      End With

    Catch excError As Exception
      sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

    GetSQL_Update_FML_QCIntervalRecordLine = sSQL

  End Function

	''' <summary>
	''' Only builds the DELETE by ID; nothing in this file executes it.
	''' </summary>
	Public Shared Function GetSQL_Delete_FML_QCIntervalRecordLine(ByVal typFML_QCIntervalRecordLine As cls_FML_QCIntervalRecordLine, _
																																			ByVal typConnection As clsConnectionVars) As String

    Dim sSQL As String = ""

    Try

      sSQL = " DELETE [FML_QCIntervalRecordLine] "
      sSQL = sSQL + " WHERE "
      sSQL = sSQL + " [ID] = " + CStr(typFML_QCIntervalRecordLine.ID)

    Catch excError As Exception
      sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

		GetSQL_Delete_FML_QCIntervalRecordLine = sSQL

	End Function

  ''' <summary>
  ''' sCondition is appended verbatim after FROM, so it must begin with a space and its own keyword,
  ''' for example " WHERE [ID] = 5"; an empty condition selects every line.
  ''' </summary>
  Public Shared Function GetSQL_FML_QCIntervalRecordLine(ByVal typConnection As clsConnectionVars, _
                                                          Optional ByVal sCondition As String = "") As String

    Dim sSQL As String = ""

    Try

      sSQL = " SELECT "
      sSQL = sSQL + "  [ID] "
      sSQL = sSQL + ", [FML_QCIntervalRecordID] "
      sSQL = sSQL + ", [EnteredByID] "
      sSQL = sSQL + ", [EnteredDate] "
      sSQL = sSQL + ", [LastUpdatedByID] "
      sSQL = sSQL + ", [LastUpdated] "
      sSQL = sSQL + ", [QuestionSetLineID] "
      sSQL = sSQL + ", [QuestionSetLineNo] "
      sSQL = sSQL + ", [QuestionID] "
      sSQL = sSQL + ", [Question] "

      Dim sColName As String
      For iLoop As Integer = 0 To cls_FML_QCIntervalRecordLine.kiNumberIntervalColumns - 1
        sColName = ""
        sColName = "[t" + iLoop.ToString + "]"
        sSQL = sSQL + ", " + sColName
      Next

      sSQL = sSQL + " FROM [FML_QCIntervalRecordLine] "
      ' Nothing separates the table name from the condition, so the leading space in sCondition is
      ' what keeps the statement valid.
      sSQL = sSQL + sCondition

    Catch excError As Exception
      sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodBase.GetCurrentMethod.Name + "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

    GetSQL_FML_QCIntervalRecordLine = sSQL

  End Function

  ''' <summary>
  ''' Wraps an ID as a search clause, for example 42 becomes " WHERE [ID] = 42", and delegates to
  ''' the string overload.
  ''' </summary>
  Public Shared Function GetFML_QCIntervalRecordLine(ByVal lFML_QCIntervalRecordLineID As Long, _
                                                            ByVal typConnection As clsConnectionVars) As cls_FML_QCIntervalRecordLine

    Dim typFML_QCIntervalRecordLine As New cls_FML_QCIntervalRecordLine

    Try

      typFML_QCIntervalRecordLine = GetFML_QCIntervalRecordLine(" WHERE [ID] = " + CStr(lFML_QCIntervalRecordLineID), typConnection)

    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

    GetFML_QCIntervalRecordLine = typFML_QCIntervalRecordLine

  End Function

  ''' <summary>
  ''' Only row 0 of the result is mapped, so when the clause matches several lines the rest are
  ''' ignored.
  ''' </summary>
  Public Shared Function GetFML_QCIntervalRecordLine(ByVal sSearchClause As String, _
                                                            ByVal typConnection As clsConnectionVars) As cls_FML_QCIntervalRecordLine

    Dim typFML_QCIntervalRecordLine As New cls_FML_QCIntervalRecordLine

    Try

      Dim sSQL As String = ""
      sSQL = GetSQL_FML_QCIntervalRecordLine(typConnection, sSearchClause)

      typFML_QCIntervalRecordLine = Populate_FML_QCIntervalRecordLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

    Catch excError As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
    End Try

    GetFML_QCIntervalRecordLine = typFML_QCIntervalRecordLine

  End Function

End Class

''' <summary>
''' Plain field holder for a QC interval record header; no logic runs here.
''' </summary>
Public Class cls_FML_QCIntervalRecord

	Public ID As Long
	Public WarehouseID As Long
	Public WorkCentreID As Long
	Public ShiftID As Long
	Public AnswerDate As Date
	Public BatchCardID As Long
	Public QuestionSetID As Long
	Public AnswerIndex As Integer
	Public ReferenceType As Integer
	Public IntervalStartTime As Date
	Public IntervalMinutes As Integer
	Public NumberOfIntervals As Integer
	Public EnteredByID As Long
	Public EnteredDate As Date
	Public LastUpdatedByID As Long
	Public LastUpdated As Date
	Public FinishedProductID As Long
  Public SupervisorSignID As Long
  Public SupervisorSignDate As Date

  Public _ProductID As Long

End Class

''' <summary>
''' Data holder for one question line and its interval readings; kiNumberIntervalColumns sets how
''' many t columns the mapping code reads and writes.
''' </summary>
Public Class cls_FML_QCIntervalRecordLine

  Public Const kiNumberIntervalColumns As Integer = 24

  Public ID As Long
  Public FML_QCIntervalRecordID As Long
  Public EnteredByID As Long
  Public EnteredDate As Date
  Public LastUpdatedByID As Long
  Public LastUpdated As Date
  Public QuestionSetLineID As Long
  Public QuestionSetLineNo As Integer
  Public QuestionID As Long
  Public Question As String
  ''' <summary>
  ''' VB array bounds are inclusive, so this has 25 slots, 0 to 24; the mapping loops fill only 0 to
  ''' 23, and slot 24 stays Nothing.
  ''' </summary>
  Public atypInterval(cls_FML_QCIntervalRecordLine.kiNumberIntervalColumns) As clsQCReading
  ''' <summary>
  ''' Filled by Populate_FML_QCIntervalRecordLine when tChanged columns exist and read by
  ''' UpdateFML_QCIntervalRecordLine to decide which positions get their own log stamp.
  ''' </summary>
  Public _abValueChanged(cls_FML_QCIntervalRecordLine.kiNumberIntervalColumns) As Boolean

  Public Class clsQCReading
    Public Text As String
  End Class

End Class
