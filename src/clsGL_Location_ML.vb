Imports DBConnector
Imports CentralHandlerLibrary

''' <summary>
''' Stores Code and Description per language in [FMS_GL_Location_ML], keyed by GL_LocationID and
''' LanguageID. It takes a cls_FMS_GL_Location whose ID is the main location ID.
''' </summary>
Public Class clsGL_Location_ML
    ''' <summary>
    ''' This function generates the SQL to insert the GL Location _ML data
    ''' </summary>
    ''' <param name="typFMS_GL_Location_ML">[cls_FMS_GL_Location] object containing the GL Location data</param>
    ''' <returns>SQL query to create the _ML data in the database</returns>
    Public Shared Function GetSQL_Insert_FMS_GL_Location_ML(ByVal typFMS_GL_Location_ML As cls_FMS_GL_Location, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_FMS_GL_Location_ML = ""

        Try

            With typFMS_GL_Location_ML
                GetSQL_Insert_FMS_GL_Location_ML = " INSERT INTO [FMS_GL_Location_ML] "
                GetSQL_Insert_FMS_GL_Location_ML &= " ( "
                GetSQL_Insert_FMS_GL_Location_ML &= "  [Code] "
                GetSQL_Insert_FMS_GL_Location_ML &= ", [Description] "
                GetSQL_Insert_FMS_GL_Location_ML &= ", [GL_LocationID] "
                GetSQL_Insert_FMS_GL_Location_ML &= ", [LanguageID] "
                GetSQL_Insert_FMS_GL_Location_ML &= " ) "
                GetSQL_Insert_FMS_GL_Location_ML &= " VALUES "
                GetSQL_Insert_FMS_GL_Location_ML &= " ( "
                GetSQL_Insert_FMS_GL_Location_ML &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                GetSQL_Insert_FMS_GL_Location_ML &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' .ID is the main location's ID and goes into GL_LocationID, not into the _ML
                ' row's own ID.
                GetSQL_Insert_FMS_GL_Location_ML &= ", " & .ID
                ' The language is always the current one, so a translation can be written only
                ' while that language is active.
                GetSQL_Insert_FMS_GL_Location_ML &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                GetSQL_Insert_FMS_GL_Location_ML &= " ) "
            End With

        Catch e As Exception
            GetSQL_Insert_FMS_GL_Location_ML = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function generates the SQL to update the GL Location _ML data
    ''' </summary>
    ''' <param name="typFMS_GL_Location_ML">[cls_FMS_GL_Location] object containing the GL Location _ML data</param>
    ''' <returns>SQL query to update the GL Location _ML data in the database</returns>
    Public Shared Function GetSQL_Update_FMS_GL_Location_ML(ByVal typFMS_GL_Location_ML As cls_FMS_GL_Location, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_FMS_GL_Location_ML = ""

        Try

            With typFMS_GL_Location_ML
                GetSQL_Update_FMS_GL_Location_ML = " UPDATE [FMS_GL_Location_ML] "
                GetSQL_Update_FMS_GL_Location_ML &= " SET "
                GetSQL_Update_FMS_GL_Location_ML &= " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
                GetSQL_Update_FMS_GL_Location_ML &= " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_FMS_GL_Location_ML &= " WHERE "
                ' Rows are matched by location and current language, which assumes at most one _ML
                ' row for each location and language pair.
                GetSQL_Update_FMS_GL_Location_ML &= " [GL_LocationID] = " & .ID
                GetSQL_Update_FMS_GL_Location_ML &= " AND "
                GetSQL_Update_FMS_GL_Location_ML &= " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With

        Catch e As Exception
            GetSQL_Update_FMS_GL_Location_ML = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function generates the SQL to delete GL Location _ML data
    ''' </summary>
    ''' <param name="typFMS_GL_Location_ML">[cls_FMS_GL_Location] object containing GL Location _ML data</param>
    ''' <returns>SQL query to delete GL Location _ML data from the database</returns>
    Public Shared Function GetSQL_Delete_FMS_GL_Location_ML(ByVal typFMS_GL_Location_ML As cls_FMS_GL_Location, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_FMS_GL_Location_ML = ""

        Try

            GetSQL_Delete_FMS_GL_Location_ML = " DELETE [FMS_GL_Location_ML] "
            GetSQL_Delete_FMS_GL_Location_ML &= " WHERE "
            ' This matches the _ML table's [GL_LocationID] column against the ID of the passed object.
            GetSQL_Delete_FMS_GL_Location_ML &= " [GL_LocationID] = " & typFMS_GL_Location_ML.ID

        Catch e As Exception
            GetSQL_Delete_FMS_GL_Location_ML = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function generates the SQL to get GL Location _ML data
    ''' </summary>
    ''' <param name="sCondition">Optional parameter, where condition to be added to the SQL</param>
    ''' <returns>SQL query to get the GL Location _ML data</returns>
    Public Shared Function GetSQL_FMS_GL_Location_ML(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_FMS_GL_Location_ML = ""

        Try

            GetSQL_FMS_GL_Location_ML = " SELECT "
            GetSQL_FMS_GL_Location_ML &= "  [ID] "
            GetSQL_FMS_GL_Location_ML &= ", [Code] "
            GetSQL_FMS_GL_Location_ML &= ", [Description] "
            GetSQL_FMS_GL_Location_ML &= ", [GL_LocationID] "
            GetSQL_FMS_GL_Location_ML &= ", [LanguageID] "
            GetSQL_FMS_GL_Location_ML &= " FROM [FMS_GL_Location_ML] "
            ' sCondition is appended verbatim, so it must be empty or a complete clause with a
            ' leading space or keyword such as " WHERE ...".
            GetSQL_FMS_GL_Location_ML &= sCondition

        Catch e As Exception
            GetSQL_FMS_GL_Location_ML = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function stores GL Location _ML data
    ''' </summary>
    ''' <param name="typFMS_GL_Location_ML">[cls_FMS_GL_Location] object containing GL Location _ML data</param>
    ''' <returns>Returns [True] if data is successfully stored or [False] if not</returns>
    Public Shared Function Update_FMS_GL_Location_ML(ByVal typFMS_GL_Location_ML As cls_FMS_GL_Location, ByVal typConnection As clsConnectionVars) As Boolean

        Update_FMS_GL_Location_ML = False

        Try

            Dim sSQL As String = ""

            ' This is an upsert: update when a row exists for this location in the current
            ' language, otherwise insert. A failed existence check returns False, so an INSERT is
            ' attempted.
            If IsExist_FMS_GL_Location_ML(typFMS_GL_Location_ML.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                sSQL = GetSQL_Update_FMS_GL_Location_ML(typFMS_GL_Location_ML, typConnection)
            Else
                sSQL = GetSQL_Insert_FMS_GL_Location_ML(typFMS_GL_Location_ML, typConnection)
            End If

            ' ExecTransaction is the same call UpdateFMS_GL_Location uses inside its open
            ' transaction. Nothing is committed or rolled back here; that is left to the caller.
            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                Update_FMS_GL_Location_ML = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function checks if _ML data of a GL Location exists in a certain language 
    ''' </summary>
    ''' <param name="lFMS_GL_LocationID">ID of cls_FMS_GL_Location</param>
    ''' <param name="iLanguageID">ID of language to check</param>
    ''' <returns>[True] if data exists or [False] if not</returns>
    Public Shared Function IsExist_FMS_GL_Location_ML(ByVal lFMS_GL_LocationID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean

        ' The initial True is never returned. Errors, exceptions and an empty result all give
        ' False, and only a non-empty result gives True.
        IsExist_FMS_GL_Location_ML = True

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_FMS_GL_Location_ML(typConnection, " WHERE [GL_LocationID] = " & lFMS_GL_LocationID & " AND [LanguageID] = " & iLanguageID)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    Return True
            End Select

        Catch e As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function


End Class
