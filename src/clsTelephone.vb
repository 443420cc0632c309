Imports CentralHandlerLibrary
Imports DBConnector
Imports ICSGrid
Imports clsSystemColourModule.clsSystemColour
Imports DBStructure.clsTelephoneVarModule.clsTelephoneVar
Imports AdvancedTextBox
Imports DBStructure.clsCreditorCommsDetailsModule.clsCreditorCommsDetails
Imports ManageParameters


''' <summary>
''' Builds the SQL for the Telephone table, reads rows into cls_Telephone and drives the tel and fax
''' grid. The shared members keep no state. The instance members need SetTableStyle to have stored
''' the grid and column indexes first.
''' </summary>
Public Class clsTelephone
    'member variables to strore the dgid grid and type of connection
    Private _grdGrid As DataGrid
    ''' <summary>
    ''' Stored by SetTableStyle and used by the grid event handlers and ValidateTelephone.
    ''' </summary>
    Private _typConnection As clsConnectionVars
    '***************************************************************
    'Date       : 05/02/2004
    'Purpose    : various member vaariables to store column index
    'Inputs     : none
    'Outputs    : none
    'Assumptions: none
    'Updates    : none
    Private _iTelephoneTypeIDColumnIndex As Integer
    ''' <summary>
    ''' Column positions within the grid's first table style, set by SetTableStyle.
    ''' </summary>
    Private _iTelephoneTypeCodeColumnIndex As Integer
    Private _iDefaultColumnIndex As Integer
    Private _iTelephoneNoColumnIndex As Integer
    '******************  Sub Functions For ALL SQL    *******************
    Public Shared Function GetSQL_Update_Telephone(ByVal typTelephone As cls_Telephone _
                                                , ByVal typConnection As clsConnectionVars) As String
        ' *******************************************************************************
        ' Returns         : String, either the SQL for the function or and error command
        '
        ' Purpose         : This function will generate the SQL statements to update
        '                   the clsTelephone.
        '
        ' Parameters      : clsTelephone  - the object to be updated.
        '                   clsConnection - The connection object to be used.
        '
        ' Functions Called: None
        '
        ' Date Written    : 05/02/2004
        ' *******************************************************************************

        Dim strSQL_Update_Telephone As String = ""    'holds sql

        Try
            With typTelephone
                strSQL_Update_Telephone = " UPDATE [Telephone] "

                strSQL_Update_Telephone = strSQL_Update_Telephone & " SET "
                strSQL_Update_Telephone = strSQL_Update_Telephone & " [TelephoneTypeID] = " & .TelephoneTypeID & ", "
                strSQL_Update_Telephone = strSQL_Update_Telephone & " [ReferenceID] = " & .ReferenceID & ", "
                strSQL_Update_Telephone = strSQL_Update_Telephone & " [ReferenceType] = " & .ReferenceType & ", "
                ' Only the text members pass through Str2SQL; the numeric members are written as
                ' their plain string form.
                strSQL_Update_Telephone = strSQL_Update_Telephone & " [TelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.TelephoneNo) & ", "
                strSQL_Update_Telephone = strSQL_Update_Telephone & " [IsDefault] = " & .IsDefault & ", "
                strSQL_Update_Telephone = strSQL_Update_Telephone & " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & " "
                strSQL_Update_Telephone = strSQL_Update_Telephone & " WHERE "
                strSQL_Update_Telephone = strSQL_Update_Telephone & " [ID] "
                strSQL_Update_Telephone = strSQL_Update_Telephone & " = "
                ' The update is keyed on ID alone. GetSQL_SaveTelephone only asks for an update
                ' when ID is greater than zero.
                strSQL_Update_Telephone = strSQL_Update_Telephone & .ID
            End With

        Catch ex As Exception
            ' On failure the caller receives an EXEC of LogCriticalError carrying this method's
            ' name instead of the update, never a partly built statement.
            strSQL_Update_Telephone = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_Telephone = strSQL_Update_Telephone

    End Function
    Public Shared Function GetSQL_Insert_Telephone(ByVal typTelephone As cls_Telephone _
                                                , ByVal typConnection As clsConnectionVars) As String
        ' *******************************************************************************
        ' Returns         : String, either the SQL for the function or and error command
        '
        ' Purpose         : This function will generate the SQL statements to insert
        '                   the clsTelephone.
        '
        ' Parameters      : clsTelephone  - the object to be updated.
        '                   clsConnection - The connection object to be used.
        '
        ' Functions Called: None
        '
        ' Date Written    : 05/02/2004
        ' *******************************************************************************

        Dim strSQL_Insert_Telephone As String = ""    'holds sql

        Try
            With typTelephone
                strSQL_Insert_Telephone = " INSERT INTO [Telephone] "
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & " ( "
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & "  [TelephoneTypeID] "
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & ", [ReferenceID] "
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & ", [ReferenceType] "
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & ", [TelephoneNo] "
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & ", [IsDefault] "
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & ", [Description] "
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & " ) "

                strSQL_Insert_Telephone = strSQL_Insert_Telephone & " VALUES "
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & " ( "
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & "  " & .TelephoneTypeID
                ' A ReferenceID of zero or less means the owning record has no ID yet. The text
                ' held in _SQL_ReferenceID is written in its place, unquoted, so it must be a
                ' valid SQL expression by itself.
                If .ReferenceID > 0 Then
                    strSQL_Insert_Telephone = strSQL_Insert_Telephone & ", " & .ReferenceID
                Else
                    strSQL_Insert_Telephone = strSQL_Insert_Telephone & ", " & ._SQL_ReferenceID
                End If
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & ", " & .ReferenceType
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & ", " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & ", " & .IsDefault
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL_Insert_Telephone = strSQL_Insert_Telephone & " ) "
            End With

        Catch ex As Exception
            ' Same failure rule as the update: the caller gets the LogCriticalError call instead
            ' of the insert.
            strSQL_Insert_Telephone = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_Telephone = strSQL_Insert_Telephone

    End Function
    Public Shared Function GetSQL_Delete_Telephone(ByVal typTelephone As cls_Telephone _
                                                 , ByVal typConnection As clsConnectionVars) As String
        ' *******************************************************************************
        ' Returns         : String, either the SQL for the function or and error command
        '
        ' Purpose         : This function will generate the SQL to delete the Telephone
        '                   of the given ID.
        '
        ' Parameters      : clsTelephone  - the object to be deleted.
        '                   clsConnection - The connection object to be used.
        '
        ' Functions Called: None
        '
        ' Date Written    : 05/02/2004
        ' *******************************************************************************

        Dim strSQL_Delete_Telephone As String = ""    'holds sql

        Try
            ' Deletes by ID only. GetSQL_SaveTelephone only asks for a delete when ID is greater
            ' than zero.
            strSQL_Delete_Telephone = " DELETE [Telephone] "
            strSQL_Delete_Telephone = strSQL_Delete_Telephone & " WHERE "
            strSQL_Delete_Telephone = strSQL_Delete_Telephone & " [ID] = " & typTelephone.ID

        Catch ex As Exception
            ' Same failure rule: the caller gets the LogCriticalError call instead of the delete.
            strSQL_Delete_Telephone = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_Telephone = strSQL_Delete_Telephone

    End Function
    Public Shared Function GetSQL_Telephone(ByVal typConnection As clsConnectionVars _
                                          , Optional ByVal sCondition As String = "") As String
        ' *******************************************************************************
        ' Returns         : String, either the SQL for the function or and error command
        '
        ' Purpose         : This function will generate the SQL statements to deliver
        '                   the specific Telephone.
        '
        ' Parameters      : clsConnection - The connection object to be used.
        '                   condition     - Get the part to construct the complete sql command
        '
        ' Functions Called: None
        '
        ' Date Written    : 05/02/2004
        ' *******************************************************************************
        '*********************************************************************************
        '
        '   Inputs    : Connection
        '
        '   Outputs   : string contains sql statement
        '
        '   Purpose   : This function is used to populate the grid using sql statement
        '
        '   Assume    : None
        '
        '**********************************************************************************
        '************ Variable declarations
        Dim strSQL_Telephone As String = ""    'holds sql
        '
        Try
            ' The select is wrapped in a derived table named Telephone so that sCondition can
            ' filter on joined columns such as TelephoneTypeCode by their alias, and on bare names
            ' like ReferenceID with no table prefix.
            strSQL_Telephone = strSQL_Telephone & "SELECT * FROM ("
            strSQL_Telephone = strSQL_Telephone & " SELECT "
            strSQL_Telephone = strSQL_Telephone & "  [Telephone].[ID] "
            strSQL_Telephone = strSQL_Telephone & ", [TelephoneTypeID], "
            ' Each generated field fragment has to end with its own comma, because the next
            ' column, ReferenceID, is added without a leading one.
            strSQL_Telephone = strSQL_Telephone & typConnection.chlHandler.GenerateMLFieldStatement("Code", "Param", "Param_ML", "TelephoneTypeCode")
            strSQL_Telephone = strSQL_Telephone & typConnection.chlHandler.GenerateMLFieldStatement("Description", "Param", "Param_ML", "TelephoneTypeDesc")

            strSQL_Telephone = strSQL_Telephone & " [ReferenceID] "
            strSQL_Telephone = strSQL_Telephone & ", [ReferenceType] "
            strSQL_Telephone = strSQL_Telephone & ", [TelephoneNo] "
            strSQL_Telephone = strSQL_Telephone & ", [IsDefault] "
            strSQL_Telephone = strSQL_Telephone & ", [Telephone].[Description] "
            strSQL_Telephone = strSQL_Telephone & " FROM [Telephone] "
            strSQL_Telephone = strSQL_Telephone & " LEFT JOIN [Param] ON [Param].[ID] = [Telephone].[TelephoneTypeID] "
            strSQL_Telephone = strSQL_Telephone & " LEFT JOIN [Param_ML] ON [Param_ML].[ParamID] = [Param].[ID] "
            ' The language filter sits in the join rather than in a WHERE, so numbers whose type
            ' has no text for the current language still come back, with an empty code and
            ' description.
            strSQL_Telephone = strSQL_Telephone & " AND Param_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID

            strSQL_Telephone = strSQL_Telephone & " ) AS Telephone "
            ' sCondition is appended as written after the alias, so it must be empty or begin with
            ' its own WHERE or ORDER BY keyword.
            strSQL_Telephone = strSQL_Telephone & sCondition

        Catch ex As Exception
            ' Same failure rule: the caller gets the LogCriticalError call instead of the select.
            strSQL_Telephone = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        '
        GetSQL_Telephone = strSQL_Telephone
        '
    End Function
    Public Shared Function Populate_Telephone(ByVal typConnection As clsConnectionVars _
                                            , ByVal dstDataset As DataSet _
                                            , Optional ByVal lRow As Long = 0) As cls_Telephone
        ' *******************************************************************************
        ' Returns         : cls_Telephone, the specified class of telephones requested
        '
        ' Purpose         : This function will populate the specific Telephone
        '                   from the given dataset.
        '
        ' Parameters      : clsConnection - The connection object to be used.
        '                   dstDataset    - the dataset to be populated from
        '                   lRow          - Index of row in DS to be population from(normally 0)
        '
        ' Functions Called: None
        '
        ' Date Written    : 05/02/2004
        ' *******************************************************************************

        '************ Variable declarations
        Dim result As New cls_Telephone               'holds the populated telephone
        Dim tempRow As DataRow                        'used to browse through result dataset and populate
        Try
            With typConnection.dbcConnector
                ' DatasetIsEmpty has three outcomes. When it reports no rows, nothing is copied
                ' and a blank cls_Telephone is returned, never Nothing. lRow must be a valid row
                ' index; otherwise the error is caught and the blank object is returned.
                Select Case .DatasetIsEmpty(dstDataset)
                    Case TrueFalseErrorType.Error 'error encountered
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        'no more processing
                    Case TrueFalseErrorType.False 'there are records
                        '
                        tempRow = dstDataset.Tables(0).Rows(lRow)
                        '************ transfer data from temprow to general type
                        result.ID = tempRow.Item("ID")
                        result.TelephoneTypeID = tempRow.Item("TelephoneTypeID")
                        result.ReferenceID = tempRow.Item("ReferenceID")
                        result.ReferenceType = tempRow.Item("ReferenceType")
                        ' The text fields go through ToString, so a DBNull becomes an empty
                        ' string.
                        result.TelephoneNo = tempRow.Item("TelephoneNo").ToString
                        result.IsDefault = tempRow.Item("IsDefault")
                        result.Description = tempRow.Item("Description").ToString
                        '*  --Populate additional fields
                        result._TelephoneTypeCode = tempRow.Item("TelephoneTypeCode").ToString
                        ' TelephoneTypeCode, read above, must exist in the dataset. The
                        ' description column is optional and is read only if present.
                        If dstDataset.Tables(0).Columns.Contains("TelephoneTypeDesc") Then
                            result._TelephoneTypeDesc = tempRow.Item("TelephoneTypeDesc").ToString
                        End If
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        '************ return result
        Populate_Telephone = result

    End Function
    Public Function Populate_Telephone(ByVal grdDataGrid As DataGrid _
                                     , ByRef typTelephone() As cls_Telephone _
                                     , ByVal typConnection As clsConnectionVars) As Boolean
        ' *******************************************************************************
        ' Returns         : Boolean, whether list of telephones no is populated and validation is fine
        '
        ' Purpose         : This function will populate the list of telephones from the grid
        '                   and validate it.
        '
        ' Parameters      : grdDataGrid   - the grid to be populated from
        '                   typTelephone  - the list of telephones to be populated
        '                   clsConnection - The connection object to be used.
        '
        ' Functions Called: None
        '
        ' Date Written    : 05/02/2004
        ' *******************************************************************************

        Dim iCount As Integer
        Dim dsTempNo As DataSet
        Try
            ' Starts from a zero-length array, so an empty grid yields an empty array, not
            ' Nothing, and validation then passes with nothing to check.
            ReDim typTelephone(-1)
            dsTempNo = grdDataGrid.DataSource
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTempNo)
                Case TrueFalseErrorType.False
                    For iCount = 0 To dsTempNo.Tables(0).Rows.Count - 1 Step 1
                        With dsTempNo.Tables(0).Rows(iCount)
                            ReDim Preserve typTelephone(iCount)
                            If .RowState = DataRowState.Deleted Then
                                typTelephone(iCount) = New cls_Telephone
                                typTelephone(iCount).ID = CLng(.Item("ID", DataRowVersion.Original))
                                typTelephone(iCount)._IsDeleted = True
                                Continue For
                            End If
                            ' Each grid row is read through the dataset-row overload, so the
                            ' grid's dataset must carry a TelephoneTypeCode column.
                            typTelephone(iCount) = Populate_Telephone(typConnection, dsTempNo, iCount)
                            ' A row with no type and a blank number is taken as a blank grid line
                            ' and flagged deleted. Validation then skips it, and saving either
                            ' deletes it, when it already has an ID, or writes nothing.
                            If (.Item("TelephoneTypeID") = 0) And (.Item("TelephoneNo").ToString.Trim = "") Then
                                typTelephone(iCount)._IsDeleted = True
                            End If
                        End With
                    Next iCount
            End Select
            ' Validation runs even when the dataset check reports no rows or an error.
            Populate_Telephone = ValidateTelephone(typTelephone, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Populate_Telephone = False
        End Try
    End Function
    Public Function ValidateTelephone(ByVal typTelephone() As cls_Telephone _
                                       , ByVal typConnection As clsConnectionVars) As Boolean

        Dim iCount As Integer
        Dim bContinue As Boolean
        Dim strText As String = ""
        Dim strTelephoneTypeCodeCaption As String = ""
        Dim strTelephoneNoCaption As String = ""
        Dim bIsTelephone As Boolean
        Dim bDefaultTelephoneFound, bDefaultFaxFound As Boolean

        Try
            bContinue = True
            ' Needs SetTableStyle to have run on this instance, because _grdGrid and the column
            ' indexes are only set there.
            With _grdGrid.TableStyles(0).GridColumnStyles
                strTelephoneTypeCodeCaption = .Item(_iTelephoneTypeCodeColumnIndex).HeaderText
                strText = .Item(_iDefaultColumnIndex).HeaderText
                strTelephoneNoCaption = .Item(_iTelephoneNoColumnIndex).HeaderText
            End With
            ' Checks stop at the first failing row. The message names the relevant column header,
            ' and for the first three checks the offending cell is focused.
            For iCount = 0 To typTelephone.Length - 1
                With typTelephone(iCount)
                    ' Deleted rows are skipped. A type code that was typed but never resolved
                    ' leaves TelephoneTypeID at 0, because colType_ValueChanged clears the ID
                    ' whenever the code does not match exactly one type.
                    If ._IsDeleted = False Then
                        'check for code when id is 0
                        If ._TelephoneTypeCode.Length > 0 And .TelephoneTypeID = 0 Then
                            typConnection.chlHandler.MLMsg_Handler("Telephone_2", MsgBoxStyle.Exclamation, New String() {strTelephoneTypeCodeCaption})
                            bContinue = False
                            _grdGrid.Focus()
                            _grdGrid.CurrentCell = New DataGridCell(iCount, _iTelephoneTypeCodeColumnIndex)
                        End If
                        'make sure the phone type exists
                        If bContinue Then
                            If .TelephoneTypeID = 0 Then
                                typConnection.chlHandler.MLMsg_Handler("Telephone_3", MsgBoxStyle.Exclamation, New String() {strTelephoneTypeCodeCaption})
                                _grdGrid.Focus()
                                _grdGrid.CurrentCell = New DataGridCell(iCount, _iTelephoneTypeCodeColumnIndex)
                                bContinue = False
                            End If
                        End If
                        'valdiate the telephone number
                        If bContinue Then
                            If .TelephoneNo.Length = 0 Then
                                typConnection.chlHandler.MLMsg_Handler("stdEmptyInvalid", MsgBoxStyle.Exclamation, New String() {strTelephoneNoCaption})
                                _grdGrid.Focus()
                                _grdGrid.CurrentCell = New DataGridCell(iCount, _iTelephoneNoColumnIndex)
                                bContinue = False
                            End If
                        End If
                        If bContinue Then
                            ' Rows whose type has FlagField1 = 1 are counted in one default group
                            ' and all other types in the other. A second default in the same group
                            ' fails with Telephone_4 or Telephone_1 respectively, and unlike the
                            ' checks above it does not move the current cell.
                            If typConnection.prmParameters.GetParamClass("TELEPHONE_TYPE", .TelephoneTypeID).FlagField1 = 1 Then
                                bIsTelephone = True
                            Else
                                bIsTelephone = False
                            End If
                            ' Any non-zero IsDefault counts as a default. Rows that failed an
                            ' earlier check never reach this count.
                            If .IsDefault <> 0 Then
                                If Not bIsTelephone Then
                                    If bDefaultTelephoneFound = True Then
                                        typConnection.chlHandler.MLMsg_Handler("Telephone_1", MsgBoxStyle.Exclamation)
                                        bContinue = False

                                    Else
                                        bDefaultTelephoneFound = True

                                    End If
                                Else
                                    If bDefaultFaxFound = True Then
                                        typConnection.chlHandler.MLMsg_Handler("Telephone_4", MsgBoxStyle.Exclamation)
                                        bContinue = False
                                    Else
                                        bDefaultFaxFound = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End With
                If Not bContinue Then
                    Exit For
                End If
            Next iCount
            ValidateTelephone = bContinue
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ValidateTelephone = False
        End Try

    End Function
    Public Shared Function Populate_Telephone(ByVal typConnection As clsConnectionVars _
                                             , ByVal eReferenceType As ReferenceType _
                                             , ByVal lReferenceID As Long) As cls_Telephone()
        ' *******************************************************************************
        ' Returns         : Telephone object, whether list of telephones no is populated and validation is fine
        '
        ' Purpose         : This function will populate a list of telephone object from database.
        '
        ' Parameters      : typConnection - Connection object
        '                   eReferenceType - Reference Type to search for
        '                   lReferenceID - Reference ID to search for
        '
        ' Functions Called: None
        '
        ' Date Written    : 05/02/2015
        ' *******************************************************************************

        Dim lCount As Long 'record count
        Dim dsTelephone As DataSet ' data set to hold the queried data

        ' Starts empty, so the caller receives a zero-length array, never Nothing, when there are
        ' no rows.
        Dim typReturnArray(-1) As cls_Telephone ' class array to hold the telephone object

        Try
            ' Populate the telephone dataset according to reference type and referenceid
            dsTelephone = GetTelephone(typConnection, eReferenceType, lReferenceID)

            With typConnection.dbcConnector
                Select Case .DatasetIsEmpty(dsTelephone)
                    Case TrueFalseErrorType.False 'there are records
                        ' redim the length of return array
                        ' for each record in dataset create telephone object
                        ' populate the return array with telephone object
                        For lCount = 0 To dsTelephone.Tables(0).Rows.Count - 1 Step 1
                            ' redim the return array's length
                            ReDim Preserve typReturnArray(lCount)
                            ' create the telephone object for current row in dataset
                            typReturnArray(lCount) = Populate_Telephone(typConnection, dsTelephone, lCount)
                        Next lCount

                End Select
            End With                ' dbconnector

            ' Prepare for the return object
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Populate_Telephone = typReturnArray
    End Function
    Private Shared Function GetTelephoneType(ByVal typConnection As clsConnectionVars) As DataView
        '********************************************************************
        '
        'purpose:   return the telephone type dataview - does parameter call
        '           and test if anything is returned
        'inputs:    connection
        'returns:   dataview
        'assumes:   none
        '
        '
        'Please note that the rule to use this function is very, VERY strict.
        'This is no longer an AP function, so if the name being used here is
        'different then DO NOT ATTEMPT to change this function.
        'ALWAYS pass the parameter name to create a new function such as
        'GetTitleReference
        '
        'Title Reference is such an example. It is included within this function.
        '
        '
        'Usage:     Under the pupulate titles
        '
        '
        'Change control
        'NOTE: All comments must include the initials of the person making the
        'change and the date of the change
        'DATE       COMMENT
        '11-Feb-05  Added header. Also, added to this function a temporary UseFrozen=TRUE
        '       so that all GetParam calls will use the frozen param dataset rather than
        '       going to the database and keeping the connection open for all the parameters
        '       UseFrozen parameter needs to be fixed at a later date. All GetParam calls need fixed
        '**********************************************************************

        Dim dvwParams As DataView = Nothing

        Try
            dvwParams = typConnection.prmParameters.GetParamDataView("TELEPHONE_TYPE", True, False)
            ' Always hands back a DataView, an empty one when the parameter lookup returns
            ' Nothing, so a combo bound to it never gets Nothing.
            If IsNothing(dvwParams) Then
                'don't think we need this msbox, already done in paramStuff
                dvwParams = New DataView
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        Finally
            GetTelephoneType = dvwParams
        End Try

    End Function
    Private Shared Function GetTelephoneTypeColumn(ByVal typConnection As clsConnectionVars) As DataGridComboBoxColumn

        Dim result As New DataGridComboBoxColumn
        Try
            With result.ComboBox
                .DataSource = GetTelephoneType(typConnection)
                .DisplayMember = "Description"
                .ValueMember = "ID"
                .DropDownStyle = ComboBoxStyle.DropDownList
                .Refresh()
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetTelephoneTypeColumn = result

    End Function
    Public Sub SetTableStyle(ByRef grdGrid As DataGrid, ByVal typConnection As clsConnectionVars)
        '******************************************************************** 
        '
        'purpose:   set up the table style for table that lists the tel and fax numbers 
        'inputs:    ref to tel/fax grid, connection
        'returns:   none
        'assumes:   none
        '
        '***********************************************************************

        Dim colTelephoneTypeID As DataGridTextBoxColumn
        Dim colTelephoneTypeCode As DataGridTextColumn
        Dim colDescription As DataGridTextBoxColumn
        Dim colTelephoneNo As DataGridTextBoxColumn
        Dim chkIsDefault As DataGridBoolCol
        Dim tsTableStyle As DataGridTableStyle

        ' The guard exits before _grdGrid, _typConnection and the column indexes are stored. Only
        ' the instance that styles the grid first can therefore validate it and handle its events.
        Try
            'prevent setup more than once
            If grdGrid.TableStyles.Count > 0 Then Exit Sub
            _grdGrid = grdGrid
            _typConnection = typConnection
            tsTableStyle = New DataGridTableStyle
            colTelephoneTypeID = New DataGridTextBoxColumn
            colTelephoneTypeCode = New DataGridTextColumn
            colDescription = New DataGridTextBoxColumn
            colTelephoneNo = New DataGridTextBoxColumn
            chkIsDefault = New DataGridBoolCol
            ' Width 0 hides the type ID column, which still holds the ID that the code column
            ' resolves to.
            gcmlFunction.SetGridCol(colTelephoneTypeID, "TelephoneTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colTelephoneTypeCode, "TelephoneTypeCode", "Type", 70, HorizontalAlignment.Left, "", 1)

            'fix the Delphi code whichsets glgBRows  //??
            colTelephoneTypeCode.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)

            gcmlFunction.SetGridCol(colDescription, "Description", "Description", 90, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(colTelephoneNo, "TelephoneNo", "Telephone", 100, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(chkIsDefault, "IsDefault", "Default", 40, HorizontalAlignment.Left, "", 1)
            With tsTableStyle
                ' Must match the DataTable name. InitialiseDataset creates "Table", SetGrid binds
                ' DataMember "Table", and a DataAdapter fill names its first table "Table".
                .MappingName = "Table"
                .RowHeadersVisible = False
                .AllowSorting = True
                With .GridColumnStyles
                    .Add(colTelephoneTypeID)
                    .Add(colTelephoneTypeCode)
                    .Add(colDescription)
                    .Add(colTelephoneNo)
                    .Add(chkIsDefault)
                End With
            End With
            grdGrid.TableStyles.Add(tsTableStyle)
            'get column index for some columns
            With grdGrid.TableStyles(0).GridColumnStyles
                ' Indexes are looked up by mapping name after the styles are added, so reordering
                ' the Add calls keeps them correct.
                _iTelephoneTypeIDColumnIndex = .IndexOf(.Item("TelephoneTypeID"))
                _iTelephoneTypeCodeColumnIndex = .IndexOf(.Item("TelephoneTypeCode"))
                _iDefaultColumnIndex = .IndexOf(.Item("IsDefault"))
                _iTelephoneNoColumnIndex = .IndexOf(.Item("TelephoneNo"))
            End With
            ' These handlers run on this instance and use the _grdGrid, _typConnection and column
            ' indexes stored above.
            With colTelephoneTypeCode
                AddHandler .TextBox.KeyDown, AddressOf colType_Keydown
                AddHandler .ValueChanged, AddressOf colType_ValueChanged
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Private Shared Function InitialiseDataset() As DataSet
        '******************************************************************** 
        '
        'purpose:   create an empty telephone dataset
        'inputs:    none
        'returns:   obj
        'assumes:   none
        '
        '***********************************************************************
        '************ Variable declarations
        Dim result As New DataSet         'holds the empty dataset
        '************ Define dataset achema
        With result
            ' An empty dataset with the telephone query's columns, used when the telephone query
            ' fails.
            .Tables.Add(New DataTable("Table"))
            With .Tables(0).Columns
                .Add(New DataColumn("ID", GetType(Long)))
                .Add(New DataColumn("TelephoneTypeID", GetType(Long)))
                .Add(New DataColumn("TelephoneTypeCode", GetType(String)))
                .Add(New DataColumn("ReferenceID", GetType(Long)))
                .Add(New DataColumn("ReferenceType", GetType(Long)))
                .Add(New DataColumn("TelephoneNo", GetType(String)))
                .Add(New DataColumn("IsDefault", GetType(Integer)))
                .Add(New DataColumn("Description", GetType(String)))
            End With
        End With
        Return result
    End Function
    Public Shared Function GetTelephone(ByVal typConnection As clsConnectionVars _
                                      , ByVal eReferenceType As ReferenceType _
                                      , ByVal lReferenceID As Long) As DataSet
        '******************************************************************** 
        '
        'purpose:   return a dataset of telephone records.
        'inputs:    connection(ref type and ref id)
        'returns:   obj
        'assumes:   none
        '
        '***********************************************************************
        '************ Variable declarations
        Dim result As New DataSet   'holds dataset created by sql statement
        Try
            With typConnection.dbcConnector
                Dim sql, condition As String
                sql = ""
                condition = ""
                'build condition
                condition = " WHERE "
                ' Both values are numeric and concatenated directly. The ReferenceType enum is
                ' written as its underlying number.
                condition = condition & " [ReferenceID] = " & lReferenceID
                condition = condition & " AND "
                condition = condition & " [ReferenceType] = " & eReferenceType
                sql = GetSQL_Telephone(typConnection, condition)
                result = .GetDataSet(sql)
                Select Case .DatasetIsEmpty(result)
                    Case TrueFalseErrorType.Error 'error encountered
                        ' On a query error, the empty schema replaces the result so the grid still
                        ' has a "Table" to bind. An empty but successful result is kept as
                        ' returned.
                        result = InitialiseDataset()
                End Select
                gcmlFunction.SetDefault(result, "")
            End With
            '************ return result
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetTelephone = result
    End Function

    Public Shared Function GetTelephoneByType(ByVal typConnection As clsConnectionVars _
                                              , ByVal eReferenceType As ReferenceType _
                                              , ByVal lReferenceID As Long _
                                              , ByVal lTypeID As Long) As List(Of cls_Telephone)
        '******************************************************************** 
        'purpose:   return a list of telephone record for the particular type.
        'inputs:    connection(ref type and ref id and type id)
        'returns:   obj
        'assumes:   none
        '***********************************************************************

        '************ Variable declarations
        Dim dsTelephone As DataSet   'holds dataset created by sql statement
        ' A list to the list of telephone object
        Dim lstTelephone As Collections.Generic.List(Of cls_Telephone)
        lstTelephone = New List(Of cls_Telephone)

        Dim lCounter As Long 'looping counter

        'The SQL to get the dataset
        Dim strSQL As String = ""
        ' Condition
        Dim strCondition As String = ""

        Try
            With typConnection.dbcConnector

                ' BUild the condition section for filtering the telephone records
                strCondition = " WHERE "
                strCondition = strCondition & " [ReferenceID] = " & lReferenceID
                strCondition = strCondition & " AND [ReferenceType] = " & eReferenceType
                strCondition = strCondition & " AND TelephoneTypeID = " & lTypeID

                ' Prepare the SQL to extract data
                strSQL = GetSQL_Telephone(typConnection, strCondition)
                ' get dataset from database
                dsTelephone = .GetDataSet(strSQL)

                ' Check the dataset, if error exist report error
                Select Case .DatasetIsEmpty(dsTelephone)
                    Case TrueFalseErrorType.Error 'error encountered
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                    ' Case Else covers both a non-empty and an empty result. An empty one loops
                    ' zero times. On a query error the list also comes back empty.
                    Case Else
                        ' set default values
                        gcmlFunction.SetDefault(dsTelephone, "")
                        ' loop through the dataset and build the list of telephone object
                        For lCounter = 0 To dsTelephone.Tables(0).Rows.Count - 1
                            ' Add the telephone  object into the list
                            lstTelephone.Add(Populate_Telephone(typConnection, dsTelephone, lCounter))
                        Next lCounter
                End Select

            End With
            '************ return result
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstTelephone

    End Function

    Public Shared Function GetDefaultPhoneFax(ByVal typPhoneFax() As cls_Telephone _
                                            , ByVal eType As TelephoneType _
                                            , ByVal typConnection As clsConnectionVars) As String
        '******************************************************************** 
        '
        'purpose:   return the default tel or fax number from the list of
        '           tel and fax numbers supplied
        'inputs:    list of tel/fax numbers, type, connection
        'returns:   string
        'assumes:   none
        '
        '***********************************************************************
        '************ Variable declarations
        Dim result As String     'holds the default number
        Dim lFaxTypeID As Long
        Dim i As Integer

        result = ""
        Try
            lFaxTypeID = Val(clsTelephoneVar.GetValue(eType, typConnection, ManageParameters.ReturnTypes.ID))
            For i = 0 To typPhoneFax.Length - 1
                With typPhoneFax(i)
                    ' The fax type ID is the ID of the type's row, and Val turns a
                    ' non-numeric value into 0. For Fax, only a default whose type equals that ID
                    ' qualifies. For any other type, the first default row whose type is not a
                    ' fax type is returned. Returns "" when nothing matches.
                    If .IsDefault <> 0 Then
                        'return the default telephone number
                        If eType = TelephoneType.Fax Then
                            'return default fax
                            If .TelephoneTypeID <> lFaxTypeID Then
                                'ignore continue search
                            Else
                                result = .TelephoneNo
                                Exit For
                            End If
                        ElseIf clsTelephoneVar.GetEnumValue(.TelephoneTypeID, typConnection) <> TelephoneType.Fax Then
                            result = .TelephoneNo
                            Exit For
                        End If
                    End If
                End With
            Next i
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetDefaultPhoneFax = result

    End Function
    Friend Shared Function GetDefaultPhoneNoOrFaxNo(ByVal eReferenceType As ReferenceType, ByVal lReferenceID As Long, ByVal eTelephoneType As TelephoneType, ByVal typConnection As clsConnectionVars) As String

        '******************************************************************** 
        '
        'purpose:   return the default tel or fax number for the reference type and reference ID
        'inputs:    eReferenceType, lReferenceID, eTelephoneType, connection
        'returns:   string
        'assumes:   none
        '
        '***********************************************************************
        '************ Variable declarations
        Dim strSQL As String = "" 'sql 
        Dim rdsData As DataSet

        Dim result As String = ""

        Try

            'this part of provide a function to get the telephone number based on Type Code
            '---begin---
            strSQL = "SELECT TOP 1 T.TelephoneNo FROM Telephone T"

            strSQL = strSQL & " INNER JOIN [Param] As [Type] ON "
            strSQL = strSQL & " ("
            strSQL = strSQL & "   T.TelephoneTypeID = Type.ID "
            strSQL = strSQL & "   AND Type.Active = " & 1
            ' The type's FlagField1 is compared with the numeric value of eTelephoneType, so the
            ' enum values must equal the FlagField1 values. Inactive types are excluded.
            strSQL = strSQL & "   AND Type.FlagField1 = " & Val(eTelephoneType)
            ' With an inner join, this condition filters the same way it would in the WHERE
            ' clause.
            strSQL = strSQL & "   AND T.ReferenceType = " & eReferenceType
            strSQL = strSQL & " )"


            strSQL = strSQL & " WHERE T.ReferenceID = " & lReferenceID

            ' TOP 1 with IsDefault descending returns the default number when one exists, and
            ' otherwise some other number of that kind. Among equal IsDefault values, SQL Server
            ' gives no fixed order.
            strSQL = strSQL & " ORDER BY IsDefault DESC"

            With typConnection.dbcConnector
                rdsData = .GetDataSet(strSQL)
                Select Case .DatasetIsEmpty(rdsData)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        'no more processing
                    Case TrueFalseErrorType.False
                        result = rdsData.Tables(0).Rows(0).Item("TelephoneNo").ToString
                End Select
            End With
            '---end---

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return result

    End Function
    Public Shared Sub SetGrid(ByRef grdTelephone As StdGrid _
                            , ByVal eReferenceType As ReferenceType _
                            , ByVal lReferenceID As Long _
                            , ByVal typConnection As clsConnectionVars)
        '******************************************************************** 
        '
        'purpose:   populate the grid the telephones for given ref type and ref id
        'inputs:    grid, ref type/id, connection
        'returns:   none
        'assumes:   none
        '
        '***********************************************************************

        Try
            With grdTelephone
                .DataSource = GetTelephone(typConnection, eReferenceType, lReferenceID)
                ' DataMember must match the table style's MappingName "Table".
                .DataMember = "Table"
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Public Shared Function GetSQL_SaveTelephone(ByVal typTelephone As cls_Telephone _
                                              , ByVal typConnection As clsConnectionVars) As String
        '******************************************************************** 
        '
        'purpose:   Return either the insert, update or delete string 
        'inputs:    telephone object, connection
        'returns:   string - sql
        'assumes:   none
        '
        '***********************************************************************
        '************ Variable declarations
        Dim result As String         'holds sql

        result = ""
        Try
            With typTelephone
                ' Deleted with ID > 0 gives a delete, and deleted with no saved ID gives an empty
                ' string. Not deleted with ID > 0 gives an update, and anything else an insert.
                ' Callers must accept an empty result.
                If ._IsDeleted Then
                    'do delete
                    If .ID > 0 Then
                        result = result & GetSQL_Delete_Telephone(typTelephone, typConnection)
                    End If
                Else
                    If .ID > 0 Then
                        result = result & GetSQL_Update_Telephone(typTelephone, typConnection)
                    Else
                        result = result & GetSQL_Insert_Telephone(typTelephone, typConnection)
                    End If
                End If
            End With
        Catch ex As Exception
            ' A failure here, or a LogCriticalError string from the builders above, is what the
            ' caller executes.
            result = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_SaveTelephone = result

    End Function
    '******************  Sub Functions for gui flexcom   *******************
    Private Sub colType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        '******************************************************************** 
        '
        'purpose:   Allow browse on codes
        'inputs:    sender, keyeventargs
        'returns:   
        'assumes:   none
        '
        '***********************************************************************
        Dim typColumn As DataGridTextColumn
        Dim lTemp As Long
        Try
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                ' BrowseParameter fills the code text box and puts the chosen ID in lTemp. lTemp
                ' stays 0 when nothing is picked, and the row is then left unchanged.
                typColumn = _grdGrid.TableStyles(0).GridColumnStyles.Item(_iTelephoneTypeCodeColumnIndex)

                ' browse the parameters for the given type
                _typConnection.prmParameters.BrowseParameter("TELEPHONE_TYPE", typColumn.TextBox, Nothing, lTemp, "", Nothing)

                'check if any record is returned
                If lTemp > 0 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeIDColumnIndex) = lTemp
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeCodeColumnIndex) = typColumn.TextBox.Text
                    'lastvalue must match code, or get firstvalueholder problem in grid
                    typColumn.LastValue = typColumn.TextBox.Text
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
    Private Sub colType_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        '******************************************************************** 
        '
        'purpose:   When type code has valued changed, validate and search for
        '           id value
        'inputs:    sender, eventargs
        'returns:   none
        'assumes:   none
        '
        '***********************************************************************
        Dim strValue As String       'holds code
        Dim lID As Long              'holds ID number

        Try
            strValue = ""
            ' The ID is cleared first, so a blank code, an unknown code or one matching several
            ' types leaves the row with ID 0, which ValidateTelephone then reports.
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeIDColumnIndex) = 0
            strValue = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeCodeColumnIndex).ToString
            If strValue.Trim <> "" Then
                ' Only a single exact match is accepted. The cell is then rewritten with the code
                ' as stored in the parameter table.
                If _typConnection.prmParameters.SearchParamID("TELEPHONE_TYPE", ManageParameters.SearchParam_Types.Code, strValue, lID, Nothing) = ManageParameters.RecordsFound.One Then
                    Dim objTitleParam As ManageParameters.cls_Param
                    objTitleParam = _typConnection.prmParameters.GetParamClass("TELEPHONE_TYPE", lID)
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeIDColumnIndex) = lID
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeCodeColumnIndex) = objTitleParam.Code
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    '''   This function populates a telephone or fax numbers into a comboBox. 
    ''' </summary>
    ''' <param name="typTelephoneArray">The array of telephone objects</param>
    ''' <param name="cmbComboBox">The ComboBox into which we are populating</param>
    ''' <param name="typConnection">The clsConnection object used to connect to the database</param>
    ''' <returns>
    '''    True - if populating the Cbo completed without errors.
    ''' </returns>
    ''' <remarks>
    '''     This ComboBox is used for reference types other than DirectEmployee.
    ''' </remarks>
    Public Shared Function PopulateTelephoneToComboBox(
            ByRef typTelephoneArray() As cls_Telephone,
            ByRef cmbComboBox As StdComboBox,
            ByVal typConnection As clsConnectionVars,
            Optional ByVal bIsTelephone As Boolean = True
            ) As Boolean


        Dim iIndex As Integer
        Dim typTelephone As cls_Telephone
        Dim objParam As ManageParameters.cls_Param

        PopulateTelephoneToComboBox = False

        Try

            ' Returns False when the combo box is Nothing, or after clearing it when the array is
            ' Nothing.
            If cmbComboBox Is Nothing Then
                Exit Function
            End If

            With cmbComboBox
                .Text = ""
                .Items.Clear()

                If typTelephoneArray Is Nothing Then
                    Exit Function
                End If

                .Items.Clear()

                ' UBound of a zero-length array is -1, so an empty array adds nothing and still
                ' returns True.
                For iIndex = 0 To UBound(typTelephoneArray)

                    typTelephone = typTelephoneArray(iIndex)

                    objParam = typConnection.prmParameters.GetParamClass("TELEPHONE_TYPE", typTelephone.TelephoneTypeID)

                    If bIsTelephone Then
                        ' bIsTelephone True keeps types with FlagField1 = 0 and False keeps the
                        ' rest, matching PopulateTelephoneComboBox, where FlagField1 = 1 selects
                        ' fax.
                        If objParam.FlagField1 = 0 Then
                            .Items.Add(typTelephone.TelephoneNo)
                        End If
                    Else
                        If objParam.FlagField1 <> 0 Then
                            .Items.Add(typTelephone.TelephoneNo)
                        End If
                    End If

                    ' Text is set for every row with IsDefault = 1 whose number passed the
                    ' filter, and the last such row wins.
                    If typTelephone.IsDefault = 1 AndAlso (objParam.FlagField1 = 0) = bIsTelephone Then .Text = typTelephone.TelephoneNo

                Next

            End With

            PopulateTelephoneToComboBox = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name,
                                            ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' No return type is declared, so it returns Object: the combo box when a creditor's preferred
    ''' number is selected, otherwise Nothing.
    ''' </summary>
    Public Shared Function PopulateTelephoneComboBox(ByVal cmbComboBox As StdComboBox _
                                                    , ByVal clsTelephoneNumbers() As cls_Telephone _
                                                    , ByVal bIsFax As Boolean _
                                                    , ByVal iExportMailTypeID As Integer _
                                                    , ByVal iReferenceType As Integer _
                                                    , ByVal lTypID As Long _
                                                    , ByVal typConnection As clsConnectionVars)
        '********************************************************************
        Dim lMailTypeID As Long
        Dim sqlTypes As List(Of Integer)
        Dim lstTelephones As List(Of cls_Telephone)
        Dim dsParamTypes As DataSet
        Dim objRow As DataRow
        Dim objFoundTelephone As cls_Telephone
        Dim dsCreditorCommsDetails As DataSet
        Dim dcrCreditorCommsDetails As DataRow

        Try
            If clsTelephoneNumbers Is Nothing Then
                cmbComboBox.DataSource = Nothing
                Exit Function
            End If

            ' Looks up the mailing type by ID. The result is compared with ExportMailingTypeID on
            ' each creditor comms row below.
            lMailTypeID = typConnection.prmParameters.GetParamID("EXPORT_MAILING_TYPE", ManageParameters.SearchParam_Types.NumField1, iExportMailTypeID, ManageParameters.SearchParam_SortByTypes.ID)
            lstTelephones = New List(Of cls_Telephone)

            sqlTypes = New List(Of Integer)

            ' FlagField1 = 1 marks fax types and 0 telephone types.
            If bIsFax = True Then
                dsParamTypes = typConnection.prmParameters.GetParamDataset("TELEPHONE_TYPE", True, False, "FlagField1 = 1")
            Else
                dsParamTypes = typConnection.prmParameters.GetParamDataset("TELEPHONE_TYPE", True, False, "FlagField1 = 0")
            End If

            For Each objRow In dsParamTypes.Tables(0).Rows
                sqlTypes.Add(CInt(objRow("ID")))
            Next

            ' Keeps only numbers of the given reference type whose type is in the requested kind.
            lstTelephones = clsTelephoneNumbers.Where(Function(value As cls_Telephone) (value.ReferenceType = iReferenceType) And sqlTypes.Any(Function(id As Integer) id = value.TelephoneTypeID)).ToList

            With cmbComboBox

                ' Selection order: for a creditor, the number whose type the creditor's comms row
                ' names for this mailing type. Otherwise the default of this reference type,
                ' otherwise no selection.
                Select Case iReferenceType

                    Case ReferenceType.CREDITOR
                        dsCreditorCommsDetails = clsCreditorCommsDetails.GetCreditorCommsDetails_Dataset(lTypID, typConnection)

                        For Each dcrCreditorCommsDetails In dsCreditorCommsDetails.Tables(0).Rows
                            If dcrCreditorCommsDetails("ExportMailingTypeID") = lMailTypeID Then
                                If bIsFax Then
                                    ' The first matching comms row that has a number of its named
                                    ' type wins and ends the function.
                                    objFoundTelephone = lstTelephones.Find(Function(value As cls_Telephone) value.TelephoneTypeID = dcrCreditorCommsDetails("FaxTypeID"))
                                Else
                                    objFoundTelephone = lstTelephones.Find(Function(value As cls_Telephone) value.TelephoneTypeID = dcrCreditorCommsDetails("TelephoneTypeID"))
                                End If

                                If Not objFoundTelephone Is Nothing Then
                                    .DataSource = lstTelephones
                                    ' TelephoneAndDesc is the cls_Telephone member shown as each
                                    ' item's text.
                                    .DisplayMember = "TelephoneAndDesc"
                                    .SelectedItem = objFoundTelephone
                                    Return cmbComboBox
                                End If
                            End If
                        Next
                    Case Else

                End Select

                If lstTelephones.Count > 0 Then
                    .DataSource = lstTelephones
                    .DisplayMember = "TelephoneAndDesc"

                    objFoundTelephone = lstTelephones.Find(Function(value As cls_Telephone) (value.IsDefault = 1) And (value.ReferenceType = iReferenceType))
                    If objFoundTelephone Is Nothing Then
                        ' With no default, the list stays bound but the shown text is cleared.
                        .Text = ""
                    Else
                        .SelectedItem = objFoundTelephone
                    End If

                Else
                    ' When nothing qualifies, the combo is unbound rather than left showing an
                    ' earlier list.
                    .DataSource = Nothing
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function GetDefaultTelephoneFax(ByVal iReferenceType As Integer, ByVal lTypeID As Long, ByVal iExportMailTypeID As Integer, ByVal bIsFax As Boolean, ByVal typConnection As clsConnectionVars) As cls_Telephone

        ' The result starts as an empty cls_Telephone, so callers get that rather than Nothing
        ' when nothing qualifies or an error occurs.
        GetDefaultTelephoneFax = New cls_Telephone

        Dim clsTelephoneNumbers() As cls_Telephone
        Dim lMailMethod As Long
        Dim sqlTypes As List(Of Integer)
        Dim lstTelephones As List(Of cls_Telephone)
        Dim dsParamTypes As DataSet
        Dim objRow As DataRow
        Dim objFoundTelephone As cls_Telephone
        Dim dsCreditorCommsDetails As DataSet
        Dim dcrCreditorCommsDetails As DataRow

        Try
            ' lTypeID serves as the reference ID here and as the creditor ID for the comms lookup
            ' below.
            clsTelephoneNumbers = Populate_Telephone(typConnection, iReferenceType, lTypeID)

            If clsTelephoneNumbers Is Nothing Then
                Exit Function
            End If

            lMailMethod = typConnection.prmParameters.GetParamID("EXPORT_MAILING_TYPE", ManageParameters.SearchParam_Types.NumField1, iExportMailTypeID, ManageParameters.SearchParam_SortByTypes.ID)
            lstTelephones = New List(Of cls_Telephone)

            sqlTypes = New List(Of Integer)

            If bIsFax = True Then
                dsParamTypes = typConnection.prmParameters.GetParamDataset("TELEPHONE_TYPE", True, False, "FlagField1 = 1")
            Else
                dsParamTypes = typConnection.prmParameters.GetParamDataset("TELEPHONE_TYPE", True, False, "FlagField1 = 0")
            End If

            For Each objRow In dsParamTypes.Tables(0).Rows
                sqlTypes.Add(CInt(objRow("ID")))
            Next

            lstTelephones = clsTelephoneNumbers.Where(Function(value As cls_Telephone) (value.ReferenceType = iReferenceType) And sqlTypes.Any(Function(id As Integer) id = value.TelephoneTypeID)).ToList

            ' Same order as PopulateTelephoneComboBox: the creditor's preferred type for the
            ' mailing type first, then the default for the reference type.
            Select Case iReferenceType

                Case ReferenceType.CREDITOR
                    dsCreditorCommsDetails = clsCreditorCommsDetails.GetCreditorCommsDetails_Dataset(lTypeID, typConnection)

                    For Each dcrCreditorCommsDetails In dsCreditorCommsDetails.Tables(0).Rows
                        If dcrCreditorCommsDetails("ExportMailingTypeID") = lMailMethod Then
                            If bIsFax Then
                                objFoundTelephone = lstTelephones.Find(Function(value As cls_Telephone) value.TelephoneTypeID = dcrCreditorCommsDetails("FaxTypeID"))
                            Else
                                objFoundTelephone = lstTelephones.Find(Function(value As cls_Telephone) value.TelephoneTypeID = dcrCreditorCommsDetails("TelephoneTypeID"))
                            End If

                            If Not objFoundTelephone Is Nothing Then
                                Return objFoundTelephone
                            End If
                        End If
                    Next

            End Select

            If lstTelephones.Count > 0 Then
                objFoundTelephone = lstTelephones.Find(Function(value As cls_Telephone) (value.IsDefault = 1) And (value.ReferenceType = iReferenceType))

                If Not objFoundTelephone Is Nothing Then
                    Return objFoundTelephone
                End If

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
