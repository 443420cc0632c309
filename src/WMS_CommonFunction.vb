''' <summary>
''' Turns an e_SystemType value into either a negative principal ID or the menu-item name of a
''' screen, so callers can pick the WMS, IMS, IMS_RM or RMS variant from one setting. Each function
''' is a Shared lookup that starts from a default of 0 or an empty string and sets the result in a
''' Select Case. It passes any exception to the connection's chlHandler.Err_Handler with the method
''' name and vbCritical, then returns whatever was set. The functions share no state and need no
''' call order. Coverage differs per function: some give a fallback name in Case Else, others return
''' an empty string for types they do not list.
''' </summary>
Public Class WMS_CommonFunction

    ''' <summary>
    ''' GetIMS_PrincipalID returns these values as Long. WMS has no entry, so it gets 0 instead.
    ''' </summary>
    Public Enum e_IMS_PrincipalID
        IMS_PrincipalID = -1
        IMS_RM_PrincipalID = -2
        RMS_PrincipalID = -3
    End Enum

    ''' <summary>
    ''' The members start at WMS = 1 with no zero member, so an unassigned value holds 0. Functions
    ''' with a Case Else treat it like WMS and return the fallback name, while the others return an
    ''' empty string or 0.
    ''' </summary>
    Public Enum e_SystemType
        WMS = 1
        IMS = 2
        IMS_RM = 3
        RMS = 4
    End Enum

    ''' <summary>
    ''' IMS maps to -1, IMS_RM to -2 and RMS to -3; WMS and any unnamed value keep the initial 0.
    ''' The enum value is widened to Long on assignment, so IMS_RM comes back as -2.
    ''' </summary>
    Public Shared Function GetIMS_PrincipalID(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As Long
        Dim lngPrincipalID As Long = 0

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    lngPrincipalID = e_IMS_PrincipalID.IMS_PrincipalID
                Case e_SystemType.IMS_RM
                    lngPrincipalID = e_IMS_PrincipalID.IMS_RM_PrincipalID
                Case e_SystemType.RMS
                    lngPrincipalID = e_IMS_PrincipalID.RMS_PrincipalID
            End Select

        Catch ex As Exception
            ' This is reached only if the Select throws. The report carries this method's name,
            ' and execution then continues past the Try so the default is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' Assigning to the function name sets the return value. Because this follows the Try
        ' block, a caught exception still returns 0 rather than propagating.
        GetIMS_PrincipalID = lngPrincipalID

    End Function

    ''' <summary>
    ''' IMS_RM yields mnuIMS_RM_ and RMS yields mnuRMS_. Case Else gives plain mnu to WMS and to any
    ''' unnamed value such as an unassigned 0.
    ''' </summary>
    Public Shared Function GetSystemTypePrefix(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuPrefix As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuPrefix = "mnuIMS_"
                Case e_SystemType.IMS_RM
                    strMenuPrefix = "mnuIMS_RM_"
                Case e_SystemType.RMS
                    strMenuPrefix = "mnuRMS_"
                Case Else
                    strMenuPrefix = "mnu"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetSystemTypePrefix = strMenuPrefix

    End Function

    ''' <summary>
    ''' All four system types are listed and there is no Case Else, so only a value outside the
    ''' enum, such as 0, returns an empty string.
    ''' </summary>
    Public Shared Function GetBinLocation_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuIMS_BinLocation_Listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuIMS_RM_BinLocation_Listbox"
                Case e_SystemType.WMS
                    strMenuName = "mnuBinLocation_Listbox"
                Case e_SystemType.RMS
                    strMenuName = "mnuRMS_BinLocation_Listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetBinLocation_MenuName_Listbox = strMenuName

    End Function

    ''' <summary>
    ''' This uses the same four-way mapping as the bin location lookup, and gives an empty string
    ''' only for values outside the enum.
    ''' </summary>
    Public Shared Function GetWarehouse_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuIMS_Warehouse_Listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuIMS_RM_Warehouse_Listbox"
                Case e_SystemType.WMS
                    strMenuName = "mnuWarehouse_Listbox"
                Case e_SystemType.RMS
                    strMenuName = "mnuRMS_Warehouse_Listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetWarehouse_MenuName_Listbox = strMenuName

    End Function

    ''' <summary>
    ''' All four types are again named explicitly, so WMS gets mnuWarehouseArea_Listbox and not a
    ''' shared fallback.
    ''' </summary>
    Public Shared Function GetWarehouseArea_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuIMS_WarehouseArea_Listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuIMS_RM_WarehouseArea_Listbox"
                Case e_SystemType.WMS
                    strMenuName = "mnuWarehouseArea_Listbox"
                Case e_SystemType.RMS
                    strMenuName = "mnuRMS_WarehouseArea_Listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetWarehouseArea_MenuName_Listbox = strMenuName

    End Function


    ''' <summary>
    ''' Only IMS and IMS_RM have an edit name, so WMS and RMS fall through the Select and return an
    ''' empty string. These names are all lower case, unlike the mixed-case names of the location
    ''' lookups.
    ''' </summary>
    Public Shared Function GetProduct_MenuName_Edit(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuims_product_edit"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuims_rm_product_edit"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetProduct_MenuName_Edit = strMenuName

    End Function

    ''' <summary>
    ''' IMS and IMS_RM get their own names. Case Else gives mnuproduct_listbox to WMS, RMS and any
    ''' unnamed value, so a name comes back whenever no exception occurs.
    ''' </summary>
    Public Shared Function GetProduct_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuims_product_listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuims_rm_product_listbox"
                Case Else
                    strMenuName = "mnuproduct_listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetProduct_MenuName_Listbox = strMenuName

    End Function

    ''' <summary>
    ''' This has the same shape as the product lookup: RMS shares the WMS fallback
    ''' mnuproductwarehouse_listbox through Case Else.
    ''' </summary>
    Public Shared Function GetProductWarehouse_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuims_productwarehouse_listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuims_rm_productwarehouse_listbox"
                Case Else
                    strMenuName = "mnuproductwarehouse_listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetProductWarehouse_MenuName_Listbox = strMenuName

    End Function

    ''' <summary>
    ''' Only IMS and IMS_RM are mapped, and with no Case Else, WMS and RMS return an empty string.
    ''' </summary>
    Public Shared Function GetProductWarehouseBatch_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuims_productwarehousebatch_listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuims_rm_productwarehousebatch_listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetProductWarehouseBatch_MenuName_Listbox = strMenuName

    End Function

    ''' <summary>
    ''' WMS is listed but RMS is not, so RMS returns an empty string while WMS returns
    ''' mnuproductwarehousebatchbin_listbox.
    ''' </summary>
    Public Shared Function GetProductWarehouseBatchBin_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuims_productwarehousebatchbin_listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuims_rm_productwarehousebatchbin_listbox"
                Case e_SystemType.WMS
                    strMenuName = "mnuproductwarehousebatchbin_listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetProductWarehouseBatchBin_MenuName_Listbox = strMenuName

    End Function

    ''' <summary>
    ''' This is mapped only for IMS and IMS_RM; WMS and RMS return an empty string.
    ''' </summary>
    Public Shared Function GetPickProdWHBatchBin_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuIMS_PickProdWHBatchBin_Listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuIMS_RM_PickProdWHBatchBin_Listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetPickProdWHBatchBin_MenuName_Listbox = strMenuName

    End Function


    ''' <summary>
    ''' WMS, IMS and IMS_RM are mapped and RMS returns an empty string. The WMS name is mixed case,
    ''' while the IMS names are lower case.
    ''' </summary>
    Public Shared Function GetStockOrder_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""


        Try


            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuims_stockorder_listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuims_rm_stockorder_listbox"
                Case e_SystemType.WMS
                    strMenuName = "mnuStockOrder_Listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetStockOrder_MenuName_Listbox = strMenuName

    End Function

    ''' <summary>
    ''' Coverage matches the stock order lookup: RMS has no case and returns an empty string.
    ''' </summary>
    Public Shared Function GetCustomerOrder_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuims_customerorder_listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuims_rm_customerorder_listbox"
                Case e_SystemType.WMS
                    strMenuName = "mnuCustomerOrder_Listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetCustomerOrder_MenuName_Listbox = strMenuName

    End Function

    ''' <summary>
    ''' Only IMS gets a distinct name. IMS_RM, WMS and RMS all share mnuCustomerOrderLine_Listing
    ''' through Case Else.
    ''' </summary>
    Public Shared Function GetCustomerOrderLine_MenuName_Listing(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuIMS_CustomerOrderLine_Listing"
                Case Else
                    strMenuName = "mnuCustomerOrderLine_Listing"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetCustomerOrderLine_MenuName_Listing = strMenuName

    End Function

    ''' <summary>
    ''' RMS has no case and so returns an empty string; each of the other three types has its own
    ''' name.
    ''' </summary>
    Public Shared Function GetServiceCharge_MenuName_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuIMS_ServiceCharge_Listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuIMS_RM_ServiceCharge_Listbox"
                Case e_SystemType.WMS
                    strMenuName = "mnuServiceCharge_Listbox"

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetServiceCharge_MenuName_Listbox = strMenuName

    End Function

    ''' <summary>
    ''' IMS, IMS_RM and WMS are named here, and RMS or any unnamed value returns an empty string.
    ''' </summary>
    Public Shared Function GetStockMovementMenu_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuIMS_StockMovement_Listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuIMS_RM_StockMovement_Listbox"
                Case e_SystemType.WMS
                    strMenuName = "mnuStockMovement_Listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetStockMovementMenu_Listbox = strMenuName

    End Function
    ''' <summary>
    ''' This mirrors the stock movement lookup type for type, with RMS again falling through to an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetStockTransferMenu_Listbox(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuIMS_StockTransfer_Listbox"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuIMS_RM_StockTransfer_Listbox"
                Case e_SystemType.WMS
                    strMenuName = "mnuStockTransfer_Listbox"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetStockTransferMenu_Listbox = strMenuName

    End Function

    ''' <summary>
    ''' IMS and IMS_RM get their own listing names. Case Else gives every other value, RMS included,
    ''' mnuproductenquiry_listing.
    ''' </summary>
    Public Shared Function GetProductEnquiry_MenuName_Listing(ByVal eSystemType As e_SystemType, ByVal typConnection As clsConnectionVars) As String
        Dim strMenuName As String = ""

        Try

            Select Case eSystemType
                Case e_SystemType.IMS
                    strMenuName = "mnuims_productenquiry_listing"
                Case e_SystemType.IMS_RM
                    strMenuName = "mnuims_rm_productenquiry_listing"
                Case Else
                    strMenuName = "mnuproductenquiry_listing"
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        GetProductEnquiry_MenuName_Listing = strMenuName

    End Function

End Class
