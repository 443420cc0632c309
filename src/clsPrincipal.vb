' Reads and writes WMS_Principal rows. Each row is tied through CustomerID to a Debtor row. Every
' method builds its SQL by concatenating strings, runs it through the connection's dbcConnector,
' and reports each failure through chlHandler.Err_Handler instead of throwing. Insert and update
' run the principal statement and a Debtor LastUpdated stamp as one batch inside a transaction,
' then save the product defaults, and commit only if every step returned True. The read methods
' build a SELECT, fetch a DataSet and map its first row through Populate_WMS_Principal, optionally
' attaching the Debtor afterwards. The lookups translate between principal ID, debtor ID and
' debtor code, and the deactivation helpers treat a product as active while it has stock on hand
' or sits on an open customer or stock order.
Imports System.Reflection
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports DBConnector

''' <summary>
''' Implements iGetDetails so an advanced text box can resolve a principal by ID, debtor code or
''' debtor name. Every other member is Shared and receives its connection or handler as a parameter,
''' so the class holds no state of its own.
''' </summary>
Public Class clsPrincipal
    Implements iGetDetails
#Region " Update WMS_Principal Table "

    ''' Summary
    ''' Update a WMS_Principal
    ''' Parameters
    ''' typPrincipal :the structure holding the WMS_Principal to update
    ''' Returns True if the update was committed.
    Public Shared Function UpdatePrincipal(ByVal typPrincipal As cls_WMS_Principal, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSql As String = ""

            ' The rollback is attempted even though the transaction never started. The reported
            ' error is whatever exception the connector last stored.
            If Not typConnection.dbcConnector.BeginTransaction() Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            ' The principal UPDATE and the Debtor LastUpdated stamp are joined with a line break,
            ' so one ExecTransaction call runs both statements inside the open transaction.
            sSql = GetSQL_Update_WMS_Principal(typPrincipal, typConnection) & vbCrLf
            sSql &= GetSQL_UpdateDebtorLastUpdated(typPrincipal.CustomerID, typConnection)

            Dim oReturn As Boolean = typConnection.dbcConnector.ExecTransaction(sSql)

            ' Each following step runs only if the previous one returned True. A False from
            ' ExecTransaction, SavePrincipalProductDefaults or CommitTransaction all lead to the
            ' single rollback and report below.
            If oReturn Then oReturn = clsPrincipalProdFieldDefault.SavePrincipalProductDefaults(typPrincipal, typConnection)

            If oReturn Then oReturn = typConnection.dbcConnector.CommitTransaction()

            ' One rollback covers all three failure points. The message always comes from the
            ' connector's stored exception, even when SavePrincipalProductDefaults was the step
            ' that failed.
            If Not oReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return oReturn

        Catch ex As Exception
            ' Any exception raised after the transaction began is rolled back here and reported,
            ' and the caller only sees False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region

#Region " Insert WMS_Principal Table "

    ''' Summary
    ''' Insert a WMS_Principal
    ''' Parameters
    ''' typPrincipal :the structure holding the WMS_Principal to insert
    ''' Returns True if the insert was committed.
    Public Shared Function InsertPrincipal(ByVal typPrincipal As cls_WMS_Principal, ByVal typConnection As clsConnectionVars) As Boolean
        ' Follows the same begin, execute, save defaults, commit sequence as UpdatePrincipal,
        ' using the INSERT text instead. This method does not read the new row's ID back, so
        ' typPrincipal.ID keeps whatever value it held before the call.
        Try
            Dim sSql As String = ""

            If Not typConnection.dbcConnector.BeginTransaction() Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            sSql = GetSQL_Insert_WMS_Principal(typPrincipal, typConnection) & vbCrLf
            ' The same Debtor row is stamped as on update, identified by the CustomerID being
            ' inserted.
            sSql &= GetSQL_UpdateDebtorLastUpdated(typPrincipal.CustomerID, typConnection)

            Dim bReturn As Boolean = typConnection.dbcConnector.ExecTransaction(sSql)

            If bReturn Then bReturn = clsPrincipalProdFieldDefault.SavePrincipalProductDefaults(typPrincipal, typConnection)

            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction()

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            Return bReturn

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after the Catch block, because every path through the Try returns directly.
        Return False
    End Function

#End Region

#Region " Get WMS_Principal Table "

    ''' Summary
    ''' Get a WMS_Principal
    Public Shared Function GetPrincipal(ByVal typConnection As clsConnectionVars, ByVal lPrincipalID As Long, Optional bHeaderOnly As Boolean = False) As cls_WMS_Principal
        Dim typPrincipal As New cls_WMS_Principal

        Try
            ' The ID becomes a WHERE clause for the string overload. For example, lPrincipalID 42
            ' gives " WHERE [ID] = 42". bHeaderOnly passes through unchanged.
            typPrincipal = GetPrincipal(typConnection, " WHERE [ID] = " & lPrincipalID, bHeaderOnly)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPrincipal
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after FROM [WMS_Principal], so it must begin with a space
    ''' and a WHERE clause, or be empty. Only the first matching row is mapped, even when the
    ''' condition matches many.
    ''' </summary>
    Public Shared Function GetPrincipal(ByVal typConnection As clsConnectionVars, ByVal sCondition As String, Optional bHeaderOnly As Boolean = False) As cls_WMS_Principal
        Dim typPrincipal As New cls_WMS_Principal

        Try
            With typConnection.dbcConnector
                With typConnection.chlHandler
                    Dim sSql As String = ""
                    Dim dstDataset As DataSet

                    sSql = GetSQL_WMS_Principal(typConnection, sCondition)
                    dstDataset = typConnection.dbcConnector.GetDataSet(sSql)

                    ' With no matching rows, Populate_WMS_Principal hands back a new, unfilled
                    ' cls_WMS_Principal rather than Nothing, so callers must check the ID
                    ' themselves.
                    typPrincipal = Populate_WMS_Principal(typConnection, dstDataset)

                    ' Unless only the header was asked for, the Debtor is loaded by CustomerID.
                    ' This also runs when no principal row was found, using whatever CustomerID
                    ' the unfilled object carries.
                    If bHeaderOnly = False Then
                        typPrincipal.Customer = clsDebtor.GetDebtor(typPrincipal.CustomerID, typConnection, False, False)
                    End If

                End With
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPrincipal
    End Function

    ''' <summary>
    ''' Returns the CustomerID of a principal, or 0 on a query error. When no row matches, or after
    ''' a caught exception, execution reaches End Function without a Return, so the Long default of
    ''' 0 comes back.
    ''' </summary>
    Public Shared Function GetDebtorID(ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As Long
        Try
            Dim sSql As String = ""
            sSql = "SELECT CustomerID FROM WMS_Principal WHERE ID = " & lPrincipalID
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return 0
                Case TrueFalseErrorType.False
                    ' Only the first row is read. An empty result matches no Case and falls
                    ' through to the default return.
                    Return CLng(dstData.Tables(0).Rows(0).Item("CustomerID"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Reverse of GetDebtorID: finds the principal whose CustomerID is the given debtor. If several
    ''' rows match, the first one the database returns is used, and no match gives 0.
    ''' </summary>
    Public Shared Function GetPrincipalID(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As Long
        Try
            Dim sSql As String = ""
            sSql = "SELECT ID FROM WMS_Principal WHERE CustomerID = " & lDebtorID
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return 0
                Case TrueFalseErrorType.False
                    Return CLng(dstData.Tables(0).Rows(0).Item("ID"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Works like the string GetPrincipal overload but queries the Debtor-joined derived table from
    ''' GetSQL_PrincipalByDebtor. That lets sCondition filter on DebtorNo and DebtorName as well as
    ''' on principal columns. The extra columns are ignored when the row is mapped.
    ''' </summary>
    Public Shared Function GetPrincipalByDebtor(ByVal sCondition As String, ByVal typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_WMS_Principal
        Dim typPrincipal As New cls_WMS_Principal

        Try
            Dim sSql As String = ""
            Dim dstDataset As DataSet

            sSql = GetSQL_PrincipalByDebtor(typConnection, sCondition)
            dstDataset = typConnection.dbcConnector.GetDataSet(sSql)

            typPrincipal = Populate_WMS_Principal(typConnection, dstDataset)

            If bHeaderOnly = False Then
                typPrincipal.Customer = clsDebtor.GetDebtor(typPrincipal.CustomerID, typConnection, False, False)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPrincipal
    End Function

#End Region

#Region "Existence function for WMS_Principal table"

    ''' <summary>
    ''' Maps DatasetIsEmpty's three-way result onto existence. False, meaning rows came back, yields
    ''' True. True or Error yield False, and Error is also reported.
    ''' </summary>
    Public Shared Function IsExist_Principal(ByVal lCustomerID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSql As String = ""
            sSql = GetSQL_WMS_Principal(typConnection, " WHERE CustomerID = " & lCustomerID)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
            With typConnection
                Select Case .dbcConnector.DatasetIsEmpty(dstDataset)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case TrueFalseErrorType.False
                        Return True
                    Case TrueFalseErrorType.True
                        Return False
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#End Region

#Region " Populate iSuppliesGlobals.MyWMS_Principal from dataset "

    ''' <summary>
    ''' lRow chooses which row of the first table to map, defaulting to row 0. An index past the end
    ''' throws, and the handler reports it before the object is returned as filled so far.
    ''' </summary>
    Public Shared Function Populate_WMS_Principal(ByVal typConnection As clsConnectionVars, ByVal dstDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_WMS_Principal
        Dim typWMS_Principal As New cls_WMS_Principal
        Try
            With typConnection.dbcConnector
                With typConnection.chlHandler
                    ' An empty dataset leaves every property at its default value, and only the
                    ' Error case is reported.
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                        Case TrueFalseErrorType.False
                            With dstDataset.Tables(0).Rows(lRow)
                                ' CLng, CInt and CType throw on a DBNull column. That jumps to the
                                ' Catch block and leaves the later properties unset.
                                typWMS_Principal.ID = CLng(.Item("ID"))
                                typWMS_Principal.CustomerID = CLng(.Item("CustomerID"))
                                typWMS_Principal.Active = CType(.Item("Active"), YesNoType)
                                typWMS_Principal.RFBarcodeFlag = CType(.Item("RFBarcodeFlag"), YesNoType)
                                typWMS_Principal.FreeStorageDays = CInt(.Item("FreeStorageDays"))
                                typWMS_Principal.AllowPickSlipWithoutStock = CType(.Item("AllowPickSlipWithoutStock"), YesNoType)
                                typWMS_Principal.StorageCalcMethodID = CLng(.Item("StorageCalcMethodID"))
                                typWMS_Principal.RequireSecurity = CType(.Item("RequireSecurity"), YesNoType)
                                typWMS_Principal.UseCycleCounting = CType(.Item("UseCycleCounting"), YesNoType)
                                typWMS_Principal.CycleCountLength = CInt(.Item("CycleCountLength"))
                                typWMS_Principal.DespatchDocketFormatID = CLng(.Item("DespatchDocketFormatID"))
                                ' These columns are assigned as the row returns them, without the
                                ' explicit conversions used above, so the property types decide
                                ' how each value is taken.
                                typWMS_Principal.BinScanPickFlag = .Item("BinScanPickFlag")
                                typWMS_Principal.BinScanReceiptFlag = .Item("BinScanReceiptFlag")
                                typWMS_Principal.BinScanMovementFlag = .Item("BinScanMovementFlag")
                                typWMS_Principal.WarnBinNotEmpty = .Item("WarnBinNotEmpty")
                                typWMS_Principal.AllowCreateProduct = .Item("AllowCreateProduct")
                                typWMS_Principal.HoldPickupInvoicesUntilDeliveryFlag = .Item("HoldPickupInvoicesUntilDeliveryFlag")
                                typWMS_Principal.PromptForShippingDetails = .Item("PromptForShippingDetails")
                                typWMS_Principal.ChargeReceiverForStorage = .Item("ChargeReceiverForStorage")
                                typWMS_Principal.DontPrintDeliveryDocket = .Item("DontPrintDeliveryDocket")
                                typWMS_Principal.ExcludeFromStorageCharges = .Item("ExcludeFromStorageCharges")
                                typWMS_Principal.AutoEmailDespatchDocket = .Item("AutoEmailDespatchDocket")
                                ' Keeps the value as loaded, separately from UseCycleCounting,
                                ' which callers may change afterwards.
                                typWMS_Principal._OrigUseCycleCounting = typWMS_Principal.UseCycleCounting

                            End With
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End Select
                End With
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_Principal
    End Function

#End Region

#Region " Get SQL statements "

#Region " Get WMS_Principal SQL "

    ''' <summary>
    ''' Each value is concatenated as text with no quoting, and enum values appear as their numbers.
    ''' The column list must stay in step with the insert, both SELECT builders and
    ''' Populate_WMS_Principal whenever a column is added or removed.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_Principal(ByVal typWMS_Principal As cls_WMS_Principal, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""
        Try
            With typWMS_Principal
                sSql = " UPDATE [WMS_Principal] "
                sSql &= " SET "
                ' CustomerID is rewritten as well, so an update can move the principal to another
                ' debtor. UpdatePrincipal then stamps that new debtor.
                sSql &= "  [CustomerID] = " & .CustomerID
                sSql &= ", [Active] = " & .Active
                sSql &= ", [RFBarcodeFlag] = " & .RFBarcodeFlag
                sSql &= ", [FreeStorageDays] = " & .FreeStorageDays
                sSql &= ", [AllowPickSlipWithoutStock] = " & .AllowPickSlipWithoutStock
                sSql &= ", [StorageCalcMethodID] = " & .StorageCalcMethodID
                sSql &= ", [RequireSecurity] = " & .RequireSecurity
                sSql &= ", [UseCycleCounting] = " & .UseCycleCounting
                sSql &= ", [CycleCountLength] = " & .CycleCountLength
                sSql &= ", [DespatchDocketFormatID] = " & .DespatchDocketFormatID
                sSql &= ", [BinScanPickFlag] = " & .BinScanPickFlag
                sSql &= ", [BinScanReceiptFlag] = " & .BinScanReceiptFlag
                sSql &= ", [BinScanMovementFlag] = " & .BinScanMovementFlag
                sSql &= ", [WarnBinNotEmpty] = " & .WarnBinNotEmpty
                sSql &= ", [AllowCreateProduct] = " & .AllowCreateProduct
                sSql &= ", [HoldPickupInvoicesUntilDeliveryFlag] = " & .HoldPickupInvoicesUntilDeliveryFlag
                sSql &= ", [PromptForShippingDetails] = " & .PromptForShippingDetails
                sSql &= ", [ChargeReceiverForStorage] = " & .ChargeReceiverForStorage
                sSql &= ", [DontPrintDeliveryDocket] = " & .DontPrintDeliveryDocket
                sSql &= ", [ExcludeFromStorageCharges] = " & .ExcludeFromStorageCharges
                sSql &= ", [AutoEmailDespatchDocket] = " & .AutoEmailDespatchDocket
                ' The row is chosen by ID alone. For example, ID 7 ends the statement with " WHERE
                ' [ID]  = 7".
                sSql &= " WHERE "
                sSql &= " [ID] "
                sSql &= " = "
                sSql &= .ID
            End With
        Catch ex As Exception
            ' On an exception the caller receives a call to the LogCriticalError procedure in
            ' place of the statement, so the transaction executes that call instead of the update.
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' The column list and the VALUES list are built in the same order and must stay aligned one
    ''' for one. ID is not written.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_Principal(ByVal typWMS_Principal As cls_WMS_Principal, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""
        Try
            With typWMS_Principal
                sSql = " INSERT INTO [WMS_Principal] "
                sSql &= " ( "
                sSql &= "  [CustomerID] "
                sSql &= ", [Active] "
                sSql &= ", [RFBarcodeFlag] "
                sSql &= ", [FreeStorageDays] "
                sSql &= ", [AllowPickSlipWithoutStock] "
                sSql &= ", [StorageCalcMethodID] "
                sSql &= ", [RequireSecurity] "
                sSql &= ", [UseCycleCounting] "
                sSql &= ", [CycleCountLength] "
                sSql &= ", [DespatchDocketFormatID] "
                sSql &= ", [BinScanPickFlag] "
                sSql &= ", [BinScanReceiptFlag] "
                sSql &= ", [BinScanMovementFlag] "
                sSql &= ", [WarnBinNotEmpty] "
                sSql &= ", [AllowCreateProduct] "
                sSql &= ", [HoldPickupInvoicesUntilDeliveryFlag] "
                sSql &= ", [PromptForShippingDetails] "
                sSql &= ", [ChargeReceiverForStorage] "
                sSql &= ", [DontPrintDeliveryDocket] "
                sSql &= ", [ExcludeFromStorageCharges] "
                sSql &= ", [AutoEmailDespatchDocket] "
                sSql &= " ) "
                sSql &= " VALUES "
                sSql &= " ( "
                sSql &= "  " & .CustomerID
                sSql &= ", " & .Active
                sSql &= ", " & .RFBarcodeFlag
                sSql &= ", " & .FreeStorageDays
                sSql &= ", " & .AllowPickSlipWithoutStock
                sSql &= ", " & .StorageCalcMethodID
                sSql &= ", " & .RequireSecurity
                sSql &= ", " & .UseCycleCounting
                sSql &= ", " & .CycleCountLength
                sSql &= ", " & .DespatchDocketFormatID
                sSql &= ", " & .BinScanPickFlag
                sSql &= ", " & .BinScanReceiptFlag
                sSql &= ", " & .BinScanMovementFlag
                sSql &= ", " & .WarnBinNotEmpty
                sSql &= ", " & .AllowCreateProduct
                sSql &= ", " & .HoldPickupInvoicesUntilDeliveryFlag
                sSql &= ", " & .PromptForShippingDetails
                sSql &= ", " & .ChargeReceiverForStorage
                sSql &= ", " & .DontPrintDeliveryDocket
                sSql &= ", " & .ExcludeFromStorageCharges
                sSql &= ", " & .AutoEmailDespatchDocket
                sSql &= " ) "
            End With
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Selects exactly the columns that Populate_WMS_Principal reads. sCondition follows FROM
    ''' directly, so it needs its own leading space, for example " WHERE CustomerID = 5". An empty
    ''' condition selects every principal.
    ''' </summary>
    Public Shared Function GetSQL_WMS_Principal(ByVal typConnection As clsConnectionVars, _
    Optional ByVal sCondition As String = "") As String
        Dim sSql As String = ""
        Try
            sSql = " SELECT "
            sSql &= "  [ID] "
            sSql &= ", [CustomerID] "
            sSql &= ", [Active] "
            sSql &= ", [RFBarcodeFlag] "
            sSql &= ", [FreeStorageDays] "
            sSql &= ", [AllowPickSlipWithoutStock] "
            sSql &= ", [StorageCalcMethodID] "
            sSql &= ", [RequireSecurity] "
            sSql &= ", [UseCycleCounting] "
            sSql &= ", [CycleCountLength] "
            sSql &= ", [DespatchDocketFormatID] "
            sSql &= ", [BinScanPickFlag] "
            sSql &= ", [BinScanReceiptFlag] "
            sSql &= ", [BinScanMovementFlag] "
            sSql &= ", [WarnBinNotEmpty] "
            sSql &= ", [AllowCreateProduct] "
            sSql &= ", [HoldPickupInvoicesUntilDeliveryFlag] "
            sSql &= ", [PromptForShippingDetails] "
            sSql &= ", [ChargeReceiverForStorage] "
            sSql &= ", [DontPrintDeliveryDocket] "
            sSql &= ", [ExcludeFromStorageCharges] "
            sSql &= ", [AutoEmailDespatchDocket] "
            sSql &= " FROM [WMS_Principal] "
            sSql &= sCondition

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Wraps the principal columns together with DebtorNo and DebtorName in a derived table named
    ''' [Principal], so sCondition can filter on those two names without qualifying them. Both
    ''' debtor fields are produced by GetSQL_MLField from the Debtor and Debtor_ML table names
    ''' passed in.
    ''' </summary>
    Public Shared Function GetSQL_PrincipalByDebtor(ByVal typConnection As clsConnectionVars, _
Optional ByVal sCondition As String = "") As String
        Dim sSql As String = ""
        Try
            sSql &= " SELECT * FROM ( "
            sSql &= " SELECT "
            sSql &= "  [WMS_Principal].[ID] "
            sSql &= ", [WMS_Principal].[CustomerID] "
            sSql &= ", [WMS_Principal].[Active] "
            sSql &= ", [WMS_Principal].[RFBarcodeFlag] "
            sSql &= ", [WMS_Principal].[FreeStorageDays] "
            sSql &= ", [WMS_Principal].[AllowPickSlipWithoutStock] "
            sSql &= ", [WMS_Principal].[StorageCalcMethodID] "
            sSql &= ", [WMS_Principal].[RequireSecurity] "
            sSql &= ", [WMS_Principal].[UseCycleCounting] "
            sSql &= ", [WMS_Principal].[CycleCountLength] "
            sSql &= ", [WMS_Principal].[DespatchDocketFormatID] "
            sSql &= ", [WMS_Principal].[BinScanPickFlag] "
            sSql &= ", [WMS_Principal].[BinScanReceiptFlag] "
            sSql &= ", [WMS_Principal].[BinScanMovementFlag] "
            sSql &= ", [WMS_Principal].[WarnBinNotEmpty] "
            sSql &= ", [WMS_Principal].[AllowCreateProduct] "
            sSql &= ", [WMS_Principal].[HoldPickupInvoicesUntilDeliveryFlag] "
            sSql &= ", [WMS_Principal].[PromptForShippingDetails] "
            sSql &= ", [WMS_Principal].[ChargeReceiverForStorage] "
            sSql &= ", [WMS_Principal].[DontPrintDeliveryDocket] "
            sSql &= ", [WMS_Principal].[ExcludeFromStorageCharges] "
            sSql &= ", [WMS_Principal].[AutoEmailDespatchDocket] "
            sSql &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
            sSql &= "  , " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "DebtorName")
            sSql &= " FROM [WMS_Principal] "
            ' LEFT JOINs keep principals that have no Debtor row or no Debtor_ML row, in which
            ' case the debtor fields come back NULL.
            sSql &= " LEFT JOIN [Debtor] ON [Debtor].[ID] = WMS_Principal.CustomerID "
            sSql &= " LEFT JOIN [Debtor_ML] ON [Debtor_ML].DebtorID = [Debtor].[ID]  "
            ' The language filter sits in the ON clause rather than in a WHERE, so a debtor
            ' without a translation in the current language does not remove the principal from the
            ' result.
            sSql &= "      AND [Debtor_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSql &= " ) AS [Principal] "
            sSql &= sCondition

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

#End Region

#End Region

#Region "Get Principal ID - By Debtor Code"
    ''' <summary>
    ''' Returns the principal ID for a debtor code. A blank code, an unknown code, a code matched by
    ''' more than one principal, or a query error all give 0, because Return Nothing in a Long
    ''' function yields 0.
    ''' </summary>
    Public Shared Function GetPrincipal_ByDebtorCode(ByVal typConnection As clsConnectionVars, _
                                                ByVal sCode As String) As Long
        Dim sSql As String = ""
        Dim dstData As DataSet
        Dim lID As Long = 0

        Try
            ' After trimming, a code that is empty sorts before a single space, so the method
            ' stops here without querying.
            If sCode.Trim < " " Then Return Nothing

            sSql = " SELECT WMS_Principal.ID "
            sSql &= " FROM WMS_Principal "
            sSql &= " LEFT JOIN Debtor ON Debtor.ID = WMS_Principal.CustomerID "
            ' The code passes through Str2SQL before it is concatenated, unlike the numeric IDs
            ' elsewhere in this class. The LEFT JOIN acts as an inner join, because the WHERE
            ' needs a Debtor row to compare against.
            sSql &= " WHERE Debtor.DebtorNo = " & typConnection.dbcConnector.Str2SQL(sCode)
            dstData = typConnection.dbcConnector.GetDataSet(sSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return Nothing
                Case TrueFalseErrorType.True
                    Return Nothing
                Case TrueFalseErrorType.False
                    ' When two principals share the debtor code, the method returns 0 rather than
                    ' picking one of them.
                    If dstData.Tables(0).Rows.Count > 1 Then
                        Return Nothing
                    Else
                        lID = CLng(dstData.Tables(0).Rows(0).Item("ID"))
                    End If
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lID
    End Function

#End Region
    ''' <summary>
    ''' Builds a statement that sets the debtor's LastUpdated to the server time. It begins with a
    ''' line break so it can be appended to another statement in the same batch, as Insert and
    ''' Update do.
    ''' </summary>
    Private Shared Function GetSQL_UpdateDebtorLastUpdated(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            sSql &= vbCrLf & "UPDATE Debtor SET LastUpdated = getdate() WHERE ID = " & lDebtorID

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

#Region "Get Details for the advanced search"
    ''' <summary>
    ''' Resolves exactly one principal for the advanced text box: by ID when eSearch is ID,
    ''' otherwise by an exact DebtorNo or DebtorName. On success the ByRef lID, sCode and
    ''' sDescription are all overwritten from the matching row. Zero matches, several matches or a
    ''' failure return False and leave them unchanged. This is the only instance method, and it uses
    ''' the passed handler's DatabaseObject rather than a clsConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, _
                               ByRef sCode As String, _
                               ByRef sDescription As String, _
                               ByVal sSearch1 As String, _
                               ByVal sSearch2 As String, _
                               ByVal eSearch As AdvancedTextBox.eSearchField, _
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSql As String = ""

            ' Code and name searches wrap the query in a derived table named [Debtor] and select
            ' TOP 2. The outer WHERE can then use the computed DebtorNo and DebtorName, and two
            ' rows are enough to detect an ambiguous match.
            If eSearch <> eSearchField.ID Then
                sSql &= " SELECT TOP 2 * FROM ("
            End If

            sSql &= " SELECT "
            sSql &= "  [WMS_Principal].[ID] "
            sSql &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
            sSql &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "DebtorName", "Debtor", "Debtor_ML", "DebtorName")
            sSql &= "  , [WMS_Principal].[UseCycleCounting] "
            sSql &= " FROM "
            sSql &= "   [WMS_Principal] "
            sSql &= "   LEFT JOIN "
            sSql &= "   [Debtor]  "
            sSql &= "   ON [Debtor].[ID] = WMS_Principal.CustomerID "
            sSql &= "   LEFT JOIN "
            sSql &= "   [Debtor_ML] "
            sSql &= "   ON "
            sSql &= "   ( "
            sSql &= "      [Debtor_ML].DebtorID = [Debtor].[ID]  "
            sSql &= "      AND [Debtor_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sSql &= "   ) "

            ' ID searches use lID as passed in and add no outer query or TOP.
            If eSearch = eSearchField.ID Then
                sSql &= " WHERE [WMS_Principal].[ID] = " & lID
            Else
                sSql &= " ) As [Debtor] "
                sSql &= " WHERE "

                ' Only Code and Description add a condition at this point.
                Select Case eSearch
                    Case eSearchField.Code
                        sSql &= " [DebtorNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSql &= " [DebtorName] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' With sSearch1 "1", Val gives 1 and the search is limited to principals that use
                ' cycle counting. YesNoType.Yes is concatenated as its number. Any text whose Val
                ' is not 1 adds no filter.
                If Val(sSearch1) = 1 Then
                    sSql &= " AND UseCycleCounting = " & YesNoType.Yes
                End If
            End If

            Dim dstData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSql)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Under TOP 2, a second row means the code or name is not unique, so the
                    ' method reports no match.
                    If dstData.Tables(0).Rows.Count > 1 Then Return False

                    ' ToString avoids a cast error when the left-joined Debtor fields are NULL.
                    sCode = dstData.Tables(0).Rows(0).Item("DebtorNo").ToString
                    sDescription = dstData.Tables(0).Rows(0).Item("DebtorName").ToString
                    lID = CLng(dstData.Tables(0).Rows(0).Item("ID"))

                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns a principal's DebtorNo, with an empty result on a query error or when no principal
    ''' row matches. If the principal has no Debtor row, DebtorNo is NULL and CStr throws, so the
    ''' Catch returns the same result as the not-found case.
    ''' </summary>
    Public Shared Function GetCode(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As String
        Try
            Dim sSql As String = ""
            sSql = " SELECT DebtorNo FROM [WMS_Principal] "
            sSql &= " LEFT JOIN Debtor ON Debtor.ID = WMS_Principal.CustomerID "
            sSql &= " WHERE WMS_Principal.ID = " & lID
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return ""
                Case TrueFalseErrorType.True
                    Return ""
                Case TrueFalseErrorType.False
                    Return CStr(dstData.Tables(0).Rows(0).Item("DebtorNo"))
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return ""
        End Try

    End Function

#End Region

#Region "Functions for deactivating products on deactivating principal"

    ''' <summary>
    ''' True when the principal has any product with stock on hand or on an open customer or stock
    ''' order. An empty result and a query error both give False, and the error is also reported.
    ''' </summary>
    Public Shared Function HasActiveProducts(ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSql As String = ""
            sSql = GetSQL_CheckActiveProducts(lPrincipalID, typConnection)
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sets Active = 0 on every product of the principal regardless of stock or orders. The
    ''' function name doubles as the result variable, so an exception thrown before ExecSQL returns
    ''' leaves the result False.
    ''' </summary>
    Public Shared Function DeactivateAllProducts(ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSql As String = ""
            sSql = GetSQL_DeactivateAllProducts(lPrincipalID, typConnection)
            DeactivateAllProducts = typConnection.dbcConnector.ExecSQL(sSql)

            If Not DeactivateAllProducts Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Deactivates only the products that GetSQL_CheckActiveProducts does not list, leaving stocked
    ''' and ordered products active. The result follows the same convention as
    ''' DeactivateAllProducts.
    ''' </summary>
    Public Shared Function DeactivateInactiveProducts(ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSql As String = ""
            sSql = GetSQL_DeactivateInactiveProducts(lPrincipalID, typConnection)
            DeactivateInactiveProducts = typConnection.dbcConnector.ExecSQL(sSql)

            If Not DeactivateInactiveProducts Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a UNION of product IDs for the principal from three sources: warehouse rows with
    ''' SOHQty above 0, customer order lines in an open physical status, and stock order lines in an
    ''' open receiving status. UNION removes duplicates, so a product found in several sources
    ''' appears once.
    ''' </summary>
    Private Shared Function GetSQL_CheckActiveProducts(ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSql As String = ""
        Try
            sSql &= " SELECT ProductID " & vbCrLf
            sSql &= " FROM WMS_ProdWH " & vbCrLf
            sSql &= " WHERE PrincipalID = " & lPrincipalID & vbCrLf
            sSql &= " AND   SOHQty > 0 " & vbCrLf

            sSql &= "   UNION " & vbCrLf

            sSql &= " SELECT ProductID " & vbCrLf
            sSql &= " FROM CustomerOrderLine COL " & vbCrLf
            sSql &= " LEFT JOIN CustomerOrder CO ON CO.ID = COL.CustomerOrderID " & vbCrLf
            ' These LEFT JOINs behave as inner joins, because the WHERE tests CO and Stat columns,
            ' which are NULL for unmatched rows.
            sSql &= " LEFT JOIN Param Stat ON Stat.ID = CO.OperationalStatusID " & vbCrLf
            sSql &= " WHERE CO.PrincipalID = " & lPrincipalID & vbCrLf
            ' Stat.Numfield1 is compared with eCustOrdPhysicalStatus values. Only customer orders in these
            ' five states keep a product counted as active.
            sSql &= " AND   Stat.Numfield1 IN ( "
            ' Each enum value is concatenated as its number, so the list reads like "IN (a, b, c,
            ' d, e) " using the numeric values of those five statuses.
            sSql &= eCustOrdPhysicalStatus.Entered & ", "
            sSql &= eCustOrdPhysicalStatus.Confirmed & ", "
            sSql &= eCustOrdPhysicalStatus.PickJobGenerated & ", "
            sSql &= eCustOrdPhysicalStatus.Picked & ", "
            sSql &= eCustOrdPhysicalStatus.Exception & ") "

            sSql &= "   UNION " & vbCrLf

            sSql &= " SELECT ProductID " & vbCrLf
            sSql &= " FROM StockOrderLine SOL " & vbCrLf
            sSql &= " LEFT JOIN StockOrder SO ON SO.ID = SOL.StockOrderID " & vbCrLf
            sSql &= " LEFT JOIN Param Stat ON Stat.ID = SO.StatusID " & vbCrLf
            sSql &= " WHERE SO.PrincipalID = " & lPrincipalID & vbCrLf
            ' Stock orders count only while their status is Entered, PartReceived or Receipted,
            ' compared in the same way through the status Param row's Numfield1.
            sSql &= " AND   Stat.Numfield1 IN ( "
            sSql &= StockOrderStatus.Entered & ", "
            sSql &= StockOrderStatus.PartReceived & ", "
            sSql &= StockOrderStatus.Receipted & ") "
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql
    End Function

    ''' <summary>
    ''' Ends with "WHERE PrincipalID = n" and a line break and no terminator, so
    ''' GetSQL_DeactivateInactiveProducts can append an AND condition to the same statement.
    ''' </summary>
    Private Shared Function GetSQL_DeactivateAllProducts(ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSql As String = ""
        Try
            sSql &= " UPDATE Product " & vbCrLf
            sSql &= "     SET Active = 0 " & vbCrLf
            sSql &= "       , LastUpdated = getdate() " & vbCrLf
            ' The handler's UserID is recorded as the updater, alongside the server time in
            ' LastUpdated.
            sSql &= "       , UpdatedByID = " & typConnection.chlHandler.UserID & vbCrLf
            sSql &= " WHERE PrincipalID = " & lPrincipalID & vbCrLf
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql
    End Function

    ''' <summary>
    ''' Composes the full UPDATE with "AND ID NOT IN (" followed by the active-product UNION. For
    ''' example, principal 3 gives "UPDATE Product SET Active = 0 ... WHERE PrincipalID = 3 AND ID
    ''' NOT IN ( SELECT ProductID ... )".
    ''' </summary>
    Private Shared Function GetSQL_DeactivateInactiveProducts(ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSql As String = ""
        Try
            sSql &= GetSQL_DeactivateAllProducts(lPrincipalID, typConnection)

            sSql &= " AND ID NOT IN ( " & vbCrLf
            sSql &= GetSQL_CheckActiveProducts(lPrincipalID, typConnection)
            sSql &= " ) " & vbCrLf
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql
    End Function

#End Region

End Class
