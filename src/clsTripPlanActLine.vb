''' <summary>
''' Maps rows of the TMS_TripPlanActLine table to and from cls_TMS_TripPlanActLine objects by
''' building SQL text and reading data views. Reads go from GetTMS_TripPlanActLine through
''' GetSQL_TMS_TripPlanActLine, which joins TMS_TripPlan and TimeZone so that times can be converted
''' on the server, then through dbcConnector.GetDataView into Populate_TMS_TripPlanActLine. Writes
''' go through SaveTripPlanActLines, which picks the UPDATE or INSERT builder for each object by its
''' ID and runs each statement with dbcConnector.ExecTransaction. Times are stored as UTC: the write
''' builders convert with clsTimeZone.GetDateInUTC unless told not to, and the SELECT converts them
''' back with dbo.ConvertFromUTCDate. Exceptions are reported through
''' typConnection.chlHandler.Err_Handler instead of being rethrown.
''' </summary>
Public Class clsTripPlanActLine
    ''' <summary>
    ''' Copies row lRow of the view into a new object. lRow defaults to 0, so GetTMS_TripPlanActLine
    ''' reads the first row. If the view has no row at that index, the new object comes back
    ''' unfilled and no error is reported.
    ''' </summary>
    Public Shared Function Populate_TMS_TripPlanActLine(dtvView As DataView, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_TMS_TripPlanActLine

        Dim typReturn As New cls_TMS_TripPlanActLine

        Try

            ' A missing view or table is reported with the connector's stored error exception, and
            ' the unfilled object is still returned.
            If (dtvView Is Nothing) OrElse (dtvView.Table Is Nothing) Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                                      typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            ElseIf dtvView.Count > lRow Then
                ' The Count check above keeps lRow below an Integer count, so this CInt cannot
                ' overflow.
                Dim drvView = dtvView(CInt(lRow))
                With typReturn
                    .ID = drvView.Item("ID")
                    .TripPlanID = drvView.Item("TripPlanID")
                    ' Nullable dates are tested with IsDBNull before CDate, because CDate throws
                    ' on DBNull. When the column is null, the property keeps its default value.
                    If Not IsDBNull(drvView.Item("LineTime")) Then
                        .LineTime = CDate(drvView.Item("LineTime"))
                    End If
                    ' ToString turns a DBNull Location or Notes into an empty string, so these two
                    ' columns need no null test.
                    .Location = drvView.Item("Location").ToString
                    .BreakTypeID = drvView.Item("BreakTypeID")
                    .BreakLength = drvView.Item("BreakLength")
                    .CompliesFlag = drvView.Item("CompliesFlag")
                    .CompCompliesFlag = drvView.Item("CompCompliesFlag")
                    .Odometer = drvView.Item("Odometer")
                    .ReasonID = drvView.Item("ReasonID")
                    .Notes = drvView.Item("Notes").ToString
                    .RuleID = drvView.Item("RuleID")
                    If Not IsDBNull(drvView.Item("BreachTime")) Then
                        .BreachTime = CDate(drvView.Item("BreachTime"))
                    End If

                    ' The SELECT fills DispLineDate and DispLineTime from the same LineTime value.
                    ' Here they are written through their underscore-prefixed members.
                    If Not IsDBNull(drvView.Item("DispLineDate")) Then
                        ._DispLineDate = CDate(drvView.Item("DispLineDate"))
                    End If

                    If Not IsDBNull(drvView.Item("DispLineTime")) Then
                        ._DispLineTime = CDate(drvView.Item("DispLineTime"))
                    End If
                    .PreTripAnswerID = drvView.Item("PreTripAnswerID")

                End With
            End If

        Catch ex As Exception
            ' After an exception, the object is returned filled only up to the column that failed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Saves the lines in list order, with one statement per line. An ID above 0 means the row
    ''' exists and gets an UPDATE, while 0 or below gets an INSERT. Returns the status of the last
    ''' statement run. An empty list returns False, because bReturnStatus starts as False.
    ''' </summary>
    Public Shared Function SaveTripPlanActLines(lstTripPlanActLines As List(Of cls_TMS_TripPlanActLine), ByVal lTimeZoneID As Long, typConnection As clsConnectionVars, Optional bDoNotConvertToUTC As Boolean = False) As Boolean

        Try
            Dim sSQL_Statement = ""
            Dim bReturnStatus As Boolean
            For iCounter As Integer = 0 To lstTripPlanActLines.Count - 1

                If lstTripPlanActLines(iCounter).ID > 0 Then
                    sSQL_Statement = GetSQL_Update_TMS_TripPlanActLine(lstTripPlanActLines(iCounter), lTimeZoneID, bDoNotConvertToUTC, typConnection)
                Else
                    sSQL_Statement = GetSQL_Insert_TMS_TripPlanActLine(lstTripPlanActLines(iCounter), lTimeZoneID, bDoNotConvertToUTC, typConnection)
                End If
                ' Each statement runs on its own, so a failure does not undo earlier lines. For
                ' example, with three lines where the second fails, the first stays saved, the
                ' third is never tried, and the method returns False.
                bReturnStatus = typConnection.dbcConnector.ExecTransaction(sSQL_Statement)
                If bReturnStatus = False Then
                    Exit For
                End If
            Next
            Return bReturnStatus
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds an INSERT with values placed directly in the text. ID is not in the column list, so
    ''' the insert leaves it to the table. The VALUES order must match the column list, which puts
    ''' BreakLength before BreakTypeID in both places.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_TripPlanActLine(typTMS_TripPlanActLine As cls_TMS_TripPlanActLine, ByVal lTimeZoneID As Long, ByVal bDoNotConvertToUTC As Boolean, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typTMS_TripPlanActLine
                sReturn = " INSERT INTO [TMS_TripPlanActLine] "
                sReturn += " ( "
                sReturn += "  [TripPlanID] "
                sReturn += ", [LineTime] "
                sReturn += ", [Location] "
                sReturn += ", [BreakLength] "
                sReturn += ", [BreakTypeID] "
                sReturn += ", [CompliesFlag] "
                sReturn += ", [CompCompliesFlag] "
                sReturn += ", [Odometer] "
                sReturn += ", [ReasonID] "
                sReturn += ", [Notes] "
                sReturn += ", [RuleID] "
                sReturn += ", [BreachTime] "
                sReturn += ", [PreTripAnswerID] "
                sReturn += " ) "
                sReturn += " VALUES "
                sReturn += " ( "
                sReturn += "  " & .TripPlanID
                ' With bDoNotConvertToUTC the date is written as held. Otherwise it is first
                ' converted from time zone lTimeZoneID to UTC, which is the inverse of what the
                ' SELECT does on reading. BreachTime below follows the same rule.
                If bDoNotConvertToUTC Then
                    sReturn += ", " & typConnection.dbcConnector.Date2SQL(.LineTime)
                Else
                    sReturn += ", " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.LineTime, lTimeZoneID, typConnection))
                End If
                ' Strings go through Str2SQL and dates through Date2SQL. Numeric fields are joined
                ' by plain VB string conversion.
                sReturn += ", " & typConnection.dbcConnector.Str2SQL(.Location)
                sReturn += ", " & .BreakLength
                sReturn += ", " & .BreakTypeID
                sReturn += ", " & .CompliesFlag
                sReturn += ", " & .CompCompliesFlag
                sReturn += ", " & .Odometer
                sReturn += ", " & .ReasonID
                sReturn += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sReturn += ", " & .RuleID
                If bDoNotConvertToUTC Then
                    sReturn += ", " & typConnection.dbcConnector.Date2SQL(.BreachTime)
                Else
                    sReturn += ", " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.BreachTime, lTimeZoneID, typConnection))
                End If
                sReturn += ", " & .PreTripAnswerID
                sReturn += " ) "
            End With
        Catch ex As Exception
            ' On failure, the text returned is an EXEC LogCriticalError call naming this method.
            ' SaveTripPlanActLines then runs that call in place of the insert.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sReturn)
    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets every column from the object, TripPlanID included, and targets
    ''' the row by ID. It uses the same UTC conversion rule as the insert. SaveTripPlanActLines
    ''' calls it only for an ID above 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_TripPlanActLine(typTMS_TripPlanActLine As cls_TMS_TripPlanActLine, ByVal lTimeZoneID As Long, ByVal bDoNotConvertToUTC As Boolean, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typTMS_TripPlanActLine
                sReturn = " UPDATE [TMS_TripPlanActLine] "
                sReturn += " SET "
                sReturn += "  [TripPlanID] = " & .TripPlanID
                If bDoNotConvertToUTC Then
                    sReturn += ", [LineTime] = " & typConnection.dbcConnector.Date2SQL(.LineTime)
                Else
                    sReturn += ", [LineTime] = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.LineTime, lTimeZoneID, typConnection))
                End If
                sReturn += ", [Location] = " & typConnection.dbcConnector.Str2SQL(.Location)
                sReturn += ", [BreakLength] = " & .BreakLength
                sReturn += ", [BreakTypeID] = " & .BreakTypeID
                sReturn += ", [CompliesFlag] = " & .CompliesFlag
                sReturn += ", [CompCompliesFlag] = " & .CompCompliesFlag
                sReturn += ", [Odometer] = " & .Odometer
                sReturn += ", [ReasonID] = " & .ReasonID
                sReturn += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sReturn += ", [RuleID] = " & .RuleID
                If bDoNotConvertToUTC Then
                    sReturn += ", [BreachTime] = " & typConnection.dbcConnector.Date2SQL(.BreachTime)
                Else
                    sReturn += ", [BreachTime] = " & typConnection.dbcConnector.Date2SQL(clsTimeZone.GetDateInUTC(.BreachTime, lTimeZoneID, typConnection))
                End If
                sReturn += ", [PreTripAnswerID] = " & .PreTripAnswerID
                sReturn += " WHERE "
                sReturn += " [ID] "
                sReturn += " = "
                ' The ID is appended last with no trailing space. For example, ID 42 ends the text
                ' with " WHERE  [ID]  = 42".
                sReturn &= .ID
            End With
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sReturn)
    End Function
    ''' <summary>
    ''' Returns text that deletes every line of one trip plan by TripPlanID. It does not execute
    ''' anything, so the caller must run the text.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_TripPlanActLines(ByVal lTripPlanID As Long, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            sReturn = " DELETE [TMS_TripPlanActLine] "
            sReturn += " WHERE "
            sReturn += " [TripPlanID] = " & lTripPlanID
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sReturn)
    End Function
    ''' <summary>
    ''' Returns text that deletes a single line, matched by its ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_TripPlanActLine(ByVal typTripPlanActLine As cls_TMS_TripPlanActLine, typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            sReturn = " DELETE [TMS_TripPlanActLine] "
            sReturn += " WHERE "
            sReturn += " [ID] = " & typTripPlanActLine.ID
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sReturn)
    End Function

    ''' <summary>
    ''' Builds the SELECT used for reading. An iTopRows above 0 adds TOP n, and the default of -1
    ''' returns all matching rows. sCondition is appended as written right after the joins, so it
    ''' must bring its own leading space and any WHERE or ORDER BY keywords.
    ''' </summary>
    Public Shared Function GetSQL_TMS_TripPlanActLine(sCondition As String, typConnection As clsConnectionVars, Optional iTopRows As Integer = -1, Optional bDoNotConvertTimes As Boolean = False) As String
        Dim sReturn As String = ""
        Try
            sReturn += " SELECT  "
            If iTopRows > 0 Then
                sReturn += " TOP " & iTopRows
            End If
            sReturn += "  [TMS_TripPlanActLine].[ID] "
            sReturn += ", [TMS_TripPlanActLine].[TripPlanID] "
            ' Unless bDoNotConvertTimes is set, LineTime is converted from UTC to the trip plan's
            ' time zone using that zone's offset and DST flag. The alias keeps the column name
            ' that Populate_TMS_TripPlanActLine reads.
            If Not bDoNotConvertTimes Then
                sReturn += ", dbo.ConvertFromUTCDate([LineTime], TMS_TripPlan.TimeZoneID, TimeZone.Offset, TimeZone.DSTUsedFlag) AS [LineTime] "
            Else
                sReturn += ", [LineTime] "
            End If
            sReturn += ", [TMS_TripPlanActLine].[Location] "
            sReturn += ", [TMS_TripPlanActLine].[BreakLength] "
            sReturn += ", [TMS_TripPlanActLine].[BreakTypeID] "
            sReturn += ", [TMS_TripPlanActLine].[CompliesFlag] "
            sReturn += ", [TMS_TripPlanActLine].[CompCompliesFlag] "
            sReturn += ", [TMS_TripPlanActLine].[Odometer] "
            sReturn += ", [TMS_TripPlanActLine].[ReasonID] "
            sReturn += ", [TMS_TripPlanActLine].[Notes] "
            sReturn += ", [TMS_TripPlanActLine].[RuleID] "
            sReturn += ", [TMS_TripPlanActLine].[PreTripAnswerID] "
            ' BreachTime is converted the same way as LineTime, so both times read back in the
            ' plan's local zone.
            If Not bDoNotConvertTimes Then
                sReturn += ", dbo.ConvertFromUTCDate([BreachTime], TMS_TripPlan.TimeZoneID, TimeZone.Offset, TimeZone.DSTUsedFlag) AS BreachTime "
            Else
                sReturn += ", [BreachTime] "
            End If
            ' DispLineDate and DispLineTime are the same LineTime value under two names, converted
            ' only when LineTime is. Populate_TMS_TripPlanActLine reads each one separately.
            If Not bDoNotConvertTimes Then
                sReturn += ", dbo.ConvertFromUTCDate(LineTime, TMS_TripPlan.TimeZoneID, TimeZone.Offset, TimeZone.DSTUsedFlag) AS DispLineDate "
                sReturn += ", dbo.ConvertFromUTCDate(LineTime, TMS_TripPlan.TimeZoneID, TimeZone.Offset, TimeZone.DSTUsedFlag) AS DispLineTime "
            Else
                sReturn += ", [LineTime] AS DispLineDate "
                sReturn += ", [LineTime] AS DispLineTime "
            End If
            sReturn += " FROM [TMS_TripPlanActLine] "
            ' The LEFT JOINs keep a line in the result even when its trip plan or time zone row
            ' has no match.
            sReturn += " LEFT JOIN TMS_TripPlan ON TMS_TripPlan.ID = TMS_TripPlanActLine.TripPlanID "
            sReturn += " LEFT JOIN TimeZone ON TimeZone.ID = TMS_TripPlan.TimeZoneID "

            sReturn += sCondition
        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sReturn)
    End Function
    ''' <summary>
    ''' Fetches a single line by asking for TOP 1 and populating from row 0. If nothing matches, a
    ''' new, unfilled object is returned.
    ''' </summary>
    Public Shared Function GetTMS_TripPlanActLine(sSearchClause As String, typConnection As clsConnectionVars, Optional bDoNotConvertTimes As Boolean = False) As cls_TMS_TripPlanActLine
        Dim typReturn = New cls_TMS_TripPlanActLine
        Try

            Dim sSQL_Statement As String = ""

            sSQL_Statement = GetSQL_TMS_TripPlanActLine(sSearchClause, typConnection, 1, bDoNotConvertTimes)

            typReturn = Populate_TMS_TripPlanActLine(typConnection.dbcConnector.GetDataView(sSQL_Statement), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (typReturn)
    End Function

End Class
