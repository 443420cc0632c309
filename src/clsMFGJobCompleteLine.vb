' Maps MFG_JobCompleteLine rows to cls_MFG_JobCompleteLine objects and builds the SQL text to
' select, insert, update and delete them. Reads flow from GetMFG_JobCompleteLine or
' GetMFG_JobCompleteLines, through GetSQL_MFG_JobCompleteLine for the joined SELECT and the
' connector's GetDataSet, to Populate_MFG_JobCompleteLine, which maps one row.
' PopulateCompleteLines uses that path to fill a job's CompletionLines array with one object per
' completion line of the job. The insert, update and delete builders only return strings, and the
' caller runs them. Each method except the constructor catches its own exceptions and reports them
' through the shared handler instead of throwing.
Imports DBConnector

Public Class clsMFGJobCompleteLine

#Region " General Code "
    Private _chlHandler As CentralHandlerLibrary.Handler
    Private _dbcConnector As DBConnector.iDatabaseInterface
    Private _prmParam As New ManageParameters.clsManageParameters
    Private _mlpProcessor As Multilingual.Processor
    Private _typConnectionVars As clsConnectionVars

    ''' <summary>
    ''' Takes the handler, connector, parameters and language processor from the connection vars.
    ''' The handler serves for error reporting and the current language, and the connector serves
    ''' for formatting values and running queries.
    ''' </summary>
    Sub New(typConnection As clsConnectionVars)
        _typConnectionVars = typConnection
        _chlHandler = typConnection.chlHandler
        _dbcConnector = typConnection.dbcConnector
        _prmParam = typConnection.prmParameters
        _mlpProcessor = typConnection.mlpProcessor
    End Sub

#End Region

#Region " CRUD Code "
    ''' <summary>
    ''' Reads row lRow of the first table into a new object; the default of 0 means the first row.
    ''' </summary>
    Public Function Populate_MFG_JobCompleteLine(dtsDataset As DataSet, Optional lRow As Long = 0) As cls_MFG_JobCompleteLine
        Dim typMFG_JobCompleteLine As New cls_MFG_JobCompleteLine
        Dim dtrDataRow As DataRow

        Try
            ' Only the Error and False (rows present) results are handled. Any other result skips
            ' both cases, so the untouched default object is returned.
            Select Case _dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    ' DatasetIsEmpty signals failure by its return value rather than by throwing,
                    ' so the connector's last stored exception is the one reported.
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    dtrDataRow = dtsDataset.Tables(0).Rows(lRow)
                    typMFG_JobCompleteLine.ID = dtrDataRow.Item("ID")
                    ' Only the three date columns are checked for DBNull, and they keep their
                    ' defaults when null. SerialBatch and Comment use ToString, which turns DBNull
                    ' into an empty string. A null in any other column makes its assignment throw,
                    ' and the catch then returns the partly filled object.
                    If Not IsDBNull(dtrDataRow.Item("CompleteDate")) Then typMFG_JobCompleteLine.CompleteDate = dtrDataRow.Item("CompleteDate")
                    typMFG_JobCompleteLine.WarehouseID = dtrDataRow.Item("WarehouseID")
                    typMFG_JobCompleteLine.Quantity = dtrDataRow.Item("Quantity")
                    typMFG_JobCompleteLine.SerialBatch = dtrDataRow.Item("SerialBatch").ToString
                    If Not IsDBNull(dtrDataRow.Item("UseByDate")) Then typMFG_JobCompleteLine.UseByDate = dtrDataRow.Item("UseByDate")
                    typMFG_JobCompleteLine.BinLocationID = dtrDataRow.Item("BinLocationID")
                    typMFG_JobCompleteLine.Comment = dtrDataRow.Item("Comment").ToString
                    typMFG_JobCompleteLine.UserID = dtrDataRow.Item("UserID")
                    typMFG_JobCompleteLine.EmployeeID = dtrDataRow.Item("EmployeeID")
                    If Not IsDBNull(dtrDataRow.Item("EnteredDate")) Then typMFG_JobCompleteLine.EnteredDate = dtrDataRow.Item("EnteredDate")
                    typMFG_JobCompleteLine.JobID = dtrDataRow.Item("JobID")

                    dtrDataRow = Nothing
            End Select

        Catch ex As Exception
            ' Exceptions are reported under this method's name and do not propagate. The same
            ' pattern in each method below means a failure returns whatever was built or assigned
            ' so far.
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_JobCompleteLine
    End Function

    Function GetSQL_Insert_MFG_JobCompleteLine(typMFG_JobCompleteLine As cls_MFG_JobCompleteLine) As String
        Dim insSQL As String = ""

        Try
            ' The column list and the VALUES list are matched by position, so both must keep the
            ' same order. ID is not written.
            With typMFG_JobCompleteLine
                insSQL = " INSERT INTO [MFG_JobCompleteLine] "
                insSQL &= " ( "
                insSQL &= "  [CompleteDate] "
                insSQL &= ", [WarehouseID] "
                insSQL &= ", [Quantity] "
                insSQL &= ", [SerialBatch] "
                insSQL &= ", [UseByDate] "
                insSQL &= ", [BinLocationID] "
                insSQL &= ", [Comment] "
                insSQL &= ", [UserID] "
                insSQL &= ", [EmployeeID] "
                insSQL &= ", [EnteredDate] "
                insSQL &= ", [JobID] "
                insSQL &= " ) "
                insSQL &= " VALUES "
                insSQL &= " ( "
                ' Dates and strings are rendered through the connector's Date2SQL and Str2SQL,
                ' while the ID columns are concatenated as plain numbers.
                insSQL &= "  " & _dbcConnector.Date2SQL(.CompleteDate)
                insSQL &= ", " & .WarehouseID
                ' Invariant culture keeps a dot as the decimal separator, so 12.5 is written as
                ' 12.5. A comma-culture form, 12,5, would be read as two separate values in the
                ' list.
                insSQL &= ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                insSQL &= ", " & _dbcConnector.Str2SQL(.SerialBatch)
                insSQL &= ", " & _dbcConnector.Date2SQL(.UseByDate)
                insSQL &= ", " & .BinLocationID
                insSQL &= ", " & _dbcConnector.Str2SQL(.Comment)
                insSQL &= ", " & .UserID
                insSQL &= ", " & .EmployeeID
                insSQL &= ", " & _dbcConnector.Date2SQL(.EnteredDate)
                insSQL &= ", " & .JobID
                insSQL &= " ) "

            End With

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return insSQL
    End Function

    Function GetSQL_Update_MFG_JobCompleteLine(typMFG_JobCompleteLine As cls_MFG_JobCompleteLine) As String
        Dim updSQL As String = ""

        Try
            With typMFG_JobCompleteLine
                ' Writes every column the insert writes and matches on the object's ID, so the
                ' object must carry the ID read back by Populate_MFG_JobCompleteLine.
                updSQL = " UPDATE [MFG_JobCompleteLine] "
                updSQL &= " SET "
                updSQL &= "  [CompleteDate] = " & _dbcConnector.Date2SQL(.CompleteDate)
                updSQL &= ", [WarehouseID] = " & .WarehouseID
                updSQL &= ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                updSQL &= ", [SerialBatch] = " & _dbcConnector.Str2SQL(.SerialBatch)
                updSQL &= ", [UseByDate] = " & _dbcConnector.Date2SQL(.UseByDate)
                updSQL &= ", [BinLocationID] = " & .BinLocationID
                updSQL &= ", [Comment] = " & _dbcConnector.Str2SQL(.Comment)
                updSQL &= ", [UserID] = " & .UserID
                updSQL &= ", [EmployeeID] = " & .EmployeeID
                updSQL &= ", [EnteredDate] = " & _dbcConnector.Date2SQL(.EnteredDate)
                updSQL &= ", [JobID] = " & .JobID
                updSQL &= " WHERE "
                updSQL &= " [ID] "
                updSQL &= " = "
                updSQL &= .ID

            End With

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return updSQL
    End Function

    Function GetSQL_Delete_MFG_JobCompleteLine(typMFG_JobCompleteLine As cls_MFG_JobCompleteLine) As String
        Dim delSQL As String = ""

        Try
            ' Only the passed object's ID is used, and its other fields are ignored.
            delSQL = " DELETE [MFG_JobCompleteLine] "
            delSQL &= " WHERE "
            delSQL &= " [ID] = " & typMFG_JobCompleteLine.ID

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return delSQL
    End Function

