Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums

''' <summary>
''' Shared routines for the ProdKitProd kit line table. Every method reports failures through
''' chlHandler.Err_Handler and returns a default value instead of throwing.
''' </summary>
Public Class clsProdKitProd

#Region "Update Functions"

    ' ----------------------------------------------------
    ' Function		: UpdateProdKitProd
    ' Description	: This function uses the structure
    '				  to update the database
    '
    ' Assumptions	: None
    ' Parameters	: Structure
    '				  Connection
    ' Returns		: True or false
    ' ----------------------------------------------------
    Public Shared Function UpdateProdKitProd(typProdKitProd As cls_ProdKitProd, typConnection As clsConnectionVars) As Boolean

        ' The return value starts False, so leaving through the Catch block reports failure.
        UpdateProdKitProd = False

        Try

            Dim cmdCommand As String = ""

            ' The transaction opens before the SQL is built, so the Catch block always has a
            ' transaction to roll back.
            typConnection.dbcConnector.BeginTransaction()

            cmdCommand = GetSQL_Update_ProdKitProd(typProdKitProd, typConnection)
            UpdateProdKitProd = typConnection.dbcConnector.ExecTransaction(cmdCommand)

            If UpdateProdKitProd Then
                ' The commit result replaces the exec result, so a failed commit also reaches the
                ' rollback and error report below.
                UpdateProdKitProd = typConnection.dbcConnector.CommitTransaction()
            End If

            ' This covers both a failed exec and a failed commit; the connector's stored exception
            ' is reported.
            If UpdateProdKitProd = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch excError As Exception

            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)

        End Try

    End Function
#End Region

#Region "Insert Functions"
    ' ----------------------------------------------------
    ' Function		: InsertProdKitProd
    ' Description	: This function uses the structure
    '				  to insert to the database
    '
    ' Assumptions	: None
    ' Parameters	: Structure
    '				  Connection
    ' Returns		: True or false
    ' ----------------------------------------------------
    Public Shared Function InsertProdKitProd(typProdKitProd As cls_ProdKitProd, typConnection As clsConnectionVars) As Boolean

        ' The return value starts False, so leaving through the Catch block reports failure.
        InsertProdKitProd = False

        Try

            Dim cmdCommand As String = ""

            typConnection.dbcConnector.BeginTransaction()

            cmdCommand = GetSQL_Insert_ProdKitProd(typProdKitProd, typConnection)
            InsertProdKitProd = typConnection.dbcConnector.ExecTransaction(cmdCommand)

            If InsertProdKitProd Then
                ' The commit result replaces the exec result, so a failed commit also reaches the
                ' rollback and error report below.
                InsertProdKitProd = typConnection.dbcConnector.CommitTransaction()
            End If

            If InsertProdKitProd = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' The stored exception is cleared once reported, so a later check on this
                ' connector does not report it again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch excError As Exception

            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)

        End Try

    End Function

#End Region

