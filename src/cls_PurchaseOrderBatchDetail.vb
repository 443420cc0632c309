' Describes one batch line of a purchase order line: ordered, received, confirmed and back-order
' quantities, batch dates, grade, bin and unit cost. Attributes from icsSync.cls_Sync mark the
' class with its table name and each field as synced or not. Synced ID fields also name the class
' and lookup table they relate to. Clone produces a copy whose answer list is independent of the
' original's.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Reflection

<icsSync.cls_Sync.Table("PurchaseOrderBatchDetail", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_PurchaseOrderBatchDetail
    Inherits icsSync.cls_Sync

    <icsSync.cls_Sync.Field([Sync]:=False)> Public ID As Long
    <icsSync.cls_Sync.Field([Sync]:=True, _
                            DependantClass:="DBStructure.cls_PurchaseOrder", _
                            GUIDLookup:=True, _
                            GUIDLookupTable:="PurchaseOrder", _
                            UseParentFilter:=True _
                            )> Public PurchaseOrderID As Long
    <icsSync.cls_Sync.Field([Sync]:=True, _
                            DependantClass:="DBStructure.cls_PurchaseOrderLine", _
                            GUIDLookup:=True, _
                            GUIDLookupTable:="PurchaseOrderLine" _
                            )> Public PurchaseOrderLineID As Long
    <icsSync.cls_Sync.Field([Sync]:=True)> Public QtyOrdered As Double
    <icsSync.cls_Sync.Field([Sync]:=True)> Public SOHQtyOrdered As Double
    <icsSync.cls_Sync.Field([Sync]:=True)> Public QtyReceived As Double
    <icsSync.cls_Sync.Field([Sync]:=True)> Public SOHQtyReceived As Double
    <icsSync.cls_Sync.Field([Sync]:=True)> Public SerialBatch As String = ""
    <icsSync.cls_Sync.Field([Sync]:=True)> Public UseByDate As Date

    <icsSync.cls_Sync.Field([Sync]:=True)> Public MfgDate As Date
    <icsSync.cls_Sync.Field([Sync]:=True, _
                                GUIDLookup:=True, _
                                GUIDLookupTable:="PARAM", _
                                DependantClass:="Param.PRODUCT_GRADE") _
                                > Public GradeID As Long
    ''' <summary>
    ''' NameOf builds the dependant class text from the real class name, giving
    ''' DBStructure.cls_WMS_BinLocation.
    ''' </summary>
    <icsSync.cls_Sync.Field([Sync]:=True, _
                            DependantClass:="DBStructure." & NameOf(cls_WMS_BinLocation), _
                            GUIDLookup:=True, _
                            GUIDLookupTable:="WMS_BinLocation" _
                            )> Public BinLocationID As Long
    <icsSync.cls_Sync.Field([Sync]:=True)> Public QtyBackOrder As Double
    <icsSync.cls_Sync.Field([Sync]:=True)> Public QtyConfirmed As Double
    <icsSync.cls_Sync.Field([Sync]:=True)> Public SOHQtyConfirmed As Double
    <icsSync.cls_Sync.Field([Sync]:=True)> Public UnitCost As Double
    <icsSync.cls_Sync.Field([Sync]:=True)> Public Notes As String = ""
    <icsSync.cls_Sync.Field([Sync]:=True)> Public PDAQtyReceived As Double

    <icsSync.cls_Sync.Field([Sync]:=False)> Public _OrigQtyReceived As Double
    <icsSync.cls_Sync.Field([Sync]:=False)> Public _OrigBatchLine As cls_PurchaseOrderBatchDetail '-- Used when passing updated order back to PDA
    <icsSync.cls_Sync.Field([Sync]:=False)> Public _COARequired As YesNoType = YesNoType.No
    <icsSync.cls_Sync.Field([Sync]:=False)> Public _MandQARelease As YesNoType = YesNoType.No
    ''' <summary>
    ''' This list is excluded from sync, and Clone rebuilds it rather than sharing it between
    ''' copies.
    ''' </summary>
    <icsSync.cls_Sync.Field([Sync]:=False)> Public PurchaseOrderAnswers As New List(Of cls_PurchaseOrderAnswer)

    ''' <summary>
    ''' MemberwiseClone copies every field, including those inherited from cls_Sync, so reference
    ''' fields such as _OrigBatchLine end up shared by both objects. The answer list is then
    ''' replaced with a new list of answer clones. Because each answer holds only numbers and
    ''' strings, editing answers on the copy leaves the original untouched.
    ''' </summary>
    Public Function Clone(typConnection As clsConnectionVars) As cls_PurchaseOrderBatchDetail

        Dim typNewBatch As cls_PurchaseOrderBatchDetail
        Try

            typNewBatch = CType(Me.MemberwiseClone, cls_PurchaseOrderBatchDetail)

            With PurchaseOrderAnswers.GetEnumerator

                typNewBatch.PurchaseOrderAnswers = New List(Of cls_PurchaseOrderAnswer)

                Do While .MoveNext
                    typNewBatch.PurchaseOrderAnswers.Add(.Current.Clone)
                Loop

            End With

        Catch ex As Exception
            ' After reporting, the method returns whatever was assigned so far, which is Nothing
            ' if MemberwiseClone itself failed.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typNewBatch

    End Function
End Class
