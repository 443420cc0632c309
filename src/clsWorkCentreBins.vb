''' <summary>
''' Reads and writes rows of the MFG_WorkCentreBins table by building SQL text and running it
''' through the connector held in clsConnectionVars. A read goes from GetMFG_WorkCentreBins to
''' GetSQL_MFG_WorkCentreBins, then to GetDataSet, then to Populate_MFG_WorkCentreBins, which runs a
''' second query to fill in the related codes. Writes build their statement with a GetSQL_ method
''' and run it with ExecSQL or ExecTransaction. Every method catches exceptions and passes them to
''' chlHandler.Err_Handler. SaveWorkCentreBins replaces a work centre's whole bin list by deleting
''' its rows and then inserting each bin again.
''' </summary>
Public Class clsWorkCentreBins

    ''' <summary>
    ''' Maps row lRow of the first table into a new object, with lRow defaulting to the first row.
    ''' If the dataset is empty, errors, or has no row at lRow, the object comes back with its
    ''' default values.
    ''' </summary>
    Public Shared Function Populate_MFG_WorkCentreBins(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_MFG_WorkCentreBins

        Dim dtsDataset2 As System.Data.DataSet
        Dim nDatasetIsEmpty As DBConnector.TrueFalseErrorType
        Dim sSQL As String = ""
        Dim drwRow As System.Data.DataRow
        Dim typMFG_WorkCentreBins As New cls_MFG_WorkCentreBins()

        Try
            ' DatasetIsEmpty has three outcomes. Error goes to the handler with the connector's
            ' last exception, and True just leaves the object at its defaults without reporting
            ' anything.
            nDatasetIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If nDatasetIsEmpty <> DBConnector.TrueFalseErrorType.Error Then
                If nDatasetIsEmpty = DBConnector.TrueFalseErrorType.False Then

                    drwRow = dtsDataset.Tables(0).Rows(lRow)

                    typMFG_WorkCentreBins.ID = drwRow("ID")
                    typMFG_WorkCentreBins.WorkCentreID = drwRow("WorkCentreID")
                    typMFG_WorkCentreBins.WarehouseID = drwRow("WarehouseID")
                    typMFG_WorkCentreBins.Ranking = drwRow("Ranking")
                    typMFG_WorkCentreBins.BinLocationFromID = drwRow("BinLocationFromID")
                    typMFG_WorkCentreBins.BinLocationToID = drwRow("BinLocationToID")

                    drwRow = Nothing

                    'Populate the lookup values
                    sSQL = " SELECT TOP 1 "
                    ' All four selected columns are named Code, so the results are read by
                    ' position below, in this select order: work centre, warehouse, from bin, to
                    ' bin. The left joins keep the row even when a referenced record is missing.
                    sSQL = sSQL & " WCT.Code, WHS.Code, BIN.Code, BIN2.Code "
                    sSQL = sSQL & " FROM MFG_WorkCentreBins WCB "
                    sSQL = sSQL & " Left Join MFG_WorkCentre WCT ON WCT.ID = WCB.WorkcentreID"
                    sSQL = sSQL & " Left Join WMS_Warehouse WHS ON WHS.ID = WCB.WarehouseID"
                    sSQL = sSQL & " Left Join WMS_BinLocation BIN ON BIN.ID = WCB.BinLocationFromID"
                    sSQL = sSQL & " Left Join WMS_BinLocation BIN2 ON BIN2.ID = WCB.BinLocationToID"
                    ' The ID comes from the row just mapped, so this lookup fetches codes for that
                    ' same record.
                    sSQL = sSQL & " WHERE WCB.ID =" & CStr(typMFG_WorkCentreBins.ID)

                    dtsDataset2 = typConnection.dbcConnector.GetDataSet(sSQL)

                    ' The codes are set only when the lookup returns a row; otherwise they keep
                    ' their defaults while the ID fields stay filled.
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset2) = DBConnector.TrueFalseErrorType.False Then
                        typMFG_WorkCentreBins._WorkCentreCode = dtsDataset2.Tables(0).Rows(0).Item(0)
                        typMFG_WorkCentreBins._WarehouseCode = dtsDataset2.Tables(0).Rows(0).Item(1)
                        typMFG_WorkCentreBins._BinLocationFromCode = dtsDataset2.Tables(0).Rows(0).Item(2)
                        typMFG_WorkCentreBins._BinLocationToCode = dtsDataset2.Tables(0).Rows(0).Item(3)
                    End If
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_WorkCentreBins
    End Function

    ''' <summary>
    ''' Builds the statement with GetSQL_Update_MFG_WorkCentreBins and runs it. If the builder
    ''' failed, sSQL holds its EXEC LogCriticalError statement, and that statement is executed in
    ''' place of the update.
    ''' </summary>
    Public Shared Function UpdateMFG_WorkCentreBins(ByVal typMFG_WorkCentreBins As cls_MFG_WorkCentreBins, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Dim sSQL As String

        Try

            sSQL = ""
            sSQL = GetSQL_Update_MFG_WorkCentreBins(typMFG_WorkCentreBins, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            ' On a False result, the connector's stored exception is what gets reported, not a
            ' local one.
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Same flow as the update, using the insert builder; the result is False if an exception
    ''' occurs before ExecSQL returns.
    ''' </summary>
    Public Shared Function InsertMFG_WorkCentreBins(ByVal typMFG_WorkCentreBins As cls_MFG_WorkCentreBins, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Dim sSQL As String

        Try

            sSQL = ""
            sSQL = GetSQL_Insert_MFG_WorkCentreBins(typMFG_WorkCentreBins, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)

            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function


    ''' <summary>
    ''' The column list leaves out ID, so the database supplies it, and that new ID is not read back
    ''' into the object. For WorkCentreID 5, WarehouseID 2, Ranking 1, from 10, to 11, the values
    ''' part is ( 5, 2, 1, 10, 11 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_WorkCentreBins(ByVal typMFG_WorkCentreBins As cls_MFG_WorkCentreBins, ByVal typConnection As clsConnectionVars) As String

        Dim SQL As String = ""
        Dim typRec As cls_MFG_WorkCentreBins

        Try


            typRec = typMFG_WorkCentreBins

            SQL = " INSERT INTO [MFG_WorkCentreBins] "
            SQL &= " ( "
            SQL &= "  [WorkCentreID] "
            SQL &= ", [WarehouseID] "
            SQL &= ", [Ranking] "
            SQL &= ", [BinLocationFromID] "
            SQL &= ", [BinLocationToID] "
            SQL &= " ) "
            SQL &= " VALUES "
            SQL &= " ( "
            SQL &= "  " & CStr(typRec.WorkCentreID)
            SQL &= ", " & CStr(typRec.WarehouseID)
            SQL &= ", " & CStr(typRec.Ranking)
            SQL &= ", " & CStr(typRec.BinLocationFromID)
            SQL &= ", " & CStr(typRec.BinLocationToID)
            SQL &= " ) "

            ' Clears only the local reference; the caller's object is untouched.
            typRec = Nothing

        Catch ex As Exception
            ' On failure the caller receives a statement that runs the LogCriticalError procedure
            ' with this method's name, so executing the return value never runs a partial insert.
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return SQL

    End Function


    ''' <summary>
    ''' Overwrites all five data columns of the row whose ID matches the object. For ID 7 the
    ''' statement ends in WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_WorkCentreBins(ByVal typMFG_WorkCentreBins As cls_MFG_WorkCentreBins, ByVal typConnection As clsConnectionVars) As String

        Dim SQL As String = ""
        Dim typRec As cls_MFG_WorkCentreBins

        Try

            typRec = typMFG_WorkCentreBins


            SQL = " UPDATE [MFG_WorkCentreBins] "
            SQL &= " SET "
            SQL &= "  [WorkCentreID] = " & CStr(typRec.WorkCentreID)
            SQL &= ", [WarehouseID] = " & CStr(typRec.WarehouseID)
            SQL &= ", [Ranking] = " & CStr(typRec.Ranking)
            SQL &= ", [BinLocationFromID] = " & CStr(typRec.BinLocationFromID)
            SQL &= ", [BinLocationToID] = " & CStr(typRec.BinLocationToID)
            SQL &= " WHERE "
            SQL &= " [ID] "
            SQL &= " = "
            SQL &= CStr(typRec.ID)

            typRec = Nothing

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return SQL

    End Function


    ''' <summary>
    ''' Runs the delete at once instead of returning SQL. nResult stays False if an exception occurs
    ''' before ExecSQL.
    ''' </summary>
    Public Shared Function Delete_MFG_WorkCentreBins(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim nResult As Boolean

        Try

            sSQL = " DELETE [MFG_WorkCentreBins] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & lID


            nResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If nResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return nResult

    End Function


    ''' <summary>
    ''' Builds a delete for one record, chosen by the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_WorkCentreBins(ByVal typMFG_WorkCentreBins As cls_MFG_WorkCentreBins, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [MFG_WorkCentreBins] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typMFG_WorkCentreBins.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' This overload matches on WorkCentreID, so it removes every bin row of that work centre.
    ''' SaveWorkCentreBins uses it before re-inserting.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_WorkCentreBins(ByVal lWorkCentreID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [MFG_WorkCentreBins] "
            sSQL &= " WHERE "
            sSQL &= " [WorkCentreID] = " & lWorkCentreID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended word for word after the FROM clause, so it must start with a space
    ''' and its keyword, for example " WHERE [ID] = 7". An empty condition selects all rows.
    ''' </summary>
    Public Shared Function GetSQL_MFG_WorkCentreBins(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [WorkCentreID] "
            sSQL &= ", [WarehouseID] "
            sSQL &= ", [Ranking] "
            sSQL &= ", [BinLocationFromID] "
            sSQL &= ", [BinLocationToID] "
            sSQL &= " FROM [MFG_WorkCentreBins] "
            sSQL &= sCondition



        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' The Long parameter selects this overload, which turns the ID into a WHERE clause and hands
    ''' it to the string overload.
    ''' </summary>
    Public Shared Function GetMFG_WorkCentreBins(ByVal lMFG_WorkCentreBinsID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_WorkCentreBins

        Dim typMFG_WorkCentreBins As New cls_MFG_WorkCentreBins

        Try

            typMFG_WorkCentreBins = GetMFG_WorkCentreBins(" WHERE [ID] = " & lMFG_WorkCentreBinsID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_WorkCentreBins

    End Function

    ''' <summary>
    ''' Only row 0 of the result is mapped. With several matches the other rows are ignored, and
    ''' since there is no ORDER BY, which row comes first is left to the database.
    ''' </summary>
    Public Shared Function GetMFG_WorkCentreBins(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_WorkCentreBins

        Dim typMFG_WorkCentreBins As New cls_MFG_WorkCentreBins
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_MFG_WorkCentreBins(typConnection, sSearchClause)
            typMFG_WorkCentreBins = Populate_MFG_WorkCentreBins(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_WorkCentreBins

    End Function

    ''' <summary>
    ''' Returns True only when the delete and every insert succeed. Exceptions are reported and give
    ''' False.
    ''' </summary>
    Public Shared Function SaveWorkCentreBins(typWorkCentre As cls_MFG_WorkCentre, typConnection As clsConnectionVars) As Boolean
        Try
            Dim bResult As Boolean
            Dim sSQL As String
            ' Deleting first keeps repeated saves from duplicating rows. If the delete fails, the
            ' method returns False before inserting anything.
            sSQL = GetSQL_Delete_MFG_WorkCentreBins(typWorkCentre.ID, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bResult = False Then
                Return False
            End If
            For i As Integer = 0 To typWorkCentre.BinLocations.Count - 1
                ' Stamps each bin with the work centre's ID before building its insert, so every
                ' new row belongs to this work centre whatever the bin held before.
                typWorkCentre.BinLocations(i).WorkCentreID = typWorkCentre.ID
                sSQL = GetSQL_Insert_MFG_WorkCentreBins(typWorkCentre.BinLocations(i), typConnection)
                ' Each statement goes through a separate ExecTransaction call, and the loop stops
                ' at the first failure. This method does not undo the delete or the inserts that
                ' already ran.
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bResult = False Then
                    Exit For
                End If
            Next

            ' With an empty BinLocations list the loop does not run, so the result is the delete's
            ' result, and the work centre is left with no bins.
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function


End Class
