''' <summary>
''' Presents a cls_PurchaseOrderLine to bound controls. Most properties pass through to the wrapped
''' line, and the class adds NoLabels, SmallLabel and the product's SOH unit from clsProdAltUOM.
''' Received quantity is held in two units linked by the line's _UOMConvQty: setting QtyReceived
''' multiplies to get SOHQtyReceived, and setting SOHQtyReceived divides to get QtyReceived. In both
''' setters a factor of 0 is first replaced by 1. QtyOrdered and SOHQtyOrdered are stored
''' independently, with no conversion between them.
''' </summary>
Public Class cls_POS_PurchaseOrderLine

    <System.ComponentModel.Browsable(False)> _
    <System.ComponentModel.Bindable(False)> _
    Private Property PurchaseOrderLineObject As cls_PurchaseOrderLine

    <System.ComponentModel.Bindable(False)> _
    Public Property NoLabels As Integer

    <System.ComponentModel.Bindable(False)> _
    Public Property SmallLabel As Integer

    <System.ComponentModel.Bindable(False)> _
    Public Property SOHUOM As cls_ProdAltUOM

    Public Sub New()
        PurchaseOrderLineObject = New cls_PurchaseOrderLine
        SOHUOM = New cls_ProdAltUOM
    End Sub

    ''' <summary>
    ''' The defaults are created before the Try, and the given line is wrapped first inside it. If
    ''' the SOH unit lookup by ProductID throws, SOHUOM stays an empty cls_ProdAltUOM and NoLabels
    ''' stays 0.
    ''' </summary>
    Public Sub New(ByVal typPurchaseOrderLine As cls_PurchaseOrderLine, ByVal typConnection As clsConnectionVars)
        PurchaseOrderLineObject = New cls_PurchaseOrderLine
        SOHUOM = New cls_ProdAltUOM

        Try

            PurchaseOrderLineObject = typPurchaseOrderLine
            SOHUOM = clsProdAltUOM.GetProdAltUOM_SOH(-1, typPurchaseOrderLine.ProductID, typConnection)
            ' Math.Round on a Decimal uses banker's rounding by default, so 2.5 gives 2 and 3.5
            ' gives 4 before the value is stored as an Integer.
            NoLabels = Math.Round(PurchaseOrderLineObject.SOHQtyOrdered)
            SmallLabel = 0

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    <System.ComponentModel.Bindable(True)> _
    Public Property LineNumber As String
        Get
            Return PurchaseOrderLineObject.LineNumber
        End Get
        Set(ByVal value As String)
            PurchaseOrderLineObject.LineNumber = value
        End Set
    End Property


    <System.ComponentModel.Bindable(True)> _
    Public Property ProductCode As String
        Get
            Return PurchaseOrderLineObject._ProductCode
        End Get
        Set(ByVal value As String)
            PurchaseOrderLineObject._ProductCode = value
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property ProductDesc As String
        Get
            Return PurchaseOrderLineObject.ProductDesc
        End Get
        Set(ByVal value As String)
            PurchaseOrderLineObject.ProductDesc = value
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property UOMCode As String
        Get
            Return PurchaseOrderLineObject._ProductUOMCode
        End Get
        Set(ByVal value As String)
            PurchaseOrderLineObject._ProductUOMCode = value
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property QtyOrdered As Decimal
        Get
            Return PurchaseOrderLineObject.QtyOrdered
        End Get
        Set(ByVal value As Decimal)
            PurchaseOrderLineObject.QtyOrdered = value
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property SOHUOMCode As String
        Get
            Return SOHUOM._UOM_Code
        End Get
        Set(ByVal value As String)
            SOHUOM._UOM_Code = value
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property SOHQtyOrdered As Decimal
        Get
            Return PurchaseOrderLineObject.SOHQtyOrdered
        End Get
        Set(ByVal value As Decimal)
            PurchaseOrderLineObject.SOHQtyOrdered = value
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property QtyReceived As Decimal
        Get
            Return PurchaseOrderLineObject.QtyReceived
        End Get
        Set(ByVal value As Decimal)
            ' A zero factor is replaced by 1 and written back to the line, so later conversions
            ' also see 1.
            If PurchaseOrderLineObject._UOMConvQty = 0 Then
                PurchaseOrderLineObject._UOMConvQty = 1
            End If

            PurchaseOrderLineObject.QtyReceived = value
            ' For example, 4 received with a factor of 12 gives 48 in the SOH unit.
            PurchaseOrderLineObject.SOHQtyReceived = PurchaseOrderLineObject.QtyReceived * PurchaseOrderLineObject._UOMConvQty
        End Set
    End Property

    <System.ComponentModel.Bindable(True)> _
    Public Property SOHQtyReceived As Decimal
        Get
            Return PurchaseOrderLineObject.SOHQtyReceived
        End Get
        Set(ByVal value As Decimal)
            If PurchaseOrderLineObject._UOMConvQty = 0 Then
                PurchaseOrderLineObject._UOMConvQty = 1
            End If

            PurchaseOrderLineObject.SOHQtyReceived = value

            ' Zero is set directly. Otherwise 48 with a factor of 12 gives 4, and 5 with a factor
            ' of 12 gives 5/12, which is passed to gcmlFunction.RoundNumber with 6.
            If value = 0 Then
                PurchaseOrderLineObject.QtyReceived = 0

            Else
                PurchaseOrderLineObject.QtyReceived = gcmlFunction.RoundNumber(PurchaseOrderLineObject.SOHQtyReceived / PurchaseOrderLineObject._UOMConvQty, 6)

            End If
        End Set
    End Property

End Class
