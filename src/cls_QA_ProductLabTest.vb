''' <summary>
''' Attaches one lab test Param entry to a product.
''' </summary>
Public Class cls_QA_ProductLabTest
    Public ID As Long					'PK
	Public ProductID As Long			'FK:[Product(ID)]
	Public LabTestID As Long			'FK:[Param(ID)] WHERE [Param]='QAPL' AND Active = 1
End Class
