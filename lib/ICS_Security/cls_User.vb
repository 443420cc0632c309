''' <summary>A user of the suite: one row of the [User] table.</summary>
Public Class cls_User
    Public Username As String = ""
    Public Name As String = ""
    Public Password As String = ""
    Public Email As String = ""
    ''' <summary>The ID of the user's PURCHASE_ORDER_AUTH_LEVEL parameter (the spending limit).</summary>
    Public AuthorisationLevelID As Long
    Public DefaultWarehouseID As Long
    Public DefaultDepotID As Long
End Class

''' <summary>What clsUser.LoadUserDetail searches the [User] table on.</summary>
Public Enum SearchUser_Types
    ID = 1
End Enum

''' <summary>The search clsUser.LoadUserDetail makes: SearchKey looked up by SearchType.</summary>
Public Class cls_SearchUser_OptionTypes
    Public SearchKey As String = ""
    Public SearchType As SearchUser_Types = SearchUser_Types.ID
End Class
