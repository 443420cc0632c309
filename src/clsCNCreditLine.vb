' Maps credit-note lines between the TMS_CNCreditLine table and cls_TMS_CNCreditLine objects by
' building SQL text and reading result rows. Reads go from GetSQL_TMS_CNCreditLine through the
' connector's GetDataSet into Populate_TMS_CNCreditLine, either for one row or, via GetLines and
' PopulateLines, for every line of a credit. Saving replaces a credit's lines wholesale: one
' delete followed by one insert per line, sent together to ExecTransaction. Every method catches
' its errors and reports them through the connection's handler, so callers get a blank object,
' Nothing, False or a logging statement instead of an exception.
Imports System.Text

Public Class clsCNCreditLine

#Region " Populate Functions"

    ''' <summary>
    ''' Copies row lRow of the first table into a new line object; an empty dataset or a connector
    ''' error leaves the object with its defaults (IDs 0, Notes empty). Only Notes goes through
    ''' ToString, so a DBNull there becomes an empty string, while a DBNull in any other column
    ''' raises an error that is reported and leaves the object partly filled. GLAccountID comes from
    ''' the ExtraCharge join in GetSQL_TMS_CNCreditLine, so a dataset from another query must supply
    ''' that column too.
    ''' </summary>
    Public Shared Function Populate_TMS_CNCreditLine(ByVal dtsDataset As DataSet, _
                        ByVal typConnection As clsConnectionVars, _
                        Optional ByVal lRow As Long = 0) As cls_TMS_CNCreditLine
        Dim typTMS_CNCreditLine As New cls_TMS_CNCreditLine
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTMS_CNCreditLine.ID = .Item("ID")
                        typTMS_CNCreditLine.CNCreditID = .Item("CNCreditID")
                        typTMS_CNCreditLine.DebitLine = .Item("DebitLine")
                        typTMS_CNCreditLine.ConsignmentID = .Item("ConsignmentID")
                        typTMS_CNCreditLine.ChargeTypeID = .Item("ChargeTypeID")
                        typTMS_CNCreditLine.Notes = .Item("Notes").ToString
                        typTMS_CNCreditLine.DepotID = .Item("DepotID")
                        typTMS_CNCreditLine.ChargeQuantity = .Item("ChargeQuantity")
                        typTMS_CNCreditLine.ChargeRate = .Item("ChargeRate")
                        typTMS_CNCreditLine.LineTotal = .Item("LineTotal")
                        typTMS_CNCreditLine.Tax = .Item("Tax")
                        typTMS_CNCreditLine._GLAccountID = .Item("GLAccountID")
                    End With
                ' No exception was thrown here, so the connector's stored exception is what gets
                ' reported.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typTMS_CNCreditLine
    End Function

#End Region

