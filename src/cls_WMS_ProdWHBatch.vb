' Holds one product batch's warehouse quantities and descriptive data, and formats the batch for
' display. When _UseConcatDesc is False, ToString returns Serial_Batch alone; when it is True, it
' joins the batch, the use-by date, the manufacture date and the grade code, skipping each part
' that is unset. For example, batch B1 with both dates unset and grade A gives "B1,Grade:A".
Imports DBConnector
Public Class cls_WMS_ProdWHBatch

    Public ID As Long '////Int, Primary Key, Identity Column
    Public PrincipalID As Long '////Int
    Public WarehouseID As Long '////Int
    Public ProductID As Long '////Int
    Public Serial_Batch As String = "" '////NVarChar(50)
    Public GradeID As Long '////Int
    Public UseByDate As Date '////DateTime
    Public MfgDate As Date '////DateTime
    Public SOHQty As Double = 0 '////Float
    Public CommittedQty As Double = 0 '////Float
    Public OnOrderQty As Double = 0 '////Float
    Public InTransitQty As Double = 0 '////Float
    Public Active As YesNoType = YesNoType.Yes '////Int
    Public WIPQty As Double = 0 '////Float
    Public _GradeCode As String
    Public _GradeDescription As String
    ''' <summary>
    ''' Selects which ToString format is used.
    ''' </summary>
    Public _UseConcatDesc As Boolean

    Public Overrides Function ToString() As String
        Try
            If _UseConcatDesc Then
                Dim result As String = ""
                result = Serial_Batch

                ' Year 1 is the year of an unassigned Date, so only dates that have been set are
                ' shown.
                If UseByDate.Year > 1 Then
                    ' The comma is added only when text is already present, so the result never
                    ' starts with a separator.
                    If result <> "" Then
                        result &= ","
                    End If
                    result &= "UseBy:" & UseByDate.ToString("dd/MM/yyyy")
                End If

                If MfgDate.Year > 1 Then
                    If result <> "" Then
                        result &= ","
                    End If
                    result &= "Mfg:" & MfgDate.ToString("dd/MM/yyyy")
                End If

                ' In Visual Basic, a Nothing string compares equal to "", so an unset grade code
                ' is skipped as well.
                If _GradeCode <> "" Then
                    If result <> "" Then
                        result &= ","
                    End If
                    result &= "Grade:" & _GradeCode
                End If

                Return result

            Else
                Return Serial_Batch
            End If
        Catch ex As Exception

        End Try
        ' Reached only when an exception occurs, in which case the caller receives Nothing.
        Return Nothing
    End Function

End Class
