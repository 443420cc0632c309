' Reads, saves and unlinks rows of the POSDataBinding table, each row tying a property name on a
' referenced object to a binding data source and member. Fetches build a SELECT through
' GetSQL_POSDataBinding, run it through the connector held in typConnection, and map the rows with
' Populate_POSDataBindingList, which marks each item NoChange. Saves walk a list and choose
' insert, update or delete by each item's State. The GetSQL_ methods build the SQL text, and
' ExecTransaction runs it. Exceptions are caught and passed to the handler in typConnection, and
' the methods then return a fallback value: False, an empty list or a default object.
Imports System.Data.SqlClient
Imports System.Reflection
Imports CentralHandlerLibrary.Handler
Imports DBConnector.DBConnectionHandler

Public Class clsPOSDataBinding

#Region " Populate_POSDataBindingList "

    ''' <summary>
    ''' Maps the first table of dtsDataset into objects, reading columns by name. DatasetIsEmpty
    ''' gives one of three answers. True leaves the list empty, False maps every row, and Error
    ''' reports the connector's stored exception. The list is returned in every case, so an
    ''' exception part way through returns the rows mapped before it.
    ''' </summary>
    Public Shared Function Populate_POSDataBindingList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_POSDataBinding)
        Dim lstPOSDataBinding As New List(Of cls_POSDataBinding)
        Dim typPOSDataBinding As cls_POSDataBinding

        Dim drRow As DataRow
        Dim tniTniError As DBConnector.TrueFalseErrorType
        Try

            tniTniError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case tniTniError
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False

                    For Each drRow In dtsDataset.Tables(0).Rows

                        typPOSDataBinding = New cls_POSDataBinding

                        typPOSDataBinding.ID = CLng(drRow("ID"))
                        typPOSDataBinding.ReferenceID = CLng(drRow("ReferenceID"))
                        typPOSDataBinding.ReferenceTypeID = CLng(drRow("ReferenceTypeID"))
                        typPOSDataBinding.ReferencePropertyName = drRow("ReferencePropertyName").ToString
                        typPOSDataBinding.BindingDataSource = drRow("BindingDataSource").ToString
                        typPOSDataBinding.BindingMember = drRow("BindingMember").ToString
                        ' A null LastUpdated is skipped, leaving the property at whatever a new
                        ' cls_POSDataBinding holds.
                        If Not IsDBNull(drRow("LastUpdated")) Then typPOSDataBinding.LastUpdated = CDate(drRow("LastUpdated"))

                        ' Loaded items are marked NoChange, so SavePOSDataBindings skips them
                        ' until a caller sets another State.
                        typPOSDataBinding.State = ePOSObjectState.NoChange

                        lstPOSDataBinding.Add(typPOSDataBinding)

                    Next

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return lstPOSDataBinding
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Rewrites the row whose ID matches in one ExecTransaction call, and the returned flag is the
    ''' connector's result. LastUpdated is set by getdate() in the statement, so the object's own
    ''' LastUpdated is neither sent nor refreshed.
    ''' </summary>
    Public Shared Function UpdatePOSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding, _
                                            ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccessful As Boolean = False
        Dim sSQL As String

        Try

            sSQL = ""

            sSQL = GetSQL_Update_POSDataBinding(typPOSDataBinding, typConnection)
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bSuccessful Then typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccessful
    End Function

#End Region


#Region "Delete"

    ''' <summary>
    ''' Unlinks rather than removes. It sets both reference columns to 0 and then runs the same
    ''' UPDATE as UpdatePOSDataBinding, so the row stays in the table and its other columns are
    ''' rewritten from the object.
    ''' </summary>
    Public Shared Function DeletePOSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding, _
                                            ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccessful As Boolean = False
        Dim sSQL As String

        Try

            sSQL = ""

            ' The passed object is changed in place, so the caller's instance shows 0 for both
            ' links after this call, even when the update fails.
            typPOSDataBinding.ReferenceTypeID = 0
            typPOSDataBinding.ReferenceID = 0

            sSQL = GetSQL_Update_POSDataBinding(typPOSDataBinding, typConnection)
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bSuccessful Then typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccessful
    End Function

    ''' <summary>
    ''' Detaches every row tied to one reference pair in a single statement, instead of row by row.
    ''' For example, 42 and 3 give WHERE [ReferenceID] = 42 AND [ReferenceTypeID] = 3, and every
    ''' matching row gets 0 in both columns.
    ''' </summary>
    Public Shared Function RemovePOSDataBindingLinksForControl(ByVal lPOSReferenceID As Long, ByVal lPOSReferenceTypeID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccessful As Boolean = False
        Dim sSQL As String

        Try

            sSQL = ""
            sSQL = " UPDATE [POSDataBinding] "
            sSQL &= " SET [ReferenceID] = 0, "
            sSQL &= " [ReferenceTypeID] = 0 "
            sSQL &= " WHERE [ReferenceID] = " & lPOSReferenceID
            sSQL &= " AND [ReferenceTypeID] = " & lPOSReferenceTypeID

            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bSuccessful Then typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccessful

    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Adds a new row. ID is left out of the column list and is not read back into the object, so
    ''' the object's ID stays as it was.
    ''' </summary>
    Public Shared Function InsertPOSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding, _
                                            ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccessful As Boolean = False
        Dim sSQL As String

        Try

            sSQL = ""

            sSQL = GetSQL_Insert_POSDataBinding(typPOSDataBinding, typConnection)
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bSuccessful Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Unlike the update and delete paths, the connector's stored error is cleared here
                ' after it is reported.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            ' An exception on this path rolls back the connector's transaction before reporting.
            ' The failure branch above does not call RollbackTransaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccessful

    End Function

#End Region

#Region "Save"

    ''' <summary>
    ''' Applies each item's pending change in list order. Insert, Update and Delete each call the
    ''' matching method, and any other State does nothing.
    ''' </summary>
    Public Shared Function SavePOSDataBindings(ByVal lPOSReferenceID As Long, ByVal lPOSReferenceTypeID As Long, ByVal typConnection As clsConnectionVars, ByVal lstDataBindings As List(Of cls_POSDataBinding)) As Boolean
        Dim bSuccessful As Boolean = True

        Try

            For Each typPOSDataBindingItem As cls_POSDataBinding In lstDataBindings

                If typPOSDataBindingItem.State = ePOSObjectState.Insert Then
                    ' The call sits before AndAlso so it still runs after an earlier failure. With
                    ' three changed items where the second fails, the third is still sent and the
                    ' result is False.
                    bSuccessful = InsertPOSDataBinding(typPOSDataBindingItem, typConnection) AndAlso bSuccessful
                ElseIf typPOSDataBindingItem.State = ePOSObjectState.Update Then
                    bSuccessful = UpdatePOSDataBinding(typPOSDataBindingItem, typConnection) AndAlso bSuccessful
                ElseIf typPOSDataBindingItem.State = ePOSObjectState.Delete Then
                    bSuccessful = DeletePOSDataBinding(typPOSDataBindingItem, typConnection) AndAlso bSuccessful
                End If

            Next

            ' The result is True only if every item that was inserted, updated or deleted
            ' succeeded. Items in NoChange are skipped, so an empty list, or one with no changed
            ' items, returns True.
            Return bSuccessful

        Catch ex As Exception
            ' An exception ends the loop, so items after the one that threw are not processed.
            bSuccessful = False
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccessful

    End Function

#End Region

#Region "GetSQL"

    ''' <summary>
    ''' Numeric fields are concatenated as they are, while text fields go through Str2SQL.
    ''' LastUpdated comes from getdate() on the server rather than from the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typPOSDataBinding
                sSQL = " INSERT INTO [POSDataBinding] "
                sSQL &= " ( "
                sSQL &= "  [ReferenceID] "
                sSQL &= ", [ReferenceTypeID] "
                sSQL &= ", [ReferencePropertyName] "
                sSQL &= ", [BindingDataSource] "
                sSQL &= ", [BindingMember] "
                sSQL &= ", [LastUpdated] "

                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "

                sSQL &= "  " & .ReferenceID
                sSQL &= ", " & .ReferenceTypeID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ReferencePropertyName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BindingDataSource)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BindingMember)
                sSQL &= ", getdate() "

                sSQL &= " ) "

            End With
        Catch ex As Exception
            ' If building fails, this method returns a call to LogCriticalError naming itself in
            ' place of the statement. The caller then runs that call instead of a half-built
            ' string.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Rewrites every editable column, not only those that changed, and matches the row by ID
    ''' alone. An ID with no matching row updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            With typPOSDataBinding
                sSQL = " UPDATE [POSDataBinding] "
                sSQL &= " SET "
                sSQL &= "  [ReferenceID] = " & .ReferenceID
                sSQL &= ", [ReferenceTypeID] = " & .ReferenceTypeID
                sSQL &= ", [ReferencePropertyName] = " & typConnection.dbcConnector.Str2SQL(.ReferencePropertyName)
                sSQL &= ", [BindingDataSource] = " & typConnection.dbcConnector.Str2SQL(.BindingDataSource)
                sSQL &= ", [BindingMember] = " & typConnection.dbcConnector.Str2SQL(.BindingMember)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With
        Catch ex As Exception
            ' As with the insert builder, a failure returns a LogCriticalError call in place of
            ' the UPDATE.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds a DELETE keyed on ID alone, which removes the row rather than clearing its links.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSDataBinding(ByVal typPOSDataBinding As cls_POSDataBinding, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [POSDataBinding] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPOSDataBinding.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended straight after the FROM clause, so it must begin with a space and its
    ''' own keyword, for example  WHERE [ID] = 5. The empty default selects every row.
    ''' </summary>
    Public Shared Function GetSQL_POSDataBinding(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            ' The reason that we have all these field names is so that we can ensure
            ' that things work even after we add extra fields.

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ReferenceID] "
            sSQL &= ", [ReferenceTypeID] "
            sSQL &= ", [ReferencePropertyName] "
            sSQL &= ", [BindingDataSource] "
            sSQL &= ", [BindingMember] "
            sSQL &= ", [LastUpdated] "
            sSQL &= " FROM [POSDataBinding] "
            sSQL &= sCondition


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

#End Region

#Region "Fetch"

    ''' <summary>
    ''' Wraps the string overload with a WHERE on ID. The New object made above is replaced by
    ''' whatever that overload returns, including Nothing.
    ''' </summary>
    Public Shared Function GetPOSDataBinding(ByVal lPOSDataBindingID As Long, _
                                        ByVal typConnection As clsConnectionVars) As cls_POSDataBinding
        Dim typPOSDataBinding As New cls_POSDataBinding

        Try

            typPOSDataBinding = GetPOSDataBinding(" WHERE [ID] = " & lPOSDataBindingID, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSDataBinding
    End Function

    ''' <summary>
    ''' Returns only the first mapped row, and the query has no ORDER BY. A clause matching several
    ''' rows therefore gives whichever row the database returns first. No match gives a new blank
    ''' object, and Nothing comes back only when an exception was caught here.
    ''' </summary>
    Public Shared Function GetPOSDataBinding(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSDataBinding
        Dim typPOSDataBinding As cls_POSDataBinding = Nothing
        Dim lstPOSDataBinding As New List(Of cls_POSDataBinding)

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSDataBinding(typConnection, sSearchClause)

            lstPOSDataBinding = Populate_POSDataBindingList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            ' The count check tells an empty result, which yields a blank object, apart from a
            ' real first row.
            If lstPOSDataBinding.Count > 0 Then
                typPOSDataBinding = lstPOSDataBinding.Item(0)
                Return typPOSDataBinding
            Else
                Return New cls_POSDataBinding
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSDataBinding
    End Function

    ''' <summary>
    ''' Runs the same query path as GetPOSDataBinding but keeps every row. An empty list means
    ''' either no match or a caught error.
    ''' </summary>
    Public Shared Function GetPOSDataBindingList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSDataBinding)
        Dim lstPOSDataBinding As New List(Of cls_POSDataBinding)

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSDataBinding(typConnection, sSearchClause)

            lstPOSDataBinding = Populate_POSDataBindingList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSDataBinding
    End Function

#End Region

End Class
