' Maps MFG_JobVariance rows to cls_MFG_JobVariance objects and back by building SELECT, INSERT,
' UPDATE and DELETE text for the shared database connector. Populate_MFG_JobVariance reads the
' column aliases that GetSQL_MFG_JobVariance produces. PopulateVarianceLines uses that pair,
' through GetMFG_JobVariances, to fill a job's VarianceLines array. SaveVariances writes the array
' back by deleting the job's stored rows and inserting each line again. Every method except the
' constructor catches its own errors and reports them to the shared handler, so the functions hand
' back a fallback such as an empty string, Nothing or False rather than throwing.
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports CommonLibrary.clsCommonFunctions
Imports CommonLibrary.variableCreation
Imports ManageParameters

Public Class clsMFGJobVariance

    ''' <summary>
    ''' Error reporter used by every catch block and by the checks for a missing table or a failed
    ''' query; it also supplies the current language ID used in the query joins.
    ''' </summary>
    Private _chlHandler As CentralHandlerLibrary.Handler
    ''' <summary>
    ''' Runs the SQL built here, turns dates and text into SQL literals through Date2SQL and
    ''' Str2SQL, and through GetErrorException supplies the exception reported when a query fails.
    ''' </summary>
    Private _dbcConnector As DBConnector.iDatabaseInterface
    ''' <summary>
    ''' The instance created here is replaced by the connection's own parameters object in the
    ''' constructor.
    ''' </summary>
    Private _prmParam As ManageParameters.clsManageParameters = New ManageParameters.clsManageParameters
    Private _mlpProcessor As Multilingual.Processor
    ''' <summary>
    ''' Kept whole because GetSQL_MFG_JobVariance passes its handler to GetSQL_MLField.
    ''' </summary>
    Private _typConnectionVars As clsConnectionVars


    ''' <summary>
    ''' Takes every collaborator from one connection object, so this class shares its handler,
    ''' connector and language settings with whatever built that object.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        _typConnectionVars = typConnection
        _chlHandler = typConnection.chlHandler
        _dbcConnector = typConnection.dbcConnector
        _prmParam = typConnection.prmParameters
        _mlpProcessor = typConnection.mlpProcessor
    End Sub

    ''' <summary>
    ''' Builds one object from row iRow of a view produced by the GetSQL_MFG_JobVariance query, so
    ''' the column names read here must match that query's names and aliases. A new object is always
    ''' returned. It keeps its defaults when the view is Nothing. It is left partly filled when a
    ''' conversion throws, for example when an unguarded column such as Quantity holds DBNull: CDbl
    ''' then throws, and the catch only reports the error. iRow must be below the view's Count.
    ''' </summary>
    Public Function Populate_MFG_JobVariance(ByVal dtvView As DataView, Optional ByVal iRow As Long = 0, Optional ByVal eType As eMFGJobVariationType = eMFGJobVariationType.Invalid) As cls_MFG_JobVariance
        Populate_MFG_JobVariance = New cls_MFG_JobVariance
        Try
            If dtvView Is Nothing Then Exit Function
            ' A view with no table is treated as a failed query and reported with the connector's
            ' last stored exception rather than a new one.
            If dtvView.Table Is Nothing Then _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical) : Exit Function
            ' The Long row index is narrowed to Integer because DataView indexing takes an
            ' Integer.
            With dtvView.Item(CInt(iRow))
                Populate_MFG_JobVariance.ID = CLng(.Item("ID"))
                Populate_MFG_JobVariance.JobID = CLng(.Item("JobID"))
                Populate_MFG_JobVariance.ProductID = CLng(.Item("ProductID"))
                Populate_MFG_JobVariance.NewProductID = CLng(.Item("NewProductID"))
                ' Dates are copied only when not DBNull, so an empty date leaves the class default
                ' instead of making CDate throw.
                If Not IsDBNull(.Item("DateChanged")) Then Populate_MFG_JobVariance.DateChanged = CDate(.Item("DateChanged"))
                Populate_MFG_JobVariance.Quantity = CDbl(.Item("Quantity"))
                Populate_MFG_JobVariance.ReasonID = CLng(.Item("ReasonID"))
                ' ToString turns a DBNull description into an empty string, so text columns need
                ' no null guard.
                Populate_MFG_JobVariance.ReasonDesc = .Item("ReasonDesc").ToString
                Populate_MFG_JobVariance.NewQuantity = CDbl(.Item("NewQuantity"))
                If Not IsDBNull(.Item("DateRequired")) Then Populate_MFG_JobVariance.DateRequired = CDate(.Item("DateRequired"))
                Populate_MFG_JobVariance.UserID = CLng(.Item("UserID"))
                Populate_MFG_JobVariance.EmployeeID = CLng(.Item("EmployeeID"))
                Populate_MFG_JobVariance.PrintVersion = CInt(.Item("PrintVersion"))
                ' An eType whose integer value is positive overrides the stored type. For example,
                ' a value of 2 gives VariationType 2 whatever the row holds, while zero or less
                ' falls back to the VariationType column.
                If CInt(eType) > 0 Then
                    Populate_MFG_JobVariance.VariationType = CInt(eType)
                Else
                    Populate_MFG_JobVariance.VariationType = CInt(.Item("VariationType"))
                End If
                Populate_MFG_JobVariance.AmountAllocated = CDbl(.Item("AmountAllocated"))
                ' The product, UOM and flag columns from here on come from LEFT JOINs, so a
                ' missing product or UOM row gives DBNull. The numeric ones are guarded by
                ' IsDBNull and the text ones become empty strings.
                Populate_MFG_JobVariance._ProductCode = .Item("ProductCode").ToString
                Populate_MFG_JobVariance._ProductDesc = .Item("ProductDesc").ToString
                If Not IsDBNull(.Item("UOMID")) Then
                    Populate_MFG_JobVariance._UOMID = CLng(.Item("UOMID"))
                End If
                If Not IsDBNull(.Item("MakeItem")) Then
                    Populate_MFG_JobVariance._MakeItem = CInt(.Item("MakeItem"))
                End If
                If Not IsDBNull(.Item("NonInventoryItem")) Then
                    Populate_MFG_JobVariance._NonInventoryItem = CInt(.Item("NonInventoryItem"))
                End If
                Populate_MFG_JobVariance._UOMCode = .Item("UOMCode").ToString
                Populate_MFG_JobVariance._UOMDesc = .Item("UOMDesc").ToString
                Populate_MFG_JobVariance._NewProductCode = .Item("NewProductCode").ToString
                Populate_MFG_JobVariance._NewProductDesc = .Item("NewProductDesc").ToString
                If Not IsDBNull(.Item("NewUOMID")) Then
                    Populate_MFG_JobVariance._NewUOMID = CLng(.Item("NewUOMID"))
                End If
                If Not IsDBNull(.Item("NewMakeItem")) Then
                    Populate_MFG_JobVariance._NewMakeItem = CInt(.Item("NewMakeItem"))
                End If
                Populate_MFG_JobVariance._NewUOMCode = .Item("NewUOMCode").ToString
                Populate_MFG_JobVariance._NewUOMDesc = .Item("NewUOMDesc").ToString
                If Not IsDBNull(.Item("NewNonInventoryItem")) Then
                    Populate_MFG_JobVariance._NewNonInventoryItem = CInt(.Item("NewNonInventoryItem"))
                End If

            End With
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns one INSERT statement for the object, with the VALUES list in the same order as the
    ''' column list, so a new field must be added at the same position in both lists. ID is not
    ''' listed: the new row takes whatever ID the table gives it, and the object's ID is left
    ''' unchanged. Returns an empty string if building fails.
    ''' </summary>
    Public Function GetSQL_Insert_MFG_JobVariance(ByVal typMFG_JobVariance As cls_MFG_JobVariance) As String
        GetSQL_Insert_MFG_JobVariance = ""
        Try
            With typMFG_JobVariance
                GetSQL_Insert_MFG_JobVariance = " INSERT INTO [MFG_JobVariance] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & " ( "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & "  [JobID] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [ProductID] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [NewProductID] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [DateChanged] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [Quantity] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [ReasonID] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [ReasonDesc] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [NewQuantity] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [DateRequired] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [UserID] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [EmployeeID] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [PrintVersion] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [VariationType] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", [AmountAllocated] "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & " ) "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & " VALUES "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & " ( "
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & "  " & .JobID
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & .ProductID
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & .NewProductID
                ' Dates and the reason text go through the connector's Date2SQL and Str2SQL, whose
                ' output is placed here as the SQL literal; an unset date passes the Date default.
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & _dbcConnector.Date2SQL(.DateChanged)
                ' Double fields use InvariantCulture so the decimal separator is always a period:
                ' 2.5 is written as 2.5, never as 2,5, which the statement would read as two
                ' values.
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & .ReasonID
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & _dbcConnector.Str2SQL(.ReasonDesc)
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & .NewQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & _dbcConnector.Date2SQL(.DateRequired)
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & .UserID
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & .EmployeeID
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & .PrintVersion
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & .VariationType
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & ", " & .AmountAllocated.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_MFG_JobVariance = GetSQL_Insert_MFG_JobVariance & " ) "
            End With
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns an UPDATE that rewrites every stored field of the row whose ID equals the object's
    ''' ID, using the same formatting as the insert, so keep both field lists in step. The joined
    ''' display fields are never written.
    ''' </summary>
    Public Function GetSQL_Update_MFG_JobVariance(ByVal typMFG_JobVariance As cls_MFG_JobVariance) As String
        GetSQL_Update_MFG_JobVariance = ""
        Try
            With typMFG_JobVariance
                GetSQL_Update_MFG_JobVariance = " UPDATE [MFG_JobVariance] "
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & " SET "
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & "  [JobID] = " & .JobID
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [ProductID] = " & .ProductID
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [NewProductID] = " & .NewProductID
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [DateChanged] = " & _dbcConnector.Date2SQL(.DateChanged)
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [ReasonID] = " & .ReasonID
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [ReasonDesc] = " & _dbcConnector.Str2SQL(.ReasonDesc)
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [NewQuantity] = " & .NewQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [DateRequired] = " & _dbcConnector.Date2SQL(.DateRequired)
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [UserID] = " & .UserID
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [EmployeeID] = " & .EmployeeID
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [PrintVersion] = " & .PrintVersion
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [VariationType] = " & .VariationType
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & ", [AmountAllocated] = " & .AmountAllocated.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' The row is chosen by .ID alone, so an object that was never loaded (ID 0)
                ' matches only a row whose ID is 0.
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & " WHERE "
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & " [ID] "
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & " = "
                GetSQL_Update_MFG_JobVariance = GetSQL_Update_MFG_JobVariance & .ID
            End With
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a DELETE for the single row matching the object's ID; no other field of the object
    ''' is read.
    ''' </summary>
    Public Function GetSQL_Delete_MFG_JobVariance(ByVal typMFG_JobVariance As cls_MFG_JobVariance) As String
        GetSQL_Delete_MFG_JobVariance = ""
        Try
            GetSQL_Delete_MFG_JobVariance = " DELETE [MFG_JobVariance] "
            GetSQL_Delete_MFG_JobVariance = GetSQL_Delete_MFG_JobVariance & " WHERE "
            GetSQL_Delete_MFG_JobVariance = GetSQL_Delete_MFG_JobVariance & " [ID] = " & typMFG_JobVariance.ID
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the SELECT used by GetMFG_JobVariances and read by Populate_MFG_JobVariance: all
    ''' stored variance fields plus product, UOM, reason, user and employee details. sCondition is
    ''' appended verbatim after the last join, so it must start with a space and its own keyword, as
    ''' in " WHERE JobID = 5". Passing nothing selects every variance row.
    ''' </summary>
    Public Function GetSQL_MFG_JobVariance(Optional ByVal sCondition As String = "") As String
        GetSQL_MFG_JobVariance = ""
        Try
            GetSQL_MFG_JobVariance = " SELECT "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & "  [MFG_JobVariance].[ID] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[JobID] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[ProductID] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[NewProductID] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[DateChanged] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[Quantity] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[ReasonID] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[ReasonDesc] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[NewQuantity] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[DateRequired] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[UserID] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[EmployeeID] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[PrintVersion] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[VariationType] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [MFG_JobVariance].[AmountAllocated] "
            ' SOH_UOMID of both products is aliased UOMID and NewUOMID, the names
            ' Populate_MFG_JobVariance reads.
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [Product].[SOH_UOMID] AS UOMID "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [Product].[MakeItem] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [Product].[NonInventoryItem] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [NewProduct].[SOH_UOMID] AS NewUOMID "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [NewProduct].[MakeItem] AS NewMakeItem "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [NewProduct].[NonInventoryItem] AS [NewNonInventoryItem]"
            ' GetSQL_MLField is given a field, its base table alias, its language table alias and
            ' an output name. Output names such as ProductCode and UOMDesc are what
            ' Populate_MFG_JobVariance reads, and the table aliases must match those declared in
            ' the joins below.
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "Code", "P_Reason", "P_Reason_ML", "ReasonCode")
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "Code", "P_UOM", "P_UOM_ML", "UOMCode")
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "Description", "P_UOM", "P_UOM_ML", "UOMDesc")
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "Code", "NewProduct", "NewProduct_ML", "NewProductCode")
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "LongDescription", "NewProduct", "NewProduct_ML", "NewProductDesc")
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "Code", "P_NewUOM", "P_NewUOM_ML", "NewUOMCode")
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", " & clsCommonFunctions.GetSQL_MLField(_typConnectionVars.chlHandler, "Description", "P_NewUOM", "P_NewUOM_ML", "NewUOMDesc")
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", UPPER([User].[UserName]) AS [UserName] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & ", [Employee].[EmployeeNo] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " FROM [MFG_JobVariance] "
            ' Every join is a LEFT JOIN, so a variance row is returned even when its product, UOM,
            ' reason, user or employee is missing, with DBNull in those columns.
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN Product ON Product.ID = MFG_JobVariance.ProductID "
            ' The language filter is part of the join condition rather than a WHERE clause, so a
            ' missing translation for the current language only blanks the translated columns and
            ' does not drop the row.
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " AND Product_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN Param AS P_UOM ON P_UOM.ID = Product.SOH_UOMID "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN Param_ML AS P_UOM_ML ON (P_UOM_ML.ParamID = P_UOM.ID "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " AND P_UOM_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            ' Product is joined a second time as NewProduct for the replacement item. Param is
            ' joined three times, as P_UOM, P_NewUOM and P_Reason, and each of these has its own
            ' Param_ML alias.
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN Product AS NewProduct ON NewProduct.ID = MFG_JobVariance.NewProductID"
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN Product_ML AS NewProduct_ML ON (NewProduct_ML.ProductID = NewProduct.ID "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " AND NewProduct_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN Param AS P_NewUOM ON P_NewUOM.ID = NewProduct.SOH_UOMID "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN Param_ML AS P_NewUOM_ML ON (P_NewUOM_ML.ParamID = P_NewUOM.ID "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " AND P_NewUOM_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN Param AS P_Reason ON P_Reason.ID = MFG_JobVariance.ReasonID "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN Param_ML AS P_Reason_ML ON (P_Reason_ML.ParamID = P_Reason.ID "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " AND P_Reason_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN [User] ON [User].[ID] = [MFG_JobVariance].[UserID] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & " LEFT JOIN [Employee] ON [Employee].[ID] = [MFG_JobVariance].[EmployeeID] "
            GetSQL_MFG_JobVariance = GetSQL_MFG_JobVariance & sCondition
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Loads every variance of one job as a DataSet. A DatasetIsEmpty result of -1 is reported with
    ''' the connector's last stored exception, yet the DataSet is still returned. Any other result
    ''' gets SetDefault applied first. Returns Nothing only when an exception is thrown here.
    ''' </summary>
    Public Function GetMFG_JobVariances(ByVal lJobID As Long) As DataSet
        Try
            Dim sSQLString As String = ""
            sSQLString = GetSQL_MFG_JobVariance(" WHERE JobID = " & lJobID)
            Dim dscTemp As DataSet = _dbcConnector.GetDataSet(sSQLString)
            If CInt(_dbcConnector.DatasetIsEmpty(dscTemp)) = -1 Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                gcmlFunction.SetDefault(dscTemp, "")
            End If
            Return dscTemp
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Replaces all stored variances of the job with the lines in VarianceLines and returns True
    ''' when every statement ran. A Nothing or zero-length array returns True without touching the
    ''' database, so the stored rows stay as they were. Otherwise it issues one DELETE and then one
    ''' INSERT per line, each through ExecTransaction, so three lines mean four calls. The first
    ''' call that fails returns False, and the remaining lines are not sent.
    ''' </summary>
    Public Function SaveVariances(ByVal typMFGJob As cls_MFG_Job) As Boolean
        Try
            Dim sSQLCommand As String
            sSQLCommand = ""
            If typMFGJob.VarianceLines Is Nothing Then Return True
            If typMFGJob.VarianceLines.Length = 0 Then Return True

            ' Rows are deleted and reinserted rather than updated. The insert omits ID, so the ID
            ' values held in VarianceLines are not reused for the new rows.
            sSQLCommand = "DELETE FROM MFG_JobVariance WHERE JobID = " & typMFGJob.ID
            If Not _dbcConnector.ExecTransaction(sSQLCommand) Then Return False
            For iCount As Integer = 0 To typMFGJob.VarianceLines.Length - 1
                ' Each line is stamped with the job's ID before its INSERT, so the saved row
                ' belongs to this job whatever JobID the line held before.
                typMFGJob.VarianceLines(iCount).JobID = typMFGJob.ID
                sSQLCommand = GetSQL_Insert_MFG_JobVariance(typMFGJob.VarianceLines(iCount))
                If Not _dbcConnector.ExecTransaction(sSQLCommand) Then Return False
            Next
            Return True
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Fills the job's VarianceLines from the database with one element per stored row, in the
    ''' order the query returns them; it is the load counterpart of SaveVariances.
    ''' </summary>
    Public Sub PopulateVarianceLines(ByVal typMFGJob As cls_MFG_Job)
        Try
            Dim dscDataset As DataSet = GetMFG_JobVariances(typMFGJob.ID)
            If CInt(_dbcConnector.DatasetIsEmpty(dscDataset)) = -1 Then
                ' ReDim to -1 gives a zero-length array rather than Nothing, so Length reads 0.
                ReDim typMFGJob.VarianceLines(-1)
            Else
                Dim dtvView As DataView = New DataView(dscDataset.Tables(0))
                ' The array is sized to the row count up front: for 3 rows, ReDim(2) gives indices
                ' 0 to 2.
                ReDim typMFGJob.VarianceLines(dtvView.Count - 1)
                For iCount As Integer = 0 To dtvView.Count - 1
                    ' Invalid is passed as eType, so VariationType is chosen by the rule in
                    ' Populate_MFG_JobVariance.
                    Dim typVariance As cls_MFG_JobVariance = Populate_MFG_JobVariance(dtvView, iCount, eMFGJobVariationType.Invalid)
                    typMFGJob.VarianceLines(iCount) = typVariance
                Next
            End If
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an empty one-table DataSet whose columns reuse names from the variance query, plus
    ''' ThisAllocation and Outstanding, which that query does not return. Quantities here are
    ''' Decimal, while cls_MFG_JobVariance holds Double. If building fails, the DataSet returned
    ''' still exists but may have no table.
    ''' </summary>
    Public Function InitAllocationDataset() As DataSet
        Dim dstAlloc As DataSet = New DataSet
        Try
            Dim dtbAllocation As DataTable = New DataTable("Table")
            With dtbAllocation
                .Columns.Add(New DataColumn("ID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("ProductID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("ProductCode", GetType(System.String)))
                .Columns.Add(New DataColumn("ProductDesc", GetType(System.String)))
                .Columns.Add(New DataColumn("NewProductID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("NewProductCode", GetType(System.String)))
                .Columns.Add(New DataColumn("NewProductDesc", GetType(System.String)))
                .Columns.Add(New DataColumn("AmountAllocated", GetType(System.Decimal)))
                .Columns.Add(New DataColumn("ThisAllocation", GetType(System.Decimal)))
                .Columns.Add(New DataColumn("Outstanding", GetType(System.Decimal)))
                .Columns.Add(New DataColumn("Quantity", GetType(System.Decimal)))
                .Columns.Add(New DataColumn("UOMID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("NewUOMID", GetType(System.Int64)))
                .Columns.Add(New DataColumn("NonInventoryItem", GetType(System.Int32)))
                .Columns.Add(New DataColumn("NewNonInventoryItem", GetType(System.Int32)))
            End With
            dstAlloc = New DataSet
            dstAlloc.Tables.Add(dtbAllocation)
            ' SetDefault is applied as it is to query results in GetMFG_JobVariances, so this
            ' empty table is prepared the same way.
            gcmlFunction.SetDefault(dstAlloc, "")
        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dstAlloc
    End Function

End Class
