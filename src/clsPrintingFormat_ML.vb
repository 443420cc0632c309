' Reads and writes the per-language Report text of a printing format in PrintingFormat_ML, one row
' per format and language. Update_PrintingFormat_ML is the entry point: it asks
' IsExist_PrintingFormat_ML whether a row exists for the current language, then runs either the
' update or the insert builder through the connector's open transaction. The builders take the
' language from typConnection and the format key from the object's ID.
Imports DBConnector
Imports System.Math
Imports System.Runtime.CompilerServices


Public Class clsPrintingFormat_ML

#Region "Methods"
    ''' <summary>
    ''' Inserts the translation for the current language. It uses .ID directly, so the base
    ''' PrintingFormat row must already exist and have its ID on the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PrintingFormat_ML(ByVal typPrintingFormat As cls_PrintingFormat, _
                                                           ByVal typConnection As clsConnectionVars) As String

        Dim strSQLQuery As String = ""

        Try
            With typPrintingFormat
                strSQLQuery = " INSERT INTO [PrintingFormat_ML] "
                strSQLQuery &= " ( "
                strSQLQuery &= "  [PrintingFormatID] "
                strSQLQuery &= ", [Report] "
                strSQLQuery &= ", [LanguageID] "
                strSQLQuery &= " ) "
                strSQLQuery &= " VALUES "
                strSQLQuery &= " ( "
                strSQLQuery &= "  " & .ID
                strSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.Report)
                strSQLQuery &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                strSQLQuery &= " ) "
            End With

        Catch ex As Exception
            strSQLQuery = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)

        End Try

        Return strSQLQuery

    End Function

    ''' <summary>
    ''' Updates the current language's translation. PrintingFormatID and LanguageID are set to the
    ''' same values the WHERE clause matches, so in effect only Report changes.
    ''' </summary>
    Public Shared Function GetSQL_Update_PrintingFormat_ML(ByVal typPrintingFormat As cls_PrintingFormat, _
                                                           ByVal typConnection As clsConnectionVars) As String

        Dim strSQLQuery As String = ""

        Try
            With typPrintingFormat
                strSQLQuery = " UPDATE [PrintingFormat_ML] "
                strSQLQuery &= " SET "
                strSQLQuery &= " [PrintingFormatID] = " & .ID & ", "
                strSQLQuery &= " [Report] = " & typConnection.dbcConnector.Str2SQL(.Report) & ", "
                strSQLQuery &= " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "
                strSQLQuery &= " WHERE "
                strSQLQuery &= " [PrintingFormatID] "
                strSQLQuery &= " = "
                strSQLQuery &= .ID
                strSQLQuery &= " AND LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            End With

        Catch ex As Exception
            strSQLQuery = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)

        End Try

        Return strSQLQuery

    End Function

    ''' <summary>
    ''' Plain select on PrintingFormat_ML. sCondition is appended as given and must start with WHERE
    ''' or another valid clause.
    ''' </summary>
    Public Shared Function GetSQL_PrintingFormat_ML(ByVal typConnection As clsConnectionVars, _
                                             Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [PrintingFormatID] "
            sSQL &= ", [Report] "
            sSQL &= ", [LanguageID] "
            sSQL &= " FROM [PrintingFormat_ML] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Upserts the translated Report for the current language. It calls ExecTransaction without
    ''' beginning or committing, so the caller must already have opened a transaction (as
    ''' UpdatePrintingFormat does) and decides whether the write is kept.
    ''' </summary>
    Public Shared Function Update_PrintingFormat_ML(ByVal typPrintingFormat As cls_PrintingFormat, _
                                             ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim strSQL As String = ""

            ' If the existence check itself fails, it reports the error and returns False, so an
            ' insert is tried here.
            If IsExist_PrintingFormat_ML(typPrintingFormat.ID, _
                                  typConnection.chlHandler.Language.CurrentLanguageID, _
                                  typConnection) Then
                strSQL = GetSQL_Update_PrintingFormat_ML(typPrintingFormat, _
                                                         typConnection)
            Else
                strSQL = GetSQL_Insert_PrintingFormat_ML(typPrintingFormat, _
                                                         typConnection)
            End If

            If typConnection.dbcConnector.ExecTransaction(strSQL) = True Then
                blnReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException(), _
                                                     vbCritical + vbOKOnly)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 vbCritical + vbOKOnly)

        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Returns True when a PrintingFormat_ML row exists for this format and language.
    ''' DatasetIsEmpty returning False means at least one row was found.
    ''' </summary>
    Public Shared Function IsExist_PrintingFormat_ML(ByVal lPrintingFormatID As Long, _
                                                     ByVal iLanguageID As Integer, _
                                                     ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnReturn As Boolean = False

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_PrintingFormat_ML(typConnection, _
                                      " WHERE [PrintingFormatID] = " & lPrintingFormatID & _
                                      " AND [LanguageID] = " & iLanguageID)
            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException(), _
                                                         vbCritical + vbOKOnly)
                    ' A query error counts as "no row", after it has been reported.
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 vbCritical + vbOKOnly)
        End Try

        ' Reached only when an exception skipped the Select Case; blnReturn is still False.
        Return blnReturn
    End Function

#End Region

End Class
