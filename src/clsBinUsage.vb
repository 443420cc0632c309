Imports CentralHandlerLibrary
Imports CommonLibrary
Imports CommonLibrary.clsCommon
Imports DBConnector

''' <summary>
''' Keeps the VolumeUse, WeightUse and QuantityUse columns of WMS_BinLocation in step with stock.
''' Asks for confirmation when a put-away would pass a bin's warning levels, and works out how many
''' units of a product a bin can still take. All members are Shared.
''' </summary>
Public Class clsBinUsage

    ''' <summary>
    ''' Checks that adding the Use values to the current Bin Usage will not exceed the Warning limits of the Bin.
    ''' If so, the user will be warned and will be asked whether they wish to continue utilising this Bin.
    ''' </summary>
    ''' <param name="typBinUsage">cls_BinUsage data Structure, holding the data to be checked.</param>
    ''' <param name="typConnection">clsConnectionVars data Structure, holding details used to connect
    ''' and queries records to the database</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function Check(ByVal typBinUsage As cls_BinUsage, ByVal typConnection As clsConnectionVars) As Boolean
        ' Returns True when no confirmation is needed or the user accepts. Returns False when the
        ' user declines or an exception occurs, and callers cannot tell those two apart.
        Try
            '--------------------------------------------
            ' DECLARE local variables 
            '--------------------------------------------
            Dim bTest As Boolean                            ' used to test a Boolean
            Dim lngBinLocationID As Long                    ' used to test
            Dim lngPrincipalID As Long                    ' used to test
            Dim lngProductID As Long                    ' used to test
            Dim decQuantity As Decimal                    ' used to test

            Dim decVolume As Decimal                        ' holds the Volume Used by the Product
            Dim decWeight As Decimal                        ' holds the Weight Used by the Product
            Dim typBinLocation As cls_WMS_BinLocation
            Dim typBinClass As New cls_WMS_BinClass
            Dim typProdAltUOM As cls_ProdAltUOM

            With typBinUsage
                lngBinLocationID = .BinLocationID
                lngPrincipalID = .PrincipalID
                lngProductID = .ProductID
                decQuantity = .Quantity
            End With

            '--------------------------------------------
            ' IF there is no Quantity THEN there is nothing to check
            '--------------------------------------------
            If decQuantity <= 0 Then
                ' Zero and negative quantities, such as removals, are never checked.
                Return True
            End If

            '--------------------------------------------
            ' GET BinLocation data Structure
            '--------------------------------------------
            typBinLocation = clsBinLocation.GetWMS_BinLocation(lngBinLocationID, typConnection, True)

            '--------------------------------------------
            ' IF Volume AND Weight of the Bin = 0
            ' then set To True
            '--------------------------------------------
            With typBinLocation
                ' A bin with neither dimensions nor a weight has no capacity to compare against. A
                ' Width, Length or HeightDim of 0 leaves the volume unset.
                If (.Width * .Length * .HeightDim = 0) And .Weight = 0 Then
                    Return True
                End If

                '--------------------------------------------
                ' GET ProductWarehouseBinClass data structure if necessary and check warning
                '   NB. Only if TickBox = TRUE
                '--------------------------------------------
                If .BinClassID > 0 Then
                    typBinClass = clsBinClass.GetWMS_BinClass(.BinClassID, typConnection)
                    bTest = typBinClass.Warning = YesNoType.Yes
                Else
                    ' Without a bin class the warning always applies. typBinClass stays the new
                    ' empty instance, which CheckWarning does not read when BinClassID is 0.
                    bTest = True
                End If
            End With


            '--------------------------------------------
            ' GET Volume AND Weight of the product
            '--------------------------------------------
            typProdAltUOM = clsProdAltUOM.GetProdAltUOM_SOH(lngPrincipalID, lngProductID, typConnection)
            With typProdAltUOM
                ' Example: weight 1.5 per unit times 4 units gives 6 to add to the bin's
                ' WeightUse.
                decVolume = CDec(.Volume * decQuantity)
                decWeight = CDec(.Weight * decQuantity)
            End With

            '--------------------------------------------
            ' CHECK warning against Bin
            '   IF the Warning should be given THEN send It
            '--------------------------------------------
            If bTest AndAlso CheckWarning(typBinLocation, typBinClass, decVolume, decWeight, typConnection) = False Then
                Return False
            End If
            Return True


        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
        End Try
        Return False            ' we only get here on an error

    End Function

    ''' <summary>
    ''' Checks that adding the Use values to the current Bin Usage will not exceed the Warning limits of the Bin.
    ''' If so, the user will be warned and will be asked whether they wish to continue utilising this Bin.
    ''' </summary>
    ''' <param name="typBinUsage">cls_BinUsage data Structure, holding the data to be checked.</param>
    ''' <param name="typConnection">clsConnectionVars data Structure, holding details used to connect
    ''' and queries records to the database</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Shared Function Check(ByVal typBinUsage As List(Of cls_BinUsage), ByVal typConnection As clsConnectionVars) As Boolean
        ' Checks each bin once against the total of all lines for that bin, so a single prompt
        ' covers several lines put into the same bin. Returns False when the user declines, when
        ' the list is Nothing, or when an exception occurs.
        Try
            '--------------------------------------------
            ' DECLARE local variables 
            '--------------------------------------------
            Dim olstBins As New SortedList                    ' used to sort bin's into BinLocationID
            Dim typDictionaryEntry As DictionaryEntry       ' used to hold Key and Value from olstBins
            Dim typBinLocation As New cls_WMS_BinLocation
            Dim typProdAltUOM As New cls_ProdAltUOM
            Dim typBinClass As New cls_WMS_BinClass
            Dim i As Integer                                ' used in loop
            Dim lngBinLocationID As Long                    ' used to hold the current BinLocationID
            Dim lngPrincipalID As Long                    ' used to hold the current PrincipalID
            Dim lngProductID As Long                    ' used to hold the current ProductID
            Dim decQuantity As Decimal                      ' used to hold the Quantity
            Dim bTest As Boolean                            ' This holds the value if a warning is needed....
            ' Starting at 0 makes the first entry count as a new bin, while the check above it is
            ' skipped because there are no totals yet.
            Dim lngCurrBinLocationID As Long = 0                   ' used to check for change in bin
            Dim lngCurrPrincipalID As Long = 0                ' used to check for change in product
            Dim lngCurrProductID As Long = 0                  ' used to check for change in product
            Dim decCurrVolume As Decimal = 0     ' holds the Volume Used by the Product
            Dim decCurrWeight As Decimal = 0     ' holds the Weight Used by the Product
            Dim decCurrQuantity As Decimal = 0   ' holds the Quantity used by this bin

            '--------------------------------------------
            ' IF the list is NULL THEN return
            '--------------------------------------------
            If typBinUsage Is Nothing Then
                ' A Nothing list gives False, the same result as a declined warning.
                Return False
            End If

            '--------------------------------------------
            ' SORT typBinUsage based on [BinLocationID]
            '--------------------------------------------
            For i = 0 To typBinUsage.Count - 1
                With typBinUsage.Item(i)
                    ' The row index is appended so that every key is unique, because
                    ' SortedList.Add throws on a duplicate key and the same bin and product can
                    ' appear on more than one line. Keys are compared as strings, so the bin is
                    ' padded to a fixed width: running totals are flushed only when the
                    ' BinLocationID changes, so all entries for one bin must come out next to
                    ' each other in key order.
                    olstBins.Add(.BinLocationID.ToString("D19") & CStr(.PrincipalID) & CStr(.ProductID) & CStr(i), typBinUsage(i))
                End With
            Next

            '--------------------------------------------
            ' LOOP through the ordered list
            ' CHECK each product in the order against the current bin's warning levels 
            '--------------------------------------------
            For Each typDictionaryEntry In olstBins
                With CType(typDictionaryEntry.Value(), cls_BinUsage)
                    lngBinLocationID = .BinLocationID
                    lngPrincipalID = .PrincipalID
                    lngProductID = .ProductID
                    decQuantity = .Quantity

                    '--------------------------------------------
                    ' IF the BinLocationID <> lngCurrBinLocationID 
                    ' THEN check that the current Volume is NOT greater than the Warning
                    '--------------------------------------------
                    If lngBinLocationID <> lngCurrBinLocationID Then

                        '--------------------------------------------
                        ' IF lngCurrBinLocationID <> 0 AND bTest = TRUE
                        '--------------------------------------------
                        If lngCurrBinLocationID <> 0 And bTest = True Then
                            ' The previous bin is checked here, before typBinLocation and
                            ' typBinClass are replaced by the next bin's data. Moving this below
                            ' the lookup would compare the old totals against the wrong bin.
                            If CheckWarning(typBinLocation, typBinClass, decCurrVolume, decCurrWeight, typConnection) = False Then
                                Return False
                            End If
                        End If

                        '--------------------------------------------
                        ' GET BinLocation data Structure
                        '--------------------------------------------
                        typBinLocation = clsBinLocation.GetWMS_BinLocation(lngBinLocationID, typConnection, True)

                        '--------------------------------------------
                        ' IF Volume AND Weight of the Bin = 0
                        ' then no check is needed
                        '--------------------------------------------
                        With typBinLocation
                            If (.Width * .Length * .HeightDim = 0) And .Weight = 0 Then
                                bTest = False
                            Else
                                '--------------------------------------------
                                ' GET ProductWarehouseBinClass data structure if necessary and check warning
                                '--------------------------------------------
                                If .BinClassID > 0 Then
                                    typBinClass = clsBinClass.GetWMS_BinClass(.BinClassID, typConnection)
                                    bTest = (typBinClass.Warning = YesNoType.Yes)
                                Else
                                    bTest = True
                                End If
                            End If
                        End With

                        '--------------------------------------------
                        ' RE-INITIALIZE running total variables
                        '--------------------------------------------
                        decCurrVolume = 0
                        ' Totals restart for every new bin, even one that is not checked, so they
                        ' never carry over into the next bin.
                        decCurrWeight = 0
                        decCurrQuantity = 0
                    End If

                    '--------------------------------------------
                    ' IF checking Bin
                    ' THEN get the Volume and Weight use for the product
                    '--------------------------------------------
                    If bTest = True Then

                        '--------------------------------------------
                        ' GET Volume AND Weight of the product
                        '--------------------------------------------
                        If lngPrincipalID <> lngCurrPrincipalID Or lngProductID <> lngCurrProductID Then
                            ' The product record is fetched again only when the principal or
                            ' product differs from the last one fetched, so consecutive lines for
                            ' the same product reuse it. The remembered IDs change only while
                            ' bTest is True.
                            typProdAltUOM = clsProdAltUOM.GetProdAltUOM_SOH(lngPrincipalID, lngProductID, typConnection)
                        End If

                        With typProdAltUOM
                            ' Example: 0.02 volume per unit and a quantity of 50 adds 1.0 to the
                            ' bin's running volume.
                            decCurrVolume = New Decimal(CDec(decCurrVolume) + (.Volume * decQuantity))
                            decCurrWeight = New Decimal(CDec(decCurrWeight) + (.Weight * decQuantity))
                            decCurrQuantity = decCurrQuantity + decQuantity

                            '--------------------------------------------
                            ' SET current variables
                            '--------------------------------------------
                            lngCurrPrincipalID = lngPrincipalID
                            lngCurrProductID = lngProductID
                        End With

                    End If

                    '--------------------------------------------
                    ' RE-INITIALIZE current variables
                    '--------------------------------------------
                    lngCurrBinLocationID = lngBinLocationID
                End With
            Next

            '--------------------------------------------
            ' IF bTest = TRUE THEN check the last bin
            '--------------------------------------------
            If bTest AndAlso Not CheckWarning(typBinLocation, typBinClass, decCurrVolume, decCurrWeight, typConnection) Then
                ' Inside the loop, totals are only checked when the bin changes, so the last bin
                ' is checked after the loop. With an empty list bTest is still False and nothing
                ' is checked.
                Return False
            End If
            Return True
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
        End Try
        Return False            ' we only get here on an error

    End Function

    ''' <summary>
    ''' Asks the user to confirm when the bin's current usage plus the given volume and weight would
    ''' pass its warning levels. Returns False when the user does not choose OK or when an exception
    ''' occurs, and True otherwise. A product volume or weight of zero or less is not checked.
    ''' </summary>
    Public Shared Function CheckWarning(ByVal typBinLocation As cls_WMS_BinLocation, ByVal typBinClass As cls_WMS_BinClass, ByVal decVolumeProduct As Decimal, ByVal decWeightProduct As Decimal, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            '--------------------------------------------
            ' DECLARE local variables
            '--------------------------------------------
            Dim decVolumeWarning As Decimal                 ' holds the Volume Warning level of the Bin
            Dim decTotalVolume As Decimal                   ' holds the Total Volume Used within the Bin
            Dim decWarningVolume As Decimal                 ' holds the Volume Use at which a Warning should be given.
            Dim decWeightWarning As Decimal                 ' holds the Weight Warning level of the Bin
            Dim decTotalWeight As Decimal                   ' holds the Total Weight Used within the Bin
            Dim decWarningWeight As Decimal                 ' holds the Weight Use at which a Warning should be given.

            With typBinLocation
                If .BinClassID > 0 Then
                    ' Class warning levels are percentages turned into fractions, so 80 becomes
                    ' 0.8. A missing or non-positive value becomes 0, which sets the warning level
                    ' to 0, so any positive total brings up the prompt.
                    decVolumeWarning = Mod_GlobalVariables.gcmlFunction.GetValue(CStr(typBinClass.VolumeWarning), -1) / 100
                    If decVolumeWarning <= 0 Then
                        decVolumeWarning = 0
                    End If
                    decWeightWarning = Mod_GlobalVariables.gcmlFunction.GetValue(CStr(typBinClass.WeightWarning), -1) / 100
                    If decWeightWarning <= 0 Then
                        decWeightWarning = 0
                    End If

                Else
                    ' Without a bin class the warning level is the full capacity, and typBinClass
                    ' is not read.
                    decVolumeWarning = 1
                    decWeightWarning = 1
                End If

                '--------------------------------------------
                ' IF Volume > 0 AND DIM as Entered by the User > 0
                ' THEN get the total Stock On Hand AND WorkInProgress Qty of all details and check 
                '   1.  that the volume of the products will not exceed the Bin Volume
                '   2.  that the Volume of the products will not exceed the Bin Volume Warning
                ' NB. The Warning must only be given ONCE, even if BOTH Volume AND Weight Warnings 
                '   are exceeded.  Store the warning and if it is NOT OK - EXIT
                '--------------------------------------------
                If decVolumeProduct > 0 And (.Width * .Length * .HeightDim) > 0 Then
                    decTotalVolume = New Decimal(.VolumeUse + decVolumeProduct)
                    ' Example: a bin of 2 x 1.5 x 1 = 3 with an 80% warning gives a level of 2.4.
                    ' VolumeUse 2.0 plus 0.5 gives 2.5, which is above 2.4, so the prompt shows
                    ' 2.5, 2.4 and 80.
                    decWarningVolume = New Decimal(.Width * .Length * .HeightDim * decVolumeWarning)
                    '--------------------------------------------
                    ' CHECK current UsedVolume (incl this WorkInProgress Qty) against the Total Volume of the Bin
                    '--------------------------------------------
                    If decTotalVolume > decWarningVolume Then

                        '--------------------------------------------
                        ' There is a Volume Warning
                        '--------------------------------------------
                        If typConnection.chlHandler.MLMsg_Handler("clsBinUsage_1", MsgBoxStyle.OkCancel + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, .Code, CStr(decTotalVolume), CStr(decWarningVolume), CStr(decVolumeWarning * 100)) <> MsgBoxResult.Ok Then
                            ' Cancel is the default button, so pressing Enter declines. Any answer
                            ' other than OK stops here, before the weight check.
                            Return False
                        End If          ' Warning...
                    End If
                End If

                '--------------------------------------------
                ' IF Weight > 0 AND Weight as Entered by the User > 0
                ' THEN get the total Stock On Hand AND WorkInProgress Qty of all details and check 
                '   1.  that the weight of the products will not exceed the Bin Weight
                '   2.  that the weight of the product will not exceed the Bin Weight Warning
                ' NB. The Warning must only be given ONCE, even if BOTH Volume AND Weight Warnings 
                '   are exceeded.  Store the warning and if it is NOT OK - EXIT
                '--------------------------------------------
                If decWeightProduct > 0 And .Weight > 0 Then
                    ' If the user accepted the volume prompt, a weight prompt can still follow in
                    ' the same call.
                    decTotalWeight = New Decimal(.WeightUse + decWeightProduct)
                    decWarningWeight = New Decimal(.Weight * decWeightWarning)

                    '--------------------------------------------
                    ' CHECK current UsedWeight (incl this WorkInProgress Qty) against the TotalWeightl of the Bin
                    '--------------------------------------------
                    If decTotalWeight > decWarningWeight Then

                        '--------------------------------------------
                        ' There is a Weight Warning
                        '--------------------------------------------
                        If typConnection.chlHandler.MLMsg_Handler("clsBinUsage_2", MsgBoxStyle.OkCancel + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, .Code, CStr(decTotalWeight), CStr(decWarningWeight), CStr(decWeightWarning * 100)) <> MsgBoxResult.Ok Then
                            Return False
                        End If          ' Warning...
                    End If
                End If
            End With
            Return True
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the BinLocationID based with the current Volume, Weight and Quantity used
    ''' </summary>
    ''' <param name="typBinUsage"></param>
    ''' <param name="typConnection">clsConnectionVars data Structure, holding details used to connect
    ''' and queries records to the database</param>
    ''' <returns>Boolean True or False indicating success or failure</returns>
    Public Shared Function Update(ByVal typBinUsage As cls_BinUsage, ByVal typConnection As clsConnectionVars) As Boolean
        ' Adds one line's usage to its bin, and a negative Quantity deducts. Returns True without
        ' writing when the quantity is 0 or the warehouse's SingleBinProduct is not 0.
        Dim bResult As Boolean = False      ' Default to FALSE
        Try
            '--------------------------------------------
            ' DECLARE local variables
            '--------------------------------------------
            Dim strSQL As String = ""               ' used to hold an SQL statement
            Dim decVolume, decWeight, decQty As Decimal
            Dim lngBinLocationID As Long
            Dim typProdAltUOM As cls_ProdAltUOM

            '--------------------------------------------
            ' IF the quantity is 0
            '--------------------------------------------
            With typBinUsage
                If .Quantity = 0 Then
                    Return True
                End If
            
                '--------------------------------------------
                ' GET the Warehouse associated with this BinLocation - 
                ' IF this Warehouse's SingleBinProduct = FALSE
                '--------------------------------------------
                If clsWarehouse_Cached.GetWarehouse_ByBinLocation(.BinLocationID, typConnection).SingleBinProduct <> 0 Then
                    ' Usage is tracked only when SingleBinProduct is 0. Otherwise nothing is
                    ' written and True is returned.
                    Return True
                End If

                '--------------------------------------------
                ' GET the AltUDM for the product
                '--------------------------------------------
                typProdAltUOM = clsProdAltUOM.GetProdAltUOM_SOH(.PrincipalID, .ProductID, typConnection)

                '--------------------------------------------
                ' Get all the values To be added or removed from the Bin
                '--------------------------------------------
                decVolume = CDec(typProdAltUOM.Volume * .Quantity)
                ' Example: 0.5 per unit times a quantity of -4 gives -2, which the UPDATE deducts
                ' from the bin.
                decWeight = CDec(typProdAltUOM.Weight * .Quantity)

                '--------------------------------------------
                ' Set lngBinLocationID
                '--------------------------------------------
                decQty = .Quantity
                lngBinLocationID = .BinLocationID
                strSQL = clsBinUsage.GetSQL_Update_BinUsage(lngBinLocationID, decVolume, decWeight, decQty, typConnection)
            End With

            '--------------------------------------------
            ' EXEC the SQL With DBConnector Object
            '--------------------------------------------
            bResult = typConnection.dbcConnector.ExecSQL(strSQL)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
        End Try
        Return bResult
    End Function

    '''<summary>
    ''' Updates the BinLocationID based with the current Volume, Weight and Quantity used
    ''' </summary>
    ''' <param name="typConnection">clsConnectionVars data Structure, holding details used to connect
    ''' and queries records to the database</param>
    ''' <param name="typStockTransaction"></param>
    ''' <returns>Boolean True or False indicating success or failure</returns>
    Public Shared Function Update(ByVal typConnection As clsConnectionVars, ByVal typStockTransaction As cls_WMS_StockTransaction) As Boolean
        ' Works like the cls_BinUsage overload, but takes its values from a stock transaction and
        ' runs the statement through ExecTransaction instead of ExecSQL.
        Dim bResult As Boolean = False      ' Default to FALSE
        Try
            '--------------------------------------------
            ' DECLARE local variables
            '--------------------------------------------
            Dim strSQL As String = ""   ' used to hold an SQL statement
            Dim decVolume As Decimal
            Dim decWeight As Decimal
            Dim typProdAltUOM As cls_ProdAltUOM

            '--------------------------------------------
            ' IF the quantity is 0
            '--------------------------------------------
            With typStockTransaction
                If .Qty = 0 Then
                    Return True
                End If

                '--------------------------------------------
                ' GET the Warehouse associated with this BinLocation - 
                ' IF this Warehouse's SingleBinProduct = FALSE
                '--------------------------------------------
                If clsWarehouse_Cached.GetWarehouse_ByBinLocation(.BinLocationID, typConnection).SingleBinProduct <> 0 Then
                    Return True
                End If

                '--------------------------------------------
                ' GET the AltUDM for the product
                '--------------------------------------------
                typProdAltUOM = clsProdAltUOM.GetProdAltUOM_SOH(.PrincipalID, .ProductID, typConnection)

                '--------------------------------------------
                ' Get all the values To be added or removed from the Bin
                '--------------------------------------------
                decVolume = CDec(typProdAltUOM.Volume * .Qty)
                decWeight = CDec(typProdAltUOM.Weight * .Qty)

                '--------------------------------------------
                ' Set lngBinLocationID
                '--------------------------------------------           
                strSQL = clsBinUsage.GetSQL_Update_BinUsage(.BinLocationID, decVolume, decWeight, CDec(.Qty), typConnection)
            End With

            '--------------------------------------------
            ' EXEC the SQL With DBConnector Object
            '--------------------------------------------
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    '''    update the bin to add or deduct qty
    ''' </summary>
    ''' <param name="lBinLocationID">BinLocationID</param>
    ''' <param name="decVolumeUse">decimal Volume to add or subtract</param>
    ''' <param name="decWeightUse">decimal Weight to add or subtract</param>
    ''' <param name="decQuantityUse">decimal Quantity to add or subtract</param>
    ''' <param name="typConnection">Connection variables for db</param>
    ''' <returns>returns string</returns>
    Public Shared Function GetSQL_Update_BinUsage(ByVal lBinLocationID As Long, ByVal decVolumeUse As Decimal, ByVal decWeightUse As Decimal, ByVal decQuantityUse As Decimal, ByVal typConnection As clsConnectionVars) As String

        '--------------------------------------------
        ' DECLARE local variables 
        '--------------------------------------------
        Dim strSQL As String = ""           ' used to hold the SQL String

        Try

            '--------------------------------------------
            ' GET SQL statement
            '--------------------------------------------
            strSQL += " UPDATE [WMS_BinLocation] "
            strSQL += " SET "
            ' The columns are increased from their stored values rather than set, so repeated
            ' calls accumulate and negative amounts deduct. The decimals are written into the text
            ' using the current culture's format, so the statement needs '.' as the decimal
            ' separator.
            strSQL += "  [VolumeUse] = [VolumeUse] + " & decVolumeUse
            strSQL += ", [WeightUse] = [WeightUse] + " & decWeightUse
            strSQL += ", [QuantityUse] = [QuantityUse] + " & decQuantityUse
            strSQL += " WHERE "
            strSQL += " [ID]  = " & lBinLocationID
            '--------------------------------------------
        Catch Excep As Exception
            ' On an exception the returned text is an EXEC of LogCriticalError, so callers still
            ' run a statement, but not this UPDATE.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Update the TotalUseages
    ''' </summary>
    ''' <param name="lBinLocationID">BinLocation ID</param>
    ''' <param name="typConnection">Holds details of the connection to the data, used to pass around the system</param>
    ''' <returns>Returns a string holding the SQL statement</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Reset_BinUsage(ByVal lBinLocationID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Recomputes VolumeUse and WeightUse from stock on hand. QuantityUse is left unchanged.
        Dim strSQL As String = ""
        Try
            '--------------------------------------------
            strSQL += " UPDATE WMS_BinLocation "
            strSQL += "   SET VolumeUse = Bin_Usage.Volume "
            strSQL += "     , WeightUse = Bin_Usage.Weight "
            strSQL += "   FROM ( "
            ' The aggregate has no GROUP BY, so it always returns one row and the bin is always
            ' updated. Rows with no matching UOM add NULL, which SUM skips. With no stock rows at
            ' all, both columns become NULL.
            strSQL += "     SELECT SUM(Volume) as Volume, SUM(Weight) as Weight "
            strSQL += "     FROM ( "
            strSQL += "         SELECT "
            strSQL += "           SOHQty * Volume as Volume "
            strSQL += "         , SOHQty * Weight as Weight "
            strSQL += "         FROM ( "
            strSQL += "             SELECT "
            strSQL += "               PB.SOHQty "
            strSQL += "             , PUOM.Volume "
            strSQL += "             , PUOM.Length "
            strSQL += "             , PUOM.Width "
            strSQL += "             , PUOM.Height "
            strSQL += "             , PUOM.Weight "
            strSQL += "             FROM WMS_ProdWHBatchBin as PB "
            strSQL += "             LEFT JOIN Product AS PR ON "
            strSQL += "                 ( PR.ID = PB.ProductID AND PR.PrincipalID = PB.PrincipalID ) "
            strSQL += "             LEFT JOIN ProdAltUOM AS PUOM ON "
            strSQL += "                 ( PUOM.UOMID = PR.SOH_UOMID "
            strSQL += "               AND PUOM.ProductID = PR.ID AND PUOM.PrincipalID = PR.PrincipalID ) "
            strSQL += "             WHERE BinLocationID = " & lBinLocationID
            strSQL += "             ) AS Product_Use "
            strSQL += "         ) AS Total_Use "
            strSQL += "     ) AS Bin_Usage "
            strSQL += "   WHERE ID = " & lBinLocationID
            '--------------------------------------------
        Catch Excep As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
        End Try
        Return strSQL

    End Function

    ''' <summary>
    ''' Gets the BinLocations of a Product by Principal
    ''' </summary>
    ''' <param name="lProductID">holds the ID of the Product</param>
    ''' <param name="lPrincipalID">holds the ID of the Principal</param>
    ''' <param name="typConnection">Holds details of the connection to the data, used to pass around the system</param>
    ''' <returns>String holding an SQL Statement</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_GetBinLocationByProduct(ByVal lProductID As Long, ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            '--------------------------------------------
            strSQL += " SELECT "
            strSQL += "   Distinct BinLocationID "
            strSQL += " FROM WMS_ProdWHBatchBin "
            strSQL += " WHERE ProductID = " & lProductID
            strSQL += " AND   PrincipalID = " & lPrincipalID
            ' Negative stock counts as well; only rows with zero stock are left out. DISTINCT
            ' returns each bin once.
            strSQL += " AND   SOHQty <> 0 "
            '--------------------------------------------
        Catch Excep As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Gets the BinLocations by StockTake
    ''' </summary>
    ''' <param name="lStockTakeID">holds the ID of the StockTake</param>
    ''' <param name="typConnection">Holds details of the connection to the data, used to pass around the system</param>
    ''' <returns>String holding an SQL Statement</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_GetBinLocationByStockTake(ByVal lStockTakeID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            '--------------------------------------------
            strSQL += " SELECT "
            strSQL += "   Distinct BinLocationID "
            strSQL += " FROM StockTakeLine "
            strSQL += " WHERE StocktakeID = " & lStockTakeID
            ' Only bins where a line's count differs from its stock on hand are returned, that is,
            ' bins whose usage the stock take changes.
            strSQL += " AND  (CountQty - SOHQty) <> 0 "
            '--------------------------------------------
        Catch Excep As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' UpdateTotalUsedInBin - this runs checks on products in the bins and updates the volume, weight and quantity
    ''' </summary>
    ''' <param name="typConnection">Holds details of the connection to the data, used to pass around the system</param>
    ''' <param name="lBinLocationID"></param>
    ''' <param name="bOverride"></param>
    ''' <returns>Boolean - telling whether this update worked or not</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateTotalUsedInBin(ByVal typConnection As clsConnectionVars, ByVal lBinLocationID As Long, Optional ByVal bOverride As Boolean = False) As Boolean
        ' Overwrites VolumeUse, WeightUse and QuantityUse with totals recomputed from stock on
        ' hand. bOverride skips the SingleBinProduct test; without it, such bins return False and
        ' nothing is written. A failed UPDATE goes to Err_Handler but the function still returns
        ' True; only an exception gives False.
        Try
            '----------------------------------------------
            'dim variables
            '----------------------------------------
            Dim strSQL As String = ""
            Dim dstTemp As DataSet
            Dim decVolumeUse As Decimal = 0.0
            Dim decWeightUse As Decimal = 0.0
            Dim decQuantityUse As Decimal = 0.0

            '--------------------------------------------
            ' GET the Warehouse associated with this BinLocation - 
            ' IF this Warehouse's SingleBinProduct = FALSE
            '--------------------------------------------
            If bOverride = False AndAlso clsWarehouse_Cached.GetWarehouse_ByBinLocation(lBinLocationID, typConnection).SingleBinProduct <> 0 Then
                Return False
            End If

            '--------------------------------------------------
            'the sql to get the items in the bin.
            '--------------------------------------------
            strSQL = " SELECT "
            strSQL += "     SUM(PB.SohQty * PUOM.Volume) AS Volume "
            strSQL += "   , SUM(PB.SohQty * PUOM.Weight) AS Weight "
            strSQL += "   , SUM(PB.SohQty) as Quantity "
            strSQL += " FROM WMS_ProdWHBatchBin PB "
            strSQL += " INNER JOIN Product AS PR ON PR.ID = PB.ProductID AND PR.PrincipalID = PB.PrincipalID "
            ' The INNER JOINs leave out stock whose product or stock-on-hand UOM record is
            ' missing. That stock adds nothing to any total, including Quantity.
            strSQL += " INNER JOIN ProdAltUOM AS PUOM ON PUOM.UOMID = PR.SOH_UOMID AND PUOM.ProductID = PR.ID AND PUOM.PrincipalID = PR.PrincipalID "
            strSQL += " WHERE PB.BinLocationID = " & lBinLocationID & " AND PB.SohQty <> 0 "
            dstTemp = typConnection.dbcConnector.GetDataSet(strSQL)
            'And put into the warehouse object.
            If typConnection.dbcConnector.DatasetIsEmpty(dstTemp) = TrueFalseErrorType.False Then
                ' Sums over no rows come back as NULL, fail IsNumeric and stay 0, so an empty bin
                ' is reset to 0.
                If IsNumeric(dstTemp.Tables(0).Rows(0).Item("Volume")) Then decVolumeUse = CDec(dstTemp.Tables(0).Rows(0).Item("Volume"))
                If IsNumeric(dstTemp.Tables(0).Rows(0).Item("Weight")) Then decWeightUse = CDec(dstTemp.Tables(0).Rows(0).Item("Weight"))
                If IsNumeric(dstTemp.Tables(0).Rows(0).Item("Quantity")) Then decQuantityUse = CDec(dstTemp.Tables(0).Rows(0).Item("Quantity"))
            End If

            strSQL = " UPDATE WMS_BinLocation "
            strSQL += "  SET VolumeUse = " & decVolumeUse
            strSQL += "    , WeightUse = " & decWeightUse
            strSQL += "    , QuantityUse = " & decQuantityUse
            strSQL += " WHERE ID = " & lBinLocationID
            If Not typConnection.dbcConnector.ExecSQL(strSQL) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
            Return False
        End Try

        Return True

    End Function
    ''' <summary>
    ''' UpdateTotalUsedInBins - run through the bins and update the quantity etc
    ''' </summary>
    ''' <param name="typConnection">Holds details of the connection to the data, used to pass around the system</param>
    ''' <param name="lProductID"></param>
    ''' <param name="lWarehouseID"></param>
    ''' <param name="lBinClassID"></param>
    ''' <returns>IBoolean - telling whether this update worked or not</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateTotalUsedInBins(ByVal typConnection As clsConnectionVars, Optional ByVal lProductID As Long = 0, Optional ByVal lWarehouseID As Long = 0, Optional ByVal lBinClassID As Long = 0) As Boolean
        ' Recomputes every matching bin through UpdateTotalUsedInBin, and with no filters every
        ' bin is done. Results for individual bins are ignored, so bins skipped for
        ' SingleBinProduct do not change the result.
        Try
            '----------------------------------------------
            'dim variables
            '----------------------------------------
            Dim strSQL As String = ""
            Dim strAnd As String = ""
            Dim dstTemp As DataSet
            Dim lBinLocationID As Long = 0
            Dim iCounter As Integer = 0
            '--------------------------------------------------
            'the sql
            '--------------------------------------------
            'If the product is specified then just use that object 
            If lProductID = 0 Then
                strSQL = "SELECT ID FROM WMS_BinLocation "

                'If any filter criteria entered put the switches ON
                If lWarehouseID > 0 Then
                    strAnd += " WarehouseID = " & lWarehouseID
                End If
                If lBinClassID > 0 Then
                    If strAnd <> "" Then strAnd += " AND "
                    strAnd += " BinClassID = " & lBinClassID
                End If

                'IF AND IS NOT SPACES THEN ADD THECRITERIA TO the SQL
                If strAnd <> "" Then
                    strSQL += " WHERE " & strAnd
                End If
            Else
                ' With a product given, bins come from its batch-bin rows, including rows with
                ' zero stock, so a bin just emptied of that product is still recalculated.
                ' lBinClassID is not applied in this branch.
                strSQL = " SELECT BinLocationID "
                strSQL += " FROM WMS_ProdWHBatchBin"
                strSQL += " WHERE ProductID = " & lProductID
                strSQL += " AND BinLocationID > 0 "
                If lWarehouseID > 0 Then
                    strSQL += " AND WarehouseID = " & lWarehouseID
                End If
                strSQL += " GROUP By binlocationID  "
                strSQL += " Order By binlocationID "
            End If

            '--------------------------------------------------
            'Execute the SQL
            '--------------------------------------------
            dstTemp = typConnection.dbcConnector.GetDataSet(strSQL)
            'And put into the warehouse object.
            If typConnection.dbcConnector.DatasetIsEmpty(dstTemp) = TrueFalseErrorType.False Then
                iCounter = 0
                For iCounter = 0 To dstTemp.Tables(0).Rows.Count - 1
                    If IsNumeric(dstTemp.Tables(0).Rows(iCounter).Item(0)) Then
                        lBinLocationID = CLng(dstTemp.Tables(0).Rows(iCounter).Item(0))
                        UpdateTotalUsedInBin(typConnection, lBinLocationID)
                    End If
                Next
            End If

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Gets What Is the total Qanity available for this Bin
    ''' </summary>
    ''' <param name="lBinLocationID">BinLocationID To be checked</param>
    ''' <param name="lProductID">ProductID</param>
    ''' <param name="typProdAltUOM">Product Alternate UOM Object</param>
    ''' <param name="typConnection">Holds details of the connection to the data, used to pass around the system</param>
    ''' <returns>The Quantity Available as a string</returns>
    ''' <remarks></remarks>
    Public Shared Function BinCapacityAvailableAsQty(ByVal lBinLocationID As Long, ByVal lProductID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal typProdAltUOM As cls_ProdAltUOM = Nothing) As Decimal
        ' Result: -1 means the bin cannot take another unit. 0 means neither the bin nor the range
        ' gives a limit to measure against. Any other value is the whole number of units that
        ' still fit. After an exception, the value reached so far is returned.
        Dim decQty As Decimal = 0
        Try
            '--------------------------------------------
            'Dim variables
            '--------------------------------------------

            Dim strSQL As String = ""
            Dim typBinLocation As New cls_WMS_BinLocation
            Dim decBinCapacity As Decimal 'Bin Volume or Weight divide by the product ((Volume or Weight/unit)
            Dim typBinClass As New cls_WMS_BinClass
            Dim typUseage As New cls_BinUsage
            Dim typUseageOther As New cls_BinUsage

            Dim lWarehouseID As Long
            Dim iCounterNumOfProducts As Integer
            Dim decQuantityOtherProduct As Decimal = 0.0
            Dim decQuantitySameProduct As Decimal = 0.0
            Dim iAdjustedCountOfProducts As Integer
            Dim decProductCapacity As Decimal = 0
            Dim decUsedWeightFromExistingProducts As Decimal = 0.0
            Dim decUsedVolumeFromExistingProducts As Decimal = 0.0
            Dim decWeightQtyPerUnit As Decimal = 0.0
            Dim dstTemp As DataSet
            Dim decBinCapacityByVolume As Decimal = 0.0
            Dim decBinCapacityByWeight As Decimal = 0.0
            Dim decBinCapacityByMaximumProductCount As Decimal = 0.0

            Dim typBinRange As New cls_WMS_ProdWHBinRange

            '--------------------------------------------
            typBinLocation = clsBinLocation.GetWMS_BinLocation(lBinLocationID, typConnection, True)
            If typBinLocation.BinClassID > 0 Then typBinClass = clsBinClass.GetWMS_BinClass(typBinLocation.BinClassID, typConnection)


            lWarehouseID = typBinLocation.WarehouseID


            'GET THE CURRENT USAGEs FOR THIS BIN

            decUsedWeightFromExistingProducts = 0
            decUsedVolumeFromExistingProducts = 0
            decQuantitySameProduct = 0
            strSQL = "Select SUM(PB.SohQty * PUOM.Volume) as Volume, SUM(PB.SohQty * PUOM.Weight) as Weight "
            strSQL += ", SUM(PB.SohQty) as Quantity"
            strSQL += ", COUNT(DISTINCT PB.ProductID) as CountProducts "
            strSQL += " FROM WMS_ProdWHBatchBin PB "
            strSQL += "LEFT JOIN Product AS PR ON PR.ID = PB.ProductID "
            strSQL += "LEFT JOIN ProdAltUOM AS PUOM ON ( PUOM.UOMID = PR.SOH_UOMID AND PUOM.ProductID = PR.ID )"
            strSQL += " WHERE PB.BinLocationID = " & lBinLocationID & " AND PB.SOHQty <> 0 "
            dstTemp = typConnection.dbcConnector.GetDataSet(strSQL)
            'And put into the warehouse object.
            If typConnection.dbcConnector.DatasetIsEmpty(dstTemp) = TrueFalseErrorType.False Then
                If IsNumeric(dstTemp.Tables(0).Rows(0).Item("Volume")) Then decUsedVolumeFromExistingProducts = CDec(dstTemp.Tables(0).Rows(0).Item("Volume"))
                If IsNumeric(dstTemp.Tables(0).Rows(0).Item("Weight")) Then decUsedWeightFromExistingProducts = CDec(dstTemp.Tables(0).Rows(0).Item("Weight"))
                If IsNumeric(dstTemp.Tables(0).Rows(0).Item("Quantity")) Then decQuantityOtherProduct = CDec(dstTemp.Tables(0).Rows(0).Item("Quantity"))
                ' CountProducts counts distinct products with non-zero stock, including this
                ' product when it is present.
                If IsNumeric(dstTemp.Tables(0).Rows(0).Item("CountProducts")) Then iCounterNumOfProducts = CInt(dstTemp.Tables(0).Rows(0).Item("CountProducts"))
            End If
            'now get this sku's qty.
            strSQL = "Select SUM(DISTINCT PB.SOHQty) as Quantity "
            strSQL += " FROM WMS_ProdWHBatchBin PB "
            strSQL += " WHERE PB.BinLocationID = " & lBinLocationID & " AND PB.SOHQty <> 0 and PB.ProductID = " & lProductID
            dstTemp = typConnection.dbcConnector.GetDataSet(strSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dstTemp) = TrueFalseErrorType.False Then
                If IsNumeric(dstTemp.Tables(0).Rows(0).Item("Quantity")) Then decQuantitySameProduct = CDec(dstTemp.Tables(0).Rows(0).Item("Quantity"))
            End If


            'If product is already in this bin - then remove 1
            'This is because at the time the warehouse checks the product this stock as already been added by the system.
            iAdjustedCountOfProducts = iCounterNumOfProducts
            ' The distinct product count includes this product when it already has stock here. It
            ' is taken off so that the product does not use a new slot against MaximumProducts.
            If decQuantitySameProduct > 0 Then iAdjustedCountOfProducts = iAdjustedCountOfProducts - 1

            'Now check the Range to see if there is a limit.
            'This overides the bin's limit.
            decBinCapacityByMaximumProductCount = clsProductWarehouseBinRange.GetMyBinsRange(typConnection, lProductID, lWarehouseID, lBinLocationID, -1).MaxStockLevel

            'Have we hit the maximum products and can only store one type of product...
            If typBinClass.MaximumProducts > 0 AndAlso iAdjustedCountOfProducts >= typBinClass.MaximumProducts Then
                ' Once the bin holds its maximum number of other products, no volume or weight
                ' check is needed.
                Return -1
            End If

            'Make sure we have the Weight...
            If typBinLocation.Weight > 0 Then
                ' The bin location's own weight and dimensions take precedence over the class
                ' values when they are set. They are written onto the typBinClass object used for
                ' the rest of this calculation.
                typBinClass.Weight = typBinLocation.Weight
            End If

            'get the bin's capacity.  Even if the bin has an range spec, we need these limits.
            decBinCapacity = CDec(typBinLocation.HeightDim * (typBinLocation.Width * typBinLocation.Length))
            ' Example: HeightDim 1 * Width 2 * Length 1.5 gives a capacity of 3.
            If decBinCapacity > 0 Then typBinClass.Volume = CDbl(decBinCapacity)

            'Do we have any dims for the product?
            With typBinClass
                ' With no volume, weight or range limit there is nothing to measure against, so 0
                ' is returned.
                If .Volume = 0.0# And .Weight = 0.0# AndAlso decBinCapacityByMaximumProductCount <= 0 Then
                    Return 0
                End If
            End With

            If typProdAltUOM Is Nothing Then
                typProdAltUOM = clsProdAltUOM.GetProdAltUOM_ProdUOMID(lProductID, typConnection, 0)
            End If


            If typBinClass.MaximumProducts > 0 Then

                'Have we hit the maximum products
                If iAdjustedCountOfProducts >= typBinClass.MaximumProducts Then
                    Return -1
                Else
                    If iAdjustedCountOfProducts > 0 Then
                        ' With a product limit on the class, each other product already in the bin
                        ' counts as an equal share of the bin, replacing the measured usage.
                        ' Integer / Integer gives a Double in Visual Basic, so the share is not
                        ' truncated. Example: volume 3, MaximumProducts 4 and one other product
                        ' give 3 * 1/4 = 0.75 used.
                        decUsedVolumeFromExistingProducts = CDec(typBinClass.Volume * (iAdjustedCountOfProducts / typBinClass.MaximumProducts))
                        decUsedWeightFromExistingProducts = CDec(typBinClass.Weight * (iAdjustedCountOfProducts / typBinClass.MaximumProducts))
                    End If
                End If

                'has any of the current product already been put away into this bin...
                If typUseage.ProductID > 0 Then
                    'Yes, so add the usages...
                    decUsedVolumeFromExistingProducts = CDec(decUsedVolumeFromExistingProducts + (decQuantitySameProduct * typProdAltUOM.Volume))
                    decUsedWeightFromExistingProducts = CDec(decUsedWeightFromExistingProducts + (decQuantitySameProduct * typProdAltUOM.Weight))
                End If
            End If

            'Get the quantity just based on volume or weight capacity.
            decProductCapacity = 0
            If typBinClass.Volume > 0.0 Then
                decBinCapacityByVolume = CDec(typBinClass.Volume)
                ' The fill percent applies only when it is strictly between 0 and 100; 0, or 100
                ' and above, leaves the full capacity. Example: volume 3 at 90% gives 2.7. Less
                ' 0.75 used, that leaves 1.95, and at 0.2 per unit that is 9.75 units.
                If (typBinClass.MaxVolumeFillPercent > 0.0 And typBinClass.MaxVolumeFillPercent < 100.0) Then
                    decBinCapacityByVolume = CDec(decBinCapacityByVolume * (typBinClass.MaxVolumeFillPercent * 0.01))
                End If
                decBinCapacityByVolume = decBinCapacityByVolume - decUsedVolumeFromExistingProducts
                If decBinCapacityByVolume <= 0 Then
                    ' When used space is already at or above the usable capacity, there is no
                    ' room.
                    Return -1
                End If
                If typProdAltUOM.Volume > 0.0 Then
                    decProductCapacity = CDec(decBinCapacityByVolume / typProdAltUOM.Volume)
                    If decProductCapacity < 1 Then
                        Return -1
                    End If
                    decQty = decProductCapacity
                    If decQty <= 0 Then
                        Return -1
                    End If
                End If

            End If

            decWeightQtyPerUnit = 0
            If typBinClass.Weight > 0.0 Then
                decBinCapacityByWeight = CDec(typBinClass.Weight)
                If (typBinClass.MaxWeightFillPercent > 0.0 And typBinClass.MaxWeightFillPercent < 100.0) Then
                    decBinCapacityByWeight = CDec(decBinCapacityByWeight * (typBinClass.MaxWeightFillPercent * 0.01))
                End If
                decBinCapacityByWeight = decBinCapacityByWeight - decUsedWeightFromExistingProducts
                If decBinCapacityByWeight <= 0 Then
                    Return -1
                End If

                If typProdAltUOM.Weight > 0.0 Then
                    decWeightQtyPerUnit = CDec(decBinCapacityByWeight / typProdAltUOM.Weight)
                    If decWeightQtyPerUnit < 1 Then
                        Return -1
                    End If
                    ' The smaller of the volume and weight results wins. decProductCapacity = 0
                    ' means volume gave no figure. Example: weight 100 less 40 used leaves 60, and
                    ' at 8 per unit that is 7.5. This is below 9.75, so 7.5 is kept.
                    If decProductCapacity = 0 Or decWeightQtyPerUnit < decProductCapacity Then
                        decQty = decWeightQtyPerUnit
                        If decQty <= 0 Then
                            Return -1
                        End If
                    End If
                End If

            End If


            ' When there is neither a volume or weight result nor a range limit, 0 is returned,
            ' not -1.
            If decQty = 0 And decBinCapacityByMaximumProductCount = 0 Then
                Return 0
            End If

            'ok have we a count toc onsider?
            If decBinCapacityByMaximumProductCount > 0 Then
                'Yes, so make sure the other products is not higher than this 
                If decQty = 0 Or decQty > (decBinCapacityByMaximumProductCount - decQuantitySameProduct) Then
                    ' The range's MaxStockLevel caps the total of this product in the bin, so the
                    ' quantity already there is taken off. Example: MaxStockLevel 20 with 15 on
                    ' hand allows at most 5 more.
                    decQty = (decBinCapacityByMaximumProductCount - decQuantitySameProduct)
                End If
            End If
            ' Only whole units fit, so 7.5 becomes 7. Anything under one unit returns -1.
            decQty = Math.Truncate(decQty)
            If decQty < 1 Then Return -1


        Catch Excp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excp, vbCritical)
        End Try
        Return decQty
    End Function


    Public Shared Function GetBinUseageProductList(ByVal lBinLocationID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_BinUsage)
        ' An empty list is returned when the query gives no rows or throws.
        Dim olstProducts As New List(Of cls_BinUsage)

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_GetProductsInBin(lBinLocationID, typConnection)
            Dim dstTemp As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dstTemp) = TrueFalseErrorType.False Then
                For Each drwProduct As DataRow In dstTemp.Tables(0).Rows
                    Dim typTempProduct As New cls_BinUsage
                    typTempProduct.BinLocationID = CLng(drwProduct("BinLocationID").ToString())
                    typTempProduct.ProductID = CLng(drwProduct("ProductID").ToString())
                    typTempProduct.Quantity = CDec(drwProduct("SOHQty").ToString())
                    typTempProduct.Volume = CDbl(drwProduct("Volume").ToString())
                    typTempProduct.Weight = CDbl(drwProduct("Weight").ToString)
                    olstProducts.Add(typTempProduct)
                Next
            End If
        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excep, vbCritical)
        End Try

        Return olstProducts

    End Function
    ''' <summary>
    '''    Gets the products in a bin with the total qty, volumne and weight ordered by binlocation and productid
    ''' </summary>
    ''' <param name="lBinLocationID">BinLocationID</param>
    ''' <param name="typConnection">Connection variables for db</param>
    ''' <returns>returns string of SQL (to select)</returns>
    Public Shared Function GetSQL_GetProductsInBin(ByVal lBinLocationID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            '--------------------------------------------
            strSQL = " SELECT MAX(PB.binlocationID) as BinLocationID, MAX(PB.ProductID) as ProductID, SUM(PB.SOHQty) as SOHQty,  "
            strSQL += " SUM(PB.SOHQty * PUOM.Volume) as Volume, SUM(PB.SOHQty * PUOM.Weight) as Weight "
            strSQL += " FROM WMS_ProdWHBatchBin PB "
            strSQL += " LEFT JOIN Product AS PR ON PR.ID = PB.ProductID  "
            strSQL += " LEFT JOIN ProdAltUOM AS PUOM ON ( PUOM.UOMID = PR.SOH_UOMID AND PUOM.ProductID = PR.ID ) "
            strSQL += "   WHERE PB.BinLocationID = " & lBinLocationID
            strSQL += "  AND PB.SOHQty <> 0  "
            strSQL += "  GROUP By PB.binlocationID, PB.ProductID  "
            strSQL += "  Order By PB.binlocationID, PB.ProductID"

            '--------------------------------------------
        Catch Excep As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, vbCritical)
        End Try
        Return strSQL

    End Function


End Class
