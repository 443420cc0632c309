''' <summary>
''' Resolves the available, cancelled and used consignment-number statuses to the ID and description
''' stored under the CONSIGNMENT_NUMBER_STATUS parameter group, picking each row by its NumField1
''' value of 1, 3 or 2. The constructor loads all three into shared fields.
''' GetConsignmentNumberStatus reads a consignment number's StatusID and matches it against those
''' fields. An instance must therefore be built on a connection before the lookup is called, and
''' every new instance replaces the shared values.
''' </summary>
Public Class clsConsignmentNumberStatus

    'Declare a variable referencing the connection
    Private _typConnection As clsConnectionVars
    'Init the connection and class
    Public Sub New(ByVal typConnection As clsConnectionVars)
        _typConnection = typConnection

        Available = New cls_ConsignmentNumberStatusInfo(eConsignmentNumberStatus.Available, _typConnection)
        Cancel = New cls_ConsignmentNumberStatusInfo(eConsignmentNumberStatus.Cancelled, _typConnection)
        Used = New cls_ConsignmentNumberStatusInfo(eConsignmentNumberStatus.Used, _typConnection)

    End Sub


    Public Class cls_ConsignmentNumberStatusInfo

        ''' <summary>
        ''' Any enum value other than Used and Cancelled, including Available, falls to Case Else
        ''' and loads the NumField1 = 1 row. The same lookup runs twice, ending in SortByTypes.ID
        ''' for the ID and SortByTypes.Description for the text. CLng throws if the first result is
        ''' not numeric.
        ''' </summary>
        Public Sub New(ByVal eStatus As eConsignmentNumberStatus, ByVal typConnection As clsConnectionVars)
            Select Case eStatus
                Case eConsignmentNumberStatus.Used
                    ID = CLng(typConnection.prmParameters.GetParamID("CONSIGNMENT_NUMBER_STATUS", ManageParameters.SearchParam_Types.NumField1, CStr(2), ManageParameters.SearchParam_SortByTypes.ID))
                    Description = typConnection.prmParameters.GetParamID("CONSIGNMENT_NUMBER_STATUS", ManageParameters.SearchParam_Types.NumField1, CStr(2), ManageParameters.SearchParam_SortByTypes.Description)
                Case eConsignmentNumberStatus.Cancelled
                    ID = CLng(typConnection.prmParameters.GetParamID("CONSIGNMENT_NUMBER_STATUS", ManageParameters.SearchParam_Types.NumField1, CStr(3), ManageParameters.SearchParam_SortByTypes.ID))
                    Description = typConnection.prmParameters.GetParamID("CONSIGNMENT_NUMBER_STATUS", ManageParameters.SearchParam_Types.NumField1, CStr(3), ManageParameters.SearchParam_SortByTypes.Description)
                Case Else
                    ID = CLng(typConnection.prmParameters.GetParamID("CONSIGNMENT_NUMBER_STATUS", ManageParameters.SearchParam_Types.NumField1, CStr(1), ManageParameters.SearchParam_SortByTypes.ID))
                    Description = typConnection.prmParameters.GetParamID("CONSIGNMENT_NUMBER_STATUS", ManageParameters.SearchParam_Types.NumField1, CStr(1), ManageParameters.SearchParam_SortByTypes.Description)
            End Select
        End Sub

        Public ID As Long = 0
        Public Description As String = ""

    End Class

    ''' <summary>
    ''' These are shared by all instances and stay Nothing until the first constructor runs. Reading
    ''' .ID before then throws, and GetConsignmentNumberStatus catches that and returns Nothing.
    ''' </summary>
    Public Shared Available As cls_ConsignmentNumberStatusInfo
    Public Shared Cancel As cls_ConsignmentNumberStatusInfo
    Public Shared Used As cls_ConsignmentNumberStatusInfo

    Public Shared Function GetConsignmentNumberStatus(ByVal sConsignmentNumberNo As String, ByVal typConnection As clsConnectionVars) As cls_ConsignmentNumberStatusInfo
        Dim typStatus As cls_ConsignmentNumberStatusInfo
        ' The default is a freshly loaded Available object, not the shared one. It is returned for
        ' an unmatched status ID. After an error Nothing is returned.
        typStatus = New cls_ConsignmentNumberStatusInfo(eConsignmentNumberStatus.Available, typConnection)

        Try
            ' The number is escaped by Str2SQL inside the WHERE clause. The StatusID is compared
            ' by value with the shared IDs in order, so if two statuses shared one ID the earlier
            ' branch would win. For example, with Available.ID 10 and Cancel.ID 11, a StatusID of
            ' 11 returns the shared Cancel object itself, not a copy.
            Dim lStatusID As Long = clsConsignmentNumber.GetConsignmentNumber(" WHERE " & vbNewLine & _
                                                                              " ConsignmentNumber = " & typConnection.dbcConnector.Str2SQL(sConsignmentNumberNo), typConnection).StatusID

            If lStatusID = Available.ID Then
                typStatus = Available

            ElseIf lStatusID = Cancel.ID Then
                typStatus = Cancel

            ElseIf lStatusID = Used.ID Then
                typStatus = Used

            End If

        Catch myEx As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myEx, MsgBoxStyle.Critical)
            typStatus = Nothing
        End Try

        Return typStatus
    End Function

End Class
