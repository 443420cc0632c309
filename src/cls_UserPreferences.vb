Imports System.Runtime.CompilerServices

Public Class cls_UserPreferences

  Public ID As Long
  Public UserID As Long
  Public ColourString As String = ""
  Private _MenuHoverDelay As Integer
  ''' <summary>
  ''' Only a stored 0 with UseMenuHoverDelay Yes falls back to the system MENU_HOVER_DELAY option. A
  ''' non-numeric option gives 0 through Val.
  ''' </summary>
  Public Property MenuHoverDelay(ByVal typConnection As clsConnectionVars) As Integer
    Get
      If _MenuHoverDelay = 0 And UseMenuHoverDelay = DBConnector.YesNoType.Yes Then
        ' This user preference is currently set to 0 whereas there is a preference for it,
        'so we must pull it from there.
        Return Val(typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", ManageParameters.SearchParam_SortByTypes.Code, "MENU_HOVER_DELAY").Value)

      Else
        Return _MenuHoverDelay
      End If
    End Get
    Set(ByVal value As Integer)
      _MenuHoverDelay = value
    End Set
  End Property
  Public UseMenuHoverDelay As DBConnector.YesNoType = DBConnector.YesNoType.No

  ''' <summary>
  ''' Nothing until assigned.
  ''' </summary>
  Public UserPrinterPreferences As List(Of cls_UserPrinterPreferences)

End Class
