''' <summary>
''' Keeps shared, process-wide Hashtable caches so that warehouse lookups by warehouse ID, bin
''' location ID or depot ID call the underlying loaders only once per key. Keys are the numeric IDs
''' converted to strings. A bin lookup caches only the warehouse ID it resolves, then goes through
''' GetWarehouse, so the ID cache fills as well. Entries never expire; Reset empties all three
''' tables.
''' </summary>
Public Class clsWarehouse_Cached
    Private Shared _hstWarehouse As New Hashtable
    ''' <summary>
    ''' Maps bin location ID strings to warehouse IDs (Long values), not to warehouse objects.
    ''' </summary>
    Private Shared _hstWarehouse_ByBin As New Hashtable
    Private Shared _hstWarehouse_ByDepot As New Hashtable

    Public Shared Function GetWarehouse(ByVal lWarehouseID As Long, ByVal typConnection As clsConnectionVars) As cls_WMS_Warehouse
        ' Preset so that a zero ID, or an exception caught below, yields a new empty warehouse
        ' rather than Nothing.
        GetWarehouse = New cls_WMS_Warehouse
        Try
            Dim sKey As String = ""

            If lWarehouseID = 0 Then Exit Function
            ' Implicit Long-to-String conversion: for example, ID 42 becomes the key "42", the
            ' same key any later call builds.
            sKey = lWarehouseID
            ' Hashtable.Item returns Nothing for a missing key, so a cache miss is detected
            ' without ContainsKey.
            If IsNothing(_hstWarehouse.Item(sKey)) Then
                GetWarehouse = clsWarehouse.GetWarehouse(typConnection, lWarehouseID, True, False)
                _hstWarehouse.Item(sKey) = GetWarehouse
            Else
                GetWarehouse = CType(_hstWarehouse.Item(sKey), cls_WMS_Warehouse)
            End If
        Catch exERR As Exception
            ' The error goes to the connection's handler, and the function returns whatever
            ' GetWarehouse held at that moment.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exERR, MsgBoxStyle.Critical)
        End Try
    End Function


    Public Shared Function GetWarehouse_ByBinLocation(ByVal lBinLocationID As Long, typConnection As clsConnectionVars) As cls_WMS_Warehouse
        GetWarehouse_ByBinLocation = New cls_WMS_Warehouse
        Try
            Dim sKey As String = ""
            Dim lWarehouseID As Long

            If lBinLocationID = 0 Then Exit Function
            sKey = lBinLocationID
            If IsNothing(_hstWarehouse_ByBin.Item(sKey)) Then
                ' The resolved ID is cached first. The warehouse itself then comes from
                ' GetWarehouse, which caches it under its own ID.
                lWarehouseID = clsBinLocation.GetWMS_BinLocation(lBinLocationID, typConnection, True).WarehouseID
                _hstWarehouse_ByBin.Item(sKey) = lWarehouseID
                GetWarehouse_ByBinLocation = clsWarehouse_Cached.GetWarehouse(lWarehouseID, typConnection)
            Else
                lWarehouseID = CLng(_hstWarehouse_ByBin.Item(sKey))
                GetWarehouse_ByBinLocation = clsWarehouse_Cached.GetWarehouse(lWarehouseID, typConnection)
            End If
        Catch exERR As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exERR, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function GetWarehouse_ByDepot(ByVal lDepotID As Long, typConnection As clsConnectionVars) As cls_WMS_Warehouse
        GetWarehouse_ByDepot = New cls_WMS_Warehouse
        Try
            Dim sKey As String = ""

            If lDepotID = 0 Then Exit Function
            sKey = CStr(lDepotID)
            If IsNothing(_hstWarehouse_ByDepot.Item(sKey)) Then
                ' The depot lookup passes a WHERE clause instead of an ID. The number comes from a
                ' Long, so only digits and a minus sign can appear in it.
                Dim sWhere As String = " WHERE DepotID = " + lDepotID.ToString
                GetWarehouse_ByDepot = clsWarehouse.GetWarehouse(typConnection, sWhere, True, False)
                _hstWarehouse_ByDepot.Item(sKey) = GetWarehouse_ByDepot
            Else
                GetWarehouse_ByDepot = CType(_hstWarehouse_ByDepot.Item(sKey), cls_WMS_Warehouse)
            End If
        Catch exERR As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exERR, MsgBoxStyle.Critical)
        End Try
    End Function


    Public Shared Function Reset(ByVal typConnection As clsConnectionVars)
        Try
            ' All three tables are cleared together so that no bin or depot entry outlives the
            ' warehouse cache.
            _hstWarehouse.Clear()
            _hstWarehouse_ByBin.Clear()
            _hstWarehouse_ByDepot.Clear()
        Catch exERR As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exERR, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
