''' <summary>
''' Maps stock regrade line records between database rows and cls_StockRegradeLine objects.
''' Populate_StockRegradeLine turns one DataView row into an object. The GetSQL functions build the
''' text of SELECT, INSERT, UPDATE and DELETE statements from an object. GetStockRegradeLines joins
''' these: it builds a SELECT, runs it through typConnection.dbcConnector, and populates one object
''' per returned row. Every method reports errors through typConnection.chlHandler.Err_Handler and
''' returns a fallback value instead of throwing.
''' </summary>
Public Class clsStockRegradeLine

#Region "Populate"

    ''' <summary>
    ''' Reads row iRow of dtvView into a new object, which is always returned, even when a failure
    ''' leaves it partly filled. When iLineNumber is 0, the row's ID, RegradeID and LineNumber are
    ''' kept. Any other value builds an unsaved copy: ID and RegradeID become 0 and LineNumber takes
    ''' the given number. For example, iLineNumber 3 gives ID 0, RegradeID 0, LineNumber 3.
    ''' </summary>
    Public Shared Function Populate_StockRegradeLine(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0, Optional ByVal iLineNumber As Integer = 0) As cls_StockRegradeLine
        Dim typStockRegradeLine As New cls_StockRegradeLine
        Try
            ' A missing view or table is reported using the connector's last stored exception, and
            ' the empty object is returned.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Try
            End If

            With dtvView.Item(iRow)

                If iLineNumber = 0 Then
                    ' These columns are read without a DBNull check, so a null value here raises a
                    ' conversion error that the Catch reports.
                    typStockRegradeLine.ID = .Item("ID")
                    typStockRegradeLine.RegradeID = .Item("RegradeID")
                    typStockRegradeLine.LineNumber = .Item("LineNumber")
                Else
                    typStockRegradeLine.ID = 0
                    typStockRegradeLine.RegradeID = 0
                    typStockRegradeLine.LineNumber = iLineNumber
                End If

                typStockRegradeLine.ProductID = .Item("ProductID")
                typStockRegradeLine.PrincipalID = .Item("PrincipalID")
                typStockRegradeLine.Serial_Batch = .Item("Serial_Batch").ToString
                ' The dates are nullable in the row. When they are null, MfgDate and UseByDate
                ' keep the default Date value of the field.
                If Not IsDBNull(.Item("MfgDate")) Then
                    typStockRegradeLine.MfgDate = .Item("MfgDate")
                End If
                If Not IsDBNull(.Item("UseByDate")) Then
                    typStockRegradeLine.UseByDate = .Item("UseByDate")
                End If
                typStockRegradeLine.OldGradeID = .Item("OldGradeID")
                typStockRegradeLine.NewGradeID = .Item("NewGradeID")
                typStockRegradeLine.SOHQty = .Item("SOHQty")
                typStockRegradeLine.SOHRegradeQty = .Item("SOHRegradeQty")
                typStockRegradeLine.BinLocationID = .Item("BinLocationID")
                typStockRegradeLine.Notes = .Item("Notes").ToString
                typStockRegradeLine.PackageID = .Item("PackageID")

                ' The WMS columns are optional because the SELECT built by GetSQL_StockRegradeLine
                ' does not return them. They are filled only when the view comes from a query that
                ' adds these columns.
                If dtvView.Table.Columns.Contains("WMS_WBatchBinID") Then
                    typStockRegradeLine._WMS_WBatchBinID = .Item("WMS_WBatchBinID")
                End If

                If dtvView.Table.Columns.Contains("WMS_SOHQty") AndAlso Not IsDBNull(.Item("WMS_SOHQty")) Then
                    typStockRegradeLine._WMS_SOHQty = .Item("WMS_SOHQty")
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStockRegradeLine
    End Function

#End Region

