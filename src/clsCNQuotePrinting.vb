' Produces a consignment quote in one of two ways: PrintQuote hands the consignment ID to the
' clsICSForms report engine, while Print builds the page itself. Print loads the
' "ConsignmentQuote" template and a DataSet through clsPrinting.GetPrintingData. It then fills
' %...% placeholders by plain string replacement: company details, weight and cubic totals, header
' fields from the first consignment row, up to twelve goods lines and up to nine extra-charge
' lines. The finished page is numbered and followed by the terms-and-conditions pages, and the
' whole array goes to the print preview. Both methods pass exceptions to the connection's error
' handler.
Option Explicit On
Imports Microsoft.VisualBasic
Imports CentralHandlerLibrary.Handler
Imports DBConnector.clsExtendedSqlConnection
Imports Print_Preview
Imports CommonLibrary

Public Class clsCNQuotePrinting


    '=============
    ' Private Vars
    '=============
    Private _dtsPrintingFormat As DataSet


    ''' <summary>
    ''' Uses the Consignment_Quote report item. The consignment ID is set both as the named
    ''' "ConsignmentID" criterion and as a legacy argument before Print is called.
    ''' </summary>
    Public Shared Sub PrintQuote(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars)
        Dim icsforms As clsICSForms = Nothing
        Try
            icsforms = New clsICSForms(typConnection, DBStructure.enumICSFormsReportItem.Consignment_Quote)
            icsforms.Criteria("ConsignmentID") = lConsignmentID
            icsforms.SetLegacyArguments(lConsignmentID)
            icsforms.Print()
        Catch ex As Exception
            ' An exception at any step, including in the constructor, ends up here. The Finally
            ' block still runs afterwards.
            typConnection.chlHandler.Err_Handler _
            (System.Reflection.MethodBase.GetCurrentMethod.Name, ex _
            )
        Finally
            ' icsforms stays Nothing if the constructor threw, so Dispose runs only when an
            ' instance was actually created.
            If icsforms IsNot Nothing Then
                icsforms.Dispose()
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Returns True only after the preview call completes. An early Exit Function, or an exception
    ''' that goes to the handler, leaves the default result of False.
    ''' </summary>
    Public Shared Function Print(ByVal lConsignmentID As Long, _
                                  ByVal typConnection As clsConnectionVars _
                                  ) As Boolean
        Try
            Dim prtDoc As New Print_Preview.PrintPreview(False)
            Dim dtsPrintData As New DataSet
            Dim sPrintingFormat As String = ""
            '========================================
            Dim hshParams As New Hashtable
            '========================================
            Dim hshAssocArrayList As New Hashtable
            '========================================
            Dim strSections() As String
            ' Holds the template text while it is filled in. Each Replace call returns a new
            ' string that is assigned back here.
            Dim strFullPage As String = ""

            Dim iIndex As Integer
            ' The 1-based slot number used in placeholder names. For example, iIndex 0 targets
            ' %Reference1% and iIndex 11 targets %Reference12%.
            Dim lngCountTotal As Integer = 0
            ' These are working values for the per-unit price of each goods line. They are reused
            ' on every pass of the loop.
            Dim decCountLineItem As Decimal = 0
            Dim decPriceUnitLineTotal As Decimal = 0
            '=========================================================
            ReDim strSections(-1)

            ' This key is the query parameter handed to GetPrintingData, so the fetched rows
            ' belong to this consignment.
            hshParams("%cnquoteid%") = lConsignmentID
            ' A False result means no data or template is available. The function then leaves and
            ' returns False.
            If clsPrinting.GetPrintingData("ConsignmentQuote", _
                                               dtsPrintData, _
                                               sPrintingFormat, _
                                               hshAssocArrayList, typConnection, _
                                               hshParams) = False Then

                Exit Function
            End If

            ' Unless it is Nothing, dtsPrintData remains the DataSet created above, so the With
            ' block normally runs. If it were Nothing, strSections would stay empty and only the
            ' terms pages would be previewed.
            If Not IsNothing(dtsPrintData) Then
                With dtsPrintData

                    '==============
                    'dim data table
                    '==============
                    Dim dtsLinesTotal As DataTable
                    Dim dtsConsignment As DataTable
                    Dim dtsCompanyInfo As DataTable
                    Dim dtsExtraCharges As DataTable

                    ' An empty DataSet gives no quote; the function returns False.
                    If .Tables.Count < 1 Then
                        Exit Function
                    End If

                    ' Every placeholder below is replaced in this copy, so the order of the blocks
                    ' does not change the result.
                    strFullPage = sPrintingFormat
                    '=============================
                    'dtsCompanyInfo (Company Info)
                    '=============================
                    dtsCompanyInfo = .Tables("CompanyInfo")


                    ' Text values are HTML-encoded so characters such as < or & cannot break the
                    ' template markup. Row 0 must exist; otherwise the exception goes to the outer
                    ' handler and False is returned.
                    strFullPage = strFullPage.Replace("%CompanyInfo.CompanyInformation%", Web.HttpUtility.HtmlEncode(dtsCompanyInfo.Rows(0)("CompanyInformation").ToString))
                    strFullPage = strFullPage.Replace("%CompanyInfo.ABN%", Web.HttpUtility.HtmlEncode(dtsCompanyInfo.Rows(0)("Company_ABN").ToString))

                    dtsCompanyInfo = Nothing

                    '=================================
                    'dtsLinesTotal (Totals for Weight)
                    '=================================
                    dtsLinesTotal = .Tables("LinesTotal")

                    ' Val turns the column text into a number, treating empty or non-numeric text
                    ' as 0, before it is formatted with the "Decimal" format name.
                    strFullPage = strFullPage.Replace("%LinesTotal.TotalWeight%", typConnection.mlpProcessor.FormatNumber(Val(dtsLinesTotal.Rows(0)("TotalWeight").ToString), "Decimal"))
                    strFullPage = strFullPage.Replace("%LinesTotal.TotalCubic%", typConnection.mlpProcessor.FormatNumber(Val(dtsLinesTotal.Rows(0)("TotalCubic").ToString), "Decimal"))

                    ' This only drops the local reference; the table stays in the DataSet.
                    dtsLinesTotal = Nothing

                    '============================
                    'dtsConsignment (Consignment)
                    '============================
                    dtsConsignment = .Tables(0)

                    '=========
                    ' HEADER
                    '=========
                    If dtsConsignment.Rows.Count > 0 Then
                        ' Header fields are always taken from the first row of Tables(0), the same
                        ' table whose rows also supply the goods lines below.
                        strFullPage = strFullPage.Replace("%Consignment_Number%", Web.HttpUtility.HtmlEncode(dtsConsignment.Rows(0).Item("Consignment_Number").ToString))
                        strFullPage = strFullPage.Replace("%Consignment_Date%", typConnection.mlpProcessor.FormatDate(dtsConsignment.Rows(0).Item("Consignment_Date"), "Date_Short"))
                        ' If the Consignment_Reference column is absent, the exception is
                        ' swallowed and %Consignment_Reference% is left in the page as it stands.
                        Try
                            strFullPage = strFullPage.Replace("%Consignment_Reference%", Web.HttpUtility.HtmlEncode(dtsConsignment.Rows(0).Item("Consignment_Reference").ToString))
                        Catch ex As Exception

                        End Try

                        strFullPage = strFullPage.Replace("%HeaderChargeTo%", Web.HttpUtility.HtmlEncode(dtsConsignment.Rows(0)("HeaderChargeTo").ToString))

                        strFullPage = strFullPage.Replace("%Instructions%", Web.HttpUtility.HtmlEncode(dtsConsignment.Rows(0).Item("Instructions").ToString))

                        strFullPage = strFullPage.Replace("%HeaderSender%", Web.HttpUtility.HtmlEncode(dtsConsignment.Rows(0)("HeaderSender").ToString))
                        strFullPage = strFullPage.Replace("%HeaderReceiver%", Web.HttpUtility.HtmlEncode(dtsConsignment.Rows(0)("HeaderReceiver").ToString))

                        strFullPage = strFullPage.Replace("%Consignment.SalesmanName%", Web.HttpUtility.HtmlEncode(dtsConsignment.Rows(0)("SalesmanName").ToString))

                        ' The money totals use the "Currency" format, unlike the measurement
                        ' fields, which use "Decimal".
                        strFullPage = strFullPage.Replace("%Consignment.SubTotal%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(0)("Subtotal").ToString), "Currency"))
                        strFullPage = strFullPage.Replace("%Consignment.ExtraCharges%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(0)("ExtraCharges").ToString), "Currency"))
                        strFullPage = strFullPage.Replace("%Consignment.Tax%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(0)("Tax").ToString), "Currency"))
                        strFullPage = strFullPage.Replace("%Consignment.Total%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(0)("Total").ToString), "Currency"))

                    End If
                    '===========
                    ' GOODS 
                    '===========
                    ' Fill up to 12 goods lines, clearing the unused ones.

                    For iIndex = 0 To 11
                        ' The template has fixed placeholders for twelve goods lines. Rows beyond
                        ' the twelfth are not printed.
                        lngCountTotal = iIndex + 1

                        ' With three rows, slots 4 to 12 fall in this branch and their
                        ' placeholders are blanked, so no raw %...% text is left on the page.
                        If iIndex > dtsConsignment.Rows.Count - 1 Then

                            strFullPage = strFullPage.Replace("%Reference" & lngCountTotal & "%", "")
                            strFullPage = strFullPage.Replace("%Items" & lngCountTotal & "%", "")
                            strFullPage = strFullPage.Replace("%Pallets" & lngCountTotal & "%", "")
                            strFullPage = strFullPage.Replace("%Commodity" & lngCountTotal & "%", "")
                            strFullPage = strFullPage.Replace("%Description" & lngCountTotal & "%", "")
                            strFullPage = strFullPage.Replace("%Consignment.Weight" & lngCountTotal & "%", "")
                            strFullPage = strFullPage.Replace("%Consignment.Height" & lngCountTotal & "%", "")
                            strFullPage = strFullPage.Replace("%Consignment.Width" & lngCountTotal & "%", "")
                            strFullPage = strFullPage.Replace("%Consignment.Length" & lngCountTotal & "%", "")
                            strFullPage = strFullPage.Replace("%Consignment.Cubic" & lngCountTotal & "%", "")
                            strFullPage = strFullPage.Replace("%Consignment.Price" & lngCountTotal & "%", "")
                            strFullPage = strFullPage.Replace("%Consignment.LineTotal" & lngCountTotal & "%", "")

                        Else

                            ' Each row of Tables(0) supplies one goods line. Row iIndex fills the
                            ' placeholders numbered lngCountTotal.
                            strFullPage = strFullPage.Replace("%Reference" & lngCountTotal & "%", Web.HttpUtility.HtmlEncode(dtsConsignment.Rows(iIndex)("Reference").ToString))

                            strFullPage = strFullPage.Replace("%Items" & lngCountTotal & "%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(iIndex)("Items").ToString), "Decimal"))

                            strFullPage = strFullPage.Replace("%Pallets" & lngCountTotal & "%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(iIndex)("Pallets").ToString), "Decimal"))

                            strFullPage = strFullPage.Replace("%Commodity" & lngCountTotal & "%", Web.HttpUtility.HtmlEncode(dtsConsignment.Rows(iIndex)("CommodityCode").ToString))

                            strFullPage = strFullPage.Replace("%Description" & lngCountTotal & "%", Web.HttpUtility.HtmlEncode(dtsConsignment.Rows(iIndex)("Description").ToString))

                            strFullPage = strFullPage.Replace("%Consignment.Weight" & lngCountTotal & "%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(iIndex)("Weight").ToString), "Decimal"))

                            strFullPage = strFullPage.Replace("%Consignment.Height" & lngCountTotal & "%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(iIndex)("Height").ToString), "Decimal"))

                            strFullPage = strFullPage.Replace("%Consignment.Width" & lngCountTotal & "%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(iIndex)("Width").ToString), "Decimal"))

                            strFullPage = strFullPage.Replace("%Consignment.Length" & lngCountTotal & "%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(iIndex)("Length").ToString), "Decimal"))

                            strFullPage = strFullPage.Replace("%Consignment.Cubic" & lngCountTotal & "%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(iIndex)("Cubic").ToString), "Decimal"))

                            'CALULATE PRICE PER UNIT
                            strFullPage = strFullPage.Replace("%Consignment.LineTotal" & lngCountTotal & "%", typConnection.mlpProcessor.FormatNumber(Val(dtsConsignment.Rows(iIndex)("LineTotal").ToString), "Currency"))
                            Try
                                ' The per-unit price is LineTotal divided by Items. For example, a
                                ' LineTotal of 100 and 3 items gives 33.333…, which rounds to
                                ' 33.33.
                                decCountLineItem = CDec(dtsConsignment.Rows(iIndex)("Items").ToString)
                                decPriceUnitLineTotal = CDec(dtsConsignment.Rows(iIndex)("LineTotal").ToString)
                                ' When Items is 0, no division is done, so the printed unit price
                                ' equals the whole line total.
                                If decCountLineItem <> 0 Then
                                    decPriceUnitLineTotal = decPriceUnitLineTotal / decCountLineItem
                                End If
                                ' Math.Round on a Decimal rounds half to even by default, so 2.345
                                ' becomes 2.34.
                                decPriceUnitLineTotal = Math.Round(decPriceUnitLineTotal, 2)
                            Catch ex As Exception
                                ' If either value cannot be converted, for example when it is
                                ' empty text, the Decimal becomes 0 and the price prints as zero.
                                decPriceUnitLineTotal = Nothing
                            End Try

                            strFullPage = strFullPage.Replace("%Consignment.Price" & lngCountTotal & "%", typConnection.mlpProcessor.FormatNumber(Val(decPriceUnitLineTotal.ToString), "Currency"))


                        End If

                    Next iIndex

                    dtsConsignment = Nothing

                    '===============
                    ' Extra Charges
                    '===============
                    dtsExtraCharges = .Tables("ExtraCharges")

                    ' Nine extra-charge slots are filled the same way as the goods lines. Unused
                    ' slots are blanked, and rows past the ninth are ignored.
                    For iIndex = 0 To 8
                        lngCountTotal = iIndex + 1
                        '-----------------------------------------------------
                        If iIndex > dtsExtraCharges.Rows.Count - 1 Then
                            '-----------------------------------------------------------------------------------
                            strFullPage = strFullPage.Replace("%ExtraCharges.Description" & lngCountTotal & "%", "")
                            ' Both placeholders of an unused slot are cleared together, so no
                            ' half-filled line is shown.
                            strFullPage = strFullPage.Replace("%ExtraCharges.Total" & lngCountTotal & "%", "")
                            '-----------------------------------------------------------------------------------
                        Else
                            '-----------------------------------------------------------------------------------
                            strFullPage = strFullPage.Replace("%ExtraCharges.Description" & lngCountTotal & "%", Web.HttpUtility.HtmlEncode(dtsExtraCharges.Rows(iIndex)("Description").ToString))
                            strFullPage = strFullPage.Replace("%ExtraCharges.Total" & lngCountTotal & "%", typConnection.mlpProcessor.FormatNumber(Val(dtsExtraCharges.Rows(iIndex)("Total").ToString), "Currency"))

                        End If

                    Next iIndex

                    ' Only the local reference is released; the DataSet still owns the table.
                    dtsExtraCharges = Nothing

                    ' This grows the array by one. strSections starts with no elements (ReDim to
                    ' -1), so after this line the filled page is element 0.
                    ReDim Preserve strSections(strSections.Length)
                    strSections(strSections.Length - 1) = strFullPage
                End With
            End If
            ' Page numbers are written before the terms pages are appended, so the count covers
            ' only the quote pages. With one quote section the result is "1 / 1".
            For iIndex = 0 To strSections.Length - 1
                strSections(iIndex) = strSections(iIndex).Replace("%PageNo%", iIndex + 1 & " / " & strSections.Length)
            Next
            ' The terms-and-conditions pages are added after numbering, so any %PageNo% they
            ' contain is not replaced here.
            Dim strsTermsPages() As String = clsTermsAndConditions.TermsAndConditionsPrintingPages(typConnection)
            For iIndex = 0 To strsTermsPages.Length - 1
                ReDim Preserve strSections(strSections.Length)
                strSections(strSections.Length - 1) = strsTermsPages(iIndex)
            Next

            ' Super users open the preview with editing enabled; other users get the default mode.
            If typConnection.chlHandler.SecurityObject.IsSuperUser Then
                prtDoc.EditingMode = True
            End If

            ' All sections, quote first and terms after, go to a single preview together with the
            ' associative data from GetPrintingData.
            prtDoc.PrintPreview(strSections, typConnection.chlHandler.ApplicationObject, hshAssocArrayList)
            Return True

        Catch ex As Exception
            ' Any failure in Print ends here, and the function then returns False.
            typConnection.chlHandler.Err_Handler _
            (System.Reflection.MethodBase.GetCurrentMethod.Name, ex _
            )
        End Try

    End Function


End Class
