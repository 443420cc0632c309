' Shared helpers used across forms. Each routine takes the connection object `typConnection`,
' which carries the database connector, the parameter store and an error handler. Nearly every
' routine catches its own exceptions, reports them through `chlHandler.Err_Handler` and returns a
' neutral value: False, an empty string, a default Date or the input unchanged. The three
' reflection copy routines and `GetObjectFromName` have no handler, so their exceptions reach the
' caller. `ApplyFormModifiers` uses the recursive `GetControlByName` to find the controls it
' changes. `SetControlPosition` updates its `ByRef` argument so that repeated calls stack visible
' controls one below another.
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports DBConnector
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.IO
Imports DevExpress.XtraEditors
Imports StdGrid
Imports AdvancedSearch
Imports Multilingual
Imports ManageParameters
Imports ICS_Enums
Imports System.Management
Imports System.Data.OleDb
Imports System.Net
Imports Winsock
Imports DevExpress.XtraGrid
Imports ICSStateCodes
Imports DevExpress.XtraGrid.Views.Grid
Imports System.Runtime.InteropServices
Imports ICS_Security
Imports CommonLibrary
Imports DevExpress.XtraScheduler
Imports LogSystem
Imports XTab
Imports System.Web
Imports ICSMonitor
Imports System.Globalization
Imports icsSync
Imports ICS_OCA

