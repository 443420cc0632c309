''' <summary>
''' Maps rows of the RouteLines table to cls_RouteLines objects and builds the SQL text that reads,
''' inserts, updates and deletes them. Reads all start from GetSQL_RouteLines, which feeds
''' GetDataViewRouteLines, GetRouteLines and PopulateAllRouteLines; the last two pass rows through
''' Populate_RouteLines to fill objects. SaveRouteLines writes by chaining one delete for the header
''' with one insert per line and passing the whole script to ExecTransaction. Errors go to
''' typConnection.chlHandler.Err_Handler, and each SQL builder returns an "EXEC LogCriticalError"
''' call naming itself instead of the SQL it failed to build.
''' </summary>
Public Class clsRouteLine

    ''' <summary>
    ''' Copies row lRow (the first by default) of the view into a new cls_RouteLines. On a missing
    ''' view or table it reports and returns the object unfilled; on an exception it returns
    ''' whatever fields were set before the failure.
    ''' </summary>
    Public Shared Function Populate_RouteLines(ByVal dtvView As DataView, _
                                               ByVal typConnection As clsConnectionVars, _
                                               Optional ByVal lRow As Long = 0) As cls_RouteLines

        Dim tmpRouteLines As New cls_RouteLines

        Try

            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                ' No exception exists here, so the connector's last stored exception is what gets
                ' reported.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            Else

                ' Indexing follows the view's sort and filter, so lRow counts rows in sorted
                ' order. An lRow at or past Count throws and ends in the Catch.
                Dim drvRow As DataRowView = dtvView(lRow)

                ' Column names come from the enm_RouteLines member names via ToString, so renaming
                ' an enum member changes which column is read.
                tmpRouteLines.ID = drvRow(cls_RouteLines.enm_RouteLines.ID.ToString)
                tmpRouteLines.RouteHeaderID = drvRow(cls_RouteLines.enm_RouteLines.RouteHeaderID.ToString)
                tmpRouteLines.ReferenceID = drvRow(cls_RouteLines.enm_RouteLines.ReferenceID.ToString)
                tmpRouteLines.RefType = drvRow(cls_RouteLines.enm_RouteLines.RefType.ToString)
                tmpRouteLines.Distance = drvRow(cls_RouteLines.enm_RouteLines.Distance.ToString)
                tmpRouteLines.Sequence = drvRow(cls_RouteLines.enm_RouteLines.Sequence.ToString)
                ' Description alone goes through ToString, so a DBNull becomes an empty string.
                ' The CASE in GetSQL_RouteLines gives NULL when RefType is not 1, 2 or 3.
                tmpRouteLines.Description = drvRow(cls_RouteLines.enm_RouteLines.Description.ToString).ToString

                drvRow = Nothing

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return tmpRouteLines

    End Function

    ''' <summary>
    ''' Replaces every stored line of the header with the lines now in its RouteLines collection.
    ''' With an empty collection, the script holds only the delete, so the header ends with no
    ''' lines.
    ''' </summary>
    Friend Shared Function SaveRouteLines(ByVal typRouteHeader As cls_RouteHeader, _
                                          ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim bResult As Boolean
            Dim sQuery As String = ""

            'First, delete all the route lines connected to that specific route
            sQuery = GetSQL_Delete_RouteLines(typRouteHeader.ID, typConnection) & vbNewLine

            'Insert all route lines
            For Each lRouteLinesID As Integer In typRouteHeader.RouteLines.Keys
                ' Stamps the header's current ID on each line before its insert is built. This
                ' also changes the line objects held in memory.
                typRouteHeader.RouteLines(lRouteLinesID).RouteHeaderID = typRouteHeader.ID
                sQuery &= GetSQL_Insert_RouteLines(typRouteHeader.RouteLines(lRouteLinesID), typConnection) & vbNewLine
            Next

            ' The delete and all inserts are one string separated by newlines. The result is
            ' ExecTransaction's answer.
            bResult = typConnection.dbcConnector.ExecTransaction(sQuery)

            Return bResult

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Values are concatenated as text, with only Description quoted through Str2SQL; ID is not in
    ''' the column list. Example: RouteHeaderID 7, ReferenceID 12, Distance 40, Sequence 1, RefType
    ''' 2 gives "VALUES ( 7, 12, 40, 1, 2, " followed by the quoted description and " ) ".
    ''' </summary>
    Public Shared Function GetSQL_Insert_RouteLines(ByVal typRouteLines As cls_RouteLines, _
                                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typRouteLines

                sSQL = " INSERT INTO [RouteLines] "
                sSQL &= " ( "

                sSQL &= "  [RouteHeaderID] "
                sSQL &= ", [ReferenceID] "
                sSQL &= ", [Distance] "
                sSQL &= ", [Sequence] "
                sSQL &= ", [RefType] "
                sSQL &= ", [Description] "

                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "

                sSQL &= "  " & .RouteHeaderID
                sSQL &= ", " & .ReferenceID
                sSQL &= ", " & .Distance
                sSQL &= ", " & .Sequence
                sSQL &= ", " & .RefType
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)

                sSQL &= " ) "

            End With

        Catch ex As Exception
            ' The caller still gets a runnable statement, so a line that fails inside
            ' SaveRouteLines becomes a LogCriticalError call within the same script.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Rewrites every column of the row whose ID matches, including RouteHeaderID, so this also
    ''' moves a line to another header.
    ''' </summary>
    Public Shared Function GetSQL_Update_RouteLines(ByVal typRouteLines As cls_RouteLines, _
                                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typRouteLines

                sSQL = " UPDATE [RouteLines] "
                sSQL &= " SET "

                sSQL &= "  [RouteHeaderID] = " & .RouteHeaderID
                sSQL &= ", [ReferenceID] = " & .ReferenceID
                sSQL &= ", [Distance] = " & .Distance
                sSQL &= ", [Sequence] = " & .Sequence
                sSQL &= ", [RefType] = " & .RefType
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Removes every line of one header, e.g. 7 gives " DELETE [RouteLines]  WHERE  [RouteHeaderID]
    ''' = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_RouteLines(ByVal lRouteHeaderID As Long, _
                                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [RouteLines] "
            sSQL &= " WHERE "
            sSQL &= " [RouteHeaderID] = " & lRouteHeaderID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition goes between the joins and ORDER BY, so it must be empty or begin with WHERE, as
    ''' every caller's clause does. Rows always come back ordered by Sequence.
    ''' </summary>
    Public Shared Function GetSQL_RouteLines(ByVal typConnection As clsConnectionVars, _
                                             Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = "SELECT "
            sSQL &= "   [RouteLines].ID AS ID"
            sSQL &= " , [RouteLines].RouteHeaderID AS RouteHeaderID"
            sSQL &= " , [RouteLines].ReferenceID AS ReferenceID "
            sSQL &= " , [RouteLines].RefType AS RefType"
            sSQL &= " , [RouteLines].Distance AS Distance"
            sSQL &= " , [RouteLines].Sequence AS Sequence"

            ' RefType chooses where Code and Description come from: 1 takes the depot's code and
            ' name, 2 the pickup/delivery area's code and description, 3 an empty code and the
            ' line's own Description. Any other value yields NULL for both.
            sSQL &= " , CASE WHEN RefType = " & 1 & " THEN " & vbNewLine
            sSQL &= "    [TMS_Depot].[Code] " & vbNewLine
            sSQL &= "  WHEN RefType = " & 2 & " THEN " & vbNewLine
            sSQL &= "    [PickupDeliveryArea].[Code] " & vbNewLine
            sSQL &= "  WHEN RefType = " & 3 & " THEN " & vbNewLine
            sSQL &= "    '' " & vbNewLine
            sSQL &= "  END AS [Code] "

            sSQL &= " , CASE WHEN RefType = " & 1 & " THEN " & vbNewLine
            sSQL &= "    [TMS_Depot].[Name] " & vbNewLine
            sSQL &= "  WHEN RefType = " & 2 & " THEN " & vbNewLine
            sSQL &= "    [PickupDeliveryArea].[Description] " & vbNewLine
            sSQL &= "  WHEN RefType = " & 3 & " THEN " & vbNewLine
            sSQL &= "    [RouteLines].[Description] " & vbNewLine
            sSQL &= "  END AS [Description] "
            ' Adds the column aliased RefTypeCode, built from the P_LineType and P_LineType_ML
            ' joins below.
            sSQL &= " , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_LineType", "P_LineType_ML", "RefTypeCode")
            sSQL &= " FROM RouteLines"
            ' Each ON clause also tests RefType, so a ReferenceID matches a depot only for type 1
            ' and an area only for type 2. LEFT JOIN keeps lines whose reference row does not
            ' exist.
            sSQL &= " LEFT JOIN [TMS_Depot] ON ReferenceID = TMS_Depot.ID AND RefType = " & 1
            sSQL &= " LEFT JOIN [PickupDeliveryArea] ON ReferenceID = PickupDeliveryArea.ID AND RefType = " & 2
            ' Picks the ROUTE_CODE_LINE_TYPE parameter whose NumField1 equals the line's RefType;
            ' Param_ML rows are then joined by that parameter's ID.
            sSQL &= " LEFT JOIN [Param] AS [P_LineType] ON [P_LineType].[Param] = " & typConnection.dbcConnector.Str2SQL("ROUTE_CODE_LINE_TYPE")
            sSQL &= "   AND [P_LineType].[NumField1] = RouteLines.RefType "
            sSQL &= " LEFT JOIN [Param_ML] AS [P_LineType_ML] ON [P_LineType_ML].[ParamID] = [P_LineType].[ID] "
            sSQL &= sCondition
            sSQL &= " ORDER BY [Sequence] "

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' A -1 from DatasetIsEmpty yields the empty DataView created at the start.
    ''' </summary>
    Public Shared Function GetDataViewRouteLines(ByVal lRouteHeaderID As Long, _
                                                 ByVal typConnection As clsConnectionVars) As DataView
        'Retrieves and returns the DataView object with the route lines of the given route header
        Try

            Dim viewTrips As New DataView
            Dim sQuery As String = ""
            Dim dstDataSet As DataSet

            'Retrieves SQL statement
            sQuery = GetSQL_RouteLines(typConnection, " WHERE [RouteHeaderID] = " & lRouteHeaderID)

            'Executes the query
            dstDataSet = typConnection.dbcConnector.GetDataSet(sQuery)

            'Checks for error occured
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)

                Case -1
                    'Error occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' Case Else covers both empty and filled results, so callers can get a sorted view
                ' with zero rows and still add rows to it.
                Case Else

                    'Sets the default value for the column
                    gcmlFunction.SetDefault(dstDataSet, "")
                    ' After SetDefault gives the columns an empty-string default, Sequence's
                    ' default is cleared, so a row added through the view starts with DBNull
                    ' there.
                    dstDataSet.Tables(0).Columns(cls_RouteLines.enm_RouteLines.Sequence.ToString).DefaultValue = Nothing

                    'Create a new DataView object sorted by sequence
                    viewTrips = New DataView(dstDataSet.Tables(0))
                    ' The SQL already orders by Sequence; the view sort also keeps rows in order
                    ' after they are edited or added.
                    viewTrips.Sort = cls_RouteLines.enm_RouteLines.Sequence.ToString

            End Select

            Return viewTrips

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Maps only the first row the clause returns. If no row matches, Populate_RouteLines catches
    ''' the index error and an unfilled object comes back.
    ''' </summary>
    Public Shared Function GetRouteLines(ByVal sSearchClause As String, _
                                         ByVal typConnection As clsConnectionVars) As cls_RouteLines

        Dim typRouteLines As New cls_RouteLines

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_RouteLines(typConnection, sSearchClause)
            typRouteLines = Populate_RouteLines(typConnection.dbcConnector.GetDataView(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return typRouteLines

    End Function

    ''' <summary>
    ''' Appends the header's stored lines to its RouteLines collection without clearing it first, so
    ''' a second call adds them again.
    ''' </summary>
    Public Shared Sub PopulateAllRouteLines(ByVal typRouteHeader As cls_RouteHeader, _
                                            ByVal typConnection As clsConnectionVars)

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_RouteLines(typConnection, "WHERE RouteHeaderID = " & typRouteHeader.ID)

            Dim dstDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)

                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' Only the result 0 fills the collection; -1 is reported, and any other result
                ' adds nothing.
                Case 0

                    'Get DataView
                    Dim dtvStockLoc As New DataView(dstDataSet.Tables(0))
                    Dim typRouteLines As cls_RouteLines
                    Dim lRow As Integer

                    For lRow = 0 To dtvStockLoc.Count - 1

                        typRouteLines = Populate_RouteLines(dtvStockLoc, typConnection, lRow)
                        ' Lines are keyed by Sequence rather than ID, and they arrive in Sequence
                        ' order from the query's ORDER BY.
                        typRouteHeader.RouteLines.Add(typRouteLines.Sequence, typRouteLines)

                    Next

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Sub

End Class
