''' <summary>
''' Holds company name, address parts and ABN as strings, each starting empty.
''' </summary>
Public Class cls_CompanyPrintInfo
    Public Name As String = ""
    Public Address As String = ""
    Public Suburb As String = ""
    Public State As String = ""
    Public PostCode As String = ""
    Public Country As String = ""
    Public ABN As String = ""
End Class
