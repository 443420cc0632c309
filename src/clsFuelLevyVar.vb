''' <summary>
''' The SERVICE_CHARGES client preferences that set up the fuel levy on WMS invoices.
''' </summary>
Public Class clsFuelLevyVar
    ''' <summary>The preference codes, as clsDefaultValueVar.GetValue looks them up.</summary>
    Public NotInheritable Class ValueType
        Public Const CALCULATE_FUEL_LEVY As String = "CALCULATE_FUEL_LEVY"
        Public Const FUEL_LEVY_CHARGE As String = "FUEL_LEVY_CHARGE"
        Public Const FUEL_LEVY_UOM As String = "FUEL_LEVY_UOM"
    End Class
End Class
