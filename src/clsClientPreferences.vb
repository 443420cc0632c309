' Reads, inserts and updates rows of the ClientPreferences table, which holds a default value and
' Hide/Mandatory flags per field name within a group. Each operation builds its SQL as a string in
' one of the GetSQL_* builders and runs it through typConnection.dbcConnector. Read results are
' copied into cls_ClientPreferences objects by Populate_ClientPreferences. SaveClientPreferences
' walks the tagged controls of a preferences form, merges them into one object per field, compares
' each with the form's current values and writes only inserts and changed rows in a single
' CompleteTransaction call. Errors go to typConnection.chlHandler.Err_Handler and are not
' rethrown, so callers get a default result.
Imports DBConnector

Public Class clsClientPreferences

    ''' <summary>
    ''' Copies row lRow (default 0, the first row) of the first table into a new
    ''' cls_ClientPreferences. When the dataset is empty, or an error is reported, the returned
    ''' object keeps its default field values, so callers cannot tell "no row" from "blank row" by
    ''' the return value alone.
    ''' </summary>
    Friend Shared Function Populate_ClientPreferences(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars,
                                     Optional ByVal lRow As Long = 0) As cls_ClientPreferences
        Dim typClientPreferences As New cls_ClientPreferences

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    'There is no ds
                Case TrueFalseErrorType.False
                    ' lRow must be within the table's row count; otherwise Rows() throws and the
                    ' Catch below reports it, still returning the partly filled object.
                    Dim rowData As DataRow = dtsDataset.Tables(0).Rows(lRow)

                    typClientPreferences.ID = rowData.Item("ID")
                    typClientPreferences.GroupNameID = rowData.Item("GroupNameID").ToString
                    typClientPreferences.FieldName = rowData.Item("FieldName").ToString
                    typClientPreferences.DefaultID = rowData.Item("DefaultID").ToString
                    typClientPreferences.Hide = rowData.Item("Hide").ToString
                    typClientPreferences.Mandatory = rowData.Item("Mandatory").ToString
                    ' LastUpdated is assigned only when not NULL, so a NULL leaves the object's
                    ' default in place instead of failing the assignment.
                    If Not IsDBNull(rowData.Item("LastUpdated")) Then
                        typClientPreferences.LastUpdated = rowData.Item("LastUpdated")
                    End If

                    ' The optional columns are checked by name so this method can read results
                    ' from different SELECTs. The SELECT from GetSQL_ClientPreferences never
                    ' returns DefaultCode or DefaultDesc, so for its results these two stay at
                    ' their defaults.
                    If dtsDataset.Tables(0).Columns.Contains("DefaultCode") Then
                        'In this case might also have the public param fields
                        typClientPreferences.DefaultCode = rowData.Item("DefaultCode").ToString
                    End If

                    If dtsDataset.Tables(0).Columns.Contains("DefaultDesc") Then
                        typClientPreferences.DefaultDesc = rowData.Item("DefaultDesc").ToString
                    End If

                    ' The presence of Description is taken to mean that GroupNameCode,
                    ' GroupNameDesc and Notes are also present, as GetSQL_ClientPreferences adds
                    ' all four together when bIncludeDescription is True.
                    If dtsDataset.Tables(0).Columns.Contains("Description") Then
                        typClientPreferences._Description = rowData.Item("Description").ToString
                        typClientPreferences._GroupNameCode = rowData.Item("GroupNameCode").ToString
                        typClientPreferences._GroupNameDesc = rowData.Item("GroupNameDesc").ToString
                        typClientPreferences._Notes = rowData.Item("Notes").ToString
                    End If

                    rowData = Nothing

                Case TrueFalseErrorType.Error
                    'Dataset couldn't be created - an error occurred
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typClientPreferences
    End Function

    ''' <summary>
    ''' Updates the row whose ID equals typClientPreferences.ID and returns True only if the
    ''' statement succeeded. With bWithinTransaction True the statement goes to ExecTransaction and
    ''' failures are reported here; otherwise CompleteTransaction runs it. An exception leaves the
    ''' result False.
    ''' </summary>
    Public Shared Function UpdateClientPreferences(ByVal typClientPreferences As cls_ClientPreferences,
                                          ByVal typConnection As clsConnectionVars,
                                          Optional bWithinTransaction As Boolean = False) As Boolean
        UpdateClientPreferences = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_ClientPreferences(typClientPreferences, True, typConnection)
            If bWithinTransaction = True Then
                UpdateClientPreferences = typConnection.dbcConnector.ExecTransaction(strSQL)
                If UpdateClientPreferences = False Then Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                UpdateClientPreferences = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs a single INSERT through ExecSQL, with no transaction, and returns True only if ExecSQL
    ''' reports success; failures and exceptions are reported and give False.
    ''' </summary>
    Public Shared Function InsertClientPreferences(ByVal typClientPreferences As cls_ClientPreferences,
                                          ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        bResult = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_ClientPreferences(typClientPreferences, typConnection)
            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                bResult = True
            Else
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Builds an INSERT for one record. ID is not in the column list, and LastUpdated is set to the
    ''' server's GETDATE() rather than the object's LastUpdated value.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_ClientPreferences(ByVal typClientPreferences As cls_ClientPreferences, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String

        strSQL = ""
        Try
            With typClientPreferences
                ' Build insert for a single record
                strSQL = " INSERT INTO [ClientPreferences] "
                strSQL = strSQL & " ( "

                strSQL = strSQL & "  [GroupNameID] "
                strSQL = strSQL & ", [FieldName] "
                strSQL = strSQL & ", [DefaultID] "
                strSQL = strSQL & ", [Hide] "
                strSQL = strSQL & ", [Mandatory] "
                strSQL = strSQL & ", [LastUpdated] "
                strSQL = strSQL & ", [DefaultCode] "
                strSQL = strSQL & ", [DefaultDesc] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                ' GroupNameID, DefaultID, Hide and Mandatory are concatenated as their plain text
                ' values, while the string columns go through Str2SQL, so the numeric properties
                ' must hold values that read as valid SQL literals.
                strSQL = strSQL & "  " & .GroupNameID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.FieldName)
                strSQL = strSQL & ", " & .DefaultID
                strSQL = strSQL & ", " & .Hide
                strSQL = strSQL & ", " & .Mandatory
                strSQL = strSQL & ", GETDATE() "
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.DefaultCode)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.DefaultDesc)
                strSQL = strSQL & " ) "
            End With
        Catch ex As Exception
            ' On an exception the caller receives a call to LogCriticalError naming this method
            ' instead of an INSERT, so running the returned text does not execute a half-built
            ' statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE of every stored column except ID. bMatchToID True targets the single row by
    ''' ID; False targets the row(s) with the same GroupNameID and FieldName, which
    ''' SaveClientPreferences needs because its objects are built from the form and carry no ID.
    ''' </summary>
    Friend Shared Function GetSQL_Update_ClientPreferences(ByVal typClientPreferences As cls_ClientPreferences, ByVal bMatchToID As Boolean,
                                                   ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String
        strSQL = ""
        Try
            With typClientPreferences
                strSQL = " UPDATE [ClientPreferences] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & "  [GroupNameID] = " & .GroupNameID
                strSQL = strSQL & ", [FieldName] = " & typConnection.dbcConnector.Str2SQL(.FieldName)
                strSQL = strSQL & ", [DefaultID] = " & .DefaultID
                strSQL = strSQL & ", [Hide] = " & .Hide
                strSQL = strSQL & ", [Mandatory] = " & .Mandatory
                ' LastUpdated is always refreshed from the server clock, whatever the object
                ' holds.
                strSQL = strSQL & ", [LastUpdated] = GetDate() "
                strSQL = strSQL & ", [DefaultCode] = " & typConnection.dbcConnector.Str2SQL(.DefaultCode)
                strSQL = strSQL & ", [DefaultDesc] = " & typConnection.dbcConnector.Str2SQL(.DefaultDesc)
                strSQL = strSQL & " WHERE "
                If bMatchToID = True Then
                    strSQL = strSQL & " [ID] "
                    strSQL = strSQL & " = "
                    strSQL = strSQL & .ID
                Else
                    ' With the GroupNameID and FieldName match, the WHERE repeats values also
                    ' written in SET, so the matched row keeps those two columns unchanged.
                    strSQL = strSQL & " [GroupNameID] = " & .GroupNameID
                    strSQL = strSQL & " AND "
                    strSQL = strSQL & " [FieldName] = " & typConnection.dbcConnector.Str2SQL(.FieldName)
                End If

            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Update statement to both languages same time
    ''' </summary>
    ''' <param name="typClientPreferences"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetSQL_Update_ClientPreferences_NonML(ByVal typClientPreferences As cls_ClientPreferences, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String
        strSQL = ""
        Try
            With typClientPreferences
                strSQL = " UPDATE [ClientPreferences] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & "  [DefaultID] = " & .DefaultID
                strSQL = strSQL & ", [Hide] = " & .Hide
                strSQL = strSQL & ", [Mandatory] = " & .Mandatory
                strSQL = strSQL & ", [LastUpdated] = GetDate() "
                strSQL = strSQL & ", [DefaultCode] = " & typConnection.dbcConnector.Str2SQL(.DefaultCode)
                strSQL = strSQL & ", [DefaultDesc] = " & typConnection.dbcConnector.Str2SQL(.DefaultDesc)
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                strSQL = strSQL & .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE removing every ClientPreferences row of one group; lGroupNameID is a Long,
    ''' so the WHERE value is always numeric.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_ClientPreferences(ByVal lGroupNameID As Long,
                                               ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String
        strSQL = ""
        Try
            'Find the required ClientPreferences to correct
            strSQL = " DELETE [ClientPreferences] "
            strSQL = strSQL & " WHERE "
            'Just the the params for the given group (will get called once in a while with delete all flagged)
            strSQL = strSQL & " [GroupNameID] = " & lGroupNameID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Builds the SELECT used by the read methods. The query is wrapped in a derived table aliased
    ''' [ClientPreferences], so sCondition, appended after the closing bracket, can refer to output
    ''' columns such as [ID] or [GroupNameID] without table prefixes. Example: sCondition " WHERE
    ''' [GroupNameID] = 5" yields "... ) AS [ClientPreferences] WHERE [GroupNameID] = 5". An empty
    ''' sCondition returns all rows that pass the inner filter.
    ''' </summary>
    Friend Shared Function GetSQL_ClientPreferences(ByVal typConnection As clsConnectionVars,
                                          Optional ByVal sCondition As String = "",
                                          Optional bIncludeDescription As Boolean = False) As String
        Dim strSQL As String
        strSQL = ""

        Try

            strSQL = " SELECT " & vbNewLine
            strSQL = strSQL & "  [ID] " & vbNewLine
            strSQL = strSQL & ", [GroupNameID] " & vbNewLine
            strSQL = strSQL & ", [FieldName] " & vbNewLine
            strSQL = strSQL & ", [DefaultID] " & vbNewLine
            strSQL = strSQL & ", [Hide] " & vbNewLine
            strSQL = strSQL & ", [Mandatory] " & vbNewLine
            strSQL = strSQL & ", [LastUpdated] " & vbNewLine

            strSQL = strSQL & " FROM [ClientPreferences] " & vbNewLine

            strSQL = " SELECT * FROM ( " & vbNewLine
            strSQL = strSQL & "  SELECT CP.[ID] " & vbNewLine
            strSQL = strSQL & "        ,CP.[GroupNameID] " & vbNewLine
            strSQL = strSQL & "        ,CP.[FieldName] " & vbNewLine
            strSQL = strSQL & "        ,CP.[DefaultID] " & vbNewLine
            strSQL = strSQL & "        ,CP.[Hide] " & vbNewLine
            strSQL = strSQL & "        ,CP.[Mandatory] " & vbNewLine
            strSQL = strSQL & "        ,CP.[LastUpdated] " & vbNewLine

            If bIncludeDescription = True Then
                ' Text comes from the Param_ML row for sysInfo.CurrentLanguageID when one exists,
                ' falling back to the Param row's own Code or Description through ISNULL.
                strSQL = strSQL & "        ,ISNULL(PML.Description,P.Description ) AS Description  " & vbNewLine
                strSQL = strSQL & "        ,ISNULL(GRPML.Code,GRP.Code) AS GroupNameCode  " & vbNewLine
                strSQL = strSQL & "        ,ISNULL(GRPML.Description,GRP.Description) AS GroupNameDesc  " & vbNewLine
                strSQL = strSQL & "        ,P.Textfield2 AS Notes  " & vbNewLine

            End If

            strSQL = strSQL & "  FROM [ClientPreferences] CP " & vbNewLine

            ' The field's Param row is found by matching its Code to CP.FieldName under the
            ' CLIENT_PREFERENCES_FIELDS list.
            strSQL = strSQL & "  LEFT JOIN Param P ON P.Param = 'CLIENT_PREFERENCES_FIELDS'  " & vbNewLine
            strSQL = strSQL & vbTab & "  AND P.Code = CP.FieldName " & vbNewLine

            If bIncludeDescription = True Then

                strSQL = strSQL & "  LEFT JOIN Param_ML PML ON PML.ParamID = P.ID and PML.LanguageID = " & sysInfo.CurrentLanguageID.ToString & vbNewLine

                strSQL = strSQL & "  LEFT JOIN Param GRP ON GRP.Param = 'CLIENT_PREFERENCES_GROUPNAME'  " & vbNewLine
                ' The group is matched by Param ID, so GroupNameID holds the ID of a
                ' CLIENT_PREFERENCES_GROUPNAME Param row.
                strSQL = strSQL & "     AND GRP.ID = CP.GroupNameID" & vbNewLine
                strSQL = strSQL & "  LEFT JOIN Param_ML GRPML ON GRPML.ParamID = GRP.ID and GRPML.LanguageID = " & sysInfo.CurrentLanguageID.ToString & vbNewLine

            End If
            strSQL = strSQL & " " & vbNewLine

            ' Although P is joined with LEFT JOIN, this filter drops every preference whose
            ' FieldName has no matching Param row, since P.Active is then NULL; inactive fields
            ' are dropped too.
            strSQL = strSQL & "WHERE P.Active = 1 " & vbNewLine

            strSQL = strSQL & " ) AS [ClientPreferences] " & vbNewLine
            strSQL = strSQL & sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function


    ''' <summary>
    ''' Loads one preference by its ID by passing a WHERE clause to the string overload;
    ''' descriptions are not requested, so the description fields stay unset.
    ''' </summary>
    Public Shared Function GetClientPreferences(ByVal lClientPreferencesID As Long,
                                     ByVal typConnection As clsConnectionVars) As cls_ClientPreferences
        GetClientPreferences = New cls_ClientPreferences
        Try

            GetClientPreferences = GetClientPreferences(" WHERE [ID] = " & lClientPreferencesID, typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function


    'what's different is the extra search parameter 
    Public Shared Function GetClientPreferences(ByVal sSearchClause As String,
                                         ByVal typConnection As clsConnectionVars) As cls_ClientPreferences
        ' Returns only the first row matching sSearchClause, because Populate_ClientPreferences is
        ' called with its default row index 0; with no match the result is a blank object.
        GetClientPreferences = New cls_ClientPreferences
        Try
            Dim strSQL As String
            strSQL = ""
            strSQL = clsClientPreferences.GetSQL_ClientPreferences(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            GetClientPreferences = Populate_ClientPreferences(dtsDataset, typConnection)

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns all preferences of one group as a DataView. If GetDataView gives Nothing or a view
    ''' without a table, the error is reported and that value is still returned, so callers should
    ''' check it.
    ''' </summary>
    Public Shared Function GetClientPreferencesDataview(ByVal typConnection As clsConnectionVars,
                                              ByVal lGroupNameID As Long) As DataView
        GetClientPreferencesDataview = New DataView
        Try
            With typConnection
                Dim strSQL As String
                strSQL = ""
                strSQL = GetSQL_ClientPreferences(typConnection, " WHERE [GroupNameID] = " & lGroupNameID)
                GetClientPreferencesDataview = .dbcConnector.GetDataView(strSQL)
                If GetClientPreferencesDataview Is Nothing OrElse GetClientPreferencesDataview.Table Is Nothing Then Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End With
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Looks up a preference by FieldName alone, across all groups, and returns DefaultID of the
    ''' first row returned. Both an empty result and any error give 0.
    ''' </summary>
    Public Shared Function GetClientPrefDefaultID(ByVal sClientPrefName As String,
                                         ByVal typConnection As clsConnectionVars) As Long
        Try
            Dim sSQL As String = ""
            Dim dtsResultSet As DataSet

            sSQL = "SELECT DefaultID "
            sSQL = sSQL & " FROM ClientPreferences "
            ' Single quotes are doubled before the name is quoted, so a name such as A'B is sent
            ' as 'A''B'.
            sSQL = sSQL & " WHERE FieldName = '" & Replace(sClientPrefName, "'", "''") & "'"
            dtsResultSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResultSet)
                Case TrueFalseErrorType.False
                    'We have a dataset
                    Return dtsResultSet.Tables(0).Rows(0)(0)
                Case TrueFalseErrorType.Error
                    'Dataset couldn't be created - an error occurred
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Reads a Yes/No preference: DefaultID is joined to a YESNO Param row and its Numfield1
    ''' decides the answer, 1 giving Yes and 0 giving No.
    ''' </summary>
    Public Shared Function GetClientPrefYesNo(ByVal sClientPrefName As String,
                                          ByVal typConnection As clsConnectionVars,
                                          Optional ByVal DefaultYesNo As YesNoType = YesNoType.No) As YesNoType
        Try
            Dim sSQL As String = ""
            Dim dtsResultSet As DataSet

            sSQL = "SELECT Param.Numfield1 AS YesNo FROM ClientPreferences"
            ' Because of the LEFT JOIN, a DefaultID that is not a YESNO Param row still returns a
            ' row, with YesNo NULL, which yields DefaultYesNo.
            sSQL = sSQL & " LEFT JOIN Param ON Param.ID = DefaultID AND Param.Param='YESNO' "
            sSQL = sSQL & " WHERE FieldName = '" & Replace(sClientPrefName, "'", "''") & "'"
            dtsResultSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResultSet)
                Case TrueFalseErrorType.False
                    ''We have a dataset
                    If IsDBNull(dtsResultSet.Tables(0).Rows(0).Item("YesNo")) Then
                        'Supplied DefaultYesNo Value
                        Return DefaultYesNo
                    ElseIf dtsResultSet.Tables(0).Rows(0).Item("YesNo") = 1 Then
                        Return YesNoType.Yes
                    ElseIf dtsResultSet.Tables(0).Rows(0).Item("YesNo") = 0 Then
                        Return YesNoType.No
                    End If
                ' Both an empty result and an error dataset return DefaultYesNo here without
                ' calling Err_Handler, unlike GetClientPrefDefaultID.
                Case Else
                    Return DefaultYesNo
            End Select
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        'Can't get value.
        Return DefaultYesNo
    End Function

    ''' <summary>
    ''' Ensures the hashtable holds one object for sObjectName, creating it with only GroupNameID
    ''' and FieldName set. An existing entry is left as is, so several controls for the same field
    ''' add their values to one object.
    ''' </summary>
    Private Shared Sub CreateClientPreferenceObject(ByRef hstClientPreferences As Hashtable,
                                              ByVal sObjectName As String,
                                              ByVal lGroupNameID As Long,
                                              ByVal typConnection As clsConnectionVars)
        Try
            ' Hashtable.Item returns Nothing for a missing key, so this tests for absence; keys
            ' are compared with the hashtable's default case-sensitive string comparison.
            If IsNothing(hstClientPreferences.Item(sObjectName)) Then
                Dim ClientPreference As New cls_ClientPreferences
                ClientPreference.GroupNameID = lGroupNameID
                ClientPreference.FieldName = sObjectName
                hstClientPreferences(sObjectName) = ClientPreference
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Saves the form's preferences in two passes: first the controls of pnlControls are merged by
    ''' field name into the hashtable, then each merged object is compared with
    ''' frmForm.glCurrentValues to choose insert, update or nothing. Returns True only if a
    ''' non-empty batch was run and CompleteTransaction succeeded; when nothing changed it returns
    ''' False without writing anything.
    ''' </summary>
    Friend Shared Function SaveClientPreferences(ByVal frmForm As frmClientPreferences,
                                       ByVal typConnection As clsConnectionVars) As Boolean
        SaveClientPreferences = False
        Try

            Dim hstClientPreferences As New Hashtable
            Dim typClientPreferences As New cls_ClientPreferences

            Dim ctlField As Control
            Dim txtField As AdvancedTextBox.AdvancedTextBox
            Dim chkField As AdvancedTextBox.StdCheckBox
            Dim FieldName As String = ""

            Dim lstCurrentValues As List(Of cls_ClientPreferences) = frmForm.glCurrentValues

            For Each ctlField In frmForm.pnlControls.Controls

                ' Controls without a tag, or with an empty tag, are not preference controls and
                ' are skipped.
                If ctlField.Tag IsNot Nothing AndAlso ctlField.Tag.ToString <> "" Then

                    ' Tags take the form PREFIX plus one separator character plus the field name.
                    ' Mid starts after both, so for the seven-letter DEFAULT prefix it starts at
                    ' position 9: a tag of "DEFAULT_Currency" gives "Currency".
                    If Left(ctlField.Tag, 7).ToUpper = "DEFAULT" Then
                        FieldName = Mid(ctlField.Tag, 9) & ""
                        CreateClientPreferenceObject(hstClientPreferences, FieldName, frmForm.GroupNameID, typConnection)
                        ' Every control tagged DEFAULT must be an AdvancedTextBox, as this
                        ' implicit conversion otherwise throws, the outer Catch reports it and
                        ' nothing is saved.
                        txtField = ctlField
                        'If value is selected from list box use the values and not default value
                        If txtField.ParamName <> "" Or txtField.MenuName <> "" Then
                            'Have both - param value and text
                            DirectCast(hstClientPreferences(FieldName), cls_ClientPreferences).DefaultID = txtField.ID
                            ' Code and Description are stored only in this lookup branch. In the
                            ' plain-text branch below only DefaultID is set, so DefaultCode and
                            ' DefaultDesc are written with the object's defaults.
                            DirectCast(hstClientPreferences(FieldName), cls_ClientPreferences).DefaultCode = txtField.Code
                            DirectCast(hstClientPreferences(FieldName), cls_ClientPreferences).DefaultDesc = txtField.Description
                        Else
                            'Have just text (DDmmmyyyy) so deal with this here
                            DirectCast(hstClientPreferences(FieldName), cls_ClientPreferences).DefaultID = Convert.ToInt64(gcmlFunction.GetValue(txtField.Text, -1))
                        End If
                        txtField = Nothing
                    ElseIf Left(ctlField.Tag, 4).ToUpper = "HIDE" Then
                        ' HIDE has four letters, so the field name starts at position 6 after the
                        ' separator; MANDATORY (nine letters) starts at 11 below.
                        FieldName = Mid(ctlField.Tag, 6) & ""
                        CreateClientPreferenceObject(hstClientPreferences, FieldName, frmForm.GroupNameID, typConnection)
                        ' HIDE and MANDATORY controls must be StdCheckBox; a checked box stores
                        ' Yes and an unchecked box stores No.
                        chkField = ctlField
                        If chkField.Checked = True Then
                            DirectCast(hstClientPreferences(FieldName), cls_ClientPreferences).Hide = YesNoType.Yes
                        Else
                            DirectCast(hstClientPreferences(FieldName), cls_ClientPreferences).Hide = YesNoType.No
                        End If
                    ElseIf Left(ctlField.Tag, 9).ToUpper = "MANDATORY" Then
                        FieldName = Mid(ctlField.Tag, 11) & ""
                        CreateClientPreferenceObject(hstClientPreferences, FieldName, frmForm.GroupNameID, typConnection)
                        chkField = ctlField
                        If chkField.Checked = True Then
                            DirectCast(hstClientPreferences(FieldName), cls_ClientPreferences).Mandatory = YesNoType.Yes
                        Else
                            DirectCast(hstClientPreferences(FieldName), cls_ClientPreferences).Mandatory = YesNoType.No
                        End If
                        chkField = Nothing
                    End If

                End If
            Next '(control in form)

            'Check each of the classes that have been populated
            Dim strSQL As String = ""

            ' Hashtable enumeration order is not defined, so the order of the batched statements
            ' can differ between runs; each statement touches a different field, so their order
            ' does not change the result.
            Dim dicObject As System.Collections.IDictionaryEnumerator = hstClientPreferences.GetEnumerator()
            While dicObject.MoveNext()
                Dim kvItem = dicObject.Current
                Dim ClientPreference As cls_ClientPreferences
                ClientPreference = kvItem.Value

                Dim bInsert As Boolean = False
                Dim bUpdate As Boolean = False
                'Check to see if data needs to be saved
                Dim lstFiltered As List(Of cls_ClientPreferences)

                ' With no current values loaded, every merged field is treated as new and
                ' inserted.
                If lstCurrentValues Is Nothing OrElse lstCurrentValues.Count = 0 Then
                    'Insert
                    bInsert = True
                Else
                    ' Existing values are matched on GroupNameID and on FieldName ignoring case,
                    ' so a tag differing only in letter case from the stored name still finds its
                    ' row.
                    lstFiltered = lstCurrentValues.Where(Function(x) x.GroupNameID = ClientPreference.GroupNameID And
                                                    x.FieldName.ToUpper = ClientPreference.FieldName.ToUpper).ToList
                    If lstFiltered IsNot Nothing AndAlso lstFiltered.Count > 0 Then
                        For Each dr As cls_ClientPreferences In lstFiltered
                            ' Only Hide, Mandatory and DefaultID decide whether to update; a
                            ' change in DefaultCode or DefaultDesc alone writes nothing.
                            If dr.Hide <> ClientPreference.Hide Then bUpdate = True
                            If dr.Mandatory <> ClientPreference.Mandatory Then bUpdate = True
                            If dr.DefaultID <> ClientPreference.DefaultID Then bUpdate = True
                        Next
                    Else
                        'Insert
                        bInsert = True
                    End If
                End If

                ' Insert takes precedence; an unchanged existing field produces no statement.
                If bInsert = True Then
                    strSQL = strSQL & GetSQL_Insert_ClientPreferences(ClientPreference, typConnection) & vbNewLine
                ElseIf bUpdate = True Then
                    ' Matching by GroupNameID and FieldName is needed because objects built from
                    ' the form have no ID.
                    strSQL = strSQL & GetSQL_Update_ClientPreferences(ClientPreference, False, typConnection) & vbNewLine
                End If
            End While

            ' All statements are joined with newlines and sent together, so one
            ' CompleteTransaction call covers the whole save.
            If strSQL <> "" Then
                SaveClientPreferences = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
            End If


        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
End Class
