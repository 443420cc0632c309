' Builds a fixed-width text export from a cls_WELNEVIK_File, writing for each header one record
' with nature code "T" followed by a "P" record for every detail item whose _InvoiceID matches
' that header. GenerateWELNEVIKFile sets the export filename from the register number, then
' appends each header and its details into FileContent in header order. GetHeader and GetDetail
' report an error and then rethrow it, so GenerateWELNEVIKFile's Catch returns False. GetFooter
' returns an empty builder and GenerateWELNEVIKFile does not call it.
Imports System.Text
Public Class clsWELNEVIK

    Private Shared Function GetHeader(ByVal typWELNEVIKFile As cls_WELNEVIK_File, ByVal iCounter As Integer, ByVal typConnection As clsConnectionVars) As StringBuilder
        Dim sbHeader As New StringBuilder
        Try
            'Populate Header Detail
            With sbHeader
                .Append("N")                                                                                                'RecordType
                .Append("T")                                                                                                'NatureCode
                .Append("AU01")                                                                                             'SupplierCode
                ' Pads the trimmed invoice number with spaces and then cuts it to exactly 10
                ' characters, so a short value such as "INV123" becomes "INV123" plus four spaces
                ' and a longer one is truncated.
                .Append(Left(String.Concat(typWELNEVIKFile.Header(iCounter).InvoiceNo.Trim, Space(10)), 10))                     'InvoiceNumber
                .Append(clsCommonFunctions.GetDateFormat(typWELNEVIKFile.Header(iCounter).InvoiceDate, typConnection, "yyyyMMdd"))  'InvoiceDate
                .Append(clsCommonFunctions.GetNumberFormat(typWELNEVIKFile.Header(iCounter).TotalNetAmount, 13, 2, typConnection, False)) 'TotalNetAmount
                .Append("AUD")                                                                                              'InvoiceCurrency
                .Append(clsCommonFunctions.GetNumberFormat(typWELNEVIKFile.Header(iCounter).TotalGrossAmount, 13, 2, typConnection, False)) 'TotalGrossAmount
                .Append(clsCommonFunctions.GetNumberFormat(typWELNEVIKFile.Header(iCounter).TotalTaxAmount, 13, 2, typConnection, False)) 'GSTTotalTaxAmount
                .Append(vbCrLf)                                                                                             'End of Record
            End With
        Catch ex As Exception
            'Error, could not create header string
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Rethrowing stops GenerateWELNEVIKFile before this header is appended, so a
            ' half-built record is never written.
            Throw
        End Try

        Return sbHeader

    End Function

    Private Shared Function GetFooter(ByVal typWELNEVIKFile As cls_WELNEVIK_File, ByVal typConnection As clsConnectionVars) As StringBuilder
        Dim sbFooter As New StringBuilder
        Try
            'Populate Footer Detail (NO FOOTER)

        Catch ex As Exception
            'Error, could not create footer string
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sbFooter

    End Function

    Private Shared Function GetDetail(ByVal typWELNEVIKFile As cls_WELNEVIK_File, ByVal iHeaderCounter As Integer, ByVal typConnection As clsConnectionVars) As StringBuilder
        Dim sbDetail As New StringBuilder
        Try
            Dim iCounter As Integer
            ' Every detail is scanned once per header, and matching lines are written in Detail
            ' array order. Detail items whose _InvoiceID matches no header are never written, and
            ' a Detail that is Nothing throws here.
            For iCounter = 0 To typWELNEVIKFile.Detail.Length - 1
                If typWELNEVIKFile.Header(iHeaderCounter)._InvoiceID = typWELNEVIKFile.Detail(iCounter)._InvoiceID Then
                    'Matched item, create line
                    With sbDetail
                        .Append("N")                                                                                       'RecordType
                        .Append("P")                                                                                       'NatureCode
                        .Append("AU01")                                                                                    'SupplierCode
                        .Append(Left(String.Concat(typWELNEVIKFile.Header(iHeaderCounter).InvoiceNo.Trim, Space(10)), 10))      'TaxInvoiceNumber
                        .Append(clsCommonFunctions.GetDateFormat(typWELNEVIKFile.Header(iHeaderCounter).InvoiceDate, typConnection, "yyyyMMdd")) 'TaxInvoiceDate
                        ' Uses the same pad-then-cut rule as the invoice number, but to 11
                        ' characters.
                        .Append(Left(String.Concat(typWELNEVIKFile.Detail(iCounter).ConsignmentNo.Trim, Space(11)), 11))       'CarrierConsignmentNumber
                        .Append("Z000")                                                                                    'ProfitCentre
                        .Append(clsCommonFunctions.GetNumberFormat(typWELNEVIKFile.Detail(iCounter).NetAmount, 13, 2, typConnection, False)) 'LineItemValue
                        ' The status is "F " only when TaxAmount is exactly zero and "S " for any
                        ' other value, including negatives. Both codes carry a trailing space so
                        ' the field always takes two characters.
                        If typWELNEVIKFile.Detail(iCounter).TaxAmount = 0 Then
                            .Append("F ")                                                                                  'StatusCode
                        Else
                            .Append("S ")                                                                                  'StatusCode
                        End If
                        .Append("1")                                                                                       'RFIControlKey
                        .Append(clsCommonFunctions.GetNumberFormat(typWELNEVIKFile.Detail(iCounter).GrossAmount, 13, 2, typConnection, False)) 'GrossItemValue
                        .Append("AUD")                                                                                     'Currency
                        .Append(vbCrLf)
                    End With
                End If
            Next
        Catch ex As Exception
            'Error, could not create detail string
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Rethrows after reporting, so the error reaches GenerateWELNEVIKFile and the call
            ' returns False.
            Throw
        End Try

        Return sbDetail

    End Function

    ''' <summary>
    ''' Header and Detail must be arrays. Errors inside GetHeader and GetDetail are reported
    ''' there and then passed on to this Catch, which returns False.
    ''' </summary>
    Public Shared Function GenerateWELNEVIKFile(ByRef typWELNEVIKFile As cls_WELNEVIK_File, ByVal sRegisterNo As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try
            ' The file object is ByRef, and both the filename and the content are written into it
            ' for the caller.
            With typWELNEVIKFile
                Dim iCounter As Integer

                ' Example: register number 123 gives "WELNEVIK_123.txt".
                .Filename_ForExport = "WELNEVIK_" & sRegisterNo & ".txt"

                'Loop through each transfer/invoice in the file
                With .FileContent
                    ' An empty Header array writes nothing and still returns True. FileContent is
                    ' appended to and never cleared, so a second call on the same object adds the
                    ' records again.
                    For iCounter = 0 To typWELNEVIKFile.Header.Length - 1

                        'Get a header and a detail for each header
                        .Append(GetHeader(typWELNEVIKFile, iCounter, typConnection))
                        ' Detail lines are appended right after their own header, so each
                        ' invoice's "P" lines follow its "T" line.
                        .Append(GetDetail(typWELNEVIKFile, iCounter, typConnection))

                    Next
                End With
            End With

            ' Reached only when every header and its details were built, because either helper
            ' rethrows on error. Records appended before a failure stay in FileContent even though
            ' the result is False.
            blnOK = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnOK

    End Function

End Class
