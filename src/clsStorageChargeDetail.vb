' Reads, writes and builds SQL for the detail rows of a storage charge, and produces candidate
' detail rows for a principal, warehouse and date range. GetStorageChargeDetail runs the SELECT
' from GetSQL_WMS_StorageChargeDetail for one parent ID, and Populate_WMS_StorageChargeDetail
' turns a row of that view into a cls_WMS_StorageChargeDetail. SaveStorageChargeDetail replaces a
' charge's rows by running the delete statement first and then batches of insert statements. The
' three Generate methods return unsaved rows with ID and StorageChargeID set to 0. Those rows come
' either from database functions or from SQL templates stored in the SQL_Statements table, and
' Populate_WMS_StorageChargeDetail_PerDay reads the per-day shape. Errors go to
' typConnection.chlHandler.Err_Handler, and the SQL builders return an EXEC LogCriticalError
' statement in place of their normal text.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Text
''' <summary>
''' Every member is Shared and the class keeps no fields, so each call gets its database connector,
''' error handler, parameters and current language only through the typConnection argument.
''' </summary>
Public Class clsStorageChargeDetail
#Region "Populate"
    ''' <summary>
    ''' populate object(s)
    ''' </summary>
    ''' <param name="dtvView"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="iRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_WMS_StorageChargeDetail(dtvView As DataView, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_WMS_StorageChargeDetail

        ' The object is created before the Try, so if a column is missing or cannot be converted,
        ' the handler reports it and the caller still gets an object holding the fields assigned
        ' up to the failing line.
        Populate_WMS_StorageChargeDetail = New cls_WMS_StorageChargeDetail

        Try
            ' iRow defaults to 0, so a caller that passes no index gets the first row of the view;
            ' an index past the end throws inside the Try and is reported by the handler.
            With dtvView(iRow)
                Populate_WMS_StorageChargeDetail.ID = .Item("ID")
                Populate_WMS_StorageChargeDetail.StorageChargeID = .Item("StorageChargeID")
                Populate_WMS_StorageChargeDetail.PrincipalID = .Item("PrincipalID")
                ' Of all the columns, only ChargeDate is checked for DBNull; when it is null the
                ' property keeps whatever value the new object was constructed with.
                If Not IsDBNull(.Item("ChargeDate")) Then
                    Populate_WMS_StorageChargeDetail.ChargeDate = .Item("ChargeDate")
                End If
                Populate_WMS_StorageChargeDetail.BinLocationID = .Item("BinLocationID")
                Populate_WMS_StorageChargeDetail.BinTypeID = .Item("BinTypeID")
                Populate_WMS_StorageChargeDetail.ProductID = .Item("ProductID")
                Populate_WMS_StorageChargeDetail.ProductGroupID = .Item("ProductGroupID")
                Populate_WMS_StorageChargeDetail.PackageID = .Item("PackageID")
                Populate_WMS_StorageChargeDetail.PackageTypeID = .Item("PackageTypeID")
                Populate_WMS_StorageChargeDetail.ChargeTypeID = .Item("ChargeTypeID")
                Populate_WMS_StorageChargeDetail.Qty = .Item("Qty")
                Populate_WMS_StorageChargeDetail.ChargeQty = .Item("ChargeQty")
                Populate_WMS_StorageChargeDetail.ChargeRate = .Item("ChargeRate")
                Populate_WMS_StorageChargeDetail.ChargeFlag = .Item("ChargeFlag")
                Populate_WMS_StorageChargeDetail.ChargeByStorageUOMID = .Item("ChargeByStorageUOMID")
            End With
        Catch ex As Exception
            ' The method name from reflection identifies the failing routine in the handler's
            ' report, and MsgBoxStyle.Critical is passed as the severity.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' populate object(s)
    ''' </summary>
    ''' <param name="dtvView"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="iRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_WMS_StorageChargeDetail_PerDay(dtvView As DataView, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_WMS_StorageChargeDetail

        ' Reads only the columns that GenerateStorageChargeDetail_PerDay selects (ID,
        ' StorageChargeID, PrincipalID, ChargeDate, ProductID, BinLocationID, Qty, ChargeFlag,
        ' ChargeByStorageUOMID), so BinTypeID, ProductGroupID, package, charge type, ChargeQty and
        ' ChargeRate are left at their constructed values.
        Populate_WMS_StorageChargeDetail_PerDay = New cls_WMS_StorageChargeDetail

        Try
            With dtvView(iRow)
                Populate_WMS_StorageChargeDetail_PerDay.ID = .Item("ID")
                Populate_WMS_StorageChargeDetail_PerDay.StorageChargeID = .Item("StorageChargeID")
                Populate_WMS_StorageChargeDetail_PerDay.PrincipalID = .Item("PrincipalID")
                ' The per-day query takes ChargeDate straight from the database function's output,
                ' so a null date is skipped here rather than assigned.
                If Not IsDBNull(.Item("ChargeDate")) Then
                    Populate_WMS_StorageChargeDetail_PerDay.ChargeDate = .Item("ChargeDate")
                End If
                Populate_WMS_StorageChargeDetail_PerDay.BinLocationID = .Item("BinLocationID")
                Populate_WMS_StorageChargeDetail_PerDay.ProductID = .Item("ProductID")
                Populate_WMS_StorageChargeDetail_PerDay.Qty = .Item("Qty") 'MaxQty recorded
                Populate_WMS_StorageChargeDetail_PerDay.ChargeFlag = .Item("ChargeFlag")
                Populate_WMS_StorageChargeDetail_PerDay.ChargeByStorageUOMID = .Item("ChargeByStorageUOMID")
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Save"

    ''' <summary>
    ''' save to the object's table and its related tables
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SaveStorageChargeDetail(typStorageCharge As cls_WMS_StorageCharge, typConnection As clsConnectionVars) As Boolean
        ' lCounter walks the parent's detail list, strSQL gathers insert statements separated by
        ' new lines, and lCount tracks how many statements are waiting in the current batch.
        Dim lCounter As Integer
        Dim strSQL As String = ""
        Dim lCount As Integer = 0

        Try
            ' All existing detail rows of this charge are deleted first, so the save always
            ' rewrites the full set rather than matching rows by ID. If the delete reports
            ' failure, no inserts are attempted and False is returned.
            SaveStorageChargeDetail = typConnection.dbcConnector.ExecTransaction(GetSQL_Delete_WMS_StorageChargeDetail(typStorageCharge.ID, typConnection))
            If SaveStorageChargeDetail Then
                ' With an empty detail list the loop does not run, strSQL stays empty, and the
                ' result is simply the result of the delete.
                For lCounter = 0 To typStorageCharge.StorageChargeDetail.Count - 1
                    With typStorageCharge.StorageChargeDetail
                        ' The parent ID is copied onto each detail before its insert text is
                        ' built, because GetSQL_Insert_WMS_StorageChargeDetail writes
                        ' .StorageChargeID into the VALUES list; this also sets the ID on the
                        ' in-memory objects.
                        .Item(lCounter).StorageChargeID = typStorageCharge.ID
                        ' A builder that fails returns an EXEC LogCriticalError statement, which
                        ' is then sent within the batch like any other line.
                        strSQL &= GetSQL_Insert_WMS_StorageChargeDetail(.Item(lCounter), typConnection) & ControlChars.NewLine
                        lCount = lCount + 1

                        ' Statements are sent in groups of 50. For example, 120 details give two
                        ' batches of 50 inside the loop, and the remaining 20 are sent by the
                        ' statement after the loop.
                        If lCount >= 50 Then
                            SaveStorageChargeDetail = typConnection.dbcConnector.ExecTransaction(strSQL)
                            ' On a failed batch the loop stops at once; strSQL still holds that
                            ' batch, which is why the final send below is guarded by the result.
                            If SaveStorageChargeDetail = False Then Exit For
                            strSQL = ""
                            lCount = 0
                        End If
                    End With
                Next

                ' Sends the leftover statements only if every earlier step succeeded and something
                ' is pending, so a batch of exactly 50, 100 and so on is not followed by an empty
                ' call.
                If SaveStorageChargeDetail AndAlso strSQL <> "" Then SaveStorageChargeDetail = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An exception anywhere in the delete, the loop or the sends makes the method return
            ' False after reporting.
            SaveStorageChargeDetail = False
        End Try

    End Function

