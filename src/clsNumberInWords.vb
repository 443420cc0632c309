' Turns whole numbers and money amounts into words using number words loaded from the
' NUMBER_TRANSLATION parameters into a shared table. Words_Money splits an amount into dollars and
' cents and passes each part to Words_Integer. Words_Integer loads the shared state on first use,
' when the current language changes, or when a reload is forced. It then walks the power values
' from largest to smallest and hands each group of up to three digits to Words_1_999, which uses
' Words_1_99 for the part below a hundred. All of these methods read the same shared words,
' separators and power values, so InitialiseWords must have run before any of them.
Imports CommonLibrary


Public Class clsNumberInWords
   ''' <summary>
   ''' Keyed by the number as a string ("1", "20", "100", "1000") or by a fixed word key ("Dollar",
   ''' "Cents", "and", "ZeroCents"); Nothing until the first successful load.
   ''' </summary>
   Private Shared _hstWords As Hashtable   ' Holds all the words to be retrieved
   Private Shared _lLastLanguageID As Long ' Language used the last time the words were loaded; so we can reload the words if the user presses [Alt] + [L]
   Private Shared _bAltTranslation As Boolean      ' Do we use the alternative translations?
   Private Shared _bZeroCents As Boolean           ' Whether or not to display Zero cents if the cents = 0.00
   Private Shared _sOne As String
   Private Shared _sAnd As String         ' How do we separate the hundreds from the tens?  "and" or "and" or ","?
   Private Shared _sSpace As String       ' Placed after a comma
   Private Shared _sComma As String
   ''' <summary>
   ''' Group sizes in descending order; Words_Integer divides by each in turn, so the last entry
   ''' decides which remainder still gets words.
   ''' </summary>
   Private Shared _decPowerValue() As Integer      ' How many cycles (billions, millions, thousands etc)


#Region "Initialisation"
   ''' <summary>
   ''' Fills every shared field. If the number parameter set is empty it returns before touching
   ''' anything, so the old words and old language ID remain and the next call tries the load again.
   ''' </summary>
   Private Shared Sub InitialiseWords(ByVal typConnection As clsConnectionVars)
      Try
         Dim datNumbers As DataSet = typConnection.prmParameters.GetParamDataset("NUMBER_TRANSLATION", True, True)
         If typConnection.dbcConnector.DatasetIsEmpty(datNumbers) Then
            Exit Sub
         End If

         _hstWords = New Hashtable()

         For nRowIndex As Integer = 0 To datNumbers.Tables(0).Rows.Count - 1
            With datNumbers.Tables(0).Rows(nRowIndex)
               Dim ValueDataType As Integer
               ' Parsing and then calling ToString again gives a plain integer key, so the lookups
               ' by iNum.ToString elsewhere find it; a later row with the same number overwrites
               ' an earlier one.
               ValueDataType = Integer.Parse(.Item("NumField1").ToString, System.Globalization.NumberStyles.Any)    ' The number to be replaced; e.g. 1, 2, 3, 20 etc...
               _hstWords.Item(ValueDataType.ToString) = .Item("Code").ToString  ' The word to replace the number with; e.g. "One", "Two", "Twenty" etc...
            End With
         Next

         ' Each currency or joining word comes from the TRANSLATIONS parameters and falls back to
         ' its English key when that lookup returns nothing.
         _hstWords.Item("Dollar") = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Dollar", SearchParam_SortByTypes.Description)
         If _hstWords.Item("Dollar") = "" Then _hstWords.Item("Dollar") = "Dollar"

         _hstWords.Item("Dollars") = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Dollars", SearchParam_SortByTypes.Description)
         If _hstWords.Item("Dollars") = "" Then _hstWords.Item("Dollars") = "Dollars"

         _hstWords.Item("Cent") = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Cent", SearchParam_SortByTypes.Description)
         If _hstWords.Item("Cent") = "" Then _hstWords.Item("Cent") = "Cent"

         _hstWords.Item("Cents") = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "Cents", SearchParam_SortByTypes.Description)
         If _hstWords.Item("Cents") = "" Then _hstWords.Item("Cents") = "Cents"

         _hstWords.Item("and") = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "and", SearchParam_SortByTypes.Description)
         If _hstWords.Item("and") = "" Then _hstWords.Item("and") = "and"

         _hstWords.Item("ZeroCents") = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.Code, "zero cents", SearchParam_SortByTypes.Description)
         If _hstWords.Item("ZeroCents") = "" Then _hstWords.Item("ZeroCents") = "zero cents"

         ' Words_Money compares a spelled-out part with this word to choose between singular and
         ' plural units.
         _sOne = _hstWords.Item("1")

         ' Check whether we use the alternative translations... OR use the standard ones
         _bAltTranslation = clsCommonFunctions.YesNoToBoolean(Val(typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", SearchParam_SortByTypes.Code, "ALTNUMBERTRANSLATION").Value), typConnection)

         ' In alternative mode, four Y/N characters in the preference description switch on, in
         ' this order, the "and" word, the space, the comma, and the zero-cents wording.
         If _bAltTranslation Then
            ' We are using the alternative translations
            _sAnd = ""
            _sSpace = ""
            _sComma = ""
            Dim sAlphas As String
            sAlphas = typConnection.prmParameters.GetParamID("SYS_PREFERENCES", SearchParam_Types.Code, "ALTNUMBERTRANSLATION", SearchParam_SortByTypes.Description)

            sAlphas &= "    "  ' This is in case the 15th alpha is empty; because painterbase seems to treat an empty string in a 60 character string as 1 space.  So... 15 x 4 = 60
            sAlphas = sAlphas.Substring(0, 4)
            If sAlphas.Substring(0, 1) = "Y" Then _sAnd = _hstWords.Item("and")
            If sAlphas.Substring(1, 1) = "Y" Then _sSpace = " "
            If sAlphas.Substring(2, 1) = "Y" Then _sComma = ","
            _bZeroCents = (sAlphas.Substring(3, 1) = "Y")
         Else
            ' We are using the standard translations
            _sAnd = _hstWords.Item("and")
            _sSpace = " "
            _sComma = ","
            _bZeroCents = False

         End If

         ' Initialise the Last language ID is used in case the user changes languages using the [Alt] + [L] key combination
         InitialisePowerValues(_bAltTranslation, typConnection)
         ' Stored only after a complete load, so Words_Integer reloads only when the language
         ' differs from this value.
         _lLastLanguageID = sysInfo.CurrentLanguageID

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

   End Sub

   ''' <summary>
   ''' In alternative mode, reads the group sizes from NUMBER_POWER_VALUES. An empty set or any zero
   ''' value, which would make Words_Integer divide by zero, falls back to billion, million,
   ''' thousand and one. Standard mode always uses these fallback values.
   ''' </summary>
   Private Shared Sub InitialisePowerValues(ByVal bAltTranslation As Boolean, ByVal typConnection As clsConnectionVars)
      Try
         Dim bUseDefault As Boolean
         If bAltTranslation Then
            ' Default values
            Dim datNumbers As DataSet = typConnection.prmParameters.GetParamDataset("NUMBER_POWER_VALUES", True, True)
            If typConnection.dbcConnector.DatasetIsEmpty(datNumbers) Then
               bUseDefault = True
               GoTo PowerCycles
            End If
            Dim dvSort As New DataView(datNumbers.Tables(0))
            ' Sorting in descending order makes Words_Integer take the largest group first,
            ' whatever order the rows were stored in.
            dvSort.Sort = "Numfield1 DESC"
            ReDim _decPowerValue(dvSort.Count - 1)

            For nRowIndex As Integer = 0 To dvSort.Count - 1
               With dvSort(nRowIndex)
                  _decPowerValue(nRowIndex) = CInt(.Item("NumField1"))
                  If _decPowerValue(nRowIndex) = 0 Then
                     bUseDefault = True
                     GoTo PowerCycles
                  End If
               End With
            Next
         Else
            bUseDefault = True
         End If
PowerCycles:
         If bUseDefault Then
            ' Standard values
            ReDim _decPowerValue(3)
            _decPowerValue(0) = 1000000000
            _decPowerValue(1) = 1000000
            _decPowerValue(2) = 1000
            _decPowerValue(3) = 1
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Sub

#End Region


#Region "Number To Words (1 - 999)"
   ''' <summary>
   ''' Splits iNum into the hundreds digit (iDivider) and the remainder (iValue); e.g. 105 gives 1
   ''' and 5, which becomes "One Hundred and Five" when the table holds English words. bShowAnd puts
   ''' "and" before a remainder that has no hundreds, so 5 becomes "and Five". Zero gives an empty
   ''' string.
   ''' </summary>
   Private Shared Function Words_1_999(ByVal iNum As Integer, ByVal bShowAnd As Boolean, ByVal typConnection As clsConnectionVars) As String
      ' Returns the number between 1 and 999 as a word
      Dim sAnswer As String = ""
      Try
         Dim iDivider As Integer = iNum \ 100
         Dim iValue As Integer = iNum - (iDivider * 100)

         If iDivider > 0 Then
            sAnswer = _hstWords.Item(iDivider.ToString) & _sSpace & _hstWords.Item("100") & _sSpace
         End If

         If iValue > 0 Then
            If iDivider > 0 Or bShowAnd Then
               sAnswer &= _sAnd & _sSpace
            End If
            sAnswer &= Words_1_99(iValue, typConnection)
         End If

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sAnswer.TrimEnd

   End Function
   Private Shared Function Words_1_99(ByVal iNumber As Integer, ByVal typConnection As clsConnectionVars) As String
      ' Returns the number between 1 and 99 as a word
      Dim sAnswer As String = ""
      Try
         ' Numbers below 20 have their own word in the table, so they are looked up whole; above
         ' that, tens and units are joined, e.g. 45 becomes the word for "40" and then the word
         ' for "5".
         Dim iDivider As Integer = iNumber \ 10 ' Actual value is less than 20
         If iDivider <= 1 Then
            sAnswer = _hstWords.Item(iNumber.ToString)
         Else
            ' 20 - 99
            sAnswer = _hstWords.Item((iDivider * 10).ToString)
            ' An exact multiple of ten, such as 40, gets no unit word, because the table has no
            ' entry for a unit of zero.
            If iNumber <> iDivider * 10 Then sAnswer &= _sSpace & _hstWords.Item((iNumber - (iDivider * 10)).ToString)
         End If

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sAnswer.Trim

   End Function
#End Region

   ''' <summary>
   ''' Zero, or any value below the smallest power value, matches no group and returns an empty
   ''' string; Words_Money replaces that with the word for "0".
   ''' </summary>
   Public Shared Function Words_Integer(ByVal decNum As Decimal, ByVal typConnection As clsConnectionVars, Optional ByVal bForceInitialise As Boolean = False) As String
      Dim sAnswer As String = ""
      Dim dblValue As Double
      Dim sTemp As String
      Try
         ' Max number = 999 999 999 999
         sAnswer = ""
         ' A reload is triggered on first use, on a change of language, or when the caller forces
         ' it; if the words still cannot be loaded, the function returns an empty string.
         If _hstWords Is Nothing Or _lLastLanguageID <> sysInfo.CurrentLanguageID Or bForceInitialise Then
            InitialiseWords(typConnection)
            If _hstWords Is Nothing Then Return ""
         End If

         For nIndex As Integer = 0 To _decPowerValue.Count - 1
            If decNum >= _decPowerValue(nIndex) Then
               ' Whole number of units of this group size; e.g. 1234567 with standard values gives
               ' 1 for the millions, 234 for the thousands and 567 for the ones.
               dblValue = Math.Round(Int(decNum / _decPowerValue(nIndex)), 0)
               sTemp = ""
               ' The units group asks for "and" only when larger groups came first, so 1005
               ' becomes "One Thousand and Five" but 5 is simply "Five".
               If _decPowerValue(nIndex) = 1 Then
                  ' Last 1 - 999
                  sTemp &= Words_1_999(dblValue, sAnswer <> "", typConnection)

               ElseIf nIndex = 0 Then
                  ' 1000 - whatever
                  sTemp &= Words_Integer(dblValue, typConnection) & _sSpace & _hstWords.Item(_decPowerValue(nIndex).ToString)

               Else
                  ' Thousands; Millions; Billions....
                  sTemp &= Words_1_999(dblValue, False, typConnection) & _sSpace & _hstWords.Item(_decPowerValue(nIndex).ToString)
               End If

               ' Don't add the comma in front of "and"
               If sAnswer <> "" AndAlso sTemp.Length > 3 AndAlso (_sAnd = "" OrElse Not sTemp.StartsWith(_sAnd, StringComparison.Ordinal)) Then
                  ' Groups after the first are separated by a comma unless the new text begins
                  ' with "and": 1234567 gives "One Million, Two Hundred and Thirty Four Thousand,
                  ' Five Hundred and Sixty Seven", while 1005 gets no comma.
                  sAnswer &= _sComma
               End If

               sAnswer &= _sSpace & sTemp
               ' The part already written is removed, so the smaller groups see only what is left.
               decNum -= (dblValue * _decPowerValue(nIndex))
            End If
         Next        ' Power Values

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
      Return sAnswer.Trim
   End Function

   ''' <summary>
   ''' Rounding to two places first keeps the cents within 0 to 99. For 1.05 the result is "One
   ''' Dollar and Five Cents", and for 0.5 it is "Zero Dollars and Fifty Cents" when the table holds
   ''' English words.
   ''' </summary>
   Public Shared Function Words_Money(ByVal num As Decimal, ByVal typConnection As clsConnectionVars, Optional ByVal bForceInitialise As Boolean = False) As String
      Dim sDollars As String = ""
      Dim sAnswer As String = ""
      Dim sCents As String = ""
      Dim dblDollars As Double, dblCents As Double
      Try
         num = Math.Round(num, 2)
         dblDollars = Int(num)

         sDollars = Words_Integer(dblDollars, typConnection, bForceInitialise)
         ' Zero dollars comes back empty from Words_Integer, so the word for "0" is used.
         If sDollars = "" Then sDollars = _hstWords("0")
         ' Only an amount that spells out as exactly the word for one takes the singular unit; the
         ' comparison ignores case.
         If sDollars.ToLower = _sOne.ToLower Then
            sDollars &= _sSpace & _hstWords.Item("Dollar")
         Else
            sDollars &= _sSpace & _hstWords.Item("Dollars")
         End If

         ' Cents come from the rounded fractional part, e.g. 12.34 minus 12 gives 0.34, which
         ' times 100 is 34.
         dblCents = Math.Round((num - dblDollars) * 100)
         ' When the zero-cents option is on, 0 cents becomes the configured phrase instead of the
         ' word for zero plus "Cents".
         If _bZeroCents And dblCents = 0 Then
            sCents = _hstWords.Item("ZeroCents")
         Else
            sCents = Words_Integer(dblCents, typConnection)
            If sCents = "" Then sCents = _hstWords("0")
            If sCents.ToLower = _sOne.ToLower Then
               sCents &= _sSpace & _hstWords.Item("Cent")
            Else
               sCents &= _sSpace & _hstWords.Item("Cents")
            End If
         End If

         sAnswer = sDollars & _sSpace & _sAnd & _sSpace & sCents

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
      Return sAnswer.Trim
   End Function

End Class
