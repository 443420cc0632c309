' Reads, builds and saves the rows that link a pickup/delivery area to its depots, and looks up
' depots for a text box through iGetDetails. The GetSQL_ functions only build SQL text.
' GetPickupDeliveryAreaDepot runs the select and passes the DataView to
' Populate_PickupDeliveryAreaDepot. SaveAreaDepots runs the delete builder and then the insert
' builder. Each shared function catches exceptions, reports them through
' typConnection.chlHandler.Err_Handler, and then returns a default object, False or a fallback SQL
' string.
Imports DBConnector
Imports CentralHandlerLibrary
Imports AdvancedTextBox

Public Class clsPickupDeliveryAreaDepot
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Copies row iRow of the view into a new object, which is returned even on failure. A view
    ''' with no table, or with fewer than iRow + 1 rows, gives default values: ID 0 and empty code
    ''' and name. For example, iRow 0 on an empty view returns the blank object. A missing table is
    ''' reported with the connector's last error; an out-of-range row is not reported.
    ''' </summary>
    Public Shared Function Populate_PickupDeliveryAreaDepot(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, ByVal iRow As Integer) As cls_PickupDeliveryAreaDepot

        Dim typPickupDeliveryAreaDepot As New cls_PickupDeliveryAreaDepot

        Try

            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dtvLines.Count > iRow Then
                With dtvLines.Item(iRow)
                    ' CLng and CInt throw on a DBNull column; the exception is reported and the
                    ' partly filled object is still returned.
                    typPickupDeliveryAreaDepot.ID = CLng(.Item("ID"))
                    typPickupDeliveryAreaDepot.PickupDeliveryAreaID = CLng(.Item("PickupDeliveryAreaID"))
                    typPickupDeliveryAreaDepot.DepotID = CLng(.Item("DepotID"))
                    ' The column is read as an integer and then cast to YesNoType, which mirrors
                    ' the CInt(.IsDefault) that the SQL builders write.
                    typPickupDeliveryAreaDepot.IsDefault = CType(CInt(.Item("IsDefault")), YesNoType)
                    ' DepotCode and DepotName exist only in the select from
                    ' GetSQL_PickupDeliveryAreaDepot, where they come from the joined depot
                    ' tables.
                    typPickupDeliveryAreaDepot._DepotCode = .Item("DepotCode").ToString
                    typPickupDeliveryAreaDepot._DepotName = .Item("DepotName").ToString
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPickupDeliveryAreaDepot

    End Function

    ''' <summary>
    ''' Replaces the area's depot links: every existing row for typPickupDeliveryArea.ID is deleted,
    ''' then each entry in Depots is inserted, with one ExecTransaction call per statement. With an
    ''' empty Depots list only the delete runs. If the delete fails, no insert is attempted.
    ''' </summary>
    Public Shared Function SaveAreaDepots(ByVal typPickupDeliveryArea As cls_PickupDeliveryArea, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnSuccess As Boolean
        Dim strSQL As String = ""

        Try
            strSQL = GetSQL_Delete_PickupDeliveryAreaDepot(typPickupDeliveryArea.ID, typConnection)
            blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            If blnSuccess Then
                For Each typPickupDeliveryAreaDepot As cls_PickupDeliveryAreaDepot In typPickupDeliveryArea.Depots
                    ' Each entry gets the area's ID just before its insert, so entries need not
                    ' carry it already; the entry's own ID is never written.
                    typPickupDeliveryAreaDepot.PickupDeliveryAreaID = typPickupDeliveryArea.ID
                    strSQL = GetSQL_Insert_PickupDeliveryAreaDepot(typPickupDeliveryAreaDepot, typConnection)
                    blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

                    ' The first failed insert returns False at once, after the delete and the
                    ' earlier inserts have already run.
                    If Not blnSuccess Then
                        Return False
                    End If
                Next
            End If

        Catch ex As Exception
            blnSuccess = False
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess
    End Function

#Region "PickupDeliveryAreaDepot"

    ''' <summary>
    ''' Values go in as numeric literals with no quoting. For example, area 7, depot 3 and IsDefault
    ''' 1 give VALUES ( 7, 3, 1 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_PickupDeliveryAreaDepot(ByVal typPickupDeliveryAreaDepot As cls_PickupDeliveryAreaDepot, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typPickupDeliveryAreaDepot

                strSQL = " INSERT INTO [PickupDeliveryAreaDepot] "
                strSQL &= " ( "
                strSQL &= "  [PickupDeliveryAreaID] "
                strSQL &= ", [DepotID] "
                strSQL &= ", [IsDefault] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & CStr(.PickupDeliveryAreaID)
                strSQL &= ", " & CStr(.DepotID)
                strSQL &= ", " & CStr(CInt(.IsDefault))
                strSQL &= " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text is an EXEC of LogCriticalError with this method's name,
            ' not empty SQL; the other builders do the same.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    Public Shared Function GetSQL_Update_PickupDeliveryAreaDepot(ByVal typPickupDeliveryAreaDepot As cls_PickupDeliveryAreaDepot, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            With typPickupDeliveryAreaDepot
                strSQL = " UPDATE [PickupDeliveryAreaDepot] "
                strSQL &= " SET "
                strSQL &= "  [PickupDeliveryAreaID] = " & CStr(.PickupDeliveryAreaID)
                strSQL &= ", [DepotID] = " & CStr(.DepotID)
                strSQL &= ", [IsDefault] = " & CStr(CInt(.IsDefault))
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= CStr(.ID)
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Deletes by PickupDeliveryAreaID, so all links of one area go at once, not a single link.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PickupDeliveryAreaDepot(ByVal lPickupDeliveryAreaID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " DELETE FROM [PickupDeliveryAreaDepot] "
            strSQL &= " WHERE "
            strSQL &= " [PickupDeliveryAreaID] = " & CStr(lPickupDeliveryAreaID)

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Wraps the joined select in a derived table so sCondition can filter on DepotCode and
    ''' DepotName as plain column names. sCondition is appended verbatim, so it must start with a
    ''' space and its own clause, such as " WHERE ..."; the empty default returns every link.
    ''' </summary>
    Public Shared Function GetSQL_PickupDeliveryAreaDepot(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT * FROM ("
            strSQL &= " SELECT " & vbNewLine
            strSQL &= "  PDAP.[ID] " & vbNewLine
            strSQL &= ", PDAP.[PickupDeliveryAreaID] " & vbNewLine
            strSQL &= ", PDAP.[DepotID] " & vbNewLine
            strSQL &= ", PDAP.[IsDefault] " & vbNewLine
            ' ISNULL uses the depot's text for the current language and falls back to the base
            ' depot row. With a missing depot both are NULL, which Populate turns into an empty
            ' string.
            strSQL &= ", ISNULL(DML.Code,D.Code) As DepotCode " & vbNewLine
            strSQL &= ", ISNULL(DML.Name,D.Name) As DepotName " & vbNewLine
            strSQL &= " FROM [PickupDeliveryAreaDepot] PDAP " & vbNewLine
            strSQL &= " LEFT JOIN TMS_Depot D ON D.ID = PDAP.DepotID " & vbNewLine
            strSQL &= " LEFT JOIN TMS_Depot_ML DML ON DML.DepotID = D.ID AND DML.LanguageID = " & CStr(sysInfo.CurrentLanguageID) & vbNewLine
            strSQL &= " ) AS [PickupDeliveryAreaDepot] "
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' An unknown ID yields the blank object with ID 0.
    ''' </summary>
    Public Shared Function GetPickupDeliveryAreaDepot(ByVal lPickupDeliveryAreaDepotID As Long, ByVal typConnection As clsConnectionVars) As cls_PickupDeliveryAreaDepot

        Dim typPickupDeliveryAreaDepot As New cls_PickupDeliveryAreaDepot

        Try

            typPickupDeliveryAreaDepot = GetPickupDeliveryAreaDepot(" WHERE [ID] = " & CStr(lPickupDeliveryAreaDepotID), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPickupDeliveryAreaDepot

    End Function

    ''' <summary>
    ''' Only row 0 is read, so a clause that matches several links returns whichever row the
    ''' database puts first.
    ''' </summary>
    Public Shared Function GetPickupDeliveryAreaDepot(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PickupDeliveryAreaDepot

        Dim typPickupDeliveryAreaDepot As New cls_PickupDeliveryAreaDepot

        Try

            Dim strSQL As String = ""
            strSQL = GetSQL_PickupDeliveryAreaDepot(typConnection, sSearchClause)
            typPickupDeliveryAreaDepot = Populate_PickupDeliveryAreaDepot(typConnection.dbcConnector.GetDataView(strSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPickupDeliveryAreaDepot

    End Function

#End Region

    ''' <summary>
    ''' Returns True and fills lID, sCode and sDescription through ByRef when exactly one depot
    ''' matches. The ID search reads TMS_Depot directly. The code and description searches consider
    ''' only the depots of the area whose ID is in sSearch1.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails

        Try

            Dim strSQL As String = ""

            If eSearch = eSearchField.ID Then
                strSQL = "SELECT TMS_Depot.ID, TMS_Depot.Code, TMS_Depot.Name AS Description FROM TMS_Depot "
            Else
                ' Gives one row per usable depot: the area's own DepotID when it is above 0,
                ' otherwise one row for each linked depot. TOP 2 is enough to tell a unique match
                ' from several matches.
                strSQL &= " SELECT TOP 2 * FROM ("
                strSQL &= " SELECT "
                strSQL &= "  CASE WHEN PickupDeliveryArea.DepotID > 0 THEN " & vbNewLine
                strSQL &= "       [HeaderDepot].[ID] " & vbNewLine
                strSQL &= "  ELSE " & vbNewLine
                strSQL &= "       [LinesDepot].[ID] " & vbNewLine
                strSQL &= "  END AS ID "
                strSQL &= ", CASE WHEN PickupDeliveryArea.DepotID > 0 THEN " & vbNewLine
                strSQL &= "       ISNULL([HeaderDepot_ML].[Code], [HeaderDepot].[Code]) " & vbNewLine
                strSQL &= "  ELSE " & vbNewLine
                strSQL &= "       ISNULL([LinesDepot_ML].[Code], [LinesDepot].[Code]) " & vbNewLine
                strSQL &= "  END AS Code "
                strSQL &= ", CASE WHEN PickupDeliveryArea.DepotID > 0 THEN " & vbNewLine
                strSQL &= "       ISNULL([HeaderDepot_ML].[Name], [HeaderDepot].[Name]) " & vbNewLine
                strSQL &= "  ELSE " & vbNewLine
                strSQL &= "       ISNULL([LinesDepot_ML].[Name], [LinesDepot].[Name]) " & vbNewLine
                strSQL &= "  END AS Description " & vbNewLine
                strSQL &= " , PickupDeliveryArea.ID AS PickupDeliveryAreaID " & vbNewLine
                strSQL &= "FROM [PickupDeliveryArea] " & vbNewLine
                strSQL &= " LEFT JOIN [PickupDeliveryAreaDepot] " & vbNewLine
                strSQL &= " ON [PickupDeliveryAreaDepot].[PickupDeliveryAreaID] = [PickupDeliveryArea].[ID]" & vbNewLine
                ' When the area has its own depot, this condition keeps link rows out of the join.
                ' For example, area 7 with DepotID 3 gives one row; with DepotID 0 and links to
                ' depots 4 and 5 it gives two rows.
                strSQL &= " AND ISNULL([PickupDeliveryArea].[DepotID], 0) <= 0 " & vbNewLine
                strSQL &= " LEFT JOIN TMS_Depot AS HeaderDepot ON HeaderDepot.ID = PickupDeliveryArea.DepotID " & vbNewLine
                strSQL &= " LEFT JOIN TMS_Depot_ML AS HeaderDepot_ML ON HeaderDepot_ML.DepotID = HeaderDepot.ID "
                strSQL &= " AND HeaderDepot_ML.LanguageID = " & CStr(sysInfo.CurrentLanguageID)
                strSQL &= " LEFT JOIN TMS_Depot AS LinesDepot ON LinesDepot.ID = PickupDeliveryAreaDepot.DepotID " & vbNewLine
                strSQL &= " LEFT JOIN TMS_Depot_ML AS LinesDepot_ML ON LinesDepot_ML.DepotID = LinesDepot.ID "
                strSQL &= " AND LinesDepot_ML.LanguageID = " & CStr(sysInfo.CurrentLanguageID)
                ' Val keeps leading digits, so "12abc" becomes 12 and non-numeric text becomes 0.
                strSQL &= " WHERE PickupDeliveryArea.ID = " & Val(sSearch1.ToString).ToString
                strSQL &= " ) AS Lines " & vbNewLine
            End If

            If eSearch = eSearchField.ID Then
                ' For the ID search the WHERE follows FROM TMS_Depot directly. Otherwise it
                ' filters the outer Lines table on the computed Code or Description.
                strSQL &= " WHERE [ID] = " & CStr(lID)
            Else

                strSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        strSQL &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        strSQL &= " [Description] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

            End If

            Dim dtsData As DataSet = chlHandler.DatabaseObject.GetDataSet(strSQL)

            ' On the integer result, -1 is reported with the last database error, 1 returns False
            ' silently, and 0 goes on to the row check.
            Select Case CInt(chlHandler.DatabaseObject.DatasetIsEmpty(dtsData))
                Case -1
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case 1
                    Return False
                Case 0
                    ' Several rows mean the search text matches more than one depot of the area,
                    ' so no single depot is chosen.
                    If dtsData.Tables(0).Rows.Count > 1 Then
                        Return False
                    Else
                        sCode = CType(dtsData.Tables(0).Rows(0).Item("Code"), String)
                        sDescription = CType(dtsData.Tables(0).Rows(0).Item("Description"), String)
                        lID = CType(dtsData.Tables(0).Rows(0).Item("ID"), Long)
                        Return True
                    End If
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after a caught exception; the ByRef outputs may be unchanged or only partly set.
        Return False

    End Function

End Class
