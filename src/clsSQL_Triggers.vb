' Keeps rows of the SQL_Triggers table in step with the database triggers whose definitions they
' hold. Query text is built by the GetSQL_ functions and run through the connector carried in
' clsConnectionVars. Results are turned into cls_SQL_Triggers objects by Populate_SQL_Triggers.
' Insert and update save the row and then call CreateFunctionInDB inside a connector transaction
' that is committed only when every step succeeds and rolled back otherwise. Errors are reported
' through the connection's handler with a critical style.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Reflection
Imports CommonLibrary

''' <summary>
''' class used to manipulate SQL_Triggers Table
''' </summary>
Public Class clsSQL_Triggers

    ''' <summary>
    ''' Copies the row at index iRow (default 0) of the first table into a new cls_SQL_Triggers.
    ''' When the dataset has no rows, the object comes back with its defaults, ID 0 and empty
    ''' strings, which UpdateSQL_Triggers reads as no stored trigger. Column names must match the
    ''' SELECT built by GetSQL_SQL_Triggers.
    ''' </summary>
    Public Shared Function Populate_SQL_Triggers(ByVal dtsDataset As DataSet _
                                                     , ByVal typConnection As clsConnectionVars _
                                                     , Optional ByVal iRow As Integer = 0 _
                                                ) As cls_SQL_Triggers


        Dim sFuncName As String = MethodBase.GetCurrentMethod.Name
        Dim dRow As DataRow
        Dim typSQL_Triggers As New cls_SQL_Triggers
        Dim iIsEmpty As TrueFalseErrorType

        Try
            ' DatasetIsEmpty answers True, False or Error. Only False, meaning rows are present,
            ' leads to loading, and Error is reported from the connector's stored exception.
            iIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If iIsEmpty <> TrueFalseErrorType.Error Then

                '====  Verify and load data ====
                If iIsEmpty = TrueFalseErrorType.False Then
                    ' An iRow beyond the row count throws here and is reported by the catch block,
                    ' which returns the still-empty object.
                    dRow = dtsDataset.Tables(0).Rows(iRow)

                    typSQL_Triggers.ID = dRow("ID")
                    ' ToString turns a DBNull in the text columns into an empty string, so a null
                    ' Name, Description, SQL_Statement or Notes loads as an empty string.
                    typSQL_Triggers.Name = dRow("Name").ToString
                    typSQL_Triggers.Description = dRow("Description").ToString
                    typSQL_Triggers.SQL_Statement = dRow("SQL_Statement").ToString
                    typSQL_Triggers.Notes = dRow("Notes").ToString
                    ' The ID, user and flag columns are assigned without a DBNull check. A null
                    ' there raises a cast exception that the catch reports, leaving only the
                    ' fields set before it.
                    typSQL_Triggers.EnteredByID = dRow("EnteredByID")
                    typSQL_Triggers.LastUserID = dRow("LastUserID")
                    ' Only the two date columns are null-checked; a null date leaves the field at
                    ' its Date default.
                    If Not IsDBNull(dRow("LastUpdated")) Then
                        typSQL_Triggers.LastUpdated = dRow("LastUpdated")
                    End If
                    If Not IsDBNull(dRow("DateEntered")) Then
                        ' DateEntered is converted to text and back with CDate, both under the
                        ' current culture.
                        typSQL_Triggers.DateEntered = CDate(dRow("DateEntered").ToString())
                    End If

                    typSQL_Triggers.ReleaseFromBase = dRow("ReleaseFromBase")
                    typSQL_Triggers.ReleaseFromCustomerHere = dRow("ReleaseFromCustomerHere")
                    typSQL_Triggers.Active = dRow("Active")

                    dRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(sFuncName _
                                                    , typConnection.dbcConnector.GetErrorException _
                                                    , MsgBoxStyle.Critical
                                                    )
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(sFuncName _
                                                , ex _
                                                , MsgBoxStyle.Critical
                                                )

        End Try


        Return typSQL_Triggers

    End Function

    ''' <summary>
    ''' Saves the changed fields of an existing row and rebuilds its trigger, returning True only
    ''' after a successful commit. The steps run in a set order: read the stored name, begin the
    ''' transaction, run the UPDATE, drop the trigger under the old name if it was renamed, drop and
    ''' re-create it under the current name, then commit. Any False result rolls back and reports
    ''' the connector's last error.
    ''' </summary>
    Public Shared Function UpdateSQL_Triggers(ByVal typSQL_Triggers As cls_SQL_Triggers _
                                              , ByVal typConnection As clsConnectionVars) As Boolean

        Dim sFuncName As String = MethodBase.GetCurrentMethod.Name
        Dim bResult As Boolean = False
        Dim sSQL As String = ""
        Dim sOldName As String = ""

        Try
            ' The stored name is read first so a trigger created under a previous name can be dropped.
            sOldName = GetSQL_Triggers(typSQL_Triggers.ID, typConnection).Name

            ' The stored name is read before the transaction opens. When the ID is not found the
            ' name is empty, and no rename drop is attempted.
            typConnection.dbcConnector.BeginTransaction()

            '====  Prepare SQL statement ====
            sSQL = GetSQL_Update_SQL_Triggers(typSQL_Triggers, typConnection)

            '====  Save changes ====
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            '====  Drop the trigger under its previous name ===
            If bResult = True AndAlso sOldName <> "" AndAlso sOldName <> typSQL_Triggers.Name Then
                ' Example: for a row renamed from TrA to TrB, TrA is dropped here. TrB is then
                ' handled by CreateFunctionInDB, which drops any existing TrB before running the
                ' new statement.
                bResult = typConnection.dbcConnector.ExecSQL(GET_SQL_DropFunctionIfExists(typConnection, sOldName))
            End If

            '====  Create a function in the DB ===
            If bResult = True Then
                ' Runs after the UPDATE, so the trigger created matches the text just saved. With
                ' Active = 0 it only drops the trigger.
                bResult = CreateFunctionInDB(typConnection, typSQL_Triggers)
            End If

            '====  Check the result ====
            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If
            If bResult = False Then
                ' Reached on any failed step, including a failed commit.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(sFuncName _
                                                    , typConnection.dbcConnector.GetErrorException _
                                                    , MsgBoxStyle.Critical
                                                    )
            End If

        Catch ex As Exception
            ' An exception also rolls back before being reported, and the function then returns
            ' bResult as last set.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(sFuncName _
                                                , ex _
                                                , MsgBoxStyle.Critical
                                                )

        End Try

        Return bResult


    End Function

    ''' <summary>
    ''' Adds a new row and creates its trigger in one transaction. It follows the same save, create
    ''' and commit order as UpdateSQL_Triggers but has no rename handling. Returns True only when
    ''' the INSERT, the trigger creation and the commit all succeed.
    ''' </summary>
    Public Shared Function InsertSQL_Triggers(ByVal typSQL_Triggers As cls_SQL_Triggers _
                                                , ByVal typConnection As clsConnectionVars) As Boolean

        Dim sFuncName As String = MethodBase.GetCurrentMethod.Name
        Dim bResult As Boolean = False
        Dim sSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()

            '====  Prepare SQL statement ====
            sSQL = GetSQL_Insert_SQL_Triggers(typSQL_Triggers, typConnection)

            '====  Save changes ====
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            '====  Create a function in the DB ===
            If bResult = True Then
                ' With Active = 0 this only drops any existing trigger of the same name and
                ' succeeds without creating one.
                bResult = CreateFunctionInDB(typConnection, typSQL_Triggers)
            End If

            '====  Check the result ====
            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(sFuncName _
                                                    , typConnection.dbcConnector.GetErrorException _
                                                    , MsgBoxStyle.Critical
                                                    )
                ' Unlike UpdateSQL_Triggers, the connector's stored error is cleared here once it
                ' has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(sFuncName _
                                                , ex _
                                                , MsgBoxStyle.Critical
                                                )

        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Builds the INSERT for every column except ID, after checking that Name, Description,
    ''' SQL_Statement and Notes are not empty. The first empty field is reported and an empty string
    ''' is returned. An exception instead yields an EXEC LogCriticalError statement naming this
    ''' function, so a caller that runs the result executes that procedure in place of a partial
    ''' INSERT.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SQL_Triggers(ByVal typSQL_Triggers As cls_SQL_Triggers _
                                                        , ByVal typConnection As clsConnectionVars) As String

        Dim sFuncName As String = MethodBase.GetCurrentMethod.Name
        Dim sSQL As String = ""

        sSQL = ""
        Try
            With typSQL_Triggers
                'Verify Data


                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(sFuncName _
                                                        , "[Name] cannot be empty." _
                                                        , MsgBoxStyle.Critical
                                                        )
                    Return sSQL
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(sFuncName _
                                                        , "[Description] cannot be empty." _
                                                        , MsgBoxStyle.Critical
                                                        )
                    Return sSQL
                End If
                If .SQL_Statement = "" Then
                    typConnection.chlHandler.Err_Handler(sFuncName _
                                                        , "[SQL_Statement] cannot be empty." _
                                                        , MsgBoxStyle.Critical
                                                        )
                    Return sSQL
                End If
                If .Notes = "" Then
                    typConnection.chlHandler.Err_Handler(sFuncName _
                                                        , "[Notes] cannot be empty." _
                                                        , MsgBoxStyle.Critical
                                                        )
                    Return sSQL
                End If

                sSQL = " INSERT INTO [SQL_Triggers] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Name] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [SQL_Statement] "
                sSQL = sSQL & ", [Notes] "
                sSQL = sSQL & ", [EnteredByID] "
                sSQL = sSQL & ", [LastUserID] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [DateEntered] "
                sSQL = sSQL & ", [ReleaseFromBase] "
                sSQL = sSQL & ", [ReleaseFromCustomerHere] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Text values go through the connector's Str2SQL and dates through Date2SQL. The
                ' vbCrLf after some values only breaks lines in the statement text.
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description) & vbCrLf
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SQL_Statement) & vbCrLf
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes) & vbCrLf
                ' Numeric IDs and the three flags are written unquoted as plain digits with CStr.
                sSQL = sSQL & ", " & CStr(.EnteredByID)
                sSQL = sSQL & ", " & CStr(.LastUserID)
                ' LastUpdated and DateEntered are written from the object as they are, including a
                ' Date default when never set. The UPDATE differs: it uses the server clock and
                ' replaces early DateEntered values.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                sSQL = sSQL & ", " & CStr(.ReleaseFromBase)
                sSQL = sSQL & ", " & CStr(.ReleaseFromCustomerHere)
                sSQL = sSQL & ", " & CStr(.Active)
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & sFuncName & "'"
            typConnection.chlHandler.Err_Handler(sFuncName _
                                                , ex _
                                                , MsgBoxStyle.Critical
                                                )
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the row with the given ID. It first runs the
    ''' same four non-empty checks as the INSERT, returning an empty string on the first failure.
    ''' </summary>
    Public Shared Function GetSQL_Update_SQL_Triggers(ByVal typSQL_Triggers As cls_SQL_Triggers _
                                                        , ByVal typConnection As clsConnectionVars) As String

        Dim sFuncName As String = MethodBase.GetCurrentMethod.Name
        Dim sSQL As String = ""

        sSQL = ""
        Try
            With typSQL_Triggers

                'Verify Data
        
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(sFuncName _
                                                        , "[Name] cannot be empty." _
                                                        , MsgBoxStyle.Critical
                                                        )
                    Return sSQL
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(sFuncName _
                                                        , "[Description] cannot be empty." _
                                                        , MsgBoxStyle.Critical
                                                        )
                    Return sSQL
                End If
                If .SQL_Statement = "" Then
                    typConnection.chlHandler.Err_Handler(sFuncName _
                                                        , "[SQL_Statement] cannot be empty." _
                                                        , MsgBoxStyle.Critical
                                                        )
                    Return sSQL
                End If
                If .Notes = "" Then
                    typConnection.chlHandler.Err_Handler(sFuncName _
                                                        , "[Notes] cannot be empty." _
                                                        , MsgBoxStyle.Critical
                                                        )
                    Return sSQL
                End If

                ' A DateEntered before 1901-01-01, such as an unset Date of 0001-01-01, is
                ' replaced with the current time on the passed object itself, so the caller sees
                ' the new value after this call.
                If .DateEntered < CDate("1901/01/01") Then
                    .DateEntered = Date.Now
                End If

                sSQL = " UPDATE [SQL_Triggers] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [SQL_Statement] = " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
                sSQL = sSQL & ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL = sSQL & ", [EnteredByID] = " & .EnteredByID
                sSQL = sSQL & ", [LastUserID] = " & .LastUserID
                ' LastUpdated is taken from the server's getdate(), not from the object.
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                ' Integer fields are joined with &, which converts them to their digit text.
                sSQL = sSQL & ", [ReleaseFromBase] = " & .ReleaseFromBase
                sSQL = sSQL & ", [ReleaseFromCustomerHere] = " & .ReleaseFromCustomerHere
                sSQL = sSQL & ", [Active] = " & .Active
                ' The WHERE matches on ID alone. An ID of 0, as on an unloaded object, touches no
                ' row unless a row has that ID.
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & sFuncName & "'"
            typConnection.chlHandler.Err_Handler(sFuncName _
                                                , ex _
                                                , MsgBoxStyle.Critical
                                                )
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds a DELETE of the row with the object's ID. It returns the text only; nothing here runs
    ''' it or drops the matching database trigger.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SQL_Triggers(ByVal typSQL_Triggers As cls_SQL_Triggers _
                                                        , ByVal typConnection As clsConnectionVars) As String

        Dim sFuncName As String = MethodBase.GetCurrentMethod.Name
        Dim sSQL As String = ""

        sSQL = ""
        Try
            sSQL = " DELETE [SQL_Triggers] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typSQL_Triggers.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & sFuncName & "'"
            typConnection.chlHandler.Err_Handler(sFuncName _
                                                        , ex _
                                                        , MsgBoxStyle.Critical
                                                        )

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns the SELECT of all twelve columns with sCondition appended as is. The FROM clause
    ''' already ends with a space, so the condition can start directly with WHERE or ORDER BY, e.g.
    ''' WHERE [ID] = 5. The default empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_SQL_Triggers(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sFuncName As String = MethodBase.GetCurrentMethod.Name
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [Name] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & ", [SQL_Statement] "
            sSQL = sSQL & ", [Notes] "
            sSQL = sSQL & ", [EnteredByID] "
            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [DateEntered] "
            sSQL = sSQL & ", [ReleaseFromBase] "
            sSQL = sSQL & ", [ReleaseFromCustomerHere] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & " FROM [SQL_Triggers] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & sFuncName & "'"
            typConnection.chlHandler.Err_Handler(sFuncName _
                                                , ex _
                                                , MsgBoxStyle.Critical
                                                )

        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Loads one trigger by building " WHERE [ID] = " plus the number and passing it to the search
    ''' overload; for example, 42 gives " WHERE [ID] = 42". An unknown ID returns a default object
    ''' with ID 0 and an empty Name.
    ''' </summary>
    Public Shared Function GetSQL_Triggers(ByVal lSQL_TriggersID As Int64, ByVal typConnection As clsConnectionVars) As cls_SQL_Triggers
        Dim sFuncName As String = MethodBase.GetCurrentMethod.Name
        Dim typSQL_Triggers As New cls_SQL_Triggers

        Try
            typSQL_Triggers = GetSQL_Triggers(" WHERE [ID] = " & lSQL_TriggersID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(sFuncName _
                                                , ex _
                                                , MsgBoxStyle.Critical
                                                )

        End Try

        Return typSQL_Triggers
    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and fills an object from the first returned row only;
    ''' any further matches are ignored.
    ''' </summary>
    Public Shared Function GetSQL_Triggers(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SQL_Triggers
        Dim sFuncName As String = MethodBase.GetCurrentMethod.Name
        Dim typSQL_Triggers As New cls_SQL_Triggers
        Dim dstDataset As DataSet
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_SQL_Triggers(typConnection, sSearchClause)
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            typSQL_Triggers = Populate_SQL_Triggers(dstDataset, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(sFuncName _
                                                , ex _
                                                , MsgBoxStyle.Critical
                                                )

        End Try

        Return typSQL_Triggers
    End Function

    ''' <summary>
    ''' Tells whether a row other than lExceptID already uses the name sCode. When editing row 7,
    ''' passing 7 lets the row keep its own name. The default 0 checks every row whose ID is not 0.
    ''' Returns True only when at least one match is found; a query error or an exception is
    ''' reported and gives False.
    ''' </summary>
    Public Shared Function IsExist_SQL_Triggers(ByVal sCode As String _
                            , ByVal typConnection As clsConnectionVars _
                            , Optional ByVal lExceptID As Int64 = 0 _
                            ) As Boolean

        Dim sFuncName As String = MethodBase.GetCurrentMethod.Name
        Dim bResult As Boolean = False

        Try
            Dim dstDataset As DataSet
            Dim iIsEmpty As TrueFalseErrorType
            Dim sSQL As String = ""

            '====  Get dataset ====
            sSQL = GetSQL_SQL_Triggers(typConnection, _
                    " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) _
                    & " AND [ID] <> " & CStr(lExceptID))


            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            '====  Verify dataset is empty ====
            iIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            ' The answer is inverted: an empty dataset (True) means no other row uses the name, so
            ' False is returned.
            Select Case iIsEmpty
                Case TrueFalseErrorType.Error
                    'There is an error executing this code
                    typConnection.chlHandler.Err_Handler(sFuncName _
                              , typConnection.dbcConnector.GetErrorException _
                              , MsgBoxStyle.Critical
                              )
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case Else
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(sFuncName _
                                                , ex _
                                                , MsgBoxStyle.Critical
                                                )

        End Try


        Return bResult


    End Function

    ''' <summary>
    ''' Drops any existing trigger under the row's name, then runs SQL_Statement to create it again.
    ''' Nothing is created when Active is 0. Nothing is created either when the database is not
    ''' named DEVELOPMENT (in any letter case) and neither ReleaseFromBase nor
    ''' ReleaseFromCustomerHere is -1. The drop has still run in those cases. Returns the drop's
    ''' result when creation is skipped, otherwise the result of running the statement.
    ''' </summary>
    Public Shared Function CreateFunctionInDB(ByVal typConnection As clsConnectionVars, ByVal typSQLTrigger As cls_SQL_Triggers, Optional ByVal sType As String = "TR") As Boolean
        Dim bResult As Boolean = True, sSQL As String = ""

        Try
            sSQL = clsSQL_Triggers.GET_SQL_DropFunctionIfExists(typConnection, typSQLTrigger.Name, sType)
            ' The drop runs before the Active check, so saving a row as inactive removes its
            ' trigger from the database.
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)


            'Create the function on SQL server
            If typSQLTrigger.Active = 0 Then
                Return bResult
            End If

            ' Example: on a database named Sales with ReleaseFromBase = 0 and
            ' ReleaseFromCustomerHere = -1, the statement still runs; with both flags at 0 the
            ' function returns here. On DEVELOPMENT the flags are not checked.
            If typConnection.dbcConnector.DatabaseName.ToUpper <> "DEVELOPMENT" AndAlso Not (typSQLTrigger.ReleaseFromCustomerHere = -1) And Not (typSQLTrigger.ReleaseFromBase = -1) Then
                Return bResult
            End If

            sSQL = typSQLTrigger.SQL_Statement

            ' SQL_Statement is executed unchanged, and only when the drop succeeded.
            If bResult Then
                bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception is reported and turned into False, so the insert and update callers
            ' roll back.
            bResult = False

        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Builds an IF EXISTS check on sys.objects by name and type, followed by DROP TRIGGER for that
    ''' name in the dbo schema. In the check, single quotes are doubled for the string literals. In
    ''' the DROP, ']' is doubled for the bracketed identifier, so a name like a]b becomes
    ''' [dbo].[a]]b]. The DROP is always DROP TRIGGER, whatever sType is passed.
    ''' </summary>
    Public Shared Function GET_SQL_DropFunctionIfExists(ByVal typConnection As clsConnectionVars, ByVal sName As String, Optional ByVal sType As String = "TR") As String
        Dim sSQL As String = ""

        Try
            sSQL = " IF EXISTS (SELECT * FROM sys.objects WHERE [name] = '" & Replace(sName, "'", "''") & "' AND [type] = '" & Replace(sType, "'", "''") & "')" & vbCrLf
            sSQL &= " DROP TRIGGER [dbo].[" & Replace(sName, "]", "]]") & "]" & vbCrLf

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Lists non-system procedures, triggers and functions with their source text, filtered to one
    ''' xtype when sType is given, e.g. 'TR'. After a failed query it reports the error and still
    ''' returns the connector's dataset. If an exception comes before the dataset is set, a new
    ''' empty DataSet is returned.
    ''' </summary>
    Public Shared Function GetListOfUserDefinedFunctions(ByVal typConnection As clsConnectionVars, Optional ByVal sType As String = "") As DataSet
        Dim dstDataSet As New DataSet

        Try

            Dim sSQL As String = ""

            ' Joins sys.objects to the older sysobjects and syscomments views. Because syscomments
            ' splits long source into several rows, one object can appear more than once, each row
            ' holding part of [text].
            sSQL = "SELECT  o.name as Name , [text] as SQLText , so.[xtype] AS [Type] , so.[id] , o.[modify_date] AS [LastUpdated]  "
            sSQL &= " , CASE WHEN so.xtype = 'P' THEN 'Stored Procedure' "
            sSQL &= " WHEN so.xtype = 'TR' THEN 'Trigger' "
            sSQL &= " WHEN so.xtype = 'TF' OR so.xtype = 'FN' OR so.xtype = 'IF' THEN 'User Defined Function' "
            sSQL &= "  ELSE 'Unknown'     END      AS [TypeDesc] "
            sSQL &= " FROM   sys.objects o   INNER JOIN sysobjects so ON o.object_id = so.id  "
            sSQL &= " INNER JOIN syscomments c ON so.id = c.id   "
            sSQL &= " WHERE  so.xtype IN ('P','TR', 'TF', 'FN','IF') AND so.Category = 0 AND (OBJECTPROPERTY(so.id,N'IsMSShipped') = 0) "
            ' In LIKE, [_] matches a literal underscore, so only names beginning with sp_ are
            ' excluded, not every name beginning with sp followed by any character.
            sSQL &= " AND o.name not like 'sp[_]%' "
            sSQL &= " AND O.name <> 'POD_Online_Update'  "

            If sType <> "" Then
                sSQL &= " AND so.xtype = '" & Replace(sType, "'", "''") & "'"
            End If

            ' Ordering by object_id first keeps the rows of one object together.
            sSQL &= " ORDER BY o.object_id, TypeDesc, o.name  "

            dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dstDataSet) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return dstDataSet
    End Function

End Class
