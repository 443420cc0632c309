Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

''' <summary>
''' A pricing code as set up (its PRICING_CODE parameter and the tables that key its prices), with
''' the table values set for a search.
''' PRICING_CODE row: NumField1..NumField9 the PRICING_TABLE row of key line 1..9 (0 = no table),
''' NumField10 the INTERNAL_PRICING_CODE row, TextField1 the unit of its values (caption suffix),
''' TextField2 the unit of its minimum and per-unit values, TextField3 its PRICINGCODE_TYPE row,
''' FlagField1 set when it prices by quantity breaks, FlagField2 set when it has no minimum value.
''' PRICING_TABLE row: NumField1 the enumPricingTableType, TextField1 the table its values are IDs
''' of and TextField2 the column of that table shown for a value (blank: the ID itself is shown).
''' </summary>
Public Class clsNewPricingCodeVariables

    ''' <summary>What the price grid of GetSQL_PricingCode shows besides the keys, dates and values.</summary>
    <Flags>
    Public Enum eGridContents
        None = 0
        ''' <summary>The minimum value.</summary>
        Minimum = 1
        ''' <summary>The maximum quantity and what it limits.</summary>
        Maximum = 2
        ''' <summary>The first effective date of the row's key.</summary>
        SystemMinimumDay = 4
        ''' <summary>The lowest quantity of the row's quantity breaks.</summary>
        SystemMinumum = 8
        ''' <summary>The highest quantity of the row's quantity breaks.</summary>
        SystemMaximum = 16
        ''' <summary>Leaves the minimum value out even when Minimum is asked for.</summary>
        DoNotShowMinimumValue = 32
    End Enum

    ''' <summary>What a grid column of a table holds: the value's ID, or what is shown for it.</summary>
    Public Enum enumGeneralFieldType
        IDField = 1
        ValueField = 2
    End Enum

    ''' <summary>One grid column of a table: its name in the grid SQL and its caption.</summary>
    Public Class clsTableSQLInfo
        Public ColumnName As String = ""
        Public GridCaption As String = ""
        Public GeneralType As enumGeneralFieldType
    End Class

    ''' <summary>One of the code's tables: what it holds, its key line, and the value set for a search.</summary>
    Public Class clsPricingTable
        Public TableTypeEnum As enumPricingTableType
        ''' <summary>The ID of its PRICING_TABLE row (stored in PricingHeader.PricingTableTypeID_n).</summary>
        Public TableTypeID As Long
        ''' <summary>The key line (1 to 9) whose PricingTableID_n holds its value.</summary>
        Public PricingTableLineNumber As Integer
        ''' <summary>Its PRICING_TABLE row.</summary>
        Public TableParamClass As New cls_Param
        ''' <summary>Its columns in the grid of GetSQL_PricingCode; Nothing until that is built.</summary>
        Public SQLColumns As List(Of clsTableSQLInfo)
        ''' <summary>The value set by SetPricingTableID.</summary>
        Public TableValue As Long
    End Class

    Public prmPricingCode As New ManageParameters.cls_Param
    Public lstCodeTables As New List(Of clsPricingTable)
    Public IsQuantityBreak As Boolean
    Public IsHideMinimumValue As Boolean
    Public eInternalPricingEnum As Long
    Public MainPricingType As enumPricingType
    Friend _chlHandler As Handler

    ''' <summary>"Caption" followed by the unit sSuffix when there is one: "Value kg".</summary>
    Public Function CaptionWithSuffix(ByVal sCaption As String, ByVal sSuffix As String) As String
        If sSuffix Is Nothing OrElse sSuffix.Trim = "" Then Return sCaption
        Return sCaption & " " & sSuffix.Trim
    End Function

    ''' <summary>The caption of a table that has no grid column: its description, else its code, else its type.</summary>
    Public Function GetDominantDisplayCaption(ByVal typTable As clsPricingTable) As String
        If typTable.TableParamClass IsNot Nothing Then
            If typTable.TableParamClass.Description.Trim <> "" Then Return typTable.TableParamClass.Description.Trim
            If typTable.TableParamClass.Code.Trim <> "" Then Return typTable.TableParamClass.Code.Trim
        End If
        Return typTable.TableTypeEnum.ToString
    End Function

    ''' <summary>Sets the value of each of the code's tables of type eTableType.</summary>
    Public Sub SetPricingTableID(ByVal eTableType As enumPricingTableType, ByVal lID As Long)
        For Each typTable As clsPricingTable In lstCodeTables
            If typTable.TableTypeEnum = eTableType Then typTable.TableValue = lID
        Next
    End Sub

    ''' <summary>
    ''' Makes typSearch a search of this code on dteDate, with the table values set so far on their
    ''' key lines (0 on the others); eSource says what is being priced (INVOICE: a whole invoice).
    ''' </summary>
    Public Sub AssignToPricingSearch(ByVal typSearch As cls_PricingSearch, ByVal dteDate As Date, ByVal eSource As enumPricingTableType)
        With typSearch
            .PricingCodeID = prmPricingCode.ID
            .SearchDate = dteDate
            .IsQuantityBreak = If(IsQuantityBreak, 1, 0)
            For i As Integer = 1 To 9
                .SetTableID(i, 0)
            Next
            For Each typTable As clsPricingTable In lstCodeTables
                .SetTableID(typTable.PricingTableLineNumber, typTable.TableValue)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Finds the price of typSearch: see clsPricing.SearchPricing. True fills typSearch.PricingHeader
    ''' and FixedValue; False is no price; Error leaves the failure in the connector's error.
    ''' </summary>
    Public Function SearchPricingValues(ByVal typSearch As cls_PricingSearch, ByVal bExactDate As Boolean, ByVal bAllowGeneralRates As Boolean,
                                        ByVal bIncludeEnded As Boolean) As TrueFalseErrorType
        Return clsPricing.SearchPricing(typSearch, _chlHandler, bExactDate, bAllowGeneralRates, bIncludeEnded)
    End Function

    ''' <summary>
    ''' The parameter that a found price holds in its iIndex-th (from 0) table of type eTableType
    ''' (for PRICING_HEADER: how the value applies, in its NumField1), put into prmValue. False when
    ''' the code has no such table or the price holds no value there.
    ''' </summary>
    Public Function GetFeedBack(ByVal typHeader As cls_PricingHeader, ByVal eTableType As enumPricingTableType, ByVal iIndex As Integer,
                                ByRef prmValue As cls_Param) As Boolean
        Try
            Dim lstTables As List(Of clsPricingTable) = lstCodeTables.Where(Function(x) x.TableTypeEnum = eTableType).ToList
            If typHeader Is Nothing OrElse iIndex < 0 OrElse iIndex >= lstTables.Count Then Return False
            Dim lValue As Long = typHeader.GetTableID(lstTables(iIndex).PricingTableLineNumber)
            If lValue <= 0 Then Return False
            Dim prmFound As cls_Param = clsPricingCode.ReadParam(" WHERE [ID] = " & lValue, _chlHandler)
            If prmFound.ID <= 0 Then Return False
            prmValue = prmFound
            Return True
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' SQL of the price grid of this code: one row per key and effective date, the key's tables as
    ''' columns (T{n}_ID and T{n}_Value, described in each table's SQLColumns), the dates and values,
    ''' and what eFlags asks for. Table values of typCriteria above 0 and its SearchDate (when set:
    ''' prices in force on it) narrow the rows.
    ''' </summary>
    Public Function GetSQL_PricingCode(ByVal typCriteria As cls_PricingSearch, ByVal eFlags As eGridContents) As String
        Dim sSQL As String = ""
        Try
            Dim dbc As iDatabaseInterface = _chlHandler.DatabaseObject
            Dim sSelect As String = "SELECT PH.[ID] AS PricingHeaderID, ED.[ID] AS PricingEffectiveDateID"
            Dim sFrom As String = " FROM [PricingHeader] PH INNER JOIN [PricingEffectiveDate] ED ON ED.[PricingHeaderID] = PH.[ID]"
            Dim sWhere As String = " WHERE PH.[PricingCodeID] = " & prmPricingCode.ID

            For Each typTable As clsPricingTable In lstCodeTables.OrderBy(Function(x) x.PricingTableLineNumber)
                Dim n As Integer = typTable.PricingTableLineNumber
                Dim sIDColumn As String = "PH.[PricingTableID_" & n & "]"
                Dim sCaption As String = GetDominantDisplayCaption(typTable)
                typTable.SQLColumns = New List(Of clsTableSQLInfo)
                typTable.SQLColumns.Add(New clsTableSQLInfo With {.ColumnName = "T" & n & "_ID", .GridCaption = sCaption & " ID",
                                                                  .GeneralType = enumGeneralFieldType.IDField})
                typTable.SQLColumns.Add(New clsTableSQLInfo With {.ColumnName = "T" & n & "_Value", .GridCaption = sCaption,
                                                                  .GeneralType = enumGeneralFieldType.ValueField})
                sSelect &= ", " & sIDColumn & " AS T" & n & "_ID"
                Dim sTable As String = typTable.TableParamClass.TextField1.Trim
                Dim sColumn As String = typTable.TableParamClass.TextField2.Trim
                If sTable <> "" AndAlso sColumn <> "" Then
                    sSelect &= ", T" & n & ".[" & sColumn & "] AS T" & n & "_Value"
                    sFrom &= " LEFT JOIN [" & sTable & "] T" & n & " ON T" & n & ".[ID] = " & sIDColumn
                Else
                    sSelect &= ", " & sIDColumn & " AS T" & n & "_Value"
                End If
                If typCriteria IsNot Nothing AndAlso typCriteria.GetTableID(n) > 0 Then sWhere &= " AND " & sIDColumn & " = " & typCriteria.GetTableID(n)
            Next

            sSelect &= ", ED.[EffectiveDate], ED.[EndDate], ED.[ReviewDate], ED.[FixedValue]"
            If (eFlags And eGridContents.Minimum) <> 0 AndAlso (eFlags And eGridContents.DoNotShowMinimumValue) = 0 Then sSelect &= ", ED.[MinimumValue]"
            If (eFlags And eGridContents.Maximum) <> 0 Then sSelect &= ", ED.[MaximumQty], ED.[MaximumQtyTypeEnum]"
            If (eFlags And eGridContents.SystemMinimumDay) <> 0 Then
                sSelect &= ", (SELECT MIN(E2.[EffectiveDate]) FROM [PricingEffectiveDate] E2 WHERE E2.[PricingHeaderID] = PH.[ID]) AS FirstEffectiveDate"
            End If
            If (eFlags And eGridContents.SystemMinumum) <> 0 Then
                sSelect &= ", (SELECT MIN(QB.[QtyFrom]) FROM [PricingQuantityBreak] QB WHERE QB.[PricingEffectiveDateID] = ED.[ID]) AS MinimumQty"
            End If
            If (eFlags And eGridContents.SystemMaximum) <> 0 Then
                sSelect &= ", (SELECT MAX(QB.[QtyTo]) FROM [PricingQuantityBreak] QB WHERE QB.[PricingEffectiveDateID] = ED.[ID]) AS MaximumQtyTo"
            End If
            sSelect &= ", ED.[Notes]"

            If typCriteria IsNot Nothing AndAlso typCriteria.SearchDate > Date.MinValue Then
                sWhere &= " AND ED.[EffectiveDate] <= " & dbc.Date2SQL(typCriteria.SearchDate.Date)
                sWhere &= " AND (ED.[UseEndDate] = 0 OR ED.[EndDate] >= " & dbc.Date2SQL(typCriteria.SearchDate.Date) & ")"
            End If
            sSQL = sSelect & sFrom & sWhere & " ORDER BY PH.[ID], ED.[EffectiveDate]"
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
End Class

''' <summary>A price search: the code, its table values and the date, and what was found.</summary>
Public Class cls_PricingSearch
    Public PricingCodeID As Long
    Public PricingTableID_1 As Long
    Public PricingTableID_2 As Long
    Public PricingTableID_3 As Long
    Public PricingTableID_4 As Long
    Public PricingTableID_5 As Long
    Public PricingTableID_6 As Long
    Public PricingTableID_7 As Long
    Public PricingTableID_8 As Long
    Public PricingTableID_9 As Long
    Public SearchDate As Date
    Public IsQuantityBreak As Integer
    Public FixedValue As Decimal
    Public PricingHeader As New cls_PricingHeader

    ''' <summary>The value of key line n (1 to 9).</summary>
    Friend Function GetTableID(ByVal n As Integer) As Long
        Select Case n
            Case 1 : Return PricingTableID_1
            Case 2 : Return PricingTableID_2
            Case 3 : Return PricingTableID_3
            Case 4 : Return PricingTableID_4
            Case 5 : Return PricingTableID_5
            Case 6 : Return PricingTableID_6
            Case 7 : Return PricingTableID_7
            Case 8 : Return PricingTableID_8
            Case 9 : Return PricingTableID_9
        End Select
        Return 0
    End Function

    Friend Sub SetTableID(ByVal n As Integer, ByVal lValue As Long)
        Select Case n
            Case 1 : PricingTableID_1 = lValue
            Case 2 : PricingTableID_2 = lValue
            Case 3 : PricingTableID_3 = lValue
            Case 4 : PricingTableID_4 = lValue
            Case 5 : PricingTableID_5 = lValue
            Case 6 : PricingTableID_6 = lValue
            Case 7 : PricingTableID_7 = lValue
            Case 8 : PricingTableID_8 = lValue
            Case 9 : PricingTableID_9 = lValue
        End Select
    End Sub
End Class
