' Reads and writes rows of the WMS_StorageCharge table by building SQL text and running it through
' the connector in the clsConnectionVars argument. Results are mapped into cls_WMS_StorageCharge
' objects. Reads flow from GetWMS_StorageCharge through GetSQL_WMS_StorageCharge and GetDataSet
' into Populate_WMS_StorageCharge, which takes the first row. Inserts and updates write the header
' row first, then save the detail and summary records through clsStorageChargeDetail and
' clsStorageChargeSummary, all in one transaction unless the caller says it already owns one.
' Failures go to the handler rather than being thrown, so callers see False, a default object or a
' default date.
#Region " Imports "

Imports System.Data.SqlClient
Imports CommonLibrary
Imports DBConnector.DBConnector
Imports CentralHandlerLibrary.Handler
Imports ICS_Enums.eGenericEnums

#End Region

''' <summary>
''' An instance is needed only for the AdvancedTextBox.iGetDetails lookup, since GetDetails is the
''' only member that is not Shared.
''' </summary>
Public Class clsStorageCharge
    Implements AdvancedTextBox.iGetDetails

#Region "Structure Populate Functions"

    ''' <summary>
    ''' Populates the WMS_StorageCharge structure with 1 row from a dataset
    ''' </summary>
    ''' <param name="dtsDataset">The dataset to fetch the data from</param>
    ''' <param name="typConnection">The connection variables</param>
    ''' <param name="lRow">The row in the dataset to populate from</param>
    ''' <returns>The populated WMS_StorageCharge object</returns>
    Friend Shared Function Populate_WMS_StorageCharge(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Int64 = 0) As cls_WMS_StorageCharge

        ' Created up front so an empty result or a failure still returns a usable object holding
        ' default field values rather than Nothing.
        Dim typWMS_StorageCharge As New cls_WMS_StorageCharge
        Dim dtrRow As DataRow

        Try
            ' DatasetIsEmpty reports three states, and the True (empty) state deliberately leaves
            ' the new object at its defaults.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    'Do nothing

                Case DBConnector.TrueFalseErrorType.False
                    ' lRow must be a valid index into the first table. An out-of-range index
                    ' throws into the Catch before any field is set, so the caller gets an
                    ' all-default object.
                    dtrRow = dtsDataset.Tables(0).Rows(lRow)
                    typWMS_StorageCharge.ID = dtrRow.Item("ID")
                    typWMS_StorageCharge.StorageChargeNo = dtrRow.Item("StorageChargeNo").ToString
                    typWMS_StorageCharge.PrincipalID = dtrRow.Item("PrincipalID")
                    typWMS_StorageCharge.WarehouseID = dtrRow.Item("WarehouseID")
                    ' Only the four date columns are checked for DBNull and are left at the Date
                    ' default when null. The other columns are assigned directly, so a null in any
                    ' of them throws into the Catch and the fields already copied stay as they
                    ' are.
                    If Not IsDBNull(dtrRow.Item("StartDate")) Then typWMS_StorageCharge.StartDate = dtrRow.Item("StartDate")
                    If Not IsDBNull(dtrRow.Item("EndDate")) Then typWMS_StorageCharge.EndDate = dtrRow.Item("EndDate")
                    typWMS_StorageCharge.ServiceChargeID = dtrRow.Item("ServiceChargeID")
                    typWMS_StorageCharge.TotalBinDays = dtrRow.Item("TotalBinDays")
                    typWMS_StorageCharge.ChargeTotal = dtrRow.Item("ChargeTotal")
                    typWMS_StorageCharge.EnteredByID = dtrRow.Item("EnteredByID")
                    If Not IsDBNull(dtrRow.Item("EnteredDate")) Then typWMS_StorageCharge.EnteredDate = dtrRow.Item("EnteredDate")
                    If Not IsDBNull(dtrRow.Item("LastUpdated")) Then typWMS_StorageCharge.LastUpdated = dtrRow.Item("LastUpdated")
                    typWMS_StorageCharge.LastUserID = dtrRow.Item("LastUserID")
                    typWMS_StorageCharge.DebtorID = dtrRow.Item("DebtorID")
                    typWMS_StorageCharge.MultipleServiceCharges = dtrRow.Item("MultipleServiceCharges")
                    typWMS_StorageCharge.CalculationMethod = dtrRow.Item("CalculationMethod")

                    dtrRow = Nothing

                Case DBConnector.TrueFalseErrorType.Error
                    'Error has occured
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_StorageCharge

    End Function

#End Region

#Region "Insert Update Delete Functions"

    ''' <summary>
    ''' Writes the header row, then the detail records, then the summary records, stopping at the
    ''' first step that returns False. With bWithinTxn False the method opens its own transaction
    ''' and commits only if every step succeeds, otherwise it rolls back and reports the connector
    ''' error. With bWithinTxn True it neither commits nor rolls back, so the caller must act on the
    ''' returned value.
    ''' </summary>
    Public Shared Function UpdateWMS_StorageCharge(ByVal typWMS_StorageCharge As cls_WMS_StorageCharge, ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQLCmd As String = ""

            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            sSQLCmd = GetSQL_Update_WMS_StorageCharge(typWMS_StorageCharge, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQLCmd)

            ' Detail and summary are saved only after the header update succeeds. Both receive the
            ' whole object, so they see the same ID and number that was just written.
            If bReturn Then bReturn = clsStorageChargeDetail.SaveStorageChargeDetail(typWMS_StorageCharge, typConnection)
            If bReturn Then bReturn = clsStorageChargeSummary.SaveStorageChargeSummary(typWMS_StorageCharge, typConnection)

            If Not bWithinTxn Then
                ' The commit result is fed back into bReturn so a failed commit also takes the
                ' rollback path below.
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction
                If Not bReturn And Not bWithinTxn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Same transaction rules as UpdateWMS_StorageCharge, but the charge number is produced by the
    ''' database during the insert and then read back. This puts the new ID and StorageChargeNo on
    ''' the passed object before the detail and summary saves use it.
    ''' </summary>
    Public Shared Function InsertWMS_StorageCharge(ByVal typWMS_StorageCharge As cls_WMS_StorageCharge, ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQLCmd As String = ""

            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            ' @OrderNo is a T-SQL variable that GetSQL_Insert_WMS_StorageCharge uses as the
            ' StorageChargeNo value. The declaration, the SET and the INSERT must therefore be
            ' sent as one batch.
            sSQLCmd &= "DECLARE @OrderNo as nvarchar(20)" & vbNewLine
            ' GenerateNumber's result is embedded as an expression inside SET @OrderNo = (...), so
            ' the number is evaluated on the server in this batch. Any StorageChargeNo already on
            ' the object is ignored.
            sSQLCmd &= "SET @OrderNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "STORAGE_CHARGE", "", "", False, "", 0, False) & ")" & vbNewLine

            sSQLCmd &= GetSQL_Insert_WMS_StorageCharge(typWMS_StorageCharge, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQLCmd)

            If bReturn = True Then
                ' Identity supplies the ID of the row just inserted. That ID is then used to fetch
                ' the generated StorageChargeNo, because the number exists only on the server.
                typWMS_StorageCharge.ID = typConnection.dbcConnector.Identity
                sSQLCmd = "SELECT StorageChargeNo FROM WMS_StorageCharge WHERE ID = " & typWMS_StorageCharge.ID
                Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQLCmd)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                    Case DBConnector.TrueFalseErrorType.Error
                        bReturn = False
                    ' If the new row is not found, bReturn stays True and StorageChargeNo keeps
                    ' its previous value; only a query error fails the insert here.
                    Case DBConnector.TrueFalseErrorType.True

                    Case DBConnector.TrueFalseErrorType.False
                        typWMS_StorageCharge.StorageChargeNo = dsData.Tables(0).Rows(0).Item("StorageChargeNo").ToString
                End Select
            End If

            ' Runs only after the header insert has set the ID, since the detail and summary
            ' records are saved from this same object.
            If bReturn Then bReturn = clsStorageChargeDetail.SaveStorageChargeDetail(typWMS_StorageCharge, typConnection)
            If bReturn Then bReturn = clsStorageChargeSummary.SaveStorageChargeSummary(typWMS_StorageCharge, typConnection)

            If Not bWithinTxn Then
                If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction
                If Not bReturn Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

#End Region

#Region "Get Structure SQL"

    Friend Shared Function GetSQL_Insert_WMS_StorageCharge(ByVal typWMS_StorageCharge As cls_WMS_StorageCharge, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typWMS_StorageCharge

                sSQL = " INSERT INTO [WMS_StorageCharge] "
                sSQL &= " ( "
                sSQL &= "  [StorageChargeNo] "
                sSQL &= ", [PrincipalID] "
                sSQL &= ", [WarehouseID] "
                sSQL &= ", [StartDate] "
                sSQL &= ", [EndDate] "
                sSQL &= ", [ServiceChargeID] "
                sSQL &= ", [TotalBinDays] "
                sSQL &= ", [ChargeTotal] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [EnteredDate] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [DebtorID] "
                sSQL &= ", [MultipleServiceCharges] "
                sSQL &= ", [CalculationMethod] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  @OrderNo "
                sSQL &= ", " & .PrincipalID
                sSQL &= ", " & .WarehouseID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL &= ", " & .ServiceChargeID
                sSQL &= ", " & .TotalBinDays
                sSQL &= ", " & .ChargeTotal
                sSQL &= ", " & .EnteredByID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL &= ", getdate() "
                sSQL &= ", " & .LastUserID
                sSQL &= ", " & .DebtorID
                sSQL &= ", " & CInt(.MultipleServiceCharges)
                sSQL &= ", " & CInt(.CalculationMethod)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives a statement that calls LogCriticalError with this
            ' method's name instead of a partial INSERT, so whatever executes the returned text
            ' runs that procedure.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every column from the object, including StorageChargeNo and
    ''' EnteredDate, for the row whose ID equals .ID. LastUpdated is always set to the server time
    ''' rather than to the object's value.
    ''' </summary>
    Friend Shared Function GetSQL_Update_WMS_StorageCharge(ByVal typWMS_StorageCharge As cls_WMS_StorageCharge, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typWMS_StorageCharge

                sSQL = " UPDATE [WMS_StorageCharge] "
                sSQL &= " SET "
                sSQL &= "  [StorageChargeNo] = " & typConnection.dbcConnector.Str2SQL(.StorageChargeNo)
                sSQL &= ", [PrincipalID] = " & .PrincipalID
                sSQL &= ", [WarehouseID] = " & .WarehouseID
                sSQL &= ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL &= ", [ServiceChargeID] = " & .ServiceChargeID
                sSQL &= ", [TotalBinDays] = " & .TotalBinDays
                sSQL &= ", [ChargeTotal] = " & .ChargeTotal
                sSQL &= ", [EnteredByID] = " & .EnteredByID
                sSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= ", [DebtorID] = " & .DebtorID
                sSQL &= ", [MultipleServiceCharges] = " & CInt(.MultipleServiceCharges)
                sSQL &= ", [CalculationMethod] = " & CInt(.CalculationMethod)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns DELETE text for one header row by ID without executing it. Detail and summary
    ''' records are not touched by this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_StorageCharge(ByVal lStorageChargeID As Int64, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [WMS_StorageCharge] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lStorageChargeID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "Select SQL"

    ''' <summary>
    ''' sCondition is appended as-is after the FROM clause, so it must be a complete clause such as
    ''' " WHERE [ID] = 5" or " ORDER BY ..."; an empty string selects every row.
    ''' </summary>
    Friend Shared Function GetSQL_WMS_StorageCharge(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQLString As String = ""
        Try
            sSQLString = " SELECT "
            sSQLString &= "  [ID] "
            sSQLString &= ", [StorageChargeNo] "
            sSQLString &= ", [PrincipalID] "
            sSQLString &= ", [WarehouseID] "
            sSQLString &= ", [StartDate] "
            sSQLString &= ", [EndDate] "
            sSQLString &= ", [ServiceChargeID] "
            sSQLString &= ", [TotalBinDays] "
            sSQLString &= ", [ChargeTotal] "
            sSQLString &= ", [EnteredByID] "
            sSQLString &= ", [EnteredDate] "
            sSQLString &= ", [LastUpdated] "
            sSQLString &= ", [LastUserID] "
            sSQLString &= ", [DebtorID] "
            sSQLString &= ", [MultipleServiceCharges] "
            sSQLString &= ", [CalculationMethod] "
            sSQLString &= " FROM [WMS_StorageCharge] " & sCondition

        Catch ex As Exception
            sSQLString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLString
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the clause-based overload; an ID with no
    ''' matching row yields a default object.
    ''' </summary>
    Public Shared Function GetWMS_StorageCharge(ByVal lWMS_StorageChargeID As Int64, ByVal typConnection As clsConnectionVars) As cls_WMS_StorageCharge

        Dim typWMS_StorageCharge As New cls_WMS_StorageCharge

        Try
            typWMS_StorageCharge = GetWMS_StorageCharge(" WHERE [ID] = " & lWMS_StorageChargeID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_StorageCharge
    End Function

    ''' <summary>
    ''' Only row 0 of the result is mapped. If the clause matches several rows, the first row
    ''' returned is used, and its order is not fixed unless the clause includes an ORDER BY.
    ''' </summary>
    Public Shared Function GetWMS_StorageCharge(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_StorageCharge

        Dim typWMS_StorageCharge As New cls_WMS_StorageCharge

        Try
            Dim sSQLCmd As String = ""

            sSQLCmd = GetSQL_WMS_StorageCharge(typConnection, sSearchClause)
            typWMS_StorageCharge = Populate_WMS_StorageCharge(typConnection.dbcConnector.GetDataSet(sSQLCmd), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_StorageCharge
    End Function

#End Region

#Region " Other "

    ''' <summary>
    ''' gets the last charge date for the specified principal
    ''' </summary>
    ''' <param name="lPrincipalID">The principal ID to get the last charge date for</param>
    ''' <param name="typConnection">The connection variables</param>
    ''' <param name="lWarehouseID">optional warehouse id to filter on</param>
    ''' <returns>The last charge date for the principal</returns>
    Public Shared Function GetLastChargeDate(ByVal lPrincipalID As Int64, ByVal typConnection As clsConnectionVars, Optional ByVal lWarehouseID As Int64 = 0) As Date
        ' Starts as the default Date value (Date.MinValue), which is what the caller gets when the
        ' principal has no charges, when the maximum is null or when the query fails.
        Dim dtmReturn As New Date
        Try
            Dim sSQLCmd As String = ""
            Dim dtsData As DataSet

            ' MAX with no matching rows still returns one row, holding NULL, which is why the
            ' DBNull check below is needed and the empty-dataset case is not.
            sSQLCmd = " SELECT MAX(EndDate) AS EndDate "
            sSQLCmd &= " FROM WMS_StorageCharge "
            sSQLCmd &= " WHERE PrincipalID = " & lPrincipalID
            ' A warehouse ID of zero or less means no warehouse filter, giving the latest end date
            ' across all of the principal's warehouses.
            If lWarehouseID > 0 Then sSQLCmd &= " AND WarehouseID = " & lWarehouseID

            dtsData = typConnection.dbcConnector.GetDataSet(sSQLCmd)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False
                    If Not IsDBNull(dtsData.Tables(0).Rows(0).Item("EndDate")) Then
                        dtmReturn = dtsData.Tables(0).Rows(0).Item("EndDate")
                    End If
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dtmReturn
    End Function

    ''' <summary>
    ''' Looks up a storage charge by ID or number
    ''' </summary>
    Public Function GetDetails(ByRef lID As Int64, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' Resolves one storage charge for the lookup control through chlHandler.DatabaseObject
        ' rather than a clsConnectionVars. lID and sCode are ByRef and are overwritten with the
        ' found row's values only when exactly one row matches. Any other outcome returns False
        ' and leaves them unchanged.
        Try
            Dim sSQLCmd As String = ""
            Dim dtsData As DataSet

            sSQLCmd &= " SELECT "
            sSQLCmd &= "  [WMS_StorageCharge].[ID] "
            sSQLCmd &= ", [WMS_StorageCharge].[StorageChargeNo] "
            sSQLCmd &= " FROM [WMS_StorageCharge] "

            ' An ID search uses lID alone and ignores sSearch1; every other search needs the WHERE
            ' added below.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQLCmd &= " WHERE [WMS_StorageCharge].[ID] = " & lID
            Else
                sSQLCmd &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQLCmd &= " StorageChargeNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        ' Storage charges have no description to search on, so a description
                        ' search fails before any query is run.
                        Return False
                End Select
                ' When sSearch1 is given, the code match is limited to that principal. The value
                ' goes through Str2SQL, so it is compared as quoted text against PrincipalID.
                If sSearch1 <> "" Then sSQLCmd &= " AND WMS_StorageCharge.PrincipalID = " & chlHandler.DatabaseObject.Str2SQL(sSearch1)
            End If

            dtsData = chlHandler.DatabaseObject.GetDataSet(sSQLCmd)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' A number shared by several rows, for example under different principals when
                    ' sSearch1 is blank, is treated as no match rather than picking one of them.
                    If dtsData.Tables(0).Rows.Count > 1 Then Return False
                    sCode = CStr(dtsData.Tables(0).Rows(0).Item("StorageChargeNo"))
                    lID = CLng(dtsData.Tables(0).Rows(0).Item("ID"))
                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception has been reported, since every branch of the Select
        ' above returns.
        Return False
    End Function

#End Region

End Class
