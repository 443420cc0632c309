' Finds every combination of the given numbers whose sum exactly equals a target, using
' depth-first recursion. The public function starts with an empty selection and a running sum of
' zero. The private routine adds each found combination to one shared result list.
Imports CommonLibrary
Public Class clsGetNumbersFromGivenSum


    Public Function GetNumbersFromGivenSum(ByVal decGivenNumber As Decimal, ByVal lstListOfNumbers As List(Of Decimal), ByVal typConnection As clsConnectionVars) As List(Of List(Of Decimal))

        Dim lstResult As New List(Of List(Of Decimal))
        Try
            RecursiveSolve(lstResult, decGivenNumber, 0, New List(Of Decimal), lstListOfNumbers, 0, typConnection)
        Catch ex As Exception
            ' Any exception is reported through the connection's handler, and the combinations
            ' found before it are still returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstResult

    End Function

    Private Sub RecursiveSolve(ByRef lstResult As List(Of List(Of Decimal)), ByVal decGoal As Decimal, ByVal decCurrentSum As Decimal, ByVal lstIncluded As List(Of Decimal), ByVal lstNotIncluded As List(Of Decimal), ByVal iStartIndex As Integer, ByVal typConnection As clsConnectionVars)
        ' For a goal of 5 and the list [2, 3, 5], the result is [2, 3] and [5]; 2 with 5 reaches 7
        ' and is dropped.
        For i As Integer = iStartIndex To lstNotIncluded.Count - 1
            Dim decCurrent As Decimal = lstNotIncluded(i)
            If decCurrentSum + decCurrent = decGoal Then
                Dim lstResultPart As New List(Of Decimal)
                lstResultPart.AddRange(lstIncluded)
                lstResultPart.Add(decCurrent)
                lstResult.Add(lstResultPart)
            ElseIf decCurrentSum + decCurrent < decGoal Then
                ' Only sums below the goal are extended. An overshooting number is skipped rather
                ' than ending the loop, so unsorted input is still searched fully.
                Dim lstNewCustomCaseList As New List(Of Decimal)
                lstNewCustomCaseList.AddRange(lstIncluded)
                lstNewCustomCaseList.Add(decCurrent)

                ' Fresh copies keep the caller's lists unchanged by deeper calls.
                Dim lstNewCase As New List(Of Decimal)
                lstNewCase.AddRange(lstNotIncluded)
                lstNewCase.Remove(decCurrent)
                ' With the current number removed, the numbers after it now start at index i.
                RecursiveSolve(lstResult, decGoal, decCurrentSum + decCurrent, lstNewCustomCaseList, lstNewCase, i, typConnection)
            End If
        Next
    End Sub
End Class
