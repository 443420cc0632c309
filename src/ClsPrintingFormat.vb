' Loads, checks, inserts and updates printing formats and their image links by building SQL text
' and running it through the connector in typConnection. Reads go through GetSQL_PrintingFormat
' into a derived table that takes Report from the current language, and Populate_PrintingFormat
' maps one row onto a cls_PrintingFormat. Writes are put together from the GetSQL_* builders.
' UpdatePrintingFormat runs its steps inside one transaction and only commits when every step
' succeeds, handing the translated Report to clsPrintingFormat_ML when the current language is not
' the default. InsertPrintingFormat sends the insert and image links as one batch, tied together
' by a SQL variable.
Imports DBConnector
Imports System.Math
Imports System.Runtime.CompilerServices

Public Class clsPrintingFormat

#Region "Methods"
    ''' <summary>
    ''' Maps row lRow of the first table onto a new cls_PrintingFormat. DatasetIsEmpty returning
    ''' False means rows exist. On an empty result, a connector error or an exception, the object
    ''' comes back without any of these fields set, so callers cannot tell "not found" from "failed"
    ''' except through the reported error.
    ''' </summary>
    Public Shared Function Populate_PrintingFormat(ByVal dtsDataset As DataSet, _
                                     ByVal typConnection As clsConnectionVars, _
                                    Optional ByVal lRow As Long = 0) As cls_PrintingFormat

        Dim typPrintingFormat As New cls_PrintingFormat

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    With typPrintingFormat
                        '----- Start Populating
                        Dim dtrCurrentRow As DataRow = dtsDataset.Tables(0).Rows(lRow)
                        .ID = dtrCurrentRow("ID")
                        .Name = dtrCurrentRow("Name").ToString
                        .Report = dtrCurrentRow("Report").ToString
                        .SQL_Statement = dtrCurrentRow("SQL_Statement").ToString
                        ' LastUpdated is the only column checked for DBNull here; when it is null
                        ' the object keeps its own LastUpdated value.
                        If IsDBNull(dtrCurrentRow("LastUpdated")) = False Then
                            .LastUpdated = dtrCurrentRow("LastUpdated")
                        End If
                        .UserID = dtrCurrentRow("UserID")
                        .IsModified = dtrCurrentRow("IsModified")
                        .DoNotRelease = dtrCurrentRow("DoNotRelease")
                        ' Clears the local reference; the row stays in the dataset.
                        dtrCurrentRow = Nothing
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException(), _
                                                         vbCritical + vbOKOnly)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 vbCritical + vbOKOnly)

        End Try

        Return typPrintingFormat

    End Function
    ''' <summary>
    ''' Saves an existing printing format and its image links inside one connector transaction and
    ''' returns True only when the commit succeeds. The order is: pick the update SQL by language,
    ''' begin, execute, write the translated Report if the language is not the default, rebuild the
    ''' image links, then commit. Any False along the way skips the later steps and rolls back.
    ''' </summary>
    Public Shared Function UpdatePrintingFormat(ByVal typPrintingFormat As cls_PrintingFormat, _
                                     ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            ' For the default language, Report is written to the PrintingFormat row itself. For
            ' any other language the NonML statement leaves Report alone, and the text goes to
            ' PrintingFormat_ML further down.
            If typConnection.chlHandler.Language.CurrentLanguageID = typConnection.chlHandler.Language.DefaultLanguageID Then
                strSQL = GetSQL_Update_PrintingFormat(typPrintingFormat, typConnection)
            Else
                strSQL = GetSQL_Update_PrintingFormat_NonML(typPrintingFormat, typConnection)
            End If

            blnReturn = typConnection.dbcConnector.BeginTransaction

            If blnReturn = True Then blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            If blnReturn = True AndAlso _
                typConnection.chlHandler.Language.CurrentLanguageID <> typConnection.chlHandler.Language.DefaultLanguageID Then

                ' Runs through ExecTransaction without opening its own transaction, so it has to
                ' come after BeginTransaction above for its write to be committed or rolled back
                ' with the rest.
                blnReturn = clsPrintingFormat_ML.Update_PrintingFormat_ML(typPrintingFormat, typConnection)
            End If


            If blnReturn = True Then
                strSQL = GetSQL_SavePrintingImage(typPrintingFormat, _
                                    typConnection)
                ' The image builder returns an empty string only when it caught an exception,
                ' because it always emits at least the DELETE. So empty is treated as a failure
                ' and leads to a rollback.
                If strSQL = "" Then
                    blnReturn = False
                Else
                    blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
                End If
            End If

            If blnReturn = True Then
                blnReturn = typConnection.dbcConnector.CommitTransaction
            Else
                ' The error passed on here is the connector's last one, taken whichever step
                ' failed.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                     typConnection.dbcConnector.GetErrorException(), _
                                                     vbCritical + vbOKOnly)
                blnReturn = False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 vbCritical + vbOKOnly)

        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Creates a printing format and its image links in one batch given to
    ''' clsCommonFunctions.CompleteTransaction. The new identity is held in a T-SQL variable so the
    ''' image INSERT can refer to it within the same batch, before the object has an ID.
    ''' </summary>
    Public Shared Function InsertPrintingFormat(ByVal typPrintingFormat As cls_PrintingFormat, _
                                 ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim strQuery As String = ""
            With typPrintingFormat
                ' Setting _SQL_AutoID makes GetSQL_SavePrintingImage write the variable name
                ' instead of .ID into its INSERT. The field stays set on the passed object after
                ' this call.
                ._SQL_AutoID = "@PrintingFormatID"
                strQuery = " DECLARE " & ._SQL_AutoID & " AS BIGINT "
                strQuery &= GetSQL_Insert_PrintingFormat(typPrintingFormat, typConnection)
                ' Copies the identity produced by the INSERT just above into the variable. It has
                ' to sit between the two builders so the image rows pick up the new key.
                strQuery &= " SET " & ._SQL_AutoID & " = @@IDENTITY "
                strQuery &= GetSQL_SavePrintingImage(typPrintingFormat, typConnection)
            End With

            blnReturn = clsCommonFunctions.CompleteTransaction(typConnection, strQuery)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 vbCritical + vbOKOnly)

        End Try

        Return blnReturn

    End Function

    ''' <summary>
    ''' Returns True when another printing format already has this name. lExceptID keeps one record
    ''' out of the check. For example, while editing ID 7, passing 7 stops the record's own name
    ''' from counting as a duplicate. With the default 0, only a record whose ID is 0 is left out.
    ''' </summary>
    Public Shared Function IsExist_PrintingFormat(ByVal sName As String, _
                                    ByVal typConnection As clsConnectionVars, _
                                    Optional ByVal lExceptID As Long = 0) As Boolean

        Dim blnReturn As Boolean = False

        Try
            ' The search clause refers to [Name] and [ID] without a table prefix; this works
            ' because GetSQL_PrintingFormat wraps its select in a derived table aliased
            ' PrintingFormat. A match counts only when the loaded ID is above zero.
            If GetPrintingFormat(" WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sName) & " AND [ID] <> " & lExceptID, typConnection).ID > 0 Then
                blnReturn = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)

        End Try

        Return blnReturn

    End Function


    ''' <summary>
    ''' Overload by key: turns the ID into a WHERE clause and uses the string overload.
    ''' </summary>
    Public Shared Function GetPrintingFormat(ByVal lPrintingFormatID As Long, ByVal typConnection As clsConnectionVars) As cls_PrintingFormat

        Dim typPrintingFormat As New cls_PrintingFormat

        Try

            typPrintingFormat = GetPrintingFormat(" WHERE [ID] = " & lPrintingFormatID, _
                                                            typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)

        End Try

        Return typPrintingFormat

    End Function


    ''' <summary>
    ''' Runs GetSQL_PrintingFormat with the caller's clause and maps only the first returned row.
    ''' When several rows match, the rest are ignored.
    ''' </summary>
    Public Shared Function GetPrintingFormat(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PrintingFormat

        Dim typPrintingFormat As New cls_PrintingFormat


        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_PrintingFormat(typConnection, sSearchClause)

            typPrintingFormat = Populate_PrintingFormat(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)

        End Try

        Return typPrintingFormat

    End Function


    ''' <summary>
    ''' Builds SQL that replaces every PrintingImage link of the format: a DELETE of its current
    ''' links followed, when there are names, by an INSERT…SELECT from [Images] by name. Names with
    ''' no matching Images row add nothing. With no names, only the DELETE is emitted, which leaves
    ''' the format with no images.
    ''' </summary>
    Public Shared Function GetSQL_SavePrintingImage(ByVal typPrintingFormat As cls_PrintingFormat, _
                                                      ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            Dim strImage As String = ""
            With typPrintingFormat
                ' The DELETE always uses .ID, even when _SQL_AutoID is set.
                strSQL &= " DELETE FROM [PrintingImage] WHERE [PrintingFormatID] = " & .ID & " " & vbCrLf
                ' Only the Value of each dictionary entry is used, as an image name; keys are
                ' ignored.
                For Each iImage As DictionaryEntry In ._ImageNames
                    strImage &= ", " & typConnection.dbcConnector.Str2SQL(iImage.Value)
                Next

                ' Drops the leading comma. For example, the names A and B first give ", 'A', 'B'"
                ' (assuming Str2SQL quotes them), and Mid from position 2 leaves " 'A', 'B'" for
                ' the IN list.
                strImage = Mid(strImage, 2)


                If strImage <> "" Then
                    strSQL &= " INSERT INTO [PrintingImage] ([PrintingFormatID], [ImageID]) "
                    strSQL &= " SELECT "

                    ' An empty _SQL_AutoID means the format already exists and .ID is its key.
                    ' Otherwise the batch variable declared by InsertPrintingFormat supplies the
                    ' new key.
                    If ._SQL_AutoID = "" Then
                        strSQL &= " " & .ID
                    Else
                        strSQL &= " " & ._SQL_AutoID
                    End If
                    strSQL &= ", [ID] "
                    strSQL &= " FROM "
                    strSQL &= " [Images] "
                    strSQL &= " WHERE "
                    strSQL &= " [Name] IN (" & strImage & ")" & vbCrLf
                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 vbCritical + vbOKOnly)
            strSQL = ""
        End Try

        Return strSQL

    End Function

    Public Shared Function GetSQL_Insert_PrintingFormat(ByVal typPrintingFormat As cls_PrintingFormat, _
                                                      ByVal typConnection As clsConnectionVars) As String

        Dim strSQLQuery As String = ""

        Try
            With typPrintingFormat
                strSQLQuery = " INSERT INTO [PrintingFormat] "
                strSQLQuery &= " ( "
                strSQLQuery &= "  [Name] "
                strSQLQuery &= ", [Report] "
                strSQLQuery &= ", [SQL_Statement] "
                strSQLQuery &= ", [LastUpdated] "
                strSQLQuery &= ", [UserID] "
                strSQLQuery &= ", [IsModified] "
                strSQLQuery &= ", [DoNotRelease] "
                strSQLQuery &= " ) "
                strSQLQuery &= " VALUES "
                strSQLQuery &= " ( "
                strSQLQuery &= "  " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.Report)
                strSQLQuery &= ", " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
                strSQLQuery &= ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                ' UserID, IsModified and DoNotRelease are concatenated without going through
                ' Str2SQL, so their text as VB produces it is what goes into the SQL.
                strSQLQuery &= ", " & .UserID
                strSQLQuery &= ", " & .IsModified
                strSQLQuery &= ", " & .DoNotRelease
                strSQLQuery &= " ) "
            End With

        Catch ex As Exception
            ' On failure the builder returns a call to LogCriticalError named after this method
            ' instead of an empty string. A caller that executes the result still sends valid SQL,
            ' but no row is written.
            strSQLQuery = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)

        End Try

        Return strSQLQuery

    End Function

    ''' <summary>
    ''' Full update used for the default language, including Report in the base row. The target row
    ''' is chosen by .ID, so the object has to have been loaded or saved already.
    ''' </summary>
    Public Shared Function GetSQL_Update_PrintingFormat(ByVal typPrintingFormat As cls_PrintingFormat, _
                                                      ByVal typConnection As clsConnectionVars) As String

        Dim strSQLQuery As String = ""

        Try
            With typPrintingFormat
                strSQLQuery = " UPDATE [PrintingFormat] "
                strSQLQuery &= " SET "
                strSQLQuery &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQLQuery &= ", [Report] = " & typConnection.dbcConnector.Str2SQL(.Report)
                strSQLQuery &= ", [SQL_Statement] = " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
                strSQLQuery &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strSQLQuery &= ", [UserID] = " & .UserID
                strSQLQuery &= ", [IsModified] = " & .IsModified
                strSQLQuery &= ", [DoNotRelease] = " & .DoNotRelease
                strSQLQuery &= " WHERE "
                strSQLQuery &= " [ID] "
                strSQLQuery &= " = "
                strSQLQuery &= .ID
            End With

        Catch ex As Exception
            strSQLQuery = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)

        End Try

        Return strSQLQuery

    End Function

    ''' <summary>
    ''' Update used for non-default languages. It writes every column of the full update except
    ''' Report, whose translation is saved separately in PrintingFormat_ML by UpdatePrintingFormat.
    ''' </summary>
    Public Shared Function GetSQL_Update_PrintingFormat_NonML(ByVal typPrintingFormat As cls_PrintingFormat, _
                                                    ByVal typConnection As clsConnectionVars) As String

        Dim strSQLQuery As String = ""

        Try
            With typPrintingFormat
                strSQLQuery = " UPDATE [PrintingFormat] "
                strSQLQuery &= " SET "
                strSQLQuery &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQLQuery &= ", [SQL_Statement] = " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
                strSQLQuery &= ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strSQLQuery &= ", [UserID] = " & .UserID
                strSQLQuery &= ", [IsModified] = " & .IsModified
                strSQLQuery &= ", [DoNotRelease] = " & .DoNotRelease
                strSQLQuery &= " WHERE "
                strSQLQuery &= " [ID] "
                strSQLQuery &= " = "
                strSQLQuery &= typPrintingFormat.ID
            End With

        Catch ex As Exception
            strSQLQuery = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)

        End Try

        Return strSQLQuery

    End Function

    ''' <summary>
    ''' Only builds the DELETE text; nothing here runs it. The PrintingImage and PrintingFormat_ML
    ''' rows of the format are not part of this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PrintingFormat(ByVal typPrintingFormat As cls_PrintingFormat, _
                                 ByVal typConnection As clsConnectionVars) As String

        Dim strSQLQuery As String = ""

        Try
            strSQLQuery = " DELETE [PrintingFormat] "
            strSQLQuery &= " WHERE "
            strSQLQuery &= " [ID] = " & typPrintingFormat.ID

        Catch ex As Exception
            strSQLQuery = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)

        End Try

        Return strSQLQuery

    End Function

    ''' <summary>
    ''' Builds the read query. The inner select joins PrintingFormat_ML only for the current
    ''' language, and the Report column comes from clsCommonFunctions.GetSQL_MLField.
    ''' </summary>
    Public Shared Function GetSQL_PrintingFormat(ByVal typConnection As clsConnectionVars, _
                                             Optional ByVal sCondition As String = "") As String


        Dim sSQL As String = ""

        Try


            sSQL = " SELECT * FROM ( "
            sSQL &= " SELECT "
            sSQL &= "  [PrintingFormat].[ID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Report", "PrintingFormat", "PrintingFormat_ML", "Report")
            sSQL &= ", [Name] "
            sSQL &= ", [SQL_Statement] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [UserID] "
            sSQL &= ", [IsModified] "
            sSQL &= ", [DoNotRelease] "
            sSQL &= " FROM [PrintingFormat] "
            ' The language filter sits in the ON clause rather than in WHERE, so formats without a
            ' translation still come back through the LEFT JOIN.
            sSQL &= " LEFT JOIN PrintingFormat_ML ON PrintingFormat_ML.PrintingFormatID = PrintingFormat.ID "
            ' Aliasing the derived table as PrintingFormat lets sCondition use plain column names
            ' such as [Name] and [ID] without ambiguity between the joined tables.
            sSQL &= " AND LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") as PrintingFormat "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical + vbOKOnly)

        End Try

        Return sSQL

    End Function

#End Region

End Class
