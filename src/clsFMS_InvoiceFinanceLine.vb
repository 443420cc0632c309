' Maps rows of the FMS_InvoiceFinanceLine table to cls_FMS_InvoiceFinanceLine objects and builds
' the SQL text to read, insert, update and delete them. Reads pass from GetFMS_InvoiceFinanceLine
' or GetFMS_InvoiceFinanceLines to GetSQL_FMS_InvoiceFinanceLine, then through
' typConnection.dbcConnector.GetDataSet, and end in Populate_FMS_InvoiceFinanceLine. Inserts and
' updates build their statement with a GetSQL_ method and hand it to ExecSQL or ExecTransaction.
' Values are concatenated into the SQL text: strings and dates go through Str2SQL and Date2SQL,
' and numbers are inserted as they are. Failures go to chlHandler.Err_Handler, and the method then
' returns a default: an empty object, False, an empty list, or an EXEC LogCriticalError statement
' in place of the SQL.
Imports DBConnector 
Imports CentralHandlerLibrary
Imports System.Data

''' <summary>
''' Holds the finance header columns; no code in this file reads or writes it, and its Date fields
''' stay at Date.MinValue until assigned.
''' </summary>
Public Class cls_FMS_InvoiceFinanceHeader

    Public ID As Long
    Public StatusID As Long
    Public FolioNo As String
    Public Number As String
    Public SentBy As Long
    Public SentDate As Date
    Public CreatedBy As Long
    Public CreatedDate As Date
    Public LastUpdatedBy As Long
    Public LastUpdatedDate As Date

End Class
Public Class cls_FMS_InvoiceFinanceLine

    Public ID As Long
    Public HeaderID As Long
    Public InvoiceHeaderID As Long
    ''' <summary>
    ''' Starts as an empty string so Str2SQL receives a string even for a line that was never
    ''' loaded; PaymentDate has no initializer and stays at Date.MinValue.
    ''' </summary>
    Public ReleaseNo As String = ""
    Public FloorPlanID As Long
    Public PaymentDate As Date

