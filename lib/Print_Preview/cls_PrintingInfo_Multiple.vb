''' <summary>Several reports printed as one job: each with its layout, data, images and conditions.</summary>
Public Class cls_PrintingInfo_Multiple
    Public Property ReportInfo As New List(Of cls_ReportInfo)
    ''' <summary>The window the preview belongs to, if any.</summary>
    Public Property ParentObject_Optional As Object

    Public Class cls_ReportInfo
        Public Property ReportName As String = ""
        Public Property _ReportXML As String = ""
        Public Property ReportDataset As DataSet
        Public Property ReportImages As New Hashtable
        Public Property Condition As New Hashtable
    End Class
End Class
