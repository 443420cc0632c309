' Reads and writes fleet odometer records in the TMS_Odometer table and keeps a matching odometer
' reading for each install and each retirement. Retrieval builds a SELECT with
' GetSQL_TMS_Odometer, fetches a dataset and maps its first row through Populate_TMS_Odometer.
' SaveTMS_Odometer runs in one transaction: it writes the odometer row and then a reading through
' clsOdometerReading. When a replacement kilometre value is given, it retires the current odometer
' and inserts a new one whose offset carries actual distance forward. The two shared reading-type
' IDs are filled by SaveTMS_Odometer and read by GetOdoReading. Errors go to the connection's
' handler instead of being thrown.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports CommonLibrary
Imports DBConnector
Imports Basic_Collection_Functions
Imports ManageParameters

Public Class clsOdometer

    ''' <summary>
    ''' Parameter ID of the install reading type, shared by all callers. Zero means it has not been
    ''' looked up yet; SaveTMS_Odometer fills it together with the retire type before any reading is
    ''' built.
    ''' </summary>
    Private Shared _lOdomReadingType_Install As Long
    Private Shared _lOdomReadingType_Retire As Long

#Region "Populate Routines"

    ''' <summary>
    ''' Copies row lRow (the first row by default) of the first table into a new object. When the
    ''' dataset is empty no field is set, so callers such as GetOffset treat an ID of 0 as "not
    ''' found".
    ''' </summary>
    Public Shared Function Populate_TMS_Odometer(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_Odometer
        Dim typTMS_Odometer As New cls_TMS_Odometer
        Try

            ' DatasetIsEmpty is three-state: Error is reported, False means rows exist, and True
            ' (empty) has no branch, so the unfilled object is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.[False]
                    Dim drwRow As System.Data.DataRow = dtsDataset.Tables(0).Rows(lRow)

                    typTMS_Odometer.ID = drwRow.Item("ID")
                    typTMS_Odometer.FleetID = drwRow.Item("FleetID")
                    ' Only the two date columns are checked for DBNull and keep the object's
                    ' default when NULL. The numeric columns are assigned directly, so a NULL
                    ' there raises and is reported by the Catch.
                    If Not IsDBNull(drwRow.Item("InstallDate")) Then typTMS_Odometer.InstallDate = drwRow.Item("InstallDate")
                    typTMS_Odometer.InstallOdomKms = drwRow.Item("InstallOdomKms")
                    typTMS_Odometer.Offset = drwRow.Item("Offset")
                    If Not IsDBNull(drwRow.Item("RetiredDate")) Then typTMS_Odometer.RetiredDate = drwRow.Item("RetiredDate")
                    typTMS_Odometer.RetireOdomKms = drwRow.Item("RetireOdomKms")

                    drwRow = Nothing
            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typTMS_Odometer
    End Function '(dtsDataset As System.Data.DataSet) As cls_TMS_Odometer

#End Region

#Region "Saving Routines"


    ''' <summary>
    ''' An ID above zero means an existing odometer. Its row is updated, a retirement reading is
    ''' written, and if _NewOdomKms is zero or more a replacement odometer and its install reading
    ''' are inserted. Otherwise the odometer is inserted with an install reading. Returns True only
    ''' when every step and the commit succeed.
    ''' </summary>
    Public Shared Function SaveTMS_Odometer(ByVal typTMS_Odometer As cls_TMS_Odometer, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The lookup runs once per process, keyed on the install ID only. Both searches match
            ' NumField1 values 11 and 12 under ODOMETER_READ_TYPE.
            If _lOdomReadingType_Install = 0 Then

                _lOdomReadingType_Install = typConnection.prmParameters.GetParamID("ODOMETER_READ_TYPE", _
                                                                                   ManageParameters.SearchParam_Types.NumField1, 11, _
                                                                                   ManageParameters.SearchParam_SortByTypes.Code)
                _lOdomReadingType_Retire = typConnection.prmParameters.GetParamID("ODOMETER_READ_TYPE", _
                                                                                   ManageParameters.SearchParam_Types.NumField1, 12, _
                                                                                   ManageParameters.SearchParam_SortByTypes.Code)
            End If

            ' bResult chains the steps, so each database call runs only if all earlier ones
            ' succeeded. The in-memory builders (GetOdoReading, GetNewOdometer) still run after a
            ' failure, but nothing further is written.
            bResult = typConnection.dbcConnector.BeginTransaction
            If typTMS_Odometer.ID > 0 Then
                sSQL = GetSQL_Update_TMS_Odometer(typTMS_Odometer, typConnection)

                If bResult = True Then bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                'Create Retirement
                Dim typOdomRead As cls_TMS_OdometerReading = GetOdoReading(typTMS_Odometer, eOdomReadingType.OdometerRetire, typConnection)
                ' The retirement reading uses the RetiredDate and RetireOdomKms just written by
                ' the update, and references the existing row's ID.
                If bResult = True Then bResult = clsOdometerReading.InsertTMS_OdometerReading(typOdomRead, typConnection, True, False)

                ' A negative _NewOdomKms means retire only. Zero counts as a new odometer
                ' installed at 0 km.
                If typTMS_Odometer._NewOdomKms >= 0 Then
                    'Create New Install
                    Dim typNewOdom As cls_TMS_Odometer = GetNewOdometer(typTMS_Odometer, typConnection)
                    sSQL = GetSQL_Insert_TMS_Odometer(typNewOdom, typConnection)

                    If bResult = True Then bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    ' Identity is read straight after the insert on the same transaction, before
                    ' another statement runs, so it is the new odometer's ID.
                    If bResult = True Then typNewOdom.ID = typConnection.dbcConnector.Identity
                    ' After a replacement, the caller's object carries the new odometer's ID while
                    ' its other fields still describe the retired one.
                    If bResult = True Then typTMS_Odometer.ID = typNewOdom.ID
                    ' Built after the ID is set so that the install reading's ReferenceID points
                    ' at the new row.
                    typOdomRead = GetOdoReading(typNewOdom, eOdomReadingType.OdometerInstall, typConnection)
                    If bResult = True Then bResult = clsOdometerReading.InsertTMS_OdometerReading(typOdomRead, typConnection, True, False)
                End If

            Else
                sSQL = GetSQL_Insert_TMS_Odometer(typTMS_Odometer, typConnection)

                If bResult = True Then bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' The ID must be set before GetOdoReading, because the reading's ReferenceID is
                ' copied from it.
                If bResult = True Then typTMS_Odometer.ID = typConnection.dbcConnector.Identity
                Dim typOdomRead As cls_TMS_OdometerReading = GetOdoReading(typTMS_Odometer, eOdomReadingType.OdometerInstall, typConnection)
                If bResult = True Then bResult = clsOdometerReading.InsertTMS_OdometerReading(typOdomRead, typConnection, True, False)
            End If

            ' The commit is attempted only if every step succeeded. A failed step or a failed
            ' commit leads to rollback and the connector's last error is reported.
            If bResult = True Then bResult = typConnection.dbcConnector.CommitTransaction
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

#End Region

#Region "SQL Statement Generators"

    ''' <summary>
    ''' ID is left out of the column list so the database assigns it. Values are concatenated as
    ''' literals, with dates formatted by Date2SQL. A non-empty sFleetIDSQL is inserted verbatim in
    ''' place of the FleetID number, so it must be valid SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Odometer(ByVal typTMS_Odometer As cls_TMS_Odometer, ByVal typConnection As clsConnectionVars, _
                                                      Optional ByVal sFleetIDSQL As String = "") As String
        Dim sSQL As String = ""
        Try
            With typTMS_Odometer
                sSQL = " INSERT INTO [TMS_Odometer] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [FleetID] "
                sSQL = sSQL & ", [InstallDate] "
                sSQL = sSQL & ", [InstallOdomKms] "
                sSQL = sSQL & ", [Offset] "
                sSQL = sSQL & ", [RetiredDate] "
                sSQL = sSQL & ", [RetireOdomKms] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                If sFleetIDSQL.Length > 0 Then
                    sSQL = sSQL & " " & sFleetIDSQL
                Else
                    sSQL = sSQL & "  " & .FleetID
                End If
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.InstallDate)
                sSQL = sSQL & ", " & .InstallOdomKms
                sSQL = sSQL & ", " & .Offset
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.RetiredDate)
                sSQL = sSQL & ", " & .RetireOdomKms
                sSQL = sSQL & " ) "
            End With


        Catch excError As Exception
            ' On failure a statement that executes LogCriticalError with this method's name is
            ' returned in place of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Writes all six data columns for the row whose ID matches. The ID itself is never changed.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Odometer(ByVal typTMS_Odometer As cls_TMS_Odometer, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typTMS_Odometer

                sSQL = " UPDATE [TMS_Odometer] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & " [FleetID] = " & .FleetID & ", "
                sSQL = sSQL & " [InstallDate] = " & typConnection.dbcConnector.Date2SQL(.InstallDate) & ", "
                sSQL = sSQL & " [InstallOdomKms] = " & .InstallOdomKms & ", "
                sSQL = sSQL & " [Offset] = " & .Offset & ", "
                sSQL = sSQL & " [RetiredDate] = " & typConnection.dbcConnector.Date2SQL(.RetiredDate) & ", "
                sSQL = sSQL & " [RetireOdomKms] = " & .RetireOdomKms & " "
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function


