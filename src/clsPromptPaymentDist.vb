' Builds SQL text for the FMS_PromptPaymentDist table and moves its rows between datasets and
' cls_FMS_PromptPaymentDist objects. The GetSQL_ functions only return strings, and callers run
' them through typConnection.dbcConnector. The read paths share GetSQL_FMS_PromptPaymentDist, and
' GetPromptPaymentDistLines turns each row into an object through Populate_FMS_PromptPaymentDist.
' Saving replaces a payment's lines by deleting them all and then inserting each one again.
' InsertBASDetail turns the tax-coded lines of a prompt payment into BAS detail rows for the
' period that holds the payment date.
Option Explicit On
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ICS_Security
Imports Constants = CommonLibrary.CommonGeneralFunctions.Constants
Imports CommonLibrary.CommonGeneralFunctions

Public Class clsPromptPaymentDist

#Region "Database access methods"
    ''' <summary>
    ''' Maps row lRow of the first table onto a new object. If the dataset is empty, the object
    ''' comes back with its default values. If DatasetIsEmpty reports Error, the connector's stored
    ''' exception is passed to the handler and defaults are also returned. The caller must keep lRow
    ''' within the row count, because an index out of range is caught and logged rather than raised.
    ''' </summary>
    Public Shared Function Populate_FMS_PromptPaymentDist(ByVal dtsDataSet As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_PromptPaymentDist
        Populate_FMS_PromptPaymentDist = New cls_FMS_PromptPaymentDist
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    With typConnection.chlHandler
                        .Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End With
                Case TrueFalseErrorType.False
                    With dtsDataSet.Tables(0).Rows(lRow)
                        Populate_FMS_PromptPaymentDist.ID = .Item("ID")
                        Populate_FMS_PromptPaymentDist.PromptPaymentID = .Item("PromptPaymentID")
                        Populate_FMS_PromptPaymentDist.GL_LocationID = .Item("GL_LocationID")
                        Populate_FMS_PromptPaymentDist.GL_AccountID = .Item("GL_AccountID")
                        ' ToString turns a DBNull description into text, so a missing value gives
                        ' an empty string. The other columns are assigned as they come.
                        Populate_FMS_PromptPaymentDist.Description = .Item("Description").ToString()
                        Populate_FMS_PromptPaymentDist.Amount = .Item("Amount")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' ID is left out because only the PromptPaymentID, GL, description and amount columns are
    ''' listed. Callers must set PromptPaymentID before calling, as SavePromptPaymentDistLines does.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_PromptPaymentDist(ByVal typFMS_PromptPaymentDist As cls_FMS_PromptPaymentDist, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_FMS_PromptPaymentDist = ""
        Try
            With typFMS_PromptPaymentDist
                GetSQL_Insert_FMS_PromptPaymentDist = " INSERT INTO [FMS_PromptPaymentDist] "
                GetSQL_Insert_FMS_PromptPaymentDist &= " ( "
                GetSQL_Insert_FMS_PromptPaymentDist &= "  [PromptPaymentID] "
                GetSQL_Insert_FMS_PromptPaymentDist &= ", [GL_LocationID] "
                GetSQL_Insert_FMS_PromptPaymentDist &= ", [GL_AccountID] "
                GetSQL_Insert_FMS_PromptPaymentDist &= ", [Description] "
                GetSQL_Insert_FMS_PromptPaymentDist &= ", [Amount] "
                GetSQL_Insert_FMS_PromptPaymentDist &= " ) "
                GetSQL_Insert_FMS_PromptPaymentDist &= " VALUES "
                GetSQL_Insert_FMS_PromptPaymentDist &= " ( "
                GetSQL_Insert_FMS_PromptPaymentDist &= "  " & .PromptPaymentID
                GetSQL_Insert_FMS_PromptPaymentDist &= ", " & .GL_LocationID
                GetSQL_Insert_FMS_PromptPaymentDist &= ", " & .GL_AccountID
                ' Only Description goes through Str2SQL. The numeric fields are joined as their
                ' plain string form.
                GetSQL_Insert_FMS_PromptPaymentDist &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Insert_FMS_PromptPaymentDist &= ", " & .Amount
                GetSQL_Insert_FMS_PromptPaymentDist &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a statement that runs LogCriticalError with this method's
            ' name, not an empty string. Executing the returned text therefore records the failure
            ' instead of running no statement.
            GetSQL_Insert_FMS_PromptPaymentDist = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Function


    ''' <summary>
    ''' Copies every dist line of lOrigPromptPaymentID to lNewPromptPaymentID with the amount
    ''' negated, in one INSERT…SELECT. For example, original lines of 100 and -25 become new lines
    ''' of -100 and 25 under the new ID. If the original has no lines, the statement inserts
    ''' nothing.
    ''' </summary>
    Public Shared Function GetSQL_CreateContraDistLines(ByVal lOrigPromptPaymentID As Long, ByVal lNewPromptPaymentID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_CreateContraDistLines = ""
        Try
            GetSQL_CreateContraDistLines = " INSERT INTO [FMS_PromptPaymentDist] "
            GetSQL_CreateContraDistLines &= " ( "
            GetSQL_CreateContraDistLines &= "  [PromptPaymentID] "
            GetSQL_CreateContraDistLines &= ", [GL_LocationID] "
            GetSQL_CreateContraDistLines &= ", [GL_AccountID] "
            GetSQL_CreateContraDistLines &= ", [Description] "
            GetSQL_CreateContraDistLines &= ", [Amount] "
            GetSQL_CreateContraDistLines &= " ) "
            GetSQL_CreateContraDistLines &= " SELECT "
            GetSQL_CreateContraDistLines &= "  " & lNewPromptPaymentID & " AS PromptPaymentID"
            GetSQL_CreateContraDistLines &= ", GL_LocationID "
            GetSQL_CreateContraDistLines &= ", GL_AccountID "
            GetSQL_CreateContraDistLines &= ", Description "
            GetSQL_CreateContraDistLines &= ", Amount * -1 "
            GetSQL_CreateContraDistLines &= " FROM FMS_PromptPaymentDist WHERE PromptPaymentID = " & lOrigPromptPaymentID

        Catch ex As Exception
            GetSQL_CreateContraDistLines = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites every column, including PromptPaymentID, of the single row whose ID equals the
    ''' object's ID. An object still holding its default ID matches whatever row has that ID value.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_PromptPaymentDist(ByVal typFMS_PromptPaymentDist As cls_FMS_PromptPaymentDist, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_FMS_PromptPaymentDist = ""
        Try
            With typFMS_PromptPaymentDist
                GetSQL_Update_FMS_PromptPaymentDist = " UPDATE [FMS_PromptPaymentDist] "
                GetSQL_Update_FMS_PromptPaymentDist &= " SET "
                GetSQL_Update_FMS_PromptPaymentDist &= "  [PromptPaymentID] = " & .PromptPaymentID
                GetSQL_Update_FMS_PromptPaymentDist &= ", [GL_LocationID] = " & .GL_LocationID
                GetSQL_Update_FMS_PromptPaymentDist &= ", [GL_AccountID] = " & .GL_AccountID
                GetSQL_Update_FMS_PromptPaymentDist &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                GetSQL_Update_FMS_PromptPaymentDist &= ", [Amount] = " & .Amount
                GetSQL_Update_FMS_PromptPaymentDist &= " WHERE "
                GetSQL_Update_FMS_PromptPaymentDist &= " [ID] "
                GetSQL_Update_FMS_PromptPaymentDist &= " = "
                GetSQL_Update_FMS_PromptPaymentDist &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_FMS_PromptPaymentDist = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Removes all lines of one payment, not a single line. SavePromptPaymentDistLines depends on
    ''' this before it inserts the lines again.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_PromptPaymentDist(ByVal lPromptPaymentID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_FMS_PromptPaymentDist = ""
        Try
            GetSQL_Delete_FMS_PromptPaymentDist = " DELETE FROM [FMS_PromptPaymentDist] WHERE PromptPaymentID = " & lPromptPaymentID

        Catch ex As Exception
            GetSQL_Delete_FMS_PromptPaymentDist = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended as-is after the last join, so it must begin with a space and a WHERE
    ''' or ORDER BY clause. For example, " WHERE PromptPaymentID = 5" gives the lines of payment 5.
    ''' </summary>
    Public Shared Function GetSQL_FMS_PromptPaymentDist(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_FMS_PromptPaymentDist = ""
        Try
            'added multilingual
            GetSQL_FMS_PromptPaymentDist = " SELECT "
            GetSQL_FMS_PromptPaymentDist &= "  [FMS_PromptPaymentDist].[ID] "
            GetSQL_FMS_PromptPaymentDist &= ", [FMS_PromptPaymentDist].[PromptPaymentID] "
            GetSQL_FMS_PromptPaymentDist &= ", [FMS_PromptPaymentDist].[GL_LocationID] "
            GetSQL_FMS_PromptPaymentDist &= ", [FMS_PromptPaymentDist].[GL_AccountID] "
            GetSQL_FMS_PromptPaymentDist &= ", [FMS_PromptPaymentDist].[Description] "
            GetSQL_FMS_PromptPaymentDist &= ", [FMS_PromptPaymentDist].[Amount] "
            GetSQL_FMS_PromptPaymentDist &= ", [FMS_GL_Account].[GL_AccountNo] AS [GL_AcctNo] "
            GetSQL_FMS_PromptPaymentDist &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "AccountName", "FMS_Account", "FMS_Account_ML", "GL_AcctName")
            GetSQL_FMS_PromptPaymentDist &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_GL_Location", "FMS_GL_Location_ML", "GL_Location")
            GetSQL_FMS_PromptPaymentDist &= " FROM [FMS_PromptPaymentDist] "
            ' LEFT JOINs keep a dist line in the result even when its account or location row is
            ' missing; those columns then come back null.
            GetSQL_FMS_PromptPaymentDist &= " LEFT JOIN [FMS_GL_Account] ON FMS_GL_Account.ID = FMS_PromptPaymentDist.GL_AccountID "
            GetSQL_FMS_PromptPaymentDist &= " LEFT JOIN FMS_Account ON FMS_Account.ID = FMS_GL_Account.AccountID "
            GetSQL_FMS_PromptPaymentDist &= " LEFT JOIN [FMS_Account_ML] ON [FMS_Account_ML].[FMS_AccountID] = [FMS_Account].[ID] "
            ' The language filter sits in the ON clause, not in a WHERE clause, so a missing
            ' translation leaves the name null but keeps the line.
            GetSQL_FMS_PromptPaymentDist &= " AND [FMS_Account_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_FMS_PromptPaymentDist &= " LEFT JOIN [FMS_GL_Location] ON [FMS_GL_Location].[ID] = "
            GetSQL_FMS_PromptPaymentDist &= " [FMS_PromptPaymentDist].[GL_LocationID] "
            GetSQL_FMS_PromptPaymentDist &= " LEFT JOIN [FMS_GL_Location_ML] ON [FMS_GL_Location_ML].[GL_LocationID] = "
            GetSQL_FMS_PromptPaymentDist &= " [FMS_GL_Location].[ID] AND [FMS_GL_Location_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ""

            GetSQL_FMS_PromptPaymentDist &= sCondition

        Catch ex As Exception
            GetSQL_FMS_PromptPaymentDist = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name() & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the joined rows for one payment as a view, including the account number and the
    ''' translated names. On a dataset error, an empty unbound DataView is returned. If an exception
    ''' occurs, the function value is never set, so it returns Nothing.
    ''' </summary>
    Public Shared Function GetPromptPaymentDists(ByVal lPromptPaymentID As Long, ByVal typConnection As clsConnectionVars) As DataView
        Try
            Dim dtsDataSet As DataSet
            Dim dtvList As New DataView
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_PromptPaymentDist(typConnection, " WHERE PromptPaymentID = " & lPromptPaymentID)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    With typConnection.chlHandler
                        .Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End With
                Case Else
                    'reset default form name
                    gcmlFunction.SetDefault(dtsDataSet, "")
                    dtvList = New DataView(dtsDataSet.Tables(0))
            End Select
            Return dtvList
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Reads the same rows as GetPromptPaymentDists but returns them as objects. The array starts
    ''' empty and grows by one for each row, so a payment with no lines gives a zero-length array,
    ''' never Nothing. After an exception, the rows filled so far are returned.
    ''' </summary>
    Public Shared Function GetPromptPaymentDistLines(ByVal lPromptPaymentID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_PromptPaymentDist()
        Dim typR() As cls_FMS_PromptPaymentDist = {}
        Try
            Dim i As Integer
            Dim sSQL As String = ""
            Dim dtsTemp As DataSet
            ReDim typR(-1)
            sSQL = GetSQL_FMS_PromptPaymentDist(typConnection, " WHERE PromptPaymentID = " & lPromptPaymentID)
            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case TrueFalseErrorType.Error
                    With typConnection.chlHandler
                        .Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End With
                Case Else
                    'reset default form name
                    gcmlFunction.SetDefault(dtsTemp, "")
                    For i = 0 To dtsTemp.Tables(0).Rows.Count - 1
                        ReDim Preserve typR(i)
                        ' The row index i is passed so that each call maps its own row of the
                        ' shared dataset.
                        typR(i) = Populate_FMS_PromptPaymentDist(dtsTemp, typConnection, i)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return typR
    End Function

    ''' <summary>
    ''' Replaces the stored lines of the payment with typPromptPayment.DistLines. The delete and
    ''' each insert run as separate ExecTransaction calls. A failure returns False at once and
    ''' leaves the earlier statements already run. An empty DistLines deletes everything and returns
    ''' True. A Nothing DistLines raises on Length, is logged, and returns False.
    ''' </summary>
    Public Shared Function SavePromptPaymentDistLines(ByVal typPromptPayment As cls_FMS_PromptPayment, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim i As Int32 = 0
            Dim sSQL As String = ""

            'Delete all
            sSQL = GetSQL_Delete_FMS_PromptPaymentDist(typPromptPayment.ID, typConnection)
            If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False

            For i = 0 To typPromptPayment.DistLines.Length - 1
                ' Writes the header ID onto each line object in the caller's array, so new lines
                ' need not carry it beforehand.
                typPromptPayment.DistLines(i).PromptPaymentID = typPromptPayment.ID
                sSQL = GetSQL_Insert_FMS_PromptPaymentDist(typPromptPayment.DistLines(i), typConnection)
                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
#End Region

#Region "BAS"
    ''' <summary>
    ''' Returns False when no BAS period covers PaymentDate; in that case the user is shown a
    ''' message and nothing is written. It returns True when no line carries a BAS category.
    ''' Otherwise the result of one ExecTransaction call over all the insert statements is returned.
    ''' </summary>
    Public Shared Function InsertBASDetail(ByVal typPromptPayment As cls_FMS_PromptPayment, ByVal typConnection As clsConnectionVars) As Boolean
        InsertBASDetail = False
        Try
            Dim lstBAS As New LinkedList(Of cls_FMS_BAS_Detail)
            Dim typBASCalendar As New cls_FMS_BAS_Calendar
            If Not clsBAS_Calendar.GetBASPeriod(typPromptPayment.PaymentDate, typBASCalendar, True, typConnection) Then
                typConnection.chlHandler.MLMsg_Handler("clsInvoiceUpdate_9", MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, typPromptPayment.PaymentDate.ToString())
                Exit Function
            End If

            Dim sBASSQL As String = ""
            With clsPromptPaymentLine.GetPromptPaymentLinesDataset(typPromptPayment.ID, typConnection).Tables(0)
                For i As Integer = 0 To .Rows.Count - 1
                    ' Lines with BASCategoryID 0 are skipped, so only tax-coded lines produce
                    ' detail rows.
                    If .Rows(i)("BASCategoryID") <> 0 Then
                        Dim typNewBASDetail As New cls_FMS_BAS_Detail
                        typNewBASDetail.BASPeriodID = typBASCalendar.ID
                        typNewBASDetail.DocID = typPromptPayment.ID
                        typNewBASDetail.BASCategoryID = CLng(.Rows(i)("BASCategoryID"))
                        typNewBASDetail.GrossAmount = CDbl(.Rows(i)("Amount"))
                        ' Net is gross minus GST. For example, Amount 110 with GSTAmount 10 gives
                        ' gross 110, net 100 and GST 10.
                        typNewBASDetail.NetAmount = CDbl(.Rows(i)("Amount") - .Rows(i)("GSTAmount"))
                        typNewBASDetail.GSTAmount = CDbl(.Rows(i)("GSTAmount"))
                        ' The document type is looked up again for every qualifying line, using
                        ' the BAS_DOCUMENT_TYPE parameter search.
                        typNewBASDetail.DocTypeID = CLng(typConnection.prmParameters.GetParamID("BAS_DOCUMENT_TYPE", ManageParameters.SearchParam_Types.NumField1, 6, ManageParameters.SearchParam_SortByTypes.ID))
                        typNewBASDetail.DocDate = typPromptPayment.PaymentDate
                        typNewBASDetail.RefCode = ""
                        typNewBASDetail.RefName = typPromptPayment.PayeeName
                        lstBAS.AddLast(typNewBASDetail)
                    End If
                Next
            End With
            If lstBAS.Count = 0 Then
                InsertBASDetail = True
                Exit Function
            End If

            For Each typBASDetail As cls_FMS_BAS_Detail In lstBAS
                ' The insert statements are joined into a single string so that every detail row
                ' is sent in the same ExecTransaction call.
                sBASSQL &= clsBASDetail.GetSQL_Insert_FMS_BAS_Detail(typBASDetail, typConnection, "")
            Next
            If sBASSQL <> "" Then InsertBASDetail = typConnection.dbcConnector.ExecTransaction(sBASSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name(), ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
