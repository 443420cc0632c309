' Reads and writes rows of the MFG_CostUpdateLine table as cls_MFG_CostUpdateLine objects, and
' saves the cost figures of a cost update onward into product or customer cost records. Reads run
' from the ID overload of GetMFG_CostUpdateLine to the search-clause overload, which builds the
' SELECT text, runs it through dbcConnector.GetDataSet and hands the result to
' Populate_MFG_CostUpdateLine. SaveMFGCostUpdateLines first deletes all lines of a cost update,
' then re-inserts them one by one, and on a commit also writes cost records for flagged lines.
' Each statement goes through ExecTransaction, and saving stops at the first one that returns
' False. Errors go to chlHandler.Err_Handler and are not rethrown.
Option Strict Off
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector

''' <summary>
''' The class holds no fields, so every shared member works only through its arguments and the
''' clsConnectionVars it is given, which supplies the connector, error handler and parameters.
''' </summary>
Public Class clsMFG_CostUpdateLine

#Region "MFG_CostUpdateLine - Functions List"
'--------------------------------
'Populate_MFG_CostUpdateLine
'GetSQL_Insert_MFG_CostUpdateLine
'GetSQL_Update_MFG_CostUpdateLine
'GetSQL_Delete_MFG_CostUpdateLine
'GetSQL_MFG_CostUpdateLine
'GetMFG_CostUpdateLine Overloads
'SaveMFGCostUpdateLines
'UpdateCustomerCost
'--------------------------------
#End Region


#Region "Structure Related Functions"
    '-------------------------------------------------------------------------------
    ' PROCEDURE:		Populate_MFG_CostUpdateLine
    ' DESCRIPTION:		Populates the MFG_CostUpdateLine structure object
    '-------------------------------------------------------------------------------
    Friend Shared Function Populate_MFG_CostUpdateLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_MFG_CostUpdateLine
        Dim rsData As DataRow
        ' The object is created before any read, so the caller always gets an instance back. On an
        ' empty dataset or an error, it keeps whatever values a new cls_MFG_CostUpdateLine starts
        ' with.
        Dim typMFG_CostUpdateLine As New cls_MFG_CostUpdateLine

        Try

            ' DatasetIsEmpty has three outcomes. Only False reads a row, and a True result falls
            ' through with nothing done. Error reports the connector's stored exception instead of
            ' throwing one.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' Only the first table is read. The callers in this class pass no row number,
                    ' so row 0 is used even when the search clause matched several rows. An index
                    ' past the last row throws, and the Catch below handles it.
                    rsData = dtsDataset.Tables(0).Rows(CInt(lRow))
                    'MFG_CostUpdateLine variables

                    typMFG_CostUpdateLine.ID = CLng(rsData("ID"))
                    ' Each conversion throws on a DBNull column. The Catch then leaves the object
                    ' filled only with the columns read before the null one.
                    typMFG_CostUpdateLine.CostUpdateID = CLng(rsData("CostUpdateID"))
                    typMFG_CostUpdateLine.UpdateFlag = CInt(rsData("UpdateFlag"))
                    typMFG_CostUpdateLine.ManualFlag = CInt(rsData("ManualFlag"))
                    typMFG_CostUpdateLine.ProductID = CLng(rsData("ProductID"))
                    ' All six cost columns are read as Double, matching the invariant-culture
                    ' formatting used when they are written back.
                    typMFG_CostUpdateLine.RecommMaterialCost = CDbl(rsData("RecommMaterialCost"))
                    typMFG_CostUpdateLine.RecommLabourCost = CDbl(rsData("RecommLabourCost"))
                    typMFG_CostUpdateLine.RecommOverheadCost = CDbl(rsData("RecommOverheadCost"))
                    typMFG_CostUpdateLine.RecommExternalCost = CDbl(rsData("RecommExternalCost"))
                    typMFG_CostUpdateLine.RecommPackagingCost = CDbl(rsData("RecommPackagingCost"))
                    typMFG_CostUpdateLine.RecommTotalCost = CDbl(rsData("RecommTotalCost"))

                    ' Only the local reference is dropped; the dataset and its rows are left as
                    ' they are.
                    rsData = Nothing
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select


        Catch excError As Exception
            ' The exception is reported but not rethrown, so the caller still receives the object
            ' as filled so far.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typMFG_CostUpdateLine

    End Function

