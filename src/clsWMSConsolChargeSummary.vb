''' <summary>
''' Maps rows of WMS_ConsolChargeSummary to and from cls_WMS_ConsolChargeSummary objects using SQL
''' text built by string concatenation. Reading is split into two steps.
''' GetSQL_WMS_ConsolChargeSummary only produces the SELECT, and the caller must run it and pass the
''' resulting DataView, with a row index, to Populate_WMS_ConsolChargeSummary. Insert and Update
''' each take their statement from the matching GetSQL_ builder and run it with ExecSQL, reporting a
''' False result through the connector's last error. Doubles are written in invariant-culture form
''' and dates through the connector's Date2SQL, so the builders need typConnection for more than
''' error reporting.
''' </summary>
Public Class clsWMSConsolChargeSummary

    ''' <summary>
    ''' Works from a DataView rather than a DataSet, so any sort or filter applied to the view
    ''' decides which record iRow picks.
    ''' </summary>
    Public Shared Function Populate_WMS_ConsolChargeSummary(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_WMS_ConsolChargeSummary
        Dim typWMS_ConsolChargeSummary As New cls_WMS_ConsolChargeSummary
        Try
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                ' Error getting Dataview
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' An index at or past the view's Count, e.g. iRow 3 on a 3-row view, is skipped
                ' without any report, and the object keeps its defaults.
                If dtvView.Count > iRow Then
                    With dtvView.Item(iRow)
                        typWMS_ConsolChargeSummary.ID = .Item("ID")
                        typWMS_ConsolChargeSummary.ChargeTypeID = .Item("ChargeTypeID")
                        typWMS_ConsolChargeSummary.ProductGroupID = .Item("ProductGroupID")
                        typWMS_ConsolChargeSummary.ChargeQuantity = .Item("ChargeQuantity")
                        typWMS_ConsolChargeSummary.UOMID = .Item("UOMID")
                        typWMS_ConsolChargeSummary.ChargeZoneID = .Item("ChargeZoneID")
                        typWMS_ConsolChargeSummary.LineTotal = .Item("LineTotal")
                        typWMS_ConsolChargeSummary.ConsolChargeID = .Item("ConsolChargeID")
                        ' ChargeDate is the only column checked for DBNull, and a null date leaves
                        ' the field at the Date default. A DBNull in any other column throws into
                        ' the Catch and leaves the later fields, including ChargeRate, unset.
                        If Not IsDBNull(.Item("ChargeDate")) Then
                            typWMS_ConsolChargeSummary.ChargeDate = .Item("ChargeDate")
                        End If
                        typWMS_ConsolChargeSummary.ChargeRate = .Item("ChargeRate")
                    End With
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_ConsolChargeSummary
    End Function
    ''' <summary>
    ''' The result of ExecSQL is returned, and a False result also reports the connector's stored
    ''' exception. An exception returns the initial False.
    ''' </summary>
    Public Shared Function UpdateWMS_ConsolChargeSummary(ByVal typWMS_ConsolChargeSummary As cls_WMS_ConsolChargeSummary, ByVal typConnection As clsConnectionVars) As Boolean
        Dim iReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_WMS_ConsolChargeSummary(typWMS_ConsolChargeSummary, typConnection)
            iReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
            If iReturnValue = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return iReturnValue
    End Function
    ''' <summary>
    ''' Runs through ExecSQL and reports a False result, unlike InsertWMS_ConsolChargeDoc, which
    ''' uses ExecTransaction and reports only exceptions.
    ''' </summary>
    Public Shared Function InsertWMS_ConsolChargeSummary(ByVal typWMS_ConsolChargeSummary As cls_WMS_ConsolChargeSummary, ByVal typConnection As clsConnectionVars) As Boolean
        Dim iReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_WMS_ConsolChargeSummary(typWMS_ConsolChargeSummary, typConnection)
            iReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
            If iReturnValue = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return iReturnValue
    End Function
    ''' <summary>
    ''' ID is not in the column list, so the object's ID is not written. The column order here must
    ''' stay aligned with the VALUES order below, because the values are matched by position.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_ConsolChargeSummary(ByVal typWMS_ConsolChargeSummary As cls_WMS_ConsolChargeSummary, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_ConsolChargeSummary
                sSQL = " INSERT INTO [WMS_ConsolChargeSummary] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ChargeTypeID] "
                sSQL = sSQL & ", [ProductGroupID] "
                sSQL = sSQL & ", [ChargeQuantity] "
                sSQL = sSQL & ", [UOMID] "
                sSQL = sSQL & ", [ChargeZoneID] "
                sSQL = sSQL & ", [LineTotal] "
                sSQL = sSQL & ", [ConsolChargeID] "
                sSQL = sSQL & ", [ChargeDate] "
                sSQL = sSQL & ", [ChargeRate] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .ChargeTypeID
                sSQL = sSQL & ", " & .ProductGroupID
                ' Doubles go through InvariantCulture so the decimal separator is always a dot:
                ' 2.5 becomes "2.5", not the "2,5" a comma culture would give. That comma would
                ' split into two SQL values and shift every later column.
                sSQL = sSQL & ", " & Convert.ToString(.ChargeQuantity, System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .UOMID
                sSQL = sSQL & ", " & .ChargeZoneID
                sSQL = sSQL & ", " & Convert.ToString(.LineTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .ConsolChargeID
                ' The date's SQL form, including any quoting, comes entirely from Date2SQL, since
                ' nothing is added around it here. An unset ChargeDate passes the Date default.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.ChargeDate)
                sSQL = sSQL & ", " & Convert.ToString(.ChargeRate, System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Rewrites all nine data columns of the row matched by ID, formatting the Doubles and the date
    ''' the same way as the insert builder. An object with ID 0 targets [ID] = 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_ConsolChargeSummary(ByVal typWMS_ConsolChargeSummary As cls_WMS_ConsolChargeSummary, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_ConsolChargeSummary
                sSQL = " UPDATE [WMS_ConsolChargeSummary] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ChargeTypeID] = " & .ChargeTypeID
                sSQL = sSQL & ", [ProductGroupID] = " & .ProductGroupID
                sSQL = sSQL & ", [ChargeQuantity] = " & Convert.ToString(.ChargeQuantity, System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [UOMID] = " & .UOMID
                sSQL = sSQL & ", [ChargeZoneID] = " & .ChargeZoneID
                sSQL = sSQL & ", [LineTotal] = " & Convert.ToString(.LineTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [ConsolChargeID] = " & .ConsolChargeID
                sSQL = sSQL & ", [ChargeDate] = " & typConnection.dbcConnector.Date2SQL(.ChargeDate)
                sSQL = sSQL & ", [ChargeRate] = " & Convert.ToString(.ChargeRate, System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            ' A failure returns a LogCriticalError call naming this method instead of a partial
            ' UPDATE, so executing the result does not run half a statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Only the ID is read, and the text is returned; nothing in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_ConsolChargeSummary(ByVal typWMS_ConsolChargeSummary As cls_WMS_ConsolChargeSummary, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [WMS_ConsolChargeSummary] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typWMS_ConsolChargeSummary.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition follows the FROM clause verbatim, so it needs its own WHERE or ORDER BY keyword.
    ''' The selected names match the columns Populate_WMS_ConsolChargeSummary reads, so they must
    ''' change together.
    ''' </summary>
    Public Shared Function GetSQL_WMS_ConsolChargeSummary(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ChargeTypeID] "
            sSQL = sSQL & ", [ProductGroupID] "
            sSQL = sSQL & ", [ChargeQuantity] "
            sSQL = sSQL & ", [UOMID] "
            sSQL = sSQL & ", [ChargeZoneID] "
            sSQL = sSQL & ", [LineTotal] "
            sSQL = sSQL & ", [ConsolChargeID] "
            sSQL = sSQL & ", [ChargeDate] "
            sSQL = sSQL & ", [ChargeRate] "
            sSQL = sSQL & " FROM [WMS_ConsolChargeSummary] " & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
End Class
