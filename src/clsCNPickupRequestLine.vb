' Maps rows of the TMS_CNPickupRequestLine table to and from cls_TMS_ConsignmentLine objects, and
' builds the SQL text that reads and writes them. Reads run GetSQL_TMS_CNPickupRequestLine, which
' joins the Param lookups, then the connector's GetDataSet, then PopulateLines. PopulateLines puts
' each row into a consignment's ConsignmentLines array, or puts its ID into DeletedLines when both
' Reference and Description are blank. Writes go the other way: SavePickupLines stamps the parent
' ID on each line, updates lines that already have an ID, inserts the rest, and then deletes the
' collected IDs in one batch. Every method uses the connector and handler given to the
' constructor, reports exceptions to that handler instead of rethrowing, and returns a default
' value.
Imports DBConnector.DBCommon
Imports CentralHandlerLibrary.CentralHandler
Imports ClientSpecificInterface
Imports System.Globalization

''' <summary>
''' Holds no line data of its own: every method works on objects, IDs or data views passed in, so
''' one instance can serve many consignments.
''' </summary>
Public Class clsCNPickupRequestLine

    ''' <summary>
    ''' Database connection that runs every statement and query built here, and supplies the last
    ''' database error when a call returns False or an empty result.
    ''' </summary>
    Private _dbcConnector As DBConnector.iDatabaseInterface
    ''' <summary>
    ''' Error handler that every Catch block and every failed database call reports to, with the
    ''' current method's name.
    ''' </summary>
    Private _chlHandler As CentralHandlerLibrary.Handler

    '############################################################################################################
    ' Name: clsCNPickupRequestLine()
    ' Purpose: Contructor
    ' Parameters: typConnection As clsConnectionVars - the connection and handler to use
    ' Returns: Nothing
    ' Date: 04/2019
    '############################################################################################################
    Public Sub New(ByVal typConnection As clsConnectionVars)
        ' Copies both references from the connection bundle; no other method checks them for
        ' Nothing, so they must be set here before any other call.
        Try
            _dbcConnector = typConnection.dbcConnector
            _chlHandler = typConnection.chlHandler
        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    '############################################################################################################
    ' Name: Populate_TMS_CNPickupRequestLine() As TMS_CNPickupRequestLine
    ' Purpose: Takes a dataview and places the contents in a TMS_CNPickupRequestLine structure.
    ' Parameters: dtvLines As DataView -  Contains the TMS_CNPickupRequestLine record(s).
    '             iRow As Integer - The row in the DataView to be converted.
    ' Returns: TMS_CNPickupRequestLine structure
    ' Date: 04/2019
    '############################################################################################################
    Public Function Populate_TMS_CNPickupRequestLine(ByVal dtvLines As DataView, ByVal iRow As Integer) As cls_TMS_ConsignmentLine
        ' Created up front so that every exit path returns an object: a blank one when the view is
        ' missing or iRow is past the end, or a partly filled one when a conversion part-way
        ' through throws.
        Dim typTMS_CNPickupRequestLine As New cls_TMS_ConsignmentLine

        Try
            ' A missing view or table is reported with the connector's last recorded error, and
            ' the blank line created above is returned.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' iRow is zero-based: for a view of 2 rows only 0 and 1 pass this test, and iRow 2
                ' quietly yields a blank line.
                If dtvLines.Count > iRow Then
                    With dtvLines(iRow)
                        ' Column names must match those produced by
                        ' GetSQL_TMS_CNPickupRequestLine, including aliases such as CommodityCode
                        ' and CommodityDesc. The CLng, CDec, CDbl and CInt conversions throw on a
                        ' DBNull value, which sends control to the Catch with the remaining fields
                        ' unset.
                        typTMS_CNPickupRequestLine.ID = CLng(.Item("ID"))
                        typTMS_CNPickupRequestLine.ConsignmentID = CLng(.Item("ConsignmentID"))
                        typTMS_CNPickupRequestLine.LineNumber = .Item("LineNumber").ToString
                        typTMS_CNPickupRequestLine.Reference = .Item("Reference").ToString
                        typTMS_CNPickupRequestLine.ProductID = CLng(.Item("ProductID"))
                        typTMS_CNPickupRequestLine.Description = .Item("Description").ToString
                        typTMS_CNPickupRequestLine.CommodityID = CLng(.Item("CommodityID"))
                        ' CommodityCode and CommodityDescription come from the joined Param row,
                        ' not from the line table, and neither the insert SQL nor the update SQL
                        ' writes them back.
                        typTMS_CNPickupRequestLine._CommodityCode = .Item("CommodityCode").ToString
                        typTMS_CNPickupRequestLine._CommodityDescription = .Item("CommodityDesc").ToString
                        typTMS_CNPickupRequestLine.Items = CDec(.Item("Items"))
                        typTMS_CNPickupRequestLine.Pallets = CDec(.Item("Pallets"))
                        typTMS_CNPickupRequestLine.PalletTypeID = CLng(.Item("PalletTypeID"))
                        typTMS_CNPickupRequestLine.Weight = CDbl(.Item("Weight"))
                        typTMS_CNPickupRequestLine.Width = CDec(.Item("Width"))
                        typTMS_CNPickupRequestLine.Length = CDec(.Item("Length"))
                        typTMS_CNPickupRequestLine.Height = CDec(.Item("Height"))
                        typTMS_CNPickupRequestLine.Cubic = CDbl(.Item("Cubic"))
                        typTMS_CNPickupRequestLine.ChargeQuantity = CDec(.Item("ChargeQuantity"))
                        typTMS_CNPickupRequestLine.ChargingMethodID = CLng(.Item("ChargingMethodID"))
                        typTMS_CNPickupRequestLine.ChargeRate = CDec(.Item("ChargeRate"))
                        typTMS_CNPickupRequestLine.ChargeFixedAmt = CDec(.Item("ChargeFixedAmt"))
                        typTMS_CNPickupRequestLine.MinChargeAmt = CDec(.Item("MinChargeAmt"))
                        typTMS_CNPickupRequestLine.TaxID = CLng(.Item("TaxID"))
                        typTMS_CNPickupRequestLine.LineTax = CDbl(.Item("LineTax"))
                        typTMS_CNPickupRequestLine.LineTotal = CDbl(.Item("LineTotal"))
                        typTMS_CNPickupRequestLine.Comment = .Item("Comment").ToString
                        typTMS_CNPickupRequestLine.DGClassID = CLng(.Item("DGClassID"))
                        typTMS_CNPickupRequestLine.DGSubClassID = CLng(.Item("DGSubClassID"))
                        typTMS_CNPickupRequestLine.DGUNIDNumber = .Item("DGUNIDNumber").ToString
                        typTMS_CNPickupRequestLine.DGShippingDesc = .Item("DGShippingDesc").ToString
                        typTMS_CNPickupRequestLine.DGPackGroupID = CLng(.Item("DGPackGroupID"))
                        typTMS_CNPickupRequestLine.DGPackTypeDesc = .Item("DGPackTypeDesc").ToString
                        typTMS_CNPickupRequestLine.DGNumberOfPacks = CInt(.Item("DGNumberOfPacks"))
                        typTMS_CNPickupRequestLine.DGQty = CDbl(.Item("DGQty"))
                        typTMS_CNPickupRequestLine.DG_UOMID = CLng(.Item("DG_UOMID"))
                        typTMS_CNPickupRequestLine.FreightTypeID = CLng(.Item("FreightTypeID"))
                        ' The stored integer is cast straight to the YesNoType enum; the insert
                        ' and update SQL cast it back with CInt, so the column holds the enum's
                        ' numeric value.
                        typTMS_CNPickupRequestLine.DGFreightFlag = CType(CInt(.Item("DGFreightFlag")), DBConnector.YesNoType)
                        typTMS_CNPickupRequestLine.DGWeightValue = CDec(.Item("DGWeightValue"))
                        typTMS_CNPickupRequestLine.DGWeightType = .Item("DGWeightType").ToString
                        ' Filled with Append rather than by assignment; the insert and update
                        ' builders read it back through ToString.
                        typTMS_CNPickupRequestLine.CommodityDetailDesc.Append(.Item("CommodityDetailDesc").ToString)
                    End With
                End If
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNPickupRequestLine
    End Function

    '############################################################################################################
    ' Name: PopulateLines()
    ' Purpose: Populate the TMS_CNPickupRequestLine array.
    ' Parameters: dtvLines As DataView -  Contains the TMS_CNPickupRequestLine record(s).
    ' Returns: True if populated, else false.
    ' Date: 04/2019
    '############################################################################################################
    Public Function PopulateLines(ByVal dtvLines As DataView, ByVal typTMS_Consignment As cls_TMS_Consignment) As Boolean

        ' Index of the slot about to be added. It equals the current array length, so each ReDim
        ' Preserve grows the array by exactly one.
        Dim iArrayNdx As Integer

        Try
            '--Start off with 0 TMS_CNPickupRequestLine
            ReDim typTMS_Consignment.ConsignmentLines(-1)
            ' An upper bound of -1 gives zero-length arrays, not Nothing, so both arrays are
            ' cleared even when the view is empty, and any deletions gathered by an earlier call
            ' are dropped.
            ReDim typTMS_Consignment.DeletedLines(-1)

            '--If we have no records there is nothing to populate
            If dtvLines.Count = 0 Then
                ' Reached only after the reset above, so an empty view leaves the consignment with
                ' no lines and no pending deletions.
                Return True
            End If
            ' Rows are handled in view order, so the lines keep the order in which the query
            ' returned them.
            For i As Integer = 0 To dtvLines.Count - 1
                With dtvLines(i)

                    '--This is for the "new line" if we have one,
                    '--it will ignore the line if the Reference and Description are both blank
                    If Trim(.Item("Reference").ToString) = "" And _
                       Trim(.Item("Description").ToString) = "" Then
                        ' A blank row contributes only its ID. SavePickupLines later deletes only
                        ' IDs above zero, so a blank row whose ID is zero or less is simply
                        ' dropped.
                        iArrayNdx = typTMS_Consignment.DeletedLines.Length
                        ReDim Preserve typTMS_Consignment.DeletedLines(iArrayNdx)
                        typTMS_Consignment.DeletedLines(iArrayNdx) = CLng(.Item("ID"))
                    Else
                        '--Add a line to the array
                        iArrayNdx = typTMS_Consignment.ConsignmentLines.Length
                        ' Worked example: rows A, blank, B give a ConsignmentLines array of length
                        ' 2 (A at 0, B at 1) and a DeletedLines array of length 1 holding the
                        ' blank row's ID.
                        ReDim Preserve typTMS_Consignment.ConsignmentLines(iArrayNdx)
                        '--Populate the Line
                        typTMS_Consignment.ConsignmentLines(iArrayNdx) = Populate_TMS_CNPickupRequestLine(dtvLines, i)
                    End If

                End With
            Next

            ' True means the arrays were rebuilt. Populate_TMS_CNPickupRequestLine catches and
            ' reports its own failures, so a bad row does not change this result.
            Return True

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' A Nothing view reaches this point through the exception raised when reading Count,
            ' and the arrays have already been cleared by then.
            Return False
        End Try
    End Function

    '############################################################################################################
    ' Name: UpdateTMS_CNPickupRequestLine() As boolean
    ' Purpose: Update the TMS_CNPickupRequestLine data
    ' Parameters: TMS_CNPickupRequestLine structure
    ' Returns: True if updated, else false.
    ' Date: 04/2019
    '############################################################################################################
    Public Function UpdateTMS_CNPickupRequestLine(ByVal typTMS_CNPickupRequestLine As cls_TMS_ConsignmentLine) As Boolean
        Dim blnOK As Boolean = False
        Dim strSQL As String = ""


        Try
            ' Builds the full UPDATE keyed on this line's ID. The line's ConsignmentID is written
            ' as it is, so the caller must have set it.
            strSQL = GetSQL_Update_TMS_CNPickupRequestLine(typTMS_CNPickupRequestLine)
            ' Runs through ExecSQL, whereas SavePickupLines sends the same statement through
            ' ExecTransaction.
            blnOK = _dbcConnector.ExecSQL(strSQL)

            ' On failure the connector's stored error is reported, and False goes back to the
            ' caller.
            If blnOK = False Then
                _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function

    '############################################################################################################
    ' Name: InsertTMS_CNPickupRequestLine() As boolean
    ' Purpose: Insert the TMS_CNPickupRequestLine data
    ' Parameters: TMS_CNPickupRequestLine structure
    ' Returns: True if inserted, else false.
    ' Date: 04/2019
    '############################################################################################################
    Public Function InsertTMS_CNPickupRequestLine(ByVal typTMS_CNPickupRequestLine As cls_TMS_ConsignmentLine) As Boolean
        Dim blnOK As Boolean = False
        Dim strSQL As String = ""

        Try
            ' An empty sConsignmentIDSQL means that a line whose ConsignmentID is zero or less
            ' gets the literal @ConsignmentID in its VALUES list.
            strSQL = GetSQL_Insert_TMS_CNPickupRequestLine(typTMS_CNPickupRequestLine, "")
            ' Unlike SavePickupLines, this method does not read the new row's ID back, so the line
            ' passed in keeps its old ID.
            blnOK = _dbcConnector.ExecSQL(strSQL)

            If blnOK = False Then
                _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function

    '############################################################################################################
    ' Name: SavePickupLines() As boolean
    ' Purpose: Saves the Pickup Lines
    ' Parameters: cls_TMS_Consignment structure (lines in array)
    ' Returns: True if saved, else false.
    ' Date: 04/2019
    '############################################################################################################
    Public Function SavePickupLines(ByVal typCNPickup As cls_TMS_Consignment) As Boolean
        Dim strSQL As String = ""
        Dim blnOK As Boolean
        Dim i As Integer

        Try
            ' Only a Nothing array is rejected. The zero-length array that PopulateLines can leave
            ' skips the loop and goes straight on to the deletions.
            If typCNPickup.ConsignmentLines Is Nothing Then
                Return False
            End If

            With typCNPickup
                For i = 0 To .ConsignmentLines.Length - 1
                    ' Stamping the parent's ID first makes the insert SQL write it as a literal
                    ' whenever the consignment itself has been saved (ID above zero).
                    .ConsignmentLines(i).ConsignmentID = .ID

                    ' An ID above zero marks a line that is already in the table; zero or below
                    ' means it has never been inserted.
                    If .ConsignmentLines(i).ID > 0 Then
                        strSQL = GetSQL_Update_TMS_CNPickupRequestLine(.ConsignmentLines(i)) & vbCrLf
                        ' Each line goes through its own ExecTransaction call, so the lines before
                        ' a failing one have already been sent when this method returns False.
                        blnOK = _dbcConnector.ExecTransaction(strSQL)
                    Else
                        strSQL = GetSQL_Insert_TMS_CNPickupRequestLine(.ConsignmentLines(i), "") & vbCrLf
                        blnOK = _dbcConnector.ExecTransaction(strSQL)

                        If blnOK Then
                            ' Storing the connector's Identity right after the insert puts the new
                            ' key on the line, so saving the same consignment again updates this
                            ' row instead of inserting it a second time.
                            .ConsignmentLines(i).ID = _dbcConnector.Identity
                        End If
                    End If

                    ' Stops at the first failed line, so the later lines and all deletions are
                    ' skipped.
                    If blnOK = False Then
                        Return False
                    End If
                Next
            End With

            ' strSQL is cleared so it can gather every delete statement into one batch.
            strSQL = ""
            If Not typCNPickup.DeletedLines Is Nothing Then
                '---First, lets remove what we have to remove 
                For i = 0 To typCNPickup.DeletedLines.Length - 1
                    ' IDs of zero or below belong to rows that were never saved, so no delete is
                    ' built for them. With DeletedLines {0, 12, 15}, the batch holds two DELETE
                    ' statements, for 12 and 15.
                    If typCNPickup.DeletedLines(i) > 0 Then
                        ' Each generated DELETE starts with a space, so joining them with no
                        ' separator still keeps the statements apart.
                        strSQL = strSQL & GetSQL_Delete_TMS_CNPickupRequestLine(typCNPickup.DeletedLines(i))
                    End If
                Next
            End If

            '---Remove them is necessary
            If strSQL <> "" Then
                ' Deletions run only after every update and insert has succeeded, and all of them
                ' go in a single ExecTransaction call.
                blnOK = _dbcConnector.ExecTransaction(strSQL)
                If blnOK = False Then
                    Return False
                End If
            End If

            ' Also reached when there was nothing to delete, because an empty strSQL skips the
            ' delete call.
            Return True

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    '############################################################################################################
    ' Name: GetSQL_Insert_TMS_CNPickupRequestLine() As string
    ' Purpose: Generates the insert SQL for TMS_CNPickupRequestLine table
    ' Parameters: TMS_CNPickupRequestLine structure data
    '             ConsignmentID|Description
    ' Returns: SQL string
    ' Date: 04/2019
    '############################################################################################################
    Public Function GetSQL_Insert_TMS_CNPickupRequestLine(ByVal typTMS_CNPickupRequestLine As cls_TMS_ConsignmentLine _
                                      , Optional ByVal sConsignmentIDSQL As String = "") As String

        ' If an exception occurs part-way, the error is reported and whatever text was built so
        ' far is returned.
        Dim strSQL As String = ""

        Try
            With typTMS_CNPickupRequestLine
                ' The column list and the VALUES list below must stay in the same order. ID is
                ' left out because the database assigns it, and SavePickupLines reads it back from
                ' the connector's Identity.
                strSQL = " INSERT INTO [TMS_CNPickupRequestLine] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [ConsignmentID] "
                strSQL = strSQL & ", [LineNumber] "
                strSQL = strSQL & ", [Reference] "
                strSQL = strSQL & ", [ProductID] "
                strSQL = strSQL & ", [Description] "
                strSQL = strSQL & ", [CommodityID] "
                strSQL = strSQL & ", [Items] "
                strSQL = strSQL & ", [Pallets] "
                strSQL = strSQL & ", [PalletTypeID] "
                strSQL = strSQL & ", [Weight] "
                strSQL = strSQL & ", [Width] "
                strSQL = strSQL & ", [Length] "
                strSQL = strSQL & ", [Height] "
                strSQL = strSQL & ", [Cubic] "
                strSQL = strSQL & ", [ChargeQuantity] "
                strSQL = strSQL & ", [ChargingMethodID] "
                strSQL = strSQL & ", [ChargeRate] "
                strSQL = strSQL & ", [ChargeFixedAmt] "
                strSQL = strSQL & ", [MinChargeAmt] "
                strSQL = strSQL & ", [TaxID] "
                strSQL = strSQL & ", [LineTax] "
                strSQL = strSQL & ", [LineTotal] "
                strSQL = strSQL & ", [Comment] "
                strSQL = strSQL & ", [DGClassID] "
                strSQL = strSQL & ", [DGSubClassID] "
                strSQL = strSQL & ", [DGUNIDNumber] "
                strSQL = strSQL & ", [DGShippingDesc] "
                strSQL = strSQL & ", [DGPackGroupID] "
                strSQL = strSQL & ", [DGPackTypeDesc] "
                strSQL = strSQL & ", [DGNumberOfPacks] "
                strSQL = strSQL & ", [DGQty] "
                strSQL = strSQL & ", [DG_UOMID] "
                strSQL = strSQL & ", [FreightTypeID] "
                strSQL = strSQL & ", [DGFreightFlag] "
                strSQL = strSQL & ", [DGWeightValue] "
                strSQL = strSQL & ", [DGWeightType] "
                strSQL = strSQL & ", [CommodityDetailDesc] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                ' The ConsignmentID value is chosen in order: the line's own ID if it is above
                ' zero (for example 42 gives " 42"); otherwise the caller's SQL fragment, copied
                ' in as it is; otherwise the literal @ConsignmentID, which must be declared in the
                ' batch that finally runs the statement.
                If .ConsignmentID > 0 Then
                    strSQL = strSQL & " " & .ConsignmentID
                ElseIf sConsignmentIDSQL.Length > 0 Then
                    strSQL = strSQL & " " & sConsignmentIDSQL & " "
                Else
                    strSQL = strSQL & "  @ConsignmentID "
                End If

                ' Text fields pass through the connector's Str2SQL before they are placed in the
                ' statement, while Long ID fields are concatenated directly.
                strSQL = strSQL & ", " & _dbcConnector.Str2SQL(.LineNumber)
                strSQL = strSQL & ", " & _dbcConnector.Str2SQL(.Reference)
                strSQL = strSQL & ", " & .ProductID
                strSQL = strSQL & ", " & _dbcConnector.Str2SQL(.Description)
                strSQL = strSQL & ", " & .CommodityID
                ' Decimal and Double values use the invariant culture, so the decimal mark is
                ' always a point. On a machine whose culture writes 2,5, the value would otherwise
                ' split into two items of the VALUES list.
                strSQL = strSQL & ", " & .Items.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .Pallets.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .PalletTypeID
                strSQL = strSQL & ", " & .Weight.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .Width.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .Length.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .Height.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .Cubic.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .ChargeQuantity.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .ChargingMethodID
                strSQL = strSQL & ", " & .ChargeRate.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .ChargeFixedAmt.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .MinChargeAmt.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .TaxID
                strSQL = strSQL & ", " & .LineTax.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .LineTotal.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & _dbcConnector.Str2SQL(.Comment)
                strSQL = strSQL & ", " & .DGClassID
                strSQL = strSQL & ", " & .DGSubClassID
                strSQL = strSQL & ", " & _dbcConnector.Str2SQL(.DGUNIDNumber)
                strSQL = strSQL & ", " & _dbcConnector.Str2SQL(.DGShippingDesc)
                strSQL = strSQL & ", " & .DGPackGroupID
                strSQL = strSQL & ", " & _dbcConnector.Str2SQL(.DGPackTypeDesc)
                strSQL = strSQL & ", " & .DGNumberOfPacks
                strSQL = strSQL & ", " & .DGQty.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .DG_UOMID
                strSQL = strSQL & ", " & .FreightTypeID
                ' The YesNoType flag is written as its integer value, which matches the CType/CInt
                ' round trip in Populate_TMS_CNPickupRequestLine.
                strSQL = strSQL & ", " & CInt(.DGFreightFlag)
                strSQL = strSQL & ", " & .DGWeightValue.ToString(CultureInfo.InvariantCulture)
                ' A Nothing or empty weight type is stored as 'K'. The select's DGWeight column
                ' appends this type to the value, so a blank type would leave just the number.
                If .DGWeightType Is Nothing OrElse .DGWeightType = "" Then
                    strSQL = strSQL & ", 'K'"
                Else
                    strSQL = strSQL & ", " & _dbcConnector.Str2SQL(.DGWeightType)
                End If
                strSQL = strSQL & ", " & _dbcConnector.Str2SQL(.CommodityDetailDesc.ToString)
                strSQL = strSQL & " ) "
            End With

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    '############################################################################################################
    ' Name: GetSQL_Update_TMS_CNPickupRequestLine() As string
    ' Purpose: Generates the update SQL for TMS_CNPickupRequestLine table
    ' Parameters: TMS_CNPickupRequestLine structure data
    ' Returns: SQL string
    ' Date: 04/2019
    '############################################################################################################
    Public Function GetSQL_Update_TMS_CNPickupRequestLine(ByVal typTMS_CNPickupRequestLine As cls_TMS_ConsignmentLine) As String
        Dim strSQL As String = ""

        Try
            With typTMS_CNPickupRequestLine
                ' Sets the same columns as the insert and keys on the line's ID. Adding a column
                ' means changing this builder, the insert builder, the select and
                ' Populate_TMS_CNPickupRequestLine.
                strSQL = " UPDATE [TMS_CNPickupRequestLine] "
                strSQL = strSQL & " SET "
                ' ConsignmentID is always written here as a literal, with no @ConsignmentID
                ' fallback, so a line whose ConsignmentID is 0 is saved with 0.
                strSQL = strSQL & "  [ConsignmentID] = " & .ConsignmentID
                strSQL = strSQL & ", [LineNumber] = " & _dbcConnector.Str2SQL(.LineNumber)
                strSQL = strSQL & ", [Reference] = " & _dbcConnector.Str2SQL(.Reference)
                strSQL = strSQL & ", [ProductID] = " & .ProductID
                strSQL = strSQL & ", [Description] = " & _dbcConnector.Str2SQL(.Description)
                strSQL = strSQL & ", [CommodityID] = " & .CommodityID
                strSQL = strSQL & ", [Items] = " & .Items.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [Pallets] = " & .Pallets.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [PalletTypeID] = " & .PalletTypeID
                strSQL = strSQL & ", [Weight] = " & .Weight.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [Width] = " & .Width.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [Length] = " & .Length.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [Height] = " & .Height.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [Cubic] = " & .Cubic.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [ChargeQuantity] = " & .ChargeQuantity.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [ChargingMethodID] = " & .ChargingMethodID
                strSQL = strSQL & ", [ChargeRate] = " & .ChargeRate.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [ChargeFixedAmt] = " & .ChargeFixedAmt.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [MinChargeAmt] = " & .MinChargeAmt.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [TaxID] = " & .TaxID
                strSQL = strSQL & ", [LineTax] = " & .LineTax.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [LineTotal] = " & .LineTotal.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [Comment] = " & _dbcConnector.Str2SQL(.Comment)
                strSQL = strSQL & ", [DGClassID] = " & .DGClassID
                strSQL = strSQL & ", [DGSubClassID] = " & .DGSubClassID
                strSQL = strSQL & ", [DGUNIDNumber] = " & _dbcConnector.Str2SQL(.DGUNIDNumber)
                strSQL = strSQL & ", [DGShippingDesc] = " & _dbcConnector.Str2SQL(.DGShippingDesc)
                strSQL = strSQL & ", [DGPackGroupID] = " & .DGPackGroupID
                strSQL = strSQL & ", [DGPackTypeDesc] = " & _dbcConnector.Str2SQL(.DGPackTypeDesc)
                strSQL = strSQL & ", [DGNumberOfPacks] = " & .DGNumberOfPacks
                strSQL = strSQL & ", [DGQty] = " & .DGQty.ToString(CultureInfo.InvariantCulture)
                strSQL = strSQL & ", [DG_UOMID] = " & .DG_UOMID
                strSQL = strSQL & ", [FreightTypeID] = " & .FreightTypeID
                strSQL = strSQL & ", [DGFreightFlag] = " & CInt(.DGFreightFlag)
                strSQL = strSQL & ", [DGWeightValue] = " & .DGWeightValue.ToString(CultureInfo.InvariantCulture)
                ' Unlike the insert, an empty DGWeightType gets no 'K' default here and is passed
                ' to Str2SQL as it is.
                strSQL = strSQL & ", [DGWeightType] = " & _dbcConnector.Str2SQL(.DGWeightType)
                strSQL = strSQL & ", [CommodityDetailDesc] = " & _dbcConnector.Str2SQL(.CommodityDetailDesc.ToString)
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                ' The ID is appended as a plain number, so the statement ends with the WHERE test
                ' against that exact key, for example 57.
                strSQL = strSQL & .ID
            End With

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    '############################################################################################################
    ' Name: GetSQL_Delete_TMS_CNPickupRequestLine() As string
    ' Purpose: Generates the delete SQL for TMS_CNPickupRequestLine table
    ' Parameters: lPickupRequestLineID As Long - the ID of the line to delete
    ' Returns: SQL string
    ' Date: 04/2019
    '############################################################################################################
    Public Function GetSQL_Delete_TMS_CNPickupRequestLine(ByVal lPickupRequestLineID As Long) As String
        Dim strSQL As String = ""

        Try
            ' Uses the T-SQL DELETE form without FROM. The text starts with a space so that
            ' SavePickupLines can join several of these into one batch.
            strSQL = " DELETE [TMS_CNPickupRequestLine] "
            strSQL = strSQL & " WHERE "
            ' For lPickupRequestLineID 12 the result is " DELETE [TMS_CNPickupRequestLine]  WHERE
            ' [ID] = 12".
            strSQL = strSQL & " [ID] = " & lPickupRequestLineID

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    '############################################################################################################
    ' Name: GetSQL_TMS_CNPickupRequestLine() as string
    ' Purpose: Builds the main select for the fields in the TMS_CNPickupRequestLine table.
    ' Parameters: Optional search condition
    ' Returns: SQL string
    ' Date: 04/2019
    '############################################################################################################
    Public Function GetSQL_TMS_CNPickupRequestLine(Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            ' The column names and aliases here are the ones Populate_TMS_CNPickupRequestLine
            ' reads by name, so renaming one breaks that mapping.
            strSQL = " SELECT "
            ' Columns whose names also appear in the joined Param table, such as ID and
            ' Description, are qualified with the line table so they are not ambiguous.
            strSQL = strSQL & "  TMS_CNPickupRequestLine.[ID] "
            strSQL = strSQL & ", TMS_CNPickupRequestLine.[ConsignmentID] "
            strSQL = strSQL & ", [LineNumber] "
            strSQL = strSQL & ", [Reference] "
            strSQL = strSQL & ", TMS_CNPickupRequestLine.[ProductID] "
            strSQL = strSQL & ", TMS_CNPickupRequestLine.[Description] "
            strSQL = strSQL & ", [CommodityID] "
            ' Each lookup ID is paired with its Param Code (and, for the commodity, its
            ' Description) under an alias, so readable values come back alongside the raw IDs.
            strSQL = strSQL & ", [CommodityParam].[Code] as [CommodityCode]"
            strSQL = strSQL & ", [CommodityParam].[Description] as [CommodityDesc]"
            strSQL = strSQL & ", [Items] "
            strSQL = strSQL & ", [Pallets] "
            strSQL = strSQL & ", [PalletTypeID] "
            strSQL = strSQL & ", [PalletParam].[Code] as [PalletType]"
            strSQL = strSQL & ", [Weight] "
            strSQL = strSQL & ", [Width] "
            strSQL = strSQL & ", [Length] "
            strSQL = strSQL & ", [Height] "
            strSQL = strSQL & ", [Cubic] "
            strSQL = strSQL & ", [ChargeQuantity] "
            strSQL = strSQL & ", [ChargingMethodID] "
            strSQL = strSQL & ", [ChrgMethodParam].[Code] as [ChargingMethod]"
            strSQL = strSQL & ", [ChargeRate] "
            strSQL = strSQL & ", [ChargeFixedAmt] "
            strSQL = strSQL & ", [MinChargeAmt] "
            strSQL = strSQL & ", [TaxID] "
            strSQL = strSQL & ", [LineTax] "
            strSQL = strSQL & ", [LineTotal] "
            strSQL = strSQL & ", [Comment] "
            strSQL = strSQL & ", [DGClassID] "
            strSQL = strSQL & ", [DGClassParam].[Code] as [DGClass]"
            strSQL = strSQL & ", [DGSubClassID] "
            strSQL = strSQL & ", [DGSubClassParam].[Code] as [DGSubClass]"
            strSQL = strSQL & ", [DGUNIDNumber] "
            strSQL = strSQL & ", [DGShippingDesc] "
            strSQL = strSQL & ", [DGPackGroupID] "
            strSQL = strSQL & ", [DGPackGroupParam].[Code] as [DGPackGroup]"
            strSQL = strSQL & ", [DGPackTypeDesc] "
            strSQL = strSQL & ", [DGNumberOfPacks] "
            strSQL = strSQL & ", [DGQty] "
            strSQL = strSQL & ", [DG_UOMID] "
            strSQL = strSQL & ", [DG_UOMParam].[Code] as [DG_UOM]"
            strSQL = strSQL & ", [FreightTypeID] "
            strSQL = strSQL & ", [DGFreightFlag] "
            strSQL = strSQL & ", [FreightTypeParam].[Code] as [FreightType] "
            ' This second DGFreightFlag comes from the freight type's Param row rather than the
            ' line table, so the result holds two columns with the same name.
            strSQL = strSQL & ", [FreightTypeParam].[FlagField1] as [DGFreightFlag] "
            ' DGWeight combines value and type for display. A value of 0 gives an empty string;
            ' otherwise the value, converted to text, is followed by the type, so 5 with 'K' ends
            ' in "K" after the digits the column's SQL type produces.
            strSQL = strSQL & ", CASE WHEN [DGWeightValue] <> 0 "
            strSQL = strSQL & "       THEN CONVERT(VARCHAR(100), [DGWeightValue]) + [DGWeightType] "
            strSQL = strSQL & "  ELSE '' END AS [DGWeight]"
            strSQL = strSQL & ", [DGWeightValue] "
            strSQL = strSQL & ", [DGWeightType] "
            strSQL = strSQL & ", [CommodityDetailDesc] "
            '---This Is only required because the PanelNewLines function
            '---requires the same fields as per the Sales Order Detail Grid
            strSQL = strSQL & ", 0 AS ConversionQty"
            strSQL = strSQL & ", 0 AS UnitQty"
            strSQL = strSQL & ", '' AS ProdAltUOMCode"
            strSQL = strSQL & ", 0 AS ProdAltUOMID"

            strSQL = strSQL & " FROM [TMS_CNPickupRequestLine] "
            ' LEFT JOINs keep every line row even when a lookup ID is 0 or has no Param row. The
            ' joined columns are then NULL, which Populate_TMS_CNPickupRequestLine turns into
            ' empty strings through ToString.
            strSQL = strSQL & " LEFT JOIN [Param] AS [CommodityParam] ON TMS_CNPickupRequestLine.[CommodityID]  = [CommodityParam].[ID] "
            strSQL = strSQL & " LEFT JOIN [Param] AS [PalletParam] ON TMS_CNPickupRequestLine.[PalletTypeID]  = [PalletParam].[ID] "
            strSQL = strSQL & " LEFT JOIN [Param] AS [ChrgMethodParam] ON TMS_CNPickupRequestLine.[ChargingMethodID]  = [ChrgMethodParam].[ID] "
            strSQL = strSQL & " LEFT JOIN [Param] AS [DGClassParam] ON TMS_CNPickupRequestLine.[DGClassID]  = [DGClassParam].[ID] "
            strSQL = strSQL & " LEFT JOIN [Param] AS [DGSubClassParam] ON TMS_CNPickupRequestLine.[DGSubClassID]  = [DGSubClassParam].[ID] "
            strSQL = strSQL & " LEFT JOIN [Param] AS [DGPackGroupParam] ON TMS_CNPickupRequestLine.[DGPackGroupID]  = [DGPackGroupParam].[ID] "
            strSQL = strSQL & " LEFT JOIN [Param] AS [DG_UOMParam] ON TMS_CNPickupRequestLine.[DG_UOMID]  = [DG_UOMParam].[ID] "
            strSQL = strSQL & " LEFT JOIN [Param] AS [FreightTypeParam] ON TMS_CNPickupRequestLine.[FreightTypeID]  = [FreightTypeParam].[ID] "

            ' sCondition goes after the joins and before ORDER BY, so it must begin with WHERE
            ' (callers pass, for example, " WHERE ConsignmentID = 42") and must not contain its
            ' own ORDER BY. An empty condition selects every line.
            strSQL = strSQL & sCondition
            ' Ordering by ID makes row 0 the lowest ID, which is the row the single-record lookup
            ' maps when a condition matches several rows.
            strSQL = strSQL & " ORDER BY TMS_CNPickupRequestLine.[ID] "

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    '############################################################################################################
    ' Name: GetTMS_CNPickupRequestLine() As TMS_CNPickupRequestLine
    ' Purpose: Gets a single record bases on the TMS_CNPickupRequestLine ID.
    ' Parameters: lTMS_CNPickupRequestLineID As Long - the ID of the line
    ' Returns: TMS_CNPickupRequestLine structure
    ' Date: 04/2019
    '############################################################################################################
    Public Function GetTMS_CNPickupRequestLine(ByVal lTMS_CNPickupRequestLineID As Long) As cls_TMS_ConsignmentLine
        Dim typTMS_CNPickupRequestLine As New cls_TMS_ConsignmentLine

        Try
            ' Builds the WHERE on the qualified ID and hands it to the String overload. A Long
            ' argument selects this overload and a String selects the other.
            typTMS_CNPickupRequestLine = GetTMS_CNPickupRequestLine(" WHERE TMS_CNPickupRequestLine.[ID] = " & lTMS_CNPickupRequestLineID)

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNPickupRequestLine
    End Function

    '############################################################################################################
    ' Name: GetTMS_CNPickupRequestLine() As TMS_CNPickupRequestLine
    ' Purpose: Gets a single record from the TMS_CNPickupRequestLine table.
    ' Parameters: SearchClause - search condition
    ' Returns: TMS_CNPickupRequestLine structure
    ' Date: 04/2019
    '############################################################################################################
    Public Function GetTMS_CNPickupRequestLine(ByVal sSearchClause As String) As cls_TMS_ConsignmentLine
        ' Returned blank when the query matches no row, because Populate_TMS_CNPickupRequestLine
        ' then finds row 0 out of range. If several rows match, only the first by ID is mapped.
        Dim typTMS_CNPickupRequestLine As New cls_TMS_ConsignmentLine

        Try
            ' The query, the fetch and the mapping all run inside the Try. A DataSet that is
            ' Nothing or has no table makes Tables(0) throw, and the blank line created above is
            ' returned.
            Dim dtsRecord As DataSet
            Dim strSQL As String = ""

            '--Get the SQL query
            strSQL = GetSQL_TMS_CNPickupRequestLine(sSearchClause)
            '--Get the TMS_CNPickupRequestLine information requested
            dtsRecord = _dbcConnector.GetDataSet(strSQL)

            '--Fill the structure with the data requested
            typTMS_CNPickupRequestLine = Populate_TMS_CNPickupRequestLine(New DataView(dtsRecord.Tables(0)), 0)

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_CNPickupRequestLine
    End Function

    ''' <summary>
    ''' Returns the raw DataSet of the consignment's lines and, as a side effect, rebuilds the
    ''' passed consignment's ConsignmentLines and DeletedLines arrays from the same rows.
    ''' </summary>
    Public Function GetConsignmentLines(ByVal typTMS_Consignment As cls_TMS_Consignment) As DataSet
        Dim dtsConsignmentLine As DataSet
        Dim strSQL As String = ""

        Try
            ' Reads by the consignment's current ID, so that ID must be set; an ID of 0 returns
            ' the lines stored with ConsignmentID 0.
            strSQL = GetSQL_TMS_CNPickupRequestLine(" WHERE ConsignmentID = " & typTMS_Consignment.ID)

            '--Get the TMS_CNPickupRequestLine information requested
            dtsConsignmentLine = _dbcConnector.GetDataSet(strSQL)

            '--A select all query where ni data is returned should return zero records.
            If _dbcConnector.DatasetIsEmpty(dtsConsignmentLine) = -1 Then
                ' A result of -1 from DatasetIsEmpty counts as a failed query: the connector's
                ' error is reported and Nothing is returned, and the consignment's arrays are left
                ' as they were.
                _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            End If

            '--Set default date and numeric values.
            gcmlFunction.SetDefault(dtsConsignmentLine, "")

            '--Initialise the array, then populate it with the 
            '--TMS_CNPickupRequestLine data
            PopulateLines(New DataView(dtsConsignmentLine.Tables(0)), typTMS_Consignment)

            ' The result of PopulateLines is ignored, so a failure there shows only through the
            ' error handler.
            Return dtsConsignmentLine

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Callers therefore get Nothing for a failed query, an empty DataSet after an
            ' exception, and the filled DataSet otherwise.
            Return New DataSet
        End Try
    End Function


    '############################################################################################################
    ' Name: GetConsignmentLines() As cls_TMS_ConsignmentLine()
    ' Purpose: Gets the Consignment lines in an array using the ConsignmentID
    ' Parameters: Long - ConsignmentID
    ' Returns: cls_TMS_ConsignmentLine array
    ' Date: 05/2019
    '############################################################################################################
    Public Function GetConsignmentLines(ByVal lConsignmentID As Long) As cls_TMS_ConsignmentLine()
        ' Starts as a zero-length array, so the function returns an empty array rather than
        ' Nothing if anything below fails before the assignment.
        Dim typTMS_ConsignmentLines(-1) As cls_TMS_ConsignmentLine
        Try
            'Resetting
            ReDim typTMS_ConsignmentLines(-1)

            Dim dtsConsignmentLine As DataSet
            Dim strSQL As String = ""
            ' A temporary consignment lets PopulateLines be reused. Its DeletedLines array is
            ' discarded, so rows blank in both Reference and Description are left out of the
            ' result.
            Dim typTMS_Consignment As New cls_TMS_Consignment, dtvTMS_ConsignmentLine As New DataView

            '--Get the TMS_CNPickupRequestLine information requested
            strSQL = GetSQL_TMS_CNPickupRequestLine(" WHERE ConsignmentID = " & lConsignmentID)
            With _dbcConnector
                dtsConsignmentLine = .GetDataSet(strSQL)

                '--A select all query where ni data is returned should return zero records.
                If .DatasetIsEmpty(dtsConsignmentLine) = -1 Then
                    ' On a failed query the error is reported, but execution goes on with the
                    ' DataView created above rather than returning.
                    _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                Else

                    '--Initialise the array, then populate it with the 
                    '--Line Detail data
                    dtvTMS_ConsignmentLine = New DataView(dtsConsignmentLine.Tables(0))

                    '--Set default date and numeric values.
                    gcmlFunction.SetDefault(dtsConsignmentLine, "")
                End If
            End With

            ' Runs in both branches. The array it builds becomes the result, with one element per
            ' row that is not blank, in ID order.
            PopulateLines(dtvTMS_ConsignmentLine, typTMS_Consignment)
            typTMS_ConsignmentLines = typTMS_Consignment.ConsignmentLines

        Catch ex As Exception
            _chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ConsignmentLines

    End Function

End Class
