' Reads, inserts and updates rows of the DT_ActionType table, and builds the option lists that map
' each EnumActionType to its Code text. Every database call goes through the DBConnector object
' held by the clsConnectionVars argument, and every error is passed to its chlHandler instead of
' being thrown to the caller. The GetSQL_ functions only build SQL strings. Insert, Update and
' GetDT_ActionType run those strings and turn the rows into cls_DT_ActionType objects through
' Populate_DT_ActionType. GetActionType fills the shared _dicActionType cache from active rows,
' then reads Code values from it for the transfer type requested.
Imports LANTAVIA_Enums
Imports DBConnector

Public Class clsDT_ActionType

    ''' <summary>
    ''' Shared cache keyed by each row's Enum value, holding only rows with ACTIVE = 1. It is
    ''' rebuilt on every GetActionType call and is shared by all callers of this class.
    ''' </summary>
    Private Shared _dicActionType As Dictionary(Of EnumActionType, cls_DT_ActionType)

    ''' <summary>
    ''' Populate Structure Datatype from Record in Table dbo.DT_ActionType of Current Database (lRow = Row in [dtsDatatset])
    ''' 
    ''' </summary>
    ''' <param name="dtsDataset">Dataset with the Datatype Values to be Populated</param>
    ''' <remarks></remarks>
    Friend Shared Function Populate_DT_ActionType(ByVal typConnection As clsConnectionVars _
                                                 , ByVal dtsDataset As DataSet _
                                                 , Optional ByVal lRow As Long = 0) As DBStructure.cls_DT_ActionType
        ' The new object is returned even when nothing is read, so an empty dataset or a failure
        ' yields an object with default field values rather than Nothing.
        Dim typDT_ActionType As cls_DT_ActionType = New cls_DT_ActionType
        Try
            ' Only the False result fills the object; both True (empty) and the error result go to
            ' the Else branch.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' Only the row at index lRow of the first table is read; an index past the
                    ' last row throws and is reported by the Catch.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typDT_ActionType.ID = .Item("ID")
                        typDT_ActionType.Description = .Item("Description").ToString
                        ' ID, Enum and Active are assigned from Object without an explicit cast,
                        ' so a DBNull in these columns fails the conversion at run time and leaves
                        ' the fields already set in place.
                        typDT_ActionType.Enum = .Item("Enum")
                        typDT_ActionType.Active = .Item("Active")
                        typDT_ActionType.Code = .Item("Code").ToString
                    End With 'dtsDataset.Tables(0).Rows(lRow)
                Case Else
                    ' The empty and error cases both report the connector's last stored exception.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try
            End Select 'typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
        Return typDT_ActionType
    End Function 'Populate_DT_ActionType()

    ''' <summary>
    ''' Update record in Table dbo.DT_ActionType of Current Database
    ''' 
    ''' </summary>
    ''' <param name="typDT_ActionType">Structure Datatype with the Details to Update</param>
    ''' <remarks></remarks>
    Friend Shared Function UpdateDT_ActionType(ByVal typConnection As clsConnectionVars _
                                              , ByVal typDT_ActionType As cls_DT_ActionType _
                                              ) As Boolean
        ' The function name doubles as the result variable, so it starts False and stays False
        ' when validation fails or an exception is caught.
        UpdateDT_ActionType = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_DT_ActionType(typConnection, typDT_ActionType)
            ' An empty string means GetSQL_Update_DT_ActionType rejected the record and has
            ' already reported why, so nothing is executed.
            If sSQL <> "" Then
                ' The Boolean from ExecSQL becomes the return value directly.
                UpdateDT_ActionType = typConnection.dbcConnector.ExecSQL(sSQL)
                If UpdateDT_ActionType = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If 'UpdateDT_ActionType = False
            End If 'sSQL <> ""
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
        Return UpdateDT_ActionType
    End Function 'UpdateDT_ActionType()

    ''' <summary>
    ''' Inserts record in Table dbo.DT_ActionType of Current Database
    ''' 
    ''' </summary>
    ''' <param name="typDT_ActionType">Structure Datatype with the Details to Insert</param>
    ''' <remarks></remarks>
    Friend Shared Function InsertDT_ActionType(ByVal typConnection As clsConnectionVars _
                                              , ByVal typDT_ActionType As cls_DT_ActionType _
                                              ) As Boolean
        ' Same flow as UpdateDT_ActionType: validate and build the SQL, execute it only if the SQL
        ' is not empty, report a failed execution.
        InsertDT_ActionType = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_DT_ActionType(typConnection, typDT_ActionType)
            If sSQL <> "" Then
                InsertDT_ActionType = typConnection.dbcConnector.ExecSQL(sSQL)
                If InsertDT_ActionType = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If 'InsertDT_ActionType = False
            End If 'sSQL <> ""
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
        Return InsertDT_ActionType
    End Function 'InsertDT_ActionType()

    Friend Shared Function GetSQL_Insert_DT_ActionType(ByVal typConnection As clsConnectionVars _
                                                     , ByVal typDT_ActionType As cls_DT_ActionType _
                                                     ) As String
        ' Starting from an empty string lets the early Exit Function calls below return "" as the
        ' signal for a rejected record.
        GetSQL_Insert_DT_ActionType = ""
        Try
            With typDT_ActionType

                ' Description and Code are both required; ID is left out because the INSERT does
                ' not supply it.
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If 'Description = ""

                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If 'Code = ""
                GetSQL_Insert_DT_ActionType = " INSERT INTO [DT_ActionType] "
                GetSQL_Insert_DT_ActionType &= " ( "
                GetSQL_Insert_DT_ActionType &= "  [Description] "
                GetSQL_Insert_DT_ActionType &= ", [Enum] "
                GetSQL_Insert_DT_ActionType &= ", [Active] "
                GetSQL_Insert_DT_ActionType &= ", [Code] "
                GetSQL_Insert_DT_ActionType &= " ) "
                GetSQL_Insert_DT_ActionType &= " VALUES "
                GetSQL_Insert_DT_ActionType &= " ( "
                ' Text columns go through Str2SQL while Enum and Active are appended with CStr,
                ' unquoted.
                GetSQL_Insert_DT_ActionType &= "  " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_DT_ActionType &= ", " & CStr(.Enum)
                GetSQL_Insert_DT_ActionType &= ", " & CStr(.Active)
                GetSQL_Insert_DT_ActionType &= ", " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_DT_ActionType &= " ) "
            End With: typDT_ActionType = Nothing
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
        Return GetSQL_Insert_DT_ActionType
    End Function 'GetSQL_Insert_DT_ActionType()


    ''' <summary>
    ''' Same required-field checks as the insert builder; the row to change is picked only by .ID.
    ''' </summary>
    Friend Shared Function GetSQL_Update_DT_ActionType(ByVal typConnection As clsConnectionVars _
                                                     , ByVal typDT_ActionType As cls_DT_ActionType _
                                                     ) As String
        GetSQL_Update_DT_ActionType = ""
        Try
            With typDT_ActionType

                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If 'Description = ""

                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If 'Code = ""
                GetSQL_Update_DT_ActionType = " UPDATE [DT_ActionType] "
                GetSQL_Update_DT_ActionType &= " SET "
                GetSQL_Update_DT_ActionType &= "  [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_DT_ActionType &= ", [Enum] = " & CStr(.Enum)
                GetSQL_Update_DT_ActionType &= ", [Active] = " & CStr(.Active)
                GetSQL_Update_DT_ActionType &= ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Update_DT_ActionType &= " WHERE "
                GetSQL_Update_DT_ActionType &= " [ID] "
                GetSQL_Update_DT_ActionType &= " = "
                ' With ID left at its default of 0, the WHERE clause matches only a row whose ID
                ' is 0.
                GetSQL_Update_DT_ActionType &= CStr(.ID)

            End With: typDT_ActionType = Nothing
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
        Return GetSQL_Update_DT_ActionType
    End Function 'GetSQL_Update_DT_ActionType()

    ''' <summary>
    ''' Builds a DELETE by ID with no field checks; it only returns the SQL and runs nothing.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_DT_ActionType(ByVal typConnection As clsConnectionVars _
                                                     , ByVal typDT_ActionType As cls_DT_ActionType _
                                                     ) As String
        GetSQL_Delete_DT_ActionType = ""
        Try
            GetSQL_Delete_DT_ActionType = " DELETE [DT_ActionType] "
            GetSQL_Delete_DT_ActionType &= " WHERE "
            GetSQL_Delete_DT_ActionType &= " [ID] = " & CStr(typDT_ActionType.ID)
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
        Return GetSQL_Delete_DT_ActionType
    End Function 'GetSQL_Delete_DT_ActionType()

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must carry its own leading
    ''' space and WHERE keyword. For example " WHERE ACTIVE = 1 " gives "... FROM [DT_ActionType]
    ''' WHERE ACTIVE = 1 ". An empty condition selects every row.
    ''' </summary>
    Friend Shared Function GetSQL_DT_ActionType(ByVal typConnection As clsConnectionVars,
                                       Optional ByVal sCondition As String = "") As String
        GetSQL_DT_ActionType = ""
        Try
            GetSQL_DT_ActionType = " SELECT "
            GetSQL_DT_ActionType &= "  [ID] "
            GetSQL_DT_ActionType &= ", [Description] "
            GetSQL_DT_ActionType &= ", [Enum] "
            GetSQL_DT_ActionType &= ", [Active] "
            GetSQL_DT_ActionType &= ", [Code] "
            GetSQL_DT_ActionType &= " FROM [DT_ActionType] "
            GetSQL_DT_ActionType &= sCondition
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
        Return GetSQL_DT_ActionType
    End Function 'GetSQL_DT_ActionType()

    Public Shared Function GetDT_ActionType(ByVal typConnection As clsConnectionVars,
                                       ByVal lDT_ActionTypeID As Long) As DBStructure.cls_DT_ActionType
        GetDT_ActionType = New cls_DT_ActionType()
        Try
            ' Calls the String overload. For ID 7 the search clause is " WHERE [ID] = 7".
            GetDT_ActionType = GetDT_ActionType(typConnection, " WHERE [ID] = " & CStr(lDT_ActionTypeID))
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
    End Function 'GetDT_ActionType()

    ''' <summary>
    ''' Returns only the first matching row, or a default object when nothing matches.
    ''' </summary>
    Friend Shared Function GetDT_ActionType(ByVal typConnection As clsConnectionVars,
                                       ByVal sSearchClause As String) As DBStructure.cls_DT_ActionType
        GetDT_ActionType = New cls_DT_ActionType()
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DT_ActionType(typConnection, sSearchClause)
            Dim dtsDT_ActionTypes As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Populate_DT_ActionType checks for an empty dataset itself, so no check is needed
            ' here.
            GetDT_ActionType = Populate_DT_ActionType(typConnection, dtsDT_ActionTypes, 0)
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
    End Function 'GetDT_ActionType()

    ''' <summary>
    ''' Returns a two-column table, Value (EnumActionType) and Display (Code text), for binding to a
    ''' list control. A transfer type that matches no Case gives a table with no columns.
    ''' </summary>
    Public Shared Function GetActionType(typConnection As clsConnectionVars, eTranferType As EnumTransferType) As DataTable
        GetActionType = New DataTable("Table")
        ' This empty dictionary is replaced at once by LoadActionType, which builds its own.
        _dicActionType = New Dictionary(Of EnumActionType, cls_DT_ActionType)
        Try
            LoadActionType(typConnection)
            ' Text of the separator row that SetCommonActionType puts between the file actions and
            ' the folder actions.
            Dim sValue As String = "-------------------------------------"
            With GetActionType
                'column for ControlValue
                .Columns.Add("Value", GetType(EnumActionType))
                'column for DisplayValue
                .Columns.Add("Display", GetType(String))

                ' The columns are added before this Select, so every branch fills the same
                ' two-column layout.
                Select Case eTranferType
                    Case EnumTransferType.FTP
                        ' Reading a key that is missing from the cache, for example because its
                        ' row is inactive, throws KeyNotFoundException. The Catch then reports it,
                        ' and the caller gets the table with only the rows added before the
                        ' failure.
                        .Rows.Add(EnumActionType.FTP_Upload, _dicActionType(EnumActionType.FTP_Upload).Code)
                        .Rows.Add(EnumActionType.FTP_Download, _dicActionType(EnumActionType.FTP_Download).Code)
                        .Rows.Add(EnumActionType.FTP_Download_And_Remove, _dicActionType(EnumActionType.FTP_Download_And_Remove).Code)
                        .Rows.Add(EnumActionType.FTP_Upload_And_Save, _dicActionType(EnumActionType.FTP_Upload_And_Save).Code)

                        .Rows.Add(EnumActionType.FTP_File_Delete, _dicActionType(EnumActionType.FTP_File_Delete).Code)

                        .Rows.Add(EnumActionType.FTP_File_Move, _dicActionType(EnumActionType.FTP_File_Move).Code)
                        .Rows.Add(EnumActionType.FTP_Folder_Delete, _dicActionType(EnumActionType.FTP_Folder_Delete).Code)
                        .Rows.Add(EnumActionType.FTP_Folder_Move, _dicActionType(EnumActionType.FTP_Folder_Move).Code)
                        .Rows.Add(EnumActionType.FTP_Folder_Create, _dicActionType(EnumActionType.FTP_Folder_Create).Code)

                    Case EnumTransferType.Email
                        .Rows.Add(EnumActionType.Email_GetEmail, _dicActionType(EnumActionType.Email_GetEmail).Code)
                        .Rows.Add(EnumActionType.Email_SendEmail, _dicActionType(EnumActionType.Email_SendEmail).Code)
                        .Rows.Add(EnumActionType.Email_ExtractAttachment, _dicActionType(EnumActionType.Email_ExtractAttachment).Code)

                    Case EnumTransferType.WebServices
                        .Rows.Add(EnumActionType.WebServices_Get, _dicActionType(EnumActionType.WebServices_Get).Code)
                        .Rows.Add(EnumActionType.WebServices_Post, _dicActionType(EnumActionType.WebServices_Post).Code)

                    ' These four transfer types share the same file and folder actions.
                    Case EnumTransferType.Local_PC, EnumTransferType.WindowsNetwork, EnumTransferType.Dropbox, EnumTransferType.GoogleDrive
                        SetCommonActionType(typConnection, GetActionType, sValue)

                End Select 'eTranferType 

            End With
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
    End Function


    ''' <summary>
    ''' Reloads the cache from scratch each time, so inactive or removed rows drop out of it.
    ''' </summary>
    Private Shared Sub LoadActionType(typConnection As clsConnectionVars)

        Try
            _dicActionType = New Dictionary(Of EnumActionType, cls_DT_ActionType)
            Dim sSQL As String = ""
            Dim sSearch As String = ""
            With typConnection.dbcConnector
                ' Only active rows are cached, so inactive action types cannot appear in
                ' GetActionType's lists.
                sSearch = " WHERE ACTIVE = 1 "
                sSQL = GetSQL_DT_ActionType(typConnection, sSearch)
                Dim dtsDTActionTypes As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                ' When the dataset is empty or the read fails, the error is reported and the cache
                ' stays empty.
                Select Case .DatasetIsEmpty(dtsDTActionTypes)
                    Case DBConnector.TrueFalseErrorType.False
                        Dim typActionType As cls_DT_ActionType
                        For i As Integer = 0 To dtsDTActionTypes.Tables(0).Rows.Count - 1
                            typActionType = Populate_DT_ActionType(typConnection, dtsDTActionTypes, i)
                            ' Add throws if two active rows share the same Enum. The Catch reports
                            ' this, and the cache keeps only the entries added before the
                            ' duplicate.
                            _dicActionType.Add(typActionType.Enum, typActionType)
                        Next i
                    Case Else
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select 'typConnection.dbcConnector.DatasetIsEmpty(dtsDTActionTypes)
            End With 'typConnection.dbcConnector
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
    End Sub

    ''' <summary>
    ''' Needs the cache to be filled; it loads the cache itself when the cache is Nothing or empty,
    ''' so it can also run without GetActionType first.
    ''' </summary>
    Private Shared Sub SetCommonActionType(typConnection As clsConnectionVars, ByRef dtbTable As DataTable, sDivider As String)
        Try
            If IsNothing(_dicActionType) Then
                LoadActionType(typConnection)
            End If
            ' An empty cache is reloaded once, which again gives nothing if the table has no
            ' active rows; the lookups below then throw and are reported.
            If _dicActionType.Count = 0 Then
                LoadActionType(typConnection)
            End If
            With dtbTable
                .Rows.Add(EnumActionType.File_Execute, _dicActionType(EnumActionType.File_Execute).Code)
                .Rows.Add(EnumActionType.File_Copy, _dicActionType(EnumActionType.File_Copy).Code)
                .Rows.Add(EnumActionType.File_Delete, _dicActionType(EnumActionType.File_Delete).Code)
                .Rows.Add(EnumActionType.File_Move, _dicActionType(EnumActionType.File_Move).Code)
                .Rows.Add(EnumActionType.File_Zip, _dicActionType(EnumActionType.File_Zip).Code)
                .Rows.Add(EnumActionType.File_Unzip, _dicActionType(EnumActionType.File_Unzip).Code)
                ' The divider row uses EnumActionType.None and the divider text instead of a Code
                ' value, so it has no matching cache entry.
                .Rows.Add(EnumActionType.None, sDivider)
                .Rows.Add(EnumActionType.Folder_Create, _dicActionType(EnumActionType.Folder_Create).Code)
                .Rows.Add(EnumActionType.Folder_Delete, _dicActionType(EnumActionType.Folder_Delete).Code)
            End With
        Catch exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, exp, MsgBoxStyle.Critical)
            Exit Try
        End Try
    End Sub
End Class
