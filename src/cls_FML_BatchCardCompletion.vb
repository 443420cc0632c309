' Defines plain data holders for batch cards: print options, the batch card header, and the parts
' used, completions, containers, history entries, component lines, materials and procedure lines
' tied to it by BatchCardID. The header class gathers these child records through arrays and lists
' and embeds formula, procedure and work-centre objects. Only the completion and component-line
' classes have behaviour, a Clone method each. Both clone with MemberwiseClone and send any
' exception to the connection's error handler instead of throwing it.
Imports DBConnector

''' <summary>
''' Covers nine print sections, each with a Show flag and a NewPage flag; five of them also carry a
''' line count.
''' </summary>
Public Class cls_BatchCardPrintSettings
    Public BatchCardID As Long

    Public ShowStdIssue As Boolean
    Public StdIssueNewPage As Boolean
    Public ShowProcedure As Boolean
    Public ProcedureNewPage As Boolean
    Public ShowRawMaterial As Boolean
    Public RawMaterialNewPage As Boolean
    Public RawMaterialLines As Integer
    Public ShowDangerousGoods As Boolean
    Public DangerousGoodsNewPage As Boolean
    Public ShowProtectionCodes As Boolean
    Public ProtectionCodeNewPage As Boolean
    Public ShowSpecialComments As Boolean
    Public SpecialCommentsNewPage As Boolean
    Public SpecialCommentsLines As Integer
    Public ShowCleaningFiltering As Boolean
    Public CleaningFilteringNewPage As Boolean
    Public CleanFilterLines As Integer
    Public ShowDrummingSheet As Boolean
    Public DrummingSheetNewPage As Boolean
    Public DrummingLines As Integer
    Public ShowBatchBins As Boolean
    Public BatchBinsNewPage As Boolean
    Public BatchBinLines As Integer
End Class

''' <summary>
''' Each string field starts as an empty string, so callers can read it without a null check. Active
''' starts as Yes and MultipleProdFlag as No; every other YesNoType field takes the enum's default
''' value.
''' </summary>
Public Class cls_FML_BatchCard
    Public ID As Long
    Public BatchNumber As String = ""
    Public FormulaID As Long
    Public ProcedureID As Long
    Public FMWorkCentreID As Long
    Public EnteredDate As Date
    Public EnteredByID As Long
    Public ScheduledDate As Date
    Public ScheduledEndDate As Date
    Public Quantity As Double
    Public UOMID As Long
    Public Labelling As String = ""
    Public Packaging As String = ""
    Public Notes As String = ""
    Public Active As YesNoType = YesNoType.Yes
    Public LastUpdated As Date
    Public LastUserID As Long
    Public StartBatchTime As Date
    Public FinishBatchTime As Date
    Public Hours As Double
    Public OverheadHours As Double
    Public PercYield As Double
    Public ConformFlag As YesNoType
    Public QCSpecGravity As Double
    Public QCDateTested As Date
    Public StatusID As Long
    Public PrintVersion As Integer
    Public CompletedPrintFlag As Integer
    Public CompletionDate As Date
    Public TestedByID As Long
    Public ReviewedByID As Long
    Public IssuedDate As Date
    Public WarehouseID As Long
    Public MasterBatchID As Long
    Public QtyCompleted As Decimal
    Public ProductID As Long
    Public TotalLabourCost As Decimal
    Public TotalMaterialCost As Decimal
    Public TotalOverheadCost As Decimal
    Public TotalPackagingCost As Decimal
    Public FormulaQty As Decimal
    Public ParentBatchCardID As Long
    Public TopMostBatchCardID As Long
    Public ActivePickJobID As Long
    Public PickedQty As Double
    Public TargetAmount As Decimal
    Public TargetUOMID As Long
    Public MultipleProdFlag As YesNoType = YesNoType.No
    Public EstDueDate As Date

    Public FMWorkCentre As New cls_FML_FMWorkCentre

    ''' <summary>
    ''' These four arrays are declared without a size, so each is Nothing until code assigns one;
    ''' check for Nothing before reading the length.
    ''' </summary>
    Public BatchLines() As cls_FML_BatchCardLine
    Public BatchProcLines() As cls_FML_BatchCardProcLine
    Public BatchCardMaterials() As cls_FML_BatchCardMaterial
    Public CompletionLines() As cls_FML_BatchCardCompletion
    ''' <summary>
    ''' The three lists are created with the object, so they start empty rather than Nothing.
    ''' FinishedProducts is filled only for completions that produce more than one product, as its
    ''' own comment says.
    ''' </summary>
    Public CompletionPartsUsed As New List(Of cls_FML_BatchCardPartsUsed)
    Public FinishedProducts As New List(Of cls_FML_BatchCardProduct) 'Used to hold finished products for multiple product completions
    Public OverCompLogEntries As New List(Of cls_FML_BatchCardOverCompLog)

    ''' <summary>
    ''' Formula and Procedure are new empty instances, not Nothing, so a card that has not yet
    ''' loaded them still exposes default objects.
    ''' </summary>
    Public Formula As New cls_FML_Formula
    Public Procedure As New cls_FML_Procedure
    Public _CurrentPartsUsed As DataView

    Public _OldScheduledDate As Date
    Public _HasAcceptedChange As Boolean
    Public _IsCompletion As Boolean
    Public _IsPartialCompletion As Boolean
    Public _UpdateCosts As Boolean
    Public _CompletionRatio As Decimal
    Public _OldQtyCompleted As Decimal
    Public _OldQuantity As Decimal
    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _ProductShortDesc As String = ""
    Public _HazchemClass As String = ""
    Public _ProductGroupID As Long = 0
    Public _LastUOMID As Long = 0
    Public _ProdAltUOMID As Long = 0
    Public _UOMCode As String = ""

    Public _CreateSubBatches As Boolean
    Public _CreateAllLevels As Boolean
    Public _UseExistingStock As Boolean
    Public _dicProdWH As New Dictionary(Of Long, cls_WMS_ProdWH)

    Public _OrigBatchNumber As String = ""
    Public _HasChildren As Boolean
    Public _UpdateAllChildren As Boolean
    Public _ChildLevel As Integer
    Public _OrigStatusID As Long
    Public _IsReversal As Boolean

    ''' <summary>
    ''' Unlike the other string fields here, _TopMostMasterBatchNotes and _TopMostMasterBatchNumber
    ''' have no initializer, so they stay Nothing until assigned.
    ''' </summary>
    Public _TopMostMasterBatchID As Long
    Public _TopMostMasterBatchNotes As String
    Public _TopMostMasterBatchNumber As String

    Public _OrigWarehouseID As Long

    Public Orig_BatchProcLines() As cls_FML_BatchCardProcLine