Partial Public Class clsCommonFunctions

    '''' <summary>
    '''' Print the specified generic ICS Form
    '''' </summary>
    '''' <param name="typConnection"></param>
    '''' <param name="eReportItem"></param>
    '''' <returns></returns>
    '''' <remarks></remarks>
    Public Overloads Shared Function GenericPrintICSForm(typConnection As clsConnectionVars, _
                                                         eReportItem As enumICSFormsReportItem, _
                                                         sCriteriaProperty As String, _
                                                         lCriteriaValue As Long, _
                                                         Optional ByVal pstSettings As PrinterSettings = Nothing, _
                                                         Optional ByVal eDestination As enumICSFormsOutputDestination = enumICSFormsOutputDestination.Unknown, _
                                                         Optional ByVal NumberOfCopies As Integer = 1, _
                                                         Optional ByVal lPrintFormID As Long = 0, _
                                                         Optional lstReplacements As List(Of cls_DWZ_Replacement) = Nothing) As Boolean

        ' Stays False unless `Print` succeeds; `objICSForms` is declared outside the Try so the
        ' Finally block can dispose it.
        Dim blnRetVal As Boolean = False
        Dim objICSForms As clsICSForms = Nothing
        Try

            ' Supplying printer settings forces the direct-to-printer destination, overriding
            ' whatever `eDestination` the caller passed, so only the last two constructor branches
            ' below can then apply.
            If pstSettings IsNot Nothing Then eDestination = enumICSFormsOutputDestination.DirectToPrinter

            ' Constructor choice: an Unknown destination with no form ID uses the two-argument
            ' form; a nonzero form ID with Unknown or DirectToPrinter passes both; everything
            ' else, including printer settings with `lPrintFormID` 0, passes the destination only.
            If eDestination = enumICSFormsOutputDestination.Unknown And lPrintFormID = 0 Then
                objICSForms = New clsICSForms(typConnection, eReportItem)
            ElseIf eDestination = enumICSFormsOutputDestination.Unknown And lPrintFormID <> 0 Then
                objICSForms = New clsICSForms(typConnection, eReportItem, eDestination, lPrintFormID)
            ElseIf eDestination = enumICSFormsOutputDestination.DirectToPrinter And lPrintFormID <> 0 Then
                objICSForms = New clsICSForms(typConnection, eReportItem, eDestination, lPrintFormID)
            Else
                objICSForms = New clsICSForms(typConnection, eReportItem, eDestination)
            End If

            ' The single criterion is keyed by the caller's property name and takes the record ID
            ' as its value.
            objICSForms.Criteria(sCriteriaProperty) = lCriteriaValue

            ' `Replacements` is never left Nothing; without a caller list it receives a new empty
            ' one.
            If lstReplacements Is Nothing Then
                objICSForms.Replacements = New List(Of cls_DWZ_Replacement)
            Else
                objICSForms.Replacements = lstReplacements
            End If

            ' With printer settings, both the legacy arguments and the `PrinterSettings` property
            ' carry them; otherwise only the criteria value is passed.
            If pstSettings IsNot Nothing Then
                objICSForms.SetLegacyArguments(lCriteriaValue, pstSettings)
                objICSForms.PrinterSettings = pstSettings
            Else
                objICSForms.SetLegacyArguments(lCriteriaValue)
            End If
            ' The requested copy count goes through `QuickCopyControl`; the default is 1.
            objICSForms.QuickCopyControl = NumberOfCopies

            ' The return value is whatever `Print` reports.
            blnRetVal = objICSForms.Print()

        Catch ex As Exception
            ' Any failure in construction, setup or printing is reported as critical and the
            ' function returns False.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            ' Runs on success and failure alike; the null check covers a constructor that threw
            ' before assignment.
            If objICSForms IsNot Nothing Then objICSForms.Dispose()
        End Try

        Return blnRetVal

    End Function


    ''' <summary>
    ''' Method to check if the table or field is unique.
    ''' </summary>
    ''' <param name="txtTextBoxToCheck"></param>
    ''' <param name="eFieldToCheck"></param>
    ''' <param name="lCustomerID"></param>
    ''' <param name="lblLabel"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function IsUniqueTextBox(ByRef txtTextBoxToCheck As StdTextBox, _
                                           ByVal eFieldToCheck As eUniqueFieldWarningFieldToCheck, _
                                           ByVal lCustomerID As Long, _
                                           ByVal lblLabel As Label, _
                                           ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal lDatabaseRecordID As Long = 0) As Boolean

        Try
            ' The untrimmed text is checked, while the messages below show the trimmed text;
            ' `lDatabaseRecordID` is passed through, defaulting to 0.
            Dim eResponse As eUniqueFieldWarningReturnType = clsUniqueFieldWarnings.CheckUniqueField(eFieldToCheck, txtTextBoxToCheck.Text, lCustomerID, typConnection, lDatabaseRecordID)
            Dim sMsgType As String = ""

            Select Case eResponse
                Case eUniqueFieldWarningReturnType.NoWarning
                    'All good. Continue
                    Exit Select

                ' Every result other than `NoWarning` picks a message key: `MandatoryCheckFailed`
                ' uses "UniqueFieldMandatory", all others use "UniqueField".
                Case Else
                    If eResponse = eUniqueFieldWarningReturnType.MandatoryCheckFailed Then
                        sMsgType = "UniqueFieldMandatory"
                    Else
                        sMsgType = "UniqueField"
                    End If

                    ' Only a Warning can be overridden: any answer other than No leaves the Select
                    ' and returns True, while No focuses the box and returns False; the second
                    ' button is the default.
                    If eResponse = eUniqueFieldWarningReturnType.Warning Then
                        Dim msgResponse As MsgBoxResult = typConnection.chlHandler.MLMsg_Handler(sMsgType, MsgBoxStyle.YesNo + MsgBoxStyle.Question + MsgBoxStyle.DefaultButton2, lblLabel.Text, txtTextBoxToCheck.Text.Trim, "Continue Saving?")
                        If msgResponse <> MsgBoxResult.No Then Exit Select
                        txtTextBoxToCheck.Focus()
                        Return False
                    Else
                        ' Any other result blocks saving outright, worded as a blank or a
                        ' duplicate depending on the result.
                        Dim sNotAllowedType As String = If(eResponse = eUniqueFieldWarningReturnType.MandatoryCheckFailed, "Blanks not allowed.", "Duplicates not allowed.")
                        typConnection.chlHandler.MLMsg_Handler(sMsgType, MsgBoxStyle.Exclamation, lblLabel.Text, txtTextBoxToCheck.Text.Trim, sNotAllowedType)

                        txtTextBoxToCheck.Focus()
                        Return False
                    End If
            End Select

            ' Reached only for `NoWarning` or a Warning the user accepted.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception counts as a failed check, so the caller does not proceed.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Truncate the string provided to the maxlength.
    ''' </summary>
    ''' <param name="sStringToTrim"></param>
    ''' <param name="iMaxLength"></param>
    ''' <returns></returns>
    Public Shared Function TruncateString(ByVal sStringToTrim As String, ByVal iMaxLength As Integer, ByVal typConnection As clsConnectionVars) As String
        Try
            ' Nothing or an empty string both give an empty string.
            If String.IsNullOrEmpty(sStringToTrim) Then Return String.Empty
            ' Strings no longer than the limit are returned unchanged; "ABCDEFG" with limit 4
            ' gives "ABCD". A negative limit on a non-empty string makes `Substring` throw, so the
            ' result is an empty string.
            sStringToTrim = If(sStringToTrim.Length <= iMaxLength, sStringToTrim, sStringToTrim.Substring(0, iMaxLength))
            Return sStringToTrim

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Counts set bits by repeatedly clearing the lowest set bit, so the loop runs once per set
    ''' bit; with no declared return type the result is returned as Object.
    ''' </summary>
    Public Shared Function BitCountSparse(ByVal iNumber As Integer)
        Dim iBitCount As Integer = 0
        ' Zero and negative inputs skip the loop and give 0. For 12 (binary 1100): 12 And 11 = 8,
        ' then 8 And 7 = 0, so the count is 2.
        While (iNumber > 0)
            iBitCount += 1
            iNumber = iNumber And (iNumber - 1)
        End While
        Return iBitCount
    End Function

    Public Shared Function GetLocalIPAddress(ByVal typConnection As clsConnectionVars, Optional ByVal eType As enumIPAddressType = enumIPAddressType.SysPrefDefault) As String
        Dim sRetVal As String = ""
        Try
            ' The system default comes from `NumField1` of the `LOG_IP_ADDRESS_TYPE` row in
            ' `SYS_PREFERENCES`; `Val` yields 0 for a missing or non-numeric value, which is
            ' treated as both flags.
            If eType = enumIPAddressType.SysPrefDefault Then
                Dim eIpPref As enumIPAddressType = CType(Val(clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Code, "LOG_IP_ADDRESS_TYPE", ReturnTypes.NumField1, False, False).ToString()), clsCommonFunctions.enumIPAddressType)
                If eIpPref = 0 Then eIpPref = enumIPAddressType.IPv4 Or enumIPAddressType.IPv6
                eType = eIpPref
            End If

            ' The flags are tested bitwise, so both parts can apply. IPv4 takes the first
            ' InterNetwork address; if there is none, `FirstOrDefault` gives Nothing, `ToString`
            ' throws and the error path returns an empty string.
            If (eType And enumIPAddressType.IPv4) <> 0 Then
                sRetVal = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList.FirstOrDefault(Function(x) x.AddressFamily = Sockets.AddressFamily.InterNetwork).ToString()
            End If
            ' The IPv6 flag uses the first entry of the host's address list, whatever its family;
            ' with both flags the result has the form "ipv4 (first address)".
            If (eType And enumIPAddressType.IPv6) <> 0 Then
                If sRetVal = "" Then
                    sRetVal = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList(0).ToString()
                Else
                    sRetVal &= " (" & System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList(0).ToString() & ")"
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' An empty string is returned after any error, including an IPv4 lookup that found
        ' nothing.
        Return sRetVal
    End Function

    ''' <summary>
    ''' Sets `NumField1` on every `Param` row whose `CODE` matches; the code passes through
    ''' `Str2SQL` and the number is concatenated directly. The result is `ExecSQL`'s result, or
    ''' False on an exception.
    ''' </summary>
    Public Shared Function UpdateUniqueNumberPlaceHolderParam(ByVal sParamCode As String, ByVal lValueToSave As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnRetVal As Boolean = False
        Try
            Dim sSqlStr As String = ""

            sSqlStr = " UPDATE [Param] "
            sSqlStr &= " SET [NumField1] = " & lValueToSave
            sSqlStr &= " WHERE "
            sSqlStr &= " [CODE] "
            sSqlStr &= " = "
            sSqlStr &= typConnection.dbcConnector.Str2SQL(sParamCode)

            blnRetVal = typConnection.dbcConnector.ExecSQL(sSqlStr)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnRetVal
    End Function

    ''' <summary>
    ''' Update the [EDI_ProcessingLog] table with a list of IDs from a dataset.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateEDIProcessingLog(ByVal eEDIType As eEDIProcessingType, ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnRetVal As Boolean = False
        Dim sSqlstring As String = ""
        Try
            ' An Unknown type is rejected before any SQL is built.
            If eEDIType = eEDIProcessingType.Unknown Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "Could not update table EDI_ProcessingLog, EDIType is " & CStr(eEDIType), MsgBoxStyle.Critical)
                Return False
            End If

            ' A first table with no rows is reported and rejected; the dataset must contain at
            ' least one table, otherwise the lookup throws into the Catch.
            If dtsDataset.Tables(0).Rows.Count = 0 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "Could not update table EDI_ProcessingLog, dataset was empty.", MsgBoxStyle.Critical)
                Return False
            End If

            ' `ToTable(True, "ID")` keeps distinct IDs from the default view, so a document
            ' repeated in the dataset is logged once, and any row filter on the view applies.
            For Each dtRow As DataRow In dtsDataset.Tables(0).DefaultView.ToTable(True, "ID").Rows
                sSqlstring &= " INSERT INTO EDI_ProcessingLog "
                sSqlstring &= " (DocumentID, EDIType) "
                sSqlstring &= " VALUES "
                sSqlstring &= "("
                ' A DBNull or non-numeric ID makes `CLng` throw, so no statement in the batch is
                ' executed.
                sSqlstring &= CLng(dtRow.Item("ID")) & ","
                ' The enum is concatenated as its numeric value.
                sSqlstring &= eEDIType
                sSqlstring &= ")"
                sSqlstring &= vbNewLine
            Next

            ' All INSERTs go to the database as one batch in a single call. IDs 5, 5, 7 with a
            ' type value of 2 produce two statements, (5,2) and (7,2).
            blnRetVal = typConnection.dbcConnector.ExecSQL(sSqlstring)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRetVal

    End Function


    ''' <summary>
    ''' Function to get the translation of something from the Translations table.
    ''' </summary>
    ''' <param name="sSearch"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetTranslation(ByVal sSearch As String, ByVal typConnection As clsConnectionVars) As String
        Try
            ' Looks up the `TRANSLATIONS` parameter whose `TextField2` equals the search text,
            ' ordered by ID.
            Dim oReturnData As Object = typConnection.prmParameters.GetParamID("TRANSLATIONS", SearchParam_Types.TextField2, sSearch, SearchParam_SortByTypes.ID)
            ' An empty result falls back to the search text itself, so text without a translation
            ' passes through unchanged.
            If oReturnData = "" Then Return sSearch Else Return CStr(oReturnData)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Also reached after an exception, which likewise returns the original text.
        Return sSearch

    End Function

    Public Shared Function GetUOMType(ByVal typConnection As clsConnectionVars, ByVal lUOMID As Long) As eUOMType
        Dim eRetVal As eUOMType = eUOMType.Unknown

        Try
            ' Two-step lookup: the unit's `NumField1` holds the ID of its `UOM_TYPE` row, and that
            ' row's `NumField1` is converted to the enum; `Val` turns non-numeric values into 0.
            Dim lUOMTypeID As Long = Val(clsParamVar.GetValue(typConnection, "UNIT_OF_MEASURE", ReturnTypes.ID, lUOMID, ReturnTypes.NumField1, False, False).ToString())
            eRetVal = Val(clsParamVar.GetValue(typConnection, "UOM_TYPE", ReturnTypes.ID, lUOMTypeID, ReturnTypes.NumField1, False, False).ToString())

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Stays Unknown only when an exception occurs; otherwise whatever numeric value the
        ' parameter holds is returned.
        Return eRetVal
    End Function

#Region "Copy Object"

    ''' <summary>
    ''' Copy the values in any matching Object "Fields" from one object to another. (Matching is based on name and datatype.)
    ''' </summary>
    Public Shared Function CopyObjectFields(objCopyFrom As Object, objCopyTo As Object) As Object

        ' `GetFields` returns only public fields, static ones included.
        Dim lstCopyFrom = objCopyFrom.GetType.GetFields.ToList
        Dim lstCopyTo = objCopyTo.GetType.GetFields.ToList
        Dim fldFrom As System.Reflection.FieldInfo
        Dim fldTo As System.Reflection.FieldInfo

        For Each fldFrom In lstCopyFrom
            For Each fldTo In lstCopyTo
                ' A field is copied only when both the name and the exact type match; each source
                ' field is compared with every target field.
                If fldFrom.Name = fldTo.Name And fldFrom.FieldType = fldTo.FieldType Then
                    fldTo.SetValue(objCopyTo, fldFrom.GetValue(objCopyFrom))
                End If
            Next
        Next

        ' The same target instance is returned, modified in place.
        Return objCopyTo
    End Function

    ''' <summary>
    ''' Copy the values in any matching Object "Members" from one object to another. (Matching is based on name and datatype.)
    ''' </summary>
    Public Shared Function CopyObjectMembers(objCopyFrom As Object, objCopyTo As Object) As Object

        ' `GetMembers` also returns methods, constructors and events; only members that are fields
        ' or properties are copied below.
        Dim lstCopyFrom = objCopyFrom.GetType.GetMembers.ToList
        Dim lstCopyTo = objCopyTo.GetType.GetMembers.ToList
        Dim fldFrom As System.Reflection.MemberInfo

        For Each fldFrom In lstCopyFrom
            ' Skips members whose module reports the name "CommonLanguageRuntimeLibrary", which
            ' excludes those inherited from the core runtime library, such as Object's.
            If fldFrom.Module.ToString <> "CommonLanguageRuntimeLibrary" Then
                ' Matching here is by name only, not by type, unlike the other two copy routines;
                ' a type mismatch makes `SetValue` throw, and the exception reaches the caller.
                For Each fldTo In lstCopyTo.Where(Function(x) x.Name = fldFrom.Name)
                    If fldTo.Module.ToString <> "CommonLanguageRuntimeLibrary" Then
                        ' Four combinations are handled: field to field, field to writable
                        ' property, readable property to field, and readable property to writable
                        ' property.
                        If fldFrom.MemberType = Reflection.MemberTypes.Field Then
                            If fldTo.MemberType = Reflection.MemberTypes.Field Then
                                CType(fldTo, System.Reflection.FieldInfo).SetValue(objCopyTo, CType(fldFrom, System.Reflection.FieldInfo).GetValue(objCopyFrom))
                            ElseIf fldTo.MemberType = Reflection.MemberTypes.Property Then
                                If CType(fldTo, System.Reflection.PropertyInfo).CanWrite Then
                                    CType(fldTo, System.Reflection.PropertyInfo).SetValue(objCopyTo, CType(fldFrom, System.Reflection.FieldInfo).GetValue(objCopyFrom))
                                End If
                            End If
                        ElseIf fldFrom.MemberType = Reflection.MemberTypes.Property Then
                            ' A source property without a getter is skipped entirely.
                            If CType(fldFrom, System.Reflection.PropertyInfo).CanRead Then
                                If fldTo.MemberType = Reflection.MemberTypes.Field Then
                                    CType(fldTo, System.Reflection.FieldInfo).SetValue(objCopyTo, CType(fldFrom, System.Reflection.PropertyInfo).GetValue(objCopyFrom))
                                ElseIf fldTo.MemberType = Reflection.MemberTypes.Property Then
                                    If CType(fldTo, System.Reflection.PropertyInfo).CanWrite Then
                                        CType(fldTo, System.Reflection.PropertyInfo).SetValue(objCopyTo, CType(fldFrom, System.Reflection.PropertyInfo).GetValue(objCopyFrom))
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If
        Next

        Return objCopyTo
    End Function

    ''' <summary>
    ''' Copy the values in any matching Object "Properties" from one object to another. (Matching is based on name and datatype.)
    ''' </summary>
    Public Shared Function CopyObjectProperties(objCopyFrom As Object, objCopyTo As Object) As Object

        ' `GetProperties` returns only public properties.
        Dim lstCopyFrom = objCopyFrom.GetType.GetProperties.ToList
        Dim lstCopyTo = objCopyTo.GetType.GetProperties.ToList
        Dim fldFrom As System.Reflection.PropertyInfo
        Dim fldTo As System.Reflection.PropertyInfo

        For Each fldFrom In lstCopyFrom
            For Each fldTo In lstCopyTo
                ' Copies when the name and type match; there is no read or write check, so a
                ' matching read-only target makes `SetValue` throw to the caller.
                If fldFrom.Name = fldTo.Name And fldFrom.PropertyType = fldTo.PropertyType Then
                    fldTo.SetValue(objCopyTo, fldFrom.GetValue(objCopyFrom))
                End If
            Next
        Next

        Return objCopyTo
    End Function

