' Builds the printable terms-and-conditions pages once and caches them in a shared array that the
' property loads on first use. The loader reads a print-setting row and its XML layout, takes page
' dimensions from the layout, and cuts the terms text into page-sized chunks with a wrap helper.
' Each chunk is HTML-encoded and placed into a fresh copy of the row's template. Page numbers are
' filled in only after the page count is known.
Imports System.Drawing
Imports System.Security
Imports System.Xml
Imports Print_Preview

Public Class clsTermsAndConditions

    ''' <summary>
    ''' Shared by all callers and connections: Nothing means not loaded yet, and an empty array
    ''' means loading ran but produced no pages.
    ''' </summary>
    Private Shared _sTermsAndConditions() As String

    Public Shared ReadOnly Property TermsAndConditionsPrintingPages(ByVal typConnection As clsConnectionVars) As String()
        Get

            ' Only the first call's connection is used, and later calls return the cached pages
            ' whatever connection they pass.
            If IsNothing(_sTermsAndConditions) = True Then
                LoadTermAndConditionsPrintPages(typConnection)
            End If

            Return _sTermsAndConditions

        End Get
    End Property

    Private Shared Sub LoadTermAndConditionsPrintPages(ByVal typConnection As clsConnectionVars)
        Try
            Dim sPrintResult As String = ""
            Dim tObject As SizeF = New SizeF()
            Dim sngRangeTextHeight As Single
            Dim nStart As Long = 1
            Dim nTextLen As Long = 1
            Dim sngRemainPageh As Single
            Dim dblRangeTextHeight As Double
            Dim fntTermsAndConditions As System.Drawing.Font
            Dim nLineHeight As Integer
            Dim bTermsContinueHere As Boolean = False
            Dim sTermsContinueHere As String = ""
            Dim nContLen As Integer
            Dim sngTermsHeight As Double
            Dim sngTermsWidth As Double
            Dim sPageText As String = ""
            Dim sCurrentTextLine As String = ""
            Dim dblOrgNewTermsWidth As Double
            Dim dblOrgNewTermsHeight As Double
            Dim assSetting As New cls_CRM_Notes
            Dim nOrderNo As Long = 0
            Dim sTitle As String = ""
            Dim sObjectNo As String = ""
            Dim tmpText As String = ""
            Dim sNewPrintForm As String
            Dim tblCompany As DataSet
            Dim hshResolveList As Hashtable = New Hashtable
            Dim tRect As RectangleF
            Dim nPos As Long = 1
            Dim nTermField As Integer = 0
            Dim sPrintingXml As String = ""
            Dim dsPrintSetting As DataSet = New DataSet()
            Dim Collection1 As Hashtable = New Hashtable
            Dim Collection2 As Hashtable = New Hashtable
            Dim PrintXMLDoc As New XmlDocument
            Dim objectNode As Xml.XmlNode
            Dim ObjectXml As String = ""
            Dim ObjectTitle As String = ""
            Dim BOBrokeruid As String = ""
            Dim BOCustomAddress As String = ""
            Dim sXmlFullDesc As String = ""
            Dim graph1 As DevExpress.XtraPrinting.BrickGraphics
            graph1 = New DevExpress.XtraPrinting.PrintingSystem().Graph
            graph1.PageUnit = GraphicsUnit.Millimeter
            fntTermsAndConditions = New System.Drawing.Font("Arial", 8, FontStyle.Regular)
            Dim sFullDesc As String = ""
            Dim BlankPages() As String = {}


            ' The empty array marks the cache as loaded, so a failed or empty load below is never
            ' retried and the property keeps returning zero pages.
            ReDim _sTermsAndConditions(-1)


            If clsPrinting.GetPrintingData("TermsAndConditions", dsPrintSetting, sPrintingXml, hshResolveList, typConnection, Collection1, 0) = False Then

                Exit Sub
            End If

            ' Only a non-empty result builds pages, while an empty or failed read leaves the empty
            ' array set above.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsPrintSetting)

                Case DBConnector.TrueFalseErrorType.False

                    sFullDesc = dsPrintSetting.Tables(0).Rows(0).Item("TextField5").ToString
                    ' Encoded so characters such as < or & in the title cannot break the XML
                    ' template it is inserted into.
                    sXmlFullDesc = System.Web.HttpUtility.HtmlEncode(dsPrintSetting.Tables(0).Rows(0).Item("Description").ToString)

                    PrintXMLDoc.LoadXml(sPrintingXml)

                    objectNode = PrintXMLDoc.SelectSingleNode("//REPORT/TERMSETTING")
                    If IsNothing(objectNode) = False Then
                        sngTermsHeight = Val(objectNode.Attributes.GetNamedItem("HEIGHT").Value)
                        sngTermsWidth = Val(objectNode.Attributes.GetNamedItem("WIDTH").Value)
                    End If
                    ' Val gives 0 for a missing or non-numeric attribute, so each dimension falls
                    ' back to 1000 high or 767 wide.
                    If sngTermsHeight = 0 Then
                        sngTermsHeight = 1000
                    End If

                    If sngTermsWidth = 0 Then
                        sngTermsWidth = 767
                    End If

                    ' nStart is a 1-based position for Mid, and empty terms text skips the loop
                    ' and yields no pages.
                    While nStart > 0 And nStart <= sFullDesc.Length
                        ' Grows the array by one slot, because the new upper bound equals the old
                        ' length.
                        ReDim Preserve BlankPages(BlankPages.Length)
                        dblOrgNewTermsHeight = sngTermsHeight
                        dblOrgNewTermsWidth = sngTermsWidth
                        ' The dimensions go in as Double copies and are copied back, so any change
                        ' the wrap call makes carries into the next page.
                        sPageText = PrintPreview_CommonFunction.GetWrapText(tObject, Mid(sFullDesc, nStart), dblOrgNewTermsWidth, dblOrgNewTermsHeight, graph1, fntTermsAndConditions, nTextLen)
                        sngTermsHeight = dblOrgNewTermsHeight
                        sngTermsWidth = dblOrgNewTermsWidth

                        sCurrentTextLine = sPageText
                        sCurrentTextLine = System.Web.HttpUtility.HtmlEncode(sCurrentTextLine)

                        ' For example, with 2500 characters and 1000 consumed per page, nStart
                        ' goes 1, 1001, 2001, 3001, giving three pages.
                        nStart = nStart + nTextLen

                        ' Reloads the untouched template from the row's first column for each
                        ' page, so every page starts with its placeholders intact.
                        sPrintingXml = dsPrintSetting.Tables(0).Rows(0).Item(0).ToString
                        sNewPrintForm = Replace(sPrintingXml, "%TITLE%", sXmlFullDesc)
                        sNewPrintForm = Replace(sNewPrintForm, "%DETAIL%", sCurrentTextLine)
                        BlankPages(BlankPages.Length - 1) = sNewPrintForm
                    End While
                    ' Runs after the loop because the total is only known then, so three pages
                    ' become "1 / 3", "2 / 3" and "3 / 3".
                    For i As Integer = 0 To BlankPages.Length - 1 Step 1
                        BlankPages(i) = BlankPages(i).Replace("%PageNo%", i + 1 & " / " & BlankPages.Length)
                    Next


                    ' The cache gets the pages only here, so an exception partway through the loop
                    ' leaves it empty.
                    _sTermsAndConditions = BlankPages
            End Select


        Catch eX As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, eX, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
