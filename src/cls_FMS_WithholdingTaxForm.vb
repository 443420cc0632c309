' Plain data holder for one withholding tax form record: its ID and form number, the reference
' type and ID it points to, payer and tax identifiers, and Yes/No flags that default to No.
Option Explicit On
Option Strict On

Imports LANTAVIA_Enums
Imports DBConnector

Public Class cls_FMS_WithholdingTaxForm

    Public ID As Long
    Public WTFormNumber As String = ""
    Public RefType As eWTReferenceType
    Public RefID As Long
    Public PayerTypeID As Long
    Public PNDTypeID As Long
    Public TaxID As String = ""
    Public CompBranch As String = ""
    Public Cancelled As YesNoType = YesNoType.No
    Public Reversal As YesNoType = YesNoType.No
    Public Deleted As YesNoType = YesNoType.No
    Public _AutoWTFormNumber As YesNoType = YesNoType.No
    Public _IsCommit As YesNoType = YesNoType.No


End Class
