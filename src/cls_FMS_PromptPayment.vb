' Holds one prompt payment together with its lines, distribution lines, withholding tax entries
' and adjustments, and copies itself through Clone. Field attributes give each member its Sync
' setting. Where present, they also give DependantClass, GUIDLookup, GUIDLookupTable or
' DBFieldName. The class derives from icsSync.cls_Sync, which its Table attribute also names as
' SyncType. Clone starts from a shallow member copy, then gives the copy its own arrays and lists
' so that adding or removing entries does not change the original.
Imports DBConnector
Imports ICS_Security
Imports ICS_Enums
Imports CentralHandlerLibrary
Imports ManageParameters
Imports icsSync.cls_Sync

<Table("FMS_PromptPayment", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
   Public Class cls_FMS_PromptPayment
       Inherits icsSync.cls_Sync

       ''' <summary>
       ''' ID has Sync set to False, while the ID fields around it carry GUIDLookupTable settings
       ''' naming the table each one points into.
       ''' </summary>
       <Field(Sync:=False)> Public ID As Long                                                      ' Local Field
       <Field(Sync:=True)> Public PaymentNo As String = ""
       <Field(Sync:=True)> Public PayeeName As String = ""
       <Field(Sync:=True, DependantClass:="DBStructure.cls_Address", GUIDLookup:=True, GUIDLookupTable:="Address")> Public AddressID As Long                                                             ' Global Field
       ''' <summary>
       ''' Address is an object held beside AddressID. Clone copies only its reference, so a clone
       ''' and its original share one cls_Address instance.
       ''' </summary>
       <Field(Sync:=False)> Public Address As New cls_Address                                      ' Address Object
       <Field(Sync:=False, DependantClass:="DBStructure.cls_FMS_ChequeRegister", GUIDLookup:=True, GUIDLookupTable:="FMS_ChequeRegister")> Public ChequeID As Long                 ' Local Database Index
       <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PROMPT_PAYMENT_STATUS")> Public StatusID As Long                                                           ' Global Field
       <Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public EnteredByID As Long                                                       ' Global Field
       <Field(Sync:=True)> Public DateEntered As DateTime
       <Field(Sync:=True)> Public LastUpdated As DateTime
       <Field(Sync:=True, DependantClass:="ICS_Security.cls_User", GUIDLookup:=True, GUIDLookupTable:="User")> Public LastUserID As Long                                                        ' Global Field
       <Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_BankAccount", GUIDLookup:=True, GUIDLookupTable:="FMS_BankAccount")> Public BankAccountID As Long                                                   ' Global Field
       <Field(Sync:=True)> Public Amount As Double
       <Field(Sync:=True, GUIDLookup:=True, GUIDLookupTable:="PARAM", DependantClass:="Param.PAYMENT_TYPE")> Public PaymentMethodID As Long                                                    ' Global Field
       <Field(Sync:=True)> Public Notes As String = ""
       <Field(Sync:=True)> Public PaymentRef As String = ""                                        ' E.g. Cheque Number or Ref
       <Field(Sync:=True)> Public PaymentDate As DateTime
       <Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_GL_Calendar", GUIDLookup:=True, GUIDLookupTable:="FMS_GL_Calendar")> Public GLPeriodID As Long                                                  ' Global Field
       <Field(Sync:=True)> Public ReconciliatedFlag As Integer
       <Field(Sync:=True)> Public DistributedFlag As Integer
       <Field(Sync:=True)> Public DDEFT_BankAccountName As String = ""                             ' For Australia ACH File
       <Field(Sync:=True)> Public DDEFTBSB As String = ""                                          ' For Australia ACH File
       <Field(Sync:=True)> Public DDEFTAccountNo As String = ""                                    ' For Australia ACH File
       ''' <summary>
       ''' DBFieldName ties this field to the DDEFTLodgementReference column, whose spelling differs
       ''' from the field name; ABAFileCreatedFlag below is tied to ABA_FILE_CreatedFlag in the same
       ''' way.
       ''' </summary>
       <Field(Sync:=True, DBFieldName:="DDEFTLodgementReference")> Public DDEFTLodgmentReference As String = ""                      ' For Australia ACH File
       <Field(Sync:=True, DBFieldName:="ABA_FILE_CreatedFlag")> Public ABAFileCreatedFlag As YesNoType                                                      ' For Australia ACH File
       <Field(Sync:=True)> Public DoNotApplyTax As YesNoType = YesNoType.No                    ' Tax Setup - Do Not Add New Tax
       <Field(Sync:=True)> Public TaxID As String = ""                                             ' Tax Setup - NZ GST, UK VAT, PH VAT, AU ABN, US EIN
       <Field(Sync:=True)> Public CompBranch As String = ""                                        ' Tax Setup - Company Branch (used in Canada)
       <Field(Sync:=True, DependantClass:="DBStructure.cls_WMS_Warehouse", GUIDLookup:=True, GUIDLookupTable:="WMS_Warehouse")> Public WarehouseID As Long                                                     ' Global Field
       <Field(Sync:=False)> Public DepositID As Long                                               ' Local Field
       ''' <summary>
       ''' Lines and DistLines have no initializer and start as Nothing, which Clone checks before
       ''' copying them; the Lists below are created with the object.
       ''' </summary>
       <Field(Sync:=False)> Public Lines() As cls_FMS_PromptPaymentLine                            ' Array of Line Objects
       <Field(Sync:=False)> Public DistLines() As cls_FMS_PromptPaymentDist                        ' Array of Distribution Objects
       <Field(Sync:=False)> Public WithholdingTaxForm As New cls_FMS_WithholdingTaxForm
       <Field(Sync:=False)> Public WithholdingTax As New List(Of cls_FMS_WithholdingTax)
       <Field(Sync:=False)> Public Adjustments As New List(Of cls_PaymentAdjustments)
       <Field(Sync:=False)> Public _IsWithholdingTax As YesNoType = YesNoType.No
       <Field(Sync:=False)> Public _WasWithholdingTax As YesNoType = YesNoType.No
       <Field(Sync:=False)> Public _WithholdingTaxAmount As Decimal
       <Field(Sync:=False)> Public _AdjustmentsTotal As Decimal
       <Field(Sync:=False)> Public _AdjustmentsAdditional As Decimal
       <Field(Sync:=False)> Public _AdjustmentsNormal As Decimal
       <Field(Sync:=False)> Public _OrigPaymentDate As Date ' Used only for PP Details screen

       ''' <summary>
       ''' MemberwiseClone copies every field, so value fields are independent, but reference fields
       ''' stay shared until replaced below. Array Clone is shallow: the copy gets new Lines and
       ''' DistLines arrays holding the same element objects as the original's. WithholdingTax and
       ''' Adjustments are rebuilt from each element's own Clone. Address and WithholdingTaxForm are
       ''' not replaced and stay shared. On an exception, whatever clsLine holds is returned, which
       ''' may be the fresh New instance or a partly rebuilt copy.
       ''' </summary>
       Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_PromptPayment

           Dim clsLine As New cls_FMS_PromptPayment

           Try

               clsLine = MemberwiseClone()
               With clsLine

                   If IsNothing(Lines) = False Then .Lines = Lines.Clone
                   If IsNothing(DistLines) = False Then .DistLines = DistLines.Clone

                   .WithholdingTax = New List(Of cls_FMS_WithholdingTax)
                   For Each clsWHTax In WithholdingTax
                       .WithholdingTax.Add(clsWHTax.Clone(typConnection))
                   Next
                   .Adjustments = New List(Of cls_PaymentAdjustments)
                   For Each clsAdj In Adjustments
                       .Adjustments.Add(clsAdj.Clone(typConnection))
                   Next

               End With

           Catch myException As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    myException, _
                                                    MsgBoxStyle.Critical)
           End Try

           Return clsLine

       End Function

   End Class
