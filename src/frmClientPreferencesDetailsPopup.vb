''' <summary>
''' Shows the details of one client preference, as frmClientPreferences builds them, for reading.
''' </summary>
Public Class frmClientPreferencesDetailsPopup
End Class
