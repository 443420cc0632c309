' Maps MFG_JobExtMovement rows, joined to their job operation, to cls_MFG_JobExtMovement objects
' and builds SQL to select, insert, update and delete them. GetMFGJobExtMovements runs the joined
' SELECT for one job, ordered by operation number, and returns a DataView.
' Populate_MFG_JobExtMovement reads one row of such a view, and PopulateExtMovementLines combines
' the two to fill a job's ExternalMovementLines array. The select also derives a PendingQty for
' each line from the operation quantity. Each method except the constructor catches its exceptions
' and reports them through the shared handler.
Imports DBConnector

Public Class clsMFGJobExtMovement

#Region " General Code "
    Private _chlHandler As CentralHandlerLibrary.Handler
    Private _dbcConnector As DBConnector.iDatabaseInterface
    Private _prmParam As New ManageParameters.clsManageParameters
    Private _mlpProcessor As Multilingual.Processor
    Private _typConnectionVars As clsConnectionVars

    ''' <summary>
    ''' Takes from the connection vars the handler used for error reporting and the current
    ''' language, and the connector used to format and run SQL.
    ''' </summary>
    Sub New(typConnection As clsConnectionVars)
        _typConnectionVars = typConnection
        _chlHandler = typConnection.chlHandler
        _dbcConnector = typConnection.dbcConnector
        _prmParam = typConnection.prmParameters
        _mlpProcessor = typConnection.mlpProcessor
    End Sub

#End Region

