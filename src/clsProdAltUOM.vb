' Reads and writes the alternative units of measure of products held in the ProdAltUOM table, each
' row tying a principal, a product and a unit parameter to conversion, size, weight, barcode and
' price data. The writers build SQL text, which InsertProdAltUOM and UpdateProdAltUOM, or a
' caller's own transaction, execute through the connection's dbcConnector. Many readers pass a
' WHERE, ORDER BY or JOIN fragment to GetSQL_ProdAltUOM, run the query, and turn the rows into
' cls_ProdAltUOM objects through the Populate_ProdAltUOM overloads; InitialiseDataset reproduces
' the columns those overloads read so that an empty result still has them. Failures inside Try
' blocks go to typConnection.chlHandler.Err_Handler, and the method then returns a default value
' instead of throwing. A shared dictionary caches unit arrays per product for principal -1 until
' ClearProdAltUOMCache drops it, while SetTableStyle, SetGrid and GetDetails serve grids and
' AdvancedTextBox lookups.
Imports CommonLibrary
Imports DBConnector
Imports System.Windows.Forms
Imports ICSGrid
Imports System.ComponentModel

''' <summary>
''' GetDetails is the only instance member, and it satisfies AdvancedTextBox.iGetDetails; every
''' other member is Shared. A caller therefore needs an instance only when handing this class to an
''' AdvancedTextBox lookup. The only state the class keeps between calls is the shared per-product
''' cache dictionary declared further down.
''' </summary>
Public Class clsProdAltUOM
    Implements AdvancedTextBox.iGetDetails

    'Description:       Exists function
    'Parameters:        Product ID
    '                   Principal ID
    '                   UOM ID
    '                   Connection
    '
    'Returns:           Exists True/False 
    'Date of Creation:  17 March 2005
    '----------------------------------------------------------------------------------------
    'output TrueFalseErrorType.True : record exists
    '       TrueFalseErrorType.False : record not found
    '       TrueFalseErrorType.Error : error occurred
    'remarks none
    Public Shared Function IsExistProdAltUOM(ByVal lProductID As Long, ByVal lPrincipalID As Long, ByVal lUOMID As Long, _
     ByVal typConnection As clsConnectionVars) As DBConnector.TrueFalseErrorType
        ' Returns a three-way result rather than a Boolean so that callers can tell "not found"
        ' apart from "query failed". The catch path, and any DatasetIsEmpty answer that matches
        ' none of the cases below, fall through to the Error return at the end of the function.
        Try
            Dim sSQLCommand As String = ""
            Dim dtsDataSet As DataSet
            Dim sSQLCondition As String = ""

            ' The condition is applied to the outer query built by GetSQL_ProdAltUOM, so it names
            ' the derived table's columns. For example, product 12, UOM 3 and principal 5 give "
            ' WHERE ProductID = 12 AND UOMID = 3 AND PrincipalID = 5".
            sSQLCondition = " WHERE ProductID = " & lProductID
            sSQLCondition &= " AND UOMID = " & lUOMID
            sSQLCondition &= " AND PrincipalID = " & lPrincipalID
            sSQLCommand = GetSQL_ProdAltUOM(typConnection, sSQLCondition)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQLCommand)
            ' DatasetIsEmpty's answer is matched first against TrueFalseErrorType.Error and then
            ' against YesNoType.Yes and No. Yes (the dataset is empty) maps to False, and No (rows
            ' were found) maps to True. The error case also reports the connector's stored
            ' exception before it returns Error.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return TrueFalseErrorType.Error
                Case YesNoType.Yes
                    Return TrueFalseErrorType.False
                Case YesNoType.No
                    Return TrueFalseErrorType.True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return TrueFalseErrorType.Error
    End Function

    'Description:       Update function, updates a record in table
    'Parameters:        Structure
    '                   Connection
    '                   Within Transaction
    'Returns:           True/False
    'Date of Creation:  7 April 2005
    '----------------------------------------------------------------------------------------
    'output True : properly updated in the table
    '       False: not saved due to error
    'remarks none
    Public Shared Function UpdateProdAltUOM(ByVal typProdAltUOM As cls_ProdAltUOM, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' The flag starts as False, so an exception thrown before the statement runs makes the
        ' method report the update as not saved.
        Dim bUpdateOK As Boolean = False
        Try
            Dim sSQLCommand As String = ""
            ' bWithinTxn True means the caller has already opened a transaction on this connector
            ' and will commit or roll it back itself. In that case this method only executes the
            ' statement and returns ExecTransaction's result, and it neither rolls back nor
            ' reports a failed execute. With False, the method owns a complete transaction from
            ' begin to commit or rollback.
            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            sSQLCommand = GetSQL_Update_ProdAltUOM(typProdAltUOM, typConnection)
            bUpdateOK = typConnection.dbcConnector.ExecTransaction(sSQLCommand)
            If Not bWithinTxn Then
                ' Commit is attempted only after a successful execute, and the commit's own result
                ' replaces the flag. A failed commit is therefore handled like a failed statement:
                ' the transaction is rolled back and the connector's last exception is reported.
                If bUpdateOK Then
                    bUpdateOK = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not bUpdateOK Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bUpdateOK
    End Function

    'Description:       Insert function, inserts a record in table
    'Parameters:        Structure
    '                   Connection
    '                   Within Transaction
    'Returns:           True/False
    'Date of Creation:  17 March 2005
    '----------------------------------------------------------------------------------------
    'output True : properly inserted in the table
    '       False: not saved due to error
    'remarks none
    Public Shared Function InsertProdAltUOM(ByVal typProdAltUOM As cls_ProdAltUOM, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' Follows the same transaction rules as UpdateProdAltUOM. bWithinTxn True leaves begin,
        ' commit and rollback to the caller, and False wraps the single insert in its own
        ' transaction.
        Dim bInsertOK As Boolean = False
        Try
            Dim sSQLCommand As String = ""
            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            ' Passing an empty sAutoProductID makes the generated insert use the structure's own
            ' ProductID, not a substituted expression.
            sSQLCommand = GetSQL_Insert_ProdAltUOM(typProdAltUOM, "", typConnection)
            bInsertOK = typConnection.dbcConnector.ExecTransaction(sSQLCommand)
            If Not bWithinTxn Then
                If bInsertOK Then
                    ' A failed execute skips the commit. A failed commit turns the flag False.
                    ' Either way, the rollback and the error report below run.
                    bInsertOK = typConnection.dbcConnector.CommitTransaction()
                End If
                If Not bInsertOK Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bInsertOK
    End Function

    'Description:       Get Insert Statement for New template
    'Parameters:        structure
    '                   connection
    '                   [Optional] ProductID Variable (used for template)
    'Returns:           string
    'Date of Creation:  17 March 2005
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function GetSQL_Insert_ProdAltUOM(ByVal typProdAltUOM As cls_ProdAltUOM, ByVal sAutoProductID As String, ByVal typConnection As clsConnectionVars) As String
        ' Builds the statement as text only; the caller executes it, either through
        ' InsertProdAltUOM or inside a batch of its own. Text columns go through Str2SQL for
        ' quoting. Numeric and enum values are concatenated directly, so their text comes from
        ' VB's string conversion of each value.
        Dim sSQLCommand As String = ""
        Try
            Dim typOldProdAltUOM As cls_ProdAltUOM = typProdAltUOM
            sSQLCommand = " INSERT INTO [ProdAltUOM] "
            sSQLCommand &= " ( "
            sSQLCommand &= "  [PrincipalID] "
            sSQLCommand &= ", [ProductID] "
            sSQLCommand &= ", [UOMID] "
            sSQLCommand &= ", [Description] "
            sSQLCommand &= ", [ConversionQty] "
            sSQLCommand &= ", [Length] "
            sSQLCommand &= ", [Width] "
            sSQLCommand &= ", [Height] "
            sSQLCommand &= ", [Volume] "
            sSQLCommand &= ", [Weight] "
            sSQLCommand &= ", [PrincipalBarcode] "
            sSQLCommand &= ", [GTINBarcode] "
            sSQLCommand &= ", [SKU] "
            sSQLCommand &= ", [ListPrice] "
            sSQLCommand &= ", [ListPriceDate] "
            sSQLCommand &= ", [Saleable] "
            sSQLCommand &= ", [Active] "
            sSQLCommand &= ", [CostPrice] "
            sSQLCommand &= ", [MinFillWeight] "
            sSQLCommand &= ", [MaxFillWeight] "
            sSQLCommand &= ", [TargetWeight] "
            sSQLCommand &= ", [DeclaredWeight] "
            sSQLCommand &= ", [IsAltSalesUOM] "
            sSQLCommand &= ", [CommodityID] "
            sSQLCommand &= " ) "
            ' The VALUES list must stay in the same order as the column list above, one value per
            ' column. Adding or removing a column means changing both lists at the same position.
            sSQLCommand &= " VALUES "
            sSQLCommand &= " ( "
            sSQLCommand &= "  " & typOldProdAltUOM.PrincipalID
            ' A non-empty sAutoProductID is inserted verbatim where the ProductID would go, so the
            ' caller can supply a SQL expression or variable name. For example, passing
            ' "@NewProductID" produces ", @NewProductID", and the structure's ProductID is
            ' ignored.
            If sAutoProductID = "" Then
                sSQLCommand &= ", " & typOldProdAltUOM.ProductID
            Else
                sSQLCommand &= ", " & sAutoProductID
            End If
            sSQLCommand &= ", " & typOldProdAltUOM.UOMID
            sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(typOldProdAltUOM.Description)
            sSQLCommand &= ", " & typOldProdAltUOM.ConversionQty
            sSQLCommand &= ", " & typOldProdAltUOM.Length
            sSQLCommand &= ", " & typOldProdAltUOM.Width
            sSQLCommand &= ", " & typOldProdAltUOM.Height
            sSQLCommand &= ", " & typOldProdAltUOM.Volume
            sSQLCommand &= ", " & typOldProdAltUOM.Weight
            sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(typOldProdAltUOM.PrincipalBarcode)
            sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(typOldProdAltUOM.GTINBarcode)
            sSQLCommand &= ", " & typConnection.dbcConnector.Str2SQL(typOldProdAltUOM.SKU)
            sSQLCommand &= ", " & typOldProdAltUOM.ListPrice
            ' ListPriceDate is never taken from the structure on insert. The server's getdate()
            ' stamps the current date and time instead, whereas both update builders write the
            ' structure's own ListPriceDate.
            sSQLCommand &= ", getdate() "
            sSQLCommand &= ", " & typOldProdAltUOM.Saleable
            sSQLCommand &= ", " & typOldProdAltUOM.Active
            sSQLCommand &= ", " & typOldProdAltUOM.CostPrice
            sSQLCommand &= ", " & typOldProdAltUOM.MinFillWeight
            sSQLCommand &= ", " & typOldProdAltUOM.MaxFillWeight
            sSQLCommand &= ", " & typOldProdAltUOM.TargetWeight
            sSQLCommand &= ", " & typOldProdAltUOM.DeclaredWeight
            sSQLCommand &= ", " & typOldProdAltUOM.IsAltSalesUOM
            sSQLCommand &= ", " & typOldProdAltUOM.CommodityID
            sSQLCommand &= " ) "
        Catch ex As Exception
            ' On any failure the returned text is a call to the LogCriticalError procedure,
            ' passing this method's name. A caller that executes the result without checking runs
            ' that call instead of a half-built insert.
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function

    'Description:       Update SQL Statement
    '                   
    'Parameters:        structure
    '                   connection
    '                   optional: ID variable (used instead of the record ID)
    '
    'Returns:           string
    'Date of Creation:  26 March 2005
    '----------------------------------------------------------------------------------------
    'output None
    'remarks none
    Public Shared Function GetSQL_Update_ProdAltUOM(ByVal typProdAltUOM As cls_ProdAltUOM, ByVal typConnection As clsConnectionVars, Optional ByVal sProdAltUOMIDVar As String = "") As String
        ' Every column is assigned, PrincipalID, ProductID and UOMID included, so the structure
        ' must be fully populated, for example by one of the Populate_ProdAltUOM overloads. Any
        ' field left at its default overwrites the stored value.
        Dim sSQLCommand As String = ""
        Try
            Dim typOldProdAltUOM As cls_ProdAltUOM = typProdAltUOM
            sSQLCommand = " UPDATE [ProdAltUOM] "
            sSQLCommand &= " SET "
            sSQLCommand &= "  [PrincipalID] = " & typOldProdAltUOM.PrincipalID
            sSQLCommand &= ", [ProductID] = " & typOldProdAltUOM.ProductID
            sSQLCommand &= ", [UOMID] = " & typOldProdAltUOM.UOMID
            sSQLCommand &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(typOldProdAltUOM.Description)
            sSQLCommand &= ", [ConversionQty] = " & typOldProdAltUOM.ConversionQty
            sSQLCommand &= ", [Length] = " & typOldProdAltUOM.Length
            sSQLCommand &= ", [Width] = " & typOldProdAltUOM.Width
            sSQLCommand &= ", [Height] = " & typOldProdAltUOM.Height
            sSQLCommand &= ", [Volume] = " & typOldProdAltUOM.Volume
            sSQLCommand &= ", [Weight] = " & typOldProdAltUOM.Weight
            sSQLCommand &= ", [PrincipalBarcode] = " & typConnection.dbcConnector.Str2SQL(typOldProdAltUOM.PrincipalBarcode)
            sSQLCommand &= ", [GTINBarcode] = " & typConnection.dbcConnector.Str2SQL(typOldProdAltUOM.GTINBarcode)
            sSQLCommand &= ", [SKU] = " & typConnection.dbcConnector.Str2SQL(typOldProdAltUOM.SKU)
            sSQLCommand &= ", [ListPrice] = " & typOldProdAltUOM.ListPrice
            ' Date2SQL formats the structure's ListPriceDate for the connector's database.
            ' Whatever value the structure holds is written back, including the value left in
            ' place when Populate found a DBNull date.
            sSQLCommand &= ", [ListPriceDate] = " & typConnection.dbcConnector.Date2SQL(typOldProdAltUOM.ListPriceDate)
            sSQLCommand &= ", [Saleable] = " & typOldProdAltUOM.Saleable
            sSQLCommand &= ", [Active] = " & typOldProdAltUOM.Active
            sSQLCommand &= ", [CostPrice] = " & typOldProdAltUOM.CostPrice
            sSQLCommand &= ", [MinFillWeight] = " & typOldProdAltUOM.MinFillWeight
            sSQLCommand &= ", [MaxFillWeight] = " & typOldProdAltUOM.MaxFillWeight
            sSQLCommand &= ", [TargetWeight] = " & typOldProdAltUOM.TargetWeight
            sSQLCommand &= ", [DeclaredWeight] = " & typOldProdAltUOM.DeclaredWeight
            sSQLCommand &= ", [IsAltSalesUOM] = " & typOldProdAltUOM.IsAltSalesUOM
            sSQLCommand &= ", [CommodityID] = " & typOldProdAltUOM.CommodityID

            sSQLCommand &= " WHERE "
            sSQLCommand &= " [ID] "
            sSQLCommand &= " = "
            ' A non-empty sProdAltUOMIDVar replaces the record ID in the WHERE clause verbatim;
            ' for example, "@ID" gives " WHERE [ID] = @ID". Otherwise the structure's ID is used,
            ' and an ID of 0 matches only a row whose ID is 0.
            If sProdAltUOMIDVar <> "" Then
                sSQLCommand &= sProdAltUOMIDVar
            Else
                sSQLCommand &= typOldProdAltUOM.ID
            End If
        Catch ex As Exception
            ' As with the insert builder, a failure returns a LogCriticalError call naming this
            ' method in place of the update text.
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function

    'Description:       Update SQL Statement, omits multi language fields to speed up process, so that these required columns
    '                   are populated through FinishEdit Proc
    'Parameters:        structure
    '                   connection
    '
    'Returns:           string
    'Date of Creation:  13 May 2009
    '----------------------------------------------------------------------------------------
    'output None
    'remarks none
    Public Shared Function GetSQL_Update_ProdAltUOM_NonML(ByVal typProdAltUOM As cls_ProdAltUOM, ByVal typConnection As clsConnectionVars) As String
        ' Has the same SET list as GetSQL_Update_ProdAltUOM, less Description, PrincipalBarcode,
        ' GTINBarcode and SKU, so those four columns keep their stored values. Unlike that method,
        ' there is no ID substitution: the statement always targets the structure's own ID.
        Dim sSQLCommand As String = ""
        Try
            Dim typOldProdAltUOM As cls_ProdAltUOM = typProdAltUOM
            sSQLCommand = " UPDATE [ProdAltUOM] "
            sSQLCommand &= " SET "
            sSQLCommand &= "  [PrincipalID] = " & typOldProdAltUOM.PrincipalID
            sSQLCommand &= ", [ProductID] = " & typOldProdAltUOM.ProductID
            sSQLCommand &= ", [UOMID] = " & typOldProdAltUOM.UOMID
            sSQLCommand &= ", [ConversionQty] = " & typOldProdAltUOM.ConversionQty
            sSQLCommand &= ", [Length] = " & typOldProdAltUOM.Length
            sSQLCommand &= ", [Width] = " & typOldProdAltUOM.Width
            sSQLCommand &= ", [Height] = " & typOldProdAltUOM.Height
            sSQLCommand &= ", [Volume] = " & typOldProdAltUOM.Volume
            sSQLCommand &= ", [Weight] = " & typOldProdAltUOM.Weight
            sSQLCommand &= ", [ListPrice] = " & typOldProdAltUOM.ListPrice
            sSQLCommand &= ", [ListPriceDate] = " & typConnection.dbcConnector.Date2SQL(typOldProdAltUOM.ListPriceDate)
            sSQLCommand &= ", [Saleable] = " & typOldProdAltUOM.Saleable
            sSQLCommand &= ", [Active] = " & typOldProdAltUOM.Active
            sSQLCommand &= ", [CostPrice] = " & typOldProdAltUOM.CostPrice
            sSQLCommand &= ", [MinFillWeight] = " & typOldProdAltUOM.MinFillWeight
            sSQLCommand &= ", [MaxFillWeight] = " & typOldProdAltUOM.MaxFillWeight
            sSQLCommand &= ", [TargetWeight] = " & typOldProdAltUOM.TargetWeight
            sSQLCommand &= ", [DeclaredWeight] = " & typOldProdAltUOM.DeclaredWeight
            sSQLCommand &= ", [IsAltSalesUOM] = " & typOldProdAltUOM.IsAltSalesUOM
            sSQLCommand &= ", [CommodityID] = " & typOldProdAltUOM.CommodityID

            sSQLCommand &= " WHERE "
            sSQLCommand &= " [ID] "
            sSQLCommand &= " = "
            sSQLCommand &= typOldProdAltUOM.ID
        Catch ex As Exception
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function

    'Description:       Delete SQL Statement
    '                   
    'Parameters:        Product id
    '                   connection
    'Returns:           string
    'Date of Creation:  7 April 2005
    '----------------------------------------------------------------------------------------
    'output None
    'remarks none
    Public Shared Function GetSQL_Delete_ProdAltUOM_ProductID(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Removes every ProdAltUOM row of the product, whatever its principal or unit. Only the
        ' text is returned; the caller executes it, typically inside the same transaction as the
        ' product change.
        Dim sSQLCommand As String = ""
        Try

            sSQLCommand = " DELETE [ProdAltUOM] "
            sSQLCommand &= " WHERE "
            sSQLCommand &= " [ProductID] = " & lProductID

        Catch ex As Exception
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function

    'Description:       Delete SQL Statement 
    '
    'Parameters:        ID, connection
    '
    'Returns:           string
    '
    'Date of Creation:  8 April 2005
    '----------------------------------------------------------------------------------------
    'output None
    'remarks none
    Public Shared Function GetSQL_Delete_ProdAltUOM(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Removes the single row with this ID. The text is returned for the caller to execute.
        Dim sSQLCommand As String = ""
        Try

            sSQLCommand = " DELETE [ProdAltUOM] "
            sSQLCommand &= " WHERE "
            sSQLCommand &= " [ID] = " & lID

        Catch ex As Exception
            sSQLCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function

    'Description:       Select SQL Statement for Product and UOMs
    '
    'Parameters:        connection
    '                   string 
    'Returns:           string
    'Date of Creation:  12 April 2005
    '----------------------------------------------------------------------------------------
    'output None
    'remarks none
    Public Shared Function GetSQL_ProdAltUOM(ByVal typConnection As clsConnectionVars, _
    Optional ByVal sCondition As String = "", Optional ByVal sIncludeSupplierBarcode As String = "") As String
        ' Wraps the joined query in a derived table aliased [ProdAltUOM] and appends the caller's
        ' sCondition after that alias. The condition may therefore be a WHERE, an ORDER BY or a
        ' further JOIN that refers to ProdAltUOM columns and to the computed UOM_Code,
        ' UOM_Description and SupplierBarcode columns. For example, the condition " WHERE [ID] =
        ' 7" yields "SELECT * FROM ( ... ) AS [ProdAltUOM] WHERE [ID] = 7".
        Dim sSQLCommand As String = ""
        Try
            With typConnection
                sSQLCommand = " SELECT " & vbNewLine

                sSQLCommand &= " * " & vbNewLine

                sSQLCommand &= " FROM " & vbNewLine
                sSQLCommand &= " ( " & vbNewLine
                sSQLCommand &= " SELECT " & vbNewLine
                sSQLCommand &= "  ProdAltUOM.[ID] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[PrincipalID] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[ProductID] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[UOMID] " & vbNewLine
                ' The unit's code and description from the Param tables are exposed as UOM_Code
                ' and UOM_Description. Populate_ProdAltUOM reads them into _UOM_Code and
                ' _UOM_Description, and the lookup by code filters on UOM_Code.
                sSQLCommand &= "," & .chlHandler.GenerateMLFieldStatement("Code", "AltUOM", "AltUOM_ML", "UOM_Code") & vbNewLine
                sSQLCommand &= .chlHandler.GenerateMLFieldStatement("Description", "AltUOM", "AltUOM_ML", "UOM_Description") & vbNewLine
                sSQLCommand &= " ProdAltUOM.[Description] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[ConversionQty] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[Length] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[Width] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[Height] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[Volume] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[Weight] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[PrincipalBarcode] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[GTINBarcode] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[SKU] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[ListPrice] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[ListPriceDate] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[Saleable] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[Active] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[CostPrice] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[MinFillWeight] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[MaxFillWeight] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[TargetWeight] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[DeclaredWeight] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[IsAltSalesUOM] " & vbNewLine
                sSQLCommand &= ", ProdAltUOM.[CommodityID] " & vbNewLine
                ' isnull turns a missing supplier match into '', so SupplierBarcode is never NULL
                ' in the result.
                sSQLCommand &= ", isnull(SPR.Barcode, '') as SupplierBarcode"
                sSQLCommand &= " FROM [ProdAltUOM] " & vbNewLine

                ' The inner join drops any ProdAltUOM row whose UOMID has no Param row, so such
                ' rows never appear in queries built by this method.
                sSQLCommand &= " INNER JOIN [Param] AS [AltUOM] " & vbNewLine
                sSQLCommand &= "     ON ProdAltUOM.UOMID = AltUOM.ID " & vbNewLine

                ' A supplier product joins to a unit only when all of these hold: its UOMID equals
                ' the ProdAltUOM row ID, it is active, its barcode is non-blank, the barcode
                ' equals sIncludeSupplierBarcode, and the barcode differs from the row's
                ' GTINBarcode. If two such supplier rows match the same unit, that unit appears
                ' twice in the result.
                sSQLCommand &= " Left Join WMS_SupplierProduct SPR on SPR.UOMID = ProdaltUOM.ID and SPR.Barcode <> '' and SPR.Active = 1 and SPR.Barcode = " & typConnection.dbcConnector.Str2SQL(sIncludeSupplierBarcode)
                sSQLCommand &= " and SPR.Barcode <> ProdAltUOM.GTINBarcode " & vbNewLine

                ' The left join keeps units that have no translation row in Param_ML.
                sSQLCommand &= " LEFT JOIN [Param_ML] AS [AltUOM_ML] " & vbNewLine
                sSQLCommand &= "     ON AltUOM.ID = AltUOM_ML.ParamID " & vbNewLine
                ' For SQL Server, the language filter sits in the join condition, so a unit
                ' without a row in the current language still comes through with nulls in the
                ' Param_ML columns. Other database types get an inner WHERE instead, which keeps
                ' only rows with no translation at all or with one in the current language. In
                ' both cases the caller's condition is applied afterwards, in the outer query.
                If .dbcConnector.GetDatabaseType = "SQL Server" Then
                    sSQLCommand &= " AND [AltUOM_ML].[LanguageID] = " & .chlHandler.Language.CurrentLanguageID & " " & vbNewLine
                Else
                    sSQLCommand &= " WHERE [AltUOM_ML].[ID] IS NULL OR [AltUOM_ML].[LanguageID] = " & .chlHandler.Language.CurrentLanguageID & " " & vbNewLine
                End If

                sSQLCommand &= " ) AS [ProdAltUOM] " & vbNewLine
                sSQLCommand &= sCondition & vbNewLine
                ' When a supplier barcode is given and the caller's condition does not already
                ' mention supplierbarcode (compared in lower case), an OR on SupplierBarcode is
                ' appended after the caller's text. SQL gives AND precedence over OR, so " WHERE
                ' ProductID = 12 AND UOMID = 3" becomes (ProductID = 12 AND UOMID = 3) OR
                ' SupplierBarcode = the given barcode. For the appended text to form valid SQL,
                ' the caller's condition must end in a WHERE clause, not an ORDER BY.
                If sIncludeSupplierBarcode <> "" And Not sCondition.ToLower.Contains("supplierbarcode") Then
                    sSQLCommand &= " OR SupplierBarcode = " & typConnection.dbcConnector.Str2SQL(sIncludeSupplierBarcode)
                End If

            End With
        Catch ex As Exception
            ' Unlike the insert and update builders, a failure here returns whatever text had been
            ' built so far, not a LogCriticalError call.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLCommand
    End Function

    'Description:       Populate the structure with a record from a given dataset.
    '
    'Parameters:        connection
    '                   row
    '                   dataset
    '
    'Returns:           Structure
    '
    'Date of Creation:  2 July 2006
    '----------------------------------------------------------------------------------------
    'output None
    'remarks none
    Public Shared Function Populate_ProdAltUOM(ByVal typConnection As clsConnectionVars, ByVal lRow As Long, ByVal dtsDataset As DataSet) As cls_ProdAltUOM
        ' Returns a new default cls_ProdAltUOM when the dataset is empty or reports an error.
        ' Callers tell found from not found by checking a field, as the array overloads do with
        ' UOMID > 0. lRow must be a valid index into Tables(0).
        Dim typProdAltUOM As New cls_ProdAltUOM
        Try
            With typConnection
                Dim dtrDataRow As DataRow
                Dim tteReturn As TrueFalseErrorType

                tteReturn = .dbcConnector.DatasetIsEmpty(dtsDataset)
                Select Case tteReturn
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case TrueFalseErrorType.False

                        ' Every column is read by name, so the dataset must come from
                        ' GetSQL_ProdAltUOM or have InitialiseDataset's columns. A missing column,
                        ' or a DBNull in a column cast with CType, throws; the exception is
                        ' reported below and the partly filled object is still returned.
                        dtrDataRow = dtsDataset.Tables(0).Rows(lRow)
                        With typProdAltUOM
                            .ID = CType(dtrDataRow.Item("ID"), Long)
                            .PrincipalID = CType(dtrDataRow.Item("PrincipalID"), Long)
                            .ProductID = CType(dtrDataRow.Item("ProductID"), Long)
                            .UOMID = CType(dtrDataRow.Item("UOMID"), Long)
                            .Description = dtrDataRow.Item("Description").ToString
                            .ConversionQty = CType(dtrDataRow.Item("ConversionQty"), Double)
                            .Length = CType(dtrDataRow.Item("Length"), Double)
                            .Width = CType(dtrDataRow.Item("Width"), Double)
                            .Height = CType(dtrDataRow.Item("Height"), Double)
                            .Volume = CType(dtrDataRow.Item("Volume"), Double)
                            .Weight = CType(dtrDataRow.Item("Weight"), Double)
                            .PrincipalBarcode = dtrDataRow.Item("PrincipalBarcode").ToString
                            .GTINBarcode = dtrDataRow.Item("GTINBarcode").ToString
                            .SKU = dtrDataRow.Item("SKU").ToString
                            .ListPrice = CType(dtrDataRow.Item("ListPrice"), Double)
                            ' ListPriceDate is the only column checked for DBNull, so a null date
                            ' leaves the structure's value as it was instead of throwing.
                            If Not IsDBNull(dtrDataRow.Item("ListPriceDate")) Then
                                .ListPriceDate = dtrDataRow.Item("ListPriceDate")
                            End If
                            .Saleable = CType(dtrDataRow.Item("Saleable"), YesNoType)
                            .Active = CType(dtrDataRow.Item("Active"), YesNoType)
                            .CostPrice = CType(dtrDataRow.Item("CostPrice"), Double)
                            .MinFillWeight = CType(dtrDataRow.Item("MinFillWeight"), Double)
                            .MaxFillWeight = CType(dtrDataRow.Item("MaxFillWeight"), Double)
                            .TargetWeight = CType(dtrDataRow.Item("TargetWeight"), Double)
                            .DeclaredWeight = CType(dtrDataRow.Item("DeclaredWeight"), Double)
                            .IsAltSalesUOM = CType(dtrDataRow.Item("IsAltSalesUOM"), YesNoType)
                            .CommodityID = CType(dtrDataRow.Item("CommodityID"), Long)
                            ._UOM_Code = dtrDataRow.Item("UOM_Code").ToString
                            ._UOM_Description = dtrDataRow.Item("UOM_Description").ToString
                        End With

                        dtrDataRow = Nothing

                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOM

    End Function

    'Description:       Populates a whole dataset into an array of structures.
    '
    'Parameters:        connection
    '                   dataset
    '
    'Returns:           St Array
    '
    'Date of Creation:  22 April 2005
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function Populate_ProdAltUOM(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lProductID As Long = 0, Optional ByVal lPrincipalID As Long = 0) As cls_ProdAltUOM()
        ' ReDim to -1 gives a zero-length array, so the caller receives an empty array, not
        ' Nothing, when the dataset is empty or reports an error.
        Dim typProdAltUOMs() As cls_ProdAltUOM = Nothing
        Try
            ReDim typProdAltUOMs(-1)
            Dim typProdAltUOM As cls_ProdAltUOM
            Dim dlpLoopPosition As Long
            Dim tteReturn As TrueFalseErrorType

            tteReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case tteReturn
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0)
                        For dlpLoopPosition = 0 To .Rows.Count - 1

                            ' Each row is converted by the single-row DataSet overload, so its
                            ' column rules and its default-on-failure behaviour apply here too.
                            typProdAltUOM = Populate_ProdAltUOM(typConnection, dlpLoopPosition, dtsDataset)
                            ' Rows whose UOMID is not positive are skipped, and the array grows by
                            ' one element for each row kept. For example, three rows with UOMIDs
                            ' 4, 0 and 9 give a two-element array for units 4 and 9.
                            If typProdAltUOM.UOMID > 0 Then
                                ReDim Preserve typProdAltUOMs(typProdAltUOMs.Length)
                                typProdAltUOMs(typProdAltUOMs.Length - 1) = typProdAltUOM
                                ' The ProductID override applies only to a positive value, while
                                ' the PrincipalID override applies to any non-zero value. Passing
                                ' -1 as the principal therefore stamps -1 onto every kept element.
                                If lProductID > 0 Then
                                    typProdAltUOMs(typProdAltUOMs.Length - 1).ProductID = lProductID
                                End If
                                If lPrincipalID <> 0 Then
                                    typProdAltUOMs(typProdAltUOMs.Length - 1).PrincipalID = lPrincipalID
                                End If
                            End If

                        Next
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOMs
    End Function
    'Description:       Populate the structure with a record from a given datatable.
    '
    'Parameters:        row
    '                   datatable
    '                   Connection
    '
    'Returns:           Structure
    '
    'Date of Creation:  04 Jun 2008
    '----------------------------------------------------------------------------------------
    'output None
    'remarks none
    Public Shared Function Populate_ProdAltUOM(ByVal lRow As Long, ByVal dtlTable As DataTable, ByVal typConnection As clsConnectionVars) As cls_ProdAltUOM
        ' Unlike the DataSet overload, this one makes no emptiness check. A Nothing table returns
        ' the default object at once, and a row index that does not exist throws; the exception is
        ' reported and the default or partly filled object is returned.
        Dim typProdAltUOM As New cls_ProdAltUOM

        Try
            With typConnection
                Dim drwDataRow As DataRowCollection

                If IsNothing(dtlTable) Then Exit Try
                drwDataRow = dtlTable.Rows

                ' Uses the same column names and casts as the DataSet overload. Only ListPriceDate
                ' tolerates DBNull.
                typProdAltUOM.ID = CType(drwDataRow(lRow).Item("ID"), Long)
                typProdAltUOM.PrincipalID = CType(drwDataRow(lRow).Item("PrincipalID"), Long)
                typProdAltUOM.ProductID = CType(drwDataRow(lRow).Item("ProductID"), Long)
                typProdAltUOM.UOMID = CType(drwDataRow(lRow).Item("UOMID"), Long)
                typProdAltUOM.Description = drwDataRow(lRow).Item("Description").ToString
                typProdAltUOM.ConversionQty = CType(drwDataRow(lRow).Item("ConversionQty"), Double)
                typProdAltUOM.Length = CType(drwDataRow(lRow).Item("Length"), Double)
                typProdAltUOM.Width = CType(drwDataRow(lRow).Item("Width"), Double)
                typProdAltUOM.Height = CType(drwDataRow(lRow).Item("Height"), Double)
                typProdAltUOM.Volume = CType(drwDataRow(lRow).Item("Volume"), Double)
                typProdAltUOM.Weight = CType(drwDataRow(lRow).Item("Weight"), Double)
                typProdAltUOM.PrincipalBarcode = drwDataRow(lRow).Item("PrincipalBarcode").ToString
                typProdAltUOM.GTINBarcode = drwDataRow(lRow).Item("GTINBarcode").ToString
                typProdAltUOM.SKU = drwDataRow(lRow).Item("SKU").ToString
                typProdAltUOM.ListPrice = CType(drwDataRow(lRow).Item("ListPrice"), Double)
                If Not IsDBNull(drwDataRow(lRow).Item("ListPriceDate")) Then
                    typProdAltUOM.ListPriceDate = drwDataRow(lRow).Item("ListPriceDate")
                End If
                typProdAltUOM.Saleable = CType(drwDataRow(lRow).Item("Saleable"), YesNoType)
                typProdAltUOM.Active = CType(drwDataRow(lRow).Item("Active"), YesNoType)
                typProdAltUOM.CostPrice = CType(drwDataRow(lRow).Item("CostPrice"), Double)
                typProdAltUOM.MinFillWeight = CType(drwDataRow(lRow).Item("MinFillWeight"), Double)
                typProdAltUOM.MaxFillWeight = CType(drwDataRow(lRow).Item("MaxFillWeight"), Double)
                typProdAltUOM.TargetWeight = CType(drwDataRow(lRow).Item("TargetWeight"), Double)
                typProdAltUOM.DeclaredWeight = CType(drwDataRow(lRow).Item("DeclaredWeight"), Double)
                typProdAltUOM.IsAltSalesUOM = CType(drwDataRow(lRow).Item("IsAltSalesUOM"), YesNoType)
                typProdAltUOM.CommodityID = CType(drwDataRow(lRow).Item("CommodityID"), Long)
                typProdAltUOM._UOM_Code = drwDataRow(lRow).Item("UOM_Code").ToString
                typProdAltUOM._UOM_Description = drwDataRow(lRow).Item("UOM_Description").ToString


                drwDataRow = Nothing
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOM

    End Function

    'Description:       Populates a whole dataview into an array of Structures
    '
    'Parameters:        datview
    '                   connection
    '
    'Returns:           Structure Arrray
    '
    'Date of Creation:  4 Jun 2008
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function Populate_ProdAltUOM(ByVal dtvDataview As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lProductID As Long = 0, Optional ByVal lPrincipalID As Long = 0) As cls_ProdAltUOM()
        Dim typProdAltUOMs() As cls_ProdAltUOM = Nothing

        Try
            ' As in the DataSet overload, an empty array rather than Nothing comes back when there
            ' is nothing to convert.
            ReDim typProdAltUOMs(-1)
            Dim typProdAltUOM As cls_ProdAltUOM
            Dim dlpLoopPosition As Long
            With typConnection
                With dtvDataview
                    If IsNothing(.Table) Then Exit Try
                    ' AcceptChanges commits pending edits on the underlying table. Rows marked
                    ' Deleted are removed, and added or modified rows become unchanged, so the
                    ' loop never reads a deleted row, whose fields would throw. The caller's table
                    ' loses its change tracking as a side effect.
                    .Table.AcceptChanges()
                    ' The loop runs over the view's underlying Table, not over the view itself, so
                    ' the view's RowFilter and Sort affect neither which rows are returned nor
                    ' their order.
                    For dlpLoopPosition = 0 To .Table.Rows.Count - 1
                        typProdAltUOM = Populate_ProdAltUOM(dlpLoopPosition, .Table, typConnection)

                        ' Uses the same UOMID > 0 filter and the same ProductID and PrincipalID
                        ' override rules as the DataSet array overload.
                        If typProdAltUOM.UOMID > 0 Then
                            ReDim Preserve typProdAltUOMs(typProdAltUOMs.Length)
                            typProdAltUOMs(typProdAltUOMs.Length - 1) = typProdAltUOM
                            If lProductID > 0 Then
                                typProdAltUOMs(typProdAltUOMs.Length - 1).ProductID = lProductID
                            End If
                            If lPrincipalID <> 0 Then
                                typProdAltUOMs(typProdAltUOMs.Length - 1).PrincipalID = lPrincipalID
                            End If
                        End If

                    Next
                End With
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOMs

    End Function

    'key= Product ID, value = array of record
    Private Shared dicProdAltUOMCached As New Dictionary(Of Long, cls_ProdAltUOM())

    ''' <summary>
    ''' Sets the shared cache to Nothing after clearing it. Populate_ProdAltUOM_Cached recreates the
    ''' cache on its next call, so after this call every product is read from the database again.
    ''' Returns False only if an exception is caught.
    ''' </summary>
    Public Shared Function ClearProdAltUOMCache(ByVal typConnection As clsConnectionVars) As Boolean
        Try
            If Not dicProdAltUOMCached Is Nothing Then
                dicProdAltUOMCached.Clear()
                dicProdAltUOMCached = Nothing
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    'Description:       Populates all ProdAltUOM records for a specific principal/productID combination. (will also update the cached dictionary)
    '
    'Parameters:        principal id
    '                   productID
    '                   connection
    '
    'Returns:           structure array
    '
    'Date of Creation:  18 January 2011
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function Populate_ProdAltUOM_Cached(ByVal lPrincipalID As Long, ByVal lProductID As Long, _
    ByVal typConnection As clsConnectionVars) As cls_ProdAltUOM()

        ' Starts as an empty array, so the catch path returns no elements rather than Nothing.
        Dim typProdAltUOMs() As cls_ProdAltUOM = New cls_ProdAltUOM() {}
        Try

            ' Recreates the dictionary lazily after ClearProdAltUOMCache has set it to Nothing.
            If dicProdAltUOMCached Is Nothing Then
                dicProdAltUOMCached = New Dictionary(Of Long, cls_ProdAltUOM())
            End If

            ' Only principal -1 is cached, keyed by product ID alone; any other principal bypasses
            ' the dictionary and queries the database on every call. The cached path still queries
            ' with PrincipalID = -1. Each hit returns the same array instance, so changes a caller
            ' makes to its elements are seen by later callers until the cache is cleared.
            If lPrincipalID = -1 Then
                If dicProdAltUOMCached.Keys.Contains(lProductID) Then
                    Return dicProdAltUOMCached.Item(lProductID)
                Else
                    ' A failed or empty query is cached too, as the empty array
                    ' Populate_ProdAltUOM returns. That product then stays empty until the cache
                    ' is cleared.
                    dicProdAltUOMCached.Add(lProductID, Populate_ProdAltUOM(lPrincipalID, lProductID, typConnection))
                    Return dicProdAltUOMCached.Item(lProductID)
                End If
            Else
                Return Populate_ProdAltUOM(lPrincipalID, lProductID, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOMs

    End Function


    'Description:       Populates all ProdAltUOM records for a specific principal/productID combination.
    '
    'Parameters:        principal id
    '                   productID
    '                   connection
    '
    'Returns:           structure array
    '
    'Date of Creation:  04 Jun 2008
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function Populate_ProdAltUOM(ByVal lPrincipalID As Long, ByVal lProductID As Long, _
       ByVal typConnection As clsConnectionVars) As cls_ProdAltUOM()

        ' Rows come from GetProdAltUOM, so they are ordered by ID and include inactive units.
        ' Unlike the DataSet array overload, no row is dropped for its UOMID and nothing is
        ' overridden.
        Dim typProdAltUOMs() As cls_ProdAltUOM = New cls_ProdAltUOM() {}
        Try

            Dim typProdAltUOM As cls_ProdAltUOM
            Dim dlpLoopPosition As Long
            Dim tteReturn As TrueFalseErrorType
            Dim dtsDataset As DataSet

            dtsDataset = GetProdAltUOM(typConnection, lPrincipalID, lProductID)
            tteReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tteReturn = TrueFalseErrorType.False Then
                For dlpLoopPosition = 0 To dtsDataset.Tables(0).Rows.Count - 1
                    ' Grows the array to dlpLoopPosition + 1 elements before filling that slot.
                    ' With four rows the result holds indexes 0 to 3, in row order.
                    ReDim Preserve typProdAltUOMs(dlpLoopPosition)
                    typProdAltUOM = Populate_ProdAltUOM(typConnection, dlpLoopPosition, dtsDataset)
                    typProdAltUOMs(dlpLoopPosition) = typProdAltUOM
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOMs

    End Function


    'Description:       Retrieves all ProdAltUOM records for a specific principal/productID combination.
    '
    'Parameters:        connection
    '                   PrincipalID
    '                   ProductID
    '                   ActiveOnly
    '
    'Returns:           data set
    '
    'Date of Creation:  04 Jun 2008
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function GetProdAltUOM(ByVal typConnection As clsConnectionVars, ByVal lPrincipalID As Long, ByVal lProductID As Long, _
    Optional ByVal bActiveOnly As Boolean = False) As DataSet
        ' A failed query reported by the connector is replaced with InitialiseDataset's empty
        ' schema, so callers such as SetGrid can still index Tables(0) and bind to it.
        Dim dtsDataset As New DataSet
        Try
            With typConnection
                Dim sSQLCommand As String = ""
                Dim sSQLCondition As String = ""

                ' Example: principal 5, product 12 and bActiveOnly True give " WHERE [PrincipalID]
                ' = 5 AND [ProductID] = 12 AND [Active] = " followed by YesNoType.Yes's value and
                ' " ORDER BY [ID]". ORDER BY comes last, so nothing further may be appended to
                ' this condition.
                sSQLCondition = " WHERE "
                sSQLCondition &= " [PrincipalID] = " & lPrincipalID
                sSQLCondition &= " AND "
                sSQLCondition &= " [ProductID] = " & lProductID
                If bActiveOnly Then
                    sSQLCondition &= " AND "
                    sSQLCondition &= " [Active] = " & YesNoType.Yes
                End If
                sSQLCondition &= " ORDER BY [ID] "

                sSQLCommand = GetSQL_ProdAltUOM(typConnection, sSQLCondition)
                dtsDataset = .dbcConnector.GetDataSet(sSQLCommand)

                If .dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                    .chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    dtsDataset = InitialiseDataset()
                End If

                gcmlFunction.SetDefault(dtsDataset, "")
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtsDataset
    End Function

    'Description:       Retrieves a specific ProdAltUOM record using the uom
    '
    'Parameters:        connection
    '                   PrincipalID
    '                   ProductID
    '                   UOMID
    '
    'Returns:           structure
    '
    'Date of Creation:  04 Jun 2008
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function GetProdAltUOM(ByVal typConnection As clsConnectionVars, ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lUOMID As Long) As cls_ProdAltUOM
        ' Starts as Nothing, so an exception before Populate runs returns Nothing, while an empty
        ' result returns Populate's default structure.
        Dim typProdAltUOM As cls_ProdAltUOM = Nothing
        Try
            With typConnection
                Dim sSQLCommand As String = ""
                Dim sSQLCondition As String = ""
                Dim dtsDataset As DataSet

                sSQLCondition = " WHERE "
                ' The principal filter is added only for a positive ID. For 0 or a negative ID the
                ' match spans all principals, and Populate takes whichever row comes first. Only
                ' active units match.
                If lPrincipalID > 0 Then
                    sSQLCondition &= " [PrincipalID] = " & lPrincipalID
                    sSQLCondition &= " AND "
                End If
                sSQLCondition &= " [ProductID] = " & lProductID
                sSQLCondition &= " AND "
                sSQLCondition &= " [UOMID] = " & lUOMID
                sSQLCondition &= " AND Active = " & YesNoType.Yes
                sSQLCommand = GetSQL_ProdAltUOM(typConnection, sSQLCondition)

                dtsDataset = .dbcConnector.GetDataSet(sSQLCommand)
                typProdAltUOM = Populate_ProdAltUOM(typConnection, 0, dtsDataset)

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOM
    End Function

    'Description:        Retrieves a specific ProdAltUOM record using its ID
    '
    'Parameters:         ID
    '                    Connection
    '
    'Returns:            structure
    'Date of Creation:  25 June 2015
    '
    'output             None
    'remarks            
    Public Shared Function GetProdAltUOM(ByVal lProdAltUOMID As Long, ByVal typConnection As clsConnectionVars) As cls_ProdAltUOM
        ' No Active filter is applied, so inactive units are returned too. An empty result leaves
        ' the new default structure in place.
        Dim typProdAltUOM As New cls_ProdAltUOM
        Try
            With typConnection
                Dim sSQLCommand As String = ""
                Dim sSQLCondition As String = ""
                Dim dtsTemp As DataSet
                Dim tteReturn As TrueFalseErrorType

                sSQLCondition = " WHERE "
                sSQLCondition &= " [ID] = " & lProdAltUOMID
                sSQLCommand = GetSQL_ProdAltUOM(typConnection, sSQLCondition)
                dtsTemp = .dbcConnector.GetDataSet(sSQLCommand)

                ' Populate is called only when rows exist; an error is reported here and the
                ' default structure is returned.
                tteReturn = .dbcConnector.DatasetIsEmpty(dtsTemp)
                Select Case tteReturn
                    Case TrueFalseErrorType.False
                        typProdAltUOM = Populate_ProdAltUOM(typConnection, 0, dtsTemp)
                    Case TrueFalseErrorType.Error
                        .chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOM
    End Function

    'Description:        Get UOM by code
    '
    'Parameters:         Connection
    '                    Principal ID
    '                    Product ID
    '                    UOM Code
    '
    'Returns:            structure
    'Date of Creation:  25 June 2015
    '
    'output             None
    'remarks            
    Public Shared Function GetProdAltUOM(ByVal typConnection As clsConnectionVars, ByVal lPrincipal As Long, ByVal lProductID As Long, ByVal sUOMCode As String) As cls_ProdAltUOM
        Dim typProdAltUOM As New cls_ProdAltUOM
        Try
            With typConnection
                Dim sSQLCommand As String = ""
                Dim sSQLCondition As String = ""
                Dim dtsTemp As DataSet
                ' UOM_Code exists only as a column of GetSQL_ProdAltUOM's derived table, which is
                ' why this outer filter can name it. Only active units match, and if several rows
                ' match, Populate takes the first one.
                sSQLCondition = "WHERE ProductID = " & lProductID
                sSQLCondition &= " AND PrincipalID = " & lPrincipal
                sSQLCondition &= " AND UOM_Code = " & .dbcConnector.Str2SQL(sUOMCode)
                sSQLCondition &= " AND Active = " & YesNoType.Yes
                sSQLCommand = GetSQL_ProdAltUOM(typConnection, sSQLCondition)
                dtsTemp = .dbcConnector.GetDataSet(sSQLCommand)
                typProdAltUOM = Populate_ProdAltUOM(typConnection, 0, dtsTemp)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOM
    End Function

    'Description:       Gathers active UnitsOfMeasure for a product
    '                                     
    'Parameters:        Connection to database
    '                   PrincipalID
    '                   ProductID
    '
    'Returns:           List of structures
    '
    'Date of Creation:  18 Dec 2009
    '----------------------------------------------------------------------------------------
    'output None
    'remarks none
    Public Shared Function GetProductUnitsOfMeasure(ByVal lProductID As Long, ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_ProdAltUOM)
        ' Returns the active units of one principal and product, largest ConversionQty first. The
        ' list is new at the start, so it comes back empty, never Nothing, on error or when no
        ' rows are found.
        Dim lstUOMs As New List(Of cls_ProdAltUOM)
        Try
            Dim sSQLCommand As String = ""
            Dim sSQLCondition As String = ""
            Dim dtsDatarows As DataSet
            Dim tteReturn As TrueFalseErrorType
            Dim typProdAltUOM As cls_ProdAltUOM

            sSQLCondition = " WHERE "
            sSQLCondition &= " [PrincipalID] = " & lPrincipalID
            sSQLCondition &= " AND [ProductID] = " & lProductID
            sSQLCondition &= " AND [Active] = " & YesNoType.Yes
            ' The descending sort puts the unit with the highest conversion quantity at index 0 of
            ' the returned list.
            sSQLCondition &= " ORDER BY [ConversionQty] DESC"

            sSQLCommand = GetSQL_ProdAltUOM(typConnection, sSQLCondition)
            dtsDatarows = typConnection.dbcConnector.GetDataSet(sSQLCommand)
            tteReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDatarows)
            If tteReturn = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                For i As Long = 0 To dtsDatarows.Tables(0).Rows.Count - 1
                    typProdAltUOM = Populate_ProdAltUOM(typConnection, i, dtsDatarows)
                    lstUOMs.Add(typProdAltUOM)
                Next
            End If
        Catch ex As Exception
            If Not typConnection Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If
        End Try
        Return lstUOMs
    End Function

    Public Shared Function GetProductUnitsOfMeasure(ByVal typConnection As clsConnectionVars, ByVal sCond As String, Optional sSupplierBarcode As String = "") As List(Of cls_ProdAltUOM)
        Dim lstUOMs As New List(Of cls_ProdAltUOM)
        Try
            Dim sSQLCommand As String = ""
            Dim dtsDatarows As DataSet
            Dim tteReturn As TrueFalseErrorType
            Dim typProdAltUOM As cls_ProdAltUOM
            ' The caller's condition goes into the outer query unchanged. sSupplierBarcode also
            ' adds rows linked by that supplier barcode through GetSQL_ProdAltUOM's appended OR,
            ' so sCond must end in a WHERE clause when a barcode is given. Every returned row is
            ' converted, with no UOMID check.
            sSQLCommand = GetSQL_ProdAltUOM(typConnection, sCond, sSupplierBarcode)
            dtsDatarows = typConnection.dbcConnector.GetDataSet(sSQLCommand)
            tteReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDatarows)
            If tteReturn = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                For i As Long = 0 To dtsDatarows.Tables(0).Rows.Count - 1
                    typProdAltUOM = Populate_ProdAltUOM(typConnection, i, dtsDatarows)
                    lstUOMs.Add(typProdAltUOM)
                Next
            End If
        Catch ex As Exception
            If Not typConnection Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End If
        End Try
        Return lstUOMs
    End Function

    'Description:       Checks if a barcode already exists for a different UOM within the same principal
    '                                     
    'Parameters:        Connection to database
    '
    'Returns:           Boolean
    'Date of Creation:  Aug 09
    '----------------------------------------------------------------------------------------
    Public Shared Function IsUniqueBarcode(ByVal typConnection As clsConnectionVars, ByVal sBarcode As String, _
                                           ByVal lProdAltUOMID As Long, ByVal lSupplierProductID As Long) As Boolean
        Dim lstUOMs As New List(Of cls_ProdAltUOM)
        Try
            Dim sSQLCommand As String = ""
            Dim sSQLCondition As String = ""
            Dim dtsDatarows As DataSet
            Dim typProdAltUOM As cls_ProdAltUOM
            ' A blank or whitespace-only barcode counts as unique without querying. A Nothing
            ' barcode throws on Trim; the catch reports it, and the method then also returns True.
            If sBarcode.Trim = "" Then Return True

            'Should cater for asmain supplierbarcodes
            sSQLCommand = "SELECT ProdALTUOM.ID FROM ProdALTUOM "
            sSQLCommand &= " LEFT JOIN WMS_SupplierProduct SPP ON SPP.ID <> " & lSupplierProductID & " AND SPP.BARCODE <> ''  AND SPP.UOMID =  ProdALTUOM.ID "
            sSQLCommand &= " WHERE (GTINBarcode  = " & typConnection.chlHandler.DatabaseObject.Str2SQL(sBarcode)
            sSQLCommand &= " AND ProdALTUOM.ID <> " & lProdAltUOMID & " ) "
            sSQLCommand &= " OR (SPP.Barcode = " & typConnection.chlHandler.DatabaseObject.Str2SQL(sBarcode)
            sSQLCommand &= " AND SPP.ID <> " & lSupplierProductID & " ) "

            dtsDatarows = typConnection.dbcConnector.GetDataSet(sSQLCommand)
            ' A query error counts as unique, and so does any caught exception, so the method
            ' returns False only when a conflicting row was actually found.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDatarows) <> TrueFalseErrorType.Error Then
                If dtsDatarows.Tables(0).Rows.Count > 0 Then
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function
    'Description:       Initialises an empty dataset for all entities in the structure. 
    '
    'Parameters:          
    '
    'Returns:           dataset
    '
    'Date of Creation:  04 Jun 2008
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Private Shared Function InitialiseDataset() As DataSet

        ' Builds an empty table named "Table", the name a DataAdapter gives the first result, with
        ' the column names and types that Populate_ProdAltUOM and the grid expect. An errored
        ' query can therefore still be bound and indexed. SupplierBarcode is not included, and the
        ' Saleable, Active and IsAltSalesUOM flags are Integer columns.
        Dim dtsReturn As New DataSet

        dtsReturn.Tables.Add(New DataTable("Table"))
        With dtsReturn.Tables(0).Columns
            .Add(New DataColumn("ID", GetType(Long)))
            .Add(New DataColumn("PrincipalID", GetType(Long)))
            .Add(New DataColumn("ProductID", GetType(Long)))
            .Add(New DataColumn("UOMID", GetType(Long)))
            .Add(New DataColumn("UOM_Code", GetType(String)))
            .Add(New DataColumn("UOM_Description", GetType(String)))
            .Add(New DataColumn("Description", GetType(String)))
            .Add(New DataColumn("ConversionQty", GetType(Double)))
            .Add(New DataColumn("Length", GetType(Double)))
            .Add(New DataColumn("Width", GetType(Double)))
            .Add(New DataColumn("Height", GetType(Double)))
            .Add(New DataColumn("Volume", GetType(Double)))
            .Add(New DataColumn("Weight", GetType(Double)))
            .Add(New DataColumn("PrincipalBarcode", GetType(String)))
            .Add(New DataColumn("GTINBarcode", GetType(String)))
            .Add(New DataColumn("SKU", GetType(String)))
            .Add(New DataColumn("ListPrice", GetType(Double)))
            .Add(New DataColumn("ListPriceDate", GetType(Date)))
            .Add(New DataColumn("Saleable", GetType(Integer)))
            .Add(New DataColumn("Active", GetType(Integer)))
            .Add(New DataColumn("CostPrice", GetType(Double)))
            .Add(New DataColumn("MinFillWeight", GetType(Double)))
            .Add(New DataColumn("MaxFillWeight", GetType(Double)))
            .Add(New DataColumn("TargetWeight", GetType(Double)))
            .Add(New DataColumn("DeclaredWeight", GetType(Double)))
            .Add(New DataColumn("IsAltSalesUOM", GetType(Integer)))
            .Add(New DataColumn("CommodityID", GetType(Long)))

        End With
        Return dtsReturn

    End Function

    'Description:       Sets up datagrid with column styles
    '
    'Parameters:        references to datagrid
    '
    'Returns:           void
    'Date of Creation:  20 June 2005
    '----------------------------------------------------------------------------------------
    'output None
    'remarks This ensures that grid layout columns can easily be changed by altering ColIndex values
    Public Shared Sub SetTableStyle(ByRef grdGrid As DataGrid, ByVal eSystemType As WMS_CommonFunction.e_SystemType, ByVal typConnection As clsConnectionVars)
        Try
            Dim typDataGridTextBoxCol_UOM_Description As New DataGridSelectFullRow
            Dim typDataGridTextBoxCol_Description As New DataGridSelectFullRow
            Dim typDataGridTextBoxCol_ConversionQty As New DataGridSelectFullRow
            Dim typDataGridTextBoxCol_PrincipalBarcode As New DataGridSelectFullRow
            Dim typDataGridTextBoxCol_GTINBarcode As New DataGridSelectFullRow
            Dim typDataGridTextBoxCol_SKU As New DataGridSelectFullRow
            Dim typDataGridBoolCol_Saleable As New DataGridBoolCol
            Dim typDataGridBoolCol_Active As New DataGridBoolCol
            Dim typDataGridNumCol_UOMID As New DataGridSelectFullRow
            Dim typDataGridBoolCol_IsAltSalesUOM As New DataGridBoolCol

            ' Table styles are added only once per grid. A grid that already has any table style
            ' is left untouched, so a later call with a different system type or client preference
            ' does not change its columns.
            If grdGrid.TableStyles.Count > 0 Then
                Exit Sub
            End If

            ' Columns appear in the order they are added here. PrincipalBarcode and UOMID are
            ' given width 0, and both barcode columns carry the caption "Barcode".
            gcmlFunction.SetGridCol(typDataGridTextBoxCol_UOM_Description, "UOM_Description", "Unit Of Measure", 100, grdGrid, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(typDataGridTextBoxCol_Description, "Description", "Description", 100, grdGrid, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(typDataGridTextBoxCol_ConversionQty, "ConversionQty", "Conversion Qty", 100, grdGrid, HorizontalAlignment.Right, "", 1)
            ' The ConversionQty display format comes from the current language's "Decimal" format.
            typDataGridTextBoxCol_ConversionQty.Format = typConnection.chlHandler.Language.Formats("Decimal")
            gcmlFunction.SetGridCol(typDataGridTextBoxCol_PrincipalBarcode, "PrincipalBarcode", "Barcode", 0, grdGrid, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(typDataGridTextBoxCol_GTINBarcode, "GTINBarcode", "Barcode", 100, grdGrid, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(typDataGridTextBoxCol_SKU, "SKU", "SKU", 80, grdGrid, HorizontalAlignment.Left, "", 1)
            ' The Saleable column is added only for the IMS system type.
            If eSystemType = WMS_CommonFunction.e_SystemType.IMS Then
                gcmlFunction.SetGridCol(typDataGridBoolCol_Saleable, "Saleable", "Saleable", 70, grdGrid, HorizontalAlignment.Center, "", 1)
            End If
            gcmlFunction.SetGridCol(typDataGridBoolCol_Active, "Active", "Active", 70, grdGrid, HorizontalAlignment.Center, "", 1)
            gcmlFunction.SetGridCol(typDataGridNumCol_UOMID, "UOMID", "", 0, grdGrid, HorizontalAlignment.Left, "", 1)

            ' The Alt. Sales UOM column is added only when the USE_ALT_SALES_UOM client preference
            ' equals the Yes value from clsYesNoVar.
            If clsClientPreferences.GetClientPrefDefaultID("USE_ALT_SALES_UOM", typConnection) = clsYesNoVar.Yes(typConnection) Then
                gcmlFunction.SetGridCol(typDataGridBoolCol_IsAltSalesUOM, "IsAltSalesUOM", "Alt. Sales UOM", 70, grdGrid, HorizontalAlignment.Center, "", 1)
            End If
            ' Turns sorting off on the first table style, which relies on the SetGridCol calls
            ' above having created that style.
            grdGrid.TableStyles(0).AllowSorting = False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    'Description:       Sets datagrid with column styles and data
    '
    'Parameters:        references to datagrid
    '                   Principal ID
    '                   Connection
    'Returns:           void
    'Date of Creation:  4 Jun 2008
    '----------------------------------------------------------------------------------------
    'output None
    'remarks This ensures that grid layout columns can easily be changed by altering ColIndex values
    Public Shared Sub SetGrid(ByRef grdProdAltUOM As StdGrid, _
                        ByVal lPrincipalID As Long, _
                        ByVal lProductID As Long, _
                        ByVal eSystemType As WMS_CommonFunction.e_SystemType, _
                        ByVal typConnection As clsConnectionVars)
        Try
            Dim dtsDataset As DataSet
            Dim dtvDataview As DataView

            ' Reads all units of the principal and product, active or not, ordered by ID. A failed
            ' query yields the empty InitialiseDataset schema, so Tables(0) exists for the view.
            dtsDataset = GetProdAltUOM(typConnection, lPrincipalID, lProductID)
            dtvDataview = New DataView(dtsDataset.Tables(0))

            ' Styles are set before ResizeGrid looks up the GTINBarcode column index, and the data
            ' source is assigned last, after the layout is in place.
            SetTableStyle(grdProdAltUOM, eSystemType, typConnection)
            gcmlFunction.ResizeGrid(grdProdAltUOM, grdProdAltUOM.ColIndex("GTINBarcode"), 100)
            grdProdAltUOM.DataSource = dtvDataview
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    'Description:       Function which returns UOM Code and Description given a certain ID
    '
    'Parameters:        Principal ID
    '                   Connection
    'Returns:           True or false based on  validity
    'Date of Creation:  4 Jun 2008
    '----------------------------------------------------------------------------------------
    Function GetDetails(ByRef lID As Long, _
                        ByRef sCode As String, _
                        ByRef sDescription As String, _
                        ByVal sSearch1 As String, _
                        ByVal sSearch2 As String, _
                        ByVal eSearch As AdvancedTextBox.eSearchField, _
                        ByVal chlHandler As CentralHandlerLibrary.Handler) _
                        As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        ' Looks up a ProdAltUOM row by ID or by unit code, writing the found ID, code and
        ' description back through the ByRef arguments. Returns True only when exactly one row
        ' matches. ID searches ignore Active, while code searches require an active row.
        Try
            Dim sSQL As String = ""

            'Prepare SQL to verify the unit of measure
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL &= " SELECT * FROM ("
            End If
            sSQL &= " SELECT "
            sSQL &= "  [ProdAltUOM].[ID] "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "P_UOM", "P_UOM_ML", "Code")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(chlHandler, "Description", "P_UOM", "P_UOM_ML", "Description")
            sSQL &= ", [ProdAltUOM].[Active] "
            sSQL &= " FROM [ProdAltUOM] "

            ' The left joins keep a ProdAltUOM row even when its unit has no Param or translation
            ' row, unlike the inner join in GetSQL_ProdAltUOM.
            sSQL &= " LEFT JOIN Param AS P_UOM ON P_UOM.ID = ProdAltUOM.UOMID "
            sSQL &= " LEFT JOIN Param_ML AS P_UOM_ML ON [P_UOM_ML].[ParamID] = [P_UOM].[ID]"
            sSQL &= " AND [P_UOM_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbNewLine

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' Searching by ID uses lID as given and reads nothing from sCode.
                sSQL &= " WHERE [ProdAltUOM].[ID] = " & lID
            ElseIf eSearch = AdvancedTextBox.eSearchField.Code Then
                sSQL &= " ) AS ProdAltUOMs "
                ' The code is matched across all products and principals. A unit code shared by
                ' several products gives several rows, and the method then returns False.
                sSQL &= " WHERE Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                sSQL &= " AND Active = " & YesNoType.Yes
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False    'Error retrieving details, exit.
                Case YesNoType.Yes
                    Return False    ' Record not found, exit.
                Case YesNoType.No         ' Record found, is valid
                    If dtsDataset.Tables(0).Rows.Count > 1 Then 'To deal with ID based search and active records - 17 May 2021
                        Return False
                    End If
                    ' The outputs are overwritten only on the single-match path. On every False
                    ' path, lID, sCode and sDescription keep the caller's values.
                    sCode = dtsDataset.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("Description").ToString
                    lID = CType(dtsDataset.Tables(0).Rows(0).Item("ID"), Long)

                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False    'Should not get here

    End Function

    'Description:       Get originating UOM ID for stock on hand (i.e. the one that will be affected by transactions)
    '
    'Parameters:        Connection        
    '                   ProductID
    '
    'Returns:           Long
    'Date of Creation:  18 Dec 2009
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function GetProductSOH_UOMID(ByVal typConnection As clsConnectionVars, ByVal lProductID As Long) As Long

        ' Returns the ProdAltUOM row ID, not the Param UOMID, of the row whose unit equals the
        ' product's SOH_UOMID under the product's own principal. When no row matches or the query
        ' errors, control reaches End Function without a Return, so the function yields Long's
        ' default of 0.
        Try
            Dim sSQLCommand As String = ""
            Dim dtsDataset As DataSet
            Dim tteReturn As TrueFalseErrorType

            sSQLCommand = "SELECT ProdAltUOM.ID "
            sSQLCommand &= " FROM Product "
            sSQLCommand &= " INNER JOIN ProdAltUOM ON ProdAltUOM.ProductID = Product.ID"
            sSQLCommand &= "        AND ProdAltUOM.UOMID = Product.SOH_UOMID "
            sSQLCommand &= "        AND ProdAltUOM.PrincipalID = Product.PrincipalID "
            sSQLCommand &= " WHERE Product.ID = " & lProductID

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLCommand)
            tteReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case tteReturn
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    ' If more than one row matches, only the first row's ID is returned.
                    Return CType(dtsDataset.Tables(0).Rows(0).Item("ID"), Long)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    'Description:       Retrieves a specific ProdAltUOM struct for current Stock on Hand UOM for a product using principalID and productID
    '
    'Parameters:        principal id
    '                   product id
    '                   connection
    '
    'Returns:           cls_ProdAltUOM
    '
    'Date of Creation:  18 Dec 2009
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function GetProdAltUOM_SOH(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As cls_ProdAltUOM
        Dim typProdAltUOM As New cls_ProdAltUOM
        Try
            With typConnection
                Dim sSQLCommand As String = ""
                Dim sSQLCondition As String = ""
                Dim dtsDataset As DataSet

                ' The condition starts with a JOIN rather than a WHERE. Appended after
                ' GetSQL_ProdAltUOM's derived-table alias [ProdAltUOM], it joins Product to that
                ' derived table and keeps the unit equal to Product.SOH_UOMID. No Active filter is
                ' applied, and when nothing matches the default structure is returned.
                sSQLCondition = " INNER JOIN Product "
                sSQLCondition &= "    ON (Product.PrincipalID = ProdAltUOM.PrincipalID "
                sSQLCondition &= "        AND Product.ID = ProdAltUOM.ProductID "
                sSQLCondition &= "        AND Product.SOH_UOMID = ProdAltUOM.UOMID) "
                sSQLCondition &= " WHERE Product.ID = " & lProductID
                sSQLCondition &= " AND   Product.PrincipalID = " & lPrincipalID

                sSQLCommand = GetSQL_ProdAltUOM(typConnection, sSQLCondition)

                dtsDataset = .dbcConnector.GetDataSet(sSQLCommand)
                typProdAltUOM = Populate_ProdAltUOM(typConnection, 0, dtsDataset)

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOM
    End Function

    'Description:       Get UOM AltUOM struct for a productID using a uomID. If uomID is not provided, use ProductID to get the Stock on hand UOM
    '
    'Parameters:        productID
    '                   connection
    '                   [Optional] uomID
    '
    'Returns:           cls_ProdAltUOM
    '
    'Date of Creation:  18 Dec 2009
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function GetProdAltUOM_ProdUOMID(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars, _
    Optional ByVal lUOMID As Long = 0) As cls_ProdAltUOM
        Dim typProdAltUOM As New cls_ProdAltUOM
        Try
            With typConnection
                Dim sSQLCommand As String = ""
                Dim sSQLCondition As String = ""
                Dim dtsDataset As DataSet

                ' With a positive lUOMID the row is matched on product and unit alone, with no
                ' principal or Active filter; for example, product 12 and unit 3 give " WHERE
                ' ProductID = 12 AND UOMID = 3". Otherwise the product's stock-on-hand unit is
                ' chosen through the Product join, under the product's own principal.
                If lUOMID > 0 Then
                    sSQLCondition = " WHERE ProductID = " & lProductID
                    sSQLCondition &= " AND   UOMID = " & lUOMID
                Else
                    sSQLCondition = " INNER JOIN Product "
                    sSQLCondition &= "    ON (Product.PrincipalID = ProdAltUOM.PrincipalID "
                    sSQLCondition &= "        AND Product.ID = ProdAltUOM.ProductID "
                    sSQLCondition &= "        AND Product.SOH_UOMID = ProdAltUOM.UOMID) "
                    sSQLCondition &= " WHERE Product.ID = " & lProductID
                End If

                sSQLCommand = GetSQL_ProdAltUOM(typConnection, sSQLCondition)

                dtsDataset = .dbcConnector.GetDataSet(sSQLCommand)
                ' Whichever branch built the condition, only the first returned row is converted.
                ' An empty result gives the default structure.
                typProdAltUOM = Populate_ProdAltUOM(typConnection, 0, dtsDataset)

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOM
    End Function

    'Description:       Get an AltSalesUOM if there is one for the product that is not the same being passed in
    '
    'Parameters:        productID
    '                   uomID - original sales uom
    '                   connection
    '
    'Returns:           Long
    '
    'Date of Creation:  13 April 2011
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function GetAltSalesParamUOMID(ByVal lProductID As Long, ByVal lUOMID As Long, ByVal typConnection As clsConnectionVars) As Long
        ' Returns the Param UOMID of one alt-sales unit of the product, or 0 when there is none or
        ' on error. The exclusion compares the ProdAltUOM row ID with lUOMID, so the value passed
        ' is matched against row IDs. With TOP 1 and no ORDER BY, the database decides which of
        ' several alt-sales units is returned.
        Dim lReturn As Long = 0
        Try
            Dim sSQLCommand As String = ""
            Dim dtsDataset As DataSet

            ' No principal or Active filter is applied, so any row of the product flagged
            ' IsAltSalesUOM can be chosen.
            sSQLCommand = "SELECT TOP 1 UOMID FROM ProdAltUOM WHERE ProductID = " & lProductID
            sSQLCommand &= " AND ID <> " & lUOMID
            sSQLCommand &= " AND IsAltSalesUOM = " & YesNoType.Yes

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLCommand)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    lReturn = dtsDataset.Tables(0).Rows(0).Item("UOMID")
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lReturn
    End Function

    'Description:       Retrieves a specific ProdAltUOM struct for the principal shipping UOM for a product using principalID and productID
    '
    'Parameters:        principal id
    '                   product id
    '                   connection
    '
    'Returns:           cls_ProdAltUOM
    '
    'Date of Creation:  13 April 2011
    '----------------------------------------------------------------------------------------
    'output None
    'remarks 
    Public Shared Function GetProdAltUOM_Shipping(ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As cls_ProdAltUOM
        ' Takes the same shape as GetProdAltUOM_SOH but joins on Product.Shipping_UOMID, so it
        ' returns the product's shipping unit under the given principal, or a default structure
        ' when none matches.
        Dim typProdAltUOM As New cls_ProdAltUOM
        Try
            With typConnection
                Dim sSQLCommand As String = ""
                Dim sSQLCondition As String = ""
                Dim dtsDataset As DataSet

                sSQLCondition = " INNER JOIN Product "
                sSQLCondition &= "    ON (Product.PrincipalID = ProdAltUOM.PrincipalID "
                sSQLCondition &= "        AND Product.ID = ProdAltUOM.ProductID "
                ' This join condition is what selects the shipping unit; the rest of the condition
                ' matches the stock-on-hand lookup.
                sSQLCondition &= "        AND Product.Shipping_UOMID = ProdAltUOM.UOMID) "
                sSQLCondition &= " WHERE Product.ID = " & lProductID
                sSQLCondition &= " AND   Product.PrincipalID = " & lPrincipalID

                sSQLCommand = GetSQL_ProdAltUOM(typConnection, sSQLCondition)

                dtsDataset = .dbcConnector.GetDataSet(sSQLCommand)
                typProdAltUOM = Populate_ProdAltUOM(typConnection, 0, dtsDataset)

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProdAltUOM
    End Function
End Class
