''' <summary>A price to save (clsPricing.GetSQL_SavePricing): its key with the effective-date row and breaks.</summary>
Public Class cls_Pricing
    Public Pricing As New cls_PricingHeader
End Class

''' <summary>
''' The key of a price: a pricing code and up to nine table values (debtor, product, zone, ...)
''' with the type of each, and the effective-date row being saved or found.
''' </summary>
Public Class cls_PricingHeader
    Implements ICloneable
    Public ID As Long
    Public PricingCodeID As Long
    Public PricingTypeID As Long
    Public PricingTableID_1 As Long
    Public PricingTableID_2 As Long
    Public PricingTableID_3 As Long
    Public PricingTableID_4 As Long
    Public PricingTableID_5 As Long
    Public PricingTableID_6 As Long
    Public PricingTableID_7 As Long
    Public PricingTableID_8 As Long
    Public PricingTableID_9 As Long
    Public PricingTableTypeID_1 As Long
    Public PricingTableTypeID_2 As Long
    Public PricingTableTypeID_3 As Long
    Public PricingTableTypeID_4 As Long
    Public PricingTableTypeID_5 As Long
    Public PricingTableTypeID_6 As Long
    Public PricingTableTypeID_7 As Long
    Public PricingTableTypeID_8 As Long
    Public PricingTableTypeID_9 As Long
    ''' <summary>The pricing code's own number (its parameter's NumField1).</summary>
    Public _PricingCodeEnum As Long
    Public PricingEffectiveDate As New cls_PricingEffectiveDate

    ''' <summary>The value of key line n (1 to 9).</summary>
    Friend Function GetTableID(ByVal n As Integer) As Long
        Select Case n
            Case 1 : Return PricingTableID_1
            Case 2 : Return PricingTableID_2
            Case 3 : Return PricingTableID_3
            Case 4 : Return PricingTableID_4
            Case 5 : Return PricingTableID_5
            Case 6 : Return PricingTableID_6
            Case 7 : Return PricingTableID_7
            Case 8 : Return PricingTableID_8
            Case 9 : Return PricingTableID_9
        End Select
        Return 0
    End Function

    ''' <summary>A copy with its own effective-date row.</summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim typCopy As cls_PricingHeader = CType(MemberwiseClone(), cls_PricingHeader)
        If PricingEffectiveDate IsNot Nothing Then typCopy.PricingEffectiveDate = CType(PricingEffectiveDate.Clone, cls_PricingEffectiveDate)
        Return typCopy
    End Function
End Class

''' <summary>
''' The values of a price from EffectiveDate (until EndDate when _UseEndDate), with its quantity
''' breaks keyed from 1 in QuantityBreak.
''' </summary>
Public Class cls_PricingEffectiveDate
    Implements ICloneable
    Public ID As Long
    Public PricingHeaderID As Long
    Public EffectiveDate As Date
    Public EndDate As Date
    Public ReviewDate As Date
    Public _UseEndDate As Boolean
    Public FixedValue As Decimal
    Public MinimumValue As Decimal
    Public ClaimAmount As Decimal
    Public MaximumQty As Decimal
    Public MaximumQtyTypeEnum As clsPricingEffectiveDate.enumMaximumValueType
    Public SupplierID As Long
    Public Notes As String = ""
    Public QuantityBreak As New SortedList

    ''' <summary>A copy with its own list of copied quantity breaks.</summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim typCopy As cls_PricingEffectiveDate = CType(MemberwiseClone(), cls_PricingEffectiveDate)
        If QuantityBreak IsNot Nothing Then
            typCopy.QuantityBreak = New SortedList
            For Each entry As DictionaryEntry In QuantityBreak
                Dim oValue As Object = entry.Value
                If TypeOf oValue Is ICloneable Then oValue = CType(oValue, ICloneable).Clone
                typCopy.QuantityBreak.Add(entry.Key, oValue)
            Next
        End If
        Return typCopy
    End Function
End Class

Public Class clsPricingEffectiveDate
    ''' <summary>What MaximumQty limits (the PRICING_MAX_VALUE_TYPE parameter's NumField1); None (0) means no limit.</summary>
    Public Enum enumMaximumValueType
        None = 0
    End Enum
End Class

''' <summary>The price for quantities from QtyFrom to QtyTo: a fixed value plus a value per unit.</summary>
Public Class cls_PricingQuantityBreak
    Implements ICloneable
    Public ID As Long
    Public PricingEffectiveDateID As Long
    Public QtyFrom As Decimal
    Public QtyTo As Decimal
    Public FixedValue As Decimal
    Public ValuePerUnit As Decimal

    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class
