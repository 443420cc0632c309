''' <summary>
''' Shared helpers for the multi-language rows of a cost centre. Each row is keyed by the pair
''' GL_CostCentreID and LanguageID, and insert, update and upsert always act on the current
''' language's row.
''' </summary>
Public Class clsGLCostCentre_ML


    ''' ********************************************************************************
    ''' Function for constructing SQL insert statement for specified record 
    ''' in [FMS_GL_CostCentre_ML] table.
    ''' </summary>
    ''' <param name="typFMS_GL_CostCentre_ML">A cls_FMS_GL_CostCentre object to 
    ''' construct insert statement for.
    ''' </param>
    ''' <param name="typConnection">A clsConnectionVars object.
    ''' </param>
    ''' <returns>SQL command string containing insert statement for [FMS_GL_CostCentre_ML]
    ''' </returns>
    ''' ********************************************************************************
    Public Shared Function GetSQL_Insert_FMS_GL_CostCentre_ML(ByVal typFMS_GL_CostCentre_ML As cls_FMS_GL_CostCentre, _
                                                            ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String
        strSQL = ""
        Try

            ' Code and Description are read from the passed object when the statement is built, so
            ' they must already hold the text for the current language.
            With typFMS_GL_CostCentre_ML

                strSQL = " INSERT INTO [FMS_GL_CostCentre_ML] "

                strSQL = strSQL & " ( "

                strSQL = strSQL & "  [Code] "
                strSQL = strSQL & ", [Description] "
                strSQL = strSQL & ", [GL_CostCentreID] "
                strSQL = strSQL & ", [LanguageID] "


                strSQL = strSQL & " ) "

                strSQL = strSQL & " VALUES "

                strSQL = strSQL & " ( "

                ' Text values go through Str2SQL. The numeric values below are concatenated
                ' directly. The value order must match the column list above.
                strSQL = strSQL & "  " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' The cost centre's own ID becomes the foreign key [GL_CostCentreID]. The row's
                ' own [ID] column is not supplied here.
                strSQL = strSQL & ", " & .ID
                ' The language comes from the session, not from the passed object. A cost centre
                ' can therefore only be written in the language currently in use.
                strSQL = strSQL & ", " & sysInfo.CurrentLanguageID


                strSQL = strSQL & " ) "

            End With

        Catch ex As Exception
            ' On failure this returns a call to LogCriticalError naming this method instead of an
            ' empty string. A caller that runs the result then logs the failure rather than
            ' executing a partial statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                              ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' ********************************************************************************
    ''' Function for constructing SQL update statement for specified record 
    ''' in [FMS_GL_CostCentre_ML] table.
    ''' </summary>
    ''' <param name="typFMS_GL_CostCentre_ML">A cls_FMS_GL_CostCentre object to 
    ''' construct update statement for.
    ''' </param>
    ''' <param name="typConnection">A clsConnectionVars object.
    ''' </param>
    ''' <returns>SQL command string containing update statement for [FMS_GL_CostCentre_ML]
    ''' </returns>
    ''' ********************************************************************************
    Public Shared Function GetSQL_Update_FMS_GL_CostCentre_ML(ByVal typFMS_GL_CostCentre_ML As cls_FMS_GL_CostCentre, _
                                                            ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String
        strSQL = ""
        Try

            With typFMS_GL_CostCentre_ML

                strSQL = " UPDATE [FMS_GL_CostCentre_ML] "

                strSQL = strSQL & " SET "

                ' Only Code and Description change. The key columns stay as they are.
                strSQL = strSQL & " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
                strSQL = strSQL & " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & " "

                strSQL = strSQL & " WHERE "
                ' Both conditions together limit the update to a single cost centre and language
                ' pair. Without the LanguageID condition, every translation would be overwritten.
                strSQL = strSQL & " [GL_CostCentreID] = " & .ID
                strSQL = strSQL & " AND "
                strSQL = strSQL & " [LanguageID] = " & sysInfo.CurrentLanguageID

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                              ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' ********************************************************************************
    ''' Function for constructing SQL delete statement for specified record 
    ''' in [FMS_GL_CostCentre_ML] table.
    ''' </summary>
    ''' <param name="typFMS_GL_CostCentre_ML">A cls_FMS_GL_CostCentre object to 
    ''' construct delete statement for.
    ''' </param>
    ''' <param name="typConnection">A clsConnectionVars object.
    ''' </param>
    ''' <returns>SQL command string containing delete statement for [FMS_GL_CostCentre_ML]
    ''' </returns>
    ''' ********************************************************************************
    Public Shared Function GetSQL_Delete_FMS_GL_CostCentre_ML(ByVal typFMS_GL_CostCentre_ML As cls_FMS_GL_CostCentre, _
                                                            ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String
        strSQL = ""
        Try

            ' There is no LanguageID filter, so this removes the rows of every language for the
            ' cost centre, not just the current one.
            strSQL = " DELETE [FMS_GL_CostCentre_ML] "

            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [GL_CostCentreID] = " & typFMS_GL_CostCentre_ML.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                              ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function
    ''' ********************************************************************************
    ''' Function for constructing SQL select statement for [FMS_GL_CostCentre_ML] ledger.
    ''' </summary>
    ''' <param name="typConnection">A clsConnectionVars object.
    ''' </param>
    ''' <param name="sCondition">A string type to represent any condtion that will be
    ''' appended to the end of generated SQL statement.
    ''' </param>
    ''' <returns>SQL command string containing select statement for [FMS_GL_CostCentre_ML]
    ''' </returns>
    ''' ********************************************************************************
    Public Shared Function GetSQL_FMS_GL_CostCentre_ML(ByVal typConnection As clsConnectionVars, _
                                                            Optional ByVal sCondition As String = "") As String

        Dim strSQL As String
        strSQL = ""
        Try

            strSQL = " SELECT "

            strSQL = strSQL & "  [ID] "
            strSQL = strSQL & ", [Code] "
            strSQL = strSQL & ", [Description] "
            strSQL = strSQL & ", [GL_CostCentreID] "
            strSQL = strSQL & ", [LanguageID] "

            strSQL = strSQL & " FROM [FMS_GL_CostCentre_ML] "
            ' sCondition is appended as is, so it must begin with a space and a full clause. For
            ' example, " WHERE [LanguageID] = 2" gives "... FROM [FMS_GL_CostCentre_ML]  WHERE
            ' [LanguageID] = 2". An empty condition selects every row.
            strSQL = strSQL & sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                              ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' ********************************************************************************
    ''' Function for updating specified record with its current data in [FMS_GL_CostCentre_ML]
    ''' object.
    ''' </summary>
    ''' <param name="typFMS_GL_CostCentre_ML">A cls_FMS_GL_CostCentre object to 
    ''' update its corresponding record in the database.
    ''' </param>
    ''' <param name="typConnection">A clsConnectionVars object.
    ''' </param>
    ''' <returns>Returns a boolean value indicating the success/failure of update 
    ''' process.
    ''' </returns>
    ''' ********************************************************************************
    Public Shared Function Update_FMS_GL_CostCentre_ML(ByVal typFMS_GL_CostCentre_ML As cls_FMS_GL_CostCentre, _
                                                        ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean
        bResult = False
        Try

            ' The existence check below reads the language from chlHandler.Language, while the
            ' generated statements use sysInfo.CurrentLanguageID. Both must name the same
            ' language, or the wrong branch is chosen.
            Dim strSQL As String
            strSQL = ""

            '''''Check whether record is exist or not
            If IsExist_FMS_GL_CostCentre_ML(typFMS_GL_CostCentre_ML.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then

                '''''Update Case
                strSQL = GetSQL_Update_FMS_GL_CostCentre_ML(typFMS_GL_CostCentre_ML, typConnection)
            Else

                '''''Insert Case
                strSQL = GetSQL_Insert_FMS_GL_CostCentre_ML(typFMS_GL_CostCentre_ML, typConnection)

            End If

            ' True is returned only when this executes without error. Any other outcome is
            ' reported through Err_Handler and returns False.
            If typConnection.dbcConnector.ExecTransaction(strSQL) Then

                bResult = True
            Else

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                  typConnection.dbcConnector.GetErrorException, _
                                                  MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                              ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' ********************************************************************************
    ''' Function for checking the exitency of a spesific record in [FMS_GL_CostCentre_ML]
    ''' object.
    ''' </summary>
    ''' <param name="typConnection">A clsConnectionVars object.
    ''' </param>
    ''' <param name="lFMS_GL_CostCentreID">A long value representing the primary key of the
    ''' record to be checked.
    ''' </param>
    ''' <param name="iLanguageID">An integer value representing the LanguageID.</param>
    ''' <returns>True in case the record is exist.
    ''' False in case the record is not exist.
    ''' </returns>
    ''' ********************************************************************************
    Public Shared Function IsExist_FMS_GL_CostCentre_ML(ByVal lFMS_GL_CostCentreID As Long, _
                                                    ByVal iLanguageID As Integer, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim strSQL As String
            strSQL = ""

            ' Passing the ID and language ID as numbers keeps this filter free of quoting.
            strSQL = GetSQL_FMS_GL_CostCentre_ML(typConnection, " WHERE [GL_CostCentreID] = " & lFMS_GL_CostCentreID & " AND " & _
                                          " [LanguageID] = " & iLanguageID)
            Dim myDataSet As DataSet
            myDataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(myDataSet)
                ' A failed query is reported and treated as "not found".
                ' Update_FMS_GL_CostCentre_ML then builds an insert.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                      typConnection.dbcConnector.GetErrorException, _
                                                      MsgBoxStyle.Critical)

                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                              ex, MsgBoxStyle.Critical)

        End Try

        ' This is reached only after an exception, or if DatasetIsEmpty returns a value not listed
        ' above.
        Return False

    End Function

End Class
