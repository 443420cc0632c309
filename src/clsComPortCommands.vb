' Maps rows of the ComPortCommands table to and from cls_ComPortCommands objects by building SQL
' text and running it through the connector held in clsConnectionVars. The GetSQL_ builders
' produce statements; UpdateComPortCommands and InsertComPortCommands execute them, while
' GetComPortCommands selects through GetSQL_ComPortCommands and passes the DataSet to
' Populate_ComPortCommands. Errors go to the shared handler instead of being thrown, so each
' public method still returns a value after failure: an empty string, False, True or a default
' object, depending on the method. GetDetails answers the iGetDetails lookup by ID, Code or
' Description.
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports DBConnector
Imports System.Data.SqlClient
Imports System.Web
Imports System.Reflection

Public Class clsComPortCommands
    Implements iGetDetails

    ''' <summary>
    ''' Copies row lRow of the first table into a new object, using the first row by default. A
    ''' DatasetIsEmpty result of False means there is data. On True the caller gets the fresh object
    ''' with its defaults: empty strings, zero ID and Active Yes. On Error or an exception it gets
    ''' that same default object after the handler runs, so the return value alone cannot tell "not
    ''' found" from failure.
    ''' </summary>
    Public Shared Function Populate_ComPortCommands(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_ComPortCommands
        Dim typComPortCommands As cls_ComPortCommands = New cls_ComPortCommands
        Try
            Dim bDataReady As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case bDataReady
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typComPortCommands.ID = .Item("ID")
                        typComPortCommands.Code = .Item("Code").ToString
                        typComPortCommands.Description = .Item("Description").ToString
                        typComPortCommands.ComPort = .Item("ComPort").ToString
                        typComPortCommands.BaudRate = .Item("BaudRate").ToString
                        typComPortCommands.Databits = .Item("Databits").ToString
                        typComPortCommands.Parity = .Item("Parity").ToString
                        typComPortCommands.StopBits = .Item("StopBits").ToString
                        typComPortCommands.BufferSize = .Item("BufferSize")
                        typComPortCommands.ComMessage = .Item("ComMessage").ToString
                        typComPortCommands.UserID = .Item("UserID")
                        ' Both dates may be DBNull in the row; skipping them leaves the field at
                        ' the Date default instead of failing on the assignment.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typComPortCommands.LastUpdated = .Item("LastUpdated")
                        End If
                        If Not IsDBNull(.Item("Created")) Then
                            typComPortCommands.Created = .Item("Created")
                        End If
                        typComPortCommands.Active = .Item("Active")
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Populate_ComPortCommands = typComPortCommands
    End Function

    ''' <summary>
    ''' Builds the UPDATE text and executes it, returning ExecSQL's success flag. Any failure is
    ''' reported through the handler and returns False, including an exception while building.
    ''' </summary>
    Public Shared Function UpdateComPortCommands(ByVal typComPortCommands As cls_ComPortCommands, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            ' When Code or Description is empty, the builder reports that and returns an empty
            ' string, and that string is what gets executed here.
            sSQL = GetSQL_Update_ComPortCommands(typComPortCommands, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        UpdateComPortCommands = bResult
    End Function

    ''' <summary>
    ''' Same flow as UpdateComPortCommands, but with the INSERT text. ID is not in the insert's
    ''' column list, so it is left for the database to supply, and the object's ID is not changed by
    ''' this method.
    ''' </summary>
    Public Shared Function InsertComPortCommands(ByVal typComPortCommands As cls_ComPortCommands, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_ComPortCommands(typComPortCommands, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bResult Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        InsertComPortCommands = bResult
    End Function

    ''' <summary>
    ''' Returns an INSERT statement for one record, or an empty string if Code or Description is
    ''' empty. Text columns pass through Str2SQL, while BufferSize and UserID are concatenated as
    ''' numbers.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ComPortCommands(ByVal typComPortCommands As cls_ComPortCommands, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typComPortCommands

                ' Code and Description are checked before any SQL is built, so a rejected record
                ' produces "" rather than a partial statement.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [ComPortCommands] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Description] "
                sSQL += ", [ComPort] "
                sSQL += ", [BaudRate] "
                sSQL += ", [Databits] "
                sSQL += ", [Parity] "
                sSQL += ", [StopBits] "
                sSQL += ", [BufferSize] "
                sSQL += ", [ComMessage] "
                sSQL += ", [UserID] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [Created] "
                sSQL += ", [Active] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ComPort)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.BaudRate)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Databits)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Parity)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.StopBits)
                ' Numeric fields go in unquoted; with BufferSize 512 and UserID 3, the values
                ' section holds ", 512" and later ", 3".
                sSQL += ", " & .BufferSize
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ComMessage)
                sSQL += ", " & .UserID
                ' LastUpdated and Created both take the server clock here, so the object's own
                ' date fields are ignored on insert.
                sSQL += ", getdate() "
                sSQL += ", getdate() "
                sSQL += ", " & .Active
                sSQL += " ) "

            End With
        Catch ex As Exception
            ' On an exception the caller receives a call to LogCriticalError naming this method
            ' instead of a half-built insert, so executing the result runs that procedure rather
            ' than writing a row.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_ComPortCommands = sSQL
    End Function

    ''' <summary>
    ''' Uses the same validation and quoting as the insert builder, and targets the row whose ID
    ''' matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_ComPortCommands(ByVal typComPortCommands As cls_ComPortCommands, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typComPortCommands

                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [ComPortCommands] "
                sSQL += " SET "
                sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", [ComPort] = " & typConnection.dbcConnector.Str2SQL(.ComPort)
                sSQL += ", [BaudRate] = " & typConnection.dbcConnector.Str2SQL(.BaudRate)
                sSQL += ", [Databits] = " & typConnection.dbcConnector.Str2SQL(.Databits)
                sSQL += ", [Parity] = " & typConnection.dbcConnector.Str2SQL(.Parity)
                sSQL += ", [StopBits] = " & typConnection.dbcConnector.Str2SQL(.StopBits)
                sSQL += ", [BufferSize] = " & .BufferSize
                sSQL += ", [ComMessage] = " & typConnection.dbcConnector.Str2SQL(.ComMessage)
                sSQL += ", [UserID] = " & .UserID
                ' LastUpdated is refreshed to server time, while Created is absent from the SET
                ' list, so the stored creation time is kept.
                sSQL += ", [LastUpdated] = getdate() "
                sSQL += ", [Active] = " & .Active
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' For a record with ID 7 the statement ends " WHERE  [ID]  = 7". An ID that
                ' matches no row makes the statement change nothing.
                sSQL += CStr(.ID)

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_ComPortCommands = sSQL
    End Function

    ''' <summary>
    ''' Deletes by ID alone with no field validation, so an object still holding the default ID 0
    ''' yields " WHERE  [ID] = 0".
    ''' </summary>
    Public Shared Function GetSQL_Delete_ComPortCommands(ByVal typComPortCommands As cls_ComPortCommands, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [ComPortCommands] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typComPortCommands.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_ComPortCommands = sSQL
    End Function

    ''' <summary>
    ''' Returns a SELECT of every column that Populate_ComPortCommands reads by name. sCondition is
    ''' appended verbatim right after the FROM clause, so it must carry its own leading space and
    ''' keyword, e.g. " WHERE [ID] = 5". The empty default selects the whole table.
    ''' </summary>
    Public Shared Function GetSQL_ComPortCommands(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [Code] "
            sSQL += ", [Description] "
            sSQL += ", [ComPort] "
            sSQL += ", [BaudRate] "
            sSQL += ", [Databits] "
            sSQL += ", [Parity] "
            sSQL += ", [StopBits] "
            sSQL += ", [BufferSize] "
            sSQL += ", [ComMessage] "
            sSQL += ", [UserID] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [Created] "
            sSQL += ", [Active] "
            sSQL += " FROM [ComPortCommands] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_ComPortCommands = sSQL
    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause and delegates to the string overload.
    ''' </summary>
    Public Shared Function GetComPortCommands(ByVal lComPortCommandsID As Long, ByVal typConnection As clsConnectionVars) As cls_ComPortCommands
        Dim typComPortCommands As cls_ComPortCommands = New cls_ComPortCommands
        Try
            typComPortCommands = GetComPortCommands(" WHERE [ID] = " & lComPortCommandsID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetComPortCommands = typComPortCommands
    End Function

    ''' <summary>
    ''' Only the first row of the result is used, because Populate_ComPortCommands is called with
    ''' its default row index of 0. A clause matching several rows returns whichever row the
    ''' database lists first, and no match returns the default object.
    ''' </summary>
    Public Shared Function GetComPortCommands(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ComPortCommands
        Dim typComPortCommands As cls_ComPortCommands = New cls_ComPortCommands
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ComPortCommands(typConnection, sSearchClause)
            typComPortCommands = Populate_ComPortCommands(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetComPortCommands = typComPortCommands
    End Function

    ''' <summary>
    ''' Answers whether a row other than lExceptID already uses sCode. Passing the edited record's
    ''' ID, say 12, keeps that record's own row from counting; with the default 0, only a row with
    ''' ID 0 is excluded. Only an empty result gives False. Found rows, a connector error or an
    ''' exception all return True, so a failed check stops the caller just as a duplicate would.
    ''' </summary>
    Public Shared Function IsExist_ComPortCommands(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Try
            Dim sSQL As String = ""
            Dim sCriteria As String = ""
            sCriteria = " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            sCriteria += " AND ID <> " & lExceptID
            sSQL = GetSQL_ComPortCommands(typConnection, sCriteria)
            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Resolves a lookup for iGetDetails. A lookup by ID selects that row directly. A lookup by
    ''' Code or Description wraps the query in SELECT TOP 2, so a unique match can be told from an
    ''' ambiguous one. On success the ID, Code and Description arguments are overwritten from the
    ''' row and True is returned. The query runs through chlHandler.DatabaseObject rather than a
    ''' clsConnectionVars.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            ' For text searches the inner query lists the rows and the outer WHERE filters them,
            ' giving " SELECT TOP 2 * FROM ( SELECT ... FROM [ComPortCommands]  ) As
            ' [ComPortCommands]  WHERE  Code = ...".
            If eSearch <> eSearchField.ID Then
                sSQL += " SELECT TOP 2 * FROM ("
            End If
            sSQL += " SELECT "
            sSQL += "  [ComPortCommands].[ID] "
            sSQL += ", [ComPortCommands].[Code] "
            sSQL += ", [ComPortCommands].[Description] "
            sSQL += " FROM [ComPortCommands] "
            If eSearch = eSearchField.ID Then
                sSQL += " WHERE [ComPortCommands].[ID] = " & lID
            Else
                sSQL += " ) As [ComPortCommands] "
                sSQL += " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL += " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL += " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If
            Dim DS As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(DS)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' Two rows back means the Code or Description is not unique, so nothing is
                    ' filled in. For example, two rows described "Drawer" give False and leave the
                    ' ByRef arguments as they were.
                    If DS.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = DS.Tables(0).Rows(0)("Code")
                        sDescription = DS.Tables(0).Rows(0)("Description")
                        lID = DS.Tables(0).Rows(0)("ID")
                        Return True
                    End If
                Case Else
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
End Class
