' Reads and writes rows of the GLMatrixDetail table by building SQL text and mapping result rows
' onto cls_GLMatrixDetail objects. Lookups by ID or free condition go through
' GetSQL_GLMatrixDetail, run on the connection's DatabaseObject, and the first row is copied by
' Populate_GLMatrixDetail. The two richer GetGLMatrixDetail overloads instead pass a WHERE
' fragment to clsGLMatrix_Listing.GetSQL_GLMatrixDetailListing. SaveGLMatrixDetail picks the
' insert or update builder and only returns SQL text, leaving execution to the caller. Every
' method reports exceptions through chlHandler.Err_Handler and then returns whatever it had built
' so far.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Reflection


Public Class clsGLMatrixDetail

    ''' <summary>
    ''' Copies the row at index lRow (default 0) of the first table into a new cls_GLMatrixDetail;
    ''' when the dataset is empty the fresh default object comes back untouched, and if lRow is out
    ''' of range or a column is missing or DBNull the exception is reported and a partly filled
    ''' object is returned.
    ''' </summary>
    Public Shared Function Populate_GLMatrixDetail(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_GLMatrixDetail
        ' ================================================================================================
        ' Function to range over a Dataset and assign the values accordingly.  It is one row at a time who
        ' calls this function, only the first row will be taken into consideration
        ' and therefore terminate.
        ' We still range over the dataset as the validity check will also catch whether the record exists.
        ' ================================================================================================
        Dim typResults As New cls_GLMatrixDetail


        Try
            ' DatasetIsEmpty is a three-way check, so a True result (no rows) falls through both
            ' cases and leaves typResults at its defaults, which callers can tell apart by ID
            ' staying 0.
            Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' ====================================================
                    ' There are records to populate
                    ' ====================================================
                    Dim drwCurrent As DataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With drwCurrent
                        typResults.ID = CLng(.Item("ID"))
                        typResults.GLMatrixHeaderID = CLng(.Item("GLMatrixHeaderID"))
                        typResults.AccountID = CLng(.Item("AccountID"))
                        typResults.LocationID = CLng(.Item("LocationID"))
                        typResults.CostCentreID = CLng(.Item("CostCentreID"))
                        ' Active is the only field cast to the YesNoType enum instead of converted
                        ' with CLng.
                        typResults.Active = CType(.Item("Active"), YesNoType)
                    End With
                ' The database object's stored exception is reported here, because this path
                ' raises nothing for the Catch block below to handle.
                Case TrueFalseErrorType.Error
                    ' ====================================================
                    ' There is an error
                    ' ====================================================
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.chlHandler.DatabaseObject.GetErrorException, _
                                                         MsgBoxStyle.Critical)
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return typResults
    End Function


    ''' <summary>
    ''' Builds an INSERT of every column except ID, so the table is expected to assign ID itself;
    ''' values are concatenated unquoted, so each property must render as a plain numeric literal.
    ''' </summary>
    Public Shared Function GetSQL_Insert_GLMatrixDetail(ByVal typGLMatrixDetail As cls_GLMatrixDetail, _
                                                        ByVal typConnection As clsConnectionVars,
                                                        Optional ByVal sGLMatrixAutoID As String = "") As String
        ' ============================================================
        ' Returns SQL String that inserts the values of 'GLMatrixDetail' into 'GLMatrixDetail' table
        ' ============================================================
        Dim sSQL As String = ""


        Try
            With typGLMatrixDetail
                ' ============================================================
                '   Insert and values
                ' ============================================================
                sSQL = " INSERT INTO [GLMatrixDetail] "

                ' ============================================================
                '   field names
                ' ============================================================
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [GLMatrixHeaderID] "
                sSQL = sSQL & ", [AccountID] "
                sSQL = sSQL & ", [LocationID] "
                ' Active comes before CostCentreID in this list, and the VALUES list below keeps
                ' the same order; both lists must change together.
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [CostCentreID] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "

                ' ============================================================
                '   field values - include string delimiters as necessary
                ' ============================================================
                sSQL = sSQL & " ( "
                ' When sGLMatrixAutoID is non-empty its text goes into the GLMatrixHeaderID slot
                ' verbatim and .GLMatrixHeaderID is ignored, e.g. "" with header ID 12 gives "(
                ' 12, ..." while any other string is inserted as written.
                If sGLMatrixAutoID = "" Then
                    sSQL = sSQL & "  " & .GLMatrixHeaderID
                Else
                    sSQL = sSQL & "  " & sGLMatrixAutoID
                End If
                sSQL = sSQL & ", " & .AccountID
                sSQL = sSQL & ", " & .LocationID
                sSQL = sSQL & ", " & .Active
                sSQL = sSQL & ", " & .CostCentreID
                sSQL = sSQL & " ) "

            End With


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL
    End Function


    ''' <summary>
    ''' Builds an UPDATE that overwrites all five data columns of the one row whose ID matches .ID;
    ''' for ID 7 the statement ends " WHERE  [ID]  = 7", so an ID of 0 targets no existing row.
    ''' </summary>
    Public Shared Function GetSQL_Update_GLMatrixDetail(ByVal typGLMatrixDetail As cls_GLMatrixDetail, _
                                                        ByVal typConnection As clsConnectionVars) As String
        ' ============================================================
        ' Returns SQL String that updates values of 'GLMatrixDetail' into 'GLMatrixDetail' table
        ' ============================================================
        Dim sSQL As String = ""


        Try
            With typGLMatrixDetail
                ' ============================================================
                '   Update and values
                ' ============================================================
                sSQL = " UPDATE [GLMatrixDetail] "
                sSQL = sSQL & " SET "

                ' ============================================================
                '   field names - include string delimiters as necessary
                ' ============================================================
                sSQL = sSQL & "  [GLMatrixHeaderID] = " & .GLMatrixHeaderID
                sSQL = sSQL & ", [AccountID] = " & .AccountID
                sSQL = sSQL & ", [LocationID] = " & .LocationID
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & ", [CostCentreID] = " & .CostCentreID

                ' ============================================================
                '   WHERE clause
                ' ============================================================
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' ID is appended without quotes, matching the numeric comparison on [ID].
                sSQL = sSQL & .ID

            End With


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL
    End Function


    ''' <summary>
    ''' Returns a SELECT of the six table columns with sCondition appended after FROM exactly as
    ''' given, so an empty condition selects every row and the caller must supply the leading WHERE
    ''' keyword.
    ''' </summary>
    Public Shared Function GetSQL_GLMatrixDetail(ByVal sCondition As String, _
                                                ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " SELECT " & vbNewLine
            sSQL = sSQL & "  [ID] " & vbNewLine
            sSQL = sSQL & ", [GLMatrixHeaderID] " & vbNewLine
            sSQL = sSQL & ", [AccountID] " & vbNewLine
            sSQL = sSQL & ", [LocationID] " & vbNewLine
            sSQL = sSQL & ", [Active] " & vbNewLine
            sSQL = sSQL & ", [CostCentreID] " & vbNewLine
            sSQL = sSQL & " FROM [GLMatrixDetail] " & vbNewLine
            ' Each fragment ends with vbNewLine so the condition always starts on its own line and
            ' never runs into the table name.
            sSQL = sSQL & sCondition & vbNewLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Looks up the detail row matching a search's code ID, all five table IDs and the search date,
    ''' and returns only the ID, account, location, cost centre and header ID of the first row
    ''' found.
    ''' </summary>
    Public Shared Function GetGLMatrixDetail(ByVal typGLMatrix As cls_GLMatrixSearch, _
                                              ByVal typConnection As clsConnectionVars) As cls_GLMatrixDetail

        Dim typTESRows As New cls_GLMatrixDetail

        Try
            Dim sSelectStmnt As String = ""
            Dim sSQL As String = ""

            ' SELECT
            sSQL = sSelectStmnt
            sSQL = sSQL & " WHERE " & vbNewLine
            sSQL = sSQL & " [GLMatrixCodeID] = " & typGLMatrix.GLMatrixCodeID & vbNewLine
            sSQL = sSQL & " AND " & vbNewLine
            sSQL = sSQL & "     [GLMatrixTableID_1] = " & typGLMatrix.GLMatrixTableID_1 & vbNewLine
            sSQL = sSQL & " AND " & vbNewLine
            sSQL = sSQL & "     [GLMatrixTableID_2] = " & typGLMatrix.GLMatrixTableID_2 & vbNewLine
            sSQL = sSQL & " AND " & vbNewLine
            sSQL = sSQL & "     [GLMatrixTableID_3] = " & typGLMatrix.GLMatrixTableID_3 & vbNewLine
            sSQL = sSQL & " AND " & vbNewLine
            sSQL = sSQL & "     [GLMatrixTableID_4] = " & typGLMatrix.GLMatrixTableID_4 & vbNewLine
            sSQL = sSQL & " AND " & vbNewLine
            sSQL = sSQL & "     [GLMatrixTableID_5] = " & typGLMatrix.GLMatrixTableID_5 & vbNewLine
            ' The same SearchDate feeds both bounds, so a row matches when Detail <= date and
            ' EndDate > date, e.g. a date equal to EndDate is excluded.
            sSQL = sSQL & "  AND Detail <= " & typConnection.chlHandler.DatabaseObject.Date2SQL(typGLMatrix.SearchDate) & vbNewLine
            sSQL = sSQL & " AND EndDate > " & typConnection.chlHandler.DatabaseObject.Date2SQL(typGLMatrix.SearchDate) & vbNewLine
            ' The literal 1 is concatenated, giving "PED.Active = 1"; the PED alias has to resolve
            ' inside the statement GetSQL_GLMatrixDetailListing wraps around this condition.
            sSQL = sSQL & " AND PED.Active = " & 1 & vbNewLine
            sSelectStmnt = clsGLMatrix_Listing.GetSQL_GLMatrixDetailListing(sSQL, typConnection)
            Dim dtsDataset As DataSet = typConnection.chlHandler.DatabaseObject.GetDataSet(sSelectStmnt)

            Select Case typConnection.chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' Only Rows(0) is read even if several rows match, and Active is not copied,
                    ' so it keeps the default of a new cls_GLMatrixDetail.
                    With dtsDataset.Tables(0).Rows(0)
                        typTESRows.ID = CLng(.Item("ID"))
                        typTESRows.AccountID = CLng(.Item("AccountID"))
                        typTESRows.LocationID = CLng(.Item("LocationID"))
                        typTESRows.CostCentreID = CLng(.Item("CostCentreID"))
                        typTESRows.GLMatrixHeaderID = CLng(.Item("GLMatrixHeaderID"))
                    End With

                ' An empty result leaves typTESRows at defaults; only the Error case is reported.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.chlHandler.DatabaseObject.GetErrorException, _
                                                         MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTESRows
    End Function

    ''' <summary>
    ''' Returns the full listing DataSet for a header whose five type/table ID pairs, code ID and
    ''' detail account, location and cost centre all match, sorted by PED.Detail;
    ''' typGLMatrix.GLMatrixDetail must be set, or the exception is reported and the empty DataSet
    ''' created above is returned.
    ''' </summary>
    Public Shared Function GetGLMatrixDetail(ByVal typGLMatrix As cls_GLMatrixHeader, _
                                                 ByVal typConnection As clsConnectionVars) As DataSet

        Dim dtsTemp As New DataSet

        Try
            Dim sSelectStmnt As String = ""
            Dim sSQL As String = ""

            ' SELECT
            sSQL = sSelectStmnt
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [GLMatrixCodeID] = " & typGLMatrix.GLMatrixCodeID
            sSQL = sSQL & " AND "
            sSQL = sSQL & "     ( "
            ' Each slot compares the type ID and table ID together inside parentheses, so a row
            ' matches only when both values of every one of the five pairs agree.
            sSQL = sSQL & "     [GLMatrixTableTypeID_1] = " & typGLMatrix.GLMatrixTableTypeID_1
            sSQL = sSQL & "     AND "
            sSQL = sSQL & "     [GLMatrixTableID_1] = " & typGLMatrix.GLMatrixTableID_1
            sSQL = sSQL & "     ) "

            sSQL = sSQL & " AND "
            sSQL = sSQL & "     ( "
            sSQL = sSQL & "     [GLMatrixTableTypeID_2] = " & typGLMatrix.GLMatrixTableTypeID_2
            sSQL = sSQL & "     AND "
            sSQL = sSQL & "     [GLMatrixTableID_2] = " & typGLMatrix.GLMatrixTableID_2
            sSQL = sSQL & "     ) "

            sSQL = sSQL & " AND "
            sSQL = sSQL & "     ( "
            sSQL = sSQL & "     [GLMatrixTableTypeID_3] = " & typGLMatrix.GLMatrixTableTypeID_3
            sSQL = sSQL & "     AND "
            sSQL = sSQL & "     [GLMatrixTableID_3] = " & typGLMatrix.GLMatrixTableID_3
            sSQL = sSQL & "     ) "

            sSQL = sSQL & " AND "
            sSQL = sSQL & "     ( "
            sSQL = sSQL & "     [GLMatrixTableTypeID_4] = " & typGLMatrix.GLMatrixTableTypeID_4
            sSQL = sSQL & "     AND "
            sSQL = sSQL & "     [GLMatrixTableID_4] = " & typGLMatrix.GLMatrixTableID_4
            sSQL = sSQL & "     ) "

            sSQL = sSQL & " AND "
            sSQL = sSQL & "     ( "
            sSQL = sSQL & "     [GLMatrixTableTypeID_5] = " & typGLMatrix.GLMatrixTableTypeID_5
            sSQL = sSQL & "     AND "
            sSQL = sSQL & "     [GLMatrixTableID_5] = " & typGLMatrix.GLMatrixTableID_5
            sSQL = sSQL & "     ) "

            ' add the additional code to filter on the id fields
            sSQL = sSQL & " AND "
            sSQL = sSQL & "     ( "
            ' These three filters come from the header's nested GLMatrixDetail object, not from
            ' the header's own fields.
            sSQL = sSQL & "     PED.[AccountID] = " & typGLMatrix.GLMatrixDetail.AccountID
            sSQL = sSQL & "     ) "

            sSQL = sSQL & " AND "
            sSQL = sSQL & "     ( "
            sSQL = sSQL & "     PED.[LocationID] = " & typGLMatrix.GLMatrixDetail.LocationID
            sSQL = sSQL & "     ) "

            sSQL = sSQL & " AND "
            sSQL = sSQL & "     ( "
            sSQL = sSQL & "     PED.[CostCentreID] = " & typGLMatrix.GLMatrixDetail.CostCentreID
            sSQL = sSQL & "     ) "

            sSQL = sSQL & " ORDER BY "
            ' Ordering by PED.Detail lets callers walk the rows in the order of that column.
            sSQL = sSQL & " PED.Detail "

            sSelectStmnt = clsGLMatrix_Listing.GetSQL_GLMatrixDetailListing(sSQL, typConnection)
            dtsTemp = typConnection.chlHandler.DatabaseObject.GetDataSet(sSelectStmnt)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsTemp
    End Function
    ''' <summary>
    ''' Wraps an ID into " WHERE [ID] = n" and delegates to the string overload, so at most one row
    ''' is expected and an unknown ID returns a default object with ID 0.
    ''' </summary>
    Public Shared Function GetGLMatrixDetail(ByVal lGLMatrixDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_GLMatrixDetail
        ' ========================================================================================================
        ' This function is currently used in all cases in terms of querying a GLMatrix. 
        ' As time progresses we may well get to the availability to cater for multiple rows and multiple being returned
        ' However, today is not that day.
        ' ========================================================================================================
        Dim typTESDetail As New cls_GLMatrixDetail

        Try
            ' The argument is a String expression, so overload resolution picks the sSearchClause
            ' overload below, not this Long one.
            typTESDetail = GetGLMatrixDetail(" WHERE [ID] = " & lGLMatrixDetailID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTESDetail
    End Function

    ''' <summary>
    ''' Runs GetSQL_GLMatrixDetail with the caller's clause, fetches the DataSet and maps row 0
    ''' through Populate_GLMatrixDetail; the clause must include its own WHERE keyword.
    ''' </summary>
    Public Shared Function GetGLMatrixDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_GLMatrixDetail
        ' ========================================================================================================
        ' This function takes the parameters that is passed.
        ' ========================================================================================================
        Dim sSQL As String = ""
        Dim typTESDetail As New cls_GLMatrixDetail


        Try
            sSQL = GetSQL_GLMatrixDetail(sSearchClause, typConnection)
            ' Populate_GLMatrixDetail is called with its default lRow, so only the first returned
            ' row is used.
            typTESDetail = Populate_GLMatrixDetail(typConnection.chlHandler.DatabaseObject.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTESDetail
    End Function

    ''' <summary>
    ''' Decides between insert and update by ID and returns the SQL with a trailing newline, which
    ''' lets callers join several saves into one batch; nothing is executed here.
    ''' </summary>
    Public Shared Function SaveGLMatrixDetail(ByVal typGLMatrixDetail As cls_GLMatrixDetail, _
                                             ByVal typConnection As clsConnectionVars,
                                             Optional ByVal sGLMatrixAutoID As String = "") As String
        ' ============================================================
        ' Returns String of SQL to save a single row of GLMatrixDetail to database
        ' ============================================================
        Dim sSQL As String = ""

        Try

            ' An ID of 0 marks a row not yet in the table, so it goes to the insert builder with
            ' sGLMatrixAutoID passed through; any other ID produces an UPDATE keyed on that ID.
            If typGLMatrixDetail.ID = 0 Then
                ' ============================================================
                ' insert
                ' ============================================================
                sSQL = sSQL & GetSQL_Insert_GLMatrixDetail(typGLMatrixDetail, typConnection, sGLMatrixAutoID) & vbNewLine
            Else
                ' ============================================================
                ' update
                ' ============================================================
                sSQL = GetSQL_Update_GLMatrixDetail(typGLMatrixDetail, typConnection) & vbNewLine
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' If a builder failed, its own handler has already reported it and the returned text may
        ' be empty or just the newline.
        Return sSQL
    End Function
End Class
