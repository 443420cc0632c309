' Produces barcode images in two ways: GetBarCodeImage has the DevExpress XRBarCode control render
' Code 39 or Code 128, while GetAusPostBarcodeImage draws a Code 128 barcode pixel by pixel. The
' hand-drawn path runs GetAusPostBarcodeBitmap, which calls BuildBarcode to turn the text into a
' string of "1" and "0" modules. BuildBarcode looks up symbol values with GetVal, turns values
' into module patterns with RetBarSeg, and lets CheckCodeSet insert code-set switches as the text
' changes between digits and letters. All lookups read the shared _lstCode128Elements table, which
' LoadElements must fill before any encoding, so the public entry point loads it on first use.
' Each method reports exceptions through the connection's Err_Handler instead of rethrowing, and
' the functions then return Nothing.
Imports DevExpress.XtraPrinting.BarCode
Imports DevExpress.XtraReports.UI
Imports System.IO
Imports System.Drawing
Imports ICS.Connections

''' <summary>
''' Has only Shared members, so one element table serves every caller in the process.
''' </summary>
Public Class clsBarCode

    ''' <summary>
    ''' Code 128 lookup table with one cls_Code128Element per symbol value. It starts empty and only
    ''' LoadElements fills it; nothing clears it, so a second LoadElements call appends a duplicate
    ''' set of rows.
    ''' </summary>
    Private Shared _lstCode128Elements As New List(Of cls_Code128Element)

    ''' <summary>
    ''' Builds a throwaway report holding one XRBarCode, sets it up for the requested symbology,
    ''' renders it and returns the result as an Image. On any exception the error goes to
    ''' Err_Handler and Nothing is returned.
    ''' </summary>
    Public Shared Function GetBarCodeImage(sBarInfo As String, iBarHeight As Decimal, iBarWidth As Decimal, iType As eBarcodeType, bShowText As Boolean, bAutoModule As Boolean, typConnection As clsConnectionVars) As Image
        Dim returnImage As Image = Nothing
        Try
            ' The XRBarCode sits on a Detail band of this report, and the Using block disposes the
            ' report when rendering is done.
            Using xR As New XtraReport
            Dim d As New DetailBand
            Dim bc As New XRBarCode
            xR.Margins.Left = 5
            xR.Margins.Right = 5
            xR.Margins.Top = 5
            xR.Margins.Bottom = 5
            d.Name = "Detail"
            xR.Bands.Add(d)
            xR.BackColor = Color.White
            Dim x128 As Code128Generator
            ' Only Code_39 and Code_128 configure the control; any other type leaves text, size
            ' and symbology at the control's defaults.
            Select Case iType
                Case eBarcodeType.Code_39
                    bc.Symbology = New Code39ExtendedGenerator()
                    bc.Text = sBarInfo
                    Dim typBarCodeSymbology As Code39ExtendedGenerator
                    ' Convert.ToInt32 on a Decimal rounds half to even, so a width of 150.5
                    ' becomes 150 and 151.5 becomes 152.
                    bc.Width = Convert.ToInt32(iBarWidth)
                    bc.Height = iBarHeight
                    bc.ShowText = bShowText
                    bc.TextAlignment = DevExpress.XtraPrinting.TextAlignment.BottomCenter
                    bc.AutoModule = bAutoModule
                    ' The Symbology property is read back into a typed variable so that Code
                    ' 39-specific settings can be applied: no check character is calculated, and
                    ' wide bars are 2.2 times the narrow ones.
                    typBarCodeSymbology = bc.Symbology
                    typBarCodeSymbology.CalcCheckSum = False
                    typBarCodeSymbology.WideNarrowRatio = 2.2
                Case eBarcodeType.Code_128
                    bc.Symbology = New Code128Generator()
                    bc.Text = sBarInfo
                    bc.Width = Convert.ToInt32(iBarWidth)
                    bc.Height = iBarHeight
                    bc.ShowText = bShowText
                    bc.AutoModule = bAutoModule
                    bc.TextAlignment = DevExpress.XtraPrinting.TextAlignment.BottomCenter
                    ' Forces character set B instead of letting the generator pick one, so the
                    ' text is encoded as printable ASCII.
                    x128 = bc.Symbology
                    x128.CharacterSet = DevExpress.XtraPrinting.BarCode.Code128Charset.CharsetB
            End Select
            xR.Bands(0).Controls.Add(bc)

            Using stream As New MemoryStream
                ' Save the barcode image to a MemoryStream in PNG format.
                Using barImage As Image = bc.ToImage()
                    barImage.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                End Using
                ' The returned Image comes from the PNG bytes, not from barImage, which the inner
                ' Using disposes.
                returnImage = clsImages.BytesToImage(stream.ToArray(), typConnection)
            End Using
            End Using


        Catch ex As Exception
            ' Errors are reported under this method's name and swallowed, so callers must be
            ' prepared for a Nothing result.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return returnImage

    End Function

    ''' <summary>
    ''' Public entry point for the hand-drawn Code 128 barcode. It makes sure the lookup table is
    ''' loaded, draws the bars at 5 pixels per module, rotates the bitmap and returns it as a
    ''' PNG-based Image.
    ''' </summary>
    Public Shared Function GetAusPostBarcodeImage(sBarcodeData As String, typConnection As clsConnectionVars) As Image
        Dim returnimage As Drawing.Image = Nothing
        Try
            ' Load the Code 128 barcode elements if this is the very first time we are performing 
            ' an AusPost Barcode operation.
            If _lstCode128Elements.Count = 0 Then
                LoadElements(typConnection)
            End If
            ' The modulus of 5 makes each module 5 pixels wide before rotation.
            Using bitMapImage As Bitmap = GetAusPostBarcodeBitmap(sBarcodeData, 5, typConnection)
            ' We now need to rotate this bitmap to the correct angle for display (270 degrees)
            bitMapImage.RotateFlip(RotateFlipType.Rotate270FlipNone)
            Using stream As New MemoryStream
                ' Save the bitmap to a MemoryStream in PNG format.
                bitMapImage.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
                returnimage = clsImages.BytesToImage(stream.ToArray(), typConnection)
            End Using
            End Using
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return returnimage
    End Function

    ''' <summary>
    ''' Encodes the text with BuildBarcode, then draws one vertical bar of width dModulus for every
    ''' "1" in the module string on a 100-pixel-high bitmap. Returns Nothing if anything throws.
    ''' </summary>
    Private Shared Function GetAusPostBarcodeBitmap(sBarcode As String, dModulus As Single, typConnection As clsConnectionVars) As Bitmap

        Try

            Dim iHeight As Integer = 100
            ' Add a value for the height of the barcode. then iterate through text adding appropriate characters
            sBarcode = Replace(sBarcode, "(F1)", "F1", , , vbBinaryCompare)
            Dim sBarcodeString As String = BuildBarcode(sBarcode, typConnection)
            ' The width is a one-pixel margin plus one modulus per module: a 35-module string at
            ' modulus 5 gives 1 + 35×5 = 176 pixels.
            Dim iWidth As Integer = 1
            Dim l As Integer = Len(sBarcodeString)
            For i As Integer = 1 To l
                iWidth += dModulus
            Next

            ' A 1×1 seed bitmap is scaled into a new bitmap of the computed size and then
            ' disposed, leaving b as the drawing surface.
            Dim b As Bitmap = New Bitmap(1, 1)
            Dim g As Graphics = Graphics.FromImage(b)
            g.Dispose()
            Dim bmpSeed As Bitmap = b
            b = New Bitmap(bmpSeed, iWidth, iHeight)
            bmpSeed.Dispose()
            ' Only the stored DPI changes here; the pixel dimensions stay iWidth by iHeight.
            b.SetResolution(300, 300)
            g = Graphics.FromImage(b)
            ' Drawing restarts at the same one-pixel left margin used when the width was measured.
            iWidth = 1
            Dim barPen As New Pen(Brushes.Black, dModulus)
            For y As Integer = 1 To Len(sBarcodeString)
                If Mid(sBarcodeString, y, 1) = "1" Then
                    ' The pen is dModulus wide and centred at x + dModulus/2, so with modulus 5 a
                    ' module starting at x = 6 fills pixels 6 to 11. A "0" draws nothing and only
                    ' advances x.
                    g.DrawLine(barPen, iWidth + dModulus / 2, 0, iWidth + dModulus / 2, iHeight)
                End If
                iWidth += dModulus
            Next
            barPen.Dispose()
            g.Dispose()
            Return b
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Turns the input text into a Code 128 module string made of start symbol, data symbols with
    ''' any code-set switches, check symbol and terminator. It also keeps the weighted checksum: the
    ''' start value plus each symbol value times its 1-based position, modulo 103.
    ''' </summary>
    Private Shared Function BuildBarcode(sBarcode As String, typConnection As clsConnectionVars) As String
        Dim sRet As String
        Try
            Dim sBar As String = ""

            Dim sStart As String = ""
            ' This fixed module string is appended after the check symbol to close the barcode.
            Dim sTerm As String = "1100011101011"
            Dim sCheckDigit As String = "1111"
            Dim iCode As Integer = 0
            Dim iProd As Integer = 0
            Dim iIncrement As Integer = 1
            Dim sCodeSet As String = ""

            ' Two leading digits are enough to start in code set C (start value 105), which packs
            ' digit pairs two characters at a time.
            If Left(sBarcode, 2) Like "[0-9][0-9]" Then
                sStart = RetBarSeg(105, typConnection)
                iIncrement = 2
                sCodeSet = "C"
                iCode = 105
            End If

            'WORKAROUND: The original code does not handle combination of digit and F1 properly,
            'since IsNumeric("4F") is treated as a mathematically valid number in programming language functions.
            If Left(sBarcode, 4) Like "[0-9][0-9][0-9][0-9]" Or Left(sBarcode, 2) = "F1" Then
                ' Four leading digits or a leading F1 also select code set C; when the two-digit
                ' test above already matched, the result is the same.
                sStart = RetBarSeg(105, typConnection)
                iIncrement = 2
                sCodeSet = "C"
                iCode = 105
            End If

            ' Text that qualified for neither test starts in code set B (value 104) and is read
            ' one character at a time.
            If sStart = "" Then
                sStart = RetBarSeg(104, typConnection)
                iIncrement = 1
                sCodeSet = "B"
                iCode = 104
            End If


            ' iPos walks the text in steps of iIncrement, which CheckCodeSet may change between 1
            ' and 2 whenever it switches code set.
            Dim iPos As Integer = 1
            Do Until iPos > Len(sBarcode)

                ' GetVal returns the symbol value as a string, and RetBarSeg expands that value
                ' into its modules.
                sBar += RetBarSeg(GetVal(Mid(sBarcode, iPos, iIncrement), sCodeSet, typConnection), typConnection)
                ' The first data symbol gets weight 1; the start symbol was already counted at
                ' weight 1 by seeding iCode with its value.
                If iProd = 0 Then iProd = 1

                ' Example: "AB" starts in set B at 104; "A" is value 33, so 104 + 33×1 = 137, then
                ' "B" is value 34, giving 137 + 34×2 = 205.
                iCode += Val(GetVal(Mid(sBarcode, iPos, iIncrement), sCodeSet, typConnection)) * iProd
                iProd += 1
                iPos += iIncrement
                ' CheckCodeSet looks at the unread text. When it emits a switch symbol, it updates
                ' the code set, checksum, weight and step through its ByRef parameters, so the
                ' next pass reads in the new set.
                sBar += CheckCodeSet(Mid(sBarcode, iPos), sCodeSet, iCode, iProd, iIncrement, typConnection)
            Loop
            ' Continuing the example, 205 Mod 103 = 102, so the check symbol is value 102. For
            ' "12" in set C the sum is 105 + 12 = 117, which gives a check value of 14.
            sCheckDigit = RetBarSeg(iCode Mod 103, typConnection)

            sBar = sStart & sBar & sCheckDigit & sTerm
            sRet = String.Concat(sBar)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRet
    End Function

    ''' <summary>
    ''' Decides whether a code-set switch is needed before the next symbol. When a switch is made,
    ''' it returns that switch symbol's modules and updates sCodeSet, the checksum (iProduct), the
    ''' weight and the step size in place. The switch symbol is weighted like a data symbol.
    ''' </summary>
    Private Shared Function CheckCodeSet(sRemaining As String, ByRef sCodeSet As String, ByRef iProduct As Integer, ByRef iWeight As Integer, ByRef iCodeStep As Integer, typConnection As clsConnectionVars) As String
        Dim sRet As String
        Try

            ' Set C reads digits in pairs, so it falls back to B (switch value 100) when one
            ' character is left or when a digit is followed by a non-digit. For example, "5A" left
            ' in C switches to B so that "5" is encoded alone.
            If sCodeSet = "C" And (Len(sRemaining) = 1 Or (Len(sRemaining) > 1 And Left(sRemaining, 1) Like "[0-9]" And Not Mid(sRemaining, 2, 1) Like "[0-9]")) Then
                iProduct += (Val(GetVal("CODEB", sCodeSet, typConnection)) * iWeight)
                sCodeSet = "B"
                iWeight += 1
                iCodeStep = 1
                Return RetBarSeg(100, typConnection)
            End If

            'If alphanumeric in CodeSetC then change to CodeSetB
            If sCodeSet = "C" And Len(sRemaining) > 1 And Not (IsNumeric(Left(sRemaining, 1))) Then
                ' The remaining text starts with a non-digit while in set C. Any lowercase letter
                ' anywhere in it sends the encoder to set B; otherwise it goes to set A.
                For x As Integer = 1 To Len(sRemaining)
                    Dim q As Object = Asc(Mid(sRemaining, x, 1))
                    ' ASCII 97 to 122 are "a" to "z"; the inner loop returns on its first pass, so
                    ' finding one lowercase letter is enough to choose B.
                    If q >= 97 And q <= 122 Then
                        For y As Integer = 1 To x
                            If y <= 31 Then
                                iProduct += (Val(GetVal("CODEB", sCodeSet, typConnection)) * iWeight)
                                sCodeSet = "B"
                                iWeight += 1
                                iCodeStep = 1
                                Return RetBarSeg(100, typConnection)
                            End If
                        Next

                    End If
                Next

                ' No lowercase was found, so the switch is to set A (value 101). For example, "AB"
                ' left in set C switches to A.
                iProduct += (Val(GetVal("CODEA", sCodeSet, typConnection)) * iWeight)
                sCodeSet = "A"
                iWeight += 1
                iCodeStep = 1
                Return RetBarSeg(101, typConnection)
            End If

            ' A switch back to set C (value 99, step 2) needs at least four leading digits and an
            ' even count of all remaining characters. For example, "1234" left after "AB"
            ' switches, but "12345" stays in set A or B.
            If (sCodeSet = "A" Or sCodeSet = "B") And Len(sRemaining) >= 4 And Left(sRemaining, 4) Like "[0-9][0-9][0-9][0-9]" AndAlso Len(sRemaining) Mod 2 = 0 Then
                iProduct += (Val(GetVal("CODEC", sCodeSet, typConnection)) * iWeight)
                sCodeSet = "C"
                iWeight += 1
                iCodeStep = 2
                Return RetBarSeg(99, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function

    ''' <summary>
    ''' Searches the table column for the current code set and returns the first matching row's
    ''' value as a string. Callers turn it back into a number with Val or by implicit conversion; an
    ''' unknown set or an unmatched text leaves the result unassigned.
    ''' </summary>
    Private Shared Function GetVal(sChar As String, sSetCode As String, typConnection As clsConnectionVars) As String
        Dim sBars As String
        Try
            Select Case sSetCode
                Case "A"
                    For Each c As cls_Code128Element In _lstCode128Elements
                        If c.CodeASet = sChar Then Return c.Val
                    Next
                Case "B"
                    For Each c As cls_Code128Element In _lstCode128Elements
                        If c.CodeBSet = sChar Then Return c.Val
                    Next
                Case "C"
                    For Each c As cls_Code128Element In _lstCode128Elements
                        If c.codeCSet = sChar Then Return c.Val
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sBars
    End Function

    ''' <summary>
    ''' Looks up the bar pattern for a symbol value and expands it into modules. The pattern's six
    ''' digits are read as three pairs: the first digit of each pair gives how many "1" modules to
    ''' add and the second how many "0" modules. An unknown value yields an empty string.
    ''' </summary>
    Private Shared Function RetBarSeg(iVal As Integer, typConnection As clsConnectionVars) As String

        Dim sRet As String
        Try
            Dim sRetVal As String = ""
            Dim sVal As String = ""

            For Each c As cls_Code128Element In _lstCode128Elements
                ' The loop does not stop at a match, so the last row with this value wins; with a
                ' single load there is exactly one such row.
                If c.Val = iVal Then sVal = c.Bars
            Next

            If sVal <> "" Then
                Dim iPos As Integer = 1

                Do While iPos <= 6
                    ' Example: pattern 212222 expands to "11" "0" "11" "00" "11" "00", that is
                    ' 11011001100.
                    For itmp1 As Integer = 1 To CInt(Mid(sVal, iPos, 1))
                        sRetVal += "1"
                    Next

                    For itmp2 As Integer = 1 To CInt(Mid(sVal, iPos + 1, 1))
                        sRetVal += "0"
                    Next

                    iPos = iPos + 2
                Loop

            End If
            Return sRetVal


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function

    ''' <summary>
    ''' Appends one row for each Code 128 value from 0 to 105 in order, which makes 106 rows per
    ''' call. It does not check whether the table is already filled, so callers must call it only
    ''' when the list is empty.
    ''' </summary>
    Public Shared Sub LoadElements(ByVal typConnection As clsConnectionVars)
        Try
            _lstCode128Elements.Add(New cls_Code128Element(0, " ", 32, " ", 32, "00", "212222"))
            _lstCode128Elements.Add(New cls_Code128Element(1, "!", 33, "!", 33, "01", "222122"))
            _lstCode128Elements.Add(New cls_Code128Element(2, Chr(34), 34, Chr(34), 34, "02", "222221"))
            _lstCode128Elements.Add(New cls_Code128Element(3, "#", 35, "#", 35, "03", "121223"))
            _lstCode128Elements.Add(New cls_Code128Element(4, "$", 36, "$", 36, "04", "121322"))
            _lstCode128Elements.Add(New cls_Code128Element(5, "%", 37, "%", 37, "05", "131222"))
            _lstCode128Elements.Add(New cls_Code128Element(6, "&", 38, "&", 38, "06", "122213"))
            _lstCode128Elements.Add(New cls_Code128Element(7, "'", 39, "'", 39, "07", "122312"))
            _lstCode128Elements.Add(New cls_Code128Element(8, "(", 40, "(", 40, "08", "132212"))
            _lstCode128Elements.Add(New cls_Code128Element(9, ")", 41, ")", 41, "09", "221213"))
            _lstCode128Elements.Add(New cls_Code128Element(10, "*", 42, "*", 42, "10", "221312"))
            _lstCode128Elements.Add(New cls_Code128Element(11, "+", 43, "+", 43, "11", "231212"))
            _lstCode128Elements.Add(New cls_Code128Element(12, ",", 44, ",", 44, "12", "112232"))
            _lstCode128Elements.Add(New cls_Code128Element(13, "-", 45, "-", 45, "13", "122132"))
            _lstCode128Elements.Add(New cls_Code128Element(14, ".", 46, ".", 46, "14", "122231"))
            _lstCode128Elements.Add(New cls_Code128Element(15, "/", 47, "/", 47, "15", "113222"))
            _lstCode128Elements.Add(New cls_Code128Element(16, "0", 48, "0", 48, "16", "123122"))
            _lstCode128Elements.Add(New cls_Code128Element(17, "1", 49, "1", 49, "17", "123221"))
            _lstCode128Elements.Add(New cls_Code128Element(18, "2", 50, "2", 50, "18", "223211"))
            _lstCode128Elements.Add(New cls_Code128Element(19, "3", 51, "3", 51, "19", "221132"))
            _lstCode128Elements.Add(New cls_Code128Element(20, "4", 52, "4", 52, "20", "221231"))
            _lstCode128Elements.Add(New cls_Code128Element(21, "5", 53, "5", 53, "21", "213212"))
            _lstCode128Elements.Add(New cls_Code128Element(22, "6", 54, "6", 54, "22", "223112"))
            _lstCode128Elements.Add(New cls_Code128Element(23, "7", 55, "7", 55, "23", "312131"))
            _lstCode128Elements.Add(New cls_Code128Element(24, "8", 56, "8", 56, "24", "311222"))
            _lstCode128Elements.Add(New cls_Code128Element(25, "9", 57, "9", 57, "25", "321122"))
            _lstCode128Elements.Add(New cls_Code128Element(26, ":", 58, ":", 58, "26", "321221"))
            _lstCode128Elements.Add(New cls_Code128Element(27, ";", 59, ";", 59, "27", "312212"))
            _lstCode128Elements.Add(New cls_Code128Element(28, "<", 60, "<", 60, "28", "322112"))
            _lstCode128Elements.Add(New cls_Code128Element(29, "=", 61, "=", 61, "29", "322211"))
            _lstCode128Elements.Add(New cls_Code128Element(30, ">", 62, ">", 62, "30", "212123"))
            _lstCode128Elements.Add(New cls_Code128Element(31, "?", 63, "?", 63, "31", "212321"))
            _lstCode128Elements.Add(New cls_Code128Element(32, "@", 64, "@", 64, "32", "232121"))
            _lstCode128Elements.Add(New cls_Code128Element(33, "A", 65, "A", 65, "33", "111323"))
            _lstCode128Elements.Add(New cls_Code128Element(34, "B", 66, "B", 66, "34", "131123"))
            _lstCode128Elements.Add(New cls_Code128Element(35, "C", 67, "C", 67, "35", "131321"))
            _lstCode128Elements.Add(New cls_Code128Element(36, "D", 68, "D", 68, "36", "112313"))
            _lstCode128Elements.Add(New cls_Code128Element(37, "E", 69, "E", 69, "37", "132113"))
            _lstCode128Elements.Add(New cls_Code128Element(38, "F", 70, "F", 70, "38", "132311"))
            _lstCode128Elements.Add(New cls_Code128Element(39, "G", 71, "G", 71, "39", "211313"))
            _lstCode128Elements.Add(New cls_Code128Element(40, "H", 72, "H", 72, "40", "231113"))
            _lstCode128Elements.Add(New cls_Code128Element(41, "I", 73, "I", 73, "41", "231311"))
            _lstCode128Elements.Add(New cls_Code128Element(42, "J", 74, "J", 74, "42", "112133"))
            _lstCode128Elements.Add(New cls_Code128Element(43, "K", 75, "K", 75, "43", "112331"))
            _lstCode128Elements.Add(New cls_Code128Element(44, "L", 76, "L", 76, "44", "132131"))
            _lstCode128Elements.Add(New cls_Code128Element(45, "M", 77, "M", 77, "45", "113123"))
            _lstCode128Elements.Add(New cls_Code128Element(46, "N", 78, "N", 78, "46", "113321"))
            _lstCode128Elements.Add(New cls_Code128Element(47, "O", 79, "O", 79, "47", "133121"))
            _lstCode128Elements.Add(New cls_Code128Element(48, "P", 80, "P", 80, "48", "313121"))
            _lstCode128Elements.Add(New cls_Code128Element(49, "Q", 81, "Q", 81, "49", "211331"))
            _lstCode128Elements.Add(New cls_Code128Element(50, "R", 82, "R", 82, "50", "231131"))
            _lstCode128Elements.Add(New cls_Code128Element(51, "S", 83, "S", 83, "51", "213113"))
            _lstCode128Elements.Add(New cls_Code128Element(52, "T", 84, "T", 84, "52", "213311"))
            _lstCode128Elements.Add(New cls_Code128Element(53, "U", 85, "U", 85, "53", "213131"))
            _lstCode128Elements.Add(New cls_Code128Element(54, "V", 86, "V", 86, "54", "311123"))
            _lstCode128Elements.Add(New cls_Code128Element(55, "W", 87, "W", 87, "55", "311321"))
            _lstCode128Elements.Add(New cls_Code128Element(56, "X", 88, "X", 88, "56", "331121"))
            _lstCode128Elements.Add(New cls_Code128Element(57, "Y", 89, "Y", 89, "57", "312113"))
            _lstCode128Elements.Add(New cls_Code128Element(58, "Z", 90, "Z", 90, "58", "312311"))
            _lstCode128Elements.Add(New cls_Code128Element(59, "[", 91, "[", 91, "59", "332111"))
            _lstCode128Elements.Add(New cls_Code128Element(60, "\", 92, "\", 92, "60", "314111"))
            _lstCode128Elements.Add(New cls_Code128Element(61, "]", 93, "]", 93, "61", "221411"))
            _lstCode128Elements.Add(New cls_Code128Element(62, "^", 94, "^", 94, "62", "431111"))
            _lstCode128Elements.Add(New cls_Code128Element(63, "_", 95, "_", 95, "63", "111224"))
            _lstCode128Elements.Add(New cls_Code128Element(64, "NUL", 0, "`", 96, "64", "111422"))
            _lstCode128Elements.Add(New cls_Code128Element(65, "SOH", 1, "a", 97, "65", "121124"))
            _lstCode128Elements.Add(New cls_Code128Element(66, "STX", 2, "b", 98, "66", "121421"))
            _lstCode128Elements.Add(New cls_Code128Element(67, "ETX", 3, "c", 99, "67", "141122"))
            _lstCode128Elements.Add(New cls_Code128Element(68, "EOT", 4, "d", 100, "68", "141221"))
            _lstCode128Elements.Add(New cls_Code128Element(69, "ENQ", 5, "e", 101, "69", "112214"))
            _lstCode128Elements.Add(New cls_Code128Element(70, "ACK", 6, "f", 102, "70", "112412"))
            _lstCode128Elements.Add(New cls_Code128Element(71, "BEL", 7, "g", 103, "71", "122114"))
            _lstCode128Elements.Add(New cls_Code128Element(72, "BS", 8, "h", 104, "72", "122411"))
            _lstCode128Elements.Add(New cls_Code128Element(73, "HT", 9, "i", 105, "73", "142112"))
            _lstCode128Elements.Add(New cls_Code128Element(74, "LF", 10, "j", 106, "74", "142211"))
            _lstCode128Elements.Add(New cls_Code128Element(75, "VT", 11, "k", 107, "75", "241211"))
            _lstCode128Elements.Add(New cls_Code128Element(76, "FF", 12, "l", 108, "76", "221114"))
            _lstCode128Elements.Add(New cls_Code128Element(77, "CR", 13, "m", 109, "77", "413111"))
            _lstCode128Elements.Add(New cls_Code128Element(78, "SO", 14, "n", 110, "78", "241112"))
            _lstCode128Elements.Add(New cls_Code128Element(79, "SI", 15, "o", 111, "79", "134111"))
            _lstCode128Elements.Add(New cls_Code128Element(80, "DLE", 16, "p", 112, "80", "111242"))
            _lstCode128Elements.Add(New cls_Code128Element(81, "DC1", 17, "q", 113, "81", "121142"))
            _lstCode128Elements.Add(New cls_Code128Element(82, "DC2", 18, "r", 114, "82", "121241"))
            _lstCode128Elements.Add(New cls_Code128Element(83, "DC3", 19, "s", 115, "83", "114212"))
            _lstCode128Elements.Add(New cls_Code128Element(84, "DC4", 20, "t", 116, "84", "124112"))
            _lstCode128Elements.Add(New cls_Code128Element(85, "NAK", 21, "u", 117, "85", "124211"))
            _lstCode128Elements.Add(New cls_Code128Element(86, "SYN", 22, "v", 118, "86", "411212"))
            _lstCode128Elements.Add(New cls_Code128Element(87, "ETB", 23, "w", 119, "87", "421112"))
            _lstCode128Elements.Add(New cls_Code128Element(88, "CAN", 24, "x", 120, "88", "421211"))
            _lstCode128Elements.Add(New cls_Code128Element(89, "EM", 25, "y", 121, "89", "212141"))
            _lstCode128Elements.Add(New cls_Code128Element(90, "SUB", 26, "z", 122, "90", "214121"))
            _lstCode128Elements.Add(New cls_Code128Element(91, "ESC", 27, "{", 123, "91", "412121"))
            _lstCode128Elements.Add(New cls_Code128Element(92, "FS", 28, "|", 124, "92", "111143"))
            _lstCode128Elements.Add(New cls_Code128Element(93, "GS", 29, "}", 125, "93", "111341"))
            _lstCode128Elements.Add(New cls_Code128Element(94, "RS", 30, "~", 126, "94", "131141"))
            _lstCode128Elements.Add(New cls_Code128Element(95, "US", 31, "DEL", 127, "95", "114113"))
            ' Rows 96 to 105 hold the control symbols: function codes, set switches and start
            ' codes. BuildBarcode and CheckCodeSet find these by value or by names such as "CODEB"
            ' and "F1", so renaming their entries breaks those lookups.
            _lstCode128Elements.Add(New cls_Code128Element(96, "FNC3", 0, "FNC3", 0, "96", "114311"))
            _lstCode128Elements.Add(New cls_Code128Element(97, "FNC2", 0, "FNC2", 0, "97", "411113"))
            _lstCode128Elements.Add(New cls_Code128Element(98, "SHIFT", 0, "SHIFT", 0, "98", "411311"))
            _lstCode128Elements.Add(New cls_Code128Element(99, "CODEC", 0, "CODEC", 0, "99", "113141"))
            _lstCode128Elements.Add(New cls_Code128Element(100, "CODEB", 0, "FNC4", 0, "CODEB", "114131"))
            _lstCode128Elements.Add(New cls_Code128Element(101, "FNC4", 0, "CODEA", 0, "CODEA", "311141"))
            _lstCode128Elements.Add(New cls_Code128Element(102, "F1", 0, "F1", 0, "F1", "411131"))
            _lstCode128Elements.Add(New cls_Code128Element(103, "StartA", 0, "StartA", 0, "StartA", "211412"))
            _lstCode128Elements.Add(New cls_Code128Element(104, "Start B", 0, "StartB", 0, "StartB", "211214"))
            _lstCode128Elements.Add(New cls_Code128Element(105, "Start C", 0, "StartC", 0, "StartC", "211232"))


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
