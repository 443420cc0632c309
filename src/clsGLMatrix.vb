' Builds T-SQL text for a GL matrix, which is a header row in GLMatrixHeader keyed by a matrix
' code and five table-type/table-ID pairs, joined to detail rows whose SELECT comes from
' clsGLMatrixDetail. The GetSQL_ functions and InsertGLMatrix only return strings. GetGLMatrix,
' IsExist and GetGLMatrixHeaderID_JustHeader run those strings through
' typConnection.chlHandler.DatabaseObject, classify the result with DatasetIsEmpty, and copy the
' first row back into header and detail objects. Every method reports exceptions through
' chlHandler.Err_Handler instead of rethrowing, so a caller gets whatever string or value existed
' at the point of failure.
Imports ICS_SharedClasses

''' <summary>
''' All members are Shared and keep no state between calls; each one takes the connection object
''' only to reach the database object and the error handler.
''' </summary>
Public Class clsGLMatrix


    ''' <summary>
    ''' Returns an INSERT for one header row without running it. The ID column is left out because
    ''' the database assigns it, and InsertGLMatrix reads it back afterwards. The values are
    ''' concatenated without quotes, so each field must render as a plain number, and the VALUES
    ''' order must stay in step with the column list above it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_GLMatrixHeader(ByVal typGLMatrixHeader As cls_GLMatrixHeader, ByVal typConnection As clsConnectionVars) As String
        Dim myProcedure As String
        Dim strSQL As String

        strSQL = ""

        Try

            With typGLMatrixHeader
                strSQL = " INSERT INTO [GLMatrixHeader] " & vbNewLine & _
                         " ( " & vbNewLine & _
                         "  [GLMatrixCodeID] " & vbNewLine & _
                         ", [GLMatrixTableTypeID_1] " & vbNewLine & _
                         ", [GLMatrixTableID_1] " & vbNewLine & _
                         ", [GLMatrixTableTypeID_2] " & vbNewLine & _
                         ", [GLMatrixTableID_2] " & vbNewLine & _
                         ", [GLMatrixTableTypeID_3] " & vbNewLine & _
                         ", [GLMatrixTableID_3] " & vbNewLine & _
                         ", [GLMatrixTableTypeID_4] " & vbNewLine & _
                         ", [GLMatrixTableID_4] " & vbNewLine & _
                         ", [GLMatrixTableTypeID_5] " & vbNewLine & _
                         ", [GLMatrixTableID_5] " & vbNewLine & _
                         ", [LastUpdated] " & vbNewLine & _
                         " ) "

                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & .GLMatrixCodeID
                strSQL = strSQL & ", " & .GLMatrixTableTypeID_1
                strSQL = strSQL & ", " & .GLMatrixTableID_1
                strSQL = strSQL & ", " & .GLMatrixTableTypeID_2
                strSQL = strSQL & ", " & .GLMatrixTableID_2
                strSQL = strSQL & ", " & .GLMatrixTableTypeID_3
                strSQL = strSQL & ", " & .GLMatrixTableID_3
                strSQL = strSQL & ", " & .GLMatrixTableTypeID_4
                strSQL = strSQL & ", " & .GLMatrixTableID_4
                strSQL = strSQL & ", " & .GLMatrixTableTypeID_5
                strSQL = strSQL & ", " & .GLMatrixTableID_5
                ' LastUpdated is always stamped with the database server's clock, not with any
                ' value carried on the header object.
                strSQL = strSQL & ", getdate() "
                strSQL = strSQL & " ) "

            End With

        Catch ex As Exception
            myProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
            typConnection.chlHandler.Err_Handler(myProcedure, ex, MsgBoxStyle.Critical)
        Finally
            ' Because this assignment sits in Finally, the caller still gets a string after an
            ' exception: empty if the failure came early, or the partly built text otherwise,
            ' after Err_Handler has already run.
            GetSQL_Insert_GLMatrixHeader = strSQL
        End Try

    End Function

    ''' <summary>
    ''' Returns the column list of GLMatrixHeader with sCondition appended verbatim after FROM. The
    ''' condition must therefore carry its own leading WHERE, and every caller in this class builds
    ''' one that does; an empty condition selects every header row.
    ''' </summary>
    Public Shared Function GetSQL_GLMatrixHeader(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String
        Dim myProcedure As String
        strSQL = ""

        Try

            strSQL = " SELECT "
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [GLMatrixCodeID] "
            strSQL = strSQL & ", [GLMatrixTableTypeID_1] "
            strSQL = strSQL & ", [GLMatrixTableID_1] "
            strSQL = strSQL & ", [GLMatrixTableTypeID_2] "
            strSQL = strSQL & ", [GLMatrixTableID_2] "
            strSQL = strSQL & ", [GLMatrixTableTypeID_3] "
            strSQL = strSQL & ", [GLMatrixTableID_3] "
            strSQL = strSQL & ", [GLMatrixTableTypeID_4] "
            strSQL = strSQL & ", [GLMatrixTableID_4] "
            strSQL = strSQL & ", [GLMatrixTableTypeID_5] "
            strSQL = strSQL & ", [GLMatrixTableID_5] "
            strSQL = strSQL & ", [LastUpdated] "
            strSQL = strSQL & " FROM [GLMatrixHeader] "
            ' Nothing is escaped here, so the caller is responsible for the full text of the
            ' condition.
            strSQL = strSQL & sCondition

        Catch ex As Exception
            myProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
            typConnection.chlHandler.Err_Handler(myProcedure, ex, MsgBoxStyle.Critical)
        Finally
            GetSQL_GLMatrixHeader = strSQL
        End Try

    End Function

    ''' <summary>
    ''' Finds the matrix for a header key plus optional detail filters. The header subquery matches
    ''' the code and each table ID exactly, but it lets each table type match either the given value
    ''' or 0. For example, GLMatrixTableTypeID_2 = 7 becomes "IN (0, 7)". Both subqueries are
    ''' wrapped as derived tables and INNER JOINed on the header ID, so a header with no matching
    ''' detail row yields no rows at all.
    ''' </summary>
    Public Shared Function GetSQL_GetGLMatrix(ByVal typGLMatrixHeader As cls_GLMatrixHeader, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String
        Dim myProcedure As String
        Dim strHeaderCondition As String
        Dim strDetailCondition As String
        strSQL = ""

        Try
            strHeaderCondition = ""
            strDetailCondition = ""

            With typGLMatrixHeader

                strHeaderCondition = " WHERE " & vbNewLine & _
                                     " [GLMatrixCodeID] = " & .GLMatrixCodeID & vbNewLine & _
                                     " AND [GLMatrixTableTypeID_1] IN (0, " & .GLMatrixTableTypeID_1 & ")" & vbNewLine & _
                                     " AND [GLMatrixTableID_1] = " & .GLMatrixTableID_1 & vbNewLine & _
                                     " AND [GLMatrixTableTypeID_2] IN (0, " & .GLMatrixTableTypeID_2 & ")" & vbNewLine & _
                                     " AND [GLMatrixTableID_2] = " & .GLMatrixTableID_2 & vbNewLine & _
                                     " AND [GLMatrixTableTypeID_3] IN (0, " & .GLMatrixTableTypeID_3 & ")" & vbNewLine & _
                                     " AND [GLMatrixTableID_3] = " & .GLMatrixTableID_3 & vbNewLine & _
                                     " AND [GLMatrixTableTypeID_4] IN (0, " & .GLMatrixTableTypeID_4 & ")" & vbNewLine & _
                                     " AND [GLMatrixTableID_4] = " & .GLMatrixTableID_4 & vbNewLine & _
                                     " AND [GLMatrixTableTypeID_5] IN (0, " & .GLMatrixTableTypeID_5 & ")" & vbNewLine & _
                                     " AND [GLMatrixTableID_5] = " & .GLMatrixTableID_5 & vbNewLine

                strDetailCondition = ""
                ' A value of -1 means "do not filter on this column". Because the test is > -1, a
                ' value of 0 still adds a filter for rows where the column is 0.
                If .GLMatrixDetail.LocationID > -1 Then
                    strDetailCondition = strDetailCondition & " [LocationID] = " & .GLMatrixDetail.LocationID & vbNewLine
                End If

                ' AND is added only when an earlier term exists, so the terms join correctly
                ' whichever subset is present. For example, LocationID -1, AccountID 12 and
                ' CostCentreID 3 give "[AccountID] = 12 AND [CostCentreID] = 3".
                If .GLMatrixDetail.AccountID > -1 Then
                    If strDetailCondition <> "" Then
                        strDetailCondition = strDetailCondition & " AND "
                    End If
                    strDetailCondition = strDetailCondition & " [AccountID] = " & .GLMatrixDetail.AccountID & vbNewLine
                End If

                If .GLMatrixDetail.CostCentreID > -1 Then
                    If strDetailCondition <> "" Then
                        strDetailCondition = strDetailCondition & " AND "
                    End If
                    strDetailCondition = strDetailCondition & " [CostCentreID] = " & .GLMatrixDetail.CostCentreID & vbNewLine
                End If

                ' WHERE is prefixed only when at least one term was added; with all three filters
                ' at -1 the detail subquery is unfiltered.
                If strDetailCondition <> "" Then
                    strDetailCondition = " WHERE " & strDetailCondition & vbNewLine
                End If


                strSQL = strSQL & " SELECT " & vbNewLine
                ' Only LastUpdated and ID are taken from the header, and ID is aliased
                ' GLMatrixHeaderID. As a result, the only column named ID in this result is the
                ' detail's own ID from GLMD.*, which is the column GetGLMatrix and IsExist read as
                ' the detail ID.
                strSQL = strSQL & "     GLMH.LastUpdated AS [LastUpdated] " & vbNewLine
                strSQL = strSQL & "   , GLMH.ID AS [GLMatrixHeaderID] " & vbNewLine
                strSQL = strSQL & "   , GLMD.* " & vbNewLine
                strSQL = strSQL & " FROM " & vbNewLine
                strSQL = strSQL & " ( " & vbNewLine
                strSQL = strSQL & GetSQL_GLMatrixHeader(strHeaderCondition, typConnection) & vbNewLine
                strSQL = strSQL & " ) AS [GLMH] " & vbNewLine
                strSQL = strSQL & " INNER JOIN " & vbNewLine
                strSQL = strSQL & " ( " & vbNewLine
                strSQL = strSQL & clsGLMatrixDetail.GetSQL_GLMatrixDetail(strDetailCondition, typConnection) & vbNewLine
                strSQL = strSQL & " ) AS [GLMD] " & vbNewLine
                strSQL = strSQL & " ON GLMH.ID = GLMD.GLMatrixHeaderID "

            End With

        Catch ex As Exception
            myProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
            typConnection.chlHandler.Err_Handler(myProcedure, ex, MsgBoxStyle.Critical)
        Finally
            GetSQL_GetGLMatrix = strSQL
        End Try

    End Function

    ''' <summary>
    ''' Same join as the header overload, but here the header is chosen by its exact ID, taken from
    ''' the detail's GLMatrixHeaderID, while the location, account and cost-centre filters follow
    ''' the same -1 rule. All header columns are returned, so a caller can rebuild the full header
    ''' key from a detail.
    ''' </summary>
    Public Shared Function GetSQL_GetGLMatrix(ByVal typGLMatrixDetail As cls_GLMatrixDetail, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String
        Dim myProcedure As String
        Dim strHeaderCondition As String
        Dim strDetailCondition As String
        strSQL = ""

        Try
            strHeaderCondition = ""
            strDetailCondition = ""

            With typGLMatrixDetail

                ' This is an exact match on the header ID, with no IN (0, x) widening of the type
                ' columns, because the row is already known by its key.
                strHeaderCondition = " WHERE " & vbNewLine & _
                                     " [ID] = " & .GLMatrixHeaderID & vbNewLine


                strDetailCondition = ""
                If .LocationID > -1 Then
                    strDetailCondition = strDetailCondition & " [LocationID] = " & .LocationID & vbNewLine
                End If

                If .AccountID > -1 Then
                    If strDetailCondition <> "" Then
                        strDetailCondition = strDetailCondition & " AND "
                    End If
                    strDetailCondition = strDetailCondition & " [AccountID] = " & .AccountID & vbNewLine
                End If

                If .CostCentreID > -1 Then
                    If strDetailCondition <> "" Then
                        strDetailCondition = strDetailCondition & " AND "
                    End If
                    strDetailCondition = strDetailCondition & " [CostCentreID] = " & .CostCentreID & vbNewLine
                End If

                If strDetailCondition <> "" Then
                    strDetailCondition = " WHERE " & strDetailCondition & vbNewLine
                End If


                strSQL = strSQL & " SELECT " & vbNewLine
                ' GLMH.* already yields a column named ID for the header. The detail ID is
                ' therefore aliased GLMatrixDetailID below, and GetGLMatrix's detail overload
                ' reads it under that name.
                strSQL = strSQL & "     GLMH.* " & vbNewLine
                strSQL = strSQL & "   , GLMH.ID AS [GLMatrixHeaderID] " & vbNewLine
                strSQL = strSQL & "   , GLMD.ID AS GLMatrixDetailID" & vbNewLine
                strSQL = strSQL & "   , GLMD.[GLMatrixHeaderID] " & vbNewLine
                strSQL = strSQL & "   , GLMD.[AccountID] " & vbNewLine
                strSQL = strSQL & "   , GLMD.[LocationID] " & vbNewLine
                strSQL = strSQL & "   , GLMD.[Active] " & vbNewLine
                strSQL = strSQL & "   , GLMD.[CostCentreID] " & vbNewLine
                strSQL = strSQL & " FROM " & vbNewLine
                strSQL = strSQL & " ( " & vbNewLine
                strSQL = strSQL & GetSQL_GLMatrixHeader(strHeaderCondition, typConnection) & vbNewLine
                strSQL = strSQL & " ) AS [GLMH] " & vbNewLine
                strSQL = strSQL & " INNER JOIN " & vbNewLine
                strSQL = strSQL & " ( " & vbNewLine
                strSQL = strSQL & clsGLMatrixDetail.GetSQL_GLMatrixDetail(strDetailCondition, typConnection) & vbNewLine
                strSQL = strSQL & " ) AS [GLMD] " & vbNewLine
                strSQL = strSQL & " ON GLMH.ID = GLMD.GLMatrixHeaderID "

            End With

        Catch ex As Exception
            myProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
            typConnection.chlHandler.Err_Handler(myProcedure, ex, MsgBoxStyle.Critical)
        Finally
            GetSQL_GetGLMatrix = strSQL
        End Try

    End Function

    ''' <summary>
    ''' Fills detail and identity fields on the header object passed in and returns it as the
    ''' result. The key fields (code and the five pairs) are never rewritten from the database. When
    ''' rows are found only the first is used; when none are found the IDs are zeroed and Active is
    ''' set to No; on a database error the fields are left as they were.
    ''' </summary>
    Public Shared Function GetGLMatrix(ByVal typGLMatrixHeader As cls_GLMatrixHeader, ByVal typConnection As clsConnectionVars) As cls_GLMatrixHeader
        Dim dsDataSet As DataSet
        Dim strProcedure As String
        Dim strSQL As String
        Dim intNumResults As DBConnector.TrueFalseErrorType

        Dim dtbDataTable As DataTable

        GetGLMatrix = typGLMatrixHeader

        Try
            ' The type columns match on IN (0, x), so several headers may qualify. The query has
            ' no ORDER BY, so which row lands first is left to the database.
            strSQL = clsGLMatrix.GetSQL_GetGLMatrix(typGLMatrixHeader, typConnection)

            dsDataSet = typConnection.chlHandler.DatabaseObject.GetDataSet(strSQL)

            intNumResults = typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dsDataSet)

            Select Case intNumResults
                Case DBConnector.TrueFalseErrorType.False
                    dtbDataTable = dsDataSet.Tables(0)

                    ' Both the header ID and the detail's GLMatrixHeaderID are set from the
                    ' aliased header ID, which keeps the pair consistent even if the detail object
                    ' held a different value.
                    GetGLMatrix.ID = dtbDataTable.Rows(0).Item("GLMatrixHeaderID")
                    GetGLMatrix.LastUpdated = dtbDataTable.Rows(0).Item("LastUpdated")

                    GetGLMatrix.GLMatrixDetail.GLMatrixHeaderID = dtbDataTable.Rows(0).Item("GLMatrixHeaderID")
                    GetGLMatrix.GLMatrixDetail.AccountID = dtbDataTable.Rows(0).Item("AccountID")
                    GetGLMatrix.GLMatrixDetail.LocationID = dtbDataTable.Rows(0).Item("LocationID")
                    GetGLMatrix.GLMatrixDetail.CostCentreID = dtbDataTable.Rows(0).Item("CostCentreID")
                    ' "ID" here is the detail row's ID from GLMD.*, because the header's ID was
                    ' renamed to GLMatrixHeaderID in the SELECT.
                    GetGLMatrix.GLMatrixDetail.ID = dtbDataTable.Rows(0).Item("ID")
                    ' Active is cast to YesNoType, so the stored value has to correspond to one of
                    ' that enum's members.
                    GetGLMatrix.GLMatrixDetail.Active = CType(dtbDataTable.Rows(0).Item("Active"), DBConnector.YesNoType)

                    dtbDataTable = Nothing

                Case DBConnector.TrueFalseErrorType.Error
                    strProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
                    typConnection.chlHandler.Err_Handler(strProcedure, typConnection.chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)

                ' This branch covers an empty result. LastUpdated, GLMatrixDetail.GLMatrixHeaderID
                ' and the key fields keep whatever the caller passed in, so only the zeroed IDs
                ' signal "not found".
                Case Else
                    GetGLMatrix.ID = 0
                    GetGLMatrix.GLMatrixDetail.AccountID = 0
                    GetGLMatrix.GLMatrixDetail.LocationID = 0
                    GetGLMatrix.GLMatrixDetail.CostCentreID = 0
                    GetGLMatrix.GLMatrixDetail.ID = 0
                    GetGLMatrix.GLMatrixDetail.Active = DBConnector.YesNoType.No
            End Select

        Catch ex As Exception
            strProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
            typConnection.chlHandler.Err_Handler(strProcedure, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Rebuilds a complete header, including all five type/ID pairs and the code, starting from a
    ''' detail that carries a header ID. Unlike the header overload, it works on a new object, so
    ''' the caller's detail is never modified.
    ''' </summary>
    Public Shared Function GetGLMatrix(ByVal typGLMatrixDetail As cls_GLMatrixDetail, ByVal typConnection As clsConnectionVars) As cls_GLMatrixHeader
        Dim dsDataSet As DataSet
        Dim strProcedure As String
        Dim strSQL As String
        Dim intNumResults As DBConnector.TrueFalseErrorType

        Dim drwDataRow As DataRow

        ' Starting from a new object means the caller gets an instance back even after an error or
        ' an empty result, never Nothing.
        GetGLMatrix = New cls_GLMatrixHeader

        Try
            strSQL = clsGLMatrix.GetSQL_GetGLMatrix(typGLMatrixDetail, typConnection)

            dsDataSet = typConnection.chlHandler.DatabaseObject.GetDataSet(strSQL)

            intNumResults = typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dsDataSet)

            Select Case intNumResults
                Case DBConnector.TrueFalseErrorType.False
                    drwDataRow = dsDataSet.Tables(0).Rows(0)

                    GetGLMatrix.ID = drwDataRow("GLMatrixHeaderID")
                    GetGLMatrix.LastUpdated = drwDataRow("LastUpdated")

                    GetGLMatrix.GLMatrixCodeID = drwDataRow("GLMatrixCodeID")
                    GetGLMatrix.GLMatrixTableTypeID_1 = drwDataRow("GLMatrixTableTypeID_1")
                    GetGLMatrix.GLMatrixTableID_1 = drwDataRow("GLMatrixTableID_1")
                    GetGLMatrix.GLMatrixTableTypeID_2 = drwDataRow("GLMatrixTableTypeID_2")
                    GetGLMatrix.GLMatrixTableID_2 = drwDataRow("GLMatrixTableID_2")
                    GetGLMatrix.GLMatrixTableTypeID_3 = drwDataRow("GLMatrixTableTypeID_3")
                    GetGLMatrix.GLMatrixTableID_3 = drwDataRow("GLMatrixTableID_3")
                    GetGLMatrix.GLMatrixTableTypeID_4 = drwDataRow("GLMatrixTableTypeID_4")
                    GetGLMatrix.GLMatrixTableID_4 = drwDataRow("GLMatrixTableID_4")
                    GetGLMatrix.GLMatrixTableTypeID_5 = drwDataRow("GLMatrixTableTypeID_5")
                    GetGLMatrix.GLMatrixTableID_5 = drwDataRow("GLMatrixTableID_5")

                    GetGLMatrix.GLMatrixDetail.GLMatrixHeaderID = drwDataRow("GLMatrixHeaderID")
                    GetGLMatrix.GLMatrixDetail.AccountID = drwDataRow("AccountID")
                    GetGLMatrix.GLMatrixDetail.LocationID = drwDataRow("LocationID")
                    GetGLMatrix.GLMatrixDetail.CostCentreID = drwDataRow("CostCentreID")
                    ' The detail ID is read through its alias, because "ID" in this result set
                    ' belongs to the header columns brought in by GLMH.*.
                    GetGLMatrix.GLMatrixDetail.ID = drwDataRow("GLMatrixDetailID")
                    GetGLMatrix.GLMatrixDetail.Active = CType(drwDataRow("Active"), DBConnector.YesNoType)

                    drwDataRow = Nothing

                Case DBConnector.TrueFalseErrorType.Error
                    strProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
                    typConnection.chlHandler.Err_Handler(strProcedure, typConnection.chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)

                ' This branch runs when no header/detail pair matched.
                ' GLMatrixDetail.GLMatrixHeaderID and the key fields keep the values of a freshly
                ' constructed header.
                Case Else
                    GetGLMatrix.ID = 0
                    GetGLMatrix.GLMatrixDetail.AccountID = 0
                    GetGLMatrix.GLMatrixDetail.LocationID = 0
                    GetGLMatrix.GLMatrixDetail.CostCentreID = 0
                    GetGLMatrix.GLMatrixDetail.ID = 0
                    GetGLMatrix.GLMatrixDetail.Active = DBConnector.YesNoType.No
            End Select

        Catch ex As Exception
            strProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
            typConnection.chlHandler.Err_Handler(strProcedure, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Checks whether a matrix matching typGLMatrix.GLMatrix exists, using the header overload and
    ''' therefore its IN (0, x) type matching and -1 detail filters. When a row is found, the IDs
    ''' and detail values are written back onto the caller's object as a side effect, and the
    ''' function returns True. An empty result returns False.
    ''' </summary>
    Public Shared Function IsExist(ByVal typGLMatrix As cls_GLMatrix, ByVal typConnection As clsConnectionVars) As Boolean
        Dim dsDataSet As DataSet
        Dim strProcedure As String
        Dim strSQL As String
        Dim dbDatabase As DBConnector.iDatabaseInterface
        Dim intNumResults As DBConnector.TrueFalseErrorType

        Dim lGLMatrixHeaderID As Long
        Dim lGLMatrixDetailID As Long

        Try
            strSQL = ""
            strSQL = GetSQL_GetGLMatrix(typGLMatrix.GLMatrix, typConnection)

            dbDatabase = typConnection.chlHandler.DatabaseObject
            dsDataSet = dbDatabase.GetDataSet(strSQL)
            intNumResults = dbDatabase.DatasetIsEmpty(dsDataSet)

            Select Case intNumResults
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the first row is used, so when several headers qualify the IDs written
                    ' back come from whichever row the database returned first.
                    lGLMatrixHeaderID = dsDataSet.Tables(0).Rows(0).Item("GLMatrixHeaderID")
                    lGLMatrixDetailID = dsDataSet.Tables(0).Rows(0).Item("ID")

                    typGLMatrix.GLMatrix.ID = lGLMatrixHeaderID
                    typGLMatrix.GLMatrix.GLMatrixDetail.GLMatrixHeaderID = lGLMatrixHeaderID
                    typGLMatrix.GLMatrix.GLMatrixDetail.ID = lGLMatrixDetailID
                    ' These values can differ from what the caller sent when a filter was -1,
                    ' because the unfiltered column then takes the stored value.
                    typGLMatrix.GLMatrix.GLMatrixDetail.AccountID = dsDataSet.Tables(0).Rows(0).Item("AccountID")
                    typGLMatrix.GLMatrix.GLMatrixDetail.LocationID = dsDataSet.Tables(0).Rows(0).Item("LocationID")
                    typGLMatrix.GLMatrix.GLMatrixDetail.CostCentreID = dsDataSet.Tables(0).Rows(0).Item("CostCentreID")

                    IsExist = True

                ' An empty result sets nothing, so the function returns the Boolean default,
                ' False.
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.Error
                    strProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
                    typConnection.chlHandler.Err_Handler(strProcedure, dbDatabase.GetErrorException, MsgBoxStyle.Critical)
                    ' A database error is reported and then answered with True, so callers treat
                    ' the matrix as existing. An exception caught below instead returns False
                    ' unless True had already been set.
                    IsExist = True
            End Select

            dbDatabase = Nothing

        Catch ex As Exception
            strProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
            typConnection.chlHandler.Err_Handler(strProcedure, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Looks up the header alone, with no detail join. Every one of the eleven key columns is
    ''' matched exactly, including the type IDs, so a stored type of 0 does not match a non-zero
    ''' input here, unlike GetSQL_GetGLMatrix.
    ''' </summary>
    Public Shared Function GetGLMatrixHeaderID_JustHeader(ByVal typGLMatrix As cls_GLMatrix, ByVal typConnection As clsConnectionVars) As Long
        Dim strProcedure As String
        Dim strSQL As String = ""
        Dim strCondition As String
        Dim dsDataSet As DataSet
        Dim dbDatabase As DBConnector.iDatabaseInterface
        Dim intStatusCode As DBConnector.TrueFalseErrorType

        Try

            strCondition = " WHERE " & vbNewLine & _
                                 " [GLMatrixCodeID] = " & typGLMatrix.GLMatrix.GLMatrixCodeID & vbNewLine & _
                                 " AND [GLMatrixTableTypeID_1] = " & typGLMatrix.GLMatrix.GLMatrixTableTypeID_1 & vbNewLine & _
                                 " AND [GLMatrixTableID_1] = " & typGLMatrix.GLMatrix.GLMatrixTableID_1 & vbNewLine & _
                                 " AND [GLMatrixTableTypeID_2] = " & typGLMatrix.GLMatrix.GLMatrixTableTypeID_2 & vbNewLine & _
                                 " AND [GLMatrixTableID_2] = " & typGLMatrix.GLMatrix.GLMatrixTableID_2 & vbNewLine & _
                                 " AND [GLMatrixTableTypeID_3] = " & typGLMatrix.GLMatrix.GLMatrixTableTypeID_3 & vbNewLine & _
                                 " AND [GLMatrixTableID_3] = " & typGLMatrix.GLMatrix.GLMatrixTableID_3 & vbNewLine & _
                                 " AND [GLMatrixTableTypeID_4] = " & typGLMatrix.GLMatrix.GLMatrixTableTypeID_4 & vbNewLine & _
                                 " AND [GLMatrixTableID_4] = " & typGLMatrix.GLMatrix.GLMatrixTableID_4 & vbNewLine & _
                                 " AND [GLMatrixTableTypeID_5] = " & typGLMatrix.GLMatrix.GLMatrixTableTypeID_5 & vbNewLine & _
                                 " AND [GLMatrixTableID_5] = " & typGLMatrix.GLMatrix.GLMatrixTableID_5 & vbNewLine

            strSQL = GetSQL_GLMatrixHeader(strCondition, typConnection)

            dbDatabase = typConnection.chlHandler.DatabaseObject
            dsDataSet = dbDatabase.GetDataSet(strSQL)
            intStatusCode = dbDatabase.DatasetIsEmpty(dsDataSet)

            Select Case intStatusCode
                Case DBConnector.TrueFalseErrorType.False
                    ' The first matching header's ID is returned. When no row matches, on a
                    ' database error, or on an exception, the result stays at the Long default of
                    ' 0.
                    GetGLMatrixHeaderID_JustHeader = dsDataSet.Tables(0).Rows(0).Item("ID")

                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.Error
                    strProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
                    typConnection.chlHandler.Err_Handler(strProcedure, dbDatabase.GetErrorException, MsgBoxStyle.Critical)
            End Select

            dbDatabase = Nothing

        Catch ex As Exception
            strProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
            typConnection.chlHandler.Err_Handler(strProcedure, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function InsertGLMatrix(ByVal typGLMatrix As cls_GLMatrix, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String
        Dim strProcedure As String

        strSQL = ""

        Try
            ' The SET must follow the header INSERT directly. @@IDENTITY holds the last identity
            ' value generated in the session, so any insert placed in between would change it. The
            ' variable name is passed as text so that the detail SQL refers to the new header ID
            ' rather than a literal value.
            strSQL = "DECLARE @GLMatrixHeaderID AS Bigint " & vbNewLine & "" & _
                     clsGLMatrix.GetSQL_Insert_GLMatrixHeader(typGLMatrix.GLMatrix, typConnection) & vbNewLine & _
                     "SET @GLMatrixHeaderID = @@IDENTITY " & vbNewLine & _
                     clsGLMatrixDetail.SaveGLMatrixDetail(typGLMatrix.GLMatrix.GLMatrixDetail, typConnection, "@GLMatrixHeaderID")

        Catch ex As Exception
            strProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
            typConnection.chlHandler.Err_Handler(strProcedure, ex, MsgBoxStyle.Critical)
        Finally
            InsertGLMatrix = strSQL
        End Try

    End Function

    ''' <summary>
    ''' Resolves the GL location for a warehouse. It first reads two IDs from the parameter tables:
    ''' the matrix code for WAREHOUSE_LOCATION and the table type for WAREHOUSE. It then asks
    ''' GetGLMatrix for the detail of the header whose first pair is (warehouse type, lWarehouseID).
    ''' An exception leaves the return value at 0.
    ''' </summary>
    Public Shared Function GetGLLocationID_FromWarehouseID(ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As Long
        Dim strProcedure As String
        Dim lGLMatrixCodeID_WarehouseLocation As Long
        Dim lGLMatrixTableTypeID_Warehouse As Long
        Dim typGLMatrixHeader As cls_GLMatrixHeader

        Try
            ' Val turns the returned parameter into a number and yields 0 when the text is not
            ' numeric, in which case the lookup searches for code 0.
            lGLMatrixCodeID_WarehouseLocation = Val(typConnection.prmParameters.GetParamID("GL_MATRIX_NAME", _
                                                                                     ManageParameters.SearchParam_Types.Code, _
                                                                                     "WAREHOUSE_LOCATION", _
                                                                                     ManageParameters.SearchParam_SortByTypes.ID))

            lGLMatrixTableTypeID_Warehouse = Val(typConnection.prmParameters.GetParamID("MATRIX_TABLE", _
                                                                                     ManageParameters.SearchParam_Types.Code, _
                                                                                     "WAREHOUSE", _
                                                                                     ManageParameters.SearchParam_SortByTypes.ID))

            ' Only the code and the first pair are set; pairs 2 to 5 keep the values a new
            ' cls_GLMatrixHeader starts with and are still part of the match.
            typGLMatrixHeader = New cls_GLMatrixHeader With { _
                            .GLMatrixCodeID = lGLMatrixCodeID_WarehouseLocation, _
                            .GLMatrixTableTypeID_1 = lGLMatrixTableTypeID_Warehouse, _
                            .GLMatrixTableID_1 = lWarehouseID _
                            }
            ' Setting these to -1 removes the location and account filters from the detail query.
            ' CostCentreID is not touched, so its filter depends on the value a new detail object
            ' starts with.
            typGLMatrixHeader.GLMatrixDetail.LocationID = -1
            typGLMatrixHeader.GLMatrixDetail.AccountID = -1

            ' When nothing matches, GetGLMatrix zeroes LocationID, so this returns 0. After a
            ' database error, LocationID is left unchanged and this returns the -1 set above.
            Return clsGLMatrix.GetGLMatrix(typGLMatrixHeader, typConnection).GLMatrixDetail.LocationID

        Catch ex As Exception
            strProcedure = System.Reflection.MethodInfo.GetCurrentMethod.Name.ToString()
            typConnection.chlHandler.Err_Handler(strProcedure, ex, MsgBoxStyle.Critical)
        End Try

    End Function
End Class
