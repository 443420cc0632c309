''' <summary>
''' Holds the in-memory shape of a batch pick job: the job owns a list of pick lines and a list of
''' finished-product rows, and each line owns its batch/bin allocations. Clone methods chain
''' downward from job to line to batch/bin, so a copied job's lines and allocations can be edited
''' without affecting the source. Finished-product rows and the _dtvOutstanding and _BatchCard
''' references are not copied and stay shared between source and copy. Each Clone that takes a
''' connection reports exceptions through its error handler and still returns the copy.
''' </summary>
Public Class cls_FML_BatchPickJob


    Public ID As Long
    Public PickNumber As String = ""
    Public BatchCardID As Long
    Public Notes As String = ""
    Public PickDate As Date
    Public EnteredByID As Long
    Public EnteredDate As Date
    Public LastUpdated As Date
    Public LastUserID As Long
    Public WarehouseID As Long
    Public StatusID As Long
    Public PickQty As Double
    Public OutstandingFlag As Integer = 1
    Public IssueNo As Integer  '***** V3.66.98.14
    Public IsReversalFlag As DBConnector.YesNoType = DBConnector.YesNoType.No   '*********** V3.66.70.23 Add Flag
    Public PickJobLines As New List(Of cls_FML_BatchPickJobLine)
    Public FinishedProducts As New List(Of cls_FML_BatchPickJobFinProd)   '20240122 ***

#Region " Not Normal Data Columns "
    '*** Not Normal Columns that's used for temp data /.

    Public _dtvOutstanding As DataView
    Public _BatchNumber As String = ""     '20240610 **** New Column
    Public _HasRefreshed As Boolean        '20240610 **** New Column
    Public _CreateNewJob As Boolean            '20240610 **** New Column
    Public _PendingJobID As Long               '20240610 **** New Column
    Public _ReservePackageNumbers As Boolean   '20240610 **** New Column
    Public _PackageNumbersReserved As Boolean   '20240916 **** New Column

    Public _BatchCard As cls_FML_BatchCard   ' ****** 20241024 V3.69.101.18 *** Added
#End Region

    ''' <summary>
    ''' MemberwiseClone copies every field, including list references. The two lists are then
    ''' replaced, but FinishedProducts receives the same item objects, so a change to a finished
    ''' product through either job shows in both. An exception in the loops leaves a partly filled
    ''' copy.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FML_BatchPickJob

        Dim clonedJob As cls_FML_BatchPickJob = Me.MemberwiseClone()

        Try
            ' A new list is required here, because after MemberwiseClone both jobs point at one
            ' list and adding to it would change the original.
            clonedJob.PickJobLines = New List(Of cls_FML_BatchPickJobLine)

            For Each pickJobLine In Me.PickJobLines
                clonedJob.PickJobLines.Add(pickJobLine.Clone(typConnection))
            Next

            clonedJob.FinishedProducts = New List(Of cls_FML_BatchPickJobFinProd)

            For Each finishedProduct In Me.FinishedProducts
                clonedJob.FinishedProducts.Add(finishedProduct)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return clonedJob

    End Function

End Class

Public Class cls_FML_BatchPickJobBatchBin

    Public ID As Long
    Public BatchPickJobID As Long
    Public BatchPickJobLineID As Long
    Public SerialBatch As String = ""
    Public GradeID As Long
    Public UseByDate As Date
    Public MfgDate As Date
    Public BinLocationID As Long
    Public Quantity As Double
    Public SOHQuantity As Double
    Public ProdWHBatchBinID As Long
    Public PendingQty As Double

#Region " Not Normal Data Columns "
    '*** Not Normal Columns that's used for temp data /.
    Public _ProductID As Long          ' ****** 020241009 **** Added ProductID
    Public _MixName As String = ""     ' ****** 20241024 V3.69.101.18 *** Added
#End Region

    ''' <summary>
    ''' A shallow copy suffices because every field is a value type or an immutable String.
    ''' </summary>
    Public Function Clone() As cls_FML_BatchPickJobBatchBin
        Return Me.MemberwiseClone()

    End Function
End Class

''' <summary>
''' Has no Clone, so cloned jobs share these instances with the original.
''' </summary>
Public Class cls_FML_BatchPickJobFinProd

    Public ID As Long
    Public BatchPickJobID As Long
    Public ProductID As Long
    Public ProdAltUOMID As Long
    Public PickQty As Double
    Public SOHPickQty As Double

End Class

Public Class cls_FML_BatchPickJobLine

    Public ID As Long
    Public LineNumber As String = ""
    Public BatchPickJobID As Long
    Public ProductID As Long
    Public ProductUOMID As Long
    Public MixName As String = ""
    Public Quantity As Double
    Public SOHQuantity As Double
    Public IsPackaging As Integer
    Public IsPrePack As Integer
    Public NeededQty As Double
    Public NeededSOHQty As Double
    Public PendingQty As Double
    Public BatchBinLines As New List(Of cls_FML_BatchPickJobBatchBin)

#Region " Not Normal Data Columns "
    '*** Not Normal Columns that's used for temp data /.
    Public _UOMConvQty As Decimal
    Public _ProductCode As String = ""
    Public _ProductDesc As String = ""
    Public _ProductNonInv As DBConnector.YesNoType = DBConnector.YesNoType.No
    Public _BinLocationID As Long
    Public _TraceabilityID As Long
#End Region

    ''' <summary>
    ''' Gives the copy a new list of cloned batch/bin entries. Every other field is a value type or
    ''' String, so the copy is independent of the original.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FML_BatchPickJobLine

        Dim clonedLine As cls_FML_BatchPickJobLine = Me.MemberwiseClone()

        Try
            clonedLine.BatchBinLines = New List(Of cls_FML_BatchPickJobBatchBin)

            For Each batchbin In Me.BatchBinLines
                clonedLine.BatchBinLines.Add(batchbin.Clone())
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return clonedLine

    End Function
End Class
