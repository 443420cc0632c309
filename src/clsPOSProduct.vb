' Reads and writes rows of the POSProduct table through the connection object passed to every
' method, which carries both the database connector and the error handler. Each write method opens
' a transaction and runs SQL text from the matching GetSQL_ builder. It commits on success and
' otherwise rolls back and reports through the handler. Reads build a SELECT with
' GetSQL_POSProduct plus a caller-supplied clause, fetch a DataSet and map it to cls_POSProduct
' objects with Populate_POSProduct. Inserting a product also inserts its attribute list, stamping
' each attribute with the new product ID. Failures are reported rather than thrown, so callers see
' False, an empty string, a blank object or an empty list.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports ManageParameters.clsParameter
Imports SystemPublicInterface
Imports SystemPublicInterface.cls_POSProduct

Public Class clsPOSProduct

    ''' <summary>
    ''' Maps every row of the dataset's first table to a cls_POSProduct built with the connection,
    ''' keeping row order. DatasetIsEmpty has three outcomes. Error reports the connector's stored
    ''' exception and yields an empty list, True (no rows) yields an empty list without a report,
    ''' and False fills the list. The list is declared outside the Try, so if a conversion fails
    ''' part way, for example CLng on a null ID, the rows already added are still returned after the
    ''' handler reports the exception.
    ''' </summary>
    Public Shared Function Populate_POSProduct(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_POSProduct)
        Dim typResult As New List(Of cls_POSProduct)
        Try
            Dim eEmptyDataset As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eEmptyDataset <> TrueFalseErrorType.Error Then
                If eEmptyDataset = TrueFalseErrorType.False Then
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typRecord As New cls_POSProduct(typConnection)
                        typRecord.ID = CLng(drwRow("ID"))
                        typRecord.ProductID = CLng(drwRow("ProductID"))
                        ' ToString turns a database null into an empty string, so the text fields
                        ' do not throw here the way the CLng conversions can.
                        typRecord.Name = drwRow("Name").ToString
                        typRecord.Description = drwRow("Description").ToString
                        typRecord.SQLFilter = drwRow("SQLFilter").ToString

                        typResult.Add(typRecord)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_POSProduct inside its own transaction, and returns True
    ''' only when both the execution and the commit succeed. The row is chosen by the object's ID,
    ''' so that ID must already be set.
    ''' </summary>
    Public Shared Function UpdatePOSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As clsConnectionVars) As Boolean
        UpdatePOSProduct = False
        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            strSQL = clsPOSProduct.GetSQL_Update_POSProduct(typPOSProduct, typConnection)
            UpdatePOSProduct = typConnection.dbcConnector.ExecTransaction(strSQL)

            If UpdatePOSProduct Then
                ' Commit is attempted only after a successful execute. A failed commit turns the
                ' result False, which sends control into the rollback below.
                UpdatePOSProduct = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A False result from either the execute or the commit rolls back and reports the
            ' exception the connector stored for that failure.
            If Not UpdatePOSProduct Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Exceptions roll back too, and the function returns the value it last assigned.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the product and then its attribute rows while the same transaction is open. The
    ''' product insert, every attribute insert and the commit decide the return value.
    ''' </summary>
    Public Shared Function InsertPOSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As clsConnectionVars) As Boolean
        InsertPOSProduct = False
        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            strSQL = clsPOSProduct.GetSQL_Insert_POSProduct(typPOSProduct, typConnection)
            InsertPOSProduct = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' Identity() is read straight after the product INSERT so the generated key is written
            ' onto the passed object, and callers see the new ID through typPOSProduct itself.
            typPOSProduct.ID = typConnection.dbcConnector.Identity()

            ' The attribute reference type is looked up from the POS_ATTRIBUTE_REFERENCE parameter
            ' class using the POS_Product enum member, and stored on the product so every
            ' attribute receives the same value.
            typPOSProduct.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_Product, False).ID
            For Each typAttribute As cls_POSAttribute In typPOSProduct.AttributeList
                typAttribute.ReferenceID = typPOSProduct.ID
                typAttribute.ReferenceTypeID = typPOSProduct.ReferenceTypeID
                ' Once any insert has failed, the loop still stamps ReferenceID and
                ' ReferenceTypeID on the remaining attributes but skips inserting them. For
                ' example, with three attributes where the second insert fails, the third is
                ' stamped but never inserted, and the result stays False.
                If InsertPOSProduct Then
                    InsertPOSProduct = DBStructure.clsPOSAttribute.InsertPOSAttribute(typAttribute, typConnection)
                End If
            Next

            ' Commits only when the product insert and every attribute insert succeeded.
            If InsertPOSProduct Then
                InsertPOSProduct = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not InsertPOSProduct Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' The connector's stored error is cleared once it has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row whose ID matches the object's ID in its own transaction, ignoring the
    ''' object's other fields. It returns True only if both the DELETE and the commit succeed.
    ''' </summary>
    Public Shared Function DeletePOSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As clsConnectionVars) As Boolean
        DeletePOSProduct = False
        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            strSQL = clsPOSProduct.GetSQL_Delete_POSProduct(typPOSProduct, typConnection)
            DeletePOSProduct = typConnection.dbcConnector.ExecTransaction(strSQL)

            If DeletePOSProduct Then
                DeletePOSProduct = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not DeletePOSProduct Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the INSERT text for every column except ID. Numeric ProductID is appended in its
    ''' string form, while the text fields pass through the connector's Str2SQL. For ProductID 12
    ''' the VALUES list opens with 12, followed by the Str2SQL form of each text field. On an
    ''' exception it reports and returns an empty string, which InsertPOSProduct still hands to
    ''' ExecTransaction.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_POSProduct = ""
        Try
            With typPOSProduct
                GetSQL_Insert_POSProduct = " INSERT INTO [POSProduct] "
                GetSQL_Insert_POSProduct &= " ( "
                GetSQL_Insert_POSProduct &= "  [ProductID] "
                GetSQL_Insert_POSProduct &= ", [Name] "
                GetSQL_Insert_POSProduct &= ", [Description] "
                GetSQL_Insert_POSProduct &= ", [SQLFilter] "
                GetSQL_Insert_POSProduct &= " ) "
                GetSQL_Insert_POSProduct &= " VALUES "
                GetSQL_Insert_POSProduct &= " ( "
                GetSQL_Insert_POSProduct &= "  " & .ProductID
                GetSQL_Insert_POSProduct &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Insert_POSProduct &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_POSProduct &= ", " & typConnection.dbcConnector.Str2SQL(.SQLFilter)
                GetSQL_Insert_POSProduct &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_POSProduct = ""
        End Try
    End Function
    ''' <summary>
    ''' Builds an UPDATE that rewrites ProductID, Name, Description and SQLFilter for the row whose
    ''' ID equals the object's ID. For ID 7 the text ends with WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_POSProduct = ""
        Try
            With typPOSProduct
                GetSQL_Update_POSProduct = " UPDATE [POSProduct] "
                GetSQL_Update_POSProduct &= " SET "
                GetSQL_Update_POSProduct &= "  [ProductID] = " & .ProductID
                GetSQL_Update_POSProduct &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Update_POSProduct &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_POSProduct &= ", [SQLFilter] = " & typConnection.dbcConnector.Str2SQL(.SQLFilter)
                GetSQL_Update_POSProduct &= " WHERE "
                GetSQL_Update_POSProduct &= " [ID] "
                GetSQL_Update_POSProduct &= " = " & .ID

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_POSProduct = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds DELETE [POSProduct] WHERE [ID] = n from the object's ID alone.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSProduct(ByVal typPOSProduct As cls_POSProduct, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_POSProduct = ""
        Try
            GetSQL_Delete_POSProduct = " DELETE [POSProduct] "
            GetSQL_Delete_POSProduct &= " WHERE "
            GetSQL_Delete_POSProduct &= " [ID] = " & typPOSProduct.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_POSProduct = ""
        End Try
    End Function

    ''' <summary>
    ''' Returns a SELECT of all five columns with sCondition appended verbatim after the FROM, so
    ''' the caller must supply the leading WHERE and any ORDER BY. An empty condition selects every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_POSProduct(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_POSProduct = ""
        Try
            GetSQL_POSProduct = " SELECT "
            GetSQL_POSProduct &= "  [ID] "
            GetSQL_POSProduct &= ", [ProductID] "
            GetSQL_POSProduct &= ", [Name] "
            GetSQL_POSProduct &= ", [Description] "
            GetSQL_POSProduct &= ", [SQLFilter] "
            GetSQL_POSProduct &= " FROM [POSProduct] "
            GetSQL_POSProduct &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_POSProduct = ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up by primary key by wrapping the ID in a WHERE clause and delegating to the string
    ''' overload, so ID 42 becomes WHERE [ID] = 42.
    ''' </summary>
    Public Shared Function GetPOSProduct(ByVal lPOSProductID As Long, ByVal typConnection As clsConnectionVars) As cls_POSProduct
        GetPOSProduct = New cls_POSProduct
        Try
            GetPOSProduct = clsPOSProduct.GetPOSProduct(" WHERE [ID] = " & lPOSProductID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the first row matched by the clause. When nothing matches, Populate_POSProduct
    ''' returns an empty list, so indexing (0) raises an exception. That exception is caught and
    ''' reported, and the caller gets the blank cls_POSProduct created at the start.
    ''' </summary>
    Public Shared Function GetPOSProduct(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSProduct
        GetPOSProduct = New cls_POSProduct
        Try
            Dim strSQL As String = ""
            strSQL = clsPOSProduct.GetSQL_POSProduct(typConnection, sSearchClause)

            GetPOSProduct = clsPOSProduct.Populate_POSProduct(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)(0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns all matching rows as a list, which is empty when nothing matches or on error.
    ''' </summary>
    Public Shared Function GetPOSProductList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSProduct)
        GetPOSProductList = New List(Of cls_POSProduct)
        Try
            Dim strSQL As String = ""
            strSQL = clsPOSProduct.GetSQL_POSProduct(typConnection, sSearchClause)

            GetPOSProductList = clsPOSProduct.Populate_POSProduct(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Answers whether a POSProduct row already uses sCode as its Name. lExceptID leaves one row
    ''' out of the check: when renaming the row with ID 7, passing 7 stops its own current name from
    ''' counting as a duplicate. The default of 0 excludes only a row with ID 0. A dataset error is
    ''' reported and returns False.
    ''' </summary>
    Public Shared Function IsExist_POSProduct(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        IsExist_POSProduct = False
        Try
            Dim strSQL As String = ""
            strSQL = clsPOSProduct.GetSQL_POSProduct(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsTypes As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty returning False means matching rows were found, so the name is taken.
            ' True means none were found.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTypes)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    IsExist_POSProduct = False
                Case TrueFalseErrorType.False
                    IsExist_POSProduct = True
                Case TrueFalseErrorType.True
                    IsExist_POSProduct = False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
