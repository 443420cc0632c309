''' <summary>
''' Reads and writes the WidgetLine rows that belong to a widget header, building each statement as
''' a string for the connector in clsConnectionVars. SaveWidgetLines is the write path for
''' clsWidget's insert and update: it deletes every line stored under the header's ID and inserts
''' the in-memory list again. It relies on the caller's open transaction to undo a partial save.
''' Populate_WidgetLine turns one row of a line query into a cls_WidgetLine.
''' </summary>
Public Class clsWidgetLine
    ''' <summary>
    ''' Rechecks the dataset on every call. An empty or failed result returns a default line with ID
    ''' 0, and an iRow past the last row throws, is caught, and also gives a default line.
    ''' </summary>
    Public Shared Function Populate_WidgetLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars,
                                               Optional ByVal iRow As Integer = 0) As cls_WidgetLine
        Dim typWidgetLine As New cls_WidgetLine
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        typWidgetLine.ID = .Item("ID")
                        typWidgetLine.WidgetID = .Item("WidgetID")
                        typWidgetLine.Textifled1 = .Item("Textifled1").ToString
                        typWidgetLine.ProductID = .Item("ProductID")
                    End With

            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return typWidgetLine
    End Function

    ''' <summary>
    ''' Replaces all stored lines of the widget with typWidget.Lines: one DELETE by WidgetID, then
    ''' one INSERT per line. It begins and commits no transaction itself, so it must run inside the
    ''' caller's. The caller rolls back when this returns False.
    ''' </summary>
    Public Shared Function SaveWidgetLines(ByVal typWidget As cls_Widget, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bCompleted As Boolean
        Try
            Dim sWorkSQl As String = ""
            sWorkSQl = "DELETE FROM WidgetLine WHERE WidgetID = " & typWidget.ID
            bCompleted = typConnection.dbcConnector.ExecTransaction(sWorkSQl)
            If bCompleted = False Then Return False
            ' With an empty list only the DELETE runs, and its result is returned.
            For Each Line As cls_WidgetLine In typWidget.Lines
                ' Changes the caller's line objects. The INSERT omits ID, so each saved row gets
                ' its ID from the database rather than from Line.ID.
                Line.WidgetID = typWidget.ID
                sWorkSQl = GetSQL_Insert_WidgetLine(Line, typConnection)
                bCompleted = typConnection.dbcConnector.ExecTransaction(sWorkSQl)
                ' The first failed INSERT stops the loop. Rows already inserted remain until the
                ' caller rolls back.
                If bCompleted = False Then Return False
            Next

        Catch Ex As Exception
            bCompleted = False
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return bCompleted
    End Function

    ''' <summary>
    ''' On an exception this returns an empty string, not the EXEC text the header builders return.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WidgetLine(ByVal typWidgetLine As cls_WidgetLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLInsert As String = ""
        Try

            With typWidgetLine
                sSQLInsert = " INSERT INTO [WidgetLine] "
                sSQLInsert &= " ( "
                sSQLInsert &= "  [WidgetID] "
                sSQLInsert &= ", [Textifled1] "
                sSQLInsert &= ", [ProductID] "
                sSQLInsert &= " ) "
                sSQLInsert &= " VALUES "
                sSQLInsert &= " ( "
                sSQLInsert &= "  " & .WidgetID
                sSQLInsert &= ", " & typConnection.dbcConnector.Str2SQL(.Textifled1)
                sSQLInsert &= ", " & .ProductID
                sSQLInsert &= " ) "
            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            sSQLInsert = ""
        End Try
        Return sSQLInsert
    End Function

    ''' <summary>
    ''' Also rewrites WidgetID, so the same statement can move a line to another header.
    ''' </summary>
    Public Shared Function GetSQL_Update_WidgetLine(ByVal typWidgetLine As cls_WidgetLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLUpdate As String = ""
        Try

            With typWidgetLine
                sSQLUpdate = " UPDATE [WidgetLine] "
                sSQLUpdate &= " SET "
                sSQLUpdate &= "  [WidgetID] = " & .WidgetID
                sSQLUpdate &= ", [Textifled1] = " & typConnection.dbcConnector.Str2SQL(.Textifled1)
                sSQLUpdate &= ", [ProductID] = " & .ProductID
                sSQLUpdate &= " WHERE "
                sSQLUpdate &= " [ID] "
                sSQLUpdate &= " = "
                sSQLUpdate &= .ID
            End With

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            sSQLUpdate = ""
        End Try
        Return sSQLUpdate
    End Function

    Public Shared Function GetSQL_Delete_WidgetLine(ByVal typWidgetLine As cls_WidgetLine, ByVal typConnection As clsConnectionVars) As String
        Dim sSQLDelete As String = ""
        Try
            sSQLDelete = " DELETE [WidgetLine] "
            sSQLDelete &= " WHERE "
            sSQLDelete &= " [ID] = " & typWidgetLine.ID
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            sSQLDelete = ""
        End Try
        Return sSQLDelete
    End Function

    ''' <summary>
    ''' As with GetSQL_Widget, sCondition must carry its own leading space and keyword.
    ''' </summary>
    Public Shared Function GetSQL_WidgetLine(ByVal typConnection As clsConnectionVars,
                                             Optional ByVal sCondition As String = "") As String
        Dim sSQLSelect As String = ""
        Try
            sSQLSelect = " SELECT "
            sSQLSelect &= "  [ID] "
            sSQLSelect &= ", [WidgetID] "
            sSQLSelect &= ", [Textifled1] "
            sSQLSelect &= ", [ProductID] "
            sSQLSelect &= " FROM [WidgetLine] "

            sSQLSelect &= sCondition

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            sSQLSelect = ""
        End Try
        Return sSQLSelect
    End Function

    ''' <summary>
    ''' Matches sCode against Textifled1 and skips the row with ID lExceptID. The default of 0 skips
    ''' only a row whose ID is 0.
    ''' </summary>
    Public Shared Function IsExist_WidgetLine(ByVal sCode As String, ByVal typConnection As clsConnectionVars,
                                              Optional ByVal lExceptID As Long = 0) As Boolean
        ' An exception caught below returns this False.
        IsExist_WidgetLine = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WidgetLine(typConnection, " WHERE [Textifled1] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
        Return IsExist_WidgetLine
    End Function
End Class

Public Class cls_WidgetLine
    Public ID As Long
    Public WidgetID As Long
    Public Textifled1 As String = ""
    Public ProductID As Long
End Class
