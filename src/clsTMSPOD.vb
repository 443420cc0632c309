Imports System.Reflection
Imports DBConnector

''' <summary>
''' Proofs of delivery taken on the transport devices (table TMS_POD), and the scan log and depot
''' alert that go with pickups.
''' </summary>
Public Class clsTMSPOD

    ''' <summary>
    ''' The first TMS_POD row that sWhereClause selects (for example "WHERE ID = 5"), or an empty
    ''' POD (ID 0). bGetSignature also reads the signature image; bGetConsignment fills the
    ''' unmapped ConsignmentID (the first consignment linked to the POD) and its ManifestID.
    ''' </summary>
    Public Shared Function GetTMSPOD(ByVal sWhereClause As String, ByVal typConnection As clsConnectionVars, ByVal bGetSignature As Boolean, ByVal bGetConsignment As Boolean) As cls_TMS_POD
        Dim typPOD As New cls_TMS_POD
        Try
            Dim dsPOD As DataSet = typConnection.dbcConnector.GetDataSet("SELECT TOP 1 * FROM [TMS_POD] " & sWhereClause)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsPOD)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Dim rowPOD As DataRow = dsPOD.Tables(0).Rows(0)
                    With typPOD
                        .ID = CLng(ColumnValue(rowPOD, "ID", 0))
                        .DriverID = CLng(ColumnValue(rowPOD, "DriverID", 0))
                        .DateSigned = CDate(ColumnValue(rowPOD, "DateSigned", Date.MinValue))
                        .ReceivedBy = CStr(ColumnValue(rowPOD, "ReceivedBy", ""))
                        .ConditionID = CLng(ColumnValue(rowPOD, "ConditionID", 0))
                        .ConditionNote = CStr(ColumnValue(rowPOD, "ConditionNote", ""))
                        .Latitude = CDbl(ColumnValue(rowPOD, "Latitude", 0))
                        .Longitude = CDbl(ColumnValue(rowPOD, "Longitude", 0))
                        .DateArrived = CDate(ColumnValue(rowPOD, "DateArrived", Date.MinValue))
                        If bGetSignature AndAlso ColumnValue(rowPOD, "SignatureImage", Nothing) IsNot Nothing Then
                            .SignatureImage = clsImages.BytesToImage(CType(rowPOD("SignatureImage"), Byte()), typConnection)
                        End If
                        If bGetConsignment Then
                            Dim lstConsignmentIDs As List(Of Long) = clsCNItemLine.GetConsignmentListForPODs(.ID, typConnection)
                            If lstConsignmentIDs.Count > 0 Then
                                .ConsignmentID = lstConsignmentIDs(0)
                                .ManifestID = CLng(ColumnValue(rowPOD, "ManifestID", 0))
                            End If
                        End If
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPOD
    End Function

    ''' <summary>
    ''' Logs a scan of every item of the consignment with the action given, on the manifest, for
    ''' lUserID (0: the connection's user). With bInTransaction the rows join the open transaction.
    ''' </summary>
    Public Shared Function InsertBarcodeScanLog(ByVal typConnection As clsConnectionVars, ByVal bInTransaction As Boolean, ByVal lConsignmentID As Long, ByVal lManifestID As Long, ByVal eAction As eBarcodeScanAction, ByVal lUserID As Long) As Boolean
        Dim bReturn As Boolean = True
        Try
            Dim dtvItems As DataView = clsCNItemLine.GetConsignmentItems(lConsignmentID, typConnection)
            If dtvItems.Table Is Nothing Then Return False
            Dim lScanActionID As Long = clsParamVar.GetID(typConnection, "BARCODE_SCAN_ACTION", eAction)
            For iRow As Integer = 0 To dtvItems.Count - 1
                Dim typItem As cls_TMS_CNItemLine = clsCNItemLine.Populate_TMS_CNItemLine(dtvItems, typConnection, iRow)
                If typItem.Barcode = "" Then Continue For
                Dim typLog As New cls_BarcodeScanLog
                With typLog
                    .Barcode = typItem.Barcode
                    .ScanDate = Date.Now
                    .UserID = If(lUserID > 0, lUserID, typConnection.chlHandler.UserID)
                    .ManifestID = lManifestID
                    .ScanActionID = lScanActionID
                    .ScanQuantity = 1
                    .CNItemLineID = typItem.ID
                    ._ConsignmentID = lConsignmentID
                    ._ManifestID = lManifestID
                End With
                bReturn = InsertBarcodeScanLog(typLog, typConnection, bInTransaction)
                If Not bReturn Then Exit For
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Writes one scan log row. With bInTransaction it runs inside the caller's open transaction,
    ''' which the caller commits or rolls back; otherwise it is saved in a transaction of its own.
    ''' </summary>
    Public Shared Function InsertBarcodeScanLog(ByVal typLog As cls_BarcodeScanLog, ByVal typConnection As clsConnectionVars, ByVal bInTransaction As Boolean) As Boolean
        If Not bInTransaction Then Return clsBarcodeScanLog.InsertBarcodeScanLog(typLog, typConnection)
        Try
            Dim sSQL As String = clsBarcodeScanLog.GetSQL_Insert_BarcodeScanLog(typLog, typConnection)
            If sSQL = "" Then Return False
            If typConnection.dbcConnector.ExecTransaction(sSQL) Then Return True
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Tells the pickup depot of each rejected pickup by email: one mail a POP, to the depot's
    ''' default email address, through the depot alert mail set-up (EMAILING_TYPE
    ''' DepotNonDeliveryAlert). A depot with no address is skipped.
    ''' </summary>
    Public Shared Sub SendDepotRejectPickupAlert(ByVal lstPOPIDs As List(Of Long), ByVal typConnection As clsConnectionVars)
        Try
            Dim lEmailSetupID As Long = CLng(Val(typConnection.prmParameters.GetParamID("EMAILING_TYPE", ManageParameters.SearchParam_Types.NumField1, eEmailingType.DepotNonDeliveryAlert, ManageParameters.SearchParam_SortByTypes.ID)))
            Dim sProfileName As String = ""
            Dim sSMTPServer As String = ""
            With typConnection.prmParameters.GetParamClass("EMAIL_SETUP", ManageParameters.SearchParam_SortByTypes.Code, lEmailSetupID)
                sProfileName = .Description
                sSMTPServer = .TextField1
            End With
            Dim objMail As New clsMail(sSMTPServer, typConnection)

            For Each lPOPID As Long In lstPOPIDs
                Dim typPOP As cls_TMSPOP = clsTMSPOP.GetTMS_POP(lPOPID, typConnection)
                If typPOP Is Nothing OrElse typPOP.ConsignmentID = 0 Then Continue For
                Dim typConsignment As cls_TMS_Consignment = clsConsignment.GetConsignment(typPOP.ConsignmentID, typConnection, True)
                Dim typEmail As cls_Email = clsEmail.GetDefaultEmail(ReferenceType.DEPOT, typConsignment.PickupDepotID, typConnection)
                If typEmail Is Nothing OrElse typEmail.EmailAddress = "" Then Continue For

                Dim sReason As String = clsParamVar.GetValue(typConnection, clsParamVar.GetParamName(typConnection, typPOP.ReasonID), ManageParameters.ReturnTypes.ID, typPOP.ReasonID, ManageParameters.ReturnTypes.Description)
                Dim sSubject As String = typConnection.chlHandler.GetMLMessage("DepotRejectPickupAlertSubject", typConsignment.Consignment_Number)
                Dim sBody As String = typConnection.chlHandler.GetMLMessage("DepotRejectPickupAlertMessage", typConsignment.Consignment_Number, sReason, typPOP.ReasonNote, Format(typPOP.DateTime, "dd/MM/yyyy HH:mm"))
                objMail.SendMail(sSubject, sBody, sProfileName, typEmail.EmailAddress, "", "", True, Nothing)
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>The column's value, or oDefault where the table has no such column or it is NULL.</summary>
    Private Shared Function ColumnValue(ByVal rowData As DataRow, ByVal sColumn As String, ByVal oDefault As Object) As Object
        If Not rowData.Table.Columns.Contains(sColumn) OrElse IsDBNull(rowData(sColumn)) Then Return oDefault
        Return rowData(sColumn)
    End Function

End Class
