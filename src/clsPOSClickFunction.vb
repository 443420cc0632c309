' Maps rows of the POSClickFunction table to cls_POSClickFunction objects and writes them back
' using SQL assembled by string concatenation. Reads go from GetSQL_POSClickFunction through
' dbcConnector.GetDataSet into Populate_POSClickFunctionList. Writes go through
' SavePOSClickFunctions, which dispatches each object by its State to the insert, update or delete
' helper; each helper builds its SQL with a GetSQL_ function and runs it with ExecTransaction.
' Deleting an object does not remove its row: it zeroes ReferenceID and ReferenceTypeID so the row
' is no longer linked to its owner. Each method catches exceptions and passes them to
' typConnection.chlHandler.Err_Handler.
Option Explicit On 
Imports CentralHandlerLibrary

Public Class clsPOSClickFunction

#Region "POS Click Function Populate"

    ''' <summary>
    ''' Builds one object per row of the first table, in row order. DatasetIsEmpty gives a three-way
    ''' result: False means rows are present, Error reports the connector's stored exception, and
    ''' any other value leaves the list empty. The list is returned even after an exception, so it
    ''' may hold only the rows read before the failure.
    ''' </summary>
    Public Shared Function Populate_POSClickFunctionList(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_POSClickFunction)
        Dim lstPOSClickFunctions As New List(Of cls_POSClickFunction)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False

                    For Each rwMain As DataRow In dtsDataset.Tables(0).Rows

                        Dim typPOSClickFunction As New cls_POSClickFunction

                        ' These numeric columns are assigned without a null check. A DBNull here
                        ' raises a cast exception, which the Catch below handles, and the loop
                        ' stops there.
                        typPOSClickFunction.ID = rwMain("ID")
                        typPOSClickFunction.ReferenceID = rwMain("ReferenceID")
                        typPOSClickFunction.ReferenceTypeID = rwMain("ReferenceTypeID")
                        typPOSClickFunction.Sequence = rwMain("Sequence")

                        ' ToString turns DBNull into an empty string, so these text columns accept
                        ' nulls.
                        typPOSClickFunction.ClickFunction = rwMain("ClickFunction").ToString
                        typPOSClickFunction.ApplyToObject = rwMain("ApplyToObject").ToString

                        ' When the column is null, LastUpdated keeps whatever value a new
                        ' cls_POSClickFunction starts with.
                        If Not IsDBNull(rwMain("LastUpdated")) Then
                            typPOSClickFunction.LastUpdated = rwMain("LastUpdated")
                        End If
                        ' Loaded objects start as NoChange, so SavePOSClickFunctions skips them
                        ' until a caller changes State.
                        typPOSClickFunction.State = ePOSObjectState.NoChange

                        lstPOSClickFunctions.Add(typPOSClickFunction)
                    Next

                Case DBConnector.TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case Else
                    ' Empty dataset - do nothing
            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSClickFunctions
    End Function

#End Region

