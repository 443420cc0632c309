' Reads the cost of a product on a given day and builds the SQL that saves or removes cost rows.
' The two row classes mirror the ProductCost and CustomerProductCost tables. In clsProductCost,
' GetProductCost and GetBatchProductCosts both read through ReadProductCost, which picks the
' latest row on or before the day, and then map that row with Populate. The GetSQL functions only
' build statement text for the caller to run; each save deletes any row with the same key before
' inserting. Failures go to the handler's Err_Handler, and the function returns what it had built
' so far.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters

''' <summary>
''' A product's cost from EffectiveDate on (a ProductCost row): the total CostPrice and its five
''' parts. A row made by a document carries ReferenceTypeID (PRODUCT_COST_TYPE) and ReferenceID;
''' a provisional row waits for the purchase cost update to finalise it.
''' </summary>
Public Class cls_ProductCost
    Public ID As Long
    Public ProductID As Long
    Public EffectiveDate As Date
    Public CostPrice As Double
    Public MaterialCost As Double
    Public LabourCost As Double
    Public OverheadCost As Double
    Public ExternalProcCost As Double
    Public PackagingCost As Double
    Public ProvisionalFlag As YesNoType = YesNoType.No
    Public ReferenceTypeID As Long
    Public ReferenceID As Long
    Public LastUpdated As Date
End Class

''' <summary>A customer's own cost of a product from EffectiveDate on (a CustomerProductCost row).</summary>
Public Class cls_CustomerProductCost
    Public ID As Long
    Public CustomerID As Long
    Public ProductID As Long
    Public EffectiveDate As Date
    Public CostPrice As Double
    Public MaterialCost As Double
    Public LabourCost As Double
    Public OverheadCost As Double
    Public ExternalProcCost As Double
    Public PackagingCost As Double
    Public UserID As Long
End Class

