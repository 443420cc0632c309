' Looks up pick job status parameters and defines the data objects for manufacturing pick jobs.
' clsPickJobStatusVar loads the MFG_PICK_JOB_STATUS parameter list once into a shared DataView. It
' maps between a status enum stored in NumField1 and a parameter row ID, resetting the view's
' RowFilter on each call. A pick job holds a list of lines, each line holds its batch/bin records,
' and those records point back through PickJobID and PickJobLineID.
Imports ICS_Enums

Public Class clsPickJobStatusVar

    ''' <summary>
    ''' Shared by every caller and connection. It is loaded on first use, and nothing here reloads
    ''' it. Each lookup replaces its RowFilter, so the filter left on the view is the one from the
    ''' last call.
    ''' </summary>
    Private Shared _dtvView As DataView

    Private Shared Sub LoadData(ByVal typConnection As DBStructure.clsConnectionVars)
        Try

            _dtvView = typConnection.prmParameters.GetParamDataView("MFG_PICK_JOB_STATUS", True, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the view cannot be loaded or no row has NumField1 equal to eStatus. The name
    ''' of eField, from ToString, picks which column of the matching row is returned.
    ''' </summary>
    Public Shared Function GetValue(ByVal eStatus As DBStructure.eBatchPickJobStatus, ByVal typConnection As DBStructure.clsConnectionVars, Optional ByVal eField As ManageParameters.ReturnTypes = CType(6, ManageParameters.ReturnTypes)) As String
        GetValue = ""
        Try

            If _dtvView Is Nothing Then LoadData(typConnection)

            If _dtvView Is Nothing Then
                GetValue = ""
                Exit Function
            End If

            _dtvView.RowFilter = "NumField1 = " & eStatus

            If _dtvView.Count > 0 Then GetValue = _dtvView(0).Item(eField.ToString)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' The reverse of GetValue: it finds the row by its ID and returns that row's NumField1 as the
    ''' enum. It falls back to PickGenerated when the ID is unknown or the view fails to load.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lStatusID As Long, ByVal typConnection As DBStructure.clsConnectionVars) As eBatchPickJobStatus
        GetEnumValue = eBatchPickJobStatus.PickGenerated
        Try

            If _dtvView Is Nothing Then LoadData(typConnection)

            If _dtvView Is Nothing Then
                GetEnumValue = eBatchPickJobStatus.PickGenerated
                Exit Function
            End If

            _dtvView.RowFilter = "ID = " & lStatusID

            If _dtvView.Count > 0 Then GetEnumValue = _dtvView(0).Item("NumField1")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class

Public Class cls_MFG_PickJob

    Public ID As Long
    Public PickNumber As String = ""
    Public JobID As Long
    Public Notes As String = ""
    Public PickDate As Date
    Public EnteredByID As Long
    Public EnteredDate As Date
    Public LastUpdated As Date
    Public LastUserID As Long
    Public WarehouseID As Long
    Public StatusID As Long
    Public PickQty As Double
    ''' <summary>
    ''' New pick jobs start with OutstandingFlag set to Yes.
    ''' </summary>
    Public OutstandingFlag As DBConnector.YesNoType = DBConnector.YesNoType.Yes

    '----------------------------------------------------------------------
    'Code specific fields
    '----------------------------------------------------------------------
    Public _JobNumber As String = ""
    Public _HasRefreshed As Boolean
    Public _dtvOutstanding As DataView 'Outstanding FORM pick records
    ''' <summary>
    ''' Created with each instance, so a new pick job's line list is empty, never Nothing.
    ''' </summary>
    Public PickJobLines As New List(Of cls_MFG_PickJobLine)

End Class

Public Class cls_MFG_PickJobLine

    Public ID As Long
    Public PickJobID As Long
    Public LineNumber As String = ""
    Public ProductID As Long
    Public ProductUOMID As Long
    Public Quantity As Double
    Public SOHQuantity As Double

    '----------------------------------------------------------------------
    'Code specific fields
    '----------------------------------------------------------------------
    Public _UOMConvQty As Decimal
    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _ProductNonInv As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public _BinLocationID As Long
    ''' <summary>
    ''' Each entry points back to this line through PickJobLineID. The list starts empty for every
    ''' new line.
    ''' </summary>
    Public BatchBinLines As New List(Of cls_MFG_PickJobBatchBin)

End Class

Public Class cls_MFG_PickJobBatchBin

    Public ID As Long
    Public PickJobID As Long
    Public PickJobLineID As Long
    Public ProductID As Long
    Public SerialBatch As String = ""
    Public GradeID As Long
    Public UseByDate As Date
    Public MfgDate As Date
    Public BinLocationID As Long
    Public Quantity As Double
    Public SOHQuantity As Double
    Public ProdWHBatchBinID As Long

End Class
