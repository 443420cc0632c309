' Loads, saves and checks warehouse records in the WMS_Warehouse table by building SQL text and
' running it through the connection's database connector. Reads go through GetSQL_WMS_Warehouse,
' which wraps a language-aware select in a derived table so that callers can add a WHERE clause.
' Populate_WMS_Warehouse then maps one row into a cls_WMS_Warehouse, and GetWarehouse can also
' load the branch, address, telephones and emails. Inserts and updates save the address first,
' then send the warehouse row together with email and telephone SQL that refers to a @WarehouseID
' variable. They commit or roll back only when they opened the transaction themselves. Other
' helpers build WHERE fragments for stock screens, resolve EDI warehouse code mappings,
' sender-receiver links and order-number prefixes, and answer the AdvancedTextBox lookup
' interface, reporting errors through the handler instead of throwing.
Imports CommonLibrary
Imports DBConnector
Imports CentralHandlerLibrary
Imports AdvancedSearch
Imports ICSGrid
Imports ICS_Enums
Imports StdGrid

''' <summary>
''' Every member is Shared except GetDetails, which is the instance method that AdvancedTextBox
''' calls through iGetDetails. Callers therefore create an instance only to hand it to a lookup text
''' box and use the class name for everything else.
''' </summary>
Public Class clsWarehouse
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Holds the "WAREHOUSE" default values for the two order-prefix methods. It is created lazily
    ''' from whichever connection reaches them first and then kept for the life of the process, so a
    ''' later change to those defaults is not reread here.
    ''' </summary>
    Private Shared _typWarehouseDefaults As clsDefaultValueVar

