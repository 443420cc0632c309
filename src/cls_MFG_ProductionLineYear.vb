''' <summary>
''' Holds one revision of a production line's year: its date range, number of periods, status and
''' parent year, plus the array of calendar periods in _Calendar. Clone returns a copy whose period
''' array is separate from the original's.
''' </summary>
Public Class cls_MFG_ProductionLineYear
      Public ID As Long
      Public Name As String = ""
      Public StartDate As Date
      Public EndDate As Date
      Public NoOfPeriods As Integer
      Public StatusID As Long
      Public LastUpdated As DateTime
      Public ParentYearID As Long
      Public ProductionLineID As Long
      Public RevisionNumber As Integer
      Public Active As Integer
      Public _EndDate_PreviousValue As Date
      Public _Calendar() As DBStructure.cls_MFG_ProductionLineCalendar
      Public _IsNewRevision As Boolean = False

      Public Function Clone(ByVal typConnection As clsConnectionVars) As DBStructure.cls_MFG_ProductionLineYear
          Dim typCopy As New DBStructure.cls_MFG_ProductionLineYear
          Try
              typCopy = MemberwiseClone()
              'now clone any arrays
              With typCopy
                  If IsNothing(_Calendar) = False Then
                      ' Array Clone is shallow, so the copied array holds the same calendar
                      ' objects, and their _Day arrays are not copied.
                      ._Calendar = _Calendar.Clone
                  End If
              End With
          Catch ex As Exception
              typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
          End Try
          Return typCopy
      End Function

  End Class
