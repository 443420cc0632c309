''' <summary>
''' Maps rows of the PurchaseRequestToOrderLine table to and from cls_PurchaseRequestToOrderLine
''' objects by building SQL text and running it through the connection's dbcConnector. The GetSQL_
''' builders only produce strings. UpdatePurchaseRequestToOrderLine and
''' InsertPurchaseRequestToOrderLine pair a builder with ExecSQL, and the
''' GetPurchaseRequestToOrderLine overloads pair the SELECT builder with GetDataSet and
''' Populate_PurchaseRequestToOrderLine. Every method reports failures to typConnection.chlHandler
''' instead of throwing. When building fails, each SQL builder returns an EXEC LogCriticalError
''' statement in place of its normal text, so a caller that runs the result still executes a
''' statement.
''' </summary>
Public Class clsPurchaseRequestToOrderLine

    ''' <summary>
    ''' Reads row lRow (the first row by default) of the first table into a new object. The result
    ''' is created before the Try, so the caller still gets an object with its properties unset in
    ''' three cases: an error, an empty dataset, or DatasetIsEmpty returning anything other than -1
    ''' or 0.
    ''' </summary>
    Public Shared Function Populate_PurchaseRequestToOrderLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_PurchaseRequestToOrderLine

        Populate_PurchaseRequestToOrderLine = New cls_PurchaseRequestToOrderLine

        Try


            ' DatasetIsEmpty is used as a three-way check here: -1 means the connector failed and
            ' its stored exception is logged, 0 means there are rows to read, and any other value
            ' skips both cases.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case -1 'Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)

                Case 0 'Populate List

                    ' Columns are read by name, so the SELECT built by
                    ' GetSQL_PurchaseRequestToOrderLine must return all six of them. An lRow past
                    ' the last row throws and lands in the Catch.
                    With dtsDataset.Tables(0).Rows(lRow)
                        Populate_PurchaseRequestToOrderLine.ID = .Item("ID")
                        Populate_PurchaseRequestToOrderLine.RequestToOrderID = .Item("RequestToOrderID")
                        Populate_PurchaseRequestToOrderLine.PurchaseRequestLineID = .Item("PurchaseRequestLineID")
                        Populate_PurchaseRequestToOrderLine.SupplierID = .Item("SupplierID")
                        Populate_PurchaseRequestToOrderLine.PurchaseUOMID = .Item("PurchaseUOMID")
                        Populate_PurchaseRequestToOrderLine.CostPrice = .Item("CostPrice")
                    End With
            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' The result stays False until ExecSQL reports success, so an exception while building or
    ''' running leaves False. If the builder fails, it returns its EXEC LogCriticalError text, and
    ''' that statement is what ExecSQL then runs.
    ''' </summary>
    Public Shared Function UpdatePurchaseRequestToOrderLine(ByVal typPurchaseRequestToOrderLine As cls_PurchaseRequestToOrderLine, ByVal typConnection As clsConnectionVars) As Boolean

        UpdatePurchaseRequestToOrderLine = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Update_PurchaseRequestToOrderLine(typPurchaseRequestToOrderLine, typConnection)
            UpdatePurchaseRequestToOrderLine = typConnection.dbcConnector.ExecSQL(sSQL)
            ' ExecSQL signals failure by returning False rather than throwing, so the connector's
            ' saved exception is fetched and logged here.
            If UpdatePurchaseRequestToOrderLine = False Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Same flow as the update: build, execute, and log on a False result. The optional
    ''' RequestToOrderID override is never passed here, so the object's own RequestToOrderID is the
    ''' one written.
    ''' </summary>
    Public Shared Function InsertPurchaseRequestToOrderLine(ByVal typPurchaseRequestToOrderLine As cls_PurchaseRequestToOrderLine, ByVal typConnection As clsConnectionVars) As Boolean

        InsertPurchaseRequestToOrderLine = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_PurchaseRequestToOrderLine(typPurchaseRequestToOrderLine, typConnection)
            InsertPurchaseRequestToOrderLine = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertPurchaseRequestToOrderLine = False Then

                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' ID is left out of the column list and is never read from the object. Values are appended
    ''' without quotes, so each field is written as a bare number. For example, RequestToOrderID 7,
    ''' PurchaseRequestLineID 12, SupplierID 3, PurchaseUOMID 2 and CostPrice 10.5 give VALUES ( 7,
    ''' 12, 3, 2, 10.5 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseRequestToOrderLine(ByVal typPurchaseRequestToOrderLine As cls_PurchaseRequestToOrderLine, ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_RequestToOrderID As String = "") As String

        GetSQL_Insert_PurchaseRequestToOrderLine = ""

        Try

            With typPurchaseRequestToOrderLine

                GetSQL_Insert_PurchaseRequestToOrderLine = " INSERT INTO [PurchaseRequestToOrderLine] "
                GetSQL_Insert_PurchaseRequestToOrderLine &= " ( "
                GetSQL_Insert_PurchaseRequestToOrderLine &= "  [RequestToOrderID] "
                GetSQL_Insert_PurchaseRequestToOrderLine &= ", [PurchaseRequestLineID] "
                GetSQL_Insert_PurchaseRequestToOrderLine &= ", [SupplierID] "
                GetSQL_Insert_PurchaseRequestToOrderLine &= ", [PurchaseUOMID] "
                GetSQL_Insert_PurchaseRequestToOrderLine &= ", [CostPrice] "
                GetSQL_Insert_PurchaseRequestToOrderLine &= " ) "
                GetSQL_Insert_PurchaseRequestToOrderLine &= " VALUES "
                GetSQL_Insert_PurchaseRequestToOrderLine &= " ( "
                ' A non-empty sSQL_RequestToOrderID is placed into the statement as raw SQL text
                ' instead of the object's value. This lets a caller supply an SQL expression for
                ' the parent ID rather than a fixed number.
                If sSQL_RequestToOrderID = "" Then
                    GetSQL_Insert_PurchaseRequestToOrderLine &= "  " & .RequestToOrderID
                Else
                    GetSQL_Insert_PurchaseRequestToOrderLine &= "  " & sSQL_RequestToOrderID
                End If
                GetSQL_Insert_PurchaseRequestToOrderLine &= ", " & .PurchaseRequestLineID
                GetSQL_Insert_PurchaseRequestToOrderLine &= ", " & .SupplierID
                GetSQL_Insert_PurchaseRequestToOrderLine &= ", " & .PurchaseUOMID
                GetSQL_Insert_PurchaseRequestToOrderLine &= ", " & .CostPrice
                GetSQL_Insert_PurchaseRequestToOrderLine &= " ) "

            End With

        Catch ex As Exception
            GetSQL_Insert_PurchaseRequestToOrderLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' The WHERE clause keys on the object's ID alone, so the object must carry the ID of an
    ''' existing row, as Populate_PurchaseRequestToOrderLine supplies. All five data columns are
    ''' overwritten with whatever the object currently holds.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseRequestToOrderLine(ByVal typPurchaseRequestToOrderLine As cls_PurchaseRequestToOrderLine, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_PurchaseRequestToOrderLine = ""

        Try

            With typPurchaseRequestToOrderLine

                GetSQL_Update_PurchaseRequestToOrderLine = " UPDATE [PurchaseRequestToOrderLine] "
                GetSQL_Update_PurchaseRequestToOrderLine &= " SET "
                GetSQL_Update_PurchaseRequestToOrderLine &= "  [RequestToOrderID] = " & .RequestToOrderID
                GetSQL_Update_PurchaseRequestToOrderLine &= ", [PurchaseRequestLineID] = " & .PurchaseRequestLineID
                GetSQL_Update_PurchaseRequestToOrderLine &= ", [SupplierID] = " & .SupplierID
                GetSQL_Update_PurchaseRequestToOrderLine &= ", [PurchaseUOMID] = " & .PurchaseUOMID
                GetSQL_Update_PurchaseRequestToOrderLine &= ", [CostPrice] = " & .CostPrice
                GetSQL_Update_PurchaseRequestToOrderLine &= " WHERE "
                GetSQL_Update_PurchaseRequestToOrderLine &= " [ID] "
                GetSQL_Update_PurchaseRequestToOrderLine &= " = "
                GetSQL_Update_PurchaseRequestToOrderLine &= .ID

            End With

        Catch ex As Exception
            GetSQL_Update_PurchaseRequestToOrderLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Deletes one row by the ID of the given object.
    ''' GetSQL_Delete_PurchaseRequestToOrderLineByLineID builds the same statement from a bare ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseRequestToOrderLine(ByVal typPurchaseRequestToOrderLine As cls_PurchaseRequestToOrderLine, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_PurchaseRequestToOrderLine = ""

        Try

            GetSQL_Delete_PurchaseRequestToOrderLine = " DELETE [PurchaseRequestToOrderLine] "
            GetSQL_Delete_PurchaseRequestToOrderLine &= " WHERE "
            GetSQL_Delete_PurchaseRequestToOrderLine &= " [ID] = " & typPurchaseRequestToOrderLine.ID


        Catch ex As Exception
            GetSQL_Delete_PurchaseRequestToOrderLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' This overload deletes by parent rather than by row: every line whose RequestToOrderID
    ''' matches is removed, so passing 7 removes all lines belonging to request-to-order 7.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseRequestToOrderLine(ByVal lRequestToOrderID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_PurchaseRequestToOrderLine = ""

        Try
            GetSQL_Delete_PurchaseRequestToOrderLine = " DELETE [PurchaseRequestToOrderLine] "
            GetSQL_Delete_PurchaseRequestToOrderLine &= " WHERE [RequestToOrderID] = " & lRequestToOrderID

        Catch ex As Exception
            GetSQL_Delete_PurchaseRequestToOrderLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Produces the same DELETE as the object overload, for callers that hold only the line's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseRequestToOrderLineByLineID(ByVal lPurchaseRequestToOrderLineID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_PurchaseRequestToOrderLineByLineID = ""

        Try
            GetSQL_Delete_PurchaseRequestToOrderLineByLineID = " DELETE [PurchaseRequestToOrderLine] "
            GetSQL_Delete_PurchaseRequestToOrderLineByLineID &= " WHERE [ID] = " & lPurchaseRequestToOrderLineID

        Catch ex As Exception
            GetSQL_Delete_PurchaseRequestToOrderLineByLineID = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended right after the FROM clause, which already ends in a space, with no
    ''' check on its content. It must be a complete clause such as WHERE or ORDER BY, and leaving it
    ''' empty selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseRequestToOrderLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_PurchaseRequestToOrderLine = ""

        Try
            GetSQL_PurchaseRequestToOrderLine = " SELECT "
            GetSQL_PurchaseRequestToOrderLine &= "  [ID] "
            GetSQL_PurchaseRequestToOrderLine &= ", [RequestToOrderID] "
            GetSQL_PurchaseRequestToOrderLine &= ", [PurchaseRequestLineID] "
            GetSQL_PurchaseRequestToOrderLine &= ", [SupplierID] "
            GetSQL_PurchaseRequestToOrderLine &= ", [PurchaseUOMID] "
            GetSQL_PurchaseRequestToOrderLine &= ", [CostPrice] "
            GetSQL_PurchaseRequestToOrderLine &= " FROM [PurchaseRequestToOrderLine] "
            GetSQL_PurchaseRequestToOrderLine &= sCondition

        Catch ex As Exception
            GetSQL_PurchaseRequestToOrderLine = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload, so both lookups share
    ''' one query and population path.
    ''' </summary>
    Public Shared Function GetPurchaseRequestToOrderLine(ByVal lPurchaseRequestToOrderLineID As Long, ByVal typConnection As clsConnectionVars) As cls_PurchaseRequestToOrderLine
        GetPurchaseRequestToOrderLine = New cls_PurchaseRequestToOrderLine
        Try
            GetPurchaseRequestToOrderLine = GetPurchaseRequestToOrderLine(" WHERE [ID] = " & lPurchaseRequestToOrderLineID, typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the SELECT and passes the dataset to Populate_PurchaseRequestToOrderLine with its
    ''' default row 0. When several rows match, only the first one comes back, in whatever order the
    ''' database returns them unless sSearchClause includes an ORDER BY.
    ''' </summary>
    Public Shared Function GetPurchaseRequestToOrderLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PurchaseRequestToOrderLine
        GetPurchaseRequestToOrderLine = New cls_PurchaseRequestToOrderLine
        Try
            Dim dtsDataset As DataSet
            Dim sSQL As String = ""

            sSQL = GetSQL_PurchaseRequestToOrderLine(typConnection, sSearchClause)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            GetPurchaseRequestToOrderLine = Populate_PurchaseRequestToOrderLine(dtsDataset, typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
    End Function


End Class