#End Region

#Region "Get"

    ''' <summary>
    ''' Get the object's details
    ''' </summary>
    ''' <param name="lStorageChargeID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetStorageChargeDetail(lStorageChargeID As Long, typConnection As clsConnectionVars) As DataView

        Try
            Dim strSQL As String = ""

            ' The parent filter goes inside the derived table that GetSQL_WMS_StorageChargeDetail
            ' builds, so for ID 42 the condition text is " WHERE StorageChargeID = 42".
            strSQL = GetSQL_WMS_StorageChargeDetail(typConnection, " WHERE StorageChargeID = " & lStorageChargeID)
            GetStorageChargeDetail = typConnection.dbcConnector.GetDataView(strSQL)

            ' The connector signals a failed query with a view whose Table is Nothing, so the
            ' connector's last stored exception is reported instead of a thrown one.
            If GetStorageChargeDetail.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' gcmlFunction.SetDefault is applied to the whole DataSet behind the view, with an
                ' empty string as its second argument, before the view reaches the caller.
                gcmlFunction.SetDefault(GetStorageChargeDetail.Table.DataSet, "")
            End If
        Catch ex As Exception
            ' If the exception happens before the view is assigned, the function value is never
            ' set, so the caller receives Nothing.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "SQL Insert"

    ''' <summary>
    ''' generate sql to insert into the object's table
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Insert_WMS_StorageChargeDetail(typWMS_StorageChargeDetail As cls_WMS_StorageChargeDetail, typConnection As clsConnectionVars) As String
        ' Starting from an empty string means the function never returns Nothing, even if building
        ' the text fails on its first line.
        GetSQL_Insert_WMS_StorageChargeDetail = ""

        Try
            With typWMS_StorageChargeDetail
                ' The ID column is not in the column list, so the database supplies or defaults
                ' it; the 15 columns named here must stay in the same order as the 15 values
                ' below.
                GetSQL_Insert_WMS_StorageChargeDetail = " INSERT INTO [WMS_StorageChargeDetail] "
                GetSQL_Insert_WMS_StorageChargeDetail &= " ( "
                GetSQL_Insert_WMS_StorageChargeDetail &= "  [StorageChargeID] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [PrincipalID] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [ChargeDate] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [BinLocationID] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [BinTypeID] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [ProductID] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [ProductGroupID] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [PackageID] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [PackageTypeID] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [ChargeTypeID] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [Qty] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [ChargeQty] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [ChargeRate] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [ChargeFlag] "
                GetSQL_Insert_WMS_StorageChargeDetail &= ", [ChargeByStorageUOMID] "
                GetSQL_Insert_WMS_StorageChargeDetail &= " ) "
                GetSQL_Insert_WMS_StorageChargeDetail &= " VALUES "
                GetSQL_Insert_WMS_StorageChargeDetail &= " ( "
                GetSQL_Insert_WMS_StorageChargeDetail &= "  " & (.StorageChargeID)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & (.PrincipalID)
                ' Dates go through the connector's Date2SQL so their SQL form comes from the
                ' connector, not from the machine's culture.
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & typConnection.dbcConnector.Date2SQL(.ChargeDate)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & (.BinLocationID)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & (.BinTypeID)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & (.ProductID)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & (.ProductGroupID)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & (.PackageID)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & (.PackageTypeID)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & (.ChargeTypeID)
                ' Qty, ChargeQty and ChargeRate are formatted with the invariant culture so the
                ' decimal separator is always a dot. A rate of 2.5 becomes "2.5", whereas a
                ' culture that writes "2,5" would split it into two values and break the column
                ' count.
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & .Qty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & .ChargeQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & .ChargeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & (.ChargeFlag)
                GetSQL_Insert_WMS_StorageChargeDetail &= ", " & (.ChargeByStorageUOMID)
                GetSQL_Insert_WMS_StorageChargeDetail &= " ) "
            End With
        Catch ex As Exception
            ' The fallback text is still an executable statement, so a batch in
            ' SaveStorageChargeDetail stays valid SQL and the failure is also logged on the
            ' database side.
            GetSQL_Insert_WMS_StorageChargeDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "SQL Update"
    ''' <summary>
    ''' generate sql to update the object's table
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_WMS_StorageChargeDetail(typWMS_StorageChargeDetail As cls_WMS_StorageChargeDetail, typConnection As clsConnectionVars) As String
        ' The SET list matches the insert's column set and formatting rules, so any new column has
        ' to be added to both builders and to the SELECT.
        GetSQL_Update_WMS_StorageChargeDetail = ""

        Try
            With typWMS_StorageChargeDetail
                GetSQL_Update_WMS_StorageChargeDetail = " UPDATE [WMS_StorageChargeDetail] "
                GetSQL_Update_WMS_StorageChargeDetail &= " SET "
                ' StorageChargeID is written again as well, so an update can also move a detail
                ' row to another parent charge.
                GetSQL_Update_WMS_StorageChargeDetail &= "  [StorageChargeID] = " & (.StorageChargeID)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [PrincipalID] = " & (.PrincipalID)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [ChargeDate] = " & typConnection.dbcConnector.Date2SQL(.ChargeDate)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [BinLocationID] = " & (.BinLocationID)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [BinTypeID] = " & (.BinTypeID)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [ProductID] = " & (.ProductID)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [ProductGroupID] = " & (.ProductGroupID)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [PackageID] = " & (.PackageID)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [PackageTypeID] = " & (.PackageTypeID)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [ChargeTypeID] = " & (.ChargeTypeID)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [Qty] = " & .Qty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [ChargeQty] = " & .ChargeQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [ChargeRate] = " & .ChargeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [ChargeFlag] = " & (.ChargeFlag)
                GetSQL_Update_WMS_StorageChargeDetail &= ", [ChargeByStorageUOMID] = " & (.ChargeByStorageUOMID)
                ' The row is chosen by .ID alone, so the object needs the database ID that
                ' Populate_WMS_StorageChargeDetail loaded; rows from the Generate methods carry ID
                ' 0.
                GetSQL_Update_WMS_StorageChargeDetail &= " WHERE "
                GetSQL_Update_WMS_StorageChargeDetail &= " [ID] "
                GetSQL_Update_WMS_StorageChargeDetail &= " = "
                GetSQL_Update_WMS_StorageChargeDetail &= .ID
            End With
        Catch ex As Exception
            GetSQL_Update_WMS_StorageChargeDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "SQL Delete"
    ''' <summary>
    ''' generate sql to delete from the object's table
    ''' </summary>
    ''' <param name="lStorageChargeID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Delete_WMS_StorageChargeDetail(lStorageChargeID As Long, typConnection As clsConnectionVars) As String
        ' Builds the statement that SaveStorageChargeDetail runs before reinserting, removing
        ' every detail of one parent charge rather than a single row.
        GetSQL_Delete_WMS_StorageChargeDetail = ""

        Try
            ' "DELETE [table] WHERE" without FROM is valid SQL Server syntax for deleting from
            ' that table.
            GetSQL_Delete_WMS_StorageChargeDetail = " DELETE [WMS_StorageChargeDetail] "
            GetSQL_Delete_WMS_StorageChargeDetail &= " WHERE "
            GetSQL_Delete_WMS_StorageChargeDetail &= " [StorageChargeID] = " & (lStorageChargeID)
        Catch ex As Exception
            GetSQL_Delete_WMS_StorageChargeDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

