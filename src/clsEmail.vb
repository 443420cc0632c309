' Stores, loads and edits email addresses that belong to other records, keyed by ReferenceType and
' ReferenceID, with a type taken from the EMAIL_TYPE parameter list. Shared lookups add a WHERE
' clause to the joined query from GetSQL_Email, run it, and turn each row into a cls_Email through
' the shared Populate_Email. For editing, SetTableStyle stores the grid, the connection and the
' column positions, and SetGrid binds a dataset to the grid. The type-code events resolve typed
' codes, and the instance Populate_Email reads the rows back and runs ValidateEmail.
' GetSQL_SaveEmail then picks a DELETE, UPDATE or INSERT statement for each object. Failures go to
' Err_Handler, and the methods return blank or empty results instead of throwing.
Imports CommonLibrary
Imports ICSGrid.StdGrid
Imports ICSGrid
Imports ICSGrid.clsGrid
Imports ManageParameters.modDatabase
Imports ManageParameters
Imports DBStructure.Enums
Imports CentralHandlerLibrary.Handler
Imports ICS_Security
Imports DBConnector

''' <summary>
''' SetTableStyle must run on an instance before that instance's Populate_Email, ValidateEmail or
''' type-column events are used, because all of them read _grdGrid, _typConnection and the column
''' indexes that it stores.
''' </summary>
Public Class clsEmail

#Region "Variables"
    ''' <summary>
    ''' The grid that received the table style; the browse and value-changed handlers write cells
    ''' into it, and ValidateEmail moves its focus to the cell in error.
    ''' </summary>
    Dim _grdGrid As DataGrid
    ''' <summary>
    ''' Connection captured by SetTableStyle so the event handlers, which only receive sender and
    ''' event args, can reach the parameter lookups and the error handler.
    ''' </summary>
    Dim _typConnection As clsConnectionVars

    ''' <summary>
    ''' Column positions found by name after the table style is added, so cell reads and writes do
    ''' not depend on the order the columns were added in; with the current order they are 0 (type
    ''' ID), 1 (type code), 3 (address) and 4 (default).
    ''' </summary>
    Dim _iEmailTypeIDColumnIndex As Integer
    Dim _iEmailTypeCodeColumnIndex As Integer
    Dim _iEmailAddressColumnIndex As Integer
    Dim _iDefaultColumnIndex As Integer
#End Region

#Region "Get SQL"
    ''' <summary>
    ''' Builds an UPDATE that overwrites every editable column of the row whose ID matches
    ''' typEmail.ID. The text fields pass through Str2SQL, while the numeric fields and the
    ''' ReferenceType enum are concatenated as their numeric values.
    ''' </summary>
    Public Shared Function GetSQL_Update_Email(ByVal typEmail As cls_Email, _
                                                     ByVal typConnection As DBStructure.clsConnectionVars _
                                                   ) As String

        ' Starting from an empty string means a failure before the Try still leaves a defined
        ' return value.
        GetSQL_Update_Email = ""

        Try

            With typEmail
                GetSQL_Update_Email = " UPDATE [Email] "
                GetSQL_Update_Email = GetSQL_Update_Email & " SET "
                GetSQL_Update_Email = GetSQL_Update_Email & " [EmailTypeID] = " & .EmailTypeID & ", "
                GetSQL_Update_Email = GetSQL_Update_Email & " [ReferenceID] = " & .ReferenceID & ", "
                GetSQL_Update_Email = GetSQL_Update_Email & " [ReferenceType] = " & .ReferenceType & ", "
                GetSQL_Update_Email = GetSQL_Update_Email & " [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(.EmailAddress) & ", "
                GetSQL_Update_Email = GetSQL_Update_Email & " [IsDefault] = " & .IsDefault & ", "
                GetSQL_Update_Email = GetSQL_Update_Email & " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & " "
                GetSQL_Update_Email = GetSQL_Update_Email & " WHERE "
                GetSQL_Update_Email = GetSQL_Update_Email & " [ID] "
                GetSQL_Update_Email = GetSQL_Update_Email & " = "
                GetSQL_Update_Email = GetSQL_Update_Email & .ID
            End With

        Catch ex As Exception
            ' On failure the caller receives a call to LogCriticalError that names this method,
            ' instead of a half-built statement, so a batch that concatenates the results still
            ' gets a complete command.
            GetSQL_Update_Email = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT of one cls_Email row without the ID column. The ID is left to the database,
    ''' which is why GetSQL_SaveEmail sends objects with ID 0 here.
    ''' </summary>
    Public Shared Function GetSQL_Insert_Email(ByVal typEmail As cls_Email, _
                                                     ByVal typConnection As DBStructure.clsConnectionVars _
                                              ) As String

        GetSQL_Insert_Email = ""

        Try

            With typEmail
                GetSQL_Insert_Email = " INSERT INTO [Email] "
                GetSQL_Insert_Email = GetSQL_Insert_Email & " ( "
                GetSQL_Insert_Email = GetSQL_Insert_Email & "  [EmailTypeID] "
                GetSQL_Insert_Email = GetSQL_Insert_Email & ", [ReferenceID] "
                GetSQL_Insert_Email = GetSQL_Insert_Email & ", [ReferenceType] "
                GetSQL_Insert_Email = GetSQL_Insert_Email & ", [EmailAddress] "
                GetSQL_Insert_Email = GetSQL_Insert_Email & ", [IsDefault] "
                GetSQL_Insert_Email = GetSQL_Insert_Email & ", [Description] "
                GetSQL_Insert_Email = GetSQL_Insert_Email & " ) "
                GetSQL_Insert_Email = GetSQL_Insert_Email & " VALUES "
                GetSQL_Insert_Email = GetSQL_Insert_Email & " ( "
                GetSQL_Insert_Email = GetSQL_Insert_Email & "  " & .EmailTypeID
                ' A positive ReferenceID is written as a number. For zero or less, the text in
                ' _SQL_ReferenceID is placed verbatim in that position, so it must form a valid
                ' SQL value expression.
                If .ReferenceID > 0 Then
                    GetSQL_Insert_Email = GetSQL_Insert_Email & ", " & .ReferenceID
                Else
                    GetSQL_Insert_Email = GetSQL_Insert_Email & ", " & ._SQL_ReferenceID
                End If
                GetSQL_Insert_Email = GetSQL_Insert_Email & ", " & .ReferenceType
                GetSQL_Insert_Email = GetSQL_Insert_Email & ", " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
                GetSQL_Insert_Email = GetSQL_Insert_Email & ", " & .IsDefault
                GetSQL_Insert_Email = GetSQL_Insert_Email & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_Email = GetSQL_Insert_Email & " ) "
            End With

        Catch ex As Exception
            GetSQL_Insert_Email = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only typEmail.ID is used; for example, ID 42 gives " DELETE [Email]  WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_Email(ByVal typEmail As cls_Email, _
                                               ByVal typConnection As DBStructure.clsConnectionVars _
                                              ) As String

        GetSQL_Delete_Email = ""

        Try
            GetSQL_Delete_Email = " DELETE [Email] "
            GetSQL_Delete_Email = GetSQL_Delete_Email & " WHERE "
            GetSQL_Delete_Email = GetSQL_Delete_Email & " [ID] = " & typEmail.ID

        Catch ex As Exception
            GetSQL_Delete_Email = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a SELECT of email rows joined to their type code in the current language, with
    ''' sCondition appended after the outer alias. An empty sCondition returns every email row.
    ''' </summary>
    Public Shared Function GetSQL_Email(ByVal typConnection As DBStructure.clsConnectionVars, _
                                           Optional ByVal sCondition As String = "" _
                                          ) As String

        GetSQL_Email = ""

        Try
            ' Wrapping the joined query in a derived table named Email lets callers filter on the
            ' output column names, including the computed EmailTypeCode, without qualifying them
            ' by table.
            GetSQL_Email = "SELECT * FROM ("
            GetSQL_Email = GetSQL_Email & " SELECT "
            GetSQL_Email = GetSQL_Email & "  [Email].[ID] "
            GetSQL_Email = GetSQL_Email & ", [EmailTypeID], "
            ' The fragment sits between "[EmailTypeID], " and " [ReferenceID]", so it has to end
            ' with its own separating comma for the statement to parse.
            GetSQL_Email = GetSQL_Email & typConnection.chlHandler.GenerateMLFieldStatement("Code", _
                                                                                               "Param", _
                                                                                               "Param_ML", _
                                                                                               "EmailTypeCode" _
                                                                                              )
            GetSQL_Email = GetSQL_Email & " [ReferenceID] "
            GetSQL_Email = GetSQL_Email & ", [ReferenceType] "
            GetSQL_Email = GetSQL_Email & ", [EmailAddress] "
            GetSQL_Email = GetSQL_Email & ", [IsDefault] "
            GetSQL_Email = GetSQL_Email & ", [Email].[Description] "
            GetSQL_Email = GetSQL_Email & " FROM [Email] "
            ' LEFT JOINs keep an email whose type has no Param row or no translation; those
            ' columns come back null instead of dropping the row.
            GetSQL_Email = GetSQL_Email & " LEFT JOIN [Param] ON [Param].[ID] = [Email].[EmailTypeID] "
            GetSQL_Email = GetSQL_Email & " LEFT JOIN [Param_ML] ON [Param_ML].[ParamID] = [Param].[ID] "
            ' The language filter is part of the join condition, not a WHERE, so a missing
            ' translation cannot remove the email row from the result.
            GetSQL_Email = GetSQL_Email & " AND Param_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_Email = GetSQL_Email & " ) AS Email "
            GetSQL_Email = GetSQL_Email & sCondition
        Catch ex As Exception
            GetSQL_Email = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Populate"
    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_Email. Column names must match those in
    ''' GetSQL_Email and InitialiseDataset. When the dataset is not reported as non-empty, the
    ''' object comes back unfilled; on the Error result the error is also reported.
    ''' </summary>
    Public Shared Function Populate_Email(ByVal typConnection As clsConnectionVars, _
                                           ByVal dstDataset As DataSet, _
                                           Optional ByVal lRow As Long = 0 _
                                          ) As cls_Email
        Dim typEmail As New cls_Email

        Try
            With typConnection.dbcConnector
                Select Case .DatasetIsEmpty(dstDataset)
                    Case TrueFalseErrorType.False
                        ' lRow is a Long but rows are indexed by Integer, so an index beyond the
                        ' Integer range fails in CInt and lands in the Catch.
                        With dstDataset.Tables(0).Rows(CInt(lRow))
                            typEmail.ID = CLng(.Item("ID"))
                            typEmail.EmailTypeID = CLng(.Item("EmailTypeID"))
                            typEmail._EmailTypeCode = .Item("EmailTypeCode").ToString
                            typEmail.ReferenceID = CLng(.Item("ReferenceID"))
                            ' ReferenceType is stored numerically (Long in InitialiseDataset) and
                            ' is narrowed to Integer before conversion to the enum.
                            typEmail.ReferenceType = CType(CInt(.Item("ReferenceType")), ReferenceType)
                            typEmail.EmailAddress = .Item("EmailAddress").ToString
                            typEmail.IsDefault = CInt(.Item("IsDefault"))
                            typEmail.Description = .Item("Description").ToString
                        End With

                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typEmail
    End Function

    ''' <summary>
    ''' Turns the rows currently bound to an edited grid back into cls_Email objects, one per table
    ''' row and in table order, and returns the ValidateEmail result. The ByRef array is rebuilt
    ''' from empty on every call, so earlier contents are discarded.
    ''' </summary>
    Public Function Populate_Email(ByVal grdDataGrid As DataGrid, _
                                       ByRef typEmail() As cls_Email, _
                                       ByVal typConnection As DBStructure.clsConnectionVars _
                                      ) As Boolean
        Dim i As Integer

        ' ReDim to -1 gives a zero-length array, so a grid with no rows produces an empty array,
        ' and ValidateEmail returns True for it.
        ReDim typEmail(-1)
        Try
            With grdDataGrid
                Dim dstData As DataSet = CType(.DataSource, DataSet)
                With typConnection
                    Select Case .dbcConnector.DatasetIsEmpty(dstData)
                        Case TrueFalseErrorType.False
                            With dstData
                                For i = 0 To .Tables(0).Rows.Count - 1
                                    With .Tables(0).Rows(i)
                                        ReDim Preserve typEmail(i)
                                        ' A deleted DataRow only exposes its Original version, so
                                        ' only the ID is read from it. The object is flagged
                                        ' _IsDeleted so that GetSQL_SaveEmail emits a DELETE when
                                        ' the ID is positive.
                                        If .RowState = DataRowState.Deleted Then
                                            typEmail(i) = New cls_Email
                                            typEmail(i).ID = CLng(.Item("ID", DataRowVersion.Original))
                                            typEmail(i)._IsDeleted = True
                                        Else
                                            ' The shared overload reads the same table by the same
                                            ' index i, so element i always describes table row i.
                                            typEmail(i) = Populate_Email(typConnection, dstData, i)

                                            ' A row left with both type code and address blank is
                                            ' treated as removed rather than invalid.
                                            ' ValidateEmail skips it, and GetSQL_SaveEmail emits
                                            ' nothing when its ID is 0 or a DELETE when it was a
                                            ' stored row.
                                            If .Item("EmailTypeCode").ToString = "" And _
                                               .Item("EmailAddress").ToString = "" Then
                                                typEmail(i)._IsDeleted = True
                                            End If
                                        End If
                                    End With
                                Next
                            End With
                    End Select

                    ' Validation runs even when the dataset is empty or reports an error; in those
                    ' cases the array is empty and the result is True.
                    Return ValidateEmail(typEmail, typConnection)
                End With
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads every email of one owner record as an array through GetEmail. Returns a zero-length
    ''' array when nothing matches or when an exception occurs before the first row.
    ''' </summary>
    Public Shared Function Populate_Email(ByVal typConnection As clsConnectionVars, _
                                          ByVal eReferenceType As ReferenceType, _
                                          ByVal lReferenceID As Long _
                                         ) As cls_Email()
        Dim i As Integer, typEmail() As cls_Email

        ReDim typEmail(-1)

        Try
            With typConnection.dbcConnector
                Dim dtsEmail As DataSet
                dtsEmail = GetEmail(typConnection, eReferenceType, lReferenceID)
                Select Case .DatasetIsEmpty(dtsEmail)
                    Case TrueFalseErrorType.False
                        With dtsEmail
                            For i = 0 To .Tables(0).Rows.Count - 1
                                ReDim Preserve typEmail(i)
                                typEmail(i) = Populate_Email(typConnection, dtsEmail, i)
                            Next
                        End With
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typEmail
    End Function

    ''' <summary>
    ''' Returns the owner's emails of one type as a list. An lEmailTypeID of 0 or less applies no
    ''' type filter, because GetEmail_Dataset only adds that clause for positive IDs. Rows already
    ''' added stay in the list if a later row fails.
    ''' </summary>
    Public Shared Function GetReceiverEmail(ByVal eReferenceType As ReferenceType, _
                                                    ByVal lReferenceID As Long, _
                                                    ByVal lEmailTypeID As Long, _
                                                    ByVal typConnection As clsConnectionVars _
                                                   ) As List(Of cls_Email)
        Dim ireceiverEmailList As New List(Of cls_Email)

        Try
            Dim dtsEmail As DataSet
            dtsEmail = GetEmail_Dataset(eReferenceType, lReferenceID, typConnection, lEmailTypeID)
            With typConnection.chlHandler.DatabaseObject
                Select Case .DatasetIsEmpty(dtsEmail)
                    Case TrueFalseErrorType.False
                        With dtsEmail
                            For i = 0 To .Tables(0).Rows.Count - 1
                                ireceiverEmailList.Add(Populate_Email(typConnection, dtsEmail, i))
                            Next
                        End With

                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ireceiverEmailList
    End Function

    ''' <summary>
    ''' Falls back to the owner's default email when no address of the requested type exists. In
    ''' that case the list always holds exactly one element, and it is an unfilled cls_Email when
    ''' there is no default either.
    ''' </summary>
    Public Shared Function GetReceiverEmailByTypeOrDefault(ByVal eReferenceType As ReferenceType,
                                                           ByVal lReferenceID As Long,
                                                           ByVal lEmailTypeID As Long,
                                                           ByVal typConnection As clsConnectionVars) _
                                                            As List(Of cls_Email)
        Dim ireceiverEmailList As New List(Of cls_Email)
        Try

            ireceiverEmailList = GetReceiverEmail(eReferenceType, lReferenceID, lEmailTypeID, typConnection)
            If ireceiverEmailList.Count < 1 Then
                ireceiverEmailList = New List(Of cls_Email)

                ireceiverEmailList.Add(GetDefaultEmail(eReferenceType, lReferenceID, typConnection))
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return ireceiverEmailList
    End Function

#End Region

#Region "Grid"

    ''' <summary>
    ''' Supplies the EMAIL_TYPE parameter view for the type combo box. A Nothing result is replaced
    ''' by an empty view so the combo always gets a data source.
    ''' </summary>
    Private Shared Function GetEmailDescription(ByVal typConnection As clsConnectionVars) As DataView
        Dim dtvEmailDesc As New DataView

        Try
            dtvEmailDesc = typConnection.prmParameters.GetParamDataView("EMAIL_TYPE", True, False)
            If IsNothing(dtvEmailDesc) Then
                dtvEmailDesc = New DataView
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvEmailDesc

    End Function

    ''' <summary>
    ''' Builds a combo-box column that shows each type's Description but stores its ID. DropDownList
    ''' limits the choice to listed types.
    ''' </summary>
    Private Shared Function GetEmailTypeColumn(ByVal typConnection As clsConnectionVars) As DataGridComboBoxColumn
        Dim grdEmailType As New DataGridComboBoxColumn

        Try
            With grdEmailType.ComboBox
                .DataSource = GetEmailDescription(typConnection)
                .DisplayMember = "Description"
                .ValueMember = "ID"
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Refresh()
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return grdEmailType

    End Function

    ''' <summary>
    ''' Applies the grid layout once and wires the type-code column to the browse and lookup
    ''' handlers. A second call on a grid that already has a style returns at once, leaving the
    ''' fields and handlers from the first call in place.
    ''' </summary>
    Public Sub SetTableStyle(ByRef grdGrid As DataGrid, _
                             ByVal typConnection As clsConnectionVars _
                            )
        Try
            If grdGrid.TableStyles.Count > 0 Then Exit Sub

            _grdGrid = grdGrid
            _typConnection = typConnection

            Dim tblTableStyle As New DataGridTableStyle
            Dim grdEmailTypeID As New DataGridTextBoxColumn

            Dim grdEmailTypeCode As New DataGridTextColumn

            Dim grdEmailAddress As New DataGridTextBoxColumn
            Dim grdIsDefault As New DataGridBoolCol
            Dim grdEmailDesc As New DataGridTextBoxColumn

            ' The type ID column has width 0, so it is hidden but still carries the resolved ID
            ' that ValidateEmail and saving rely on.
            gcmlFunction.SetGridCol(grdEmailTypeID, "EmailTypeID", "", 0, HorizontalAlignment.Left, "", 1)

            gcmlFunction.SetGridCol(grdEmailTypeCode, "EmailTypeCode", "Type", 70, HorizontalAlignment.Left, "", 1)
            ' The type code column is coloured as a browse field because a browse key on it opens
            ' the EMAIL_TYPE picker through colType_Keydown.
            grdEmailTypeCode.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)

            gcmlFunction.SetGridCol(grdEmailDesc, "Description", "Description", 100, HorizontalAlignment.Left, "", 1)

            gcmlFunction.SetGridCol(grdEmailAddress, "EmailAddress", "Email", 100, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(grdIsDefault, "IsDefault", "Default", 40, HorizontalAlignment.Left, "", 1)

            With tblTableStyle
                ' The mapping name "Table" must match the DataMember set in SetGrid and the table
                ' name from InitialiseDataset, or the style would not apply.
                .MappingName = "Table"
                .RowHeadersVisible = False
                .AllowSorting = True

                With .GridColumnStyles
                    .Add(grdEmailTypeID)
                    .Add(grdEmailTypeCode)
                    .Add(grdEmailDesc)
                    .Add(grdEmailAddress)
                    .Add(grdIsDefault)
                End With
            End With

            grdGrid.TableStyles.Add(tblTableStyle)

            ' Item looks the columns up by mapping name, and IndexOf converts them to positions
            ' for the DataGrid.Item(row, column) calls made later.
            With grdGrid.TableStyles.Item(0).GridColumnStyles
                _iEmailTypeIDColumnIndex = .IndexOf(.Item("EmailTypeID"))
                _iEmailTypeCodeColumnIndex = .IndexOf(.Item("EmailTypeCode"))
                _iEmailAddressColumnIndex = .IndexOf(.Item("EmailAddress"))
                _iDefaultColumnIndex = .IndexOf(.Item("IsDefault"))
            End With

            ' The handlers are instance methods, so they use the fields of the clsEmail that ran
            ' this call.
            AddHandler grdEmailTypeCode.TextBox.KeyDown, AddressOf colType_Keydown
            AddHandler grdEmailTypeCode.ValueChanged, AddressOf colType_ValueChanged
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Returns an empty dataset with one table named "Table" and the same columns as the query. A
    ''' grid and Populate_Email can then work with it when no rows came back.
    ''' </summary>
    Private Shared Function InitialiseDataset() As DataSet
        Dim dstEmail As New DataSet
        With dstEmail
            .Tables.Add(New DataTable("Table"))

            With .Tables.Item(0).Columns
                .Add(New DataColumn("ID", GetType(Long)))
                .Add(New DataColumn("EmailTypeID", GetType(Long)))
                .Add(New DataColumn("EmailTypeCode", GetType(String)))
                .Add(New DataColumn("ReferenceID", GetType(Long)))
                .Add(New DataColumn("ReferenceType", GetType(Long)))
                .Add(New DataColumn("EmailAddress", GetType(String)))
                .Add(New DataColumn("IsDefault", GetType(Integer)))
                .Add(New DataColumn("Description", GetType(String)))
            End With
        End With

        Return dstEmail
    End Function

    ''' <summary>
    ''' Loads all emails of one owner record for binding to the grid. Example: ReferenceID 15 with a
    ''' ReferenceType of value 3 appends " WHERE  [ReferenceID] = 15 AND  [ReferenceType] = 3" to
    ''' the wrapped query. Returns an empty DataSet on exception.
    ''' </summary>
    Public Shared Function GetEmail(ByVal typConnection As clsConnectionVars, _
                                    ByVal eReferenceType As ReferenceType, _
                                    ByVal lReferenceID As Long _
                                   ) As DataSet
        Dim dtsEmail As New DataSet

        Try
            With typConnection.dbcConnector
                Dim sSQL As String = ""
                Dim sCriteria As String = ""

                'EXECUTE SQL
                sCriteria = " WHERE "
                ' The enum is concatenated as its numeric value, which is how the ReferenceType
                ' column is stored.
                sCriteria = sCriteria & " [ReferenceID] = " & lReferenceID
                sCriteria = sCriteria & " AND "
                sCriteria = sCriteria & " [ReferenceType] = " & eReferenceType

                sSQL = GetSQL_Email(typConnection, sCriteria)
                dtsEmail = .GetDataSet(sSQL)

                ' When DatasetIsEmpty returns -1, the result is replaced by the empty layout from
                ' InitialiseDataset, so callers always receive a table with the expected columns.
                If .DatasetIsEmpty(dtsEmail) = -1 Then
                    dtsEmail = InitialiseDataset()
                End If

                gcmlFunction.SetDefault(dtsEmail, "")
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsEmail
    End Function

    ''' <summary>
    ''' Same query as GetReceiverEmail, but the returned list is only replaced at the end. An
    ''' exception therefore yields an empty list rather than the rows read so far.
    ''' </summary>
    Public Shared Function GetEmails(ByVal eReferenceType As ReferenceType, _
                                        ByVal lReferenceID As Long, _
                                         ByVal typConnection As clsConnectionVars, _
                                         Optional ByVal lEmailTypeID As Long = 0 _
                                        ) As List(Of cls_Email)

        GetEmails = New List(Of cls_Email)
        Dim iEmailList As New List(Of cls_Email)

        Try
            Dim dtsEmail As DataSet
            dtsEmail = GetEmail_Dataset(eReferenceType, lReferenceID, typConnection, lEmailTypeID)

            With typConnection.chlHandler.DatabaseObject
                Select Case .DatasetIsEmpty(dtsEmail)
                    Case TrueFalseErrorType.False
                        With dtsEmail
                            For i = 0 To .Tables(0).Rows.Count - 1
                                iEmailList.Add(Populate_Email(typConnection, dtsEmail, i))
                            Next
                        End With

                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With

            GetEmails = iEmailList
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Shared query for the list lookups. Adds the EmailTypeID clause only for a positive type ID,
    ''' so with type 0 the owner's emails of every type come back.
    ''' </summary>
    Public Shared Function GetEmail_Dataset(ByVal eReferenceType As ReferenceType, _
                                                    ByVal lReferenceID As Long, _
                                                    ByVal typConnection As clsConnectionVars, _
                                                    Optional ByVal lEmailTypeID As Long = 0 _
                                                   ) As DataSet
        Dim dtsEmail As New DataSet

        Try
            Dim sSQL As String = ""
            Dim sCriteria As String = ""

            'EXECUTE SQL
            sCriteria = " WHERE "
            sCriteria = sCriteria & " [ReferenceID] = " & lReferenceID
            sCriteria = sCriteria & " AND "
            sCriteria = sCriteria & " [ReferenceType] = " & eReferenceType

            If lEmailTypeID > 0 Then
                sCriteria = sCriteria & " AND "
                sCriteria = sCriteria & " [EmailTypeID] = " & lEmailTypeID
            End If

            sSQL = GetSQL_Email(typConnection, sCriteria)
            dtsEmail = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsEmail) = -1 Then
                dtsEmail = InitialiseDataset()
            End If

            gcmlFunction.SetDefault(dtsEmail, "")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsEmail

    End Function

    ''' <summary>
    ''' Selects only the owner's rows whose IsDefault equals 1; rows holding any other value are not
    ''' returned here.
    ''' </summary>
    Public Shared Function GetEmail_Default_Dataset(ByVal eReferenceType As ReferenceType, _
                                                    ByVal lReferenceID As Long, _
                                                    ByVal typConnection As clsConnectionVars _
                                                   ) As DataSet
        Dim dtsEmail As New DataSet

        Try
            Dim sSQL As String = ""
            Dim sCriteria As String = ""

            'EXECUTE SQL
            sCriteria = " WHERE "
            sCriteria = sCriteria & " [ReferenceID] = " & lReferenceID
            sCriteria = sCriteria & " AND "
            sCriteria = sCriteria & " [ReferenceType] = " & eReferenceType
            sCriteria = sCriteria & " AND "
            sCriteria = sCriteria & " [IsDefault] = 1"

            sSQL = GetSQL_Email(typConnection, sCriteria)
            dtsEmail = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsEmail) = -1 Then
                dtsEmail = InitialiseDataset()
            End If

            gcmlFunction.SetDefault(dtsEmail, "")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsEmail

    End Function

    ''' <summary>
    ''' Returns the first email of the given owner and type; further matches are ignored. When none
    ''' matches, an unfilled cls_Email is returned.
    ''' </summary>
    Public Shared Function GetEmail(ByVal eReferenceType As ReferenceType, _
                                    ByVal lReferenceID As Long, _
                                    ByVal lEmailTypeID As Long, _
                                    ByVal typConnection As clsConnectionVars _
                                   ) As cls_Email
        GetEmail = New cls_Email

        Try
            Dim sSQL As String = ""
            Dim sCriteria As String = ""
            Dim dtsEmail As DataSet

            dtsEmail = New DataSet

            'EXECUTE SQL
            sCriteria = " WHERE "
            sCriteria = sCriteria & " [ReferenceID] = " & lReferenceID
            sCriteria = sCriteria & " AND "
            sCriteria = sCriteria & " [ReferenceType] = " & eReferenceType
            sCriteria = sCriteria & " AND "
            sCriteria = sCriteria & " [EmailTypeID] = " & lEmailTypeID

            sSQL = GetSQL_Email(typConnection, sCriteria)
            dtsEmail = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsEmail) = -1 Then
                dtsEmail = InitialiseDataset()
            End If

            gcmlFunction.SetDefault(dtsEmail, "")

            GetEmail = Populate_Email(typConnection, dtsEmail)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the first row flagged IsDefault = 1 for the owner, or an unfilled cls_Email when
    ''' there is none. GetReceiverEmailByTypeOrDefault uses it as the fallback.
    ''' </summary>
    Public Shared Function GetDefaultEmail(ByVal eReferenceType As ReferenceType, _
                                                    ByVal lReferenceID As Long, _
                                                    ByVal typConnection As clsConnectionVars _
                                                   ) As cls_Email
        GetDefaultEmail = New cls_Email

        Try
            Try
                Dim sSQL As String = ""
                Dim sCriteria As String = ""
                Dim dtsEmail As DataSet

                dtsEmail = New DataSet

                'EXECUTE SQL
                sCriteria = " WHERE "
                sCriteria = sCriteria & " [ReferenceID] = " & lReferenceID
                sCriteria = sCriteria & " AND "
                sCriteria = sCriteria & " [ReferenceType] = " & eReferenceType
                sCriteria = sCriteria & " AND "
                sCriteria = sCriteria & " [IsDefault] = 1"

                sSQL = GetSQL_Email(typConnection, sCriteria)
                dtsEmail = typConnection.dbcConnector.GetDataSet(sSQL)

                If typConnection.dbcConnector.DatasetIsEmpty(dtsEmail) = -1 Then
                    dtsEmail = InitialiseDataset()
                End If

                gcmlFunction.SetDefault(dtsEmail, "")

                GetDefaultEmail = Populate_Email(typConnection, dtsEmail)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' List form of the default lookup. All rows with IsDefault = 1 are returned, although
    ''' ValidateEmail only lets one default be saved from the grid.
    ''' </summary>
    Public Shared Function GetDefaultEmails(ByVal eReferenceType As ReferenceType, _
                                            ByVal lReferenceID As Long, _
                                            ByVal typConnection As clsConnectionVars _
                                           ) As List(Of cls_Email)
        GetDefaultEmails = New List(Of cls_Email)
        Dim iemailList As New List(Of cls_Email)
        Try

            Dim dtsEmail As DataSet
            dtsEmail = GetEmail_Default_Dataset(eReferenceType, lReferenceID, typConnection)

            With typConnection.chlHandler.DatabaseObject
                Select Case .DatasetIsEmpty(dtsEmail)
                    Case TrueFalseErrorType.False
                        With dtsEmail
                            For i = 0 To .Tables(0).Rows.Count - 1
                                iemailList.Add(Populate_Email(typConnection, dtsEmail, i))
                            Next
                        End With

                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With

            GetDefaultEmails = iemailList
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Finds an email by address within one ReferenceType, whatever the owner record, and returns
    ''' the first match.
    ''' </summary>
    Public Shared Function GetEmail_EmailAddress(ByVal eReferenceType As ReferenceType, _
                                                ByVal sEmail As String, _
                                                ByVal typConnection As clsConnectionVars _
                                               ) As cls_Email
        GetEmail_EmailAddress = New cls_Email

        Try
            Try
                Dim sSQL As String = ""
                Dim sCriteria As String = ""
                Dim dtsEmail As DataSet

                dtsEmail = New DataSet

                'EXECUTE SQL
                sCriteria = " WHERE "
                sCriteria = sCriteria & " [ReferenceType] = " & eReferenceType
                sCriteria = sCriteria & " AND "
                ' Single quotes are doubled for the SQL literal; for example, the address o'neil@x
                ' becomes 'o''neil@x'.
                sCriteria = sCriteria & " [EmailAddress] = '" & Replace(sEmail, "'", "''") & "'"

                sSQL = GetSQL_Email(typConnection, sCriteria)
                dtsEmail = typConnection.dbcConnector.GetDataSet(sSQL)

                If typConnection.dbcConnector.DatasetIsEmpty(dtsEmail) = -1 Then
                    dtsEmail = InitialiseDataset()
                End If

                gcmlFunction.SetDefault(dtsEmail, "")

                GetEmail_EmailAddress = Populate_Email(typConnection, dtsEmail)
            Catch ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End Try
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Set"
    ''' <summary>
    ''' Binds the owner's emails to the grid. DataMember "Table" selects the table that the style
    ''' from SetTableStyle maps to.
    ''' </summary>
    Public Shared Sub SetGrid(ByRef grdEmail As StdGrid, _
                               ByVal eReferenceType As ReferenceType, _
                               ByVal lReferenceID As Long, _
                               ByVal typConnection As clsConnectionVars _
                              )

        Try
            With grdEmail
                .DataSource = GetEmail(typConnection, eReferenceType, lReferenceID)
                .DataMember = "Table"
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

#Region "Save"

    ''' <summary>
    ''' Chooses the statement for one object. Deleted with ID &gt; 0 gives DELETE; deleted with ID 0
    ''' gives "" (a row that was never stored); ID &gt; 0 gives UPDATE; otherwise INSERT. The caller
    ''' must skip or tolerate the empty string.
    ''' </summary>
    Public Shared Function GetSQL_SaveEmail(typEmail As cls_Email, ByVal typConnection As clsConnectionVars) As String
        GetSQL_SaveEmail = ""

        Try
            With typEmail
                If ._IsDeleted Then
                    If typEmail.ID > 0 Then
                        GetSQL_SaveEmail = GetSQL_Delete_Email(typEmail, typConnection)
                    End If
                Else
                    If typEmail.ID > 0 Then
                        GetSQL_SaveEmail = GetSQL_SaveEmail & GetSQL_Update_Email(typEmail, typConnection)
                    Else
                        GetSQL_SaveEmail = GetSQL_SaveEmail & GetSQL_Insert_Email(typEmail, typConnection)
                    End If
                End If
            End With
        Catch ex As Exception
            ' The error statement replaces whatever had been built, so the batch never receives a
            ' partial DELETE, UPDATE or INSERT.
            GetSQL_SaveEmail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "Browse"
    ''' <summary>
    ''' On a browse key in the type-code cell, opens the EMAIL_TYPE picker on that cell's text box.
    ''' When lID comes back positive, it writes the chosen ID and code into the current grid row.
    ''' </summary>
    Private Sub colType_Keydown(ByVal sender As Object, _
                                ByVal e As KeyEventArgs)
        Dim lID As Long

        Try
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                ' The column is fetched again through the stored index because the handler
                ' receives only the text box as sender.
                Dim grdTextColumn = CType(_grdGrid.TableStyles.Item(0).GridColumnStyles(_iEmailTypeCodeColumnIndex), DataGridTextColumn)
                _typConnection.prmParameters.BrowseParameter("EMAIL_TYPE", _
                                                             grdTextColumn.TextBox, Nothing, lID, "", Nothing)
                If lID > 0 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lID
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeCodeColumnIndex) = grdTextColumn.TextBox.Text
                    ' LastValue is set to the text just written so the column's stored last value
                    ' matches the cell.
                    grdTextColumn.LastValue = grdTextColumn.TextBox.Text
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves a typed type code to its EMAIL_TYPE ID whenever the code cell changes, and rewrites
    ''' the cell with the parameter's own Code.
    ''' </summary>
    Private Sub colType_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sCode As String
        Dim iRecordsFound As RecordsFound
        Dim lID As Long

        Try
            sCode = ""
            ' The ID is cleared first, so a blank or unknown code leaves the row with ID 0.
            ' ValidateEmail then reports that row (Email_2 for an unknown code, Email_3 for a
            ' blank one).
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = 0
            sCode = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeCodeColumnIndex).ToString

            If sCode.Trim <> "" Then
                iRecordsFound = _typConnection.prmParameters.SearchParamID("EMAIL_TYPE", SearchParam_Types.Code, sCode, lID, Nothing)

                If iRecordsFound = RecordsFound.FOUND_RECORDS Then
                    Dim typParam As cls_Param
                    typParam = _typConnection.prmParameters.GetParamClass("EMAIL_TYPE", lID)

                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lID
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeCodeColumnIndex) = typParam.Code
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    
#End Region

