' Loads route records from the AreaToArea table into cls_AreaToArea objects and builds the SQL
' text used to insert, update, delete and search them. Reads go through the GetAreaToArea
' overloads, which build a WHERE clause; GetSQL_AreaToArea or GetSQL_AreaToAreaCustomer wraps that
' clause around a joined derived table, and Populate_AreaToArea copies the first returned row into
' the object. Writes run the route statement first and then a second batch of customer link
' statements built by clsAreaToAreaCustomer, attempting the second batch only when the first
' succeeded. Failures are passed to typConnection.chlHandler.Err_Handler and not rethrown, so
' callers receive an unfilled object, False, or a logging statement in place of the expected SQL.
Imports VB = Microsoft.VisualBasic
Imports DBConnector
Imports System.Reflection
Imports ICS.Functions
Public Class clsAreaToArea

    ''' <summary>
    ''' Copies row lRow (default 0, the first row) of the dataset's first table into a new
    ''' cls_AreaToArea. The column names it reads are the ones produced by GetSQL_AreaToArea and
    ''' GetSQL_AreaToAreaCustomer, so a dataset from any other query must supply the same names. On
    ''' an empty dataset, or when the emptiness check itself errors, the new object comes back with
    ''' whatever defaults cls_AreaToArea gives it.
    ''' </summary>
    Public Shared Function Populate_AreaToArea(ByVal typConnection As clsConnectionVars, ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_AreaToArea
        Dim typAreaToArea As New cls_AreaToArea
        Dim wrkDataRow As DataRow

        'get row of data from dataset
        Try
            'check that there is data in the dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False 'not empty
                    With typAreaToArea
                        ' An lRow past the last row throws here, before any field is set, and the
                        ' Catch returns the unfilled object.
                        wrkDataRow = dtsDataset.Tables(0).Rows(lRow)
                        ' These columns are read with no NULL check, unlike the joined columns
                        ' below. If a NULL cannot be assigned to a property, the exception jumps
                        ' to the Catch and every field after that point keeps its default.
                        .ID = wrkDataRow("ID")
                        .SenderAreaID = wrkDataRow("SenderAreaID")
                        .ReceiverAreaID = wrkDataRow("ReceiverAreaID")
                        .ReciprocalFlag = wrkDataRow("ReciprocalFlag")
                        .ChargeZoneID = wrkDataRow("ChargeZoneID")
                        .NumberKMs = wrkDataRow("NumberKMs")
                        .NumberHours = wrkDataRow("NumberHours")
                        .Active = wrkDataRow("Active")
                        ' The date columns and the joined code and description columns are checked
                        ' for NULL before they are assigned.
                        If Not IsDBNull(wrkDataRow("DateCreated")) Then .DateCreated = CDate(wrkDataRow("DateCreated"))
                        .CreatedByID = wrkDataRow("CreatedByID")
                        If Not IsDBNull(wrkDataRow("DateUpdated")) Then .DateUpdated = CDate(wrkDataRow("DateUpdated"))
                        .UpdatedByID = wrkDataRow("UpdatedByID")
                        ' The code and description columns come from LEFT JOINs, so they are NULL
                        ' whenever the referenced area or charge zone row is missing. They are
                        ' written straight to the underscore fields.
                        If Not IsDBNull(wrkDataRow("SenderAreaCode")) Then ._SenderAreaCode = wrkDataRow("SenderAreaCode")
                        If Not IsDBNull(wrkDataRow("SenderAreaDesc")) Then ._SenderAreaDesc = wrkDataRow("SenderAreaDesc")
                        If Not IsDBNull(wrkDataRow("ReceiverAreaCode")) Then ._ReceiverAreaCode = wrkDataRow("ReceiverAreaCode")
                        If Not IsDBNull(wrkDataRow("ReceiverAreaDesc")) Then ._ReceiverAreaDesc = wrkDataRow("ReceiverAreaDesc")
                        If Not IsDBNull(wrkDataRow("ChargeZoneCode")) Then ._ChargeZoneCode = wrkDataRow("ChargeZoneCode")
                        If Not IsDBNull(wrkDataRow("ChargeZoneDesc")) Then ._ChargeZoneDesc = wrkDataRow("ChargeZoneDesc")
                    End With
                ' An empty result is not reported as an error. The caller gets the default object
                ' back.
                Case TrueFalseErrorType.True 'empty
                    ' do nothing
            End Select
        Catch ex As Exception
            ' The object is still returned, filled only up to the column that failed.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typAreaToArea
    End Function

    ''' <summary>
    ''' Updates the route row, then replaces its customer links in a second ExecSQL call. It returns
    ''' True only if both calls succeed. The two calls run separately here, so when the second fails
    ''' the route update stays applied.
    ''' </summary>
    Public Shared Function UpdateAreaToArea(ByVal typAreaToArea As cls_AreaToArea, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQLString As String

        Try
            sSQLString = ""
            ' If building the UPDATE failed, the string holds the LogCriticalError call, and that
            ' is what ExecSQL runs.
            sSQLString = GetSQL_Update_AreaToArea(typAreaToArea, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQLString)

            ' Every customer row for the route is deleted, then the current list is reinserted, so
            ' the stored list ends up matching Customers exactly. An empty list leaves the route
            ' with no customers. The delete statement makes the string non-empty, so this batch
            ' runs whenever the route update succeeds.
            sSQLString = clsAreaToAreaCustomer.GetSQL_Delete_AreaToAreaCustomer(typAreaToArea.ID, typConnection) & vbNewLine
            ' Each customer is stamped with the route ID before its INSERT is built, so every link
            ' points at this row whatever AreaToAreaID it carried before.
            For Each a2aCustomer In typAreaToArea.Customers
                a2aCustomer.AreaToAreaID = typAreaToArea.ID
                sSQLString &= clsAreaToAreaCustomer.GetSQL_Insert_AreaToAreaCustomer(a2aCustomer, typConnection) & vbNewLine
            Next

            ' The second ExecSQL overwrites bReturn, so the final result reflects the customer
            ' batch once the route update has succeeded.
            If bReturn AndAlso sSQLString <> "" Then
                bReturn = typConnection.dbcConnector.ExecSQL(sSQLString)
            End If

            ' The error reported comes from the connector's last recorded exception, not from an
            ' exception raised in this method.
            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts the route row, takes the database-assigned ID, then inserts one link row for each
    ''' customer. No delete is needed first, because a new route has no links yet.
    ''' </summary>
    Public Shared Function InsertAreaToArea(ByVal typAreaToArea As cls_AreaToArea, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQLString As String

        Try
            sSQLString = ""
            sSQLString = GetSQL_Insert_AreaToArea(typAreaToArea, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQLString)
            'set the ID of the insert object to be the new ID
            If bReturn Then typAreaToArea.ID = typConnection.dbcConnector.Identity

            ' The string is cleared for reuse. With no customers it stays empty, the second
            ' ExecSQL is skipped, and bReturn keeps the result of the route insert.
            sSQLString = ""
            For Each a2aCustomer In typAreaToArea.Customers
                a2aCustomer.AreaToAreaID = typAreaToArea.ID
                sSQLString &= clsAreaToAreaCustomer.GetSQL_Insert_AreaToAreaCustomer(a2aCustomer, typConnection) & vbNewLine
            Next

            If bReturn AndAlso sSQLString <> "" Then
                bReturn = typConnection.dbcConnector.ExecSQL(sSQLString)
            End If

            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Reports whether another active route already covers this sender and receiver pair. When ID
    ''' &gt; 0 the row's own ID is excluded, so saving an existing route does not match itself.
    ''' Matches can be limited to the route's customers. It queries the customer view, so any single
    ''' link row with a matching debtor counts as a hit.
    ''' </summary>
    Public Overloads Shared Function Exists(ByVal typAreaToArea As cls_AreaToArea, ByVal bAlsoCheckReciprocal As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQLString As String = ""
        Dim sCondition As String = ""
        Dim dtsDataset As DataSet

        Try
            ' Builds a comma list of debtor IDs for an IN clause; customers with DebtorIDs 12 and
            ' 40 give "12,40". A Nothing or empty list adds no debtor filter, so routes with any
            ' customer links, or none, can match.
            Dim sCustomerIDs As String = ""

            If Not typAreaToArea.Customers Is Nothing Then
                For Each a2aCustomer In typAreaToArea.Customers
                    If sCustomerIDs <> "" Then
                        sCustomerIDs &= ","
                    End If
                    sCustomerIDs &= a2aCustomer.DebtorID.ToString
                Next
            End If

            ' SQL binds AND tighter than OR, so inside the outer parentheses the test reads as
            ' (forward pair with the debtor filter) OR (reverse pair, debtor filter,
            ' ReciprocalFlag = 1). The outer parentheses keep the Active and ID tests applying to
            ' both sides. For sender 5 and receiver 9, a hit is any row 5→9, or a row 9→5 marked
            ' reciprocal.
            If bAlsoCheckReciprocal Then
                sCondition = " WHERE [Active] = 1 "
                If typAreaToArea.ID > 0 Then sCondition &= " AND [ID] <> " & typAreaToArea.ID
                sCondition &= " AND ( "
                sCondition &= "    [SenderAreaID] = " & typAreaToArea.SenderAreaID
                sCondition &= "    AND [ReceiverAreaID] = " & typAreaToArea.ReceiverAreaID
                If sCustomerIDs <> "" Then sCondition &= "    AND [DebtorID] IN (" & sCustomerIDs & ")"
                sCondition &= "    OR "
                sCondition &= "    ( "
                sCondition &= "       [SenderAreaID] = " & typAreaToArea.ReceiverAreaID
                sCondition &= "       AND [ReceiverAreaID] = " & typAreaToArea.SenderAreaID
                If sCustomerIDs <> "" Then sCondition &= "    AND [DebtorID] IN (" & sCustomerIDs & ")"
                sCondition &= "       AND [ReciprocalFlag] = 1 "
                sCondition &= "    ) "
                sCondition &= " ) "
                ' Only emptiness is checked below, so this ordering does not change the result.
                sCondition &= " ORDER BY ReciprocalFlag "
            Else
                sCondition = " WHERE [Active] = 1 "
                sCondition &= " AND [SenderAreaID] = " & typAreaToArea.SenderAreaID
                sCondition &= " AND [ReceiverAreaID] = " & typAreaToArea.ReceiverAreaID
                If typAreaToArea.ID > 0 Then sCondition &= " AND [ID] <> " & typAreaToArea.ID
                If sCustomerIDs <> "" Then sCondition &= "    AND [DebtorID] IN (" & sCustomerIDs & ")"
            End If

            sSQLString = GetSQL_AreaToAreaCustomer(sCondition, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLString)

            ' A query error is reported and returns False, the same value as no match, so callers
            ' cannot tell the two apart from the return value alone.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    bReturn = True
                Case TrueFalseErrorType.True
                    ' do nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Defaults to also checking reciprocal reverse routes.
    ''' </summary>
    Public Overloads Shared Function Exists(ByVal typAreaToArea As cls_AreaToArea, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            bReturn = Exists(typAreaToArea, True, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the INSERT with values joined straight into the statement text. ID is left out
    ''' because the database assigns it, and InsertAreaToArea reads it back afterwards. Both audit
    ''' dates are set to the server's GETDATE(), and both audit user columns to the current handler
    ''' user, so the object's own audit fields are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Insert_AreaToArea(ByVal typAreaToArea As cls_AreaToArea, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            With typAreaToArea
                sSQLString = " INSERT INTO [AreaToArea] "
                sSQLString &= " ( "
                sSQLString &= "  [SenderAreaID] "
                sSQLString &= ", [ReceiverAreaID] "
                sSQLString &= ", [ReciprocalFlag] "
                sSQLString &= ", [ChargeZoneID] "
                sSQLString &= ", [NumberKMs] "
                sSQLString &= ", [NumberHours] "
                sSQLString &= ", [Active] "
                sSQLString &= ", [DateCreated] "
                sSQLString &= ", [CreatedByID] "
                sSQLString &= ", [DateUpdated] "
                sSQLString &= ", [UpdatedByID] "
                sSQLString &= " ) "
                sSQLString &= " VALUES "
                sSQLString &= " ( "
                sSQLString &= "  " & .SenderAreaID
                sSQLString &= ", " & .ReceiverAreaID
                sSQLString &= ", " & .ReciprocalFlag
                sSQLString &= ", " & .ChargeZoneID
                sSQLString &= ", " & .NumberKMs
                sSQLString &= ", " & .NumberHours
                sSQLString &= ", " & .Active
                sSQLString &= ", " & "GETDATE() "
                sSQLString &= ", " & typConnection.chlHandler.UserID
                sSQLString &= ", " & "GETDATE() "
                sSQLString &= ", " & typConnection.chlHandler.UserID
                sSQLString &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets an EXEC of LogCriticalError naming this method instead of
            ' a partial statement, so running the string logs the problem rather than writing a
            ' malformed row.
            sSQLString = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column, including DateCreated and CreatedByID taken
    ''' from the object. The object should therefore carry the values Populate_AreaToArea loaded, or
    ''' the creation audit is overwritten. When DateCreated was NULL in the database, Populate left
    ''' the property at its default, and that default is written back here. DateUpdated uses server
    ''' time and UpdatedByID the current user.
    ''' </summary>
    Public Shared Function GetSQL_Update_AreaToArea(ByVal typAreaToArea As cls_AreaToArea, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            With typAreaToArea
                sSQLString = " UPDATE [AreaToArea] "
                sSQLString &= " SET "
                sSQLString &= "  [SenderAreaID] = " & .SenderAreaID
                sSQLString &= ", [ReceiverAreaID] = " & .ReceiverAreaID
                sSQLString &= ", [ReciprocalFlag] = " & .ReciprocalFlag
                sSQLString &= ", [ChargeZoneID] = " & .ChargeZoneID
                sSQLString &= ", [NumberKMs] = " & .NumberKMs
                sSQLString &= ", [NumberHours] = " & .NumberHours
                sSQLString &= ", [Active] = " & .Active
                sSQLString &= ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQLString &= ", [CreatedByID] = " & .CreatedByID
                sSQLString &= ", [DateUpdated] = " & "GETDATE() "
                sSQLString &= ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQLString &= " WHERE "
                sSQLString &= " [ID] "
                sSQLString &= " = "
                ' Only the row with this ID is targeted; an ID that is not in the table changes no
                ' rows.
                sSQLString &= .ID
            End With
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Deletes only the route row by ID. This statement does not touch the route's customer link
    ''' rows.
    ''' </summary>
    Public Shared Function GetSQL_Delete_AreaToArea(ByVal typAreaToArea As cls_AreaToArea, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            With typAreaToArea
                sSQLString = " DELETE [AreaToArea] "
                sSQLString &= " WHERE "
                sSQLString &= " [ID] = " & .ID
            End With
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Wraps the joined query in a derived table aliased AreaToArea, so sCondition can refer to
    ''' output names such as SenderAreaCode or ID without table prefixes. sCondition is appended as
    ''' given, so it must be empty or begin with WHERE, and it may end with ORDER BY. The LEFT JOINs
    ''' keep routes whose area or charge zone row is missing, with NULL codes and descriptions.
    ''' </summary>
    Public Shared Function GetSQL_AreaToArea(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            sSQLString = " SELECT * FROM (" & vbNewLine
            sSQLString &= "   SELECT " & vbNewLine
            sSQLString &= "     A2A.[ID] " & vbNewLine
            sSQLString &= "     ,A2A.[SenderAreaID] " & vbNewLine
            sSQLString &= "     ,SENDER.Code as SenderAreaCode" & vbNewLine
            sSQLString &= "     ,SENDER.Description AS SenderAreaDesc " & vbNewLine
            sSQLString &= "     ,A2A.[ReceiverAreaID] " & vbNewLine
            sSQLString &= "     ,RECEIVER.Code as ReceiverAreaCode" & vbNewLine
            sSQLString &= "     ,RECEIVER.Description AS ReceiverAreaDesc " & vbNewLine
            sSQLString &= "     ,A2A.[ReciprocalFlag] " & vbNewLine
            sSQLString &= "     ,A2A.[ChargeZoneID] " & vbNewLine
            sSQLString &= "     ,CZ.Code AS ChargeZoneCode" & vbNewLine
            sSQLString &= "     ,CZ.Description AS ChargeZoneDesc" & vbNewLine
            sSQLString &= "     ,A2A.[NumberKMs] " & vbNewLine
            sSQLString &= "     ,A2A.[NumberHours] " & vbNewLine
            sSQLString &= "     ,A2A.[Active] " & vbNewLine
            sSQLString &= "     ,A2A.[DateCreated] " & vbNewLine
            sSQLString &= "     ,A2A.[CreatedByID] " & vbNewLine
            sSQLString &= "     ,A2A.[DateUpdated] " & vbNewLine
            sSQLString &= "     ,A2A.[UpdatedByID] " & vbNewLine
            sSQLString &= "   FROM [AreaToArea] A2A " & vbNewLine
            sSQLString &= "   LEFT JOIN PickupDeliveryArea SENDER ON SENDER.ID = A2A.SenderAreaID " & vbNewLine
            sSQLString &= "   LEFT JOIN PickupDeliveryArea RECEIVER ON RECEIVER.ID = A2A.ReceiverAreaID " & vbNewLine
            sSQLString &= "   LEFT JOIN ChargeZone CZ ON CZ.ID = A2A.ChargeZoneID " & vbNewLine
            sSQLString &= " ) AS [AreaToArea] " & vbNewLine
            sSQLString &= sCondition
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Same columns as GetSQL_AreaToArea plus DebtorID from a LEFT JOIN to AreaToAreaCustomer. A
    ''' route with three customer links yields three rows, one for each DebtorID. A route with no
    ''' links yields one row whose DebtorID is NULL, which is what the "[DebtorID] IS NULL"
    ''' conditions in GetAreaToArea rely on.
    ''' </summary>
    Public Shared Function GetSQL_AreaToAreaCustomer(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLString As String = ""

        Try
            sSQLString = " SELECT * FROM (" & vbNewLine
            sSQLString &= "   SELECT " & vbNewLine
            sSQLString &= "     A2A.[ID] " & vbNewLine
            sSQLString &= "     ,A2A.[SenderAreaID] " & vbNewLine
            sSQLString &= "     ,SENDER.Code as SenderAreaCode" & vbNewLine
            sSQLString &= "     ,SENDER.Description AS SenderAreaDesc " & vbNewLine
            sSQLString &= "     ,A2A.[ReceiverAreaID] " & vbNewLine
            sSQLString &= "     ,RECEIVER.Code as ReceiverAreaCode" & vbNewLine
            sSQLString &= "     ,RECEIVER.Description AS ReceiverAreaDesc " & vbNewLine
            sSQLString &= "     ,A2A.[ReciprocalFlag] " & vbNewLine
            sSQLString &= "     ,A2A.[ChargeZoneID] " & vbNewLine
            sSQLString &= "     ,CZ.Code AS ChargeZoneCode" & vbNewLine
            sSQLString &= "     ,CZ.Description AS ChargeZoneDesc" & vbNewLine
            sSQLString &= "     ,A2A.[NumberKMs] " & vbNewLine
            sSQLString &= "     ,A2A.[NumberHours] " & vbNewLine
            sSQLString &= "     ,A2A.[Active] " & vbNewLine
            sSQLString &= "     ,A2A.[DateCreated] " & vbNewLine
            sSQLString &= "     ,A2A.[CreatedByID] " & vbNewLine
            sSQLString &= "     ,A2A.[DateUpdated] " & vbNewLine
            sSQLString &= "     ,A2A.[UpdatedByID] " & vbNewLine
            sSQLString &= "     ,Customers.DebtorID " & vbNewLine
            sSQLString &= "   FROM [AreaToArea] A2A " & vbNewLine
            sSQLString &= "   LEFT JOIN PickupDeliveryArea SENDER ON SENDER.ID = A2A.SenderAreaID " & vbNewLine
            sSQLString &= "   LEFT JOIN PickupDeliveryArea RECEIVER ON RECEIVER.ID = A2A.ReceiverAreaID " & vbNewLine
            sSQLString &= "   LEFT JOIN ChargeZone CZ ON CZ.ID = A2A.ChargeZoneID " & vbNewLine
            sSQLString &= "   LEFT JOIN  " & vbNewLine
            sSQLString &= "   ( " & vbNewLine
            sSQLString &= "        SELECT " & vbNewLine
            sSQLString &= "             AreaToAreaID " & vbNewLine
            sSQLString &= "             ,DebtorID " & vbNewLine
            sSQLString &= "        FROM AreaToAreaCustomer A2AC " & vbNewLine
            sSQLString &= "   ) AS Customers " & vbNewLine
            sSQLString &= "     ON Customers.AreaToAreaID = A2A.ID  " & vbNewLine
            sSQLString &= " ) AS [AreaToArea] " & vbNewLine
            sSQLString &= sCondition
        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Looks a route up by ID. When no row matches, the default object is returned.
    ''' </summary>
    Public Overloads Shared Function GetAreaToArea(ByVal lAreaToAreaID As Long, ByVal typConnection As clsConnectionVars) As cls_AreaToArea
        Dim typAreaToArea As New cls_AreaToArea

        Try
            typAreaToArea = GetAreaToArea(" WHERE [ID] = " & lAreaToAreaID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typAreaToArea
    End Function

    ''' <summary>
    ''' Passes debtor 0, which selects the route-only search, with reciprocal matching on.
    ''' </summary>
    Public Overloads Shared Function GetAreaToArea(ByVal lSenderAreaID As Long, ByVal lReceiverAreaID As Long, ByVal typConnection As clsConnectionVars) As cls_AreaToArea
        Dim typAreaToArea As New cls_AreaToArea

        Try
            typAreaToArea = GetAreaToArea(lSenderAreaID, lReceiverAreaID, 0, True, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typAreaToArea
    End Function

    ''' <summary>
    ''' Customer-specific search with reciprocal matching on; a debtor of 0 falls back to the
    ''' route-only search.
    ''' </summary>
    Public Overloads Shared Function GetAreaToArea(ByVal lSenderAreaID As Long, ByVal lReceiverAreaID As Long, ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As cls_AreaToArea
        Dim typAreaToArea As New cls_AreaToArea

        Try
            typAreaToArea = GetAreaToArea(lSenderAreaID, lReceiverAreaID, lDebtorID, True, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typAreaToArea
    End Function

    ''' <summary>
    ''' Chooses the query by debtor and direction. Only the first row is read, so the ORDER BY
    ''' decides which route wins. Example: debtor 77, sender 5, receiver 9, with row A (5→9, no
    ''' links, flag 0) and row B (9→5, linked to 77, flag 1). ISNULL(DebtorID,0) DESC sorts B (77)
    ''' above A (0), so the customer-specific reverse route is returned. Among rows with equal
    ''' debtor keys, ReciprocalFlag ascending puts flag 0 first, and since reverse matches need flag
    ''' 1, a non-reciprocal forward match comes first.
    ''' </summary>
    Public Overloads Shared Function GetAreaToArea(ByVal lSenderAreaID As Long, ByVal lReceiverAreaID As Long, ByVal lDebtorID As Long,
                                                   ByVal bSearchForReciprocal As Boolean,
                                                   ByVal typConnection As clsConnectionVars) As cls_AreaToArea
        Dim typAreaToArea As New cls_AreaToArea

        Try
            Dim sCondition As String = ""

            If lDebtorID > 0 Then
                ' search for reciprocal area to area ensures that Area A -> Area B is the same as Area B -> Area A
                ' search for customer based exceptions
                If bSearchForReciprocal Then
                    sCondition = " WHERE [Active] = 1 "
                    sCondition &= " AND ( "
                    sCondition &= "    [SenderAreaID] = " & lSenderAreaID
                    sCondition &= "    AND [ReceiverAreaID] = " & lReceiverAreaID
                    sCondition &= "    AND ([DebtorID] = " & lDebtorID & " OR [DebtorID] IS NULL)"
                    sCondition &= "    OR "
                    sCondition &= "    ( "
                    sCondition &= "       [SenderAreaID] = " & lReceiverAreaID
                    sCondition &= "       AND [ReceiverAreaID] = " & lSenderAreaID
                    sCondition &= "       AND ([DebtorID] = " & lDebtorID & " OR [DebtorID] IS NULL)"
                    sCondition &= "       AND [ReciprocalFlag] = 1 "
                    sCondition &= "    ) "
                    sCondition &= " ) "
                    sCondition &= " ORDER BY ISNULL([DebtorID],0) DESC, ReciprocalFlag "
                Else
                    ' Forward direction only. A row for this debtor sorts above a generic row with
                    ' no customer links.
                    sCondition = " WHERE [Active] = 1 AND [SenderAreaID] = " & lSenderAreaID
                    sCondition &= " AND [ReceiverAreaID] = " & lReceiverAreaID
                    sCondition &= " AND ([DebtorID] = " & lDebtorID & " OR [DebtorID] IS NULL)"
                    sCondition &= " ORDER BY ISNULL([DebtorID],0) DESC "
                End If
                ' Uses the customer loader so that the winning row's debtor, if any, is placed in
                ' Customers.
                typAreaToArea = GetAreaToAreaCustomer(sCondition, typConnection)

            Else

                ' has area to area but no customers, likely page only uses area to area tab
                ' search for reciprocal area to area ensures that Area A -> Area B is the same as Area B -> Area A
                'If exception for customer does not exist, then fall back to the area to area exception
                If bSearchForReciprocal Then
                    ' With no debtor the route view has no customer join, so routes that have
                    ' customer links match the same as generic ones. The choice between tied rows
                    ' is left to ReciprocalFlag ordering.
                    sCondition = " WHERE [Active] = 1 "
                    sCondition &= " AND ( "
                    sCondition &= "    [SenderAreaID] = " & lSenderAreaID
                    sCondition &= "    AND [ReceiverAreaID] = " & lReceiverAreaID
                    sCondition &= "    OR "
                    sCondition &= "    ( "
                    sCondition &= "       [SenderAreaID] = " & lReceiverAreaID
                    sCondition &= "       AND [ReceiverAreaID] = " & lSenderAreaID
                    sCondition &= "       AND [ReciprocalFlag] = 1 "
                    sCondition &= "    ) "
                    sCondition &= " ) "
                    sCondition &= " ORDER BY ReciprocalFlag "
                Else
                    ' No ORDER BY is added here, so if several active rows match, which one
                    ' Populate_AreaToArea reads depends on the order the database returns.
                    sCondition = " WHERE [Active] = 1 AND [SenderAreaID] = " & lSenderAreaID
                    sCondition &= " AND [ReceiverAreaID] = " & lReceiverAreaID
                End If
                typAreaToArea = GetAreaToArea(sCondition, typConnection)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typAreaToArea
    End Function


    ''' <summary>
    ''' Runs any caller-built condition against the route view and returns the first row, or the
    ''' default object when nothing matches.
    ''' </summary>
    Public Overloads Shared Function GetAreaToArea(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_AreaToArea
        Dim typAreaToArea As New cls_AreaToArea
        Dim sSQLString As String = ""
        Dim dtsDataset As DataSet

        Try
            sSQLString = GetSQL_AreaToArea(sSearchClause, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLString)
            typAreaToArea = Populate_AreaToArea(typConnection, dtsDataset)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typAreaToArea
    End Function

    ''' <summary>
    ''' Loads the first row of the customer view, and if that row has a debtor, sets Customers to a
    ''' new list holding just that one debtor. Other debtors linked to the same route are not
    ''' loaded. When the row has no debtor, Customers is left as the new object set it.
    ''' </summary>
    Public Shared Function GetAreaToAreaCustomer(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_AreaToArea
        Dim typAreaToArea As New cls_AreaToArea
        Dim sSQLString As String = ""
        Dim dtsDataset As DataSet

        Try
            sSQLString = GetSQL_AreaToAreaCustomer(sSearchClause, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLString)
            typAreaToArea = Populate_AreaToArea(typConnection, dtsDataset)

            ' The row count is checked before row 0 is read. Val of a NULL DebtorID's ToString, an
            ' empty string, gives 0, so a route with no customer links builds no list.
            If dtsDataset.Tables(0).Rows.Count > 0 AndAlso Val(dtsDataset.Tables(0).Rows(0).Item("DebtorID").ToString) > 0 Then

                typAreaToArea.Customers = New List(Of cls_AreaToAreaCustomer)
                Dim cusAreaToAreaCustomer As New cls_AreaToAreaCustomer
                cusAreaToAreaCustomer.DebtorID = Val(dtsDataset.Tables(0).Rows(0).Item("DebtorID").ToString)
                cusAreaToAreaCustomer.AreaToAreaID = typAreaToArea.ID
                typAreaToArea.Customers.Add(cusAreaToAreaCustomer)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typAreaToArea
    End Function

End Class