#End Region

#Region "Database Retrieval Routines"


    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must bring its own leading space, WHERE
    ''' and ORDER BY. TOP 1 together with an ORDER BY picks the first row in that order.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Odometer(ByVal sCondition As String, ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal bReturnOne As Boolean = False) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            If bReturnOne = True Then sSQL = sSQL & " TOP 1 "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [FleetID] "
            sSQL = sSQL & ", [InstallDate] "
            sSQL = sSQL & ", [InstallOdomKms] "
            sSQL = sSQL & ", [Offset] "
            sSQL = sSQL & ", [RetiredDate] "
            sSQL = sSQL & ", [RetireOdomKms] "
            sSQL = sSQL & " FROM [TMS_Odometer] "
            sSQL = sSQL & sCondition

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' A Long argument selects this overload. It only builds an ID clause for the string overload.
    ''' </summary>
    Public Shared Function GetTMS_Odometer(ByVal lTMS_OdometerID As Long, _
                                     ByVal typConnection As clsConnectionVars) As cls_TMS_Odometer

        Dim typTMS_Odometer As New cls_TMS_Odometer
        Try
            typTMS_Odometer = GetTMS_Odometer(" WHERE [ID] = " & lTMS_OdometerID, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typTMS_Odometer
    End Function

    ''' <summary>
    ''' No TOP is used, but Populate_TMS_Odometer reads only row 0. A clause matching several rows
    ''' therefore yields whichever row the server returns first unless it includes ORDER BY.
    ''' </summary>
    Public Shared Function GetTMS_Odometer(ByVal sSearchClause As String, _
                                         ByVal typConnection As clsConnectionVars) As cls_TMS_Odometer

        Dim typTMS_Odometer As New cls_TMS_Odometer
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_Odometer(sSearchClause, typConnection, False)

            typTMS_Odometer = Populate_TMS_Odometer(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typTMS_Odometer
    End Function

#End Region

#Region "Offset Retrieval Routine"

    ''' <summary>
    ''' Finds the latest odometer installed on or before dteDate for the fleet (InstallDate
    ''' descending, TOP 1) and returns its Offset through iOffset. For installs at times T1 &lt; T2
    ''' &lt;= dteDate, T2's offset is returned. iOffset is changed only when True is returned.
    ''' </summary>
    Public Shared Function GetOffset(ByVal lFleetID As Long, ByVal dteDate As DateTime, ByRef iOffset As Integer, _
                                   ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResults As Boolean

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_Odometer(" WHERE InstallDate <= " & typConnection.dbcConnector.Date2SQL(dteDate) &
                                       " AND FleetID = " & lFleetID & _
                                       " ORDER BY InstallDate DESC ", typConnection, True)
            Dim typTMS_Odometer As cls_TMS_Odometer = Populate_TMS_Odometer(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' An ID of 0 means Populate_TMS_Odometer found no row. Exit Function returns bResults,
            ' which is still False.
            If typTMS_Odometer.ID = 0 Then
                bResults = False
                Exit Function
            End If

            iOffset = typTMS_Odometer.Offset
            bResults = True

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            bResults = False
        End Try
        Return bResults
    End Function

#End Region

#Region "Helper Functions"

    ''' <summary>
    ''' Builds the replacement odometer. It starts at the old one's retirement date and reads
    ''' _NewOdomKms. Example: old offset 1000, retired at 85000, new install at 0 gives offset 1000
    ''' + 85000 - 0 = 86000, so the actual distance continues at 86000 on both sides of the swap.
    ''' </summary>
    Public Shared Function GetNewOdometer(ByVal typTMS_Odometer As cls_TMS_Odometer, ByVal typConnection As clsConnectionVars) As cls_TMS_Odometer

        Dim typNewOdometer As New cls_TMS_Odometer
        Try
            With typNewOdometer
                .FleetID = typTMS_Odometer.FleetID
                .InstallDate = typTMS_Odometer.RetiredDate
                .InstallOdomKms = typTMS_Odometer._NewOdomKms
                .Offset = typTMS_Odometer.Offset
                .Offset += typTMS_Odometer.RetireOdomKms - .InstallOdomKms
                ' The new odometer is open: no retirement date and 0 retire km until it is itself
                ' retired.
                .RetiredDate = Nothing
                .RetireOdomKms = 0
            End With
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typNewOdometer
    End Function

    ''' <summary>
    ''' Any type other than OdometerInstall is treated as a retirement. Actual km is the indicated
    ''' value plus Offset. Example: install at 0 with offset 86000 records indicated 0 and actual
    ''' 86000. ReferenceID copies the odometer's ID, so that ID must be set first.
    ''' </summary>
    Public Shared Function GetOdoReading(ByVal typTMS_Odometer As cls_TMS_Odometer,
                                   ByVal eReadingType As eOdomReadingType,
                                   ByVal typConnection As clsConnectionVars) As cls_TMS_OdometerReading

        Dim typOdomReading As New cls_TMS_OdometerReading

        Try
            With typOdomReading
                ' DateEntered records when the reading was created. ReadDate below is the install
                ' or retire date itself.
                .DateEntered = Now
                .FleetID = typTMS_Odometer.FleetID
                .ReferenceID = typTMS_Odometer.ID

                If eReadingType = eOdomReadingType.OdometerInstall Then
                    .IndicatedOdomKms = typTMS_Odometer.InstallOdomKms
                    .ActualOdomKms = typTMS_Odometer.InstallOdomKms + typTMS_Odometer.Offset
                    .ReadDate = typTMS_Odometer.InstallDate
                    ' Zero until SaveTMS_Odometer has loaded the reading-type IDs.
                    .TypeID = _lOdomReadingType_Install
                Else
                    .IndicatedOdomKms = typTMS_Odometer.RetireOdomKms
                    .ActualOdomKms = typTMS_Odometer.RetireOdomKms + typTMS_Odometer.Offset
                    .ReadDate = typTMS_Odometer.RetiredDate
                    .TypeID = _lOdomReadingType_Retire
                End If

            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typOdomReading
    End Function

#End Region

End Class
