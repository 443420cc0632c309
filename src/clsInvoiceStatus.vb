''' <summary>
''' Maps each invoice status enum value to the ID of the matching INVOICE_STATUS parameter row. The
''' ID is looked up through the connection's parameter store on the first request for that status
''' and kept in shared fields afterwards, so later calls skip the lookup.
''' </summary>
Public Class clsInvoiceStatus

	''' <summary>
	''' There is one cache per status, and 0 means not yet looked up, so a lookup that itself yields
	''' 0 is repeated on every call.
	''' </summary>
	Private Shared _lInvoiceStatus_Cancel As Long
	Private Shared _lInvoiceStatus_Distributed As Long
	Private Shared _lInvoiceStatus_Entered As Long
	Private Shared _lInvoiceStatus_Update As Long
	Private Shared _lInvoiceStatus_Reserved As Long

	Public Shared ReadOnly Property InvoiceStatusID(eStatus As eInvoiceStatus, typConnection As clsConnectionVars) As Long
		Get
			Select Case eStatus
				Case eInvoiceStatus.Cancelled
					' The cached value is shared by every caller, so the connection passed on the
					' first request decides the ID for all later ones.
					If _lInvoiceStatus_Cancel = 0 Then _lInvoiceStatus_Cancel = CLng(typConnection.prmParameters.GetParamID("INVOICE_STATUS", SearchParam_Types.NumField1, eInvoiceStatus.Cancelled, SearchParam_SortByTypes.ID))
					Return _lInvoiceStatus_Cancel

				Case eInvoiceStatus.Distributed
					If _lInvoiceStatus_Distributed = 0 Then _lInvoiceStatus_Distributed = CLng(typConnection.prmParameters.GetParamID("INVOICE_STATUS", SearchParam_Types.NumField1, eInvoiceStatus.Distributed, SearchParam_SortByTypes.ID))
					Return _lInvoiceStatus_Distributed

				Case eInvoiceStatus.Entered
					If _lInvoiceStatus_Entered = 0 Then _lInvoiceStatus_Entered = CLng(typConnection.prmParameters.GetParamID("INVOICE_STATUS", SearchParam_Types.NumField1, eInvoiceStatus.Entered, SearchParam_SortByTypes.ID))
					Return _lInvoiceStatus_Entered

				Case eInvoiceStatus.Reserved
					If _lInvoiceStatus_Reserved = 0 Then _lInvoiceStatus_Reserved = CLng(typConnection.prmParameters.GetParamID("INVOICE_STATUS", SearchParam_Types.NumField1, eInvoiceStatus.Reserved, SearchParam_SortByTypes.ID))
					Return _lInvoiceStatus_Reserved

				Case eInvoiceStatus.Updated
					If _lInvoiceStatus_Update = 0 Then _lInvoiceStatus_Update = CLng(typConnection.prmParameters.GetParamID("INVOICE_STATUS", SearchParam_Types.NumField1, eInvoiceStatus.Updated, SearchParam_SortByTypes.ID))
					Return _lInvoiceStatus_Update

				Case Else
					' Nothing converts to 0 for a Long, so any other status yields 0.
					Return Nothing

			End Select
		End Get
	End Property

End Class
