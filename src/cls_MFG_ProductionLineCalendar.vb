''' <summary>
''' Holds one period of a production line year: its date range, names, status, and default daily
''' quantity and stages, plus an optional array of day records. Clone returns a copy with its own
''' day array.
''' </summary>
Public Class cls_MFG_ProductionLineCalendar
      Public ID As Long
      Public ProductionLineYearID As Long
      Public PeriodCode As String = ""    ' because SageConnect passes in the Position in terms of Period eg 1st period
      Public PeriodStartDate As Date
      Public PeriodEndDate As Date
      Public PeriodName As String = ""
      Public PeriodShortName As String = ""
      Public PeriodStatusID As Long  ' As per key field in Parameters
      Public DefaultDailyQty As Decimal = 0
      Public DefaultDailyStages As Integer = 0
      Public _PeriodEndDate_PreviousValue As Date
      Public _Day() As DBStructure.cls_MFG_ProductionLineDay

      Public Function Clone(ByVal typConnection As clsConnectionVars) As DBStructure.cls_MFG_ProductionLineCalendar
          Dim typCopy As New DBStructure.cls_MFG_ProductionLineCalendar
          Try
              ' MemberwiseClone copies every field; the _Day array is then cloned, so the copy
              ' gets its own array, but both arrays point at the same day objects. If cloning
              ' throws, the new default instance created above is returned.
              typCopy = MemberwiseClone()
              'now clone any arrays
              With typCopy
                  If IsNothing(_Day) = False Then
                      ._Day = _Day.Clone
                  End If
              End With
          Catch ex As Exception
              typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
          End Try
          Return typCopy
      End Function
  End Class