End Class

''' <summary>
''' Each record ties a product's serial or batch, grade, dates and quantities to a batch card
''' through BatchCardID and to a mix through MixName.
''' </summary>
Public Class cls_FML_BatchCardPartsUsed
    Public ID As Long
    Public ProductID As Long
    Public SerialBatch As String = ""
    Public GradeID As Long
    Public UOMID As Long
    Public UseByDate As Date
    Public MfgDate As Date
    Public BatchCardID As Long
    Public MixName As String = ""
    Public UsedQty As Decimal
    Public PickedQty As Decimal
    Public IssueNo As Integer
    Public _AutoIssue As Boolean
    Public _ReOrgBatchUse As Boolean
End Class


''' <summary>
''' The fields up to PackageDetailImportID are the table fields, as the comment below marks; the
''' underscore members after it hold extra values, such as conversion quantities, codes and original
''' values.
''' </summary>
Public Class cls_FML_BatchCardCompletion
    Public ID As Long
    Public WarehouseID As Long
    Public WorkCentreID As Long
    Public ProductID As Long
    Public UOMID As Long
    Public EstimatedQty As Double
    Public ActualQty As Double
    Public BatchCardID As Long
    Public ShiftID As Long
    Public ProductCost As Double
    Public CompletionDate As Date
    Public IsReversed As YesNoType = YesNoType.No
    Public ReverseCompletionID As Long
    Public PackageNumberID As Long
    Public UseByDate As Date
    Public SerialBatch As String = ""
    Public GradeID As Long

    Public PackageDetailImportID As Long
    'End of table fields and start of extended fields

    Public CompletionParts As New List(Of cls_FML_BatchCardCompletePart)

    ''' <summary>
    ''' _BaseUOMConvQty holds the quantity in the product's base UOM. _SOHConvQty and _SOH_UOMID are
    ''' separate fields, so the two conversions are kept apart.
    ''' </summary>
    Public _SOHConvQty As Double
    Public _SOH_UOMID As Long
    Public _TraceabilityID As Long
    Public _NonSaleableItem As YesNoType
    Public _BaseUOMConvQty As Double 'Used to hold the quantity in the base UOM of the product
    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _WarehouseCode As String = ""
    Public _UOMCode As String = ""
    Public _OrigActualQty As Double
    Public _IsDeleted As Boolean

    'Package ID Related Information
    Public _PackageNo As String = ""
    Public _PackageBarcode As String = ""
    Public _OrigPackageNumberID As Long
    Public _OrigGradeID As Long
    Public _PackageID As Long
    Public _LineChanged As YesNoType = YesNoType.No

    ''' <summary>
    ''' Returns a copy whose scalar fields match this completion and whose CompletionParts list is a
    ''' separate list of cloned parts. Edits to the copy's parts therefore leave the original's
    ''' parts unchanged.
    ''' </summary>
    Function Clone(ByVal typConnection As clsConnectionVars) As cls_FML_BatchCardCompletion
        Dim rtnValue As New cls_FML_BatchCardCompletion

        Try
            ' MemberwiseClone copies references, so the copy would share this object's
            ' CompletionParts list. The next line replaces it to break that link.
            rtnValue = Me.MemberwiseClone
            rtnValue.CompletionParts = New List(Of cls_FML_BatchCardCompletePart)
            ' Each part is copied through its own Clone. For example, with 3 parts, the copy ends
            ' with 3 new part objects in the same order; with no parts, it ends with an empty
            ' list.
            For I As Integer = 0 To Me.CompletionParts.Count - 1
                rtnValue.CompletionParts.Add(CompletionParts(I).Clone)
            Next
        Catch ex As Exception
            ' The exception is handled here and not rethrown. If a part's Clone fails partway, the
            ' copy is still returned, holding only the parts added before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return rtnValue
    End Function
