' Moves rows of the QA_MasterProperties table to and from cls_QA_MasterProperties objects, and
' fills grid lines with chosen properties. Reads build select text with
' GetSQL_QA_MasterProperties, run it through the connection's connector, and copy the first row
' with Populate_QA_MasterProperties. Insert and update first build statement text, then run it
' with ExecSQL; an insert also copies the new Identity into the object. GetDetails answers code
' lookups for the AdvancedTextBox that LoadPropertyDetails sets up, and the shared
' _sLastCategoryUsed carries the last chosen category into the next lookup. Failures are passed to
' the connection's error handler and not thrown back to callers.
Imports DBConnector
Imports AdvancedTextBox

Public Class clsQAMasterProperties
    Implements iGetDetails
    
    ''' <summary>
    ''' Category text of the last property that LoadPropertyDetails wrote into a grid row. It is
    ''' shared across every grid and call in the process, starts empty, and becomes the first search
    ''' value of the next lookup.
    ''' </summary>
    Private Shared _sLastCategoryUsed As String = ""

    ''' <summary>
    ''' Copies row iRow of the first table into a new object. DatasetIsEmpty gives three outcomes:
    ''' Error logs the connector's exception and returns the blank object, True (no rows) returns
    ''' the blank object without a message, and anything else reads the row. Columns are read by
    ''' name, so the dataset needs every column that GetSQL_QA_MasterProperties selects. If a cast
    ''' throws, for example on DBNull in a numeric column, the fields set before it stay filled and
    ''' the error is logged.
    ''' </summary>
    Public Shared Function Populate_QA_MasterProperties(dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_QA_MasterProperties
        Populate_QA_MasterProperties = New cls_QA_MasterProperties
        Try
            Dim Err As DBConnector.TrueFalseErrorType
            ' Compared against the enum here, and against -1, 1 and 0 in GetDetails.
            Err = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If Not (Err = DBConnector.TrueFalseErrorType.Error) Then
                If Err = DBConnector.TrueFalseErrorType.True Then
                    Exit Function
                End If
                ' iRow defaults to 0. An index past the last row throws and goes to the Catch
                ' below.
                With dtsDataset.Tables(0).Rows(iRow)
                    Populate_QA_MasterProperties.ID = CLng(.Item("ID"))
                    Populate_QA_MasterProperties.SectionText = .Item("SectionText").ToString
                    Populate_QA_MasterProperties.SectionPID = CLng(.Item("SectionPID"))
                    Populate_QA_MasterProperties.CategoryText = .Item("CategoryText").ToString
                    Populate_QA_MasterProperties.CategoryPID = CLng(.Item("CategoryPID"))
                    Populate_QA_MasterProperties.Property = .Item("Property").ToString
                    Populate_QA_MasterProperties.Description = .Item("Description").ToString
                    Populate_QA_MasterProperties.ValueTypePID = CLng(.Item("ValueTypePID"))
                    Populate_QA_MasterProperties.ValueRequiredFlag = CInt(.Item("ValueRequiredFlag"))
                    Populate_QA_MasterProperties.ExampleTextValue = .Item("ExampleTextValue").ToString
                    Populate_QA_MasterProperties.DisplayOrder = CDbl(.Item("DisplayOrder"))
                    Populate_QA_MasterProperties.EnteredByID = CLng(.Item("EnteredByID"))
                    ' Only the two dates are checked for DBNull. A null date leaves the field at
                    ' the Date default.
                    If Not IsDBNull(.Item("EnteredDate")) Then Populate_QA_MasterProperties.EnteredDate = CDate(.Item("EnteredDate"))
                    Populate_QA_MasterProperties.LastUserID = CLng(.Item("LastUserID"))
                    If Not IsDBNull(.Item("LastUpdated")) Then Populate_QA_MasterProperties.LastUpdated = CDate(.Item("LastUpdated"))
                    ' The column holds an integer, which is cast straight to YesNoType.
                    Populate_QA_MasterProperties.Active = CType(CInt(.Item("Active")), YesNoType)
                    Populate_QA_MasterProperties.UnitTypeID = CLng(.Item("UnitTypeID"))
                    Populate_QA_MasterProperties.ShortDesc = .Item("ShortDesc").ToString
                End With
            Else
                ' Reached only when the connector reports an error while checking the dataset.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns what ExecSQL returns, so False means the statement failed and the failure has
    ''' already been logged. If building the text threw, the EXEC LogCriticalError text returned by
    ''' the builder is what gets run.
    ''' </summary>
    Public Shared Function UpdateQA_MasterProperties(ByVal typQA_MasterProperties As cls_QA_MasterProperties, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateQA_MasterProperties = False
        Try
            Dim sSQL As String
            sSQL = ""
            sSQL = clsQAMasterProperties.GetSQL_Update_QA_MasterProperties(typQA_MasterProperties, typConnection)
            ' If ExecSQL throws rather than returning False, the result stays False from the first
            ' assignment.
            UpdateQA_MasterProperties = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not UpdateQA_MasterProperties Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' On success the object's ID is replaced by the identity the connector reports. The same
    ''' object can then be passed to UpdateQA_MasterProperties, which matches on ID.
    ''' </summary>
    Public Shared Function InsertQA_MasterProperties(ByVal typQA_MasterProperties As cls_QA_MasterProperties, ByVal typConnection As clsConnectionVars) As Boolean
        InsertQA_MasterProperties = False
        Try
            Dim sSQL As String
            sSQL = ""
            sSQL = clsQAMasterProperties.GetSQL_Insert_QA_MasterProperties(typQA_MasterProperties, typConnection)
            InsertQA_MasterProperties = typConnection.dbcConnector.ExecSQL(sSQL)
            ' Identity is read right after the insert, with nothing else run on the connector in
            ' between.
            If InsertQA_MasterProperties Then typQA_MasterProperties.ID = typConnection.dbcConnector.Identity
            If Not InsertQA_MasterProperties Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Builds the insert text with 17 columns and 17 values in the same order; ID is left out and
    ''' read back through Identity. Strings go through Str2SQL and the entered date through
    ''' Date2SQL, while numbers and Active are appended as they are. A new column must be added at
    ''' the same position in both lists.
    ''' </summary>
    Public Shared Function GetSQL_Insert_QA_MasterProperties(ByVal typQA_MasterProperties As cls_QA_MasterProperties, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_QA_MasterProperties = ""
        Try
            With typQA_MasterProperties
                GetSQL_Insert_QA_MasterProperties = " INSERT INTO [QA_MasterProperties] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & " ( "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & "  [SectionText] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [SectionPID] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [CategoryText] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [CategoryPID] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [Property] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [Description] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [ValueTypePID] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [ValueRequiredFlag] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [ExampleTextValue] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [DisplayOrder] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [EnteredByID] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [EnteredDate] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [LastUserID] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [LastUpdated] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [Active] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [UnitTypeID] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", [ShortDesc] "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & " ) "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & " VALUES "
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & " ( "
                ' The value list must follow the column list above, position for position.
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & "  " & typConnection.dbcConnector.Str2SQL(.SectionText)
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & .SectionPID
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & typConnection.dbcConnector.Str2SQL(.CategoryText)
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & .CategoryPID
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & typConnection.dbcConnector.Str2SQL(.Property)
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & .ValueTypePID
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & .ValueRequiredFlag
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & typConnection.dbcConnector.Str2SQL(.ExampleTextValue)
                ' The invariant culture always writes a dot as the decimal mark. For example, 2.5
                ' gives "2.5" and not "2,5", which the statement would read as two values.
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & .DisplayOrder.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & .EnteredByID
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & .LastUserID  'LastUserID
                ' LastUpdated takes the server clock, so the object's LastUpdated is ignored on
                ' insert.
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", getdate() " 'LastUpdated
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & .Active
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & .UnitTypeID
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & ", " & typConnection.dbcConnector.Str2SQL(.ShortDesc)
                GetSQL_Insert_QA_MasterProperties = GetSQL_Insert_QA_MasterProperties & " ) "
            End With
        Catch exError As Exception
            ' On failure the text becomes a call to LogCriticalError with this method's name. A
            ' caller that runs the result, such as InsertQA_MasterProperties, executes that call
            ' and not a half-built insert.
            GetSQL_Insert_QA_MasterProperties = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Sets every column except ID from the object and matches the row by the object's ID.
    ''' EnteredByID and EnteredDate are overwritten too, so the object should come from a read, such
    ''' as Populate_QA_MasterProperties, to keep them. LastUpdated again comes from the server
    ''' clock.
    ''' </summary>
    Public Shared Function GetSQL_Update_QA_MasterProperties(ByVal typQA_MasterProperties As cls_QA_MasterProperties, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_QA_MasterProperties = ""
        Try
            With typQA_MasterProperties
                GetSQL_Update_QA_MasterProperties = " UPDATE [QA_MasterProperties] "
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & " SET "
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & "  [SectionText] = " & typConnection.dbcConnector.Str2SQL(.SectionText)
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [SectionPID] = " & .SectionPID
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [CategoryText] = " & typConnection.dbcConnector.Str2SQL(.CategoryText)
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [CategoryPID] = " & .CategoryPID
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [Property] = " & typConnection.dbcConnector.Str2SQL(.Property)
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [ValueTypePID] = " & .ValueTypePID
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [ValueRequiredFlag] = " & .ValueRequiredFlag
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [ExampleTextValue] = " & typConnection.dbcConnector.Str2SQL(.ExampleTextValue)
                ' Formatted with the invariant culture for the same decimal-mark reason as in the
                ' insert.
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [DisplayOrder] = " & .DisplayOrder.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [EnteredByID] = " & .EnteredByID
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [LastUserID] = " & .LastUserID  'LastUserID
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [LastUpdated] = getdate() " 'LastUpdated
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [Active] = " & .Active
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [UnitTypeID] = " & .UnitTypeID
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & ", [ShortDesc] = " & typConnection.dbcConnector.Str2SQL(.ShortDesc)
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & " WHERE "
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & " [ID] "
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & " = "
                ' ID is a Long and is appended unquoted, for example " [ID]  = 42".
                GetSQL_Update_QA_MasterProperties = GetSQL_Update_QA_MasterProperties & .ID
            End With
        Catch exError As Exception
            GetSQL_Update_QA_MasterProperties = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only builds the delete text by ID; the caller runs it. On failure it returns the same
    ''' LogCriticalError call as the other builders.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_MasterProperties(ByVal typQA_MasterProperties As cls_QA_MasterProperties, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_QA_MasterProperties = ""
        Try
            GetSQL_Delete_QA_MasterProperties = " DELETE [QA_MasterProperties] "
            GetSQL_Delete_QA_MasterProperties = GetSQL_Delete_QA_MasterProperties & " WHERE "
            GetSQL_Delete_QA_MasterProperties = GetSQL_Delete_QA_MasterProperties & " [ID] = " & typQA_MasterProperties.ID
        Catch exError As Exception
            GetSQL_Delete_QA_MasterProperties = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' The column list matches the names that Populate_QA_MasterProperties reads. sCondition is
    ''' appended straight after the FROM clause, so it needs its own leading space and keyword, for
    ''' example " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_QA_MasterProperties(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_QA_MasterProperties = ""
        Try
            GetSQL_QA_MasterProperties = " SELECT "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & "  [ID] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [SectionText] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [SectionPID] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [CategoryText] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [CategoryPID] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [Property] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [Description] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [ValueTypePID] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [ValueRequiredFlag] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [ExampleTextValue] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [DisplayOrder] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [EnteredByID] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [EnteredDate] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [LastUserID] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [LastUpdated] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [Active] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [UnitTypeID] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & ", [ShortDesc] "
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & " FROM [QA_MasterProperties] "
            ' An empty condition, the default, selects every row.
            GetSQL_QA_MasterProperties = GetSQL_QA_MasterProperties & sCondition
        Catch exError As Exception
            GetSQL_QA_MasterProperties = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Turns the ID into a clause and delegates to the string overload. For example, ID 42 gives "
    ''' WHERE [ID] = 42". When no row matches, the blank object from Populate_QA_MasterProperties
    ''' comes back with ID 0.
    ''' </summary>
    Public Shared Function GetQA_MasterProperties(ByVal lQA_MasterPropertiesID As Long, ByVal typConnection As clsConnectionVars) As cls_QA_MasterProperties
        GetQA_MasterProperties = New cls_QA_MasterProperties
        Try
            GetQA_MasterProperties = GetQA_MasterProperties(" WHERE [ID] = " & lQA_MasterPropertiesID, typConnection)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only row 0 of the result is returned, even when the clause matches several rows.
    ''' </summary>
    Public Shared Function GetQA_MasterProperties(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_QA_MasterProperties
        GetQA_MasterProperties = New cls_QA_MasterProperties
        Try
            Dim sSQL As String
            sSQL = ""
            sSQL = clsQAMasterProperties.GetSQL_QA_MasterProperties(typConnection, sSearchClause)
            GetQA_MasterProperties = clsQAMasterProperties.Populate_QA_MasterProperties(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Lookup used by AdvancedTextBox through iGetDetails. TOP 2 is enough to tell a unique match
    ''' from an ambiguous one: no row or two rows return False, and exactly one row fills lID, sCode
    ''' and sDescription and returns True. The LEFT JOIN to Param keeps properties that have no
    ''' category row.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long,
                               ByRef sCode As String,
                               ByRef sDescription As String,
                               sSearch1 As String,
                               sSearch2 As String,
                               eSearch As eSearchField,
                               chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As System.Data.DataSet

            sSQL &=
                " SELECT TOP 2" &
                "  MP.[ID] " &
                ", PRM_CAT.Code AS [CategoryText] " &
                ", MP.[Property] " &
                " FROM [QA_MasterProperties] MP " &
                " LEFT JOIN [Param] PRM_CAT ON MP.[CategoryPID] = PRM_CAT.ID AND PRM_CAT.[Param] = 'QA_PROPERTY_CATEGORY_GROUP' "
            ' A search by Id matches on lID only and adds no Active filter.
            If eSearch = eSearchField.Id Then
                sSQL &=
                " WHERE MP.[ID] = " & lID
            Else
                sSQL &=
                " WHERE "
                ' Only the Code field adds a match condition, an exact equality on Property. After
                ' it, only active rows are kept.
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " MP.[Property] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
                sSQL &=
                " AND MP.Active = " & YesNoType.Yes
            End If
            dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' The case labels treat -1 as an error, 1 as no rows and 0 as rows found.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case -1 'An error occured
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case 1 'No records
                    Return False
                Case 0
                    ' A second row means the code is not unique. False is returned, so no one of
                    ' the matches is picked.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        'More than one record
                        Return False
                    End If
                    ' Property is returned both as the code and as the description.
                    sCode = dtsDataset.Tables(0).Rows(0).Item("Property").ToString
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("Property").ToString
                    lID = CLng(dtsDataset.Tables(0).Rows(0).Item("ID"))
                    Return True
            End Select
        Catch exError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        ' Reached after a caught exception, or for a DatasetIsEmpty value not listed above.
        Return False
    End Function

    ''' <summary>
    ''' Appends a row, built from a property value line, to the DataTable behind the grid. If the
    ''' grid's DataSource is Nothing, nothing happens. A DataSource that is not a DataView makes
    ''' CType throw, and the error is logged. The table must have every column named below.
    ''' </summary>
    Public Shared Sub AddNewPropertyDataLine(gdvGrid As ICSGrid.XtraDBGridView, typQAPropLine As cls_QA_PropertyValueLine, typConnection As clsConnectionVars)
        Try
            Dim dvwView As System.Data.DataView
            dvwView = CType(gdvGrid.DataSource, System.Data.DataView)
            If Not dvwView Is Nothing Then
                Dim drNewRow As System.Data.DataRow
                drNewRow = dvwView.Table.NewRow
                drNewRow("ID") = typQAPropLine.ID
                drNewRow("LineNo") = typQAPropLine.LineNo
                drNewRow("MasterPropertyID") = typQAPropLine.MasterPropertyID
                drNewRow("ValueText") = typQAPropLine.ValueText
                drNewRow("ValueNumber") = typQAPropLine.ValueNumber
                drNewRow("PropertyValueID") = typQAPropLine.PropertyValueID
                drNewRow("CategoryText") = typQAPropLine._CategoryText
                drNewRow("Property") = typQAPropLine._Property
                drNewRow("Description") = typQAPropLine._Description
                ' The row is added to the table, not the view, so the view's own filter and sort
                ' decide where it shows.
                dvwView.Table.Rows.Add(drNewRow)
                drNewRow = Nothing
            End If
            dvwView = Nothing
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Appends an empty line numbered one past the table's row count. For example, a table of 3
    ''' rows gets a new row with LineNo 4. The count covers all table rows, including any the view
    ''' filters out.
    ''' </summary>
    Public Shared Sub AddNewPropertyLine(gdvGrid As ICSGrid.XtraDBGridView, typConnection As clsConnectionVars)
        Try
            Dim dvwView As System.Data.DataView
            dvwView = CType(gdvGrid.DataSource, System.Data.DataView)
            If Not dvwView Is Nothing Then
                Dim drNewRow As System.Data.DataRow
                drNewRow = dvwView.Table.NewRow
                drNewRow("LineNo") = dvwView.Table.Rows.Count + 1
                dvwView.Table.Rows.Add(drNewRow)
                drNewRow = Nothing
            End If
            dvwView = Nothing
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exError, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Opens a property lookup on the focused cell's text; bAlwaysBrowse is passed on to
    ''' LookupCode. If a property is chosen, its ID, name, category, description and, when the
    ''' column exists, its unit code are written into the current view row. A property already
    ''' present on any row of the table is refused with message frmQA_PropertySet_4. Filling the
    ''' last row also sets its DisplayOrder and appends a blank line.
    ''' </summary>
    Public Shared Sub LoadPropertyDetails(gdvGrid As ICSGrid.XtraDBGridView, bAlwaysBrowse As Boolean, typConnection As clsConnectionVars)
        Try
            Dim typMasterProperty As New cls_QA_MasterProperties
            Dim dvwView As System.Data.DataView
            Dim atbPropertyCode As New AdvancedTextBox.AdvancedTextBox
            Dim iCurrentRow As Integer
            ' The index comes from the grid control and is later used to index the DataView, so it
            ' is a position in the view.
            iCurrentRow = CType(gdvGrid.GridControl, ICSGrid.XtraDBGrid).CurrentRowIndex
            atbPropertyCode.CentralHandler = typConnection.chlHandler
            atbPropertyCode.MenuName = "mnuQA_MasterProperties_Listbox"
            atbPropertyCode.ParamName = ""
            ' A fresh instance gives the text box the GetDetails lookup defined above.
            atbPropertyCode.DetailsObject = New clsQAMasterProperties
            ' Starts the lookup from the category of the property chosen last.
            atbPropertyCode.SearchField1Value = _sLastCategoryUsed
            atbPropertyCode.SearchField2Value = ""
            If gdvGrid.GetFocusedValue() IsNot Nothing Then
                atbPropertyCode.Text = gdvGrid.GetFocusedValue.ToString
            Else
                atbPropertyCode.Text = ""
            End If
            ' ID is cleared so that a value above zero after LookupCode means a property was
            ' picked.
            atbPropertyCode.ID = 0
            atbPropertyCode.LookupCode(bAlwaysBrowse)
            If atbPropertyCode.ID > 0 Then
                typMasterProperty = GetQA_MasterProperties(atbPropertyCode.ID, typConnection)
                dvwView = CType(gdvGrid.DataSource, System.Data.DataView)
                Dim bFound As Boolean = False
                'Check that the property is not already attached...
                Dim view As New DataView(dvwView.Table)
                ' A new DataView over the whole table checks every row, including rows hidden by
                ' the grid's filter and the current row itself. Picking the same property again
                ' for the same row is therefore also reported as already attached.
                view.RowFilter = " MasterPropertyID = " & typMasterProperty.ID
                If view.Count > 0 Then
                    bFound = True
                End If
                If bFound Then
                    ' The property name is passed as the message argument.
                    typConnection.chlHandler.MLMsg_Handler("frmQA_PropertySet_4", MsgBoxStyle.Exclamation, {typMasterProperty.Property})
                Else
                    If typMasterProperty Is Nothing Then
                        Exit Sub
                    End If
                    ' iCurrentRow is a position in the grid's view, not in the underlying table.
                    With dvwView(iCurrentRow)
                        .Item("MasterPropertyID") = typMasterProperty.ID
                        .Item("Property") = typMasterProperty.Property
                        .Item("CategoryText") = typMasterProperty.CategoryText
                        .Item("Description") = typMasterProperty.Description
                        ' The unit column is optional, so grids with or without UOMCode can share
                        ' this routine. The code is found by looking up the UNIT_OF_MEASURE
                        ' parameter whose ID is UnitTypeID.
                        If dvwView.Table.Columns.Contains("UOMCode") Then
                            .Item("UOMCode") = clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", ManageParameters.ReturnTypes.ID, typMasterProperty.UnitTypeID, ManageParameters.ReturnTypes.Code, False, False)
                        End If
                        ' The category is remembered only when a property is actually placed.
                        _sLastCategoryUsed = typMasterProperty.CategoryText
                        ' Fires only on the last row of the view. For example, in a view of 3 rows
                        ' with row 2 current, DisplayOrder becomes 3 and a blank line is added.
                        If iCurrentRow = dvwView.Count - 1 Then
                            .Item("DisplayOrder") = iCurrentRow + 1
                            AddNewPropertyLine(gdvGrid, typConnection)
                        End If
                    End With
                    ' Refreshes the grid so that it shows the values written to the row.
                    CType(gdvGrid.GridControl, ICSGrid.XtraDBGrid).RefreshDataSource()
                End If
            End If
        Catch exError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
