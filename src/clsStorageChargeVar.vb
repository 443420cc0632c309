''' <summary>
''' The SERVICE_CHARGES client preferences that name the storage charge codes.
''' </summary>
Public Class clsStorageChargeVar
    ''' <summary>The preference codes, as clsDefaultValueVar.GetValue looks them up.</summary>
    Public NotInheritable Class ValueType
        Public Const DG_STORAGE_CODE As String = "DG_STORAGE_CODE"
        Public Const NON_DG_STORAGE_CODE As String = "NON_DG_STORAGE_CODE"
    End Class
End Class
