' Stores, reads, numbers, flags and prints withholding-tax form rows in the FMS_WithholdingTaxForm
' table, using shared methods that each take a connection object holding the database connector
' and the error handler. Writes follow one pattern: a GetSQL_ method builds T-SQL text from a
' cls_FMS_WithholdingTaxForm or from a reference type and ID, and a matching method runs that text
' through ExecTransaction and reports any failure to the handler. Reads append a caller's WHERE
' clause to a fixed SELECT, fetch a DataSet and map its first row through
' Populate_FMS_WithholdingTaxForm. When auto-numbering is on, the insert and update texts declare
' a T-SQL variable and fill it from the SQL expression returned by GetWithholdingTaxFormNo, so the
' number is worked out in the same batch that stores it. Printing loads a form, gathers company,
' payee, parameter and tax-line data into a print detail object, and hands that object to
' clsPrintWTForm.
Imports System.Drawing.Printing
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ManageParameters

Public Class clsWithholdingTaxForm

#Region "Constants"

    ''' <summary>
    ''' The spaces around the variable name let it be joined straight into SQL text with no extra
    ''' separators. The DECLARE, the SET and the VALUES or SET use in the insert and update builders
    ''' all go through this one constant, so they always name the same variable.
    ''' </summary>
    Private Const WITHHOLDINGTAX_FORMNO As String = " @WithholdingTaxFormNo "

#End Region

#Region "Populate"

    ''' <summary>
    ''' Fills a new object from row lRow of the first table. If the DataSet is empty, no case
    ''' matches and the default-constructed object is returned with no message, so callers tell "not
    ''' found" by its ID (the Print overloads test ID &gt; 0). On the Error result, the connector's
    ''' exception is reported and the blank object is still returned. A DBNull in a numeric or enum
    ''' column throws inside the With block; the catch reports it and returns the object with only
    ''' the fields assigned before that column.
    ''' </summary>
    Public Shared Function Populate_FMS_WithholdingTaxForm(ByVal dtsDataset As DataSet,
                                                           ByVal typConnection As clsConnectionVars,
                                                           Optional ByVal lRow As Long = 0) As cls_FMS_WithholdingTaxForm
        Dim typResult As New cls_FMS_WithholdingTaxForm
        Try
            ' DatasetIsEmpty returns three states. Only False, meaning there is data, reads the
            ' row; True falls through silently.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' lRow is a Long but is narrowed with CInt, so a value outside the Integer
                    ' range throws and ends in the catch, as does an index past the last row.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typResult.ID = CLng(.Item("ID"))
                        ' ToString on a DBNull gives an empty string, so null text columns load as
                        ' "" instead of failing the way the CLng and CType columns do.
                        typResult.WTFormNumber = .Item("WTFormNumber").ToString
                        ' Enum and YesNo columns are stored as integer codes, which the insert and
                        ' update builders write with CType(..., Integer); both sides must keep the
                        ' same mapping.
                        typResult.RefType = CType(.Item("RefType"), eWTReferenceType)
                        typResult.RefID = CLng(.Item("RefID"))
                        typResult.PayerTypeID = CLng(.Item("PayerTypeID"))
                        typResult.PNDTypeID = CLng(.Item("PNDTypeID"))
                        typResult.TaxID = .Item("TaxID").ToString
                        typResult.CompBranch = .Item("CompBranch").ToString
                        typResult.Cancelled = CType(.Item("Cancelled"), YesNoType)
                        typResult.Reversal = CType(.Item("Reversal"), YesNoType)
                        typResult.Deleted = CType(.Item("Deleted"), YesNoType)
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return typResult
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Returns the result of ExecTransaction. If the builder failed, it returns an EXEC
    ''' LogCriticalError call, and that call runs in place of the update, so no row is changed.
    ''' </summary>
    Public Shared Function UpdateFMS_WithholdingTaxForm(ByVal typFMS_WithholdingTaxForm As cls_FMS_WithholdingTaxForm, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bFunctionReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_WithholdingTaxForm(typFMS_WithholdingTaxForm, typConnection)
            bFunctionReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bFunctionReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return bFunctionReturnValue
    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Calls the builder without sSQL_RefID, so the object's own numeric RefID is always written
    ''' here.
    ''' </summary>
    Public Shared Function InsertFMS_WithholdingTaxForm(ByVal typFMS_WithholdingTaxForm As cls_FMS_WithholdingTaxForm, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bFunctionReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_WithholdingTaxForm(typFMS_WithholdingTaxForm, typConnection)
            bFunctionReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bFunctionReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return bFunctionReturnValue
    End Function

#End Region

#Region "GetSQL"

    ''' <summary>
    ''' Builds one batch: an optional DECLARE/SET prefix for the auto number, then the INSERT.
    ''' sSQL_RefID, when not empty, is placed raw into the VALUES list instead of .RefID, so a
    ''' caller can pass any SQL expression there. No ID column is written.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_WithholdingTaxForm(ByVal typFMS_WithholdingTaxForm As cls_FMS_WithholdingTaxForm, ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_RefID As String = "") As String
        Dim sSQL As String = ""
        Try

            With typFMS_WithholdingTaxForm
                ' With auto-numbering the text starts with " DECLARE  @WithholdingTaxFormNo  AS
                ' NVARCHAR(50) ", a newline and " SET  @WithholdingTaxFormNo  = (<number
                ' expression>) ". The INSERT that follows then reads the variable, so the whole
                ' text must run as one batch.
                If ._AutoWTFormNumber = YesNoType.Yes Then
                    sSQL &= " DECLARE " & WITHHOLDINGTAX_FORMNO & " AS NVARCHAR(50) " & vbNewLine
                    sSQL &= " SET " & WITHHOLDINGTAX_FORMNO & " = (" & GetWithholdingTaxFormNo(typConnection) & ") " & vbNewLine
                End If

                sSQL &= " INSERT INTO [FMS_WithholdingTaxForm] "

                ' The column order here must match the order of the values appended after VALUES,
                ' one to one.
                sSQL &= " ( "
                sSQL &= "  [WTFormNumber] "
                sSQL &= ", [RefType] "
                sSQL &= ", [RefID] "
                sSQL &= ", [PayerTypeID] "
                sSQL &= ", [PNDTypeID] "
                sSQL &= ", [TaxID] "
                sSQL &= ", [CompBranch] "
                sSQL &= ", [Cancelled] "
                sSQL &= ", [Reversal] "
                sSQL &= ", [Deleted] "
                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "
                ' This tests the same flag as the prefix above. When auto-numbering is on,
                ' .WTFormNumber is ignored and the declared variable is inserted instead.
                If ._AutoWTFormNumber = YesNoType.Yes Then
                    sSQL &= WITHHOLDINGTAX_FORMNO
                Else
                    ' Text fields go through the connector's Str2SQL. Numeric and enum fields are
                    ' appended as bare numbers.
                    sSQL &= typConnection.dbcConnector.Str2SQL(.WTFormNumber)
                End If
                sSQL &= ", " & CType(.RefType, Integer)
                ' An empty sSQL_RefID, which is the default, selects the object's numeric RefID.
                If sSQL_RefID = "" Then
                    sSQL &= ", " & CLng(.RefID)
                Else
                    sSQL &= ", " & sSQL_RefID
                End If
                sSQL &= ", " & CLng(.PayerTypeID)
                sSQL &= ", " & CLng(.PNDTypeID)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TaxID)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                sSQL &= ", " & CType(.Cancelled, Integer)
                sSQL &= ", " & CType(.Reversal, Integer)
                sSQL &= ", " & CType(.Deleted, Integer)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On any exception, the partly built text is replaced as a whole, so a caller that
            ' runs the result executes only this procedure call and not a half-finished statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' A number is drawn only when auto-numbering and _IsCommit are both Yes and WTFormNumber is
    ''' still empty. A form that already has a number keeps it. With Auto = Yes, IsCommit = No and
    ''' WTFormNumber = "", the current empty value is written back through Str2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_WithholdingTaxForm(ByVal typFMS_WithholdingTaxForm As cls_FMS_WithholdingTaxForm, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typFMS_WithholdingTaxForm
                ' VB's And evaluates all three parts. This condition must stay identical to the
                ' one used for the SET clause below, or the variable would be used without being
                ' declared, or declared and never used.
                If (._AutoWTFormNumber = YesNoType.Yes And ._IsCommit = YesNoType.Yes) And .WTFormNumber = "" Then
                    sSQL &= " DECLARE " & WITHHOLDINGTAX_FORMNO & " AS NVARCHAR(50) " & vbNewLine
                    sSQL &= " SET " & WITHHOLDINGTAX_FORMNO & " = (" & GetWithholdingTaxFormNo(typConnection) & ") " & vbNewLine
                End If

                sSQL &= " UPDATE [FMS_WithholdingTaxForm] "
                sSQL &= " SET "
                If (._AutoWTFormNumber = YesNoType.Yes And ._IsCommit = YesNoType.Yes) And .WTFormNumber = "" Then
                    sSQL &= "  [WTFormNumber] = " & WITHHOLDINGTAX_FORMNO
                Else
                    sSQL &= "  [WTFormNumber] = " & typConnection.dbcConnector.Str2SQL(.WTFormNumber)
                End If
                sSQL &= ", [RefType] = " & CType(.RefType, Integer)
                ' Unlike the insert builder, there is no raw-SQL override for RefID here.
                sSQL &= ", [RefID] = " & CLng(.RefID)
                sSQL &= ", [PayerTypeID] = " & CLng(.PayerTypeID)
                sSQL &= ", [PNDTypeID] = " & CLng(.PNDTypeID)
                sSQL &= ", [TaxID] = " & typConnection.dbcConnector.Str2SQL(.TaxID)
                sSQL &= ", [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch)
                sSQL &= ", [Cancelled] = " & CType(.Cancelled, Integer)
                sSQL &= ", [Reversal] = " & CType(.Reversal, Integer)
                sSQL &= ", [Deleted] = " & CType(.Deleted, Integer)
                ' Every column except ID is overwritten on the single row whose key equals .ID. If
                ' no row has that ID, the statement changes nothing.
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Removes the row for good by ID, unlike DeleteWithholdingTaxForm, which only sets the Deleted
    ''' flag on every row of a reference.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_WithholdingTaxForm(ByVal typFMS_WithholdingTaxForm As cls_FMS_WithholdingTaxForm, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [FMS_WithholdingTaxForm] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_WithholdingTaxForm.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The column names match what Populate_FMS_WithholdingTaxForm reads. sCondition is appended
    ''' as-is, so it must supply its own leading space and keyword, for example " WHERE [ID] = 5".
    ''' An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_WithholdingTaxForm(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [WTFormNumber] "
            sSQL &= ", [RefType] "
            sSQL &= ", [RefID] "
            sSQL &= ", [PayerTypeID] "
            sSQL &= ", [PNDTypeID] "
            sSQL &= ", [TaxID] "
            sSQL &= ", [CompBranch] "
            sSQL &= ", [Cancelled] "
            sSQL &= ", [Reversal] "
            sSQL &= ", [Deleted] "
            sSQL &= " FROM [FMS_WithholdingTaxForm] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Get_"

    ''' <summary>
    ''' For ID 42 the clause becomes " WHERE [ID] = 42", which is passed to the string overload
    ''' below.
    ''' </summary>
    Public Shared Function GetFMS_WithholdingTaxForm(ByVal lFMS_WithholdingTaxFormID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_WithholdingTaxForm
        Dim typResult As New cls_FMS_WithholdingTaxForm
        Try
            typResult = GetFMS_WithholdingTaxForm(" WHERE [ID] = " & lFMS_WithholdingTaxFormID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return typResult
    End Function

    ''' <summary>
    ''' Only the first row of the result is mapped, because Populate gets its default lRow of 0.
    ''' Extra matches are ignored, and no match gives a blank object.
    ''' </summary>
    Public Shared Function GetFMS_WithholdingTaxForm(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_WithholdingTaxForm
        Dim typResult As New cls_FMS_WithholdingTaxForm
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_WithholdingTaxForm(typConnection, sSearchClause)
            typResult = Populate_FMS_WithholdingTaxForm(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return typResult
    End Function

    ''' <summary>
    ''' Finds the form for one source record and skips rows flagged Deleted. Cancelled or reversed
    ''' forms still match. The enum values are joined into the text as their numeric codes, so
    ''' RefType 2 with RefID 10 produces " WHERE RefType = 2 AND RefID = 10 AND Deleted = " followed
    ''' by the code of YesNoType.No.
    ''' </summary>
    Public Shared Function GetFMS_WithholdingTaxForm(ByVal lReferenceType As eWTReferenceType, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_WithholdingTaxForm
        Dim typResult As New cls_FMS_WithholdingTaxForm
        Try
            typResult = GetFMS_WithholdingTaxForm("" & " WHERE RefType = " & lReferenceType _
                                                    & " AND RefID = " & lReferenceID _
                                                    & " AND Deleted = " & YesNoType.No, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return typResult
    End Function

#End Region

#Region "Print"

    ''' <summary>
    ''' Loads the form by key and prints it only when a row was found. Otherwise it does nothing and
    ''' shows no message.
    ''' </summary>
    Public Shared Sub PrintWithholdingTaxForm(ByVal lWithholdingTaxFormID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bPreview As Boolean = True, Optional ByVal pstSettings As PrinterSettings = Nothing)
        Try

            Dim typWithholdingTaxForm As cls_FMS_WithholdingTaxForm = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(lWithholdingTaxFormID, typConnection)

            If typWithholdingTaxForm.ID > 0 Then
                clsWithholdingTaxForm.PrintWithholdingTaxForm(typWithholdingTaxForm, typConnection, bPreview, pstSettings)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the key overload, but looks the form up through its reference type and ID, so a
    ''' deleted form is never printed.
    ''' </summary>
    Public Shared Sub PrintWithholdingTaxForm(ByVal eReferenceType As eWTReferenceType, ByVal lReferenceID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bPreview As Boolean = True, Optional ByVal pstSettings As PrinterSettings = Nothing)
        Try

            Dim typWithholdingTaxForm As cls_FMS_WithholdingTaxForm = clsWithholdingTaxForm.GetFMS_WithholdingTaxForm(eReferenceType, lReferenceID, typConnection)

            If typWithholdingTaxForm.ID > 0 Then
                clsWithholdingTaxForm.PrintWithholdingTaxForm(typWithholdingTaxForm, typConnection, bPreview, pstSettings)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub

    ''' <summary>
    ''' The company is always the withholder. The withheld party comes from a creditor payment, or
    ''' else from a prompt payment, chosen by RefType. Any exception stops the print and is
    ''' reported, with nothing sent to the printer.
    ''' </summary>
    Public Shared Sub PrintWithholdingTaxForm(ByVal typWithholdingTaxForm As cls_FMS_WithholdingTaxForm, ByVal typConnection As clsConnectionVars, Optional ByVal bPreview As Boolean = True, Optional ByVal pstSettings As PrinterSettings = Nothing)
        Try

            Dim typWTFormPrintDetail As New cls_WTFormPrintDetail
            Dim typCreditorPaymentsHeader As cls_FMS_CreditorPaymentsHeader
            Dim typPromptPayment As cls_FMS_PromptPayment
            Dim typCreditor As cls_Creditor
            Dim typCompanyInfo As cls_CompanyInfo = clsCompanyInfo.GetCompanyInfo(typConnection)
            Dim typParam As cls_Param

            With typWTFormPrintDetail
                .FormNo = typWithholdingTaxForm.WTFormNumber
                .WithholderType = eWTWithholderType.me_company
                .WithholderName = typCompanyInfo.Name
                .WithholderAddress = typCompanyInfo.PostalAddress
                .WithholderTaxID = typCompanyInfo.ABN

                ' The PND type parameter row is read once and used twice: NumField1 decides the
                ' withheld type here, and NumField2 gives the PND form further down. typParam must
                ' not be reassigned in between. Only a NumField1 of exactly 3 gives Individual.
                typParam = clsParamVar.GetClass(typConnection, "WTAX_PNDTYPE", ReturnTypes.ID, typWithholdingTaxForm.PNDTypeID, False)
                If typParam.NumField1 = 3 Then
                    .WithheldType = eWTWithheldType.Individual
                Else
                    .WithheldType = eWTWithheldType.Other_than_Individual
                End If

                ' Every RefType other than Creditor_Payment, including Prompt_Payment, takes the
                ' prompt-payment branch.
                Select Case typWithholdingTaxForm.RefType
                    Case eWTReferenceType.Creditor_Payment
                        ' The payment header supplies both the creditor key and the payment date
                        ' printed as DatePaid.
                        typCreditorPaymentsHeader = clsCreditorPaymentsHeader.GetFMS_CreditorPaymentsHeader(typWithholdingTaxForm.RefID, typConnection)
                        typCreditor = clsCreditor.GetCreditor(typCreditorPaymentsHeader.CreditorID, typConnection, True)
                        ' The address lookup runs before the copy on the next line, so the copy
                        ' sees whatever the lookup loaded into typCreditor.PostalAddress.
                        Call clsAddress.GetAddress(typConnection, typCreditor.PostalAddressID, typCreditor.PostalAddress)
                        .WithheldAddress = typCreditor.PostalAddress
                        ' A lodgement reference takes priority over the creditor name when it
                        ' holds anything besides spaces. A value of "   " trims to empty, so Name
                        ' is used.
                        If typCreditor.LodgementReference.Trim = "" Then
                            .WithheldName = typCreditor.Name
                        Else
                            .WithheldName = typCreditor.LodgementReference
                        End If
                        .WithheldTaxID = typCreditor.ABN
                        .DatePaid = typCreditorPaymentsHeader.PaymentDate
                    Case Else
                        typPromptPayment = clsPromptPayment.GetFMS_PromptPayment(typWithholdingTaxForm.RefID, typConnection, False)
                        .WithheldName = typPromptPayment.PayeeName
                        .WithheldAddress = typPromptPayment.Address
                        ' For prompt payments the tax ID comes from the form row itself, not from
                        ' the payee record.
                        .WithheldTaxID = typWithholdingTaxForm.TaxID
                        .DatePaid = typPromptPayment.PaymentDate
                End Select

                .PNDForm = CType(typParam.NumField2, ePNDForm)

                ' The payer type comes from the NumField1 of a second parameter list, looked up by
                ' the form's PayerTypeID.
                .PayerType = CType(clsParamVar.GetClass(typConnection, "WTAX_PAYERTYPE", ReturnTypes.ID, typWithholdingTaxForm.PayerTypeID, False).NumField1, eWTPayerType)

                ' Tax lines and totals are both keyed by the form's RefID and RefType, not by the
                ' form's own ID. The totals call writes into .TotalTaxAmt and .TotalPaymentAmt,
                ' which are passed as arguments.
                .WTLines = clsWithholdingTax.GetWithholdingTax(typWithholdingTaxForm.RefID, typWithholdingTaxForm.RefType, typConnection)
                Call clsWithholdingTax.GetTotalWithholdingTax(typWithholdingTaxForm.RefID, typWithholdingTaxForm.RefType, .TotalTaxAmt, .TotalPaymentAmt, typConnection)
            End With

            ' bPreview and pstSettings are passed through unchanged. With the defaults, this means
            ' preview and no explicit printer settings.
            clsPrintWTForm.PrintWTForm(typWTFormPrintDetail, typConnection, bPreview, pstSettings)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
    End Sub

#End Region

#Region "Withholding Tax Form No"

    Public Shared Function GetWithholdingTaxFormNo(ByVal typConnection As clsConnectionVars) As String
        Dim sPreNumber As String = ""
        Try
            Dim sCondition As String = ""
            sCondition &= " AND ( RefType = " & eWTReferenceType.Creditor_Payment
            sCondition &= "    OR RefType = " & eWTReferenceType.Prompt_Payment & " ) "
            sCondition &= " AND Deleted = " & DBConnector.YesNoType.No
            sPreNumber = clsCommonFunctions.GenerateNumber("WITHHOLDINGTAXFORM", typConnection, "", "", False, sCondition, 0, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return sPreNumber
    End Function

    ''' <summary>
    ''' Sets the number on one row by key. It runs through ExecSQL, whereas every other write in
    ''' this class goes through ExecTransaction.
    ''' </summary>
    Public Shared Function UpdateWithholdingTaxFormNo(ByVal lWTFormID As Long, ByVal sWTFormNumber As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bFunctionReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL &= " UPDATE FMS_WithholdingTaxForm "
            sSQL &= "   SET WTFormNumber = " & typConnection.dbcConnector.Str2SQL(sWTFormNumber)
            sSQL &= " WHERE ID = " & lWTFormID

            bFunctionReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bFunctionReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return bFunctionReturnValue
    End Function

#End Region

#Region "Cancel"

    ''' <summary>
    ''' Sets the Cancelled flag on every still-active form of one source record and returns the
    ''' ExecTransaction result, reporting a failure to the handler.
    ''' </summary>
    Public Shared Function CancelWithholdingTaxForm(ByVal lReferenceID As Long, ByVal eReferenceType As eWTReferenceType, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bFunctionReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_CancelWithholdingTaxForm(lReferenceID, eReferenceType, typConnection)
            bFunctionReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bFunctionReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return bFunctionReturnValue
    End Function

    ''' <summary>
    ''' The Cancelled = No filter makes repeated calls change no further rows. The filter does not
    ''' test Deleted, so deleted rows of the reference are cancelled as well.
    ''' </summary>
    Public Shared Function GetSQL_CancelWithholdingTaxForm(ByVal lReferenceID As Long, ByVal eReferenceType As eWTReferenceType, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [FMS_WithholdingTaxForm] "
            sSQL &= "     SET [Cancelled] = " & YesNoType.Yes
            sSQL &= " WHERE RefType = " & eReferenceType
            sSQL &= " AND RefID = " & lReferenceID
            sSQL &= " AND Cancelled = " & YesNoType.No
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Reverse"

    ''' <summary>
    ''' Sets the Reversal flag for the reference through the same build-then-run steps as cancel and
    ''' delete.
    ''' </summary>
    Public Shared Function ReverseWithholdingTaxForm(ByVal lReferenceID As Long, ByVal eReferenceType As eWTReferenceType, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bFunctionReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ReverseWithholdingTaxForm(lReferenceID, eReferenceType, typConnection)
            bFunctionReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bFunctionReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return bFunctionReturnValue
    End Function

    ''' <summary>
    ''' Only forms that are not cancelled get the flag. Forms already reversed match again, which
    ''' leaves their value as it was.
    ''' </summary>
    Public Shared Function GetSQL_ReverseWithholdingTaxForm(ByVal lReferenceID As Long, ByVal eReferenceType As eWTReferenceType, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= " UPDATE FMS_WithholdingTaxForm "
            sSQL &= "     SET Reversal = " & YesNoType.Yes
            sSQL &= " WHERE RefType = " & eReferenceType
            sSQL &= " AND RefID = " & lReferenceID
            sSQL &= " AND Cancelled = " & YesNoType.No
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' A soft delete: every row of the reference keeps its data but is flagged, so the reference
    ''' lookup and GetWithholdingTaxFormNo's filter no longer see it.
    ''' </summary>
    Public Shared Function DeleteWithholdingTaxForm(ByVal lReferenceID As Long, ByVal eReferenceType As eWTReferenceType, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bFunctionReturnValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DeleteWithholdingTaxForm(lReferenceID, eReferenceType, typConnection)
            bFunctionReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bFunctionReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return bFunctionReturnValue
    End Function

    ''' <summary>
    ''' There is no state filter, so all rows for this RefType and RefID are flagged, whether
    ''' cancelled, reversed or already deleted.
    ''' </summary>
    Public Shared Function GetSQL_DeleteWithholdingTaxForm(ByVal lReferenceID As Long, ByVal eReferenceType As eWTReferenceType, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL &= " UPDATE FMS_WithholdingTaxForm "
            sSQL &= "     SET Deleted = " & YesNoType.Yes
            sSQL &= " WHERE RefType = " & eReferenceType
            sSQL &= " AND RefID = " & lReferenceID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical + MsgBoxStyle.OkOnly)
        End Try
        Return sSQL
    End Function

#End Region

End Class
