' Reads and writes per-user, per-report printer choices in the UserPrinterPreferences table, and
' applies parameter-driven length and required-field rules to form text boxes. The preference
' helpers build SQL text with the GetSQL_ functions, run it through the connector on the passed
' connection, and map the first result row into a cls_UserPrinterPreferences. The writers either
' open and close their own transaction or join the caller's, as chosen by bWithinTxn. Report code
' calls GetPrinterPreference_ReportItem or GetPrinterPreference, which read two shared settings
' once and cache them. The validation class walks a form's control tree in two modes: one sets
' limits on each text box, the other checks those limits when the form saves.
Imports System.Text
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Windows.Forms

''' <summary>
''' All members are Shared, so callers pass a clsConnectionVars each time for the connector, the
''' error handler and the parameters. Failures are reported through chlHandler.Err_Handler rather
''' than thrown, and each function still returns a value.
''' </summary>
Public Class clsUserPrinterPreferences

    ''' <summary>
    ''' Built on the first GetPrinterPreference call, using that call's connection, and reused by
    ''' every later call in the process.
    ''' </summary>
    Private Shared _typUserDefaults As clsDefaultValueVar
    ''' <summary>
    ''' The value -1 means the parameter has not been read yet. GetPrinterPreference loads it once
    ''' and never refreshes it afterward.
    ''' </summary>
    Private Shared _iLiveMode As Integer = -1    'stores if LIVE_MODE param is on(1) or off(0)

#Region " Public Functions "
    ''' <summary>
    ''' Fills a preference object from row iRow of the first table. An empty dataset leaves the
    ''' defaults in place: ID 0, Destination PreviewWindow and PrinterName "". Because of the
    ''' Finally block, the caller always gets an object back, even after an error.
    ''' </summary>
    Public Shared Function Populate_UserPrinterPreferences(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_UserPrinterPreferences
        Dim typUserPrinterPreferences As New cls_UserPrinterPreferences
        Dim drDataRow As DataRow

        Try
            ' DatasetIsEmpty has three outcomes. False means rows are present, Error means the
            ' connector failed, and True (empty) falls through with nothing done.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' This row access throws if iRow is past the end. The Catch block reports
                    ' that, and the default object is still returned.
                    drDataRow = dtsDataset.Tables(0).Rows(iRow)
                    typUserPrinterPreferences.ID = drDataRow("ID")
                    typUserPrinterPreferences.UserID = drDataRow("UserID")
                    typUserPrinterPreferences.ReportItemID = drDataRow("ReportItemID")
                    typUserPrinterPreferences.Destination = drDataRow("Destination")
                    ' ToString turns a DBNull printer name into "" instead of failing the
                    ' assignment.
                    typUserPrinterPreferences.PrinterName = drDataRow("PrinterName").ToString
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            Populate_UserPrinterPreferences = typUserPrinterPreferences
        End Try
    End Function

    ''' <summary>
    ''' When bWithinTxn is False, this function owns the transaction: it begins it, commits it on
    ''' success, and rolls it back and reports on failure. When bWithinTxn is True, only the
    ''' statement runs, and the caller decides whether to commit.
    ''' </summary>
    Public Shared Function UpdateUserPrinterPreferences(ByVal typUserPrinterPreferences As cls_UserPrinterPreferences, ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateUserPrinterPreferences = False
        Try
            Dim Update_Template As String = ""

            If bWithinTxn = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            Update_Template = GetSQL_Update_UserPrinterPreferences(typUserPrinterPreferences, typConnection)
            ' The return value is the connector's execution result. In caller-owned mode, that
            ' result is all the caller receives.
            UpdateUserPrinterPreferences = typConnection.dbcConnector.ExecTransaction(Update_Template)
            If bWithinTxn = False Then
                If UpdateUserPrinterPreferences = True Then
                    ' A commit that fails turns the result back to False, so the rollback branch
                    ' below runs.
                    UpdateUserPrinterPreferences = typConnection.dbcConnector.CommitTransaction()
                End If
                If UpdateUserPrinterPreferences = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                End If
            End If
        Catch ex As Exception
            ' Rollback happens only if this function started the transaction. Otherwise it is left
            ' for the owning caller.
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Follows the same own-or-join transaction pattern as UpdateUserPrinterPreferences.
    ''' SaveUserPrinterPreferences calls it with bWithinTxn True for each row.
    ''' </summary>
    Public Shared Function InsertUserPrinterPreferences(ByVal typUserPrinterPreferences As cls_UserPrinterPreferences, ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim Insert_Template As String = ""

        InsertUserPrinterPreferences = False
        Try
            If bWithinTxn = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            Insert_Template = GetSQL_Insert_UserPrinterPreferences(typUserPrinterPreferences, typConnection)
            InsertUserPrinterPreferences = typConnection.dbcConnector.ExecTransaction(Insert_Template)
            If bWithinTxn = False Then
                If InsertUserPrinterPreferences = True Then
                    InsertUserPrinterPreferences = typConnection.dbcConnector.CommitTransaction()
                End If
                If InsertUserPrinterPreferences = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' Clears the connector's stored error after it has been reported.
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If
        Catch ex As Exception
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Replaces all of a user's printer preferences. It deletes every row for the UserID, then
    ''' inserts each entry of the collection. Everything runs in one transaction, so a failed insert
    ''' also undoes the delete when this function owns the transaction. For example, if user 7 has
    ''' three entries, one DELETE ... WHERE [UserID] = 7 runs, then up to three INSERTs run.
    ''' </summary>
    Public Shared Function SaveUserPrinterPreferences(ByVal typUserPreferences As cls_UserPreferences, ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        Dim iSubscript As Integer
        Dim Delete_Template As String = ""

        SaveUserPrinterPreferences = False
        Try
            If bWithinTxn = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            ' Uses the Long overload, so rows are matched by user and not by preference ID.
            Delete_Template = GetSQL_Delete_UserPrinterPreferences(typUserPreferences.UserID, typConnection)
            SaveUserPrinterPreferences = typConnection.dbcConnector.ExecTransaction(Delete_Template)

            ' If the collection is Nothing, only the delete runs, and the user is left with no
            ' rows. If the delete fails, no inserts are tried.
            If SaveUserPrinterPreferences = True And typUserPreferences.UserPrinterPreferences IsNot Nothing Then
                With typUserPreferences
                    For iSubscript = 0 To .UserPrinterPreferences.Count - 1
                        ' Passing True makes each insert join this transaction instead of
                        ' committing on its own.
                        SaveUserPrinterPreferences = InsertUserPrinterPreferences(.UserPrinterPreferences(iSubscript), True, typConnection)
                        If SaveUserPrinterPreferences = False Then
                            ' Stops at the first failed insert. The False result then drives the
                            ' rollback below.
                            Exit For
                        End If
                    Next
                End With
            End If

            If bWithinTxn = False Then
                If SaveUserPrinterPreferences = True Then
                    SaveUserPrinterPreferences = typConnection.dbcConnector.CommitTransaction()
                End If
                If SaveUserPrinterPreferences = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    typConnection.dbcConnector.ClearErrorException()
                End If
            End If

        Catch ex As Exception
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Forces False here because an exception may arrive after a step has already set the
            ' result to True.
            SaveUserPrinterPreferences = False
        End Try

    End Function

    ''' <summary>
    ''' Builds an INSERT with UserID, ReportItemID, Destination and PrinterName, leaving ID out of
    ''' the column list. The numeric fields are appended without quotes. Only PrinterName goes
    ''' through Str2SQL. On an exception it returns "".
    ''' </summary>
    Public Shared Function GetSQL_Insert_UserPrinterPreferences(ByVal typUserPrinterPreferences As cls_UserPrinterPreferences, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_UserPrinterPreferences = ""
        Try
            With typUserPrinterPreferences
                GetSQL_Insert_UserPrinterPreferences = " INSERT INTO [UserPrinterPreferences] "
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & " ( "
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & "  [UserID] "
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & ", [ReportItemID] "
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & ", [Destination] "
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & ", [PrinterName] "
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & " ) "
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & " VALUES "
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & " ( "
                ' With UserID 5, ReportItemID 12 and Destination's value d, the values list
                ' becomes "(  5, 12, d, " followed by the Str2SQL form of the name and " ) ".
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & "  " & .UserID
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & ", " & .ReportItemID
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & ", " & .Destination
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & ", " & typConnection.dbcConnector.Str2SQL(.PrinterName)
                GetSQL_Insert_UserPrinterPreferences = GetSQL_Insert_UserPrinterPreferences & " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_UserPrinterPreferences = ""
        End Try
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column, including UserID, for the row whose [ID]
    ''' matches. An object with ID 0 targets ID 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_UserPrinterPreferences(ByVal typUserPrinterPreferences As cls_UserPrinterPreferences, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_UserPrinterPreferences = ""
        Try
            With typUserPrinterPreferences
                GetSQL_Update_UserPrinterPreferences = " UPDATE [UserPrinterPreferences] "
                GetSQL_Update_UserPrinterPreferences = GetSQL_Update_UserPrinterPreferences & " SET "
                GetSQL_Update_UserPrinterPreferences = GetSQL_Update_UserPrinterPreferences & "  [UserID] = " & .UserID
                GetSQL_Update_UserPrinterPreferences = GetSQL_Update_UserPrinterPreferences & ", [ReportItemID] = " & .ReportItemID
                GetSQL_Update_UserPrinterPreferences = GetSQL_Update_UserPrinterPreferences & ", [Destination] = " & .Destination
                GetSQL_Update_UserPrinterPreferences = GetSQL_Update_UserPrinterPreferences & ", [PrinterName] = " & typConnection.dbcConnector.Str2SQL(.PrinterName)
                GetSQL_Update_UserPrinterPreferences = GetSQL_Update_UserPrinterPreferences & " WHERE "
                GetSQL_Update_UserPrinterPreferences = GetSQL_Update_UserPrinterPreferences & " [ID] "
                GetSQL_Update_UserPrinterPreferences = GetSQL_Update_UserPrinterPreferences & " = "
                GetSQL_Update_UserPrinterPreferences = GetSQL_Update_UserPrinterPreferences & .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_UserPrinterPreferences = ""
        End Try
    End Function

    ''' <summary>
    ''' Deletes a single preference by its own ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_UserPrinterPreferences(ByVal typUserPrinterPreferences As cls_UserPrinterPreferences, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_UserPrinterPreferences = ""
        Try
            GetSQL_Delete_UserPrinterPreferences = " DELETE [UserPrinterPreferences] "
            GetSQL_Delete_UserPrinterPreferences = GetSQL_Delete_UserPrinterPreferences & " WHERE "
            GetSQL_Delete_UserPrinterPreferences = GetSQL_Delete_UserPrinterPreferences & " [ID] = " & typUserPrinterPreferences.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_UserPrinterPreferences = ""
        End Try
    End Function

    ''' <summary>
    ''' Deletes every preference row of one user. SaveUserPrinterPreferences relies on this overload
    ''' to clear rows before reinserting them.
    ''' </summary>
    Public Shared Function GetSQL_Delete_UserPrinterPreferences(ByVal lUserID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_UserPrinterPreferences = ""
        Try
            GetSQL_Delete_UserPrinterPreferences = " DELETE [UserPrinterPreferences] "
            GetSQL_Delete_UserPrinterPreferences = GetSQL_Delete_UserPrinterPreferences & " WHERE [UserID] = " & lUserID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_UserPrinterPreferences = ""
        End Try
    End Function

    ''' <summary>
    ''' Selects all five columns, then appends sCondition exactly as given. The condition must
    ''' therefore carry its own leading space and WHERE keyword. An empty condition selects every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_UserPrinterPreferences(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_UserPrinterPreferences = ""
        Try
            GetSQL_UserPrinterPreferences = " SELECT "
            GetSQL_UserPrinterPreferences = GetSQL_UserPrinterPreferences & "  [ID] "
            GetSQL_UserPrinterPreferences = GetSQL_UserPrinterPreferences & ", [UserID] "
            GetSQL_UserPrinterPreferences = GetSQL_UserPrinterPreferences & ", [ReportItemID] "
            GetSQL_UserPrinterPreferences = GetSQL_UserPrinterPreferences & ", [Destination] "
            GetSQL_UserPrinterPreferences = GetSQL_UserPrinterPreferences & ", [PrinterName] "
            GetSQL_UserPrinterPreferences = GetSQL_UserPrinterPreferences & " FROM [UserPrinterPreferences] "
            GetSQL_UserPrinterPreferences = GetSQL_UserPrinterPreferences & sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            GetSQL_UserPrinterPreferences = ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up a single preference by primary key through the string overload. A missing ID yields
    ''' the default object.
    ''' </summary>
    Public Shared Function GetUserPrinterPreferences(ByVal lUserPrinterPreferencesID As Long, ByVal typConnection As clsConnectionVars) As cls_UserPrinterPreferences
        Dim typUserPrinterPreferences As New cls_UserPrinterPreferences

        Try
            typUserPrinterPreferences = GetUserPrinterPreferences(" WHERE [ID] = " & lUserPrinterPreferencesID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            GetUserPrinterPreferences = typUserPrinterPreferences
        End Try
    End Function

    ''' <summary>
    ''' Runs the select with the given clause and maps only row 0. If several rows match, the rest
    ''' are ignored. If none match, the default object is returned.
    ''' </summary>
    Public Shared Function GetUserPrinterPreferences(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_UserPrinterPreferences
        Dim sSQL As String = ""
        Dim typUserPrinterPreferences As New cls_UserPrinterPreferences
        Dim dsUserPrinterPreference As DataSet
        Try
            sSQL = GetSQL_UserPrinterPreferences(typConnection, sSearchClause)
            dsUserPrinterPreference = typConnection.dbcConnector.GetDataSet(sSQL)
            typUserPrinterPreferences = Populate_UserPrinterPreferences(dsUserPrinterPreference, typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            GetUserPrinterPreferences = typUserPrinterPreferences
        End Try
    End Function

    ''' <summary>
    ''' Returns the current user's preference for one report item. The lookup runs only when
    ''' LIVE_MODE is 1 and the user default SHOW_PRINTERPREFERENCES equals the Yes ID. Otherwise the
    ''' caller gets the default object, meaning preview with no printer.
    ''' </summary>
    Public Shared Function GetPrinterPreference(ByVal lReportItemID As Long, ByVal typConnection As clsConnectionVars) As cls_UserPrinterPreferences
        Dim typUserPrinterPreferences As New cls_UserPrinterPreferences

        Try
            ' Lazy creation of the shared defaults object. Later calls skip this step even if they
            ' pass a different connection.
            If _typUserDefaults Is Nothing Then
                _typUserDefaults = New clsDefaultValueVar(typConnection, "USER")
            End If

            'Check if LIVE_MODE is on(1) or off(0)
            If _iLiveMode = -1 Then
                ' FlagField1 of the SYS_PREFERENCES parameter with code LIVE_MODE is cached. Any
                ' value other than 1 disables the lookup below.
                _iLiveMode = typConnection.prmParameters.GetParamClass("SYS_PREFERENCES", ManageParameters.SearchParam_SortByTypes.Code, "LIVE_MODE").FlagField1
            End If

            ' Val turns the stored default text into a number so it can be compared with the Yes
            ' entry's ID. Text that does not parse gives 0.
            If _iLiveMode = 1 And Val(_typUserDefaults.GetValue("SHOW_PRINTERPREFERENCES", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID) Then
                ' Matches on both the report item and the logged-in user from chlHandler.UserID,
                ' and takes the first matching row.
                typUserPrinterPreferences = GetUserPrinterPreferences("" & " WHERE ReportItemID = " & lReportItemID & " AND UserID = " & typConnection.chlHandler.UserID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            GetPrinterPreference = typUserPrinterPreferences
        End Try

    End Function

    ''' <summary>
    ''' Turns a report-item enum into its parameter ID by looking the value up as a CODE in the
    ''' ICS_FORMS_REPORT_ITEM group. It then applies the same live-mode and user-default checks
    ''' through GetPrinterPreference.
    ''' </summary>
    Public Shared Function GetPrinterPreference_ReportItem(ByVal eReportItem As enumICSFormsReportItem, ByVal typConnection As clsConnectionVars) As cls_UserPrinterPreferences
        Dim typUserPrinterPreferences As New cls_UserPrinterPreferences

        Try
            typUserPrinterPreferences = GetPrinterPreference(clsParamVar.GetID(typConnection, "ICS_FORMS_REPORT_ITEM", eReportItem, ManageParameters.ReturnTypes.CODE, False), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        Finally
            GetPrinterPreference_ReportItem = typUserPrinterPreferences
        End Try
    End Function

#End Region

End Class

''' <summary>
''' Plain row holder for one preference. A fresh instance, which is what every lookup returns when
''' nothing is found, means ID 0, preview output and no printer name.
''' </summary>
Public Class cls_UserPrinterPreferences
    Public ID As Long
    Public UserID As Long
    Public ReportItemID As Long
    Public Destination As enumICSFormsOutputDestination = enumICSFormsOutputDestination.PreviewWindow
    Public PrinterName As String = ""
End Class

''' <summary>
''' Exposes the ICS_Security user type under this namespace. Its constructor only runs the base
''' constructor.
''' </summary>
Public Class cls_User
    Inherits ICS_Security.cls_User

    Public Sub New()
        MyBase.New()

    End Sub
End Class

''' <summary>
''' sets validation on the controls via FIELD_VALIDATION parameter
''' </summary>
''' <remarks></remarks>
Public Class clsFieldValidation

    ''' <summary>
    ''' recusively looks thru controls and if a textbox is present, it sets the validation
    ''' if validation fails and tries to save or leave the form, a msg is displayed and validation does not pass
    ''' </summary>
    ''' <param name="frm"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="bIsSave">true: run save validation only / false: only set control validation options</param>
    ''' <returns></returns>
    ''' <remarks>set in each form's constructer for setting control validation options   
    ''' set in each form's save function for doing save validation</remarks>
    Public Shared Function SetFormControls(ByVal frm As Windows.Forms.Form, ByVal typConnection As clsConnectionVars, Optional bIsSave As Boolean = False) As Boolean
        ' Starts as True, so a form with no controls passes.
        Dim bSuccess As Boolean = True

        Try
            For Each ctl As Object In frm.Controls
                ' A control whose direct base type is named Form is a form hosted inside this one.
                ' Recursing with that form makes its own Name the key for its text boxes' rules.
                If ctl.GetType().BaseType.Name.ToUpper = "FORM" Then
                    bSuccess = SetFormControls(CType(ctl, Windows.Forms.Form), typConnection, bIsSave)
                Else
                    ' Every other control is keyed by this form's name and searched for nested
                    ' text boxes.
                    bSuccess = SetFormControlObject(frm.Name, ctl, typConnection, bIsSave)
                End If

                If bSuccess = False Then
                    ' Stops at the first failure. In setup mode the result is False only after an
                    ' exception, so every control is visited.
                    Exit For
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    Public Shared Function SetFormControlObject(ByVal sFrmName As String, ByVal ctlControl As Windows.Forms.Control, ByVal typConnection As clsConnectionVars, Optional bIsSave As Boolean = False) As Boolean
        Dim bSuccess As Boolean = True

        Try
            ' Matching uses the runtime type's exact name. A class derived from these text boxes
            ' under another name is not handled here, though its children are still searched
            ' below.
            Select Case ctlControl.GetType().Name.ToUpper
                Case "STDTEXTBOX", "ADVANCEDTEXTBOX"
                    Dim basetxt As BaseTextBox
                    ' If a control with one of these names does not derive from BaseTextBox, this
                    ' cast throws and the Catch block returns False.
                    basetxt = DirectCast(ctlControl, BaseTextBox)
                    If bIsSave = True Then
                        bSuccess = ValidateTextBox(typConnection, CType(ctlControl, System.Windows.Forms.TextBox), sFrmName)
                    Else
                        SetTextBoxProperties(typConnection, CType(ctlControl, System.Windows.Forms.TextBox), sFrmName)
                    End If
                    basetxt = Nothing
            End Select

            If bSuccess = False Then
                Return False
            End If

            ' Recurses into child controls, so text boxes inside panels or group boxes are
            ' reached. The owning form's name is passed down unchanged.
            For Each ctl As Object In ctlControl.Controls
                If bSuccess = True Then
                    If ctl.GetType().BaseType.Name.ToUpper = "FORM" Then
                        bSuccess = SetFormControls(CType(ctl, Windows.Forms.Form), typConnection, bIsSave)
                    Else
                        bSuccess = SetFormControlObject(sFrmName, ctl, typConnection, bIsSave)
                    End If
                End If

                If bSuccess = False Then
                    Return False
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Applies every FIELD_VALIDATION rule stored for this form and text box. NumField2 selects the
    ''' rule type and NumField3 holds the length. If two rules of one type exist, the later one
    ''' wins.
    ''' </summary>
    Public Shared Sub SetTextBoxProperties(ByVal typConnection As clsConnectionVars, ByVal txtTextbox As Windows.Forms.TextBox, ByVal sFrmName As String)
        Try
            Dim sSql As New Text.StringBuilder
            ' Single quotes are doubled so that names become SQL string literals. Form frmA with
            ' box txtB gives " Description = 'frmA'  AND TextField1 = 'txtB' ".
            sSql.Append(String.Format(" Description = '{0}' ", Replace(sFrmName, "'", "''")))
            sSql.Append(String.Format(" AND TextField1 = '{0}' ", Replace(txtTextbox.Name, "'", "''")))
            'find data based on the condition
            Dim lstFieldValid As New List(Of ManageParameters.cls_Param)
            Dim typValidationType As eFieldValidationType

            lstFieldValid = clsParamVar.GetParamList_Condition(typConnection, "FIELD_VALIDATION", sSql.ToString())

            ' A text box with no rules is left unchanged.
            If lstFieldValid.Count < 1 Then
                Exit Sub
            End If

            For Each prmFieldValid As ManageParameters.cls_Param In lstFieldValid
                ' NumField3 supplies the length for both the MAXLENGTH and the MINLENGTH rules.
                Dim iMaxLength As Integer = CInt(prmFieldValid.NumField3)
                'determine if the control is a stdTextbox or a advancedTextbox
                Dim sTextbox As String = txtTextbox.GetType().Name.ToUpper
                Select Case sTextbox
                    Case "STDTEXTBOX", "ADVANCEDTEXTBOX"
                        Dim basetxt As BaseTextBox
                        basetxt = DirectCast(txtTextbox, BaseTextBox)

                        ' NumField2 holds a parameter ID. GetEnum reads that entry's CODE in
                        ' FIELD_VALIDATION_TYPE and casts it to the enum.
                        typValidationType = CType(clsParamVar.GetEnum(typConnection, "FIELD_VALIDATION_TYPE", prmFieldValid.NumField2, ManageParameters.ReturnTypes.CODE, False), eFieldValidationType)
                        Select Case typValidationType
                            Case eFieldValidationType.MAXLENGTH
                                ' Setting the standard TextBoxBase.MaxLength stops the user from
                                ' typing past the limit. ValidateTextBox also checks it again at
                                ' save.
                                DirectCast(basetxt, Windows.Forms.TextBoxBase).MaxLength = iMaxLength
                            Case eFieldValidationType.MINLENGTH
                                ' MinLength is stored on the BaseTextBox for that control's own
                                ' use. ValidateTextBox enforces it at save through the same rule.
                                basetxt.MinLength = iMaxLength
                            Case eFieldValidationType.Required
                                ' handled at save
                        End Select
                        basetxt = Nothing
                End Select

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the control walk in save mode and returns False as soon as any text box fails. The
    ''' failing box shows its own message.
    ''' </summary>
    Public Shared Function ValidateSave(ByVal frm As Windows.Forms.Form, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            bSuccess = SetFormControls(frm, typConnection, True)

            If bSuccess = False Then
                Return False
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try

        Return bSuccess
    End Function

    ''' <summary>
    ''' Checks one text box against its stored rules in order. The first failed rule shows that
    ''' rule's TextField2 message and returns False. A box with no rules passes.
    ''' </summary>
    Public Shared Function ValidateTextBox(ByVal typConnection As clsConnectionVars, ByVal txtTextbox As Windows.Forms.TextBox, ByVal sFrmName As String) As Boolean
        Dim bSuccess As Boolean = False
        Try
            Dim sSql As New Text.StringBuilder
            sSql.Append(String.Format(" Description = '{0}' ", Replace(sFrmName, "'", "''")))
            sSql.Append(String.Format(" AND TextField1 = '{0}' ", Replace(txtTextbox.Name, "'", "''")))
            'find data based on the condition
            Dim lstFieldValid As New List(Of ManageParameters.cls_Param)
            Dim typValidationType As eFieldValidationType

            lstFieldValid = clsParamVar.GetParamList_Condition(typConnection, "FIELD_VALIDATION", sSql.ToString())

            If lstFieldValid.Count < 1 Then
                Return True
            End If

            For Each prmFieldValid As ManageParameters.cls_Param In lstFieldValid
                ' The length limit comes from NumField3 for both the maximum and the minimum
                ' checks.
                Dim iMaxLength As Integer = CInt(prmFieldValid.NumField3)
                Dim sFailMessage As String = prmFieldValid.TextField2
                'determine if the control is a stdTextbox or a advancedTextbox
                Dim sTextbox As String = txtTextbox.GetType().Name.ToUpper
                Select Case sTextbox
                    Case "STDTEXTBOX", "ADVANCEDTEXTBOX"
                        Dim basetxt As BaseTextBox
                        basetxt = DirectCast(txtTextbox, BaseTextBox)

                        typValidationType = CType(clsParamVar.GetEnum(typConnection, "FIELD_VALIDATION_TYPE", prmFieldValid.NumField2, ManageParameters.ReturnTypes.CODE, False), eFieldValidationType)
                        Select Case typValidationType
                            Case eFieldValidationType.MAXLENGTH
                                ' With a limit of 10, text of 10 characters passes and text of 11
                                ' fails.
                                bSuccess = (txtTextbox.TextLength <= iMaxLength)
                            Case eFieldValidationType.MINLENGTH
                                ' With a limit of 3, "ab" has length 2, so 2 >= 3 is False and the
                                ' message appears.
                                bSuccess = (txtTextbox.TextLength >= iMaxLength)
                            Case eFieldValidationType.Required
                                ' Text made only of spaces counts as empty and fails this rule.
                                bSuccess = (Not String.IsNullOrWhiteSpace(txtTextbox.Text))
                        End Select
                End Select

                If bSuccess = False Then
                    ' The message comes from the rule's TextField2. The loop then stops, so only
                    ' one message is shown per text box.
                    Call MsgBox(sFailMessage, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Error")
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Any exception counts as a failed validation, so the save is blocked.
            bSuccess = False
        End Try

        Return bSuccess
    End Function

End Class
