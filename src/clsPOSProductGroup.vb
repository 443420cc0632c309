' Reads and writes rows of the POSProductGroup table, each linking a POSProductID to a POSGroupID,
' using the connector and error handler carried by the connection object. Each write method runs
' one statement from a GetSQL_ builder in its own transaction. It commits on success and otherwise
' rolls back and reports. Reads pass a caller clause through GetSQL_POSProductGroup, fetch a
' DataSet, and map it either to one record with Populate_POSProductGroup or to a list with
' Populate_POSProductGroups. Errors are reported through the handler rather than thrown, leaving
' False, an empty string, a blank record or an empty list.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ManageParameters.clsParameter
Imports SystemPublicInterface
Imports SystemPublicInterface.cls_POSProductGroup

Public Class clsPOSProductGroup

    ''' <summary>
    ''' Maps one row of the first table into a new cls_POSProductGroup, choosing the row by iRow
    ''' (the first row by default). An empty result leaves the record at its default values. An iRow
    ''' past the last row throws before any field is set, so after the handler reports it the caller
    ''' still receives the blank record.
    ''' </summary>
    Public Shared Function Populate_POSProductGroup(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSProductGroup
        ' The record is built with the parameterless constructor, whereas the list version passes
        ' the connection.
        Populate_POSProductGroup = New cls_POSProductGroup
        Try
            Dim eEmptyDataset As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eEmptyDataset <> TrueFalseErrorType.Error Then
                If eEmptyDataset = TrueFalseErrorType.False Then
                    With dtsDataset.Tables(0).Rows(iRow)
                        Populate_POSProductGroup.ID = CLng(.Item("ID"))
                        Populate_POSProductGroup.POSProductID = CLng(.Item("POSProductID"))
                        Populate_POSProductGroup.POSGroupID = CLng(.Item("POSGroupID"))

                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Maps every row of the first table to a cls_POSProductGroup, keeping row order. An Error
    ''' state from DatasetIsEmpty is reported, and an empty dataset gives an empty list. The list is
    ''' declared outside the Try, so a conversion failure still returns the rows mapped before it.
    ''' </summary>
    Public Shared Function Populate_POSProductGroups(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_POSProductGroup)
        Dim typResult As New List(Of cls_POSProductGroup)
        Try
            Dim eEmptyDataset As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eEmptyDataset <> TrueFalseErrorType.Error Then
                If eEmptyDataset = TrueFalseErrorType.False Then
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typRecord As New cls_POSProductGroup(typConnection) With {
                            .ID = CLng(drwRow("ID"))
                        }
                        typRecord.ID = CLng(drwRow("ID"))
                        typRecord.POSProductID = CLng(drwRow("POSProductID"))
                        typRecord.POSGroupID = CLng(drwRow("POSGroupID"))

                        typResult.Add(typRecord)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typResult
    End Function

    ''' <summary>
    ''' Rewrites the product and group IDs of the row matching the object's ID inside one
    ''' transaction. It returns True only if both the execute and the commit succeed; otherwise the
    ''' transaction is rolled back and the connector's stored error is reported.
    ''' </summary>
    Public Shared Function UpdatePOSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As clsConnectionVars) As Boolean
        UpdatePOSProductGroup = False
        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            strSQL = clsPOSProductGroup.GetSQL_Update_POSProductGroup(typPOSProductGroup, typConnection)
            UpdatePOSProductGroup = typConnection.dbcConnector.ExecTransaction(strSQL)

            If UpdatePOSProductGroup Then
                UpdatePOSProductGroup = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not UpdatePOSProductGroup Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the link row in its own transaction. The generated key is not read back, so the
    ''' passed object's ID keeps whatever value it had before the call.
    ''' </summary>
    Public Shared Function InsertPOSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As clsConnectionVars) As Boolean
        InsertPOSProductGroup = False
        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            strSQL = clsPOSProductGroup.GetSQL_Insert_POSProductGroup(typPOSProductGroup, typConnection)
            InsertPOSProductGroup = typConnection.dbcConnector.ExecTransaction(strSQL)

            If InsertPOSProductGroup Then
                InsertPOSProductGroup = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not InsertPOSProductGroup Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' The connector's stored error is cleared after it is reported, which the delete
                ' path also does.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Deletes by the object's ID only, using the same commit-or-rollback flow as the insert.
    ''' </summary>
    Public Shared Function DeletePOSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As clsConnectionVars) As Boolean
        DeletePOSProductGroup = False
        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            strSQL = clsPOSProductGroup.GetSQL_Delete_POSProductGroup(typPOSProductGroup, typConnection)
            DeletePOSProductGroup = typConnection.dbcConnector.ExecTransaction(strSQL)

            If DeletePOSProductGroup Then
                DeletePOSProductGroup = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not DeletePOSProductGroup Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Both values are numeric and are appended directly, so product 3 and group 9 give a VALUES
    ''' list of 3, 9.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_POSProductGroup = ""
        Try
            With typPOSProductGroup
                GetSQL_Insert_POSProductGroup = " INSERT INTO [POSProductGroup] "
                GetSQL_Insert_POSProductGroup &= " ( "
                GetSQL_Insert_POSProductGroup &= "  [POSProductID] "
                GetSQL_Insert_POSProductGroup &= ", [POSGroupID] "
                GetSQL_Insert_POSProductGroup &= " ) "
                GetSQL_Insert_POSProductGroup &= " VALUES "
                GetSQL_Insert_POSProductGroup &= " ( "
                GetSQL_Insert_POSProductGroup &= "  " & .POSProductID
                GetSQL_Insert_POSProductGroup &= ", " & .POSGroupID
                GetSQL_Insert_POSProductGroup &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_POSProductGroup = ""
        End Try
    End Function
    ''' <summary>
    ''' Changes both link columns of the one row chosen by ID. For ID 5 the text ends with WHERE
    ''' [ID] = 5.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_POSProductGroup = ""
        Try
            With typPOSProductGroup
                GetSQL_Update_POSProductGroup = " UPDATE [POSProductGroup] "
                GetSQL_Update_POSProductGroup &= " SET "
                GetSQL_Update_POSProductGroup &= "  [POSProductID] = " & .POSProductID
                GetSQL_Update_POSProductGroup &= ", [POSGroupID] = " & .POSGroupID
                GetSQL_Update_POSProductGroup &= " WHERE "
                GetSQL_Update_POSProductGroup &= " [ID] "
                GetSQL_Update_POSProductGroup &= " = " & .ID

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_POSProductGroup = ""
        End Try
    End Function

    Public Shared Function GetSQL_Delete_POSProductGroup(ByVal typPOSProductGroup As cls_POSProductGroup, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_POSProductGroup = ""
        Try
            GetSQL_Delete_POSProductGroup = " DELETE [POSProductGroup] "
            GetSQL_Delete_POSProductGroup &= " WHERE "
            GetSQL_Delete_POSProductGroup &= " [ID] = " & typPOSProductGroup.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_POSProductGroup = ""
        End Try
    End Function

    ''' <summary>
    ''' Selects the three columns under the alias PPG and places sCondition between the FROM and the
    ''' GROUP BY. The condition can therefore only be a WHERE clause, because an ORDER BY placed
    ''' there would come before GROUP BY. Bare names such as [ID] still resolve, since only one
    ''' table is in the FROM.
    ''' </summary>
    Public Shared Function GetSQL_POSProductGroup(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_POSProductGroup = ""
        Try
            GetSQL_POSProductGroup = " SELECT "
            GetSQL_POSProductGroup &= "  [PPG].[ID] "
            GetSQL_POSProductGroup &= ", [PPG].[POSProductID] "
            GetSQL_POSProductGroup &= ", [PPG].[POSGroupID] "


            GetSQL_POSProductGroup &= " FROM [POSProductGroup] [PPG] "

            GetSQL_POSProductGroup &= sCondition
            ' Grouping by every selected column returns each distinct combination once, so
            ' identical rows collapse into one.
            GetSQL_POSProductGroup &= " GROUP BY "
            GetSQL_POSProductGroup &= "  [PPG].[ID] "
            GetSQL_POSProductGroup &= ", [PPG].[POSProductID] "
            GetSQL_POSProductGroup &= ", [PPG].[POSGroupID] "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_POSProductGroup = ""
        End Try
    End Function

    ''' <summary>
    ''' Wraps the ID in WHERE [ID] = n and delegates to the string overload. For example, ID 15
    ''' becomes WHERE [ID] = 15, which lands just before the GROUP BY.
    ''' </summary>
    Public Shared Function GetPOSProductGroup(ByVal lPOSProductGroupID As Long, ByVal typConnection As clsConnectionVars) As cls_POSProductGroup
        GetPOSProductGroup = New cls_POSProductGroup
        Try
            GetPOSProductGroup = clsPOSProductGroup.GetPOSProductGroup(" WHERE [ID] = " & lPOSProductGroupID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns the first matching row. When nothing matches, Populate_POSProductGroup returns a
    ''' blank record without raising, so the caller gets that blank record and no error is reported.
    ''' </summary>
    Public Shared Function GetPOSProductGroup(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSProductGroup
        GetPOSProductGroup = New cls_POSProductGroup
        Try
            Dim strSQL As String = ""
            strSQL = clsPOSProductGroup.GetSQL_POSProductGroup(typConnection, sSearchClause)

            GetPOSProductGroup = clsPOSProductGroup.Populate_POSProductGroup(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Returns every matching link as a list, which is empty when nothing matches or on error. For
    ''' example, passing WHERE [POSProductID] = 3 lists the group links of product 3.
    ''' </summary>
    Public Shared Function GetPOSProductGroups(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSProductGroup)
        GetPOSProductGroups = New List(Of cls_POSProductGroup)
        Try
            Dim strSQL As String = ""
            strSQL = clsPOSProductGroup.GetSQL_POSProductGroup(typConnection, sSearchClause)

            GetPOSProductGroups = clsPOSProductGroup.Populate_POSProductGroups(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
