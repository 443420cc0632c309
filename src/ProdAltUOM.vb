' Converts a quantity counted in one of a product's alternate units of measure into the product's
' stock-on-hand, purchase, storage and sales units. GetProdAltUOM_Conversion builds a query with
' GetSQL_ProdAltUOM_Conversion and runs it through typConnection.dbcConnector. It fills a
' cls_ProdAltUOM_Conversion from the first row with Populate_ProdAltUOM_Conversion, then derives
' the ratios and quantities for each of the four roles. Errors are reported through
' typConnection.chlHandler rather than thrown, so callers should test AltUOMFound.
Imports ICS
Imports ICS_Security
Imports DBConnector
Imports CommonLibrary
Imports CentralHandlerLibrary

Public Class clsProdAltUOM_Conversion
    
#Region "Populate Functions"

    ''' <summary>
    ''' Reads row lRow into a new object. An empty dataset returns the defaults (IDs 0, AltUOMFound
    ''' No). A NULL in any column makes the Double or Long assignment throw, and the defaults are
    ''' then returned.
    ''' </summary>
    Public Shared Function Populate_ProdAltUOM_Conversion(ByVal lRow As Long, ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As cls_ProdAltUOM_Conversion
        Dim typProdAltUOM As New cls_ProdAltUOM_Conversion

        Try

            With typProdAltUOM
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.False

                        With dtsDataset.Tables(0).Rows(lRow)
                            typProdAltUOM.ProdAltUOMID = .Item("ID")
                            typProdAltUOM.PrincipalID = .Item("PrincipalID")
                            typProdAltUOM.ProductID = .Item("ProductID")
                            typProdAltUOM.UOMID = .Item("UOMID")
                            typProdAltUOM.ConversionQty = .Item("ConversionQty")

                            typProdAltUOM.SOH_UOMID = .Item("SOH_UOMID")
                            typProdAltUOM.Purchase_UOMID = .Item("Purchase_UOMID")
                            typProdAltUOM.Storage_UOMID = .Item("Storage_UOMID")
                            typProdAltUOM.Sales_UOMID = .Item("Sales_UOMID")

                            typProdAltUOM.SOH_ConversionQty = .Item("SOH_ConversionQty")
                            typProdAltUOM.Purchase_ConversionQty = .Item("Purchase_ConversionQty")
                            typProdAltUOM.Storage_ConversionQty = .Item("Storage_ConversionQty")
                            typProdAltUOM.Sales_ConversionQty = .Item("Sales_ConversionQty")

                        End With

                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With

        Catch ex As Exception
            ' Starts again with a fresh object, so fields assigned before the failing column are
            ' dropped and ProdAltUOMID stays 0, which GetProdAltUOM_Conversion treats as not
            ' found.
            typProdAltUOM = New cls_ProdAltUOM_Conversion
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProdAltUOM

    End Function
#End Region

#Region "SQL Functions"

    ''' <summary>
    ''' Selects one alternate unit row joined to its product, plus the ConversionQty of each of the
    ''' product's four role units, looked up in the same ProdAltUOM table. sCondition is appended
    ''' verbatim after the joins, so it must carry its own WHERE keyword; an empty string selects
    ''' every alternate unit row.
    ''' </summary>
    Public Shared Function GetSQL_ProdAltUOM_Conversion(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL += " SELECT " & vbNewLine
            sSQL += "   AltUOM.ID " & vbNewLine
            sSQL += " , AltUOM.PrincipalID " & vbNewLine
            sSQL += " , AltUOM.ProductID " & vbNewLine
            sSQL += " , AltUOM.UOMID " & vbNewLine
            sSQL += " , AltUOM.ConversionQty " & vbNewLine
            sSQL += " , P.SOH_UOMID " & vbNewLine
            sSQL += " , SOHUOM.ConversionQty AS SOH_ConversionQty " & vbNewLine
            sSQL += " , P.Purchase_UOMID " & vbNewLine
            sSQL += " , PurUOM.ConversionQty AS Purchase_ConversionQty " & vbNewLine
            sSQL += " , P.Storage_UOMID " & vbNewLine
            sSQL += " , StoUOM.ConversionQty AS Storage_ConversionQty " & vbNewLine
            sSQL += " , P.Sales_UOMID " & vbNewLine
            sSQL += " , SalUOM.ConversionQty AS Sales_ConversionQty " & vbNewLine
            sSQL += " FROM   ProdAltUOM AS AltUOM " & vbNewLine
            sSQL += " INNER JOIN Product AS P " & vbNewLine
            sSQL += "     ON  P.PrincipalID = AltUOM.PrincipalID " & vbNewLine
            sSQL += "     AND P.ID = AltUOM.ProductID " & vbNewLine
            ' Each role unit is matched by principal, product and unit ID. The LEFT JOIN keeps the
            ' row when no ProdAltUOM row exists for that unit, but leaves that role's
            ' ConversionQty NULL, and Populate then returns the defaults.
            sSQL += " LEFT JOIN ProdAltUOM AS SOHUOM " & vbNewLine
            sSQL += "     ON  SOHUOM.PrincipalID = AltUOM.PrincipalID " & vbNewLine
            sSQL += "     AND SOHUOM.ProductID = AltUOM.ProductID " & vbNewLine
            sSQL += "     AND SOHUOM.UOMID = P.SOH_UOMID " & vbNewLine
            sSQL += " LEFT JOIN ProdAltUOM AS PurUOM " & vbNewLine
            sSQL += "     ON  PurUOM.PrincipalID = AltUOM.PrincipalID " & vbNewLine
            sSQL += "     AND PurUOM.ProductID = AltUOM.ProductID " & vbNewLine
            sSQL += "     AND PurUOM.UOMID = P.Purchase_UOMID " & vbNewLine
            sSQL += " LEFT JOIN ProdAltUOM AS StoUOM " & vbNewLine
            sSQL += "     ON  StoUOM.PrincipalID = AltUOM.PrincipalID " & vbNewLine
            sSQL += "     AND StoUOM.ProductID = AltUOM.ProductID " & vbNewLine
            sSQL += "     AND StoUOM.UOMID = P.Storage_UOMID " & vbNewLine
            sSQL += " LEFT JOIN ProdAltUOM AS SalUOM " & vbNewLine
            sSQL += "     ON  SalUOM.PrincipalID = AltUOM.PrincipalID " & vbNewLine
            sSQL += "     AND SalUOM.ProductID = AltUOM.ProductID " & vbNewLine
            sSQL += "     AND SalUOM.UOMID = P.Sales_UOMID " & vbNewLine
            sSQL += sCondition & vbNewLine

        Catch ex As Exception
            ' On failure the returned text is an EXEC LogCriticalError call naming this method, so
            ' a caller that runs it gets no conversion rows back.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up the row for lUOMID under the given principal and product and expresses dQuantity,
    ''' counted in that unit, in each role unit. Only row 0 is read, so when several rows match, the
    ''' first one returned is used.
    ''' </summary>
    Public Shared Function GetProdAltUOM_Conversion(ByVal dQuantity As Double, ByVal lPrincipalID As Long, ByVal lProductID As Long, ByVal lUOMID As Long, ByVal typConnection As clsConnectionVars) As cls_ProdAltUOM_Conversion
        Dim typAltUOM As New cls_ProdAltUOM_Conversion
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ProdAltUOM_Conversion(" WHERE AltUOM.PrincipalID = " & lPrincipalID _
                                              & " AND   AltUOM.ProductID = " & lProductID _
                                              & " AND   AltUOM.UOMID = " & lUOMID, typConnection)

            Dim dtsUOM As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            typAltUOM = Populate_ProdAltUOM_Conversion(0, dtsUOM, typConnection)


            With typAltUOM
                ' Populate leaves ProdAltUOMID at 0 for an empty result or any failed read, so a
                ' positive ID means every column, including all four role conversions, was read.
                If .ProdAltUOMID > 0 Then
                    ' Each ratio is the chosen unit's ConversionQty divided by the role unit's
                    ' ConversionQty; a unit with 12 and a sales unit with 6 gives
                    ' Sales_ConversionValue 2.
                    .SOH_ConversionValue = .ConversionQty / .SOH_ConversionQty
                    .Purchase_ConversionValue = .ConversionQty / .Purchase_ConversionQty
                    .Storage_ConversionValue = .ConversionQty / .Storage_ConversionQty
                    .Sales_ConversionValue = .ConversionQty / .Sales_ConversionQty

                    .Original_Quantity = dQuantity
                    ' Multiplying before dividing scales the quantity by the same ratio: 3 of the
                    ' 12-unit with SOH_ConversionQty 1 gives 3 * 12 / 1 = 36, and with
                    ' Sales_ConversionQty 6 gives Sales_Quantity 6.
                    .SOH_Quantity = .Original_Quantity * .ConversionQty / .SOH_ConversionQty
                    .Purchase_Quantity = .Original_Quantity * .ConversionQty / .Purchase_ConversionQty
                    .Storage_Quantity = .Original_Quantity * .ConversionQty / .Storage_ConversionQty
                    .Sales_Quantity = .Original_Quantity * .ConversionQty / .Sales_ConversionQty

                    .AltUOMFound = YesNoType.Yes
                End If
            End With


        Catch ex As Exception
            ' AltUOMFound is assigned last, so after any exception here it stays No even if some
            ' fields were already filled.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAltUOM
    End Function

#End Region

End Class

''' <summary>
''' Holds one lookup result: the IDs and conversion quantities as read, plus the ratios and
''' quantities that GetProdAltUOM_Conversion derives from them.
''' </summary>
Public Class cls_ProdAltUOM_Conversion
    Public ProdAltUOMID As Long
    Public PrincipalID As Long
    Public ProductID As Long
    Public UOMID As Long
    ''' <summary>
    ''' Divided by the role ConversionQty fields below, so all five must be on the same scale in
    ''' ProdAltUOM.
    ''' </summary>
    Public ConversionQty As Double

    Public SOH_UOMID As Long
    Public Purchase_UOMID As Long
    Public Storage_UOMID As Long
    Public Sales_UOMID As Long

    Public SOH_ConversionQty As Double
    Public Purchase_ConversionQty As Double
    Public Storage_ConversionQty As Double
    Public Sales_ConversionQty As Double

    Public SOH_ConversionValue As Double
    Public Purchase_ConversionValue As Double
    Public Storage_ConversionValue As Double
    Public Sales_ConversionValue As Double

    ''' <summary>
    ''' dQuantity as passed, in the looked-up unit; the four fields after it hold the same amount in
    ''' each role unit.
    ''' </summary>
    Public Original_Quantity As Double
    Public SOH_Quantity As Double
    Public Purchase_Quantity As Double
    Public Storage_Quantity As Double
    Public Sales_Quantity As Double

    ''' <summary>
    ''' Only GetProdAltUOM_Conversion sets this to Yes, so an object filled by Populate alone always
    ''' reads No.
    ''' </summary>
    Public AltUOMFound As YesNoType = YesNoType.No
End Class
