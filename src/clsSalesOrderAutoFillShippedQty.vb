Imports System.Windows.Forms

''' <summary>
''' Finds sets of pick bins whose AvailableQty adds up exactly to the quantity to ship.
''' </summary>
Public Class clsSalesOrderAutoFillShippedQty

    'Separated this class from frmSalesOrderEntry, for troubleshooting as it was failing in rare cases.
    Private _bGetFirstResultOnly As Boolean = False
    ''' <summary>
    ''' When True, the search stops at the first exact match.
    ''' </summary>
    Public Property GetFirstResultOnly() As Boolean
        Get
            Return _bGetFirstResultOnly
        End Get
        Set(ByVal value As Boolean)
            _bGetFirstResultOnly = value
        End Set
    End Property

    Public Function GetAutoFillDetail(ByVal decGivenNumber As Decimal, ByVal lstListOfNumbers As List(Of cls_PickBinDetail), ByVal typConnection As clsConnectionVars) As List(Of List(Of cls_PickBinDetail))
        Dim lstResult As New List(Of List(Of cls_PickBinDetail))
        Try
            Dim decAllNumbersSum As Decimal = 0
            For Each objNumber As cls_PickBinDetail In lstListOfNumbers
                decAllNumbersSum += objNumber.AvailableQty
            Next
            ''If given number is greater than all available numbers,then no need to try here..
            ''In case the Available quantity is zero and given number is not zero then return empty result.
            If decAllNumbersSum < decGivenNumber OrElse (decAllNumbersSum = 0 AndAlso decGivenNumber <> 0) Then
                ' Example: bins of 3 and 5 total 8, so a goal of 10 returns no result at once,
                ' without searching.
                Return lstResult
            End If

            FindNumber(lstResult, decGivenNumber, 0, New List(Of cls_PickBinDetail), lstListOfNumbers, 0, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return lstResult
    End Function

    ''' <summary>
    ''' Each branch works on copies of both lists, so sibling branches are unaffected. Depth is
    ''' bounded by the bin count because each level removes one bin. Each subset is found once,
    ''' in list order: with bins 2 and 3 and a goal of 5, only [2,3] is added.
    ''' </summary>
    Private Sub FindNumber(ByRef lstResult As List(Of List(Of cls_PickBinDetail)), ByVal decGoal As Decimal, ByVal decCurrentSum As Decimal, ByVal lstIncluded As List(Of cls_PickBinDetail), ByVal lstNotIncluded As List(Of cls_PickBinDetail), iStartIndex As Integer, ByVal typConnection As clsConnectionVars)
        'If getting first result only then return result,if present.
        For i As Integer = iStartIndex To lstNotIncluded.Count - 1
            Dim objNumber As cls_PickBinDetail = lstNotIncluded.Item(i)
            ' The search can grow exponentially with the bin count. This keeps the form
            ' responsive, and it also lets UI events run in the middle of a search.
            Application.DoEvents()
            ' Decimal equality is exact. A bin that would push the sum past the goal is skipped.
            If decCurrentSum + objNumber.AvailableQty = decGoal Then
                Dim lstTemp As New List(Of cls_PickBinDetail)
                lstTemp.AddRange(lstIncluded)
                lstTemp.Add(lstNotIncluded(i))
                lstResult.Add(lstTemp)

            ElseIf decCurrentSum + objNumber.AvailableQty < decGoal Then
                Dim lstIncludedTemp As New List(Of cls_PickBinDetail)
                lstIncludedTemp.AddRange(lstIncluded)
                lstIncludedTemp.Add(lstNotIncluded(i))

                Dim lstnotIncludedTemp As New List(Of cls_PickBinDetail)
                lstnotIncludedTemp.AddRange(lstNotIncluded)
                ' Removes the same object by reference, not a bin with an equal quantity.
                lstnotIncludedTemp.Remove(objNumber)
                ''increase start index
                iStartIndex += 1
                FindNumber(lstResult, decGoal, decCurrentSum + objNumber.AvailableQty, lstIncludedTemp, lstnotIncludedTemp, i, typConnection)
            End If
            ''In case of filter is applied,and needs single result then no need to consider further so simply return here.
            If _bGetFirstResultOnly AndAlso lstResult.Count > 0 Then
                Return
            End If

        Next
    End Sub
    Public Class cls_PickBinDetail
        Public Index As Integer
        Public AvailableQty As Decimal
    End Class

End Class
