''' <summary>
''' Converts storage charge summary data between DataViews, cls_WMS_StorageChargeSummary objects and
''' SQL text for the WMS_StorageChargeSummary table. The Populate functions read one row of a loaded
''' view into an object, and the Initialise functions build empty, typed views in the shapes the
''' code uses. SaveStorageChargeSummary first deletes every summary row of a parent charge. It then
''' re-inserts the parent's collection in batches built by GetSQL_Insert. GetStorageChargeSummary
''' loads rows through GetSQL_WMS_StorageChargeSummary, which joins in debtor and parameter text for
''' the current language. Every function reports failures through typConnection.chlHandler instead
''' of throwing.
''' </summary>
Public Class clsStorageChargeSummary

#Region "ReadWrite Functions"

    Public Shared Function Populate_WMS_StorageChargeSummary(ByVal dtvView As DataView, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_StorageChargeSummary

        ' The result object exists before any column is read, so a failure part way through still
        ' returns an object holding only the fields set before the failing column.
        Populate_WMS_StorageChargeSummary = New cls_WMS_StorageChargeSummary

        Try
            ' lRow defaults to 0, the first row of the view. A row index outside the view, or a
            ' value too big for CInt, throws and goes to the outer handler.
            With dtvView(CInt(lRow))
                ' CLng, CDbl and CInt throw on DBNull, so these columns must hold values.
                ' ChargeDate is the only one checked for DBNull here.
                Populate_WMS_StorageChargeSummary.ID = CLng(.Item("ID"))
                Populate_WMS_StorageChargeSummary.StorageChargeID = CLng(.Item("StorageChargeID"))
                Populate_WMS_StorageChargeSummary.PrincipalID = CLng(.Item("PrincipalID"))
                ' A null ChargeDate leaves the property as the new object had it, rather than
                ' failing the whole row.
                If Not IsDBNull(.Item("ChargeDate")) Then Populate_WMS_StorageChargeSummary.ChargeDate = CDate(.Item("ChargeDate"))
                Populate_WMS_StorageChargeSummary.BinTypeID = CLng(.Item("BinTypeID"))
                Populate_WMS_StorageChargeSummary.ProductGroupID = CLng(.Item("ProductGroupID"))
                Populate_WMS_StorageChargeSummary.PackageTypeID = CLng(.Item("PackageTypeID"))
                Populate_WMS_StorageChargeSummary.ChargeTypeID = CLng(.Item("ChargeTypeID"))
                ' The template view from InitialiseDataview types these columns as Decimal, but
                ' the object takes them as Double through CDbl.
                Populate_WMS_StorageChargeSummary.ChargeQty = CDbl(.Item("ChargeQty"))
                Populate_WMS_StorageChargeSummary.ChargeRate = CDbl(.Item("ChargeRate"))
                Populate_WMS_StorageChargeSummary.ChargeTotal = CDbl(.Item("ChargeTotal"))
                Populate_WMS_StorageChargeSummary.NumBins = CInt(.Item("NumBins"))
                ' The inner Try lets rows without a usable ChargeByStorageUOMID still populate.
                ' Both a missing column and a DBNull value are swallowed, and the property keeps
                ' its initial value.
                Try
                    Populate_WMS_StorageChargeSummary.ChargeByStorageUOMID = CLng(.Item("ChargeByStorageUOMID"))
                Catch ex As Exception

                End Try

            End With

        Catch ex As Exception
            ' Critical errors are reported with the method's own name taken by reflection. The
            ' caller still receives the partly filled object, not an exception.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Reads the narrower per-day row: the IDs, date, bin count, rate and total. It matches the
    ''' columns of InitialiseDataview_PerDay. The bin, group, package and charge type fields are
    ''' left untouched.
    ''' </summary>
    Public Shared Function Populate_WMS_StorageChargeSummary_PerDay(ByVal dtvView As DataView, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_StorageChargeSummary

        ' Created before the Try for the same reason as in Populate_WMS_StorageChargeSummary: the
        ' caller always gets an object back.
        Populate_WMS_StorageChargeSummary_PerDay = New cls_WMS_StorageChargeSummary

        Try
            With dtvView(CInt(lRow))
                Populate_WMS_StorageChargeSummary_PerDay.ID = CLng(.Item("ID"))
                Populate_WMS_StorageChargeSummary_PerDay.StorageChargeID = CLng(.Item("StorageChargeID"))
                Populate_WMS_StorageChargeSummary_PerDay.PrincipalID = CLng(.Item("PrincipalID"))
                If Not IsDBNull(.Item("ChargeDate")) Then Populate_WMS_StorageChargeSummary_PerDay.ChargeDate = CDate(.Item("ChargeDate"))
                Populate_WMS_StorageChargeSummary_PerDay.NumBins = CInt(.Item("NumBins"))
                Populate_WMS_StorageChargeSummary_PerDay.ChargeRate = CDbl(.Item("ChargeRate"))
                Populate_WMS_StorageChargeSummary_PerDay.ChargeTotal = CDbl(.Item("ChargeTotal"))
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an empty view with the detail column layout. It carries the stored columns plus the
    ''' DebtorNo, DebtorName, BinType, ProductGroup, PackageType and ChargeTypeDesc text columns
    ''' that GetSQL_WMS_StorageChargeSummary also returns. StorageUOMCode is not among them.
    ''' </summary>
    Public Shared Function InitialiseDataview(ByVal typConnection As clsConnectionVars) As DataView

        ' If building the table fails, the caller still gets an empty DataView with no table
        ' instead of Nothing.
        InitialiseDataview = New DataView

        Try
            Dim dtsDataset As New DataSet
            Dim dttData As New DataTable("Table")
            With dttData
                .Columns.Add(New DataColumn("ID", GetType(Int64)))
                .Columns.Add(New DataColumn("StorageChargeID", GetType(Int64)))
                .Columns.Add(New DataColumn("PrincipalID", GetType(Int64)))
                .Columns.Add(New DataColumn("DebtorNo", GetType(String)))
                .Columns.Add(New DataColumn("DebtorName", GetType(String)))
                .Columns.Add(New DataColumn("ChargeDate", GetType(Date)))
                .Columns.Add(New DataColumn("BinTypeID", GetType(Int64)))
                .Columns.Add(New DataColumn("BinType", GetType(String)))
                .Columns.Add(New DataColumn("ProductGroupID", GetType(Int64)))
                .Columns.Add(New DataColumn("ProductGroup", GetType(String)))
                .Columns.Add(New DataColumn("PackageTypeID", GetType(Int64)))
                .Columns.Add(New DataColumn("PackageType", GetType(String)))
                .Columns.Add(New DataColumn("ChargeTypeID", GetType(Int64)))
                .Columns.Add(New DataColumn("ChargeByStorageUOMID", GetType(Int64)))
                .Columns.Add(New DataColumn("ChargeTypeDesc", GetType(String)))
                .Columns.Add(New DataColumn("ChargeQty", GetType(Decimal)))
                .Columns.Add(New DataColumn("ChargeRate", GetType(Decimal)))
                .Columns.Add(New DataColumn("ChargeTotal", GetType(Decimal)))
                .Columns.Add(New DataColumn("NumBins", GetType(Integer)))
            End With

            ' The table is placed inside a DataSet so that SetDefault, which takes a DataSet, can
            ' reach it.
            dtsDataset.Tables.Add(dttData)

            ' The view wraps the table itself, so changes SetDefault makes to the table afterwards
            ' are seen through the returned view.
            InitialiseDataview = New DataView(dttData)

            ' Called the same way as in GetStorageChargeSummary, so empty templates and loaded
            ' views go through the same SetDefault step.
            gcmlFunction.SetDefault(dtsDataset, "")


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Per-day layout: debtor identity, date, bin count, rate and total, without the bin, group,
    ''' package or charge type breakdown.
    ''' </summary>
    Public Shared Function InitialiseDataview_PerDay(ByVal typConnection As clsConnectionVars) As DataView

        ' Ensures a non-null return if column setup throws.
        InitialiseDataview_PerDay = New DataView

        Try
            Dim dtsDataset As New DataSet
            Dim dttData As New DataTable("Table")
            With dttData
                .Columns.Add(New DataColumn("ID", GetType(Int64)))
                .Columns.Add(New DataColumn("StorageChargeID", GetType(Int64)))
                .Columns.Add(New DataColumn("PrincipalID", GetType(Int64)))
                .Columns.Add(New DataColumn("DebtorNo", GetType(String)))
                .Columns.Add(New DataColumn("DebtorName", GetType(String)))
                .Columns.Add(New DataColumn("ChargeDate", GetType(Date)))
                .Columns.Add(New DataColumn("NumBins", GetType(Integer)))
                .Columns.Add(New DataColumn("ChargeRate", GetType(Decimal)))
                .Columns.Add(New DataColumn("ChargeTotal", GetType(Decimal)))
            End With

            dtsDataset.Tables.Add(dttData)

            InitialiseDataview_PerDay = New DataView(dttData)

            gcmlFunction.SetDefault(dtsDataset, "")


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Per-principal layout of debtor identity, quantity and total. Here ChargeQty is typed
    ''' Integer, unlike the Decimal ChargeQty of the detail layout.
    ''' </summary>
    Public Shared Function InitialisePrincipalDataview(ByVal typConnection As clsConnectionVars) As DataView

        ' Returned unchanged, with no table, if the setup below fails.
        InitialisePrincipalDataview = New DataView

        Try
            Dim dtsDataset As New DataSet
            Dim dttData As New DataTable("Table")
            With dttData
                .Columns.Add(New DataColumn("PrincipalID", GetType(Int64)))
                .Columns.Add(New DataColumn("DebtorNo", GetType(String)))
                .Columns.Add(New DataColumn("DebtorName", GetType(String)))
                .Columns.Add(New DataColumn("ChargeQty", GetType(Integer)))
                .Columns.Add(New DataColumn("ChargeTotal", GetType(Decimal)))
            End With

            dtsDataset.Tables.Add(dttData)

            InitialisePrincipalDataview = New DataView(dttData)

            gcmlFunction.SetDefault(dtsDataset, "")


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Per-principal, per-day layout that holds bin count, rate and total for each debtor.
    ''' </summary>
    Public Shared Function InitialisePrincipalDataview_PerDay(ByVal typConnection As clsConnectionVars) As DataView

        ' Returned unchanged, with no table, if the setup below fails.
        InitialisePrincipalDataview_PerDay = New DataView

        Try
            Dim dtsDataset As New DataSet
            Dim dttData As New DataTable("Table")
            With dttData
                .Columns.Add(New DataColumn("PrincipalID", GetType(Int64)))
                .Columns.Add(New DataColumn("DebtorNo", GetType(String)))
                .Columns.Add(New DataColumn("DebtorName", GetType(String)))
                .Columns.Add(New DataColumn("NumBins", GetType(Integer)))
                .Columns.Add(New DataColumn("ChargeRate", GetType(Decimal)))
                .Columns.Add(New DataColumn("ChargeTotal", GetType(Decimal)))

            End With

            dtsDataset.Tables.Add(dttData)

            InitialisePrincipalDataview_PerDay = New DataView(dttData)

            gcmlFunction.SetDefault(dtsDataset, "")


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Replaces, rather than merges, the stored summary of one charge: all existing rows for
    ''' typStorageCharge.ID are deleted before the collection is inserted. The result is True only
    ''' if the delete and every executed batch report success. An empty collection returns the
    ''' result of the delete alone.
    ''' </summary>
    Public Shared Function SaveStorageChargeSummary(ByVal typStorageCharge As cls_WMS_StorageCharge,
                                          typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim iCounter As Integer
            Dim iLineCount As Integer = 0

            ' The delete runs as its own ExecTransaction call, apart from the inserts. If it
            ' fails, nothing is inserted and False is returned.
            SaveStorageChargeSummary = typConnection.dbcConnector.ExecTransaction(GetSQL_Delete_WMS_StorageChargeSummary(typStorageCharge.ID, typConnection))

            If SaveStorageChargeSummary Then
                For iCounter = 0 To typStorageCharge.StorageChargeSummary.Count - 1
                    ' Each child is stamped with the parent ID before its INSERT is built. This
                    ' changes the caller's objects as well as the SQL.
                    typStorageCharge.StorageChargeSummary.Item(iCounter).StorageChargeID = typStorageCharge.ID
                    ' Statements are joined with newlines into one batch string. If GetSQL_Insert
                    ' fails, it returns an EXEC LogCriticalError call, which is batched in place
                    ' of that row.
                    sSQL = sSQL & GetSQL_Insert_WMS_StorageChargeSummary(typStorageCharge.StorageChargeSummary.Item(iCounter), typConnection) & vbNewLine
                    iLineCount = iLineCount + 1
                    ' Batches hold 50 inserts each. For 120 items, batches run after items 50 and
                    ' 100, and the last 20 run after the loop.
                    If iLineCount >= 50 Then
                        SaveStorageChargeSummary = typConnection.dbcConnector.ExecTransaction(sSQL)
                        ' sSQL is cleared before the success check, so a failed batch leaves it
                        ' empty. The final flush below is then skipped and False is kept.
                        sSQL = ""
                        If Not SaveStorageChargeSummary Then Exit For
                        iLineCount = 0
                    End If
                Next

                ' Sends the leftover partial batch. When the count is an exact multiple of 50,
                ' sSQL is empty and this is skipped.
                If sSQL <> "" Then SaveStorageChargeSummary = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Exceptions in building or running the SQL make the save report failure after the
            ' error has been shown.
            SaveStorageChargeSummary = False
        End Try

    End Function

    ''' <summary>
    ''' Loads every summary row of one charge, with the joined text columns, ordered by principal
    ''' and date.
    ''' </summary>
    Public Shared Function GetStorageChargeSummary(ByVal lStorageChargeID As Long, typConnection As clsConnectionVars) As DataView

        Try
            Dim sSQL As String = ""
            ' For ID 42, the condition becomes " WHERE StorageChargeID = 42". It is inserted
            ' inside the derived table built by GetSQL_WMS_StorageChargeSummary.
            sSQL = GetSQL_WMS_StorageChargeSummary(typConnection, " WHERE StorageChargeID = " & lStorageChargeID)
            Dim dtvView As DataView = typConnection.dbcConnector.GetDataView(sSQL)
            ' A view with no Table is treated as a failed query. The connector's stored exception
            ' is reported, and that empty view is still returned.
            If dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                ' Only a view with a table has its DataSet passed to SetDefault, because
                ' Table.DataSet would fail on Nothing.
                gcmlFunction.SetDefault(dtvView.Table.DataSet, "")
            End If
            Return dtvView

        Catch ex As Exception
            ' If an exception reaches here, no Return runs and the function yields Nothing, so
            ' callers must handle both a table-less view and Nothing.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
#End Region

#Region "SQL Functions"

    ''' <summary>
    ''' Builds a single INSERT with literal values for one summary object. ID is left out of the
    ''' column list, so the database supplies its value. The column list and value list must stay in
    ''' the same order when either is edited.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_StorageChargeSummary(ByVal typWMS_StorageChargeSummary As cls_WMS_StorageChargeSummary, typConnection As clsConnectionVars) As String

        GetSQL_Insert_WMS_StorageChargeSummary = ""

        Try
            With typWMS_StorageChargeSummary
                GetSQL_Insert_WMS_StorageChargeSummary = " INSERT INTO [WMS_StorageChargeSummary] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & " ( "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & "  [StorageChargeID] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", [PrincipalID] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", [ChargeDate] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", [BinTypeID] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", [ProductGroupID] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", [PackageTypeID] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", [ChargeTypeID] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", [ChargeQty] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", [ChargeRate] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", [ChargeTotal] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", [NumBins] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", [ChargeByStorageUOMID] "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & " ) "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & " VALUES "
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & " ( "
                ' The integer fields are joined to the string through VB's implicit conversion.
                ' Only the Double fields below are formatted explicitly.
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & "  " & .StorageChargeID
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", " & .PrincipalID
                ' Date2SQL on the connector produces the date literal. ChargeDate is not checked
                ' here, so whatever the object holds is written.
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", " & typConnection.dbcConnector.Date2SQL(.ChargeDate)
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", " & .BinTypeID
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", " & .ProductGroupID
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", " & .PackageTypeID
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", " & .ChargeTypeID
                ' InvariantCulture keeps a dot as the decimal separator. Under a culture that uses
                ' a comma, 12.5 would otherwise become "12,5" and read as two values in the VALUES
                ' list.
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", " & .ChargeQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", " & .ChargeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", " & .ChargeTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", " & .NumBins
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & ", " & .ChargeByStorageUOMID
                GetSQL_Insert_WMS_StorageChargeSummary = GetSQL_Insert_WMS_StorageChargeSummary & " ) "
            End With

        Catch ex As Exception
            ' On failure, the INSERT is replaced by a call to LogCriticalError with the method
            ' name. A batch that contains it still runs, and the failure is recorded on the
            ' database side.
            GetSQL_Insert_WMS_StorageChargeSummary = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every stored column except ID, matched on the object's ID.
    ''' Unlike the delete, it targets one row, not a whole charge.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_StorageChargeSummary(ByVal typWMS_StorageChargeSummary As cls_WMS_StorageChargeSummary, typConnection As clsConnectionVars) As String

        GetSQL_Update_WMS_StorageChargeSummary = ""

        Try
            With typWMS_StorageChargeSummary
                GetSQL_Update_WMS_StorageChargeSummary = " UPDATE [WMS_StorageChargeSummary] "
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & " SET "
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & "  [StorageChargeID] = " & .StorageChargeID
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & ", [PrincipalID] = " & .PrincipalID
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & ", [ChargeDate] = " & typConnection.dbcConnector.Date2SQL(.ChargeDate)
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & ", [BinTypeID] = " & .BinTypeID
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & ", [ProductGroupID] = " & .ProductGroupID
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & ", [PackageTypeID] = " & .PackageTypeID
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & ", [ChargeTypeID] = " & .ChargeTypeID
                ' Same invariant-culture formatting as the INSERT, so rates and totals keep a dot
                ' separator.
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & ", [ChargeQty] = " & .ChargeQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & ", [ChargeRate] = " & .ChargeRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & ", [ChargeTotal] = " & .ChargeTotal.ToString(System.Globalization.CultureInfo.InvariantCulture)
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & ", [NumBins] = " & .NumBins
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & ", [ChargeByStorageUOMID] = " & .ChargeByStorageUOMID
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & " WHERE "
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & " [ID] "
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & " = "
                ' The WHERE clause relies on .ID being the row's own key. An ID that matches no
                ' row updates nothing.
                GetSQL_Update_WMS_StorageChargeSummary = GetSQL_Update_WMS_StorageChargeSummary & .ID
            End With

        Catch ex As Exception
            GetSQL_Update_WMS_StorageChargeSummary = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Targets all summary rows of a parent charge, not one row by ID. SaveStorageChargeSummary
    ''' uses this to clear a charge before re-inserting it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_StorageChargeSummary(ByVal lStorageChargeID As Long, typConnection As clsConnectionVars) As String

        GetSQL_Delete_WMS_StorageChargeSummary = ""

        Try
            ' T-SQL accepts DELETE without FROM, so this form removes the rows of the named table.
            GetSQL_Delete_WMS_StorageChargeSummary = " DELETE [WMS_StorageChargeSummary] "
            GetSQL_Delete_WMS_StorageChargeSummary = GetSQL_Delete_WMS_StorageChargeSummary & " WHERE "
            GetSQL_Delete_WMS_StorageChargeSummary = GetSQL_Delete_WMS_StorageChargeSummary & " [StorageChargeID] = " & lStorageChargeID

        Catch ex As Exception
            ' Same LogCriticalError substitution as the INSERT builder, so a failed build still
            ' yields an executable statement.
            GetSQL_Delete_WMS_StorageChargeSummary = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds a SELECT of the stored columns plus joined debtor and parameter text, wrapped as a
    ''' derived table so the final ORDER BY applies to the filtered result. sCondition must be a
    ''' full clause with a leading space, such as " WHERE StorageChargeID = 5". An empty condition
    ''' returns every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_StorageChargeSummary(
                                                typConnection As clsConnectionVars,
                              Optional ByVal sCondition As String = "") As String
        GetSQL_WMS_StorageChargeSummary = ""

        Try

            ' The inner query is closed on the line that adds the StorageChargeSummary alias.
            ' Adding text after that line changes the outer query, not the inner one.
            GetSQL_WMS_StorageChargeSummary &= " SELECT * FROM ( " & vbNewLine
            GetSQL_WMS_StorageChargeSummary &= " SELECT "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & "  [WMS_StorageChargeSummary].[ID] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[StorageChargeID] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[PrincipalID] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[ChargeDate] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[BinTypeID] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[ProductGroupID] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[PackageTypeID] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[ChargeTypeID] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[ChargeQty] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[ChargeRate] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[ChargeTotal] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[NumBins] "
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & ", [WMS_StorageChargeSummary].[ChargeByStorageUOMID] "
            ' Each GetSQL_MLField call adds one text column. Its last argument matches a column
            ' name in the template views, and its table arguments match aliases joined below.
            GetSQL_WMS_StorageChargeSummary &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
            GetSQL_WMS_StorageChargeSummary &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "DebtorName")
            GetSQL_WMS_StorageChargeSummary &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_BT", "P_BT_ML", "BinType")
            GetSQL_WMS_StorageChargeSummary &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_PG", "P_PG_ML", "ProductGroup")
            GetSQL_WMS_StorageChargeSummary &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_PK", "P_PK_ML", "PackageType")
            GetSQL_WMS_StorageChargeSummary &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_CT", "P_CT_ML", "ChargeTypeDesc")
            ' A missing or unmatched ChargeByStorageUOMID gives a single space, not NULL, for
            ' StorageUOMCode.
            GetSQL_WMS_StorageChargeSummary &= ", ISNULL( (SELECT [PARAM].CODE FROM [PARAM] where [PARAM].ID = ChargeByStorageUOMID), ' ') AS StorageUOMCode "

            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & " FROM [WMS_StorageChargeSummary] "
            ' Debtor data is reached in two steps: summary to WMS_Principal by PrincipalID, then
            ' to Debtor by the principal's CustomerID. LEFT JOINs keep summary rows whose
            ' principal or debtor is missing.
            GetSQL_WMS_StorageChargeSummary &= " LEFT JOIN WMS_Principal ON WMS_Principal.ID = WMS_StorageChargeSummary.PrincipalID " & vbNewLine
            GetSQL_WMS_StorageChargeSummary &= " LEFT JOIN Debtor ON Debtor.ID = WMS_Principal.CustomerID " & vbNewLine
            GetSQL_WMS_StorageChargeSummary &= " LEFT JOIN Debtor_ML ON (Debtor_ML.DebtorID = Debtor.ID "
            ' The language filter sits inside the ON clause, not in a WHERE. A missing translation
            ' yields NULL text columns instead of dropping the summary row.
            GetSQL_WMS_StorageChargeSummary &= "     AND Debtor_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & vbNewLine
            ' The Param table is joined four times under separate aliases, one each for bin type,
            ' product group, package type and charge type. Each alias is paired with its own
            ' Param_ML join for the current language.
            GetSQL_WMS_StorageChargeSummary &= " LEFT JOIN Param AS P_BT ON P_BT.ID = WMS_StorageChargeSummary.BinTypeID "
            GetSQL_WMS_StorageChargeSummary &= " LEFT JOIN Param_ML AS P_BT_ML ON (P_BT_ML.ParamID = P_BT.ID "
            GetSQL_WMS_StorageChargeSummary &= "     AND P_BT_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") "
            GetSQL_WMS_StorageChargeSummary &= " LEFT JOIN Param AS P_PG ON P_PG.ID = WMS_StorageChargeSummary.ProductGroupID "
            GetSQL_WMS_StorageChargeSummary &= " LEFT JOIN Param_ML AS P_PG_ML ON (P_PG_ML.ParamID = P_PG.ID "
            GetSQL_WMS_StorageChargeSummary &= "     AND P_PG_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") "
            GetSQL_WMS_StorageChargeSummary &= " LEFT JOIN Param AS P_PK ON P_PK.ID = WMS_StorageChargeSummary.PackageTypeID "
            GetSQL_WMS_StorageChargeSummary &= " LEFT JOIN Param_ML AS P_PK_ML ON (P_PK_ML.ParamID = P_PK.ID "
            GetSQL_WMS_StorageChargeSummary &= "     AND P_PK_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") "
            GetSQL_WMS_StorageChargeSummary &= " LEFT JOIN Param AS P_CT ON P_CT.ID = WMS_StorageChargeSummary.ChargeTypeID "
            GetSQL_WMS_StorageChargeSummary &= " LEFT JOIN Param_ML AS P_CT_ML ON (P_CT_ML.ParamID = P_CT.ID "
            GetSQL_WMS_StorageChargeSummary &= "     AND P_CT_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") "
            ' The condition is appended after the last join and before the derived table closes.
            ' Its column names therefore refer to the inner SELECT's tables.
            GetSQL_WMS_StorageChargeSummary = GetSQL_WMS_StorageChargeSummary & sCondition
            GetSQL_WMS_StorageChargeSummary &= " ) AS StorageChargeSummary  " & vbNewLine
            ' Ordering by PrincipalID, then ChargeDate, groups each principal's rows together in
            ' date order.
            GetSQL_WMS_StorageChargeSummary &= " ORDER BY PrincipalID, ChargeDate " & vbNewLine

        Catch ex As Exception
            ' On failure the caller gets a LogCriticalError call instead of a SELECT, so
            ' GetDataView runs that statement rather than a query.
            GetSQL_WMS_StorageChargeSummary = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

#End Region

End Class
