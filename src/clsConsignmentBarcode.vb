' Builds carrier barcode strings for one consignment item line, in one of three carrier layouts
' picked by the caller through the enum. GenerateBarcode is the entry point. It loads the customer
' order and two parameter records, then joins fixed codes, padded consignment values and a check
' digit. It returns the barcode and hands the article number and a second data string back through
' its ByRef arguments. The private helpers compute the two check-digit schemes, map letters to
' digits, limit text to an allowed character set and split a free-text address into two lines.
' Each method passes exceptions to the connection's error handler and then returns whatever
' default or partial value it holds.
Imports DBStructure.cls_TMS_CNItemLine
Imports DBStructure.cls_TMS_ConsignmentNew
Imports System.Text
Imports System.Reflection
Imports CommonLibrary
Imports DBStructure.clsCustomerOrder

Public Class clsConsignmentBarcode

    ''' <summary>
    ''' Each value except undefined selects one branch of GenerateBarcode. Undefined makes it return
    ''' an empty string.
    ''' </summary>
    Public Enum enumConsignmentBarcodeFormat
        undefined = 0
        eParcel = 1
        tollipec = 2
        tollpriority = 3
    End Enum


    ''' <summary>
    ''' GenerateBarcode is Shared and takes the format as a parameter, so it does not read this
    ''' instance field.
    ''' </summary>
    Public _eConsignmentBArcodeFormat As enumConsignmentBarcodeFormat

    ''' <summary>
    ''' Returns a string of the barcode. Also sets the article number and 2D barcode used for tracking in sArticleNumber and
    ''' sBarcode2D. Also adds the barcode image to the CN item line.
    ''' </summary>
    ''' <param name="iItem">This parameter is only important for the toll priority but it does sets the standard item number.</param>
    ''' <remarks></remarks>
    Public Shared Function GenerateBarcode(typConsignment As cls_TMS_Consignment, typCNItemLine As cls_TMS_CNItemLine, iItem As Integer, typConnection As clsConnectionVars, eBarcodeFormat As enumConsignmentBarcodeFormat, ByRef sArticleNumber As String, ByRef sBarcode2D As String) As String
        Try
            Dim sbParcel As New StringBuilder
            ' The customer order and both parameter records are fetched before the format is
            ' checked, so these lookups run for every format, undefined included. Only the
            ' tollipec branch reads the two parameter records.
            Dim typCustomerOrder As cls_CustomerOrder = clsCustomerOrder.GetCustomerOrder(typConsignment.CustomerOrderID, typConnection, False)
            Dim typSubcontractorCalcAccount As ManageParameters.cls_Param = clsParamVar.GetClass(typConnection, "SUBCONTRACTOR_CHARGE_ACCOUNTS", typCustomerOrder.SubcontractorCalcAccountID, False)
            Dim typSubcontractorServiceCode As ManageParameters.cls_Param = clsParamVar.GetClass(typConnection, "SUBCONTRACTOR_SERVICE_CODE", typConsignment._SubContractor.ServiceCodeID, False)
            Select Case eBarcodeFormat


                Case enumConsignmentBarcodeFormat.eParcel

                    ' The next values are constants written into every eParcel barcode. Only the
                    ' fields after structureID vary per consignment and item.
                    Dim fnc1IDChar As String = "01" 'GTIN-14 type data
                    Dim barcodeIndicator As String = "9"
                    Dim merchantID As String = "9312650"
                    Dim merchantCustomerID As String = "99999"
                    Dim serviceCode As String = "8" 'we can only send parcel post so ..
                    Dim eVer As String = ""
                    Dim structureID As String = "91"
                    ' The merchant location comes from the parameter row that matches both the
                    ' consignment's subcontractor and its pickup depot.
                    Dim merchantLocation As String = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_MERCHANT_LOCATION", "NumField2 = " & typConsignment.SubcontractorID & " AND NumField1 = " & typConsignment.PickupDepotID, ManageParameters.ReturnTypes.TextField1)
                    ' PadLeft only sets a minimum width here and below. A longer value is kept
                    ' whole and lengthens the barcode.
                    Dim consignmentNumber As String = typConsignment.Consignment_Number.ToString.PadLeft(7, "0"c)
                    Dim itemNumber As String = typCNItemLine.ItemNo.ToString.PadLeft(2, "0"c)
                    ' Product type and customer reference come from two different numbered fields
                    ' of the same service-code parameter, zero-padded to 5 and 2 characters.
                    Dim productTypeID = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_SERVICE_CODE", ManageParameters.ReturnTypes.ID, typConsignment._SubContractor.ServiceCodeID, 18, False, False).PadLeft(5, "0"c)
                    Dim customerReference = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_SERVICE_CODE", ManageParameters.ReturnTypes.ID, typConsignment._SubContractor.ServiceCodeID, 16, False, False).PadLeft(2, "0"c)
                    Dim eValue = "0"

                    ' Letters in the merchant location would count as 0 in GetSSCCCheckDigit, so
                    ' ReplaceAlpha turns them into digits first. The Integer result becomes a
                    ' one-character string here.
                    Dim checkdigit As String = GetSSCCCheckDigit(ReplaceAlpha(merchantLocation & consignmentNumber & itemNumber & productTypeID & customerReference & eValue, typConnection), typConnection)
                    Dim reserved = "420"
                    Dim dpc = typConsignment.ReceiverAddress.Postcode.PadLeft(4, "0"c)
                    Dim applicationIdentifier = "8008"
                    ' Because the timestamp goes into the 2D string, repeated calls for the same
                    ' item give different 2D strings.
                    Dim strDatetime = Format(Now, "yyMMddhhmmss")
                    'article number for tracking (as the shipping label itself)
                    sArticleNumber = merchantLocation & consignmentNumber & itemNumber & productTypeID & customerReference & eValue & checkdigit
                    'add all the fields to the sbParcel string builder object
                    sbParcel.Append(fnc1IDChar)
                    sbParcel.Append(barcodeIndicator)
                    sbParcel.Append(merchantID)
                    sbParcel.Append(merchantCustomerID)
                    sbParcel.Append(serviceCode)
                    sbParcel.Append(structureID)
                    sbParcel.Append(merchantLocation)
                    sbParcel.Append(consignmentNumber)
                    sbParcel.Append(itemNumber)
                    sbParcel.Append(productTypeID)
                    sbParcel.Append(customerReference)
                    sbParcel.Append(eValue)
                    sbParcel.Append(checkdigit)
                    ' The "#" characters split the 2D string into three groups: the tracking data,
                    ' then "420" with the postcode, then "8008" with the timestamp.
                    sbParcel.Append("#")
                    sbParcel.Append(reserved)
                    sbParcel.Append(dpc)
                    sbParcel.Append("#")
                    sbParcel.Append(applicationIdentifier)
                    sbParcel.Append(strDatetime)
                    sBarcode2D = sbParcel.ToString 'send the 2d barcode string to the function as a ByRef parameter
                    ' eVer is the first group of the 2D string with "F1" in front and no "#" tail.
                    ' It is the value drawn as an image and returned.
                    eVer = "F1" & fnc1IDChar & barcodeIndicator & merchantID & merchantCustomerID & serviceCode & structureID & merchantLocation & consignmentNumber & itemNumber & productTypeID & customerReference & eValue & checkdigit 'whatever the barcode is in String format begins with "F1" and has no ( ) around F1..
                    ' This is a side effect on the passed item line. Only the eParcel branch sets
                    ' BarcodeImage.
                    typCNItemLine.BarcodeImage = clsBarCode.GetAusPostBarcodeImage(eVer, typConnection)

                    Return eVer 'whatever the barcode is in String format begins with "F1" and has no ( ) around F1..

                ' The Toll priority branch sets no 2D string and no image. Its article number is
                ' the customer ID, consignment number and item number, without the format code,
                ' postcode or check digit.
                Case enumConsignmentBarcodeFormat.tollpriority

                    Dim formatCode As String = "T"
                    Dim strDPC = typConsignment.ReceiverAddress.Postcode.PadLeft(4, "0"c)
                    Dim sProductCode = clsParamVar.GetValue(typConnection, "SUBCONTRACTOR_SERVICE_CODE", ManageParameters.ReturnTypes.ID, typConsignment._SubContractor.ServiceCodeID, 16, False, False).PadLeft(2, "0"c)
                    ' The customer identifier is padded on the right with zeros. For example, "AB"
                    ' becomes "AB00".
                    Dim sCustID = typConsignment._SubContractor._CustomerIdentifier.PadRight(4, "0"c)
                    Dim sCNNO = typConsignment.Consignment_Number.ToString.PadLeft(6, "0"c)
                    ' This layout uses the caller's iItem, not the item line's ItemNo as eParcel
                    ' does.
                    Dim sItemNO = iItem.ToString.PadLeft(3, "0"c)
                    ' The check digit covers the whole string, including the leading "T", which
                    ' GetIPECCheckDigit weights as 9.
                    Dim checkdigit As String = GetIPECCheckDigit(formatCode & strDPC & sProductCode & sCustID & sCNNO & sItemNO, typConnection)

                    sArticleNumber = sCustID & sCNNO & sItemNO
                    Return formatCode & strDPC & sProductCode & sCustID & sCNNO & sItemNO & checkdigit

                ' Toll IPEC returns only the short barcode held in sbBarCode. sBarcode2D becomes a
                ' fixed-column record that starts with that barcode padded to 32 characters. No
                ' article number is set in this branch.
                Case enumConsignmentBarcodeFormat.tollipec

                    Dim sbBarCode As New StringBuilder
                    Dim tollPriorityInboundFlag As String = "6"
                    Dim sBaseAndInd As String = typSubcontractorServiceCode.TextField1
                    Dim sServiceCode As String = typSubcontractorServiceCode.TextField2
                    Dim strDPC = typConsignment.ReceiverAddress.Postcode.PadLeft(4, "0"c)
                    Dim sCustID = typConsignment._SubContractor._CustomerIdentifier.PadRight(6, "0"c)
                    Dim sCNNO = typConsignment.Consignment_Number.ToString.PadLeft(7, "0"c)
                    Dim sItemNO = iItem.ToString.PadLeft(3, "0"c)


                    sbBarCode.Append(tollPriorityInboundFlag)
                    sbBarCode.Append(sServiceCode)
                    sbBarCode.Append(strDPC) 'DPC

                    sbBarCode.Append(sCustID)
                    sbBarCode.Append(sCNNO)
                    sbBarCode.Append(sItemNO)
                    ' If no value exceeds its width, the record is 195 characters: 32, 2, 40, 30,
                    ' 30, 30, 6, 10, 1, 6, 2, then three flags and three spaces.
                    sbParcel.Append(sbBarCode.ToString.PadRight(32))
                    sbParcel.Append(sBaseAndInd.PadRight(2))
                    ' The name is uppercased before cleaning, because ReplaceNonAlphaNumericChars
                    ' turns lowercase letters into "*".
                    sbParcel.Append(ReplaceNonAlphaNumericChars(typConsignment.ReceiverName.ToUpper, typConnection).PadRight(40))
                    Dim sAddressLines() As String = GetIPECAddressLines(typConsignment.ReceiverAddress.Address, typConnection)
                    sbParcel.Append(sAddressLines(0).PadRight(30))
                    sbParcel.Append(sAddressLines(1).PadRight(30))
                    sbParcel.Append(typConsignment.ReceiverAddress.Suburb.ToUpper.PadRight(30))
                    sbParcel.Append(typConsignment.ReceiverAddress.Postcode.PadRight(6))
                    sbParcel.Append(typSubcontractorCalcAccount.TextField1.ToString.PadRight(10))
                    sbParcel.Append("S")
                    ' Weight is written in tenths and zero-padded. A weight of 2.5 becomes
                    ' "000025".
                    sbParcel.Append((typCNItemLine.Weight * 10.0).ToString.PadLeft(6, "0"c))
                    sbParcel.Append(typSubcontractorCalcAccount.TextField3.PadRight(2))
                    sbParcel.Append("N")
                    sbParcel.Append("N")
                    sbParcel.Append("N")
                    sbParcel.Append("   ")
                    sBarcode2D = sbParcel.ToString

                    Return sbBarCode.ToString
                Case enumConsignmentBarcodeFormat.undefined
                    ' Any other enum value, or a caught exception, leaves the function returning
                    ' Nothing.
                    Return ""
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Turns a multi-line address into two lines of roughly 30 characters, uppercased and limited
    ''' to the IPEC character set.
    ''' </summary>
    Private Shared Function GetIPECAddressLines(sAddress As String, typConnection As clsConnectionVars) As String()
        ' The array is created before the Try, so a caught exception still returns two elements
        ' that GenerateBarcode can index.
        Dim sarray(1) As String
        Try
            sarray(0) = ""
            sarray(1) = ""
            ' CChar keeps only the first character of vbCrLf, so the split is on CR. Each later
            ' segment starts with an LF, which the Replace calls remove.
            Dim sSplit As String() = sAddress.ToString.Split(CChar(vbCrLf))
            If sSplit.Length = 0 Then
                ReDim Preserve sSplit(0)
            End If
            sarray(0) = Left(sSplit(0), 30).Replace(vbCr, "").Replace(vbLf, "").Trim
            ' If the first segment is longer than 30 characters, its overflow starts the second
            ' line.
            If sSplit(0).Length > 30 Then
                sarray(1) = Mid(sSplit(0), 31).Replace(vbCr, "").Replace(vbLf, "").Trim
            End If
            ' The remaining segments are appended to line two, separated by spaces and each cut to
            ' 30 characters, until the line reaches 30 or the segments run out. For example, "12
            ' LONG STREET", CR LF "UNIT 4", CR LF "BUILDING B" gives line one "12 LONG STREET" and
            ' line two "UNIT 4 BUILDING B". Line two can pass 30 characters.
            If sSplit.Length > 1 AndAlso sarray(1).Length < 30 Then
                ' concatenate Address Lines 2,3,4 etc...
                Dim iCount As Integer = 1
                While (sarray(1).Length < 30)
                    If sarray(1) <> "" Then
                        sarray(1) &= " "
                    End If
                    sarray(1) &= Left(sSplit(iCount), 30).Replace(vbCr, "").Replace(vbLf, "").Trim
                    iCount += 1
                    If Not sSplit.Length > iCount Then
                        Exit While
                    End If
                End While
            End If
            sarray(0) = ReplaceNonAlphaNumericChars(sarray(0).ToUpper, typConnection)
            sarray(1) = ReplaceNonAlphaNumericChars(sarray(1).ToUpper, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sarray
    End Function

    ''' <summary>
    ''' Replace non-alphanumeric characters as per Toll IPEC specification
    ''' </summary>
    Private Shared Function ReplaceNonAlphaNumericChars(sInput As String, typConnection As clsConnectionVars) As String
        ' The function name is the return variable. On a caught exception the text converted so
        ' far is returned.
        ReplaceNonAlphaNumericChars = ""
        Try
            ReplaceNonAlphaNumericChars = sInput
            ' The loop bound is evaluated once. Each replacement swaps one character for one
            ' character, so the length and the index positions stay valid.
            For iChar As Integer = 0 To ReplaceNonAlphaNumericChars.Length - 1
                Select Case Asc(ReplaceNonAlphaNumericChars.Chars(iChar)) '<character>
                    'alphanumeric
                    Case Asc("0") To Asc("9")       '<number>
                    Case Asc("A") To Asc("Z")       '<Letter>

                    'special characters
                    Case 32     '<space>
                    Case 36     '$
                    Case 37     '%
                    Case 42     '*
                    Case 43     '+
                    Case 45     '-
                    Case 46     '.
                    Case 47     '/
                    Case 58     ':

                    Case 44   ' ,
                        ' Replace changes every occurrence at once. Later positions then hold an
                        ' allowed character.
                        ReplaceNonAlphaNumericChars = ReplaceNonAlphaNumericChars.Replace(",", " ")
                    Case 38 ' &
                        ReplaceNonAlphaNumericChars = ReplaceNonAlphaNumericChars.Replace("&", "+")
                    Case 33 ' !
                        ReplaceNonAlphaNumericChars = ReplaceNonAlphaNumericChars.Replace("!", ".")
                    Case 95 ' _ underscore
                        ReplaceNonAlphaNumericChars = ReplaceNonAlphaNumericChars.Replace("_", "-")
                    Case 61 '=
                        ReplaceNonAlphaNumericChars = ReplaceNonAlphaNumericChars.Replace("=", "-")
                    Case 59 ' ;
                        ReplaceNonAlphaNumericChars = ReplaceNonAlphaNumericChars.Replace(";", " ")
                    Case 92 ' \
                        ReplaceNonAlphaNumericChars = ReplaceNonAlphaNumericChars.Replace(";", " ")

                    Case Else
                        ' Any character not listed is replaced by "*" throughout the string.
                        ReplaceNonAlphaNumericChars = ReplaceNonAlphaNumericChars.Replace(ReplaceNonAlphaNumericChars.Chars(iChar), "*")
                End Select
            Next
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
#Region "Barcode  "
    ''' <summary>
    ''' Computes a mod-10 check digit with weights 3 and 1, starting from the rightmost character.
    ''' For "12": 2×3 + 1×1 = 7, and 10 − 7 = 3. Val counts non-digits as 0.
    ''' </summary>
    Private Shared Function GetSSCCCheckDigit(ByVal sBarCode As String, ByVal typConnection As clsConnectionVars) As Integer
        Try
            Dim iWeight As Integer = 3

            Dim dblWeightedTotal As Long = 0

            Dim strDigit As String = ""

            For i As Integer = sBarCode.Length To 1 Step -1
                strDigit = Mid(sBarCode, i, 1)
                dblWeightedTotal += Val(strDigit) * iWeight
                ' This toggles the weight between 3 and 1.
                iWeight = 4 - iWeight
            Next

            Dim iModulo10 As Integer = (dblWeightedTotal Mod 10)

            ' When the total is a multiple of 10, the return value is never assigned and stays at
            ' the Integer default of 0.
            If (iModulo10 <> 0) Then
                GetSSCCCheckDigit = 10 - iModulo10
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Uses the same 3-then-1 weighting from the right as the SSCC digit, but also handles letters.
    ''' For "T12": 2×3 + 1×1 + 9×3 = 34, the last digit is 4, and the check digit is 6.
    ''' </summary>
    Private Shared Function GetIPECCheckDigit(ByVal sBarcode As String, ByVal typconnection As clsConnectionVars) As Integer
        Try
            Dim iCheckDigit As Integer = 0 'temp variable to store the calculated check digit
            Dim idigitTotal As Integer = 0  'temp variable to total the digit (pre-modulo 10)
            Dim iFirstTier As Integer = 3 'positional weighting tier (starts from '3' and alternates between "3" and "1")
            Dim iDigitValue As Integer = 0

            For iIndex As Integer = sBarcode.Length - 1 To 0 Step -1
                Dim c As Char = sBarcode(iIndex)
                If IsNumeric(c.ToString) Then
                    iDigitValue = Asc(c.ToString) - Asc("0"c) '48
                Else
                    ' A letter's value is its offset from "A", reduced modulo 10 below. For
                    ' example, "T" is 19, which becomes 9.
                    iDigitValue = Asc(c.ToString) - Asc("A"c) '65
                End If
                iDigitValue = (iDigitValue Mod 10)
                idigitTotal += (iDigitValue * iFirstTier)
                If iFirstTier = 3 Then ' alternate between 3 and 1
                    iFirstTier = 1
                Else
                    iFirstTier = 3
                End If
            Next
            ' This takes the last decimal digit of the total by converting it back to a number.
            iCheckDigit = Asc(CStr(CInt(Val(Right(idigitTotal.ToString, 1))))) - (Asc("0"c))
            GetIPECCheckDigit = 10 - iCheckDigit
            ' A last digit of 0 would give 10, so the result is set to 0 to stay a single digit.
            If GetIPECCheckDigit = 10 Then
                GetIPECCheckDigit = 0
            End If
            Exit Function
        Catch excError As Exception
            typconnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Keeps digits and replaces every other character with the second digit of its character code.
    ''' "A" (65) becomes "5" and "B" (66) becomes "6", so "AB12" becomes "5612". A character whose
    ''' code has one digit is dropped.
    ''' </summary>
    Private Shared Function ReplaceAlpha(ByVal sBarcode As String, typConnection As clsConnectionVars) As String
        Try
            Dim sbBarcode As New Text.StringBuilder

            For Each c As Char In sBarcode.ToCharArray
                If Asc(c) >= Asc("0"c) And Asc(c) <= Asc("9"c) Then
                    sbBarcode.Append(c.ToString)
                Else
                    sbBarcode.Append(Mid(Asc(c).ToString, 2, 1))
                End If
            Next

            Return sbBarcode.ToString
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region
End Class
