' Builds and runs the SQL for driver payments: a header row in TMS_DriverPaymtHeader, its lines in
' TMS_DriverPaymtDetail, status changes, and a PDF export. Every member is Shared and takes a
' clsConnectionVars, which supplies both the database connector and the error handler. Caught
' exceptions go to that handler, and the caller sees a False or empty-string result. Some SQL
' builders return an "EXEC LogCriticalError" call when they fail, and the insert and cancel
' routines check for that prefix before deciding what to run. Writes are joined into one string
' and passed to CompleteTransaction as a single batch.
Imports DBConnector.DBConnector
Imports DBStructure.DBStructure
Imports CommonLibrary.CommonLibrary
Imports CentralHandlerLibrary.CentralHandlerLibrary
Imports ManageParameters.ManageParameters
Imports DBStructure.cls_TMS_DriverPaymtHeader
Imports DBStructure.clsDriverPaymtHeader
Imports DBStructure.clsDriverPaymtDetail
Imports DBStructure.clsSubcontractorPaymentVar
Imports DBStructure.clsSubcontractorPaymentStatusVar

Public Class clsDriverPaymt


#Region "Fields"

    ''' <summary>
    ''' Cached single instance shared by all callers, created on the first read of SubcontractorVar.
    ''' </summary>
    Private Shared _typSubcontractorVar As clsSubcontractorVar

#End Region 'Fields

#Region "Properties"

    ''' <summary>
    ''' Creates the instance only on the first read, using the connection passed at that time; later
    ''' reads return the same object and ignore their typConnection argument.
    ''' </summary>
    Public Shared ReadOnly Property SubcontractorVar(ByVal typConnection As clsConnectionVars) As clsSubcontractorVar
        Get
            If _typSubcontractorVar Is Nothing Then
                _typSubcontractorVar = New clsSubcontractorVar(typConnection)
            End If

            Return _typSubcontractorVar
        End Get
    End Property

#End Region 'Properties

#Region "Methods"
    ''' <summary>
    ''' Binds an empty table with the same column names as the detail query, so the grid has the
    ''' right layout before any payment is loaded; returns True only if binding completed.
    ''' </summary>
    Public Shared Function InitialiseGrid(ByRef grdGrid As ICSGrid.StdGrid, _
                                        ByVal typConnection As clsConnectionVars) As Boolean

        Dim ds As DataSet

        InitialiseGrid = False
        Try

            ds = New DataSet
            ' A new DataSet has no tables, so this always adds "Table"; SetDefault then receives
            ' it by that name, and the grid uses it as table 0.
            If ds.Tables("Table") Is Nothing Then
                ds.Tables.Add("Table")
            End If
            With ds.Tables("Table").Columns
                .Add("ID", GetType(Long))
                .Add("Day", GetType(String))
                .Add("WorkingDate", GetType(Date))
                .Add("HourlyRate", GetType(Decimal))
                .Add("HoursWorked", GetType(Decimal))
                .Add("Type", GetType(String))
                .Add("LineNotes", GetType(String))
                .Add("LineTotalCost", GetType(Decimal))
                .Add("Override", GetType(Integer))
                .Add("TypeID", GetType(Long))
            End With
            Call gcmlFunction.SetDefault(ds, "Table")
            grdGrid.DataSource = New DataView(ds.Tables(0))

            InitialiseGrid = True

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Builds the detail query for one header. Day is returned as an empty string and WorkingHours
    ''' is renamed to HoursWorked, so the columns match InitialiseGrid. The LEFT JOIN keeps lines
    ''' whose TypeID has no Param row, and their Type comes back as Null.
    ''' </summary>
    Private Shared Function GetSQL_DriverPaymtDetail(ByVal lDriverPaymtHeaderID As Long, ByVal typConnection As clsConnectionVars) As String

        GetSQL_DriverPaymtDetail = ""
        Try

            GetSQL_DriverPaymtDetail = _
            " SELECT " & _
            "   SPD.ID " & _
            " , '' AS [Day] " & _
            " , SPD.[WorkingDate] " & _
            " , SPD.[HourlyRate] " & _
            " , SPD.[WorkingHours] AS [HoursWorked] " & _
            " , TP.Description AS [Type] " & _
            " , SPD.LineNotes " & _
            " , SPD.LineTotalCost " & _
            " , SPD.TypeID " & _
            " , SPD.Override " & _
            " FROM " & _
            "   [TMS_DriverPaymtDetail] AS [SPD] " & _
            "   LEFT JOIN [Param] AS [TP] ON SPD.TypeID = TP.ID "
            ' The ID is joined as a number, so header 42 gives "WHERE SPD.[DriverPaymtHeaderID] =
            ' 42".
            GetSQL_DriverPaymtDetail &= " WHERE SPD.[DriverPaymtHeaderID] = " & lDriverPaymtHeaderID

        Catch excError As Exception
            ' On failure the caller's GetDataSet runs this logging call instead of the select.
            GetSQL_DriverPaymtDetail = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        Finally
        End Try

    End Function
    Public Shared Function LoadDriverPaymtDetailToGrid(ByRef grdGrid As ICSGrid.StdGrid, _
            ByVal lDriverPaymtHeaderID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim ds As DataSet

        LoadDriverPaymtDetailToGrid = False
        Try

            ' Runs the detail query and replaces the grid's data source with a view of the first
            ' result table.
            ds = typConnection.dbcConnector.GetDataSet(GetSQL_DriverPaymtDetail(lDriverPaymtHeaderID, typConnection))
            grdGrid.DataSource = New DataView(ds.Tables(0))

            LoadDriverPaymtDetailToGrid = True

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Saves an existing payment in one batch: the header update, a delete of all its detail lines,
    ''' then an insert for every line now in .Detail. For example, a header with 3 lines gives 1
    ''' update, 1 delete and 3 inserts. Returns CompleteTransaction's result.
    ''' </summary>
    Public Shared Function UpdateDriverPaymt(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, _
                                              ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String

        UpdateDriverPaymt = False
        Try

            sSQL = ""
            With typDriverPaymtHeader
                sSQL = clsDriverPaymtHeader.GetSQL_Update_DriverPaymtHeader(typDriverPaymtHeader, _
                                        typConnection)

                ' The easiest method is to delete existing details and create all over again
                sSQL = sSQL & clsDriverPaymtDetail.GetSQL_Delete_DriverPaymtDetail(.ID, _
                                                                typConnection)

                ' .Detail must be an array; if it is empty, every existing line is deleted and
                ' none is inserted.
                For I As Integer = 0 To .Detail.Length - 1
                    ' Each line is stamped with the existing header ID before its insert is built;
                    ' the empty last argument differs from InsertDriverPaymt, which passes the SQL
                    ' variable name instead.
                    .Detail(I).DriverPaymtHeaderID = .ID
                    sSQL = sSQL & clsDriverPaymtDetail.GetSQL_Insert_DriverPaymtDetail( _
                                  .Detail(I), _
                                  typConnection, _
                                  "")
                Next I
            End With

            UpdateDriverPaymt = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        Finally
        End Try

    End Function
    Public Shared Function InsertDriverPaymt( _
                         ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, _
                         ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String

        Dim sHeaderID As String
        InsertDriverPaymt = False
        Try

            sSQL = ""
            ' The spaces around the name keep it separate from the text it is joined to.
            sHeaderID = " @HeaderID "
            sSQL = sSQL & "DECLARE " & sHeaderID & " AS BIGINT "

            Dim sHeaderSQL As String = clsDriverPaymtHeader.GetSQL_Insert_DriverPaymtHeader(typDriverPaymtHeader, typConnection)
            ' When the header cannot be built, only its logging call runs and no lines are inserted.
            If sHeaderSQL.StartsWith("EXEC LogCriticalError", StringComparison.Ordinal) Then
                typConnection.dbcConnector.ExecSQL(sHeaderSQL)
                Exit Function
            End If
            sSQL = sSQL & sHeaderSQL
            ' @@IDENTITY gives the last identity value generated in the session, so this has to
            ' come right after the header insert and before any detail insert.
            sSQL = sSQL & " SET " & sHeaderID & " = @@IDENTITY "
            With typDriverPaymtHeader

                For I As Integer = 0 To .Detail.Length - 1
                    sSQL = sSQL & clsDriverPaymtDetail.GetSQL_Insert_DriverPaymtDetail( _
                                                        typDriverPaymtHeader.Detail(I), _
                                                        typConnection, _
                                                        sHeaderID)
                Next I
            End With


            ' When the batch fails, the connector's stored exception is passed to the handler, and
            ' the function still returns False.
            If clsCommonFunctions.CompleteTransaction(typConnection, sSQL) Then
                InsertDriverPaymt = True
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                        typConnection.dbcConnector.GetErrorException, _
                                                        MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Builds, but does not run, a statement that sets both status and invoice on one header. For
    ''' example, payment 7, status 3 and invoice 12 give "SET [StatusID] = 3, [InvoiceID] = 12 WHERE
    ''' [ID] = 7". On failure it returns "" rather than a logging call.
    ''' </summary>
    Public Shared Function GetSQL_UpdateDriverPaymtStatusAndInvoiceID(ByVal lPaymentID As Long, _
                             ByVal lStatusID As Long, _
                             ByVal lInvoiceID As Long, _
                             ByVal typConnection As clsConnectionVars) As String
        GetSQL_UpdateDriverPaymtStatusAndInvoiceID = ""
        Try

            GetSQL_UpdateDriverPaymtStatusAndInvoiceID = _
" UPDATE [TMS_DriverPaymtHeader] SET [StatusID] = " & lStatusID & ", [InvoiceID] = " & lInvoiceID & " WHERE [ID] = " & lPaymentID

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Builds a statement that sets the header's status to the Cancelled parameter ID; on failure
    ''' it returns a logging call instead.
    ''' </summary>
    Public Shared Function GetSQL_CancelDriverPaymtByID(ByVal lDriverPaymtID As Long, _
                                               ByVal typConnection As clsConnectionVars) As String

        Dim typDriverPaymt As clsSubcontractorPaymentStatusVar
        Dim lStatusID As Long

        GetSQL_CancelDriverPaymtByID = ""
        Try

            typDriverPaymt = New clsSubcontractorPaymentStatusVar(typConnection)
            ' GetValue looks up the ID of the Cancelled status. Val keeps only its leading number,
            ' so a value with no leading digits becomes 0 and is written as the status.
            lStatusID = Val(clsSubcontractorPaymentStatusVar.GetValue(eSubcontractorPaymentStatus.Cancelled, _
                                                    ManageParameters.ReturnTypes.ID, typConnection))

            GetSQL_CancelDriverPaymtByID = ""
            GetSQL_CancelDriverPaymtByID = GetSQL_CancelDriverPaymtByID & " UPDATE [TMS_DriverPaymtHeader] "
            GetSQL_CancelDriverPaymtByID = GetSQL_CancelDriverPaymtByID & " SET [StatusID] = " & lStatusID
            GetSQL_CancelDriverPaymtByID = GetSQL_CancelDriverPaymtByID & " WHERE [ID] = " & lDriverPaymtID

        Catch excError As Exception
            GetSQL_CancelDriverPaymtByID = "EXEC LogCriticalError '" & Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Returns True only when the cancel statement was built and its transaction succeeded; the
    ''' logging-call path still runs but returns False.
    ''' </summary>
    Public Shared Function CancelDriverPaymt(ByVal lDriverPaymtID As Long, _
                                              ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String

        CancelDriverPaymt = False
        Try

            sSQL = ""

            sSQL = GetSQL_CancelDriverPaymtByID(lDriverPaymtID, typConnection)

            ' When the builder fails it returns a logging call: that call runs, but the payment is
            ' not cancelled.
            If sSQL.StartsWith("EXEC LogCriticalError", StringComparison.Ordinal) Then
                clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            Else
                CancelDriverPaymt = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Sends the payment ID to the "FMS_RecipientCreatedInvoice" report under the "%DriverPaymtID%"
    ''' placeholder key and returns PrintToPDF's result for the given file path.
    ''' </summary>
    Public Shared Function PrintPaymentToPDF(ByVal lPaymentID As Long, _
                                              ByVal sFilePathAndFilename As String, _
                                              ByVal typConnection As clsConnectionVars) As Boolean
        Dim hstReportParams As Hashtable
        PrintPaymentToPDF = False
        Try

            Dim printerSettings As New System.Drawing.Printing.PrinterSettings
            hstReportParams = New Hashtable
            hstReportParams("%DriverPaymtID%") = lPaymentID
            PrintPaymentToPDF = clsPrinting.PrintToPDF(sFilePathAndFilename, "FMS_RecipientCreatedInvoice", typConnection, hstReportParams)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        Finally
        End Try

    End Function
#End Region 'Methods

End Class
