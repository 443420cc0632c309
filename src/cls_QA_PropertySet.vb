' Holds one property set's header fields and its Lines list, which
' clsQA_PropertySetLine.LoadPropertySetLines refills and SavePropertySetLines writes back.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports Pricing
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraReports.UI
Imports System.Xml.Serialization


Public Class cls_QA_PropertySet

    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""

    Public LastUserID As Long
    Public LastUpdated As Date
    Public EnteredByID As Long
    Public EnteredDate As Date

    Public Active As YesNoType = YesNoType.Yes
    ''' <summary>
    ''' Lines starts as an empty list, so callers can count and loop over it without a null check.
    ''' </summary>
    Public Lines As New List(Of cls_QA_PropertySetLine)

#Region "Functions"

#End Region

End Class