#Region " CRUD Code "
    ''' <summary>
    ''' Reads row lRow of the view into a new object, so the row order follows the view. A Nothing
    ''' view, which GetMFGJobExtMovements returns after a failed query, reports the connector's last
    ''' error and yields a default object.
    ''' </summary>
    Public Function Populate_MFG_JobExtMovement(dtvView As DataView, Optional lRow As Long = 0) As cls_MFG_JobExtMovement
        Dim typMFG_JobExtMovement As New cls_MFG_JobExtMovement
        Dim dtrDataRow As DataRowView

        Try
            If dtvView Is Nothing Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                dtrDataRow = dtvView(lRow)
                typMFG_JobExtMovement.ID = dtrDataRow.Item("ID")
                typMFG_JobExtMovement.JobID = dtrDataRow.Item("JobID")
                typMFG_JobExtMovement.OperationID = dtrDataRow.Item("OperationID")
                typMFG_JobExtMovement.ReadyQty = dtrDataRow.Item("ReadyQty")
                typMFG_JobExtMovement.OffsiteQty = dtrDataRow.Item("OffsiteQty")
                typMFG_JobExtMovement.SurplusQty = dtrDataRow.Item("SurplusQty")
                typMFG_JobExtMovement.ProcessedQty = dtrDataRow.Item("ProcessedQty")
                ' Only DateRequired is checked for DBNull. A null in any other column throws on
                ' assignment, and the catch returns the object filled so far.
                If Not IsDBNull(dtrDataRow.Item("DateRequired")) Then typMFG_JobExtMovement.DateRequired = dtrDataRow.Item("DateRequired")

                dtrDataRow = Nothing
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_JobExtMovement
    End Function

    Function GetSQL_Insert_MFG_JobExtMovement(typMFG_JobExtMovement As cls_MFG_JobExtMovement) As String
        Dim insSQL As String = ""

        Try
            ' Columns and values are matched by position and must keep the same order, and ID is
            ' not written. Quantities use invariant culture, so a value like 2.5 keeps its dot.
            With typMFG_JobExtMovement
                insSQL = " INSERT INTO [MFG_JobExtMovement] "
                insSQL &= " ( "
                insSQL &= "  [JobID] "
                insSQL &= ", [OperationID] "
                insSQL &= ", [ReadyQty] "
                insSQL &= ", [OffsiteQty] "
                insSQL &= ", [ProcessedQty] "
                insSQL &= ", [SurplusQty] "
                insSQL &= ", [DateRequired] "
                insSQL &= " ) "
                insSQL &= " VALUES "
                insSQL &= " ( "
                insSQL &= "  " & .JobID
                insSQL &= ", " & .OperationID
                insSQL &= ", " & .ReadyQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                insSQL &= ", " & .OffsiteQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                insSQL &= ", " & .ProcessedQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                insSQL &= ", " & .SurplusQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                insSQL &= ", " & _dbcConnector.Date2SQL(.DateRequired)
                insSQL &= " ) "

            End With

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return insSQL
    End Function

    Function GetSQL_Update_MFG_JobExtMovement(typMFG_JobExtMovement As cls_MFG_JobExtMovement) As String
        Dim updSQL As String = ""

        Try
            With typMFG_JobExtMovement
                ' Only JobID, OperationID, ReadyQty, SurplusQty and DateRequired are set, so
                ' OffsiteQty and ProcessedQty keep their stored values. The row is matched on the
                ' object's ID.
                updSQL = " UPDATE [MFG_JobExtMovement] "
                updSQL &= " SET "
                updSQL &= "  [JobID] = " & .JobID
                updSQL &= ", [OperationID] = " & .OperationID
                updSQL &= ", [ReadyQty] = " & .ReadyQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                updSQL &= ", [SurplusQty] = " & .SurplusQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
                updSQL &= ", [DateRequired] = " & _dbcConnector.Date2SQL(.DateRequired)
                updSQL &= " WHERE "
                updSQL &= " [ID] "
                updSQL &= " = "
                updSQL &= .ID

            End With

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return updSQL
    End Function

    Function GetSQL_Delete_MFG_JobExtMovement(typMFG_JobExtMovement As cls_MFG_JobExtMovement) As String
        Dim delSQL As String = ""

        Try
            ' Only the passed object's ID is used.
            delSQL = " DELETE [MFG_JobExtMovement] "
            delSQL &= " WHERE "
            delSQL &= " [ID] = " & typMFG_JobExtMovement.ID

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return delSQL
    End Function

#End Region

#Region " Get SQL Functions "

    ''' <summary>
    ''' Builds the SELECT of all movement columns plus the operation's quantity, number and
    ''' descriptions, and the localized work centre and product values. sCondition is appended
    ''' verbatim, so it must start with WHERE or be empty, and it may end with ORDER BY.
    ''' </summary>
    Function GetSQL_MFG_JobExtMovement(Optional sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [MFG_JobExtMovement].[ID] "
            sSQL &= ", [MFG_JobExtMovement].[JobID] "
            sSQL &= ", [MFG_JobExtMovement].[OperationID] "
            sSQL &= ", [MFG_JobExtMovement].[ReadyQty] "
            sSQL &= ", [MFG_JobExtMovement].[OffsiteQty] "
            sSQL &= ", [MFG_JobExtMovement].[ProcessedQty] "
            sSQL &= ", [MFG_JobExtMovement].[SurplusQty]"
            sSQL &= ", [MFG_JobExtMovement].[DateRequired] "
            sSQL &= ", [MFG_JobOperation].[Quantity] "
            ' PendingQty is the operation Quantity minus (ReadyQty + OffsiteQty + ProcessedQty -
            ' SurplusQty). For example, 100 - (20 + 30 + 10 - 5) = 45. It is null when no
            ' operation row joins.
            sSQL &= ", [MFG_JobOperation].[Quantity] - ([MFG_JobExtMovement].[ReadyQty] "
            sSQL &= " + [MFG_JobExtMovement].[OffsiteQty] + [MFG_JobExtMovement].[ProcessedQty] - [SurplusQty]) AS PendingQty "
            ' OperationNo is cast to Decimal(18,6) so that sorting is numeric, putting 2.5 before
            ' 10.
            sSQL &= ", CAST(MFG_JobOperation.OperationNo AS Decimal(18,6)) AS OperationNo "
            sSQL &= ", MFG_JobOperation.OperationDesc "
            sSQL &= ", MFG_JobOperation.ProductDesc "
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Description", "MFG_WorkCentre", "MFG_WorkCentre_ML", "WorkCentreCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(_chlHandler, "Code", "Product", "Product_ML", "ProductCode")
            sSQL &= " FROM [MFG_JobExtMovement] "
            ' LEFT JOINs keep movements whose operation, work centre or product is missing. Each
            ' _ML join is limited to the current language in its ON clause, so an untranslated
            ' record still appears.
            sSQL &= " LEFT JOIN MFG_JobOperation ON MFG_JobOperation.ID = MFG_JobExtMovement.OperationID "
            sSQL &= " LEFT JOIN MFG_WorkCentre ON MFG_WorkCentre.ID = MFG_JobOperation.WorkCentreID "
            sSQL &= " LEFT JOIN MFG_WorkCentre_ML ON (MFG_WorkCentre_ML.WorkCentreID = MFG_WorkCentre.ID "
            sSQL &= " AND MFG_WorkCentre_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= " LEFT JOIN Product ON Product.ID = MFG_JobOperation.ProductID "
            sSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID "
            sSQL &= " AND Product_ML.LanguageID = " & _chlHandler.Language.CurrentLanguageID & ")"
            sSQL &= sCondition

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region " Get Functions "
    ''' <summary>
    ''' Gets a view of all MFG_JobExtMovements for the given job ID
    ''' </summary>
    Public Function GetMFGJobExtMovements(ByVal lJobID As Long) As DataView
        Dim dtsDataset As DataSet

        Try
            Dim sSQL As String = ""

            ' The ORDER BY travels inside the condition because the condition is appended last.
            ' Sorting by the same decimal cast fixes the view order, which
            ' PopulateExtMovementLines copies into the array.
            sSQL = GetSQL_MFG_JobExtMovement("WHERE MFG_JobExtMovement.JobID = " & lJobID &
                                            " ORDER BY CAST(MFG_JobOperation.OperationNo AS Decimal(18,6)) ")
            dtsDataset = _dbcConnector.GetDataSet(sSQL)

            ' After reporting a connector error the function returns Nothing. Otherwise it applies
            ' gcmlFunction.SetDefault to the dataset and returns a view over its first table. An
            ' exception also ends with Nothing.
            If _dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return Nothing
            Else
                gcmlFunction.SetDefault(dtsDataset, "")
                Return New DataView(dtsDataset.Tables(0))
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return Nothing
    End Function

#End Region

#Region " Populate Functions "

    ''' <summary>
    ''' Replaces the job's ExternalMovementLines with one object per movement, in operation-number
    ''' order. A connector error leaves a zero-element array.
    ''' </summary>
    Public Sub PopulateExtMovementLines(typMFGJob As cls_MFG_Job)
        Dim typMFG_JobExtMovement As cls_MFG_JobExtMovement
        Dim dtvView As DataView

        Try
            dtvView = GetMFGJobExtMovements(typMFGJob.ID)
            ' Takes the dataset behind the view so that the same DatasetIsEmpty check can be
            ' applied to it.
            Dim dtsDataset As DataSet = dtvView.Table.DataSet

            If _dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                ReDim typMFGJob.ExternalMovementLines(-1)
            Else
                ' A fresh view over the same first table supplies the count: with 4 rows the array
                ' gets upper bound 3 and indices 0 to 3 are filled.
                dtvView = New DataView(dtsDataset.Tables(0))
                ReDim typMFGJob.ExternalMovementLines(dtvView.Count - 1)

                For i As Integer = 0 To dtvView.Count - 1
                    typMFG_JobExtMovement = Populate_MFG_JobExtMovement(dtvView, i)

                    typMFGJob.ExternalMovementLines(i) = typMFG_JobExtMovement
                Next
            End If

        Catch ex As Exception
            _chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
