''' <summary>
''' Plain field holder with no logic. Each field keeps its type default (0 or the minimum Date)
''' until a caller sets it.
''' </summary>
Public Class cls_TMS_ConsignmentPlanning
	Public ID As Long
	Public ConsignmentID As Long
	Public StatusID As Long
	Public LocationReferenceTypeID As Long
	Public LocationReferenceID As Long
	Public InProposedFlag As Integer
	Public OutProposedFlag As Integer
	Public InActualFlag As Integer
	Public OutActualFlag As Integer
	Public LastMovementDate As Date
    Public CNItemLineID As Long
    Public ActualArrivalTime As Date

    '----- All tables create from pro come here -----
    '----- custom code comes here -----

    '************ Do not delete this comment block. Denotes start of custom code block *************
    '--- Add any custom properties here and remember to initialise them in Populate() if necessary
    Public _SQL_ConsignmentID As String
End Class
