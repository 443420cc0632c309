' Reads, writes and lists rows of the ProductBinClass table, each row linking a product, a unit of
' measure and a bin class with a quantity. The GetSQL_ functions only build SQL text. The Insert
' and Update functions pass that text to the connection's connector and report success as a
' Boolean. The Get functions run a SELECT and hand the result to a Populate_ProductBinClass
' overload. Each public function catches its own exceptions, passes them to the connection's
' handler and returns a default (a blank object, empty list or view, False, or an error-logging
' statement) instead of rethrowing.
Imports CentralHandlerLibrary.Handler
Imports icsSync

''' <summary>
''' This class contains the properties and methods for retrieving a Product Bin Class.
''' </summary>
Public Class clsProductBinClass

    ''' <summary>
    ''' Fills one object from row lRow of the dataset's first table. If the emptiness check itself
    ''' errors, the error is reported and a blank object is returned, the same as for an empty
    ''' dataset.
    ''' </summary>
    Public Shared Function Populate_ProductBinClass(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_ProductBinClass
        Dim typProductBinClass As New cls_ProductBinClass
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return New cls_ProductBinClass
                Case DBConnector.TrueFalseErrorType.True
                    Return New cls_ProductBinClass
            End Select

            ' lRow is not range-checked here. With two rows and lRow = 2 the Rows lookup throws,
            ' the handler is called and the untouched blank object is returned.
            With dtsDataset.Tables(0).Rows(lRow)
                ' Columns are assigned through implicit conversion, so a DBNull value throws and
                ' is caught below rather than becoming zero.
                typProductBinClass.ID = .Item("ID")
                typProductBinClass.ProductID = .Item("ProductID")
                typProductBinClass.UOMID = .Item("UOMID")
                typProductBinClass.BinClassID = .Item("BinClassID")
                typProductBinClass.Qty = .Item("Qty")
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProductBinClass
    End Function

    ''' <summary>
    ''' This is the lenient overload. A Nothing table, or a row index at or past the row count,
    ''' returns a blank object without reporting anything. Each column is read through Val on its
    ''' text, so DBNull gives 0 instead of throwing.
    ''' </summary>
    Public Shared Function Populate_ProductBinClass(ByVal dtlTable As DataTable, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_ProductBinClass
        Dim typProductBinClass As New cls_ProductBinClass
        Dim dtrRow As DataRow
        Try
            If Not IsNothing(dtlTable) AndAlso lRow < dtlTable.Rows.Count Then
                ' Fields go into a temporary object that is assigned only at the end, so an
                ' exception partway through returns a blank object rather than a half-filled one.
                Dim typTemp As New cls_ProductBinClass
                dtrRow = dtlTable.Rows(lRow)
                With dtrRow
                    ' Val reads only leading numeric characters: "12abc" gives 12 and an empty
                    ' string gives 0.
                    typTemp.ID = Val(.Item("ID").ToString)
                    typTemp.ProductID = Val(.Item("ProductID").ToString)
                    typTemp.UOMID = Val(.Item("UOMID").ToString)
                    typTemp.BinClassID = Val(.Item("BinClassID").ToString)
                    ' Qty is turned into text with invariant culture because Val only recognises a
                    ' period as the decimal point. 2.5 therefore stays 2.5 rather than becoming
                    ' "2,5" and reading as 2 under a comma culture.
                    typTemp.Qty = Val(Convert.ToString(.Item("Qty"), System.Globalization.CultureInfo.InvariantCulture))
                End With
                typProductBinClass = typTemp
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProductBinClass
    End Function

    ''' <summary>
    ''' Builds the list from every row of the view's underlying Table, not from the view's filtered
    ''' or sorted rows. It keeps only rows whose UOMID and BinClassID are both positive. When
    ''' lProductID is positive, that value overwrites ProductID on each kept row.
    ''' </summary>
    Public Shared Function Populate_ProductBinClass(ByVal dtvDataview As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lProductID As Long = 0) As List(Of cls_ProductBinClass)
        Dim lstProductBinClass As New List(Of cls_ProductBinClass)
        Dim typProductBinClass As cls_ProductBinClass
        Try
            Dim lstTemp As New List(Of cls_ProductBinClass)
            With dtvDataview
                If Not IsNothing(.Table) Then
                    ' AcceptChanges removes rows marked Deleted, whose values cannot be read, and
                    ' commits added or edited rows. It also clears the table's RowState tracking
                    ' for any later caller.
                    .Table.AcceptChanges()

                    For lCount = 0 To .Table.Rows.Count - 1
                        ' Each row goes through the DataTable overload, so an unreadable row comes
                        ' back with zero IDs and is dropped by the test below.
                        typProductBinClass = Populate_ProductBinClass(.Table, typConnection, lCount)
                        With typProductBinClass
                            ' For example, a row with UOMID 3 and BinClassID 0 is skipped.
                            If .UOMID > 0 AndAlso .BinClassID > 0 Then
                                If lProductID > 0 Then
                                    .ProductID = lProductID
                                End If
                                lstTemp.Add(typProductBinClass)
                            End If
                        End With
                    Next

                    ' The result is swapped in only after the whole loop, so an exception mid-loop
                    ' returns an empty list rather than a partial one.
                    lstProductBinClass = lstTemp
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstProductBinClass
    End Function

    ''' <summary>
    ''' Executes the statement from GetSQL_Update_ProductBinClass. When ExecSQL returns False, the
    ''' connector's last error exception is reported, and that False is returned.
    ''' </summary>
    Public Shared Function UpdateProductBinClass(ByVal typProductBinClass As cls_ProductBinClass, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_ProductBinClass(typProductBinClass, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds an INSERT of every field except ID. A non-empty sAutoProductID is written verbatim in
    ''' place of the object's ProductID, so it can be any SQL expression text.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ProductBinClass(ByVal typProductBinClass As cls_ProductBinClass, ByVal sAutoProductID As String, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typProductBinClass
                strSQL = " INSERT INTO [ProductBinClass] "
                strSQL &= " ( "
                strSQL &= "  [ProductID] "
                strSQL &= ", [UOMID] "
                strSQL &= ", [BinClassID] "
                strSQL &= ", [Qty] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' With an empty sAutoProductID and ProductID 42, the value list starts with 42.
                If sAutoProductID = "" Then
                    strSQL &= "  " & .ProductID
                Else
                    strSQL &= "  " & sAutoProductID
                End If
                strSQL &= ", " & .UOMID
                strSQL &= ", " & .BinClassID
                ' Invariant culture writes 1.5 as "1.5". A comma form would split into two values
                ' in the VALUES list.
                strSQL &= ", " & .Qty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is an EXEC of LogCriticalError naming this method, so a
            ' caller that runs the result logs the error instead of running a partial statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Passes an empty sAutoProductID, so the object's own ProductID is inserted.
    ''' </summary>
    Public Shared Function InsertProductBinClass(ByVal typProductBinClass As cls_ProductBinClass, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_ProductBinClass(typProductBinClass, "", typConnection)
            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                bRet = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Rewrites all four data columns of the row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_ProductBinClass(ByVal typProductBinClass As cls_ProductBinClass, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typProductBinClass
                strSQL = " UPDATE [ProductBinClass] "
                strSQL &= " SET "
                strSQL &= "  [ProductID] = " & .ProductID
                strSQL &= ", [UOMID] = " & .UOMID
                strSQL &= ", [BinClassID] = " & .BinClassID
                strSQL &= ", [Qty] = " & .Qty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Removes every bin class row of the product, not one row by ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ProductBinClass(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [ProductBinClass] "
            strSQL &= " WHERE "
            strSQL &= " [ProductID] = " & lProductID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended as written directly after FROM. It must therefore bring its own
    ''' leading space and keyword, for example " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_ProductBinClass(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [UOMID] "
            strSQL &= ", [BinClassID] "
            strSQL &= ", [Qty] "
            strSQL &= " FROM [ProductBinClass] "
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' When no row matches, the dataset overload returns a blank object.
    ''' </summary>
    Public Shared Function GetProductBinClass(ByVal lProductBinClassID As Long, ByVal typConnection As clsConnectionVars) As cls_ProductBinClass
        Dim typProductBinClass As New cls_ProductBinClass
        Try
            typProductBinClass = GetProductBinClass(" WHERE [ID] = " & lProductBinClassID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProductBinClass
    End Function

    ''' <summary>
    ''' Only the first row of the result is read, so extra matches are ignored.
    ''' </summary>
    Public Shared Function GetProductBinClass(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ProductBinClass
        Dim typProductBinClass As New cls_ProductBinClass
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_ProductBinClass(typConnection, sSearchClause)
            typProductBinClass = Populate_ProductBinClass(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProductBinClass
    End Function

    ''' <summary>
    ''' The inner join leaves out any ProductBinClass row with no matching WMS_BinClass row. It adds
    ''' BinClassCode and BinClassDesc beside the table's own columns; Populate_ProductBinClass
    ''' ignores these because it reads only the five table columns.
    ''' </summary>
    Public Shared Function GetProductBinClass_Dataview(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvDataview As New DataView
        Try
            Dim strSQL As String = ""
            strSQL = "SELECT " & vbNewLine
            strSQL &= "   PBC.* " & vbNewLine
            strSQL &= "   , BC.Code AS BinClassCode " & vbNewLine
            strSQL &= "   , BC.Description AS BinClassDesc " & vbNewLine
            strSQL &= " FROM " & vbNewLine
            strSQL &= "   ProductBinClass PBC " & vbNewLine
            strSQL &= "   INNER JOIN WMS_BinClass BC ON (PBC.BinClassID = BC.ID AND ProductID = " & lProductID & ") "

            dtvDataview = typConnection.dbcConnector.GetDataView(strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtvDataview
    End Function

End Class

<cls_Sync.Table("ProductBinClass", IsSync:=True, SyncType:="lantaviaSync.cls_Sync")>
Public Class cls_ProductBinClass
    Inherits cls_Sync
    ''' <summary>
    ''' ID is excluded from synchronisation. The three link fields are marked for GUID lookup in the
    ''' table named on each, and Qty is synchronised as a plain value.
    ''' </summary>
    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")> Public ProductID As Long
    <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.UNIT_OF_MEASURE")> Public UOMID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_BinClass", GUIDLookup:=True, GUIDLookupTable:="WMS_BinClass")> Public BinClassID As Long
    <Field(Sync:=True)> Public Qty As Decimal
End Class