#End Region


#Region "SQL related Functions"
    '-------------------------------------------------------------------------------
    ' PROCEDURE:		GetSQL_Insert_MFG_CostUpdateLine
    ' DESCRIPTION:		Creates the SQL Statement to be Inserted into the MFG_CostUpdateLine Table
    '-------------------------------------------------------------------------------
    Friend Shared Function GetSQL_Insert_MFG_CostUpdateLine(ByVal typMFG_CostUpdateLine As cls_MFG_CostUpdateLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            ' ID is not in the column list, so the new row's ID comes from the table, not from the
            ' object's ID value.
            With typMFG_CostUpdateLine
                sSQL = " INSERT INTO [MFG_CostUpdateLine] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [CostUpdateID] "
                sSQL = sSQL & ", [UpdateFlag] "
                sSQL = sSQL & ", [ManualFlag] "
                sSQL = sSQL & ", [ProductID] "
                sSQL = sSQL & ", [RecommMaterialCost] "
                sSQL = sSQL & ", [RecommLabourCost] "
                sSQL = sSQL & ", [RecommOverheadCost] "
                sSQL = sSQL & ", [RecommExternalCost] "
                sSQL = sSQL & ", [RecommPackagingCost] "
                sSQL = sSQL & ", [RecommTotalCost] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .CostUpdateID
                sSQL = sSQL & ", " & .UpdateFlag
                sSQL = sSQL & ", " & .ManualFlag
                sSQL = sSQL & ", " & .ProductID
                ' Invariant culture makes the decimal separator always a point. For example, 12.5
                ' is written as 12.5, whereas a culture using a comma would give 12,5, which the
                ' SQL would read as two values and break the column count.
                sSQL = sSQL & ", " & .RecommMaterialCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .RecommLabourCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .RecommOverheadCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .RecommExternalCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .RecommPackagingCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .RecommTotalCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & " ) "
            End With

        Catch excError As Exception
            ' On failure the caller gets a call to LogCriticalError naming this method, rather
            ' than a half-built INSERT. Whatever executes the string then runs that call.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    '-------------------------------------------------------------------------------
    ' PROCEDURE:		GetSQL_Update_MFG_CostUpdateLine
    ' DESCRIPTION:		Creates the SQL Statement to be Updated into the MFG_CostUpdateLine Table
    '-------------------------------------------------------------------------------
    Friend Shared Function GetSQL_Update_MFG_CostUpdateLine(ByVal typMFG_CostUpdateLine As cls_MFG_CostUpdateLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typMFG_CostUpdateLine
                ' Every column, including CostUpdateID, is overwritten from the object, and the
                ' row is matched on the object's ID alone. An ID that matches no row updates
                ' nothing.
                sSQL = " UPDATE [MFG_CostUpdateLine] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [CostUpdateID] = " & .CostUpdateID
                sSQL = sSQL & ", [UpdateFlag] = " & .UpdateFlag
                sSQL = sSQL & ", [ManualFlag] = " & .ManualFlag
                sSQL = sSQL & ", [ProductID] = " & .ProductID
                sSQL = sSQL & ", [RecommMaterialCost] = " & .RecommMaterialCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [RecommLabourCost] = " & .RecommLabourCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [RecommOverheadCost] = " & .RecommOverheadCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [RecommExternalCost] = " & .RecommExternalCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [RecommPackagingCost] = " & .RecommPackagingCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [RecommTotalCost] = " & .RecommTotalCost.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Rows are matched on CostUpdateID, not on the line ID, so one call builds a statement that
    ''' removes every line of a cost update.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_MFG_CostUpdateLine(ByVal lCostUpdateID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            ' T-SQL accepts DELETE without FROM, so this reads as DELETE FROM
            ' [MFG_CostUpdateLine].
            sSQL = " DELETE [MFG_CostUpdateLine] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [CostUpdateID] = " & lCostUpdateID

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended directly after the table name with no separator, so it must begin
    ''' with a space, as in " WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Friend Shared Function GetSQL_MFG_CostUpdateLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [CostUpdateID] "
            sSQL = sSQL & ", [UpdateFlag] "
            sSQL = sSQL & ", [ManualFlag] "
            sSQL = sSQL & ", [ProductID] "
            sSQL = sSQL & ", [RecommMaterialCost] "
            sSQL = sSQL & ", [RecommLabourCost] "
            sSQL = sSQL & ", [RecommOverheadCost] "
            sSQL = sSQL & ", [RecommExternalCost] "
            sSQL = sSQL & ", [RecommPackagingCost] "
            sSQL = sSQL & ", [RecommTotalCost] "
            sSQL = sSQL & " FROM [MFG_CostUpdateLine] "
            sSQL = sSQL & sCondition
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region


#Region "MFG_CostUpdateLine - Get Function"
    '-------------------------------------------------------------------------------
    ' PROCEDURE:		GetMFG_CostUpdateLine
    ' DESCRIPTION:		Gets and populates the MFG_CostUpdateLine Information from the MFG_CostUpdateLine Table
    '-------------------------------------------------------------------------------
    Friend Shared Function GetMFG_CostUpdateLine(ByVal lMFG_CostUpdateLineID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_CostUpdateLine

        Dim typMFG_CostUpdateLine As New cls_MFG_CostUpdateLine
        Try

            ' Passing a String selects the search-clause overload. For example, ID 42 becomes "
            ' WHERE [ID] = 42", so at most one row matches on ID.
            typMFG_CostUpdateLine = GetMFG_CostUpdateLine(" WHERE [ID] = " & lMFG_CostUpdateLineID, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typMFG_CostUpdateLine

    End Function

    '-------------------------------------------------------------------------------
    ' PROCEDURE:		GetMFG_CostUpdateLine
    ' DESCRIPTION:		Gets and populates the MFG_CostUpdateLine Information from the MFG_CostUpdateLine Table
    '-------------------------------------------------------------------------------
    Friend Shared Function GetMFG_CostUpdateLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_CostUpdateLine

        Dim typMFG_CostUpdateLine As New cls_MFG_CostUpdateLine
        Dim sSQLString As String
        Dim dsData As DataSet

        Try
            sSQLString = ""

            'create the SQL String to populate the MFG_CostUpdateLine structure
            sSQLString = GetSQL_MFG_CostUpdateLine(typConnection, sSearchClause)

            ' The select text, with the caller's clause appended, is run as given, and the
            ' resulting dataset is passed straight to Populate.
            dsData = typConnection.dbcConnector.GetDataSet(sSQLString)

            ' No row number is passed, so only row 0 of the result is mapped even if the clause
            ' matched more than one row.
            typMFG_CostUpdateLine = Populate_MFG_CostUpdateLine(dsData, typConnection)


        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typMFG_CostUpdateLine

    End Function
#End Region


    ''' <summary>
    ''' Assigning to the function name sets the return value. It starts False so that a failure
    ''' before the first statement returns False. The lines are rewritten in full on every save,
    ''' draft or commit.
    ''' </summary>
    Friend Shared Function SaveMFGCostUpdateLines(ByVal typCostUpdate As cls_MFG_CostUpdate, ByVal bIsCommit As Boolean, ByVal typConnection As clsConnectionVars) As Boolean
        SaveMFGCostUpdateLines = False
        Try
            Dim sSQL As String = ""
            ' Deleting the parent's existing lines first means that saving the same cost update
            ' again replaces its lines rather than adding duplicate rows.
            sSQL = GetSQL_Delete_MFG_CostUpdateLine(typCostUpdate.ID, typConnection)
            SaveMFGCostUpdateLines = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' If the delete fails, no lines are inserted and False is returned.
            If SaveMFGCostUpdateLines = False Then Exit Function
            Dim iCounter As Integer
            ' With an empty array the loop does not run, and the result is the delete's result.
            For iCounter = 0 To typCostUpdate.MFGCostUpdateLines.Length - 1
                Dim typCostUpdateLine As cls_MFG_CostUpdateLine = typCostUpdate.MFGCostUpdateLines(iCounter)
                ' CostUpdateID is set on the array element, which is what the insert below reads.
                ' The inserted row therefore carries the parent's ID whatever the line held
                ' before.
                typCostUpdate.MFGCostUpdateLines(iCounter).CostUpdateID = typCostUpdate.ID
                ' A draft save (bIsCommit False) inserts every line, while a commit inserts only
                ' lines whose UpdateFlag is 1. For example, flags 1, 0, 1 give three rows as a
                ' draft and two on commit.
                If typCostUpdateLine.UpdateFlag = 1 Or bIsCommit = False Then
                    sSQL = GetSQL_Insert_MFG_CostUpdateLine(typCostUpdate.MFGCostUpdateLines(iCounter), typConnection)
                    SaveMFGCostUpdateLines = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If SaveMFGCostUpdateLines = False Then Exit Function
                End If
                ' Cost records are written only for flagged lines on a commit, so a draft save
                ' never changes product or customer costs.
                If typCostUpdateLine.UpdateFlag = 1 And bIsCommit = True Then
                    ' With CustomerCostFlag Yes, the figures go to a customer-specific cost for
                    ' the parent's CustomerID. Otherwise they go to the product's general cost.
                    If typCostUpdate.CustomerCostFlag = YesNoType.Yes Then
                        SaveMFGCostUpdateLines = UpdateCustomerCost(typCostUpdate, iCounter, typConnection)
                    Else
                        Dim typProductCost As New Pricing.cls_ProductCost
                        typProductCost.ProductID = typCostUpdateLine.ProductID
                        typProductCost.EffectiveDate = typCostUpdate.CostDate
                        ' The recommended total becomes the product's cost price, and the five
                        ' component costs are copied one for one. All take effect from the
                        ' parent's CostDate.
                        typProductCost.CostPrice = typCostUpdateLine.RecommTotalCost
                        typProductCost.MaterialCost = typCostUpdateLine.RecommMaterialCost
                        typProductCost.LabourCost = typCostUpdateLine.RecommLabourCost
                        typProductCost.OverheadCost = typCostUpdateLine.RecommOverheadCost
                        typProductCost.ExternalProcCost = typCostUpdateLine.RecommExternalCost
                        typProductCost.PackagingCost = typCostUpdateLine.RecommPackagingCost
                        ' The Pricing module builds the save statement from the product cost, the
                        ' handler and the connection's parameters, and this method only executes
                        ' it.
                        sSQL = Pricing.clsProductCost.GetSQL_SaveProductCost(typProductCost, typConnection.chlHandler, typConnection.prmParameters)
                        SaveMFGCostUpdateLines = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If
                    ' This check covers both branches, so a failed customer or product cost write
                    ' stops the loop before any later line is processed.
                    If SaveMFGCostUpdateLines = False Then Exit Function
                End If
                typCostUpdateLine = Nothing
            Next
        Catch excError As Exception
            ' The exception is reported, and the function returns whatever result was last
            ' assigned before the failure.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds one customer product cost from the line at index iCounter and the parent's CustomerID
    ''' and CostDate, then executes its save statement. It returns the ExecTransaction result, or
    ''' False if an exception is raised before that.
    ''' </summary>
    Private Shared Function UpdateCustomerCost(ByVal typCostUpdate As cls_MFG_CostUpdate, ByVal iCounter As Integer, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateCustomerCost = False
        Try
            Dim typCustomerCost As New Pricing.cls_CustomerProductCost
            Dim sSQL As String = ""
            ' The line is read from the parent's array by index, so iCounter must lie within
            ' MFGCostUpdateLines. An index outside it throws, and the function returns False.
            Dim typCostUpdateLine As cls_MFG_CostUpdateLine = typCostUpdate.MFGCostUpdateLines(iCounter)
            typCustomerCost.ProductID = typCostUpdateLine.ProductID
            typCustomerCost.CustomerID = typCostUpdate.CustomerID
            typCustomerCost.EffectiveDate = typCostUpdate.CostDate
            typCustomerCost.CostPrice = typCostUpdateLine.RecommTotalCost
            typCustomerCost.MaterialCost = typCostUpdateLine.RecommMaterialCost
            typCustomerCost.LabourCost = typCostUpdateLine.RecommLabourCost
            typCustomerCost.OverheadCost = typCostUpdateLine.RecommOverheadCost
            typCustomerCost.ExternalProcCost = typCostUpdateLine.RecommExternalCost
            typCustomerCost.PackagingCost = typCostUpdateLine.RecommPackagingCost
            typCostUpdateLine = Nothing
            ' The SQL comes from the Pricing module, given the same handler and parameters that
            ' the product cost branch of SaveMFGCostUpdateLines uses.
            sSQL = Pricing.clsCustomerProductCost.GetSQL_SaveCustomerProductCost(typCustomerCost, typConnection.chlHandler, typConnection.prmParameters)
            UpdateCustomerCost = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