#Region " Get Warehouse "
    ''' <summary>
    ''' Looks up the warehouse linked to a debtor. If several warehouses share the debtor ID, only
    ''' the first row returned is used, because the condition overload always populates row 0 and
    ''' the query has no ORDER BY.
    ''' </summary>
    Public Shared Function GetWarehouseByDebtorID(pDebtorID As Long, typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False, Optional bGetImage As Boolean = False) As cls_WMS_Warehouse
        Dim typWarehouse As cls_WMS_Warehouse = New cls_WMS_Warehouse
        Try
            ' pDebtorID is a Long, so it is concatenated as plain digits and needs no quoting.
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE [DebtorID] = " & pDebtorID, bHeaderOnly, bGetImage)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouse
    End Function

    ''' <summary>
    ''' Fetches by primary key. bHeaderOnly set to True skips the four extra queries for branch,
    ''' address, telephones and emails, which is how GetPrincipalWarehouseCode calls it when it only
    ''' needs the Code.
    ''' </summary>
    Public Shared Function GetWarehouse(ByVal typConnection As clsConnectionVars, lWarehouseID As Long, Optional ByVal bHeaderOnly As Boolean = False, Optional bGetImage As Boolean = False) As cls_WMS_Warehouse
        Dim typWarehouse As cls_WMS_Warehouse = New cls_WMS_Warehouse
        Try
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE [ID] = " & lWarehouseID, bHeaderOnly, bGetImage)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouse
    End Function

    ''' <summary>
    ''' Matches the LocalServerMachineName column. Single quotes in the name are doubled before it
    ''' is wrapped in quotes, so ab'c becomes 'ab''c'. It always loads the full details but never
    ''' the image.
    ''' </summary>
    Public Shared Function GetWarehouseForMachineName(ByVal typConnection As clsConnectionVars, ByVal sMachineName As String) As cls_WMS_Warehouse
        Dim typWarehouse As New cls_WMS_Warehouse
        Try
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE [LocalServerMachineName] = '" & Replace(sMachineName, "'", "''") & "'", False, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouse
    End Function

    ''' <summary>
    ''' Goes through GetWarehouseWithGUID, which fills only the header fields and does not load the
    ''' branch, address, telephones or emails.
    ''' </summary>
    Public Shared Function GetWarehouseForGUID(ByVal typConnection As clsConnectionVars, ByVal guid As Guid) As cls_WMS_Warehouse
        Dim typWarehouse As New cls_WMS_Warehouse
        Try
            ' Guid.ToString gives the 36-character hyphenated form without braces, which is then
            ' compared as quoted text.
            typWarehouse = clsWarehouse.GetWarehouseWithGUID(typConnection, " WHERE [GUID] = '" & guid.ToString & "'")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouse
    End Function

    ''' <summary>
    ''' Shared reader behind the ID, debtor and machine-name lookups. sCondition is appended after
    ''' the derived table alias, so it must start with WHERE and can name the same columns the
    ''' select exposes, for example " WHERE [ID] = 5". When no row matches, the result is a fresh
    ''' cls_WMS_Warehouse, and the detail loads below still run against whatever IDs that empty
    ''' object carries.
    ''' </summary>
    Public Shared Function GetWarehouse(ByVal typConnection As clsConnectionVars, ByVal sCondition As String, Optional ByVal bHeaderOnly As Boolean = False, Optional ByVal bGetImage As Boolean = False) As cls_WMS_Warehouse
        Dim typWarehouse As cls_WMS_Warehouse = New cls_WMS_Warehouse
        Try
            Dim sSQL As String
            Dim dstDataSet As DataSet

            ' bGetImage has to reach both the SQL builder and the populate step. The image column
            ' exists in the result only when the query asked for it, and Populate reads it only
            ' when told to.
            sSQL = GetSQL_WMS_Warehouse(typConnection, sCondition, bGetImage)
            dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only row 0 is mapped, so a condition that matches several warehouses yields just the
            ' first one the database returns.
            typWarehouse = Populate_WMS_Warehouse(typConnection, dstDataSet, 0, bGetImage)

            If Not bHeaderOnly Then
                ' PopulateBranch fills only the _BranchCode and _BranchName display fields from
                ' BranchID.
                PopulateBranch(typConnection, typWarehouse)
                ' The address is looked up by the AddressID just read, and the warehouse's own
                ' Address object is handed over to be filled.
                clsAddress.GetAddress(typConnection, typWarehouse.AddressID, typWarehouse.Address)
                ' Telephones and emails are keyed by ReferenceType.WAREHOUSE plus the warehouse
                ' ID, the same pair that SaveTelephoneNumbers and SaveEmails stamp on each entry
                ' when saving.
                typWarehouse.TelephoneNos = clsTelephone.Populate_Telephone(typConnection, ReferenceType.WAREHOUSE, typWarehouse.ID)
                typWarehouse.EmailAddresses = clsEmail.Populate_Email(typConnection, ReferenceType.WAREHOUSE, typWarehouse.ID)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouse
    End Function

    ''' <summary>
    ''' Uses the select that includes the GUID column but maps only the header row. There is no
    ''' bHeaderOnly or image option, so the image is never loaded here.
    ''' </summary>
    Public Shared Function GetWarehouseWithGUID(ByVal typConnection As clsConnectionVars, ByVal sCondition As String) As cls_WMS_Warehouse
        Dim typWarehouse As cls_WMS_Warehouse = New cls_WMS_Warehouse
        Try
            Dim sSQL As String
            Dim dstDataSet As DataSet

            sSQL = GetSQL_WMS_WarehouseGUID(typConnection, sCondition)
            dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            typWarehouse = Populate_WMS_Warehouse(typConnection, dstDataSet)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWarehouse
    End Function

    ''' <summary>
    ''' Resolves the warehouse's receipt bin in one round trip with a subquery on ReceiptLocationID.
    ''' If the warehouse ID does not exist, the subquery yields NULL, the outer ID comparison
    ''' matches no row, and the result is whatever clsBinLocation returns for an empty match.
    ''' </summary>
    Public Shared Function GetWarehouseReceiptBin(ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_BinLocation
        Dim typBinLoc As cls_WMS_BinLocation = New cls_WMS_BinLocation
        Try
            typBinLoc = clsBinLocation.GetWMS_BinLocation("WHERE ID = (SELECT ReceiptLocationID FROM WMS_Warehouse WHERE ID = " & lWarehouseID & ")", typConnection, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBinLoc
    End Function

    ''' <summary>
    ''' Same pattern as GetWarehouseReceiptBin, but it follows CrossDockBinLocationID.
    ''' </summary>
    Public Shared Function GetWarehouseCrossDockBin(ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_BinLocation
        Dim typBinLoc As cls_WMS_BinLocation = New cls_WMS_BinLocation
        Try
            typBinLoc = clsBinLocation.GetWMS_BinLocation("WHERE ID = (SELECT CrossDockBinLocationID FROM WMS_Warehouse WHERE ID = " & lWarehouseID & ")", typConnection, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBinLoc
    End Function

    ''' <summary>
    ''' Same pattern again, following DropShipLocationID.
    ''' </summary>
    Public Shared Function GetWarehouseDropShipBin(ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_BinLocation
        Dim typBinLoc As cls_WMS_BinLocation = New cls_WMS_BinLocation
        Try
            typBinLoc = clsBinLocation.GetWMS_BinLocation("WHERE ID = (SELECT DropShipLocationID FROM WMS_Warehouse WHERE ID = " & lWarehouseID & ")", typConnection, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBinLoc
    End Function

#End Region

#Region " Insert/Update Warehouse "

    ''' <summary>
    ''' Inserts a warehouse whose GUID is already set, as the sync seeding does. It saves the
    ''' address, inserts the warehouse row and its emails and telephones in one batch, saves the
    ''' targets, and then commits. It only commits or rolls back when bWithinTxn is False. With
    ''' bWithinTxn True, the caller owns the transaction and must commit or roll back on the
    ''' returned Boolean.
    ''' </summary>
    Public Shared Function InsertWarehouseWithGUID(typWarehouse As cls_WMS_Warehouse, typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim sSQL, sImageVariable As String
            Dim bOK As Boolean
            Dim hshImage As Hashtable = New Hashtable

            sSQL = ""
            ' "?" is used both as the hashtable key for the image bytes and as the text written
            ' into the SQL in place of the image value, so the two must stay identical.
            sImageVariable = "?"

            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' The address is saved first because its new ID has to be written into the warehouse
            ' row. A returned ID of -1 or lower is taken as failure: with SaveAddress returning
            ' 57, bOK becomes True, and with -1 nothing else is saved and the transaction is
            ' rolled back.
            typWarehouse.AddressID = clsAddress.SaveAddress(typWarehouse.Address, typConnection)
            If typWarehouse.AddressID > -1 Then
                bOK = True
            End If

            If bOK Then
                ' The variable is declared first so that the SET after the insert, and the email
                ' and telephone statements that refer to @WarehouseID, all run in the same batch.
                sSQL &= "DECLARE @WarehouseID AS BIGINT " & vbNewLine
                ' The image bytes are bound only when the image changed. Otherwise the literal
                ' NULL is written into the WarehouseImage column, so a new warehouse without a
                ' changed image is stored with no image.
                If typWarehouse._ImageHasChanged Then
                    hshImage(sImageVariable) = clsImages.ImageToBytes(typWarehouse.WarehouseImage, eImageDocType.Warehouse, typConnection)
                    sSQL &= GetSQL_Insert_WMS_WarehouseWithGUID(typWarehouse, sImageVariable, typConnection) & vbNewLine
                Else
                    sSQL &= GetSQL_Insert_WMS_WarehouseWithGUID(typWarehouse, "NULL", typConnection) & vbNewLine
                End If
                ' Captures the identity generated by the insert just above, so the child rows
                ' built next can reference the new warehouse without a second round trip.
                sSQL &= "SET @WarehouseID = @@IDENTITY " & vbNewLine

                ' add the Emails
                sSQL &= SaveEmails(typWarehouse, typConnection) & vbNewLine
                ' Save the telephone numbers.
                sSQL &= SaveTelephoneNumbers(typWarehouse, typConnection) & vbNewLine

                If typWarehouse._ImageHasChanged Then
                    ' The hashtable is passed only when the SQL actually contains the "?"
                    ' placeholder for the image.
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL, hshImage)
                Else
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If

            If bOK Then
                ' Targets are saved after the batch succeeds, inside the same Begin/Commit pair
                ' opened above, so a failure here also rolls back the warehouse insert when this
                ' method owns the transaction.
                bOK = clsWarehouseTargets.SaveWarehouseTargets(typWarehouse, typConnection)
            End If

            If Not bWithinTxn Then
                ' if not part of a bigger transaction
                ' then commit the changes now
                If bOK Then
                    typConnection.dbcConnector.CommitTransaction()
                Else
                    ' problems? rollback
                    typConnection.dbcConnector.RollbackTransaction()
                    ' The connector's last error exception is what gets reported, because a False
                    ' from any step above does not come with an exception of its own.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            Return bOK

        Catch ex As Exception
            ' On an unexpected exception the rollback happens only when the transaction was opened
            ' here, so an enclosing caller's transaction is left for that caller to decide.
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Seeds warehouses from a sync setup, but only into a database that holds no warehouse GUIDs
    ''' at all. Each row of the first table is turned into a warehouse and inserted in its own
    ''' transaction, and the Boolean results are not checked. With three rows, if the second insert
    ''' fails, the first stays committed and the third is still attempted.
    ''' </summary>
    Public Shared Sub InsertWarehouseWithGUID(typConnection As clsConnectionVars, syncSetup As cls_SyncSetup)
        Try
            Dim dtWarehouses As DataTable
            ' An empty condition makes GetWarehouseGUID read every warehouse. It also returns an
            ' empty list when that lookup fails, so a failed lookup takes this branch too.
            If GetWarehouseGUID(typConnection, String.Empty).Count = 0 Then
                If syncSetup.Warehouses.Tables.Count > 0 Then
                    dtWarehouses = syncSetup.Warehouses.Tables(0)
                    For Each wareRow As DataRow In dtWarehouses.Rows
                        ' The row's position is needed because Populate_WMS_Warehouse reads
                        ' Tables(0).Rows(lRow) by index, not from a DataRow. IndexOf searches the
                        ' rows, so this is linear per row.
                        Dim nIndex As Integer = dtWarehouses.Rows.IndexOf(wareRow)
                        Dim wareItem As cls_WMS_Warehouse = Populate_WMS_Warehouse(typConnection, syncSetup.Warehouses, nIndex)
                        ' The GUID is parsed from the row's text. Populate_WMS_Warehouse does not
                        ' map that column, so it is set here before inserting. An unparsable or
                        ' NULL value throws, which ends the loop in the Catch with the earlier
                        ' rows already committed.
                        wareItem.GUID = Guid.Parse(wareRow("GUID").ToString)
                        InsertWarehouseWithGUID(wareItem, typConnection)
                    Next
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts a warehouse without a GUID in two batches: first the warehouse row, then its emails
    ''' and telephones keyed on the new ID, then the targets. Transaction ownership follows
    ''' bWithinTxn exactly as in InsertWarehouseWithGUID.
    ''' </summary>
    Public Shared Function InsertWarehouse(typWarehouse As cls_WMS_Warehouse, typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Try
            Dim sSQL, sImageVariable As String
            Dim bOK As Boolean
            Dim hshImage As Hashtable = New Hashtable

            sSQL = ""
            sImageVariable = "?"

            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' Same rule as the GUID insert: an address ID of -1 or lower stops the save and leads
            ' to rollback when this method owns the transaction.
            typWarehouse.AddressID = clsAddress.SaveAddress(typWarehouse.Address, typConnection)
            If typWarehouse.AddressID > -1 Then
                bOK = True
            End If

            If bOK Then
                sSQL &= "DECLARE @WarehouseID AS BIGINT " & vbNewLine
                ' The "?" placeholder and its bytes go in only when the image changed. Otherwise
                ' the column gets the literal NULL.
                If typWarehouse._ImageHasChanged Then
                    hshImage(sImageVariable) = clsImages.ImageToBytes(typWarehouse.WarehouseImage, eImageDocType.Warehouse, typConnection)
                    sSQL &= GetSQL_Insert_WMS_Warehouse(typWarehouse, sImageVariable, typConnection) & vbNewLine
                Else
                    sSQL &= GetSQL_Insert_WMS_Warehouse(typWarehouse, "NULL", typConnection) & vbNewLine
                End If
                sSQL &= "SET @WarehouseID = @@IDENTITY " & vbNewLine

                If typWarehouse._ImageHasChanged Then
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL, hshImage)
                Else
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If

            ' The new warehouse's ID is read straight after its insert, before its emails and
            ' telephones are inserted, so the targets below are saved under it.
            If bOK Then
                typWarehouse.ID = typConnection.dbcConnector.Identity()
                ' The second batch declares @WarehouseID again and sets it to the ID as a literal,
                ' because the email and telephone SQL refer to the variable. For ID 42 this
                ' produces SET @WarehouseID = 42.
                sSQL = "DECLARE @WarehouseID AS BIGINT " & vbNewLine & "SET @WarehouseID = " & typWarehouse.ID & vbNewLine
                ' add the Emails
                sSQL &= SaveEmails(typWarehouse, typConnection) & vbNewLine
                ' Save the telephone numbers.
                sSQL &= SaveTelephoneNumbers(typWarehouse, typConnection) & vbNewLine
                ' This runs between the same Begin and Commit as the first batch, so if it fails
                ' and this method owns the transaction, the rollback below also removes the
                ' warehouse row.
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bOK Then
                bOK = clsWarehouseTargets.SaveWarehouseTargets(typWarehouse, typConnection)
            End If

            ' As in the other save methods, only a transaction opened here is committed or rolled
            ' back here.
            If Not bWithinTxn Then
                ' if not part of a bigger transaction
                ' then commit the changes now
                If bOK Then
                    typConnection.dbcConnector.CommitTransaction()
                Else
                    ' problems? rollback
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            Return bOK

        Catch ex As Exception
            If Not bWithinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Saves changes to an existing warehouse. It saves the address, builds the email and telephone
    ''' SQL followed by one UPDATE, saves the targets, executes the batch, and then writes
    ''' translated text when the user works in a non-default language. The UPDATE is chosen by
    ''' language. In display-only multilingual mode, or when the current language is the default,
    ''' the full update writes the localised text columns to the base table. Otherwise the NonML
    ''' update leaves them out and clsWarehouse_ML writes them.
    ''' </summary>
    Public Shared Function UpdateWarehouse(typWarehouse As cls_WMS_Warehouse, typConnection As clsConnectionVars, Optional ByVal bWIthinTxn As Boolean = False) As Boolean
        Try
            Dim sSQL As String
            Dim bOK As Boolean
            Dim hshImage As Hashtable = New Hashtable
            Dim sImageVariable As String

            sSQL = ""
            sImageVariable = "?"

            If Not bWIthinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' Returns the address ID, which the UPDATE below writes into AddressID. A value below
            ' zero means the address save failed.
            typWarehouse.AddressID = clsAddress.SaveAddress(typWarehouse.Address, typConnection)
            If typWarehouse.AddressID > -1 Then
                bOK = True
            End If

            If bOK Then
                ' Child IDs are left as they are here, because SaveEmails and SaveTelephoneNumbers
                ' reset them only when the warehouse ID is 0.
                sSQL &= SaveEmails(typWarehouse, typConnection) & vbNewLine
                sSQL &= SaveTelephoneNumbers(typWarehouse, typConnection) & vbNewLine

                ' Example: with default language 1, current language 2 and display-only off, the
                ' NonML update is used and the ML update below runs. With the current language
                ' also set to 1, the full update is used and the ML step is skipped.
                If sysInfo.MultiLingualDisplayOnly Or (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                    sSQL &= GetSQL_Update_WMS_Warehouse(typWarehouse, sImageVariable, typConnection)
                Else
                    sSQL &= GetSQL_Update_WMS_Warehouse_NonML(typWarehouse, sImageVariable, typConnection)
                End If

                If bOK Then
                    bOK = clsWarehouseTargets.SaveWarehouseTargets(typWarehouse, typConnection)
                End If

                ' The image column is added to the UPDATE only when the image changed, and the
                ' bytes are bound under the same "?" key. An unchanged image is left as stored.
                If typWarehouse._ImageHasChanged Then
                    hshImage(sImageVariable) = clsImages.ImageToBytes(typWarehouse.WarehouseImage, eImageDocType.Warehouse, typConnection)
                    ' AndAlso means the batch is not sent at all once an earlier step has set bOK
                    ' to False.
                    bOK = bOK AndAlso typConnection.dbcConnector.ExecTransaction(sSQL, hshImage)
                Else
                    bOK = bOK AndAlso typConnection.dbcConnector.ExecTransaction(sSQL)
                End If
            End If

            ' save any ML
            If bOK AndAlso (Not sysInfo.MultiLingualDisplayOnly And Not (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID)) Then
                bOK = clsWarehouse_ML.Update_WMS_Warehouse_ML(typWarehouse, typConnection)
            End If

            If Not bWIthinTxn Then
                ' if not part of a bigger transaction
                ' then commit the changes now
                If bOK Then
                    typConnection.dbcConnector.CommitTransaction()
                Else
                    ' problems? rollback
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

            Return bOK
        Catch ex As Exception
            If Not bWIthinTxn Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

#Region " Validations "

    ''' <summary>
    ''' Returns True when another warehouse already uses the code. The match is made on the Code
    ''' column of the language-aware select built by GetSQL_WMS_Warehouse. Passing the ID being
    ''' edited as lExceptID excludes that record: editing ID 12 with code MAIN checks Code = MAIN
    ''' AND ID &lt;&gt; 12. A value of 0 checks every warehouse, as for a new record.
    ''' </summary>
    Public Shared Function IsExist_Warehouse(sCode As String, typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Try
            Dim sSQL As String
            Dim dstDataSet As DataSet
            Dim sCondition As String = " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)

            If lExceptID > 0 Then
                sCondition &= " AND ID <> " & lExceptID
            End If

            sSQL = GetSQL_WMS_Warehouse(typConnection, sCondition)
            dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty answers with three states. False means rows came back, so the code
            ' exists. A query error is reported and then treated as "does not exist".
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads the SingleBinProduct flag straight from the base table, without the language join.
    ''' </summary>
    Public Shared Function IsWarehouseSingleBin(lWarehouseID As Long, typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim dtsData As DataSet
        Dim bValue As Boolean

        Try
            sSQL = "SELECT SingleBinProduct FROM WMS_Warehouse WHERE ID = " & lWarehouseID
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.False
                    ' OK, there should be data.

                    ' get flag values.
                    bValue = (Val(dtsData.Tables(0).Rows(0)("SingleBinProduct").ToString)) = 1
                    Return bValue

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    ' No row for that ID, an error, or an exception all give False.
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Starts from True and only an empty result turns it to False. A query error or an exception
    ''' therefore returns True, the same answer as a warehouse that is in stocktake.
    ''' </summary>
    Public Shared Function InStockTake(lWarehouseID As Long, typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim dtsData As DataSet
        Dim bValue As Boolean = True

        Try
            ' The literal 1 is concatenated into the text, so the filter reads [InStocktake] = 1.
            sSQL = "SELECT [ID] FROM WMS_Warehouse WHERE [InStocktake] = " & 1 & " AND ID = " & lWarehouseID
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.True
                    bValue = False
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bValue
    End Function

#End Region

#Region " Email and telephone number "

    Public Shared Function SaveEmails(typWarehouse As cls_WMS_Warehouse, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Dim nCount As Integer

        sSQL = ""

        '---------------------------------------
        ' First Save the email
        '---------------------------------------
        Try
            ' An empty array skips the loop. If EmailAddresses is Nothing, reading Length throws
            ' and the Catch below takes over.
            For nCount = 0 To typWarehouse.EmailAddresses.Length - 1
                With typWarehouse.EmailAddresses(nCount)
                    ' For a warehouse not yet saved (ID 0), every email ID is reset to 0, so none
                    ' of the generated statements targets an existing email row.
                    If typWarehouse.ID = 0 Then
                        .ID = 0
                    End If
                    .ReferenceType = ReferenceType.WAREHOUSE
                    .ReferenceID = typWarehouse.ID
                    ._SQL_ReferenceID = "@WarehouseID"
                End With
                sSQL &= clsEmail.GetSQL_SaveEmail(typWarehouse.EmailAddresses(nCount), typConnection)
            Next
        Catch ex As Exception
            ' On failure the partial SQL is discarded and replaced by a single call to
            ' LogCriticalError, so the caller's batch logs the problem instead of saving a partial
            ' set of emails.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function SaveTelephoneNumbers(typWarehouse As cls_WMS_Warehouse, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Dim nCount As Integer

        sSQL = ""

        '-----------------------------------------------
        ' Then Save all telephone numbers
        '-----------------------------------------------
        Try
            For nCount = 0 To typWarehouse.TelephoneNos.Length - 1
                With typWarehouse.TelephoneNos(nCount)
                    ' Resetting to 0 for an unsaved warehouse means no generated statement carries
                    ' a telephone ID from elsewhere.
                    If typWarehouse.ID = 0 Then
                        .ID = 0
                    End If
                    .ReferenceType = ReferenceType.WAREHOUSE
                    .ReferenceID = typWarehouse.ID
                    ._SQL_ReferenceID = "@WarehouseID"
                End With
                sSQL &= clsTelephone.GetSQL_SaveTelephone(typWarehouse.TelephoneNos(nCount), typConnection)
            Next
        Catch ex As Exception
            ' Replaces everything gathered so far, so none of the telephone numbers are saved in a
            ' batch that hits this path.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "  Populate Branch Address from the ID "
    ''' <summary>
    ''' If typWarehouse.BranchID has not been set then the Branch Code and Name do not get populated..
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="typWarehouse"></param>
    ''' <remarks></remarks>
    Public Shared Sub PopulateBranch(typConnection As clsConnectionVars, typWarehouse As cls_WMS_Warehouse)
        Dim dstDataset As DataSet
        Dim typBranch As cls_Branch
        Dim sSQL As String
        Dim conDB As iDatabaseInterface = typConnection.dbcConnector
        Dim chlHandler As Handler = typConnection.chlHandler

        Try
            sSQL = ""
            ' Queries the branch by the warehouse's BranchID. Only Code and Name are copied. These
            ' underscore fields are display data and are not written by any of the insert or
            ' update builders in this class.
            sSQL = clsBranch.GetSQL_Branch(typConnection, "WHERE ID = " & typWarehouse.BranchID)
            dstDataset = conDB.GetDataSet(sSQL)
            ' When no branch row matches, Populate_Branch's result supplies whatever Code and Name
            ' it defaults to.
            typBranch = clsBranch.Populate_Branch(typConnection, dstDataset)

            typWarehouse._BranchCode = typBranch.Code
            typWarehouse._BranchName = typBranch.Name

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region " Populate "

    ''' <summary>
    ''' Maps row lRow of the first table into a new cls_WMS_Warehouse. An empty dataset returns the
    ''' new object untouched, and an error is reported and also returns it. Only LastUpdated and the
    ''' image are checked for DBNull. A NULL in any other non-text column makes its assignment
    ''' throw, and the Catch then returns the object as far as it was filled.
    ''' </summary>
    Public Shared Function Populate_WMS_Warehouse(typConnection As clsConnectionVars, dstDataset As DataSet, Optional ByVal lRow As Long = 0, Optional ByVal bGetImage As Boolean = False) As cls_WMS_Warehouse
        Dim typWMS_Warehouse As cls_WMS_Warehouse = New cls_WMS_Warehouse
        Dim conDB As iDatabaseInterface = typConnection.dbcConnector
        Dim chlHandler As Handler = typConnection.chlHandler

        Try
            Select Case conDB.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.False
                    ' lRow must be within the row count. An index past the end throws and is
                    ' handled by the Catch.
                    With dstDataset.Tables(0).Rows(lRow)

                        ' The text fields use ToString, so a NULL becomes "". The other fields are
                        ' assigned directly and rely on the column holding a value.
                        typWMS_Warehouse.ID = .Item("ID")
                        typWMS_Warehouse.Code = .Item("Code").ToString
                        typWMS_Warehouse.Description = .Item("Description").ToString
                        typWMS_Warehouse.AddressID = .Item("AddressID")
                        typWMS_Warehouse.BranchID = .Item("BranchID")
                        typWMS_Warehouse.ContactPerson = .Item("ContactPerson").ToString
                        typWMS_Warehouse.Notes = .Item("Notes").ToString
                        typWMS_Warehouse.DebtorID = .Item("DebtorID")
                        typWMS_Warehouse.UserDef1 = .Item("UserDef1").ToString
                        typWMS_Warehouse.UserDef2 = .Item("UserDef2").ToString
                        typWMS_Warehouse.UserDef3 = .Item("UserDef3").ToString
                        typWMS_Warehouse.UserDef4 = .Item("UserDef4").ToString
                        typWMS_Warehouse.Active = .Item("Active")
                        ' A NULL LastUpdated leaves the object's own default in place.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typWMS_Warehouse.LastUpdated = .Item("LastUpdated")
                        End If
                        typWMS_Warehouse.SingleBinProduct = .Item("SingleBinProduct")
                        typWMS_Warehouse.InStocktake = .Item("InStocktake")
                        typWMS_Warehouse.RequireDefaultBin = .Item("RequireDefaultBin")
                        typWMS_Warehouse.DepotID = .Item("DepotID")
                        typWMS_Warehouse.WIPBinLocationID = .Item("WIPBinLocationID")
                        typWMS_Warehouse.FGBinLocationID = .Item("FGBinLocationID")
                        typWMS_Warehouse.ReceiptLocationID = .Item("ReceiptLocationID")
                        typWMS_Warehouse.DespatchLocationID = .Item("DespatchLocationID")
                        typWMS_Warehouse.CrossDockBinLocationID = .Item("CrossDockBinLocationID")
                        typWMS_Warehouse.RFBarcodeFlag = .Item("RFBarcodeFlag")
                        typWMS_Warehouse.OperatorPickFlag = .Item("OperatorPickFlag")
                        typWMS_Warehouse.IsShipper = .Item("IsShipper")
                        typWMS_Warehouse.ParentWarehouseID = .Item("ParentWarehouseID")
                        typWMS_Warehouse.UseCycleCounting = .Item("UseCycleCounting")
                        typWMS_Warehouse.LocalServerMachineName = .Item("LocalServerMachineName").ToString
                        typWMS_Warehouse.DropShipLocationID = .Item("DropShipLocationID")
                        typWMS_Warehouse.SenderReceiverID = .Item("SenderReceiverID")
                        typWMS_Warehouse.OrderNumberPrefix = .Item("OrderNumberPrefix").ToString
                        typWMS_Warehouse.StkTransferAdjustmentsLocationID = .Item("StkTransferAdjustmentsLocationID")
                        ' AllocationSequence is read here and written by both insert builders and
                        ' UpdateAllocationSequence, but by neither update builder.
                        typWMS_Warehouse.AllocationSequence = .Item("AllocationSequence")

                        ' bGetImage must match the flag the query was built with. Asking for the
                        ' image from a query that did not select WarehouseImage throws on the
                        ' column lookup.
                        If bGetImage Then
                            If Not IsDBNull(.Item("WarehouseImage")) Then
                                ' BytesToImage turns the stored byte array back into an image. A
                                ' NULL column sets the image to Nothing.
                                typWMS_Warehouse.WarehouseImage = clsImages.BytesToImage(CType(.Item("WarehouseImage"), Byte()), typConnection)
                            Else
                                typWMS_Warehouse.WarehouseImage = Nothing
                            End If
                        End If
                    End With

                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, conDB.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_Warehouse
    End Function

#End Region

#Region " SQL "

    ''' <summary>
    ''' Builds the full UPDATE, including the localised text columns. The server's getdate() sets
    ''' LastUpdated instead of the object's value. sImageName is the placeholder that goes into the
    ''' SQL when the image changed, and the caller binds the bytes under the same name.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_Warehouse(typWMS_Warehouse As cls_WMS_Warehouse, sImageName As String, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
        Try
            With typWMS_Warehouse

                sSQL = " UPDATE [WMS_Warehouse] "
                sSQL &= " SET "
                ' Text values go through Str2SQL, while numeric and flag fields are concatenated
                ' as they are.
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [BranchID] = " & .BranchID
                sSQL &= ", [AddressID] = " & .AddressID
                sSQL &= ", [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [DebtorID] = " & .DebtorID
                sSQL &= ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL &= ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL &= ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL &= ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [SingleBinProduct] = " & .SingleBinProduct
                sSQL &= ", [InStocktake] = " & .InStocktake
                sSQL &= ", [RequireDefaultBin] = " & .RequireDefaultBin
                sSQL &= ", [DepotID] = " & .DepotID
                sSQL &= ", [WIPBinLocationID] = " & .WIPBinLocationID
                sSQL &= ", [FGBinLocationID] = " & .FGBinLocationID
                sSQL &= ", [ReceiptLocationID] = " & .ReceiptLocationID
                sSQL &= ", [DespatchLocationID] = " & .DespatchLocationID
                sSQL &= ", [CrossDockBinLocationID] = " & .CrossDockBinLocationID
                sSQL &= ", [RFBarcodeFlag] = " & .RFBarcodeFlag
                sSQL &= ", [OperatorPickFlag] = " & .OperatorPickFlag
                sSQL &= ", [IsShipper] = " & .IsShipper
                sSQL &= ", [ParentWarehouseID] = " & .ParentWarehouseID
                sSQL &= ", [UseCycleCounting] = " & .UseCycleCounting
                sSQL &= ", [LocalServerMachineName] = " & typConnection.dbcConnector.Str2SQL(.LocalServerMachineName)
                sSQL &= ", [DropShipLocationID] = " & .DropShipLocationID
                sSQL &= ", [SenderReceiverID] = " & .SenderReceiverID
                sSQL &= ", [OrderNumberPrefix] = " & typConnection.dbcConnector.Str2SQL(.OrderNumberPrefix)
                sSQL &= ", [StkTransferAdjustmentsLocationID] = " & .StkTransferAdjustmentsLocationID

                ' Without a changed image the column is left out, so the stored image stays as it
                ' is.
                If ._ImageHasChanged Then
                    sSQL &= ", [WarehouseImage] = " & sImageName
                End If
                ' Targets exactly one row by ID. An ID of 0 produces WHERE [ID] = 0.
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' A failure returns a LogCriticalError call instead of a partial UPDATE, so the
            ' caller's batch still runs but changes nothing in this table.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Same as GetSQL_Update_WMS_Warehouse but without Code, Description, ContactPerson and
    ''' UserDef1 to UserDef4. Those are exactly the columns the select reads through GetSQL_MLField,
    ''' so the base-table values stay in the default language while the translated values go to the
    ''' ML table. Notes is not localised in the select and so is still written here.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_Warehouse_NonML(typWMS_Warehouse As cls_WMS_Warehouse, sImageName As String, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
        Try
            With typWMS_Warehouse

                sSQL = " UPDATE [WMS_Warehouse] "
                sSQL &= " SET "
                sSQL &= "  [BranchID] = " & .BranchID
                sSQL &= ", [AddressID] = " & .AddressID
                sSQL &= ", [DebtorID] = " & .DebtorID
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [SingleBinProduct] = " & .SingleBinProduct
                sSQL &= ", [InStocktake] = " & .InStocktake
                sSQL &= ", [RequireDefaultBin] = " & .RequireDefaultBin
                sSQL &= ", [DepotID] = " & .DepotID
                sSQL &= ", [WIPBinLocationID] = " & .WIPBinLocationID
                sSQL &= ", [FGBinLocationID] = " & .FGBinLocationID
                sSQL &= ", [ReceiptLocationID] = " & .ReceiptLocationID
                sSQL &= ", [DespatchLocationID] = " & .DespatchLocationID
                sSQL &= ", [CrossDockBinLocationID] = " & .CrossDockBinLocationID
                sSQL &= ", [RFBarcodeFlag] = " & .RFBarcodeFlag
                sSQL &= ", [OperatorPickFlag] = " & .OperatorPickFlag
                sSQL &= ", [IsShipper] = " & .IsShipper
                sSQL &= ", [ParentWarehouseID] = " & .ParentWarehouseID
                sSQL &= ", [UseCycleCounting] = " & .UseCycleCounting
                sSQL &= ", [LocalServerMachineName] = " & typConnection.dbcConnector.Str2SQL(.LocalServerMachineName)
                sSQL &= ", [DropShipLocationID] = " & .DropShipLocationID
                sSQL &= ", [SenderReceiverID] = " & .SenderReceiverID
                sSQL &= ", [OrderNumberPrefix] = " & typConnection.dbcConnector.Str2SQL(.OrderNumberPrefix)
                sSQL &= ", [StkTransferAdjustmentsLocationID] = " & .StkTransferAdjustmentsLocationID

                If ._ImageHasChanged Then
                    sSQL &= ", [WarehouseImage] = " & sImageName
                End If
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the INSERT for a warehouse that carries its own GUID. It has 35 columns and 35
    ''' values, kept in the same order, so adding a field means adding it at the same position in
    ''' both lists. ID is not listed because the new identity is read back by the caller.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_WarehouseWithGUID(typWMS_Warehouse As cls_WMS_Warehouse, sImageName As String, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
        Try
            With typWMS_Warehouse

                sSQL = " INSERT INTO [WMS_Warehouse] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [AddressID] "
                sSQL &= ", [BranchID] "
                sSQL &= ", [ContactPerson] "
                sSQL &= ", [DebtorID] "
                sSQL &= ", [Notes] "
                sSQL &= ", [UserDef1] "
                sSQL &= ", [UserDef2] "
                sSQL &= ", [UserDef3] "
                sSQL &= ", [UserDef4] "
                sSQL &= ", [Active] "
                ' Unlike the update builders, the insert writes the object's own LastUpdated value
                ' through Date2SQL.
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [SingleBinProduct] "
                sSQL &= ", [InStocktake] "
                sSQL &= ", [RequireDefaultBin] "
                sSQL &= ", [DepotID] "
                sSQL &= ", [WIPBinLocationID] "
                sSQL &= ", [FGBinLocationID] "
                sSQL &= ", [ReceiptLocationID] "
                sSQL &= ", [DespatchLocationID] "
                sSQL &= ", [CrossDockBinLocationID] "
                sSQL &= ", [RFBarcodeFlag] "
                sSQL &= ", [OperatorPickFlag] "
                sSQL &= ", [IsShipper] "
                sSQL &= ", [ParentWarehouseID] "
                sSQL &= ", [UseCycleCounting] "
                sSQL &= ", [LocalServerMachineName] "
                sSQL &= ", [DropShipLocationID] "
                sSQL &= ", [WarehouseImage] "
                sSQL &= ", [SenderReceiverID] "
                sSQL &= ", [OrderNumberPrefix] "
                sSQL &= ", [StkTransferAdjustmentsLocationID] "
                sSQL &= ", [AllocationSequence] "
                sSQL &= ", [GUID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .AddressID
                sSQL &= ", " & .BranchID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL &= ", " & .DebtorID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL &= ", " & .Active
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= ", " & .SingleBinProduct
                sSQL &= ", " & .InStocktake
                sSQL &= ", " & .RequireDefaultBin
                sSQL &= ", " & .DepotID
                sSQL &= ", " & .WIPBinLocationID
                sSQL &= ", " & .FGBinLocationID
                sSQL &= ", " & .ReceiptLocationID
                sSQL &= ", " & .DespatchLocationID
                sSQL &= ", " & .CrossDockBinLocationID
                sSQL &= ", " & .RFBarcodeFlag
                sSQL &= ", " & .OperatorPickFlag
                sSQL &= ", " & .IsShipper
                sSQL &= ", " & .ParentWarehouseID
                sSQL &= ", " & .UseCycleCounting
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LocalServerMachineName)
                sSQL &= ", " & .DropShipLocationID
                ' This is either the "?" placeholder, with the bytes bound by the caller, or the
                ' literal NULL.
                sSQL &= ", " & sImageName
                sSQL &= ", " & .SenderReceiverID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.OrderNumberPrefix)
                sSQL &= ", " & .StkTransferAdjustmentsLocationID
                sSQL &= ", " & .AllocationSequence
                ' The GUID is written as quoted hyphenated text.
                sSQL &= ", '" & .GUID.ToString & "'"
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Same as the GUID insert minus the GUID column, leaving 34 columns and 34 values in matching
    ''' order.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_Warehouse(typWMS_Warehouse As cls_WMS_Warehouse, sImageName As String, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        sSQL = ""
        Try
            With typWMS_Warehouse

                sSQL = " INSERT INTO [WMS_Warehouse] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [AddressID] "
                sSQL &= ", [BranchID] "
                sSQL &= ", [ContactPerson] "
                sSQL &= ", [DebtorID] "
                sSQL &= ", [Notes] "
                sSQL &= ", [UserDef1] "
                sSQL &= ", [UserDef2] "
                sSQL &= ", [UserDef3] "
                sSQL &= ", [UserDef4] "
                sSQL &= ", [Active] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [SingleBinProduct] "
                sSQL &= ", [InStocktake] "
                sSQL &= ", [RequireDefaultBin] "
                sSQL &= ", [DepotID] "
                sSQL &= ", [WIPBinLocationID] "
                sSQL &= ", [FGBinLocationID] "
                sSQL &= ", [ReceiptLocationID] "
                sSQL &= ", [DespatchLocationID] "
                sSQL &= ", [CrossDockBinLocationID] "
                sSQL &= ", [RFBarcodeFlag] "
                sSQL &= ", [OperatorPickFlag] "
                sSQL &= ", [IsShipper] "
                sSQL &= ", [ParentWarehouseID] "
                sSQL &= ", [UseCycleCounting] "
                sSQL &= ", [LocalServerMachineName] "
                sSQL &= ", [DropShipLocationID] "
                sSQL &= ", [WarehouseImage] "
                sSQL &= ", [SenderReceiverID] "
                sSQL &= ", [OrderNumberPrefix] "
                sSQL &= ", [StkTransferAdjustmentsLocationID] "
                sSQL &= ", [AllocationSequence] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .AddressID
                sSQL &= ", " & .BranchID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL &= ", " & .DebtorID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL &= ", " & .Active
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= ", " & .SingleBinProduct
                sSQL &= ", " & .InStocktake
                sSQL &= ", " & .RequireDefaultBin
                sSQL &= ", " & .DepotID
                sSQL &= ", " & .WIPBinLocationID
                sSQL &= ", " & .FGBinLocationID
                sSQL &= ", " & .ReceiptLocationID
                sSQL &= ", " & .DespatchLocationID
                sSQL &= ", " & .CrossDockBinLocationID
                sSQL &= ", " & .RFBarcodeFlag
                sSQL &= ", " & .OperatorPickFlag
                sSQL &= ", " & .IsShipper
                sSQL &= ", " & .ParentWarehouseID
                sSQL &= ", " & .UseCycleCounting
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LocalServerMachineName)
                sSQL &= ", " & .DropShipLocationID
                ' As in the GUID insert, this is the "?" placeholder or the literal NULL.
                sSQL &= ", " & sImageName
                sSQL &= ", " & .SenderReceiverID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.OrderNumberPrefix)
                sSQL &= ", " & .StkTransferAdjustmentsLocationID
                sSQL &= ", " & .AllocationSequence
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns a SELECT * over a derived table aliased [WMS_Warehouse], so the caller's condition
    ''' can refer to the localised columns by their plain names, such as Code, and to
    ''' [WMS_Warehouse].[ID]. The LEFT JOIN keeps warehouses that have no translation for the
    ''' current language. Which expression each localised column resolves to is left to
    ''' GetSQL_MLField. The image and GUID columns are added only on request.
    ''' </summary>
    Public Shared Function GetSQL_WMS_Warehouse(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional bGetImage As Boolean = False, Optional bGetGUID As Boolean = False) As String
        Dim sSQL As String = ""
        Dim conDB As iDatabaseInterface = typConnection.dbcConnector
        Dim chlHandler As Handler = typConnection.chlHandler

        Try
            sSQL = "SELECT * FROM("
            sSQL &= " SELECT "
            sSQL &= "  [WMS_Warehouse].[ID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_Warehouse", "WMS_Warehouse_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "WMS_Warehouse", "WMS_Warehouse_ML", "Description")
            sSQL &= ", [WMS_Warehouse].[AddressID] "
            sSQL &= ", [WMS_Warehouse].[BranchID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ContactPerson", "WMS_Warehouse", "WMS_Warehouse_ML", "ContactPerson")
            sSQL &= ", [WMS_Warehouse].[DebtorID] "
            sSQL &= ", [WMS_Warehouse].[Notes] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef1", "WMS_Warehouse", "WMS_Warehouse_ML", "UserDef1")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef2", "WMS_Warehouse", "WMS_Warehouse_ML", "UserDef2")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef3", "WMS_Warehouse", "WMS_Warehouse_ML", "UserDef3")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef4", "WMS_Warehouse", "WMS_Warehouse_ML", "UserDef4")
            sSQL &= ", [WMS_Warehouse].[Active] "
            sSQL &= ", [WMS_Warehouse].[LastUpdated] "
            sSQL &= ", [WMS_Warehouse].[SingleBinProduct] "
            sSQL &= ", [WMS_Warehouse].[InStocktake] "
            sSQL &= ", [WMS_Warehouse].[RequireDefaultBin] "
            sSQL &= ", [WMS_Warehouse].[DepotID] "
            sSQL &= ", [WMS_Warehouse].[WIPBinLocationID] "
            sSQL &= ", [WMS_Warehouse].[FGBinLocationID] "
            sSQL &= ", [WMS_Warehouse].[ReceiptLocationID] "
            sSQL &= ", [WMS_Warehouse].[DespatchLocationID] "
            sSQL &= ", [WMS_Warehouse].[CrossDockBinLocationID] "
            sSQL &= ", [WMS_Warehouse].[RFBarcodeFlag] "
            sSQL &= ", [WMS_Warehouse].[OperatorPickFlag] "
            sSQL &= ", [WMS_Warehouse].[IsShipper] "
            sSQL &= ", [WMS_Warehouse].[ParentWarehouseID] "
            sSQL &= ", [WMS_Warehouse].[UseCycleCounting] "
            sSQL &= ", [WMS_Warehouse].[LocalServerMachineName] "
            sSQL &= ", [WMS_Warehouse].[DropShipLocationID] "
            sSQL &= ", [WMS_Warehouse].[SenderReceiverID] "
            sSQL &= ", [WMS_Warehouse].[OrderNumberPrefix] "
            sSQL &= ", [WMS_Warehouse].[StkTransferAdjustmentsLocationID] "
            sSQL &= ", [WMS_Warehouse].[AllocationSequence] "
            If bGetImage Then
                sSQL &= ", [WMS_Warehouse].[WarehouseImage] "
            End If
            If bGetGUID Then
                sSQL &= ", [WMS_Warehouse].[GUID] "
            End If
            sSQL &= " FROM [WMS_Warehouse] "
            sSQL &= " LEFT JOIN [WMS_Warehouse_ML] ON ([WMS_Warehouse_ML].[WMS_WarehouseID] = [WMS_Warehouse].[ID]"
            ' The language is read from the handler each time the SQL is built, so the same
            ' condition can return different Code or Description text after the user switches
            ' language.
            sSQL &= " AND [WMS_Warehouse_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
            sSQL &= ") AS [WMS_Warehouse] "
            ' Appended unchanged. It should begin with a space and WHERE, and an empty string
            ' returns every warehouse.
            sSQL &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_WMS_WarehouseGUID(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional bGetImage As Boolean = False) As String
        ' The same select with the GUID column added.
        Return GetSQL_WMS_Warehouse(typConnection, sCondition, bGetImage, True)
    End Function

#End Region

#Region "GetWarehouse "
    ''' <summary>
    ''' Simple Get method returning the GUIDs of the warehouses matching a criteria. Used by Sync.
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="sCondition"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetWarehouseGUID(typConnection As clsConnectionVars, ByVal sCondition As String) As List(Of Guid)
        ' Queries the base table directly, without the derived table, so sCondition must use base
        ' column names. Each GUID is parsed from its text. A NULL or malformed value throws, and
        ' the list gathered so far is returned.
        Dim dstDataSet As DataSet
        Dim rowData As DataRow
        Dim wareList As New List(Of Guid)
        Dim sSQL As String = String.Empty
        Dim conDB As iDatabaseInterface = typConnection.dbcConnector

        Try
            sSQL = "SELECT "
            sSQL &= " [WMS_Warehouse].[GUID] "
            sSQL &= " FROM [WMS_Warehouse] "
            sSQL &= sCondition
            dstDataSet = conDB.GetDataSet(sSQL)

            ' Any state other than "has rows" leaves the list empty, including a query error,
            ' which is not reported here.
            If conDB.DatasetIsEmpty(dstDataSet) = TrueFalseErrorType.False Then
                If dstDataSet.Tables.Count > 0 Then
                    If dstDataSet.Tables(0).Rows.Count > 0 Then
                        For Each rowData In dstDataSet.Tables(0).Rows
                            wareList.Add(Guid.Parse(rowData("GUID").ToString))
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return wareList
    End Function

    Public Shared Function GetWarehousesWithGUID(typConnection As clsConnectionVars, ByVal sCondition As String) As DataSet
        Dim dstDataSet As New DataSet
        Dim conDB As iDatabaseInterface = typConnection.dbcConnector
        Dim chlHandler As Handler = typConnection.chlHandler

        Try
            Dim sSQL As String = String.Empty

            ' Returns the raw rows with the GUID column included. These are the columns that
            ' Populate_WMS_Warehouse and the sync seeding read from syncSetup.Warehouses.
            sSQL = GetSQL_WMS_WarehouseGUID(typConnection, sCondition)
            dstDataSet = conDB.GetDataSet(sSQL)

        Catch ex As Exception
            ' After an exception, the DataSet returned is the empty one created above unless
            ' GetDataSet had already returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dstDataSet
    End Function

#End Region

#Region "iGetDetails"
    ''' <summary>
    ''' Resolves a lookup entry from an ID, code or description. It returns True and overwrites all
    ''' three ByRef outputs only when exactly one warehouse matches. For a code or description
    ''' search the query is limited to TOP 2, so a second row is enough to spot a duplicate. If code
    ''' A1 matches two warehouses, two rows come back and the method returns False with the outputs
    ''' unchanged.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, _
                                ByVal sSearch2 As String, _
                                ByVal eSearch As AdvancedTextBox.eSearchField, _
                                ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String
            Dim dstDataSet As DataSet

            sSQL = ""

            ' An ID search queries the tables directly. The other searches wrap the query in a
            ' derived table so they can filter on the localised Code and Description by name.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If
            sSQL &= " SELECT "
            sSQL &= "  [WMS_Warehouse].[ID], "
            ' The next column is appended without a leading comma, so the text
            ' GenerateMLFieldStatement returns must carry its own separator.
            sSQL &= chlHandler.GenerateMLFieldStatement("Code", "WMS_Warehouse", "WMS_Warehouse_ML", "")
            sSQL &= chlHandler.GenerateMLFieldStatement("Description", "WMS_Warehouse", "WMS_Warehouse_ML", "")
            sSQL &= " [WMS_Warehouse].[SingleBinProduct] "
            sSQL &= ", [WMS_Warehouse].[UseCycleCounting] "
            sSQL &= " FROM [WMS_Warehouse] "
            sSQL &= " LEFT JOIN [WMS_Warehouse_ML] ON [WMS_Warehouse_ML].[WMS_WarehouseID] = [WMS_Warehouse].[ID]"
            sSQL &= " AND [WMS_Warehouse_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbNewLine

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [WMS_Warehouse].[ID] = " & lID
            Else
                sSQL &= " ) As [WMS_Warehouse] "
                sSQL &= " WHERE "

                ' Only Code and Description add a condition here. Any other search field leaves
                ' the WHERE with nothing after it.
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' sSearch1 with any value above 0 limits the search to single-bin warehouses, and
                ' sSearch2 equal to 1 limits it to cycle-counting ones. Val("") is 0, so blank
                ' values add no filter.
                If Val(sSearch1) > 0 Then
                    sSQL &= " AND SingleBinProduct = " & 1
                End If

                If Val(sSearch2) = 1 Then
                    sSQL &= " AND UseCycleCounting = " & 1
                End If


            End If
            dstDataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstDataSet)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False
                    ' possibly valid entry.  Check for duplicates
                    If dstDataSet.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' Get the information from the table.
                    ' otherwise assume ok.
                    sCode = dstDataSet.Tables(0).Rows(0).Item("Code")
                    sDescription = dstDataSet.Tables(0).Rows(0).Item("Description")
                    ' Code and Description are refreshed even for an ID search, so the text box
                    ' shows the values in the current language.
                    lID = dstDataSet.Tables(0).Rows(0).Item("ID")
                    Return True

            End Select


        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region


#Region "Where genration "
    ''' <summary>
    ''' Generates the standard Warehouse Where Statement to filter stock by the current warehouse.
    ''' </summary>
    ''' <param name="lWarehouseID">The current selected WarehouseID</param>
    ''' <param name="sWhere">Previously generated where statement</param>
    ''' <param name="Mode">Current Form Mode.(ICS_Enums.enumFormOpeningMode)</param>
    ''' <returns>Warehouse where clause</returns>
    ''' <remarks></remarks>
    Public Shared Function WarehouseGenerateWhere(ByVal lWarehouseID As Long, _
                                              ByVal sWhere As String, _
                                            ByVal Mode As ICS_Enums.enumFormOpeningMode, _
                                               ByVal typConnection As clsConnectionVars) As String

        ' Returns "" when lWarehouseID is 0 or below, meaning no warehouse filter. sWhere is used
        ' only to decide whether to prefix " AND ". The fragment filters on a column named
        ' WarehouseID, which the caller's query must have.
        Dim sSQL As String = ""
        Try
            ' A fresh defaults object is built on every call, so the parent/child setting is
            ' reread each time, unlike the cached field used for order prefixes.
            Dim typDefault As New clsDefaultValueVar(typConnection, "WAREHOUSE")
            Dim lChildIDs As New List(Of Long)
            Dim bReturn As Boolean = False

            If lWarehouseID > 0 Then
                If sWhere <> "" Then sSQL &= " AND "

                ' The parent/child behaviour applies only when this default's numeric value equals
                ' the ID of the Yes option.
                If Val(typDefault.GetValue("PARENT_CHILD_WAREHOUSE_FUNCTIONALITY ", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID)) Then

                    lChildIDs = IncludeChildWarehouseRecords(lWarehouseID, typConnection)

                    ' Stock count mode always filters on the single warehouse. Example: warehouse
                    ' 5 with active children 8 and 9 in another mode gives " WarehouseID IN (5 , 8
                    ' , 9 )". In StockCount mode it gives " WarehouseID = 5".
                    If lChildIDs.Count > 0 And Mode <> enumFormOpeningMode.StockCount Then
                        sSQL &= " WarehouseID IN (" & lWarehouseID & " , " & String.Join(" , ", lChildIDs.ToArray) & " )"
                        bReturn = True
                    End If

                End If

                ' This covers the setting being off, a warehouse with no active children, and
                ' StockCount mode.
                If Not bReturn Then
                    sSQL &= " WarehouseID = " & lWarehouseID
                End If

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Gets the active child warehouses under the current warehouse.
    ''' </summary>
    ''' <param name="lWarehouseID">The current selected WarehouseID</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns>List of ChildWarehouseIDs</returns>
    ''' <remarks></remarks>
    Private Shared Function IncludeChildWarehouseRecords(ByVal lWarehouseID As Long, typConnection As clsConnectionVars) As List(Of Long)
        ' Returns only the direct, active children of the warehouse, so grandchildren are not
        ' included. IDs of 0 and below are excluded, and on error or exception the list is empty.
        Dim sSQL As String
        Dim dstDataSet As DataSet
        Dim dtvLoop As DataRowView
        Dim conDB As iDatabaseInterface = typConnection.dbcConnector
        Dim lWarehouseList As New List(Of Long)

        Try
            sSQL = ""
            sSQL = "SELECT ID AS WarehouseID FROM [WMS_Warehouse] " & vbNewLine
            sSQL &= "Where ID > 0 AND ParentWarehouseID = " & lWarehouseID & vbNewLine
            sSQL &= "AND Active = 1"
            dstDataSet = conDB.GetDataSet(sSQL)

            Select Case conDB.DatasetIsEmpty(dstDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, conDB.GetErrorException, MsgBoxStyle.Critical)
                    ' The connector's error is cleared after reporting, so a later DatasetIsEmpty
                    ' or GetErrorException check on the same connector does not pick up this
                    ' failure.
                    conDB.ClearErrorException()
                Case TrueFalseErrorType.False
                    For Each dtvLoop In dstDataSet.Tables(0).DefaultView
                        ' Each ID is read as text and converted through Val to a Long.
                        lWarehouseList.Add(CLng(Val(dtvLoop("WarehouseID").ToString)))
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lWarehouseList
    End Function

    Public Shared Sub chkHideZeroLinesInitialise(ByVal typDefault As clsDefaultValueVar, _
                                                ByRef chkHideZeroLines As AdvancedTextBox.StdCheckBox, _
                                                ByVal eSystemType As WMS_CommonFunction.e_SystemType, _
                                                ByVal bIsStockOrderMode As Boolean, _
                                                ByVal typConnection As clsConnectionVars)
        ' typDefault is passed ByVal, so a defaults object created here is not handed back to the
        ' caller. The checkbox is ByRef and is updated in place.
        Try
            If typDefault Is Nothing Then
                typDefault = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            End If
            ' The box is shown only when HIDE_ZERO_LINES is set to Yes. It starts ticked only when
            ' the hide value is also set, the screen is not in stock-order mode, and the system
            ' type is WMS. Otherwise its checked state is left as it was.
            If typDefault.GetValue_DefaultValue("HIDE_ZERO_LINES") = clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                chkHideZeroLines.Visible = True
                If typDefault.GetValue_HideValue("HIDE_ZERO_LINES") AndAlso (Not bIsStockOrderMode And eSystemType = WMS_CommonFunction.e_SystemType.WMS) Then
                    chkHideZeroLines.Checked = True
                End If
            Else
                ' With the feature off the box is hidden and cleared, so
                ' chkHideZeroLinesGenerateWhere adds no filter.
                chkHideZeroLines.Visible = False
                chkHideZeroLines.Checked = False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' When the box is ticked, rows whose stock on hand, committed and on-order quantities are all
    ''' zero are excluded. A row with 0, 0 and 5 is kept. The caller's query must expose SOHQty,
    ''' CommittedQty and OnOrderQty.
    ''' </summary>
    Public Shared Function chkHideZeroLinesGenerateWhere(ByVal chkHideZeroLines As AdvancedTextBox.StdCheckBox, ByVal sWhere As String, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            If chkHideZeroLines.Checked Then
                If sWhere <> "" Then sSQL &= " AND "
                sSQL &= " NOT (SOHQty = 0 AND CommittedQty = 0 AND OnOrderQty = 0)  "
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


#End Region

#Region "Allocation Sequence"

    ''' <summary>
    ''' Writes each row's AllocationSequence back to its warehouse in its own transaction, with no
    ''' option to join a caller's. The view must have ID and AllocationSequence columns, whose
    ''' values are concatenated as text. It stops at the first failed update. An empty view simply
    ''' commits and returns the commit result.
    ''' </summary>
    Public Shared Function UpdateAllocationSequence(dtvLines As DataView, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String
            Dim bOK As Boolean

            sSQL = ""
            ' The result of BeginTransaction decides whether any update is attempted.
            bOK = typConnection.dbcConnector.BeginTransaction

            If bOK Then
                For Each dtvLine As DataRowView In dtvLines
                    sSQL = "UPDATE WMS_Warehouse SET AllocationSequence = " & dtvLine.Item("AllocationSequence")
                    sSQL &= " WHERE ID = " & dtvLine.Item("ID")
                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If Not bOK Then Exit For
                Next
            End If

            If bOK Then
                ' The commit result is kept, so a failed commit also leads to the rollback and the
                ' error report below.
                bOK = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


            Return bOK
        Catch ex As Exception
            ' Unlike the warehouse save methods, this always rolls back, because this method
            ' always opens its own transaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

#Region "EDI Warehousecode "
    ''' <summary>
    ''' Maps a customer's EDI warehouse code to this system's warehouse code through PARAM rows
    ''' tagged EDI_WAREHOUSECODE_MAPPING. TextField1 holds the customer code, NumField1 the
    ''' warehouse ID and NumField2 the principal. The newest active mapping wins by highest ID. ""
    ''' comes back when there is no mapping, or when the mapped warehouse no longer exists, because
    ''' the LEFT JOIN then yields a NULL code.
    ''' </summary>
    Public Shared Function GetICSWarehouseCode(ByVal sEDI_CustomerWarehouseCode As String, ByVal lPrincipalID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Dim dstDataSet As DataSet
        Dim sICSWarehouseCode As String = ""

        Try
            sSQL = ""
            sSQL = "SELECT TOP 1 WMS_Warehouse.CODE AS ICSWarehouseCode FROM PARAM EDI_WAREHOUSECODE_MAPPING " & vbNewLine
            sSQL &= " LEFT JOIN WMS_Warehouse ON WMS_Warehouse.ID = EDI_WAREHOUSECODE_MAPPING.NumField1 " & vbNewLine
            sSQL &= " WHERE EDI_WAREHOUSECODE_MAPPING.[PARAM] = 'EDI_WAREHOUSECODE_MAPPING' " & vbNewLine
            sSQL &= " AND EDI_WAREHOUSECODE_MAPPING.TextField1 =  " & typConnection.dbcConnector.Str2SQL(sEDI_CustomerWarehouseCode) & vbNewLine
            sSQL &= " AND EDI_WAREHOUSECODE_MAPPING.NumField2 = " & lPrincipalID & vbNewLine
            sSQL &= " AND EDI_WAREHOUSECODE_MAPPING.Active = " & 1 & vbNewLine
            sSQL &= " ORDER BY EDI_WAREHOUSECODE_MAPPING.ID DESC"

            dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
                Case TrueFalseErrorType.False
                    ' ToString turns a NULL code from the LEFT JOIN into "".
                    sICSWarehouseCode = dstDataSet.Tables(0).Rows(0)("ICSWarehouseCode").ToString
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
            Return sICSWarehouseCode
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' The reverse lookup: from a warehouse ID and principal to the principal's own code. Mappings
    ''' with FlagField1 set are tried first, then the newest. With mapping Y (flag 1, ID 4) and
    ''' mapping X (flag 0, ID 10), Y is chosen. If no mapping gives a non-blank code, the
    ''' warehouse's own Code is used instead.
    ''' </summary>
    Public Shared Function GetPrincipalWarehouseCode(ByVal lICSWarehouseID As Long, ByVal lPrincipalID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Dim dstDataSet As DataSet
        Dim sPrincipalWarehouseCode As String = ""

        Try
            sSQL = "SELECT TOP 1 EDI_WAREHOUSECODE_MAPPING.TextField1 AS PrincipalWarehouseCode FROM PARAM EDI_WAREHOUSECODE_MAPPING " & vbNewLine
            sSQL &= " LEFT JOIN WMS_Warehouse ON WMS_Warehouse.ID = EDI_WAREHOUSECODE_MAPPING.NumField1 " & vbNewLine
            sSQL &= " WHERE EDI_WAREHOUSECODE_MAPPING.[PARAM] = 'EDI_WAREHOUSECODE_MAPPING' " & vbNewLine
            sSQL &= " AND WMS_Warehouse.ID =  " & lICSWarehouseID & vbNewLine
            sSQL &= " AND EDI_WAREHOUSECODE_MAPPING.NumField2 = " & lPrincipalID & vbNewLine
            sSQL &= " AND EDI_WAREHOUSECODE_MAPPING.Active = " & 1 & vbNewLine
            sSQL &= " ORDER BY EDI_WAREHOUSECODE_MAPPING.FlagField1 DESC, EDI_WAREHOUSECODE_MAPPING.ID DESC"

            dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
                Case TrueFalseErrorType.False
                    sPrincipalWarehouseCode = dstDataSet.Tables(0).Rows(0)("PrincipalWarehouseCode").ToString
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
            ' This also catches a query error, which leaves the code blank, and a mapping whose
            ' TextField1 is blank or only spaces.
            If sPrincipalWarehouseCode.Trim = "" Then
                sPrincipalWarehouseCode = clsWarehouse.GetWarehouse(typConnection, lICSWarehouseID, True).Code
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sPrincipalWarehouseCode
    End Function

#End Region


#Region "Sender receiver link to warehouse "

    ''' <summary>
    ''' Checks if Warehouse is linked to the selected senderreceiverID. Returns other warehouse name. Also returns true in error.
    ''' </summary>
    ''' <param name="lSenderReceiverID">The sender receiverID to check.</param>
    ''' <param name="lExceptWarehouseID">The warehouse to except the result from.Generally as used just after saving.</param>
    ''' <param name="sOtherWarehouse">The other warehouse possibly linked ot the senderreceiver</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsSenderReceiverOnOtherWarehouse(lSenderReceiverID As Long, lExceptWarehouseID As Long, ByRef sOtherWarehouse As String, typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim dtsData As DataSet

        Try
            ' lExceptWarehouseID excludes the warehouse being saved. Passing 0 for a new warehouse
            ' checks against every row.
            sSQL = " SELECT TOP 1 ID, Code FROM WMS_Warehouse WHERE SenderReceiverID = " & lSenderReceiverID & " AND ID <> " & lExceptWarehouseID
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.False
                    ' sOtherWarehouse is set only when another warehouse is found and is left
                    ' untouched on the other paths.
                    sOtherWarehouse = dtsData.Tables(0).Rows(0)("Code").ToString
                    Return True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
            End Select
            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Checks if senderreceiverid is linked to any warehouse
    ''' </summary>
    ''' <param name="lSenderReceiverID">The sender receiverID to check..</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsSenderReceiverLinkedToWarehouse(lSenderReceiverID As Long, typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim dtsData As DataSet

        Try
            ' A sender-receiver ID of 0 is reported as not linked, without running the query.
            If lSenderReceiverID = 0 Then Return False

            sSQL = " SELECT TOP 1 ID, Code FROM WMS_Warehouse WHERE SenderReceiverID = " & lSenderReceiverID
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.False
                    ' Any warehouse at all counts as a link. Unlike
                    ' IsSenderReceiverOnOtherWarehouse, nothing is excluded.
                    Return True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
            End Select
            Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function
#End Region

#Region "shared order prefix "
    ''' <summary>
    ''' Find any other active warehouse using the prefix. Returns its warehousecode, or "" if the prefix is not used.
    ''' </summary>
    ''' <param name="lWarehouseID">THe warehouseID</param>
    ''' <param name="sPrefix">The prefix being considered.</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SharedOrderPrefix_Warehouse(ByVal lWarehouseID As Long, sPrefix As String, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Dim dtsData As DataSet
        Dim sWarehouseCode As String = ""

        Try
            ' Only active warehouses other than the given one are checked. Quotes in the prefix
            ' are doubled. ORDER BY Code returns the alphabetically first clash. An empty sPrefix
            ' is not special-cased and matches other active warehouses whose prefix is empty.
            sSQL = " SELECT TOP 1 Code FROM WMS_Warehouse WHERE Active = 1 AND OrderNumberPrefix = '" & Replace(sPrefix, "'", "''") & "'"
            sSQL &= " AND ID <> " & lWarehouseID
            sSQL &= " ORDER BY Code "

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.False
                    ' The first column is Code, assigned from the row as an object.
                    sWarehouseCode = dtsData.Tables(0).Rows(0)(0)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sWarehouseCode
    End Function
    ''' <summary>
    ''' Returns the prefix for the warehouse if prefix used. Returns "" if its not or in error.
    ''' </summary>
    ''' <param name="lWarehouseID">THe warehouseID to check.</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetOrderNumberPrefix_IfUsed(ByVal lWarehouseID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Dim dtsData As DataSet

        Try
            ' Warehouse IDs of 0 and below give "" without checking the setting or querying.
            If lWarehouseID <= 0 Then Return ""

            ' The defaults are created once and shared with GetOrderNumberPrefixForUser_IfUsed,
            ' from whichever connection arrives first.
            If IsNothing(_typWarehouseDefaults) Then
                _typWarehouseDefaults = New clsDefaultValueVar(typConnection, "WAREHOUSE")
            End If

            ' Prefixes are in use only when USE_WAREHOUSE_ORDER_NUMBER_PREFIX equals the ID of the
            ' Yes option. Otherwise the result is "" even for a warehouse that has a prefix
            ' stored.
            If Val(_typWarehouseDefaults.GetValue("USE_WAREHOUSE_ORDER_NUMBER_PREFIX", clsDefaultValueVar.EnumReturnValue.DefaultValue)) <> clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                Return ""
            End If

            sSQL = " SELECT TOP 1 OrderNumberPrefix FROM WMS_Warehouse "
            sSQL &= " WHERE ID = " & lWarehouseID
            ' The comparison with '' leaves out empty and NULL prefixes, so those warehouses fall
            ' through to "".
            sSQL &= " AND OrderNumberPrefix > ''"

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.False
                    ' The value is trimmed before returning, so a stored " AB " comes back as
                    ' "AB".
                    Return dtsData.Tables(0).Rows(0)("OrderNumberPrefix").Trim
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Get current users warehouseID prefix. Checks flag. Retunrs "" otherwise. 
    ''' </summary>
    ''' <param name="lUserID">The current userID</param>
    ''' <param name="typConnection">The connection.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetOrderNumberPrefixForUser_IfUsed(ByVal lUserID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String
        Dim dtsData As DataSet

        Try
            ' User IDs of 0 and below give "" straight away.
            If lUserID <= 0 Then Return ""

            If IsNothing(_typWarehouseDefaults) Then
                _typWarehouseDefaults = New clsDefaultValueVar(typConnection, "WAREHOUSE")
            End If

            If Val(_typWarehouseDefaults.GetValue("USE_WAREHOUSE_ORDER_NUMBER_PREFIX", clsDefaultValueVar.EnumReturnValue.DefaultValue)) <> clsYesNoVar.GetValue(typConnection, YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                Return ""
            End If

            ' The INNER JOIN means a user with no default warehouse, or with one that does not
            ' exist, returns no row and so "".
            sSQL = " SELECT WMS_Warehouse.OrderNumberPrefix "
            sSQL &= " FROM [User] "
            sSQL &= " INNER JOIN WMS_Warehouse  ON WMS_Warehouse.ID = [User].DefaultWarehouseID "
            sSQL &= " WHERE [User].ID = " & lUserID
            sSQL &= " AND WMS_Warehouse.OrderNumberPrefix <> ''"

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.False
                    ' Only the first row is read, trimmed as in GetOrderNumberPrefix_IfUsed.
                    Return dtsData.Tables(0).Rows(0)("OrderNumberPrefix").Trim
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ""
    End Function


#End Region

End Class
