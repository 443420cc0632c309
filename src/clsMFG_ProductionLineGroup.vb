' Converts rows of the MFG_ProductionLineGroup table, each linking a ProductionLineID to a
' ProductGroupID, to and from cls_MFG_ProductionLineGroup objects. The GetSQL_ functions build SQL
' text by concatenation. The Insert, Update and Save functions run that text inside a transaction
' on typConnection.dbcConnector, commit only when each statement and the commit report success,
' and otherwise roll back and report through chlHandler.Err_Handler. Reads go from
' GetMFG_ProductionLineGroup or GetMFG_ProductionLineGroupList through
' GetSQL_MFG_ProductionLineGroup and GetDataSet into Populate_MFG_ProductionLineGroupList.
' GetDetails serves the iGetDetails interface by looking up one row of the Param table.
Imports CentralHandlerLibrary
Imports DBConnector
Imports AdvancedTextBox

Public Class clsMFG_ProductionLineGroup
    Implements iGetDetails
    ''' <summary>
    ''' Builds one object per row of the first table in the dataset, reading only ID,
    ''' ProductionLineID and ProductGroupID. An empty dataset gives an empty list without any error
    ''' report. If mapping throws partway through, the error is reported and the rows mapped before
    ''' it are still returned.
    ''' </summary>
    Public Shared Function Populate_MFG_ProductionLineGroupList(
	ByVal dtsDataset As DataSet, _
	ByVal typConnection As clsConnectionVars, _
	Optional ByVal iRow As Integer = 0) As List(Of cls_MFG_ProductionLineGroup)
        Dim results As New List(Of cls_MFG_ProductionLineGroup)
        Try
            ' The code treats False as "rows present", True as "no rows", which falls through to
            ' the empty list, and Error as a failed query whose stored exception is reported.
            Dim tfeError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tfeError <> TrueFalseErrorType.Error Then
                If tfeError = TrueFalseErrorType.False Then
                    Dim drwDataRow As DataRow
                    For Each drwDataRow In dtsDataset.Tables(0).Rows
                        With drwDataRow
                            Dim typMFG_ProductionLineGroup As New cls_MFG_ProductionLineGroup
                            ' Columns are read by name, so any SELECT feeding this method must
                            ' return ID, ProductionLineID and ProductGroupID under exactly those
                            ' names, as GetSQL_MFG_ProductionLineGroup does.
                            typMFG_ProductionLineGroup.ID = .Item("ID")
                            typMFG_ProductionLineGroup.ProductionLineID = .Item("ProductionLineID")
                            typMFG_ProductionLineGroup.ProductGroupID = .Item("ProductGroupID")
                            results.Add(typMFG_ProductionLineGroup)
                        End With
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return results
    End Function

    ''' <summary>
    ''' Updates one row, matched by its ID, in a transaction of its own. It returns True only when
    ''' both the execution and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateMFG_ProductionLineGroup(ByVal typMFG_ProductionLineGroup As cls_MFG_ProductionLineGroup, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bTN As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Update_MFG_ProductionLineGroup(typMFG_ProductionLineGroup, typConnection)
            bTN = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit result replaces bTN, so a failed commit also leads into the rollback and
            ' error report below.
            If bTN = True Then bTN = typConnection.dbcConnector.CommitTransaction()

            ' The colon-joined statements all belong to the single-line If, so the rollback and
            ' the error report both happen only when bTN is False.
            If bTN = False Then typConnection.dbcConnector.RollbackTransaction() : typConnection.chlHandler.Err_Handler(
			Reflection.MethodBase.GetCurrentMethod.Name, _
			typConnection.dbcConnector.GetErrorException, _
			MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bTN
    End Function

    Public Shared Function SaveMFG_ProductionLineGroup(ByVal lProductionLineID As Long,
													ByVal typMFG_ProductionLineGroup As List(Of cls_MFG_ProductionLineGroup),
													ByVal typConnection As clsConnectionVars) As Boolean

        Dim bTN As Boolean = False

        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String
            Dim sSQLDelete As String

            ' CStr of a Long yields only digits and an optional sign, so nothing but a number
            ' reaches this statement.
            sSQLDelete = "DELETE FROM MFG_ProductionLineGroup WHERE ProductionLineID = " & CStr(lProductionLineID)

            bTN = typConnection.dbcConnector.ExecTransaction(sSQLDelete)

            For Each RCproductGroup As cls_MFG_ProductionLineGroup In typMFG_ProductionLineGroup
                If bTN = False Then Exit For
                sSQL = GetSQL_Insert_MFG_ProductionLineGroup(RCproductGroup, typConnection)

                bTN = typConnection.dbcConnector.ExecTransaction(sSQL)
            Next

            ' The first failed statement ends the loop, so the set is committed only when every
            ' statement worked; otherwise all of it is rolled back.
            If bTN = True Then bTN = typConnection.dbcConnector.CommitTransaction()

            If bTN = False Then typConnection.dbcConnector.RollbackTransaction() : typConnection.chlHandler.Err_Handler(
                            Reflection.MethodBase.GetCurrentMethod.Name,
                            typConnection.dbcConnector.GetErrorException,
                            MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bTN
    End Function

    ''' <summary>
    ''' Follows the same transaction pattern as the update. After reporting a failure it also calls
    ''' ClearErrorException, so the stored error is not reported again by a later GetErrorException
    ''' call.
    ''' </summary>
    Public Shared Function InsertMFG_ProductionLineGroup(ByVal typMFG_ProductionLineGroup As cls_MFG_ProductionLineGroup, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bTN As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            Dim sSQL As String = GetSQL_Insert_MFG_ProductionLineGroup(typMFG_ProductionLineGroup, typConnection)
            bTN = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bTN = True Then bTN = typConnection.dbcConnector.CommitTransaction()

            If bTN = False Then typConnection.dbcConnector.RollbackTransaction() : typConnection.chlHandler.Err_Handler(
			Reflection.MethodBase.GetCurrentMethod.Name, _
			typConnection.dbcConnector.GetErrorException, _
			MsgBoxStyle.Critical) : typConnection.dbcConnector.ClearErrorException()
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bTN
    End Function

    ''' <summary>
    ''' Leaves ID out of the column list, so the database supplies it. Values are appended unquoted
    ''' and must be numeric. Example: ProductionLineID 5 and ProductGroupID 12 give an INSERT whose
    ''' VALUES part reads "( 5, 12 )".
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_ProductionLineGroup(ByVal typMFG_ProductionLineGroup As cls_MFG_ProductionLineGroup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFG_ProductionLineGroup
                sSQL = " INSERT INTO [MFG_ProductionLineGroup] "
                sSQL += " ( "
                sSQL += "  [ProductionLineID] "
                sSQL += ", [ProductGroupID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .ProductionLineID
                sSQL += ", " & .ProductGroupID
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text calls LogCriticalError with this method's name, so a
            ' caller that executes the result runs that call instead of the insert.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Update_MFG_ProductionLineGroup(ByVal typMFG_ProductionLineGroup As cls_MFG_ProductionLineGroup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typMFG_ProductionLineGroup
                sSQL = " UPDATE [MFG_ProductionLineGroup] "
                sSQL += " SET "
                sSQL += "  [ProductionLineID] = " & .ProductionLineID
                sSQL += ", [ProductGroupID] = " & .ProductGroupID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a delete of a single row by ID. The FROM keyword is optional in this form of DELETE.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_ProductionLineGroup(ByVal typMFG_ProductionLineGroup As cls_MFG_ProductionLineGroup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [MFG_ProductionLineGroup] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typMFG_ProductionLineGroup.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Joins Param twice, under the aliases ProductLine and ProductGroup, to add each side's code
    ''' and description. The line columns come out as ProductGroupCode and ProductGroupDescription,
    ''' and the group columns as ModelCode and ModelDescription. The INNER JOINs drop any link row
    ''' whose line or group ID has no matching Param row.
    ''' </summary>
    Public Shared Function GetSQL_MFG_ProductionLineGroup(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [MFG_ProductionLineGroup].[ID] AS [ID]"
            sSQL += ", [MFG_ProductionLineGroup].[ProductionLineID] "
            sSQL += ", [MFG_ProductionLineGroup].[ProductGroupID] "
            sSQL += ", [ProductLine].[Code] AS ProductGroupCode"
            sSQL += ", [ProductLine].[Description] AS ProductGroupDescription"
            sSQL += ", [ProductGroup].[Code] AS ModelCode"
            sSQL += ", [ProductGroup].[Description] AS ModelDescription"
            sSQL += " FROM [MFG_ProductionLineGroup] "
            sSQL += " INNER JOIN Param AS ProductLine ON MFG_ProductionLineGroup.ProductionLineId = ProductLine.ID"
            sSQL += " INNER JOIN Param AS ProductGroup ON MFG_ProductionLineGroup.ProductGroupId = ProductGroup.ID"
            ' sCondition is appended with no separator, so it must start with a space, as in "
            ' WHERE [MFG_ProductionLineGroup].[ID] = 3".
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the ID clause and hands it to the string overload. When no row matches, the caller
    ''' gets a new, empty object rather than Nothing.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineGroup(ByVal lMFG_ProductionLineGroupID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_ProductionLineGroup
        Dim typMFG_ProductionLineGroup As New cls_MFG_ProductionLineGroup
        Try
            typMFG_ProductionLineGroup = GetMFG_ProductionLineGroup(" WHERE [MFG_ProductionLineGroup].[ID] = " & CStr(lMFG_ProductionLineGroupID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typMFG_ProductionLineGroup
    End Function

    ''' <summary>
    ''' Returns the first matching row, or a new empty object when none match. When an exception is
    ''' caught, the function reaches its end with no Return, so the caller receives Nothing.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineGroup(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_ProductionLineGroup
        Dim results As New List(Of cls_MFG_ProductionLineGroup)
        Try
            Dim sSQL As String = GetSQL_MFG_ProductionLineGroup(typConnection, sSearchClause)
            results = Populate_MFG_ProductionLineGroupList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If results.Count > 0 Then Return results.Item(0)
            Return New cls_MFG_ProductionLineGroup
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns all matching rows, or an empty list when none match or the read fails.
    ''' </summary>
    Public Shared Function GetMFG_ProductionLineGroupList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_MFG_ProductionLineGroup)
        Dim results As New List(Of cls_MFG_ProductionLineGroup)
        Try
            Dim sSQL As String = GetSQL_MFG_ProductionLineGroup(typConnection, sSearchClause)
            results = Populate_MFG_ProductionLineGroupList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return results
    End Function

    ''' <summary>
    ''' Looks up the Param table, not MFG_ProductionLineGroup. The ByRef lID, sCode and sDescription
    ''' are filled, and True is returned, only when exactly one row matches. No rows, several rows
    ''' or a query error return False and leave the ByRef values untouched.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            sSQL += " SELECT "
            sSQL += "  [Param].[ID] "
            sSQL += ", [Param].[Code] "
            sSQL += ", [Param].[Description] "
            sSQL += " FROM [Param] "
            Dim dtsProgram As DataSet
            Select Case eSearch
                Case eSearchField.ID
                    ' For an ID search, the incoming lID is the key; sCode is not used.
                    sSQL += " WHERE [Param].[ID] = " & lID
                Case Else
                    sSQL += " WHERE "
                    Select Case eSearch
                        Case eSearchField.Code
                            ' The code value is passed through Str2SQL rather than being
                            ' concatenated raw.
                            sSQL += " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    End Select
            End Select
            dtsProgram = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsProgram)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' An ambiguous match returns False, so a code shared by several Param rows
                    ' cannot be resolved through this method.
                    If dtsProgram.Tables(0).Rows.Count > 1 Then Return False
                    With dtsProgram.Tables(0).Rows(0)
                        sCode = .Item("Code").ToString
                        sDescription = .Item("Description").ToString
                        ' lID is overwritten as well, so a search by Code also hands back the
                        ' row's ID.
                        lID = .Item("ID")
                        Return True
                    End With
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after a caught exception, or when DatasetIsEmpty gives a value none of the cases
        ' above handles.
        Return False
    End Function
End Class
