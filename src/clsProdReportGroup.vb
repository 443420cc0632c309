' Reads and writes the ProdReportGroup table, whose rows pair a GroupID with a ProductID, by
' building SQL text and running it through the connector held in clsConnectionVars. The GetSQL_
' builders only compose strings, and the other methods pass that text to ExecSQL, ExecTransaction
' or GetDataSet. Failures go to the shared Err_Handler instead of being thrown, and most methods
' then return False, Nothing or a default object. GetProductGroups gives a grid a view of one
' product's rows, PopulateReportingGroups turns the edited grid back into the product's
' ReportingGroups array, and SaveProductGroups replaces that product's rows with the array's
' entries.
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsProdReportGroup
	
	''' <summary>
	''' Maps the row at lRow of the first table onto a new object, and lRow defaults to 0. An index
	''' beyond the row count, or a DBNull value that CLng cannot convert, raises an exception that
	''' the Catch reports; fields assigned before the failure keep their values.
	''' </summary>
	Public Shared Function Populate_ProdReportGroup(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_ProdReportGroup
           Dim rowPopulatingDataRow As DataRow
           Dim typProdReportGroup = New cls_ProdReportGroup
		
           Try
               ' The True result has no case, so an empty dataset returns the new object with only
               ' the values its constructor gives it.
               Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                   Case TrueFalseErrorType.Error
                       typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                   Case TrueFalseErrorType.False
                       rowPopulatingDataRow = dtsDataset.Tables(0).Rows(CInt(lRow))

                       typProdReportGroup.ID = CLng(rowPopulatingDataRow("ID"))
                       typProdReportGroup.GroupID = CLng(rowPopulatingDataRow("GroupID"))
                       typProdReportGroup.ProductID = CLng(rowPopulatingDataRow("ProductID"))

                       rowPopulatingDataRow = Nothing
               End Select

           Catch err__Renamed As System.Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err__Renamed, MsgBoxStyle.Critical)
           End Try
		
           Return typProdReportGroup
	End Function
	
	''' <summary>
	''' A False result from ExecSQL calls RollbackTransaction on the connector before reporting.
	''' InsertProdReportGroup and DeleteProdReportGroup do not roll back.
	''' </summary>
	Public Shared Function UpdateProdReportGroup(ByVal typProdReportGroup As cls_ProdReportGroup, ByVal typConnection As clsConnectionVars) As Boolean
           Dim bResult As Boolean = False
		
           Try
               Dim sSQL As String = ""

               sSQL = GetSQL_Update_ProdReportGroup(typProdReportGroup, typConnection)

               bResult = typConnection.dbcConnector.ExecSQL(sSQL)

               If (bResult = False) Then
                   typConnection.dbcConnector.RollbackTransaction()
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
               End If

           Catch err__Renamed As System.Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err__Renamed, MsgBoxStyle.Critical)
           End Try
		
           Return bResult
	End Function
	
	''' <summary>
	''' Returns True only when ExecSQL succeeds. Both a False result and an exception are reported
	''' and give False. ID is not part of the insert, and the object's ID is not updated afterwards.
	''' </summary>
	Public Shared Function InsertProdReportGroup(ByVal typProdReportGroup As cls_ProdReportGroup, ByVal typConnection As clsConnectionVars) As Boolean
           Dim bResult As Boolean = False
		
           Try
               Dim sSQL As String = ""

               sSQL = GetSQL_Insert_ProdReportGroup(typProdReportGroup, typConnection)

               If typConnection.dbcConnector.ExecSQL(sSQL) Then
                   bResult = True
               Else
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
               End If

           Catch err__Renamed As System.Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err__Renamed, MsgBoxStyle.Critical)
           End Try
		
           Return bResult
	End Function
	
	''' <summary>
	''' Values are appended unquoted, as numbers. With GroupID 5 and ProductID 12, the VALUES part
	''' reads "(  5, 12 )".
	''' </summary>
	Public Shared Function GetSQL_Insert_ProdReportGroup(ByVal typProdReportGroup As cls_ProdReportGroup, ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String = ""
		
           Try
               With typProdReportGroup
                   sSQL = " INSERT INTO [ProdReportGroup] "
                   sSQL = sSQL & " ( "
                   sSQL = sSQL & "  [GroupID] "
                   sSQL = sSQL & ", [ProductID] "
                   sSQL = sSQL & " ) "
                   sSQL = sSQL & " VALUES "
                   sSQL = sSQL & " ( "
                   sSQL = sSQL & "  " & .GroupID
                   sSQL = sSQL & ", " & .ProductID
                   sSQL = sSQL & " ) "
               End With

           Catch e As Exception
               ' On failure the returned text becomes an EXEC of LogCriticalError naming this
               ' method. A caller that runs the result still runs a statement rather than an empty
               ' string. The other builders below do the same.
               sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
           End Try
		
           Return sSQL
	End Function
	
	''' <summary>
	''' Overwrites both data columns of the row matched by the object's ID. With ID 7, GroupID 5 and
	''' ProductID 12 the text ends "[GroupID] = 5, [ProductID] = 12 WHERE [ID] = 7".
	''' </summary>
	Public Shared Function GetSQL_Update_ProdReportGroup(ByVal typProdReportGroup As cls_ProdReportGroup, ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String = ""
		
           Try
               With typProdReportGroup
                   sSQL = " UPDATE [ProdReportGroup] "
                   sSQL = sSQL & " SET "
                   sSQL = sSQL & "  [GroupID] = " & .GroupID
                   sSQL = sSQL & ", [ProductID] = " & .ProductID
                   sSQL = sSQL & " WHERE "
                   sSQL = sSQL & " [ID] "
                   sSQL = sSQL & " = "
                   sSQL = sSQL & .ID
               End With

           Catch e As Exception
               sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
           End Try
		
           Return sSQL
	End Function
	
	''' <summary>
	''' Matches on ProductID rather than on the row ID, so it removes every row of one product.
	''' SaveProductGroups relies on this to clear a product before reinserting its groups.
	''' </summary>
	Public Shared Function GetSQL_Delete_ProdReportGroup(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As String
           Dim sSQL As String = ""
		
           Try

               sSQL = " DELETE [ProdReportGroup] "
               sSQL = sSQL & " WHERE "
               sSQL = sSQL & " [ProductID] = " & lProductID

           Catch e As Exception
               sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
           End Try
		
           Return sSQL
	End Function
	
	''' <summary>
	''' sCondition is appended straight after the joins with no keyword or separator. Callers must
	''' therefore pass the whole clause, as GetProductGroups does with "WHERE ProductID = ...".
	''' GroupCode and GroupDesc come from the Param table through GetSQL_MLField. The LEFT JOINs
	''' keep rows whose group or translation is missing.
	''' </summary>
	Public Shared Function GetSQL_ProdReportGroup(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
           Dim sSQL As String = ""
		
           Try

               sSQL = " SELECT "
               sSQL = sSQL & "  [ProdReportGroup].[ID] "
               sSQL = sSQL & ", [ProdReportGroup].[GroupID] "
               sSQL = sSQL & ", [ProdReportGroup].[ProductID] "

               sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Group", "P_Group_ML", "GroupCode")
               sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Group", "P_Group_ML", "GroupDesc")

               sSQL = sSQL & " FROM [ProdReportGroup] "
               sSQL = sSQL & " LEFT JOIN Param AS P_Group ON P_Group.ID = ProdReportGroup.GroupID "
               sSQL = sSQL & " LEFT JOIN Param_ML AS P_Group_ML ON (P_Group_ML.ParamID = P_Group.ID "
               ' The language ID is read when the text is built, so the text is fixed to the
               ' language that is current at that moment.
               sSQL = sSQL & " AND P_Group_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"


               sSQL = sSQL & sCondition
			
           Catch e As Exception
               ' Same fallback as the other builders: the LogCriticalError call replaces the
               ' select.
               sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, e, MsgBoxStyle.Critical)
           End Try
		
           Return sSQL
	End Function
	
	''' <summary>
	''' Deletes a single row by its ID and returns ExecSQL's result as is. Unlike the update, a
	''' False result here is not reported.
	''' </summary>
	Public Shared Function DeleteProdReportGroup(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As Boolean
		
           Dim sSQL As String = ""
           Dim bResult As Boolean
		
           Try
			
               sSQL = " DELETE FROM [ProdReportGroup] "
               sSQL = sSQL & " WHERE ID = " & lID
			
               bResult = typConnection.dbcConnector.ExecSQL(sSQL)

           Catch err__Renamed As System.Exception
			
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err__Renamed, MsgBoxStyle.Critical)
               bResult = False
			
           End Try
		
           Return bResult
		
	End Function
	
	''' <summary>
	''' Runs the select with the caller's clause and maps only the first returned row. When nothing
	''' matches, the result is the default object that Populate_ProdReportGroup returns, not
	''' Nothing.
	''' </summary>
	Public Shared Function GetProdReportGroup(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ProdReportGroup
		
           Dim typProdReportGroup As New cls_ProdReportGroup
		
           Try
               Dim sSQL As String = ""
			
               sSQL = GetSQL_ProdReportGroup(typConnection, sSearchClause)
			
               typProdReportGroup = Populate_ProdReportGroup(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
			
           Catch err__Renamed As System.Exception
			
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, err__Renamed, MsgBoxStyle.Critical)
			
           End Try
		
           Return typProdReportGroup
		
	End Function

       ''' <summary>
       ''' The delete must run before the inserts. If it fails, False is returned and nothing is
       ''' inserted. A Nothing or empty ReportingGroups returns True after the delete, so an empty
       ''' array removes all of the product's rows. The loop stops at the first failed insert and
       ''' returns False, and this method does not undo the delete or the inserts already made.
       ''' </summary>
       Public Shared Function SaveProductGroups(ByVal typProduct As cls_Product, ByVal typConnection As clsConnectionVars) As Boolean

           Try
               Dim bResult As Boolean
               Dim sSQL As String = ""

               sSQL = GetSQL_Delete_ProdReportGroup(typProduct.ID, typConnection)
               bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
               If Not bResult Then
                   Return False
               End If

               If typProduct.ReportingGroups Is Nothing Then
                   Return True
               ElseIf typProduct.ReportingGroups.Length = 0 Then
                   Return True
               End If

               For i As Integer = 0 To typProduct.ReportingGroups.Length - 1
                   ' Each entry's ProductID is overwritten with the product's ID, so grid-built
                   ' entries need not carry it. This also changes the caller's objects.
                   typProduct.ReportingGroups(i).ProductID = typProduct.ID
                   sSQL = GetSQL_Insert_ProdReportGroup(typProduct.ReportingGroups(i), typConnection)
                   bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                   If Not bResult Then Exit For
               Next i

               Return bResult

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
               Return False
           End Try

       End Function

       ''' <summary>
       ''' Only the Error state is rejected, so a product with no rows still gets an empty view. An
       ''' error or an exception returns Nothing.
       ''' </summary>
       Public Shared Function GetProductGroups(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As DataView
           Try

               Dim dtsGroups As DataSet
               Dim dtvGroups As DataView = Nothing
               Dim sSQL As String = ""

               sSQL = GetSQL_ProdReportGroup(typConnection, "WHERE ProductID = " & lProductID)
               dtsGroups = typConnection.dbcConnector.GetDataSet(sSQL)

               If typConnection.dbcConnector.DatasetIsEmpty(dtsGroups) = TrueFalseErrorType.Error Then
                   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
               Else
                   gcmlFunction.SetDefault(dtsGroups, "")
                   dtvGroups = New DataView(dtsGroups.Tables(0))
               End If

               Return dtvGroups

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
           End Try

           Return Nothing
       End Function

       ''' <summary>
       ''' Rebuilds typProduct.ReportingGroups from the grid's bound data. The grid's DataSource
       ''' must be a DataView; otherwise CType throws and the method returns False. The GroupCode
       ''' column's header text becomes the argument of the invalid-entry message.
       ''' </summary>
       Public Shared Function PopulateReportingGroups(ByVal grdReportGroup As ICSGrid.StdGrid, ByVal typProduct As cls_Product, ByVal typConnection As clsConnectionVars) As Boolean

           Try

               Dim i As Integer, index As Integer
               Dim dtsGroups As DataSet
               Dim strMsg As String = ""

               With grdReportGroup
                   strMsg = .TableStyles(0).GridColumnStyles(.ColIndex("GroupCode")).HeaderText
               End With

               ' ReDim to -1 makes a zero-length array rather than Nothing, so the Length read
               ' below starts at 0.
               ReDim typProduct.ReportingGroups(-1)

               dtsGroups = CType(grdReportGroup.DataSource, DataView).Table.DataSet
               gcmlFunction.MakeDefault(dtsGroups, "")

               If typConnection.dbcConnector.DatasetIsEmpty(dtsGroups) = TrueFalseErrorType.Error Then Return False

               For i = 0 To dtsGroups.Tables(0).Rows.Count - 1
                   Dim drwGroup As DataRow = dtsGroups.Tables(0).Rows(i)
                   ' Deleted rows are skipped because their items cannot be read in the current
                   ' version.
                   If drwGroup.RowState = DataRowState.Deleted Then Continue For
                   ' A row with a code but GroupID 0 holds a code that never resolved to a group.
                   ' The user is warned, the grid is focused and False is returned, and
                   ' ReportingGroups keeps only the rows gathered before it.
                   If (drwGroup.Item("GroupCode").ToString <> "") And (drwGroup.Item("GroupID") = 0) Then
                       typConnection.chlHandler.MLMsg_Handler("stdInvalid", MsgBoxStyle.Exclamation, strMsg)
                       grdReportGroup.Focus()
                       Return False
                   End If

                   ' Rows with no code and GroupID 0 are passed over silently. Each valid row
                   ' grows the array by one, so three valid rows take Length from 0 to 1, 2 and 3.
                   ' Row index i is passed to Populate_ProdReportGroup, which reads the same row
                   ' of the same table.
                   If drwGroup.Item("GroupID") > 0 Then
                       index = typProduct.ReportingGroups.Length
                       ReDim Preserve typProduct.ReportingGroups(index)
                       typProduct.ReportingGroups(index) = Populate_ProdReportGroup(dtsGroups, typConnection, i)
                   End If

                   drwGroup = Nothing
               Next

               Return True

           Catch ex As Exception
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
               Return False
           End Try

       End Function

End Class