#Region "Other SQL"

    ''' <summary>
    ''' generate sql for the object
    ''' </summary>
    ''' <param name="typConnection"></param>
    ''' <param name="sCondition"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_WMS_StorageChargeDetail(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        ' The result is a complete statement: an inner SELECT with lookups, the caller's
        ' condition, then sorting outside. sCondition is added after the last join, so it has to
        ' start with WHERE (or be empty to return every row).
        GetSQL_WMS_StorageChargeDetail = ""

        Try
            ' Wrapping the query in a derived table lets the outer ORDER BY sort on the computed
            ' aliases BinLocationCode and ProductCode, and leaves the caller's filter applied to
            ' the inner rows.
            GetSQL_WMS_StorageChargeDetail = " SELECT * FROM ( " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " SELECT " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= "  [WMS_StorageChargeDetail].[ID] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[StorageChargeID] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[PrincipalID] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[ChargeDate] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[BinLocationID] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[BinTypeID] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[ProductID] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[ProductGroupID] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[PackageID] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[PackageTypeID] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[ChargeTypeID] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[Qty] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[ChargeQty] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[ChargeRate] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[ChargeFlag] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_StorageChargeDetail].[ChargeByStorageUOMID] " & ControlChars.NewLine
            ' Each GetSQL_MLField call adds one language-aware column; its last argument is the
            ' output column name, which the outer ORDER BY and the grid consumers rely on
            ' (BinLocationCode and ProductCode are sorted on).
            GetSQL_WMS_StorageChargeDetail &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
            GetSQL_WMS_StorageChargeDetail &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "DebtorName")
            GetSQL_WMS_StorageChargeDetail &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            GetSQL_WMS_StorageChargeDetail &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "ProductDesc")
            GetSQL_WMS_StorageChargeDetail &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            ' BinType, ProductGroup and PackageType are looked up through the bin, product and
            ' package master rows joined below, not through the BinTypeID, ProductGroupID and
            ' PackageTypeID stored on the detail row.
            GetSQL_WMS_StorageChargeDetail &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_BT", "P_BT_ML", "BinType")
            GetSQL_WMS_StorageChargeDetail &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_PG", "P_PG_ML", "ProductGroup")
            GetSQL_WMS_StorageChargeDetail &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_CT", "P_CT_ML", "ChargeTypeDesc")
            GetSQL_WMS_StorageChargeDetail &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_UOM", "P_UOM_ML", "UOMCode")
            GetSQL_WMS_StorageChargeDetail &= ", [WMS_Package].[PalletNo] " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_PK", "P_PK_ML", "PackageType")
            ' Values are read from numeric fields of the charge type's Param row and default to 0
            ' when the detail has no matching charge type, so consumers always get a number.
            GetSQL_WMS_StorageChargeDetail &= ", ISNULL([P_CT].[NumField1], 0) AS ChargeEnum " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= ", ISNULL([P_CT].[NumField2], 0) AS Priority " & ControlChars.NewLine
            ' CalculationMethod comes from a second Param row, P_CM, which is reached through the
            ' charge type's Numfield3.
            GetSQL_WMS_StorageChargeDetail &= ", ISNULL([P_CM].[Numfield1], 0) AS CalculationMethod " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " FROM [WMS_StorageChargeDetail] " & ControlChars.NewLine
            ' Every join is a LEFT JOIN, so a detail row is still returned when its principal,
            ' product, bin, package or parameter row is missing; the looked-up columns are then
            ' NULL.
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN WMS_Principal ON WMS_Principal.ID = WMS_StorageChargeDetail.PrincipalID " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Debtor ON Debtor.ID = WMS_Principal.CustomerID " & ControlChars.NewLine
            ' The language filter sits in the ON clause rather than in a WHERE, so a missing
            ' translation only nulls the translated columns instead of dropping the detail row.
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Debtor_ML ON (Debtor_ML.DebtorID = Debtor.ID "
            GetSQL_WMS_StorageChargeDetail &= "     AND Debtor_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Product ON Product.ID = WMS_StorageChargeDetail.ProductID " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID "
            GetSQL_WMS_StorageChargeDetail &= "     AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = WMS_StorageChargeDetail.BinLocationID " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID  "
            GetSQL_WMS_StorageChargeDetail &= "     AND WMS_BinLocation_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")" & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN WMS_Package ON WMS_Package.ID = WMS_StorageChargeDetail.PackageID " & ControlChars.NewLine
            ' P_BT is keyed on the bin location's current BinTypeID, so the BinType code follows
            ' later changes to the bin.
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Param AS P_BT ON P_BT.ID = WMS_BinLocation.BinTypeID " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Param_ML AS P_BT_ML ON (P_BT_ML.ParamID = P_BT.ID " & "AND P_BT_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & ControlChars.NewLine
            ' P_PG uses Product.ProductGroupID, the product's current group.
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Param AS P_PG ON P_PG.ID = Product.ProductGroupID " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Param_ML AS P_PG_ML ON (P_PG_ML.ParamID = P_PG.ID " & "AND P_PG_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & ControlChars.NewLine
            ' P_PK depends on the WMS_Package join above, so detail rows without a package give no
            ' PackageType.
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Param AS P_PK ON P_PK.ID = WMS_Package.PackageTypeID " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Param_ML AS P_PK_ML ON (P_PK_ML.ParamID = P_PK.ID " & "AND P_PK_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & ControlChars.NewLine
            ' UOMCode is the product's stock-on-hand unit from Product.SOH_UOMID, not
            ' ChargeByStorageUOMID.
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Param AS P_UOM ON P_UOM.ID = Product.SOH_UOMID " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Param_ML AS P_UOM_ML ON (P_UOM_ML.ParamID = P_UOM.ID " & "AND P_UOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Param AS P_CT ON P_CT.ID = WMS_StorageChargeDetail.ChargeTypeID " & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Param_ML AS P_CT_ML ON (P_CT_ML.ParamID = P_CT.ID " & "AND P_CT_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & ControlChars.NewLine
            ' P_CM hangs off P_CT, so it is only found when the charge type row exists and its
            ' Numfield3 holds a Param ID.
            GetSQL_WMS_StorageChargeDetail &= " LEFT JOIN Param AS P_CM ON P_CM.ID = P_CT.Numfield3 " & ControlChars.NewLine

            GetSQL_WMS_StorageChargeDetail &= sCondition & ControlChars.NewLine
            GetSQL_WMS_StorageChargeDetail &= " ) AS StorageChargeDetail  " & ControlChars.NewLine
            ' Rows come back by principal, then date, then bin code, then product code.
            GetSQL_WMS_StorageChargeDetail &= " ORDER BY PrincipalID, ChargeDate, BinLocationCode, ProductCode " & ControlChars.NewLine


        Catch ex As Exception
            GetSQL_WMS_StorageChargeDetail = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Returns one unsaved row per record produced by the chosen database function, with display
    ''' columns joined on, for Populate_WMS_StorageChargeDetail_PerDay to read. Returns Nothing when
    ''' the query fails or throws.
    ''' </summary>
    Public Shared Function GenerateStorageChargeDetail_PerDay(lPrincipalID As Long, lWarehouseID As Long, dteStartDate As Date, dteEndDate As Date, bStorageFreeDays As Boolean, typConnection As clsConnectionVars) As DataView
        Dim sSQL As String = ""
        Dim dvView As DataView
        Try
            'PerDay
            sSQL = ""
            sSQL &= " SELECT * FROM ("
            sSQL &= " SELECT "
            ' ID and StorageChargeID are fixed at 0 because these rows exist only in memory until
            ' SaveStorageChargeDetail writes them under a parent charge.
            sSQL &= "  0 AS [ID] "
            sSQL &= ", 0 AS [StorageChargeID] "
            sSQL &= ", [StorageChargeDetail].[PrincipalID] "
            sSQL &= ", [StorageChargeDetail].[ChargeDate] "
            sSQL &= ", [StorageChargeDetail].[ProductID] "
            sSQL &= ", [StorageChargeDetail].[BinLocationID] "
            ' The function's MaxQty is renamed Qty so the result has the same column name that the
            ' populate routines read.
            sSQL &= ", [StorageChargeDetail].[MaxQty] AS [Qty] "
            sSQL &= ", [StorageChargeDetail].[ChargeFlag] "
            sSQL &= ", 0 AS [ChargeByStorageUOMID] "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "DebtorName")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "ProductDesc")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "WMS_BinLocation", "WMS_BinLocation_ML", "BinLocationCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_UOM", "P_UOM_ML", "UOMCode")
            ' When bStorageFreeDays is set, the _ReceiptDate variant of the function is used.
            ' GenerateStorageChargeDetail_General and GenerateStorageChargeDetail_Pallets make the
            ' same choice through the %ReceiptDate% placeholder.
            If bStorageFreeDays Then
                sSQL &= " FROM dbo.GetStorageChargeDetail_ReceiptDate"
            Else
                sSQL &= " FROM dbo.GetStorageChargeDetail"
            End If
            ' The function arguments are passed by position in the order warehouse, principal,
            ' start date, end date, so reordering them changes the meaning of the call.
            sSQL &= "(" & lWarehouseID
            sSQL &= ", " & lPrincipalID
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(dteStartDate)
            sSQL &= ", " & typConnection.dbcConnector.Date2SQL(dteEndDate)
            sSQL &= ") AS StorageChargeDetail "
            sSQL &= " LEFT JOIN WMS_Principal ON WMS_Principal.ID = StorageChargeDetail.PrincipalID " & ControlChars.NewLine
            sSQL &= " LEFT JOIN Debtor ON Debtor.ID = WMS_Principal.CustomerID " & ControlChars.NewLine
            sSQL &= " LEFT JOIN Debtor_ML ON (Debtor_ML.DebtorID = Debtor.ID "
            sSQL &= "     AND Debtor_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & ControlChars.NewLine
            sSQL &= " LEFT JOIN Product ON Product.ID = StorageChargeDetail.ProductID "
            sSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") "
            sSQL &= " LEFT JOIN Param AS P_UOM ON P_UOM.ID = Product.SOH_UOMID "
            sSQL &= " LEFT JOIN Param_ML AS P_UOM_ML ON (P_UOM_ML.ParamID = P_UOM.ID AND P_UOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") "
            sSQL &= " LEFT JOIN WMS_BinLocation ON WMS_BinLocation.ID = StorageChargeDetail.BinLocationID "
            sSQL &= " LEFT JOIN WMS_BinLocation_ML ON (WMS_BinLocation_ML.WMS_BinLocationID = WMS_BinLocation.ID "
            sSQL &= " AND WMS_BinLocation_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") "
            sSQL &= " ) AS StorageChargeDetail  "
            sSQL &= " ORDER BY PrincipalID, ChargeDate, BinLocationCode, ProductCode "
            'display / return
            dvView = typConnection.dbcConnector.GetDataView(sSQL)
            ' A failed query is reported with the connector's stored exception and the function
            ' ends without a Return, which in Visual Basic yields Nothing.
            If dvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                Return dvView
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills a stored SQL template with pricing, principal, warehouse, date and language values,
    ''' runs it, and returns the resulting view. The template is chosen by bWeekly; the caller gets
    ''' Nothing if the template lookup errors, the query fails or anything throws.
    ''' </summary>
    Public Shared Function GenerateStorageChargeDetail_General(lPrincipalID As Long, lWarehouseID As Long, dteStartDate As Date, dteEndDate As Date, bWeekly As Boolean, bStorageFreeDays As Boolean, typConnection As clsConnectionVars) As DataView
        Try
            Dim objPricingDsDefn As DataSet
            Dim dvView As DataView
            Dim sPricingSQL As String = ""
            Dim objPricingCodeInformation As New Pricing.PricingCodeInformation(typConnection.chlHandler, typConnection.prmParameters)
            Dim sbPricingSQL As StringBuilder
            Dim lStorageChargePricingCodeID As Long
            Dim lStorageChargeID As Long
            Dim sName As String = ""

            'PricingDef
            lStorageChargeID = Val(objPricingCodeInformation.GetData("ST", ManageParameters.ReturnTypes.ID).ToString)
            ' The principal's debtor ID is what later replaces %DebtorID% in the template.
            lStorageChargePricingCodeID = clsPrincipal.GetDebtorID(lPrincipalID, typConnection)

            ' The two template names differ only by the _Weekly suffix; both must exist as rows of
            ' SQL_Statements for their mode to return data.
            If bWeekly Then
                sName = "grdGenerateStorageChargeDetail_General_Weekly"
            Else
                sName = "grdGenerateStorageChargeDetail_General"
            End If
            ' The template name is passed through Str2SQL before being put into the lookup, and
            ' only the first matching row is used below.
            sPricingSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sName)
            objPricingDsDefn = typConnection.dbcConnector.GetDataSet(sPricingSQL)
            ' DatasetIsEmpty gives three outcomes. When it reports empty, sPricingSQL keeps this
            ' lookup query, the replacements find no placeholders, and the view returned is that
            ' query's result, which has no rows for this name.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(objPricingDsDefn)
                Case DBConnector.TrueFalseErrorType.True
                    'empty; do nothing
                Case DBConnector.TrueFalseErrorType.False
                    ' The template text is taken from the first row of the first table.
                    sPricingSQL = objPricingDsDefn.Tables(0).Rows(0)("SQL_Statement").ToString
                Case Else 'error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
            End Select
            ' The placeholders are replaced on a StringBuilder; each Replace swaps every
            ' occurrence, so a placeholder may appear many times in the template.
            sbPricingSQL = New StringBuilder(sPricingSQL)

            ' Numeric IDs are turned into their text form when passed to Replace, so a pricing
            ' code ID of 17 becomes the literal 17 in the SQL.
            sbPricingSQL.Replace("%PricingCodeID%", lStorageChargeID)
            sbPricingSQL.Replace("%PrincipalID%", lPrincipalID)
            sbPricingSQL.Replace("%WarehouseID%", lWarehouseID)
            sbPricingSQL.Replace("%DebtorID%", lStorageChargePricingCodeID)
            sbPricingSQL.Replace("%StartDate%", typConnection.dbcConnector.Date2SQL(dteStartDate))
            sbPricingSQL.Replace("%EndDate%", typConnection.dbcConnector.Date2SQL(dteEndDate))
            ' The language here comes from sysInfo.CurrentLanguageID.
            sbPricingSQL.Replace("%LangID%", sysInfo.CurrentLanguageID)
            ' The same template serves both modes: %ReceiptDate% becomes "_ReceiptDate" when free
            ' days apply and disappears otherwise.
            If bStorageFreeDays Then
                sbPricingSQL.Replace("%ReceiptDate%", "_ReceiptDate")
            Else
                sbPricingSQL.Replace("%ReceiptDate%", "")
            End If
            sPricingSQL = sbPricingSQL.ToString
            ' Same failure handling as the per-day method: a view without a Table is reported and
            ' the function falls through to return Nothing.
            dvView = typConnection.dbcConnector.GetDataView(sPricingSQL)
            If dvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                Return dvView
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Works like GenerateStorageChargeDetail_General, but chooses a pallet template and supplies
    ''' two pricing codes, STP and ST, so the template can use both.
    ''' </summary>
    Public Shared Function GenerateStorageChargeDetail_Pallets(lPrincipalID As Long, lWarehouseID As Long, dteStartDate As Date, dteEndDate As Date, bWeekly As Boolean, bStorageFreeDays As Boolean, typConnection As clsConnectionVars) As DataView
        Try
            Dim objPricingDsDefn As DataSet
            Dim dvView As DataView
            Dim sPricingSQL As String = ""
            Dim objPricingCodeInformation As New Pricing.PricingCodeInformation(typConnection.chlHandler, typConnection.prmParameters)
            Dim sbPricingSQL As StringBuilder
            Dim lStorageChargePricingCodeID As Long
            Dim lStorageChargeIDUsingPallets As Long
            Dim lStorageChargeID As Long
            Dim sName As String = ""

            'PricingDef
            lStorageChargeIDUsingPallets = Val(objPricingCodeInformation.GetData("STP", ManageParameters.ReturnTypes.ID).ToString)
            lStorageChargeID = Val(objPricingCodeInformation.GetData("ST", ManageParameters.ReturnTypes.ID).ToString)
            lStorageChargePricingCodeID = clsPrincipal.GetDebtorID(lPrincipalID, typConnection)

            ' Template names follow the General pattern with "Pallets" in place of "General",
            ' again with a _Weekly variant.
            If bWeekly Then
                sName = "grdGenerateStorageChargeDetail_Pallets_Weekly"
            Else
                sName = "grdGenerateStorageChargeDetail_Pallets"
            End If
            sPricingSQL = "SELECT SQL_Statement FROM SQL_Statements WHERE Name = " & typConnection.dbcConnector.Str2SQL(sName)
            objPricingDsDefn = typConnection.dbcConnector.GetDataSet(sPricingSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(objPricingDsDefn)
                Case DBConnector.TrueFalseErrorType.True
                    'empty; do nothing
                Case DBConnector.TrueFalseErrorType.False
                    sPricingSQL = objPricingDsDefn.Tables(0).Rows(0)("SQL_Statement").ToString
                Case Else 'error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Function
            End Select
            sbPricingSQL = New StringBuilder(sPricingSQL)

            ' %STP_PricingCodeID% and %ST_PricingCodeID% are separate tokens, and neither contains
            ' the other, so the order of these two replacements does not matter. This template
            ' gets no %PricingCodeID% replacement.
            sbPricingSQL.Replace("%STP_PricingCodeID%", lStorageChargeIDUsingPallets)
            sbPricingSQL.Replace("%ST_PricingCodeID%", lStorageChargeID)
            sbPricingSQL.Replace("%PrincipalID%", lPrincipalID)
            sbPricingSQL.Replace("%WarehouseID%", lWarehouseID)
            sbPricingSQL.Replace("%DebtorID%", lStorageChargePricingCodeID)
            sbPricingSQL.Replace("%StartDate%", typConnection.dbcConnector.Date2SQL(dteStartDate))
            sbPricingSQL.Replace("%EndDate%", typConnection.dbcConnector.Date2SQL(dteEndDate))
            sbPricingSQL.Replace("%LangID%", sysInfo.CurrentLanguageID)
            ' The %ReceiptDate% suffix is handled exactly as in
            ' GenerateStorageChargeDetail_General, so templates for both methods can follow the
            ' same convention.
            If bStorageFreeDays Then
                sbPricingSQL.Replace("%ReceiptDate%", "_ReceiptDate")
            Else
                sbPricingSQL.Replace("%ReceiptDate%", "")
            End If
            sPricingSQL = sbPricingSQL.ToString
            dvView = typConnection.dbcConnector.GetDataView(sPricingSQL)
            ' As in the other generators, a failed query is reported with the connector's
            ' exception, and only a view with a loaded Table is returned.
            If dvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                Return dvView
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

End Class