''' <summary>
''' Reads and saves ProductCost rows. A product has at most one row per effective date; the cost
''' on a day is the row with the latest EffectiveDate on or before it.
''' </summary>
Public Class clsProductCost

    ''' <summary>The cost effective on dteDate (by date, ignoring the time). No row gives a cost of 0 with ID 0.</summary>
    Public Shared Function GetProductCost(ByVal dteDate As Date, ByVal lProductID As Long, ByVal chlHandler As Handler,
                                          ByVal prmParameters As clsManageParameters) As cls_ProductCost
        ' Starts as the empty result (ID 0, every cost 0, dated on dteDate's day), so a missing
        ' row or a failure still returns an object that carries the ProductID.
        Dim typCost As New cls_ProductCost With {.ProductID = lProductID, .EffectiveDate = dteDate.Date}
        Try
            Dim dbc As iDatabaseInterface = chlHandler.DatabaseObject
            Dim dtsData As DataSet = ReadProductCost(lProductID, dteDate, dbc)
            ' DatasetIsEmpty returning False means a row was found. True (no row) keeps the empty
            ' default, and Error reports the connector's exception and also keeps it.
            Select Case dbc.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.False
                    ' Populate replaces the whole object, so EffectiveDate becomes the found row's
                    ' date, which can be earlier than dteDate: with rows from day 1 and day 10,
                    ' asking for day 5 returns the day-1 row.
                    typCost = Populate(dtsData.Tables(0).Rows(0))
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbc.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typCost
    End Function

    ''' <summary>
    ''' The cost on dteDate of each row's ProductID in dtvParts, in the rows' order, so element i
    ''' belongs to row i.
    ''' </summary>
    Public Shared Function GetBatchProductCosts(ByVal dbc As iDatabaseInterface, ByVal chlHandler As Handler, ByVal dtvParts As DataView,
                                                ByVal dteDate As Date) As cls_ProductCost()
        Dim lstCosts As New List(Of cls_ProductCost)
        Try
            ' Keyed by product, so a product that appears on several rows is read only once. Those
            ' rows then share one object, and changing one element changes the others too.
            Dim dicCache As New Dictionary(Of Long, cls_ProductCost)
            For i As Integer = 0 To dtvParts.Count - 1
                Dim lProductID As Long = CLng(dtvParts(i)("ProductID"))
                If Not dicCache.ContainsKey(lProductID) Then
                    Dim typCost As New cls_ProductCost With {.ProductID = lProductID, .EffectiveDate = dteDate.Date}
                    Dim dtsData As DataSet = ReadProductCost(lProductID, dteDate, dbc)
                    Select Case dbc.DatasetIsEmpty(dtsData)
                        Case TrueFalseErrorType.False
                            typCost = Populate(dtsData.Tables(0).Rows(0))
                        Case TrueFalseErrorType.Error
                            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, dbc.GetErrorException, MsgBoxStyle.Critical)
                    End Select
                    ' Stores the default as well, so a product with no cost row is not queried
                    ' again.
                    dicCache(lProductID) = typCost
                End If
                ' Adds one element per row, duplicates included, so the array lines up with the
                ' view: rows A, B, A give three elements from two reads, and the first and third
                ' are the same object.
                lstCosts.Add(dicCache(lProductID))
            Next
        Catch ex As Exception
            ' An exception ends the loop, so the array returned can be shorter than the view and
            ' then no longer lines up with it.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstCosts.ToArray
    End Function

    ''' <summary>
    ''' SQL that makes typCost the product's cost from its EffectiveDate: any row of that product
    ''' on that date is replaced.
    ''' </summary>
    Public Shared Function GetSQL_SaveProductCost(ByVal typCost As cls_ProductCost, ByVal chlHandler As Handler,
                                                  ByVal prmParameters As clsManageParameters) As String
        Dim sSQL As String = ""
        Try
            Dim dbc As iDatabaseInterface = chlHandler.DatabaseObject
            With typCost
                ' Deleting before inserting in the same batch keeps at most one row per product
                ' and date, so saving twice on one day replaces the row instead of adding a second
                ' one. vbNewLine separates the statements.
                sSQL = " DELETE FROM [ProductCost] WHERE [ProductID] = " & .ProductID & " AND [EffectiveDate] = " & dbc.Date2SQL(.EffectiveDate.Date) & vbNewLine
                sSQL &= " INSERT INTO [ProductCost] ([ProductID], [EffectiveDate], [CostPrice], [MaterialCost], [LabourCost], [OverheadCost]"
                sSQL &= ", [ExternalProcCost], [PackagingCost], [ProvisionalFlag], [ReferenceTypeID], [ReferenceID], [UserID], [LastUpdated]) VALUES ("
                ' Num writes decimals with a point whatever the culture. 12.5 stays "12.5"; "12,5"
                ' would split into two values and shift the VALUES list.
                sSQL &= .ProductID & ", " & dbc.Date2SQL(.EffectiveDate.Date) & ", " & Num(.CostPrice) & ", " & Num(.MaterialCost)
                sSQL &= ", " & Num(.LabourCost) & ", " & Num(.OverheadCost) & ", " & Num(.ExternalProcCost) & ", " & Num(.PackagingCost)
                ' The flag is written as its integer. UserID comes from the handler's current
                ' user, not from typCost, and LastUpdated is set by the server's GETDATE, so
                ' typCost.LastUpdated is never written.
                sSQL &= ", " & CInt(.ProvisionalFlag) & ", " & .ReferenceTypeID & ", " & .ReferenceID & ", " & chlHandler.UserID & ", GETDATE()) " & vbNewLine
            End With
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>SQL that removes typCost's row: by ID when it has one, else the product's row on its EffectiveDate.</summary>
    Public Shared Function GetSQL_DeleteProductCost(ByVal typCost As cls_ProductCost, ByVal chlHandler As Handler,
                                                    ByVal prmParameters As clsManageParameters) As String
        Dim sSQL As String = ""
        Try
            ' An ID above 0 marks a row that was read. Otherwise the product and date key is used,
            ' which matches at most one row as long as rows are saved through
            ' GetSQL_SaveProductCost.
            If typCost.ID > 0 Then
                sSQL = " DELETE FROM [ProductCost] WHERE [ID] = " & typCost.ID & vbNewLine
            Else
                sSQL = " DELETE FROM [ProductCost] WHERE [ProductID] = " & typCost.ProductID & " AND [EffectiveDate] = " &
                       chlHandler.DatabaseObject.Date2SQL(typCost.EffectiveDate.Date) & vbNewLine
            End If
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Private Shared Function ReadProductCost(ByVal lProductID As Long, ByVal dteDate As Date, ByVal dbc As iDatabaseInterface) As DataSet
        ' TOP 1 with EffectiveDate descending gives the latest cost on or before the day, and ID
        ' descending picks the highest ID when two rows share a date. Passing dteDate.Date drops
        ' the time, so a cost that starts on that day counts whatever time was asked for.
        Return dbc.GetDataSet("SELECT TOP 1 * FROM [ProductCost] WHERE [ProductID] = @ProductID AND [EffectiveDate] <= @Date ORDER BY [EffectiveDate] DESC, [ID] DESC",
                              New Hashtable From {{"@ProductID", lProductID}, {"@Date", dteDate.Date}})
    End Function

    Private Shared Function Populate(ByVal drwRow As DataRow) As cls_ProductCost
        Dim typCost As New cls_ProductCost
        With typCost
            ' ID, ProductID and EffectiveDate are converted directly, so a null in any of them
            ' throws and ends up in the caller's Catch.
            .ID = CLng(drwRow("ID"))
            .ProductID = CLng(drwRow("ProductID"))
            .EffectiveDate = CDate(drwRow("EffectiveDate"))
            .CostPrice = Dbl(drwRow("CostPrice"))
            .MaterialCost = Dbl(drwRow("MaterialCost"))
            .LabourCost = Dbl(drwRow("LabourCost"))
            .OverheadCost = Dbl(drwRow("OverheadCost"))
            .ExternalProcCost = Dbl(drwRow("ExternalProcCost"))
            .PackagingCost = Dbl(drwRow("PackagingCost"))
            ' The other numeric columns go through Dbl, so a null flag or reference reads as 0
            ' instead of throwing.
            .ProvisionalFlag = CType(CInt(Dbl(drwRow("ProvisionalFlag"))), YesNoType)
            .ReferenceTypeID = CLng(Dbl(drwRow("ReferenceTypeID")))
            .ReferenceID = CLng(Dbl(drwRow("ReferenceID")))
            ' A null LastUpdated leaves the field at the default Date.
            If Not IsDBNull(drwRow("LastUpdated")) Then .LastUpdated = CDate(drwRow("LastUpdated"))
        End With
        Return typCost
    End Function

    ''' <summary>
    ''' Turns Nothing or DBNull into 0. Any other value goes through CDbl, which throws on text that
    ''' is not a number.
    ''' </summary>
    Friend Shared Function Dbl(ByVal oValue As Object) As Double
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        Return CDbl(oValue)
    End Function

    ''' <summary>A number as SQL text, with "." whatever the culture.</summary>
    Friend Shared Function Num(ByVal dValue As Double) As String
        Return dValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>Saves CustomerProductCost rows, one per customer, product and effective date.</summary>
