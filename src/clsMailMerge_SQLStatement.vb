''' <summary>
''' Loads named SQL statements and fills their %Name% placeholders for mail merge. GetSQLStatement
''' supplies the text first. One of the two public Replace methods then fills record, user,
''' per-field and company placeholders in a fixed order, editing the same StringBuilder in place.
''' Per-field values come from a parameter group chosen by export type and are matched to the
''' statement's grid info lines by field name; company values come from one fixed group. Failures
''' are reported and surface as an empty builder or a False return.
''' </summary>
Public Class clsMailMerge_SQLStatement : Implements IDisposable

#Region " Class Methods "

    ''' <summary>
    ''' Loads the stored statement whose [Name] equals sSQLStatementName, quoted through Str2SQL,
    ''' and fills %LangID% with the current language ID. When none is found (ID below 1) the error
    ''' is reported and an empty builder is returned; callers detect it by its length.
    ''' </summary>
    Public Shared Function GetSQLStatement(ByVal sSQLStatementName As String, ByVal typConnection As clsConnectionVars) As System.Text.StringBuilder
        Dim stbSQLStatement As New System.Text.StringBuilder
        Try

            Dim clsGridInfo_SQLStatement As cls_SQLStatements = clsGridInfo.GetSQLStatement(" WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sSQLStatementName), typConnection)

            If clsGridInfo_SQLStatement.ID < 1 Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "SQL Statement [" & sSQLStatementName & "] for Document Template cannot be found.", MsgBoxStyle.Critical)
                Return stbSQLStatement
            End If

            stbSQLStatement = New System.Text.StringBuilder(clsGridInfo_SQLStatement.SQL_Statement)

            stbSQLStatement.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return stbSQLStatement
    End Function

    ''' <summary>
    ''' Builds a lookup from lower-cased code to description, drawn from the parameter group chosen
    ''' by export type. Debtor statements, credit notes, web-user consignments and pallet loads each
    ''' have their own group. Depot and debtor consignments and audit logs share the depot group,
    ''' and every other type, invoices included, uses the debtor group. An empty or failed lookup
    ''' gives an empty table.
    ''' </summary>
    Private Shared Function GetGridConfigFieldReplacementData(ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As clsConnectionVars) As Hashtable
        Dim hsTemplateData As New Hashtable

        Try
            'Try to Set the Template Data.
            Dim prmDataset As DataSet

            Select Case eEmailAndExportType
                Case EnumEmailAndExportType.DebtorStatement
                    prmDataset = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEBTOR_STATEMENT", True, False)

                Case EnumEmailAndExportType.CreditNotes
                    prmDataset = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEBTOR_CREDITNOTES", True, False)

                Case EnumEmailAndExportType.Consignment_ForDepot, EnumEmailAndExportType.Consignment_ForDebtor
                    prmDataset = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEPOT", True, False)
                Case EnumEmailAndExportType.Consignment_ForWebUser, EnumEmailAndExportType.Consignment_ForWebUser_ConnoteChanged
                    prmDataset = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_WEBUSER", True, False)


                Case EnumEmailAndExportType.PalletLoad
                    prmDataset = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_PALLETLOAD", True, False)
                Case EnumEmailAndExportType.Consignment_AuditLog
                    prmDataset = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEPOT", True, False)
                Case Else
                    prmDataset = typConnection.prmParameters.GetParamDataset("EMAIL_FIELD_MATCH_DEBTOR", True, False)

            End Select

            If typConnection.dbcConnector.DatasetIsEmpty(prmDataset) = DBConnector.TrueFalseErrorType.False Then
                With prmDataset.Tables(0)
                    Dim i As Integer
                    For i = 0 To .Rows.Count - 1
                        ' Keys are lowered here and looked up lowered by the caller, so codes
                        ' match field names whatever their case; a repeated code keeps the later
                        ' row's description.
                        hsTemplateData(.Rows(i).Item("Code").ToString.ToLower) = .Rows(i).Item("Description").ToString
                    Next

                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return hsTemplateData
    End Function

    ''' <summary>
    ''' Replaces each %DBFieldName% placeholder listed in the statement's grid info lines with the
    ''' matching parameter description. Example: DBFieldName CustName replaces %CustName% with the
    ''' description of code custname. A field with no matching code has its placeholder removed,
    ''' since the lookup returns Nothing and StringBuilder.Replace removes matches for a null value.
    ''' </summary>
    Private Shared Function ReplaceMailMergeSQL_GridConfigField(ByVal sSQLStatementName As String, ByRef stbSQLStatement As System.Text.StringBuilder, ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean = False

        Try

            Dim sReplaceText As String = ""
            Dim hsReplacement As New Hashtable

            'Get Grid Config Fields
            hsReplacement = clsMailMerge_SQLStatement.GetGridConfigFieldReplacementData(eEmailAndExportType, typConnection)

            Dim dsGridInfoLine As DataSet = clsGridInfo.GetGridInfoLines(sSQLStatementName, typConnection)

            ' An error from the grid info lookup is reported but still returns True, as an empty
            ' result does; only an exception returns False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsGridInfoLine)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False 'Has data
                    Dim i As Integer
                    With dsGridInfoLine.Tables(0)
                        For i = 0 To .Rows.Count - 1

                            With .Rows(i)
                                ' The placeholder search is case-sensitive while the key lookup is
                                ' lowered, so the statement must spell each placeholder exactly as
                                ' its DBFieldName.
                                sReplaceText = "%" & .Item("DBFieldName") & "%"
                                stbSQLStatement.Replace(sReplaceText, hsReplacement(LCase(.Item("DBFieldName"))))
                            End With
                        Next

                    End With

            End Select

            bOK = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Fills the eleven fixed company placeholders from the DOCUMENT_COMPANY_INFO_FIELD_MATCH
    ''' group, keyed by lower-cased code. A code missing from the group removes its placeholder,
    ''' because the lookup returns Nothing.
    ''' </summary>
    Private Shared Function ReplaceMailMergeSQL_CompanyInfo(ByVal sSQLStatementName As String, ByRef stbSQLStatement As System.Text.StringBuilder, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False

        Try
            'Replace Company Info
            Dim hsCompanyInfo As New Hashtable
            Dim prmDataset As DataSet = typConnection.prmParameters.GetParamDataset("DOCUMENT_COMPANY_INFO_FIELD_MATCH", True, False)

            If typConnection.dbcConnector.DatasetIsEmpty(prmDataset) = DBConnector.TrueFalseErrorType.False Then
                With prmDataset.Tables(0)
                    Dim i As Integer
                    For i = 0 To .Rows.Count - 1
                        hsCompanyInfo(.Rows(i).Item("Code").ToString.ToLower) = .Rows(i).Item("Description").ToString
                    Next

                End With
            End If

            stbSQLStatement.Replace("%CompanyName%", hsCompanyInfo("companyname"))
            stbSQLStatement.Replace("%CompanyPostalAddress%", hsCompanyInfo("companypostaladdress"))
            ' This placeholder reads the code companyoperationaddress.
            stbSQLStatement.Replace("%CompanyOperationalAddress%", hsCompanyInfo("companyoperationaddress"))
            stbSQLStatement.Replace("%CompanyPostalContact%", hsCompanyInfo("companypostalcontact"))
            stbSQLStatement.Replace("%CompanyOperationContact%", hsCompanyInfo("companyoperationcontact"))
            stbSQLStatement.Replace("%CompanyTradingName%", hsCompanyInfo("companytradingname"))
            stbSQLStatement.Replace("%CompanyTelephoneNo%", hsCompanyInfo("companytelephoneno"))
            stbSQLStatement.Replace("%CompanyFaxNo%", hsCompanyInfo("companyfaxno"))
            stbSQLStatement.Replace("%CompanyEmailAddress%", hsCompanyInfo("companyemailaddress"))
            stbSQLStatement.Replace("%CompanyABN%", hsCompanyInfo("companyabn"))
            stbSQLStatement.Replace("%CompanyWebAddress%", hsCompanyInfo("companywebaddress"))

            bOK = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Fills debtor-based, language and author placeholders, then the per-field and company
    ''' placeholders, and appends a line break ahead of the caller's WHERE clause. Returns False
    ''' without a report when lDebtorID is below 1, and also when a later step fails. Text inserted
    ''' from parameters is not rescanned for the fixed placeholders replaced before it.
    ''' </summary>
    Public Shared Function ReplaceMailMergeSQL(ByVal sGridConfigName As String, ByRef stbSQLStatement As System.Text.StringBuilder, ByVal lDebtorID As Long, ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try

            If lDebtorID < 1 Then Exit Function

            stbSQLStatement.Replace("%DebtorID%", lDebtorID)
            ' The fax type ID is the FlagField1 of the TELEPHONE_TYPE parameter for the fax type,
            ' which Val turns into a number.
            stbSQLStatement.Replace("%FaxTypeID%", Val(clsParamVar.GetValue(typConnection, "TELEPHONE_TYPE", ReturnTypes.FlagField1, TelephoneType.Fax)))
            stbSQLStatement.Replace("%Get_Default_Fax_Nbr%", clsTelephone.GetDefaultPhoneNoOrFaxNo(ReferenceType.DEBTOR, lDebtorID, TelephoneType.Fax, typConnection))
            stbSQLStatement.Replace("%Get_Default_Telephone_Nbr%", clsTelephone.GetDefaultPhoneNoOrFaxNo(ReferenceType.DEBTOR, lDebtorID, TelephoneType.Telephone, typConnection))
            stbSQLStatement.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            If typConnection.chlHandler.SecurityObject IsNot Nothing Then
                ' Single quotes in the user's name are doubled so it fits inside a SQL string
                ' literal. Without a security object the placeholder is blanked.
                stbSQLStatement.Replace("%SystemAuthorName%", Microsoft.VisualBasic.Strings.Replace(ICS_Security.clsUser.GetUser(CLng(typConnection.chlHandler.UserID)).Name, "'", "''"))
            Else
                stbSQLStatement.Replace("%SystemAuthorName%", "")
            End If

            ' GoTo ReturnOK skips the line break and leaves bOK False.
            If Not clsMailMerge_SQLStatement.ReplaceMailMergeSQL_GridConfigField(sGridConfigName, stbSQLStatement, eEmailAndExportType, typConnection) Then
                GoTo ReturnOK
            End If

            If Not clsMailMerge_SQLStatement.ReplaceMailMergeSQL_CompanyInfo(sGridConfigName, stbSQLStatement, typConnection) Then
                GoTo ReturnOK
            End If

            ' This line break puts the WHERE clause added by GetMailMergeData on its own line.
            stbSQLStatement.Append(vbNewLine)

            bOK = True

ReturnOK:
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Consignment counterpart of ReplaceMailMergeSQL. It fills %ConsignmentID% instead of
    ''' %DebtorID% and leaves the default phone and fax placeholders untouched. Otherwise it runs
    ''' the same steps in the same order.
    ''' </summary>
    Public Shared Function ReplaceMailMergeSQL_Consignment(ByVal sGridConfigName As String, ByRef stbSQLStatement As System.Text.StringBuilder, ByVal lConsignmentID As Long, ByVal eEmailAndExportType As EnumEmailAndExportType, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Try

            ' An ID below 1 returns False without a report here; GetMailMergeData reports it.
            If lConsignmentID < 1 Then Exit Function

            stbSQLStatement.Replace("%ConsignmentID%", lConsignmentID)
            stbSQLStatement.Replace("%FaxTypeID%", Val(clsParamVar.GetValue(typConnection, "TELEPHONE_TYPE", ReturnTypes.FlagField1, TelephoneType.Fax)))
            stbSQLStatement.Replace("%LangID%", typConnection.chlHandler.Language.CurrentLanguageID)

            If typConnection.chlHandler.SecurityObject IsNot Nothing Then
                stbSQLStatement.Replace("%SystemAuthorName%", Microsoft.VisualBasic.Strings.Replace(ICS_Security.clsUser.GetUser(CLng(typConnection.chlHandler.UserID)).Name, "'", "''"))
            Else
                stbSQLStatement.Replace("%SystemAuthorName%", "")
            End If

            If Not clsMailMerge_SQLStatement.ReplaceMailMergeSQL_GridConfigField(sGridConfigName, stbSQLStatement, eEmailAndExportType, typConnection) Then
                GoTo ReturnOK
            End If

            If Not clsMailMerge_SQLStatement.ReplaceMailMergeSQL_CompanyInfo(sGridConfigName, stbSQLStatement, typConnection) Then
                GoTo ReturnOK
            End If

            stbSQLStatement.Append(vbNewLine)

            bOK = True

ReturnOK:
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function
#End Region

#Region " IDisposable Support "
    ''' <summary>
    ''' Set on the first Dispose call; the class has no instance resources to release.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
