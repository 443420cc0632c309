Public Class cls_QA_QuestionSetLine
  '*TABLECODE**************************************************
  'Primary Key fields
  'Foreign Key fields
  'Non Key fields
  Public ID As Long
  ''' <summary>
  ''' Overwritten with the owning set's ID when the set's lines are saved.
  ''' </summary>
  Public QuestionSetID As Long
  Public LineNo As Integer
  Public QuestionID As Long
  '*END**TABLECODE*********************************************
End Class