#Region " Save Functions"

    ''' <summary>
    ''' Replaces every stored line of the credit with those in CreditLines. For credit 42 with two
    ''' lines, the batch is the delete for CNCreditID 42 followed by two INSERT statements, sent as
    ''' one string to ExecTransaction. An empty array still runs the delete and so removes all
    ''' stored lines. On an exception the function ends without a Return and yields False.
    ''' </summary>
    Public Shared Function SaveCNCreditLines(ByVal typCNCredit As cls_TMS_CNCredit, _
                                             ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String = ""
            Dim intLoop As Integer
            Dim sbdSQL As New StringBuilder

            If typCNCredit.CreditLines Is Nothing Then Return True
            sbdSQL.Append(GetSQL_Delete_TMS_CNCreditLine(typCNCredit.ID, typConnection))

            For intLoop = 0 To typCNCredit.CreditLines.Length - 1
                With typCNCredit
                    ' Each line is stamped with the parent ID before its insert is built, so lines
                    ' taken from another credit are saved under this one.
                    .CreditLines(intLoop).CNCreditID = .ID
                    ' Statements are appended without separators; each builder's text begins with
                    ' a space, which keeps adjacent statements apart.
                    sbdSQL.Append(GetSQL_Insert_TMS_CNCreditLine(.CreditLines(intLoop), typConnection))
                End With
            Next

            strSQL = sbdSQL.ToString
            Return typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT for every column except ID and GLAccountID. Long and enum fields are
    ''' concatenated as numbers, Notes goes through the connector's Str2SQL, and doubles use the
    ''' invariant culture so a rate of 12.5 stays 12.5 rather than 12,5, which would split into two
    ''' values. On failure the text is an EXEC LogCriticalError call naming this method, so a batch
    ''' built from it still holds a statement in that slot.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_CNCreditLine(ByVal typTMS_CNCreditLine As cls_TMS_CNCreditLine, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_CNCreditLine
                strSQL = " INSERT INTO [TMS_CNCreditLine] " & _
                " ( " & _
                "  [CNCreditID] " & _
                ", [DebitLine] " & _
                ", [ConsignmentID] " & _
                ", [ChargeTypeID] " & _
                ", [Notes] " & _
                ", [DepotID] " & _
                ", [ChargeQuantity] " & _
                ", [ChargeRate] " & _
                ", [LineTotal] " & _
                ", [Tax] " & _
                " ) " & _
                " VALUES " & _
                " ( " & _
                "  " & .CNCreditID & "" & _
                ", " & .DebitLine & "" & _
                ", " & .ConsignmentID & "" & _
                ", " & .ChargeTypeID & "" & _
                ", " & typConnection.dbcConnector.Str2SQL(.Notes) & "" & _
                ", " & .DepotID & "" & _
                ", " & Convert.ToString(.ChargeQuantity, Globalization.CultureInfo.InvariantCulture) & "" & _
                ", " & Convert.ToString(.ChargeRate, Globalization.CultureInfo.InvariantCulture) & "" & _
                ", " & Convert.ToString(.LineTotal, Globalization.CultureInfo.InvariantCulture) & "" & _
                ", " & Convert.ToString(.Tax, Globalization.CultureInfo.InvariantCulture) & "" & _
                " ) "
            End With
        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Uses the same column formatting as the insert, setting every column except ID and
    ''' GLAccountID on the row whose ID equals the line's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_CNCreditLine(ByVal typTMS_CNCreditLine As cls_TMS_CNCreditLine, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_CNCreditLine
                strSQL = " UPDATE [TMS_CNCreditLine] " & _
                " SET " & _
                "  [CNCreditID] = " & .CNCreditID & "" & _
                ", [DebitLine] = " & .DebitLine & "" & _
                ", [ConsignmentID] = " & .ConsignmentID & "" & _
                ", [ChargeTypeID] = " & .ChargeTypeID & "" & _
                ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & "" & _
                ", [DepotID] = " & .DepotID & "" & _
                ", [ChargeQuantity] = " & Convert.ToString(.ChargeQuantity, Globalization.CultureInfo.InvariantCulture) & "" & _
                ", [ChargeRate] = " & Convert.ToString(.ChargeRate, Globalization.CultureInfo.InvariantCulture) & "" & _
                ", [LineTotal] = " & Convert.ToString(.LineTotal, Globalization.CultureInfo.InvariantCulture) & "" & _
                ", [Tax] = " & Convert.ToString(.Tax, Globalization.CultureInfo.InvariantCulture) & "" & _
                " WHERE " & _
                " [ID] " & _
                " = " & .ID
            End With
        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Covers all lines of one credit; lCNCreditID 42 gives DELETE [TMS_CNCreditLine] WHERE
    ''' [CNCreditID] = 42. SaveCNCreditLines puts it first so only the following inserts remain.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_CNCreditLine(ByVal lCNCreditID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [TMS_CNCreditLine] " & _
            " WHERE " & _
            " [CNCreditID] = " & lCNCreditID
        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

#End Region

#Region " Get Functions"

    ''' <summary>
    ''' sCondition is appended raw after the last join, so it must start with a space and a clause
    ''' such as WHERE or ORDER BY; GetLines passes " WHERE CNCreditID = 42" for credit 42, and an
    ''' empty string selects every line.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CNCreditLine(ByVal sCondition As String, _
                            ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try
            ' The language filters sit inside the LEFT JOIN conditions, so a line with no
            ' translation for the current language is still returned. ChargeTypeCode,
            ' ChargeTypeDesc, DepotCode and ConsignmentNo are not read by
            ' Populate_TMS_CNCreditLine.
            strSQL = " SELECT " & _
            "  [TMS_CNCreditLine].[ID] " & _
            ", [TMS_CNCreditLine].[CNCreditID] " & _
            ", [TMS_CNCreditLine].[DebitLine] " & _
            ", [TMS_CNCreditLine].[ConsignmentID] " & _
            ", [TMS_CNCreditLine].[ChargeTypeID] " & _
            ", [TMS_CNCreditLine].[Notes] " & _
            ", [TMS_CNCreditLine].[DepotID] " & _
            ", [TMS_CNCreditLine].[ChargeQuantity] " & _
            ", [TMS_CNCreditLine].[ChargeRate] " & _
            ", [TMS_CNCreditLine].[LineTotal] " & _
            ", [TMS_CNCreditLine].[Tax] " & _
            ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", _
                    "ExtraCharge", "ExtraCharge_ML", "ChargeTypeCode") & _
            ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", _
                    "ExtraCharge", "ExtraCharge_ML", "ChargeTypeDesc") & _
            ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", _
                    "TMS_Depot", "TMS_Depot_ML", "DepotCode") & _
            ", TMS_Consignment.Consignment_Number AS ConsignmentNo " & vbNewLine & _
            ", ExtraCharge.GLAccountID " & _
            " FROM [TMS_CNCreditLine] " & _
            " LEFT JOIN ExtraCharge ON ExtraCharge.ID = TMS_CNCreditLine.ChargeTypeID " & _
            " LEFT JOIN ExtraCharge_ML ON ExtraCharge_ML.ExtraChargeID = ExtraCharge.ID " & _
            " AND ExtraCharge_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & _
            " LEFT JOIN TMS_Depot ON TMS_Depot.ID = TMS_CNCreditLine.DepotID " & _
            " LEFT JOIN TMS_Depot_ML ON (TMS_Depot_ML.DepotID = TMS_Depot.ID " & _
            " AND TMS_Depot_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ") " & _
            " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID = TMS_CNCreditLine.ConsignmentID " & sCondition

        Catch excError As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Only the first matching row becomes the object; no match or a failed query returns the blank
    ''' object.
    ''' </summary>
    Public Shared Function GetTMS_CNCreditLine(ByVal sSearchClause As String, _
                            ByVal typConnection As clsConnectionVars) As cls_TMS_CNCreditLine
        Dim typTMS_CNCreditLine As New cls_TMS_CNCreditLine
        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_CNCreditLine(sSearchClause, typConnection)
            typTMS_CNCreditLine = _
                    Populate_TMS_CNCreditLine(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return typTMS_CNCreditLine
    End Function

    ''' <summary>
    ''' Returns all lines of one credit as a dataset, including joined columns the line object has
    ''' no fields for. An empty result still comes back as a dataset with no rows; only the
    ''' connector's error state or an exception yields Nothing.
    ''' </summary>
    Public Shared Function GetLines(ByVal lCNCreditID As Long, _
                                    ByVal typConnection As clsConnectionVars) As DataSet
        Try
            Dim dtsDataSet As DataSet
            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_CNCreditLine(" WHERE CNCreditID = " & lCNCreditID, typConnection)
            dtsDataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case DBConnector.TrueFalseErrorType.True
                Case DBConnector.TrueFalseErrorType.False
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                    Return Nothing
            End Select

            gcmlFunction.SetDefault(dtsDataSet, "")
            Return dtsDataSet
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Fills CreditLines in row order, calling Populate_TMS_CNCreditLine with each row index.
    ''' </summary>
    Public Shared Sub PopulateLines(ByVal typCNCredit As cls_TMS_CNCredit, ByVal typConnection As clsConnectionVars)
        Try
            Dim dtsLines As DataSet
            Dim lLoop As Integer

            dtsLines = GetLines(typCNCredit.ID, typConnection)
            If dtsLines Is Nothing Then
                ' Nothing means "no line data", so a later save leaves the stored lines untouched.
                typCNCredit.CreditLines = Nothing
                Exit Sub
            End If

            ' Zero rows give a zero-length array, e.g. 3 rows give bounds 0 to 2.
            ReDim typCNCredit.CreditLines(dtsLines.Tables(0).Rows.Count - 1)
            For lLoop = 0 To dtsLines.Tables(0).Rows.Count - 1
                typCNCredit.CreditLines(lLoop) = Populate_TMS_CNCreditLine(dtsLines, typConnection, lLoop)
            Next
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
