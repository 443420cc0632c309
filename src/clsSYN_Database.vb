' Reads, writes and checks rows of the SYN_Database table by building SQL text by hand and running
' it through the connector held in a clsConnectionVars. The GetSQL_ builders produce INSERT,
' UPDATE, DELETE and SELECT strings, and the Insert and Update wrappers execute them.
' GetSYN_Database runs the SELECT and hands the first row to Populate_SYN_Database, which fills a
' cls_SYN_Database. IsExist_SYN_Database relies on an ID of 0 meaning no row was found. GetDetails
' serves the iGetDetails lookup contract through the handler's own database object instead of a
' clsConnectionVars.
Imports CentralHandlerLibrary.Handler
Imports DBConnector.DBConnection
Imports DBConnector
Imports AdvancedTextBox

''' <summary>
''' Except for GetDetails, every member is Shared, so callers use the class without creating an
''' instance. Each method reports its failures through chlHandler.Err_Handler rather than throwing,
''' and then returns its initial value.
''' </summary>
Public Class clsSYN_Database
    Implements iGetDetails

#Region "Populate from dataset function"
    ''' <summary>
    ''' Always returns a new object, even on failure. If the dataset is empty, or an error is
    ''' reported before any field is assigned, ID stays 0, which IsExist_SYN_Database and other
    ''' callers read as "not found". lRow picks the row of the first table; an index past the end
    ''' throws, and the exception is reported by the Catch block.
    ''' </summary>
    Public Shared Function Populate_SYN_Database(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SYN_Database
        Populate_SYN_Database = New cls_SYN_Database
        Dim drwDataRow As DataRow

        Try
            ' The connector returns a three-way result. Error reports the connector's stored
            ' exception, True (empty) leaves the default object untouched, and only False reads a
            ' row.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    drwDataRow = dtsDataset.Tables(0).Rows(lRow)
                    ' ID, DatabaseGroupID, Active and UserID are cast straight from the column. A
                    ' DBNull there throws partway through, leaving the earlier fields already set
                    ' on the returned object. Text columns use ToString, so DBNull becomes "".
                    Populate_SYN_Database.ID = drwDataRow("ID")
                    Populate_SYN_Database.Code = drwDataRow("Code").ToString
                    Populate_SYN_Database.Name = drwDataRow("Name").ToString
                    Populate_SYN_Database.DBServerAddress = drwDataRow("DBServerAddress").ToString
                    Populate_SYN_Database.DBServerPortNo = drwDataRow("DBServerPortNo").ToString
                    Populate_SYN_Database.DBName = drwDataRow("DBName").ToString
                    Populate_SYN_Database.DBUserName = drwDataRow("DBUserName").ToString
                    Populate_SYN_Database.DBUserPassword = drwDataRow("DBUserPassword").ToString
                    Populate_SYN_Database.DatabaseGroupID = drwDataRow("DatabaseGroupID")
                    Populate_SYN_Database.Active = drwDataRow("Active")
                    Populate_SYN_Database.Notes = drwDataRow("Notes").ToString
                    ' LastUpdated is guarded because a null date cannot be assigned to a Date
                    ' field. When the column is null, the field keeps Date's default value.
                    If Not IsDBNull(drwDataRow("LastUpdated")) Then Populate_SYN_Database.LastUpdated = drwDataRow("LastUpdated")
                    Populate_SYN_Database.UserID = drwDataRow("UserID")
                    drwDataRow = Nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Update Function"
    ''' <summary>
    ''' The SQL builder does the validation. When a required field is empty, it reports the problem
    ''' itself and returns "", and that string is still passed on to ExecSQL here. The result is
    ''' True only when ExecSQL reports success.
    ''' </summary>
    Public Shared Function UpdateSYN_Database(ByVal typSYN_Database As cls_SYN_Database, ByVal typConnection As clsConnectionVars) As Boolean

        UpdateSYN_Database = False
        Try
            Dim sSQLquery As String = ""

            sSQLquery = GetSQL_Update_SYN_Database(typSYN_Database, typConnection)
            UpdateSYN_Database = typConnection.dbcConnector.ExecSQL(sSQLquery)
            ' The second report covers failures inside ExecSQL, using the exception the connector
            ' stored. The Catch block below covers exceptions thrown in this method.
            If Not UpdateSYN_Database Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Insert function"
    ''' <summary>
    ''' Works the same way as UpdateSYN_Database, but with the INSERT text. ID is not written, so
    ''' the new row's ID is not read back into typSYN_Database.
    ''' </summary>
    Public Shared Function InsertSYN_Database(ByVal typSYN_Database As cls_SYN_Database, ByVal typConnection As clsConnectionVars) As Boolean

        InsertSYN_Database = False
        Try
            Dim sSQLquery As String = ""

            sSQLquery = GetSQL_Insert_SYN_Database(typSYN_Database, typConnection)
            InsertSYN_Database = typConnection.dbcConnector.ExecSQL(sSQLquery)
            If Not InsertSYN_Database Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "SQL INSERT query Function"
    ''' <summary>
    ''' The required fields are checked in a fixed order: Code, Name, DBServerAddress,
    ''' DBServerPortNo, DBName, DBUserName. Only the first empty one is reported, and the function
    ''' returns "". DBUserPassword and Notes may be empty.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SYN_Database(ByVal typSYN_Database As cls_SYN_Database, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_SYN_Database = ""
        Try
            With typSYN_Database
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                If .DBServerAddress = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DBServerAddress] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                If .DBServerPortNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DBServerPortNo] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                If .DBName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DBName] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                If .DBUserName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DBUserName] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If


                ' The column list and the VALUES list below must stay in the same order and have
                ' the same count. Adding a column means adding it in both places.
                GetSQL_Insert_SYN_Database = " INSERT INTO [SYN_Database] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & " ( "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & "  [Code] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", [Name] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", [DBServerAddress] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", [DBServerPortNo] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", [DBName] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", [DBUserName] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", [DBUserPassword] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", [DatabaseGroupID] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", [Active] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", [Notes] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", [LastUpdated] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", [UserID] "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & " ) "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & " VALUES "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & " ( "
                ' Text values go through Str2SQL, while the numeric fields are concatenated bare.
                ' DatabaseGroupID 3 and UserID 12 therefore appear as ", 3" and ", 12".
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & "  " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", " & typConnection.dbcConnector.Str2SQL(.DBServerAddress)
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", " & typConnection.dbcConnector.Str2SQL(.DBServerPortNo)
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", " & typConnection.dbcConnector.Str2SQL(.DBName)
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", " & typConnection.dbcConnector.Str2SQL(.DBUserName)
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", " & typConnection.dbcConnector.Str2SQL(.DBUserPassword)
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", " & .DatabaseGroupID
                ' CInt turns the YesNoType value into its underlying integer, so the Active column
                ' stores the enum's number, not its name.
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", " & CInt(.Active)
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' LastUpdated comes from the database server's clock via getdate(), so the
                ' object's own LastUpdated value is ignored on insert.
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", getdate() "
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & ", " & .UserID
                GetSQL_Insert_SYN_Database = GetSQL_Insert_SYN_Database & " ) "
            End With
        Catch ex As Exception
            ' On an exception, the returned text becomes a call to the LogCriticalError procedure
            ' with this method's name. A caller that runs the string executes that call instead of
            ' a partial INSERT.
            GetSQL_Insert_SYN_Database = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "SQL UPDATE query Function"
    ''' <summary>
    ''' Uses the same required-field checks and order as the INSERT builder. Every column except ID
    ''' is rewritten from the object, so fields the caller left at their defaults overwrite the
    ''' stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_SYN_Database(ByVal typSYN_Database As cls_SYN_Database, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_SYN_Database = ""
        Try
            With typSYN_Database
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                If .DBServerAddress = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DBServerAddress] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                If .DBServerPortNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DBServerPortNo] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                If .DBName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DBName] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                If .DBUserName = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[DBUserName] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If

                GetSQL_Update_SYN_Database = " UPDATE [SYN_Database] "
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & " SET "
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & ", [DBServerAddress] = " & typConnection.dbcConnector.Str2SQL(.DBServerAddress)
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & ", [DBServerPortNo] = " & typConnection.dbcConnector.Str2SQL(.DBServerPortNo)
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & ", [DBName] = " & typConnection.dbcConnector.Str2SQL(.DBName)
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & ", [DBUserName] = " & typConnection.dbcConnector.Str2SQL(.DBUserName)
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & ", [DBUserPassword] = " & typConnection.dbcConnector.Str2SQL(.DBUserPassword)
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & ", [DatabaseGroupID] = " & .DatabaseGroupID
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & ", [Active] = " & CInt(.Active)
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                ' As on insert, LastUpdated is stamped by the server on every update.
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & ", [LastUpdated] = getdate() "
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & ", [UserID] = " & .UserID
                ' The row is chosen only by ID. For ID 42, the tail of the statement becomes "
                ' WHERE  [ID]  = 42".
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & " WHERE "
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & " [ID] "
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & " = "
                GetSQL_Update_SYN_Database = GetSQL_Update_SYN_Database & .ID
            End With
        Catch ex As Exception
            GetSQL_Update_SYN_Database = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "SQL DELETE query Function"

    ''' <summary>
    ''' No fields are validated, and only ID is used. For ID 42, the result is " DELETE
    ''' [SYN_Database]  WHERE  [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_Delete_SYN_Database(ByVal typSYN_Database As cls_SYN_Database, ByVal typConnection As clsConnectionVars) As String


        GetSQL_Delete_SYN_Database = ""
        Try
            GetSQL_Delete_SYN_Database = " DELETE [SYN_Database] "
            GetSQL_Delete_SYN_Database = GetSQL_Delete_SYN_Database & " WHERE "
            GetSQL_Delete_SYN_Database = GetSQL_Delete_SYN_Database & " [ID] = " & typSYN_Database.ID
        Catch ex As Exception
            GetSQL_Delete_SYN_Database = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "SQL SELECT query Function"
    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must carry its own leading
    ''' space and keyword, for example " WHERE [ID] = 5". With the default "", every row is
    ''' selected. The column names match the ones Populate_SYN_Database reads.
    ''' </summary>
    Public Shared Function GetSQL_SYN_Database(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_SYN_Database = ""
        Try

            GetSQL_SYN_Database = " SELECT "
            GetSQL_SYN_Database = GetSQL_SYN_Database & "  [ID] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [Code] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [Name] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [DBServerAddress] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [DBServerPortNo] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [DBName] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [DBUserName] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [DBUserPassword] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [DatabaseGroupID] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [Active] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [Notes] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [LastUpdated] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & ", [UserID] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & " FROM [SYN_Database] "
            GetSQL_SYN_Database = GetSQL_SYN_Database & sCondition
        Catch ex As Exception
            GetSQL_SYN_Database = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get object function"
    ''' <summary>
    ''' Turns the numeric ID into a WHERE clause and delegates to the String overload. For an ID of
    ''' 5, the clause is " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSYN_Database(ByVal lSYN_DatabaseID As Long, ByVal typConnection As clsConnectionVars) As cls_SYN_Database
        GetSYN_Database = New cls_SYN_Database
        Try
            GetSYN_Database = GetSYN_Database(" WHERE [ID] = " & lSYN_DatabaseID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Only row 0 of the result is used. If the clause matches several rows, the first one returned
    ''' wins. If it matches none, the default object with ID 0 comes back.
    ''' </summary>
    Public Shared Function GetSYN_Database(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SYN_Database
        GetSYN_Database = New cls_SYN_Database
        Try
            Dim sSQLquery As String = ""

            sSQLquery = GetSQL_SYN_Database(typConnection, sSearchClause)
            GetSYN_Database = Populate_SYN_Database(typConnection.dbcConnector.GetDataSet(sSQLquery), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "function to check if a record exist already"
    ''' <summary>
    ''' A record counts as existing when the lookup returns an ID above 0. lExceptID excludes one
    ''' row so that an edited record does not clash with itself. With Code "ABC" and lExceptID 7,
    ''' any other row coded "ABC" returns True. With the default 0, any matching row with a positive
    ''' ID counts.
    ''' </summary>
    Public Shared Function IsExist_SYN_Database(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean


        IsExist_SYN_Database = False
        Try

            If GetSYN_Database(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [SYN_Database].[ID] <> " & lExceptID, typConnection).ID > 0 Then
                IsExist_SYN_Database = True
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

#End Region

#Region "GetDetails function"
    ''' <summary>
    ''' Implements the lookup used by the search text box. The ByRef parameters carry both the
    ''' search key in and the matched ID, Code and Name out. The method returns True only when
    ''' exactly one row matches. It queries through chlHandler.DatabaseObject, so no
    ''' clsConnectionVars is needed.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails

        GetDetails = False
        Try
            Dim sSQLquery As String = ""

            ' For Code and Name searches, the query is wrapped in an outer SELECT TOP 2. Two rows
            ' are enough to tell a unique match from an ambiguous one without fetching every
            ' duplicate.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then

                sSQLquery = sSQLquery & " SELECT TOP 2 * FROM ("
            End If

            sSQLquery = sSQLquery & " SELECT "
            sSQLquery = sSQLquery & "  [SYN_Database].[ID] "
            sSQLquery = sSQLquery & ", [SYN_Database].[Code] "
            sSQLquery = sSQLquery & ", [SYN_Database].[Name] "
            sSQLquery = sSQLquery & " FROM [SYN_Database] "

            ' An ID search filters the inner query directly and needs no wrapper, because a single
            ' ID is expected to match at most one row.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQLquery = sSQLquery & " WHERE [SYN_Database].[ID] = " & lID
            Else
                ' The alias lets the outer WHERE refer to the inner columns by their plain names,
                ' Code and Name.
                sSQLquery = sSQLquery & " ) As [SYN_Database] "
                sSQLquery = sSQLquery & " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQLquery = sSQLquery & " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        ' A Description search compares against the Name column, so the
                        ' sDescription passed in is matched against SYN_Database.Name.
                        sSQLquery = sSQLquery & " Name = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQLquery)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' More than one row means the key is ambiguous. The method returns False and
                    ' leaves the ByRef values as they were passed in.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        ' Exactly one row: its values are written back through the ByRef
                        ' parameters, overwriting the search inputs with the stored Code, Name and
                        ' ID.
                        sCode = dtsDataset.Tables(0).Rows(0).Item("Code")
                        sDescription = dtsDataset.Tables(0).Rows(0).Item("Name")
                        lID = dtsDataset.Tables(0).Rows(0).Item("ID")
                        Return True
                    End If
            End Select
        Catch ex As Exception
            ' After an exception, the function returns its initial False. Any ByRef parameters
            ' already assigned before the exception keep their new values.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region


End Class

''' <summary>
''' A plain data holder for one SYN_Database row. Its String fields start as "", so the builders'
''' empty checks work on a fresh object.
''' </summary>
Public Class cls_SYN_Database

    ''' <summary>
    ''' Stays 0 until filled from a row, and 0 is the value callers treat as "no record".
    ''' </summary>
    Public ID As Long
    Public Code As String = ""
    Public Name As String = ""
    Public DBServerAddress As String = ""
    ''' <summary>
    ''' Held as text, so the builders quote it through Str2SQL rather than writing it as a number.
    ''' </summary>
    Public DBServerPortNo As String = ""
    Public DBName As String = ""
    Public DBUserName As String = ""
    Public DBUserPassword As String = ""
    Public DatabaseGroupID As Long

    ''' <summary>
    ''' New objects default to Yes, so an insert without an explicit value stores an active row.
    ''' </summary>
    Public Active As YesNoType = YesNoType.Yes
    Public Notes As String = ""
    ''' <summary>
    ''' Only set when the column is non-null. It is never written back, because the server stamps
    ''' this column on insert and update.
    ''' </summary>
    Public LastUpdated As Date
    Public UserID As Long
End Class
