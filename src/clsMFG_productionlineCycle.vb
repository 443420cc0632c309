' Maps the MFG_ProductionLineCycle table to cls_MFG_ProductionLineCycle objects. The GetSQL_
' functions build SQL text by joining property values into strings. The Get functions run a SELECT
' through typConnection.dbcConnector and pass the DataSet to Populate_MFG_ProductionLineCycleList,
' while the write functions run their SQL inside a connector transaction.
' SaveMFG_ProductionLineCycle also writes child line and variant rows, taking each parent's key
' from dbcConnector.Identity right after its insert, so inserts must stay in parent-before-child
' order. Exceptions are reported through typConnection.chlHandler.Err_Handler rather than
' rethrown, so callers learn of failure only through the return value.
Imports DBConnector.DBConnector
Imports DBConnector
Imports CentralHandlerLibrary.Handler
Imports System.Reflection

''' <summary>
''' Apart from GetDetails, every member is Shared, so callers use the class without creating an
''' instance.
''' </summary>
Public Class clsMFG_ProductionLineCycle
    Implements AdvancedTextBox.iGetDetails

#Region "MFG_ProductionLineCycle"

#Region "Populate"

    ''' <summary>
    ''' Converts the first table of dtsDataset into objects, one per row, in row order.
    ''' DatasetIsEmpty gives a three-way result: True yields an empty list, False maps the rows, and
    ''' Error reports the connector's stored exception and also yields an empty list. Only
    ''' EnteredDate is null-checked, so a DBNull in any other column throws on assignment. The Catch
    ''' reports that, and the list built up to that row is returned.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineCycleList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_MFG_ProductionLineCycle)

        Dim typMFG_ProductionLineCycleList As New List(Of cls_MFG_ProductionLineCycle)

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False

                    For Each objRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typMFG_ProductionLineCycle As New cls_MFG_ProductionLineCycle

                        typMFG_ProductionLineCycle.ID = objRow("ID")
                        typMFG_ProductionLineCycle.ProductLineID = objRow("ProductLineID")
                        typMFG_ProductionLineCycle.Revision = objRow("Revision")
                        typMFG_ProductionLineCycle.Active = objRow("Active")
                        typMFG_ProductionLineCycle.EnteredByID = objRow("EnteredByID")
                        ' A NULL EnteredDate leaves the property at its default instead of
                        ' throwing.
                        If Not IsDBNull(objRow("EnteredDate")) Then
                            typMFG_ProductionLineCycle.EnteredDate = objRow("EnteredDate")
                        End If
                        typMFG_ProductionLineCycleList.Add(typMFG_ProductionLineCycle)
                    Next

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Populate_MFG_ProductionLineCycleList = typMFG_ProductionLineCycleList

    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Overwrites ProductLineID, Revision and Active of the row whose ID matches, in its own
    ''' transaction, and leaves EnteredByID and EnteredDate as they are. Returns True only when both
    ''' the execute and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try
            Call typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_MFG_ProductionLineCycle(typMFG_ProductionLineCycle, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess = True Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Reached when either ExecTransaction or CommitTransaction returned False, so one
            ' rollback covers both failure points.
            If bSuccess = False Then
                Call typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        UpdateMFG_ProductionLineCycle = bSuccess

    End Function

    ''' <summary>
    ''' Saves a new row instead of editing in place. When the object already has an ID, that row is
    ''' set inactive first. Then the object is inserted, followed by each of its lines and each
    ''' variant under them, all in one transaction. Example: ID 12 issues UPDATE ... SET Active = 0
    ''' WHERE ID = 12, the insert gets identity 40, the object's ID becomes 40, and each line gets
    ''' ProductLineCycleID 40. Revision is inserted as supplied, so the caller sets it.
    ''' </summary>
    Public Shared Function SaveMFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            ' Begin a new transaction
            bSuccess = typConnection.dbcConnector.BeginTransaction

            Dim sSQL As String

            ' With ID 0 nothing is deactivated, and bSuccess still holds the BeginTransaction
            ' result, which then gates the insert.
            If typMFG_ProductionLineCycle.ID > 0 Then
                ' Deactivate the previous record
                sSQL = "UPDATE MFG_ProductionLineCycle SET Active = 0 WHERE ID = " & typMFG_ProductionLineCycle.ID
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bSuccess Then
                ' Save new ProductionLineCycle
                sSQL = GetSQL_Insert_MFG_ProductionLineCycle(typMFG_ProductionLineCycle, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bSuccess Then
                ' Identity must be read right after the parent insert, because any later insert
                ' would replace the value.
                typMFG_ProductionLineCycle.ID = typConnection.dbcConnector.Identity
            End If

            ' bSuccess is checked before and after each line insert and after the variant loop.
            ' The first failure therefore stops all further statements and falls through to the
            ' rollback below.
            For Each typMFG_ProductionLineCycleLine As cls_MFG_ProductionLineCycleLine In typMFG_ProductionLineCycle.ProductionLineCycleLines
                If Not bSuccess Then Exit For

                typMFG_ProductionLineCycleLine.ProductLineCycleID = typMFG_ProductionLineCycle.ID
                sSQL = clsMFG_ProductionLineCycleLine.GetSQL_Insert_MFG_ProductionLineCycleLines(typMFG_ProductionLineCycleLine, typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                If Not bSuccess Then Exit For

                ' The line's new key is captured before its variants are inserted, because each
                ' variant stores it as ProductLineCycleLineID.
                typMFG_ProductionLineCycleLine.ID = typConnection.dbcConnector.Identity

                For Each typMFG_ProductionLineCycleVariant As cls_MFG_ProductionLineCycleVariant In typMFG_ProductionLineCycleLine.ProductionLineCycleVariants
                    typMFG_ProductionLineCycleVariant.ProductLineCycleLineID = typMFG_ProductionLineCycleLine.ID
                    sSQL = clsMFG_ProductionLineCycleVariant.GetSQL_Insert_MFG_ProductionLineCycleVariant(typMFG_ProductionLineCycleVariant, typConnection)
                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If Not bSuccess Then Exit For
                Next

                If Not bSuccess Then Exit For

            Next

            If bSuccess Then
                ' Commit changes if no errors occurred
                bSuccess = typConnection.dbcConnector.CommitTransaction
            End If

            ' The rollback undoes database writes only; IDs already copied into the objects keep
            ' their new values.
            If Not bSuccess Then
                ' Roll back transaction in case of errors
                Call typConnection.dbcConnector.RollbackTransaction
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return bSuccess
    End Function


''' <summary>
''' Inserts the object as one row in its own transaction. It writes no lines or variants and does
''' not read back the new identity. Unlike the update path, it clears the connector's stored error
''' after reporting it.
''' </summary>
Public Shared Function InsertMFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False

        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Insert_MFG_ProductionLineCycle(typMFG_ProductionLineCycle, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bSuccess = True Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            If bSuccess = False Then
                Call typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        InsertMFG_ProductionLineCycle = bSuccess

    End Function

#End Region

#Region "Load SQL"

    ''' <summary>
    ''' Builds the INSERT text by appending property values directly. EnteredDate comes from the
    ''' server's GetDate() rather than from the object. In VB, CInt of a Boolean gives -1 for True
    ''' and 0 for False. On an exception the function returns an EXEC LogCriticalError statement
    ''' naming this method in place of the insert, so the caller still receives SQL to execute.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typMFG_ProductionLineCycle

                sSQL = " INSERT INTO [MFG_ProductionLineCycle] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ProductLineID] "
                sSQL = sSQL & ", [Revision] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [EnteredByID] "
                sSQL = sSQL & ", [EnteredDate] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .ProductLineID
                sSQL = sSQL & ", " & .Revision
                sSQL = sSQL & ", " & CInt(.Active)
                sSQL = sSQL & ", " & .EnteredByID
                sSQL = sSQL & ", GetDate() "
                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetSQL_Insert_MFG_ProductionLineCycle = sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE of ProductLineID, Revision and Active keyed on ID; for ID 12 the text ends
    ''' in WHERE [ID] = 12. Like the other builders, it returns the LogCriticalError statement on an
    ''' exception.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typMFG_ProductionLineCycle

                sSQL = " UPDATE [MFG_ProductionLineCycle] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ProductLineID] = " & .ProductLineID
                sSQL = sSQL & ", [Revision] = " & .Revision
                sSQL = sSQL & ", [Active] = " & CInt(.Active)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetSQL_Update_MFG_ProductionLineCycle = sSQL

    End Function

    ''' <summary>
    ''' Builds the DELETE text for the single row whose ID matches. It only returns the text, so the
    ''' caller must run it, for example through ExecTransaction.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineCycle(ByVal typMFG_ProductionLineCycle As cls_MFG_ProductionLineCycle, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [MFG_ProductionLineCycle] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typMFG_ProductionLineCycle.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetSQL_Delete_MFG_ProductionLineCycle = sSQL

    End Function

    ''' <summary>
    ''' Builds the SELECT of all six columns that Populate_MFG_ProductionLineCycleList reads by
    ''' name. sCondition is appended verbatim, so it must carry its own leading space and keyword,
    ''' as in " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionLineCycle(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ProductLineID] "
            sSQL = sSQL & ", [Revision] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [EnteredByID] "
            sSQL = sSQL & ", [EnteredDate] "
            sSQL = sSQL & " FROM [MFG_ProductionLineCycle] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetSQL_MFG_ProductionLineCycle = sSQL

    End Function

#End Region

#Region "Get One"

    ''' <summary>
    ''' Fetches by primary key by building a WHERE clause from the ID and delegating to the clause
    ''' overload; ID 7 gives " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycle(ByVal lMFG_ProductionLineCycleID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_ProductionLineCycle

        Dim typMFG_ProductionLineCycle As New cls_MFG_ProductionLineCycle

        Try

            typMFG_ProductionLineCycle = GetMFG_ProductionLineCycle(" WHERE [ID] = " & lMFG_ProductionLineCycleID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetMFG_ProductionLineCycle = typMFG_ProductionLineCycle

    End Function

    ''' <summary>
    ''' Runs the clause and returns the first row, or a new empty object when nothing matches. If an
    ''' exception is caught, the function value is never assigned, so the caller receives Nothing.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycle(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_ProductionLineCycle

        Dim typMFG_ProductionLineCycleList As New List(Of cls_MFG_ProductionLineCycle)

        Try
            Dim sSQL As String = GetSQL_MFG_ProductionLineCycle(typConnection, sSearchClause)
            typMFG_ProductionLineCycleList = Populate_MFG_ProductionLineCycleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If typMFG_ProductionLineCycleList.Count > 0 Then
                GetMFG_ProductionLineCycle = typMFG_ProductionLineCycleList(0)
            Else
                GetMFG_ProductionLineCycle = New cls_MFG_ProductionLineCycle
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

    Public Shared Function GetMFG_ProductionLineCycle(ByVal lProductLineID As Long, ByVal iRevision As Integer, ByVal typConnection As clsConnectionVars) As cls_MFG_ProductionLineCycle

        Dim typMFG_ProductionLineCycleList As New List(Of cls_MFG_ProductionLineCycle)

        Try
            Dim sSearchClause As String = " WHERE [ProductLineID] = " & lProductLineID
            If iRevision > 0 Then sSearchClause &= " AND Revision = " & iRevision

            Dim sSQL As String = GetSQL_MFG_ProductionLineCycle(typConnection, sSearchClause)
            ' The ORDER BY is appended to the finished SELECT, so it lands after the WHERE clause
            ' built above.
            sSQL &= " ORDER BY Revision DESC"
            typMFG_ProductionLineCycleList = Populate_MFG_ProductionLineCycleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If typMFG_ProductionLineCycleList.Count > 0 Then
                GetMFG_ProductionLineCycle = typMFG_ProductionLineCycleList(0)
            Else
                GetMFG_ProductionLineCycle = New cls_MFG_ProductionLineCycle
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

    End Function

#End Region

#Region "Get List"

    ''' <summary>
    ''' Returns every matching row in the order the database gives them. The list is empty when
    ''' nothing matches or when an error is reported.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineCycleList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_MFG_ProductionLineCycle)

        Dim typMFG_ProductionLineCycleList As New List(Of cls_MFG_ProductionLineCycle)

        Try
            Dim sSQL As String = GetSQL_MFG_ProductionLineCycle(typConnection, sSearchClause)
            typMFG_ProductionLineCycleList = Populate_MFG_ProductionLineCycleList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        GetMFG_ProductionLineCycleList = typMFG_ProductionLineCycleList

    End Function

#End Region

#End Region

    ''' <summary>
    ''' Satisfies AdvancedTextBox.iGetDetails by leaving every ByRef argument untouched and
    ''' returning False for any search.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Return False
    End Function
End Class
