''' <summary>
''' Links a stock re-order to a document by ID and type, with an extra table-name field.
''' </summary>
Public Class cls_StockReOrderDocuments
#Region " Attributes "
    Public ID As Long
    Public StockReOrderID As Long
    Public DocumentID As Long
    Public DocumentTypeID As Long

#End Region

#Region " Non Attributes "

    Public _DocumentTypeTable As String = ""

#End Region

End Class
