Imports DBConnector
Imports CentralHandlerLibrary
Imports System.Data.SqlClient
Imports ManageParameters

Partial Public Class clsConsignment
    Implements AdvancedTextBox.iGetDetails
#Region "iGetDetails"

    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            'If our search field is code and it's empty then we obviously won't find anything!
            If eSearch = AdvancedTextBox.eSearchField.Code And sCode = "" Then
                Return False
            End If

            'Build our search SQL
            sSQL &= " SELECT TOP 2 "
            sSQL &= "  [TMS_Consignment].[ID] "
            sSQL &= ", [TMS_Consignment].[Consignment_Number] "
            sSQL &= ", [TMS_Consignment].[Consignment_Reference] "
            sSQL &= " FROM [TMS_Consignment] "

            'Do we want to search by ID or by Code/Desc
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID search ignores the code, description and search box values.
                sSQL &= " WHERE [TMS_Consignment].[ID] = " & lID
            Else
                'Get Details by Code or Desc or both!
                If sCode = "" And sDescription = "" And sSearch1 = "" And sSearch2 = "" Then
                    'no code, desc or search boxes given... so no data!
                    Return False
                End If

                sSQL &= " WHERE "

                'If we are searching and have code and others fill, we need a Where clause and from then on, ANDS
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " [TMS_Consignment].[Consignment_Number] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " [TMS_Consignment].[Consignment_Reference] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                If sSearch1 <> "" Then
                    'Search Text Box 1, has something in it!
                    sSQL &= "AND TMS_Consignment.DebtorID = " & chlHandler.DatabaseObject.Str2SQL(sSearch1)
                End If
            End If

            'Get the data in a dataset and check we have data to use
            Dim dsData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Error   'Error? Call it!
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ' No match returns False and leaves the ByRef arguments unchanged.
                Case TrueFalseErrorType.True    'Dataset is empty
                    Return False
                Case TrueFalseErrorType.False   'If not Empty then extract the data
                    'Check we have single row 
                    If dsData.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    'write the data in our parms and make sure the return is true
                    sCode = dsData.Tables(0).Rows(0).Item("Consignment_Number")
                    sDescription = dsData.Tables(0).Rows(0).Item("Consignment_Reference")
                    lID = dsData.Tables(0).Rows(0).Item("ID")

                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        'End of function catch all
        Return False
    End Function

