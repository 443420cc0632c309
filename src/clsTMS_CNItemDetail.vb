''' <summary>
''' Maps rows of the TMS_CNItemDetail table to and from cls_TMS_CNItemDetail objects by building SQL
''' text and running it through the connection's dbcConnector. Reads run GetTMS_CNItemDetail by ID,
''' then GetTMS_CNItemDetail by clause, then GetSQL_TMS_CNItemDetail, GetDataSet and
''' Populate_TMS_CNItemDetail; inserts and updates run a GetSQL builder and then ExecSQL. Every
''' method uses the clsConnectionVars passed in: dbcConnector for database work and chlHandler for
''' reporting failures. Each method catches its own exceptions, reports them, and returns a default
''' object, False or a fallback SQL string. UpdateScanned batches one UPDATE per scan line and sends
''' them through ExecTransaction.
''' </summary>
Public Class clsTMS_CNItemDetail

    ''' <summary>
    ''' Fills a new object from row lRow of the first table; lRow defaults to 0, so callers that
    ''' pass nothing get the first row.
    ''' </summary>
    Public Shared Function Populate_TMS_CNItemDetail(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_CNItemDetail

        Dim typNew_TMS_CNItemDetail As New cls_TMS_CNItemDetail

        Try
            ' Only the False and Error results are handled, so a dataset the connector reports as
            ' empty returns the object untouched.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.False

                    ' CInt(lRow) throws on values beyond the Integer range. An out-of-range row
                    ' index throws as well, and the Catch below handles both.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        ' CLng and CInt throw on DBNull, so a null in any numeric column ends the
                        ' copy there and returns a partly filled object.
                        typNew_TMS_CNItemDetail.ID = CLng(.Item("ID"))

                        typNew_TMS_CNItemDetail.ConsignmentID = CLng(.Item("ConsignmentID"))

                        typNew_TMS_CNItemDetail.ConsignmentLineID = CLng(.Item("ConsignmentLineID"))

                        typNew_TMS_CNItemDetail.ItemNo = CInt(.Item("ItemNo"))

                        typNew_TMS_CNItemDetail.ItemType = CInt(.Item("ItemType"))

                        ' ToString turns a DBNull barcode into an empty string instead of
                        ' throwing.
                        typNew_TMS_CNItemDetail.BarCode = .Item("BarCode").ToString

                        typNew_TMS_CNItemDetail.Scanned = CInt(.Item("Scanned"))
                    End With

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typNew_TMS_CNItemDetail
    End Function

    Public Shared Function UpdateTMS_CNItemDetail(ByVal typTMS_CNItemDetail As cls_TMS_CNItemDetail, ByVal typConnection As clsConnectionVars) As Boolean

        Dim fFound As Boolean = False
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Update_TMS_CNItemDetail(typTMS_CNItemDetail, typConnection)

            ' ExecSQL's result is the return value; on False the connector's stored exception is
            ' reported.
            fFound = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not fFound Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return fFound
    End Function

    ''' <summary>
    ''' ID is left out of the column list, and the new row's ID is not read back into the object.
    ''' </summary>
    Public Shared Function InsertTMS_CNItemDetail(ByVal typTMS_CNItemDetail As cls_TMS_CNItemDetail, ByVal typConnection As clsConnectionVars) As Boolean

        Dim fFound As Boolean = False
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_TMS_CNItemDetail(typTMS_CNItemDetail, typConnection)

            fFound = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not fFound Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return fFound
    End Function

    Public Shared Function GetSQL_Insert_TMS_CNItemDetail(ByVal typTMS_CNItemDetail As cls_TMS_CNItemDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_CNItemDetail
                sSQL = " INSERT INTO [TMS_CNItemDetail] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ConsignmentID] "
                sSQL = sSQL & ", [ConsignmentLineID] "
                sSQL = sSQL & ", [ItemNo] "
                sSQL = sSQL & ", [ItemType] "
                sSQL = sSQL & ", [BarCode] "
                sSQL = sSQL & ", [Scanned] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' Numbers are appended as text, and only BarCode goes through Str2SQL. For
                ' example, values 12, 3, 1, 2 and Scanned 0 give "VALUES ( 12, 3, 1, 2, <barcode>,
                ' 0 )".
                sSQL = sSQL & "  " & .ConsignmentID
                sSQL = sSQL & ", " & .ConsignmentLineID
                sSQL = sSQL & ", " & .ItemNo
                sSQL = sSQL & ", " & .ItemType
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.BarCode)
                sSQL = sSQL & ", " & .Scanned
                sSQL = sSQL & " ) "

            End With

        Catch ex As Exception
            ' On failure the caller receives a call to LogCriticalError carrying this method's
            ' name, so executing the result runs that procedure instead of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_Update_TMS_CNItemDetail(ByVal typTMS_CNItemDetail As cls_TMS_CNItemDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_CNItemDetail

                ' A BarCode of Nothing also matches here, because VB string comparison treats
                ' Nothing as "". The empty string is then returned. The insert builder has no such
                ' check.
                If (.BarCode = "") Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[BarCode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                ' Every column except ID is overwritten from the object, so it should hold current
                ' values for all fields, for example from GetTMS_CNItemDetail.
                sSQL = " UPDATE [TMS_CNItemDetail] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ConsignmentID] = " & .ConsignmentID
                sSQL = sSQL & ", [ConsignmentLineID] = " & .ConsignmentLineID
                sSQL = sSQL & ", [ItemNo] = " & .ItemNo
                sSQL = sSQL & ", [ItemType] = " & .ItemType
                sSQL = sSQL & ", [BarCode] = " & typConnection.dbcConnector.Str2SQL(.BarCode)
                sSQL = sSQL & ", [Scanned] = " & .Scanned
                ' The row is matched on ID alone; an object with ID 57 yields "... WHERE [ID] =
                ' 57".
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Reads only the object's ID. Unlike insert and update, no method here executes the result, so
    ''' the caller must run it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_CNItemDetail(ByVal typTMS_CNItemDetail As cls_TMS_CNItemDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [TMS_CNItemDetail] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typTMS_CNItemDetail.ID


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must carry its own keyword,
    ''' such as "WHERE [ID] = 5" or an ORDER BY. An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CNItemDetail(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ConsignmentID] "
            sSQL = sSQL & ", [ConsignmentLineID] "
            sSQL = sSQL & ", [ItemNo] "
            sSQL = sSQL & ", [ItemType] "
            sSQL = sSQL & ", [BarCode] "
            sSQL = sSQL & ", [Scanned] "
            sSQL = sSQL & " FROM [TMS_CNItemDetail] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Overload resolution on Long versus String picks between this lookup and the clause version.
    ''' An ID of 42 becomes the clause " WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetTMS_CNItemDetail(ByVal lTMS_CNItemDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_CNItemDetail
        Dim typNew_TMS_CNItemDetail As New cls_TMS_CNItemDetail

        Try

            ' Errors inside the clause overload are reported there; this Catch only sees failures
            ' in the call itself.
            typNew_TMS_CNItemDetail = GetTMS_CNItemDetail(" WHERE [ID] = " & lTMS_CNItemDetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typNew_TMS_CNItemDetail
    End Function


    Public Shared Function GetTMS_CNItemDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_CNItemDetail
        Dim typNew_TMS_CNItemDetail As New cls_TMS_CNItemDetail

        Try

            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            sSQL = GetSQL_TMS_CNItemDetail(sSearchClause, typConnection)

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Populate is called with the default row index, so if the clause matches several rows
            ' only the first is returned.
            typNew_TMS_CNItemDetail = Populate_TMS_CNItemDetail(dtsDataset, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typNew_TMS_CNItemDetail
    End Function

    Public Shared Function UpdateScanned(ByVal typCNBarcodeScanFile As cls_TMS_CNBarcodeScanFile, ByVal typConnection As clsConnectionVars) As Boolean
        Dim fFound As Boolean = False

        Try
            Dim sScanned As String = ""
            Dim intCount As Integer
            With typCNBarcodeScanFile
                ' Only scan lines with a CNItemDetailID above zero add a statement; other lines
                ' are skipped.
                For intCount = 0 To .CNBarcodeScanFileLines.Count - 1
                    If .CNBarcodeScanFileLines(intCount).CNItemDetailID > 0 Then
                        sScanned = sScanned & " UPDATE [TMS_CNItemDetail] "
                        sScanned = sScanned & " SET [Scanned] = " & 1
                        ' Statements are concatenated with no separator. IDs 5 and 9 give " UPDATE
                        ' ... SET [Scanned] = 1 WHERE [ID] = 5 UPDATE ... WHERE [ID] = 9", and a
                        ' repeated ID adds a repeated statement.
                        sScanned = sScanned & " WHERE [ID] = " & .CNBarcodeScanFileLines(intCount).CNItemDetailID

                    End If
                Next
            End With

            If sScanned <> "" Then
                ' The whole batch goes to the database in one ExecTransaction call rather than one
                ' ExecSQL call per line.
                fFound = typConnection.dbcConnector.ExecTransaction(sScanned)
            Else
                ' With no qualifying lines, nothing is sent and the method reports success.
                fFound = True
            End If

            ' This check covers only a False result from ExecTransaction, since the empty case was
            ' set to True above.
            If fFound = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return fFound
    End Function

End Class
