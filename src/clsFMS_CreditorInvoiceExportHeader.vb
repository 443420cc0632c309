''' <summary>
''' Reads, inserts, updates and deletes rows of the FMS_CreditorInvoiceExportHeader table by
''' building SQL text and passing it to the connection's dbcConnector, mapping rows to and from
''' cls_FMS_CreditorInvoiceExportHeader. The GetSQL_ builders only produce strings: InsertFMS_ and
''' UpdateFMS_ execute them, and GetFMS_ runs the SELECT builder and hands the resulting DataSet to
''' Populate_. Each method catches its own exceptions and reports them through
''' chlHandler.Err_Handler instead of throwing, returning an empty string, False or a default
''' object.
''' </summary>
Public Class clsFMS_CreditorInvoiceExportHeader
    
    ''' <summary>
    ''' Asks the shared number generator for the next value under the key EXPORT_INVBATCHNO, passing
    ''' blanks, zero and False for the other arguments; on an exception the error is reported and
    ''' the empty string is returned.
    ''' </summary>
    Friend Shared Function GetExportInvBatchNo(ByVal typConnection As clsConnectionVars) As String

        'LIVE DB USe the real no generator
        Dim sReturnVal As String = ""
        Try

            sReturnVal = clsCommonFunctions.GenerateNumber("EXPORT_INVBATCHNO", typConnection, "", "", False, "", 0, False)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnVal

    End Function

    ''' <summary>
    ''' Copies one row of the first table into a new object, with lRow defaulting to the first row.
    ''' If the dataset has no rows the object keeps its defaults (ID 0, Export_Number empty), and on
    ''' a connector error the error is reported and that default object is returned.
    ''' </summary>
    Friend Shared Function Populate_FMS_CreditorInvoiceExportHeader(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_CreditorInvoiceExportHeader
        Dim RtnVal As New cls_FMS_CreditorInvoiceExportHeader
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow is narrowed with CInt, so it must fit in an Integer and be below the
                    ' row count, or the exception is caught below and the default object comes
                    ' back.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        RtnVal.ID = CLng(.Item("ID"))
                        RtnVal.Export_Number = .Item("Export_Number").ToString()
                        RtnVal.Invoice_Type = CLng(.Item("Invoice_Type"))
                        RtnVal.Export_TypeID = CLng(.Item("Export_TypeID"))
                        ' Only CreatedDate is checked for DBNull; a null in ID, Invoice_Type,
                        ' Export_TypeID or CreatedByID makes CLng throw, leaving the fields copied
                        ' so far set and reporting the error.
                        If Not IsDBNull(.Item("CreatedDate")) Then RtnVal.CreatedDate = CDate(.Item("CreatedDate"))
                        RtnVal.CreatedByID = CLng(.Item("CreatedByID"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return RtnVal
    End Function

    ''' <summary>
    ''' Builds the UPDATE through GetSQL_Update_ and runs it; a False from ExecSQL is reported with
    ''' the connector's last exception and passed back to the caller.
    ''' </summary>
    Friend Shared Function UpdateFMS_CreditorInvoiceExportHeader(ByVal typFMS_CreditorInvoiceExportHeader As cls_FMS_CreditorInvoiceExportHeader, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRtnVal As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_CreditorInvoiceExportHeader(typFMS_CreditorInvoiceExportHeader, typConnection)
            bRtnVal = typConnection.dbcConnector.ExecSQL(sSQL)
            If bRtnVal = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRtnVal
    End Function

    ''' <summary>
    ''' Same pattern as the update, using the INSERT builder, which calls the number generator each
    ''' time it builds.
    ''' </summary>
    Friend Shared Function InsertFMS_CreditorInvoiceExportHeader(ByVal typFMS_CreditorInvoiceExportHeader As cls_FMS_CreditorInvoiceExportHeader, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRtnVal As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_CreditorInvoiceExportHeader(typFMS_CreditorInvoiceExportHeader, typConnection)
            bRtnVal = typConnection.dbcConnector.ExecSQL(sSQL)
            If bRtnVal = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bRtnVal
    End Function

    ''' <summary>
    ''' Produces a two-statement batch: a variable holding the generated export number, then an
    ''' INSERT that uses it. Export_Number, ID and CreatedDate on the passed object are not used
    ''' here.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_CreditorInvoiceExportHeader(ByVal typFMS_CreditorInvoiceExportHeader As cls_FMS_CreditorInvoiceExportHeader, ByVal typConnection As clsConnectionVars) As String
        Dim sRtn As String = ""
        Try
            sRtn &= " DECLARE @EXPORT_NUMBER AS NVARCHAR(50) "
            ' Whatever GetExportInvBatchNo returns is placed verbatim inside the parentheses as
            ' SQL text.
            sRtn &= " SET @EXPORT_NUMBER = (" & GetExportInvBatchNo(typConnection) & ") " & vbNewLine

            With typFMS_CreditorInvoiceExportHeader
                sRtn &= " INSERT INTO [FMS_CreditorInvoiceExportHeader] "
                sRtn &= " ( "
                sRtn &= "  [Export_Number] "
                sRtn &= ", [Invoice_Type] "
                sRtn &= ", [Export_TypeID] "
                sRtn &= ", [CreatedByID] "
                sRtn &= " ) "
                sRtn &= " VALUES "
                sRtn &= " ( "
                sRtn &= "  @EXPORT_NUMBER"
                ' Long values are concatenated directly; e.g. Invoice_Type 3, Export_TypeID 7 and
                ' CreatedByID 12 give VALUES (  @EXPORT_NUMBER, 3, 7, 12 ).
                sRtn &= ", " & .Invoice_Type
                sRtn &= ", " & .Export_TypeID
                sRtn &= ", " & .CreatedByID
                sRtn &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives a call to LogCriticalError naming this method instead
            ' of a partial statement, so the text it executes is still a whole command.
            sRtn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRtn
    End Function

    ''' <summary>
    ''' Writes every column except ID back to the row whose ID matches the object's ID; an empty
    ''' Export_Number is reported and an empty string is returned instead of SQL.
    ''' </summary>
    Friend Shared Function GetSQL_Update_FMS_CreditorInvoiceExportHeader(ByVal typFMS_CreditorInvoiceExportHeader As cls_FMS_CreditorInvoiceExportHeader, ByVal typConnection As clsConnectionVars) As String
        Dim sRtn As String = ""
        Try
            With typFMS_CreditorInvoiceExportHeader
                If .Export_Number = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Export_Number] cannot be empty.", MsgBoxStyle.Critical)
                    Return sRtn
                End If
                sRtn = " UPDATE [FMS_CreditorInvoiceExportHeader] "
                sRtn &= " SET "
                ' Text and date values go through the connector's Str2SQL and Date2SQL formatters,
                ' while the Long fields are appended as plain numbers.
                sRtn &= "  [Export_Number] = " & typConnection.dbcConnector.Str2SQL(.Export_Number)
                sRtn &= ", [Invoice_Type] = " & .Invoice_Type
                sRtn &= ", [Export_TypeID] = " & .Export_TypeID
                sRtn &= ", [CreatedDate] = " & typConnection.dbcConnector.Date2SQL(.CreatedDate)
                sRtn &= ", [CreatedByID] = " & .CreatedByID
                sRtn &= " WHERE "
                sRtn &= " [ID] "
                sRtn &= " = "
                sRtn &= .ID
            End With
        Catch ex As Exception
            sRtn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRtn
    End Function

    ''' <summary>
    ''' Builds a DELETE keyed only by the object's ID; no other field is consulted, and nothing here
    ''' executes it.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_FMS_CreditorInvoiceExportHeader(ByVal typFMS_CreditorInvoiceExportHeader As cls_FMS_CreditorInvoiceExportHeader, ByVal typConnection As clsConnectionVars) As String
        Dim sRtn As String = ""
        Try
            sRtn = " DELETE [FMS_CreditorInvoiceExportHeader] "

            sRtn &= " WHERE "
            sRtn &= " [ID] = " & typFMS_CreditorInvoiceExportHeader.ID
        Catch ex As Exception
            sRtn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRtn
    End Function

    ''' <summary>
    ''' sCondition is appended right after the FROM clause unchanged, so it must begin with a space
    ''' and a clause such as WHERE; the empty default selects every row.
    ''' </summary>
    Friend Shared Function GetSQL_FMS_CreditorInvoiceExportHeader(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sRtn As String = ""
        Try
            sRtn = " SELECT "
            sRtn &= "  [ID] "
            sRtn &= ", [Export_Number] "
            sRtn &= ", [Invoice_Type] "
            sRtn &= ", [Export_TypeID] "
            sRtn &= ", [CreatedDate] "
            sRtn &= ", [CreatedByID] "
            sRtn &= " FROM [FMS_CreditorInvoiceExportHeader] "
            sRtn &= sCondition
        Catch ex As Exception
            sRtn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRtn
    End Function

    ''' <summary>
    ''' Formats the ID into a WHERE clause and delegates to the string overload; for ID 42 the
    ''' condition is " WHERE [ID] = 42". A new empty object is returned if anything throws.
    ''' </summary>
    Public Shared Function GetFMS_CreditorInvoiceExportHeader(ByVal lFMS_CreditorInvoiceExportHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoiceExportHeader
        GetFMS_CreditorInvoiceExportHeader = New cls_FMS_CreditorInvoiceExportHeader
        Try
            GetFMS_CreditorInvoiceExportHeader = GetFMS_CreditorInvoiceExportHeader(" WHERE [ID] = " & lFMS_CreditorInvoiceExportHeaderID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only row 0, so extra matching rows are
    ''' ignored and no match yields the default object.
    ''' </summary>
    Friend Shared Function GetFMS_CreditorInvoiceExportHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_CreditorInvoiceExportHeader
        GetFMS_CreditorInvoiceExportHeader = New cls_FMS_CreditorInvoiceExportHeader
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_CreditorInvoiceExportHeader(typConnection, sSearchClause)
            Return Populate_FMS_CreditorInvoiceExportHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
