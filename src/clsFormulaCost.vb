''' <summary>
''' Reads and writes rows of the FML_FormulaCost table by building SQL text from a
''' cls_FML_FormulaCost's fields and running it through the connector held in clsConnectionVars.
''' GetSQL_FML_FormulaCost builds the shared SELECT that GetFML_FormulaCost and GetFormulaCosts run,
''' and Populate_FML_FormulaCost turns one row of the result into an object. SaveFormulaCosts
''' replaces a formula's costs in two steps: it deletes every row for the formula's ID, then inserts
''' each item of its FormulaCosts list, each statement in its own ExecTransaction call. Errors go to
''' chlHandler.Err_Handler instead of being thrown, so callers get empty objects, Nothing or False.
''' </summary>
Public Class clsFormulaCost

    ''' <summary>
    ''' Copies row iRow of the view into a new object. If the view or its table is missing, the
    ''' connector's last error is reported. If iRow is past the end, for example iRow 3 with Count
    ''' 3, an object with all-zero fields is returned rather than Nothing.
    ''' </summary>
    Public Shared Function Populate_FML_FormulaCost(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_FML_FormulaCost

        Dim retData As New cls_FML_FormulaCost

        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf iRow < dtvLines.Count Then

                With retData
                    Dim dRow As DataRowView = dtvLines.Item(iRow)

                    ' A DBNull cell cannot be converted to a numeric field, so it throws into the
                    ' Catch, and the fields already assigned keep their values in the returned
                    ' object.
                    .ID = dRow("ID")
                    .FormulaID = dRow("FormulaID")
                    .CostID = dRow("CostID")
                    .CostValue = dRow("CostValue")
                    .ParentProductID = dRow("ParentProductID")

                    dRow = Nothing
                End With

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return retData
        
    End Function

    ''' <summary>
    ''' Overwrites the row matching the object's ID. It returns False, after reporting, if building
    ''' the SQL throws or if ExecSQL fails.
    ''' </summary>
    Public Shared Function UpdateFML_FormulaCost(ByVal typFML_FormulaCost As cls_FML_FormulaCost _
                                                 , ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnResult As Boolean = False

        Try

            Dim sSQL As String = ""
            ' Get the SQL.
            sSQL = GetSQL_Update_FML_FormulaCost(typFML_FormulaCost, typConnection)
            ' Execute it.
            blnResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not blnResult Then _
            typConnection.chlHandler.Err_Handler _
            (Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Adds the object as a new row, with the same reporting and False result on failure as the
    ''' update.
    ''' </summary>
    Public Shared Function InsertFML_FormulaCost(ByVal typFML_FormulaCost As cls_FML_FormulaCost _
                                                 , ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnResult As Boolean = False

        Try

            Dim sSQL As String = ""
            ' Get the SQL.
            sSQL = GetSQL_Insert_FML_FormulaCost(typFML_FormulaCost, typConnection)
            ' Execute it.
            blnResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not blnResult Then _
            typConnection.chlHandler.Err_Handler _
            (Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' ID is not in the column list, so the object's ID is ignored. Values are joined as plain
    ''' text, so FormulaID 5, CostID 2, CostValue 1.5 and ParentProductID 0 give VALUES ( 5, 2, 1.5,
    ''' 0 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_FormulaCost(ByVal typFML_FormulaCost As cls_FML_FormulaCost _
                                                       , ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try

            With typFML_FormulaCost

                strSQL = " INSERT INTO [FML_FormulaCost] "
                strSQL += " ( "

                strSQL += "  [FormulaID] "
                strSQL += ", [CostID] "
                strSQL += ", [CostValue] "
                strSQL += ", [ParentProductID] "

                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "

                strSQL &= "  " & .FormulaID
                strSQL &= ", " & .CostID
                strSQL &= ", " & .CostValue
                strSQL &= ", " & .ParentProductID
                strSQL += " ) "

            End With

        Catch ex As Exception
            ' Callers that run the returned text execute this LogCriticalError call instead of the
            ' intended statement.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' All four data columns are overwritten, and the row is picked by ID alone, so ID 7 ends with
    ''' WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_FormulaCost(ByVal typFML_FormulaCost As cls_FML_FormulaCost _
                                                       , ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typFML_FormulaCost

                strSQL = " UPDATE [FML_FormulaCost] "
                strSQL += " SET "

                strSQL &= "  [FormulaID] = " & .FormulaID
                strSQL &= ", [CostID] = " & .CostID
                strSQL &= ", [CostValue] = " & .CostValue
                strSQL &= ", [ParentProductID] = " & .ParentProductID
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL &= .ID

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Removes every cost row of one formula, not a single row. SaveFormulaCosts relies on this
    ''' before it reinserts the list.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_FormulaCost(ByVal lFormulaID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

                strSQL = " DELETE [FML_FormulaCost] "
                strSQL &= " WHERE [FormulaID] = " & lFormulaID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' sCondition is appended as-is after the joins, so it must carry its own leading space and
    ''' keyword, as in " WHERE FormulaID = 5". The LEFT JOINs keep cost rows that have no matching
    ''' Param or Param_ML row, with nulls in those columns.
    ''' </summary>
    Public Shared Function GetSQL_FML_FormulaCost(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "  [FML_FormulaCost].[ID] "
            strSQL &= ", [FML_FormulaCost].[FormulaID] "
            strSQL &= ", [FML_FormulaCost].[CostID] "
            strSQL &= ", [FML_FormulaCost].[CostValue] "
            strSQL &= ", [FML_FormulaCost].[ParentProductID] "

            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_Cost", "P_Cost_ML", "CostCode")
            strSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Description", "P_Cost", "P_Cost_ML", "CostDesc")

            strSQL &= ", P_Cost.FlagField1 AS IsFreight "

            strSQL &= " FROM [FML_FormulaCost] "
            strSQL &= " LEFT JOIN Param AS P_Cost ON P_Cost.ID = FML_FormulaCost.CostID "
            ' Only the translation for the current language is joined, so each cost row matches at
            ' most the Param_ML rows for that one language.
            strSQL &= " LEFT JOIN Param_ML AS P_Cost_ML ON P_Cost_ML.ParamID = P_Cost.ID AND P_Cost_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID

            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Only the first row of the result is used. When nothing matches, an object with all-zero
    ''' fields is returned.
    ''' </summary>
    Public Shared Function GetFML_FormulaCost(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_FormulaCost

        Dim retData As New cls_FML_FormulaCost

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_FML_FormulaCost(typConnection, sSearchClause)
            retData = Populate_FML_FormulaCost(typConnection.dbcConnector.GetDataView(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return retData

    End Function

    ''' <summary>
    ''' Returns every cost row of the formula as a view, or Nothing if the query or the view fails.
    ''' </summary>
    Public Shared Function GetFormulaCosts(ByVal lFormulaID As Long, typConnection As clsConnectionVars) As DataView

        Dim dtvFormulaCosts As DataView = Nothing

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_FML_FormulaCost(typConnection, " WHERE FormulaID = " & lFormulaID)
            dtvFormulaCosts = typConnection.dbcConnector.GetDataView(strSQL)

            If dtvFormulaCosts Is Nothing OrElse dtvFormulaCosts.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the error after reporting it, so a later read of GetErrorException does
                ' not report the same error again.
                typConnection.dbcConnector.ClearErrorException()
            Else
                gcmlFunction.SetDefault(dtvFormulaCosts.Table.DataSet, "")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtvFormulaCosts

    End Function

    ''' <summary>
    ''' Rows are added to whatever FormulaCosts already holds, so the list is expected to be empty
    ''' beforehand. A failed query leaves the list unchanged.
    ''' </summary>
    Public Shared Sub PopulateFormulaCosts(typFormula As cls_FML_Formula, typConnection As clsConnectionVars)

        Try
            Dim dtvFormulaCosts As DataView = GetFormulaCosts(typFormula.ID, typConnection)

            If Not (dtvFormulaCosts Is Nothing OrElse dtvFormulaCosts.Table Is Nothing) Then

                For iCount As Integer = 0 To dtvFormulaCosts.Count - 1

                    typFormula.FormulaCosts.Add(Populate_FML_FormulaCost(dtvFormulaCosts, typConnection, iCount))

                Next

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' If the delete fails, nothing is inserted and the result is False. With an empty FormulaCosts
    ''' list, the result is just the delete's outcome, so the formula ends with no cost rows.
    ''' </summary>
    Public Shared Function SaveFormulaCosts(ByVal typFormula As cls_FML_Formula, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try
            Dim sSQL As String = GetSQL_Delete_FML_FormulaCost(typFormula.ID, typConnection)

            blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnResult Then
                For iCount As Integer = 0 To typFormula.FormulaCosts.Count - 1

                    ' Stamps each item with the formula's ID, so the inserted rows belong to this
                    ' formula even if the items carried another FormulaID.
                    typFormula.FormulaCosts.Item(iCount).FormulaID = typFormula.ID
                    sSQL = GetSQL_Insert_FML_FormulaCost(typFormula.FormulaCosts.Item(iCount), typConnection)
                    blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)

                    ' The first failed insert stops the loop and False is returned. Later items
                    ' are not inserted.
                    If Not blnResult Then Exit For

                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult

    End Function

End Class
