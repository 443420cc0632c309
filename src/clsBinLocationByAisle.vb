' Looks up aisles of a warehouse through the SQL statement stored in the grid configuration named
' 'frmBinLocationsbyAisleListbox', adding WHERE filters to it. GetAisleByAisleCode turns a numeric
' aisle into its alpha code, while GetDetails does the reverse for the text box lookup interface.
' Both get their base SQL from GetAisleGridCFG. On any exception each method passes it to the
' central handler and returns its starting value: an empty string, a new statement object or
' False.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports ICS_Enums


Public Class clsBinLocationByAisle
    Implements iGetDetails

    ''' <summary>
    ''' Gives an empty string when the warehouse ID is zero or negative, so callers that append it
    ''' must check the ID first, as GetAisleByAisleCode does.
    ''' </summary>
    Shared Function GetAisleWhereClause(lWarehouseID As Long,
                                        typConnection As clsConnectionVars
                                            ) As String
        Dim sWhereClause = ""
        Try
            If lWarehouseID > 0 Then
                sWhereClause &= "WarehouseID = " & lWarehouseID
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sWhereClause
    End Function
    Shared Function GetAisleByAisleCode(   iAisleCode As Integer,
                                    lWarehouseID As Long,
                                    typConnection As clsConnectionVars
                                       ) As String

        Dim sAlphaCode As String = ""

        Try

            Dim sSQLCode As String = GetAisleGridCFG(typConnection).SQL_Statement

            ' Example: aisle 3 in warehouse 5 adds " WHERE Aisle = 3 AND WarehouseID = 5" after
            ' the configured statement.
            sSQLCode &= " WHERE Aisle = " & iAisleCode
            If lWarehouseID > 0 Then
                sSQLCode &= " AND " & GetAisleWhereClause(lWarehouseID, typConnection)
            End If
            Dim dvAisleCode As DataView = typConnection.dbcConnector.GetDataView(sSQLCode)

            If dvAisleCode.Count > 0 Then
                ' Only the first matching row is read, so if several rows match, the first row
                ' returned decides the code.
                sAlphaCode = dvAisleCode.Item(0).Item("AlphaAisleCode")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sAlphaCode
    End Function
    Shared Function GetAisleGridCFG(typConnection As clsConnectionVars) As cls_SQLStatements
        Dim typReturnMe As New cls_SQLStatements
        Try
            ' Delegates to the Handler overload, which builds its own connection variables.
            typReturnMe = GetAisleGridCFG(typConnection.chlHandler)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typReturnMe
    End Function
    ''' <summary>
    ''' Needs only a Handler, which lets GetDetails use it without a clsConnectionVars.
    ''' </summary>
    Shared Function GetAisleGridCFG(chlHandler As Handler) As cls_SQLStatements
        Dim typReturnMe As New cls_SQLStatements
        Try
            Dim clsManageParameters As New ManageParameters.clsManageParameters
            clsManageParameters.CentralHandler = chlHandler
            Dim typConnection As clsConnectionVars = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, clsManageParameters)
            typReturnMe = clsGridInfo.GetSQLStatement("WHERE Name = 'frmBinLocationsbyAisleListbox'", typConnection)

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typReturnMe
    End Function


#Region " iGetDetails "
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Dim boolReturnMe As Boolean = False
        Try

            Dim sSQLCode As String = GetAisleGridCFG(chlHandler).SQL_Statement

            ' Val gives 0 for non-numeric text, so a bad search value filters on WarehouseID = 0.
            sSQLCode &= " WHERE WarehouseID = " & CLng(Val(sSearch1))

            Dim dvAisleCode As DataView = chlHandler.DatabaseObject.GetDataView(sSQLCode)
            ' Every aisle of the warehouse is fetched, and matching on the alpha code then happens
            ' in memory on the DataView.
            dvAisleCode.RowFilter = "AlphaAisleCode = " & chlHandler.DatabaseObject.Str2RowFilter(sCode)
            If dvAisleCode.Count > 0 Then
                ' The ByRef outputs are rewritten: lID becomes 1 for any match, sCode becomes the
                ' numeric aisle and sDescription the alpha code.
                lID = 1
                sCode = dvAisleCode.Item(0).Item("Aisle").ToString
                sDescription = dvAisleCode.Item(0).Item("AlphaAisleCode").ToString
                boolReturnMe = True
            End If

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return boolReturnMe
    End Function
#End Region

End Class
