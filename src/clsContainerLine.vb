' Maps rows of FML_ContainerLine to cls_FML_ContainerLine objects by building SELECT, INSERT,
' UPDATE and DELETE text through string concatenation and running it through
' typConnection.dbcConnector. Reads go from GetSQL_FML_ContainerLine to GetDataSet to
' Populate_FML_ContainerLine, either for one line through GetFML_ContainerLine or for all of a
' container's lines through GetContainerLines and PopulateLines. Saving deletes every stored line
' of a container and inserts the in-memory lines again. Errors are reported through
' chlHandler.Err_Handler and become default objects, False, Nothing or a LogCriticalError
' statement instead of being rethrown.
Imports ADODB
Imports ICS_Functions.clsGeneralFunctions
Imports CentralHandlerLibrary

Public Class clsContainerLine

#Region "Populate Functions"
    ''' <summary>
    ''' Copies row lRow of the first table into a new line object, with DatasetIsEmpty choosing the
    ''' branch. Error is reported. False (rows present) fills the object. True (no rows) falls
    ''' through, so an empty result gives a line with zero numbers and empty strings. An exception,
    ''' such as lRow past the last row, is reported and the partly filled object is still returned.
    ''' </summary>
    Public Shared Function Populate_FML_ContainerLine(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_ContainerLine
        Dim typReturn As New cls_FML_ContainerLine
        Try
            Dim oDataRow As System.Data.DataRow
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    oDataRow = dtsDataset.Tables(0).Rows(lRow)
                    With typReturn
                        ' ID and ProductID use CLng, which throws on a DBNull column; the joined
                        ' columns below go through ToString and Val, so a null from a missing
                        ' product or unit row becomes an empty string or 0.
                        .ID = CLng(oDataRow("ID"))
                        .ProductID = CLng(oDataRow("ProductID"))
                        .Quantity = oDataRow("Quantity")
                        .ContainerID = oDataRow("ContainerID")
                        ._ProductCode = oDataRow("ProductCode").ToString
                        ._ProductDesc = oDataRow("ProductDesc").ToString
                        ._TraceabilityID = Val(oDataRow("TraceabilityID").ToString)
                        ._NonInventory = Val(oDataRow("NonInventory").ToString)
                        ._UOMID = Val(oDataRow("UOMID").ToString)
                        ._UOMCode = oDataRow("UOMCode").ToString
                        ._ProductShortDesc = oDataRow("ProductShortDesc").ToString
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
#End Region

#Region "Populate Particular Lines"
    Public Shared Sub PopulateLines(ByVal typContainer As cls_FML_Container, ByVal typConnection As clsConnectionVars)
        Try
            Dim i As Integer
            ' Clearing the array before the query means a failure below leaves the container with
            ' no lines rather than the lines it held before.
            ReDim typContainer.ContainerLines(-1)
            Dim dtsLine As DataSet = GetContainerLines(typContainer.ID, typConnection)
            gcmlFunction.MakeDefault(dtsLine, "")

            ' Sized from the row count: for example, 3 rows give ReDim(2), so indices 0 to 2, and
            ' each index is filled from the matching row by passing i as lRow.
            ReDim typContainer.ContainerLines(dtsLine.Tables(0).Rows.Count - 1)

            For i = 0 To dtsLine.Tables(0).Rows.Count - 1
                typContainer.ContainerLines(i) = Populate_FML_ContainerLine(dtsLine, typConnection, i)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Update Functions Update"
    ''' <summary>
    ''' Returns the ExecSQL result for the UPDATE text. A False result is reported with the
    ''' connector's stored error, and an exception is reported and leaves the result False.
    ''' </summary>
    Public Shared Function UpdateFML_ContainerLine(ByVal typFML_ContainerLine As cls_FML_ContainerLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_FML_ContainerLine(typFML_ContainerLine, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bolReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bolReturn

    End Function
#End Region

#Region "Update Functions Insert"
    ''' <summary>
    ''' Same flow as UpdateFML_ContainerLine but with the INSERT text, which leaves out the line's
    ''' ID.
    ''' </summary>
    Public Shared Function InsertFML_ContainerLine(ByVal typFML_ContainerLine As cls_FML_ContainerLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_FML_ContainerLine(typFML_ContainerLine, typConnection)
            bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If bolReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturn
    End Function
#End Region

#Region "SQL Insert"
    ''' <summary>
    ''' Values are appended as unquoted literals, giving for example INSERT INTO [FML_ContainerLine]
    ''' ( [ProductID], [Quantity], [ContainerID] ) VALUES ( 5, 3, 7 ). The underscore fields are not
    ''' written.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_ContainerLine(ByVal typFML_ContainerLine As cls_FML_ContainerLine, ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""
        Try
            With typFML_ContainerLine
                strReturn = " INSERT INTO [FML_ContainerLine] "
                strReturn &= " ( "
                strReturn &= "  [ProductID] "
                strReturn &= ", [Quantity] "
                strReturn &= ", [ContainerID] "
                strReturn &= " ) "
                strReturn &= " VALUES "
                strReturn &= " ( "
                strReturn &= "  " & .ProductID
                strReturn &= ", " & .Quantity
                strReturn &= ", " & .ContainerID
                strReturn &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller still gets runnable SQL, a call to LogCriticalError carrying
            ' this method's name, instead of a partial statement.
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function
#End Region
#Region "SQL Update"

    ''' <summary>
    ''' Writes every stored column except ID and keys the row on ID. A line with ID 12, ProductID 5,
    ''' Quantity 3 and ContainerID 7 yields UPDATE [FML_ContainerLine] SET [ProductID] = 5,
    ''' [Quantity] = 3, [ContainerID] = 7 WHERE [ID] = 12.
    ''' </summary>
    Friend Shared Function GetSQL_Update_FML_ContainerLine(ByVal typFML_ContainerLine As cls_FML_ContainerLine, ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""
        Try
            With typFML_ContainerLine
                strReturn = " UPDATE [FML_ContainerLine] "
                strReturn &= " SET "
                strReturn &= "  [ProductID] = " & .ProductID
                strReturn &= ", [Quantity] = " & .Quantity
                strReturn &= ", [ContainerID] = " & .ContainerID
                strReturn &= " WHERE "
                strReturn &= " [ID] "
                strReturn &= " = "
                strReturn &= .ID
            End With
        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function

#End Region

#Region "SQL Delete"
    ''' <summary>
    ''' The WHERE clause is on ContainerID, so the statement removes all lines of that container,
    ''' which SaveContainerLines relies on before it re-inserts them.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_ContainerLine(ByVal lContainerID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strReturn As String = ""
        Try
            strReturn = " DELETE [FML_ContainerLine] "
            strReturn &= " WHERE "
            strReturn &= " [ContainerID] = " & lContainerID

        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function
#End Region

#Region "SQL Select"
    ''' <summary>
    ''' sCondition is appended after the last join with no separator, so it must bring its own
    ''' leading space and keyword, as in GetContainerLines. The aliases ProductCode, ProductDesc,
    ''' TraceabilityID, NonInventory, UOMID, UOMCode and ProductShortDesc are the names
    ''' Populate_FML_ContainerLine reads.
    ''' </summary>
    Public Shared Function GetSQL_FML_ContainerLine(ByVal typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim strReturn As String = ""

        Try
            strReturn = " SELECT "

            strReturn &= "  [FML_ContainerLine].[ID] "
            strReturn &= ", [FML_ContainerLine].[ProductID] "
            strReturn &= ", [FML_ContainerLine].[Quantity] "
            strReturn &= ", [FML_ContainerLine].[ContainerID] "

            strReturn &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            strReturn &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "ProductDesc")
            strReturn &= ", Product.CostPrice "
            strReturn &= ", Product.TraceabilityID "
            strReturn &= ", Product.NonInventoryItem AS NonInventory "
            strReturn &= ", Product.SOH_UOMID AS UOMID "
            strReturn &= ", P_UOM.Code AS UOMCode "
            strReturn &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "ShortDescription", "Product", "Product_ML", "ProductShortDesc")

            strReturn &= " FROM [FML_ContainerLine] "
            ' The LEFT JOINs keep a line even when its product, translation or unit row is
            ' missing. The language filter sits in the ON clause, so a product with no translation
            ' does not drop the line.
            strReturn &= " LEFT JOIN Product ON Product.ID = FML_ContainerLine.ProductID "
            strReturn &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            strReturn &= " LEFT JOIN Param AS P_UOM ON P_UOM.ID = Product.SOH_UOMID "
            strReturn &= sCondition
        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturn
    End Function
#End Region

#Region "Query Functions"
    ''' <summary>
    ''' Populate_FML_ContainerLine gets the default lRow 0, so only the first returned row is used
    ''' when several lines match, and no match gives an empty line object.
    ''' </summary>
    Public Shared Function GetFML_ContainerLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_ContainerLine
        Dim typReturn As New cls_FML_ContainerLine
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FML_ContainerLine(typConnection, sSearchClause)

            typReturn = Populate_FML_ContainerLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function
#End Region

#Region "Get Particular Lines"
    ''' <summary>
    ''' Returns Nothing when DatasetIsEmpty reports Error, while an empty result comes back as a
    ''' dataset with zero rows. An exception is reported and falls through to End Function, which
    ''' also returns Nothing.
    ''' </summary>
    Public Shared Function GetContainerLines(ByVal lContainerID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        Try

            Dim sSQL As String = ""
            Dim dts As DataSet


            sSQL = GetSQL_FML_ContainerLine(typConnection, " WHERE ContainerID = " & lContainerID)
            dts = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return Nothing
            End Select
            gcmlFunction.SetDefault(dts, "")
            Return dts
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Save Lines"
    ''' <summary>
    ''' Replaces the container's stored lines with one DELETE and then one INSERT per in-memory
    ''' line, each run through ExecTransaction. The first failing statement returns False at once
    ''' and skips the remaining lines.
    ''' </summary>
    Public Shared Function SaveContainerLines(ByVal typContainer As cls_FML_Container, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim i As Integer
            Dim sSQL As String = ""

            ' A Nothing array becomes an empty one, so the loop runs zero times and saving only
            ' clears the stored lines.
            If typContainer.ContainerLines Is Nothing Then
                ReDim typContainer.ContainerLines(-1)
            End If
            sSQL = GetSQL_Delete_FML_ContainerLine(typContainer.ID, typConnection)
            If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False
            For i = 0 To typContainer.ContainerLines.Length - 1
                ' Whatever ContainerID a line carried, it is saved under this container's ID.
                typContainer.ContainerLines(i).ContainerID = typContainer.ID
                sSQL = GetSQL_Insert_FML_ContainerLine(typContainer.ContainerLines(i), typConnection)
                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function
#End Region

End Class
