''' <summary>
''' BARCODE_SCAN_ACTION code of a scan that splits a tracking line, continuing eBarcodeScanAction.
''' </summary>
Public Enum e_BarCodeScan
    Split_Tracking = 13
End Enum
