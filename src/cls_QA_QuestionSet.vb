''' <summary>
''' Holds one question set record as public fields; Lines starts as an empty list, which
''' SaveQuestionSetLines writes out after deleting the set's stored lines, first stamping each line
''' with this ID.
''' </summary>
Public Class cls_QA_QuestionSet
  '*TABLECODE**************************************************
  'Primary Key fields
  'Foreign Key fields
  'Non Key fields
  Public ID As Long
  Public Code As String = ""
  Public Description As String = ""
  Public ReferenceTypeID As Long
  Public ExternalReference As Long
  Public EnteredByID As Long
  Public EnteredDate As Date
  Public LastUpdatedByID As Long
  Public LastUpdated As Date
  Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
  Public IsDefaultForType As Boolean = False
  Public Lines As List(Of cls_QA_QuestionSetLine) = New List(Of cls_QA_QuestionSetLine)
  '*END**TABLECODE*********************************************
End Class
