' Maps rows of the PostCodeToDeliveryArea table to cls_PostCodeToDeliveryArea objects and back
' into SQL text. Reads go through one path: a WHERE clause goes to GetSQL_PostCodeToDeliveryArea,
' the resulting query goes to the shared dbcConnector, and the first row goes to
' Populate_PostCodeToDeliveryArea. Writes build INSERT or UPDATE text with the GetSQL_ methods and
' run it with ExecSQL. Every method takes the same clsConnectionVars, which supplies the
' connector, the error handler and the current UserID. Failures are reported through
' chlHandler.Err_Handler and are not thrown, so callers get a default object or False.
Imports System.Reflection.MethodBase
Imports DBConnector
Public Class clsPostcodeToDeliveryArea
    ''' <summary>
    ''' Reads row lRow of the first table (row 0 by default) into a new object. When the dataset is
    ''' empty or errors, or an exception occurs, the object comes back with whatever was filled so
    ''' far, which may be nothing, so callers test ID or PickupDeliveryAreaID for 0.
    ''' </summary>
    Public Shared Function Populate_PostCodeToDeliveryArea(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_PostCodeToDeliveryArea
        Dim typPostCodeToDeliveryArea As New cls_PostCodeToDeliveryArea
        Dim typPickupDeliveryArea As New cls_PickupDeliveryArea

        Try
            ' Check Dataset is empty or not
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    Dim drwSource As DataRow
                    drwSource = dtsDataset.Tables(0).Rows(lRow)

                    typPostCodeToDeliveryArea.ID = drwSource("ID")
                    typPostCodeToDeliveryArea.Suburb = drwSource("Suburb").ToString
                    typPostCodeToDeliveryArea.PostCode = drwSource("PostCode").ToString
                    typPostCodeToDeliveryArea.PickupDeliveryAreaID = drwSource("PickupDeliveryAreaID")

                    typPostCodeToDeliveryArea.Active = drwSource("Active")

                    ' DateCreated and DateUpdated keep the object's default values when the column
                    ' is NULL; the other columns are assigned directly.
                    If Not (IsDBNull(drwSource("DateCreated"))) Then
                        typPostCodeToDeliveryArea.DateCreated = drwSource("DateCreated")
                    End If
                    typPostCodeToDeliveryArea.CreatedByID = drwSource("CreatedByID")

                    If Not (IsDBNull(drwSource("DateUpdated"))) Then
                        typPostCodeToDeliveryArea.DateUpdated = drwSource("DateUpdated")
                    End If
                    typPostCodeToDeliveryArea.UpdatedByID = drwSource("UpdatedByID")

                    ' Looks up the linked pickup/delivery area with a second query, so each
                    ' populated record costs one extra round trip, and copies its Code and
                    ' Description into the object.
                    typPickupDeliveryArea = clsPickupDeliveryArea.GetPickupDeliveryArea(typPostCodeToDeliveryArea.PickupDeliveryAreaID, typConnection)
                    typPostCodeToDeliveryArea._AreaCode = typPickupDeliveryArea.Code
                    typPostCodeToDeliveryArea._AreaDescription = typPickupDeliveryArea.Description

                    drwSource = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Populate_PostCodeToDeliveryArea = typPostCodeToDeliveryArea
        typPostCodeToDeliveryArea = Nothing
        typPickupDeliveryArea = Nothing
    End Function

    ''' <summary>
    ''' Builds one INSERT statement. Text values go through Str2SQL for quoting, while numbers are
    ''' joined in as they are. The server clock fills both date columns and the current user fills
    ''' both user columns, so a new row starts with created equal to updated.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PostCodeToDeliveryArea(ByVal typPostCodeToDeliveryArea As cls_PostCodeToDeliveryArea, ByVal typConnection As clsConnectionVars) As String
        Dim sInsertSQL As String = ""
        Try
            With typPostCodeToDeliveryArea
                sInsertSQL = " INSERT INTO [PostCodeToDeliveryArea] "
                sInsertSQL = sInsertSQL & " ( "
                sInsertSQL = sInsertSQL & "  [Suburb] "
                sInsertSQL = sInsertSQL & ", [PostCode] "
                sInsertSQL = sInsertSQL & ", [PickupDeliveryAreaID] "
                sInsertSQL = sInsertSQL & ", [Active] "
                sInsertSQL = sInsertSQL & ", [DateCreated] "
                sInsertSQL = sInsertSQL & ", [CreatedByID] "
                sInsertSQL = sInsertSQL & ", [DateUpdated] "
                sInsertSQL = sInsertSQL & ", [UpdatedByID] "
                sInsertSQL = sInsertSQL & " ) "
                sInsertSQL = sInsertSQL & " VALUES "
                sInsertSQL = sInsertSQL & " ( "
                sInsertSQL = sInsertSQL & "  " & typConnection.dbcConnector.Str2SQL(.Suburb)
                sInsertSQL = sInsertSQL & ", " & typConnection.dbcConnector.Str2SQL(.PostCode)
                sInsertSQL = sInsertSQL & ", " & .PickupDeliveryAreaID
                ' Active is turned into a number because the statement is plain text.
                sInsertSQL = sInsertSQL & ", " & CType(.Active, Integer)
                sInsertSQL = sInsertSQL & ", GETDATE() "
                sInsertSQL = sInsertSQL & ", " & typConnection.chlHandler.UserID
                sInsertSQL = sInsertSQL & ", GETDATE() "
                sInsertSQL = sInsertSQL & ", " & typConnection.chlHandler.UserID
                sInsertSQL = sInsertSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a call to the LogCriticalError procedure, which carries
            ' the method name, in place of a partial INSERT, so running the returned text logs the
            ' failure.
            sInsertSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sInsertSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE keyed on the object's ID. DateCreated and CreatedByID are left untouched,
    ''' and the update stamp is set from the server clock and the current user.
    ''' </summary>
    Public Shared Function GetSQL_Update_PostCodeToDeliveryArea(ByVal typPostCodeToDeliveryArea As cls_PostCodeToDeliveryArea, ByVal typConnection As clsConnectionVars) As String
        Dim sUpdateSQL As String = ""
        Try
            With typPostCodeToDeliveryArea
                sUpdateSQL = " UPDATE [PostCodeToDeliveryArea] "
                sUpdateSQL = sUpdateSQL & " SET "
                sUpdateSQL = sUpdateSQL & " [Suburb] = " & typConnection.dbcConnector.Str2SQL(.Suburb) & ", "
                sUpdateSQL = sUpdateSQL & " [PostCode] = " & typConnection.dbcConnector.Str2SQL(.PostCode) & ", "
                sUpdateSQL = sUpdateSQL & " [PickupDeliveryAreaID] = " & .PickupDeliveryAreaID & " "
                sUpdateSQL = sUpdateSQL & ", [Active] = " & CType(.Active, Integer)
                sUpdateSQL = sUpdateSQL & ", [DateUpdated] = GETDATE() "
                sUpdateSQL = sUpdateSQL & ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sUpdateSQL = sUpdateSQL & " WHERE "
                sUpdateSQL = sUpdateSQL & " [ID] "
                sUpdateSQL = sUpdateSQL & " = "
                sUpdateSQL = sUpdateSQL & .ID
            End With
        Catch ex As Exception
            sUpdateSQL = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sUpdateSQL
    End Function

    ''' <summary>
    ''' Returns a TOP 1 select of every column, with sCondition appended verbatim. The condition
    ''' must begin with a space and WHERE, for example " WHERE [ID] = 5". When several rows match
    ''' and the condition has no ORDER BY, which single row comes back is up to the server.
    ''' </summary>
    Public Shared Function GetSQL_PostCodeToDeliveryArea(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSelectPostCodeToDeliveryArea As String = ""
        Try
            sSelectPostCodeToDeliveryArea = " SELECT TOP 1 "
            sSelectPostCodeToDeliveryArea = sSelectPostCodeToDeliveryArea & "  [ID] "
            sSelectPostCodeToDeliveryArea = sSelectPostCodeToDeliveryArea & ", [Suburb] "
            sSelectPostCodeToDeliveryArea = sSelectPostCodeToDeliveryArea & ", [PostCode] "
            sSelectPostCodeToDeliveryArea = sSelectPostCodeToDeliveryArea & ", [PickupDeliveryAreaID] "
            sSelectPostCodeToDeliveryArea = sSelectPostCodeToDeliveryArea & ", [Active] "
            sSelectPostCodeToDeliveryArea = sSelectPostCodeToDeliveryArea & ", [DateCreated] "
            sSelectPostCodeToDeliveryArea = sSelectPostCodeToDeliveryArea & ", [CreatedByID] "
            sSelectPostCodeToDeliveryArea = sSelectPostCodeToDeliveryArea & ", [DateUpdated] "
            sSelectPostCodeToDeliveryArea = sSelectPostCodeToDeliveryArea & ", [UpdatedByID] "
            sSelectPostCodeToDeliveryArea = sSelectPostCodeToDeliveryArea & " FROM [PostCodeToDeliveryArea] "
            sSelectPostCodeToDeliveryArea = sSelectPostCodeToDeliveryArea & sCondition
        Catch ex As Exception
            sSelectPostCodeToDeliveryArea = "EXEC LogCriticalError '" & GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSelectPostCodeToDeliveryArea
    End Function

    ''' <summary>
    ''' Finds the area for a suburb and postcode, with any customer-specific override applied.
    ''' sSuburb may be rewritten to the stored spelling when only the comma-normalised match
    ''' succeeds.
    ''' </summary>
    Public Shared Function GetPostCodeToDeliveryArea_Customer(ByRef sSuburb As String, ByRef sPostCode As String, ByVal lCustomerID As Long, typConnection As clsConnectionVars) As cls_PostCodeToDeliveryArea
        Dim typPostCodeToDeliveryArea As New cls_PostCodeToDeliveryArea
        Dim ds As DataSet
        Dim sSQL As String = ""
        Dim lPostCodeToDeliveryAreaID As Long = 0
        Dim lCusPickupDeliveryAreaID As Long = 0

        Try

            sSQL = "SELECT TOP 1 PDA.ID "
            sSQL &= " ,isnull(PCC.PickupDeliveryAreaID, 0) as CusPickupDeliveryAreaID "
            sSQL &= " FROM PostCodeToDeliveryArea as PDA "
            ' The left join keeps the postcode row even when this customer has no override, and
            ' ISNULL turns the missing override into 0.
            sSQL &= " left Join PostCodeToDeliveryAreaCustomer as PCC on PCC.PostCodeToDeliveryAreaID = PDA.ID AND PCC.CustomerID = " & lCustomerID
            sSQL &= " WHERE PDA.Suburb = " & typConnection.dbcConnector.Str2SQL(sSuburb)
            sSQL &= " AND PDA.PostCode = " & typConnection.dbcConnector.Str2SQL(sPostCode)
            ' Sorting on CustomerID descending puts a row with a matching customer ahead of a row
            ' with no join match, whose CustomerID is NULL, so TOP 1 picks the override when one
            ' exists.
            sSQL &= " Order by CustomerID DESC "

            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Check Dataset is empty or not
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False                    'found

                    ' Column 0 is PDA.ID, so only a real ID greater than 0 leads on to the full
                    ' load.
                    If ds.Tables(0).Rows(0)(0) > 0 Then
                        lPostCodeToDeliveryAreaID = ds.Tables(0).Rows(0)("ID")
                        lCusPickupDeliveryAreaID = ds.Tables(0).Rows(0)("CusPickupDeliveryAreaID")

                        ' Reloads the full record by ID, but only if it is active. An inactive
                        ' match gives back an empty object with ID 0, and the override below is
                        ' then skipped.
                        typPostCodeToDeliveryArea = GetPostCodeToDeliveryArea(" WHERE [ID] = " & lPostCodeToDeliveryAreaID & " AND Active = 1", typConnection)
                        ' An override replaces only PickupDeliveryAreaID and raises
                        ' _IsDebtorOverride. _AreaCode and _AreaDescription still hold the values
                        ' loaded from the record's own area.
                        If lCusPickupDeliveryAreaID > 0 AndAlso typPostCodeToDeliveryArea.ID > 0 Then
                            typPostCodeToDeliveryArea.PickupDeliveryAreaID = lCusPickupDeliveryAreaID
                            typPostCodeToDeliveryArea._IsDebtorOverride = True
                        End If
                    End If

                Case DBConnector.TrueFalseErrorType.True 'not found -- try matching with the Suburb's commas normalised
                    '' This is sketchy as we could find more than one.
                    typPostCodeToDeliveryArea = GetPostCodeToDeliveryArea(sSearchClause:=" WHERE REPLACE(REPLACE(Suburb,', ',','),' ,',',') = " & typConnection.dbcConnector.Str2SQL(sSuburb).Replace(", ", ",").Replace(" ,", ",") & " AND PostCode = " & typConnection.dbcConnector.Str2SQL(sPostCode), typConnection:=typConnection)
                    ' A found record is recognised by a non-zero PickupDeliveryAreaID. The
                    ' caller's suburb then takes the stored form, so later exact lookups match.
                    If typPostCodeToDeliveryArea.PickupDeliveryAreaID > 0 Then
                        sSuburb = typPostCodeToDeliveryArea.Suburb
                    End If
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPostCodeToDeliveryArea
    End Function

    ''' <summary>
    ''' Loads by ID with no Active filter, so inactive records are returned too.
    ''' </summary>
    Public Shared Function GetPostCodeToDeliveryArea(ByVal lPostCodeToDeliveryAreaID As Long, ByVal typConnection As clsConnectionVars) As cls_PostCodeToDeliveryArea
        Dim typPostCodeToDeliveryArea As New cls_PostCodeToDeliveryArea
        Try
            typPostCodeToDeliveryArea = GetPostCodeToDeliveryArea(" WHERE [ID] = " & lPostCodeToDeliveryAreaID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPostCodeToDeliveryArea
    End Function

    ''' <summary>
    ''' Runs the supplied WHERE clause through the shared select and populates the object from the
    ''' first row. No match gives a default object.
    ''' </summary>
    Public Shared Function GetPostCodeToDeliveryArea(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PostCodeToDeliveryArea
        Dim typPostCodeToDeliveryArea As New cls_PostCodeToDeliveryArea
        Try
            Dim sSQL As String = ""
            Dim dtsDataSet As DataSet
            sSQL = GetSQL_PostCodeToDeliveryArea(sSearchClause, typConnection)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typPostCodeToDeliveryArea = Populate_PostCodeToDeliveryArea(dtsDataSet, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPostCodeToDeliveryArea
    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL reports success. Otherwise the connector's last error goes to
    ''' the handler and the result stays False.
    ''' </summary>
    Public Shared Function UpdatePostCodeToDeliveryArea(ByVal typPostCodeToDeliveryArea As cls_PostCodeToDeliveryArea, ByVal typConnection As clsConnectionVars) As Boolean
        UpdatePostCodeToDeliveryArea = False
        Try
            Dim sUpdateSQL As String = ""
            sUpdateSQL = GetSQL_Update_PostCodeToDeliveryArea(typPostCodeToDeliveryArea, typConnection)
            If typConnection.dbcConnector.ExecSQL(sUpdateSQL) = True Then
                UpdatePostCodeToDeliveryArea = True
            Else
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deactivates the row rather than deleting it, and stamps the update date and user. The result
    ''' is the raw ExecSQL value, and a False from ExecSQL is not passed to the error handler here.
    ''' </summary>
    Public Shared Function Make_Inactive(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE PostCodeToDeliveryArea Set Active = 0 "
            sSQL = sSQL & ", DateUpdated = GetDate(), UpdatedByID = " & typConnection.chlHandler.UserID
            sSQL = sSQL & " WHERE ID = " & lID
            Make_Inactive = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Make_Inactive = False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one record. On success the new identity is written back into the passed object's ID.
    ''' </summary>
    Public Shared Function InsertPostCodeToDeliveryArea(ByVal typPostCodeToDeliveryArea As cls_PostCodeToDeliveryArea, ByVal typConnection As clsConnectionVars) As Boolean
        InsertPostCodeToDeliveryArea = False
        Try
            Dim sInsertSQL As String = ""
            sInsertSQL = GetSQL_Insert_PostCodeToDeliveryArea(typPostCodeToDeliveryArea, typConnection)
            If typConnection.dbcConnector.ExecSQL(sInsertSQL) = True Then
                InsertPostCodeToDeliveryArea = True
                ' Need return new identity stored value back to class object
                typPostCodeToDeliveryArea.ID = typConnection.dbcConnector.Identity
            Else
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts one row per postcode in the list, all sharing the template's area, Active flag and
    ''' other fields, and sends them to the server as a single concatenated batch. Entries with ID 0
    ''' or less are skipped: a list of three with one ID of 0 gives two INSERT statements. The
    ''' template object's PostCode and Suburb are overwritten on each pass and end up holding the
    ''' last included entry. Its ID is not updated.
    ''' </summary>
    Public Shared Function InsertPostCodeToDeliveryArea(ByVal typPostCodeToDeliveryArea As cls_PostCodeToDeliveryArea, ByVal lstPostCodes As List(Of cls_Postcode), ByVal typConnection As clsConnectionVars) As Boolean
        InsertPostCodeToDeliveryArea = False
        Try
            Dim sInsertSQL As String = ""

            For n As Integer = 0 To lstPostCodes.Count - 1
                If lstPostCodes(n).ID > 0 Then
                    typPostCodeToDeliveryArea.PostCode = lstPostCodes(n).Postcode
                    typPostCodeToDeliveryArea.Suburb = lstPostCodes(n).Suburb
                    sInsertSQL &= GetSQL_Insert_PostCodeToDeliveryArea(typPostCodeToDeliveryArea, typConnection)
                End If
            Next

            ' The whole batch succeeds or fails as one ExecSQL call, and a single True or False
            ' covers every row.
            If typConnection.dbcConnector.ExecSQL(sInsertSQL) = True Then
                InsertPostCodeToDeliveryArea = True
            Else
                typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Checks whether another row already holds this suburb and postcode pair, active or not.
    ''' lExceptID excludes the record being edited; a new record, whose ID is 0, excludes no
    ''' existing row.
    ''' </summary>
    Public Shared Function IsExistingPostCodeToDeliveryArea(ByVal sSuburb As String, ByVal sPostCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Starts as True, so an error or exception reports the pair as existing rather than
        ' allowing a possible duplicate.
        IsExistingPostCodeToDeliveryArea = True
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_PostCodeToDeliveryArea(
                sCondition:=" WHERE Suburb = " & typConnection.dbcConnector.Str2SQL(sSuburb) &
                " AND Postcode = " & typConnection.dbcConnector.Str2SQL(sPostCode) &
                " AND ID <> " & lExceptID, typConnection:=typConnection)
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Only a confirmed empty result proves that no other row uses the pair.
                Case DBConnector.TrueFalseErrorType.True
                    IsExistingPostCodeToDeliveryArea = False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
