''' <summary>
''' One numbered custom field value. CustomField defaults to empty to keep the NOT NULL rule.
''' </summary>
Public Class cls_ProductCustomField
    Public CustomFieldNo As Long                'Custom field No.
    Public CustomField As String = "" 'NOT NULL constraint
End Class
