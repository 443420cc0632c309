''' <summary>
''' Maps rows of the MFG_TimeCardDetail table to cls_MFG_TimeCardDetail objects and back, using
''' shared methods that build SQL text and pass it to the connector held by a clsConnectionVars. A
''' read goes from GetMFG_TimeCardDetail or GetMFG_TimeCardDetails to GetSQL_MFG_TimeCardDetail,
''' then the connector's GetDataSet, then Populate_MFG_TimeCardDetail for each row. Each write
''' method pairs with its GetSQL_ builder and runs the resulting text with ExecSQL or
''' ExecTransaction. Every method catches its own exceptions and passes them to
''' chlHandler.Err_Handler, so the caller sees False, a LogCriticalError command, a partial list or
''' an object whose ID is still 0.
''' </summary>
Public Class clsTimeCardDetail

#Region "Populate Class"

    ''' <summary>
    ''' Fills a new object from row lRow of the first table, or leaves it at default values.
    ''' DatasetIsEmpty has three outcomes: Error reports the connector's stored exception, True (no
    ''' rows) skips the copy so the returned ID stays 0, and False copies the columns.
    ''' StartDateTime, EndDateTime and EnteredDate keep the default Date when their column is
    ''' DBNull. The other columns are assigned directly, so a DBNull in one of them raises an
    ''' exception that is reported, and the fields copied before it stay filled.
    ''' </summary>
    Public Shared Function Populate_MFG_TimeCardDetail(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_MFG_TimeCardDetail
        Dim typTmp As New cls_MFG_TimeCardDetail
        Try
            Dim eRecordsExist As DBConnector.TrueFalseErrorType
            eRecordsExist = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eRecordsExist <> DBConnector.TrueFalseErrorType.Error Then
                If eRecordsExist = DBConnector.TrueFalseErrorType.False Then
                    ' An lRow past the last row raises an exception, which the Catch below
                    ' reports.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTmp.ID = .Item("ID")
                        typTmp.TimeCardID = .Item("TimeCardID")
                        If Not (IsDBNull(.Item("StartDateTime"))) Then typTmp.StartDateTime = .Item("StartDateTime")
                        If Not (IsDBNull(.Item("EndDateTime"))) Then typTmp.EndDateTime = .Item("EndDateTime")
                        typTmp.TimeCardDetailTypePID = .Item("TimeCardDetailTypePID")
                        typTmp.TimeCardUpdatedFlag = .Item("TimeCardUpdatedFlag")
                        typTmp.EnteredByID = .Item("EnteredByID")
                        If Not (IsDBNull(.Item("EnteredDate"))) Then typTmp.EnteredDate = .Item("EnteredDate")
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return typTmp
    End Function

#End Region

#Region "Edit MFG_TimeCardDetail"

    ''' <summary>
    ''' Overwrites an existing row, chosen by the object's ID, and returns ExecSQL's result. On
    ''' False it reports the connector's last exception. If the builder failed, its text is the
    ''' LogCriticalError call, so that call is what runs here.
    ''' </summary>
    Public Shared Function UpdateMFG_TimeCardDetail(ByVal typMFG_TimeCardDetail As cls_MFG_TimeCardDetail, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateMFG_TimeCardDetail = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_MFG_TimeCardDetail(typMFG_TimeCardDetail, typConnection)

            UpdateMFG_TimeCardDetail = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not UpdateMFG_TimeCardDetail Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Delete MFG_TimeCardDetail"

    ''' <summary>
    ''' Removes the row whose ID matches the object's ID. An ID of 0 skips the database entirely and
    ''' returns False without reporting anything.
    ''' </summary>
    Public Shared Function DeleteMFG_TimeCardDetail(ByVal typMFG_TimeCardDetail As cls_MFG_TimeCardDetail, ByVal bWithinTxn As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        DeleteMFG_TimeCardDetail = False
        Try
            Dim sSQL As String = ""
            If typMFG_TimeCardDetail.ID <> 0 Then
                sSQL = GetSQL_Delete_MFG_TimeCardDetail(typMFG_TimeCardDetail, typConnection)

                ' bWithinTxn sends the statement through the connector's ExecTransaction rather
                ' than ExecSQL.
                If bWithinTxn Then
                    DeleteMFG_TimeCardDetail = typConnection.dbcConnector.ExecTransaction(sSQL)
                Else
                    DeleteMFG_TimeCardDetail = typConnection.dbcConnector.ExecSQL(sSQL)
                End If

                If Not DeleteMFG_TimeCardDetail Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Insert Into MFG_TimeCardDetail"

    ''' <summary>
    ''' Adds a new row from the object's fields and returns ExecSQL's result. The object's ID is
    ''' neither sent nor set to the new row's key, so a caller that needs the key has to read the
    ''' row back.
    ''' </summary>
    Public Shared Function InsertMFG_TimeCardDetail(ByVal typMFG_TimeCardDetail As cls_MFG_TimeCardDetail, ByVal typConnection As clsConnectionVars) As Boolean
        InsertMFG_TimeCardDetail = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_MFG_TimeCardDetail(typMFG_TimeCardDetail, typConnection)

            InsertMFG_TimeCardDetail = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not InsertMFG_TimeCardDetail Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get SQL Insert for MFG_TimeCardDetail"

    ''' <summary>
    ''' Builds an INSERT that lists seven columns and then their values in the same order. ID is
    ''' left out, so its value comes from the table's own definition. Numbers are concatenated as
    ''' plain text and dates go through the connector's Date2SQL. For example, TimeCardID 12,
    ''' TimeCardDetailTypePID 3, TimeCardUpdatedFlag 0 and EnteredByID 7 give VALUES ( 12, start,
    ''' end, 3, 0, 7, entered ), with the three dates in Date2SQL's form. A date that was DBNull on
    ''' load is still the default Date here.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_TimeCardDetail(ByVal typMFG_TimeCardDetail As cls_MFG_TimeCardDetail, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_MFG_TimeCardDetail = ""
        Try
            With typMFG_TimeCardDetail
                GetSQL_Insert_MFG_TimeCardDetail = " INSERT INTO [MFG_TimeCardDetail] "
                GetSQL_Insert_MFG_TimeCardDetail &= " ( "
                GetSQL_Insert_MFG_TimeCardDetail &= "  [TimeCardID] "
                GetSQL_Insert_MFG_TimeCardDetail &= ", [StartDateTime] "
                GetSQL_Insert_MFG_TimeCardDetail &= ", [EndDateTime] "
                GetSQL_Insert_MFG_TimeCardDetail &= ", [TimeCardDetailTypePID] "
                GetSQL_Insert_MFG_TimeCardDetail &= ", [TimeCardUpdatedFlag] "
                GetSQL_Insert_MFG_TimeCardDetail &= ", [EnteredByID] "
                GetSQL_Insert_MFG_TimeCardDetail &= ", [EnteredDate] "
                GetSQL_Insert_MFG_TimeCardDetail &= " ) "
                GetSQL_Insert_MFG_TimeCardDetail &= " VALUES "
                GetSQL_Insert_MFG_TimeCardDetail &= " ( "
                ' The value list must stay in the column list's order, so a new column has to be
                ' added to both lists.
                GetSQL_Insert_MFG_TimeCardDetail &= "  " & .TimeCardID
                GetSQL_Insert_MFG_TimeCardDetail &= ", " & typConnection.dbcConnector.Date2SQL(.StartDateTime)
                GetSQL_Insert_MFG_TimeCardDetail &= ", " & typConnection.dbcConnector.Date2SQL(.EndDateTime)
                GetSQL_Insert_MFG_TimeCardDetail &= ", " & .TimeCardDetailTypePID
                GetSQL_Insert_MFG_TimeCardDetail &= ", " & .TimeCardUpdatedFlag
                GetSQL_Insert_MFG_TimeCardDetail &= ", " & .EnteredByID
                GetSQL_Insert_MFG_TimeCardDetail &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                GetSQL_Insert_MFG_TimeCardDetail &= " ) "
            End With
        Catch exCriticle As Exception
            ' On failure the result is an EXEC of LogCriticalError naming this method, not an
            ' empty string. InsertMFG_TimeCardDetail then executes that call in place of the
            ' insert.
            GetSQL_Insert_MFG_TimeCardDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exCriticle, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get SQL for MFG_TimeCardDetail"

    ''' <summary>
    ''' Builds an UPDATE that writes all seven data columns from the object and limits it by ID. For
    ''' example, ID 42 with TimeCardID 12 gives SET [TimeCardID] = 12, ... WHERE [ID] = 42. Fields
    ''' left at their defaults overwrite the stored values as well.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_TimeCardDetail(ByVal typMFG_TimeCardDetail As cls_MFG_TimeCardDetail, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_MFG_TimeCardDetail = ""
        Try
            With typMFG_TimeCardDetail
                GetSQL_Update_MFG_TimeCardDetail = " UPDATE [MFG_TimeCardDetail] "
                GetSQL_Update_MFG_TimeCardDetail &= " SET "
                GetSQL_Update_MFG_TimeCardDetail &= "  [TimeCardID] = " & .TimeCardID
                GetSQL_Update_MFG_TimeCardDetail &= ", [StartDateTime] = " & typConnection.dbcConnector.Date2SQL(.StartDateTime)
                GetSQL_Update_MFG_TimeCardDetail &= ", [EndDateTime] = " & typConnection.dbcConnector.Date2SQL(.EndDateTime)
                GetSQL_Update_MFG_TimeCardDetail &= ", [TimeCardDetailTypePID] = " & .TimeCardDetailTypePID
                GetSQL_Update_MFG_TimeCardDetail &= ", [TimeCardUpdatedFlag] = " & .TimeCardUpdatedFlag
                GetSQL_Update_MFG_TimeCardDetail &= ", [EnteredByID] = " & .EnteredByID
                GetSQL_Update_MFG_TimeCardDetail &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                GetSQL_Update_MFG_TimeCardDetail &= " WHERE "
                GetSQL_Update_MFG_TimeCardDetail &= " [ID] "
                GetSQL_Update_MFG_TimeCardDetail &= " = "
                GetSQL_Update_MFG_TimeCardDetail &= .ID
            End With
        Catch exCriticle As Exception
            GetSQL_Update_MFG_TimeCardDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exCriticle, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE limited to one ID. For example, ID 42 gives DELETE [MFG_TimeCardDetail]
    ''' WHERE [ID] = 42. DeleteMFG_TimeCardDetail calls it only for a nonzero ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_TimeCardDetail(ByVal typMFG_TimeCardDetail As cls_MFG_TimeCardDetail, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_MFG_TimeCardDetail = ""
        Try
            GetSQL_Delete_MFG_TimeCardDetail = " DELETE [MFG_TimeCardDetail] "
            GetSQL_Delete_MFG_TimeCardDetail &= " WHERE "
            GetSQL_Delete_MFG_TimeCardDetail &= " [ID] = " & typMFG_TimeCardDetail.ID
        Catch exCriticle As Exception
            GetSQL_Delete_MFG_TimeCardDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exCriticle, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT that every read uses and appends sCondition after FROM exactly as given.
    ''' The column names must match the names Populate_MFG_TimeCardDetail reads. Because FROM is
    ''' followed by a space, a clause such as WHERE [TimeCardID] = 12 ORDER BY [StartDateTime] works
    ''' with or without a leading space. An empty condition selects all rows.
    ''' </summary>
    Public Shared Function GetSQL_MFG_TimeCardDetail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_MFG_TimeCardDetail = ""
        Try
            GetSQL_MFG_TimeCardDetail = " SELECT "
            GetSQL_MFG_TimeCardDetail &= "  [ID] "
            GetSQL_MFG_TimeCardDetail &= ", [TimeCardID] "
            GetSQL_MFG_TimeCardDetail &= ", [StartDateTime] "
            GetSQL_MFG_TimeCardDetail &= ", [EndDateTime] "
            GetSQL_MFG_TimeCardDetail &= ", [TimeCardDetailTypePID] "
            GetSQL_MFG_TimeCardDetail &= ", [TimeCardUpdatedFlag] "
            GetSQL_MFG_TimeCardDetail &= ", [EnteredByID] "
            GetSQL_MFG_TimeCardDetail &= ", [EnteredDate] "
            GetSQL_MFG_TimeCardDetail &= " FROM [MFG_TimeCardDetail] "
            GetSQL_MFG_TimeCardDetail &= sCondition
        Catch exCriticle As Exception
            GetSQL_MFG_TimeCardDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exCriticle, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get Single MFG_TimeCardDetail"

    ''' <summary>
    ''' Turns the key into a WHERE clause for the string overload, so 42 becomes WHERE [ID] = 42.
    ''' When no row matches, the returned object has ID 0.
    ''' </summary>
    Public Shared Function GetMFG_TimeCardDetail(ByVal lMFG_TimeCardDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_TimeCardDetail
        Dim typMFG_TimeCardDetail As New cls_MFG_TimeCardDetail
        Try
            typMFG_TimeCardDetail = GetMFG_TimeCardDetail(" WHERE [ID] = " & lMFG_TimeCardDetailID, typConnection)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return typMFG_TimeCardDetail
    End Function

#End Region

#Region "Get Array of MFG_TimeCardDetail"

    ''' <summary>
    ''' Runs the SELECT with sSearchClause and turns each row into its own object, in the order the
    ''' dataset returns them. Each Populate call checks the dataset again with DatasetIsEmpty. The
    ''' function's own return variable is what is returned, so an exception part way through leaves
    ''' the list holding the rows converted before it.
    ''' </summary>
    Public Shared Function GetMFG_TimeCardDetails(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_MFG_TimeCardDetail)
        GetMFG_TimeCardDetails = New List(Of cls_MFG_TimeCardDetail)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_TimeCardDetail(typConnection, sSearchClause)

            Dim dtsList As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            For lngCount As Integer = 0 To dtsList.Tables(0).Rows.Count - 1
                Dim typTmp As cls_MFG_TimeCardDetail = Populate_MFG_TimeCardDetail(dtsList, typConnection, lngCount)
                GetMFG_TimeCardDetails.Add(typTmp)
            Next
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Converts only row 0, which is Populate's default lRow. When several rows match, the rest are
    ''' ignored, and without an ORDER BY the database decides which row comes first.
    ''' </summary>
    Public Shared Function GetMFG_TimeCardDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_TimeCardDetail
        GetMFG_TimeCardDetail = New cls_MFG_TimeCardDetail
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_TimeCardDetail(typConnection, sSearchClause)

            Dim dtsList As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            GetMFG_TimeCardDetail = Populate_MFG_TimeCardDetail(dtsList, typConnection)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
