' Reports whether any stock has been picked against a batch card by looking for a parts-used row
' with a positive picked quantity, and declares plain holder classes for capacity breaches, forced
' batch quantities and products to pick. The check returns a three-state result so callers can
' tell a database failure from a plain no.
Imports DBConnector.DBCommon
Imports CommonLibrary
Imports DBConnector
Imports System.Data.SqlClient
Imports CentralHandlerLibrary.clsMain
Imports ICS_Enums
Imports ICS_Security.SecurityConstants
Imports ManageParameters

Partial Public Class clsBatchCard
    Implements AdvancedTextBox.iGetDetails

    Public Delegate Sub BatchCardUpdatedEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)

    Public Shared Function HasBatchCardHadStockIssued(ByVal lBatchCardID As Long, ByVal typConnection As clsConnectionVars) As TrueFalseErrorType

        Try

            Dim szSQL As String = ""
            ' Only existence matters, so TOP 1 stops at the first matching row; rows whose picked
            ' quantity is zero do not count as issued.
            szSQL = "SELECT TOP 1 ID " &
                        "FROM FML_BatchCardPartsUsed " &
                        "WHERE BatchCardID = " & lBatchCardID & " AND PickedQty >0 "

            Dim dsPart As DataSet
            dsPart = typConnection.dbcConnector.GetDataSet(szSQL)
            ' The empty-test result is inverted: a non-empty dataset (False) means stock was
            ' issued, so True is returned, while an empty one returns False.
            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dsPart))
                Case TrueFalseErrorType.Error
                    ' A query failure is passed to the error handler before Error is returned.
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return TrueFalseErrorType.Error
                Case TrueFalseErrorType.False
                    Return TrueFalseErrorType.True
                Case Else
                    Return TrueFalseErrorType.False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    'Class to store information about capacity breaches during batching
    Public Class clsCapacityBreach
        ''' <summary>
        ''' Each breach record creates its own work-centre object, so its members can be set without
        ''' a separate assignment.
        ''' </summary>
        Public typFMWC As New cls_FML_FMWorkCentre
        Public ProductID As Long
        Public ProductUOMID As Long
        Public OrigQty, ScaledQty As Decimal
        Public BatchUOMID As Long
        Public BatchScaledQty As Decimal
        Public BatchMultiplier As Integer
        Public ErrorMessage As String
    End Class

    Public Class clsForceBatchQty
        Public ProductID As Long
        Public NewQTY As Decimal
    End Class

    Public Class cls_PickProduct

        Public ProductID As Long
        Public Quantity As Decimal
        Public SOHQuantity As Decimal
        Public ProdAltUOMID As Long
    End Class

End Class