#Region "Generate SQL Statemnents Section"

    ' ----------------------------------------------------
    ' Function		: GetSQLInsertProdKitProd
    ' Description	: This function creates the SQL string
    '				  required to insert to the database
    '
    ' Assumptions	: None
    ' Parameters	: Structure
    '				  Connection
    ' Returns		: SQL string
    ' ----------------------------------------------------
    Public Shared Function GetSQL_Insert_ProdKitProd(typProdKitProd As cls_ProdKitProd, typConnection As clsConnectionVars) As String

        ' An empty string tells the caller that the statement could not be built.
        GetSQL_Insert_ProdKitProd = ""

        Try

            With typProdKitProd

                GetSQL_Insert_ProdKitProd = " INSERT INTO [ProdKitProd] "
                GetSQL_Insert_ProdKitProd &= " ( "
                GetSQL_Insert_ProdKitProd &= "  [ProductID] "
                GetSQL_Insert_ProdKitProd &= ", [KitProductID] "
                GetSQL_Insert_ProdKitProd &= ", [KitQuantity] "
                GetSQL_Insert_ProdKitProd &= ", [Sequence] "
                GetSQL_Insert_ProdKitProd &= ", [KitProductGroupID] "
                GetSQL_Insert_ProdKitProd &= ", [ShowOnReceipt] "
                GetSQL_Insert_ProdKitProd &= ", [ExcludeFromSalesStats] "
                GetSQL_Insert_ProdKitProd &= ", [Mandatory] "
                GetSQL_Insert_ProdKitProd &= " ) "
                GetSQL_Insert_ProdKitProd &= " VALUES "
                GetSQL_Insert_ProdKitProd &= " ( "
                ' Every value except Sequence is written unquoted, so these fields must turn into
                ' literals the columns accept. Sequence is the text column and goes through
                ' Str2SQL. The VALUES order must match the column list above.
                GetSQL_Insert_ProdKitProd &= "  " & .ProductID
                GetSQL_Insert_ProdKitProd &= ", " & .KitProductID
                GetSQL_Insert_ProdKitProd &= ", " & CDec(.KitQuantity).ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_ProdKitProd &= ", " & typConnection.dbcConnector.Str2SQL(.Sequence)
                GetSQL_Insert_ProdKitProd &= ", " & .KitProductGroupID
                GetSQL_Insert_ProdKitProd &= ", " & .ShowOnReceipt
                GetSQL_Insert_ProdKitProd &= ", " & .ExcludeFromSalesStats
                GetSQL_Insert_ProdKitProd &= ", " & .Mandatory
                GetSQL_Insert_ProdKitProd &= " ) "

            End With

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            GetSQL_Insert_ProdKitProd = ""

        End Try

    End Function

    ' ----------------------------------------------------
    ' Function		: GetSQLUpdateProdKitProd
    ' Description	: This function creates the SQL string
    '				  required to update the database
    '
    ' Assumptions	: None
    ' Parameters	: Structure
    '				  Connection
    ' Returns		: SQL string
    ' ----------------------------------------------------
    Public Shared Function GetSQL_Update_ProdKitProd(typProdKitProd As cls_ProdKitProd, typConnection As clsConnectionVars) As String

        GetSQL_Update_ProdKitProd = ""

        Try

            With typProdKitProd


                GetSQL_Update_ProdKitProd = " UPDATE [ProdKitProd] "
                GetSQL_Update_ProdKitProd &= " SET "
                ' All columns, including ProductID, are overwritten from the structure, so every
                ' field must be filled, not just the changed ones.
                GetSQL_Update_ProdKitProd &= "  [ProductID] = " & .ProductID
                GetSQL_Update_ProdKitProd &= ", [KitProductID] = " & .KitProductID
                GetSQL_Update_ProdKitProd &= ", [KitQuantity] = " & CDec(.KitQuantity).ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_ProdKitProd &= ", [Sequence] = " & typConnection.dbcConnector.Str2SQL(.Sequence)
                GetSQL_Update_ProdKitProd &= ", [KitProductGroupID] = " & .KitProductGroupID
                GetSQL_Update_ProdKitProd &= ", [ShowOnReceipt] = " & .ShowOnReceipt
                GetSQL_Update_ProdKitProd &= ", [ExcludeFromSalesStats] = " & .ExcludeFromSalesStats
                GetSQL_Update_ProdKitProd &= ", [Mandatory] = " & .Mandatory
                ' Only the row whose ID equals .ID is changed, so the structure must carry the ID
                ' of an existing row.
                GetSQL_Update_ProdKitProd &= " WHERE [ID] = " & .ID

            End With

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            GetSQL_Update_ProdKitProd = ""

        End Try

    End Function

    ' ----------------------------------------------------
    ' Function		: GetSQL_Delete_Entry
    ' Description	: This function creates the SQL string
    '				  required to Delete from the database
    '
    ' Assumptions	: None
    ' Parameters	: Record ID
    '					: Connection
    ' Returns		: SQL string
    ' ----------------------------------------------------
    Public Shared Function GetSQL_Delete_Entry(lProdKitProdID As Long, typConnection As clsConnectionVars) As String

        GetSQL_Delete_Entry = ""

        Try

            ' T-SQL accepts DELETE without FROM; the statement removes the single row with this
            ' ID.
            GetSQL_Delete_Entry = " DELETE [ProdKitProd] "
            GetSQL_Delete_Entry &= " WHERE "
            GetSQL_Delete_Entry &= " ID = " & lProdKitProdID

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            GetSQL_Delete_Entry = ""

        End Try

    End Function

    ' ----------------------------------------------------
    ' Function		: GetSQL_ProdKitProd
    ' Description	: This function creates the SQL string
    '				  to load a dataset and retrieve the column
    '				  names and their respective record values for
    '				  the range specified
    '
    ' Assumptions	: None
    ' Parameters	: Connection
    '				  String : condition based on where clause
    ' Returns		: SQL string
    ' ----------------------------------------------------
    Public Shared Function GetSQL_ProdKitProd(typConnection As clsConnectionVars, Optional sCondition As String = "") As String

        GetSQL_ProdKitProd = ""

        Try

            GetSQL_ProdKitProd = " SELECT "
            GetSQL_ProdKitProd &= "  KIT.ID "
            GetSQL_ProdKitProd &= ", KIT.ProductID "
            GetSQL_ProdKitProd &= ", KIT.KitProductID "
            GetSQL_ProdKitProd &= ", KIT.KitQuantity "
            GetSQL_ProdKitProd &= ", KIT.Sequence "
            GetSQL_ProdKitProd &= ", KIT.KitProductGroupID "
            ' The group code is aliased KitProductGroup because Populate_ProdKitProds reads it
            ' under that name into _KitProductGroup.
            GetSQL_ProdKitProd &= ", P_KitProductGroup.Code AS KitProductGroup "
            GetSQL_ProdKitProd &= ", KIT.ShowOnReceipt "
            GetSQL_ProdKitProd &= ", KIT.ExcludeFromSalesStats "
            GetSQL_ProdKitProd &= ", KIT.Mandatory "
            GetSQL_ProdKitProd &= ", PRD.Code as KitProdCode "
            GetSQL_ProdKitProd &= ", PRD.LongDescription as KitProdDesc "
            GetSQL_ProdKitProd &= " FROM [ProdKitProd] KIT "
            ' LEFT JOINs keep kit lines whose component product or group parameter has no matching
            ' row; those columns then come back as NULL.
            GetSQL_ProdKitProd &= " LEFT JOIN Product PRD on PRD.ID = KIT.KitProductID "
            GetSQL_ProdKitProd &= " LEFT JOIN Param P_KitProductGroup on P_KitProductGroup.ID = KIT.KitProductGroupID "
            ' sCondition is appended verbatim after the joins. It must start with its own keyword
            ' (WHERE, ORDER BY) and use the aliases KIT, PRD and P_KitProductGroup. An empty
            ' condition selects every kit line.
            GetSQL_ProdKitProd &= sCondition

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
            GetSQL_ProdKitProd = ""

        End Try

    End Function