End Class

Public Class cls_FML_BatchCardContainer
    Public ID As Long
    Public BatchCardID As Long
    Public ContainerID As Long
    Public Qty As Integer
    Public QtyCompleted As Integer
    Public Notes As String = ""

    Public _ContainerCode As String = ""
End Class

''' <summary>
''' ActionType is a plain integer code. The shown code gives its values no meaning.
''' </summary>
Public Class cls_FML_BatchCardHistory
    Public ID As Long
    Public LogWhen As Date
    Public ActionType As Integer
    Public UserID As Long
    Public BatchCardID As Long
End Class

''' <summary>
''' The SOH-prefixed quantities sit beside the standard and actual quantities in the line's own UOM,
''' and _SOH_UOMID and _Storage_UOMID are kept as separate UOM references.
''' </summary>
Public Class cls_FML_BatchCardLine
    Public ID As Long
    Public BatchCardID As Long
    Public ProductID As Long
    Public StdQuantity As Double
    Public UOMID As Long
    Public ActualQuantity As Double
    Public Notes As String = ""
    Public SOHStdQuantity As Double
    Public SOHActualQty As Double
    Public ProductCost As Double
    Public SOHStdQtyCompleted As Double
    Public IsPackaging As YesNoType = YesNoType.No
    Public IsPrePack As YesNoType = YesNoType.No
    Public MixName As String = ""
    Public Wastage As Decimal
    Public TargetAmount As Decimal
    Public TargetUOMID As Long

    Public _NonInventory As YesNoType = YesNoType.No
    Public _SOHConvQty As Decimal

    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _UOMCode As String = ""
    Public _UOMDesc As String = ""
    Public _PackGroupDesc As String = ""
    Public _DGClassDesc As String = ""
    Public _UNIDNumber As String = ""
    Public _EPGNumber As String = ""
    Public _HazChem As String = ""
    Public _ProductShortDesc As String = ""
    Public _SOH_UOMID As Long
    Public _Storage_UOMID As Long

    ''' <summary>
    ''' Shallow copy only: this class holds only value fields and strings, so the copy's fields can
    ''' be changed without affecting the original. Strings are immutable, so sharing them is
    ''' harmless.
    ''' </summary>
    Function Clone(ByVal typConnection As clsConnectionVars) As cls_FML_BatchCardLine
        Dim rtnValue As cls_FML_BatchCardLine = Nothing

        Try
            rtnValue = Me.MemberwiseClone
        Catch ex As Exception
            ' rtnValue starts as Nothing, so if the clone fails, the caller receives Nothing after
            ' the handler runs.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return rtnValue
    End Function
End Class

''' <summary>
''' LineType is an integer code. Wastage and the traceability ID appear here only as underscore
''' members, not beside the quantity fields.
''' </summary>
Public Class cls_FML_BatchCardMaterial
    Public ID As Long
    Public ProductID As Long
    Public Quantity As Double
    Public UOMID As Long
    Public BatchCardID As Long
    Public LineType As Integer
    Public Notes As String = ""
    Public SOHQuantity As Double
    Public ProductCost As Double

    Public _NonInventory As YesNoType = YesNoType.No
    Public _Wastage As Decimal
    Public _TraceabilityID As Long
    Public _SOHConvQty As Decimal

    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _UOMCode As String = ""
    Public _UOMDesc As String = ""
    Public _PackGroupDesc As String = ""
    Public _DGClassDesc As String = ""
    Public _UNIDNumber As String = ""
    Public _EPGNumber As String = ""
    Public _HazChem As String = ""
    Public _ProductShortDesc As String = ""
End Class

''' <summary>
''' LineNumber orders the lines within a card. Only the underscore members hold the display text,
''' reference code and description, heading flag, issue number and version number.
''' </summary>
Public Class cls_FML_BatchCardProcLine
    Public ID As Long
    Public LineNumber As Integer
    Public LineTypeID As Long
    Public ProductID As Long
    Public CommentID As Long
    Public Description As String = ""
    Public Quantity As Double
    Public BatchCardID As Long
    Public BlockText As String = ""

    Public _ReferenceCode As String = ""
    Public _ReferenceDesc As String = ""
    Public _DisplayBlockText As String = ""
    Public _IsHeadingLine As Boolean
    Public _IssueNo As Integer
    Public _VersionNo As Integer
End Class
