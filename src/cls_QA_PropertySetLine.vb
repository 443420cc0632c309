' Holds one stored property set line. The underscore fields are filled from the joined
' master-property and category columns on load, and the insert and update SQL never write them.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports Pricing
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraReports.UI
Imports System.Xml.Serialization


Public Class cls_QA_PropertySetLine

    Public ID As Long
    Public PropertySetID As Long
    Public LineNo As Integer
    Public MasterPropertyID As Long
    Public DisplayOrder As Integer

    Public _Property As String
    Public _CategoryText As String
    Public _Description As String

#Region "Funcions"


#End Region


End Class
