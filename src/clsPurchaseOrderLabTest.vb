Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports DBConnector.clsDBConnector
Imports ProjectGlobes.Globals

Public Class clsPurchaseOrderLabTest
    ''' <summary>
    ''' Fills a cls_PurchaseOrderLabTest from a row of a DataView
    ''' </summary>
    ''' <param name="dtvLines">DataView</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <param name="iRow">Integer - the row to read</param>
    ''' <returns>cls_PurchaseOrderLabTest</returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_PurchaseOrderLabTest(ByVal dtvLines As DataView, _
    ByVal typConnection As clsConnectionVars, _
    Optional ByVal iRow As Integer = 0) As cls_PurchaseOrderLabTest
        Dim dtrLine As DataRowView
        Dim typPopulate As New cls_PurchaseOrderLabTest
        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' Exit Try skips to the Return, so a missing view or table yields a blank record
                ' after logging.
                Exit Try
            End If

            ' With no row at iRow, such as when a search matches nothing, this throws and the
            ' blank record is returned after logging.
            dtrLine = dtvLines.Item(iRow)

            With dtrLine
                ' Every column but Notes is converted straight from the row, so a DBNull there
                ' throws; the catch logs it and the record comes back filled only up to that
                ' column.
                typPopulate.ID = .Item("ID") 'Int64
                typPopulate.PurchaseOrderLineID = .Item("PurchaseOrderLineID") 'Int64
                typPopulate.TestID = .Item("TestID") 'Int64
                typPopulate.QtyOrdered = .Item("QtyOrdered") 'Double
                typPopulate.UnitCost = .Item("UnitCost") 'Double
                typPopulate.ExtCost = .Item("ExtCost") 'Double
                typPopulate.TaxAmount = .Item("TaxAmount") 'Double
                typPopulate.TaxID = .Item("TaxID") 'Int64
                typPopulate.PurchaseCategoryID = .Item("PurchaseCategoryID") 'Int64
                ' ToString turns a DBNull in Notes into an empty string.
                typPopulate.Notes = .Item("Notes").ToString 'String
                typPopulate.LineTotal = .Item("LineTotal") 'Double
                typPopulate.ManualPrice = .Item("ManualPrice") 'Integer
                typPopulate.QtyReceived = .Item("QtyReceived") 'Double
                typPopulate.QtyBackOrder = .Item("QtyBackOrder") 'Double
            End With 'dtrLine

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typPopulate
    End Function

    ''' <summary>
    ''' Updates a PurchaseOrderLabTest row
    ''' </summary>
    ''' <param name="typPurchaseOrderLabTest">cls_PurchaseOrderLabTest</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>True / False</returns>
    ''' <remarks>This function updates the PurchaseOrderLabTest</remarks>
    Public Shared Function UpdatePurchaseOrderLabTest(ByVal typPurchaseOrderLabTest As cls_PurchaseOrderLabTest, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_PurchaseOrderLabTest(typPurchaseOrderLabTest, typConnection)
            bOK = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Inserts a PurchaseOrderLabTest row
    ''' </summary>
    ''' <param name="typPurchaseOrderLabTest">cls_PurchaseOrderLabTest</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>True / False</returns>
    ''' <remarks>This function inserts the PurchaseOrderLabTest</remarks>
    Public Shared Function InsertPurchaseOrderLabTest(ByVal typPurchaseOrderLabTest As cls_PurchaseOrderLabTest, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_PurchaseOrderLabTest(typPurchaseOrderLabTest, typConnection)
            bOK = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bOK Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bOK
    End Function

    ''' <summary>
    ''' Builds the INSERT statement for a PurchaseOrderLabTest
    ''' </summary>
    ''' <param name="typPurchaseOrderLabTest">cls_PurchaseOrderLabTest</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>String (A SQL Statement)</returns>
    ''' <remarks>This function extracts the Insert for a PurchaseOrderLabTest</remarks>
    Public Shared Function GetSQL_Insert_PurchaseOrderLabTest(ByVal typPurchaseOrderLabTest As cls_PurchaseOrderLabTest, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typPurchaseOrderLabTest

                ' ID is left out here; the column list and the VALUES list below must stay in the
                ' same order, one value per column.
                sReturn = " INSERT INTO [PurchaseOrderLabTest] "
                sReturn &= " ( "
                sReturn &= "  [PurchaseOrderLineID] "
                sReturn &= ", [TestID] "
                sReturn &= ", [QtyOrdered] "
                sReturn &= ", [UnitCost] "
                sReturn &= ", [ExtCost] "
                sReturn &= ", [TaxAmount] "
                sReturn &= ", [TaxID] "
                sReturn &= ", [PurchaseCategoryID] "
                sReturn &= ", [Notes] "
                sReturn &= ", [LineTotal] "
                sReturn &= ", [ManualPrice] "
                sReturn &= ", [QtyReceived] "
                sReturn &= ", [QtyBackOrder] "
                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                ' Numbers are concatenated as text in the current culture, so the statement is
                ' only valid where that culture writes decimals with a point.
                sReturn &= "  " & .PurchaseOrderLineID ' [PurchaseOrderLineID] - Int64
                sReturn &= ", " & .TestID ' [TestID] - Int64
                sReturn &= ", " & .QtyOrdered ' [QtyOrdered] - Double
                sReturn &= ", " & .UnitCost ' [UnitCost] - Double
                sReturn &= ", " & .ExtCost ' [ExtCost] - Double
                sReturn &= ", " & .TaxAmount ' [TaxAmount] - Double
                sReturn &= ", " & .TaxID ' [TaxID] - Int64
                sReturn &= ", " & .PurchaseCategoryID ' [PurchaseCategoryID] - Int64
                ' Notes is the only value passed through Str2SQL; every other value goes in as a
                ' bare numeric literal.
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Notes) ' [Notes] - Text
                sReturn &= ", " & .LineTotal ' [LineTotal] - Double
                sReturn &= ", " & .ManualPrice ' [ManualPrice] - Integer
                sReturn &= ", " & .QtyReceived ' [QtyReceived] - Double
                sReturn &= ", " & .QtyBackOrder ' [QtyBackOrder] - Double
                sReturn &= " ) "

            End With 'typPurchaseOrderLabTest
        Catch ex As Exception
            ' On failure the caller gets a runnable logging statement naming this method instead
            ' of a half-built INSERT, and executes that in place of the write.
            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Builds the UPDATE statement for a PurchaseOrderLabTest
    ''' </summary>
    ''' <param name="typPurchaseOrderLabTest">cls_PurchaseOrderLabTest</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>String (A SQL Statement)</returns>
    ''' <remarks>This function extracts the Update for a PurchaseOrderLabTest</remarks>
    Public Shared Function GetSQL_Update_PurchaseOrderLabTest(ByVal typPurchaseOrderLabTest As cls_PurchaseOrderLabTest, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            With typPurchaseOrderLabTest

                sReturn = " UPDATE [PurchaseOrderLabTest] "
                sReturn &= " SET "
                sReturn &= "  [PurchaseOrderLineID] = " & .PurchaseOrderLineID ' [PurchaseOrderLineID] - Int64
                sReturn &= ", [TestID] = " & .TestID ' [TestID] - Int64
                sReturn &= ", [QtyOrdered] = " & .QtyOrdered ' [QtyOrdered] - Double
                sReturn &= ", [UnitCost] = " & .UnitCost ' [UnitCost] - Double
                sReturn &= ", [ExtCost] = " & .ExtCost ' [ExtCost] - Double
                sReturn &= ", [TaxAmount] = " & .TaxAmount ' [TaxAmount] - Double
                sReturn &= ", [TaxID] = " & .TaxID ' [TaxID] - Int64
                sReturn &= ", [PurchaseCategoryID] = " & .PurchaseCategoryID ' [PurchaseCategoryID] - Int64
                sReturn &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) ' [Notes] - Text
                sReturn &= ", [LineTotal] = " & .LineTotal ' [LineTotal] - Double
                sReturn &= ", [ManualPrice] = " & .ManualPrice ' [ManualPrice] - Integer
                sReturn &= ", [QtyReceived] = " & .QtyReceived ' [QtyReceived] - Double
                sReturn &= ", [QtyBackOrder] = " & .QtyBackOrder ' [QtyBackOrder] - Double
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                ' Only the row whose ID equals the record's ID is changed; every other column of
                ' that row is overwritten.
                sReturn &= .ID

            End With 'typPurchaseOrderLabTest
        Catch ex As Exception
            ' As with the insert, a failure returns the logging statement, so the caller runs it
            ' in place of the UPDATE.
            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Builds the DELETE statement for all lab tests of a purchase order
    ''' </summary>
    ''' <param name="lPurchaseOrderID">Long</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>String (A SQL Statement)</returns>
    ''' <remarks>This function extracts the Delete for the lab tests of a Purchase Order</remarks>
    Public Shared Function GetSQL_Delete_PurchaseOrderLabTest(ByVal lPurchaseOrderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""
        Try
            ' Removes the tests of every line of the purchase order, not of a single line.
            sReturn = " DELETE [PurchaseOrderLabTest] "
            sReturn &= " WHERE "
            sReturn &= " [PurchaseOrderLineID] IN (SELECT ID FROM PurchaseOrderLine WHERE PurchaseOrderID = " & lPurchaseOrderID & ")"

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sReturn
    End Function
    ''' <summary>
    ''' Builds the SELECT statement for PurchaseOrderLabTest rows
    ''' </summary>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <param name="sCondition">String - Must put the "Where Clause" in this string
    ''' ie: "WHERE ID = " & lID
    ''' </param>
    ''' <returns>String (A SQL Statement) </returns>
    ''' <remarks>This function extracts the SQL statement to get a PurchaseOrderLabTest row</remarks>
    Public Shared Function GetSQL_PurchaseOrderLabTest(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sReturn As String = ""
        Try
            sReturn = " SELECT "
            sReturn &= "  [ID] "
            sReturn &= ", [PurchaseOrderLineID] "
            sReturn &= ", [TestID] "
            sReturn &= ", [QtyOrdered] "
            sReturn &= ", [UnitCost] "
            sReturn &= ", [ExtCost] "
            sReturn &= ", [TaxAmount] "
            sReturn &= ", [TaxID] "
            sReturn &= ", [PurchaseCategoryID] "
            sReturn &= ", [Notes] "
            sReturn &= ", [LineTotal] "
            sReturn &= ", [ManualPrice] "
            sReturn &= ", [QtyReceived] "
            sReturn &= ", [QtyBackOrder] "
            sReturn &= " FROM [PurchaseOrderLabTest] "
            ' The condition is appended verbatim and must begin with WHERE; an empty condition
            ' selects every row in the table.
            sReturn &= sCondition

        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Gets a PurchaseOrderLabTest by its ID
    ''' </summary>
    ''' <param name="lPurchaseOrderLabTestID">Long</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>cls_PurchaseOrderLabTest</returns>
    ''' <remarks>This function returns a PurchaseOrderLabTest for a given ID</remarks>
    Public Shared Function GetPurchaseOrderLabTest(ByVal lPurchaseOrderLabTestID As Long, ByVal typConnection As clsConnectionVars) As cls_PurchaseOrderLabTest
        Dim typNewPurchaseOrderLabTest As New cls_PurchaseOrderLabTest
        Try
            ' The leading space keeps WHERE apart from the table name in the built SELECT.
            typNewPurchaseOrderLabTest = GetPurchaseOrderLabTest(" WHERE [ID] = " & lPurchaseOrderLabTestID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typNewPurchaseOrderLabTest
    End Function

    ''' <summary>
    ''' Gets a PurchaseOrderLabTest for a given search clause
    ''' </summary>
    ''' <param name="sSearchClause">String - This should give a WHERE Clause</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>cls_PurchaseOrderLabTest</returns>
    ''' <remarks>Returns a PurchaseOrderLabTest for a given search clause</remarks>
    Public Shared Function GetPurchaseOrderLabTest(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PurchaseOrderLabTest
        Dim typNewPurchaseOrderLabTest As New cls_PurchaseOrderLabTest
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PurchaseOrderLabTest(typConnection, sSearchClause)
            ' Only the first row of the result is read, so a clause matching several rows returns
            ' just one of them.
            typNewPurchaseOrderLabTest = Populate_PurchaseOrderLabTest(typConnection.dbcConnector.GetDataView(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typNewPurchaseOrderLabTest
    End Function

    ''' <summary>
    ''' Inserts all lab tests of a purchase order line within the transaction
    ''' </summary>
    ''' <param name="typPurchaseOrder">cls_PurchaseOrder</param>
    ''' <param name="typLine">cls_PurchaseOrderLine</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>True / False</returns>
    ''' <remarks></remarks>
    Public Shared Function SavePurchaseOrderLabTests(ByVal typPurchaseOrder As cls_PurchaseOrder, ByVal typLine As cls_PurchaseOrderLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOk As Boolean
        Try
            Dim sSQL As String = ""

            ' An empty list returns True without sending anything through the transaction.
            If typLine.PurchaseOrderLabTest.Count = 0 Then Return True

            ' Tests are only ever inserted here, never updated or removed, so each call adds a
            ' full set of rows for the line.
            For X As Integer = 0 To typLine.PurchaseOrderLabTest.Count - 1
                ' Each test is inserted with its own PurchaseOrderLineID, not typLine's, so every
                ' test record must already carry the ID of this line before the call.
                sSQL = GetSQL_Insert_PurchaseOrderLabTest(typLine.PurchaseOrderLabTest(X), typConnection)
                ' Each insert runs through ExecTransaction; this method neither commits nor rolls
                ' back, and rows inserted before a failure stay pending in that transaction.
                bOk = typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not bOk Then Exit For
            Next 'X

            ' True only when every insert succeeded; the loop stops at the first failed insert.
            Return bOk

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns all lines that have at least 1 Lab Test
    ''' </summary>
    ''' <param name="lPurchaseOrderID">Long</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <returns>DataView</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPurchaseOrderLabTestLines(ByVal lPurchaseOrderID As Long, _
    ByVal typConnection As clsConnectionVars) As DataView
        ' On failure this view is returned as it is, with no table attached.
        Dim dtv As New DataView
        Try
            Dim sSQL As String = ""
            ' The SELECT comes from the grid definition named grdPurchaseOrder_LabTest, with
            ' %LangID% replaced by the current language ID.
            sSQL = clsGridInfo.GetSQLStatement("WHERE Name = 'grdPurchaseOrder_LabTest'", typConnection).SQL_Statement.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)
            ' %PurchaseOrderID% in that grid SQL is replaced with the order ID passed in.
            sSQL = sSQL.Replace("%PurchaseOrderID%", lPurchaseOrderID)
            Dim typDS As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only an Err result counts as failure; an empty result still yields a view over its
            ' first table.
            If typConnection.dbcConnector.DatasetIsEmpty(typDS) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            Else
                dtv = New DataView(typDS.Tables(0))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return dtv 'LabTest lines from PurchaseOrder
    End Function

End Class
