' Holds the plain data used by import templates: field value mappings, direct table and field
' references with a paired quantity-break reference, template identity records, and price parcels
' that bundle an effective date, a pricing header and a quantity-break list. Parcels can be
' deep-copied with Clone. They can be deduplicated through DefaultPPComparer, whose hash stays
' consistent with its equality test.
Imports CentralHandlerLibrary
Imports Pricing
Imports System.Math
Imports System.Linq
Imports CommonLibrary
Imports DBStructure.clsImport.TemplateMap

Partial Public Class clsImport
    Implements IDisposable

    Partial Public Class TemplateMap
        Implements ICloneable
        '01/12/2015 ICS-939
        Partial Public Class PricingLinks
            Implements ICloneable
        End Class

        Public Class FieldMap
            Implements ICloneable

            Public FieldValue As String
            Public Description As String
            Public MapToID As Long
            Public MapToCode As String
            Public MapToDesc As String

            Public Function Clone() As Object Implements System.ICloneable.Clone
                ' A shallow copy is enough because every field is a String or a Long, so the copy
                ' shares no mutable object with the original.
                Return MemberwiseClone()
            End Function
        End Class
        '15/03/2018 Add Pricing Qty BK Direct references
        Public Class ValueDirect
            Implements ICloneable
            ''' <summary>
            ''' The QtyBk fields are a reference separate from TableName and FieldName below. Both
            ''' sets start with empty names and the Number type.
            ''' </summary>
            Public QtyBkTableName As String = String.Empty
            Public QtyBkFieldName As String = String.Empty
            Public QtyBkFieldType As enumDataType = enumDataType.Number

            Public TableName As String = String.Empty
            Public FieldName As String = String.Empty
            Public FieldType As enumDataType = enumDataType.Number
            Public Function Clone() As Object Implements System.ICloneable.Clone
                Return MemberwiseClone()
            End Function
        End Class

    End Class

    Public Class ImportTemplateName
        Public ID As Long
        Public Code As String
        Public Description As String
        Public Type As enumImportGenDestinationType = enumImportGenDestinationType.Unknown
        Public _TypeCode As String
        Public _TypeDesc As String
        Public _OverallPricingCodeID As Long = 0
    End Class

    Public Class clsPriceParcel
        Implements ICloneable

        Public typEffDate As New Pricing.cls_PricingEffectiveDate
        Public typPricingHeader As New Pricing.cls_PricingHeader
        Public typQBList As List(Of Pricing.cls_PricingQuantityBreak)

        Public Function Clone() As Object Implements ICloneable.Clone
            ' MemberwiseClone copies every field first. The reference fields are then replaced, so
            ' the copy shares no header, date or break object with the source.
            Dim obj As clsPriceParcel = DirectCast(Me.MemberwiseClone, clsPriceParcel)
            obj.typEffDate = DirectCast(Me.typEffDate.Clone, Pricing.cls_PricingEffectiveDate)
            obj.typPricingHeader = DirectCast(Me.typPricingHeader.Clone, Pricing.cls_PricingHeader)

            If Not Me.typQBList Is Nothing Then
                ' Each break is cloned into a new list in the same order. A Nothing list stays
                ' Nothing.
                obj.typQBList = (From x In Me.typQBList Select qb = x.Clone()).Cast(Of Pricing.cls_PricingQuantityBreak)().ToList()
            End If

            Return obj
        End Function
    End Class

    Public Class DefaultPPComparer
        Implements IEqualityComparer(Of clsPriceParcel)

        Public Function Equals1(ByVal x As clsPriceParcel, ByVal y As clsPriceParcel) As Boolean Implements IEqualityComparer(Of clsPriceParcel).Equals

            Dim retHash As Boolean = ((x.typPricingHeader).Equals((y.typPricingHeader))) And ((x.typEffDate).Equals(y.typEffDate))
            If retHash Then
                ' Object.Equals on lists is true only when both are Nothing or both are the same
                ' list instance, so separately built lists with identical breaks compare unequal.
                retHash = Object.Equals(x.typQBList, y.typQBList)
            End If

            Return retHash
        End Function

        Public Function GetHashCode1(ByVal obj As clsPriceParcel) As Integer Implements IEqualityComparer(Of clsPriceParcel).GetHashCode
            ' Hashes are combined with bitwise Or. For example, a header hash of 5 and a date hash
            ' of 3 give 7.
            Dim retHash As Integer = ((obj.typPricingHeader).GetHashCode) Or ((obj.typEffDate).GetHashCode)
            If Not obj.typQBList Is Nothing Then
                ' A Nothing list leaves the header and date hash unchanged.
                retHash = retHash Or obj.typQBList.GetHashCode
            End If
            Return retHash
        End Function
    End Class
End Class