#End Region
#Region "Populate functions / Set object functions"

    ''' <summary>
    ''' Returns the quote's consignment number. A missing quote or a database error gives "". An
    ''' exception gives Nothing, the String default. lQuoteID is not changed.
    ''' </summary>
    Public Shared Function GetCNQuoteNo(ByRef lQuoteID As Long, ByVal typConnection As clsConnectionVars) As String
        Try
            Dim sSQL As String = ""

            sSQL += " SELECT TOP 1 "
            sSQL += " Consignment_Number "
            sSQL += " FROM TMS_CNQuote "
            sSQL += " WHERE ID = " & lQuoteID


            Dim dsQuote As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsQuote)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return ""
                Case TrueFalseErrorType.True
                    Return ""
                Case TrueFalseErrorType.False
                    'Datarow is first row of our single row dateset
                    Return dsQuote.Tables(0).Rows(0).Item("Consignment_Number")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        'End of function catch all
    End Function

    ''' <summary>
    ''' Populate Sender details in to specified Consignment Object.
    ''' </summary>
    ''' <param name="lSenderReceiverID">SenderReceiver ID to get data from</param>
    ''' <param name="bIsSender">Is it a sender record</param>
    ''' <param name="typConsignment">Consignment Object to populate Sender information into</param>
    ''' <param name="typConnection">Connectionvars object containing object references</param>
    ''' <returns>Populates typConsignment and returns a boolean indicating function success</returns>
    ''' <remarks>This function requires the sender receiver object class in the same NameSpace(currently DBStructures)</remarks>
    Public Shared Function SetSenderReceiverToConsignmentType(ByVal lSenderReceiverID As Long, ByVal bIsSender As Boolean, ByRef typConsignment As cls_TMS_Consignment, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnRet As Boolean = False

        Try 'Get sendRec object so we know the ID is valid
            Dim typSenderReceiver As cls_SenderReceiver = clsSenderReceiver.GetSenderReceiver(lSenderReceiverID, typConnection)
            If bIsSender Then
                typConsignment.SenderID = typSenderReceiver.ID
                typConsignment.SenderName = typSenderReceiver.Name
                typConsignment.SenderContactName = typSenderReceiver.ContactPerson
                typConsignment.SenderAddress = typSenderReceiver.Address
                ' Reads the ID from the address just assigned above, so the address line must come
                ' first.
                typConsignment.SenderAddressID = typConsignment.SenderAddress.ID
                typConsignment.SenderManAddress = 0
                typConsignment.SenderAreaID = typSenderReceiver.PickupDeliveryAreaID
                ' Direct delivery turns off auto pickup and delivery and uses the pickup depot for
                ' delivery. PickupDepotID must already be set on the consignment before this call.
                ' A No flag only skips this block, so values set earlier on the consignment are
                ' not reset.
                If typSenderReceiver.DirectDeliveryFlag = DBConnector.YesNoType.Yes Then
                    typConsignment.DirectDeliveryFlag = DBConnector.YesNoType.Yes
                    typConsignment.AutoPickup = 0
                    typConsignment.AutoDelivery = 0
                    typConsignment.DeliveryDepotID = typConsignment.PickupDepotID
                End If
                ' Runs after SenderAreaID is set so the area lookup sees the new ID.
                PopulateSenderArea(typConsignment, typConnection)

            Else
                'Optional Receiver
                typConsignment.ReceiverID = typSenderReceiver.ID
                typConsignment.ReceiverName = typSenderReceiver.Name
                typConsignment.ReceiverContactName = typSenderReceiver.ContactPerson
                typConsignment.ReceiverAddress = typSenderReceiver.Address
                typConsignment.ReceiverAddressID = typConsignment.ReceiverAddress.ID
                typConsignment.ReceiverManAddress = 0
                typConsignment.ReceiverAreaID = typSenderReceiver.PickupDeliveryAreaID
                ' Runs after ReceiverAreaID is set so the area lookup sees the new ID.
                PopulateReceiverArea(typConsignment, typConnection)
            End If
            blnRet = True
        Catch ex As Exception 'Error somewhere
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRet
    End Function


    ''' <summary>
    ''' Check to see if a Consignment is in the Shipping Route.
    ''' </summary>
    ''' <param name="lConsignmentID">Consignment ID to Check</param>
    ''' <param name="typConnection">Standard connection vars</param>
    ''' <returns>True for in the Shipping Route, Fale if not found or error</returns>
    Public Shared Function IsShippingConsignment(ByVal lConsignmentID As Long, _
                                                 ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnRet As Boolean = False

        Try
            ' IDs below 1 return False without querying.
            If lConsignmentID < 1 Then Exit Try     'Just get Out...
            'Make the SQL string
            Dim sSQL As String = ""
            With typConnection.dbcConnector
                sSQL += "DECLARE @ConsignmentID AS BIGINT" & vbCrLf
                sSQL += "SET @ConsignmentID = " & lConsignmentID & vbCrLf
                sSQL += "SELECT" & vbCrLf
                sSQL += "	TOP 1 RouteHeader.ID" & vbCrLf
                sSQL += "FROM" & vbCrLf
                sSQL += "	TMS_ManifestLine ManifestLine" & vbCrLf
                sSQL += "	INNER JOIN TMS_Manifest Manifest ON " & vbCrLf
                sSQL += "	(" & vbCrLf
                sSQL += "		ManifestLine.ConsignmentID = @ConsignmentID " & vbCrLf
                sSQL += "		AND ManifestLine.ManifestID = Manifest.ID" & vbCrLf
                sSQL += "	)" & vbCrLf
                ' The enum value is concatenated into the SQL as its number and compared with the
                ' IsShipping column. One manifest line on a shipping route is enough for True.
                sSQL += "	INNER JOIN RouteHeader ON (Manifest.RouteCodeID = RouteHeader.ID AND RouteHeader.IsShipping = " & TrueFalseErrorType.True & ")" & vbCrLf
                'Have a Dataset, deal with it
                Dim dsRet As DataSet = .GetDataSet(sSQL)
                'Is the I/O connection set up above ok?
                Select Case .DatasetIsEmpty(dsRet)
                    Case TrueFalseErrorType.False : blnRet = True
                    Case TrueFalseErrorType.True : blnRet = False
                    ' An error is reported and blnRet stays False, so callers cannot tell an error
                    ' from "not shipping".
                    Case TrueFalseErrorType.Error : typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnRet
    End Function

    ''' <summary>
    ''' Searches for Parent a Consignment or another Consignment
    ''' </summary>
    ''' <param name="lConsignmentId"></param>
    ''' <param name="typConnection"></param>
    ''' <returns>if the consignment is parent or child returns true</returns>
    ''' <remarks></remarks>
    Public Shared Function GetConsignmentConsolidateFlag(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try

            ' setup the SQL.
            Dim sSQL As String = ""
            sSQL = "SELECT IsConsolidatedChild, ConsolidatedParentID FROM TMS_Consignment WHERE ID = " & lConsignmentID
            ' Get the data from the connector.
            Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' check whats returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False

                    ' fill rows.
                    Dim rowData As DataRow = dsData.Tables(0).Rows.Item(0)

                    ' True for either side of a consolidation: a child flagged Yes, or a record
                    ' that points at a parent ID.
                    If rowData("IsConsolidatedChild") = DBConnector.YesNoType.Yes Or
                        rowData("ConsolidatedParentID") > 0 Then

                        Return True
                    Else
                        Return False
                    End If

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region
#Region "Print functions"

    ''' <summary>
    ''' The plain overload uses the form's default icon and destination.
    ''' </summary>
    Public Shared Sub PrintConsignment(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars)
        Try
            ' create a form.
            Dim frmICSForms As New clsICSForms(typConnection, enumICSFormsReportItem.Consignment)
            ' check if there are copies to be done on the consignment.
            Dim clsCopiesColl As List(Of clsICSForms.CopyDetail) = GetConsignmentCopies(typConnection)
            ' see if there are any copies to be done.
            If clsCopiesColl.Count > 0 Then
                ' set the copies.
                frmICSForms.CopyControl = clsCopiesColl
            End If
            ' load the form and pass in the arguments.
            frmICSForms.Criteria("ConsignmentID") = lConsignmentID
            ' Legacy arguments carry the ID for older report formats. Criteria carries it for the
            ' rest.
            frmICSForms.SetLegacyArguments(lConsignmentID)

            frmICSForms.Print()
            ' Dispose is reached only after a successful Print.
            frmICSForms.Dispose()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a selected consignment form, with the selected window icon.
    ''' </summary>
    ''' <param name="lConsignmentID">The consignment ID to print.</param>
    ''' <param name="icoFormIcon">The icon to display in the window/tab.</param>
    ''' <param name="typConnection">The connection object.</param>
    ''' <remarks></remarks>
    Public Shared Sub PrintConsignment(ByVal lConsignmentID As Long, ByVal icoFormIcon As System.Drawing.Icon, ByVal typConnection As clsConnectionVars)
        Try
            ' create a form.
            Dim frmICSForms As New clsICSForms(typConnection, icoFormIcon, enumICSFormsReportItem.Consignment)
            ' check if there are copies to be done on the consignment.
            Dim clsCopiesColl As List(Of clsICSForms.CopyDetail) = GetConsignmentCopies(typConnection)
            ' see if there are any copies to be done.
            If clsCopiesColl.Count > 0 Then
                ' set the copies.
                frmICSForms.CopyControl = clsCopiesColl
            End If
            ' load the form and pass in the arguments.
            frmICSForms.Criteria("ConsignmentID") = lConsignmentID
            frmICSForms.SetLegacyArguments(lConsignmentID)

            frmICSForms.Print()
            frmICSForms.Dispose()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a selected consignment form, with the selected window icon, to the selected printer.
    ''' </summary>
    ''' <param name="lConsignmentID">The consignment ID to print.</param>
    ''' <param name="icoFormIcon">The icon to display in the window/tab.</param>
    ''' <param name="pstSettings">The printer settings to print to.</param>
    ''' <param name="typConnection">The connection object.</param>
    ''' <remarks></remarks>
    Public Shared Sub PrintConsignment(ByVal lConsignmentID As Long, ByVal icoFormIcon As System.Drawing.Icon, ByVal pstSettings As System.Drawing.Printing.PrinterSettings, ByVal typConnection As clsConnectionVars)
        Try
            ' create a form.
            Dim frmICSForms As New clsICSForms(typConnection, icoFormIcon, enumICSFormsReportItem.Consignment, enumICSFormsOutputDestination.DirectToPrinter)
            ' check if there are copies to be done on the consignment.
            Dim clsCopiesColl As List(Of clsICSForms.CopyDetail) = GetConsignmentCopies(typConnection)
            ' see if there are any copies to be done.
            If clsCopiesColl.Count > 0 Then
                ' set the copies.
                frmICSForms.CopyControl = clsCopiesColl
            End If
            'Set the Printing to The selected Printer
            frmICSForms.PrinterSettings = pstSettings
            ' load the form and pass in the arguments.
            frmICSForms.Criteria("ConsignmentID") = lConsignmentID
            frmICSForms.SetLegacyArguments(lConsignmentID, pstSettings)
            ' print.
            frmICSForms.Print()
            ' dispose.
            frmICSForms.Dispose()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a selected consignment form, with the selected window icon, to the selected printer from a list of Consignment Ids.
    ''' </summary>
    ''' <param name="lstConsignmentID">The consignments to print.</param>
    ''' <param name="icoFormIcon">The Icon to use.</param>
    ''' <param name="pstSettings">The printer settings to print to.</param>
    ''' <param name="typConnection">The connection object.</param>
    Public Shared Sub PrintConsignment(ByVal lstConsignmentID As List(Of Long), ByVal icoFormIcon As System.Drawing.Icon, ByVal pstSettings As System.Drawing.Printing.PrinterSettings, ByVal typConnection As clsConnectionVars)
        Try
            ' create a form.
            Dim frmICSForms As New clsICSForms(typConnection, icoFormIcon, enumICSFormsReportItem.Consignment, enumICSFormsOutputDestination.DirectToPrinter)
            ' check if there are copies to be done on the consignment.
            Dim clsCopiesColl As List(Of clsICSForms.CopyDetail) = GetConsignmentCopies(typConnection)
            ' see if there are any copies to be done.
            If clsCopiesColl.Count > 0 Then
                ' set the copies.
                frmICSForms.CopyControl = clsCopiesColl
            End If
            'Set the Printing to The selected Printer
            frmICSForms.PrinterSettings = pstSettings
            ' load the form and pass in the arguments.
            Select Case frmICSForms.ReportFormat
                Case enumICSFormsReportFormat.DataWizard
                    frmICSForms.Criteria("ConsignmentID") = lstConsignmentID
                    frmICSForms.Print()
                Case Else
                    'Old style (frx)
                    For i As Integer = 0 To lstConsignmentID.Count - 1
                        If lstConsignmentID(i).ToString <> "" Then
                            ' print.
                            frmICSForms.Criteria("ConsignmentID") = lstConsignmentID(i)
                            frmICSForms.SetLegacyArguments(lstConsignmentID(i), pstSettings)
                            frmICSForms.Print()
                        End If
                    Next
            End Select
            ' dispose.
            frmICSForms.Dispose()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Prints a selected consignment label form.
    ''' </summary>
    ''' <param name="lConsignmentID">The consignment ID to print.</param>
    ''' <param name="typConnection">The connection vars object.</param>
    ''' <param name="bPrintToPrinter">Set default of false to request dialog or true to print direct to default printer.</param>
    Public Shared Sub PrintConsignmentLabels(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bPrintToPrinter As Boolean = False)

        Try
            Dim lngGPCID As Long = 0  'Global Preference ID
            Dim strGPCLP As String = "" 'Printer Name
            Dim blnPrinterExists As Boolean
            Dim blnInAdaptor As Boolean

            'get the label form to use
            Dim lngFRM_HDR_ID = GetConsignmentSubcontractorConsignmentLabelPrintFormID(lConsignmentID, typConnection, lngGPCID, strGPCLP, blnInAdaptor)

            ' A form header ID above 0 means a label form is configured for this consignment.
            ' lngGPCID, strGPCLP and blnInAdaptor are filled by the lookup above.
            If lngFRM_HDR_ID > 0 Then
                'POD flag enabled and default forms entry exists...
                'override the original call to get labels programatically
                If bPrintToPrinter And Not blnInAdaptor Then

                    Dim pstSettings As New System.Drawing.Printing.PrinterSettings

                    If strGPCLP <> "" Then
                        'Check the printer is installed
                        Using mosPrinters As New System.Management.ManagementObjectSearcher("Select * from Win32_Printer")
                            Using mocPrinters As System.Management.ManagementObjectCollection = mosPrinters.Get()
                                For Each moPrinter As System.Management.ManagementObject In mocPrinters
                                    Using moPrinter
                                        If moPrinter("name").ToString.ToLower = strGPCLP.ToLower Then
                                            blnPrinterExists = True
                                            Exit For
                                        End If
                                    End Using
                                Next
                            End Using
                        End Using
                    End If

                    ' If the configured printer is not installed or not named, pstSettings stays
                    ' as a new PrinterSettings, which targets the system default printer.
                    If blnPrinterExists Then

                        pstSettings = New System.Drawing.Printing.PrinterSettings

                        pstSettings.PrinterName = strGPCLP

                    End If

                    clsCommonFunctions.GenericPrintICSForm(typConnection, enumICSFormsReportItem.Consignment_Label,
                                    "ConsignmentID", CLng(lConsignmentID), pstSettings, enumICSFormsOutputDestination.DirectToPrinter, 1, lngFRM_HDR_ID, Nothing)

                Else
                    clsCommonFunctions.GenericPrintICSForm(typConnection, enumICSFormsReportItem.Consignment_Label,
                                    "ConsignmentID", CLng(lConsignmentID), Nothing, enumICSFormsOutputDestination.Unknown, 1, lngFRM_HDR_ID, Nothing)

                End If
            Else
                'Use original call to get labels as none reconfigured in Global preferences
                clsCommonFunctions.GenericPrintICSForm(typConnection, enumICSFormsReportItem.Consignment_Label,
                                "ConsignmentID", CLng(lConsignmentID), Nothing, enumICSFormsOutputDestination.Unknown, 1, 0, Nothing)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Get a list of form copies for the consignment form.
    ''' </summary>
    ''' <param name="typConnection">The connection object.</param>
    ''' <returns>A populated list of form copies.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetConsignmentCopies(ByVal typConnection As clsConnectionVars) As List(Of clsICSForms.CopyDetail)
        ' create the list.
        Dim clsReturn As New List(Of clsICSForms.CopyDetail)
        ' get the copies parameters and param values.
        Try
            ' get the consignment defaults to see if we do multiple copies.
            ' -- see if the parameters have already been loaded into memory.
            Dim cls_typConsignmentDefaults As clsDefaultValueVar = _typConsignmentDefaults(typConnection)

            ' see if we we need to do multiple copies.
            If cls_typConsignmentDefaults.GetValue_DefaultValue("CN_MULTIPLECOPIES") = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ReturnTypes.ID) Then
                ' get the copies.
                Dim dsCopies As DataSet = typConnection.prmParameters.GetParamDataset("CONSIGNMENT_COPIES", True, True)
                If typConnection.dbcConnector.DatasetIsEmpty(dsCopies) = TrueFalseErrorType.Error Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' On an error, or on an exception below, the list is still returned, empty or
                    ' part-filled, never Nothing.
                    Exit Function
                End If
                ' loop through the copies to build up the collection.
                Dim clsCopy As clsICSForms.CopyDetail
                ' One copy per row of CONSIGNMENT_COPIES. Three rows give three CopyDetail items,
                ' each headed with that row's Description.
                For I As Integer = 0 To dsCopies.Tables(0).Rows.Count - 1
                    ' set the copy details.
                    clsCopy = New clsICSForms.CopyDetail
                    ' set the copy details.
                    clsCopy.CopyHeader = dsCopies.Tables(0).Rows(I)("Description").ToString
                    clsReturn.Add(clsCopy)
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' return the collection.
        Return clsReturn
    End Function

    ''' <summary>
    ''' Updates the Consignment record to show it has/has not been printed.
    ''' </summary>
    ''' <param name="lConsignmentID">The record being updated.</param>
    ''' <param name="ynPrinted">The flag value reflecting whether it has been printed.</param>
    ''' <param name="typConnection">The connection object.</param>
    ''' <remarks></remarks>
    Public Shared Sub UpdatePrintedFlag(ByVal lConsignmentID As Long, ByVal ynPrinted As YesNoType, ByVal typConnection As clsConnectionVars)
        Try
            ' create a variable for the SQL string.
            Dim sSQL As String = ""
            ' get the SQL.
            sSQL = GetSQL_UpdatePrintedFlag(lConsignmentID, ynPrinted, typConnection)
            ' execute the SQL and check the result.
            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            'Set the Assigned User To current user
            If ynPrinted = DBConnector.YesNoType.Yes Then SetAssignedToCurrentUser(lConsignmentID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Updates the Consignment records to show they have/have not been printed.
    ''' </summary>
    ''' <param name="lConsignmentIDs">The record(s) being updated.</param>
    ''' <param name="ynPrinted">The flag value reflecting whether it has been printed.</param>
    ''' <param name="typConnection">The connection object.</param>
    ''' <remarks></remarks>
    Public Shared Sub UpdatePrintedFlag(ByVal lConsignmentIDs As List(Of Long), ByVal ynPrinted As YesNoType, ByVal typConnection As clsConnectionVars)
        Try
            ' loop through each ID and do an update.
            For Each lConsignmentID As Long In lConsignmentIDs
                UpdatePrintedFlag(lConsignmentID, ynPrinted, typConnection)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub IncrementLabelPrintCounter(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars)
        Try
            ' create a variable for the SQL string.
            Dim sSQL As String = ""

            'increment the consignment label print counter
            sSQL = "UPDATE TMS_Consignment SET LabelPrintCount = LabelPrintCount + 1 WHERE ID = " & lConsignmentID

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

            'Set the Assigned User To current user
            SetAssignedToCurrentUser(lConsignmentID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub IncrementLabelPrintCounter(ByVal lConsignmentIDs As Dictionary(Of Long, String), ByVal typConnection As clsConnectionVars)
        Try
            ' loop through each ID and do an update.
            For Each lConsignmentID As Long In lConsignmentIDs.Keys
                IncrementLabelPrintCounter(lConsignmentID, typConnection)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Sub IncrementLabelPrintCounter(ByVal lConsignmentIDs As List(Of Long), ByVal typConnection As clsConnectionVars)
        Try
            ' loop through each ID and do an update.
            For Each lConsignmentID As Long In lConsignmentIDs
                IncrementLabelPrintCounter(lConsignmentID, typConnection)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Set the Assigned User To current user
    ''' </summary>
    ''' <param name="lConsignmentID"></param>
    ''' <param name="typConnection"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetAssignedToCurrentUser(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""

            ' Uses the logged-in handler's user ID.
            sSQL = "UPDATE TMS_Consignment SET AssignedToID = " & typConnection.chlHandler.UserID

            sSQL &= " FROM TMS_Consignment "

            sSQL &= " WHERE ID = " & lConsignmentID

            ' Only reassigns a consignment whose current holder is one of the system users
            ' configured for EDI, web or executable entry. A consignment already assigned to a
            ' real user keeps that user, and an unassigned one (0) stays unassigned. DefaultID > 0
            ' leaves out entry preferences that are not set.
            sSQL &= " AND AssignedToID > 0 AND AssignedToID IN("
            sSQL &= "   SELECT DefaultID FROM ClientPreferences WHERE FieldName IN("
            sSQL &= "'CONSIGNMENT_ENTRY_EDI_SYSTEM_USER' "
            sSQL &= ", 'CONSIGNMENT_ENTRY_WEB_SYSTEM_USER' "
            sSQL &= ", 'CONSIGNMENT_ENTRY_EXE_SYSTEM_USER' "
            sSQL &= " ) AND DefaultID > 0) "

            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region
#Region "Get Defaults"

    ''' <summary>
    ''' Get the days before the delivery date.
    ''' </summary>
    ''' <param name="typConnection">The connection object.</param>
    ''' <returns>The number of days.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDeliveryDays(ByVal typConnection As clsConnectionVars) As Integer
        Try
            ' get the param.
            Dim typDeliveryDays As cls_Param = clsParamVar.GetClass(typConnection, "SYS_PREFERENCES", ReturnTypes.Description, "CN_DELIVERDAYS", False)
            Dim intDeliveryDays As Integer
            ' check if the param is set.
            If typDeliveryDays.FlagField1 = 1 Then
                ' we are using the param - set it to use it.
                intDeliveryDays = typDeliveryDays.NumField1
            Else
                ' we're not using it.
                intDeliveryDays = 0
            End If
            ' return the value.
            Return intDeliveryDays

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Get the default number of days in a working week.
    ''' </summary>
    ''' <param name="typConnection">The connection object.</param>
    ''' <returns>The default number of days of the working week (5 or 7).</returns>
    ''' <remarks></remarks>
    Public Shared Function GetWorkingDays(ByVal typConnection As clsConnectionVars) As Integer
        Try
            Dim intDefaultWorkingDays As Integer = clsParamVar.GetValue(typConnection, "SYS_PREFERENCES", ReturnTypes.Description, "CN_NUM_WORKING_DAYS", ReturnTypes.Value, False, False)

            ' 0 means not set, so 5 is used. A stored 7 is returned as 7. An exception returns 0,
            ' the Integer default, not 5.
            If intDefaultWorkingDays = 0 Then
                intDefaultWorkingDays = 5
            End If
            ' return the value.
            Return intDefaultWorkingDays

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region


End Class
