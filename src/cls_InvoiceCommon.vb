''' <summary>
''' Defines the records for invoice lines, their sublines, invoice links and invoice info. The line
''' and subline classes inherit icsSync.cls_Sync. Their Table and Field attributes map them to the
''' FMS_InvoiceLines and FMS_InvoiceSublines tables and mark which fields take part in sync. Each
''' child's parent key is flagged for GUID lookup against its parent's table. A line keeps its
''' sublines in an array that is excluded from sync, so sublines sync as their own rows, linked back
''' by InvoiceLineID. Both synced classes have a Clone that uses the connection only to report
''' errors.
''' </summary>
<icsSync.cls_Sync.Table("FMS_InvoiceLines", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_FMS_InvoiceLines
	Inherits icsSync.cls_Sync
	''' <summary>
	''' Marked Sync:=False, so the sync layer skips it. Rows refer to their parents through
	''' GUID-looked-up keys such as InvoiceHeaderID instead.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
	''' <summary>
	''' Parent key to the invoice header. GUIDLookup with FMS_InvoiceHeader marks it for translation
	''' through that table, and DependantClass names the header class this line depends on.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_InvoiceHeader", GUIDLookup:=True, GUIDLookupTable:="FMS_InvoiceHeader")>
	Public InvoiceHeaderID As Long
	<icsSync.cls_Sync.Field(Sync:=True)> Public Qty As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public Amount As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public LineID As Long
	<icsSync.cls_Sync.Field(Sync:=True)> Public Notes As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField1 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField2 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField3 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField4 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField5 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField6 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField7 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField8 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField9 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField10 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField11 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField12 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField13 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField14 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField15 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField1 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField2 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField3 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField4 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField5 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField6 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField7 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField8 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField9 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField10 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public FlagField1 As Integer
	<icsSync.cls_Sync.Field(Sync:=True)> Public FlagField2 As Integer
	<icsSync.cls_Sync.Field(Sync:=True)> Public FlagField3 As Integer
	<icsSync.cls_Sync.Field(Sync:=True)> Public DateField1 As Date
	<icsSync.cls_Sync.Field(Sync:=True)> Public DateField2 As Date

	''' <summary>
	''' Not synced. Sublines are kept as separate rows that point back through their InvoiceLineID,
	''' and Nothing here means no sublines are loaded.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=False)> Public InvoiceSublines() As cls_FMS_InvoiceSublines

	''' <summary>
	''' MemberwiseClone copies every field. The subline array is then cloned, so the copy can add or
	''' drop entries without touching the original. Array.Clone is shallow, so both lines still
	''' share the same subline objects.
	''' </summary>
	Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceLines

		Dim cClone As New cls_FMS_InvoiceLines

		Try
			cClone = Me.MemberwiseClone

			With cClone

				If Not IsNothing(InvoiceSublines) Then

					.InvoiceSublines = InvoiceSublines.Clone

				End If

			End With

		Catch ex As Exception
			' After reporting, whatever cClone holds is returned. That is a blank new line if
			' MemberwiseClone failed, or a copy still sharing the original's array if the array
			' clone failed.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return cClone

	End Function

End Class


''' <summary>
''' Has no Table or Field attributes and does not inherit cls_Sync, so the sync attribute mapping
''' does not cover it.
''' </summary>
Public Class cls_FMS_InvoiceLink
	Public ID As Long
	Public InvoiceRunID As Long
	Public InvoiceID As Long
	Public ReferenceType As Long
	Public ReferenceID As Long

End Class

<icsSync.cls_Sync.Table("FMS_InvoiceSublines", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_FMS_InvoiceSublines
	Inherits icsSync.cls_Sync

	<icsSync.cls_Sync.Field(Sync:=False)> Public ID As Long
	''' <summary>
	''' Parent key to the owning invoice line, translated by GUID lookup against FMS_InvoiceLines
	''' the same way a line's InvoiceHeaderID is.
	''' </summary>
	<icsSync.cls_Sync.Field(Sync:=True, DependantClass:="DBStructure.cls_FMS_InvoiceLines", GUIDLookup:=True, GUIDLookupTable:="FMS_InvoiceLines")> Public InvoiceLineID As Long
	<icsSync.cls_Sync.Field(Sync:=True)> Public LineID As Long
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField1 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField2 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField3 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField4 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public TextField5 As String = ""
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField1 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField2 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField3 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField4 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField5 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField6 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public NumField7 As Double
	<icsSync.cls_Sync.Field(Sync:=True)> Public DocumentLineID As Double

	''' <summary>
	''' A plain MemberwiseClone is enough for the fields declared here, since they are all numbers
	''' or immutable strings.
	''' </summary>
	Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceSublines

		Dim cClone As New cls_FMS_InvoiceSublines

		Try

			cClone = Me.MemberwiseClone

		Catch ex As Exception
			' On failure the error is reported, and a blank new subline is returned rather than
			' Nothing.
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
		End Try

		Return cClone

	End Function

End Class


Public Class cls_InvoiceInfo
	Public ID As Long
	''' <summary>
	''' Defaults to No, so a consolidated invoice has to be requested explicitly.
	''' </summary>
	Public ConsolidateInv As DBConnector.YesNoType = DBConnector.YesNoType.No
	Public ConsignmentID() As Long	'Not sync
End Class
