' Holds one QA_MasterProperties row, as clsQAMasterProperties reads and writes it. Strings default
' to empty and Active defaults to Yes.
Imports DBConnector

Public Class cls_QA_MasterProperties
    Public ID As Long
    Public SectionText As String = ""
    Public SectionPID As Long
    Public CategoryText As String = ""
    Public CategoryPID As Long
    ''' <summary>
    ''' Property is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    Public [Property] As String = ""
    Public Description As String = ""
    Public ValueTypePID As Long
    Public ValueRequiredFlag As Integer
    Public ExampleTextValue As String = ""
    ''' <summary>
    ''' A Double, so values are written with the invariant culture when saved.
    ''' </summary>
    Public DisplayOrder As Double
    Public EnteredByID As Long
    Public EnteredDate As Date
    Public LastUserID As Long
    Public LastUpdated As Date
    Public Active As YesNoType = YesNoType.Yes
    Public UnitTypeID As Long
    Public ShortDesc As String = ""
End Class
