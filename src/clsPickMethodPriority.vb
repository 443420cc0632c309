' Reads, builds and writes rows of the PickMethodPriority table, where each row ranks one pick
' method for a principal. Every statement is assembled as text by the GetSQL functions and run
' through typConnection.dbcConnector. Errors go to typConnection.chlHandler.Err_Handler instead of
' being thrown. Reads go from GetSQL_PickMethodPriority through GetDataSet, then either into
' Populate_PickMethodPriority for one object or back to the caller as a DataSet.
' SavePickMethodPriorities replaces a principal's whole set by joining one DELETE and one INSERT
' per list item into a single batch.
Imports DBConnector
Imports CentralHandlerLibrary
Imports System.Data.SqlClient

Public Class clsPickMethodPriority

#Region "Populate"
    ''' <summary>
    ''' Copies row lRow (the first row by default) of the first table into a new object.
    ''' DatasetIsEmpty gives a three-way answer: False fills the fields, and Error reports the
    ''' connector's stored exception. True, an empty dataset, matches no case, so the caller gets an
    ''' object with its defaults, for example ID 0 and PickMethodEnum Unknown. An lRow past the end
    ''' or a DBNull column throws; the Catch reports it and returns the partly filled object.
    ''' </summary>
    Public Shared Function Populate_PickMethodPriority(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_PickMethodPriority
        Dim typPickMethodPriority As New cls_PickMethodPriority
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typPickMethodPriority.ID = CLng(.Item("ID"))
                        typPickMethodPriority.PickMethodID = CLng(.Item("PickMethodID"))
                        typPickMethodPriority.PickMethodEnum = CInt(.Item("PickMethodEnum"))
                        typPickMethodPriority.Ranking = CInt(.Item("Ranking"))
                        typPickMethodPriority.PrincipalID = CLng(.Item("PrincipalID"))
                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPickMethodPriority
    End Function
#End Region

#Region "Write"
#Region "Update"
    ''' <summary>
    ''' Builds the UPDATE text and executes it. A False from ExecSQL is reported using the
    ''' connector's last error, and False is also returned when building or running the statement
    ''' throws.
    ''' </summary>
    Public Shared Function UpdatePickMethodPriority(ByVal typPickMethodPriority As cls_PickMethodPriority, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_PickMethodPriority(typPickMethodPriority, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bResult = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Same flow as UpdatePickMethodPriority but for a new row. The object's ID is not read, and
    ''' the new row's ID is not copied back into it.
    ''' </summary>
    Public Shared Function InsertPickMethodPriority(ByVal typPickMethodPriority As cls_PickMethodPriority, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_PickMethodPriority(typPickMethodPriority, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bResult = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function


#End Region

#Region "GetSQL"
    ''' <summary>
    ''' Values go in as bare numbers, so nothing needs quoting. For example, PickMethodID 3, enum
    ''' value 2, Ranking 1 and PrincipalID 7 give " ( 3, 2, 1, 7 ) ". The text starts with a space,
    ''' which lets SavePickMethodPriorities append it straight after another statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PickMethodPriority(ByVal typPickMethodPriority As cls_PickMethodPriority, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPickMethodPriority
                sSQL = " INSERT INTO [PickMethodPriority] "
                sSQL += " ( "
                sSQL += "  [PickMethodID] "
                sSQL += ", [PickMethodEnum] "
                sSQL += ", [Ranking] "
                sSQL += ", [PrincipalID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .PickMethodID
                sSQL += ", " & CInt(.PickMethodEnum)
                sSQL += ", " & .Ranking
                sSQL += ", " & .PrincipalID
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a LogCriticalError call carrying this method's name
            ' instead of half-built SQL, so executing the result still runs a complete statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Update_PickMethodPriority(ByVal typPickMethodPriority As cls_PickMethodPriority, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPickMethodPriority
                sSQL = " UPDATE [PickMethodPriority] "
                sSQL += " SET "
                sSQL += "  [PickMethodID] = " & .PickMethodID
                sSQL += ", [PickMethodEnum] = " & CInt(.PickMethodEnum)
                sSQL += ", [Ranking] = " & .Ranking
                sSQL += ", [PrincipalID] = " & .PrincipalID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' Rows are matched by ID alone, so the object must carry the ID of an existing
                ' row, such as one filled by Populate_PickMethodPriority.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Global With Query Clause"

    ''' <summary>
    ''' Returns the shared SELECT used by both Get functions, adding the principal's debtor name and
    ''' the pick method's code and description in the current language. sCondition is appended raw
    ''' after the last join, so it must carry its own WHERE keyword, for example " WHERE
    ''' PickMethodPriority.PrincipalID = 5 ". The default ORDER BY text has no leading space, so a
    ''' condition should end with a space.
    ''' </summary>
    Public Shared Function GetSQL_PickMethodPriority(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal sOrderBy As String = "") As String
        Dim sQuery As String = ""
        Try
            sQuery = " SELECT "
            sQuery &= "  [PickMethodPriority].[ID] "
            sQuery &= ", [PickMethodPriority].[PickMethodID] "
            sQuery &= ", [PickMethodPriority].[PickMethodEnum] "
            sQuery &= ", [PickMethodPriority].[Ranking] "
            sQuery &= ", [PickMethodPriority].[PrincipalID] "
            sQuery &= ", ISNULL(Debtor.DebtorName, ' ') AS PrincipalDesc "
            sQuery &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_PickMethod", "P_PickMethod_ML", "PickMethodCode")
            sQuery &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_PickMethod", "P_PickMethod_ML", "PickMethodDesc")
            sQuery &= " FROM [PickMethodPriority] "
            ' All joins are LEFT joins, so a row with no matching Param, translation, principal or
            ' debtor is still returned. ISNULL above turns a missing debtor name into a single
            ' space.
            sQuery &= " LEFT JOIN Param AS P_PickMethod ON P_PickMethod.ID = PickMethodPriority.PickMethodID "
            sQuery &= " LEFT JOIN Param_ML AS P_PickMethod_ML ON (P_PickMethod_ML.ParamID = P_PickMethod.ID "
            ' The language filter sits in the ON clause, so a missing translation leaves the ML
            ' columns null without dropping the row.
            sQuery &= " AND P_PickMethod_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sQuery &= " LEFT JOIN WMS_Principal PR ON PR.ID = PickMethodPriority.PrincipalID "
            sQuery &= " LEFT JOIN Debtor on PR.[CustomerID] = Debtor.[ID]  "

            sQuery &= sCondition

            ' An empty or Nothing sOrderBy falls back to ordering by Ranking. Any other value is
            ' appended unchanged and must include its own ORDER BY keyword.
            If sOrderBy <= "" Then
                sOrderBy = "Order By Ranking "
            End If
            sQuery &= sOrderBy

        Catch ex As Exception
            sQuery = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sQuery
    End Function


#End Region

#Region "Get"
    ''' <summary>
    ''' Runs the shared query and returns only its first row as an object. When nothing matches, the
    ''' object keeps its default values.
    ''' </summary>
    Public Shared Function GetPickMethodPriority(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal sOrderBy As String = "") As cls_PickMethodPriority
        Dim typPickMethodPriority As New cls_PickMethodPriority
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PickMethodPriority(typConnection, sSearchClause, sOrderBy)
            typPickMethodPriority = clsPickMethodPriority.Populate_PickMethodPriority(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPickMethodPriority
    End Function
#End Region
#End Region
    ''' <summary>
    ''' Replaces every row of lPrincipalID with the given list by sending one batch to
    ''' clsCommonFunctions.CompleteTransaction and returning its result. For principal 7 and two
    ''' items the text reads "DELETE ... WHERE PrincipalID = 7 INSERT INTO ... INSERT INTO ...". An
    ''' empty list sends only the DELETE, which clears the principal's rows. Inserted rows take
    ''' PrincipalID from each item, not from lPrincipalID.
    ''' </summary>
    Public Shared Function SavePickMethodPriorities(ByVal lstPickMethodPriority As List(Of cls_PickMethodPriority), ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = "DELETE FROM [PickMethodPriority] WHERE PrincipalID = " & lPrincipalID
            For i As Integer = 0 To lstPickMethodPriority.Count - 1
                sSQL &= GetSQL_Insert_PickMethodPriority(lstPickMethodPriority(i), typConnection)
            Next
            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns every matching row as a DataSet. Nothing comes back only on a connector error or an
    ''' exception. An empty result is still returned as a DataSet after passing through
    ''' gcmlFunction.SetDefault.
    ''' </summary>
    Public Shared Function GetPickMethodPriorities(ByVal sWhere As String, ByVal typConnection As clsConnectionVars, Optional ByVal sOrderBy As String = "") As DataSet
        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet
            sSQL = GetSQL_PickMethodPriority(typConnection, sWhere, sOrderBy)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            Else
                gcmlFunction.SetDefault(dtsDataset, "")
                Return dtsDataset
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
    End Function

End Class
