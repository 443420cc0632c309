''' <summary>
''' One register per debtor and date range. Detail holds its lines and WELNEVIK holds the export file
''' built for it.
''' </summary>
Public Class cls_WELNEVIKRegisterHeader

    Public ID As Long
    Public RegisterNo As String = ""
    Public DebtorID As Long
    Public DateFrom As Date
    Public DateTo As Date
    Public TotalAmount As Double
    Public Notes As String = ""
    Public WELNEVIK_File As String = ""
    Public WELNEVIK_Filename As String = ""
    Public CreatedBy As Long
    Public CreatedDate As Date
    Public StatusID As Long

    Public Detail() As cls_WELNEVIKRegisterDetail
    Public WELNEVIK As cls_WELNEVIK_File

    ''' <summary>
    ''' Creates WELNEVIK and an empty Detail array so neither is Nothing on a new header.
    ''' </summary>
    Sub New()
        MyBase.New()
        Me.WELNEVIK = New cls_WELNEVIK_File
        ReDim Me.Detail(-1)
    End Sub
End Class
