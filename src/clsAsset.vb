#Region "Imports"

Imports CentralHandlerLibrary.VB
Imports DBConnector.YesNoType
Imports DBConnector.SortOrderType
Imports DBConnector.TrueFalseErrorType
Imports DBConnector.DateFormats
Imports ManageParameters.SearchParam_Types
Imports ManageParameters.SearchParam_SortByTypes
Imports ManageParameters.SearchParam_LocationTypes
Imports ManageParameters.SearchParam_CostItemTypes
Imports ManageParameters.SearchParam_CostItemValueLevelTypes
#End Region

#Region "Definitions"
''' <summary>
''' Summary of DBStructure.clsAsset
''' </summary>
Public Class clsAsset
    Implements AdvancedTextBox.iGetDetails

#Region "AMS_Asset"
    ''' -----------------------------------------------------------------------------
    ''' Summary	: Populate one instance of Asset object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <param name="dtsDataset">An object containing columns with one line of information</param>
    ''' <param name="typConnection">A structure containing the connection, DB structure 
    ''' and DBaccess objects</param>
    ''' <param name="lRow">Index of row from the data set. It is 0 based</param>
    ''' <returns>An instance of the store or empty object of the store in case of error</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Populate_AMS_Asset(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_AMS_Asset
        ' Returned unfilled when the data set has no usable row.
        Dim typAsset As New cls_AMS_Asset

        Dim drwRow As DataRow                 ' Rows of Data from the DataSet

        Try
            ' Only the False result fills the object. Undefined, True (no rows) and exceptions all leave
            ' the new empty instance. Error is reported through the handler with the connector's
            ' last error.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Undefined

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False
                    ' Only the row at lRow is read. CInt narrows the index, and an index beyond
                    ' the table throws and is caught below.
                    drwRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With typAsset
                        .ID = CLng(drwRow("ID"))
                        .AssetNo = drwRow("AssetNo").ToString
                        .ParentID = CLng(drwRow("ParentID"))
                        ' Keeps the parent as loaded, so UpdateAMS_Asset can tell whether ParentID
                        ' was changed and move the sub-asset link.
                        ._OriginalParentID = CLng(drwRow("ParentID"))
                        .ProductID = CLng(drwRow("ProductID"))
                        .LocationID = CLng(drwRow("LocationID"))
                        .DepartmentID = CLng(drwRow("DepartmentID"))
                        .GLLocationID = CLng(drwRow("GLLocationID"))
                        .GLAccountID = CLng(drwRow("GLAccountID"))
                        ' Nullable dates are checked and left at the Date default when null. The
                        ' numeric columns are converted without a null check, so they must hold
                        ' values.
                        If Not IsDBNull(drwRow("PurchaseDate")) Then .PurchaseDate = CDate(drwRow("PurchaseDate"))
                        .PurchaseCost = CDbl(drwRow("PurchaseCost"))
                        .ResidualValue = CDbl(drwRow("ResidualValue"))
                        If Not IsDBNull(drwRow("DisposalDate")) Then .DisposalDate = CDate(drwRow("DisposalDate"))
                        .DisposalValue = CDbl(drwRow("DisposalValue"))
                        .Barcode = drwRow("Barcode").ToString
                        .SerialNo1 = drwRow("SerialNo1").ToString
                        .SerialNo2 = drwRow("SerialNo2").ToString
                        .Notes = drwRow("Notes").ToString
                        .BookDeprMethodID = CLng(drwRow("BookDeprMethodID"))
                        .BookDeprRate = CDbl(drwRow("BookDeprRate"))
                        If Not IsDBNull(drwRow("BookDeprStartDate")) Then .BookDeprStartDate = CDate(drwRow("BookDeprStartDate"))
                        If Not IsDBNull(drwRow("BookDeprEndDate")) Then .BookDeprEndDate = CDate(drwRow("BookDeprEndDate"))
                        .BookDeprInitial = CDbl(drwRow("BookDeprInitial"))
                        .BookDeprYTDInitial = CDbl(drwRow("BookDeprYTDInitial"))
                        .TaxDeprMethodID = CLng(drwRow("TaxDeprMethodID"))
                        .TaxDeprRate = CDbl(drwRow("TaxDeprRate"))
                        If Not IsDBNull(drwRow("TaxDeprStartDate")) Then .TaxDeprStartDate = CDate(drwRow("TaxDeprStartDate"))
                        If Not IsDBNull(drwRow("TaxDeprEndDate")) Then .TaxDeprEndDate = CDate(drwRow("TaxDeprEndDate"))
                        .TaxDeprInitial = CDbl(drwRow("TaxDeprInitial"))
                        .TaxDeprYTDInitial = CDbl(drwRow("TaxDeprYTDInitial"))
                        ' TaxSameAsBook is stored as an integer and cast to YesNoType. The SQL
                        ' builders write it back with CInt.
                        .TaxSameAsBook = CType(CInt(drwRow("TaxSameAsBook")), DBConnector.YesNoType)
                        If Not IsDBNull(drwRow("CreatedDate")) Then .CreatedDate = CDate(drwRow("CreatedDate"))
                        If Not IsDBNull(drwRow("LastUpdated")) Then .LastUpdated = CDate(drwRow("LastUpdated"))
                        .LastUserID = CLng(drwRow("LastUserID"))

                        If dtsDataset.Tables(0).Columns.Contains("SubAssetID") Then
                            ' The sub-asset columns exist only when the select includes the join.
                            ' A null SubAssetID from the LEFT JOIN gives empty text, which Val
                            ' turns into 0. A null SubAssetNo becomes an empty string.
                            ._SubAssetID = CLng(Val(drwRow("SubAssetID").ToString))
                            ._SubAssetNo = drwRow("SubAssetNo").ToString
                        End If
                    End With
            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typAsset
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Summary	: Update a line in the Asset table with values from Asset object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <param name="typAMS_Asset">An object containing a line of information to be updated with</param>
    ''' <param name="typConnection">A structure containing the connection, 
    ''' DB structure and DBaccess objects</param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function UpdateAMS_Asset(ByVal typAMS_Asset As cls_AMS_Asset, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Dim sSQL As String = ""             ' Variable for the SQL string

        Try
            sSQL = ""
            ' The asset update, its transaction record and any link changes share one database
            ' transaction.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_AMS_Asset(typAMS_Asset, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnOK Then
                ' The transaction type is looked up by its parameter value through the parameter
                ' list. The record stores the ID that this lookup returns.
                Dim lTransactionType As Long = CLng(typConnection.prmParameters.GetParamID("ASSET_TRANSACTION_TYPE", SearchParam_Types.NumField1, CStr(2), SearchParam_SortByTypes.ID))
                ' Built from the object after the update succeeded, so the transaction records the
                ' amended values.
                sSQL = clsAssetTransaction.GetSQL_Insert_AMS_Transaction_by_Asset(typAMS_Asset, lTransactionType, typConnection)
                blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Repeat for sub assets
            If blnOK Then
                ' The sub-asset link moves only when the parent has changed since the asset was
                ' loaded. The old link is removed before the new one is added. Each step is
                ' skipped when its parent ID is zero, so both detaching (new parent 0) and first
                ' attaching (old parent 0) work.
                If typAMS_Asset._OriginalParentID > 0 And typAMS_Asset._OriginalParentID <> typAMS_Asset.ParentID Then
                    blnOK = clsSubAsset.RemoveSubAsset(typAMS_Asset._OriginalParentID, typAMS_Asset.ID, typConnection, True)
                End If

                If blnOK And typAMS_Asset.ParentID > 0 And typAMS_Asset._OriginalParentID <> typAMS_Asset.ParentID Then
                    blnOK = clsSubAsset.InsertSubAsset(typAMS_Asset, typConnection, True)
                End If
            End If

            ' Commits only when every step succeeded. Any failure rolls back the asset update, the
            ' transaction record and the link changes together.
            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If

            ' The failure is reported with the connector's last error, because the execute and
            ' commit calls return only a flag.
            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Summary	: Insert a line in the Asset table with values from Asset object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <param name="typAMS_Asset">An object containing a line of information to be inserted</param>
    ''' <param name="typConnection">A structure containing the connection, 
    ''' DB structure and DBaccess objects</param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function InsertAMS_Asset(ByVal typAMS_Asset As cls_AMS_Asset, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Dim sSQL As String = ""              ' Variable for the SQL string
        Dim sAssetNoSQL As String = ""      ' Variable for the SQL string

        Try
            ' Read before the transaction starts, so the parameter lookup is not part of it.
            Dim lTransactionType As Long = CLng(typConnection.prmParameters.GetParamID("ASSET_TRANSACTION_TYPE", SearchParam_Types.NumField1, CStr(1), SearchParam_SortByTypes.ID))
            With typAMS_Asset
                If ._ManualAssetNo Then
                    sAssetNoSQL = GetSQL_Insert_AMS_Asset(typAMS_Asset, "", typConnection)
                Else
                    ' Without a manual number, the batch declares @AssetNo, fills it from the
                    ' generated-number query and then uses the variable in the INSERT. The whole
                    ' batch is run again on every pass of the loop below, so a number is generated
                    ' again for each copy. The generated value must fit in 20 characters.
                    sAssetNoSQL = "DECLARE @AssetNo AS Nvarchar(20)"
                    sAssetNoSQL &= " SET @AssetNo = ("
                    sAssetNoSQL &= clsCommonFunctions.GenerateNumber(typConnection, "ASSET", ._AssetNoPrefix, "", False, "", 0, False)
                    sAssetNoSQL &= " ) "
                    sAssetNoSQL &= GetSQL_Insert_AMS_Asset(typAMS_Asset, "@AssetNo", typConnection)
                End If
                typConnection.dbcConnector.BeginTransaction()
                ' Inserts _InsertMultiple copies inside one transaction. If the value is zero or
                ' less, the loop is skipped and blnOK stays False, so the method rolls back and
                ' reports an error. Each copy gets its own transaction record, optional initial
                ' depreciation row and sub-asset link.
                For i As Integer = 1 To ._InsertMultiple
                    blnOK = typConnection.dbcConnector.ExecTransaction(sAssetNoSQL)
                    If blnOK Then
                        ' .ID is overwritten on every pass, so the transaction, depreciation and
                        ' sub-asset rows attach to the copy just inserted. On return it holds the
                        ' ID of the last copy.
                        .ID = typConnection.dbcConnector.Identity
                        sSQL = clsAssetTransaction.GetSQL_Insert_AMS_Transaction_by_Asset(typAMS_Asset, lTransactionType, typConnection)
                        blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If

                    ' Checked on every pass, so each copy gets its own initial depreciation row.
                    If blnOK And ._InitialDepr.ID = -1 Then
                        sSQL = clsAssetDepreciation.GetSQL_Insert_AMS_Depreciation(typAMS_Asset, typConnection)
                        blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If

                    ' Repeat for sub assets
                    If blnOK And .ParentID > 0 Then
                        ' Links the copy under its parent using the ID assigned on this pass.
                        blnOK = clsSubAsset.InsertSubAsset(typAMS_Asset, typConnection, True)
                    End If

                    ' Stops at the first failing copy. The rollback below then discards every copy
                    ' inserted so far, so either all copies are kept or none.
                    If Not blnOK Then Exit For
                Next

            End With

            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Summary	: Update Asset table with values from Asset object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <param name="typAMS_Asset">An object containing a line of information to be updated with</param>
    ''' <param name="typConnection">A structure containing the connection, 
    ''' DB structure and DBaccess objects</param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function UpdateAMS_AssetTransfer(ByVal typAMS_Asset As cls_AMS_Asset, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False        ' Variable to find out if the functions succeeded
        Dim sSQL As String = ""               ' Variable for the SQL string
        Dim lTransactionType As Long

        Try
            typConnection.dbcConnector.BeginTransaction()

            ' A transfer changes only location, department and notes. All other columns keep their
            ' stored values.
            sSQL = GetSQL_Update_AssetTransfer(typAMS_Asset, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnOK Then
                lTransactionType = CLng(typConnection.prmParameters.GetParamID("ASSET_TRANSACTION_TYPE", SearchParam_Types.NumField1, CStr(5), SearchParam_SortByTypes.ID))
                sSQL = clsAssetTransaction.GetSQL_Insert_AMS_Transaction_by_Asset(typAMS_Asset, lTransactionType, typConnection)
                ' Recorded only after the transfer update succeeds, and in the same transaction.
                blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Summary	: Update Asset table with values from Asset object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <param name="typAMS_Asset">An object containing a line of information to be updated with</param>
    ''' <param name="lstSubAssets">List of sub assets of the disposed asset</param>
    ''' <param name="typConnection">A structure containing the connection, 
    ''' DB structure and DBaccess objects</param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function UpdateAMS_AssetDisposal(ByVal typAMS_Asset As cls_AMS_Asset, ByVal lstSubAssets As List(Of Long), ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False        ' Variable to find out if the functions succeeded
        Dim sSQL As String = ""               ' Variable for the SQL string
        Dim lTransactionType As Long
        Dim lOrderCounter As Integer

        Try
            sSQL = ""
            typConnection.dbcConnector.BeginTransaction()
            If typAMS_Asset.ParentID > 0 Then
                sSQL &= clsSubAsset.GetSQL_Remove_SubAsset(typAMS_Asset.ParentID, typAMS_Asset.ID, typConnection)
                ' This changes the caller's object, so the disposal UPDATE and the transaction
                ' record both carry ParentID 0. The caller's object keeps 0 even if the work is
                ' later rolled back.
                typAMS_Asset.ParentID = 0   ' Set to 0 for disposal as the sub asset is no longer use
            End If

            ' Dispose the asset
            sSQL &= GetSQL_Update_AssetDisposal(typAMS_Asset, typConnection)

            ' The link removal and the disposal update are joined into one batch and sent with a
            ' single call.
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnOK Then
                lTransactionType = CLng(typConnection.prmParameters.GetParamID("ASSET_TRANSACTION_TYPE", SearchParam_Types.NumField1, CStr(3), SearchParam_SortByTypes.ID))
                sSQL = clsAssetTransaction.GetSQL_Insert_AMS_Transaction_by_Asset(typAMS_Asset, lTransactionType, typConnection)
                blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' If there are assets passed then dispose them
            If blnOK And lstSubAssets.Count > 0 Then
                For lOrderCounter = 0 To lstSubAssets.Count - 1
                    ' Each sub-asset is read again, so the disposal update writes its own Notes
                    ' and ParentID. Only the disposal date, the update stamp and the user come
                    ' from the parent.
                    Dim AMS_AssetSub As cls_AMS_Asset = GetAMS_Asset(lstSubAssets(lOrderCounter), typConnection)

                    ' Clear disposal value
                    AMS_AssetSub.DisposalValue = 0D
                    ' Sub-assets are disposed on the parent's date. Because their value is zero,
                    ' the full disposal value is recorded on the parent alone.
                    AMS_AssetSub.DisposalDate = typAMS_Asset.DisposalDate

                    AMS_AssetSub.LastUpdated = typAMS_Asset.LastUpdated
                    AMS_AssetSub.LastUserID = typAMS_Asset.LastUserID

                    sSQL = GetSQL_Update_AssetDisposal(AMS_AssetSub, typConnection)
                    blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If blnOK Then
                        ' lTransactionType was set in the parent step, which must have succeeded
                        ' for this loop to run. Sub-assets are therefore recorded with the same
                        ' transaction type as the parent.
                        sSQL = clsAssetTransaction.GetSQL_Insert_AMS_Transaction_by_Asset(AMS_AssetSub, lTransactionType, typConnection)
                        blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If
                Next
            End If

            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Summary	: Update Asset table with values from Asset object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <param name="typAMS_Asset">An object containing a line of information to be updated with</param>
    ''' <param name="typConnection">A structure containing the connection, 
    ''' DB structure and DBaccess objects</param>
    ''' <returns>
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function UpdateAMS_AssetDisposalReversal(ByVal typAMS_Asset As cls_AMS_Asset, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False        ' Variable to find out if the functions succeeded
        Dim sSQL As String = ""               ' Variable for the SQL string
        Dim lTransactionType As Long
        Dim lstSubAsset As New List(Of Long)
        Dim lOrderCounter As Integer

        Try
            typConnection.dbcConnector.BeginTransaction()
            ' An asset with a parent is detached and reversed on its own. Only an asset without a
            ' parent has its sub-assets fetched and reversed along with it.
            If typAMS_Asset.ParentID > 0 Then
                sSQL &= clsSubAsset.GetSQL_Remove_SubAsset(typAMS_Asset.ParentID, typAMS_Asset.ID, typConnection)
                typAMS_Asset.ParentID = 0   ' Set to 0 for disposal as the sub asset is no longer use
            Else
                lstSubAsset = clsSubAsset.GetSubAssets(typAMS_Asset.ID, typConnection)
            End If

            ' Reverse the disposal of the asset
            sSQL &= GetSQL_Reverse_AssetDisposal(typAMS_Asset, typConnection)

            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnOK Then
                lTransactionType = CLng(typConnection.prmParameters.GetParamID("ASSET_TRANSACTION_TYPE", SearchParam_Types.NumField1, CStr(6), SearchParam_SortByTypes.ID))
                sSQL = clsAssetTransaction.GetSQL_Insert_AMS_Transaction_by_Asset(typAMS_Asset, lTransactionType, typConnection)
                blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' If there are sub assets then reverse their disposal
            If blnOK And lstSubAsset.Count > 0 Then
                ' Sub-assets are reversed only after the parent's reversal and its transaction
                ' record have succeeded.
                For lOrderCounter = 0 To lstSubAsset.Count - 1
                    Dim AMS_AssetSub As cls_AMS_Asset = GetAMS_Asset(lstSubAsset(lOrderCounter), typConnection)
                    ' The reversal statement writes LastUpdated from the object, not the server
                    ' clock. The caller must set the parent's value, and it is copied to each
                    ' sub-asset here.
                    AMS_AssetSub.LastUpdated = typAMS_Asset.LastUpdated
                    AMS_AssetSub.LastUserID = typAMS_Asset.LastUserID

                    sSQL = GetSQL_Reverse_AssetDisposal(AMS_AssetSub, typConnection)
                    blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If blnOK Then
                        sSQL = clsAssetTransaction.GetSQL_Insert_AMS_Transaction_by_Asset(AMS_AssetSub, lTransactionType, typConnection)
                        blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If
                Next
            End If

            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Summary	: Insert SQL of Asset table with values from Asset object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <param name="typAMS_Asset">An object containing a line of information to be inserted with</param>
    ''' <param name="sAssetNoSQL">Variable containing asset no sql</param>
    ''' <param name="typConnection">A structure containing the connection, DB structure and DBaccess objects</param>
    ''' <returns>The SQL statement string to insert rows in Asset table</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_AMS_Asset(ByVal typAMS_Asset As cls_AMS_Asset, ByVal sAssetNoSQL As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""             ' Variable for the SQL string

        Try
            With typAMS_Asset
                ' The column list and the VALUES list must stay in the same order. DisposalDate is
                ' not inserted, so a new asset starts without one and reads back as not disposed.
                sSQL = " INSERT INTO [AMS_Asset] "
                sSQL &= " ( "
                sSQL &= "  [AssetNo] "
                sSQL &= ", [ParentID] "
                sSQL &= ", [ProductID] "
                sSQL &= ", [LocationID] "
                sSQL &= ", [DepartmentID] "
                sSQL &= ", [GLLocationID] "
                sSQL &= ", [GLAccountID] "
                sSQL &= ", [PurchaseDate] "
                sSQL &= ", [PurchaseCost] "
                sSQL &= ", [ResidualValue] "
                sSQL &= ", [DisposalValue] "
                sSQL &= ", [Barcode] "
                sSQL &= ", [SerialNo1] "
                sSQL &= ", [SerialNo2] "
                sSQL &= ", [Notes] "
                sSQL &= ", [BookDeprMethodID] "
                sSQL &= ", [BookDeprRate] "
                sSQL &= ", [BookDeprStartDate] "
                sSQL &= ", [BookDeprEndDate] "
                sSQL &= ", [BookDeprInitial] "
                sSQL &= ", [BookDeprYTDInitial] "
                sSQL &= ", [TaxDeprMethodID] "
                sSQL &= ", [TaxDeprRate] "
                sSQL &= ", [TaxDeprStartDate] "
                sSQL &= ", [TaxDeprEndDate] "
                sSQL &= ", [TaxDeprInitial] "
                sSQL &= ", [TaxDeprYTDInitial] "
                sSQL &= ", [TaxSameAsBook] "
                sSQL &= ", [CreatedDate] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "

                If ._ManualAssetNo Then
                    sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.AssetNo)
                Else
                    ' sAssetNoSQL is used only for generated numbers. It is inserted raw, so it
                    ' must be an expression valid in VALUES, such as a variable declared earlier
                    ' in the same batch.
                    sSQL &= "  " & sAssetNoSQL
                End If
                sSQL &= ", " & CStr(.ParentID)
                sSQL &= ", " & CStr(.ProductID)
                sSQL &= ", " & CStr(.LocationID)
                sSQL &= ", " & CStr(.DepartmentID)
                sSQL &= ", " & CStr(.GLLocationID)
                sSQL &= ", " & CStr(.GLAccountID)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                sSQL &= ", " & CStr(.PurchaseCost)
                sSQL &= ", " & CStr(.ResidualValue)
                sSQL &= ", " & CStr(.DisposalValue)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Barcode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SerialNo1)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.SerialNo2)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & CStr(.BookDeprMethodID)
                sSQL &= ", " & CStr(.BookDeprRate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.BookDeprStartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.BookDeprEndDate)
                sSQL &= ", " & CStr(.BookDeprInitial)
                sSQL &= ", " & CStr(.BookDeprYTDInitial)
                sSQL &= ", " & CStr(.TaxDeprMethodID)
                sSQL &= ", " & CStr(.TaxDeprRate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TaxDeprStartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.TaxDeprEndDate)
                sSQL &= ", " & CStr(.TaxDeprInitial)
                sSQL &= ", " & CStr(.TaxDeprYTDInitial)
                sSQL &= ", " & CStr(CInt(.TaxSameAsBook))
                ' CreatedDate and LastUpdated come from the server clock; the object's values for
                ' them are ignored.
                sSQL &= ", " & "GetDate() "
                sSQL &= ", " & "GetDate() "
                sSQL &= ", " & CStr(.LastUserID)
                sSQL &= " ) "

            End With

        Catch excError As Exception
            ' On error, the statement is replaced by a call to LogCriticalError. Callers always
            ' receive something to execute, never an empty string.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Summary	: SQl update of Asset table with values from Asset object
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <param name="typAMS_Asset">An object containing a line of information to be updated with</param>
    ''' <param name="typConnection">A structure containing the connection, DB structure and DBaccess objects</param>
    ''' <returns>The SQL string to update the Asset table</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_AMS_Asset(ByVal typAMS_Asset As cls_AMS_Asset, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""             ' Variable for the SQL string

        Try
            With typAMS_Asset
                sSQL = " UPDATE [AMS_Asset] "
                sSQL &= " SET "
                ' Every column is overwritten, so the object must be fully loaded, as GetAMS_Asset
                ' does, before amending. Fields left unset would replace stored values with
                ' defaults. CreatedDate is never changed here.
                sSQL &= "  [AssetNo] = " & typConnection.dbcConnector.Str2SQL(.AssetNo)
                sSQL &= ", [ParentID] = " & CStr(.ParentID)
                sSQL &= ", [ProductID] = " & CStr(.ProductID)
                sSQL &= ", [LocationID] = " & CStr(.LocationID)
                sSQL &= ", [DepartmentID] = " & CStr(.DepartmentID)
                sSQL &= ", [GLLocationID] = " & CStr(.GLLocationID)
                sSQL &= ", [GLAccountID] = " & CStr(.GLAccountID)
                sSQL &= ", [PurchaseDate] = " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                sSQL &= ", [PurchaseCost] = " & CStr(.PurchaseCost)
                sSQL &= ", [ResidualValue] = " & CStr(.ResidualValue)
                sSQL &= ", [DisposalDate] = " & typConnection.dbcConnector.Date2SQL(.DisposalDate)
                sSQL &= ", [DisposalValue] = " & CStr(.DisposalValue)
                sSQL &= ", [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
                sSQL &= ", [SerialNo1] = " & typConnection.dbcConnector.Str2SQL(.SerialNo1)
                sSQL &= ", [SerialNo2] = " & typConnection.dbcConnector.Str2SQL(.SerialNo2)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [BookDeprMethodID] = " & CStr(.BookDeprMethodID)
                sSQL &= ", [BookDeprRate] = " & CStr(.BookDeprRate)
                sSQL &= ", [BookDeprStartDate] = " & typConnection.dbcConnector.Date2SQL(.BookDeprStartDate)
                sSQL &= ", [BookDeprEndDate] = " & typConnection.dbcConnector.Date2SQL(.BookDeprEndDate)
                sSQL &= ", [BookDeprInitial] = " & CStr(.BookDeprInitial)
                sSQL &= ", [BookDeprYTDInitial] = " & CStr(.BookDeprYTDInitial)
                sSQL &= ", [TaxDeprMethodID] = " & CStr(.TaxDeprMethodID)
                sSQL &= ", [TaxDeprRate] = " & CStr(.TaxDeprRate)
                sSQL &= ", [TaxDeprStartDate] = " & typConnection.dbcConnector.Date2SQL(.TaxDeprStartDate)
                sSQL &= ", [TaxDeprEndDate] = " & typConnection.dbcConnector.Date2SQL(.TaxDeprEndDate)
                sSQL &= ", [TaxDeprInitial] = " & CStr(.TaxDeprInitial)
                sSQL &= ", [TaxDeprYTDInitial] = " & CStr(.TaxDeprYTDInitial)
                sSQL &= ", [TaxSameAsBook] = " & CStr(CInt(.TaxSameAsBook))
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [LastUserID] = " & CStr(.LastUserID)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)

            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Summary	: Get SQL of Delete Asset
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <param name="lAssetID">ID of the asset to delete</param>
    ''' <param name="typConnection">A structure containing the connection, DB
    ''' structure and DBaccess objects</param>
    ''' <returns>The SQL string to delete assets</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_AMS_Asset(lAssetID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""             ' Variable for the SQL string

        Try
            ' Both deletes run as one batch. Only the asset row and its transaction records are
            ' removed by it.
            sSQL = " DELETE FROM [AMS_Asset] WHERE [ID] = " & lAssetID & vbNewLine
            sSQL &= " DELETE FROM [AMS_Transaction] WHERE AssetID = " & lAssetID

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Summary	: SQL selection of all the fields from Asset table
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <param name="typConnection">A structure containing the connection, DB structure 
    ''' and DBaccess objects</param>
    ''' <param name="sCondition">A string containing the WHERE or ORDER BY command of SQL.
    ''' The default string is empty</param>
    ''' <returns>The SQL string to select from Asset table</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_AMS_Asset(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""             ' Variable for the SQL string

        Try
            sSQL = " SELECT "

            sSQL &= "  [AMS_Asset].[ID] "
            sSQL &= ", [AMS_Asset].[AssetNo] "
            sSQL &= ", [AMS_Asset].[ParentID] "
            sSQL &= ", [AMS_Asset].[ProductID] "
            sSQL &= ", [AMS_Asset].[LocationID] "
            sSQL &= ", [AMS_Asset].[DepartmentID] "
            sSQL &= ", [AMS_Asset].[GLLocationID] "
            sSQL &= ", [AMS_Asset].[GLAccountID] "
            sSQL &= ", [AMS_Asset].[PurchaseDate] "
            sSQL &= ", [AMS_Asset].[PurchaseCost] "
            sSQL &= ", [AMS_Asset].[ResidualValue] "
            sSQL &= ", [AMS_Asset].[DisposalDate] "
            sSQL &= ", [AMS_Asset].[DisposalValue] "
            sSQL &= ", [AMS_Asset].[Barcode] "
            sSQL &= ", [AMS_Asset].[SerialNo1] "
            sSQL &= ", [AMS_Asset].[SerialNo2] "
            sSQL &= ", [AMS_Asset].[Notes] "
            sSQL &= ", [AMS_Asset].[BookDeprMethodID] "
            sSQL &= ", [AMS_Asset].[BookDeprRate] "
            sSQL &= ", [AMS_Asset].[BookDeprStartDate] "
            sSQL &= ", [AMS_Asset].[BookDeprEndDate] "
            sSQL &= ", [AMS_Asset].[BookDeprInitial] "
            sSQL &= ", [AMS_Asset].[BookDeprYTDInitial] "
            sSQL &= ", [AMS_Asset].[TaxDeprMethodID] "
            sSQL &= ", [AMS_Asset].[TaxDeprRate] "
            sSQL &= ", [AMS_Asset].[TaxDeprStartDate] "
            sSQL &= ", [AMS_Asset].[TaxDeprEndDate] "
            sSQL &= ", [AMS_Asset].[TaxDeprInitial] "
            sSQL &= ", [AMS_Asset].[TaxDeprYTDInitial] "
            sSQL &= ", [AMS_Asset].[TaxSameAsBook] "
            sSQL &= ", [AMS_Asset].[CreatedDate] "
            sSQL &= ", [AMS_Asset].[LastUpdated] "
            sSQL &= ", [AMS_Asset].[LastUserID] "
            sSQL &= ", [AMS_SubAsset].[ID] AS [SubAssetID] "
            sSQL &= ", [AMS_SubAsset].[SubAssetNo] "
            sSQL &= " FROM [AMS_Asset] "
            ' The join matches on both ParentID and AssetID, so only the link to the asset's
            ' current parent is returned. Assets without such a link get null sub-asset columns.
            sSQL &= " LEFT JOIN [AMS_SubAsset] "
            sSQL &= "     ON  [AMS_SubAsset].[ParentID] = [AMS_Asset].[ParentID] "
            sSQL &= "     AND [AMS_SubAsset].[AssetID] = [AMS_Asset].[ID] "
            ' sCondition is appended as it stands, so it must start with a space. ID and ParentID
            ' exist in both joined tables, so inside it they must be qualified with [AMS_Asset].
            sSQL &= sCondition

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SQL update of Asset table for Asset Transfer process
    ''' </summary>
    ''' <param name="typAMS_Asset">An object containing a line of information to be updated with</param>
    ''' <param name="typConnection">A structure containing the connection, DB structure and DBaccess objects</param>
    ''' <returns>The SQL string to update the Asset table</returns>
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_AssetTransfer(ByVal typAMS_Asset As cls_AMS_Asset, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""             ' Variable for the SQL string

        Try
            With typAMS_Asset
                sSQL = " UPDATE AMS_Asset "
                sSQL &= " SET "
                sSQL &= "  [LocationID] = " & CStr(.LocationID)
                sSQL &= ", [DepartmentID] = " & CStr(.DepartmentID)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & CStr(.LastUserID)
                sSQL &= " WHERE ID = " & CStr(.ID)
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SQL update of Asset table for Asset Disposal process
    ''' </summary>
    ''' <param name="typAMS_Asset">An object containing a line of information to be updated with</param>
    ''' <param name="typConnection">A structure containing the connection, DB structure and DBaccess objects</param>
    ''' <returns>The SQL string to update the Asset table</returns>
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_AssetDisposal(ByVal typAMS_Asset As cls_AMS_Asset, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""             ' Variable for the SQL string

        Try
            With typAMS_Asset
                sSQL = " UPDATE AMS_Asset "
                sSQL &= " SET "
                sSQL &= "  [DisposalValue] = " & CStr(.DisposalValue)
                sSQL &= ", [DisposalDate] = " & typConnection.dbcConnector.Date2SQL(.DisposalDate)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' ParentID is written here so a disposal can clear the link in the same statement.
                ' Sub-assets are passed with their loaded ParentID, so their links keep their
                ' value.
                sSQL &= ", [ParentID] = " & CStr(.ParentID)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & CStr(.LastUserID)
                sSQL &= " WHERE ID = " & CStr(.ID)
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' SQL update of Asset table for Asset Disposal Reversal process
    ''' </summary>
    ''' <param name="typAsset">An object containing a line of information to be used in updating</param>
    ''' <param name="typConnection">A structure containing the connection, DB structure and DBaccess objects</param>
    ''' <returns>The SQL string to update the Asset table</returns>
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Reverse_AssetDisposal(ByVal typAsset As cls_AMS_Asset, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""             ' Variable for the SQL string

        Try
            With typAsset
                sSQL = " UPDATE AMS_Asset "
                sSQL &= " SET "
                sSQL &= "  [DisposalValue] = 0 "
                ' With DisposalDate NULL, the asset reads back with the default date, which
                ' GetAMS_Asset treats as not disposed.
                sSQL &= ", [DisposalDate] = NULL "
                ' Unlike the other updates, this takes LastUpdated from the object instead of
                ' GetDate(), so the caller must set it before building the statement.
                sSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= ", [LastUserID] = " & CStr(.LastUserID)
                sSQL &= ", [ParentID] = " & CStr(.ParentID)
                sSQL &= " WHERE ID = " & CStr(.ID)
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the asset based on ID
    ''' </summary>
    ''' <param name="lAMS_AssetID">ID of the asset</param>
    ''' <param name="typConnection">Database connection</param>
    ''' <returns>An instance of asset based on the provided ID</returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetAMS_Asset(ByVal lAMS_AssetID As Long, ByVal typConnection As clsConnectionVars) As cls_AMS_Asset
        ' Returned as created when the search fails. The other overload returns an empty object
        ' when no asset has this ID.
        Dim AMS_Asset As New cls_AMS_Asset                ' The Asset object

        Try
            AMS_Asset = GetAMS_Asset(" WHERE [AMS_Asset].[ID] = " & lAMS_AssetID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return AMS_Asset
    End Function

    ''' -----------------------------------------------------------------------------
    ''' Summary	: Get one Asset record with all values from Asset table
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    ''' <param name="sSearchClause">A string containing the search clause to select the record</param>
    ''' <param name="typConnection">A structure containing the coonection, DB structure and 
    ''' DBaccess objects</param>
    ''' <returns>An object containing all the values of the selected line from Asset table</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetAMS_Asset(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_AMS_Asset
        Dim typAMS_Asset As New cls_AMS_Asset
        Dim sSQL As String = ""             ' Variable for the SQL string

        Try
            sSQL = GetSQL_AMS_Asset(typConnection, sSearchClause)
            typAMS_Asset = Populate_AMS_Asset(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            With typAMS_Asset
                ' Populate_AMS_Asset leaves null dates at the Date default, whose year is 1. Any
                ' later year means a disposal date was stored.
                If .DisposalDate.Year > 1 Then
                    ._Disposed = True
                End If

                ' Skipped when no row was found, so a missing asset never triggers the
                ' depreciation lookups.
                If .ID > 0 Then
                    ._HasDepreciation = clsAssetDepreciation.CheckAMS_HasDepreciation(.ID, .PurchaseDate, typConnection)
                    ._InitialDepr = clsAssetDepreciation.CheckAMS_HasInitialDepreciation(.ID, typConnection)
                End If
            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typAMS_Asset
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Get the code of an asset
    ''' </summary>
    ''' <param name="lAMS_AssetID">ID of the asset</param>
    ''' <param name="typConnection">Database connection to be used</param>
    ''' <returns>Code of the asset</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetAssetNo(ByVal lAMS_AssetID As Long, typConnection As clsConnectionVars) As String
        Dim typAMS_Asset As New cls_AMS_Asset
        Dim sSQL As String = ""             ' Variable for the SQL string

        Try
            ' Reads the asset without the disposal and depreciation checks that GetAMS_Asset
            ' makes. When nothing is found, it returns the AssetNo of an empty object.
            sSQL = GetSQL_AMS_Asset(typConnection, " WHERE [AMS_Asset].[ID] = " & lAMS_AssetID)
            typAMS_Asset = Populate_AMS_Asset(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typAMS_Asset.AssetNo
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Check if the assetNo supplied exists in the database
    ''' </summary>
    ''' <param name="sAssetNo">AssetNo</param>
    ''' <param name="typConnection">Database connection to be used</param>
    ''' <param name="lExceptID">Optional ID of asset that should be excluded as it is the original asset the AssetNo is associated with</param>
    ''' <returns>True is AssetNo exists, false otherwise</returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Shared Function IsExist_AssetNo(ByVal sAssetNo As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim blnFound As Boolean = False
        Dim dtsData As DataSet
        Dim sSQL As String = ""
        Dim sWhere As String = ""

        Try
            ' Pass the asset's own ID when amending, so its current number is not reported as a
            ' clash. The default 0 checks every asset whose ID is not 0.
            sWhere = " WHERE [AssetNo] = " & typConnection.dbcConnector.Str2SQL(sAssetNo) & " AND [AMS_Asset].[ID] <> " & lExceptID
            sSQL = GetSQL_AMS_Asset(typConnection, sWhere)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

                Case DBConnector.TrueFalseErrorType.Undefined

                ' An error is reported and answered False, so a failed
                ' lookup reads as "number not in use".
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    Return False

            End Select

        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return blnFound
    End Function

#End Region

#Region "iGetDetails Interface"
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Dim sSQL As String = ""
        Dim dtsTeam As DataSet

        Try
            sSQL = ""
            sSQL += " SELECT "

            ' Outside an ID search, only two rows are fetched. That is enough to tell one match
            ' from several, and more than one match is rejected below.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL += " TOP 2 "
            End If

            sSQL += "  [AMS_Asset].[ID], "
            ' The generated field text must end with a comma and produce a column named
            ' Description, which is read below.
            sSQL += chlHandler.GenerateMLFieldStatement("Description", "AMS_Product", "AMS_Product_ML", "")
            sSQL += "  [AMS_Asset].[AssetNo] "
            sSQL += " FROM [AMS_Asset] "
            sSQL += " LEFT JOIN [AMS_Product] ON [AMS_Product].[ID] = [AMS_Asset].[ProductID]"
            sSQL += " LEFT JOIN [AMS_Product_ML] "
            sSQL += " ON [AMS_Product_ML].[AMS_ProductID] = [AMS_Product].[ID]"
            sSQL += " AND [AMS_Product_ML].[LanguageID] = " & sysInfo.CurrentLanguageID

            ' Any other search field adds no WHERE clause, so the lookup succeeds only when
            ' exactly one asset exists.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL += " WHERE [AMS_Asset].[ID] = " & lID
            ElseIf eSearch = AdvancedTextBox.eSearchField.Code Then
                sSQL += "WHERE AssetNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
            End If

            dtsTeam = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsTeam)

                Case DBConnector.TrueFalseErrorType.Undefined

                Case DBConnector.TrueFalseErrorType.Error
                    Call chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.False

                    If dtsTeam.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' The ByRef values are written only on a single match; otherwise the caller's
                    ' values are left as passed.
                    sCode = CStr(dtsTeam.Tables(0).Rows(0)("AssetNo"))
                    sDescription = CStr(dtsTeam.Tables(0).Rows(0)("Description"))
                    lID = CLng(dtsTeam.Tables(0).Rows(0)("ID"))

                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
#End Region

End Class
#End Region
