''' <summary>
''' Carries one depreciation row's amount and GL coding to the server.
''' </summary>
Public Class cls_AMSDistribution
    Public AssetDeprID As Long
    Public AssetID As Long
    Public Amount As Double
    Public CategoryID As Long
    Public GLLocationID As Long
    Public GLAccountID As Long
End Class
