' Maps POS group rows between the database and cls_POSGroup objects, and builds the SQL that
' reads, inserts, updates and deletes them. Every read goes through GetSQL_POSGroup, which joins
' each group to its screen links, runs through the connector's GetDataSet, and is turned into
' objects by Populate_POSGroup or Populate_POSGroups. Each write opens a transaction on the shared
' connector, runs the SQL from the matching GetSQL_ builder, commits only if that SQL succeeded,
' and otherwise rolls back and reports to the connection's error handler. Errors are reported
' through chlHandler rather than thrown, so callers get an empty object, an empty list, an empty
' string or False instead of an exception.
Imports System.Text
Imports DBConnector

Imports ICS_Enums

Public Class clsPOSGroup

    ''' <summary>
    ''' Builds a single group from row iRow of the first table. The Error case reports the problem
    ''' and then falls through to return the empty object created above. If iRow is past the last
    ''' row, or ID or POSScreenID holds DBNull, the exception is caught and a partly filled object
    ''' is returned.
    ''' </summary>
    Public Shared Function Populate_POSGroup(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSGroup
        Dim typPOSGroup As New cls_POSGroup
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                         , typConnection.dbcConnector.GetErrorException _
                                                         , MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    Return typPOSGroup
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' ID and POSScreenID are taken from the untyped Item value by implicit
                        ' conversion, while Name and Description go through ToString so that a
                        ' DBNull value becomes an empty string.
                        typPOSGroup.ID = .Item("ID")
                        typPOSGroup.POSScreenID = .Item("POSScreenID")
                        typPOSGroup.Name = .Item("Name").ToString
                        typPOSGroup.Description = .Item("Description").ToString

                        ' ReferenceTypeID does not come from the row. It is looked up in the
                        ' parameter table for the POS_Group attribute reference, so every group
                        ' gets the same value for as long as that parameter row stays the same.
                        typPOSGroup.ReferenceTypeID = clsParamVar.GetClass(typConnection _
                                                                         , clsParamName.POSAttributeReference _
                                                                         , ManageParameters.ReturnTypes.NumField1 _
                                                                         , ePOSAttributeReference.POS_Group _
                                                                         , False).ID
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
        End Try

        Return typPOSGroup
    End Function


    ''' <summary>
    ''' Same mapping as Populate_POSGroup, but for every row of the first table. Because the SELECT
    ''' joins to POSGroupScreen, a group linked to two screens comes back as two entries with the
    ''' same ID and different POSScreenID values. If a row throws, the loop stops and the groups
    ''' added before it are still returned.
    ''' </summary>
    Public Shared Function Populate_POSGroups(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_POSGroup)
        Dim lstPOSGroup As New List(Of cls_POSGroup)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                          , typConnection.dbcConnector.GetErrorException _
                                                          , MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    Return lstPOSGroup
                Case TrueFalseErrorType.False

                    For Each row As DataRow In dtsDataset.Tables(0).Rows

                        ' Unlike Populate_POSGroup, this uses the constructor that takes the
                        ' connection.
                        Dim typPOSGroup As New cls_POSGroup(typConnection)

                        typPOSGroup.ID = row.Item("ID")
                        With row
                            typPOSGroup.ID = .Item("ID")
                            typPOSGroup.POSScreenID = .Item("POSScreenID")
                            typPOSGroup.Name = .Item("Name").ToString
                            typPOSGroup.Description = .Item("Description").ToString

                            ' The parameter lookup runs again for each row even though its
                            ' arguments never change inside the loop.
                            typPOSGroup.ReferenceTypeID = clsParamVar.GetClass(typConnection _
                                                                             , clsParamName.POSAttributeReference _
                                                                             , ManageParameters.ReturnTypes.NumField1 _
                                                                             , ePOSAttributeReference.POS_Group _
                                                                             , False).ID
                        End With
                        lstPOSGroup.Add(typPOSGroup)
                    Next row
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
        End Try
        Return lstPOSGroup
    End Function

    ''' <summary>
    ''' Saves the group row and then its data bindings within one transaction. Only the result of
    ''' the UPDATE decides whether the transaction is committed. When the commit succeeds, the
    ''' function returns True.
    ''' </summary>
    Public Shared Function UpdatePOSGroup(ByVal typPOSGroup As cls_POSGroup, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            'Save class at table
            sSQL = GetSQL_Update_POSGroup(typPOSGroup, typConnection)
            ' ExecTransaction returns whether the statement ran; the commit below depends on this
            ' value.
            blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            'Save data bindings
            clsPOSDataBinding.SavePOSDataBindings(typPOSGroup.ID, typPOSGroup.ReferenceTypeID, typConnection, typPOSGroup.DataBindingList)

            ' The commit result replaces blnResult, so a failed commit also leads to the rollback
            ' and error report below.
            If blnResult Then
                blnResult = typConnection.dbcConnector.CommitTransaction
            End If
            If Not blnResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                     , typConnection.dbcConnector.GetErrorException _
                                                     , MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception in any step, including while saving the data bindings, rolls back
            ' everything done since BeginTransaction.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Inserts the group and then its attributes and data bindings. The children are written after
    ''' the group row because they need the new group's ID as their ReferenceID.
    ''' </summary>
    Public Shared Function InsertPOSGroup(ByVal typPOSGroup As cls_POSGroup, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_POSGroup(typPOSGroup, typConnection)
            blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Read right after the INSERT so that the ID generated by the database is on the
            ' object before the children are stamped with it. The caller's object keeps this ID
            ' even if the transaction is later rolled back.
            typPOSGroup.ID = typConnection.dbcConnector.Identity

            ' Get Reference Type for Attributes
            typPOSGroup.ReferenceTypeID = clsParamVar.GetClass(typConnection, clsParamName.POSAttributeReference _
                                                                    , ManageParameters.ReturnTypes.NumField1, ePOSAttributeReference.POS_Group, False).ID

            ' Each attribute is given the new group ID and the POS_Group reference type, then
            ' inserted. The return value of InsertPOSAttribute is not used in deciding the commit.
            For Each pAttribute As cls_POSAttribute In typPOSGroup.AttributeList
                pAttribute.ReferenceID = typPOSGroup.ID
                pAttribute.ReferenceTypeID = typPOSGroup.ReferenceTypeID
                clsPOSAttribute.InsertPOSAttribute(pAttribute, typConnection)
            Next

            ' The same stamping is done for the data bindings, using the ReferenceTypeID set just
            ' above.
            For Each pDataBinding As cls_POSDataBinding In typPOSGroup.DataBindingList
                pDataBinding.ReferenceID = typPOSGroup.ID
                pDataBinding.ReferenceTypeID = typPOSGroup.ReferenceTypeID
                clsPOSDataBinding.InsertPOSDataBinding(pDataBinding, typConnection)
            Next

            If blnResult Then
                blnResult = typConnection.dbcConnector.CommitTransaction
            End If
            If Not blnResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                     , typConnection.dbcConnector.GetErrorException _
                                                     , MsgBoxStyle.Critical)
                ' The connector's stored error is cleared after it has been reported, so that it
                ' is not reported again by a later caller.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Deletes the POSGroup row matching the object's ID, with the same commit, rollback and report
    ''' pattern as the insert. Only the POSGroup table is touched here.
    ''' </summary>
    Public Shared Function DeletePOSGroup(ByVal typPOSGroup As cls_POSGroup, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Delete_POSGroup(typPOSGroup, typConnection)
            blnResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnResult Then
                blnResult = typConnection.dbcConnector.CommitTransaction
            End If
            If Not blnResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                     , typConnection.dbcConnector.GetErrorException _
                                                     , MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Only Name and Description are written. The ID is left to the database and read back through
    ''' the connector's Identity in InsertPOSGroup. On an exception the empty string is returned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSGroup(ByVal typPOSGroup As cls_POSGroup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSGroup

                sSQL = " INSERT INTO [POSGroup] "
                sSQL &= " ( "
                sSQL &= "  [Name] "
                sSQL &= ", [Description] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Both text values go through the connector's Str2SQL before being placed in the
                ' statement.
                sSQL &= " " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= " ) "

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites Name and Description for one group. The ID is appended as a number, so ID 12 gives
    ''' a statement ending in " WHERE  [ID]  = 12".
    ''' </summary>
    Public Shared Function GetSQL_Update_POSGroup(ByVal typPOSGroup As cls_POSGroup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typPOSGroup
                sSQL = " UPDATE [POSGroup] "
                sSQL &= " SET "
                sSQL &= " [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' For ID 7 this produces " DELETE [POSGroup]  WHERE  [ID] = 7". The string is empty only if
    ''' building it threw.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSGroup(ByVal typPOSGroup As cls_POSGroup, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [POSGroup] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPOSGroup.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Base SELECT shared by every reader in this class. The column list matches what the Populate
    ''' functions read. The INNER JOIN to POSGroupScreen means a group with no screen link is never
    ''' returned. sCondition is appended as is, so it must begin with its own WHERE or JOIN keyword
    ''' and use the PG and PGS aliases.
    ''' </summary>
    Public Shared Function GetSQL_POSGroup(ByVal typConnection As clsConnectionVars _
                                       , Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  [PG].[ID] "
            sSQL &= ", [PGS].[POSScreenID] "
            sSQL &= ", [PG].[Name] "
            sSQL &= ", [PG].[Description] "
            sSQL &= " FROM [POSGroup] [PG] "
            sSQL &= " INNER JOIN [POSGroupScreen] [PGS] ON [PGS].[POSGroupID] = [PG].[ID] "
            sSQL &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up a group by ID. For ID 7 the clause is " WHERE [PG].[ID] = 7". If no row matches,
    ''' the result is an empty cls_POSGroup with default values.
    ''' </summary>
    Public Shared Function GetPOSGroup(ByVal lPOSGroupID As Long, ByVal typConnection As clsConnectionVars) As cls_POSGroup
        Dim typPOSGroup As New cls_POSGroup
        Try
            typPOSGroup = GetPOSGroup(" WHERE [PG].[ID] = " & lPOSGroupID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
        End Try
        Return typPOSGroup
    End Function

    ''' <summary>
    ''' Only row 0 is mapped, so when a group is linked to several screens, the screen that appears
    ''' first in the result decides POSScreenID.
    ''' </summary>
    Public Shared Function GetPOSGroup(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSGroup
        Dim typPOSGroup As New cls_POSGroup
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSGroup(typConnection, sSearchClause)

            typPOSGroup = Populate_POSGroup(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
        End Try

        Return typPOSGroup
    End Function

    ''' <summary>
    ''' Returns one entry per group and screen pair that matches sSearchClause. An empty clause
    ''' returns every linked group.
    ''' </summary>
    Public Shared Function GetPOSGroups(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSGroup)
        Dim lstPOSGroups As New List(Of cls_POSGroup)
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSGroup(typConnection, sSearchClause)

            lstPOSGroups = Populate_POSGroups(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
        End Try

        Return lstPOSGroups
    End Function

    ''' <summary>
    ''' Finds the groups on one screen that this machine and this employee may use. The screen must
    ''' belong to an active terminal group that lists this machine's name. The group must be granted
    ''' to an employee group through POSEmployeeGroupFunction.
    ''' </summary>
    Public Shared Function GetPOSGroupsForEmployee(ByVal lEmployeeID As Long, ByVal lPOSScreenID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_POSGroup)
        Dim lstPOSGroups As New List(Of cls_POSGroup)
        Try
            Dim sbQuery As New Text.StringBuilder

            ' No condition is passed, so the extra JOINs can follow the base FROM clause directly
            ' before the WHERE added below.
            sbQuery.AppendLine(GetSQL_POSGroup(typConnection))
            sbQuery.AppendLine("INNER JOIN POSScreen PS ON PS.ID = PGS.POSScreenID")
            sbQuery.AppendLine("INNER JOIN POSTerminalGroupScreen PSTGS ON PS.ID = PSTGS.POSScreenID")
            sbQuery.AppendLine("INNER JOIN POSTerminalGroupMachine PSTGM ON PSTGM.POSTerminalGroupID = PSTGS.POSTerminalGroupID")
            ' Matches the grant's ReferenceTypeID against the same parameter row that the Populate
            ' functions use for ReferenceTypeID, chosen by the POS_Group enum value in NumField1.
            sbQuery.AppendLine("INNER JOIN POSEmployeeGroupFunction PEGF ON PEGF.ReferenceID = PG.ID AND PEGF.ReferenceTypeID = (SELECT ID FROM Param WHERE Param = 'POS_ATTRIBUTE_REFERENCE' AND NumField1 = " & ePOSAttributeReference.POS_Group & ")")
            sbQuery.AppendLine("INNER JOIN POSEmployeeGroup PEG ON PEG.ID = PEGF.POSEmployeeGroupID")
            sbQuery.AppendLine("LEFT JOIN POSEmployeeGroupEmployee PEGE ON PEGE.POSEmployeeGroupID = PEG.ID")
            sbQuery.AppendLine("WHERE	PSTGM.MachineName = " & typConnection.dbcConnector.Str2SQL(Environment.MachineName.ToString))
            sbQuery.AppendLine("AND PSTGM.Active = " & 1)
            sbQuery.AppendLine("AND PGS.POSScreenID = " & lPOSScreenID.ToString)

            ' An employee ID of 0 selects the employee groups flagged NotLoggedInGroup. Any other
            ' ID requires membership through POSEmployeeGroupEmployee. Because that filter sits in
            ' WHERE, rows from the LEFT JOIN that have no matching employee are dropped.
            If lEmployeeID = 0 Then
                sbQuery.AppendLine("AND PEG.NotLoggedInGroup = " & 1)
            Else
                sbQuery.AppendLine("AND PEGE.EmployeeID = " & lEmployeeID)
            End If

            ' Grouping on every selected column folds away the duplicate rows produced when one
            ' group is reachable through several terminal groups, employee groups or grants.
            sbQuery.AppendLine("GROUP BY [PG].[ID], [PGS].[POSScreenID], [PG].[Name], [PG].[Description]")

            lstPOSGroups = Populate_POSGroups(typConnection.dbcConnector.GetDataSet(sbQuery.ToString), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
        End Try

        Return lstPOSGroups
    End Function

    ''' <summary>
    ''' Same query as the single-screen overload, but for a set of screens. A group linked to more
    ''' than one of the screens is returned once for each screen.
    ''' </summary>
    Public Shared Function GetPOSGroupsForEmployee(ByVal lEmployeeID As Long, ByVal lstPOSScreenIDs As List(Of Long), ByVal typConnection As clsConnectionVars) As List(Of cls_POSGroup)
        Dim lstPOSGroups As New List(Of cls_POSGroup)
        Try
            Dim sbQuery As New Text.StringBuilder

            ' Joins the IDs with commas, so {3, 5, 9} becomes "3, 5, 9" and {3} becomes "3". An
            ' empty list makes Aggregate throw; that error is reported by the Catch and an empty
            ' list is returned.
            Dim sPOSScreenIDs As String = lstPOSScreenIDs.Select(Function(x) x.ToString).Aggregate(Function(y, z) y & ", " & z)

            sbQuery.AppendLine(GetSQL_POSGroup(typConnection))
            sbQuery.AppendLine("INNER JOIN POSScreen PS ON PS.ID = PGS.POSScreenID")
            sbQuery.AppendLine("INNER JOIN POSTerminalGroupScreen PSTGS ON PS.ID = PSTGS.POSScreenID")
            sbQuery.AppendLine("INNER JOIN POSTerminalGroupMachine PSTGM ON PSTGM.POSTerminalGroupID = PSTGS.POSTerminalGroupID")
            sbQuery.AppendLine("INNER JOIN POSEmployeeGroupFunction PEGF ON PEGF.ReferenceID = PG.ID AND PEGF.ReferenceTypeID = (SELECT ID FROM Param WHERE Param = 'POS_ATTRIBUTE_REFERENCE' AND NumField1 = " & ePOSAttributeReference.POS_Group & ")")
            sbQuery.AppendLine("INNER JOIN POSEmployeeGroup PEG ON PEG.ID = PEGF.POSEmployeeGroupID")
            sbQuery.AppendLine("LEFT JOIN POSEmployeeGroupEmployee PEGE ON PEGE.POSEmployeeGroupID = PEG.ID")
            sbQuery.AppendLine("WHERE	PSTGM.MachineName = " & typConnection.dbcConnector.Str2SQL(Environment.MachineName.ToString))
            sbQuery.AppendLine("AND PSTGM.Active = " & 1)
            ' The joined IDs form the IN list, giving for example "AND PGS.POSScreenID IN (3, 5,
            ' 9)".
            sbQuery.AppendLine("AND PGS.POSScreenID IN (" & sPOSScreenIDs & ")")

            If lEmployeeID = 0 Then
                sbQuery.AppendLine("AND PEG.NotLoggedInGroup = " & 1)
            Else
                sbQuery.AppendLine("AND PEGE.EmployeeID = " & lEmployeeID)
            End If

            sbQuery.AppendLine("GROUP BY [PG].[ID], [PGS].[POSScreenID], [PG].[Name], [PG].[Description]")

            lstPOSGroups = Populate_POSGroups(typConnection.dbcConnector.GetDataSet(sbQuery.ToString), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
        End Try

        Return lstPOSGroups
    End Function

    ''' <summary>
    ''' Checks whether a group named sCode exists, ignoring the group whose ID is lExceptID. When
    ''' lExceptID is left out it is 0, so every ID counts. Because the query uses the base join,
    ''' only groups linked to at least one screen are found.
    ''' </summary>
    Public Shared Function IsExist_POSGroup(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = Nothing) As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSGroup(typConnection, " WHERE [PG].[Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [PG].[ID] <> " & lExceptID)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A non-empty result means the name is taken. An empty result, or an error reported by
            ' the connector, gives False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                         , typConnection.dbcConnector.GetErrorException _
                                                         , MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name _
                                                 , ex _
                                                 , MsgBoxStyle.Critical)
        End Try

        ' Reached only when an exception was caught above, so it returns False.
        Return blnResult
    End Function

End Class
