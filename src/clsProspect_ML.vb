''' <summary>
''' Builds and runs SQL for the Prospect_ML table, which holds one row per prospect and language,
''' keyed by ProspectID and LanguageID. Update_Prospect_ML is the entry point: it asks
''' IsExist_Prospect_ML whether a row exists for the prospect's ID under the current language, picks
''' the UPDATE or INSERT text to match, and runs it through ExecTransaction. IsExist_Prospect_ML
''' reuses the SELECT built by GetSQL_Prospect_ML with a WHERE clause appended. The builders report
''' failures through chlHandler, and on an exception they return an EXEC LogCriticalError call
''' naming the method in place of the statement.
''' </summary>
Public Class clsProspect_ML

	Public Shared Function GetSQL_Insert_Prospect_ML(ByVal typProspect As cls_Prospect, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typProspect

                ' An empty ProspectNo is rejected before any SQL is built, and the empty string is
                ' returned to the caller.
                If .ProspectNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[ProspectNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                strSQL = " INSERT INTO [Prospect_ML] "

                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [ProspectNo] "
                strSQL = strSQL & ", [ProspectName] "
                strSQL = strSQL & ", [PostalContactPerson] "
                strSQL = strSQL & ", [OperationalContactPerson] "
                strSQL = strSQL & ", [Notes] "
                strSQL = strSQL & ", [UserDef1] "
                strSQL = strSQL & ", [UserDef2] "
                strSQL = strSQL & ", [UserDef3] "
                strSQL = strSQL & ", [UserDef4] "
                ' ProspectID is filled from the prospect's ID and LanguageID from the current
                ' language, so the new row carries the same key that IsExist_Prospect_ML and the
                ' UPDATE look up.
                strSQL = strSQL & ", [ProspectID] "
                strSQL = strSQL & ", [LanguageID] "
                strSQL = strSQL & " ) "

                strSQL = strSQL & " VALUES "

                strSQL = strSQL & " ( "
                ' Text values go through Str2SQL, while the two IDs below are appended as bare
                ' numbers; the value order here must match the column list above.
                strSQL = strSQL & "  " & typConnection.dbcConnector.Str2SQL(.ProspectNo)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.ProspectName)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                strSQL = strSQL & ", " & .ID
                strSQL = strSQL & ", " & typConnection.chlHandler.Language.CurrentLanguageID
                strSQL = strSQL & " ) "

            End With

        Catch ex As Exception
            ' On an exception the caller still receives runnable SQL, a LogCriticalError call
            ' carrying this method's name, instead of a partly built INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

	Public Shared Function GetSQL_Update_Prospect_ML(ByVal typProspect As cls_Prospect, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typProspect

                If .ProspectNo = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[ProspectNo] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If

                ' ProspectNo is rewritten along with the other text columns, while ProspectID and
                ' LanguageID stay out of SET because they identify the row.
                strSQL = " UPDATE [Prospect_ML] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & " [ProspectNo] = " & typConnection.dbcConnector.Str2SQL(.ProspectNo) & ", "
                strSQL = strSQL & " [ProspectName] = " & typConnection.dbcConnector.Str2SQL(.ProspectName) & ", "
                strSQL = strSQL & " [PostalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson) & ", "
                strSQL = strSQL & " [OperationalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson) & ", "
                strSQL = strSQL & " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
                strSQL = strSQL & " [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1) & ", "
                strSQL = strSQL & " [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2) & ", "
                strSQL = strSQL & " [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3) & ", "
                ' The last assignment ends with a space rather than a comma, so the SET list
                ' closes before WHERE.
                strSQL = strSQL & " [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4) & " "
                strSQL = strSQL & " WHERE "
                ' For a prospect with ID 42 under language 2 this yields WHERE [ProspectID] = 42
                ' AND [LanguageID] = 2, touching only that language's row.
                strSQL = strSQL & " [ProspectID] = " & .ID
                strSQL = strSQL & " AND "
                strSQL = strSQL & " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

	''' <summary>
	''' Returns the SELECT over the Prospect_ML columns with sCondition appended verbatim after the
	''' FROM clause, so the caller supplies any WHERE or ORDER BY text in full.
	''' </summary>
	Public Shared Function GetSQL_Prospect_ML(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            ' ID is a column of its own here, separate from ProspectID, which carries the
            ' prospect's ID.
            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [ProspectNo] "
            strSQL = strSQL & ", [ProspectName] "
            strSQL = strSQL & ", [PostalContactPerson] "
            strSQL = strSQL & ", [OperationalContactPerson] "
            strSQL = strSQL & ", [Notes] "
            strSQL = strSQL & ", [UserDef1] "
            strSQL = strSQL & ", [UserDef2] "
            strSQL = strSQL & ", [UserDef3] "
            strSQL = strSQL & ", [UserDef4] "
            strSQL = strSQL & ", [ProspectID] "
            strSQL = strSQL & ", [LanguageID] "
            strSQL = strSQL & " FROM [Prospect_ML] "
            strSQL = strSQL & sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

	''' <summary>
	''' Saves the prospect's text for the current language and returns True only when the chosen
	''' statement runs successfully; failures are reported through Err_Handler and give False.
	''' </summary>
	Public Shared Function Update_Prospect_ML(ByVal typProspect As cls_Prospect, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try

            Dim strSQL As String = ""

            'If Exist Then make Update - Else make Insert
            If IsExist_Prospect_ML(typProspect.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                ' Whatever text the builders return is executed, including an empty string after a
                ' rejected ProspectNo or the LogCriticalError call after an exception.
                strSQL = GetSQL_Update_Prospect_ML(typProspect, typConnection)
            Else
                strSQL = GetSQL_Insert_Prospect_ML(typProspect, typConnection)
            End If

            If typConnection.dbcConnector.ExecTransaction(strSQL) Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

	''' <summary>
	''' Reports whether a row exists for the given prospect ID and language ID by running the shared
	''' SELECT with a WHERE on both keys.
	''' </summary>
	Public Shared Function IsExist_Prospect_ML(ByVal lProspectID As Long, ByVal iLanguageID as Integer, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim strSQL As String = ""
            strSQL = GetSQL_Prospect_ML(typConnection, " WHERE [ProspectID] = " & lProspectID & " AND [LanguageID] = " & iLanguageID )
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' DatasetIsEmpty answers whether the result is empty, so its False means a row was
            ' found and maps to True here; an Error is reported and treated as not found, which
            ' leads Update_Prospect_ML to build an INSERT.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after an exception, or when DatasetIsEmpty returns none of the three cases
        ' above; both count as not found.
        Return False

    End Function

End Class
