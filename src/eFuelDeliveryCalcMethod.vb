''' <summary>
''' Fuel delivery calculation methods numbered from Ticket at 1 to Ticket_Returns at 4.
''' </summary>
Public Enum eFuelDeliveryCalcMethod
    Ticket = 1
    Meter_Litre
    Meter_KGs
    Ticket_Returns
End Enum
