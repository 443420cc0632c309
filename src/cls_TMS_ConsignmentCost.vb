' Holds one consignment's cost components together with its quote and onforwarding references.
' CalculateTotalCost sums the components into TotalCost, and Clone returns a field-by-field copy.
Option Explicit On
Imports DBConnector
''' -----------------------------------------------------------------------------
''' Class	 : cls_TMS_ConsignmentCost
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class holds the cost values of a consignment
''' 
''' </summary>
''' -----------------------------------------------------------------------------
Public Class cls_TMS_ConsignmentCost
    Implements ICloneable

    Public ID As System.Int64   '  For ID field
    Public ConsignmentID As System.Int64
    Public OnforwardCost As System.Double
    ''' <summary>
    ''' The override flags are stored alongside the costs, but CalculateTotalCost does not read
    ''' them.
    ''' </summary>
    Public OverrideOnforwardCost As YesNoType = CType(0, YesNoType)    ' Default = 0
    Public PreForwardCost As System.Double
    Public OverridePreforwardCost As YesNoType = CType(0, YesNoType)    ' Default = 0
    Public ShippingCost As System.Double
    Public SubContractorCost As System.Double
    Public LinehaulCost As System.Double
    Public LocalCost As System.Double
    Public ExtraCost As System.Double
    ''' <summary>
    ''' Derived value; it is recomputed only by CalculateTotalCost and is out of date after a
    ''' component changes until that is called again.
    ''' </summary>
    Public TotalCost As System.Double
    Public QuoteID As System.Int64
    Public Forwarding_OnforwarderID As System.Int64
    Public Forwarding_OnforwardingReference As System.String = ""

    Public Function CalculateTotalCost() As Decimal

        Dim decTempTotalCost As Decimal
        decTempTotalCost = 0.0

        ' Seven components are added, each converted from Double to Decimal; TotalCost itself is
        ' left out, so repeated calls give the same result. With OnforwardCost 10.5, LinehaulCost
        ' 20 and the rest 0, the total is 30.5.
        decTempTotalCost += Me.OnforwardCost
        decTempTotalCost += Me.PreForwardCost
        decTempTotalCost += Me.ShippingCost
        decTempTotalCost += Me.LinehaulCost
        decTempTotalCost += Me.LocalCost
        decTempTotalCost += Me.ExtraCost
        decTempTotalCost += Me.SubContractorCost

        ' Stored back as a Double while the Decimal is returned.
        Me.TotalCost = decTempTotalCost

        Return decTempTotalCost

    End Function

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone copies every field's value into a new object, so setting a cost on the
        ' copy leaves the original unchanged.
        Return MyBase.MemberwiseClone()
    End Function

End Class
