' Maps ChargeZone rows between the database and cls_ChargeZone objects: it builds SELECT, INSERT,
' UPDATE and DELETE text, runs it through typConnection.dbcConnector, and copies result rows into
' objects. Reads all go through GetSQL_ChargeZone, which wraps a language-aware query in a derived
' table named [TABLE] so that callers can append their own WHERE or JOIN clause, and then through
' Populate_ChargeZone, which takes one row. Updates choose between a full statement and one that
' leaves Code and Description alone, pairing the latter with a write to the ChargeZone_ML table
' inside one transaction. Errors are passed to chlHandler.Err_Handler and the methods return a
' blank object, False or a fallback SQL string instead of throwing.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Public Class clsChargeZone
    Implements iGetDetails
    ''' <summary>
    ''' Copies one row into a new cls_ChargeZone. If DatasetIsEmpty reports True for the row's
    ''' DataSet, nothing is copied and the new object is returned unchanged; an Error result is
    ''' reported and also returns the unchanged object.
    ''' </summary>
    Public Shared Function Populate_ChargeZone(ByVal dtrRow As DataRow, ByVal typConnection As clsConnectionVars) As cls_ChargeZone
        Dim typChargeZone As New cls_ChargeZone
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtrRow.Table.DataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    With dtrRow
                        typChargeZone.ID = .Item("ID")
                        typChargeZone.Code = .Item("Code").ToString
                        typChargeZone.Description = .Item("Description").ToString
                        typChargeZone.FromDepotID = .Item("FromDepotID")
                        typChargeZone.ToDepotID = .Item("ToDepotID")
                        typChargeZone.FromDeliveryZoneID = .Item("FromDeliveryZoneID")
                        typChargeZone.ToDeliveryZoneID = .Item("ToDeliveryZoneID")
                        typChargeZone.Active = .Item("Active")
                        ' A NULL LastUpdated is skipped, so the field keeps whatever a new
                        ' cls_ChargeZone holds rather than failing the conversion.
                        If Not IsDBNull(.Item("LastUpdated")) Then typChargeZone.LastUpdated = .Item("LastUpdated")
                        typChargeZone.TransitDays = .Item("TransitDays")
                        ' The area IDs are read only when the row's table has those columns; the
                        ' SELECT built by GetSQL_ChargeZone does not list them itself, so rows
                        ' from that query leave both fields untouched.
                        If dtrRow.Table.Columns.Contains("FromAreaID") Then typChargeZone._FromAreaID = .Item("FromAreaID")
                        If dtrRow.Table.Columns.Contains("ToAreaID") Then typChargeZone._ToAreaID = .Item("ToAreaID")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChargeZone
    End Function
    ''' <summary>
    ''' Dataset overload that picks row lRow of the first table, with a default of 0 for the first
    ''' row; any other rows are ignored.
    ''' </summary>
    Public Shared Function Populate_ChargeZone(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_ChargeZone
        Dim typChargeZone As New cls_ChargeZone

        Try
            ' Nothing or zero rows jumps past the Return, so the caller gets the blank object
            ' created above. A DataSet with no tables throws on Tables(0) and lands in the Catch.
            If dtsDataset Is Nothing OrElse dtsDataset.Tables(0).Rows.Count = 0 Then Exit Try
            Return Populate_ChargeZone(dtsDataset.Tables(0).Rows(lRow), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChargeZone
    End Function
    ''' <summary>
    ''' Saves an existing zone in one transaction, in the order begin, main UPDATE, optional
    ''' multilingual write, then commit. Any False step rolls everything back and returns False.
    ''' </summary>
    Public Shared Function UpdateChargeZone(ByVal typChargeZone As cls_ChargeZone, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try
            Dim sSQL As String = ""
            'Start Transaction
            typConnection.dbcConnector.BeginTransaction()
            ' When the display is multilingual-only or the user works in the default language,
            ' Code and Description go straight into ChargeZone; otherwise the main table keeps its
            ' default-language text and the translated text is written separately.
            If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                'Get the SQL command to Update the Record
                sSQL = GetSQL_Update_ChargeZone(typChargeZone, typConnection)
            Else
                'Get the SQL command to Update the Record without the multilingual fields
                sSQL = GetSQL_Update_ChargeZone_NonML(typChargeZone, typConnection)
            End If
            blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            'Execute the Update (Main Table)
            'Execute the Insert of the Multilingual Records - This will insert all the records (for the different languages) for this record
            If blnOK AndAlso Not sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                blnOK = clsChargeZone_ML.Update_ChargeZone_ML(typChargeZone, typConnection)
            End If

            If blnOK Then
                ' The commit result replaces blnOK, so a commit that fails also leads into the
                ' rollback below.
                blnOK = typConnection.dbcConnector.CommitTransaction
            End If
            If blnOK = False Then
                'Update failed, rollback the update
                typConnection.dbcConnector.RollbackTransaction()
                ' The connector's last error exception is reported, so the message reflects
                ' whichever of the exec, multilingual or commit steps failed.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnOK
    End Function
    ''' <summary>
    ''' Inserts a new zone with a single ExecSQL call and no transaction. The connector's error is
    ''' reported when ExecSQL returns False.
    ''' </summary>
    Public Shared Function InsertChargeZone(ByVal typChargeZone As cls_ChargeZone, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try
            Dim sSQL As String = ""
            'Get the SQL command to Insert the Record
            sSQL = GetSQL_Insert_ChargeZone(typChargeZone, typConnection)

            'Execute the Insert
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                blnOK = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnOK
    End Function
    ''' <summary>
    ''' Builds the INSERT statement. ID is not in the column list, and LastUpdated is filled by
    ''' getdate() on the server rather than from the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ChargeZone(ByVal typChargeZone As cls_ChargeZone, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typChargeZone
                ' An empty Code is reported and an empty string returned, so no INSERT text is
                ' produced for it.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " INSERT INTO [ChargeZone] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [FromDepotID] "
                sSQL &= ", [ToDepotID] "
                sSQL &= ", [FromDeliveryZoneID] "
                sSQL &= ", [ToDeliveryZoneID] "
                sSQL &= ", [Active] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [TransitDays] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Only Code and Description pass through Str2SQL; the numeric and Active values
                ' are joined using their default string conversion.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & .FromDepotID
                sSQL &= ", " & .ToDepotID
                sSQL &= ", " & .FromDeliveryZoneID
                sSQL &= ", " & .ToDeliveryZoneID
                sSQL &= ", " & .Active
                sSQL &= ", getdate() "
                sSQL &= ", " & .TransitDays
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On an exception the caller receives an EXEC LogCriticalError call naming this method
            ' instead of an empty string, so whatever executes the result runs that procedure.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds the full UPDATE, including Code and Description, and stamps LastUpdated with server
    ''' time. For ID 42 the statement ends with " WHERE  [ID]  = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_ChargeZone(ByVal typChargeZone As cls_ChargeZone, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typChargeZone
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [ChargeZone] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [FromDepotID] = " & .FromDepotID
                sSQL &= ", [ToDepotID] = " & .ToDepotID
                sSQL &= ", [FromDeliveryZoneID] = " & .FromDeliveryZoneID
                sSQL &= ", [ToDeliveryZoneID] = " & .ToDeliveryZoneID
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [TransitDays] = " & .TransitDays
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Variant used when editing in a non-default language: Code and Description are left out so
    ''' the base-language text survives. LastUpdated is written from the object's own value through
    ''' Date2SQL, not getdate().
    ''' </summary>
    Public Shared Function GetSQL_Update_ChargeZone_NonML(ByVal typChargeZone As cls_ChargeZone, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typChargeZone
                ' Code is checked even though this statement does not write it, so an empty Code
                ' still produces no SQL.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                sSQL = " UPDATE [ChargeZone] "
                sSQL &= " SET "
                sSQL &= "  [FromDepotID] = " & .FromDepotID
                sSQL &= ", [ToDepotID] = " & .ToDepotID
                sSQL &= ", [FromDeliveryZoneID] = " & .FromDeliveryZoneID
                sSQL &= ", [ToDeliveryZoneID] = " & .ToDeliveryZoneID
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [TransitDays] = " & .TransitDays
                sSQL &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds a DELETE for the zone's ID only; no other field is used.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ChargeZone(ByVal typChargeZone As cls_ChargeZone, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [ChargeZone] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typChargeZone.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Builds the standard read query. The inner SELECT resolves Code and Description for the
    ''' current language, and the LEFT JOIN keeps zones that have no ChargeZone_ML row in that
    ''' language.
    ''' </summary>
    Public Shared Function GetSQL_ChargeZone(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= " * "
            sSQL &= " FROM "
            sSQL &= " ( "
            sSQL &= "     SELECT "
            sSQL &= "     ChargeZone.[ID] "
            sSQL &= "     , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeZone", "ChargeZone_ML", "Code")
            sSQL &= "     , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ChargeZone", "ChargeZone_ML", "Description")
            sSQL &= "     , ChargeZone.[FromDepotID] "
            sSQL &= "     , ChargeZone.[ToDepotID] "
            sSQL &= "     , ChargeZone.[FromDeliveryZoneID] "
            sSQL &= "     , ChargeZone.[ToDeliveryZoneID] "
            sSQL &= "     , ChargeZone.[Active] "
            sSQL &= "     , ChargeZone.[LastUpdated] "
            sSQL &= "     , ChargeZone.[TransitDays] "
            sSQL &= "      FROM [ChargeZone] "
            sSQL &= "      LEFT JOIN [ChargeZone_ML] ON "
            sSQL &= "      ( "
            sSQL &= "         [ChargeZone].ID = [ChargeZone_ML].ChargeZoneID "
            sSQL &= "         AND [ChargeZone_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL &= "      ) "
            ' Aliasing the inner query as [TABLE] means sCondition filters on the resolved column
            ' names and can start with JOINs as well as WHERE, as GetChargeZoneByArea does.
            sSQL &= " ) AS [TABLE] "
            ' sCondition is appended verbatim, so it must begin with a space and a valid clause;
            ' an empty string returns every zone.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up by primary key; ID 7 becomes the condition " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetChargeZone(ByVal lChargeZoneID As Long, ByVal typConnection As clsConnectionVars) As cls_ChargeZone
        Dim typChargeZone As New cls_ChargeZone

        Try
            typChargeZone = GetChargeZone(" WHERE [ID] = " & lChargeZoneID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChargeZone
    End Function
    Public Shared Function GetChargeZoneByDepot(ByVal lFromDepotID As Long, ByVal lToDepotID As Long, ByVal typConnection As clsConnectionVars) As cls_ChargeZone
        Dim typChargeZone As New cls_ChargeZone

        Try
            ' CInt(1) is joined as "1", so only active zones match; if several active zones share
            ' the depot pair, the first row returned is used.
            typChargeZone = GetChargeZone(" WHERE [FromDepotID] = " & lFromDepotID & " AND [ToDepotID] = " & lToDepotID & " AND [Active] = " & CInt(1), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChargeZone
    End Function
    ''' <summary>
    ''' Finds the active zone whose from and to delivery zones belong to the given pickup/delivery
    ''' areas, by joining PickupDeliveryArea once for each end against [TABLE]. As with the depot
    ''' lookup, only the first matching row is used.
    ''' </summary>
    Public Shared Function GetChargeZoneByArea(ByVal lFromAreaID As Long, ByVal lToAreaID As Long, ByVal typConnection As clsConnectionVars) As cls_ChargeZone
        Dim typChargeZone As New cls_ChargeZone

        Try
            typChargeZone = GetChargeZone(" LEFT JOIN PickupDeliveryArea AFROM ON AFROM.DeliveryZoneID = [TABLE].FromDeliveryZoneID " &
                                          " LEFT JOIN PickupDeliveryArea ATO ON ATO.DeliveryZoneID = [TABLE].ToDeliveryZoneID " &
                                          " WHERE [TABLE].Active = " & CInt(1) &
                                          " AND AFROM.ID = " & lFromAreaID &
                                          " AND ATO.ID = " & lToAreaID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChargeZone
    End Function
    ''' <summary>
    ''' Shared path for every lookup. It builds the SELECT, fetches a DataSet and populates from row
    ''' 0, so no match yields a blank cls_ChargeZone.
    ''' </summary>
    Public Shared Function GetChargeZone(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ChargeZone
        Dim typChargeZone As New cls_ChargeZone
        Try
            Dim sSQL As String = ""
            'Get the SQL SELECT Command
            sSQL = GetSQL_ChargeZone(sSearchClause, typConnection)
            typChargeZone = Populate_ChargeZone(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typChargeZone
    End Function
    Public Shared Function IsExist_ChargeZone(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim blnOK As Boolean = False
        Try
            ' A match counts only when the returned ID is above 0. Passing the zone's own ID as
            ' lExceptID lets an edit check for duplicate codes without matching itself. The
            ' comparison uses the Code resolved for the current language.
            If GetChargeZone(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection).ID > 0 Then blnOK = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnOK
    End Function
    ''' <summary>
    ''' Instance implementation of iGetDetails that resolves a zone by ID, Code or Description and
    ''' fills the three ByRef values only on a single match. It builds its own connection variables
    ''' from chlHandler rather than taking them from a caller.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String,
                               ByVal sSearch1 As String, ByVal sSearch2 As String,
                               ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            Dim typConnection As clsConnectionVars

            Dim ManageParameterObj As New ManageParameters.clsManageParameters
            ManageParameterObj.CentralHandler = chlHandler

            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, ManageParameterObj)

            ' For Code and Description searches the query is wrapped in SELECT TOP 2, which is
            ' enough to tell a unique match from an ambiguous one without fetching every
            ' duplicate.
            If Not eSearch = eSearchField.ID Then sSQL &= " SELECT TOP 2 * FROM ("
            sSQL = sSQL & " SELECT "
            sSQL &= "  [ChargeZone].[ID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ChargeZone", "ChargeZone_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ChargeZone", "ChargeZone_ML", "Description")
            sSQL &= " FROM [ChargeZone] "
            sSQL &= " LEFT JOIN [ChargeZone_ML] "
            sSQL &= " ON [ChargeZone_ML].[ChargeZoneID] = [ChargeZone].[ID]"
            sSQL &= " AND [ChargeZone_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [ChargeZone].[ID] = " & lID
            Else
                ' Closing the subquery as [ChargeZone] lets the outer WHERE compare against the
                ' language-resolved Code and Description columns.
                sSQL &= " ) As [ChargeZone] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code : sSQL &= " Code = " & typConnection.dbcConnector.Str2SQL(sCode)
                    Case eSearchField.Description : sSQL &= " Description = " & typConnection.dbcConnector.Str2SQL(sDescription)
                End Select
            End If
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' With two rows the value is ambiguous, so False is returned and the ByRef
                    ' values stay unchanged. For example, searching Code "A" when two zones share
                    ' it gives False.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False
                    ' Outputs are assigned only after the uniqueness check, so callers see either
                    ' all three updated or none.
                    sCode = dtsDataset.Tables(0).Rows(0).Item("Code")
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("Description")
                    lID = dtsDataset.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select
        Catch ex As Exception
            ' This handler is called with MsgBoxStyle.Exclamation, whereas the other methods in
            ' this class pass Critical.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function
End Class
