' Reads and writes TMS_CommodityDebtor rows, which pair a commodity with a debtor and carry
' AllowUse, BlockUse and Active flags. Reads go through GetSQL_TMS_CommodityDebtor, then the
' connector's GetDataSet, then Populate_TMS_CommodityDebtor, which copies the first row into a
' cls_TMS_CommodityDebtor. Insert and Update each open a transaction on
' typConnection.dbcConnector, run one statement, commit only on success and roll back otherwise.
' IsExist reuses the read path to test for a duplicate commodity and debtor pair. Errors are
' reported through chlHandler and turned into False, empty strings or default objects.
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsTMSCommodityDebtor
#Region "Populate Functions"
    Public Overloads Shared Function Populate_TMS_CommodityDebtor(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_TMS_CommodityDebtor
        ' DESCRIPTION: populating the data in the table into the array

        Dim typ_TMS_CommodityDebtor As New cls_TMS_CommodityDebtor

        Try

            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) <> DBConnector.TrueFalseErrorType.Error Then
                ' An empty result leaves the new object at its defaults, including ID 0, which
                ' IsExist relies on. The Error result is reported in the Else.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                    With dtsDataset.Tables(0).Rows(iRow)
                        typ_TMS_CommodityDebtor.ID = .Item("ID")
                        typ_TMS_CommodityDebtor.CommodityID = .Item("CommodityID")
                        typ_TMS_CommodityDebtor.DebtorID = .Item("DebtorID")
                        typ_TMS_CommodityDebtor.AllowUse = .Item("AllowUse")
                        typ_TMS_CommodityDebtor.BlockUse = .Item("BlockUse")
                        typ_TMS_CommodityDebtor.Active = .Item("Active")
                        ' LastUpdated is the only column tested for DBNull here. When it is NULL,
                        ' the field keeps its default DateTime value.
                        If Not IsDBNull(.Item("LastUpdated")) Then typ_TMS_CommodityDebtor.LastUpdated = .Item("LastUpdated")
                        typ_TMS_CommodityDebtor.LastUserID = .Item("LastUserID")
                        ' CommodityCode and DebtorCode are aliases produced by the joins in
                        ' GetSQL_TMS_CommodityDebtor, so the DataSet must come from that query or
                        ' one with the same aliases.
                        typ_TMS_CommodityDebtor._CommodityCode = .Item("CommodityCode")
                        typ_TMS_CommodityDebtor._DebtorCode = .Item("DebtorCode")
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typ_TMS_CommodityDebtor
    End Function
#End Region


