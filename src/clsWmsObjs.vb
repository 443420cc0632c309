''' <summary>
''' Shared helpers for WMS_ProdWHPickFace, the minimum and maximum quantity of a product warehouse
''' at its bin location. SaveProdWHPickFace keeps one record per ProductWarehouseID by reusing an
''' existing row's ID.
''' </summary>
Public Class clsProdWHPickFace

#Region "Populate Type"
    ''' <summary>
    ''' Returns a cls_WMS_ProdWHPickFace structure filled with data read from the input DataSet
    ''' </summary>
    ''' <param name="dtsDataset">Dataset: it must be filled with records from WMS_ProdWHPickFace table</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <param name="iRow">Optional parameter (default = 0). The row from which data must be read</param>
    ''' <returns>cls_WMS_ProdWHPickFace structure filled with data.</returns>
    Public Shared Function Populate_WMS_ProdWHPickFace(ByVal dtsDataset As DataSet,
                                             ByVal typConnection As clsConnectionVars,
                                             Optional ByVal iRow As Integer = 0) As cls_WMS_ProdWHPickFace

        ' Never returns Nothing. An empty dataset returns the defaults silently, and an error
        ' result from DatasetIsEmpty reports the connector's error. Only the first table is read.
        Dim typProdWHPickFace As New cls_WMS_ProdWHPickFace
        Dim dtrRow As DataRow
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False
                    ' An iRow beyond the rows throws into the Catch, so the caller gets the
                    ' defaults with ID 0.
                    dtrRow = dtsDataset.Tables(0).Rows(iRow)
                    'impostazione dei dati del record nella struttura
                    typProdWHPickFace.ID = dtrRow.Item("ID")
                    typProdWHPickFace.ProductWarehouseID = dtrRow.Item("ProductWarehouseID")
                    typProdWHPickFace.BinLocationID = dtrRow.Item("BinLocationID")
                    typProdWHPickFace.MinQuantity = dtrRow.Item("MinQuantity")
                    typProdWHPickFace.MaxQuantity = dtrRow.Item("MaxQuantity")
                    ' LastUpdated is the only column checked for DBNull, and when null it keeps
                    ' Date's default. A DBNull in any other column throws into the Catch, leaving
                    ' later fields at their defaults.
                    If Not IsDBNull(dtrRow.Item("LastUpdated")) Then typProdWHPickFace.LastUpdated = dtrRow.Item("LastUpdated")
                    typProdWHPickFace.LastUserID = dtrRow.Item("LastUserID")
                    typProdWHPickFace.Active = dtrRow.Item("Active")
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return typProdWHPickFace
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Update a record on WMS_ProdWHPickFace table using the information contained in the passed structure.
    ''' </summary>
    ''' <param name="typWMS_ProdWHPickFace">cls_WMS_ProdWHPickFace structure containing new data to be saved in the table</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <returns>TRUE if succeded, FALSE otherwise</returns>
    Public Shared Function UpdateWMS_ProdWHPickFace(ByVal typWMS_ProdWHPickFace As cls_WMS_ProdWHPickFace,
                                              ByVal typConnection As clsConnectionVars) As Boolean
        ' Runs the update in its own transaction. The statement sets LastUpdated to server time
        ' and may replace LastUserID with the session user. The connector's stored error is not
        ' cleared after reporting.
        Dim blnOK As Boolean = False
        Dim strSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_WMS_ProdWHPickFace(typWMS_ProdWHPickFace, typConnection)
            blnOK = typConnection.dbcConnector.ExecTransaction(strSQL)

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
            blnOK = False
        End Try

        Return blnOK
    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Insert a new record in WMS_ProdWHPickFace table using the information contained in the passed structure.
    ''' </summary>
    ''' <param name="typWMS_ProdWHPickFace">cls_WMS_ProdWHPickFace structure containing the data to be saved in the table</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <returns>TRUE if succeded, FALSE otherwise</returns>
    Public Shared Function InsertWMS_ProdWHPickFace(ByVal typWMS_ProdWHPickFace As cls_WMS_ProdWHPickFace,
                                              ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Dim strSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_WMS_ProdWHPickFace(typWMS_ProdWHPickFace, typConnection)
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
            blnOK = False
        End Try

        Return blnOK
    End Function
#End Region

#Region "Save"
    ''' <summary>
    ''' Checks the ID value of the passed structure: if it's 0, the record of the same product warehouse is looked up and its ID is taken;
    ''' if none exists, a new record will be created on the database table. On the other side, if ID differs from 0,
    ''' it'll update an existing record on the DB table.
    ''' </summary>
    ''' <param name="typWMS_ProdWHPickFace">cls_WMS_ProdWHPickFace structure containing data to be saved in the database table</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <returns>TRUE if succeded, FALSE otherwise</returns>
    Public Shared Function SaveProdWHPickFace(ByVal typWMS_ProdWHPickFace As cls_WMS_ProdWHPickFace,
                                              ByVal typConnection As clsConnectionVars) As Boolean
        ' With ID 0 it first looks up an existing record for the same ProductWarehouseID and, if
        ' one is found, takes its ID. The call then updates that row instead of inserting a second
        ' one. For example, ID 0 with ProductWarehouseID 12, where row 5 already holds warehouse
        ' 12, becomes an update of row 5.
        Dim blnOK As Boolean
        Dim strSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction() 'Inizio la transazione

            'determino quale tipo di salvataggio va fatto
            If typWMS_ProdWHPickFace.ID = 0 Then
                ' Only the first returned row is used. If several rows share the product warehouse
                ' and there is no ORDER BY, which one is taken is not fixed. A failed lookup is
                ' reported inside the call and returns ID 0, which leads to an insert.
                Dim typCheck As cls_WMS_ProdWHPickFace = GetWMS_ProdWHPickFace($"WHERE ProductWarehouseID = {typWMS_ProdWHPickFace.ProductWarehouseID}", typConnection)
                ' The caller's structure receives the found ID. After an insert its ID stays 0,
                ' because the new ID is not read back.
                If typCheck.ID > 0 Then typWMS_ProdWHPickFace.ID = typCheck.ID
            End If
            If typWMS_ProdWHPickFace.ID = 0 Then
                'E' un nuovo record: inserimento
                strSQL = GetSQL_Insert_WMS_ProdWHPickFace(typWMS_ProdWHPickFace, typConnection)
            Else
                'record esistente: modifica
                strSQL = GetSQL_Update_WMS_ProdWHPickFace(typWMS_ProdWHPickFace, typConnection)
            End If
            ' The statement runs in the transaction opened above, and a failed commit is handled
            ' like a failed statement.
            blnOK = typConnection.dbcConnector.ExecTransaction(strSQL) 'eseguo

            If blnOK Then
                blnOK = typConnection.dbcConnector.CommitTransaction
            End If

            If Not blnOK Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch Exp As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
            ' Ensures an exception is reported as failure even when blnOK was already True, for
            ' example when the commit throws.
            blnOK = False
        End Try

        Return blnOK
    End Function
#End Region

#Region "Query"
    ''' <summary>
    ''' Return the SQL string to insert a new record into the mentioned table.
    ''' </summary>
    ''' <param name="typWMS_ProdWHPickFace">cls_WMS_ProdWHPickFace structure containing data to be inserted in the table</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    Public Shared Function GetSQL_Insert_WMS_ProdWHPickFace(ByVal typWMS_ProdWHPickFace As cls_WMS_ProdWHPickFace,
                                              ByVal typConnection As clsConnectionVars) As String
        ' On failure this returns a call to LogCriticalError naming this method instead of an
        ' empty string, so a caller executing the result runs that procedure. The same holds for
        ' every statement builder in this class.
        Dim strReturn As String = ""

        Try
            With typWMS_ProdWHPickFace
                strReturn = " INSERT INTO [WMS_ProdWHPickFace] "
                strReturn = strReturn & " ( "
                strReturn = strReturn & "  [ProductWarehouseID] "
                strReturn = strReturn & ", [BinLocationID] "
                strReturn = strReturn & ", [MinQuantity] "
                strReturn = strReturn & ", [MaxQuantity] "
                ' LastUpdated and LastUserID are taken from the structure here, while the update
                ' sets them from the server clock and the session. A new structure's LastUpdated
                ' is Date's default unless it is set.
                strReturn = strReturn & ", [LastUpdated] "
                strReturn = strReturn & ", [LastUserID] "
                strReturn = strReturn & ", [Active] "
                strReturn = strReturn & " ) "
                strReturn = strReturn & " VALUES "
                strReturn = strReturn & " ( "
                strReturn = strReturn & "  " & .ProductWarehouseID
                strReturn = strReturn & ", " & .BinLocationID
                strReturn = strReturn & ", " & .MinQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn = strReturn & ", " & .MaxQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn = strReturn & ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
                strReturn = strReturn & ", " & .LastUserID
                ' CInt writes the numeric value of the YesNoType enum.
                strReturn = strReturn & ", " & CInt(.Active)
                strReturn = strReturn & " ) "
            End With
        Catch Exp As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return strReturn
    End Function


    ''' <summary>
    ''' Return the SQL string to update an existing record into WMS_ProdWHPickFace table.
    ''' </summary>
    ''' <param name="typWMS_ProdWHPickFace">cls_WMS_ProdWHPickFace structure containing data to be updated in the table</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    Public Shared Function GetSQL_Update_WMS_ProdWHPickFace(ByVal typWMS_ProdWHPickFace As cls_WMS_ProdWHPickFace,
                                              ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""

        Try
            With typWMS_ProdWHPickFace
                strReturn = " UPDATE [WMS_ProdWHPickFace] "
                strReturn = strReturn & " SET "
                strReturn = strReturn & "  [ProductWarehouseID] = " & .ProductWarehouseID
                strReturn = strReturn & ", [BinLocationID] = " & .BinLocationID
                strReturn = strReturn & ", [MinQuantity] = " & .MinQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturn = strReturn & ", [MaxQuantity] = " & .MaxQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' Server time is written, and the structure's LastUpdated is ignored.
                strReturn = strReturn & ", [LastUpdated] = GetDate()"
                ' The session user wins when its UserID is positive. With 0 or less, the
                ' structure's LastUserID is kept.
                If typConnection.chlHandler.UserID > 0 Then
                    strReturn = strReturn & ", [LastUserID] = " & typConnection.chlHandler.UserID
                Else
                    strReturn = strReturn & ", [LastUserID] = " & .LastUserID
                End If
                strReturn = strReturn & ", [Active] = " & CInt(.Active)
                strReturn = strReturn & " WHERE "
                strReturn = strReturn & " [ID] "
                strReturn = strReturn & " = "
                strReturn = strReturn & .ID
            End With
        Catch Exp As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return strReturn
    End Function


    ''' <summary>
    ''' Return the SQL string to delete an existing record from WMS_ProdWHPickFace table.
    ''' </summary>
    ''' <param name="typWMS_ProdWHPickFace">cls_WMS_ProdWHPickFace structure containing data relating to the table to be deleted</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    Public Shared Function GetSQL_Delete_WMS_ProdWHPickFace(ByVal typWMS_ProdWHPickFace As cls_WMS_ProdWHPickFace,
                                              ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""

        Try
            strReturn = " DELETE [WMS_ProdWHPickFace] "
            strReturn = strReturn & " WHERE "
            strReturn = strReturn & " [ID] = " & typWMS_ProdWHPickFace.ID
        Catch Exp As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return strReturn
    End Function


    ''' <summary>
    ''' Returns the SQL string that allows to read table records using passed condition
    ''' </summary>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <param name="sCondition">SQL string containing (optional) filter/ordering condition</param>
    ''' <returns>SQL string</returns>
    Public Shared Function GetSQL_WMS_ProdWHPickFace(ByVal typConnection As clsConnectionVars,
                                            Optional ByVal sCondition As String = "") As String
        ' sCondition is appended verbatim after the FROM clause, which ends with a space, so it
        ' needs its own WHERE or ORDER BY keyword. An empty condition selects every row.
        Dim strReturn As String = ""

        Try
            strReturn = " SELECT "
            strReturn = strReturn & "  [ID] "
            strReturn = strReturn & ", [ProductWarehouseID] "
            strReturn = strReturn & ", [BinLocationID] "
            strReturn = strReturn & ", [MinQuantity] "
            strReturn = strReturn & ", [MaxQuantity] "
            strReturn = strReturn & ", [LastUpdated] "
            strReturn = strReturn & ", [LastUserID] "
            strReturn = strReturn & ", [Active] "
            strReturn = strReturn & " FROM [WMS_ProdWHPickFace] "
            strReturn = strReturn & sCondition
        Catch Exp As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return strReturn
    End Function


    ''' <summary>
    ''' Returns a filled structure with data contained in the WMS_ProdWHPickFace table for the record matching passed ID
    ''' </summary>
    ''' <param name="lProdWHPickFaceID">ID of the record to be read</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <returns>cls_WMS_ProdWHPickFace structure filled with data</returns>
    Public Shared Function GetWMS_ProdWHPickFace(ByVal lProdWHPickFaceID As Long,
                                              ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHPickFace

        ' Passing the ID as a String would select the search-clause overload instead, so the
        ' argument must be numeric.
        Dim typProdWHPickFace As New cls_WMS_ProdWHPickFace
        Try
            typProdWHPickFace = GetWMS_ProdWHPickFace($" WHERE [ID] = {lProdWHPickFaceID}", typConnection)
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return typProdWHPickFace

    End Function
    ''' <summary>
    ''' Returns a filled structure with data contained in the WMS_ProdWHPickFace table for the first record matching passed search clause
    ''' </summary>
    ''' <param name="sSearchClause">SQL string containing filter condition</param>
    ''' <param name="typConnection">Database connection and other user information</param>
    ''' <returns>cls_WMS_ProdWHPickFace structure filled with data</returns>
    Public Shared Function GetWMS_ProdWHPickFace(ByVal sSearchClause As String,
                                              ByVal typConnection As clsConnectionVars) As cls_WMS_ProdWHPickFace

        ' Only the first row of the result is used. The linked product warehouse is loaded only
        ' for a positive ProductWarehouseID. Otherwise _ProductWarehouse stays the empty instance
        ' from its initializer.
        Dim typProdWHPickFace As New cls_WMS_ProdWHPickFace
        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_WMS_ProdWHPickFace(typConnection, sSearchClause)
            typProdWHPickFace = Populate_WMS_ProdWHPickFace(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
            If typProdWHPickFace.ProductWarehouseID > 0 Then typProdWHPickFace._ProductWarehouse = clsProductWarehouse.GetWMS_ProdWH(typConnection, typProdWHPickFace.ProductWarehouseID,
                                                                                                                                      True)
        Catch Exp As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Critical)
        End Try

        Return typProdWHPickFace

    End Function
#End Region

End Class
''' <summary>
''' One WMS_ProdWHPickFace row. Active defaults to YES, and _ProductWarehouse is never part of the
''' insert or update statements.
''' </summary>
Public Class cls_WMS_ProdWHPickFace
    Public ID As Long
    Public ProductWarehouseID As Long
    Public BinLocationID As Long
    Public MinQuantity As Double
    Public MaxQuantity As Double
    Public LastUpdated As Date
    Public LastUserID As Long
    Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes


    Public _ProductWarehouse As cls_WMS_ProdWH = New cls_WMS_ProdWH


End Class
