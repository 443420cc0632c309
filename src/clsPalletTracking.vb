''' <summary>
''' Shared helpers that read, build and run statements for WMS_PalletTracking. Each row ties
''' quantities of one pallet type to a document through ReferenceTypeID and ReferenceID.
''' </summary>
Public Class clsPalletTracking

#Region "Populate Type"
    ''' <summary>
    ''' Returns a cls_WMS_PalletTracking structure filled with data read from the input DataView
    ''' </summary>
    ''' <param name="dtvLines">DataView: it must be filled with records from WMS_PalletTracking table</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <param name="iRow">The row from which data must be read</param>
    Public Shared Function Populate_WMS_PalletTracking(ByVal dtvLines As DataView,
                                             ByVal typConnection As clsConnectionVars,
                                             ByVal iRow As Integer) As cls_WMS_PalletTracking
        ' Never returns Nothing. A missing view or table reports the connector's last error. An
        ' iRow at or beyond Count returns the defaults silently, so an ID of 0 tells the caller
        ' that no row was read.
        Dim dtrRow As DataRowView
        Dim typWMS_PalletTracking As New cls_WMS_PalletTracking

        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                If dtvLines.Count > iRow Then
                    dtrRow = dtvLines.Item(iRow)
                    ' Columns are converted implicitly, so a DBNull in any numeric column throws
                    ' into the Catch. Fields read before it keep their values and the rest stay at
                    ' their defaults.
                    typWMS_PalletTracking.ID = dtrRow.Item("ID")
                    typWMS_PalletTracking.ReferenceTypeID = dtrRow.Item("ReferenceTypeID")
                    typWMS_PalletTracking.ReferenceID = dtrRow.Item("ReferenceID")
                    typWMS_PalletTracking.PalletTypeID = dtrRow.Item("PalletTypeID")
                    typWMS_PalletTracking.QtyIn = dtrRow.Item("QtyIn")
                    typWMS_PalletTracking.QtyOut = dtrRow.Item("QtyOut")
                    typWMS_PalletTracking.QtyExchange = dtrRow.Item("QtyExchange")
                    ' ToString turns a DBNull transfer number into an empty string instead of
                    ' throwing.
                    typWMS_PalletTracking.PalletTransferNo = dtrRow.Item("PalletTransferNo").ToString
                End If
            End If
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return typWMS_PalletTracking
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Update a record on WMS_PalletTracking table using the information contained in the passed structure.
    ''' </summary>
    ''' <param name="typWMS_PalletTracking">cls_WMS_PalletTracking structure containing new data to be saved in the table</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <returns>TRUE if succeded, FALSE otherwise</returns>
    Public Shared Function UpdateWMS_PalletTracking(ByVal typWMS_PalletTracking As cls_WMS_PalletTracking,
                                              ByVal typConnection As clsConnectionVars) As Boolean
        ' Runs the update in its own transaction. Unlike the insert, the connector's stored error
        ' is left in place after being reported here.
        Dim blnOK As Boolean = False
        Dim strSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_WMS_PalletTracking(typWMS_PalletTracking, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' The commit result replaces blnOK, so a failed commit is rolled back and reported
            ' like a failed statement.
            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction
            End If

            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Exp As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Insert a new record in WMS_PalletTracking table using the information contained in the passed structure.
    ''' </summary>
    ''' <param name="typWMS_PalletTracking">cls_WMS_PalletTracking structure containing the data to be saved in the table</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <returns>TRUE if succeded, FALSE otherwise</returns>
    Public Shared Function InsertWMS_PalletTracking(ByVal typWMS_PalletTracking As cls_WMS_PalletTracking,
                                              ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Dim strSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_WMS_PalletTracking(typWMS_PalletTracking, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)

            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction
            End If

            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Cleared after reporting so that later callers of GetErrorException do not see
                ' this failure again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch Exp As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function
#End Region

#Region "RelatedData"
    ''' <summary>
    ''' Save all records for a specific type
    ''' </summary>
    ''' <param name="eReferenceType">Reference type</param>
    ''' <param name="lDocumentID">Document ID</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <param name="lstPalletTracking">List of linked records</param>
    ''' <returns>True or False</returns>
    Public Shared Function SaveDocumentPalletTrackingRecords(ByVal eReferenceType As ePalletTrackingReferenceType,
                                                             ByVal lDocumentID As Long,
                                                             ByVal lstPalletTracking As List(Of cls_WMS_PalletTracking),
                                                             ByVal typConnection As clsConnectionVars) As Boolean
        ' Replaces every pallet record of one document with the list. It opens no transaction and
        ' never commits or rolls back. The delete and inserts run in whatever transaction the
        ' caller holds, and the caller decides from the result whether to commit.
        Dim blnOK As Boolean = False
        Dim strSQL As String = ""

        Try
            ' The enum value is mapped to the stored ReferenceTypeID through the
            ' PALLET_TRACK_REFERENCE_TYPE parameter. Both the delete and every insert use this
            ' mapped value.
            Dim lReferenceTypeID As Long = clsParamVar.GetID(typConnection, "PALLET_TRACK_REFERENCE_TYPE", eReferenceType, ManageParameters.ReturnTypes.NumField1, False)

            ' The delete comes first so the list becomes the full set. With an empty list the
            ' document ends with no records, and the result is that of the delete.
            strSQL = "DELETE FROM WMS_PalletTracking WHERE ReferenceTypeID = " & lReferenceTypeID & " AND ReferenceID = " & lDocumentID
            blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not blnOK Then Return False

            For Each ptrack As cls_WMS_PalletTracking In lstPalletTracking
                ' The list entries are changed in place. Whatever document or type they held
                ' before is overwritten, and the caller sees the new values.
                ptrack.ReferenceID = lDocumentID
                ptrack.ReferenceTypeID = lReferenceTypeID

                ' ID is not written by the insert, so every entry is stored as a new row whatever
                ' its ID.
                strSQL = GetSQL_Insert_WMS_PalletTracking(ptrack, typConnection)
                blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)
                ' Stops at the first failed insert and returns False. The delete and earlier
                ' inserts are not undone here.
                If Not blnOK Then Exit For
            Next
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
            ' The failure is reported, but nothing is rolled back in this method.
            blnOK = False
        End Try

        Return blnOK
    End Function
#End Region

#Region "Query"
    ''' <summary>
    ''' Return the SQL string to insert a new record into the mentioned table.
    ''' </summary>
    ''' <param name="typWMS_PalletTracking">cls_WMS_PalletTracking structure containing data to be inserted in the table</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    Public Shared Function GetSQL_Insert_WMS_PalletTracking(ByVal typWMS_PalletTracking As cls_WMS_PalletTracking,
                                              ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""

        Try
            With typWMS_PalletTracking
                ' ID is left out of the column list, so the structure's ID has no effect on the
                ' inserted row.
                strReturn = " INSERT INTO [WMS_PalletTracking] "
                strReturn = strReturn & " ( "
                strReturn = strReturn & "  [ReferenceTypeID] "
                strReturn = strReturn & ", [ReferenceID] "
                strReturn = strReturn & ", [PalletTypeID] "
                strReturn = strReturn & ", [QtyIn] "
                strReturn = strReturn & ", [QtyOut] "
                strReturn = strReturn & ", [QtyExchange] "
                strReturn = strReturn & ", [PalletTransferNo] "
                strReturn = strReturn & " ) "
                strReturn = strReturn & " VALUES "
                strReturn = strReturn & " ( "
                strReturn = strReturn & "  " & .ReferenceTypeID
                strReturn = strReturn & ", " & .ReferenceID
                strReturn = strReturn & ", " & .PalletTypeID
                strReturn = strReturn & ", " & .QtyIn.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn = strReturn & ", " & .QtyOut.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn = strReturn & ", " & .QtyExchange.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' PalletTransferNo is the only text column and the only value passed through
                ' Str2SQL. The numeric fields are appended as they are.
                strReturn = strReturn & ", " & typConnection.dbcConnector.Str2SQL(.PalletTransferNo)
                strReturn = strReturn & " ) "
            End With
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
            ' An empty string is the failure result for every statement builder in this class.
            strReturn = ""
        End Try

        Return strReturn
    End Function


    ''' <summary>
    ''' Return the SQL string to update an existing record into WMS_PalletTracking table.
    ''' </summary>
    ''' <param name="typWMS_PalletTracking">cls_WMS_PalletTracking structure containing data to be updated in the table</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    Public Shared Function GetSQL_Update_WMS_PalletTracking(ByVal typWMS_PalletTracking As cls_WMS_PalletTracking,
                                              ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""

        Try
            With typWMS_PalletTracking
                ' Overwrites every column except ID, including ReferenceTypeID and ReferenceID. A
                ' partly filled structure writes its defaults over the stored values.
                strReturn = " UPDATE [WMS_PalletTracking] "
                strReturn = strReturn & " SET "
                strReturn = strReturn & "  [ReferenceTypeID] = " & .ReferenceTypeID
                strReturn = strReturn & ", [ReferenceID] = " & .ReferenceID
                strReturn = strReturn & ", [PalletTypeID] = " & .PalletTypeID
                strReturn = strReturn & ", [QtyIn] = " & .QtyIn.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn = strReturn & ", [QtyOut] = " & .QtyOut.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn = strReturn & ", [QtyExchange] = " & .QtyExchange.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn = strReturn & ", [PalletTransferNo] = " & typConnection.dbcConnector.Str2SQL(.PalletTransferNo)
                strReturn = strReturn & " WHERE "
                strReturn = strReturn & " [ID] "
                strReturn = strReturn & " = "
                strReturn = strReturn & .ID
            End With
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
            strReturn = ""
        End Try

        Return strReturn
    End Function


    ''' <summary>
    ''' Return the SQL string to delete an existing record from WMS_PalletTracking table.
    ''' </summary>
    ''' <param name="typWMS_PalletTracking">cls_WMS_PalletTracking structure containing data relating to the table to be deleted</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    Public Shared Function GetSQL_Delete_WMS_PalletTracking(ByVal typWMS_PalletTracking As cls_WMS_PalletTracking,
                                              ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""

        Try
            ' DELETE without FROM is valid T-SQL. Only the row with the structure's ID is
            ' targeted.
            strReturn = " DELETE [WMS_PalletTracking] "
            strReturn = strReturn & " WHERE "
            strReturn = strReturn & " [ID] = " & typWMS_PalletTracking.ID
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
            strReturn = ""
        End Try

        Return strReturn
    End Function


    ''' <summary>
    ''' Returns the SQL string that allows to read table records using passed condition
    ''' </summary>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <param name="sCondition">SQL string containing (optional) filter/ordering condition</param>
    ''' <returns>SQL string</returns>
    Public Shared Function GetSQL_WMS_PalletTracking(ByVal typConnection As clsConnectionVars,
                                            Optional ByVal sCondition As String = "") As String
        ' sCondition is appended verbatim after the FROM clause, so it must carry its own WHERE or
        ' ORDER BY keyword. An empty condition selects every row.
        Dim strReturn As String = ""

        Try
            strReturn = " SELECT "
            strReturn = strReturn & "  [ID] "
            strReturn = strReturn & ", [ReferenceTypeID] "
            strReturn = strReturn & ", [ReferenceID] "
            strReturn = strReturn & ", [PalletTypeID] "
            strReturn = strReturn & ", [QtyIn] "
            strReturn = strReturn & ", [QtyOut] "
            strReturn = strReturn & ", [QtyExchange] "
            strReturn = strReturn & ", [PalletTransferNo] "
            strReturn = strReturn & " FROM [WMS_PalletTracking] "
            strReturn = strReturn & sCondition
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
            strReturn = ""
        End Try

        Return strReturn
    End Function

#End Region

End Class
''' <summary>
''' One WMS_PalletTracking row. Quantities are Double, and PalletTransferNo starts as an empty
''' string rather than Nothing.
''' </summary>
Public Class cls_WMS_PalletTracking
    Public ID As Long
    Public ReferenceTypeID As Long
    Public ReferenceID As Long
    Public PalletTypeID As Long
    Public QtyIn As Double
    Public QtyOut As Double
    Public QtyExchange As Double
    Public PalletTransferNo As String = ""
End Class