#End Region

#Region " Populate Functions  "

    Public Shared Function GetProdKitProdSet(lProductID As Long, typConnection As clsConnectionVars) As DataSet

        ' Starting with an empty DataSet means an exception still returns an object, not Nothing.
        GetProdKitProdSet = New DataSet

        Try

            Dim cmdCommand As String = ""
            Dim sCriteria As String = ""

            '   Get all the fields from the table, for the record specified
            sCriteria = " WHERE KIT.ProductID = " & lProductID & " AND PRD.Active = " & 1
            ' PRD.Active sits in the WHERE clause, so lines whose component product row is missing
            ' are dropped despite the LEFT JOIN, because a NULL Active never equals 1.
            cmdCommand = GetSQL_ProdKitProd(typConnection, sCriteria)

            GetProdKitProdSet = typConnection.dbcConnector.GetDataSet(cmdCommand)

            If typConnection.dbcConnector.DatasetIsEmpty(GetProdKitProdSet) = True Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' True converts to -1, so only a failed query (Error) gets here. It is swapped for
                ' an empty table carrying the kit columns, so callers still get a table to bind to.
                GetProdKitProdSet = InitialiseDataset(typConnection)
            End If

            gcmlFunction.SetDefault(GetProdKitProdSet, "")

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

#Region " Calculations  "
    Public Shared Function GetProdKitProd_TotalComponentQty(lProductID As Long, decQtyToMake As Decimal, typConnection As clsConnectionVars) As Decimal
        ' Returns 0 when the product has no kit lines or the query fails.
        GetProdKitProd_TotalComponentQty = 0
        '   Get Total Quantity required for Components so we can update the Quantity On Hand on ComponentProduct table
        Dim dtsProduct As New DataSet
        Try

            Dim sSQL As String = ""

            '   Get the total quantity of the components required for the quantity to make
            sSQL = " SELECT SUM( KitQuantity * " & decQtyToMake.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")"
            sSQL &= " FROM [ProdKitProd]  "
            sSQL &= " WHERE ProductID = " & lProductID
            dtsProduct = typConnection.dbcConnector.GetDataSet(sSQL)
            ' SUM over no matching lines returns one row holding NULL, not an empty set. The
            ' IsDBNull test keeps the result at 0 in that case.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsProduct) = TrueFalseErrorType.False AndAlso Not IsDBNull(dtsProduct.Tables(0).Rows(0).Item(0)) Then
                GetProdKitProd_TotalComponentQty = dtsProduct.Tables(0).Rows(0).Item(0)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

    ' ----------------------------------------------------
    ' Function		: GetProdKitProd
    '
    ' Description	: This function retrieves the kit product
    '				  record with the ID specified
    '
    ' Assumptions	: None
    ' Parameters	: Record ID
    '				  Connection
    ' Returns		: Structure
    ' ----------------------------------------------------
    Public Shared Function GetProdKitProd(lProdKitProdID As Long, typConnection As clsConnectionVars) As cls_ProdKitProd

        ' A new, unpopulated record is returned when no row matches or an error occurs.
        GetProdKitProd = New cls_ProdKitProd

        Try


            ' This passes a WHERE clause to the String overload, which runs the select and maps
            ' the first row.
            GetProdKitProd = GetProdKitProd(" WHERE KIT.ID = " & lProdKitProdID, typConnection)

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)

        End Try

    End Function

    ' ----------------------------------------------------
    ' Function		: InitialiseDataset
    ' Description	: This function Initialise Dataset
    '
    ' Assumptions	: None
    ' Parameters	: Connection
    ' Returns		: Empty dataset with the kit columns
    ' ----------------------------------------------------
    Private Shared Function InitialiseDataset(typConnection As clsConnectionVars) As DataSet

        InitialiseDataset = New DataSet

        Try

            ' The table is named "Table", the name DataAdapter.Fill gives the first table it
            ' loads.
            InitialiseDataset.Tables.Add(New DataTable("Table"))
            With InitialiseDataset.Tables(0).Columns
                .Add(New DataColumn("ID", GetType(Long)))
                .Add(New DataColumn("ProductID", GetType(Long)))
                .Add(New DataColumn("KitProductID", GetType(Long)))
                .Add(New DataColumn("KitProdCode", GetType(String)))
                .Add(New DataColumn("KitProdDesc", GetType(String)))
                .Add(New DataColumn("KitQuantity", GetType(Decimal)))
                .Add(New DataColumn("KitProductGroupID", GetType(Long)))
                .Add(New DataColumn("KitProductGroup", GetType(String)))
                .Add(New DataColumn("Sequence", GetType(String)))
                .Add(New DataColumn("ShowOnReceipt", GetType(Boolean)))
                .Add(New DataColumn("ExcludeFromSalesStats", GetType(Boolean)))
                .Add(New DataColumn("Mandatory", GetType(Boolean)))
            End With

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)

        End Try

    End Function

    ' ----------------------------------------------------
    ' Function		: Populate_ProdKitProds
    ' Description	: This function populates a list of structures
    '				  with all the records in the supplied
    '				  dataset.
    '
    ' Assumptions	: Calling function should've created the
    '				  dataset required and passes it to this
    '				  function
    '
    ' Parameters	: Dataset
    '				  Connection variables
    ' Returns		: List of structures
    ' ----------------------------------------------------
    Public Shared Function Populate_ProdKitProds(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_ProdKitProd)

        Populate_ProdKitProds = New List(Of cls_ProdKitProd)

        Try

            Dim tfQuery As TrueFalseErrorType

            tfQuery = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' An Error result is reported. An empty dataset gives an empty list without a report.
            If tfQuery <> TrueFalseErrorType.Error Then
                If tfQuery = TrueFalseErrorType.False Then
                    For Each dtrRecord As DataRow In dtsDataset.Tables(0).Rows
                        Dim typKitProd As New cls_ProdKitProd
                        With typKitProd
                            .ID = CLng(dtrRecord("ID"))
                            .ProductID = CLng(dtrRecord("ProductID"))
                            .KitProductID = CLng(dtrRecord("KitProductID"))
                            .Sequence = dtrRecord("Sequence").ToString
                            .KitQuantity = dtrRecord("KitQuantity").ToString
                            .KitProductGroupID = dtrRecord("KitProductGroupID")
                            ' The group comes from a LEFT JOIN and may be DBNull. DBNull.ToString
                            ' gives an empty string, so a line with no group still loads.
                            ._KitProductGroup = dtrRecord("KitProductGroup").ToString
                            .ShowOnReceipt = CInt(dtrRecord("ShowOnReceipt"))
                            .ExcludeFromSalesStats = CInt(dtrRecord("ExcludeFromSalesStats"))
                            .Mandatory = CInt(dtrRecord("Mandatory"))
                        End With
                        Populate_ProdKitProds.Add(typKitProd)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ' ----------------------------------------------------
    ' Function		: Populate_ProdKitProd
    ' Description	: This function populates an array of
    '				  structures with all the records in the
    '				  supplied dataset.
    '
    ' Assumptions	: Calling function should've created the
    '				  dataset required and passes it to this
    '				  function
    ' Parameters	: Dataset,
    '				  Connection variables,
    '				  Product ID to set on each record (optional)
    ' Returns		: Array of structures
    ' ----------------------------------------------------
    Public Shared Function Populate_ProdKitProd(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lProductID As Long = 0) As cls_ProdKitProd()

        Populate_ProdKitProd = Nothing

        Try
            ' A zero-length array means an empty or failed dataset returns an empty array instead
            ' of Nothing.
            ReDim Populate_ProdKitProd(-1)

            Dim tfQuery As TrueFalseErrorType
            tfQuery = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tfQuery = TrueFalseErrorType.False Then
                For lRow As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                    ' The array grows by one element per row, and Preserve keeps the entries
                    ' already filled.
                    ReDim Preserve Populate_ProdKitProd(lRow)
                    Populate_ProdKitProd.SetValue(clsProdKitProd.Populate_ProdKitProd(CLng(lRow), dtsDataset, typConnection), lRow)
                    ' A positive lProductID replaces the ProductID read from the row; 0 or less
                    ' keeps the stored value.
                    If lProductID > 0 Then
                        Populate_ProdKitProd.ElementAt(lRow).ProductID = lProductID
                    End If
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ' ----------------------------------------------------
    ' Function		: Populate_ProdKitProd
    ' Description	: This function takes the record specified
    '				  and populates the structure with the values
    '				  from the dataset.
    '				  lRow specifies the row to extract.
    '
    ' Assumptions	: Calling function should've created the
    '				  dataset required and passes it to this
    '				  function
    ' Parameters	: Row to extract,
    '				  Dataset,
    '				  Connection variables
    ' Returns		: Structure
    ' ----------------------------------------------------
    Public Shared Function Populate_ProdKitProd(lRow As Long, dtsDataset As DataSet, typConnection As clsConnectionVars) As cls_ProdKitProd

        Populate_ProdKitProd = New cls_ProdKitProd

        Try

            ' Initialise the class
            Dim tfQuery As TrueFalseErrorType
            ' Is there any records in the dataset?
            tfQuery = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tfQuery <> TrueFalseErrorType.Error Then
                If tfQuery = TrueFalseErrorType.False Then
                    Dim dtrGiven As DataRow
                    ' lRow must lie within the table's rows. An out-of-range or over-Int32 value
                    ' throws, and the Catch returns the blank record.
                    dtrGiven = dtsDataset.Tables(0).Rows(CInt(lRow))

                    'Populate the structure with the values for the record specified

                    Populate_ProdKitProd.ID = CLng(dtrGiven("ID"))
                    Populate_ProdKitProd.ProductID = CLng(dtrGiven("ProductID"))
                    Populate_ProdKitProd.KitProductID = CLng(dtrGiven("KitProductID"))
                    Populate_ProdKitProd.Sequence = dtrGiven("Sequence").ToString
                    Populate_ProdKitProd.KitQuantity = dtrGiven("KitQuantity").ToString
                    ' CLng throws on a NULL group ID. Fields assigned before that point keep their
                    ' values in the returned record.
                    Populate_ProdKitProd.KitProductGroupID = CLng(dtrGiven("KitProductGroupID"))
                    Populate_ProdKitProd.ShowOnReceipt = CInt(dtrGiven("ShowOnReceipt"))
                    Populate_ProdKitProd.ExcludeFromSalesStats = CInt(dtrGiven("ExcludeFromSalesStats"))
                    Populate_ProdKitProd.Mandatory = CInt(dtrGiven("Mandatory"))

                    dtrGiven = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


    End Function

    ' ----------------------------------------------------
    ' Function		: GetProdKitProd
    '
    ' Description	: This function retrieves the first kit
    '				  product record matching the clause
    '
    ' Assumptions	: None
    ' Parameters	: String : condition based on the where
    '				  clause.
    ' Returns		: Structure
    ' ----------------------------------------------------
    Public Shared Function GetProdKitProd(sSearchClause As String, typConnection As clsConnectionVars) As cls_ProdKitProd

        GetProdKitProd = New cls_ProdKitProd

        Try

            Dim cmdCommand As String = ""

            '   Get all the fields from the table, for the record specified
            cmdCommand = GetSQL_ProdKitProd(typConnection, sSearchClause)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(cmdCommand)

            ' Only the first matching row is mapped; further matches are ignored, and no match
            ' gives the blank record.
            GetProdKitProd = Populate_ProdKitProd(0, dtsDataset, typConnection)

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Returns every kit line matching sSearchClause. No match or an error gives an empty list.
    ''' </summary>
    Public Shared Function GetProdKitProds(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_ProdKitProd)

        GetProdKitProds = New List(Of cls_ProdKitProd)

        Try

            Dim cmdCommand As String = ""

            '   Get all the fields from the table, for the records specified
            cmdCommand = GetSQL_ProdKitProd(typConnection, sSearchClause)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(cmdCommand)

            GetProdKitProds = Populate_ProdKitProds(dtsDataset, typConnection)

        Catch excError As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)

        End Try

    End Function

#End Region

End Class
