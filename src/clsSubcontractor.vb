' Loads, saves and looks up subcontractor records in the TMS_Subcontractor table, each linked to a
' Creditor row through CreditorID. Every query is built as a string by the GetSQL_ helpers and run
' through typConnection.dbcConnector; failures go to typConnection.chlHandler.Err_Handler rather
' than being thrown. Reads flow from GetSQL_TMS_Subcontractor into GetDataSet, then into
' Populate_TMS_Subcontractor, which maps one row onto a cls_TMS_Subcontractor. Writes flow from
' GetSQL_Update_ or GetSQL_Insert_ into ExecSQL. GetDetails serves the AdvancedTextBox lookup and
' resolves a single subcontractor from an ID, a creditor code or a creditor name.
Imports CentralHandlerLibrary
Imports DBStructure.DBStructure_Enums

Public Class clsSubcontractor
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Returns the ExecSQL result. If ExecSQL fails, the connector's stored exception is reported
    ''' and the function returns False. If the SQL builder itself failed, it hands back a
    ''' LogCriticalError call, and that call is what gets executed here.
    ''' </summary>
    Public Shared Function UpdateSubcontractor(ByVal typSubcontractor As cls_TMS_Subcontractor, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            'generate update query for Subcontractor table
            sSQL = GetSQL_Update_TMS_Subcontractor(typSubcontractor, typConnection)

            'run update command
            UpdateSubcontractor = typConnection.dbcConnector.ExecSQL(sSQL)
            ' The return value is assigned through the function name, so Exit Function below still
            ' returns False.
            If UpdateSubcontractor = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                Exit Function
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same flow as UpdateSubcontractor but for an INSERT. Nothing here reads back the new ID, so
    ''' the passed object's ID is not updated.
    ''' </summary>
    Public Shared Function InsertSubcontractor(ByVal typSubcontractor As cls_TMS_Subcontractor, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            'generate insert query for Subcontractor table
            sSQL = GetSQL_Insert_TMS_Subcontractor(typSubcontractor, typConnection)

            'run insert command
            Dim bRetVal As Boolean = typConnection.dbcConnector.ExecSQL(sSQL)
            If bRetVal = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
            End If
            Return bRetVal
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after an exception. The Catch block itself does not return.
        Return False
    End Function

    ''' <summary>
    ''' Convenience overload that turns an ID into a WHERE clause for the string overload. For
    ''' example, ID 42 becomes " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSubcontractor(ByVal lSubcontractorID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_Subcontractor
        ' This fresh object is the result if the call below throws.
        GetSubcontractor = New cls_TMS_Subcontractor

        Try
            GetSubcontractor = clsSubcontractor.GetSubcontractor(" WHERE [ID] = " & lSubcontractorID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended directly after FROM [TMS_Subcontractor], so it must start with a
    ''' space and a complete clause such as " WHERE ...". Only the first returned row is mapped,
    ''' because Populate uses its default lRow of 0.
    ''' </summary>
    Public Shared Function GetSubcontractor(ByVal sCondition As String, _
                   ByVal typConnection As clsConnectionVars) As cls_TMS_Subcontractor

        ' Gives callers a blank object, not Nothing, when the lookup or mapping fails.
        GetSubcontractor = New cls_TMS_Subcontractor

        Try
            ' get filtered Table
            Dim sSQL As String = ""

            'generate select query for Subcontractor table
            sSQL = GetSQL_TMS_Subcontractor(sCondition, typConnection)

            'populate Table object
            GetSubcontractor = Populate_TMS_Subcontractor(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            ' The creditor is loaded with a second query on every call. This happens even when no
            ' row matched and the object is still blank.
            GetSubcontractor.Creditor = clsCreditor.GetCreditor(GetSubcontractor.CreditorID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Checks by creditor rather than by subcontractor ID: it answers whether any TMS_Subcontractor
    ''' row references lCreditorID.
    ''' </summary>
    Public Shared Function IsExist_Subcontractor(ByVal lCreditorID As Long, _
                  ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            'generate select query
            sSQL = GetSQL_TMS_Subcontractor(" WHERE CreditorID = " & lCreditorID, typConnection)

            'populate Table object
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty is three-valued. Its False means rows came back, so the answers are
            ' mapped in reverse: not empty gives True (exists), and empty gives False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 typConnection.dbcConnector.GetErrorException, _
                                                 MsgBoxStyle.Critical)
                    ' A query error is reported and treated as "does not exist". Callers cannot
                    ' tell an error apart from absence.
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Resolves a creditor code to a subcontractor ID by joining on Creditor.Code. It returns 0 for
    ''' no match, an error or an exception, so 0 doubles as "not found".
    ''' </summary>
    Public Shared Function FindFirstSubcontractor(ByVal sSubcontractorCode As String, ByVal typConnection As clsConnectionVars) As Long
        Try
            Dim sSQL As String = ""

            'generate select query
            sSQL = "SELECT TOP 1 TMS_Subcontractor.ID FROM TMS_Subcontractor"
            ' INNER JOIN means a subcontractor whose CreditorID has no Creditor row can never be
            ' found by code.
            sSQL &= " INNER JOIN Creditor ON Creditor.ID = TMS_Subcontractor.CreditorID"
            ' The query has no ORDER BY, so when several subcontractors share a creditor code, the
            ' database decides which ID TOP 1 returns.
            sSQL &= " WHERE Creditor.Code = " & typConnection.dbcConnector.Str2SQL(sSubcontractorCode)

            'populate Table object
            Dim dstDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 typConnection.dbcConnector.GetErrorException, _
                                                 MsgBoxStyle.Critical)
                    Return 0
                Case DBConnector.TrueFalseErrorType.False
                    ' The ID column value is converted to the Long return type through VB's
                    ' implicit conversion.
                    Return dstDataset.Tables(0).Rows(0).Item("ID")
                Case DBConnector.TrueFalseErrorType.True
                    Return 0
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Maps row lRow of the first table onto a new object. Columns must be named as in
    ''' GetSQL_TMS_Subcontractor's select list.
    ''' </summary>
    Public Shared Function Populate_TMS_Subcontractor(ByVal dstDataset As DataSet, _
                             ByVal typConnection As clsConnectionVars, _
                             Optional ByVal lRow As Long = 0) As cls_TMS_Subcontractor

        ' On an error or an empty dataset, no branch sets fields, so this blank object is
        ' returned.
        Populate_TMS_Subcontractor = New cls_TMS_Subcontractor

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 typConnection.dbcConnector.GetErrorException, _
                                                 MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' An lRow past the last row throws here, and the exception is reported by the
                    ' Catch below.
                    Dim dtrDataRow As DataRow = dstDataset.Tables(0).Rows(lRow)
                    ' ID, CreditorID, AdminFeePercentage and Active are assigned without a DBNull
                    ' check, so a NULL in any of them throws and ends mapping partway through.
                    Populate_TMS_Subcontractor.ID = dtrDataRow.Item("ID")
                    Populate_TMS_Subcontractor.CreditorID = dtrDataRow.Item("CreditorID")
                    Populate_TMS_Subcontractor.AdminFeePercentage = dtrDataRow.Item("AdminFeePercentage")
                    Populate_TMS_Subcontractor.Active = dtrDataRow.Item("Active")

                    ' These nullable columns are copied only when present, so a NULL leaves the
                    ' property at its default value.
                    If Not IsDBNull(dtrDataRow.Item("Licence")) Then Populate_TMS_Subcontractor.Licence = dtrDataRow.Item("Licence")
                    If Not IsDBNull(dtrDataRow.Item("ExpiryDate")) Then Populate_TMS_Subcontractor.ExpiryDate = dtrDataRow.Item("ExpiryDate")
                    If Not IsDBNull(dtrDataRow.Item("VehicleMake")) Then Populate_TMS_Subcontractor.VehicleMake = dtrDataRow.Item("VehicleMake")
                    If Not IsDBNull(dtrDataRow.Item("VehicleModel")) Then Populate_TMS_Subcontractor.VehicleModel = dtrDataRow.Item("VehicleModel")
                    If Not IsDBNull(dtrDataRow.Item("VehicleYear")) Then Populate_TMS_Subcontractor.VehicleYear = dtrDataRow.Item("VehicleYear")
                    If Not IsDBNull(dtrDataRow.Item("VehicleRegistration")) Then Populate_TMS_Subcontractor.VehicleRegistration = dtrDataRow.Item("VehicleRegistration")
                    If Not IsDBNull(dtrDataRow.Item("VehicleRadioSerialNo")) Then Populate_TMS_Subcontractor.VehicleRadioSerialNo = dtrDataRow.Item("VehicleRadioSerialNo")
                    If Not IsDBNull(dtrDataRow.Item("VehicleCom")) Then Populate_TMS_Subcontractor.VehicleCom = dtrDataRow.Item("VehicleCom")
                    If Not IsDBNull(dtrDataRow.Item("Incorporated")) Then Populate_TMS_Subcontractor.Incorporated = dtrDataRow.Item("Incorporated")
                    ' Val on the ToString text turns a NULL, which gives an empty string, into 0
                    ' instead of throwing.
                    Populate_TMS_Subcontractor.CostCalculationMethodPID = Val(dtrDataRow.Item("CostCalculationMethodPID").ToString())
                    Populate_TMS_Subcontractor.WebAddress = dtrDataRow.Item("WebAddress")
                    Populate_TMS_Subcontractor.ConsignmentLabelFormatID = Val(dtrDataRow.Item("ConsignmentLabelFormatID").ToString())
                    Populate_TMS_Subcontractor.RequiresFreightDimensions = Val(dtrDataRow.Item("RequiresFreightDimensions").ToString())
                    ' ToString turns NULL into an empty string for these text and number columns.
                    Populate_TMS_Subcontractor.ConnotePrefix = dtrDataRow.Item("ConnotePrefix").ToString
                    Populate_TMS_Subcontractor.ConnoteNumberLength = dtrDataRow.Item("ConnoteNumberLength").ToString
                    Populate_TMS_Subcontractor.ConnoteNumberStartAt = dtrDataRow.Item("ConnoteNumberStartAt").ToString
                    Populate_TMS_Subcontractor.RequiresPackageWeight = dtrDataRow.Item("RequiresPackageWeight")
                    Populate_TMS_Subcontractor.ServiceCodeID = dtrDataRow.Item("ServiceCodeID").ToString
                    ' PostagePaid is selected through ISNULL(...,0), so this comparison never sees
                    ' DBNull. The Boolean result is converted to the YesNoType enum.
                    Populate_TMS_Subcontractor.PostagePaid = IIf(dtrDataRow.Item("PostagePaid") = True, DBConnector.YesNoType.Yes, DBConnector.YesNoType.No)
                    Populate_TMS_Subcontractor.DoNotAutoPrintLabels = dtrDataRow.Item("DoNotAutoPrintLabels")
                    Populate_TMS_Subcontractor.LabelPrinterName = dtrDataRow.Item("LabelPrinterName").ToString
                    ' ImportConsignmentCost is not ISNULL-wrapped in the select, so this line
                    ' relies on the column holding a value.
                    Populate_TMS_Subcontractor.ImportConsignmentCost = IIf(dtrDataRow.Item("ImportConsignmentCost") = True, DBConnector.YesNoType.Yes, DBConnector.YesNoType.No)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a list by reading only the ID of each row and calling GetSubcontractor for it. For a
    ''' dataset of n rows, that is n further subcontractor queries plus n creditor queries.
    ''' </summary>
    Public Shared Function Populate_TMS_Subcontractors(ByVal dstDataset As DataSet, _
                        ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_Subcontractor)

        Try
            ' On an error or an empty dataset, no Return is reached and the function ends without
            ' one, so the caller receives Nothing rather than an empty list.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 typConnection.dbcConnector.GetErrorException, _
                                                 MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    Dim lstTMS_Subcontractors As New List(Of cls_TMS_Subcontractor)
                    For Each dtrDataRow As DataRow In dstDataset.Tables(0).Rows
                        Dim typTMS_Subcontractor As New cls_TMS_Subcontractor
                        With dtrDataRow
                            ' Reloads the full record by ID, which also fills Creditor. The row's
                            ' other columns are ignored.
                            typTMS_Subcontractor = clsSubcontractor.GetSubcontractor(.Item("ID"), typConnection)
                        End With
                        lstTMS_Subcontractors.Add(typTMS_Subcontractor)
                    Next
                    Return lstTMS_Subcontractors
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a single UPDATE for the row matching .ID. Text columns go through Str2SQL, ExpiryDate
    ''' goes through Date2SQL, and numeric, flag and enum properties are concatenated as they are.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Subcontractor(ByVal typTMS_Subcontractor As cls_TMS_Subcontractor, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_Subcontractor
                sSQL = " UPDATE [TMS_Subcontractor] "
                sSQL &= " SET "
                ' The leading comma sits on each following line, so only this first assignment
                ' omits it. Adding a column means copying the ", [Col] = " pattern.
                sSQL &= "  [CreditorID] = " & .CreditorID
                sSQL &= ", [AdminFeePercentage] = " & .AdminFeePercentage
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [Licence] = " & typConnection.dbcConnector.Str2SQL(.Licence)
                sSQL &= ", [ExpiryDate] = " & typConnection.dbcConnector.Date2SQL(.ExpiryDate)
                sSQL &= ", [VehicleMake] = " & typConnection.dbcConnector.Str2SQL(.VehicleMake)
                sSQL &= ", [VehicleModel] = " & typConnection.dbcConnector.Str2SQL(.VehicleModel)
                sSQL &= ", [VehicleYear] = " & typConnection.dbcConnector.Str2SQL(.VehicleYear)
                sSQL &= ", [VehicleRegistration] = " & typConnection.dbcConnector.Str2SQL(.VehicleRegistration)
                sSQL &= ", [VehicleRadioSerialNo] = " & typConnection.dbcConnector.Str2SQL(.VehicleRadioSerialNo)
                sSQL &= ", [VehicleCom] = " & typConnection.dbcConnector.Str2SQL(.VehicleCom)
                sSQL &= ", [Incorporated] = " & .Incorporated
                sSQL &= ", [CostCalculationMethodPID] = " & .CostCalculationMethodPID
                sSQL &= ", [WebAddress] = " & typConnection.dbcConnector.Str2SQL(.WebAddress)
                sSQL &= ", [ConsignmentLabelFormatID] = " & .ConsignmentLabelFormatID
                sSQL &= ", [RequiresFreightDimensions] = " & .RequiresFreightDimensions
                sSQL &= ", [ConnotePrefix] = " & typConnection.dbcConnector.Str2SQL(.ConnotePrefix)
                sSQL &= ", [ConnoteNumberLength] = " & typConnection.dbcConnector.Str2SQL(.ConnoteNumberLength)
                sSQL &= ", [ConnoteNumberStartAt] = " & typConnection.dbcConnector.Str2SQL(.ConnoteNumberStartAt)
                sSQL &= ", [RequiresPackageWeight] = " & .RequiresPackageWeight
                ' ServiceCodeID is filled from a ToString in Populate but written here without
                ' Str2SQL, so its text must form a valid SQL literal as it stands.
                sSQL &= ", [ServiceCodeID] = " & .ServiceCodeID
                sSQL &= ", [PostagePaid] = " & .PostagePaid
                sSQL &= ", [DoNotAutoPrintLabels] = " & .DoNotAutoPrintLabels
                sSQL &= ", [LabelPrinterName] = " & typConnection.dbcConnector.Str2SQL(.LabelPrinterName)
                sSQL &= ", [ImportConsignmentCost] = " & .ImportConsignmentCost

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' With ID 15 the statement ends " WHERE  [ID]  = 15", which updates one row. An ID
                ' matching no row makes ExecSQL run without changing anything.
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' On failure, the returned text is a call to LogCriticalError naming this method.
            ' Update or Insert then executes that call instead of the intended statement.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order. Active sits after
    ''' CostCalculationMethodPID in both lists, unlike in the UPDATE, so any new column must be
    ''' added at matching positions in both.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Subcontractor(ByVal typTMS_Subcontractor As cls_TMS_Subcontractor, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_Subcontractor
                sSQL = " INSERT INTO [TMS_Subcontractor] "
                sSQL &= " ( "
                sSQL &= "  [CreditorID] "
                sSQL &= ", [AdminFeePercentage] "
                sSQL &= ", [Licence] "
                sSQL &= ", [ExpiryDate] "
                sSQL &= ", [VehicleMake] "
                sSQL &= ", [VehicleModel] "
                sSQL &= ", [VehicleYear] "
                sSQL &= ", [VehicleRegistration] "
                sSQL &= ", [VehicleRadioSerialNo] "
                sSQL &= ", [VehicleCom] "
                sSQL &= ", [Incorporated] "
                sSQL &= ", [CostCalculationMethodPID] "
                sSQL &= ", [Active] "
                sSQL &= ", [WebAddress] "
                sSQL &= ", [ConsignmentLabelFormatID] "
                sSQL &= ", [RequiresFreightDimensions] "
                sSQL &= ", [ConnotePrefix] "
                sSQL &= ", [ConnoteNumberLength]"
                sSQL &= ", [ConnoteNumberStartAt] "
                sSQL &= ", [RequiresPackageWeight] "
                sSQL &= ", [ServiceCodeID] "
                sSQL &= ", [PostagePaid] "
                sSQL &= ", [DoNotAutoPrintLabels] "
                sSQL &= ", [LabelPrinterName] "
                sSQL &= ", [ImportConsignmentCost] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Each value follows its column in the list above. For example, CreditorID 3 and
                ' AdminFeePercentage 10 begin the list as "  3, 10, ...".
                sSQL &= "  " & .CreditorID
                sSQL &= ", " & .AdminFeePercentage
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Licence)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ExpiryDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleMake)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleModel)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleYear)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleRegistration)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleRadioSerialNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.VehicleCom)
                sSQL &= ", " & .Incorporated
                sSQL &= ", " & .CostCalculationMethodPID
                sSQL &= ", " & .Active
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.WebAddress)
                sSQL &= ", " & .ConsignmentLabelFormatID
                sSQL &= ", " & .RequiresFreightDimensions
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ConnotePrefix)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ConnoteNumberLength)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ConnoteNumberStartAt)
                sSQL &= ", " & .RequiresPackageWeight
                sSQL &= ", " & .ServiceCodeID
                sSQL &= ", " & .PostagePaid
                sSQL &= ", " & .DoNotAutoPrintLabels
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LabelPrinterName)
                sSQL &= ", " & .ImportConsignmentCost

                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' Same fallback as in the update builder: the caller ends up executing the
            ' LogCriticalError call.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns the fixed column list expected by Populate_TMS_Subcontractor, followed by whatever
    ''' sCondition holds. An empty condition selects every subcontractor.
    ''' </summary>
    Public Shared Function GetSQL_TMS_Subcontractor(ByVal sCondition As String, _
                  ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [CreditorID] "
            sSQL &= ", [AdminFeePercentage] "
            sSQL &= ", [Licence] "
            sSQL &= ", [ExpiryDate] "
            sSQL &= ", [VehicleMake] "
            sSQL &= ", [VehicleModel] "
            sSQL &= ", [VehicleYear] "
            sSQL &= ", [VehicleRegistration] "
            sSQL &= ", [VehicleRadioSerialNo] "
            sSQL &= ", [VehicleCom] "
            sSQL &= ", [Incorporated] "
            sSQL &= ", [CostCalculationMethodPID] "
            sSQL &= ", [Active] "
            sSQL &= ", [WebAddress] "
            sSQL &= ", [ConsignmentLabelFormatID] "
            sSQL &= ", [RequiresFreightDimensions] "
            sSQL &= ", [ConnotePrefix] "
            sSQL &= ", [ConnoteNumberLength] "
            sSQL &= ", [ConnoteNumberStartAt] "
            sSQL &= ", [RequiresPackageWeight] "
            sSQL &= ", [ServiceCodeID] "
            ' ISNULL makes a NULL PostagePaid read as 0. The alias keeps the column name Populate
            ' looks up.
            sSQL &= ", ISNULL([PostagePaid],0) AS PostagePaid "
            sSQL &= ", [DoNotAutoPrintLabels] "
            sSQL &= ", [LabelPrinterName] "
            sSQL &= ", [ImportConsignmentCost] "
            sSQL &= " FROM [TMS_Subcontractor] "
            ' No separator is added, so the caller's condition provides its own leading space.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Resolves one subcontractor for the lookup control and fills the ByRef outputs only when
    ''' exactly one row matches. It uses chlHandler.DatabaseObject instead of a clsConnectionVars.
    ''' Searching by ID reads lID, by Code reads sCode, and by Description reads sDescription.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, _
                        ByRef sCode As String, _
                        ByRef sDescription As String, _
                        ByVal sSearch1 As String, _
                        ByVal sSearch2 As String, _
                        ByVal eSearch As AdvancedTextBox.eSearchField, _
                        ByVal chlHandler As Handler) As Boolean _
                Implements AdvancedTextBox.iGetDetails.GetDetails

        ' False is the default for every path that does not find a unique match.
        GetDetails = False
        Try
            Dim sSQL As String = ""
            Dim dstDataset As New DataSet

            ' Wrap the select statement to limit the number of results
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' For code or name searches, the query is wrapped in an outer SELECT TOP 2. Two
                ' rows are enough to tell a unique match from an ambiguous one without fetching
                ' every match.
                sSQL = sSQL & " SELECT TOP 2 *"
                sSQL = sSQL & " FROM ("
            End If

            'Complete select statement with subcontractor and creditor details
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [TMS_Subcontractor].[ID] "
            ' The code and name come from GetSQL_MLField over Creditor and Creditor_ML. The outer
            ' WHERE and the row reads below rely on these columns being named Code and Name.
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "Creditor", "Creditor_ML", "Code")
            sSQL = sSQL & "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Name", "Creditor", "Creditor_ML", "Name")
            sSQL = sSQL & " FROM "
            sSQL = sSQL & "   [TMS_Subcontractor] "
            ' LEFT JOINs keep subcontractors that have no creditor or no translated row. For those
            ' rows, Code and Name may come back empty.
            sSQL = sSQL & "   LEFT JOIN "
            sSQL = sSQL & "   [Creditor]  "
            sSQL = sSQL & "   ON [Creditor].[ID] = TMS_Subcontractor.CreditorID "
            sSQL = sSQL & "   LEFT JOIN "
            sSQL = sSQL & "   [Creditor_ML] "
            sSQL = sSQL & "   ON "
            sSQL = sSQL & "   ( "
            sSQL = sSQL & "      [Creditor_ML].CreditorID = [Creditor].[ID]  "
            ' Creditor_ML is joined only for the current language in sysInfo, so at most the
            ' translation for that language is considered.
            sSQL = sSQL & "      AND [Creditor_ML].[LanguageID] = " & Mod_GlobalVariables.sysInfo.CurrentLanguageID
            sSQL = sSQL & "   ) "

            ' An ID search skips both the TOP 2 wrapper and the Active filter, so an inactive
            ' subcontractor can still be resolved by ID.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' For a search by ID
                sSQL = sSQL & " WHERE [TMS_Subcontractor].[ID] = " & lID
            Else
                ' Inside the wrapper, only active subcontractors are searched. The derived table
                ' is then closed and named [Creditor] so the outer WHERE can filter on its Code
                ' and Name columns.
                sSQL = sSQL & " WHERE TMS_SubContractor.Active = " & DBConnector.YesNoType.Yes
                sSQL = sSQL & " ) As [Creditor] "
                sSQL = sSQL & " WHERE "
                ' For all other searches
                Select Case eSearch
                    ' Code searches match sCode exactly and Description searches match
                    ' sDescription exactly, both through Str2SQL. These are the only two non-ID
                    ' cases given a condition here.
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL = sSQL & " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL = sSQL & " [Name] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            'populate datset
            dstDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 chlHandler.DatabaseObject.GetErrorException, _
                                                 MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' A second row can only arrive from the TOP 2 query, and it means the code or
                    ' name is shared. The outputs are left unchanged so the user can refine the
                    ' search.
                    If dstDataset.Tables(0).Rows.Count > 1 Then
                        ' More than one record found, send back to user to refine search
                        Return False
                    End If

                    'populate the return parameters
                    sCode = dstDataset.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dstDataset.Tables(0).Rows(0).Item("Name").ToString
                    ' Outputs are set only on the unique-match path. For example, a Code search
                    ' for a code held by one active subcontractor returns True with lID, sCode and
                    ' sDescription taken from that row.
                    lID = dstDataset.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Finds the creditor through a subquery on TMS_Subcontractor, so no subcontractor object needs
    ''' to be loaded first. bHeaderOnly is passed straight through to clsCreditor.GetCreditor.
    ''' </summary>
    Public Shared Function GetCreditor(ByVal lSubcontractorID As Long, ByVal typConnection As clsConnectionVars, Optional bHeaderOnly As Boolean = False) As cls_Creditor
        ' A blank creditor is returned if building the condition or the lookup throws.
        GetCreditor = New cls_Creditor
        Dim sCondition = ""
        Try
            sCondition &= ""
            ' For subcontractor 7, the condition reads " WHERE [ID] = ( SELECT CreditorID FROM
            ' TMS_Subcontractor WHERE ID = 7 ) ". An unknown ID makes the subquery yield NULL,
            ' which matches no creditor.
            sCondition &= " WHERE [ID] = ( "
            sCondition &= "     SELECT CreditorID "
            sCondition &= "     FROM TMS_Subcontractor "
            sCondition &= "     WHERE ID = " & lSubcontractorID
            sCondition &= " ) "
            GetCreditor = clsCreditor.GetCreditor(sCondition, typConnection, bHeaderOnly)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
