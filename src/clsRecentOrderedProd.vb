''' <summary>
''' Reads and writes rows of WMS_RecentOrderedProd, where each row pairs a ProductID with a
''' WarehouseID under its own ID. The GetSQL_ builders return SQL text. Insert and Update run that
''' text directly through ExecSQL, with no transaction of their own. Reads fetch a DataSet, and
''' Populate_WMS_RecentOrderedProd converts one chosen row of it; GetRecentlyOrderedProducts calls
''' it once per row index to collect a warehouse's rows. DeleteProducts removes a set of products
''' from one warehouse in a single IN statement.
''' </summary>
Public Class clsRecentOrderedProd
#Region "Populate Functions"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Populate_WMS_RecentOrderedProd function will get a WMS_RecentOrderedProd data type
    ''' </summary>
    ''' <param name="dtsDataset">Dataset</param>
    ''' <param name="typConnection">clsConnectionVars</param>
    ''' <param name="lRow">Long</param>
    ''' <returns>cls_WMS_RecentOrderedProd</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Populate_WMS_RecentOrderedProd(ByVal dtsDataset As DataSet,
                                                          ByVal typConnection As clsConnectionVars,
                                                          Optional ByVal lRow As Long = 0) As cls_WMS_RecentOrderedProd

        ' This default object is returned unchanged when the dataset is empty or reports an error.
        Dim typWMS_RecentOrderedProd As New cls_WMS_RecentOrderedProd
        Try

            Dim tecError As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case tecError
                Case DBConnector.TrueFalseErrorType.False

                    ' lRow picks the row, and CInt narrows it to an index. An index past the last
                    ' row throws, and the catch returns the default object.
                    Dim objRow As DataRow = dtsDataset.Tables(0).Rows(CInt(lRow))


                    ' Fields are set in order, so if a later column is DBNull the returned object
                    ' keeps the earlier values. For example, a null WarehouseID leaves ID and
                    ' ProductID filled.
                    typWMS_RecentOrderedProd.ID = CLng(objRow.Item("ID"))
                    typWMS_RecentOrderedProd.ProductID = CLng(objRow.Item("ProductID"))
                    typWMS_RecentOrderedProd.WarehouseID = CLng(objRow.Item("WarehouseID"))

                    objRow = Nothing
                ' When DatasetIsEmpty returns -1, the connector's stored exception is reported and
                ' the default object is returned.
                Case -1
                    typConnection.chlHandler.Err_Handler _
                       (System.Reflection.MethodBase.GetCurrentMethod().Name,
                       typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try
        Return typWMS_RecentOrderedProd

    End Function
#End Region

    ''' <summary>
    ''' Executes a single UPDATE through ExecSQL and reports the connector's stored exception when
    ''' it returns False. The stored exception is not cleared afterwards.
    ''' </summary>
    Public Shared Function UpdateWMS_RecentOrderedProd(ByVal typWMS_RecentOrderedProd As cls_WMS_RecentOrderedProd,
                                                       ByVal typConnection As clsConnectionVars) As Boolean

        Dim bStatus As Boolean = False
        Dim strSQL As String

        Try
            strSQL = ""

            strSQL = GetSQL_Update_WMS_RecentOrderedProd(typWMS_RecentOrderedProd, typConnection)

            ' Execute SQL
            bStatus = typConnection.dbcConnector.ExecSQL(strSQL)

            ' If action failed, set error message
            If bStatus = False Then
                typConnection.chlHandler.Err_Handler _
                    (System.Reflection.MethodBase.GetCurrentMethod().Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return bStatus
    End Function

    ''' <summary>
    ''' Same single-statement pattern as the update, with the INSERT text from
    ''' GetSQL_Insert_WMS_RecentOrderedProd.
    ''' </summary>
    Public Shared Function InsertWMS_RecentOrderedProd(ByVal typWMS_RecentOrderedProd As cls_WMS_RecentOrderedProd,
                                                       ByVal typConnection As clsConnectionVars) As Boolean

        Dim bStatus As Boolean = False
        Dim strSQL As String

        Try
            strSQL = ""

            strSQL = GetSQL_Insert_WMS_RecentOrderedProd(typWMS_RecentOrderedProd, typConnection)
            ' Execute SQL
            bStatus = typConnection.dbcConnector.ExecSQL(strSQL)

            ' If action failed, set error message
            If bStatus = False Then
                typConnection.chlHandler.Err_Handler _
                    (System.Reflection.MethodBase.GetCurrentMethod().Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return bStatus
    End Function

#Region "SQL Statements"

    ''' <summary>
    ''' ID is left out of the INSERT; only ProductID and WarehouseID are written, as unquoted
    ''' numbers.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_RecentOrderedProd(ByVal typWMS_RecentOrderedProd As cls_WMS_RecentOrderedProd,
                                                               ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            Dim typData As cls_WMS_RecentOrderedProd = typWMS_RecentOrderedProd

            strSQL = " INSERT INTO [WMS_RecentOrderedProd] "
            strSQL &= " ( "
            strSQL &= "  [ProductID] "
            strSQL &= ", [WarehouseID] "
            strSQL &= " ) "
            strSQL &= " VALUES "
            strSQL &= " ( "
            strSQL &= "  " & typData.ProductID
            strSQL &= ", " & typData.WarehouseID
            strSQL &= " ) "

            typData = Nothing

        Catch Exp As Exception
            ' On failure the caller receives an EXEC LogCriticalError call naming this function,
            ' in place of the INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Overwrites ProductID and WarehouseID on the row whose ID matches typData.ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_RecentOrderedProd(ByVal typWMS_RecentOrderedProd As cls_WMS_RecentOrderedProd,
                                                               ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            Dim typData As cls_WMS_RecentOrderedProd = typWMS_RecentOrderedProd

            strSQL = " UPDATE [WMS_RecentOrderedProd] "
            strSQL &= " SET "
            strSQL &= "  [ProductID] = " & typData.ProductID
            strSQL &= ", [WarehouseID] = " & typData.WarehouseID
            strSQL &= " WHERE "
            strSQL &= " [ID] "
            strSQL &= " = "
            strSQL &= typData.ID

            typData = Nothing

        Catch Exp As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE matched only by the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_RecentOrderedProd(ByVal typWMS_RecentOrderedProd As cls_WMS_RecentOrderedProd,
                                                               ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [WMS_RecentOrderedProd] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typWMS_RecentOrderedProd.ID

        Catch Exp As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause's trailing space; an empty condition
    ''' reads the whole table.
    ''' </summary>
    Public Shared Function GetSQL_WMS_RecentOrderedProd(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [ProductID] "
            strSQL &= ", [WarehouseID] "
            strSQL &= " FROM [WMS_RecentOrderedProd] "
            strSQL &= sCondition

        Catch Exp As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

#End Region

#Region "GetWMS_RecentOrderedProd Collection Functions"

    Public Shared Function GetWMS_RecentOrderedProd(ByVal lWMS_RecentOrderedProdID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_RecentOrderedProd
        Dim typWMS_RecentOrderedProd As New cls_WMS_RecentOrderedProd
        Try
            ' Turns the ID into a WHERE clause for the string overload below.
            typWMS_RecentOrderedProd = GetWMS_RecentOrderedProd(" WHERE [ID] = " & lWMS_RecentOrderedProdID, typConnection)
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try
        Return typWMS_RecentOrderedProd
    End Function

    Public Shared Function GetWMS_RecentOrderedProd(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_RecentOrderedProd
        Dim typWMS_RecentOrderedProd As New cls_WMS_RecentOrderedProd
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_RecentOrderedProd(typConnection, sSearchClause)
            ' Populate is called without a row index, so only row 0 is converted and any further
            ' matches are ignored.
            typWMS_RecentOrderedProd = Populate_WMS_RecentOrderedProd(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try
        Return typWMS_RecentOrderedProd
    End Function

#End Region

    Public Shared Function GetRecentlyOrderedProducts(ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_RecentOrderedProd)
        Dim typWMS_RecentOrderedProds As New List(Of cls_WMS_RecentOrderedProd)

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            ' The condition needs no leading space, because the builder's FROM clause already ends
            ' with one.
            sSQL = clsRecentOrderedProd.GetSQL_WMS_RecentOrderedProd(typConnection, "WHERE WarehouseID = " & lWarehouseID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only the Error result returns early. An empty result falls through to the loop,
            ' which runs zero times when the first table has no rows.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler _
                    (System.Reflection.MethodBase.GetCurrentMethod().Name,
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return typWMS_RecentOrderedProds
            End If

            Dim iRow As Integer
            ' Each index is passed to Populate, which converts just that row; three rows give
            ' indexes 0, 1 and 2 in order.
            For iRow = 0 To dtsDataset.Tables(0).Rows.Count - 1
                typWMS_RecentOrderedProds.Add(Populate_WMS_RecentOrderedProd(dtsDataset, typConnection, iRow))
            Next iRow

        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return typWMS_RecentOrderedProds
    End Function

    ''' <summary>
    ''' Returns True when the list is empty, without touching the database; otherwise the result is
    ''' ExecSQL's result. For products 4 and 9 in warehouse 2, the statement is "DELETE FROM
    ''' WMS_RecentOrderedProd WHERE WarehouseID = 2 AND ProductID IN(4, 9)".
    ''' </summary>
    Public Shared Function DeleteProducts(ByVal lstProducts As List(Of Long), ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bStatus As Boolean
        Dim sSQL As String

        Try
            sSQL = ""
            If lstProducts.Count = 0 Then Return True

            sSQL = "DELETE FROM WMS_RecentOrderedProd WHERE WarehouseID = " & lWarehouseID & " AND ProductID IN("
            For Each lProduct As Long In lstProducts
                ' A separator is written before each value except the first one written after
                ' the opening bracket.
                If Not sSQL.EndsWith("(") Then
                    sSQL &= ", "
                End If

                sSQL &= lProduct
            Next
            ' Closes the IN list once all values have been written.
            sSQL &= ")"

            bStatus = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod().Name, Exp, MsgBoxStyle.Critical)
        End Try

        ' bStatus is uninitialised, so it is False when an exception skipped ExecSQL.
        Return bStatus
    End Function
End Class