#Region "Validate"
    ''' <summary>
    ''' Checks each non-deleted email in order and stops at the first failure. It shows one message,
    ''' puts focus on the offending cell where there is one, and returns False. Requires
    ''' SetTableStyle to have run on this instance, since it reads _grdGrid and the column indexes.
    ''' </summary>
    Public Function ValidateEmail(ByVal typEmail() As cls_Email, ByVal typConnection As clsConnectionVars) As Boolean
        Dim i As Integer
        Dim bIsValid As Boolean
        Dim bFound As Boolean

        Try
            bIsValid = True
            Dim sEmailDesc As String = ""
            Dim sDefault As String = ""
            Dim sEmail As String = ""

            With _grdGrid.TableStyles(0).GridColumnStyles
                ' Column header texts are passed as message arguments so the messages name the
                ' columns as the user sees them.
                sEmailDesc = .Item(_iEmailTypeCodeColumnIndex).HeaderText
                sDefault = .Item(_iDefaultColumnIndex).HeaderText
                sEmail = .Item(_iEmailAddressColumnIndex).HeaderText
            End With

            For i = 0 To typEmail.Length - 1
                With typEmail(i)
                    If Not ._IsDeleted Then
                        ' A code that was typed but never resolved to an ID, for example an
                        ' unknown code, gives Email_2. The following check catches rows with no
                        ' code at all.
                        If ._EmailTypeCode.Length > 0 And .EmailTypeID = 0 Then
                            typConnection.chlHandler.MLMsg_Handler("Email_2", MsgBoxStyle.Exclamation, New String() {sEmailDesc})
                            bIsValid = False
                            _grdGrid.Focus()
                            _grdGrid.CurrentCell = New DataGridCell(i, _iEmailTypeCodeColumnIndex)
                        End If

                        ' Each later check is guarded by bIsValid so a row produces at most one
                        ' message.
                        If bIsValid Then
                            If .EmailTypeID = 0 Then
                                typConnection.chlHandler.MLMsg_Handler("Email_3", MsgBoxStyle.Exclamation, New String() {sEmailDesc})
                                _grdGrid.Focus()
                                _grdGrid.CurrentCell = New DataGridCell(i, _iEmailTypeCodeColumnIndex)
                                bIsValid = False
                            End If
                        End If

                        If bIsValid Then
                            If .EmailAddress.Length = 0 Then
                                typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, New String() {sEmail})
                                _grdGrid.Focus()
                                _grdGrid.CurrentCell = New DataGridCell(i, _iEmailAddressColumnIndex)
                                bIsValid = False
                            End If
                        End If

                        If bIsValid Then
                            ' Any nonzero IsDefault counts as a default, and bFound persists
                            ' across rows. For flags 1, 0, 1 the third row raises Email_1, which
                            ' leaves the focus where it is.
                            If .IsDefault <> 0 Then
                                If bFound Then
                                    typConnection.chlHandler.MLMsg_Handler("Email_1", MsgBoxStyle.Exclamation)
                                    bIsValid = False
                                End If

                                bFound = True
                            End If
                        End If
                    End If
                End With

                ' Stopping here keeps the focus on the first invalid row and shows only its
                ' message.
                If Not bIsValid Then
                    Exit For
                End If
            Next

            ValidateEmail = bIsValid

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ValidateEmail = False
        End Try

    End Function
#End Region

#Region "Default Email Server settings"
    ''' <summary>
    ''' eEmailingType is looked up in EMAILING_TYPE (NumField1), and that row's ID selects the
    ''' EMAIL_SETUP row that holds it as its Code; that row's server (TextField1) is returned.
    ''' </summary>
    Public Shared Function GetDefaultEmailServer(ByVal typConnection As clsConnectionVars, Optional eEmailingType As Integer = 2) As String
        ' Starts empty, so an exception in the EMAIL_SETUP lookup returns an empty server name.
        GetDefaultEmailServer = ""

        Dim lEmailingTypeID As Long = clsParamVar.GetID(typConnection, "EMAILING_TYPE", eEmailingType, ManageParameters.ReturnTypes.NumField1, False)
        Try
            GetDefaultEmailServer = clsParamVar.GetValue(typConnection, "EMAIL_SETUP", ManageParameters.ReturnTypes.CODE, CStr(lEmailingTypeID), ManageParameters.ReturnTypes.TextField1, False, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
    End Function
#End Region

End Class
