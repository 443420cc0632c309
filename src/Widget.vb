''' <summary>
''' Maps rows of the Widget table to cls_Widget objects and back, building each SELECT, INSERT,
''' UPDATE and DELETE as a string and running it through the connector carried in clsConnectionVars.
''' Reads go from GetWidget to GetSQL_Widget to Populate_Widget, and the widget's lines are then
''' loaded through clsWidgetLine. Saves open a transaction on the shared connector, run the header
''' statement, then clsWidgetLine.SaveWidgetLines, and commit only if every step returned True,
''' rolling back otherwise. Errors go to the handler's Err_Handler, and the methods return a default
''' object or False rather than throwing.
''' </summary>
Public Class clsWidget
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Copies row lRow of the view into a new cls_Widget. A view or table that is Nothing reports
    ''' the connector's stored error. A row index at or past Count returns the default widget with
    ''' ID 0 and no report. Both dates keep the Date default when their column is DBNull.
    ''' </summary>
    Public Shared Function Populate_Widget(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars,
                                               Optional ByVal lRow As Long = 0) As cls_Widget
        Dim typWidget As New cls_Widget
        Try
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dtvView.Count > lRow Then
                With dtvView.Item(lRow)
                    ' ID, Active and the user IDs are assigned without a DBNull check, so a null
                    ' there throws and is caught below, and the widget comes back holding only the
                    ' fields set before it.
                    typWidget.ID = .Item("ID")
                    typWidget.Code = .Item("Code").ToString
                    typWidget.Description = .Item("Description").ToString
                    typWidget.Active = .Item("Active")
                    typWidget.EnteredByID = .Item("EnteredByID")
                    If Not IsDBNull(.Item("DateEntered")) Then
                        typWidget.DateEntered = .Item("DateEntered")
                    End If
                    typWidget.LastUserID = .Item("LastUserID")
                    If Not IsDBNull(.Item("LastUpdated")) Then
                        typWidget.LastUpdated = .Item("LastUpdated")
                    End If
                End With
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typWidget
    End Function

    ''' <summary>
    ''' Saves an existing widget and its lines in one transaction: the header UPDATE, then the
    ''' delete-and-reinsert of the lines, then the commit. Each step runs only if the one before
    ''' returned True, so the first False skips the rest and falls to the rollback below.
    ''' </summary>
    Public Shared Function UpdateWidget(ByVal typWidget As cls_Widget, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bCompleted As Boolean = False
        Try
            Dim sWorkSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            sWorkSQL = GetSQL_Update_Widget(typWidget, typConnection)
            bCompleted = typConnection.dbcConnector.ExecTransaction(sWorkSQL)

            If bCompleted Then bCompleted = clsWidgetLine.SaveWidgetLines(typWidget, typConnection)

            If bCompleted Then bCompleted = typConnection.dbcConnector.CommitTransaction()

            ' Reached by a failed execute, a failed line save or a failed commit. The connector's
            ' stored error is reported and then cleared on the connector.
            If bCompleted = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) : typConnection.dbcConnector.ClearErrorException()
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return bCompleted
    End Function

    Public Shared Function InsertWidget(ByVal typWidget As cls_Widget, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bCompleted As Boolean = False
        Try
            Dim sWorkSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            sWorkSQL = GetSQL_Insert_Widget(typWidget, typConnection)
            bCompleted = typConnection.dbcConnector.ExecTransaction(sWorkSQL)
            ' The new identity must be read before SaveWidgetLines, which stamps it into every
            ' line's WidgetID. Saving the lines first would file them under the ID still held,
            ' which is 0 for a fresh cls_Widget.
            If bCompleted Then typWidget.ID = typConnection.dbcConnector.Identity()

            If bCompleted Then bCompleted = clsWidgetLine.SaveWidgetLines(typWidget, typConnection)

            If bCompleted Then bCompleted = typConnection.dbcConnector.CommitTransaction()

            If bCompleted = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical) : typConnection.dbcConnector.ClearErrorException()
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return bCompleted
    End Function

    Public Shared Function GetSQL_Insert_Widget(ByVal typWidget As cls_Widget, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLInsert As String = ""
        Try

            With typWidget
                sSQLInsert = " INSERT INTO [Widget] "
                sSQLInsert &= " ( "
                sSQLInsert &= "  [Code] "
                sSQLInsert &= ", [Description] "
                sSQLInsert &= ", [Active] "
                sSQLInsert &= ", [EnteredByID] "
                sSQLInsert &= ", [DateEntered] "
                sSQLInsert &= ", [LastUserID] "
                sSQLInsert &= ", [LastUpdated] "
                sSQLInsert &= " ) "
                sSQLInsert &= " VALUES "
                sSQLInsert &= " ( "
                sSQLInsert &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQLInsert &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' CInt turns the YesNoType enum into its numeric value for the column.
                sSQLInsert &= ", " & CInt(.Active)
                ' EnteredByID comes from the handler's current UserID, not from
                ' typWidget.EnteredByID. Both date columns take the server's GetDate() rather than
                ' the object's dates.
                sSQLInsert &= ", " & typConnection.chlHandler.UserID
                sSQLInsert &= ", GetDate() "
                sSQLInsert &= ", " & .LastUserID
                sSQLInsert &= ", getdate() "
                sSQLInsert &= " ) "
            End With

        Catch Ex As Exception
            ' On any exception the returned text is an EXEC of LogCriticalError naming this
            ' method, so a caller that executes the result runs that procedure instead of a
            ' half-built INSERT.
            sSQLInsert = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLInsert
    End Function

    ''' <summary>
    ''' Rewrites the editable columns of the row whose ID equals typWidget.ID. EnteredByID and
    ''' DateEntered stay as stored, and LastUpdated is set to server time.
    ''' </summary>
    Public Shared Function GetSQL_Update_Widget(ByVal typWidget As cls_Widget, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLUpdate As String = ""
        Try

            With typWidget
                sSQLUpdate = " UPDATE [Widget] "
                sSQLUpdate &= " SET "
                sSQLUpdate &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQLUpdate &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQLUpdate &= ", [Active] = " & CInt(.Active)
                sSQLUpdate &= ", [LastUserID] = " & .LastUserID
                sSQLUpdate &= ", [LastUpdated] = getdate() "
                sSQLUpdate &= " WHERE "
                sSQLUpdate &= " [ID] "
                sSQLUpdate &= " = "
                sSQLUpdate &= .ID
            End With

        Catch Ex As Exception
            sSQLUpdate = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLUpdate
    End Function

    ''' <summary>
    ''' Deletes only the header row. WidgetLine rows carrying this WidgetID are not touched by this
    ''' statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_Widget(ByVal typWidget As cls_Widget, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLDelete As String = ""
        Try
            sSQLDelete = " DELETE [Widget] "
            sSQLDelete &= " WHERE "
            sSQLDelete &= " [ID] = " & typWidget.ID
        Catch Ex As Exception
            sSQLDelete = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLDelete
    End Function

    ''' <summary>
    ''' Appends sCondition exactly as given after FROM, so it must start with a space and its own
    ''' keyword, e.g. " WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_Widget(ByVal typConnection As clsConnectionVars,
                                      Optional ByVal sCondition As String = "") As String
        Dim sSQLSelect As String = ""
        Try
            sSQLSelect = " SELECT "
            sSQLSelect &= "  [ID] "
            sSQLSelect &= ", [Code] "
            sSQLSelect &= ", [Description] "
            sSQLSelect &= ", [Active] "
            sSQLSelect &= ", [EnteredByID] "
            sSQLSelect &= ", [DateEntered] "
            sSQLSelect &= ", [LastUserID] "
            sSQLSelect &= ", [LastUpdated] "
            sSQLSelect &= " FROM [Widget] "

            sSQLSelect &= sCondition

        Catch Ex As Exception
            sSQLSelect = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return sSQLSelect
    End Function

    ''' <summary>
    ''' For ID 12 the clause handed to the string overload is " WHERE [ID] = 12".
    ''' </summary>
    Public Shared Function GetWidget(ByVal lWidgetID As Long, ByVal typConnection As clsConnectionVars) As cls_Widget
        Dim typWidget As New cls_Widget
        Try
            typWidget = GetWidget(" WHERE [ID] = " & lWidgetID, typConnection)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typWidget
    End Function

    ''' <summary>
    ''' Keeps only the first row the clause returns, then loads that widget's lines ordered by line
    ''' ID. With no match the header is the default widget with ID 0, and the line query then
    ''' searches WidgetID 0.
    ''' </summary>
    Public Shared Function GetWidget(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_Widget
        Dim typWidget As New cls_Widget
        Try
            Dim sSelectSQL As String = ""
            sSelectSQL = GetSQL_Widget(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSelectSQL)
            ' A failed query is reported, but the method goes on. If no dataset came back, reading
            ' Tables(0) throws and lands in the Catch.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            typWidget = Populate_Widget(New DataView(dtsDataset.Tables(0)), typConnection, 0)
            ' The lines come with the header, as UpdateWidget rewrites them from typWidget.Lines.
            Dim dtsLines As DataSet = typConnection.dbcConnector.GetDataSet(clsWidgetLine.GetSQL_WidgetLine(typConnection, " WHERE [WidgetID] = " & typWidget.ID & " ORDER BY [ID]"))
            ' Each line row goes through Populate_WidgetLine with the whole dataset and its index,
            ' so an empty result adds no lines.
            For iRow As Integer = 0 To dtsLines.Tables(0).Rows.Count - 1 : typWidget.Lines.Add(clsWidgetLine.Populate_WidgetLine(dtsLines, typConnection, iRow)) : Next
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typWidget
    End Function

    ''' <summary>
    ''' Tells whether another widget already uses sCode, leaving the row with ID lExceptID out of
    ''' the search. Checking code A1 while editing widget 7 with lExceptID 7 returns True only if a
    ''' different row has A1.
    ''' </summary>
    Public Shared Function IsExist_Widget(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Widget(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' False from DatasetIsEmpty means rows were found, so it maps to True here. A query
            ' error is reported and also returns False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Searches by the field eSearch names. On exactly one match it fills lID, sCode and
    ''' sDescription through ByRef and returns True. Zero rows, several rows or an error return
    ''' False and leave the ByRef values unchanged. It uses the handler's DatabaseObject, since this
    ''' method receives no clsConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQLSelect As String = ""
            ' Code and Description searches wrap the select in a TOP 2 outer query, with the
            ' filter applied outside it. Two rows are enough to tell a unique match from an
            ' ambiguous one.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then sSQLSelect &= " SELECT TOP 2 * FROM ("
            sSQLSelect &= " SELECT "
            sSQLSelect &= "  [ID] "
            sSQLSelect &= ", Code "
            sSQLSelect &= ", Description"
            sSQLSelect &= " FROM [Widget] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQLSelect &= " WHERE [Widget].[ID] = " & lID
            Else
                sSQLSelect &= " ) As [Widget] "
                sSQLSelect &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQLSelect &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case AdvancedTextBox.eSearchField.Description
                        sSQLSelect &= " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)

                End Select
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQLSelect)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' A second row means the code or description is shared, so nothing is picked.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = dtsDataset.Tables(0).Rows.Item(0).Item("Code").ToString
                        sDescription = dtsDataset.Tables(0).Rows.Item(0).Item("Description").ToString
                        lID = dtsDataset.Tables(0).Rows.Item(0).Item("ID")
                        Return True
                    End If
            End Select

        Catch Ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Adds ten percent to x: 100 gives 110, and 0 gives 0.
    ''' </summary>
    Public Shared Function AddGST(ByVal x As Double) As Double
        Return x + (x * 0.1)
    End Function
End Class

Public Class cls_Widget
    Public ID As Long
    Public Code As String = ""
    Public Description As String = ""
    ''' <summary>
    ''' A new widget starts as Yes, and insert and update write this value through CInt.
    ''' </summary>
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes
    Public EnteredByID As Long
    Public DateEntered As Date
    Public LastUserID As Long
    Public LastUpdated As Date
    ''' <summary>
    ''' Created with the object, so GetWidget can Add to it and SaveWidgetLines can loop over it
    ''' without a Nothing check. An empty list saves as no lines.
    ''' </summary>
    Public Lines As New List(Of cls_WidgetLine)
End Class
