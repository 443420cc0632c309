' Reads, writes and manages bulk pick slip rows in CustomerOrderBulkSlip by building SQL text,
' running it through the connection's connector and mapping result rows into
' cls_CustomerOrderBulkSlip objects. Single-slip reads go from the ID overload of
' GetCustomerOrderBulkSlip to the clause overload, then through GetSQL_CustomerOrderBulkSlip and
' Populate_CustomerOrderBulkSlip. Inserting depends on call order: InsertCustomerOrderBulkSlip
' declares @OrderNo in the same batch before the INSERT text that references it. Cancelling and
' unassigning check the slip's current state first and explain a refusal through multilingual
' messages. Lock checks, stock shortage lookup, consignment label printing and the iGetDetails
' lookup use the same connection object, and errors go to its handler instead of propagating to
' the caller.
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters
Imports DBStructure.clsCommonFunctions
Imports ICS_Security
Imports ICS_Enums
Imports DevExpress.XtraRichEdit.Model
Imports StdGrid.clsGridInfo
Imports DevExpress.XtraScheduler.Native
Imports DevExpress.XtraRichEdit.Layout
Imports DBStructure.clsCommonParameters

''' <summary>
''' Every member except GetDetails is Shared. GetDetails is an instance method because the
''' AdvancedTextBox.iGetDetails interface requires one, so a lookup control needs an instance of
''' this class.
''' </summary>
Public Class clsCustomerOrderBulkSlip : Implements AdvancedTextBox.iGetDetails

    Private _bAbort As Boolean

    ''' <summary>
    ''' Fills a new object from row lRow of the dataset's first table. For example, lRow = 2 reads
    ''' the third row. When the dataset is empty or reports an error, the untouched new object is
    ''' returned. If a numeric column holds DBNull, the CLng call throws and the object comes back
    ''' only partly filled. Only the four date columns are checked for DBNull. LabelsVerifiedFlag is
    ''' read here, but neither the insert SQL nor the update SQL writes it.
    ''' </summary>
    Public Shared Function Populate_CustomerOrderBulkSlip(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_CustomerOrderBulkSlip

        Dim typReturnType As cls_CustomerOrderBulkSlip = New cls_CustomerOrderBulkSlip
        Dim drwData As DataRow

        Try

            ' DatasetIsEmpty reports three states. True means no rows, False means at least one
            ' row, and any other value means the query failed.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                    'No action if it was deleted
                Case TrueFalseErrorType.False
                    ' lRow is narrowed to Integer for the row index. An index past the last row
                    ' throws, and the Catch below handles it.
                    drwData = dtsDataset.Tables(0).Rows(CInt(lRow))

                    With typReturnType
                        .ID = CLng(drwData.Item("ID"))
                        .SlipNumber = drwData.Item("SlipNumber").ToString()

                        If Not IsDBNull(drwData.Item("OrderDate")) Then
                            .OrderDate = CDate(drwData.Item("OrderDate"))
                        End If

                        .StatusID = CLng(drwData.Item("StatusID"))
                        If Not IsDBNull(drwData.Item("DateRequired")) Then
                            .DateRequired = CDate(drwData.Item("DateRequired"))
                        End If
                        If Not IsDBNull(drwData.Item("DateCreated")) Then
                            .DateCreated = CDate(drwData.Item("DateCreated"))
                        End If
                        If Not IsDBNull(drwData.Item("LastUpdated")) Then
                            .LastUpdated = CDate(drwData.Item("LastUpdated"))
                        End If
                        .LastUserID = CLng(drwData.Item("LastUserID"))
                        .AssignedToID = CLng(drwData.Item("AssignedToID"))
                        .WarehouseID = CLng(drwData.Item("WarehouseID"))
                        .PrincipalID = CLng(drwData.Item("PrincipalID"))
                        .ReceiverID = CLng(drwData.Item("ReceiverID"))
                        .ManifestID = CLng(drwData.Item("ManifestID"))
                        ' The flag columns are stored as integers and are turned into YesNoType
                        ' through an Integer cast.
                        .PrintNeededFlag = CType(CInt(drwData.Item("PrintNeededFlag")), YesNoType)
                        .ManifestCounter = CInt(drwData.Item("ManifestCounter"))
                        .LabelsVerifiedFlag = CType(CInt(drwData.Item("LabelsVerifiedFlag")), YesNoType)
                        .PrintAscendingFlag = CType(CInt(drwData.Item("PrintAscendingFlag")), YesNoType)
                    End With

                Case Else
                    'Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try


        Return typReturnType


    End Function


    ''' <summary>
    ''' Rewrites the slip's row from the object's current values and returns the result of ExecSQL.
    ''' When ExecSQL returns False, the connector's last error is passed to the handler.
    ''' </summary>
    Public Shared Function UpdateCustomerOrderBulkSlip(ByVal typCustomerOrderBulkSlip As cls_CustomerOrderBulkSlip, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Update_CustomerOrderBulkSlip(typCustomerOrderBulkSlip, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If bReturn = False Then
                'Error
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try


        Return bReturn


    End Function


    Public Shared Function InsertCustomerOrderBulkSlip(ByVal typCustomerOrderBulkSlip As cls_CustomerOrderBulkSlip, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL &= "DECLARE @OrderNo as nvarchar(20)" & vbNewLine
            ' GenerateNumber's result is placed inside parentheses as a scalar expression. It is
            ' then assigned to an nvarchar(20) variable, so a longer slip number would be cut
            ' short.
            sSQL &= "SET @OrderNo = (" & GenerateNumber(typConnection, "CUSTOMER_ORDER_BULK_SLIP") & ")" & vbNewLine

            sSQL &= GetSQL_Insert_CustomerOrderBulkSlip(typCustomerOrderBulkSlip, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If bReturn Then
                'Set the main ID
                typCustomerOrderBulkSlip.ID = typConnection.dbcConnector.Identity()

            End If

            ' The manifest reset runs only after a successful insert and only when a manifest is
            ' linked. Its ExecSQL result is not captured, so the return value reflects the insert
            ' alone.
            If bReturn And typCustomerOrderBulkSlip.ManifestID > 0 Then

                sSQL = "UPDATE TMS_Manifest SET LabelsVerifiedFlag = 0 WHERE ID = " & typCustomerOrderBulkSlip.ManifestID
                typConnection.dbcConnector.ExecSQL(sSQL)

            End If

            If bReturn = False Then
                'Error
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)

        End Try


        Return bReturn


    End Function

    ''' <summary>
    ''' Runs the DELETE built by GetSQL_Delete_CustomerOrderBulkSlip and returns what ExecSQL
    ''' reports. A False result from ExecSQL is returned without calling the error handler.
    ''' </summary>
    Public Shared Function DeleteCustomerOrderBulkSlip(ByVal lCustomerOrderBulkSlipID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Delete_CustomerOrderBulkSlip(lCustomerOrderBulkSlipID, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try


        Return bReturn


    End Function

    ''' <summary>
    ''' Two checks must pass before a slip is cancelled. First, the slip must not be assigned to
    ''' anyone; if it is, the message names the slip and the assigned user. Second, the slip must
    ''' still be in Entered status. The cancelling update and the clearing of BulkPickSlipID on
    ''' every linked customer order go to CompleteTransaction as one string, so both are handled
    ''' together.
    ''' </summary>
    Public Shared Function CancelCustomerOrderBulkPickSlip(lBulkPickSlipID As Long, typConnection As clsConnectionVars) As Boolean

        Dim typBulkSlip As cls_CustomerOrderBulkSlip
        Dim sSQL As String = ""
        Dim typUser As ICS_Security.cls_User

        Try

            typBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lBulkPickSlipID, typConnection)
            If typBulkSlip.AssignedToID > 0 Then
                typUser = ICS_Security.clsUser.GetUser(typBulkSlip.AssignedToID)
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrderBulkSlip_1", vbExclamation + vbOKOnly, {typBulkSlip.SlipNumber, typUser.Username})
                Return False
            End If
            ' Status values are parameter IDs, not raw enum numbers. Each one is looked up through
            ' clsParamVar.GetID from the CUSTOMER_ORDER_PHYSICAL_STATUS group before it is
            ' compared or written.
            If typBulkSlip.StatusID <> clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Entered) Then
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrderBulkSlip_2", vbExclamation + vbOKOnly, {typBulkSlip.SlipNumber})
                Return False
            End If
            sSQL = "UPDATE CustomerOrderBulkSlip SET StatusID = " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled)
            sSQL &= ", LastUpdated = GetDate() "
            sSQL &= " WHERE ID = " & lBulkPickSlipID & vbNewLine
            ' Every CustomerOrder pointing at this slip is detached by setting its BulkPickSlipID
            ' to 0. The orders themselves are kept and are not cancelled.
            sSQL &= " UPDATE CustomerOrder SET BulkPickSlipID = 0, LastUpdated = GetDate() "
            sSQL &= " FROM CustomerOrder "
            sSQL &= " WHERE BulkPickSlipID = " & lBulkPickSlipID
            Return CompleteTransaction(typConnection, sSQL)

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            Return False
        End Try


        Return False


    End Function

    ''' <summary>
    ''' Only the user currently assigned to a slip can unassign it. For example, if the slip is
    ''' assigned to 7 and the caller passes 5, the method names the assigned user and returns False.
    ''' A matching ID sets AssignedToID to 0, and the ExecSQL result is returned.
    ''' </summary>
    Public Shared Function UnAssignBulkPick(lBulkPickSlipID As Long, lAssignedUserID As Long, typConnection As clsConnectionVars) As Boolean

        Dim typBulkSlip As cls_CustomerOrderBulkSlip
        Dim sSQL As String = ""
        Dim typUser As ICS_Security.cls_User

        Try

            typBulkSlip = clsCustomerOrderBulkSlip.GetCustomerOrderBulkSlip(lBulkPickSlipID, typConnection)
            If typBulkSlip.AssignedToID <> lAssignedUserID Then
                typUser = ICS_Security.clsUser.GetUser(typBulkSlip.AssignedToID)
                typConnection.chlHandler.MLMsg_Handler("clsCustomerOrderBulkSlip_3", vbExclamation + vbOKOnly, {typBulkSlip.SlipNumber, typUser.Username})
                Return False
            End If
            sSQL = "UPDATE CustomerOrderBulkSlip SET AssignedToID = 0, LastUpdated = GetDate() WHERE ID = " & lBulkPickSlipID & vbNewLine
            Return typConnection.dbcConnector.ExecSQL(sSQL)

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return False


    End Function

    Public Shared Function GetSQL_Insert_CustomerOrderBulkSlip(ByVal typCustomerOrderBulkSlip As cls_CustomerOrderBulkSlip, ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try

            With typCustomerOrderBulkSlip

                sReturn = " INSERT INTO [CustomerOrderBulkSlip] "
                sReturn &= " ( "
                sReturn &= "  [SlipNumber] "
                sReturn &= ", [OrderDate] "
                sReturn &= ", [StatusID] "
                sReturn &= ", [DateRequired] "
                sReturn &= ", [DateCreated] "
                sReturn &= ", [LastUpdated] "
                sReturn &= ", [LastUserID] "
                sReturn &= ", [AssignedToID] "
                sReturn &= ", [WarehouseID] "
                sReturn &= ", [PrincipalID] "
                sReturn &= ", [ReceiverID] "
                sReturn &= ", [ManifestID] "
                sReturn &= ", [PrintNeededFlag] "
                sReturn &= ", [ManifestCounter] "
                sReturn &= ", [PrintAscendingFlag] "
                sReturn &= " ) "
                sReturn &= " VALUES "
                sReturn &= " ( "
                sReturn &= "  @OrderNo "

                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.OrderDate)
                ' Numeric IDs are concatenated directly as literals. The YesNoType flags below are
                ' written as their integer values.
                sReturn &= ", " & .StatusID

                sReturn &= ", " & typConnection.dbcConnector.Date2SQL(.DateRequired)
                sReturn &= ", getdate() "
                sReturn &= ", getdate() "
                sReturn &= ", " & .LastUserID
                sReturn &= ", " & .AssignedToID
                sReturn &= ", " & .WarehouseID
                sReturn &= ", " & .PrincipalID
                sReturn &= ", " & .ReceiverID
                sReturn &= ", " & .ManifestID
                sReturn &= ", " & CInt(.PrintNeededFlag)
                sReturn &= ", " & .ManifestCounter
                sReturn &= ", " & CInt(.PrintAscendingFlag)
                sReturn &= " ) "

            End With

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sReturn


    End Function


    ''' <summary>
    ''' Overwrites every stored column except ID, SlipNumber, DateCreated and LabelsVerifiedFlag.
    ''' Any field the caller did not set is written over the stored value. A safe edit therefore
    ''' loads the slip with GetCustomerOrderBulkSlip, changes it, and then updates it.
    ''' </summary>
    Public Shared Function GetSQL_Update_CustomerOrderBulkSlip(ByVal typCustomerOrderBulkSlip As cls_CustomerOrderBulkSlip, ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try

            With typCustomerOrderBulkSlip

                sReturn = " UPDATE [CustomerOrderBulkSlip] " 'SlipNumber is not updateable
                sReturn &= " SET "
                sReturn &= "  [OrderDate] = " & typConnection.dbcConnector.Date2SQL(.OrderDate)

                sReturn &= ", [StatusID] = " & .StatusID

                sReturn &= ", [DateRequired] = " & typConnection.dbcConnector.Date2SQL(.DateRequired)
                sReturn &= ", [LastUpdated] = getdate() "
                sReturn &= ", [LastUserID] = " & .LastUserID
                sReturn &= ", [AssignedToID] = " & .AssignedToID
                sReturn &= ", [WarehouseID] = " & .WarehouseID
                sReturn &= ", [PrincipalID] = " & .PrincipalID
                sReturn &= ", [ReceiverID] = " & .ReceiverID
                sReturn &= ", [ManifestID] = " & .ManifestID
                sReturn &= ", [PrintNeededFlag] = " & CInt(.PrintNeededFlag)
                sReturn &= ", [ManifestCounter] = " & .ManifestCounter
                sReturn &= ", [PrintAscendingFlag] = " & CInt(.PrintAscendingFlag)
                sReturn &= " WHERE "
                sReturn &= " [ID] "
                sReturn &= " = "
                sReturn &= .ID

            End With

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sReturn


    End Function

    ''' <summary>
    ''' Removes only the slip row. Unlike CancelCustomerOrderBulkPickSlip, it leaves
    ''' CustomerOrder.BulkPickSlipID values pointing at the removed ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_CustomerOrderBulkSlip(ByVal lCustomerOrderBulkSlipID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sReturn As String = ""

        Try

            sReturn = " DELETE [CustomerOrderBulkSlip] "
            sReturn &= " WHERE "
            sReturn &= " [ID] = " & lCustomerOrderBulkSlipID

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sReturn


    End Function

    ''' <summary>
    ''' The selected column names match those read in Populate_CustomerOrderBulkSlip. sCondition is
    ''' appended exactly as given, so it must carry its own leading space and keyword, for example "
    ''' WHERE [ID] = 5". An empty condition selects every slip.
    ''' </summary>
    Public Shared Function GetSQL_CustomerOrderBulkSlip(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sReturn As String = ""

        Try

            sReturn = " SELECT "
            sReturn &= "  [ID] "
            sReturn &= ", [SlipNumber] "
            sReturn &= ", [OrderDate] "
            sReturn &= ", [StatusID] "
            sReturn &= ", [DateRequired] "
            sReturn &= ", [DateCreated] "
            sReturn &= ", [LastUpdated] "
            sReturn &= ", [LastUserID] "
            sReturn &= ", [AssignedToID] "
            sReturn &= ", [WarehouseID] "
            sReturn &= ", [PrincipalID] "
            sReturn &= ", [ReceiverID] "
            sReturn &= ", [ManifestID] "
            sReturn &= ", [PrintNeededFlag] "
            sReturn &= ", [ManifestCounter] "
            sReturn &= ", [LabelsVerifiedFlag] "
            sReturn &= ", [PrintAscendingFlag] "
            sReturn &= " FROM [CustomerOrderBulkSlip] "
            sReturn &= sCondition

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sReturn


    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause and delegates to the clause overload. An ID with no
    ''' matching row yields a blank object.
    ''' </summary>
    Public Shared Function GetCustomerOrderBulkSlip(ByVal lCustomerOrderBulkSlipID As Long, ByVal typConnection As clsConnectionVars) As cls_CustomerOrderBulkSlip

        Dim typReturnType As New cls_CustomerOrderBulkSlip
        Dim sSQL As String

        Try

            sSQL = " WHERE [ID] = " & lCustomerOrderBulkSlipID
            typReturnType = GetCustomerOrderBulkSlip(sSQL, typConnection)

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typReturnType


    End Function


    ''' <summary>
    ''' Only the first returned row is mapped, because Populate uses its default row 0. A clause
    ''' that matches several slips therefore returns whichever row the server sends first.
    ''' </summary>
    Public Shared Function GetCustomerOrderBulkSlip(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_CustomerOrderBulkSlip

        Dim typReturnType As New cls_CustomerOrderBulkSlip
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_CustomerOrderBulkSlip(typConnection, sSearchClause)
            typReturnType = Populate_CustomerOrderBulkSlip(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typReturnType


    End Function


    ''' <summary>
    ''' Maps every row the clause returns, in query order, by passing each row index to Populate. A
    ''' clause with no matches or a failed query returns an empty list, not Nothing.
    ''' </summary>
    Public Shared Function GetBulkSlipList(ByVal sSearchClause As String, ByVal bHeaderOnly As Boolean, ByVal typConnection As clsConnectionVars) As List(Of cls_CustomerOrderBulkSlip)

        Dim lstBulkSlips As New List(Of cls_CustomerOrderBulkSlip)
        Dim sSQL As String = ""
        Dim dtsData As DataSet
        Dim lCount As Integer

        Try

            sSQL = GetSQL_CustomerOrderBulkSlip(typConnection, sSearchClause)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            'Need to loop here
            Dim typBulkSlip As cls_CustomerOrderBulkSlip

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.True
                    'No records
                Case TrueFalseErrorType.False
                    'Records exist
                    'Loop for all the records retrieved
                    For lCount = 0 To dtsData.Tables(0).Rows.Count - 1

                        typBulkSlip = Populate_CustomerOrderBulkSlip(dtsData, typConnection, lCount)
                        Call lstBulkSlips.Add(typBulkSlip)

                    Next lCount

                Case Else
                    'Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return lstBulkSlips

    End Function

    ''' <summary>
    ''' Non-silent form, so any locked orders are shown to the user. The locked-order text is thrown
    ''' away.
    ''' </summary>
    Public Shared Function CheckBulkSlipOrders(ByVal lstOrders As List(Of Long), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sLockedOrders As String = ""
            Return CheckBulkSlipOrders_Process(lstOrders, typConnection, False, sLockedOrders)
        Catch excError As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Silent callers receive the lock descriptions through sLockedOrders instead of a prompt.
    ''' </summary>
    Public Shared Function CheckBulkSlipOrders(ByVal lstOrders As List(Of Long), ByVal typConnection As clsConnectionVars, ByVal bSilent As Boolean, ByRef sLockedOrders As String) As Boolean
        Try
            Return CheckBulkSlipOrders_Process(lstOrders, typConnection, bSilent, sLockedOrders)
        Catch excError As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Resolves the lock type ID from the RECORD_LOCK_TYPE parameter whose NumField1 equals
    ''' Bulk_Pick_Slip_Creation. Each order counts as locked whenever CheckLock returns anything
    ''' other than False, which includes the error state. In silent mode the method returns False
    ''' with the messages in sLockedOrders. Otherwise the user is asked whether to continue.
    ''' Answering Yes removes the locked IDs from the caller's own list and returns True. For
    ''' example, with {10, 11, 12} and only 11 locked, a Yes leaves {10, 12}.
    ''' </summary>
    Public Shared Function CheckBulkSlipOrders_Process(ByVal lstOrders As List(Of Long), ByVal typConnection As clsConnectionVars, ByVal bSilent As Boolean, ByRef sLockedOrders As String) As Boolean
        Try
            Dim nLockType As Long
            Dim sMsg As New Text.StringBuilder
            Dim sName As String = ""
            ' One order object is reused for every lookup. Its GetDetails call overwrites
            ' sOrderNumber in place for each locked order.
            Dim udtOrder As New clsCustomerOrder
            Dim sOrderNumber As String = ""
            Dim lstLockedOrders As New List(Of Long)

            nLockType = CLng(typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", SearchParam_Types.NumField1, CStr(eRecordLockType.Bulk_Pick_Slip_Creation), SearchParam_SortByTypes.ID))
            For Each lID As Long In lstOrders
                If clsRecordLock.CheckLock(nLockType, lID, False, typConnection, sName) <> TrueFalseErrorType.False Then
                    Call udtOrder.GetDetails(lID, sOrderNumber, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)
                    Call sMsg.AppendLine(typConnection.chlHandler.GetMLMessage("stdLockedBy", {sOrderNumber, sName}))
                    Call lstLockedOrders.Add(lID)
                End If
            Next
            If sMsg.Length > 0 Then
                If bSilent Then
                    sLockedOrders = sMsg.ToString()
                    Return False
                Else
                    If typConnection.chlHandler.MLMsg_Handler("clsCustomerOrderBulkSlip_4", vbQuestion + vbYesNo, {sMsg.ToString()}) = vbYes Then
                        For Each lID As Long In lstLockedOrders
                            Call lstOrders.Remove(lID)
                        Next
                        Return True
                    Else
                        Return False
                    End If
                End If
            Else
                Return True
            End If
        Catch excError As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Returns Nothing for an empty order list. Otherwise it joins the IDs, so {5, 9} becomes "5,
    ''' 9". It then loads the SQL stored for the grid named grdCustmerOrderPickPrompt, replaces the
    ''' %LangID% and %CustomerOrderIDs% tokens, and runs the result as a DataView.
    ''' </summary>
    Public Shared Function FindInsufficientStock(ByVal lstOrders As List(Of Long), ByVal typConnection As clsConnectionVars) As DataView
        Dim dvwReturn As DataView = Nothing
        Try
            Dim sSQL As New Text.StringBuilder
            Dim sIDs As New Text.StringBuilder
            Dim typStatement As cls_SQLStatements

            ' Count is used as a condition, so any nonzero count counts as True.
            If lstOrders.Count Then
                For Each l As Long In lstOrders
                    ' A separator goes before every ID except the first, because the builder is
                    ' empty only on the first pass.
                    If sIDs.Length Then sIDs.Append(", ")
                    sIDs.Append(l)
                Next
                typStatement = clsGridInfo.GetSQLStatement("WHERE Name = 'grdCustmerOrderPickPrompt'", typConnection)
                ' If no SQL is stored for that grid name, no query runs and Nothing is returned.
                If typStatement.SQL_Statement = "" Then Return Nothing

                sSQL.Append(typStatement.SQL_Statement)
                sSQL.Replace("%LangID%", CStr(typConnection.chlHandler.Language.CurrentLanguageID))
                sSQL.Replace("%CustomerOrderIDs%", sIDs.ToString)

                dvwReturn = typConnection.dbcConnector.GetDataView(sSQL.ToString)
                ' A null view or a view with no table is reported as an error, and that value is
                ' still returned.
                If dvwReturn Is Nothing OrElse dvwReturn.Table Is Nothing Then
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch excError As Exception
            'Error
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return dvwReturn
    End Function

    ''' <summary>
    ''' Prints consignment labels for every non-cancelled order on the slip, straight to the printer
    ''' given by pstSettings. The slip is loaded first because its ManifestID is needed in the SQL.
    ''' </summary>
    Public Shared Sub PrintConsignmentLabels(ByVal lBulkPickingSlipID As Long, ByVal typConnection As clsConnectionVars, ByVal pstSettings As Printing.PrinterSettings)
        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet
            Dim lstConsignments As New List(Of Long)
            Dim lstCustomerOrders As New List(Of Long)
            Dim typICSForms As clsICSForms
            Dim typBulkSlip As cls_CustomerOrderBulkSlip = GetCustomerOrderBulkSlip(lBulkPickingSlipID, typConnection)

            sSQL &= " SELECT * FROM ( "
            ' For each order, the consignment is taken from the first consignment line linked
            ' through its order lines. When no such line exists, ISNULL falls back to the order's
            ' own ConsignmentID.
            sSQL &= "SELECT CustomerOrder.ID, CustomerOrder.OrderNo + CustomerOrder.BackOrderNo AS OrderNo" & vbNewLine
            sSQL &= ", ISNULL((SELECT TOP 1 TMS_ConsignmentLine.ConsignmentID FROM TMS_CNItemLine " & vbNewLine
            sSQL &= " INNER JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= " WHERE TMS_CNItemLine.CustomerOrderLineID IN(SELECT ID FROM CustomerOrderLine WHERE CustomerOrderID = CustomerOrder.ID)) " & vbNewLine
            sSQL &= " , CustomerOrder.ConsignmentID  ) AS ConsignmentID " & vbNewLine
            ' OrderPosition is the smallest manifest line position for the consignment joined from
            ' CustomerOrder.ConsignmentID. Sorting on it prints labels in manifest order.
            sSQL &= " ,(SELECT min(orderposition) from TMS_ManifestLine WHERE ManifestID = " & typBulkSlip.ManifestID & " AND ConsignmentID=TMS_Consignment.ID group by ConsignmentID) as OrderPosition"
            sSQL &= " FROM CustomerOrder "
            sSQL &= " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = CustomerOrder.ConsignmentID "
            sSQL &= " WHERE CustomerOrder.BulkPickSlipID = " & lBulkPickingSlipID
            sSQL &= " AND CustomerOrder.OperationalStatusID <> " & clsParamVar.GetID(typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", eCustOrdPhysicalStatus.Cancelled)
            ' Orders whose derived consignment is 0 are dropped before sorting.
            sSQL &= " ) AS Lines where ConsignmentID <> 0 "
            sSQL &= " Order By OrderPosition "
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.True
                    'No records
                Case TrueFalseErrorType.False
                    'Records exist
                    'Loop for all the records retrieved
                    For Each l As DataRow In dtsData.Tables(0).Rows
                        ' The two lists are filled in step from the same row, so position i pairs
                        ' a consignment with its order. A consignment shared by several orders is
                        ' added once for each of those orders.
                        lstConsignments.Add(CLng(l.Item("ConsignmentID")))
                        lstCustomerOrders.Add(CLng(l.Item("ID")))
                    Next

                    ' The Finally block disposes the forms object even when setting the criteria
                    ' or printing throws.
                    typICSForms = New clsICSForms(typConnection, enumICSFormsReportItem.Consignment_Label, enumICSFormsOutputDestination.DirectToPrinter)
                    Try
                        typICSForms.Criteria.Item("ConsignmentID") = lstConsignments
                        typICSForms.Criteria.Item("IsPickedStock") = 1 'send 1 for Picked Stock to skip Pick Ref0 check
                        typICSForms.Criteria.Item("CustomerOrderID") = lstCustomerOrders  'not used in SP just for load
                        typICSForms.SetLegacyArguments(lstConsignments, pstSettings) 'used for printing
                        typICSForms.PrinterSettings = pstSettings
                        typICSForms.Print()
                    Finally
                        typICSForms.Dispose()
                    End Try

                Case Else
                    'Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select


        Catch excError As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub
#Region "Implements"
    Public Event ProcessedCustomerOrder(sender As Object, e As EventArgs)
#End Region

    ''' <summary>
    ''' An ID search reads the slip with that exact ID. Any other search wraps the query in TOP 2 so
    ''' that an ambiguous match can be detected. A code search compares SlipNumber with a quoted
    ''' literal from Str2SQL, and sSearch2 optionally narrows the search to one principal. On
    ''' success, lID and sCode are set from the row and the description is cleared.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As New Text.StringBuilder
            Dim dstDetails As DataSet
            Dim dstState As TrueFalseErrorType

            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL.Append(" SELECT TOP 2 * FROM (")
            End If
            sSQL.Append(" SELECT ")
            sSQL.Append("  [ID] ")
            sSQL.Append(", [SlipNumber] ")
            sSQL.Append(", [PrincipalID] ")
            sSQL.Append(" FROM ")
            sSQL.Append("   [CustomerOrderBulkSlip] ")
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL.Append("WHERE [ID] = " & lID)
            Else
                sSQL.Append(" ) As [CustomerOrderBulkSlip] ")
                sSQL.Append(" WHERE ")
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL.Append(" [SlipNumber] = " & chlHandler.DatabaseObject.Str2SQL(sCode))
                End Select
                ' Val reads the leading number, so "4" adds PrincipalID = 4. An empty or
                ' non-numeric value gives 0 and skips the filter.
                If Val(sSearch2) > 0 Then
                    sSQL.Append(" AND PrincipalID = " & CLng(Val(sSearch2)))
                End If

            End If
            dstDetails = chlHandler.DatabaseObject.GetDataSet(sSQL.ToString)
            dstState = chlHandler.DatabaseObject.DatasetIsEmpty(dstDetails)

            Select Case dstState
                Case TrueFalseErrorType.Error
                    'Error
                    Call chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True 'No record
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the slip number is not unique under the current filter. No row
                    ' is picked in that case.
                    If dstDetails.Tables(0).Rows.Count > 1 Then Return False
                    sCode = CStr(dstDetails.Tables(0).Rows(0).Item("SlipNumber"))
                    sDescription = ""
                    lID = CLng(dstDetails.Tables(0).Rows(0).Item("ID"))
                    Return True
            End Select
        Catch excError As Exception
            Call chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
End Class
