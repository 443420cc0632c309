' Holds one scale record as public fields; System.Drawing supplies the Image type for ScaleImage
' and _ScaleImage. Text fields start empty and Active starts as Yes.
Imports System.Drawing

Public Class cls_QA_Scale
  '*TABLECODE**************************************************
  'Primary Key fields
  'Foreign Key fields
  'Non Key fields
  Public ID As Long
  Public Code As String = ""
  Public Description As String = ""
  Public Model As String = ""
  Public Serial As String = ""
  Public WeightRangeMin As Double
  Public WeightRangeMax As Double
  Public Interval As Integer
  Public IntervalID As Long
  Public LastTestDate As Date
  Public NextTestDue As Date
  Public ScaleImage As Image
  Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
  Public DateCreated As Date
  Public LastUpdated As Date

  ''' <summary>
  ''' Nothing here sets this flag when either image field changes; it stays False until something
  ''' assigns it.
  ''' </summary>
  Public _ImageHasChanged As Boolean
  Public _ScaleImage As Image
  '*END**TABLECODE*********************************************
End Class
