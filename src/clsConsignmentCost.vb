''' <summary>
''' Stores and retrieves the cost breakdown of a quote or consignment in the TMS_ConsignmentCost
''' table. SQL builder functions turn a cost object into INSERT, UPDATE, DELETE, SELECT or upsert
''' text by string concatenation. The data access functions hand that text to dbcConnector.ExecSQL,
''' and the select functions pass a SELECT to GetDataSet and map one row back through
''' Populate_TMS_ConsignmentCost. A bIsQuote flag passes through most calls and selects whether the
''' row is keyed by QuoteID or ConsignmentID. Errors are caught and passed to
''' chlHandler.Err_Handler, so callers get False, a blank object or a LogCriticalError statement
''' instead of an exception.
''' </summary>
Public Class clsConsignmentCost

#Region "Populate Functions"

    ''' <summary>
    ''' Maps one row of a SELECT result onto a new cost object, using the dataset's first table;
    ''' lRow picks the row and defaults to 0. Fields are copied only when DatasetIsEmpty answers
    ''' False. On Error the connector's stored exception is reported. On any other answer no case
    ''' matches and the blank object is returned unchanged. Column names read here must match those
    ''' selected in GetSQL_TMS_ConsignmentCost.
    ''' </summary>
    Public Shared Function Populate_TMS_ConsignmentCost(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ConsignmentCost

        Dim typTMS_ConsignmentCost As New cls_TMS_ConsignmentCost
        Dim drRow As DataRow

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.False

                    ' If lRow is past the last row, Rows(lRow) throws before any field is set, so
                    ' the Catch reports it and the blank object comes back.
                    drRow = dtsDataset.Tables(0).Rows(lRow)

                    ' Each column is assigned directly, so a DBNull in a numeric column throws at
                    ' that line. Fields already copied stay set, and the partly filled object is
                    ' still returned after the Catch.
                    typTMS_ConsignmentCost.ID = drRow("ID")
                    typTMS_ConsignmentCost.ConsignmentID = drRow("ConsignmentID")
                    typTMS_ConsignmentCost.QuoteID = drRow("QuoteID")
                    typTMS_ConsignmentCost.OnforwardCost = drRow("OnforwardCost")
                    typTMS_ConsignmentCost.OverrideOnforwardCost = drRow("OverrideOnforwardCost")
                    typTMS_ConsignmentCost.PreForwardCost = drRow("PreForwardCost")
                    typTMS_ConsignmentCost.OverridePreforwardCost = drRow("OverridePreforwardCost")
                    typTMS_ConsignmentCost.ShippingCost = drRow("ShippingCost")
                    typTMS_ConsignmentCost.SubContractorCost = drRow("SubContractorCost")
                    typTMS_ConsignmentCost.LinehaulCost = drRow("LinehaulCost")
                    typTMS_ConsignmentCost.LocalCost = drRow("LocalCost")
                    typTMS_ConsignmentCost.ExtraCost = drRow("ExtraCost")
                    typTMS_ConsignmentCost.TotalCost = drRow("TotalCost")
                    typTMS_ConsignmentCost.Forwarding_OnforwarderID = drRow("Forwarding_OnforwarderID")
                    ' Only this column goes through ToString, which turns a DBNull into a string
                    ' instead of throwing.
                    typTMS_ConsignmentCost.Forwarding_OnforwardingReference = drRow("Forwarding_OnforwardingReference").ToString

                    ' Clears only the local reference; the row itself stays in the dataset.
                    drRow = Nothing

                Case DBConnector.TrueFalseErrorType.Error

                    ' No exception was thrown in this method on this path, so the connector's
                    ' record of its last failure is what gets reported.
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch exError As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        ' Returned on every path, so a failed or empty read yields the object exactly as New left
        ' it.
        Return typTMS_ConsignmentCost

    End Function

#End Region

#Region "Data Access Functions"

    ''' <summary>
    ''' Sends the two-statement update built by GetSQL_Update_TMS_ConsignmentCost_WithTotal, so the
    ''' database recomputes TotalCost from the seven component columns whatever total the object
    ''' holds. Returns ExecSQL's result, and also returns False when an exception is caught, since
    ''' bReturn starts False.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentCost_WithTotal(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost, _
                                             ByVal bIsQuote As Boolean, _
                                             ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Update_TMS_ConsignmentCost_WithTotal(typTMS_ConsignmentCost, bIsQuote, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch exError As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Same flow as the WithTotal variant, but its single UPDATE writes TotalCost exactly as held
    ''' in the object, so the stored total is only as current as the caller's last
    ''' CalculateTotalCost.
    ''' </summary>
    Public Shared Function UpdateTMS_ConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost, _
                                             ByVal bIsQuote As Boolean, _
                                             ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Update_TMS_ConsignmentCost(typTMS_ConsignmentCost, bIsQuote, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch exError As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Upsert path for a cost object whose QuoteID or ConsignmentID is already set; bIsQuote
    ''' chooses which of the two keys the existence check and the update match on.
    ''' </summary>
    Public Shared Function SaveConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost, ByVal bIsQuote As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try

            ' Totals the object before the SQL is built. The save builder calls CalculateTotalCost
            ' again, so the total is computed twice on this path.
            typTMS_ConsignmentCost.CalculateTotalCost()

            sSQL = GetSQL_Save_TMS_ConsignmentCost(typTMS_ConsignmentCost, bIsQuote, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch exError As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Upsert path starting from the consignment. The consignment's ID becomes the cost row's key,
    ''' so the caller does not set QuoteID or ConsignmentID itself.
    ''' </summary>
    Public Shared Function SaveConsignmentCost(ByVal typ_Consignment As cls_TMS_Consignment, ByVal bIsQuote As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try

            ' This calls the consignment overload, which fills QuoteID and ConsignmentID on
            ' ConsignmentCosts from the consignment's ID. Unlike the other overload, no
            ' CalculateTotalCost call is made here, but the SQL builder still makes one.
            sSQL = GetSQL_Save_TMS_ConsignmentCost(typ_Consignment, bIsQuote, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch exError As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Inserts without checking for an existing row; SaveConsignmentCost is the path that chooses
    ''' between update and insert.
    ''' </summary>
    Public Shared Function InsertTMS_ConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost, _
                                             ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Insert_TMS_ConsignmentCost(typTMS_ConsignmentCost, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bReturn = False Then

                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch exError As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return bReturn

    End Function

#End Region

#Region "SQL Functions"

    ''' <summary>
    ''' Builds a single INSERT. ID is left out of the column list. Both ConsignmentID and QuoteID
    ''' are written, so whatever the object holds for the unused key is stored too, e.g. 0 when it
    ''' came through the consignment save builder.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost, _
                                                     ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try

            With typTMS_ConsignmentCost

                sReturn = " INSERT INTO [TMS_ConsignmentCost] "
                sReturn &= " ( "
                sReturn &= "  [ConsignmentID] "
                sReturn &= ", [QuoteID] "
                sReturn &= ", [OnforwardCost] "
                sReturn &= ", [OverrideOnforwardCost] "
                sReturn &= ", [PreForwardCost] "
                sReturn &= ", [OverridePreforwardCost] "
                sReturn &= ", [ShippingCost] "
                sReturn &= ", [SubContractorCost] "
                sReturn &= ", [LinehaulCost] "
                sReturn &= ", [LocalCost] "
                sReturn &= ", [ExtraCost] "
                sReturn &= ", [TotalCost] "
                sReturn &= ", [Forwarding_OnforwarderID] "
                sReturn &= ", [Forwarding_OnforwardingReference] "

                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                ' Values are inlined as literals rather than parameters. Their order must stay
                ' aligned with the column list above: fourteen columns and fourteen values.
                sReturn &= "  " & .ConsignmentID
                sReturn &= ", " & .QuoteID
                sReturn &= ", " & .OnforwardCost

                sReturn &= ", " & .OverrideOnforwardCost

                sReturn &= ", " & .PreForwardCost
                sReturn &= ", " & .OverridePreforwardCost

                sReturn &= ", " & .ShippingCost

                sReturn &= ", " & .SubContractorCost
                sReturn &= ", " & .LinehaulCost
                sReturn &= ", " & .LocalCost
                sReturn &= ", " & .ExtraCost
                sReturn &= ", " & .TotalCost
                sReturn &= ", " & .Forwarding_OnforwarderID
                ' The reference is the only text column, and the only value passed through the
                ' connector's Str2SQL before being appended.
                sReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)

                sReturn &= " ) "

            End With

        Catch exError As Exception

            ' On failure the caller receives this EXEC statement instead of the INSERT, so ExecSQL
            ' runs the logging procedure and the intended write does not happen.
            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Returns two UPDATE statements in one string. The first writes every field from the object.
    ''' The second overwrites TotalCost with a sum the database computes from the stored component
    ''' columns.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentCost_WithTotal(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost, _
                                                         ByVal bIsQuote As Boolean, _
                                                         ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try

            With typTMS_ConsignmentCost
                ' The key columns are not in the SET list, so an update never moves a row to a
                ' different quote or consignment.
                sReturn = " UPDATE [TMS_ConsignmentCost] "
                sReturn &= " SET "
                sReturn &= "  [OnforwardCost] = " & .OnforwardCost
                sReturn &= ", [OverrideOnforwardCost] = " & .OverrideOnforwardCost
                sReturn &= ", [PreForwardCost] = " & .PreForwardCost
                sReturn &= ", [OverridePreforwardCost] = " & .OverridePreforwardCost
                sReturn &= ", [ShippingCost] = " & .ShippingCost
                sReturn &= ", [SubContractorCost] = " & .SubContractorCost
                sReturn &= ", [LinehaulCost] = " & .LinehaulCost
                sReturn &= ", [LocalCost] = " & .LocalCost
                sReturn &= ", [ExtraCost] = " & .ExtraCost
                sReturn &= ", [TotalCost] = " & .TotalCost
                sReturn &= ", [Forwarding_OnforwarderID] = " & .Forwarding_OnforwarderID
                sReturn &= ", [Forwarding_OnforwardingReference] = " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)

                sReturn &= " WHERE "
                ' bIsQuote picks the key column, and every row matching that key is updated, not
                ' just one.
                If bIsQuote = True Then
                    sReturn &= " [QuoteID] = " & .QuoteID
                Else
                    sReturn &= " [ConsignmentID] = " & .ConsignmentID
                End If
                ' No separator comes before this second statement; it follows the first WHERE
                ' value after a space, which T-SQL runs as a further statement in the same batch.
                sReturn &= " UPDATE [TMS_ConsignmentCost] "
                sReturn &= " SET "
                ' The two override columns are not part of this sum. Example: component values 10,
                ' 5, 100, 0, 20, 8 and 2 give a TotalCost of 145, whatever the overrides hold.
                sReturn &= " [TotalCost] = [OnforwardCost] + [PreforwardCost] + [ShippingCost] "
                sReturn &= " + [SubContractorCost] + [LinehaulCost] + [LocalCost] + [ExtraCost] "
                sReturn &= " WHERE "
                ' Uses the same key choice as the first UPDATE, so the recalculated total lands on
                ' the rows just written.
                If bIsQuote = True Then
                    sReturn &= " [QuoteID] = " & .QuoteID
                Else
                    sReturn &= " [ConsignmentID] = " & .ConsignmentID
                End If

            End With

        Catch exError As Exception

            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Same SET list as the WithTotal builder but without the second statement, so the stored
    ''' TotalCost is the object's own value.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost, _
                                             ByVal bIsQuote As Boolean, _
                                             ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try

            With typTMS_ConsignmentCost

                sReturn = " UPDATE [TMS_ConsignmentCost] "
                sReturn &= " SET "
                sReturn &= "  [OnforwardCost] = " & .OnforwardCost
                sReturn &= ", [OverrideOnforwardCost] = " & .OverrideOnforwardCost

                sReturn &= ", [PreForwardCost] = " & .PreForwardCost
                sReturn &= ", [OverridePreforwardCost] = " & .OverridePreforwardCost

                sReturn &= ", [ShippingCost] = " & .ShippingCost
                sReturn &= ", [SubContractorCost] = " & .SubContractorCost
                sReturn &= ", [LinehaulCost] = " & .LinehaulCost
                sReturn &= ", [LocalCost] = " & .LocalCost
                sReturn &= ", [ExtraCost] = " & .ExtraCost
                sReturn &= ", [TotalCost] = " & .TotalCost
                sReturn &= ", [Forwarding_OnforwarderID] = " & .Forwarding_OnforwarderID
                sReturn &= ", [Forwarding_OnforwardingReference] = " & typConnection.dbcConnector.Str2SQL(.Forwarding_OnforwardingReference)

                sReturn &= " WHERE "
                If bIsQuote = True Then
                    sReturn &= " [QuoteID] = " & .QuoteID
                Else
                    sReturn &= " [ConsignmentID] = " & .ConsignmentID
                End If

            End With

        Catch exError As Exception

            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Deletes by the row's own ID rather than by quote or consignment key. In this class ID is
    ''' filled only by Populate_TMS_ConsignmentCost, so the object needs to have been read back
    ''' first.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ConsignmentCost(ByVal typTMS_ConsignmentCost As cls_TMS_ConsignmentCost, _
                                                 ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try

            sReturn = " DELETE [TMS_ConsignmentCost] "
            sReturn &= " WHERE "
            sReturn &= " [ID] = " & typTMS_ConsignmentCost.ID

        Catch exError As Exception

            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' sCondition is appended straight after FROM, so it must carry its own leading space and WHERE
    ''' or ORDER BY keyword; an empty condition selects every row. Example: " WHERE [QuoteID] = 42"
    ''' ends the statement with FROM [TMS_ConsignmentCost]  WHERE [QuoteID] = 42.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ConsignmentCost(ByVal sCondition As String, _
                                                      ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try

            sReturn = " SELECT "
            sReturn &= "  [ID] "
            sReturn &= ", [ConsignmentID] "
            sReturn &= ", [QuoteID] "
            sReturn &= ", [OnforwardCost] "
            sReturn &= ", [OverrideOnforwardCost] "
            sReturn &= ", [PreForwardCost] "
            sReturn &= ", [OverridePreforwardCost] "
            sReturn &= ", [ShippingCost] "
            sReturn &= ", [SubContractorCost] "
            sReturn &= ", [LinehaulCost] "
            sReturn &= ", [LocalCost] "
            sReturn &= ", [ExtraCost] "
            sReturn &= ", [TotalCost] "
            sReturn &= ", [Forwarding_OnforwarderID] "
            sReturn &= ", [Forwarding_OnforwardingReference] "
            sReturn &= " FROM [TMS_ConsignmentCost] "
            sReturn &= sCondition

        Catch exError As Exception

            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Fills the cost object's keys from the consignment, then defers to the cost overload for the
    ''' SQL. Example: ID 17 with bIsQuote True sets QuoteID 17 and ConsignmentID 0. With False it
    ''' sets QuoteID 0 and ConsignmentID 17.
    ''' </summary>
    Public Shared Function GetSQL_Save_TMS_ConsignmentCost(ByVal typConsignment As cls_TMS_Consignment, _
                                                            ByVal bIsQuote As Boolean, _
                                                            ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try
            If bIsQuote = True Then
                typConsignment.ConsignmentCosts.QuoteID = typConsignment.ID
                typConsignment.ConsignmentCosts.ConsignmentID = 0
            Else
                typConsignment.ConsignmentCosts.QuoteID = 0
                typConsignment.ConsignmentCosts.ConsignmentID = typConsignment.ID
            End If
            sReturn = GetSQL_Save_TMS_ConsignmentCost(typConsignment.ConsignmentCosts, bIsQuote, typConnection)

        Catch exError As Exception

            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

    ''' <summary>
    ''' Builds one batch that updates when a row with the chosen key exists and inserts otherwise.
    ''' Example for QuoteID 17: " IF EXISTS(SELECT ID FROM TMS_ConsignmentCost WHERE QuoteID = 17)
    ''' BEGIN", then both UPDATE statements, then END, ELSE, BEGIN, the INSERT and END.
    ''' </summary>
    Public Shared Function GetSQL_Save_TMS_ConsignmentCost(ByVal typConCost As cls_TMS_ConsignmentCost, _
                                                            ByVal bIsQuote As Boolean, _
                                                            ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try
            ' Recalculated here so the INSERT branch, which stores TotalCost as given, carries a
            ' current total. The update branch recomputes the total in the database anyway.
            typConCost.CalculateTotalCost()

            If bIsQuote = True Then
                sReturn = " IF EXISTS(SELECT ID FROM TMS_ConsignmentCost WHERE QuoteID = " & typConCost.QuoteID & ") "
            Else
                sReturn = " IF EXISTS(SELECT ID FROM TMS_ConsignmentCost WHERE ConsignmentID = " & typConCost.ConsignmentID & ") "
            End If
            sReturn &= " BEGIN " & vbNewLine
            ' The inner builders catch their own errors, so a failure there embeds an EXEC
            ' LogCriticalError statement inside this BEGIN block instead of reaching this Catch.
            sReturn &= GetSQL_Update_TMS_ConsignmentCost_WithTotal(typConCost, bIsQuote, typConnection) & vbNewLine
            sReturn &= " END " & vbNewLine
            sReturn &= " ELSE " & vbNewLine
            sReturn &= " BEGIN " & vbNewLine
            sReturn &= GetSQL_Insert_TMS_ConsignmentCost(typConCost, typConnection) & vbNewLine
            sReturn &= " END "

        Catch exError As Exception

            sReturn = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return sReturn

    End Function

#End Region

#Region "Select Functions"

    ''' <summary>
    ''' Looks up the cost row for a quote or a consignment by its ID. Example: 42 with bIsQuote True
    ''' searches " WHERE [QuoteID] = 42". The object created above is replaced by the one the other
    ''' overload returns, and only survives if that call throws.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentCost(ByVal lTMS_ConsignmentID As Long, ByVal bIsQuote As Boolean, ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentCost

        Dim typTMS_ConsignmentCost As New cls_TMS_ConsignmentCost

        Try

            If bIsQuote = True Then
                typTMS_ConsignmentCost = clsConsignmentCost.GetTMS_ConsignmentCost(" WHERE [QuoteID] = " & lTMS_ConsignmentID, typConnection)
            Else
                typTMS_ConsignmentCost = clsConsignmentCost.GetTMS_ConsignmentCost(" WHERE [ConsignmentID] = " & lTMS_ConsignmentID, typConnection)
            End If

        Catch exError As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return typTMS_ConsignmentCost

    End Function

    ''' <summary>
    ''' Runs the SELECT built from sSearchClause and maps row 0 of the result; when several rows
    ''' match, the rest are ignored.
    ''' </summary>
    Public Shared Function GetTMS_ConsignmentCost(ByVal sSearchClause As String, _
                                               ByVal typConnection As clsConnectionVars) As cls_TMS_ConsignmentCost

        Dim typTMS_ConsignmentCost As New cls_TMS_ConsignmentCost

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_ConsignmentCost(sSearchClause, typConnection)
            typTMS_ConsignmentCost = Populate_TMS_ConsignmentCost(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch exError As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)

        End Try

        Return typTMS_ConsignmentCost

    End Function

#End Region

#Region "Enums"

    ''' <summary>
    ''' Seven members numbered 0 to 6, one for each component cost column summed into TotalCost by
    ''' the WithTotal update, in the same order. The two override columns have no member.
    ''' </summary>
    Public Enum CostDetail As Integer
        OnforwardCost = 0
        PreForwardCost = 1
        ShippingCost = 2
        SubContractorCost = 3
        LinehaulCost = 4
        LocalCost = 5
        ExtraCost = 6
    End Enum

#End Region

End Class
