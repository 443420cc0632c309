Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

''' <summary>
''' Saves and finds prices. A price is a PricingHeader row (a pricing code and its nine key values)
''' with PricingEffectiveDate rows (its values from a date) and their PricingQuantityBreak rows. A
''' key value of 0 is a general rate: when a search allows it, it serves every value of that key,
''' and the price whose key matches on most lines wins.
''' </summary>
Public Class clsPricing

    ''' <summary>
    ''' SQL that saves typPricing: its key (PricingHeader) is added unless the same key is there;
    ''' unless bSaveHeaderOnly, its effective-date row and quantity breaks replace any of that key
    ''' on the same EffectiveDate.
    ''' </summary>
    Public Shared Function GetSQL_SavePricing(ByVal typPricing As cls_Pricing, ByVal chlHandler As Handler, ByVal prmParameters As clsManageParameters,
                                              ByVal bSaveHeaderOnly As Boolean) As String
        Dim sSQL As String = ""
        Try
            Dim dbc As iDatabaseInterface = chlHandler.DatabaseObject
            Dim typHeader As cls_PricingHeader = typPricing.Pricing
            Dim sKey As String
            If typHeader.ID > 0 Then
                sKey = "[ID] = " & typHeader.ID
            Else
                sKey = "[PricingCodeID] = " & typHeader.PricingCodeID
                For n As Integer = 1 To 9
                    sKey &= " AND [PricingTableID_" & n & "] = " & typHeader.GetTableID(n)
                Next
                sSQL = " INSERT INTO [PricingHeader] ([PricingCodeID], [PricingTypeID]"
                For n As Integer = 1 To 9
                    sSQL &= ", [PricingTableID_" & n & "], [PricingTableTypeID_" & n & "]"
                Next
                sSQL &= ") SELECT " & typHeader.PricingCodeID & ", " & typHeader.PricingTypeID
                For n As Integer = 1 To 9
                    sSQL &= ", " & typHeader.GetTableID(n) & ", " & CLng(GetType(cls_PricingHeader).GetField("PricingTableTypeID_" & n).GetValue(typHeader))
                Next
                sSQL &= " WHERE NOT EXISTS (SELECT [ID] FROM [PricingHeader] WHERE " & sKey & ")" & vbNewLine
            End If
            If bSaveHeaderOnly OrElse typHeader.PricingEffectiveDate Is Nothing Then Return sSQL

            With typHeader.PricingEffectiveDate
                Dim sDate As String = dbc.Date2SQL(.EffectiveDate.Date)
                Dim sDateRows As String = "SELECT [ID] FROM [PricingEffectiveDate] WHERE [EffectiveDate] = " & sDate &
                                          " AND [PricingHeaderID] IN (SELECT [ID] FROM [PricingHeader] WHERE " & sKey & ")"
                sSQL &= " DELETE FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] IN (" & sDateRows & ")" & vbNewLine
                sSQL &= " DELETE FROM [PricingEffectiveDate] WHERE [ID] IN (" & sDateRows & ")" & vbNewLine
                sSQL &= " INSERT INTO [PricingEffectiveDate] ([PricingHeaderID], [EffectiveDate], [EndDate], [ReviewDate], [UseEndDate], [FixedValue]"
                sSQL &= ", [MinimumValue], [ClaimAmount], [MaximumQty], [MaximumQtyTypeEnum], [SupplierID], [Notes])"
                sSQL &= " SELECT [ID], " & sDate & ", " & DateOrNull(.EndDate, dbc) & ", " & DateOrNull(.ReviewDate, dbc) & ", " & If(._UseEndDate, 1, 0)
                sSQL &= ", " & Num(.FixedValue) & ", " & Num(.MinimumValue) & ", " & Num(.ClaimAmount) & ", " & Num(.MaximumQty)
                sSQL &= ", " & CInt(.MaximumQtyTypeEnum) & ", " & .SupplierID & ", " & dbc.Str2SQL(If(.Notes, ""))
                sSQL &= " FROM [PricingHeader] WHERE " & sKey & vbNewLine
                If .QuantityBreak IsNot Nothing Then
                    For Each entry As DictionaryEntry In .QuantityBreak
                        Dim typBreak As cls_PricingQuantityBreak = CType(entry.Value, cls_PricingQuantityBreak)
                        sSQL &= " INSERT INTO [PricingQuantityBreak] ([PricingEffectiveDateID], [QtyFrom], [QtyTo], [FixedValue], [ValuePerUnit])"
                        sSQL &= " SELECT [ID], " & Num(typBreak.QtyFrom) & ", " & Num(typBreak.QtyTo) & ", " & Num(typBreak.FixedValue) & ", " & Num(typBreak.ValuePerUnit)
                        sSQL &= " FROM [PricingEffectiveDate] WHERE [ID] IN (" & sDateRows & ")" & vbNewLine
                    Next
                End If
            End With
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The price of typSearch's code for the debtor in PricingTableID_1 (the other key lines as set
    ''' in typSearch, 0 not searched on) on its SearchDate; a general rate (debtor 0) serves a debtor
    ''' with none of its own. True fills FixedValue and PricingHeader; a failure goes to the handler and gives Error.
    ''' </summary>
    Public Shared Function GetDebtorPricingValues(ByVal typSearch As cls_PricingSearch, ByVal chlHandler As Handler,
                                                  ByVal prmParameters As clsManageParameters) As TrueFalseErrorType
        Dim eResult As TrueFalseErrorType = SearchPricing(typSearch, chlHandler, False, True, False)
        If eResult = TrueFalseErrorType.Error AndAlso chlHandler.DatabaseObject.GetErrorException IsNot Nothing Then
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
            chlHandler.DatabaseObject.ClearErrorException()
        End If
        Return eResult
    End Function

    ''' <summary>
    ''' The price of typSearch's code and key values on its SearchDate: the effective-date row with the
    ''' latest EffectiveDate on or before it (bExactDate: on it), not ended before it (an EndDate counts
    ''' when UseEndDate is set) unless bIncludeEnded. A key line searched with 0 is not searched on (a
    ''' price holding 0 there is preferred); with bAllowGeneralRates a price holding 0 on a searched line
    ''' serves any value, after those that match it. True fills typSearch.PricingHeader (with its quantity breaks) and
    ''' FixedValue; False when none; Error when the database fails (its error stays in the connector).
    ''' </summary>
    Friend Shared Function SearchPricing(ByVal typSearch As cls_PricingSearch, ByVal chlHandler As Handler, ByVal bExactDate As Boolean,
                                         ByVal bAllowGeneralRates As Boolean, ByVal bIncludeEnded As Boolean) As TrueFalseErrorType
        Try
            Dim dbc As iDatabaseInterface = chlHandler.DatabaseObject
            Dim hshParameters As New Hashtable From {{"@PricingCodeID", typSearch.PricingCodeID}, {"@Date", typSearch.SearchDate.Date}}
            Dim sSQL As String = "SELECT TOP 1 PH.*, ED.[ID] AS ED_ID, ED.[EffectiveDate], ED.[EndDate], ED.[ReviewDate], ED.[UseEndDate], ED.[FixedValue]"
            sSQL &= ", ED.[MinimumValue], ED.[ClaimAmount], ED.[MaximumQty], ED.[MaximumQtyTypeEnum], ED.[SupplierID], ED.[Notes]"
            sSQL &= " FROM [PricingHeader] PH INNER JOIN [PricingEffectiveDate] ED ON ED.[PricingHeaderID] = PH.[ID]"
            sSQL &= " WHERE PH.[PricingCodeID] = @PricingCodeID"
            Dim sMatched As String = "0"
            Dim sUnsearched As String = "0"
            For n As Integer = 1 To 9
                Dim lValue As Long = typSearch.GetTableID(n)
                hshParameters("@Table" & n) = lValue
                Dim sNonZero As String = " + CASE WHEN PH.[PricingTableID_" & n & "] = 0 THEN 0 ELSE 1 END"
                If lValue = 0 Then
                    sUnsearched &= sNonZero
                ElseIf bAllowGeneralRates Then
                    sSQL &= " AND (PH.[PricingTableID_" & n & "] = @Table" & n & " OR PH.[PricingTableID_" & n & "] = 0)"
                    sMatched &= sNonZero
                Else
                    sSQL &= " AND PH.[PricingTableID_" & n & "] = @Table" & n
                End If
            Next
            sSQL &= If(bExactDate, " AND ED.[EffectiveDate] = @Date", " AND ED.[EffectiveDate] <= @Date")
            If Not bIncludeEnded Then sSQL &= " AND (ED.[UseEndDate] = 0 OR ED.[EndDate] >= @Date)"
            sSQL &= " ORDER BY " & sMatched & " DESC, " & sUnsearched & ", ED.[EffectiveDate] DESC, ED.[ID] DESC"

            Dim dtsData As DataSet = dbc.GetDataSet(sSQL, hshParameters)
            Select Case dbc.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    Return TrueFalseErrorType.Error
                Case TrueFalseErrorType.True
                    Return TrueFalseErrorType.False
            End Select

            Dim drwRow As DataRow = dtsData.Tables(0).Rows(0)
            Dim typHeader As New cls_PricingHeader
            With typHeader
                .ID = CLng(drwRow("ID"))
                .PricingCodeID = LngOf(drwRow("PricingCodeID"))
                .PricingTypeID = LngOf(drwRow("PricingTypeID"))
                For n As Integer = 1 To 9
                    GetType(cls_PricingHeader).GetField("PricingTableID_" & n).SetValue(typHeader, LngOf(drwRow("PricingTableID_" & n)))
                    GetType(cls_PricingHeader).GetField("PricingTableTypeID_" & n).SetValue(typHeader, LngOf(drwRow("PricingTableTypeID_" & n)))
                Next
            End With
            With typHeader.PricingEffectiveDate
                .ID = CLng(drwRow("ED_ID"))
                .PricingHeaderID = typHeader.ID
                .EffectiveDate = CDate(drwRow("EffectiveDate"))
                If Not IsDBNull(drwRow("EndDate")) Then .EndDate = CDate(drwRow("EndDate"))
                If Not IsDBNull(drwRow("ReviewDate")) Then .ReviewDate = CDate(drwRow("ReviewDate"))
                ._UseEndDate = LngOf(drwRow("UseEndDate")) <> 0
                .FixedValue = DecOf(drwRow("FixedValue"))
                .MinimumValue = DecOf(drwRow("MinimumValue"))
                .ClaimAmount = DecOf(drwRow("ClaimAmount"))
                .MaximumQty = DecOf(drwRow("MaximumQty"))
                .MaximumQtyTypeEnum = CType(LngOf(drwRow("MaximumQtyTypeEnum")), clsPricingEffectiveDate.enumMaximumValueType)
                .SupplierID = LngOf(drwRow("SupplierID"))
                .Notes = If(IsDBNull(drwRow("Notes")), "", CStr(drwRow("Notes")))
                .QuantityBreak = New SortedList
                Dim dtsBreaks As DataSet = dbc.GetDataSet("SELECT * FROM [PricingQuantityBreak] WHERE [PricingEffectiveDateID] = @ID ORDER BY [QtyFrom], [ID]", New Hashtable From {{"@ID", .ID}})
                Select Case dbc.DatasetIsEmpty(dtsBreaks)
                    Case TrueFalseErrorType.Error
                        Return TrueFalseErrorType.Error
                    Case TrueFalseErrorType.False
                        For Each drwBreak As DataRow In dtsBreaks.Tables(0).Rows
                            .QuantityBreak.Add(.QuantityBreak.Count + 1, New cls_PricingQuantityBreak With {
                                               .ID = CLng(drwBreak("ID")), .PricingEffectiveDateID = typHeader.PricingEffectiveDate.ID,
                                               .QtyFrom = DecOf(drwBreak("QtyFrom")), .QtyTo = DecOf(drwBreak("QtyTo")),
                                               .FixedValue = DecOf(drwBreak("FixedValue")), .ValuePerUnit = DecOf(drwBreak("ValuePerUnit"))})
                        Next
                End Select
            End With
            typSearch.PricingHeader = typHeader
            typSearch.FixedValue = typHeader.PricingEffectiveDate.FixedValue
            Return TrueFalseErrorType.True
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return TrueFalseErrorType.Error
    End Function

    Friend Shared Function LngOf(ByVal oValue As Object) As Long
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        Return CLng(oValue)
    End Function

    Friend Shared Function DecOf(ByVal oValue As Object) As Decimal
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        Return CDec(oValue)
    End Function

    ''' <summary>A number as SQL text, with "." whatever the culture.</summary>
    Friend Shared Function Num(ByVal decValue As Decimal) As String
        Return decValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A date as SQL text; NULL for an unset date.</summary>
    Friend Shared Function DateOrNull(ByVal dteValue As Date, ByVal dbc As iDatabaseInterface) As String
        If dteValue = Date.MinValue Then Return "NULL"
        Return dbc.Date2SQL(dteValue)
    End Function
End Class

''' <summary>Reads pricing codes (PRICING_CODE rows) and their tables; see clsNewPricingCodeVariables.</summary>
Public Class clsPricingCode

    ''' <summary>
    ''' The pricing code with this ID and its tables; Nothing when there is none (with bActiveOnly,
    ''' none that is active) or on an error, which goes to the handler.
    ''' </summary>
    Public Shared Function GetPricingCodeVars(ByVal lPricingCodeID As Long, ByVal chlHandler As Handler, ByVal prmParameters As clsManageParameters,
                                              ByVal bActiveOnly As Boolean) As clsNewPricingCodeVariables
        Try
            If lPricingCodeID <= 0 Then Return Nothing
            Dim dbc As iDatabaseInterface = chlHandler.DatabaseObject
            Dim prmCode As cls_Param = clsPricingCode.ReadParam(" WHERE [Param] = " & dbc.Str2SQL("PRICING_CODE") & " AND [ID] = " & lPricingCodeID &
                                                         If(bActiveOnly, " AND [Active] = 1", ""), chlHandler)
            If prmCode.ID <= 0 Then Return Nothing

            Dim typVars As New clsNewPricingCodeVariables With {._chlHandler = chlHandler, .prmPricingCode = prmCode,
                                                               .IsQuantityBreak = prmCode.FlagField1 <> 0, .IsHideMinimumValue = prmCode.FlagField2 <> 0}
            If prmCode.NumField10 > 0 Then typVars.eInternalPricingEnum = CLng(clsPricingCode.ReadParam(" WHERE [ID] = " & CLng(prmCode.NumField10), chlHandler).NumField1)
            Dim lTypeID As Long = CLng(Val(prmCode.TextField3))
            If lTypeID > 0 Then typVars.MainPricingType = CType(CInt(clsPricingCode.ReadParam(" WHERE [ID] = " & lTypeID, chlHandler).NumField1), enumPricingType)
            For n As Integer = 1 To 9
                Dim lTableID As Long = CLng(GetType(cls_Param).GetProperty("NumField" & n).GetValue(prmCode, Nothing))
                If lTableID <= 0 Then Continue For
                Dim prmTable As cls_Param = clsPricingCode.ReadParam(" WHERE [ID] = " & lTableID, chlHandler)
                typVars.lstCodeTables.Add(New clsNewPricingCodeVariables.clsPricingTable With {
                                          .TableTypeID = lTableID, .PricingTableLineNumber = n, .TableParamClass = prmTable,
                                          .TableTypeEnum = CType(CInt(prmTable.NumField1), enumPricingTableType)})
            Next
            Return typVars
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The first PARAM row (lowest ID) that sWhereClause (" WHERE ...") selects; an empty cls_Param
    ''' (ID 0) when none or when the database fails, which goes to the handler.
    ''' </summary>
    Friend Shared Function ReadParam(ByVal sWhereClause As String, ByVal chlHandler As Handler) As cls_Param
        Dim dbc As iDatabaseInterface = chlHandler.DatabaseObject
        Dim dtsData As DataSet = dbc.GetDataSet("SELECT * FROM [Param] " & sWhereClause & " ORDER BY [ID]")
        Select Case dbc.DatasetIsEmpty(dtsData)
            Case TrueFalseErrorType.Error
                chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbc.GetErrorException, MsgBoxStyle.Critical)
                dbc.ClearErrorException()
            Case TrueFalseErrorType.False
                Return New clsManageParameters With {.CentralHandler = chlHandler}.PopulateParam(dtsData, 0)
        End Select
        Return New cls_Param
    End Function
End Class

''' <summary>Looks up pricing codes (PRICING_CODE rows) by their code.</summary>
Public Class PricingCodeInformation
    Private ReadOnly _chlHandler As Handler

    Public Sub New(ByVal chlHandler As Handler, ByVal prmParameters As clsManageParameters)
        _chlHandler = chlHandler
    End Sub

    ''' <summary>The field eReturnType of the pricing code sCode (of an empty parameter, so ID 0, when there is none).</summary>
    Public Function GetData(ByVal sCode As String, ByVal eReturnType As ReturnTypes) As Object
        Try
            Dim dbc As iDatabaseInterface = _chlHandler.DatabaseObject
            Dim prmCode As cls_Param = clsPricingCode.ReadParam(" WHERE [Param] = " & dbc.Str2SQL("PRICING_CODE") & " AND [Code] = " & dbc.Str2SQL(sCode), _chlHandler)
            Return GetType(cls_Param).GetProperty(eReturnType.ToString).GetValue(prmCode, Nothing)
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function
End Class
