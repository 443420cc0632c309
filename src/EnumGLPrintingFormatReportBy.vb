''' <summary>
''' Selects GL print grouping: ReportByLocation is 0 and ReportByCostCentre is 1.
''' </summary>
Public Enum EnumGLPrintingFormatReportBy
    ReportByLocation = 0
    ReportByCostCentre = 1
End Enum
