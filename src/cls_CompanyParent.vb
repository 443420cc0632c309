''' <summary>
''' Holds one CompanyParent row: its ID, company code and the server address, port, database name
''' and login that clsCompanyParent reads and writes.
''' </summary>
Public Class cls_CompanyParent

        Public ID                               As Long
        Public CompanyCode                      As String = ""
        Public IPAddress                        As String = ""
        Public PortNumber                       As Integer
        Public DatabaseName                     As String = ""
        Public UserName                         As String = ""
        Public Password                         As String = ""
End Class
