' Maps rows of the FMS_BAS_Detail table to cls_FMS_BAS_Detail objects and back. The GetSQL_
' methods only build statement text from an object's fields. UpdateFMS_BAS_Detail and
' InsertFMS_BAS_Detail pass that text to the connector's ExecSQL. The GetFMS_BAS_Detail overloads
' build a WHERE clause, run it through GetSQL_FMS_BAS_Detail and GetDataSet, and finish in
' Populate_FMS_BAS_Detail. Every method reports exceptions through the connection's
' chlHandler.Err_Handler instead of rethrowing them, so a failure gives the caller a default
' object, False, or fallback SQL text.
Imports System.Reflection
Public Class clsBASDetail

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populate cls_FMS_BAS_Detail from Dataset
    ''' </summary>
    ''' <param name="dtsDataset">Dataset</param>
    ''' <param name="typConnection">Connection Info</param>
    ''' <param name="lRow">Row Number</param>
    ''' <returns>Populate Object</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Populate_FMS_BAS_Detail(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_FMS_BAS_Detail

        ' Created up front so every path returns an object: an empty dataset, a connector error or
        ' an early exception all return this default instance, with ID 0 and empty strings.
        Dim typReturn As New cls_FMS_BAS_Detail

        Try

            ' DatasetIsEmpty returns a three-way value. Only False (rows present) reads data, True
            ' has no case and keeps the default, and Error reports the connector's stored
            ' exception.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.False

                    ' lRow defaults to 0, so callers that pass nothing read the first row of the
                    ' first table. An index past the last row throws and is reported by the Catch.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' These columns are assigned with no DBNull check. A null in any of them
                        ' raises a cast error part-way through, and the Catch then returns an
                        ' object filled only up to that column.
                        typReturn.ID = .Item("ID")
                        typReturn.BASPeriodID = .Item("BASPeriodID")
                        typReturn.BASCategoryID = .Item("BASCategoryID")
                        typReturn.GrossAmount = .Item("GrossAmount")
                        typReturn.NetAmount = .Item("NetAmount")
                        typReturn.GSTAmount = .Item("GSTAmount")
                        typReturn.DocTypeID = .Item("DocTypeID")
                        typReturn.DocID = .Item("DocID")

                        ' DocDate and TxnDate are copied only when not null; otherwise they keep
                        ' DateTime.MinValue.
                        If Not IsDBNull(.Item("DocDate")) Then
                            typReturn.DocDate = .Item("DocDate")
                        End If

                        ' ToString turns a DBNull into an empty string, so a null in these text
                        ' columns does not fail.
                        typReturn.RefCode = .Item("RefCode").ToString
                        typReturn.RefName = .Item("RefName").ToString
                        typReturn.ABN = .Item("ABN").ToString

                        If Not IsDBNull(.Item("TxnDate")) Then
                            typReturn.TxnDate = .Item("TxnDate")
                        End If

                    End With

                ' The connector keeps its own last exception, so it is reported here instead of
                ' one caught locally.
                Case DBConnector.TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End With

            End Select
        Catch ex As Exception
            With typConnection
                .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            End With
        End Try

        Return typReturn

    End Function

    Public Shared Function UpdateFMS_BAS_Detail(ByVal typFMS_BAS_Detail As cls_FMS_BAS_Detail,
                                                         ByVal typConnection As clsConnectionVars) As Boolean

        ' The result starts as False and becomes True only when ExecSQL reports success.
        ' Validation or build failures in GetSQL_Update_FMS_BAS_Detail still reach ExecSQL, either
        ' as an empty string or as the LogCriticalError call text.
        UpdateFMS_BAS_Detail = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_BAS_Detail(typFMS_BAS_Detail, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                UpdateFMS_BAS_Detail = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    Public Shared Function InsertFMS_BAS_Detail(ByVal typFMS_BAS_Detail As cls_FMS_BAS_Detail,
                                                         ByVal typConnection As clsConnectionVars) As Boolean

        ' Same pattern as UpdateFMS_BAS_Detail. sDocID_AutoID is not passed, so DocID always comes
        ' from the object here.
        InsertFMS_BAS_Detail = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_BAS_Detail(typFMS_BAS_Detail, typConnection)
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
                InsertFMS_BAS_Detail = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an INSERT that lists every column except ID, which the table generates. If the build
    ''' throws, the result is replaced by an EXEC LogCriticalError call naming this method, so a
    ''' partial statement is never returned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_BAS_Detail(ByVal typFMS_BAS_Detail As cls_FMS_BAS_Detail, ByVal typConnection As clsConnectionVars, Optional ByVal sDocID_AutoID As String = "") As String
        Dim sSQL As String = ""
        Try
            With typFMS_BAS_Detail
                'Note: All fields should be listed, except ID which is an identity.

                sSQL = " INSERT INTO [FMS_BAS_Detail] " & vbNewLine
                sSQL &= " ( " & vbNewLine
                sSQL &= "  [BASPeriodID] " & vbNewLine
                sSQL &= ", [BASCategoryID] " & vbNewLine
                sSQL &= ", [GrossAmount] " & vbNewLine
                sSQL &= ", [NetAmount] " & vbNewLine
                sSQL &= ", [GSTAmount] " & vbNewLine
                sSQL &= ", [DocTypeID] " & vbNewLine
                sSQL &= ", [DocID] " & vbNewLine
                sSQL &= ", [DocDate] " & vbNewLine
                sSQL &= ", [RefCode] " & vbNewLine
                sSQL &= ", [RefName] " & vbNewLine
                sSQL &= ", [ABN] " & vbNewLine
                sSQL &= ", [TxnDate] " & vbNewLine
                sSQL &= " ) " & vbNewLine
                sSQL &= " VALUES " & vbNewLine
                sSQL &= " ( " & vbNewLine
                sSQL &= "  " & .BASPeriodID & vbNewLine
                sSQL &= ", " & .BASCategoryID & vbNewLine
                ' InvariantCulture fixes the decimal point. For example, 1234.5 is written as
                ' 1234.5 even where the current culture would give 1234,5, which the
                ' comma-separated VALUES list would read as two values.
                sSQL &= ", " & Convert.ToString(.GrossAmount, System.Globalization.CultureInfo.InvariantCulture) & vbNewLine
                sSQL &= ", " & Convert.ToString(.NetAmount, System.Globalization.CultureInfo.InvariantCulture) & vbNewLine
                sSQL &= ", " & Convert.ToString(.GSTAmount, System.Globalization.CultureInfo.InvariantCulture) & vbNewLine
                sSQL &= ", " & .DocTypeID & vbNewLine
                ' Any non-empty sDocID_AutoID is placed verbatim and unquoted in the DocID slot.
                ' For example, "42" yields ", 42" whatever .DocID holds.
                If sDocID_AutoID <> "" Then
                    sSQL &= ", " & sDocID_AutoID & vbNewLine
                Else
                    sSQL &= ", " & .DocID & vbNewLine
                End If
                ' Dates and text go through the connector's Date2SQL and Str2SQL, while the
                ' numbers above are concatenated directly.
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DocDate) & vbNewLine
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RefCode) & vbNewLine
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.RefName) & vbNewLine
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ABN) & vbNewLine
                ' TxnDate is not taken from the object: the server's getdate() stamps the row when
                ' the statement runs.
                sSQL &= ", getdate() " & vbNewLine
                sSQL &= " ) " & vbNewLine

            End With

        Catch ex As Exception
            ' This fallback text replaces whatever had been built. Insert and Update pass it
            ' straight to ExecSQL.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sSQL)

    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets every column except ID and targets the row by ID. It refuses to
    ''' build anything unless RefCode, RefName and ABN are all non-empty.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_BAS_Detail(ByVal typFMS_BAS_Detail As cls_FMS_BAS_Detail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_BAS_Detail
                ' The checks run in this order, so only the first empty field is reported, and the
                ' early Return hands back the still-empty sSQL.
                If .RefCode = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[RefCode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .RefName = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[RefName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .ABN = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[ABN] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                'Note: All fields should be listed, except ID which is the key field.

                sSQL = " UPDATE [FMS_BAS_Detail] "
                sSQL &= " SET "
                sSQL &= " [BASPeriodID] = " & .BASPeriodID & ", "
                sSQL &= " [BASCategoryID] = " & .BASCategoryID & ", "
                sSQL &= " [GrossAmount] = " & Convert.ToString(.GrossAmount, System.Globalization.CultureInfo.InvariantCulture) & ", "
                sSQL &= " [NetAmount] = " & Convert.ToString(.NetAmount, System.Globalization.CultureInfo.InvariantCulture) & ", "
                sSQL &= " [GSTAmount] = " & Convert.ToString(.GSTAmount, System.Globalization.CultureInfo.InvariantCulture) & ", "
                sSQL &= " [DocTypeID] = " & .DocTypeID & ", "
                sSQL &= " [DocID] = " & .DocID & ", "
                sSQL &= " [DocDate] = " & typConnection.dbcConnector.Date2SQL(.DocDate) & ", "
                sSQL &= " [RefCode] = " & typConnection.dbcConnector.Str2SQL(.RefCode) & ", "
                sSQL &= " [RefName] = " & typConnection.dbcConnector.Str2SQL(.RefName) & ", "
                sSQL &= " [ABN] = " & typConnection.dbcConnector.Str2SQL(.ABN) & ", "
                ' As on insert, TxnDate is overwritten with the server's getdate() rather than the
                ' object's value.
                sSQL &= " [TxnDate] = getdate() "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The row is matched on ID only, so an object with the default ID 0 produces WHERE
                ' [ID] = 0.
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sSQL)
    End Function

    ''' <summary>
    ''' Uses the same validation and key as GetSQL_Update_FMS_BAS_Detail. This statement does not
    ''' write RefCode, RefName or ABN, and it stores the object's own TxnDate through Date2SQL
    ''' instead of getdate().
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_BAS_Detail_NonML(ByVal typFMS_BAS_Detail As cls_FMS_BAS_Detail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFMS_BAS_Detail
                If .RefCode = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[RefCode] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .RefName = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[RefName] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .ABN = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, "[ABN] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                'Note: All fields should be listed, except ID which is the key field.

                sSQL = " UPDATE [FMS_BAS_Detail] "
                sSQL &= " SET "
                sSQL &= " [BASPeriodID] = " & .BASPeriodID & ", "
                sSQL &= " [BASCategoryID] = " & .BASCategoryID & ", "
                sSQL &= " [GrossAmount] = " & Convert.ToString(.GrossAmount, System.Globalization.CultureInfo.InvariantCulture) & ", "
                sSQL &= " [NetAmount] = " & Convert.ToString(.NetAmount, System.Globalization.CultureInfo.InvariantCulture) & ", "
                sSQL &= " [GSTAmount] = " & Convert.ToString(.GSTAmount, System.Globalization.CultureInfo.InvariantCulture) & ", "
                sSQL &= " [DocTypeID] = " & .DocTypeID & ", "
                sSQL &= " [DocID] = " & .DocID & ", "
                sSQL &= " [DocDate] = " & typConnection.dbcConnector.Date2SQL(.DocDate) & ", "
                ' This is the last SET item, so it has no trailing comma; adding a column after it
                ' means adding one here.
                sSQL &= " [TxnDate] = " & typConnection.dbcConnector.Date2SQL(.TxnDate) & " "
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sSQL)
    End Function

    ''' <summary>
    ''' Deletes by the object's ID alone; no other field of the object is used.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_BAS_Detail(ByVal typFMS_BAS_Detail As cls_FMS_BAS_Detail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_BAS_Detail] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_BAS_Detail.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return (sSQL)
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Delete Record from Table
    ''' </summary>
    ''' <param name="lDocTypeID">docType ID</param>
    ''' <param name="lDocID">Doc ID</param>
    ''' <param name="typConnection">DBConnection</param>
    ''' <returns> SQl</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_FMS_BAS_Detail(ByVal lDocTypeID As Long, ByVal lDocID As Long, ByVal typConnection As clsConnectionVars) As String
        ' Deletes by the document link rather than by key, so every detail row with this DocTypeID
        ' and DocID pair is removed. For example, DocTypeID 2 with DocID 15 removes all rows
        ' linked to that document.
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FMS_BAS_Detail] "
            sSQL &= " WHERE [DocTypeID] = " & lDocTypeID
            sSQL &= " AND   [DocID] = " & lDocID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return (sSQL)

    End Function


    ''' <summary>
    ''' sCondition is appended with no separator, so it must start with a space, for example " WHERE
    ''' [ID] = 7". The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_BAS_Detail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [BASPeriodID] "
            sSQL &= ", [BASCategoryID] "
            sSQL &= ", [GrossAmount] "
            sSQL &= ", [NetAmount] "
            sSQL &= ", [GSTAmount] "
            sSQL &= ", [DocTypeID] "
            sSQL &= ", [DocID] "
            sSQL &= ", [DocDate] "
            sSQL &= ", [RefCode] "
            sSQL &= ", [RefName] "
            sSQL &= ", [ABN] "
            sSQL &= ", [TxnDate] "
            sSQL &= " FROM [FMS_BAS_Detail] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return (sSQL)
    End Function

    Public Shared Function GetFMS_BAS_Detail(lDocTypeID As Long, lDocID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_Detail

        ' Looks up by the document link. If several rows share DocTypeID and DocID, Populate reads
        ' only the first row returned; if none match, the default object comes back.
        Dim typReturn As New cls_FMS_BAS_Detail

        Try

            'get by foreign
            typReturn = GetFMS_BAS_Detail(" WHERE [DocTypeID] = " & lDocTypeID & " AND [DocID] = " & lDocID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typReturn

    End Function

    Public Shared Function GetFMS_BAS_Detail(lFMS_BAS_DetailID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_Detail

        Dim typReturn As New cls_FMS_BAS_Detail

        Try
            ' Delegates to the string overload with a key filter. The leading space in " WHERE" is
            ' what GetSQL_FMS_BAS_Detail needs.
            typReturn = GetFMS_BAS_Detail(" WHERE [ID] = " & lFMS_BAS_DetailID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typReturn

    End Function

    Public Shared Function GetFMS_BAS_Detail(sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_BAS_Detail

        Dim typReturn As New cls_FMS_BAS_Detail

        Try
            Dim sSQL As String = ""
            ' This is the shared end of all three lookups: build the SELECT with the caller's
            ' clause, fetch it with GetDataSet, then populate from row 0.
            sSQL = GetSQL_FMS_BAS_Detail(typConnection, sSearchClause)
            typReturn = Populate_FMS_BAS_Detail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typReturn

    End Function


End Class
