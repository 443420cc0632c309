' Loads, saves and deletes rows of the [DWZ_Builder] table, along with their child view and field
' records, by building SQL text and running it through the connector held in clsConnectionVars.
' Reading goes through GetDWZBuilder, which builds a SELECT with GetSQL_DWZBuilder, fills the
' object with Populate_DWZBuilder, then attaches the views and, for each view, its fields. Insert
' and update open one transaction, run the builder's own statement, then call SaveViewsAndFields,
' which first detaches stale child rows and then saves each view and its fields; any step
' reporting False stops later steps and causes a rollback. Failures are reported through
' chlHandler.Err_Handler instead of being thrown, so callers see a default object, False, or a
' LogCriticalError statement. The class also serves AdvancedTextBox lookups by ID or Name through
' iGetDetails.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsDWZ_Builder
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Copies row lRow (the first row by default) of the dataset's first table into a new
    ''' cls_DWZ_Builder. An empty dataset returns the new object with its defaults. A connector
    ''' error is logged, and the object is still returned. _Orig_ID and _Orig_TypeID keep the loaded
    ''' values next to the editable ID and TypeID.
    ''' </summary>
    Public Shared Function Populate_DWZBuilder(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_DWZ_Builder
        Dim typDWZBuilder As New cls_DWZ_Builder(typConnection)
        Try

            ' The connector answers in three states: True for no rows, False for rows present, and
            ' Error when the query itself failed.
            Dim DataIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If DataIsEmpty <> TrueFalseErrorType.Error Then
                If DataIsEmpty = TrueFalseErrorType.False _
                                Then
                    With dtsDataset.Tables(0).Rows(lRow)
                        typDWZBuilder.ID = .Item("ID")
                        typDWZBuilder._Orig_ID = .Item("ID")
                        typDWZBuilder.Name = .Item("Name").ToString
                        typDWZBuilder.Description = .Item("Description").ToString
                        ' Val followed by Math.Abs gives a non-negative number. For example, a
                        ' stored -1 becomes Val = -1 and then Abs = 1.
                        typDWZBuilder.UseManualSQLString = Math.Abs(Val(.Item("UseManualSQLString")))
                        typDWZBuilder.ManualSQLString = .Item("ManualSQLString").ToString
                        typDWZBuilder.dxFilterString = .Item("dxFilterString").ToString
                        typDWZBuilder.sqlFilterString = .Item("sqlFilterString").ToString
                        typDWZBuilder.TypeID = .Item("TypeID")
                        typDWZBuilder._Orig_TypeID = .Item("TypeID")
                        typDWZBuilder.IsModified = .Item("IsModified")
                        ' The two date columns are assigned only when they are not DBNull, so a
                        ' null date leaves the object's own default in place.
                        If Not IsDBNull(.Item("LastUpdated")) _
                                            Then typDWZBuilder.LastUpdated = .Item("LastUpdated")
                        typDWZBuilder.LastUserID = .Item("LastUserID")
                        If Not IsDBNull(.Item("CreatedDate")) _
                                            Then typDWZBuilder.CreatedDate = .Item("CreatedDate")

                        typDWZBuilder.CreatedByID = .Item("CreatedByID")
                        typDWZBuilder.Active = .Item("Active")
                    End With
                End If
            Else

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typDWZBuilder
    End Function

    ''' <summary>
    ''' Wraps the UPDATE and the rewrite of child views and fields in one transaction. Each step
    ''' runs only if the previous one returned True, and the result is True only after a successful
    ''' commit.
    ''' </summary>
    Public Shared Function UpdateDWZBuilder(typDWZBuilder As cls_DWZ_Builder, typConnection As clsConnectionVars) As Boolean
        Dim bolSuccessful As Boolean = False

        Try
            Dim sSQL As String = ""


            ' The statement is built before the transaction opens. With an empty Name the builder
            ' reports the problem and returns an empty string.
            sSQL = GetSQL_Update_DWZBuilder(typDWZBuilder, typConnection)

            bolSuccessful = typConnection.dbcConnector.BeginTransaction
            If bolSuccessful Then bolSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' Child rows are saved inside the same transaction, so a failed view or field save
            ' also undoes the builder UPDATE.
            If bolSuccessful Then bolSuccessful = SaveViewsAndFields(typDWZBuilder, typConnection)

            If bolSuccessful Then bolSuccessful = typConnection.dbcConnector.CommitTransaction

            If Not bolSuccessful Then
                typConnection.dbcConnector.RollbackTransaction()
                ' Every False path, whether from begin, execute, child save or commit, arrives
                ' here. The connector's last error is reported after the rollback.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception


            ' An exception at any step also rolls back, so a partly saved set of views and fields
            ' is not committed.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bolSuccessful
    End Function

    ''' <summary>
    ''' Rejects a Name already used by another row, inserts the builder, and reads the new identity
    ''' into ID. It then saves views and fields under that ID, all inside one transaction.
    ''' </summary>
    Public Shared Function InsertDWZBuilder(typDWZBuilder As cls_DWZ_Builder, typConnection As clsConnectionVars) As Boolean
        Dim bolSuccessful As Boolean = False

        Try


            ' The object's current ID is passed as the excluded ID. For a new object with ID 0,
            ' any row with the same Name counts: if "Sales" exists at ID 5, the check finds row 5
            ' and the insert stops before a transaction is opened.
            If IsExist_DWZBuilder(typDWZBuilder.Name, typConnection, typDWZBuilder.ID) _
            Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] must be unique.", vbCritical)
                Return False
            End If

            Dim sSQL As String = ""


            sSQL = GetSQL_Insert_DWZBuilder(typDWZBuilder, typConnection)

            bolSuccessful = typConnection.dbcConnector.BeginTransaction
            If bolSuccessful Then bolSuccessful = typConnection.dbcConnector.ExecSQL(sSQL)
            ' The identity is read only after a successful insert; otherwise ID keeps whatever
            ' value it had.
            If bolSuccessful Then typDWZBuilder.ID = typConnection.dbcConnector.Identity

            ' An ID of 0 after the insert counts as failure, so no child rows are written without
            ' a parent ID.
            If typDWZBuilder.ID = 0 Then
                bolSuccessful = False
            Else

                ' reset IDs for Views,Fields owned by this DWZBuilder
                For Each v As cls_DWZ_Builder_View In typDWZBuilder.Views
                    ' Each view and field then goes to SaveViewsAndFields with ID 0. That method
                    ' treats a view whose ID is still 0 after its save call as failure, so each
                    ' save has to give back a new ID.
                    v.ID = 0
                Next

                For Each f As cls_DWZ_Builder_Field In typDWZBuilder.Fields
                    f.ID = 0
                Next


                If bolSuccessful Then bolSuccessful = SaveViewsAndFields(typDWZBuilder, typConnection)
            End If

            If bolSuccessful Then bolSuccessful = typConnection.dbcConnector.CommitTransaction

            If Not bolSuccessful Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

            ' Normal exit. The Return False after the Try is reached only when an exception was
            ' caught.
            Return bolSuccessful
        Catch ex As Exception

            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns True when a row other than lExceptID has Name equal to sCode. A query error is
    ''' reported and returns False, the same value as "not found".
    ''' </summary>
    Public Shared Function IsExist_DWZBuilder(sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim bolExist As Boolean = False
        Try
            Dim sSQL As String = ""


            ' Example: with sCode "A" and lExceptID 7, the condition reads WHERE [Name] = <quoted
            ' A> AND [ID] <> 7 and is appended to the standard column list.
            sSQL = GetSQL_DWZBuilder(typConnection, " WHERE [Name] = " & _
            typConnection.dbcConnector.Str2SQL(sCode) & _
            " AND [ID] <> " & lExceptID)

            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                ' Rows present (not empty) means a duplicate exists.
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bolExist
    End Function

    ''' <summary>
    ''' Runs inside the caller's open transaction. It first detaches database rows no longer on the
    ''' object, then for each view in list order sets the parent ID, resolves the join target, saves
    ''' the view, and saves the fields that belong to it. The first failure ends the loop and
    ''' returns False.
    ''' </summary>
    Private Shared Function SaveViewsAndFields(typDWZBuilder As cls_DWZ_Builder, typConnection As clsConnectionVars) As Boolean
        Dim bolSuccessful As Boolean = False

        Try
            ' The detach result seeds bolSuccessful. If it failed, no view save runs. With an
            ' empty Views list, this result is the whole result.
            bolSuccessful = DeleteViewsAndFields(typDWZBuilder, typConnection)

            For Each typView As cls_DWZ_Builder_View In typDWZBuilder.Views
                typView.DWZBuilderID = typDWZBuilder.ID


                'search for corresponding JoinToViewID
                If typView.JoinToDBObject IsNot Nothing Then
                    ' The join target is found by Name among this object's own views, and that
                    ' view's current ID is taken. After InsertDWZBuilder zeroes IDs, only targets
                    ' earlier in Views already have a new ID at this point, because views are
                    ' saved in list order.
                    For Each entryView As cls_DWZ_Builder_View In typDWZBuilder.Views
                        If typView.JoinToDBObject.Name = entryView.Name Then
                            typView.JoinToViewID = entryView.ID
                            Exit For
                        End If
                    Next
                    ' A JoinToViewID of 0 here means no usable target ID was found, which fails
                    ' the whole save.
                    If typView.JoinToViewID = 0 Then
                        bolSuccessful = False
                    End If

                End If


                If bolSuccessful Then bolSuccessful = clsDWZ_Builder_View.SaveDWZ_Builder_View(typView, typConnection)

                If Not bolSuccessful Then Exit For
                ' Fields need the view's ID as their DWZBuilderViewID, so a view left at 0 stops
                ' the save.
                If typView.ID = 0 Then
                    bolSuccessful = False
                Else

                    'loop thro Field objects in [View]
                    For Each typField As cls_DWZ_Builder_Field In typDWZBuilder.Fields
                        ' Fields are grouped to views by the parent object's Name. A field with no
                        ' parent object is also taken by the current view.
                        If typField._ParentObject Is Nothing OrElse typField._ParentObject.Name = typView.Name Then
                            typField.DWZBuilderID = typDWZBuilder.ID
                            typField.DWZBuilderViewID = typView.ID
                            ' Once one field save fails, the remaining fields of this view are
                            ' skipped, and the check after the loop exits the view loop.
                            If bolSuccessful Then bolSuccessful = clsDWZ_Builder_Field.SaveDWZ_Builder_Field(typField, typConnection)
                        End If

                    Next

                    If Not bolSuccessful Then Exit For
                End If

            Next
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            bolSuccessful = False
        End Try

        Return bolSuccessful
    End Function

    ''' <summary>
    ''' Deletes nothing. It loads this builder's view and field rows from the database, keeps those
    ''' whose ID matches none on the object, and clears their parent IDs through the update calls.
    ''' The first failed update returns False at once.
    ''' </summary>
    Private Shared Function DeleteViewsAndFields(typDWZBuilder As cls_DWZ_Builder, typConnection As clsConnectionVars) As Boolean
        Dim bolSuccessful As Boolean = True
        Try
            ' All(x.ID <> y.ID) keeps a database view only if no view on the object has its ID.
            ' For example, if the database has views 3, 4 and 5 and the object holds 3 and 5, only
            ' 4 is detached.
            Dim lstDWZBViews As List(Of cls_DWZ_Builder_View) = clsDWZ_Builder_View.GetDWZBuilder_Views("WHERE DWZBuilderID = " & typDWZBuilder.ID, typConnection).Where(Function(x) typDWZBuilder.Views.All(Function(y) x.ID <> y.ID)).ToList

            For Each typView As cls_DWZ_Builder_View In lstDWZBViews
                typView.DWZBuilderID = 0
                bolSuccessful = clsDWZ_Builder_View.Update_DWZBuilder_View(typView, typConnection)
                If Not bolSuccessful Then Return bolSuccessful
            Next

            'update DWZBuilder fields based on viewID
            Dim lstDWZBFields As List(Of cls_DWZ_Builder_Field) = clsDWZ_Builder_Field.GetDWZ_Builder_FieldList("WHERE DWZBuilderID = " & typDWZBuilder.ID, typConnection).Where(Function(x) typDWZBuilder.Fields.All(Function(y) x.ID <> y.ID)).ToList
            For Each typField As cls_DWZ_Builder_Field In lstDWZBFields
                typField.DWZBuilderID = 0
                typField.DWZBuilderViewID = 0
                bolSuccessful = clsDWZ_Builder_Field.UpdateDWZ_Builder_Field(typField, typConnection)
                If Not bolSuccessful Then Return bolSuccessful
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            bolSuccessful = False

        End Try

        Return bolSuccessful
    End Function

    ''' <summary>
    ''' Builds the INSERT text. An empty Name is reported and returns "". Text columns pass through
    ''' Str2SQL, while the other values are concatenated in their string form. The creation date
    ''' comes from the server's GETDATE() and the creator from chlHandler.UserID. LastUpdated and
    ''' LastUserID are not part of the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DWZBuilder(typDWZBuilder As cls_DWZ_Builder, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""


        Try

            With typDWZBuilder
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", vbCritical)
                    Return sSQL
                End If


                sSQL = " INSERT INTO [DWZ_Builder] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Name] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [UseManualSQLString] "
                sSQL = sSQL & ", [ManualSQLString] "
                sSQL = sSQL & ", [dxFilterString] "
                sSQL = sSQL & ", [sqlFilterString] "
                sSQL = sSQL & ", [TypeID] "
                sSQL = sSQL & ", [IsModified] "
                sSQL = sSQL & ", [CreatedDate] "
                sSQL = sSQL & ", [CreatedByID] "
                sSQL = sSQL & ", [Active] "

                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", " & .UseManualSQLString
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.ManualSQLString)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.dxFilterString)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.sqlFilterString)
                sSQL = sSQL & ", " & .TypeID
                sSQL = sSQL & ", " & .IsModified
                sSQL = sSQL & ", GETDATE() "



                sSQL = sSQL & ", " & typConnection.chlHandler.UserID
                sSQL = sSQL & ", " & .Active
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception


            ' In place of the data statement, a call to LogCriticalError naming this method is
            ' returned. A caller that executes the string runs that procedure instead of an
            ' insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Builds the UPDATE text, overwriting every column from the object. LastUpdated comes from
    ''' GETDATE() and LastUserID from the current user, while CreatedDate and CreatedByID are
    ''' written back from the values loaded earlier. The row is chosen by the current ID, not
    ''' _Orig_ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_DWZBuilder(typDWZBuilder As cls_DWZ_Builder, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typDWZBuilder
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", vbCritical)
                    Return sSQL
                End If


                sSQL = " UPDATE [DWZ_Builder] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [UseManualSQLString] = " & .UseManualSQLString
                sSQL = sSQL & ", [ManualSQLString] = " & typConnection.dbcConnector.Str2SQL(.ManualSQLString)
                sSQL = sSQL & ", [dxFilterString] = " & typConnection.dbcConnector.Str2SQL(.dxFilterString)
                sSQL = sSQL & ", [sqlFilterString] = " & typConnection.dbcConnector.Str2SQL(.sqlFilterString)
                sSQL = sSQL & ", [TypeID] = " & .TypeID
                sSQL = sSQL & ", [IsModified] = " & .IsModified
                sSQL = sSQL & ", [LastUpdated] = GETDATE() "
                sSQL = sSQL & ", [LastUserID] = " & typConnection.chlHandler.UserID
                ' Date2SQL formats the creation date held on the object, which is the loaded value
                ' or the object's default when the column was null.
                sSQL = sSQL & ", [CreatedDate] = " & typConnection.dbcConnector.Date2SQL(.CreatedDate)
                sSQL = sSQL & ", [CreatedByID] = " & .CreatedByID
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception


            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Uses only the object's ID and produces the same text as the overload that takes an ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DWZBuilder(typDWZBuilder As cls_DWZ_Builder, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""


        Try
            sSQL = " DELETE [DWZ_Builder] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typDWZBuilder.ID
        Catch ex As Exception


            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' DeleteBuilder uses this form, combining it with the view and field delete statements.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DWZBuilder(lBuilderID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""


        Try
            sSQL = " DELETE [DWZ_Builder] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & lBuilderID
        Catch ex As Exception


            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' The column list matches what Populate_DWZBuilder reads. sCondition is appended verbatim, so
    ''' it must carry its own leading space and WHERE. For example, lTopRows = 10 adds TOP 10, while
    ''' 0 or a negative value leaves the result unlimited.
    ''' </summary>
    Public Shared Function GetSQL_DWZBuilder(typConnection As clsConnectionVars, Optional sCondition As String = "", Optional lTopRows As Long = 0) As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            If lTopRows > 0 Then
                sSQL = sSQL & "  TOP " & lTopRows.ToString
            End If
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [Name] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & ", [UseManualSQLString] "
            sSQL = sSQL & ", [ManualSQLString] "
            sSQL = sSQL & ", [dxFilterString] "
            sSQL = sSQL & ", [sqlFilterString] "
            sSQL = sSQL & ", [TypeID] "
            sSQL = sSQL & ", [IsModified] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & ", [CreatedDate] "
            sSQL = sSQL & ", [CreatedByID] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & " FROM [DWZ_Builder] "
            sSQL = sSQL & sCondition
        Catch ex As Exception


            ' On failure the caller gets a LogCriticalError call instead of a SELECT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetDWZBuilder(lDWZBuilderID As Long, typConnection As clsConnectionVars) As cls_DWZ_Builder
        Dim typDWZBuilder As New cls_DWZ_Builder(typConnection)
        Try

            ' Delegates to the search-clause overload with a WHERE on ID.
            typDWZBuilder = GetDWZBuilder(" WHERE [ID] = " & lDWZBuilderID, typConnection)
        Catch ex As Exception


            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typDWZBuilder
    End Function
    ''' <summary>
    ''' Loads the builder from the first matching row, then its views, then each view's fields. Each
    ''' field's _ParentObject is set to its view; SaveViewsAndFields later uses it to group fields
    ''' by view Name. Fields whose DWZBuilderViewID matches none of the loaded views are not loaded.
    ''' </summary>
    Public Shared Function GetDWZBuilder(sSearchClause As String, typConnection As clsConnectionVars) As cls_DWZ_Builder
        Dim typDWZBuilder As New cls_DWZ_Builder(typConnection)
        Dim lstFields As New List(Of cls_DWZ_Builder_Field)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DWZBuilder(typConnection, sSearchClause)

            ' Populate_DWZBuilder reads row 0, so with several matches the first one returned is
            ' used.
            typDWZBuilder = Populate_DWZBuilder(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            typDWZBuilder.Views = clsDWZ_Builder_View.GetDWZBuilder_Views(" WHERE DWZBuilderID=" & typDWZBuilder.ID, typConnection)

            For Each typView As cls_DWZ_Builder_View In typDWZBuilder.Views
                If typView.JoinToViewID <> 0 Then
                    ' The join target is loaded as a separate view object. SaveViewsAndFields
                    ' compares only its Name against the views in the list.
                    typView.JoinToDBObject = clsDWZ_Builder_View.GetDWZBuilder_View(typView.JoinToViewID, typConnection)
                End If

                lstFields = clsDWZ_Builder_Field.GetDWZ_Builder_FieldList(" WHERE DWZBuilderID=" & typDWZBuilder.ID & " AND DWZBuilderViewID=" & typView.ID, typConnection)

                For Each typField As cls_DWZ_Builder_Field In lstFields
                    typField._ParentObject = typView
                    typDWZBuilder.Fields.Add(typField)
                Next

            Next
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typDWZBuilder
    End Function

    ''' <summary>
    ''' Joins three DELETE statements, for the builder row, its views and its fields, with line
    ''' breaks and runs them as one batch inside a transaction. The result is True only after a
    ''' successful commit.
    ''' </summary>
    Public Shared Function DeleteBuilder(lBuilderID As Long, typConnection As clsConnectionVars) As Boolean
        Dim bolSuccessful As Boolean = False
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Delete_DWZBuilder(lBuilderID, typConnection) & vbNewLine
            sSQL &= clsDWZ_Builder_View.GetSQL_Delete_DWZBuilder_View(lBuilderID, typConnection) & vbNewLine
            sSQL &= clsDWZ_Builder_Field.GetSQL_Delete_DWZ_Builder_Field(lBuilderID, typConnection) & vbNewLine

            bolSuccessful = typConnection.dbcConnector.BeginTransaction
            ' If the transaction cannot be started, the method leaves with False without running
            ' any delete.
            If Not bolSuccessful Then Exit Try
            If sSQL <> "" Then
                bolSuccessful = typConnection.dbcConnector.ExecSQL(sSQL)
            End If
            If bolSuccessful Then bolSuccessful = typConnection.dbcConnector.CommitTransaction
            ' A failed batch or commit is rolled back. An exception is only reported.
            If Not bolSuccessful Then typConnection.dbcConnector.RollbackTransaction()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bolSuccessful
    End Function

    ''' <summary>
    ''' Lookup for AdvancedTextBox: it searches by ID or by Name, and on a single match writes ID,
    ''' Name and Description back through the ByRef parameters and returns True. It works through
    ''' chlHandler.DatabaseObject rather than clsConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""

            sSQL = sSQL & " SELECT "

            ' For searches other than by ID, two rows are enough to tell a unique match from an
            ' ambiguous one. If eSearch is neither ID nor Code, no WHERE is added, and the top two
            ' rows of the table are examined.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL = sSQL & " TOP 2 "
            End If

            sSQL = sSQL & "  [DWZ_Builder].[ID] "
            sSQL = sSQL & ", [DWZ_Builder].[Name] "
            sSQL = sSQL & ", [DWZ_Builder].[Description] "
            sSQL = sSQL & " FROM [DWZ_Builder] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL = sSQL & " WHERE [DWZ_Builder].[ID] = " & lID
            ElseIf eSearch = AdvancedTextBox.eSearchField.Code Then
                sSQL = sSQL & " WHERE [DWZ_Builder].[Name] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            '''Length check order is important
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' More than one row means the name is ambiguous, so nothing is returned.
                    ' sDescription is written only when a single row is found.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' Description goes through ToString, so a null description comes back as an
                    ' empty string. lID is overwritten with the found row's ID.
                    sCode = dtsDataset.Tables(0).Rows(0)("Name")
                    sDescription = dtsDataset.Tables(0).Rows(0)("Description").ToString
                    lID = dtsDataset.Tables(0).Rows(0)("ID")
                    Return True

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try

        ' Reached only after an exception has been reported.
        Return False
    End Function

End Class
