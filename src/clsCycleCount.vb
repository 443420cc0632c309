' Reads, inserts, updates and deletes cycle count headers and their product lines in the
' WMS_CycleCountHeader and WMS_CycleCountLine tables. Each operation builds SQL text and runs it
' through the connection's dbcConnector. Header insert and update open a transaction, run the
' header statement, then call clsCycleCountLine.SaveCycleCountLines, which runs each line insert
' inside that same open transaction, and only then commit or roll back. The product-line helpers
' keep the header's Active flag in step with its lines: adding a new line sets it to 1, and
' removing the last line sets it to 0. Reads go from GetWMS_... to GetSQL_... to GetDataSet to
' Populate_..., and failures are reported through chlHandler.Err_Handler rather than thrown, so
' callers receive a default object, an empty string or False.
Imports System.Reflection

Imports DBConnector
Imports CentralHandlerLibrary.Handler
Imports CommonLibrary.CommonLibrary

''' <summary>
''' Holds only shared functions and no state; every call receives the clsConnectionVars that
''' supplies both the database connector and the error handler.
''' </summary>
Public Class clsCycleCountHeader
    ''' <summary>
    ''' Maps row iRow (default 0) of the first table into a new header record. DatasetIsEmpty gives
    ''' a three-way answer: Error reports the connector's stored exception, True (no rows) returns
    ''' the record as freshly constructed, and False copies the columns.
    ''' </summary>
    Public Shared Function Populate_WMS_CycleCountHeader(ByVal dtsDataset As System.Data.DataSet, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional iRow As Integer = 0) As cls_WMS_CycleCountHeader


        ' Created before the Try so that it is returned on every path, including after an
        ' exception, possibly with only some fields filled.
        Dim typRecord As New cls_WMS_CycleCountHeader

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' No rows is not treated as an error, so a missing header comes back as a blank
                ' record and nothing is reported.
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)

                        ' ID, WarehouseID, Active, PrincipalID and UngradedOnlyFlag are assigned
                        ' without a null check, so a DBNull in any of them raises a cast exception
                        ' that the Catch below reports. CountNumber goes through ToString, which
                        ' turns DBNull into an empty string.
                        typRecord.ID = .Item("ID")
                        typRecord.CountNumber = .Item("CountNumber").ToString
                        ' The two date columns are the only ones allowed to be NULL; when NULL,
                        ' the field keeps the value it had at construction.
                        If Not IsDBNull(.Item("CountDate")) Then typRecord.CountDate = .Item("CountDate")
                        typRecord.WarehouseID = .Item("WarehouseID")
                        If Not IsDBNull(.Item("DateCreated")) Then typRecord.DateCreated = .Item("DateCreated")
                        typRecord.Active = .Item("Active")
                        typRecord.PrincipalID = .Item("PrincipalID")
                        typRecord.UngradedOnlyFlag = .Item("UngradedOnlyFlag")
                    End With
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRecord

    End Function
    ''' <summary>
    ''' Saves an existing header and then its lines as one unit. The order is BeginTransaction,
    ''' header UPDATE, line inserts, commit. Each step runs only if the previous one succeeded, and
    ''' any False result rolls everything back.
    ''' </summary>
    Public Shared Function UpdateWMS_CycleCountHeader(ByVal typWMS_CycleCountHeader As cls_WMS_CycleCountHeader, _
                                         ByVal typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try

            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_WMS_CycleCountHeader(typWMS_CycleCountHeader, typConnection)

            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' SaveCycleCountLines inserts every line in CycleCountLines as a new row within this
            ' transaction, so the header change and the lines commit or roll back together.
            If bSuccess Then bSuccess = clsCycleCountLine.SaveCycleCountLines(typWMS_CycleCountHeader, typConnection)

            ' The commit's own result counts, so a failed commit falls through to the rollback
            ' branch below.
            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

            ' Failures here arrive as False rather than as an exception, so the connector's stored
            ' exception is what gets reported.
            If Not bSuccess Then

                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function
    Public Shared Function InsertWMS_CycleCountHeader(ByVal typWMS_CycleCountHeader As cls_WMS_CycleCountHeader, _
                                         ByVal typConnection As clsConnectionVars) As Boolean

        Dim bSuccess As Boolean = False

        Try

            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            'get next number
            sSQL = "DECLARE @CycleCountNumber AS NVarchar(20) " & vbNewLine
            ' The generator's text is wrapped in parentheses, so it must be a scalar SQL
            ' expression. The variable is NVarchar(20), so a longer value is cut to 20 characters
            ' on assignment.
            sSQL = sSQL & "SET @CycleCountNumber = " & "(" & clsCommonFunctions.GenerateNumber(typConnection, "CYCLE_COUNT_NUMBER", "", "", False, "", 0, False) & ")"

            ' No separator is added between the SET and the INSERT. The insert text begins with a
            ' space, which gives ")  INSERT INTO ...", so the batch still parses.
            sSQL = sSQL & GetSQL_Insert_WMS_CycleCountHeader(typWMS_CycleCountHeader, typConnection)

            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The ID must be set before SaveCycleCountLines runs, because that method copies it
            ' into every line's CycleCountID.
            If bSuccess Then typWMS_CycleCountHeader.ID = typConnection.dbcConnector.Identity()

            If bSuccess Then bSuccess = clsCycleCountLine.SaveCycleCountLines(typWMS_CycleCountHeader, typConnection)

            If bSuccess Then bSuccess = typConnection.dbcConnector.CommitTransaction()

            If Not bSuccess Then

                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the stored error once it has been reported, so a later call does not find
                ' and report it again.
                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Adds one product to a count without creating duplicates. For example, header 5, product 12
    ''' and principal 3 give "IF NOT EXISTS(SELECT ID FROM WMS_CycleCountLine WHERE CycleCountID = 5
    ''' AND ProductID = 12 AND PrincipalID = 3) BEGIN INSERT ... UPDATE ... END". A repeat call
    ''' changes nothing and still returns the ExecSQL result.
    ''' </summary>
    Public Shared Function AddProductLine(ByVal lCycleCountHeaderID As Long, _
                                        ByVal lProductID As Long, _
                                        ByVal lPrincipalID As Long, _
                                        ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""

            ' This line object exists only to feed the insert SQL builder; its ID is never set or
            ' read.
            Dim typLine As New cls_WMS_CycleCountLine
            typLine.ProductID = lProductID
            typLine.CycleCountID = lCycleCountHeaderID
            typLine.PrincipalID = lPrincipalID

            sSQL = "IF NOT EXISTS(SELECT ID FROM WMS_CycleCountLine WHERE CycleCountID = " & lCycleCountHeaderID & " AND ProductID = " & lProductID
            sSQL = sSQL & " AND PrincipalID = " & lPrincipalID & ") " & vbNewLine
            sSQL = sSQL & " BEGIN " & vbNewLine
            sSQL = sSQL & clsCycleCountLine.GetSQL_Insert_WMS_CycleCountLine(typLine, typConnection) & vbNewLine
            ' The header is marked Active only when a line was actually inserted, because the
            ' UPDATE sits inside the same BEGIN/END block.
            sSQL = sSQL & "    UPDATE WMS_CycleCountHeader SET Active = 1 WHERE ID = " & lCycleCountHeaderID & vbNewLine
            sSQL = sSQL & " END " & vbNewLine

            AddProductLine = typConnection.dbcConnector.ExecSQL(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            AddProductLine = False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the line matching header, product and principal, then deactivates the header if no
    ''' lines remain. The batch runs through CompleteTransaction.
    ''' </summary>
    Public Shared Function RemoveProductLine(ByVal lCycleCountHeaderID As Long, _
                                        ByVal lProductID As Long, _
                                        ByVal lPrincipalID As Long, _
                                        ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""

            sSQL = "DELETE FROM WMS_CycleCountLine WHERE CycleCountID = " & lCycleCountHeaderID & " AND ProductID = " & lProductID & " AND PrincipalID = " & lPrincipalID & vbNewLine
            ' The remaining-lines check filters on CycleCountID alone, so a line for any other
            ' product or principal keeps the header active.
            sSQL = sSQL & "IF NOT EXISTS(SELECT ID FROM WMS_CycleCountLine WHERE CycleCountID = " & lCycleCountHeaderID & ") " & vbNewLine
            sSQL = sSQL & " BEGIN " & vbNewLine
            sSQL = sSQL & "    UPDATE WMS_CycleCountHeader SET Active = 0 WHERE ID = " & lCycleCountHeaderID & vbNewLine
            sSQL = sSQL & " END " & vbNewLine

            RemoveProductLine = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            RemoveProductLine = False
        End Try

    End Function


    ''' <summary>
    ''' Deletes the lines for every listed product under one header, whatever their PrincipalID, and
    ''' deactivates the header when it is left with none. For example, the list {4, 9} produces
    ''' "ProductID IN(4,9)". The list must not be empty: an empty list produces "IN()", which SQL
    ''' Server rejects.
    ''' </summary>
    Public Shared Function RemoveProductsFromCount(ByVal lCycleCountHeaderID As Long, _
                                                   ByVal lstProductID As List(Of Long), _
                                                   ByVal typConnection As clsConnectionVars, _
                                                   Optional bWithinTxn As Boolean = False) As Boolean

        Try
            Dim sSQL As String = ""

            sSQL = "DELETE FROM WMS_CycleCountLine WHERE CycleCountID = " & lCycleCountHeaderID
            sSQL = sSQL & " AND ProductID IN(" & String.Join(",", lstProductID) & ")" & vbNewLine
            sSQL = sSQL & "IF NOT EXISTS(SELECT ID FROM WMS_CycleCountLine WHERE CycleCountID = " & lCycleCountHeaderID & ") " & vbNewLine
            sSQL = sSQL & " BEGIN " & vbNewLine
            sSQL = sSQL & "    UPDATE WMS_CycleCountHeader SET Active = 0 WHERE ID = " & lCycleCountHeaderID & vbNewLine
            sSQL = sSQL & " END " & vbNewLine

            ' With bWithinTxn set, the SQL runs through ExecTransaction and joins a transaction
            ' the caller already opened, leaving commit and rollback to the caller. Otherwise
            ' CompleteTransaction handles it on its own.
            If bWithinTxn Then
                Return typConnection.dbcConnector.ExecTransaction(sSQL)
            Else
                Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Removes all lines of a count and sets its header to Active = 0, both in the one
    ''' CompleteTransaction call.
    ''' </summary>
    Public Shared Function CancelCycleCount(ByVal lCycleCountHeaderID As Long, _
                                       ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""

            sSQL = "DELETE FROM WMS_CycleCountLine WHERE CycleCountID = " & lCycleCountHeaderID
            sSQL = sSQL & "UPDATE WMS_CycleCountHeader SET Active = 0 WHERE ID = " & lCycleCountHeaderID & vbNewLine

            Return clsCommonFunctions.CompleteTransaction(typConnection, sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    Public Shared Function GetSQL_Insert_WMS_CycleCountHeader(ByVal typWMS_CycleCountHeader As cls_WMS_CycleCountHeader, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_WMS_CycleCountHeader = ""

        Try

            With typWMS_CycleCountHeader

                GetSQL_Insert_WMS_CycleCountHeader = " INSERT INTO [WMS_CycleCountHeader] "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & " ( "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & "  [CountNumber] "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ", [CountDate] "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ", [WarehouseID] "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ", [DateCreated] "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ", [Active] "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ", [PrincipalID] "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ", [UngradedOnlyFlag] "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & " ) "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & " VALUES "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & " ( "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & " @CycleCountNumber "
                ' CountDate is formatted by the connector's Date2SQL rather than by plain string
                ' conversion.
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ",  " & typConnection.dbcConnector.Date2SQL(.CountDate) & ""
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ", " & .WarehouseID & ""
                ' DateCreated takes the server's clock through GetDate(); the object's DateCreated
                ' is ignored on insert.
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ", " & "GetDate()" & " "
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ", " & .Active & ""
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ", " & .PrincipalID & ""
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & ", " & .UngradedOnlyFlag & ""
                GetSQL_Insert_WMS_CycleCountHeader = GetSQL_Insert_WMS_CycleCountHeader & " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_WMS_CycleCountHeader = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds the header UPDATE keyed on ID. CountNumber and DateCreated are left out of the SET
    ''' list, so both keep the values written at insert. For example, ID 42 ends the text with
    ''' "WHERE  [ID]  = 42".
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_CycleCountHeader(ByVal typWMS_CycleCountHeader As cls_WMS_CycleCountHeader, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_WMS_CycleCountHeader = ""

        Try

            With typWMS_CycleCountHeader

                GetSQL_Update_WMS_CycleCountHeader = " UPDATE [WMS_CycleCountHeader] "
                GetSQL_Update_WMS_CycleCountHeader = GetSQL_Update_WMS_CycleCountHeader & " SET "
                GetSQL_Update_WMS_CycleCountHeader = GetSQL_Update_WMS_CycleCountHeader & "  [CountDate] = " & typConnection.dbcConnector.Date2SQL(.CountDate) & ""
                GetSQL_Update_WMS_CycleCountHeader = GetSQL_Update_WMS_CycleCountHeader & ", [WarehouseID] = " & .WarehouseID & ""
                GetSQL_Update_WMS_CycleCountHeader = GetSQL_Update_WMS_CycleCountHeader & ", [Active] = " & .Active & ""
                GetSQL_Update_WMS_CycleCountHeader = GetSQL_Update_WMS_CycleCountHeader & ", [PrincipalID] = " & .PrincipalID & ""
                GetSQL_Update_WMS_CycleCountHeader = GetSQL_Update_WMS_CycleCountHeader & ", [UngradedOnlyFlag] = " & .UngradedOnlyFlag & ""
                GetSQL_Update_WMS_CycleCountHeader = GetSQL_Update_WMS_CycleCountHeader & " WHERE "
                GetSQL_Update_WMS_CycleCountHeader = GetSQL_Update_WMS_CycleCountHeader & " [ID] "
                GetSQL_Update_WMS_CycleCountHeader = GetSQL_Update_WMS_CycleCountHeader & " = "
                GetSQL_Update_WMS_CycleCountHeader = GetSQL_Update_WMS_CycleCountHeader & .ID

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_WMS_CycleCountHeader = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds the header SELECT with the same columns that Populate_WMS_CycleCountHeader reads.
    ''' sCondition is appended verbatim after the FROM, so it must carry its own leading space and
    ''' keyword, such as " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_WMS_CycleCountHeader(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_WMS_CycleCountHeader = ""
        Try

            GetSQL_WMS_CycleCountHeader = " SELECT "
            GetSQL_WMS_CycleCountHeader = GetSQL_WMS_CycleCountHeader & "  [ID] "
            GetSQL_WMS_CycleCountHeader = GetSQL_WMS_CycleCountHeader & ", [CountNumber] "
            GetSQL_WMS_CycleCountHeader = GetSQL_WMS_CycleCountHeader & ", [CountDate] "
            GetSQL_WMS_CycleCountHeader = GetSQL_WMS_CycleCountHeader & ", [WarehouseID] "
            GetSQL_WMS_CycleCountHeader = GetSQL_WMS_CycleCountHeader & ", [DateCreated] "
            GetSQL_WMS_CycleCountHeader = GetSQL_WMS_CycleCountHeader & ", [Active] "
            GetSQL_WMS_CycleCountHeader = GetSQL_WMS_CycleCountHeader & ", [PrincipalID] "
            GetSQL_WMS_CycleCountHeader = GetSQL_WMS_CycleCountHeader & ", [UngradedOnlyFlag] "
            GetSQL_WMS_CycleCountHeader = GetSQL_WMS_CycleCountHeader & " FROM [WMS_CycleCountHeader] "
            GetSQL_WMS_CycleCountHeader = GetSQL_WMS_CycleCountHeader & sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_WMS_CycleCountHeader = ""
        End Try

    End Function

    ''' <summary>
    ''' Fetches one header by ID by passing " WHERE [ID] = n" to the search overload.
    ''' </summary>
    Public Shared Function GetWMS_CycleCountHeader(ByVal lWMS_CycleCountHeaderID As Long, _
                            ByVal typConnection As clsConnectionVars) As cls_WMS_CycleCountHeader

        ' Set to a new object first, so a failure still returns a record rather than Nothing.
        GetWMS_CycleCountHeader = New cls_WMS_CycleCountHeader
        Try

            GetWMS_CycleCountHeader = GetWMS_CycleCountHeader(" WHERE [ID] = " & lWMS_CycleCountHeaderID, _
                                                                     typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only the first row. Any further matches are
    ''' ignored, and no match returns a blank record.
    ''' </summary>
    Public Shared Function GetWMS_CycleCountHeader(ByVal sSearchClause As String, _
                            ByVal typConnection As clsConnectionVars) As cls_WMS_CycleCountHeader

        GetWMS_CycleCountHeader = New cls_WMS_CycleCountHeader
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_CycleCountHeader(typConnection, sSearchClause)

            GetWMS_CycleCountHeader = Populate_WMS_CycleCountHeader(typConnection.dbcConnector.GetDataSet(sSQL), _
                                                                         typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
''' <summary>
''' Applies the same read, populate and SQL-building pattern as the header class to
''' WMS_CycleCountLine rows, and also saves a header's lines.
''' </summary>
Public Class clsCycleCountLine
    ''' <summary>
    ''' Maps row iRow of the first table into a line record. None of the four columns is
    ''' null-checked, so a DBNull in any of them ends in the Catch with a partly filled record.
    ''' </summary>
    Public Shared Function Populate_WMS_CycleCountLine(ByVal dtsDataset As System.Data.DataSet, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional iRow As Integer = 0) As cls_WMS_CycleCountLine


        Dim typRecord As New cls_WMS_CycleCountLine

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)

                        typRecord.ID = .Item("ID")
                        typRecord.CycleCountID = .Item("CycleCountID")
                        typRecord.ProductID = .Item("ProductID")
                        typRecord.PrincipalID = .Item("PrincipalID")
                    End With
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRecord

    End Function


    ''' <summary>
    ''' Inserts every line of the header with ExecTransaction, so a transaction must already be open
    ''' on the connector. It neither commits nor rolls back; the caller does. It returns False at
    ''' the first failed insert, True for an empty collection, and False through the Catch if
    ''' CycleCountLines is Nothing.
    ''' </summary>
    Public Shared Function SaveCycleCountLines(typCycleCount As cls_WMS_CycleCountHeader, _
                                               typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            For Each typLine As cls_WMS_CycleCountLine In typCycleCount.CycleCountLines
                ' Overwrites each line's CycleCountID with the header's ID, changing the caller's
                ' line objects in place. This is why the insert path must read the identity before
                ' calling.
                typLine.CycleCountID = typCycleCount.ID

                sSQL = GetSQL_Insert_WMS_CycleCountLine(typLine, typConnection)

                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then Return False

            Next

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the line INSERT from CycleCountID, ProductID and PrincipalID, with the ID left to the
    ''' database. SaveCycleCountLines uses it, and so does AddProductLine inside its IF NOT EXISTS
    ''' block.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_CycleCountLine(ByVal typWMS_CycleCountLine As cls_WMS_CycleCountLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_WMS_CycleCountLine = ""

        Try

            With typWMS_CycleCountLine

                GetSQL_Insert_WMS_CycleCountLine = " INSERT INTO [WMS_CycleCountLine] "
                GetSQL_Insert_WMS_CycleCountLine = GetSQL_Insert_WMS_CycleCountLine & " ( "
                GetSQL_Insert_WMS_CycleCountLine = GetSQL_Insert_WMS_CycleCountLine & "  [CycleCountID] "
                GetSQL_Insert_WMS_CycleCountLine = GetSQL_Insert_WMS_CycleCountLine & ", [ProductID] "
                GetSQL_Insert_WMS_CycleCountLine = GetSQL_Insert_WMS_CycleCountLine & ", [PrincipalID] "
                GetSQL_Insert_WMS_CycleCountLine = GetSQL_Insert_WMS_CycleCountLine & " ) "
                GetSQL_Insert_WMS_CycleCountLine = GetSQL_Insert_WMS_CycleCountLine & " VALUES "
                GetSQL_Insert_WMS_CycleCountLine = GetSQL_Insert_WMS_CycleCountLine & " ( "
                GetSQL_Insert_WMS_CycleCountLine = GetSQL_Insert_WMS_CycleCountLine & "  " & .CycleCountID & ""
                GetSQL_Insert_WMS_CycleCountLine = GetSQL_Insert_WMS_CycleCountLine & ", " & .ProductID & ""
                GetSQL_Insert_WMS_CycleCountLine = GetSQL_Insert_WMS_CycleCountLine & ", " & .PrincipalID & ""
                GetSQL_Insert_WMS_CycleCountLine = GetSQL_Insert_WMS_CycleCountLine & " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Insert_WMS_CycleCountLine = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites all three columns of the line whose ID matches.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_CycleCountLine(ByVal typWMS_CycleCountLine As cls_WMS_CycleCountLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_WMS_CycleCountLine = ""

        Try

            With typWMS_CycleCountLine


                GetSQL_Update_WMS_CycleCountLine = " UPDATE [WMS_CycleCountLine] "
                GetSQL_Update_WMS_CycleCountLine = GetSQL_Update_WMS_CycleCountLine & " SET "
                GetSQL_Update_WMS_CycleCountLine = GetSQL_Update_WMS_CycleCountLine & "  [CycleCountID] = " & .CycleCountID & ""
                GetSQL_Update_WMS_CycleCountLine = GetSQL_Update_WMS_CycleCountLine & ", [ProductID] = " & .ProductID & ""
                GetSQL_Update_WMS_CycleCountLine = GetSQL_Update_WMS_CycleCountLine & ", [PrincipalID] = " & .PrincipalID & ""
                GetSQL_Update_WMS_CycleCountLine = GetSQL_Update_WMS_CycleCountLine & " WHERE "
                GetSQL_Update_WMS_CycleCountLine = GetSQL_Update_WMS_CycleCountLine & " [ID] "
                GetSQL_Update_WMS_CycleCountLine = GetSQL_Update_WMS_CycleCountLine & " = "
                GetSQL_Update_WMS_CycleCountLine = GetSQL_Update_WMS_CycleCountLine & .ID

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Update_WMS_CycleCountLine = ""
        End Try

    End Function

    ''' <summary>
    ''' Builds a DELETE for the single line with the object's ID; no other field is read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_CycleCountLine(ByVal typWMS_CycleCountLine As cls_WMS_CycleCountLine, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_WMS_CycleCountLine = ""
        Try


            GetSQL_Delete_WMS_CycleCountLine = " DELETE [WMS_CycleCountLine] "
            GetSQL_Delete_WMS_CycleCountLine = GetSQL_Delete_WMS_CycleCountLine & " WHERE "
            GetSQL_Delete_WMS_CycleCountLine = GetSQL_Delete_WMS_CycleCountLine & " [ID] = " & typWMS_CycleCountLine.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_Delete_WMS_CycleCountLine = ""
        End Try


    End Function

    ''' <summary>
    ''' Builds the line SELECT with the same columns the populate method reads; sCondition is
    ''' appended verbatim and must supply its own WHERE.
    ''' </summary>
    Public Shared Function GetSQL_WMS_CycleCountLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_WMS_CycleCountLine = ""
        Try

            GetSQL_WMS_CycleCountLine = " SELECT "
            GetSQL_WMS_CycleCountLine = GetSQL_WMS_CycleCountLine & "  [ID] "
            GetSQL_WMS_CycleCountLine = GetSQL_WMS_CycleCountLine & ", [CycleCountID] "
            GetSQL_WMS_CycleCountLine = GetSQL_WMS_CycleCountLine & ", [ProductID] "
            GetSQL_WMS_CycleCountLine = GetSQL_WMS_CycleCountLine & ", [PrincipalID] "
            GetSQL_WMS_CycleCountLine = GetSQL_WMS_CycleCountLine & " FROM [WMS_CycleCountLine] "
            GetSQL_WMS_CycleCountLine = GetSQL_WMS_CycleCountLine & sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            GetSQL_WMS_CycleCountLine = ""
        End Try

    End Function

    ''' <summary>
    ''' Fetches one line by ID through the search overload, starting from a new object so that a
    ''' failure still returns a record.
    ''' </summary>
    Public Shared Function GetWMS_CycleCountLine(ByVal lWMS_CycleCountLineID As Long, _
                            ByVal typConnection As clsConnectionVars) As cls_WMS_CycleCountLine

        GetWMS_CycleCountLine = New cls_WMS_CycleCountLine
        Try

            GetWMS_CycleCountLine = GetWMS_CycleCountLine(" WHERE [ID] = " & lWMS_CycleCountLineID, _
                                                                     typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only the first row, returning a blank line
    ''' when nothing matches.
    ''' </summary>
    Public Shared Function GetWMS_CycleCountLine(ByVal sSearchClause As String, _
                            ByVal typConnection As clsConnectionVars) As cls_WMS_CycleCountLine

        GetWMS_CycleCountLine = New cls_WMS_CycleCountLine
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_CycleCountLine(typConnection, sSearchClause)

            GetWMS_CycleCountLine = Populate_WMS_CycleCountLine(typConnection.dbcConnector.GetDataSet(sSQL), _
                                                                         typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
