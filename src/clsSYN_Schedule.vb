' Reads rows of the SYN_Schedule table into cls_SYN_Schedule objects and writes them back with
' concatenated SQL run through the DBConnector in clsConnectionVars. A lookup goes from
' GetSYN_Schedule by ID or by clause through GetSQL_SYN_Schedule, GetDataSet and
' Populate_SYN_Schedule; a write goes from Insert or Update through its GetSQL_ builder into
' ExecSQL. The insert and update builders refuse an empty Code, and IsExist_SYN_Schedule checks
' Code uniqueness through the same lookup path. As an instance, the class also serves the
' AdvancedTextBox lookup interface through GetDetails, which queries via the handler's
' DatabaseObject instead of a clsConnectionVars.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Security
Imports ICS_Enums
Imports PdfSharp.Drawing
Imports AdvancedTextBox

Public Class clsSYN_Schedule
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Fills a new cls_SYN_Schedule from row lRow of the first table. An empty dataset leaves every
    ''' field at its initial value, so ID 0 signals not found to GetSYN_Schedule and
    ''' IsExist_SYN_Schedule. Code and Name go through ToString, so NULL becomes an empty string.
    ''' The three date columns are skipped when NULL and keep DateTime's default. The other columns
    ''' are assigned directly, and a NULL there throws; the Catch reports it and the fields set so
    ''' far are returned.
    ''' </summary>
    Public Shared Function Populate_SYN_Schedule(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SYN_Schedule

        Dim typSYN_Schedule As New cls_SYN_Schedule
        Dim drwTemp As DataRow

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    ' Handle error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
                    ' do nothing
                Case Else
                    ' Populate
                    drwTemp = dtsDataset.Tables(0).Rows(lRow)

                    typSYN_Schedule.ID = drwTemp("ID")
                    typSYN_Schedule.Code = drwTemp("Code").ToString
                    typSYN_Schedule.Name = drwTemp("Name").ToString
                    typSYN_Schedule.JobID = drwTemp("JobID")
                    If IsDBNull(drwTemp("StartDateTime")) = False Then
                        typSYN_Schedule.StartDateTime = drwTemp("StartDateTime")
                    End If
                    If IsDBNull(drwTemp("EndDateTime")) = False Then
                        typSYN_Schedule.EndDateTime = drwTemp("EndDateTime")
                    End If
                    typSYN_Schedule.FrequencyTypeID = drwTemp("FrequencyTypeID")
                    typSYN_Schedule.Frequency = drwTemp("Frequency")
                    typSYN_Schedule.Active = drwTemp("Active")
                    If IsDBNull(drwTemp("LastUpdated")) = False Then
                        typSYN_Schedule.LastUpdated = drwTemp("LastUpdated")
                    End If
                    typSYN_Schedule.UserID = drwTemp("UserID")


                    drwTemp = Nothing

            End Select

        Catch
            ' Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return typSYN_Schedule

    End Function

    ''' <summary>
    ''' Returns the ExecSQL result for the UPDATE text. When the builder rejects an empty Code it
    ''' returns an empty string, which is still handed to ExecSQL. A False result is reported with
    ''' the connector's last error.
    ''' </summary>
    Public Shared Function UpdateSYN_Schedule(ByVal typSYN_Schedule As cls_SYN_Schedule, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String
            sSQL = GetSQL_Update_SYN_Schedule(typSYN_Schedule, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch
            ' Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Same flow as UpdateSYN_Schedule with the INSERT text; the ID the database gives the new row
    ''' is not read back into the object.
    ''' </summary>
    Public Shared Function InsertSYN_Schedule(ByVal typSYN_Schedule As cls_SYN_Schedule, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String
            sSQL = GetSQL_Insert_SYN_Schedule(typSYN_Schedule, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch
            ' Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Covers every column except ID. Code and Name pass through Str2SQL, the two schedule dates
    ''' through Date2SQL, and the numeric fields and Active are concatenated as they are.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SYN_Schedule(ByVal typSYN_Schedule As cls_SYN_Schedule, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typSYN_Schedule

                ' An empty Code is reported and an empty string returned before any SQL is built,
                ' so Code is required on every insert.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", vbCritical)
                    Return sSQL
                End If


                sSQL = " INSERT INTO [SYN_Schedule] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Name] "
                sSQL += ", [JobID] "
                sSQL += ", [StartDateTime] "
                sSQL += ", [EndDateTime] "
                sSQL += ", [FrequencyTypeID] "
                sSQL += ", [Frequency] "
                sSQL += ", [Active] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [UserID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & .JobID
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.StartDateTime)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.EndDateTime)
                sSQL += ", " & .FrequencyTypeID
                sSQL += ", " & .Frequency
                sSQL += ", " & .Active
                ' LastUpdated is stamped with the server's getdate(), so the object's own
                ' LastUpdated value is not written.
                sSQL += ", " & "getdate() "
                sSQL += ", " & .UserID
                sSQL += " ) "

            End With
        Catch
            ' Handle error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites every column but ID for the row whose ID equals .ID, with the same empty-Code rule
    ''' and getdate() stamp as the insert builder. Example: an object with ID 12 ends the text with
    ''' WHERE  [ID]  = 12.
    ''' </summary>
    Public Shared Function GetSQL_Update_SYN_Schedule(ByVal typSYN_Schedule As cls_SYN_Schedule, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typSYN_Schedule

                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", vbCritical)
                    Return sSQL
                End If

                sSQL = " UPDATE [SYN_Schedule] "
                sSQL += " SET "
                sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", [JobID] = " & .JobID
                sSQL += ", [StartDateTime] = " & typConnection.dbcConnector.Date2SQL(.StartDateTime)
                sSQL += ", [EndDateTime] = " & typConnection.dbcConnector.Date2SQL(.EndDateTime)
                sSQL += ", [FrequencyTypeID] = " & .FrequencyTypeID
                sSQL += ", [Frequency] = " & .Frequency
                sSQL += ", [Active] = " & .Active
                sSQL += ", [LastUpdated] = " & "getdate() "
                sSQL += ", [UserID] = " & .UserID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With
        Catch
            ' Handle error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            ' As in the other builders, a failure returns an EXEC LogCriticalError call naming
            ' this method in place of the statement.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds, but does not execute, a DELETE matching only on ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SYN_Schedule(ByVal typSYN_Schedule As cls_SYN_Schedule, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [SYN_Schedule] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typSYN_Schedule.ID

        Catch
            ' Handle error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Selects all eleven columns, with sCondition appended verbatim after FROM, so the caller
    ''' supplies a full clause including WHERE.
    ''' </summary>
    Public Shared Function GetSQL_SYN_Schedule(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [Code] "
            sSQL += ", [Name] "
            sSQL += ", [JobID] "
            sSQL += ", [StartDateTime] "
            sSQL += ", [EndDateTime] "
            sSQL += ", [FrequencyTypeID] "
            sSQL += ", [Frequency] "
            sSQL += ", [Active] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [UserID] "
            sSQL += " FROM [SYN_Schedule] "
            sSQL += sCondition

        Catch
            ' Handle error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in " WHERE [ID] = n" and delegates to the String overload; no matching row
    ''' returns an object with ID 0.
    ''' </summary>
    Public Shared Function GetSYN_Schedule(ByVal lSYN_ScheduleID As Long, ByVal typConnection As clsConnectionVars) As cls_SYN_Schedule

        Dim typSYN_Schedule As New cls_SYN_Schedule

        Try

            typSYN_Schedule = GetSYN_Schedule(" WHERE [ID] = " & lSYN_ScheduleID, typConnection)

        Catch
            ' Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return typSYN_Schedule

    End Function

    ''' <summary>
    ''' Populates from row 0 only, so extra matching rows are ignored.
    ''' </summary>
    Public Shared Function GetSYN_Schedule(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SYN_Schedule

        Dim typSYN_Schedule As New cls_SYN_Schedule
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_SYN_Schedule(typConnection, sSearchClause)
            typSYN_Schedule = Populate_SYN_Schedule(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch
            ' Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return typSYN_Schedule

    End Function

    ''' <summary>
    ''' Reports whether another schedule already uses sCode: the clause matches rows with that Code
    ''' whose ID differs from lExceptID, and a hit shows as a populated ID above 0. Pass the
    ''' record's own ID when editing so it does not match itself. Example: with Code DAILY on ID 7,
    ''' passing lExceptID 7 gives False, while the default 0 gives True.
    ''' </summary>
    Public Shared Function IsExist_SYN_Schedule(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        Dim bResult As Boolean = False

        Try
            If GetSYN_Schedule(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [SYN_Schedule].[ID] <> " & lExceptID, typConnection).ID > 0 Then bResult = True

        Catch
            ' Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Resolves a lookup entry to exactly one schedule. It fills lID, sCode and sDescription by
    ''' reference and returns True only when a single row matches. A Code search compares the Code
    ''' column, and a Description search compares Name.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""

            ' Code and Name searches wrap the base query as a derived table and keep at most two
            ' rows, which is enough to tell a unique match from an ambiguous one; an ID search
            ' runs the base query directly.
            If eSearch <> eSearchField.ID Then
                sSQL += " SELECT TOP 2 * FROM ("
            End If

            sSQL += " SELECT "
            sSQL += "  [SYN_Schedule].[ID] "
            sSQL += ", [SYN_Schedule].[Code] "
            sSQL += ", [SYN_Schedule].[Name] "
            sSQL += " FROM [SYN_Schedule] "

            'Set Control's search parameters
            If eSearch = eSearchField.ID Then
                sSQL += " WHERE [SYN_Schedule].[ID] = " & lID

            Else

                ' The derived table needs an alias. The outer WHERE filters before TOP 2 applies,
                ' so both rows kept are matches.
                sSQL += " ) As [SYN_Schedule] "
                sSQL += " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL += " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL += " Name = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            'Create data set
            Dim dstResults As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' An Error result is reported and returns False, and an empty result returns False; in
            ' both cases the ByRef arguments keep the values passed in.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstResults)
                Case TrueFalseErrorType.Error
                    ' Handle error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, vbCritical)

                    Return False

                Case TrueFalseErrorType.True
                    Return False
                Case Else
                    'More than 1 row found
                    If dstResults.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    'Populate
                    sCode = dstResults.Tables(0).Rows(0).Item("Code")
                    sDescription = dstResults.Tables(0).Rows(0).Item("Name")
                    lID = dstResults.Tables(0).Rows(0).Item("ID")

                    Return True
            End Select

        Catch
            ' Handle error
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        ' Reached only after an exception, because every branch of the Select returns; the Catch
        ' has already reported it.
        Return False

    End Function

End Class