#Region "POS Click Function Save"

    ''' <summary>
    ''' Overwrites the row whose ID matches the object and returns ExecTransaction's result. When
    ''' that result is False, the connector's last exception is reported.
    ''' </summary>
    Public Shared Function UpdatePOSClickFunction(typPOSClickFunction As cls_POSClickFunction, typConnection As clsConnectionVars) As Boolean
        Dim bolSuccess As Boolean = False

        Try

            Dim sSQL As String = ""

            ' If the builder hit an exception, it returns an EXEC LogCriticalError statement, and
            ' that statement is executed in place of the update.
            sSQL = GetSQL_Update_POSClickFunction(typPOSClickFunction, typConnection)


            bolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bolSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bolSuccess
    End Function

    ''' <summary>
    ''' The object's ID and State are not touched after the insert. Saving the same object again
    ''' while its State is still Insert adds another row.
    ''' </summary>
    Public Shared Function InsertPOSClickFunction(typPOSClickFunction As cls_POSClickFunction, typConnection As clsConnectionVars) As Boolean
        Dim bolSuccess As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_POSClickFunction(typPOSClickFunction, typConnection)
            bolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bolSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bolSuccess
    End Function

    ''' <summary>
    ''' Performs a soft delete. The passed object itself is modified, then written back with the
    ''' full update statement, so the row stays in the table with ReferenceID 0 and ReferenceTypeID
    ''' 0.
    ''' </summary>
    Public Shared Function DeletePOSClickFunction(typPOSClickFunction As cls_POSClickFunction, typConnection As clsConnectionVars) As Boolean

        Dim bolSuccess As Boolean = False

        Try

            Dim sSQL As String = ""

            ' The zeroing has to come before the SQL is built, because the update statement takes
            ' every column value from the object.
            typPOSClickFunction.ReferenceTypeID = 0
            typPOSClickFunction.ReferenceID = 0
            sSQL = GetSQL_Update_POSClickFunction(typPOSClickFunction, typConnection)

            bolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bolSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bolSuccess
    End Function

#End Region

#Region "Iteration"

    ''' <summary>
    ''' Unlinks every row attached to one owner in a single statement. For example, 42 and 3 produce
    ''' WHERE [ReferenceID] = 42 AND [ReferenceTypeID] = 3, and each matching row is set to 0 and 0.
    ''' </summary>
    Public Shared Function RemovePOSClickFunctionsLinksForControl(lPOSReferenceID As Long, lPOSReferenceTypeID As Long, typConnection As clsConnectionVars) As Boolean

        Dim bolSuccess As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = " UPDATE [POSClickFunction] "
            sSQL &= " SET [ReferenceID] = 0, "
            sSQL &= " [ReferenceTypeID] = 0 "

            sSQL &= " WHERE [ReferenceID] = " & CStr(lPOSReferenceID)
            sSQL &= " AND [ReferenceTypeID] = " & CStr(lPOSReferenceTypeID)

            bolSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bolSuccess Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bolSuccess
    End Function

    ''' <summary>
    ''' Persists a list of edited objects according to each State. The owner IDs passed in are
    ''' applied only to Insert items; Update and Delete items use the reference values already on
    ''' the object. Items in any other State are skipped.
    ''' </summary>
    Public Shared Function SavePOSClickFunctions(lPOSReferenceID As Long, lPOSReferenceTypeID As Long, typConnection As clsConnectionVars, lstClickFunctions As List(Of cls_POSClickFunction)) As Boolean

        Dim bolSuccess As Boolean = True

        Try
            For Each typPOSClickFunction As cls_POSClickFunction In lstClickFunctions

                If typPOSClickFunction.State = ePOSObjectState.Insert Then

                    typPOSClickFunction.ReferenceID = lPOSReferenceID
                    typPOSClickFunction.ReferenceTypeID = lPOSReferenceTypeID
                    ' The save call sits before AndAlso, so it always runs and later items are
                    ' still saved after a failure, while the result stays False. For example, a
                    ' failed item then a good one gives False AndAlso True, then True AndAlso
                    ' False, ending False.
                    bolSuccess = InsertPOSClickFunction(typPOSClickFunction, typConnection) AndAlso bolSuccess

                ElseIf typPOSClickFunction.State = ePOSObjectState.Update Then

                    bolSuccess = UpdatePOSClickFunction(typPOSClickFunction, typConnection) AndAlso bolSuccess

                ElseIf typPOSClickFunction.State = ePOSObjectState.Delete Then

                    bolSuccess = DeletePOSClickFunction(typPOSClickFunction, typConnection) AndAlso bolSuccess

                End If

            Next

            Return bolSuccess

        Catch ex As Exception
            ' Each item is committed by its own ExecTransaction call, so items saved before the
            ' exception stay saved.
            bolSuccess = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolSuccess

    End Function

#End Region