#End Region


#Region "GetObjectFromName"

    ''' <summary>
    ''' Returns the value of the first public property, then the first public field, whose name
    ''' equals `sClassName` exactly; a property wins over a field of the same name. Nothing means
    ''' either no match or a member whose value is Nothing.
    ''' </summary>
    Public Shared Function GetObjectFromName(objObjectToSearch As Object, sClassName As String) As Object

        Dim lstToSearch = objObjectToSearch.GetType.GetProperties.ToList
        Dim tempPropertyInfo As System.Reflection.PropertyInfo
        For Each tempPropertyInfo In lstToSearch
            If tempPropertyInfo.Name.ToString = sClassName Then
                Return tempPropertyInfo.GetValue(objObjectToSearch)
            End If
        Next

        Dim lstFieldToSearch = objObjectToSearch.GetType.GetFields.ToList
        Dim tempFieldsInfo As System.Reflection.FieldInfo
        For Each tempFieldsInfo In lstFieldToSearch
            If tempFieldsInfo.Name.ToString = sClassName Then
                Return tempFieldsInfo.GetValue(objObjectToSearch)
            End If
        Next

        Return Nothing
    End Function

#End Region

#Region "Move File or directory"

    ''' <summary>
    ''' Move a file from the source location to the target location.
    ''' </summary>
    ''' <param name="sSourcePath"></param>
    ''' <param name="sTargetPath"></param>
    ''' <param name="sOldFilename"></param>
    ''' <param name="sNewFileName"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bIgnoreError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function MoveFile(ByVal sSourcePath As String, _
                                    ByVal sTargetPath As String, _
                                    ByVal sOldFilename As String, _
                                    ByVal sNewFileName As String, _
                                    typConnection As clsConnectionVars, _
                                    Optional ByVal bIgnoreError As Boolean = False) As Boolean
        Dim bRetVal As Boolean = False

        Try

            ' `CreateDirectory` builds any missing intermediate folders too.
            If Not Directory.Exists(sTargetPath) Then Directory.CreateDirectory(sTargetPath)

            ' Paths are joined by plain concatenation, so folders need a trailing separator:
            ' "Out\" with "a.txt" gives "Out\a.txt", but "Out" gives "Outa.txt". An existing
            ' target is deleted first because `File.Move` does not overwrite.
            If File.Exists(sTargetPath & sNewFileName) Then File.Delete(sTargetPath & sNewFileName)

            File.Move(sSourcePath & sOldFilename, sTargetPath & sNewFileName)

            bRetVal = True

        Catch ex As Exception
            ' `bIgnoreError` only suppresses the report; the function still returns False.
            If bIgnoreError = True Then
                ' Do nothing
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            End If
        End Try

        Return bRetVal

    End Function

    ''' <summary>
    ''' Parse Date from text using local or specified format
    ''' </summary>
    ''' <param name="sDateValue"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="sDateFormat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ParseDate(ByVal sDateValue As String, _
                                     ByVal typConnection As clsConnectionVars, _
                                     Optional ByVal sDateFormat As String = "") As Date
        ' Returns the default Date (`Date.MinValue`) for empty or unparsable input, so callers
        ' cannot tell the two apart from a real value.
        Dim dtReturnVal As Date

        Try
            ' A Nothing string also compares equal to "" here, so it skips parsing as well.
            If sDateValue = "" Then GoTo Function_Exit
            ' With no format, parsing follows the current culture; with a format, the text must
            ' match it exactly under invariant culture.
            If sDateFormat = "" Then
                dtReturnVal = Date.Parse(sDateValue, System.Globalization.CultureInfo.CurrentCulture)
            Else
                dtReturnVal = Date.ParseExact(sDateValue, sDateFormat, CultureInfo.InvariantCulture)
            End If
        Catch ex As Exception
            'Ignore Error - leave return value blank
        End Try

