''' <summary>
''' Maps rows of the TillRegister table to cls_TillRegister objects and builds the SQL text that
''' selects, inserts, updates, deactivates and deletes them. Each GetSQL_ builder returns its
''' statement, or, if building throws, an EXEC LogCriticalError string naming the method, after
''' reporting through chlHandler; the action methods pass that text to dbcConnector.ExecSQL or
''' GetDataSet. Reads go GetSQL_TillRegister, then GetDataSet, then Populate_TillRegister, which
''' returns an unfilled object when no row comes back, so callers test ID = 0 for "not found".
''' InsertTillRegister deactivates the till's active rows before adding the new one. GetSettings
''' parses a settings text, validates the till and the machine, and returns IDs through ByRef
''' parameters.
''' </summary>
Public Class clsTillRegister

    Public Shared Function Populate_TillRegister(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TillRegister

        Dim typRetVal As New cls_TillRegister

        Try
            ' The object is filled only when the connector reports False (not empty); on True it
            ' is returned with default values, ID 0, and on Error the connector's stored exception
            ' is reported.
            Dim udtEC As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If udtEC <> DBConnector.TrueFalseErrorType.Error Then
                If udtEC = DBConnector.TrueFalseErrorType.False Then

                    ' Only the first table is read, and lRow goes through CInt, so a row index
                    ' past the row count or beyond Int32 throws into the Catch and the object is
                    ' returned as filled so far.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        typRetVal.ID = CLng(.Item("ID"))

                        typRetVal.TillID = CLng(.Item("TillID"))

                        ' ToString turns a DBNull machine name into an empty string instead of
                        ' throwing.
                        typRetVal.MachineName = .Item("MachineName").ToString

                        ' RegisterDateTime is the only column checked for DBNull; a DBNull in ID,
                        ' TillID, UserID or Active makes the conversion throw, leaving later
                        ' properties at their defaults.
                        If Not IsDBNull(.Item("RegisterDateTime")) Then
                            typRetVal.RegisterDateTime = CDate(.Item("RegisterDateTime"))
                        End If

                        typRetVal.UserID = CLng(.Item("UserID"))

                        typRetVal.Active = CType(.Item("Active"), DBConnector.YesNoType)

                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRetVal

    End Function

    ''' <summary>
    ''' Overwrites every column of the row whose ID matches typTillRegister.ID and returns ExecSQL's
    ''' result; if the builder failed, the returned LogCriticalError text is what gets executed.
    ''' </summary>
    Public Shared Function UpdateTillRegister(ByVal typTillRegister As cls_TillRegister, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnRetVal = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TillRegister(typTillRegister, typConnection)
            blnRetVal = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not blnRetVal Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRetVal

    End Function

    ''' <summary>
    ''' Writes a new registration as the till's active one: first clears Active on the till's
    ''' existing active rows, then inserts, then stores the new key into the passed object's ID.
    ''' </summary>
    Public Shared Function InsertTillRegister(ByVal typTillRegister As cls_TillRegister, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnRetVal = False

        Try
            Dim sSQL As String = ""
            ' Deactivate matches on [TillID], so this passes the registration's till ID. Its result is
            ' overwritten by the insert below, so only an insert failure is reported.
            sSQL = GetSQL_Deactivate_TillRegister(typTillRegister.TillID, typConnection)
            blnRetVal = typConnection.dbcConnector.ExecSQL(sSQL)

            sSQL = GetSQL_Insert_TillRegister(typTillRegister, typConnection)
            blnRetVal = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not blnRetVal Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            ' Runs only when the insert succeeded.
            If blnRetVal Then
                typTillRegister.ID = typConnection.dbcConnector.Identity()
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRetVal

    End Function

    ''' <summary>
    ''' ID is not listed, so the database supplies it and InsertTillRegister reads it back via
    ''' Identity(). Numbers are written with CStr, text and dates through the connector's Str2SQL
    ''' and Date2SQL, and Active as the integer value of its enum.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TillRegister(ByVal typTillRegister As cls_TillRegister, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typTillRegister
                sSQL = " INSERT INTO [TillRegister] "
                sSQL += " ( "
                sSQL += "  [TillID] "
                sSQL += ", [MachineName] "
                sSQL += ", [RegisterDateTime] "
                sSQL += ", [UserID] "
                sSQL += ", [Active] "
                sSQL += " ) "

                sSQL += " VALUES "

                sSQL += " ( "
                sSQL += "  " & CStr(.TillID)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.MachineName)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.RegisterDateTime)
                sSQL += ", " & CStr(.UserID)
                sSQL += ", " & CStr(CInt(.Active))
                sSQL += " ) "

            End With
        Catch ex As Exception
            ' Returning an executable statement rather than an empty string means the caller's
            ' ExecSQL still runs and logs the failure by method name.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' TillID, MachineName, RegisterDateTime, UserID and Active are all rewritten from the object,
    ''' so a caller changing one field must pass an object holding the current values of the others.
    ''' </summary>
    Public Shared Function GetSQL_Update_TillRegister(ByVal typTillRegister As cls_TillRegister, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typTillRegister
                sSQL = " UPDATE [TillRegister] "
                sSQL += " SET "
                sSQL += "  [TillID] = " & CStr(.TillID)
                sSQL += ", [MachineName] = " & typConnection.dbcConnector.Str2SQL(.MachineName)
                sSQL += ", [RegisterDateTime] = " & typConnection.dbcConnector.Date2SQL(.RegisterDateTime)
                sSQL += ", [UserID] = " & CStr(.UserID)
                sSQL += ", [Active] = " & CStr(CInt(.Active))
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Matches only rows of this till with Active = 1, so a till with no active registration is
    ''' left untouched and the statement affects zero rows.
    ''' </summary>
    Public Shared Function GetSQL_Deactivate_TillRegister(ByVal lTillID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String

        Try
            sSQL = " UPDATE [TillRegister] "
            sSQL += " SET "
            sSQL += "  [Active] = " & CStr(0)
            sSQL += " WHERE [TillID] = " & CStr(lTillID)
            sSQL += " AND [Active] = " & CStr(1)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the statement; nothing in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TillRegister(ByVal typTillRegister As cls_TillRegister, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String

        Try
            sSQL = " DELETE [TillRegister] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & CStr(typTillRegister.ID)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim right after the table name, so it must carry its own leading
    ''' space and WHERE; with the empty default every row is selected and Populate_TillRegister
    ''' keeps only the first.
    ''' </summary>
    Public Shared Function GetSQL_TillRegister(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [TillID] "
            sSQL += ", [MachineName] "
            sSQL += ", [RegisterDateTime] "
            sSQL += ", [UserID] "
            sSQL += ", [Active] "
            sSQL += " FROM [TillRegister] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload.
    ''' </summary>
    Public Shared Function GetTillRegister(ByVal lTillRegisterID As Long, ByVal typConnection As clsConnectionVars) As cls_TillRegister

        Dim typRetVal As New cls_TillRegister

        Try
            typRetVal = GetTillRegister(" WHERE [ID] = " & CStr(lTillRegisterID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRetVal

    End Function

    ''' <summary>
    ''' When several rows match sSearchClause, only the first returned by the query is kept.
    ''' </summary>
    Public Shared Function GetTillRegister(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TillRegister

        Dim typRetVal As New cls_TillRegister

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TillRegister(typConnection, sSearchClause)
            typRetVal = Populate_TillRegister(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRetVal

    End Function

    ''' <summary>
    ''' Filters on till, machine name and Active equal to the Yes value; the result has ID 0 when
    ''' this machine holds no active registration for the till.
    ''' </summary>
    Public Shared Function GetActiveTillRegister(ByVal lTillID As Long, ByVal sMachineName As String, ByVal typConnection As clsConnectionVars) As cls_TillRegister

        Dim typRetVal As New cls_TillRegister
        Try
            Dim sSQL As String = ""
            Dim sSearchClause As String = ""

            sSearchClause &= " WHERE TillID = " & CStr(lTillID)
            sSearchClause &= " AND MachineName = " & typConnection.dbcConnector.Str2SQL(sMachineName)
            sSearchClause &= " AND Active = " & CInt(DBConnector.YesNoType.Yes).ToString

            sSQL = GetSQL_TillRegister(typConnection, sSearchClause)
            typRetVal = Populate_TillRegister(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRetVal

    End Function

    ''' <summary>
    ''' Reads [Name] lines from sContents, then requires the TillID setting to name an existing,
    ''' active till and the MachineName setting to equal this computer's name. Only when all checks
    ''' pass is lTillID set; any failed check shows a message and leaves it 0.
    ''' </summary>
    Public Shared Sub GetSettings(ByVal sContents As String, ByRef lTillID As Long, ByVal typConnection As clsConnectionVars, Optional ByRef lTillRegisterID As Long = -1)

        Dim lSettingsTillID As Long

        Try
            Dim sLineContents(), sLine, sFieldName, sValue As String
            Dim sName As String
            Dim lIndex As Integer
            Dim i As Int32

            sLine = ""
            sFieldName = ""
            sValue = ""
            sName = ""
            ' Cleared first so every early Exit Sub or caught exception hands the caller 0 as the
            ' failure signal.
            lTillID = 0

            ' Splits on both vbCr and vbLf, so CR, LF and CRLF endings all work; the empty
            ' entries between vbCr and vbLf are skipped below.
            sLineContents = sContents.Split(New Char() {CChar(vbCr), CChar(vbLf)})
            For i = 0 To sLineContents.Length - 1

                sLine = sLineContents(i)
                sLine = sLine.Replace(vbLf, "")

                If sLine = "" Then
                    Continue For
                End If

                'Extract field name
                lIndex = InStr(sLine, "]")

                'Extract value
                If lIndex > 0 Then
                    ' InStr is 1-based, so "]" sits at 0-based lIndex - 1. For "[TillID]=5",
                    ' lIndex is 8, the name is Substring(1, 6) = "TillID", and the value starts at
                    ' index 9 = "5", skipping one separator character after "]". A "]" in the
                    ' first position, or nothing after "]", makes Substring throw into the Catch.
                    sFieldName = sLine.Substring(1, lIndex - 2)
                    sValue = sLine.Substring(lIndex + 1)
                Else
                    sFieldName = ""
                    sValue = ""
                End If

                ' Unrecognised names are ignored, and a name that repeats keeps its last value.
                Select Case sFieldName

                    Case "TillID"
                        ' Val reads leading digits and yields 0 when there are none, so a
                        ' malformed TillID becomes till 0.
                        lSettingsTillID = CLng(Val(sValue))

                    Case "MachineName"
                        sName = sValue

                End Select
            Next


            Dim typTill As cls_Till = clsTill.GetTill(lSettingsTillID, typConnection)
            ' The checks run in order: the till must exist, then be active, then match this
            ' machine, and each failure shows its own message and exits.
            If typTill.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("clsTillRegister_1", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            If typTill.Active = DBConnector.YesNoType.No Then
                typConnection.chlHandler.MLMsg_Handler("clsTillRegister_2", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            If sName <> System.Environment.MachineName.ToString Then
                typConnection.chlHandler.MLMsg_Handler("clsTillRegister_3", MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' With the default -1 no registration lookup is made; a caller passing 0 or more asks
            ' for the active registration's ID, which replaces the passed value only when one is
            ' found.
            If lTillRegisterID > -1 Then

                Dim typTillRegister As cls_TillRegister = clsTillRegister.GetActiveTillRegister(lSettingsTillID, sName, typConnection)
                If typTillRegister.ID = 0 Then
                    typConnection.chlHandler.MLMsg_Handler("clsTillRegister_4", MsgBoxStyle.Exclamation)
                    Exit Sub
                Else
                    lTillRegisterID = typTillRegister.ID
                End If

            End If

            ' Reached only after every check passes, so lTillID is nonzero only for a validated
            ' till.
            lTillID = typTill.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