End Class
Public Class clsInvoiceFinanceLine

    ''' <summary>
    ''' lRow picks which row of the first table to read, 0 by default; an index past the end throws
    ''' inside the Try, is reported, and the empty object is returned.
    ''' </summary>
    Public Shared Function Populate_FMS_InvoiceFinanceLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_InvoiceFinanceLine
        Dim typFMS_InvoiceFinanceLine As New cls_FMS_InvoiceFinanceLine
        Dim rowIndex As DataRow
        Try
            ' DatasetIsEmpty answers with three states: False means there are rows to read, True
            ' means there are none, and Error means the check itself failed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' Fields are copied in order, so a failure stops part way: if FloorPlanID is
                    ' NULL, CLng throws after ID, HeaderID, InvoiceHeaderID and ReleaseNo are set,
                    ' and the returned object keeps those four with FloorPlanID 0 and PaymentDate
                    ' unset.
                    rowIndex = dtsDataset.Tables(0).Rows(lRow)
                    typFMS_InvoiceFinanceLine.ID = CLng(rowIndex.Item("ID"))
                    typFMS_InvoiceFinanceLine.HeaderID = CLng(rowIndex.Item("HeaderID"))
                    typFMS_InvoiceFinanceLine.InvoiceHeaderID = CLng(rowIndex.Item("InvoiceHeaderID"))
                    ' ToString turns a NULL ReleaseNo into an empty string instead of failing,
                    ' unlike the CLng reads of the ID columns.
                    typFMS_InvoiceFinanceLine.ReleaseNo = CStr(rowIndex.Item("ReleaseNo").ToString)
                    typFMS_InvoiceFinanceLine.FloorPlanID = CLng(rowIndex.Item("FloorPlanID"))
                    ' This is the only explicit DBNull check; a NULL date leaves the field at
                    ' Date.MinValue, which Date2SQL then receives if the object is written back.
                    If Not IsDBNull(rowIndex.Item("PaymentDate")) Then typFMS_InvoiceFinanceLine.PaymentDate = CDate(rowIndex.Item("PaymentDate"))

                Case DBConnector.TrueFalseErrorType.True
                    'Let it drop through - must return an empty structure
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return (typFMS_InvoiceFinanceLine)

    End Function
    ''' <summary>
    ''' Every column except ID is rewritten from the object, so it must be fully loaded first: a
    ''' field left at its default, such as FloorPlanID 0, overwrites the stored value.
    ''' </summary>
    Public Shared Function UpdateFMS_InvoiceFinanceLine(ByVal typFMS_InvoiceFinanceLine As cls_FMS_InvoiceFinanceLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try

            Dim strSQL As String = ""
            strSQL = GetSQL_Update_FMS_InvoiceFinanceLine(typFMS_InvoiceFinanceLine, typConnection)
            ' If the builder failed, strSQL holds the EXEC LogCriticalError statement and that is
            ' what runs, so bSuccess then reflects that call rather than an update.
            bSuccess = typConnection.dbcConnector.ExecSQL(strSQL)

            If bSuccess = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bSuccess
    End Function
    ''' <summary>
    ''' bWithinTxn only chooses the connector method: False runs the statement through ExecSQL and
    ''' True passes it to ExecTransaction. The object's ID is not filled in afterwards.
    ''' </summary>
    Public Shared Function InsertFMS_InvoiceFinanceLine(ByVal typFMS_InvoiceFinanceLine As cls_FMS_InvoiceFinanceLine, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bSuccess As Boolean = False

        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_FMS_InvoiceFinanceLine(typFMS_InvoiceFinanceLine, typConnection)
            If bWithinTxn = False Then
                bSuccess = typConnection.dbcConnector.ExecSQL(strSQL)
            Else
                bSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If

            If bSuccess = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function
    Public Shared Function GetSQL_Insert_FMS_InvoiceFinanceLine(ByVal typFMS_InvoiceFinanceLine As cls_FMS_InvoiceFinanceLine, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_InvoiceFinanceLine
                strSQL = " INSERT INTO [FMS_InvoiceFinanceLine] "

                strSQL += " ( "
                ' IDs are automatically generated
                strSQL += "  [HeaderID] "
                strSQL += ", [InvoiceHeaderID] "
                strSQL += ", [ReleaseNo] "
                strSQL += ", [FloorPlanID] "
                strSQL += ", [PaymentDate] "
                strSQL += " ) "

                strSQL += " VALUES "

                strSQL += " ( "
                ' Numbers are concatenated unquoted: HeaderID 5 and InvoiceHeaderID 12 produce "5,
                ' 12" ahead of the connector-formatted ReleaseNo.
                strSQL += "  " & .HeaderID
                strSQL += ", " & .InvoiceHeaderID
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.ReleaseNo)
                strSQL += ", " & .FloorPlanID
                strSQL += ", " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                strSQL += " ) "
            End With

        Catch excError As Exception
            ' On failure the caller receives a LogCriticalError call carrying this method's name
            ' instead of the insert, and executing it runs that procedure.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function
    Public Shared Function GetSQL_Update_FMS_InvoiceFinanceLine(ByVal typFMS_InvoiceFinanceLine As cls_FMS_InvoiceFinanceLine, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typFMS_InvoiceFinanceLine
                strSQL = " UPDATE [FMS_InvoiceFinanceLine] "
                strSQL += " SET "
                ' IDs are automatically generated - cannot be updated
                strSQL += "  [HeaderID] = " & .HeaderID
                strSQL += ", [InvoiceHeaderID] = " & .InvoiceHeaderID
                strSQL += ", [ReleaseNo] = " & typConnection.dbcConnector.Str2SQL(.ReleaseNo)
                strSQL += ", [FloorPlanID] = " & .FloorPlanID
                strSQL += ", [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                ' With ID 42 the statement ends " WHERE  [ID]  = 42"; an ID that matches no row
                ' affects nothing.
                strSQL &= .ID
            End With


        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function
    Public Shared Function GetSQL_Delete_FMS_InvoiceFinanceLine(ByVal typFMS_InvoiceFinanceLine As cls_FMS_InvoiceFinanceLine, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            ' Only the statement is built; nothing in this file executes it.
            strSQL = " DELETE [FMS_InvoiceFinanceLine] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typFMS_InvoiceFinanceLine.ID ' IDs are automatically generated
        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function
    Public Shared Function GetSQL_FMS_InvoiceFinanceLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try

            strSQL = " SELECT "
            strSQL += "  [ID] "
            strSQL += ", [HeaderID] "
            strSQL += ", [InvoiceHeaderID] "
            strSQL += ", [ReleaseNo] "
            strSQL += ", [FloorPlanID] "
            strSQL += ", [PaymentDate] "
            strSQL += " FROM [FMS_InvoiceFinanceLine] "

            ' sCondition is appended with no separator, so it must start with a space, as the "
            ' WHERE ..." clauses passed in this file do; an empty condition selects every row.
            strSQL = strSQL & sCondition
        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function
    ''' <summary>
    ''' A Long argument selects this overload and a String selects the one below; both end in the
    ''' same single-row read.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceFinanceLine(ByVal lFMS_InvoiceFinanceLineID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceFinanceLine
        Dim typFMS_InvoiceFinanceLine As New cls_FMS_InvoiceFinanceLine

        Try
            typFMS_InvoiceFinanceLine = GetFMS_InvoiceFinanceLine(" WHERE [ID] = " & lFMS_InvoiceFinanceLineID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typFMS_InvoiceFinanceLine
    End Function
    Public Shared Function GetFMS_InvoiceFinanceLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_InvoiceFinanceLine
        Dim typFMS_InvoiceFinanceLine As New cls_FMS_InvoiceFinanceLine

        Try
            Dim strSQL As String = ""
            ' Only row 0 is read, so when the clause matches several lines the rest are ignored,
            ' and which one comes first is up to the database because no ORDER BY is added.
            strSQL = GetSQL_FMS_InvoiceFinanceLine(typConnection, sSearchClause)
            typFMS_InvoiceFinanceLine = Populate_FMS_InvoiceFinanceLine(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typFMS_InvoiceFinanceLine
    End Function

    ''' <summary>
    ''' Returns one object per row with this HeaderID; zero rows give an empty list because the loop
    ''' runs from 0 to -1.
    ''' </summary>
    Public Shared Function GetFMS_InvoiceFinanceLines(ByVal lInvoiceFinanceHeaderID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_FMS_InvoiceFinanceLine)
        Dim oTempList As List(Of cls_FMS_InvoiceFinanceLine) = New List(Of cls_FMS_InvoiceFinanceLine) 'Used in case of exception

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_FMS_InvoiceFinanceLine(typConnection, " WHERE [HeaderID] = " & lInvoiceFinanceHeaderID)
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Dim typFMS_InvoiceFinanceLines As List(Of cls_FMS_InvoiceFinanceLine) = New List(Of cls_FMS_InvoiceFinanceLine)
            ' Each Populate call re-checks DatasetIsEmpty on the whole set and catches its own
            ' errors, so a bad row yields a partly filled entry instead of ending the loop.
            For i As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                typFMS_InvoiceFinanceLines.Add(Populate_FMS_InvoiceFinanceLine(dsData, typConnection, i))
            Next
            Return typFMS_InvoiceFinanceLines

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        ' An exception above, such as a result without tables, discards anything built so far and
        ' returns this separate empty list.
        Return oTempList

    End Function

End Class
