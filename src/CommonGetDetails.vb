' Looks up one record in a given table by ID, code or description and hands back its ID, code and
' description through ByRef arguments. GenericGetDetails builds a SELECT TOP 2 statement, can join
' a per-language table for translated text, runs the statement through the handler's
' DatabaseObject and succeeds only on exactly one matching row. SearchValueToSQL formats the extra
' filter values for that statement. Both constructors only store the central handler, which
' supplies SQL quoting, the current language and error reporting.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector

Public Class CommonGetDetails
    Private _chlHandler As CentralHandlerLibrary.Handler
    Public Sub New(chlHandler As CentralHandlerLibrary.Handler)
        _chlHandler = chlHandler
    End Sub
    Public Sub New(typConnection As clsConnectionVars)
        _chlHandler = typConnection.chlHandler
    End Sub
    ''' <summary>
    ''' Numbers go into the SQL unquoted and anything else goes through Str2SQL as text.
    ''' NumberStyles.Integer accepts surrounding spaces and a sign, so " -42 " becomes -42, while
    ''' "4.2" or a value too large for Int64 fails TryParse and is treated as text.
    ''' </summary>
    Private Function SearchValueToSQL(sValue As String) As String
        Dim lValue As Int64
        If Int64.TryParse(sValue, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, lValue) Then
            Return lValue.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return _chlHandler.DatabaseObject.Str2SQL(sValue)
    End Function
    ''' <summary>
    ''' Returns True only for a single matching row. On no match, an ambiguous match, missing inputs
    ''' or a reported query error it returns False with the ByRef values as passed.
    ''' </summary>
    Public Function GenericGetDetails(ByRef lID As Int64, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, sTable As String, sCodeField As String, sDescField As String, Optional sSearchField1 As String = "", Optional sSearchField2 As String = "", Optional sML_Table As String = "", Optional sML_IDField As String = "", Optional bActiveOnly As Boolean = False) As Boolean
        GenericGetDetails = False

        Try
            Dim sSQL As String
            Dim tblData As DataSet

            sSQL = ""

            ' Brackets are stripped so a name passed already bracketed, such as "[Items]", is not
            ' doubled when it is wrapped again below.
            sTable = sTable.Replace("[", "").Replace("]", "").Trim
            sCodeField = sCodeField.Replace("[", "").Replace("]", "").Trim
            sDescField = sDescField.Replace("[", "").Replace("]", "").Trim
            sSearchField1 = sSearchField1.Replace("[", "").Replace("]", "").Trim
            sSearchField2 = sSearchField2.Replace("[", "").Replace("]", "").Trim
            sML_Table = sML_Table.Replace("[", "").Replace("]", "").Trim
            sML_IDField = sML_IDField.Replace("[", "").Replace("]", "").Trim

            ' TOP 2 is enough to tell a unique match from an ambiguous one.
            sSQL = sSQL & " SELECT TOP 2 " & vbCrLf
            sSQL = sSQL & "  [" & sTable & "].[ID] " & vbCrLf

            If sCodeField <> "" Then
                If sML_Table <> "" Then
                    ' The translated value wins, with the base table as fallback. The alias keeps
                    ' the column named sCodeField, so the row can be read by that name later.
                    sSQL = sSQL & ", ISNULL([" & sML_Table & "].[" & sCodeField & "],[" & sTable & "].[" & sCodeField & "]) AS [" & sCodeField & "]" & vbCrLf
                Else
                    sSQL = sSQL & ", [" & sTable & "].[" & sCodeField & "] " & vbCrLf
                End If
            End If
            ' When description and code are the same field, the column is selected once, and
            ' reading the row by sDescField then returns that column.
            If sDescField <> "" And sDescField <> sCodeField Then
                If sML_Table <> "" Then
                    sSQL = sSQL & ", ISNULL([" & sML_Table & "].[" & sDescField & "],[" & sTable & "].[" & sDescField & "]) AS [" & sDescField & "]" & vbCrLf
                Else
                    sSQL = sSQL & ", [" & sTable & "].[" & sDescField & "] " & vbCrLf
                End If
            End If
            sSQL = sSQL & " FROM [" & sTable & "] " & vbCrLf

            If sML_Table <> "" Then
                ' The LEFT JOIN keeps records that have no translation in the handler's current
                ' language.
                sSQL = sSQL & " LEFT JOIN [" & sML_Table & "] " & vbCrLf
                sSQL = sSQL & " ON [" & sML_Table & "].[" & sML_IDField & "] = [" & sTable & "].[ID]" & vbCrLf
                sSQL = sSQL & " AND [" & sML_Table & "].[LanguageID] = " & _chlHandler.Language.CurrentLanguageID & vbCrLf
            End If

            Select Case eSearch
                Case eSearchField.ID
                    sSQL = sSQL & " WHERE [" & sTable & "].[ID] = " & lID
                Case Else
                    ' With neither a search value nor a filter, the query is never run and the
                    ' result is False.
                    If If(eSearch = eSearchField.Description, sDescription, sCode) = "" And sSearch1 = "" And sSearch2 = "" Then
                        Exit Function
                    End If
                    sSQL = sSQL & " WHERE "
                    Select Case eSearch
                        Case eSearchField.Code
                            ' A search or filter on a field the caller did not name cannot be
                            ' built, so the function returns False.
                            If sCodeField = "" Then Exit Function
                            sSQL = sSQL & " [" & sTable & "].[" & sCodeField & "] = " & _chlHandler.DatabaseObject.Str2SQL(sCode)
                        Case eSearchField.Description
                            If sDescField = "" Then Exit Function
                            sSQL = sSQL & " [" & sTable & "].[" & sDescField & "] = " & _chlHandler.DatabaseObject.Str2SQL(sDescription)
                    End Select
                    If sSearch1 <> "" Then
                        If sSearchField1 = "" Then Exit Function
                        sSQL = sSQL & "AND [" & sTable & "].[" & sSearchField1 & "] = " & SearchValueToSQL(sSearch1)
                    End If
                    If sSearch2 <> "" Then
                        If sSearchField2 = "" Then Exit Function
                        sSQL = sSQL & "AND [" & sTable & "].[" & sSearchField2 & "] = " & SearchValueToSQL(sSearch2)
                    End If
            End Select
            If bActiveOnly Then
                sSQL = sSQL & "AND [" & sTable & "].[Active] = " & YesNoType.Yes
            End If

            tblData = _chlHandler.DatabaseObject.GetDataSet(sSQL)
            ' DatasetIsEmpty decides the outcome: -1 is reported as an error, 0 means rows came
            ' back and 1 means none did.
            Select Case _chlHandler.DatabaseObject.DatasetIsEmpty(tblData)
                Case -1
                    'ERROR
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                Case 0
                    ' Two rows mean the value is not unique, for example two records sharing code
                    ' "A1". The function then returns False rather than picking one.
                    If tblData.Tables(0).Rows.Count > 1 Then
                        Exit Function
                    End If
                    ' Outputs are cleared first, so a field the caller left unnamed comes back as
                    ' "" rather than keeping its old value.
                    sCode = ""
                    sDescription = ""
                    lID = 0

                    If sCodeField <> "" Then
                        sCode = tblData.Tables(0).Rows(0).Item(sCodeField)
                    End If
                    If sDescField <> "" Then
                        sDescription = tblData.Tables(0).Rows(0).Item(sDescField)
                    End If
                    lID = tblData.Tables(0).Rows(0).Item("ID")
                    GenericGetDetails = True
                Case 1
                    'DO NOTHING
                    Exit Function

                Case Else
                    'NOTHING
            End Select
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GenericGetDetails = False
        End Try
    End Function
End Class