Function_Exit:
        Return dtReturnVal

    End Function

    ''' <summary>
    ''' Hide the specified Labels/Controls run time according to specified labeltext. Space is not taken.
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="frm"></param>
    ''' <param name="eContext"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ApplyFormModifiers(ByVal typConnection As clsConnectionVars,
                                         ByVal frm As Form,
                                         Optional ByVal eContext As eFormModifierContext = eFormModifierContext.None)

        ' Builds the filter for `FORM_MODIFIER` rows: `TextField1` must equal the form's name,
        ' with single quotes doubled.
        Dim sSqlStr As String = " TextField1 = '" & frm.Name.Replace("'", "''") & "'"

        ' The context enum is mapped to the `NumField1` of its `FORM_MODIFIER_CONTEXT` row, which
        ' is then appended to the filter as text.
        Dim lngFrmModCtx As Object = clsParamVar.GetID(typConnection, "FORM_MODIFIER_CONTEXT", eContext, ReturnTypes.NumField1, False)
        sSqlStr &= " AND NumField1 = " & lngFrmModCtx

        Dim lstFormMods As List(Of ManageParameters.cls_Param) = clsParamVar.GetParamList_Condition(typConnection, "FORM_MODIFIER", sSqlStr)
        ' Each row's `TextField2` names a control, found recursively anywhere on the form; names
        ' that match no control are skipped silently.
        For Each itmFormMod In lstFormMods
            Dim ctlToHide As Control = GetControlByName(frm, itmFormMod.TextField2)
            If ctlToHide IsNot Nothing Then
                ' A nonzero `FlagField1` hides the control and a nonzero `FlagField2` disables it;
                ' zero flags make it visible or enabled again. No value is returned.
                ctlToHide.Visible = If(itmFormMod.FlagField1 = 0, True, False)
                ctlToHide.Enabled = If(itmFormMod.FlagField2 = 0, True, False)
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns a control, searching by name.
    ''' </summary>
    ''' <param name="objObject"></param>
    ''' <param name="sControlName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetControlByName(ByVal objObject As Object, ByVal sControlName As String) As Control

        ' Depth-first search over `objObject.Controls`, accessed late-bound, so the argument must
        ' expose a Controls collection; names are compared exactly.
        Dim ctlFound As Control = Nothing

        For Each ctlControl As Control In objObject.Controls
            If ctlControl.Name = sControlName Then
                ctlFound = ctlControl
            Else
                ' A control's children are searched before its next sibling, so a nested match is
                ' found ahead of a later sibling with the same name.
                ctlFound = GetControlByName(ctlControl, sControlName)
            End If
            If ctlFound IsNot Nothing Then
                Return ctlFound
            End If
        Next ctlControl

        'Not found...so exit and return null
        Return Nothing
    End Function


    Public Shared Function GetVersionString() As String
        Dim sRetVal As String = ""
        Try
            Dim sParams() As String = Application.ProductVersion.Split("."c)
            sRetVal = sParams(0)
            sRetVal &= "." & Double.Parse(sParams(1)).ToString("00")
            sRetVal &= "." & Double.Parse(sParams(2)).ToString("000")
        Catch ex As Exception
            'Do nothing
        End Try

        Return sRetVal

    End Function

    ''' <summary>
    ''' Remove seconds and milliseconds from a selected date publicly
    ''' </summary>
    ''' <param name="dtpCalendar"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCalendarDateAndTime(ByVal dtpCalendar As DateTimePicker, ByVal typConnection As clsConnectionVars) As Date

        Dim dtReturnValue As Date

        Try
            ' Removes seconds, then milliseconds: 10:15:42.250 becomes 10:15:00.000; ticks below a
            ' millisecond are not removed.
            dtReturnValue = dtpCalendar.Value
            dtReturnValue = dtReturnValue.AddSeconds(dtReturnValue.Second * -1)
            dtReturnValue = dtReturnValue.AddMilliseconds(dtReturnValue.Millisecond * -1)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' The default Date is returned if reading the picker failed.
        Return dtReturnValue

    End Function

    ''' <summary>
    ''' Set the position of the current control based on the last control. Also handles
    ''' </summary>
    ''' <param name="ctlLastControl"></param>
    ''' <param name="ctlCurrentControl"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="lblCurrentLabel"></param>
    ''' <param name="iSpacing"></param>
    Public Shared Sub SetControlPosition(ByRef ctlLastControl As Control, ByVal ctlCurrentControl As Control, ByVal typConnection As clsConnectionVars, Optional lblCurrentLabel As Label = Nothing, Optional ByVal iSpacing As Integer = 3)
        Try
            ' Hidden controls are skipped without advancing `ctlLastControl`, so the next visible
            ' control sits directly under the last visible one and no gap is left.
            If IsControlVisible(ctlCurrentControl, typConnection) Then
                ' Top is the previous control's bottom plus the spacing; previous Top 10 and
                ' Height 20 with spacing 3 give 33.
                ctlCurrentControl.Top = ctlLastControl.Top + ctlLastControl.Height + iSpacing
                ' The label and any browse button are moved to the same Top so they stay level
                ' with the control.
                If lblCurrentLabel IsNot Nothing Then lblCurrentLabel.Top = ctlCurrentControl.Top
                If TypeOf (ctlCurrentControl) Is AdvancedTextBox.AdvancedTextBox Then
                    If CType(ctlCurrentControl, AdvancedTextBox.AdvancedTextBox).BrowseButton IsNot Nothing Then
                        CType(ctlCurrentControl, AdvancedTextBox.AdvancedTextBox).BrowseButton.Top = ctlCurrentControl.Top
                    End If
                End If

                ' `ByRef` updates the caller's variable, so consecutive calls chain each visible
                ' control below the one placed before it.
                ctlLastControl = ctlCurrentControl
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub


#End Region

End Class