#Region "POS Click Function SQL"

    ''' <summary>
    ''' ID is left out so the database assigns it, and LastUpdated comes from the server's getdate()
    ''' rather than the object. For ReferenceID 5, ReferenceTypeID 2 and Sequence 1, the values read
    ''' 5, 2, 1, then the two Str2SQL results, then getdate().
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSClickFunction(typPOSClickFunction As cls_POSClickFunction, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typPOSClickFunction
                sSQL = " INSERT INTO [POSClickFunction] "
                sSQL &= " ( "
                sSQL &= "  [ReferenceID] "
                sSQL &= ", [ReferenceTypeID] "
                sSQL &= ", [Sequence] "
                sSQL &= ", [ClickFunction] "
                sSQL &= ", [ApplyToObject] "
                sSQL &= ", [LastUpdated] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "


            sSQL &= "  " & CStr(.ReferenceID)
            sSQL &= ", " & CStr(.ReferenceTypeID)
            sSQL &= ", " & CStr(.Sequence)

            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ClickFunction)
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ApplyToObject)

                sSQL &= ", getdate() "
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure, a complete statement naming this method replaces the partly built
            ' string, so the caller still receives a whole statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Sets every column except ID on the row with the object's ID, and stamps LastUpdated with
    ''' server time. The statement matches only a row whose ID equals the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSClickFunction(typPOSClickFunction As cls_POSClickFunction, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typPOSClickFunction
                sSQL = " UPDATE [POSClickFunction] "
                sSQL &= " SET "
                sSQL &= "  [ReferenceID] = " & CStr(.ReferenceID)
        sSQL &= ", [ReferenceTypeID] = " & CStr(.ReferenceTypeID)
        sSQL &= ", [Sequence] = " & CStr(.Sequence)

        sSQL &= ", [ClickFunction] = " & typConnection.dbcConnector.Str2SQL(.ClickFunction)
        sSQL &= ", [ApplyToObject] = " & typConnection.dbcConnector.Str2SQL(.ApplyToObject)


                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a hard delete of the row with the object's ID, unlike DeletePOSClickFunction, which
    ''' only unlinks the row.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSClickFunction(typPOSClickFunction As cls_POSClickFunction, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [POSClickFunction] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & CStr(typPOSClickFunction.ID)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must supply its own leading
    ''' space and keyword, for example " WHERE [ID] = 7". An empty condition selects all rows. The
    ''' column names are the ones Populate_POSClickFunctionList reads.
    ''' </summary>
    Public Shared Function GetSQL_POSClickFunction(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String


        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ReferenceID] "
            sSQL &= ", [ReferenceTypeID] "
            sSQL &= ", [Sequence] "
            sSQL &= ", [ClickFunction] "
            sSQL &= ", [ApplyToObject] "
            sSQL &= ", [LastUpdated] "
            sSQL &= " FROM [POSClickFunction] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "POS Click Function"

    ''' <summary>
    ''' Turns the ID into a clause, for example 12 becomes " WHERE [ID] = 12", and delegates to the
    ''' string overload.
    ''' </summary>
    Public Shared Function GetPOSClickFunction(lPOSClickFunctionID As Long, typConnection As clsConnectionVars) As cls_POSClickFunction

        Dim typPOSClickFunction As New cls_POSClickFunction

        Try
            typPOSClickFunction = GetPOSClickFunction(" WHERE [ID] = " & CStr(lPOSClickFunctionID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSClickFunction
    End Function

    ''' <summary>
    ''' Returns the first populated row; there is no ORDER BY, so with several matches it is
    ''' whichever row the database returns first. With no match, a new cls_POSClickFunction is
    ''' returned. After a caught exception, the function reaches its end without a Return and so
    ''' yields Nothing.
    ''' </summary>
    Public Shared Function GetPOSClickFunction(sSearchClause As String, typConnection As clsConnectionVars) As cls_POSClickFunction

        Dim lstPOSClickFunctions As New List(Of cls_POSClickFunction)

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSClickFunction(typConnection, sSearchClause)

            lstPOSClickFunctions = Populate_POSClickFunctionList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If lstPOSClickFunctions.Count > 0 Then
                Return lstPOSClickFunctions(0)
            End If
            Return New cls_POSClickFunction


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns every matching row. The list is empty when nothing matches, or when an error occurs
    ''' before any row is added.
    ''' </summary>
    Public Shared Function GetPOSClickFunctionList(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_POSClickFunction)

        Dim lstPOSClickFunctions As New List(Of cls_POSClickFunction)

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSClickFunction(typConnection, sSearchClause)

            lstPOSClickFunctions = Populate_POSClickFunctionList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSClickFunctions
    End Function

#End Region

End Class
