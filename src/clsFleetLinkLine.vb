' Reads and writes FleetLinkLine rows, each tying a FleetID to a FleetLinkID. Reads go through
' GetSQL_FleetLinkLine, which wraps a join with the Fleet and vehicle type tables in a derived
' table so callers only append a WHERE clause. The DataSet that dbcConnector returns goes to
' Populate_FleetLinkLine one row at a time, either directly or through PopulateLines. Writes build
' statements with the GetSQL_Insert, Update and Delete builders and run them through dbcConnector;
' SaveFleetLinkLines replaces a link's whole set of lines in one script. Every method catches its
' exceptions and passes them to chlHandler.Err_Handler, and each builder returns a
' LogCriticalError call as its SQL on failure.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsFleetLinkLine

    '*******************************************************************************************
    '* Direction:            READ SQUENCE - OUTPUT

    ' Description:          Populate the cls_FleetLinkLine object from the dtsDataset & lRow
    '
    ' Parameters:           dtsDataset - Dataset which contains the populating root cls_FleetLinkLine object
    '                       typConnection - ConnectVars - connection necessary for internationalisation (ML)
    '                       lRow - The row in the Dataset which contains the data
    '*******************************************************************************************

    Public Shared Function Populate_FleetLinkLine(ByVal dtsDataset As DataSet, _
                                  ByVal typConnection As clsConnectionVars, _
                         Optional ByVal lRow As Long = 0) As cls_FleetLinkLine

        ' This instance is returned on every path, so callers never get Nothing. If the DataSet is
        ' empty or reports an error, its fields are left as created; if an exception occurs
        ' partway through, the fields already copied stay set.
        Dim typFleetLinkLine As New cls_FleetLinkLine 'new instance PopulateFleetLinkLine object to return to business

        Try

            ' DatasetIsEmpty gives a three-way result, and only False leads to reading the row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error 'if an error occurred
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True 'if DataSet is empty
                    'just return blank class
                Case TrueFalseErrorType.False 'if DataSet has record(s)
                    ' lRow picks a row of the first table. The default of 0 gives the first row,
                    ' which is all the single-record GetFleetLinkLine uses, while PopulateLines
                    ' passes each index in turn. Only ID, FleetID and FleetLinkID are copied; the
                    ' other columns of the joined query, such as FleetCode and FleetRego, are
                    ' ignored here.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typFleetLinkLine.ID = .Item("ID")
						typFleetLinkLine.FleetID = .Item("FleetID")
						typFleetLinkLine.FleetLinkID = .Item("FleetLinkID")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                  ex, _
                                                  MsgBoxStyle.Critical)
        End Try

        Return typFleetLinkLine

    End Function

    '*******************************************************************************************
    '* Direction:            UPDATE SQUENCE

    ' Description:          Updates the passed cls_FleetLinkLine to database
    '*******************************************************************************************
    Public Shared Function UpdateFleetLinkLine(ByVal typFleetLinkLine As cls_FleetLinkLine, ByVal typConnection As clsConnectionVars) As Boolean

        ' Stays False if building or executing the SQL throws, so a False return covers both a
        ' failed statement and an exception.
        Dim bIsUpdated As Boolean = False

        Try

            Dim sSQL As String = ""

            ' The row is matched on ID, so ID must already hold the line's key, for example from
            ' an earlier read.
            sSQL = GetSQL_Update_FleetLinkLine(typFleetLinkLine, typConnection)

            bIsUpdated = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Err_Handler gets the connector's last exception when ExecSQL reports failure, and
            ' the caller still receives False.
            If Not bIsUpdated Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return bIsUpdated

    End Function

    '*******************************************************************************************
    '* Direction:            UPDATE SQUENCE

    ' Description:          Insert the passed cls_FleetLinkLine into the database and sets value for
    '                       identity field ID.
    '*******************************************************************************************
    Public Shared Function InsertFleetLinkLine(ByVal typFleetLinkLine As cls_FleetLinkLine, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bIsInserted As Boolean = False

        Try

            Dim sSQL As String = ""

            ' ID is not in the insert's column list, only FleetID and FleetLinkID, and the object
            ' passed in is not changed here.
            sSQL = GetSQL_Insert_FleetLinkLine(typFleetLinkLine, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                bIsInserted = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return bIsInserted

    End Function

    ''' <summary>
    ''' Replaces all lines of a fleet link. It builds one script that deletes every FleetLinkLine
    ''' row with the link's ID, then inserts one row per entry in FleetLinkLines, and hands the
    ''' whole script to ExecTransaction in a single call. For example, link ID 7 with lines for
    ''' fleets 3 and 5 gives the delete for FleetLinkID 7, followed by inserts of (3, 7) and (5, 7).
    ''' The passed object is changed: a Nothing array becomes empty, and each line's FleetLinkID is
    ''' overwritten.
    ''' </summary>
    Public Shared Function SaveFleetLinkLines(ByVal typFleetLink As cls_FleetLink, ByVal typConnection As clsConnectionVars) As Boolean

        ' Keeps its default of False when an exception occurs. Unlike Update and Insert, a False
        ' from ExecTransaction is not passed to Err_Handler here.
        Dim bFleetLinkSaved As Boolean

        Try

            Dim sSQL As String = ""

            'Insert the Delete SQL
            sSQL = GetSQL_Delete_FleetLinkLine(typFleetLink.ID, typConnection) & vbNewLine

            ' With no lines the loop runs zero times, and the script holds only the delete, which
            ' clears the link's lines.
            If typFleetLink.FleetLinkLines Is Nothing Then
                typFleetLink.FleetLinkLines = New cls_FleetLinkLine() {}
            End If

            'then for each one generate the SQL and append it to the delete SQL
            For lIndex As Integer = 0 To typFleetLink.FleetLinkLines.Length - 1

                'ensure the table structures all have the same foreign key value
                typFleetLink.FleetLinkLines(lIndex).FleetLinkID = typFleetLink.ID

                ' vbNewLine separates the statements, so each insert starts on its own line of the
                ' script.
                sSQL = sSQL & GetSQL_Insert_FleetLinkLine(typFleetLink.FleetLinkLines(lIndex), typConnection) & vbNewLine

            Next

            bFleetLinkSaved = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                  ex, _
                                                  MsgBoxStyle.Critical)
        End Try

        Return bFleetLinkSaved

    End Function

    ''' <summary>
    ''' Values are written with CStr and no quotes, so both fields appear as numbers in the SQL. For
    ''' example, FleetID 3 and FleetLinkID 7 give INSERT INTO [FleetLinkLine] ( [FleetID],
    ''' [FleetLinkID] ) VALUES ( 3, 7 ), give or take spaces.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FleetLinkLine(ByVal typFleetLinkLine As cls_FleetLinkLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typFleetLinkLine

                sSQL = " INSERT INTO [FleetLinkLine] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [FleetID] "
                sSQL = sSQL & ", [FleetLinkID] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "

                sSQL = sSQL & "  " & CStr(.FleetID)
                sSQL = sSQL & ", " & CStr(.FleetLinkID)

                sSQL = sSQL & " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text calls LogCriticalError with this method's name, so a
            ' script that includes it runs that call in place of a partial INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Update_FleetLinkLine(ByVal typFleetLinkLine As cls_FleetLinkLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typFleetLinkLine

                ' Example: ID 12, FleetID 3 and FleetLinkID 7 give UPDATE [FleetLinkLine] SET
                ' [FleetID] = 3, [FleetLinkID] = 7 WHERE [ID] = 12.
                sSQL = " UPDATE [FleetLinkLine] "
                sSQL = sSQL & " SET "

                sSQL = sSQL & "  [FleetID] = " & CStr(.FleetID)
                sSQL = sSQL & ", [FleetLinkID] = " & CStr(.FleetLinkID)

                sSQL = sSQL & " WHERE "
				 sSQL = sSQL & " [ID] "
				 sSQL = sSQL & " = "
				 sSQL = sSQL & CStr(.ID)

            End With

        Catch ex As Exception
            ' As in the insert builder, a failure turns the result into a LogCriticalError call
            ' naming this method.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Delete_FleetLinkLine(ByVal lFleetLinkID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            ' Removes every line of one fleet link, not a single line. SaveFleetLinkLines puts
            ' this first in its script so that the inserts after it rebuild the set.
            sSQL = " DELETE [FleetLinkLine] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [FleetLinkID] = " & lFleetLinkID

        Catch ex As Exception
            ' A failure here makes the delete step of SaveFleetLinkLines a LogCriticalError call
            ' instead.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_FleetLinkLine(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            ' The join is wrapped in a derived table aliased FleetLinkLine so the caller's
            ' condition can use plain column names like [ID] or FleetLinkID. Fleet also has an ID
            ' inside the join, but outside it [ID] can only mean the line's own ID.
            sSQL = " SELECT * FROM ("

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [FleetLinkLine].[ID] "
            sSQL = sSQL & ", [FleetLinkLine].[FleetID] "
            sSQL = sSQL & ", [FleetLinkID] "
            sSQL = sSQL & ", [Fleet].[FleetNo] AS [FleetCode] "
            sSQL = sSQL & ", [Fleet].[RegistrationNo] AS [FleetRego] "
            sSQL = sSQL & ", [Fleet].[WeightCapacity] AS [FleetCapacity] "
            ' Adds the VehicleTypeDesc column, built by clsCommonFunctions.GetSQL_MLField from the
            ' TMS_VehicleType and TMS_VehicleType_ML names passed and from typConnection.
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "TMS_VehicleType", "TMS_VehicleType_ML", "VehicleTypeDesc")
            sSQL = sSQL & " FROM [FleetLinkLine] "
            ' LEFT JOINs keep a line even when its fleet or vehicle type row is missing; the
            ' joined columns then come back null.
            sSQL = sSQL & " LEFT JOIN Fleet ON Fleet.ID = FleetLinkLine.FleetID "
            sSQL = sSQL & " LEFT JOIN Fleet_ML ON (Fleet_ML.FleetID = Fleet.ID AND "
            ' The ML joins are limited to the handler's current language ID, so only rows for that
            ' language are joined.
            sSQL = sSQL & " Fleet_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"
            sSQL = sSQL & " LEFT JOIN TMS_VehicleType ON TMS_VehicleType.ID = Fleet.VehicleTypeID "
            sSQL = sSQL & " LEFT JOIN TMS_VehicleType_ML ON (TMS_VehicleType_ML.VehicleTypeID= TMS_VehicleType.ID "
            sSQL = sSQL & " AND TMS_VehicleType_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"

            sSQL = sSQL & " ) AS FleetLinkLine "

            ' sCondition is appended as is, after the alias and its trailing space. It must
            ' therefore be a complete clause starting with WHERE, or empty to return every line.
            ' Callers here pass text such as WHERE FleetLinkID = 7 or WHERE [ID] = 12.
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Looks up one line by its ID by building a WHERE clause and delegating to the String
    ''' overload. Because the argument is a String, that overload is chosen and not this one.
    ''' </summary>
    Public Shared Function GetFleetLinkLine(ByVal lFleetLinkLineID As Long, ByVal typConnection As clsConnectionVars) As cls_FleetLinkLine

        Dim typFleetLinkLine As New cls_FleetLinkLine

        Try

            typFleetLinkLine = GetFleetLinkLine(" WHERE [ID] = " & lFleetLinkLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return typFleetLinkLine

    End Function

    ''' <summary>
    ''' Runs the query for any clause but keeps only the first row, since Populate_FleetLinkLine is
    ''' called with lRow left at 0. If nothing matches, the blank object is returned.
    ''' </summary>
    Public Shared Function GetFleetLinkLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FleetLinkLine

        Dim typFleetLinkLine As New cls_FleetLinkLine

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FleetLinkLine(sSearchClause, typConnection)

            typFleetLinkLine = Populate_FleetLinkLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

        Return typFleetLinkLine

    End Function

    ''' <summary>
    ''' Returns the lines of a link as a raw DataSet that includes the joined fleet and vehicle type
    ''' columns. On an exception the function name is never assigned, so it returns Nothing.
    ''' </summary>
    Public Shared Function GetLinesDataSet(ByVal lFleetLinkID As Long, ByVal typConnection As clsConnectionVars) As DataSet

        Try
            Dim dtsData As DataSet

            Dim sSQL As String = ""

            sSQL = GetSQL_FleetLinkLine("WHERE FleetLinkID = " & lFleetLinkID, typConnection)

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' On a read error the DataSet is still returned, just without the SetDefault pass.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.Error Then
                ' Display a message to the user.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
            Else
                ' The successful result goes through gcmlFunction.SetDefault with an empty string
                ' before it is handed back.
                gcmlFunction.SetDefault(dtsData, "")
            End If

            GetLinesDataSet = dtsData

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Fills typFleetLink.FleetLinkLines for the link's ID. It runs the same query as
    ''' GetLinesDataSet and passes the result to PopulateLines, which does the row-by-row work.
    ''' </summary>
    Public Shared Sub GetLines(ByVal typFleetLink As cls_FleetLink, ByVal typConnection As clsConnectionVars)

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_FleetLinkLine("WHERE FleetLinkID = " & typFleetLink.ID, typConnection)

            Dim dtsData As DataSet

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.Error Then
                ' On a read error the error handler is called, the link gets an empty line array,
                ' and the method returns.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)
                ' ReDim to -1 gives a zero-length array rather than Nothing, so Length reads 0
                ' afterwards.
                ReDim typFleetLink.FleetLinkLines(-1)
                Exit Sub
            End If

            PopulateLines(typFleetLink, dtsData, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the link's line array from the rows of the DataSet's first table, one
    ''' Populate_FleetLinkLine call per row.
    ''' </summary>
    Public Shared Sub PopulateLines(ByVal typFleetLink As cls_FleetLink, ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars)

        Try

            ' The array is cleared first so lines from an earlier load never remain. If the
            ' DataSet is empty or reports an error, the link ends with zero lines.
            ReDim typFleetLink.FleetLinkLines(-1)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then

                For lIndex As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1

                    Dim typChild As cls_FleetLinkLine

                    typChild = Populate_FleetLinkLine(dtsDataset, _
                                                      typConnection, _
                                                      lIndex)

                    ' Rows whose FleetID is not above zero are dropped; for example, rows with
                    ' FleetIDs 4, 0 and 9 give a two-entry array.
                    If typChild.FleetID > 0 Then
                        ' The array grows by one each time. With Length 0 this is ReDim (0), one
                        ' slot at index 0, which the next line fills.
                        ReDim Preserve typFleetLink.FleetLinkLines(typFleetLink.FleetLinkLines.Length)
                        typFleetLink.FleetLinkLines(typFleetLink.FleetLinkLines.Length - 1) = typChild
                    End If

                Next

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
