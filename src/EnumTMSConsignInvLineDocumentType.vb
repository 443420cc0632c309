''' <summary>
''' TMS invoice line document types, implicitly numbered 1 to 4 starting from DocType_Consignment.
''' </summary>
Public Enum EnumTMSConsignInvLineDocumentType

    DocType_Consignment = 1
    DocType_CNCredit
    DocType_InvMinimumCharge
    DocType_InvExtraAdminFee

End Enum
