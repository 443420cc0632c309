Imports DBConnector

''' <summary>
''' Keeps a batch card's load sequence (FML_BatchCardLoadSeq) in step with the stock issued to it.
''' </summary>
Public Class clsBatchLoadSequenceFunction

    ''' <summary>
    ''' Puts into the load sequence the stock that pick jobs issued to the batch card and that is
    ''' not in it yet: each parts-used row with picked stock and no load row gets one, after the
    ''' card's last load, in the order the stock was issued. Its open quantity is picked less used,
    ''' and a load with nothing open is complete. lstIssueNos limits this to those issues (Nothing:
    ''' every issue). Runs inside the caller's transaction when one is open. False (reported) on
    ''' failure.
    ''' </summary>
    Public Shared Function LoadSequenceFromPickJobs(ByVal typBatchCard As cls_FML_BatchCard, ByVal lstIssueNos As List(Of Integer), ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = "SELECT [PU].[ID], [PU].[PickedQty], [PU].[UsedQty], [PU].[IssueNo] FROM [FML_BatchCardPartsUsed] AS [PU]"
            sSQL &= " WHERE [PU].[BatchCardID] = " & typBatchCard.ID & " AND [PU].[PickedQty] > 0"
            sSQL &= " AND NOT EXISTS (SELECT 1 FROM [FML_BatchCardLoadSeq] AS [LS] WHERE [LS].[BatchCardPartsUsedID] = [PU].[ID])"
            sSQL &= " ORDER BY [PU].[ID]"
            Dim dsParts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsParts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return True
            End Select

            sSQL = "SELECT MAX([LS].[Sequence]) AS [LastSequence] FROM [FML_BatchCardLoadSeq] AS [LS]"
            sSQL &= " INNER JOIN [FML_BatchCardPartsUsed] AS [PU] ON [PU].[ID] = [LS].[BatchCardPartsUsedID]"
            sSQL &= " WHERE [PU].[BatchCardID] = " & typBatchCard.ID
            Dim dsLast As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dsLast) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If
            Dim iSequence As Integer = 0
            If dsLast.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(dsLast.Tables(0).Rows(0)("LastSequence")) Then iSequence = CInt(dsLast.Tables(0).Rows(0)("LastSequence"))

            For Each rowPart As DataRow In dsParts.Tables(0).Rows
                If lstIssueNos IsNot Nothing AndAlso Not lstIssueNos.Contains(CInt(rowPart("IssueNo"))) Then Continue For
                iSequence += 1
                Dim typLoadSeq As New cls_FML_BatchCardLoadSeq
                With typLoadSeq
                    .BatchCardPartsUsedID = CLng(rowPart("ID"))
                    .Sequence = iSequence
                    .SeqPickedQty = CDec(rowPart("PickedQty"))
                    .SeqUsedQty = CDec(rowPart("UsedQty"))
                    .Quantity = .SeqPickedQty - .SeqUsedQty
                    .ThisLoadComplete = If(.Quantity <= 0, YesNoType.Yes, YesNoType.No)
                    .EnteredDate = Now
                    .EnteredByID = typConnection.chlHandler.UserID
                    .LastUpdated = Now
                    .LastUserID = typConnection.chlHandler.UserID
                End With
                If Not typConnection.dbcConnector.ExecTransaction(clsBatchCardLoadSeq.GetSQL_Insert_FML_BatchCardLoadSeq(typLoadSeq, typConnection)) Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
