''' <summary>
''' Maps rows of the DWZ_Builder_View table to cls_DWZ_Builder_View objects and back, using SQL text
''' built by string concatenation. The SQL region only produces command strings. The create and get
''' routines run those strings through typConnection.dbcConnector and report problems through
''' typConnection.chlHandler instead of throwing. Reads pass a caller's clause to
''' GetSQL_DWZBuilder_View and turn each returned row into an object with Populate_DWZBuilder_View.
''' Saving first looks the object up by ID, then either inserts or updates it. The class holds no
''' state of its own, so everything depends on the connection variables passed to each call.
''' </summary>
Public Class clsDWZ_Builder_View

#Region " CREATE AND INIT "

    ''' <summary>
    ''' Builds one view object from row lRow of the first table. When the dataset is empty or
    ''' reports an error, an unfilled object is returned.
    ''' </summary>
    Public Shared Function Populate_DWZBuilder_View(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_DWZ_Builder_View
        ' The object is created before the Try, so callers always receive an object, possibly
        ' unfilled, even after an error.
        Dim typ As New cls_DWZ_Builder_View

        Try

            ' DatasetIsEmpty has three outcomes, and only False and Error are handled here; an
            ' empty dataset (True) falls through and the default object is returned unchanged.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.False

                    ' CInt narrows the Long row index, so a value outside the Integer range or
                    ' past the last row raises an exception that the Catch below reports.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        typ.ID = .Item("ID")
                        ' ToString on a DBNull value yields an empty string, so null text columns
                        ' come back as "" rather than failing.
                        typ.Name = .Item("Name").ToString
                        typ.DWZBuilderID = .Item("DWZBuilderID")
                        typ.ViewAlias = .Item("ViewAlias").ToString
                        typ.ViewOrder = .Item("ViewOrder")
                        typ.JoinType = .Item("JoinType")
                        typ.JoinToViewID = .Item("JoinToViewID")
                        typ.JoinToField = .Item("JoinToField").ToString
                        typ.JoinFromField = .Item("JoinFromField").ToString

                    End With

                Case DBConnector.TrueFalseErrorType.Error

                    ' The connector keeps the exception from its last failed operation, and that
                    ' exception is what gets reported here.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' After an error the returned object carries whatever fields were assigned before the
        ' failure, so callers cannot tell failure apart from an empty row.
        Return typ

    End Function

    Public Shared Function Update_DWZBuilder_View(ByVal typDWZ_Builder_View As cls_DWZ_Builder_View, ByVal typConnection As clsConnectionVars) As Boolean
        Dim fRET As Boolean = False

        Try

            ' Name and ViewAlias are validated while the SQL is built, and that step reports its
            ' own error when either is empty.
            Dim sSQL As String = GetSQL_Update_DWZBuilder_View(typDWZ_Builder_View, typConnection)
            fRET = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Only a False result from the transaction is reported here; exceptions go to the
            ' Catch, where fRET stays False.
            If fRET = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return fRET

    End Function

    Public Shared Function Insert_DWZBuilder_View(ByVal typDWZBuilder_View As cls_DWZ_Builder_View, ByVal typConnection As clsConnectionVars) As Boolean
        Dim fRET As Boolean = False

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_DWZBuilder_View(typDWZBuilder_View, typConnection)

            ' The INSERT leaves out [ID], so the database assigns it and the new value is read
            ' back through the connector's Identity below.
            fRET = typConnection.dbcConnector.ExecTransaction(sSQL)

            If fRET Then
                typDWZBuilder_View.ID = typConnection.dbcConnector.Identity
            End If

            ' An ID still at 0 counts as failure even when the transaction reported success,
            ' because the caller needs a real key for later updates.
            If typDWZBuilder_View.ID = 0 Then fRET = False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return fRET

    End Function

    Public Shared Function SaveDWZ_Builder_View(ByVal typDWZ_Builder_View As cls_DWZ_Builder_View, ByVal typConnection As clsConnectionVars) As Boolean
        Dim fRET As Boolean
        Dim dtsTemp As DataSet
        Try
            ' The ID is the only probe, so an unsaved object with ID 0 gives " WHERE [ID] = 0",
            ' and an empty result sends it down the insert path.
            dtsTemp = typConnection.dbcConnector.GetDataSet(GetSQL_DWZBuilder_View(typConnection, " WHERE [ID] = " & typDWZ_Builder_View.ID))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Returning here means dtsTemp is never examined when the query itself threw.
            Return False
        End Try

        Dim eEmpty As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
        If eEmpty = DBConnector.TrueFalseErrorType.Error Then
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Return False
        End If

        ' Only a non-empty result (False) means the row exists and leads to an update; an empty
        ' result (True) inserts. For example, ID 15 found in the table is updated, and a fresh
        ' object is inserted and receives its new ID.
        If eEmpty <> DBConnector.TrueFalseErrorType.False Then

            fRET = Insert_DWZBuilder_View(typDWZ_Builder_View, typConnection)

        Else

            fRET = Update_DWZBuilder_View(typDWZ_Builder_View, typConnection)

        End If

        Return fRET

    End Function

#End Region

#Region " SQL "

    Public Shared Function GetSQL_Insert_DWZBuilder_View(ByVal typDWZBuilder_View As cls_DWZ_Builder_View, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typDWZBuilder_View
                ' In Visual Basic, comparing to "" is also true for Nothing, so a missing Name is
                ' rejected as well; an empty string is returned after the error is reported.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .ViewAlias = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[ViewAlias] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [DWZ_Builder_View] "
                sSQL &= " ( "
                sSQL &= "  [Name] "
                sSQL &= ", [DWZBuilderID] "
                sSQL &= ", [ViewAlias] "
                sSQL &= ", [ViewOrder] "
                sSQL &= ", [JoinType] "
                sSQL &= ", [JoinToViewID] "
                sSQL &= ", [JoinToField] "
                sSQL &= ", [JoinFromField] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Text values pass through Str2SQL, while numeric fields are appended in their
                ' default string form.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & .DWZBuilderID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ViewAlias)
                sSQL &= ", " & .ViewOrder
                sSQL &= ", " & .JoinType
                sSQL &= ", " & .JoinToViewID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.JoinToField)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.JoinFromField)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On an exception the caller gets a command that runs LogCriticalError with this
            ' method's name, not an empty string, so executing it logs the failure instead.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Update_DWZBuilder_View(ByVal typDWZBuilder_View As cls_DWZ_Builder_View, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typDWZBuilder_View
                ' The update enforces the same rules as the insert: Name and ViewAlias must not be
                ' empty.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .ViewAlias = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[ViewAlias] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [DWZ_Builder_View] "
                sSQL &= " SET "
                sSQL &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [DWZBuilderID] = " & .DWZBuilderID
                sSQL &= ", [ViewAlias] = " & typConnection.dbcConnector.Str2SQL(.ViewAlias)
                sSQL &= ", [ViewOrder] = " & .ViewOrder
                sSQL &= ", [JoinType] = " & .JoinType
                sSQL &= ", [JoinToViewID] = " & .JoinToViewID
                sSQL &= ", [JoinToField] = " & typConnection.dbcConnector.Str2SQL(.JoinToField)
                sSQL &= ", [JoinFromField] = " & typConnection.dbcConnector.Str2SQL(.JoinFromField)
                ' The row is chosen by ID only, so an ID that matches no row produces a statement
                ' that changes nothing.
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    Public Shared Function GetSQL_Delete_DWZBuilder_View(ByVal typDWZBuilder_View As cls_DWZ_Builder_View, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            ' Only the statement is built here; the caller decides when to run it.
            sSQL = " DELETE [DWZ_Builder_View] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typDWZBuilder_View.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' This overload removes every view row that belongs to one builder, instead of a single row by
    ''' its own ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DWZBuilder_View(ByVal lBuilderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [DWZ_Builder_View] "
            sSQL &= " WHERE "
            sSQL &= " [DWZBuilderID] = " & lBuilderID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_DWZBuilder_View(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Name] "
            sSQL &= ", [DWZBuilderID] "
            sSQL &= ", [ViewAlias] "
            sSQL &= ", [ViewOrder] "
            sSQL &= ", [JoinType] "
            sSQL &= ", [JoinToViewID] "
            sSQL &= ", [JoinToField] "
            sSQL &= ", [JoinFromField] "
            sSQL &= " FROM [DWZ_Builder_View] "
            ' sCondition is appended right after the table name, so it must begin with a space and
            ' its keyword, for example " WHERE [ID] = 5"; the default empty value selects every
            ' row.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region " GET "

    Public Shared Function GetDWZBuilder_View(ByVal lDWZBuilder_ViewID As Long, ByVal typConnection As clsConnectionVars) As cls_DWZ_Builder_View
        Dim typData As New cls_DWZ_Builder_View

        Try

            ' Delegates to the clause-based overload, turning the ID into a WHERE clause.
            typData = GetDWZBuilder_View(" WHERE [ID] = " & lDWZBuilder_ViewID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typData
    End Function

    Public Shared Function GetDWZBuilder_View(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DWZ_Builder_View
        Dim typ As New cls_DWZ_Builder_View

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DWZBuilder_View(typConnection, sSearchClause)

            ' Row 0 is the only row read, so a clause matching several rows returns just the first
            ' in query order, and no match returns an unfilled object.
            typ = Populate_DWZBuilder_View(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typ
    End Function

    Public Shared Function GetDWZBuilder_Views(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_DWZ_Builder_View)
        Dim typDataList As New List(Of cls_DWZ_Builder_View)

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DWZBuilder_View(typConnection, sSearchClause)

            ' If GetDataSet returns no usable table, the index below throws and the Catch returns
            ' the list as filled so far.
            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            For lRow As Integer = 0 To dts.Tables(0).Rows.Count - 1
                ' Populate_DWZBuilder_View checks the dataset for emptiness again on every row,
                ' and the Integer index widens to its Long parameter.
                typDataList.Add(Populate_DWZBuilder_View(dts, typConnection, lRow))
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDataList
    End Function

#End Region

End Class
