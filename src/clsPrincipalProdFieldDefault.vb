''' <summary>
''' Moves rows of the WMS_PrincipalProdFieldDefault table into and out of
''' cls_WMS_PrincipalProdFieldDefault objects. The GetSQL_ functions build INSERT, UPDATE, DELETE
''' and SELECT text by joining field values into the string. The Insert and Update wrappers each run
''' one statement inside their own transaction. SavePrincipalProductDefaults sends several
''' statements through the shared connector but never begins, commits or rolls back a transaction
''' itself. LoadProductDefaults runs the SELECT for one principal and converts each row with
''' Populate_WMS_PrincipalProdFieldDefault. Each function catches exceptions and reports them
''' through typConnection.chlHandler.Err_Handler instead of rethrowing.
''' </summary>
Public Class clsPrincipalProdFieldDefault
    ''' <summary>
    ''' Builds one object from row iRow of the view, so callers loop iRow from 0 to Count - 1. If
    ''' the view or its table is Nothing, or iRow is not below Count, the caller gets a new object
    ''' with every field left at zero. For example, with Count 3 and iRow 3, nothing is filled and
    ''' ID stays 0.
    ''' </summary>
    Public Shared Function Populate_WMS_PrincipalProdFieldDefault(ByVal dtvLines As DataView, ByVal iRow As Integer, ByVal typConnection As clsConnectionVars) As cls_WMS_PrincipalProdFieldDefault
        Dim typWMS_PrincipalProdFieldDefault As New cls_WMS_PrincipalProdFieldDefault
        Try
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                ' A missing view is reported with the connector's stored error exception, not with
                ' a new exception.
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                If dtvLines.Count > iRow Then
                    With dtvLines.Item(iRow)
                        typWMS_PrincipalProdFieldDefault.ID = .Item("ID")
                        typWMS_PrincipalProdFieldDefault.PrincipalID = .Item("PrincipalID")
                        typWMS_PrincipalProdFieldDefault.FieldID = .Item("FieldID")
                        typWMS_PrincipalProdFieldDefault.ValueID = .Item("ValueID")
                        ' FieldEnum is read only when the column exists, so views from other
                        ' queries can still fill the four table fields.
                        If dtvLines.Table.Columns.Contains("FieldEnum") Then
                            typWMS_PrincipalProdFieldDefault._FieldEnum = .Item("FieldEnum")
                        End If

                    End With
                End If
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_PrincipalProdFieldDefault
    End Function

    ''' <summary>
    ''' Returns True only when the UPDATE runs and its commit both report success; otherwise the
    ''' transaction is rolled back and the connector's error is reported.
    ''' </summary>
    Public Shared Function UpdateWMS_PrincipalProdFieldDefault(ByVal typWMS_PrincipalProdFieldDefault As cls_WMS_PrincipalProdFieldDefault, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bFail As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The transaction is opened here, so the matching commit or rollback below must stay
            ' in this function.
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_WMS_PrincipalProdFieldDefault(typWMS_PrincipalProdFieldDefault, typConnection)

            bFail = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' ExecTransaction returning True is the only path that reaches the commit, and the
            ' commit's result then becomes the return value.
            If bFail Then
                bFail = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bFail Then
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, CType(typConnection, clsConnectionVars).dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bFail
    End Function

    ''' <summary>
    ''' Works the same way as the update wrapper but runs the INSERT, returning True only after a
    ''' successful execution and commit.
    ''' </summary>
    Public Shared Function InsertWMS_PrincipalProdFieldDefault(ByVal typWMS_PrincipalProdFieldDefault As cls_WMS_PrincipalProdFieldDefault, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bFail As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_WMS_PrincipalProdFieldDefault(typWMS_PrincipalProdFieldDefault, typConnection)

            bFail = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bFail Then
                bFail = typConnection.dbcConnector.CommitTransaction
            End If
            If Not bFail Then
                typConnection.dbcConnector.RollbackTransaction()
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, CType(typConnection, clsConnectionVars).dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error after reporting it, so a later failure check
                ' does not pick up this one.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bFail
    End Function

    ''' <summary>
    ''' Leaves ID out of the column list, so this statement never sets ID. For example, PrincipalID
    ''' 5, FieldID 7 and ValueID 9 give INSERT INTO [WMS_PrincipalProdFieldDefault] ( [PrincipalID],
    ''' [FieldID], [ValueID] ) VALUES ( 5, 7, 9 ). The numbers are written straight into the text,
    ''' and on an exception the function returns an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_PrincipalProdFieldDefault(ByVal typWMS_PrincipalProdFieldDefault As cls_WMS_PrincipalProdFieldDefault, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_WMS_PrincipalProdFieldDefault = ""
        Try
            With typWMS_PrincipalProdFieldDefault
                GetSQL_Insert_WMS_PrincipalProdFieldDefault = " INSERT INTO [WMS_PrincipalProdFieldDefault] "
                GetSQL_Insert_WMS_PrincipalProdFieldDefault = GetSQL_Insert_WMS_PrincipalProdFieldDefault & " ( "
                GetSQL_Insert_WMS_PrincipalProdFieldDefault = GetSQL_Insert_WMS_PrincipalProdFieldDefault & "  [PrincipalID] "
                GetSQL_Insert_WMS_PrincipalProdFieldDefault = GetSQL_Insert_WMS_PrincipalProdFieldDefault & ", [FieldID] "
                GetSQL_Insert_WMS_PrincipalProdFieldDefault = GetSQL_Insert_WMS_PrincipalProdFieldDefault & ", [ValueID] "

                GetSQL_Insert_WMS_PrincipalProdFieldDefault = GetSQL_Insert_WMS_PrincipalProdFieldDefault & " ) "
                GetSQL_Insert_WMS_PrincipalProdFieldDefault = GetSQL_Insert_WMS_PrincipalProdFieldDefault & " VALUES "
                GetSQL_Insert_WMS_PrincipalProdFieldDefault = GetSQL_Insert_WMS_PrincipalProdFieldDefault & " ( "
                GetSQL_Insert_WMS_PrincipalProdFieldDefault = GetSQL_Insert_WMS_PrincipalProdFieldDefault & "  " & .PrincipalID
                GetSQL_Insert_WMS_PrincipalProdFieldDefault = GetSQL_Insert_WMS_PrincipalProdFieldDefault & ", " & .FieldID
                GetSQL_Insert_WMS_PrincipalProdFieldDefault = GetSQL_Insert_WMS_PrincipalProdFieldDefault & ", " & .ValueID
                GetSQL_Insert_WMS_PrincipalProdFieldDefault = GetSQL_Insert_WMS_PrincipalProdFieldDefault & " ) "
            End With
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_WMS_PrincipalProdFieldDefault = ""
        End Try
    End Function

    ''' <summary>
    ''' Overwrites all three value columns of the single row whose ID matches. For example, ID 12
    ''' ends the text with WHERE [ID] = 12. On an exception the function returns an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PrincipalProdFieldDefault(ByVal typWMS_PrincipalProdFieldDefault As cls_WMS_PrincipalProdFieldDefault, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_WMS_PrincipalProdFieldDefault = ""
        Try
            With typWMS_PrincipalProdFieldDefault
                GetSQL_Update_WMS_PrincipalProdFieldDefault = " UPDATE [WMS_PrincipalProdFieldDefault] "
                GetSQL_Update_WMS_PrincipalProdFieldDefault = GetSQL_Update_WMS_PrincipalProdFieldDefault & " SET "
                GetSQL_Update_WMS_PrincipalProdFieldDefault = GetSQL_Update_WMS_PrincipalProdFieldDefault & "  [PrincipalID] = " & .PrincipalID
                GetSQL_Update_WMS_PrincipalProdFieldDefault = GetSQL_Update_WMS_PrincipalProdFieldDefault & ", [FieldID] = " & .FieldID
                GetSQL_Update_WMS_PrincipalProdFieldDefault = GetSQL_Update_WMS_PrincipalProdFieldDefault & ", [ValueID] = " & .ValueID
                GetSQL_Update_WMS_PrincipalProdFieldDefault = GetSQL_Update_WMS_PrincipalProdFieldDefault & " WHERE "
                GetSQL_Update_WMS_PrincipalProdFieldDefault = GetSQL_Update_WMS_PrincipalProdFieldDefault & " [ID] "
                GetSQL_Update_WMS_PrincipalProdFieldDefault = GetSQL_Update_WMS_PrincipalProdFieldDefault & " = "
                GetSQL_Update_WMS_PrincipalProdFieldDefault = GetSQL_Update_WMS_PrincipalProdFieldDefault & .ID
            End With
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_WMS_PrincipalProdFieldDefault = ""
        End Try
    End Function

    ''' <summary>
    ''' Deletes exactly one row, chosen by the object's ID. On an exception the function returns an
    ''' empty string.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PrincipalProdFieldDefault(ByVal typWMS_PrincipalProdFieldDefault As cls_WMS_PrincipalProdFieldDefault, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_WMS_PrincipalProdFieldDefault = ""
        Try
            GetSQL_Delete_WMS_PrincipalProdFieldDefault = " DELETE [WMS_PrincipalProdFieldDefault] "
            GetSQL_Delete_WMS_PrincipalProdFieldDefault = GetSQL_Delete_WMS_PrincipalProdFieldDefault & " WHERE "
            GetSQL_Delete_WMS_PrincipalProdFieldDefault = GetSQL_Delete_WMS_PrincipalProdFieldDefault & " [ID] = " & typWMS_PrincipalProdFieldDefault.ID
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_WMS_PrincipalProdFieldDefault = ""
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended right after the join, whose text ends in a space, so it must start
    ''' with a clause such as WHERE.
    ''' </summary>
    Public Shared Function GetSQL_WMS_PrincipalProdFieldDefault(ByVal typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_WMS_PrincipalProdFieldDefault = ""
        Try
            GetSQL_WMS_PrincipalProdFieldDefault = " SELECT "
            GetSQL_WMS_PrincipalProdFieldDefault = GetSQL_WMS_PrincipalProdFieldDefault & "  [WMS_PrincipalProdFieldDefault].[ID] "
            GetSQL_WMS_PrincipalProdFieldDefault = GetSQL_WMS_PrincipalProdFieldDefault & ", [WMS_PrincipalProdFieldDefault].[PrincipalID] "
            GetSQL_WMS_PrincipalProdFieldDefault = GetSQL_WMS_PrincipalProdFieldDefault & ", [WMS_PrincipalProdFieldDefault].[FieldID] "
            GetSQL_WMS_PrincipalProdFieldDefault = GetSQL_WMS_PrincipalProdFieldDefault & ", [WMS_PrincipalProdFieldDefault].[ValueID] "
            ' FieldEnum comes from NumField1 of the Param row whose ID equals FieldID, and
            ' Populate reads this value into _FieldEnum.
            GetSQL_WMS_PrincipalProdFieldDefault = GetSQL_WMS_PrincipalProdFieldDefault & ", P_ProductField.NumField1 AS FieldEnum"
            GetSQL_WMS_PrincipalProdFieldDefault = GetSQL_WMS_PrincipalProdFieldDefault & " FROM [WMS_PrincipalProdFieldDefault] "
            ' A LEFT JOIN keeps every default row, even one whose FieldID has no matching Param
            ' row.
            GetSQL_WMS_PrincipalProdFieldDefault = GetSQL_WMS_PrincipalProdFieldDefault & " LEFT JOIN Param AS P_ProductField ON P_ProductField.ID = WMS_PrincipalProdFieldDefault.FieldID "
            GetSQL_WMS_PrincipalProdFieldDefault = GetSQL_WMS_PrincipalProdFieldDefault & sCondition
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_WMS_PrincipalProdFieldDefault = ""
        End Try
    End Function

    ''' <summary>
    ''' Writes the principal's ProductDefaultValues through ExecTransaction without opening or
    ''' closing a transaction here. It returns the result of the last statement run, or False after
    ''' an exception.
    ''' </summary>
    Public Shared Function SavePrincipalProductDefaults(typPrincipal As cls_WMS_Principal, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSql As String = ""
            Dim bOK As Boolean

            ' An empty list deletes every stored default for this principal.
            If typPrincipal.ProductDefaultValues.Count = 0 Then
                sSql = "DELETE FROM WMS_PrincipalProdFieldDefault WHERE PrincipalID = " & typPrincipal.ID
                bOK = typConnection.dbcConnector.ExecTransaction(sSql)
            Else
                For Each fDefault As cls_WMS_PrincipalProdFieldDefault In typPrincipal.ProductDefaultValues
                    ' Each item is tied to this principal before its SQL is built, so the
                    ' statement always carries the principal's current ID.
                    fDefault.PrincipalID = typPrincipal.ID
                    ' ID above zero means the row already exists, so it is updated. An ID of 0,
                    ' such as on an object Populate returned unfilled, produces an insert.
                    If fDefault.ID > 0 Then 'Update
                        sSql = GetSQL_Update_WMS_PrincipalProdFieldDefault(fDefault, typConnection)
                    Else 'Insert
                        sSql = GetSQL_Insert_WMS_PrincipalProdFieldDefault(fDefault, typConnection)
                    End If
                    bOK = typConnection.dbcConnector.ExecTransaction(sSql)
                    ' Stops at the first failing statement and returns False; statements already
                    ' run in the loop are not undone here.
                    If Not bOK Then Return False
                Next
            End If
            Return bOK
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the principal's ProductDefaultValues with the rows stored for its ID.
    ''' </summary>
    Public Shared Sub LoadProductDefaults(typPrincpal As cls_WMS_Principal, typConnection As clsConnectionVars)
        Try
            Dim sSql As String = ""
            sSql = GetSQL_WMS_PrincipalProdFieldDefault(typConnection, "WHERE PrincipalID = " & typPrincpal.ID)
            Dim dv As DataView = typConnection.dbcConnector.GetDataView(sSql)
            Dim typValue As cls_WMS_PrincipalProdFieldDefault
            ' The list is cleared before rows are added, so a Nothing view leaves it empty rather
            ' than holding old entries.
            typPrincpal.ProductDefaultValues.Clear()
            If dv IsNot Nothing AndAlso dv.Table IsNot Nothing Then
                For iRow As Integer = 0 To dv.Count - 1
                    typValue = Populate_WMS_PrincipalProdFieldDefault(dv, iRow, typConnection)
                    typPrincpal.ProductDefaultValues.Add(typValue)
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