Public Class clsCustomerProductCost
    Public Shared Function GetSQL_SaveCustomerProductCost(ByVal typCost As cls_CustomerProductCost, ByVal chlHandler As Handler,
                                                          ByVal prmParameters As clsManageParameters) As String
        Dim sSQL As String = ""
        Try
            Dim dbc As iDatabaseInterface = chlHandler.DatabaseObject
            With typCost
                ' Works the same way as the product save, with the customer added to the key. The
                ' decimals borrow clsProductCost.Num, so they are invariant as well.
                sSQL = " DELETE FROM [CustomerProductCost] WHERE [CustomerID] = " & .CustomerID & " AND [ProductID] = " & .ProductID &
                       " AND [EffectiveDate] = " & dbc.Date2SQL(.EffectiveDate.Date) & vbNewLine
                sSQL &= " INSERT INTO [CustomerProductCost] ([CustomerID], [ProductID], [EffectiveDate], [CostPrice], [MaterialCost], [LabourCost]"
                sSQL &= ", [OverheadCost], [ExternalProcCost], [PackagingCost], [UserID], [LastUpdated]) VALUES ("
                sSQL &= .CustomerID & ", " & .ProductID & ", " & dbc.Date2SQL(.EffectiveDate.Date) & ", " & clsProductCost.Num(.CostPrice)
                sSQL &= ", " & clsProductCost.Num(.MaterialCost) & ", " & clsProductCost.Num(.LabourCost) & ", " & clsProductCost.Num(.OverheadCost)
                sSQL &= ", " & clsProductCost.Num(.ExternalProcCost) & ", " & clsProductCost.Num(.PackagingCost)
                ' Writes the row's own UserID when it is above 0, and otherwise the handler's
                ' current user.
                sSQL &= ", " & If(.UserID > 0, .UserID, chlHandler.UserID) & ", GETDATE()) " & vbNewLine
            End With
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
End Class