#End Region

#Region " Get SQL Functions "

    ''' <summary>
    ''' Builds the SELECT with all table columns plus display columns: localized warehouse, bin
    ''' location and employee values from GetSQL_MLField, and the user's name as UserDesc.
    ''' sCondition is appended verbatim after the joins, so it must begin with WHERE, or be empty to
    ''' return all rows, and it may add ORDER BY.
    ''' </summary>
    Function GetSQL_MFG_JobCompleteLine(Optional sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [MFG_JobCompleteLine].[ID] "
            sSQL &= ", [MFG_JobCompleteLine].[CompleteDate] "
            sSQL &= ", [MFG_JobCompleteLine].[WarehouseID] "
            sSQL &= ", [MFG_JobCompleteLine].[Quantity] "
            sSQL &= ", [MFG_JobCompleteLine].[SerialBatch] "
            sSQL &= ", [MFG_JobCompleteLine].[UseByDate] "
            sSQL &= ", [MFG_JobCompleteLine].[BinLocationID] "
            sSQL &= ", [MFG_JobCompleteLine].[Comment] "
            sSQL &= ", [MFG_JobCompleteLine].[UserID] "
            sSQL &= ", [MFG_JobCompleteLine].[EmployeeID] "
            sSQL &= ", [MFG_JobCompleteLine].[EnteredDate] "
            sSQL &= ", [MFG_JobCompleteLine].[JobID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "WMS_Warehouse", "WMS_Warehouse_ML", "WarehouseCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            sSQL &= ", [User].[Name] AS UserDesc "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "EmployeeNo", "Employee", "Employee_ML", "EmployeeNo")
            sSQL &= " FROM [MFG_JobCompleteLine] "
            ' LEFT JOINs keep a line even when its warehouse, bin, employee or user row is
            ' missing; the matching display columns are then null.
            sSQL &= " LEFT JOIN WMS_Warehouse ON WMS_Warehouse.ID = MFG_JobCompleteLine.WarehouseID "
            sSQL &= " LEFT JOIN WMS_Warehouse_ML ON (WMS_Warehouse_ML.WMS_WarehouseID = WMS_Warehouse.ID "
            ' Each _ML join is limited to the handler's current language inside its ON clause
            ' rather than in WHERE, so a record with no translation still returns its line.
            sSQL &= " AND WMS_Warehouse_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = MFG_JobCompleteLine.BinLocationID "
            sSQL &= " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
            sSQL &= " AND WMS_BinLocation_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= " LEFT JOIN Employee ON Employee.ID = MFG_JobCompleteLine.EmployeeID "
            sSQL &= " LEFT JOIN Employee_ML ON (Employee_ML.EmployeeID = Employee.ID "
            sSQL &= " AND Employee_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= " LEFT JOIN [User] ON [User].[ID] = [MFG_JobCompleteLine].[UserID] "
            ' Conditions should use table-qualified names such as [MFG_JobCompleteLine].[ID],
            ' because several joined tables have an ID column.
            sSQL &= sCondition

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region " Get Functions "
    ''' <summary>
    ''' Wraps the ID in a WHERE clause and calls the string overload. It returns the matching row,
    ''' or a default object if none matches.
    ''' </summary>
    Public Function GetMFG_JobCompleteLine(ByVal lMFG_JobCompleteLineID As Long) As cls_MFG_JobCompleteLine
        Dim typMFG_JobCompleteLine As New cls_MFG_JobCompleteLine

        Try
            typMFG_JobCompleteLine = GetMFG_JobCompleteLine(" WHERE [MFG_JobCompleteLine].[ID] = " & lMFG_JobCompleteLineID)

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_JobCompleteLine
    End Function

    ''' <summary>
    ''' Runs the select with the given clause but maps only the first row, so further matches are
    ''' ignored.
    ''' </summary>
    Public Function GetMFG_JobCompleteLine(sSearchClause As String) As cls_MFG_JobCompleteLine
        Dim typMFG_JobCompleteLine As New cls_MFG_JobCompleteLine

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            sSQL = GetSQL_MFG_JobCompleteLine(sSearchClause)
            dtsDataset = _dbcConnector.GetDataSet(sSQL)

            typMFG_JobCompleteLine = Populate_MFG_JobCompleteLine(dtsDataset)

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_JobCompleteLine
    End Function

    ''' <summary>
    ''' Returns the raw dataset holding all completion lines of one job. After a connector error the
    ''' dataset is reported and still returned; otherwise gcmlFunction.SetDefault is applied to it
    ''' first.
    ''' </summary>
    Public Function GetMFG_JobCompleteLines(ByVal lJobID As Long) As DataSet
        Dim dtsDataset As New DataSet

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_MFG_JobCompleteLine("WHERE MFG_JobCompleteLine.JobID = " & lJobID)
            dtsDataset = _dbcConnector.GetDataSet(sSQL)

            If _dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsDataset, "")
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsDataset
    End Function

#End Region

#Region " Populate Functions "

    ''' <summary>
    ''' Replaces the job's CompletionLines array with one object per line, in query order. A
    ''' connector error leaves a zero-element array, since ReDim to -1 gives zero elements. With
    ''' three rows the array gets upper bound 2 and indices 0 to 2 are filled.
    ''' </summary>
    Public Sub PopulateCompleteLines(typMFGJob As cls_MFG_Job)
        Dim dtsDataset As DataSet
        Dim typMFG_JobCompleteLine As cls_MFG_JobCompleteLine

        Try
            dtsDataset = GetMFG_JobCompleteLines(typMFGJob.ID)

            If _dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                ReDim typMFGJob.CompletionLines(-1)
            Else
                ReDim typMFGJob.CompletionLines(dtsDataset.Tables(0).Rows.Count - 1)

                For i As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                    ' Populate_MFG_JobCompleteLine re-checks the dataset on each call before
                    ' reading row i.
                    typMFG_JobCompleteLine = Populate_MFG_JobCompleteLine(dtsDataset, i)

                    typMFGJob.CompletionLines(i) = typMFG_JobCompleteLine
                Next
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