#Region "Get SQL Functions"

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order, because values are matched
    ''' by position. ID is not in the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_StockRegradeLine(ByVal typStockRegradeLine As cls_StockRegradeLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStockRegradeLine
                sSQL = vbTab & " INSERT INTO [StockRegradeLine] " & vbNewLine
                sSQL = sSQL & vbTab & " ( " & vbNewLine
                sSQL = sSQL & vbTab & "  [RegradeID] " & vbNewLine
                sSQL = sSQL & vbTab & ", [LineNumber] " & vbNewLine
                sSQL = sSQL & vbTab & ", [PrincipalID] " & vbNewLine
                sSQL = sSQL & vbTab & ", [ProductID] " & vbNewLine
                sSQL = sSQL & vbTab & ", [Serial_Batch] " & vbNewLine
                sSQL = sSQL & vbTab & ", [MfgDate] " & vbNewLine
                sSQL = sSQL & vbTab & ", [UseByDate] " & vbNewLine
                sSQL = sSQL & vbTab & ", [OldGradeID] " & vbNewLine
                sSQL = sSQL & vbTab & ", [NewGradeID] " & vbNewLine
                sSQL = sSQL & vbTab & ", [SOHQty] " & vbNewLine
                sSQL = sSQL & vbTab & ", [SOHRegradeQty] " & vbNewLine
                sSQL = sSQL & vbTab & ", [BinLocationID] " & vbNewLine
                sSQL = sSQL & vbTab & ", [Notes] " & vbNewLine
                sSQL = sSQL & vbTab & ", [PackageID] " & vbNewLine
                sSQL = sSQL & vbTab & " ) " & vbNewLine
                sSQL = sSQL & vbTab & " VALUES " & vbNewLine
                sSQL = sSQL & vbTab & " ( " & vbNewLine
                ' Numeric IDs are joined in as bare literals. Text and dates go through the
                ' connector's Str2SQL and Date2SQL helpers.
                sSQL = sSQL & vbTab & vbTab & " " & .RegradeID
                sSQL = sSQL & vbTab & vbTab & ", " & .LineNumber
                sSQL = sSQL & vbTab & vbTab & ", " & .PrincipalID
                sSQL = sSQL & vbTab & vbTab & ", " & .ProductID
                sSQL = sSQL & vbTab & vbTab & ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL = sSQL & vbTab & vbTab & ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL = sSQL & vbTab & vbTab & ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL = sSQL & vbTab & vbTab & ", " & .OldGradeID
                sSQL = sSQL & vbTab & vbTab & ", " & .NewGradeID
                ' InvariantCulture keeps a period as the decimal separator whatever the machine
                ' locale is. For example, 12.5 is written as "12.5". A comma-decimal culture would
                ' write "12,5", which the VALUES list would read as two separate values.
                sSQL = sSQL & vbTab & vbTab & ", " & .SOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & vbTab & vbTab & ", " & .SOHRegradeQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & vbTab & vbTab & ", " & .BinLocationID
                sSQL = sSQL & vbTab & vbTab & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & vbTab & vbTab & ", " & .PackageID
                sSQL = sSQL & vbTab & " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a call to the LogCriticalError procedure, naming this
            ' method, in place of a partial statement. Executing the returned text therefore still
            ' runs valid SQL.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites every stored column of the row whose ID matches the object's ID. An object built
    ''' by Populate_StockRegradeLine with a nonzero iLineNumber has ID 0, so its statement targets
    ''' ID 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_StockRegradeLine(ByVal typStockRegradeLine As cls_StockRegradeLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typStockRegradeLine
                sSQL = vbTab & " UPDATE [StockRegradeLine] " & vbNewLine
                sSQL = sSQL & vbTab & " SET " & vbNewLine
                ' The SET items are separated only by tabs, not new lines. The statement is still
                ' valid because SQL treats the tabs as whitespace.
                sSQL = sSQL & vbTab & "  [RegradeID] = " & .RegradeID
                sSQL = sSQL & vbTab & ", [LineNumber] = " & .LineNumber
                sSQL = sSQL & vbTab & ", [PrincipalID] = " & .PrincipalID
                sSQL = sSQL & vbTab & ", [ProductID] = " & .ProductID
                sSQL = sSQL & vbTab & ", [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                sSQL = sSQL & vbTab & ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                sSQL = sSQL & vbTab & ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                sSQL = sSQL & vbTab & ", [OldGradeID] = " & .OldGradeID
                sSQL = sSQL & vbTab & ", [NewGradeID] = " & .NewGradeID
                ' InvariantCulture is needed here for the same reason as in the insert: the
                ' decimal separator stays a period.
                sSQL = sSQL & vbTab & ", [SOHQty] = " & .SOHQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & vbTab & ", [SOHRegradeQty] = " & .SOHRegradeQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & vbTab & ", [BinLocationID] = " & .BinLocationID
                sSQL = sSQL & vbTab & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & vbTab & ", [PackageID] = " & .PackageID
                sSQL = sSQL & vbNewLine
                sSQL = sSQL & vbTab & " WHERE " & vbNewLine
                sSQL = sSQL & vbTab & " [ID] " & vbNewLine
                sSQL = sSQL & vbTab & " = " & .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only the object's ID is used. All other fields are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Delete_StockRegradeLine(ByVal typStockRegradeLine As cls_StockRegradeLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = vbTab & " DELETE [StockRegradeLine] " & vbNewLine
            sSQL = sSQL & vbTab & " WHERE " & vbNewLine
            sSQL = sSQL & vbTab & " [ID] = " & typStockRegradeLine.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The column list matches the columns that Populate_StockRegradeLine reads when iLineNumber is
    ''' 0.
    ''' </summary>
    Public Shared Function GetSQL_StockRegradeLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = vbTab & " SELECT " & vbNewLine
            sSQL = sSQL & vbTab & "  [ID] " & vbNewLine
            sSQL = sSQL & vbTab & ", [RegradeID] " & vbNewLine
            sSQL = sSQL & vbTab & ", [LineNumber] " & vbNewLine
            sSQL = sSQL & vbTab & ", [PrincipalID] " & vbNewLine
            sSQL = sSQL & vbTab & ", [ProductID] " & vbNewLine
            sSQL = sSQL & vbTab & ", [Serial_Batch] " & vbNewLine
            sSQL = sSQL & vbTab & ", [MfgDate] " & vbNewLine
            sSQL = sSQL & vbTab & ", [UseByDate] " & vbNewLine
            sSQL = sSQL & vbTab & ", [OldGradeID] " & vbNewLine
            sSQL = sSQL & vbTab & ", [NewGradeID] " & vbNewLine
            sSQL = sSQL & vbTab & ", [SOHQty] " & vbNewLine
            sSQL = sSQL & vbTab & ", [SOHRegradeQty] " & vbNewLine
            sSQL = sSQL & vbTab & ", [BinLocationID] " & vbNewLine
            sSQL = sSQL & vbTab & ", [Notes] " & vbNewLine
            sSQL = sSQL & vbTab & ", [PackageID] " & vbNewLine
            sSQL = sSQL & vbTab & " FROM [StockRegradeLine] " & vbNewLine
            ' sCondition is appended directly after FROM, so it must include its own WHERE or
            ' ORDER BY keywords. An empty sCondition selects every row in the table.
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Get Functions"

    ''' <summary>
    ''' Returns all lines of one regrade. The list is empty when no rows match or an error occurs.
    ''' </summary>
    Public Shared Function GetStockRegradeLines(ByVal lRegradeID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_StockRegradeLine)
        Dim typStockRegradeLines As New List(Of cls_StockRegradeLine)
        Try
            ' The WHERE clause is built from the numeric ID, so no quoting is needed.
            Dim sSQL As String = GetSQL_StockRegradeLine(typConnection, "WHERE RegradeID = " & lRegradeID)
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty returns one of three states. True, meaning no rows, matches no Case
            ' and leaves the list empty. Error is reported using the connector's stored exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case DBConnector.TrueFalseErrorType.False
                    Dim dtvView As DataView = New DataView(dstData.Tables(0))
                    For iLineCount As Integer = 0 To dtvView.Count - 1
                        ' iLineNumber is left at 0, so each object keeps its database ID,
                        ' RegradeID and LineNumber. Rows are added in the view's order.
                        typStockRegradeLines.Add(clsStockRegradeLine.Populate_StockRegradeLine(dtvView, typConnection, iLineCount))
                    Next
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStockRegradeLines
    End Function

    ''' <summary>
    ''' Same as the overload above, but the caller passes the full clause, keyword included. For
    ''' example, "WHERE ProductID = 5".
    ''' </summary>
    Public Shared Function GetStockRegradeLines(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_StockRegradeLine)
        Dim typStockRegradeLines As New List(Of cls_StockRegradeLine)
        Try
            Dim sSQL As String = GetSQL_StockRegradeLine(typConnection, sSearchClause)
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case DBConnector.TrueFalseErrorType.False
                    Dim dtvView As DataView = New DataView(dstData.Tables(0))
                    For iLineCount As Integer = 0 To dtvView.Count - 1
                        typStockRegradeLines.Add(clsStockRegradeLine.Populate_StockRegradeLine(dtvView, typConnection, iLineCount))
                    Next
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typStockRegradeLines
    End Function


#End Region

End Class
