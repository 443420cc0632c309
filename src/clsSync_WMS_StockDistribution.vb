' Loads and saves WMS_StockDistribution rows, each holding an amount of a product tied to a
' document type, document ID and date, plus a redistribution flag. Reads go from a GetSQL_ builder
' through `dbcConnector.GetDataSet` into Populate_WMS_StockDistributionList.
' SaveWMS_StockDistribution picks insert or update by ID, and each of those wraps its single SQL
' string in its own begin/execute/commit, rolling back and reporting on failure. The update
' builder can append a second statement that also clears the flag on related stock-taking rows.
' cls_WMS_StockDistribution is both the row object and, through its cls_Sync attributes, the
' description of which fields sync.
Imports icsSync

''' <summary>
''' Stateless shared helpers. Every method takes the connection bundle, which supplies the connector
''' and error handler.
''' </summary>
Public Class clsStockDistribution


    ''' <summary>
    ''' Same three-way DatasetIsEmpty handling as the other populate helpers: Error reports and
    ''' returns an empty list, False maps rows, and the remaining outcome returns an empty list.
    ''' Every column except DocumentDate is read without a NULL check.
    ''' </summary>
    Public Shared Function Populate_WMS_StockDistributionList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_StockDistribution)
        Dim lstWMS_StockDistribution As New List(Of cls_WMS_StockDistribution)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    For Each rwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typWMS_StockDistribution As New cls_WMS_StockDistribution
                        typWMS_StockDistribution.ID = rwRow("ID")
                        typWMS_StockDistribution.ProductID = rwRow("ProductID")
                        typWMS_StockDistribution.DocumentType = rwRow("DocumentType")
                        typWMS_StockDistribution.DocumentID = rwRow("DocumentID")
                        ' A NULL date is skipped, so DocumentDate keeps the default Date value.
                        If Not IsDBNull(rwRow("DocumentDate")) Then
                            typWMS_StockDistribution.DocumentDate = rwRow("DocumentDate")
                        End If
                        typWMS_StockDistribution.DistributedAmount = rwRow("DistributedAmount")
                        typWMS_StockDistribution.NeedsRedistributionFlag = rwRow("NeedsRedistributionFlag")
                        lstWMS_StockDistribution.Add(typWMS_StockDistribution)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstWMS_StockDistribution
    End Function

    ''' <summary>
    ''' Runs one UPDATE in its own transaction. The commit only happens after the statement
    ''' succeeded. Any False result rolls back and reports the connector's stored exception.
    ''' </summary>
    Public Shared Function UpdateWMS_StockDistribution(ByVal typWMS_StockDistribution As cls_WMS_StockDistribution, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Update_WMS_StockDistribution(typWMS_StockDistribution, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The commit result also feeds bResult, so a failed commit takes the same rollback
            ' path as a failed statement.
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception anywhere after BeginTransaction also rolls back, so no transaction is
            ' left open by this method.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Same transaction pattern as the update. After reporting a failure it also calls
    ''' ClearErrorException on the connector. The new row's ID is not read back into the object.
    ''' </summary>
    Public Shared Function InsertWMS_StockDistribution(ByVal typWMS_StockDistribution As cls_WMS_StockDistribution, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Insert_WMS_StockDistribution(typWMS_StockDistribution, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult Then bResult = typConnection.dbcConnector.CommitTransaction()
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' ID 0 marks an object not yet stored. For example, a new object goes to
    ''' InsertWMS_StockDistribution, while one loaded with ID 42 becomes `UPDATE ... WHERE [ID] =
    ''' 42`. Insert does not write the new ID back, so the object's ID stays 0 after saving.
    ''' </summary>
    Public Shared Function SaveWMS_StockDistribution(ByVal typWMS_StockDistribution As cls_WMS_StockDistribution, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSavedOK As Boolean = False
        If typWMS_StockDistribution.ID = 0 Then
            bSavedOK = InsertWMS_StockDistribution(typWMS_StockDistribution, typConnection)
        Else
            bSavedOK = UpdateWMS_StockDistribution(typWMS_StockDistribution, typConnection)
        End If
        Return bSavedOK
    End Function

    ''' <summary>
    ''' Leaves out [ID], so the database assigns it. DocumentDate goes through Date2SQL, so the SQL
    ''' form of the date comes from the connector.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_StockDistribution(ByVal typWMS_StockDistribution As cls_WMS_StockDistribution, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_StockDistribution
                sSQL = " INSERT INTO [WMS_StockDistribution] "
                sSQL &= " ( "
                sSQL &= "  [ProductID] "
                sSQL &= ", [DocumentType] "
                sSQL &= ", [DocumentID] "
                sSQL &= ", [DocumentDate] "
                sSQL &= ", [DistributedAmount] "
                sSQL &= ", [NeedsRedistributionFlag] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ProductID
                sSQL &= ", " & .DocumentType
                sSQL &= ", " & .DocumentID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                ' Invariant culture always writes a '.' decimal separator, whatever the machine's
                ' culture. For example, 12.5 becomes "12.5", whereas a comma culture's "12,5"
                ' would read as two separate values in the VALUES list.
                sSQL &= ", " & .DistributedAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .NeedsRedistributionFlag
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the UPDATE for one row by [ID]. In one case it adds a second UPDATE after a newline,
    ''' so both run in the single ExecTransaction call made by UpdateWMS_StockDistribution.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_StockDistribution(ByVal typWMS_StockDistribution As cls_WMS_StockDistribution, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_StockDistribution
                sSQL = " UPDATE [WMS_StockDistribution] "
                sSQL &= " SET "
                sSQL &= " [ProductID] = " & .ProductID
                sSQL &= ", [DocumentType] = " & .DocumentType
                sSQL &= ", [DocumentID] = " & .DocumentID
                sSQL &= ", [DocumentDate] = " & typConnection.dbcConnector.Date2SQL(.DocumentDate)
                sSQL &= ", [DistributedAmount] = " & .DistributedAmount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [NeedsRedistributionFlag] = " & .NeedsRedistributionFlag
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= (.ID) & vbNewLine
                ' When the saved row is of type PurchaseOrderInvoiced and its flag is NO, every
                ' StockTaking row with the same DocumentID also gets NO. For example, DocumentID
                ' 15 clears the flag on StockTaking rows for document 15. `And` evaluates both
                ' sides, which is harmless here because neither side has effects.
                If .DocumentType = eStockDistributionType.PurchaseOrderInvoiced And .NeedsRedistributionFlag = ICS_Enums.cls_ICS_Enums.NO Then
                    sSQL &= " UPDATE WMS_StockDistribution SET NeedsRedistributionFlag = " & ICS_Enums.cls_ICS_Enums.NO & " WHERE DocumentID = " & .DocumentID & " AND DocumentType = " & eStockDistributionType.StockTaking
                End If
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Deletes the single row matched by [ID].
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_StockDistribution(ByVal typWMS_StockDistribution As cls_WMS_StockDistribution, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Try
            sSQL = " DELETE [WMS_StockDistribution] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWMS_StockDistribution.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Plain SELECT of every mapped column. The condition is appended after FROM as it stands and
    ''' must include its own WHERE or ORDER BY.
    ''' </summary>
    Public Shared Function GetSQL_WMS_StockDistribution(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [DocumentType] "
            sSQL &= ", [DocumentID] "
            sSQL &= ", [DocumentDate] "
            sSQL &= ", [DistributedAmount] "
            sSQL &= ", [NeedsRedistributionFlag] "
            sSQL &= " FROM [WMS_StockDistribution] " & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause for the string overload. When no row matches, the result is
    ''' a new default object.
    ''' </summary>
    Public Shared Function GetWMS_StockDistribution(ByVal lWMS_StockDistributionID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_StockDistribution
        Dim typWMS_StockDistribution As New cls_WMS_StockDistribution
        Try
            typWMS_StockDistribution = GetWMS_StockDistribution(" WHERE [ID] = " & lWMS_StockDistributionID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_StockDistribution
    End Function

    ''' <summary>
    ''' Returns only the first match, or a new default object when there is none. After an
    ''' exception, control reaches End Function and the caller gets Nothing.
    ''' </summary>
    Public Shared Function GetWMS_StockDistribution(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_StockDistribution
        Try
            Dim sSQL As String = GetSQL_WMS_StockDistribution(typConnection, sSearchClause)
            Dim lstWMS_StockDistribution As List(Of cls_WMS_StockDistribution) = Populate_WMS_StockDistributionList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If lstWMS_StockDistribution.Count > 0 Then
                Return lstWMS_StockDistribution(0)
            Else
                Return New cls_WMS_StockDistribution
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns every matching row. The list is empty when nothing matches or an error occurs.
    ''' </summary>
    Public Shared Function GetWMS_StockDistributionList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_WMS_StockDistribution)
        Dim lstWMS_StockDistribution As New List(Of cls_WMS_StockDistribution)
        Try
            Dim sSQL As String = GetSQL_WMS_StockDistribution(typConnection, sSearchClause)
            lstWMS_StockDistribution = Populate_WMS_StockDistributionList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstWMS_StockDistribution
    End Function
    ''' <summary>
    ''' Bulk flag update for one document across several document types. The type list is joined
    ''' into an IN list and the enum value is written as its integer. For example, types {1, 3},
    ''' document 15 and a value of 1 give `SET [NeedsRedistributionFlag] = 1 WHERE [DocumentType] IN
    ''' (1, 3) AND [DocumentID] IN (15)`. Only the SQL is returned; the caller runs it.
    ''' </summary>
    Public Shared Function GetSQL_UpdateNeedsDistributionFlag(lstDocumentTypeEnum As List(Of Long), lDocumentRefID As Long, ynValue As DBConnector.YesNoType, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Try
            Dim strDocumentTypeIDs As String = String.Join(", ", lstDocumentTypeEnum.ToArray)
            sSQL = " UPDATE [WMS_StockDistribution] "
            sSQL &= " SET "
            sSQL &= "   [NeedsRedistributionFlag] = " & CInt(ynValue)
            sSQL &= " WHERE [DocumentType] IN (" & strDocumentTypeIDs & ")" & vbNewLine
            sSQL &= " AND [DocumentID] IN (" & lDocumentRefID & ")" & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


End Class

''' <summary>
''' Row object for one WMS_StockDistribution record. The cls_Sync attributes on the class and its
''' fields mark the table and each column as taking part in sync or not.
''' </summary>
<cls_Sync.Table("WMS_StockDistribution", IsSync:=True, SyncType:="daldeRel.cls_Sync")>
Public Class cls_WMS_StockDistribution
    Inherits cls_Sync

    ''' <summary>
    ''' Excluded from sync. It is the local identity column: the INSERT leaves it out, and a value
    ''' of 0 means the row is unsaved.
    ''' </summary>
    <cls_Sync.Field(Sync:=False)>
    Public ID As Long
    ''' <summary>
    ''' Synced through the GUID lookup settings named in the attribute, rather than as a raw local
    ''' ID.
    ''' </summary>
    <cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_Product", GUIDLookup:=True, GUIDLookupTable:="Product")>
    Public ProductID As Long
    <cls_Sync.Field(Sync:=True)>
    Public DocumentType As Integer
    <cls_Sync.Field(Sync:=True)>
    Public DocumentID As Long
    <cls_Sync.Field(Sync:=True)>
    Public DocumentDate As Date
    <cls_Sync.Field(Sync:=True)>
    Public DistributedAmount As Double
    ''' <summary>
    ''' Stored as an Integer and compared with `ICS_Enums.cls_ICS_Enums.NO` in
    ''' GetSQL_Update_WMS_StockDistribution.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public NeedsRedistributionFlag As Integer

End Class