#Region "Update Functions"
    ''' <summary>
    ''' Runs the UPDATE inside its own transaction. bRet is True only when both the statement and
    ''' the commit succeed.
    ''' </summary>
    Public Overloads Shared Function UpdateCommodityDebtor(ByVal typTMS_CommodityDebtor As cls_TMS_CommodityDebtor, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bRet As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_CommodityDebtor(typTMS_CommodityDebtor, typConnection)

            ' If the builder failed, it returned an empty string, and that empty text is what is
            ' passed here.
            bRet = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Commit is attempted only after a successful statement, and its result replaces bRet,
            ' so a failed commit also leads to the rollback below.
            If bRet = True Then bRet = typConnection.dbcConnector.CommitTransaction()

            If bRet = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            ' The Catch also rolls back, because an exception can arrive after BeginTransaction
            ' while the transaction is still open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRet
    End Function
#End Region


#Region "Insert Functions"
    Public Overloads Shared Function InsertCommodityDebtor(ByVal typTMS_CommodityDebtor As cls_TMS_CommodityDebtor, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bRet As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_TMS_CommodityDebtor(typTMS_CommodityDebtor, typConnection)

            bRet = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bRet = True Then bRet = typConnection.dbcConnector.CommitTransaction()

            If bRet = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' The stored error is cleared only after Err_Handler has received it, so the
                ' report still carries it.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRet

    End Function
#End Region


#Region "GetSQL Functions"
    ''' <summary>
    ''' CInt writes each YesNoType flag as its underlying integer. The server stamps LastUpdated
    ''' with getdate(), so the object's LastUpdated is ignored, and ID is not in the column list.
    ''' </summary>
    Public Overloads Shared Function GetSQL_Insert_TMS_CommodityDebtor(ByVal typTMS_CommodityDebtor As cls_TMS_CommodityDebtor, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_CommodityDebtor

                sSQL = " INSERT INTO [TMS_CommodityDebtor] "
                sSQL += " ( "
                sSQL += "  [CommodityID] "
                sSQL += ", [DebtorID] "
                sSQL += ", [AllowUse] "
                sSQL += ", [BlockUse] "
                sSQL += ", [Active] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [LastUserID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .CommodityID
                sSQL += ", " & .DebtorID
                sSQL += ", " & CInt(.AllowUse)
                sSQL += ", " & CInt(.BlockUse)
                sSQL += ", " & CInt(.Active)
                sSQL += ", getdate() "
                sSQL += ", " & .LastUserID
                sSQL += " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            ' On failure this builder yields an empty string, not a fallback statement.
            sSQL = ""
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Updates every stored column of the row matched by .ID and stamps LastUpdated with the server
    ''' time. For example, ID 9, CommodityID 4 and DebtorID 21 give SET [CommodityID] = 4,
    ''' [DebtorID] = 21, ... WHERE [ID] = 9.
    ''' </summary>
    Public Overloads Shared Function GetSQL_Update_TMS_CommodityDebtor(ByVal typTMS_CommodityDebtor As cls_TMS_CommodityDebtor, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTMS_CommodityDebtor

                sSQL = " UPDATE [TMS_CommodityDebtor] "
                sSQL += " SET "
                sSQL += "  [CommodityID] = " & .CommodityID
                sSQL += ", [DebtorID] = " & .DebtorID
                sSQL += ", [AllowUse] = " & CInt(.AllowUse)
                sSQL += ", [BlockUse] = " & CInt(.BlockUse)
                sSQL += ", [Active] = " & CInt(.Active)
                sSQL += ", " & "[LastUpdated] = getdate() "
                sSQL += ", [LastUserID] = " & .LastUserID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Only returns the DELETE text for a single row by ID; the caller executes it.
    ''' </summary>
    Public Overloads Shared Function GetSQL_Delete_TMS_CommodityDebtor(ByVal typTMS_CommodityDebtor As cls_TMS_CommodityDebtor, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_CommodityDebtor] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typTMS_CommodityDebtor.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' There is no derived table here, so sCondition is appended straight after the joins. Both
    ''' joined tables are matched on their own ID column, so a condition on the link row's ID must
    ''' be written TMS_CommodityDebtor.ID, as the callers below do.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CommodityDebtor(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            'Donates = displayed fields 

            sSQL = " SELECT "
            sSQL += "  TMS_CommodityDebtor.[ID] "
            sSQL += ", TMS_CommodityDebtor.[CommodityID] "
            sSQL += ", TMS_CommodityDebtor.[DebtorID] "
            sSQL += ", TMS_CommodityDebtor.[AllowUse] "
            sSQL += ", TMS_CommodityDebtor.[BlockUse] "
            sSQL += ", TMS_CommodityDebtor.[Active] "
            sSQL += ", TMS_CommodityDebtor.[LastUpdated] "
            sSQL += ", TMS_CommodityDebtor.[LastUserID] "
            sSQL += ", pCommod.Code as CommodityCode "
            sSQL += ", Debtor.DebtorNo as DebtorCode "


            'Tables
            sSQL += " FROM [TMS_CommodityDebtor] "
            ' Commodity codes come from the Param table through CommodityID. The LEFT JOINs keep
            ' link rows whose commodity or debtor is missing, and give those rows NULL codes.
            sSQL += " LEFT JOIN Param AS pCommod ON pCommod.ID = TMS_CommodityDebtor.[CommodityID]"
            sSQL += " LEFT JOIN Debtor ON Debtor.ID = TMS_CommodityDebtor.[DebtorID]"


            'Feltételek beállítása
            sSQL += sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try

        Return sSQL
    End Function
#End Region

#Region "Get Functions"
    ''' <summary>
    ''' Looks up one link row by ID through the string overload. No match gives a new object with ID
    ''' 0.
    ''' </summary>
    Public Overloads Shared Function GetCommodityDebtor(ByVal lTMS_CommodityDebtorID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_CommodityDebtor
        Dim typTMS_CommodityDebtor As New cls_TMS_CommodityDebtor
        Try
            typTMS_CommodityDebtor = GetCommodityDebtor(" WHERE TMS_CommodityDebtor.ID = " & lTMS_CommodityDebtorID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typTMS_CommodityDebtor
    End Function
    ''' <summary>
    ''' sSearchClause is appended unchanged, so it must begin with WHERE or be empty. Only the first
    ''' returned row is copied.
    ''' </summary>
    Public Overloads Shared Function GetCommodityDebtor(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_CommodityDebtor
        Dim typTMS_CommodityDebtor As New cls_TMS_CommodityDebtor
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_CommodityDebtor(typConnection, sSearchClause)

            typTMS_CommodityDebtor = Populate_TMS_CommodityDebtor(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typTMS_CommodityDebtor
    End Function
#End Region

#Region "Check Functions"
    ''' <summary>
    ''' Returns True when another row already pairs lCommodityID with lDebtorID. lExceptID leaves
    ''' out one row: with the default 0 every row counts, which suits a new record. Passing a
    ''' record's own ID, e.g. 7, lets an update of row 7 keep its pair without matching itself.
    ''' </summary>
    Public Overloads Shared Function IsExist(ByVal lCommodityID As Long,
                                             ByVal lDebtorID As Long,
                                             ByVal typConnection As clsConnectionVars,
                                             Optional ByVal lExceptID As Long = 0) As Boolean
        IsExist = False
        Try
            ' A found row has an ID above 0. Both no match and a caught error give the default ID
            ' 0, so an error reads as not existing.
            If GetCommodityDebtor(" WHERE [CommodityID] = " & lCommodityID & " AND [DebtorID] = " & lDebtorID & " AND TMS_CommodityDebtor.ID <> " & lExceptID, typConnection).ID > 0 Then
                IsExist = True
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' IsExist is both the function name and its result variable. It is set to False at the
        ' start, so every path returns a value.
        Return IsExist
    End Function

#End Region

End Class
