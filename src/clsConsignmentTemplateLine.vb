''' <summary>
''' Builds, without executing, SQL text for storing a consignment template's freight lines in
''' TMS_ConsignmentTemplateLine. SaveConsignmentLines is the entry point: it joins an optional
''' DELETE from GetSQL_Delete_TMS_ConsignmentLineByConsignmentID with one INSERT per line from
''' GetSQL_Insert_TMS_ConsignmentLine. Each generator catches its own exceptions and returns text,
''' and the caller executes the combined batch with a consignment ID available to it.
''' </summary>
Public Class clsConsignmentTemplateLine
    Inherits clsConsignmentLine

    ''' <summary>
    ''' The VALUES list must stay in step with the 36-column list, one value per column in the same
    ''' position. String fields, including LineNumber, pass through Str2SQL, while the other fields
    ''' are concatenated directly.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentLine(ByVal typTMS_ConsignmentLine As cls_TMS_ConsignmentLine, ByVal typConnection As clsConnectionVars, Optional ByVal sConsignmentIDSQL As String = "") As String
        Dim strSQL As String = ""

        Try

            With typTMS_ConsignmentLine
                strSQL = " INSERT INTO [TMS_ConsignmentTemplateLine] "
                strSQL += " ( "

                strSQL += "  [ConsignmentID] "
                strSQL += ", [LineNumber] "
                strSQL += ", [Reference] "
                strSQL += ", [ProductID] "
                strSQL += ", [Description] "
                strSQL += ", [CommodityID] "
                strSQL += ", [Items] "
                strSQL += ", [Pallets] "
                strSQL += ", [PalletTypeID] "
                strSQL += ", [PalletSpaces] "
                strSQL += ", [Weight] "
                strSQL += ", [Width] "
                strSQL += ", [Length] "
                strSQL += ", [Height] "
                strSQL += ", [Cubic] "
                strSQL += ", [ChargeQuantity] "
                strSQL += ", [ChargingMethodID] "
                strSQL += ", [ChargeRate] "
                strSQL += ", [ChargeFixedAmt] "
                strSQL += ", [MinChargeAmt] "
                strSQL += ", [TaxID] "
                strSQL += ", [LineTax] "
                strSQL += ", [LineTotal] "
                strSQL += ", [Comment] "
                strSQL += ", [DGClassID] "
                strSQL += ", [DGSubClassID] "
                strSQL += ", [DGUNIDNumber] "
                strSQL += ", [DGShippingDesc]"
                strSQL += ", [DGPackGroupID] "
                strSQL += ", [DGPackTypeDesc] "
                strSQL += ", [DGNumberOfPacks] "
                strSQL += ", [DGQty] "
                strSQL += ", [DG_UOMID] "
                strSQL += ", [FreightTypeID] "
                strSQL += ", [DGFreightFlag] "
                strSQL += ", [UOMID] "
                strSQL += " ) " & vbNewLine

                strSQL += " VALUES "
                strSQL += " ( "

                ' When the caller passes sConsignmentIDSQL, its text is inlined verbatim as the
                ' first value. Otherwise the statement relies on @ConsignmentID being declared in
                ' the batch. SaveConsignmentLines never passes it, so its INSERTs always use
                ' @ConsignmentID.
                If sConsignmentIDSQL.Length > 0 Then
                    strSQL += " " & sConsignmentIDSQL & " "
                Else
                    strSQL += "  @ConsignmentID "
                End If

                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.LineNumber)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Reference)
                strSQL += ", " & .ProductID
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL += ", " & .CommodityID
                strSQL += ", " & .Items
                strSQL += ", " & .Pallets
                strSQL += ", " & .PalletTypeID
                strSQL += ", " & .PalletSpaces
                strSQL += ", " & .Weight
                strSQL += ", " & .Width
                strSQL += ", " & .Length
                strSQL += ", " & .Height
                strSQL += ", " & .Cubic
                strSQL += ", " & .ChargeQuantity
                strSQL += ", " & .ChargingMethodID
                strSQL += ", " & .ChargeRate
                strSQL += ", " & .ChargeFixedAmt
                strSQL += ", " & .MinChargeAmt
                strSQL += ", " & .TaxID
                strSQL += ", " & .LineTax
                strSQL += ", " & .LineTotal
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Comment)
                strSQL += ", " & .DGClassID
                strSQL += ", " & .DGSubClassID
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber)
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.DGShippingDesc)
                strSQL += ", " & .DGPackGroupID
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.DGPackTypeDesc)
                strSQL += ", " & .DGNumberOfPacks
                strSQL += ", " & .DGQty
                strSQL += ", " & .DG_UOMID
                strSQL += ", " & .FreightTypeID
                strSQL += ", " & CStr(.DGFreightFlag)
                strSQL += ", " & .UOMID
                strSQL += " ) " & vbNewLine
            End With

        Catch excep As Exception
            ' Replacing the INSERT with an EXEC LogCriticalError call keeps a concatenated batch
            ' runnable and logs which generator failed.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' The DELETE text carries no trailing newline; in SaveConsignmentLines the leading space of
    ''' the first following INSERT is what separates the two statements.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentLineByConsignmentID(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            strSQL = "DELETE FROM TMS_ConsignmentTemplateline WHERE ConsignmentID = " & lConsignmentID

        Catch excep As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Returns an empty string when ConsignmentLines is Nothing or on an exception, because strSQL
    ''' is assigned only after the whole batch is built. A cls_TMS_ConsignmentTemplate starts with
    ''' an empty line array, so a template with ID 15 and no lines yields only the DELETE for 15,
    ''' while ID 0 with three lines yields three INSERTs.
    ''' </summary>
    Public Shared Function SaveConsignmentLines(ByVal typConsignment As cls_TMS_ConsignmentTemplate, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            If typConsignment.ConsignmentLines IsNot Nothing Then

                Dim strTmpSQL As String = ""

                With typConsignment
                    ' Only a template with a positive ID can have stored lines to delete before
                    ' the new ones are inserted.
                    If .ID > 0 Then
                        strTmpSQL += GetSQL_Delete_TMS_ConsignmentLineByConsignmentID(.ID, typConnection)
                    End If

                    For ndx As Integer = 0 To typConsignment.ConsignmentLines.Length - 1
                        strTmpSQL += GetSQL_Insert_TMS_ConsignmentLine(.ConsignmentLines(ndx), typConnection) & vbNewLine
                    Next
                End With

                strSQL = strTmpSQL

            End If

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

End Class
