' Maps rows of the MFG_ProductionLineCycleVariant table to cls_MFG_ProductionLineCycleVariant
' objects and back, building SELECT, INSERT, UPDATE and DELETE statements by string concatenation.
' Reads go from GetSQL_MFG_ProductionLineCycleVariant through
' typConnection.dbcConnector.GetDataSet into Populate_MFG_ProductionLineCycleVariantList, and the
' single-object lookups take the first item of that list. Inserts and updates build their SQL with
' the matching GetSQL_ builder and run it inside a transaction that is begun, executed, then
' committed or rolled back on the same dbcConnector. Every method catches its own exceptions and
' passes them to typConnection.chlHandler.Err_Handler, then returns whatever default or partial
' value it holds at that point.
Imports System.Web

''' <summary>
''' All members are Shared and no fields are declared, so nothing is kept between calls; each call
''' works only through the typConnection it is given.
''' </summary>
Public Class clsMFG_ProductionLineCycleVariant

    ''' <summary>
    ''' Turns the rows of the first table in dtsDataset into objects, one per row, in the table's
    ''' row order.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineCycleVariantList(dtsDataset As DataSet,
                                                                       typConnection As clsConnectionVars,
                                                                       Optional iRow As Integer = 0) As List(Of cls_MFG_ProductionLineCycleVariant)
        '-------------------------------------------------------------
        ' Called by:	GetMFG_ProductionLineCycleVariantList()
        '			    
        '--------------------------------------------------------------
        Dim typMFG_ProductionLineCycleVariantList As New List(Of cls_MFG_ProductionLineCycleVariant)
        Try
            ' DatasetIsEmpty gives a three-way answer: Error reports the connector's stored
            ' exception, False means there are rows to convert, and True matches no case, so an
            ' empty dataset returns the empty list with no message.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    'Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                            typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    'Start processing
                    '----------------------
                    'Convert the items in the Dataset to the items in the Collection
                    '------------------------------------------------------------
                    For Each rowData As DataRow In dtsDataset.Tables(0).Rows
                        ' A new object is created per row, so each list item is independent of the
                        ' others.
                        Dim typMFG_ProductionLineCycleVariant As New cls_MFG_ProductionLineCycleVariant
                        With typMFG_ProductionLineCycleVariant
                            ' Columns are read by name; if one is missing or cannot convert, the
                            ' exception goes to the Catch and the list is returned with only the
                            ' rows converted before the failing one.
                            .ID = rowData.Item("ID")
                            .ProductLineCycleLineID = rowData.Item("ProductLineCycleLineID")
                            .ProductID = rowData.Item("ProductID")
                            ' BOMID is the only column allowed to be NULL; DBNull becomes Nothing.
                            ' IIf evaluates both branches, which is harmless here because neither
                            ' branch can throw.
                            .BOMID = IIf(rowData.Item("BOMID") Is DBNull.Value, Nothing, rowData.Item("BOMID"))
                            .Qty = rowData.Item("Qty")
                            .Position = rowData.Item("Position")
                        End With
                        typMFG_ProductionLineCycleVariantList.Add(typMFG_ProductionLineCycleVariant)
                        rowData = Nothing
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                    ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_ProductionLineCycleVariantList
    End Function

    ''' <summary>
    ''' Fills one object from a single DataRowView, using the same column mapping as the list
    ''' version.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineCycleVariant(drvLine As DataRowView, typConnection As clsConnectionVars) As cls_MFG_ProductionLineCycleVariant
        '----------------------------------------------------------------------
        ' Populate the Object with one provided record
        '
        '----------------------------------------------------------------------
        Dim typMFG_ProductionLineCycleVariantObject As New cls_MFG_ProductionLineCycleVariant
        Try
            ' A missing row is reported with the connector's last stored exception, and the caller
            ' still gets a new, unfilled object back.
            If drvLine Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                           typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                With drvLine
                    typMFG_ProductionLineCycleVariantObject.ID = .Item("ID")
                    typMFG_ProductionLineCycleVariantObject.ProductLineCycleLineID = .Item("ProductLineCycleLineID")
                    typMFG_ProductionLineCycleVariantObject.ProductID = .Item("ProductID")
                    typMFG_ProductionLineCycleVariantObject.BOMID = IIf(.Item("BOMID") Is DBNull.Value, Nothing, .Item("BOMID"))
                    typMFG_ProductionLineCycleVariantObject.Qty = .Item("Qty")
                    typMFG_ProductionLineCycleVariantObject.Position = .Item("Position")
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                    ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_ProductionLineCycleVariantObject
    End Function

    Public Shared Function UpdateMFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant,
                                                   typConnection As clsConnectionVars) As Boolean
        '----------------------------------------------------------------------
        ' Purpose:
        ' Arguments:                  
        ' Returns:      
        '----------------------------------------------------------------------
        Dim bSuccess As Boolean = False
        Try
            ' The transaction is opened before the SQL is built, so a failure while building it is
            ' also covered by the rollback in the Catch.
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Update_MFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' CommitTransaction runs only if ExecTransaction returned True; if either returns
            ' False, bSuccess is False and the block below rolls back and reports.
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
            If (Not bSuccess) Then
                'error has already been logged, just alert the user 
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                   typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            'roll back if something goes wrong
            typConnection.dbcConnector.RollbackTransaction()
            ' Any exception from SQL building or the connector also rolls back and is reported,
            ' then bSuccess is returned as it stood when the exception was thrown.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                   ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Same begin, execute, commit-or-rollback sequence as the update, using the INSERT statement
    ''' instead.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant,
                                                   typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = GetSQL_Insert_MFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()
            If (Not bSuccess) Then
                'error has already been logged, just alert the user 
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                       typConnection.dbcConnector.GetErrorException,
                                                       MsgBoxStyle.Critical)
                ' After the failure is reported, the connector's stored error is cleared, a step
                ' the update path does not take.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                   ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess

    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the inserted row's ID comes from the database and
    ''' typTemp.ID is ignored.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant,
                                                            typConnection As clsConnectionVars) As String
        Dim sSQLQuery As String = ""
        Dim typTemp As cls_MFG_ProductionLineCycleVariant
        Try
            typTemp = typMFG_ProductionLineCycleVariant
            sSQLQuery = " INSERT INTO [MFG_ProductionLineCycleVariant] "
            sSQLQuery &= " ( "
            sSQLQuery &= "  [ProductLineCycleLineID] "
            sSQLQuery &= ", [ProductID] "
            sSQLQuery &= ", [BOMID] "
            sSQLQuery &= ", [Qty] "
            sSQLQuery &= ", [Position] "
            sSQLQuery &= " ) "
            sSQLQuery &= " VALUES "
            sSQLQuery &= " ( "
            ' Values are appended without quotes, so each one is written as a bare literal. For
            ' example, 12, 7, 3, 5 and 1 give the values part " (   12, 7, 3, 5, 1 ) ".
            sSQLQuery &= "  " & typTemp.ProductLineCycleLineID
            sSQLQuery &= ", " & typTemp.ProductID
            sSQLQuery &= ", " & typTemp.BOMID
            sSQLQuery &= ", " & typTemp.Qty
            sSQLQuery &= ", " & typTemp.Position
            sSQLQuery &= " ) "
            typTemp = Nothing

        Catch ex As Exception
            ' On failure, the returned text becomes a call to LogCriticalError with this method's
            ' name, so a caller that executes the result runs that call instead of a half-built
            ' INSERT.
            sSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                    ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLQuery
    End Function

    ''' <summary>
    ''' Rewrites every column except ID for the row whose ID equals typTemp.ID. For example, ID 42
    ''' ends the statement with " WHERE  [ID]  = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant,
                                                   typConnection As clsConnectionVars) As String
        Dim sSQLQuery As String = ""
        Dim typTemp As cls_MFG_ProductionLineCycleVariant
        Try
            typTemp = typMFG_ProductionLineCycleVariant
            sSQLQuery = " UPDATE [MFG_ProductionLineCycleVariant] "
            sSQLQuery &= " SET "
            sSQLQuery &= "  [ProductLineCycleLineID] = " & typTemp.ProductLineCycleLineID
            sSQLQuery &= ", [ProductID] = " & typTemp.ProductID
            sSQLQuery &= ", [BOMID] = " & typTemp.BOMID
            sSQLQuery &= ", [Qty] = " & typTemp.Qty
            sSQLQuery &= ", [Position] = " & typTemp.Position
            sSQLQuery &= " WHERE "
            sSQLQuery &= " [ID] "
            sSQLQuery &= " = "
            sSQLQuery &= typTemp.ID
            typTemp = Nothing

        Catch ex As Exception
            ' Same fallback as the insert builder: the caller receives a LogCriticalError call
            ' carrying this method's name.
            sSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                    ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLQuery
    End Function

    ''' <summary>
    ''' Only builds the text; nothing in this class executes it, so the caller has to run it. With
    ''' ID 42 it gives " DELETE [MFG_ProductionLineCycleVariant]  WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant,
                                                   typConnection As clsConnectionVars) As String
        Dim sSQLQuery As String = ""
        Try
            sSQLQuery = " DELETE [MFG_ProductionLineCycleVariant] "
            sSQLQuery &= " WHERE "
            sSQLQuery &= " [ID] = " & typMFG_ProductionLineCycleVariant.ID

        Catch ex As Exception
            sSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                    ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLQuery
    End Function

    ''' <summary>
    ''' Shared by both lookups and the list method, so any change to the column list here must match
    ''' the column names read in the two Populate methods.
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionLineCycleVariant(typConnection As clsConnectionVars,
                                                   Optional sCondition As String = "") As String
        '----------------------------------
        ' Retrieves the sql statement for the 
        ' base 'MFG_ProductionLineCycleVariant' Table itself
        '----------------------------------
        Dim sSQLQuery As String = ""
        Try
            sSQLQuery = " SELECT "
            sSQLQuery &= "  [ID] "
            sSQLQuery &= ", [ProductLineCycleLineID] "
            sSQLQuery &= ", [ProductID] "
            sSQLQuery &= ", [BOMID] "
            sSQLQuery &= ", [Qty] "
            sSQLQuery &= ", [Position] "
            sSQLQuery &= " FROM [MFG_ProductionLineCycleVariant] "
            ' sCondition is appended with nothing in between, so it must begin with a space and
            ' its own keyword, such as " WHERE [ProductID] = 7". The empty default selects every
            ' row.
            sSQLQuery &= sCondition

        Catch ex As Exception
            sSQLQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                    ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLQuery
    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = " plus the ID, so 42 gives " WHERE [ID] = 42", and hands that clause
    ''' to the overload below.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycleVariant(lMFG_ProductionLineCycleVariantID As Long, typConnection As clsConnectionVars) As cls_MFG_ProductionLineCycleVariant
        '----------------------------------------------------------------
        'Purpose:   Return the MFG_ProductionLineCycleVariant Object with the corresponding ID
        '           If none exists then return a new MFG_ProductionLineCycleVariant Object
        'Parameters: MFG_ProductionLineCycleVariantID
        '			
        'Returns:   MFG_ProductionLineCycleVariantObject
        '----------------------------------------------------------------
        Dim typMFG_ProductionLineCycleVariant As New cls_MFG_ProductionLineCycleVariant
        Try
            ' The object created above is replaced by the overload's result and is only returned
            ' if this line throws.
            typMFG_ProductionLineCycleVariant = GetMFG_ProductionLineCycleVariant(" WHERE [ID] = " & lMFG_ProductionLineCycleVariantID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                    ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_ProductionLineCycleVariant
    End Function

    ''' <summary>
    ''' Returns the first matching object, a new empty object when nothing matches, or Nothing if an
    ''' exception occurs before the result variable is assigned.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycleVariant(sSearchClause As String, typConnection As clsConnectionVars) As cls_MFG_ProductionLineCycleVariant
        '----------------------------------------------------------------
        'Purpose:   Return the MFG_ProductionLineCycleVariant Object matching the search clause
        '           If none exists then return a new MFG_ProductionLineCycleVariant Object
        'Parameters: sSearchClause
        '			
        'Returns:   MFG_ProductionLineCycleVariantObject
        '----------------------------------------------------------------
        Dim typTempMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant
        ' The result variable below this list is declared without New, which is why an exception
        ' here leads to Nothing rather than an empty object.
        Dim typMFG_ProductionLineCycleVariantList As New List(Of cls_MFG_ProductionLineCycleVariant)
        Try
            Dim sSQLQuery As String = GetSQL_MFG_ProductionLineCycleVariant(typConnection, sSearchClause)
            typMFG_ProductionLineCycleVariantList = Populate_MFG_ProductionLineCycleVariantList(typConnection.dbcConnector.GetDataSet(sSQLQuery), typConnection, 0)
            ' Zero rows yields a fresh, unfilled object. With several matches the first row is
            ' used, in whatever order the database returns them, since the query has no ORDER BY.
            If Not typMFG_ProductionLineCycleVariantList.Count > 0 Then
                ' no MFG_ProductionLineCycleVariant rows returned with that ID - return a new MFG_ProductionLineCycleVariant instance
                typTempMFG_ProductionLineCycleVariant = New cls_MFG_ProductionLineCycleVariant
            Else
                ' return the first MFG_ProductionLineCycleVariant structure, should be the only item.
                typTempMFG_ProductionLineCycleVariant = typMFG_ProductionLineCycleVariantList.Item(0)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTempMFG_ProductionLineCycleVariant
    End Function

    ''' <summary>
    ''' Returns every row matching sSearchClause, or all rows when the clause is empty.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycleVariantList(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_MFG_ProductionLineCycleVariant)
        '----------------------------------------------------------------
        'Purpose:   Return a list with MFG_ProductionLineCycleVariant Objects. 
        'Parameters: 
        '			
        'Returns:   List<MFG_ProductionLineCycleVariant>
        '----------------------------------------------------------------
        Dim typMFG_ProductionLineCycleVariantList As New List(Of cls_MFG_ProductionLineCycleVariant)
        Try
            Dim sSQLQuery As String = GetSQL_MFG_ProductionLineCycleVariant(typConnection, sSearchClause)
            ' When the dataset is empty or reading it fails, the list is empty or holds only the
            ' rows converted before the failure.
            typMFG_ProductionLineCycleVariantList = Populate_MFG_ProductionLineCycleVariantList(typConnection.dbcConnector.GetDataSet(sSQLQuery), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_ProductionLineCycleVariantList
    End Function

End Class
