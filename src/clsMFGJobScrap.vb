''' <summary>
''' Turns rows of the MFG_JobScrap table into cls_MFG_JobScrap objects and builds the SQL text that
''' selects, inserts, updates and deletes them. The constructor takes the handler, database
''' connector, parameters and language processor from one connection object, and each method reports
''' exceptions through the handler's Err_Handler instead of throwing them. Reading follows one path:
''' PopulateJobScrapLines calls GetMFG_JobScrapLines, which runs the SELECT from GetSQL_MFG_JobScrap
''' filtered by job, and each row is then converted by Populate_MFG_JobScrap. The insert, update and
''' delete builders only return strings and do not run them.
''' </summary>
Public Class clsMFGJobScrap
    Private _chlHandler As CentralHandlerLibrary.Handler
    Private _dbcConnector As DBConnector.iDatabaseInterface
    Private _prmParam As New ManageParameters.clsManageParameters
    Private _mlpProcessor As Multilingual.Processor

    ''' <summary>
    ''' The whole connection object is kept because GetSQL_MFG_JobScrap passes its chlHandler to
    ''' GetSQL_MLField, apart from the _chlHandler copy.
    ''' </summary>
    Private _typConnectionVars As clsConnectionVars

    'declare the object to return the variable characteristics

    Public Sub New(typConnection As clsConnectionVars)
        'instantiate the object to return the variable characteristics
        _typConnectionVars = typConnection
        _chlHandler = typConnection.chlHandler
        _dbcConnector = typConnection.dbcConnector
        ' This replaces the clsManageParameters instance created by the field initializer, so the
        ' class uses the parameters object shared through the connection.
        _prmParam = typConnection.prmParameters
        'instantiate the Language object to be used to retrieve Labels and Messages
        _mlpProcessor = typConnection.mlpProcessor
    End Sub

    ''' <summary>
    ''' A new cls_MFG_JobScrap is always returned. Only a DatasetIsEmpty result of 0 reads row lRow
    ''' of the first table. On -1 the connector's error is reported and the blank object is
    ''' returned. Any other result matches no case and leaves the object at its defaults.
    ''' </summary>
    Public Function Populate_MFG_JobScrap(dtsDataset As DataSet,
                       Optional lRow As Long = 0) As cls_MFG_JobScrap

        Populate_MFG_JobScrap = New cls_MFG_JobScrap
        Try
            Select Case _dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
                Case 0
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' ID, ProductID, Quantity, ReasonID, UserID, EmployeeID and JobID are cast
                        ' with no DBNull check. A null in any of them throws InvalidCastException,
                        ' which the Catch reports, and properties set before that column keep
                        ' their values.
                        Populate_MFG_JobScrap.ID = CType(.Item("ID"), Long)
                        ' ScrapDate, DateEntered, UOMID and NonInventoryItem may be null. When
                        ' they are, the property keeps its default instead of failing the cast.
                        If Not IsDBNull(.Item("ScrapDate")) Then Populate_MFG_JobScrap.ScrapDate = CType(.Item("ScrapDate"), Date)
                        Populate_MFG_JobScrap.ProductID = CType(.Item("ProductID"), Long)
                        Populate_MFG_JobScrap.Quantity = CType(.Item("Quantity"), Double)
                        Populate_MFG_JobScrap.ReasonID = CType(.Item("ReasonID"), Long)
                        Populate_MFG_JobScrap.ReasonDesc = .Item("ReasonDesc").ToString
                        Populate_MFG_JobScrap.UserID = CType(.Item("UserID"), Long)
                        Populate_MFG_JobScrap.EmployeeID = CType(.Item("EmployeeID"), Long)
                        If Not IsDBNull(.Item("DateEntered")) Then Populate_MFG_JobScrap.DateEntered = CType(.Item("DateEntered"), Date)
                        Populate_MFG_JobScrap.JobID = CType(.Item("JobID"), Long)
                        ' UOMID and NonInventoryItem are not scrap columns. They come from the
                        ' Product join in GetSQL_MFG_JobScrap and are null when no product row
                        ' matches. They are set on underscore members, and neither the insert nor
                        ' the update writes them back.
                        If Not IsDBNull(.Item("UOMID")) Then Populate_MFG_JobScrap._UOMID = CType(.Item("UOMID"), Long)
                        If Not IsDBNull(.Item("NonInventoryItem")) Then Populate_MFG_JobScrap._NonInventoryItem = CType(.Item("NonInventoryItem"), Integer)
                    End With

            End Select

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function returns the INSERT SQL statement for table "MFG_JobScrap"
    ''' </summary>
    ''' <param name="typMFG_JobScrap">an object of type "cls_MFG_JobScrap"</param>
    ''' <returns>string containing the INSERT SQL statement</returns>
    Public Function GetSQL_Insert_MFG_JobScrap(typMFG_JobScrap As cls_MFG_JobScrap) As String

        ' The result accumulates in the function name. If an exception is thrown partway, the text
        ' built so far is returned after the error is reported, not the empty string.
        GetSQL_Insert_MFG_JobScrap = ""
        Try
            With typMFG_JobScrap
                ' ID is left out of the column list, so the new row's ID comes from the database
                ' and not from the object. The value list below must keep the same nine-column
                ' order.
                GetSQL_Insert_MFG_JobScrap = " INSERT INTO [MFG_JobScrap] "
                GetSQL_Insert_MFG_JobScrap += " ( "
                GetSQL_Insert_MFG_JobScrap += "  [ScrapDate] "
                GetSQL_Insert_MFG_JobScrap += ", [ProductID] "
                GetSQL_Insert_MFG_JobScrap += ", [Quantity] "
                GetSQL_Insert_MFG_JobScrap += ", [ReasonID] "
                GetSQL_Insert_MFG_JobScrap += ", [ReasonDesc] "
                GetSQL_Insert_MFG_JobScrap += ", [UserID] "
                GetSQL_Insert_MFG_JobScrap += ", [EmployeeID] "
                GetSQL_Insert_MFG_JobScrap += ", [DateEntered] "
                GetSQL_Insert_MFG_JobScrap += ", [JobID] "
                GetSQL_Insert_MFG_JobScrap += " ) "
                GetSQL_Insert_MFG_JobScrap += " VALUES "
                GetSQL_Insert_MFG_JobScrap += " ( "
                ' Dates and text go through Date2SQL and Str2SQL. Numbers are concatenated as they
                ' are, except Quantity, which is written in the invariant culture.
                GetSQL_Insert_MFG_JobScrap += "  " & _dbcConnector.Date2SQL(.ScrapDate)
                GetSQL_Insert_MFG_JobScrap += ", " & .ProductID
                ' For example, 2.5 is written as 2.5 even under a culture whose decimal separator
                ' is a comma. With a comma it would read as two values and break the column count.
                GetSQL_Insert_MFG_JobScrap += ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_MFG_JobScrap += ", " & .ReasonID
                GetSQL_Insert_MFG_JobScrap += ", " & _dbcConnector.Str2SQL(.ReasonDesc)
                GetSQL_Insert_MFG_JobScrap += ", " & .UserID
                GetSQL_Insert_MFG_JobScrap += ", " & .EmployeeID
                GetSQL_Insert_MFG_JobScrap += ", " & _dbcConnector.Date2SQL(.DateEntered)
                GetSQL_Insert_MFG_JobScrap += ", " & .JobID
                GetSQL_Insert_MFG_JobScrap += " ) "
            End With

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function returns the UPDATE SQL statement for table "MFG_JobScrap"
    ''' </summary>
    ''' <param name="typMFG_JobScrap">an object of type "cls_MFG_JobScrap"</param>
    ''' <returns>the UPDATE SQL statement</returns>
    Public Function GetSQL_Update_MFG_JobScrap(typMFG_JobScrap As cls_MFG_JobScrap) As String

        GetSQL_Update_MFG_JobScrap = ""
        Try

            With typMFG_JobScrap
                ' Every column except ID is overwritten from the object, and the row is chosen by
                ' .ID. An object whose ID is 42 ends with "WHERE [ID] = 42". An object still
                ' holding the default ID 0 targets only a row with ID 0.
                GetSQL_Update_MFG_JobScrap = " UPDATE [MFG_JobScrap] "
                GetSQL_Update_MFG_JobScrap += " SET "
                GetSQL_Update_MFG_JobScrap += "  [ScrapDate] = " & _dbcConnector.Date2SQL(.ScrapDate)
                GetSQL_Update_MFG_JobScrap += ", [ProductID] = " & .ProductID
                GetSQL_Update_MFG_JobScrap += ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_JobScrap += ", [ReasonID] = " & .ReasonID
                GetSQL_Update_MFG_JobScrap += ", [ReasonDesc] = " & _dbcConnector.Str2SQL(.ReasonDesc)
                GetSQL_Update_MFG_JobScrap += ", [UserID] = " & .UserID
                GetSQL_Update_MFG_JobScrap += ", [EmployeeID] = " & .EmployeeID
                GetSQL_Update_MFG_JobScrap += ", [DateEntered] = " & _dbcConnector.Date2SQL(.DateEntered)
                GetSQL_Update_MFG_JobScrap += ", [JobID] = " & .JobID
                GetSQL_Update_MFG_JobScrap += " WHERE "
                GetSQL_Update_MFG_JobScrap += " [ID] "
                GetSQL_Update_MFG_JobScrap += " = "
                GetSQL_Update_MFG_JobScrap &= .ID
            End With

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This function returns the DELETE SQL statement for table "MFG_JobScrap"
    ''' </summary>
    ''' <param name="typMFG_JobScrap">an object of type "cls_MFG_JobScrap"</param>
    ''' <returns>string containing the DELETE SQL statement</returns>
    Public Function GetSQL_Delete_MFG_JobScrap(typMFG_JobScrap As cls_MFG_JobScrap) As String

        GetSQL_Delete_MFG_JobScrap = ""
        Try

            ' Only the ID of the passed object is used, so the other properties may hold anything.
            GetSQL_Delete_MFG_JobScrap = " DELETE [MFG_JobScrap] "
            GetSQL_Delete_MFG_JobScrap += " WHERE "
            GetSQL_Delete_MFG_JobScrap += " [ID] = " & typMFG_JobScrap.ID

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' sCondition is appended right after the last join with nothing between. It must therefore be
    ''' a complete clause that begins with a keyword such as WHERE. The empty default selects every
    ''' scrap row.
    ''' </summary>
    Public Function GetSQL_MFG_JobScrap(Optional sCondition As String = "") As String
        'Returns the SQL queery that will retrieve the MFG_JobScrap
        GetSQL_MFG_JobScrap = ""
        Try
            GetSQL_MFG_JobScrap = " SELECT "
            GetSQL_MFG_JobScrap += "  [MFG_JobScrap].[ID] "
            GetSQL_MFG_JobScrap += ", [MFG_JobScrap].[ScrapDate] "
            GetSQL_MFG_JobScrap += ", [MFG_JobScrap].[ProductID] "
            GetSQL_MFG_JobScrap += ", [MFG_JobScrap].[Quantity] "
            GetSQL_MFG_JobScrap += ", [MFG_JobScrap].[ReasonID] "
            GetSQL_MFG_JobScrap += ", [MFG_JobScrap].[ReasonDesc] "
            GetSQL_MFG_JobScrap += ", [MFG_JobScrap].[UserID] "
            GetSQL_MFG_JobScrap += ", [MFG_JobScrap].[EmployeeID] "
            GetSQL_MFG_JobScrap += ", [MFG_JobScrap].[DateEntered] "
            GetSQL_MFG_JobScrap += ", [MFG_JobScrap].[JobID] "
            ' The aliases here, such as UOMID, are the column names that Populate_MFG_JobScrap and
            ' other readers of this dataset look up.
            GetSQL_MFG_JobScrap += ", [User].[Name] AS UserDesc "
            GetSQL_MFG_JobScrap += ", Product.SOH_UOMID AS UOMID "
            GetSQL_MFG_JobScrap += ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "EmployeeNo", "Employee", "Employee_ML", "EmployeeNo")
            GetSQL_MFG_JobScrap += ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "Code", "P_Reason", "P_Reason_ML", "ReasonCode")
            GetSQL_MFG_JobScrap += ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            GetSQL_MFG_JobScrap += ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
            GetSQL_MFG_JobScrap += ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "Code", "P_UOM", "P_UOM_ML", "UOMCode")
            GetSQL_MFG_JobScrap += ", [Product].[NonInventoryItem] "


            GetSQL_MFG_JobScrap += " FROM [MFG_JobScrap] "
            GetSQL_MFG_JobScrap += " LEFT JOIN [User] ON [User].[ID] = [MFG_JobScrap].[UserID] "
            GetSQL_MFG_JobScrap += " LEFT JOIN [Employee] ON [Employee].[ID] = [MFG_JobScrap].[EmployeeID] "
            GetSQL_MFG_JobScrap += " LEFT JOIN [Employee_ML] ON [Employee_ML].[EmployeeID] = [Employee].[ID] "
            ' Each _ML table is joined only for the handler's current language ID. Because every
            ' join is a LEFT JOIN, a scrap row with no translation, user, employee or product is
            ' still returned, with nulls in those fields.
            GetSQL_MFG_JobScrap += " AND [Employee_ML].[LanguageID] = " & _chlHandler.Language.CurrentLanguageID
            ' Param is joined twice, as P_Reason for the scrap reason and P_UOM for the unit of
            ' measure, so the two aliases must stay distinct.
            GetSQL_MFG_JobScrap += " LEFT JOIN Param AS P_Reason ON P_Reason.ID = [MFG_JobScrap].[ReasonID] "
            GetSQL_MFG_JobScrap += " LEFT JOIN Param_ML AS P_Reason_ML ON (P_Reason_ML.ParamID = P_Reason.ID "
            GetSQL_MFG_JobScrap += " AND P_Reason_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"

            GetSQL_MFG_JobScrap += " LEFT JOIN Product ON Product.ID = MFG_JobScrap.ProductID "
            GetSQL_MFG_JobScrap += " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID "
            GetSQL_MFG_JobScrap += " AND Product_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            ' The unit of measure is taken from the product's SOH_UOMID, not from anything stored
            ' on the scrap row.
            GetSQL_MFG_JobScrap += " LEFT JOIN Param AS P_UOM ON P_UOM.ID = Product.SOH_UOMID "
            GetSQL_MFG_JobScrap += " LEFT JOIN Param_ML AS P_UOM_ML ON (P_UOM_ML.ParamID = P_UOM.ID "
            GetSQL_MFG_JobScrap += " AND P_UOM_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"

            GetSQL_MFG_JobScrap += sCondition

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the dataset for one job. When DatasetIsEmpty reports -1, the error is reported and
    ''' the dataset is still returned. Otherwise it is passed to gcmlFunction.SetDefault with an
    ''' empty string first. Nothing is returned only when an exception is thrown.
    ''' </summary>
    Public Function GetMFG_JobScrapLines(lJobID As Long) As DataSet
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_MFG_JobScrap("WHERE MFG_JobScrap.JobID = " & lJobID)

            Dim dtsDataset As DataSet = _dbcConnector.GetDataSet(sSQL)

            If _dbcConnector.DatasetIsEmpty(dtsDataset) = -1 Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dtsDataset, "")
            End If

            Return dtsDataset

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces the job's ScrapLines array with one object per scrap row, in the order the query
    ''' returns them.
    ''' </summary>
    Public Sub PopulateJobScrapLines(typMFGJob As cls_MFG_Job)
        Try
            Dim dtsDataSet As DataSet
            Dim typMFGScrap As cls_MFG_JobScrap

            dtsDataSet = GetMFG_JobScrapLines(typMFGJob.ID)

            If _dbcConnector.DatasetIsEmpty(dtsDataSet) = -1 Then
                ' ReDim to -1 gives an array of zero elements, so callers see an empty array
                ' rather than the old lines.
                ReDim typMFGJob.ScrapLines(-1)
                Exit Sub
            Else
                ' For example, 3 rows give ReDim(2), with slots 0 to 2. A result with no rows
                ' gives Count - 1 = -1, which is also an empty array.
                ReDim typMFGJob.ScrapLines(dtsDataSet.Tables(0).Rows.Count - 1)
            End If



            For lRow As Integer = 0 To dtsDataSet.Tables(0).Rows.Count - 1

                ' Populate_MFG_JobScrap checks DatasetIsEmpty again for each row. A row that fails
                ' to convert still fills its slot with an object holding defaults. An exception
                ' thrown outside that call leaves the later slots as Nothing.
                typMFGScrap = Populate_MFG_JobScrap(dtsDataSet, lRow)
                typMFGJob.ScrapLines(lRow) = typMFGScrap

            Next


        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class
