' Maps rows of the TMS_POP_CNItemLine table to cls_TMS_POP_CNItemLine objects and back. The Get
' methods build a SELECT through GetSQL_TMS_POP_CNItemLine, fetch a DataSet from the connector
' held in clsConnectionVars, and hand it to one of the Populate methods. Insert and Update build
' their statements through the GetSQL builders and run them inside a connector transaction. Every
' method reports exceptions through the connection's handler instead of rethrowing, so callers
' receive an empty string, an empty list, a default object or False rather than an exception.
Imports CentralHandlerLibrary

Public Class clsTMSPOPCNItemLine

    ''' <summary>
    ''' Builds one object per row of the first table. Only the False result of DatasetIsEmpty reads
    ''' rows; the True result falls through with no report and returns the empty list. The column
    ''' names read here must match those selected by GetSQL_TMS_POP_CNItemLine.
    ''' </summary>
    Public Shared Function Populate_TMS_POP_CNItemLines(ByVal dtsDataset As DataSet, _
                                            ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_POP_CNItemLine)

        Dim typTMS_POP_CNItemLines As New List(Of cls_TMS_POP_CNItemLine)

        Try
            ' Only process data from a filled dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                        typConnection.dbcConnector.GetErrorException(), _
                                                        MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    ' Loop through dataset
                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typTMS_POP_CNItemLine As New cls_TMS_POP_CNItemLine
                        With drwRow
                            ' ID, CNItemLineID, ReasonID, POPID and ManifestLineID are assigned by
                            ' implicit conversion, so a NULL in any of them throws; the Catch then
                            ' returns a list holding only the rows converted before the failing
                            ' one.
                            typTMS_POP_CNItemLine.ID = .Item("ID")
                            typTMS_POP_CNItemLine.CNItemLineID = .Item("CNItemLineID")
                            typTMS_POP_CNItemLine.ReasonID = .Item("ReasonID")
                            ' ToString turns a DBNull note into an empty string, matching the
                            ' field's default.
                            typTMS_POP_CNItemLine.ReasonNote = .Item("ReasonNote").ToString
                            typTMS_POP_CNItemLine.POPID = .Item("POPID")
                            typTMS_POP_CNItemLine.ManifestLineID = .Item("ManifestLineID")
                            ' A NULL ProcessedDatetime leaves the field at the default DateTime
                            ' value.
                            If IsDBNull(.Item("ProcessedDatetime")) = False Then typTMS_POP_CNItemLine.ProcessedDatetime = .Item("ProcessedDatetime")
                            ' The column check lets datasets from other queries without
                            ' FreightTypeID be used. The DBNull check covers rows where either
                            ' LEFT JOIN in the SELECT found no match, leaving _FreightTypeID at 0.
                            If dtsDataset.Tables(0).Columns.Contains("FreightTypeID") AndAlso IsDBNull(.Item("FreightTypeID")) = False Then typTMS_POP_CNItemLine._FreightTypeID = .Item("FreightTypeID")
                        End With
                        typTMS_POP_CNItemLines.Add(typTMS_POP_CNItemLine)
                    Next
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_POP_CNItemLines
    End Function

    ''' <summary>
    ''' Reads the single row chosen by iRow into a new object. An empty dataset returns the object
    ''' with all defaults, so its ID is 0. An iRow beyond the last row throws inside the Try, so the
    ''' handler is called and a default object is returned. FreightTypeID is not read here, so
    ''' _FreightTypeID stays 0.
    ''' </summary>
    Public Shared Function Populate_TMS_POP_CNItemLine(ByVal dtsDataset As DataSet, _
                                            ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal iRow As Int32 = 0) As cls_TMS_POP_CNItemLine

        Dim typTMS_POP_CNItemLine As New cls_TMS_POP_CNItemLine

        Try
            ' Only process data from a filled dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                        typConnection.dbcConnector.GetErrorException(), _
                                                        MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        typTMS_POP_CNItemLine.ID = .Item("ID")
                        typTMS_POP_CNItemLine.CNItemLineID = .Item("CNItemLineID")
                        typTMS_POP_CNItemLine.ReasonID = .Item("ReasonID")
                        typTMS_POP_CNItemLine.ReasonNote = .Item("ReasonNote").ToString
                        typTMS_POP_CNItemLine.POPID = .Item("POPID")
                        typTMS_POP_CNItemLine.ManifestLineID = .Item("ManifestLineID")
                        If IsDBNull(.Item("ProcessedDatetime")) = False Then typTMS_POP_CNItemLine.ProcessedDatetime = .Item("ProcessedDatetime")

                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_POP_CNItemLine
    End Function

    ''' <summary>
    ''' Writes every column except ID to the row whose ID matches the object's ID, as one
    ''' transaction. The commit is attempted only after ExecTransaction succeeds. A False from
    ''' either step triggers a rollback and a report of the connector's stored exception, and an
    ''' exception anywhere also rolls back. Returns True only when both execution and commit
    ''' succeeded.
    ''' </summary>
    Public Shared Function UpdateTMS_POP_CNItemLine(ByVal typTMS_POP_CNItemLine As cls_TMS_POP_CNItemLine, _
                ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False

        Try
            Dim strSQL As String = ""

            ' The transaction is opened before the SQL is built, so every path after this point,
            ' including a thrown exception, ends in a commit or a rollback.
            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_TMS_POP_CNItemLine(typTMS_POP_CNItemLine, typConnection)

            blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)
            If blnSuccess = True Then blnSuccess = typConnection.dbcConnector.CommitTransaction()

            If blnSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                typConnection.dbcConnector.GetErrorException(), _
                                MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess
    End Function

    ''' <summary>
    ''' Uses the same transaction pattern as UpdateTMS_POP_CNItemLine, but adds a new row. ID is not
    ''' in the column list, so the object's ID is neither sent nor filled in with the new row's key.
    ''' </summary>
    Public Shared Function InsertTMS_POP_CNItemLine(ByVal typTMS_POP_CNItemLine As cls_TMS_POP_CNItemLine, _
                                                    ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnSuccess As Boolean = False

        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Insert_TMS_POP_CNItemLine(typTMS_POP_CNItemLine, typConnection)

            blnSuccess = typConnection.dbcConnector.ExecTransaction(strSQL)

            If blnSuccess = True Then blnSuccess = typConnection.dbcConnector.CommitTransaction()

            If blnSuccess = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                typConnection.dbcConnector.GetErrorException(), _
                                MsgBoxStyle.Critical)
                ' Unlike the update path, the stored connector error is cleared once it has been
                ' reported.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess
    End Function

    Public Shared Function GetSQL_Insert_TMS_POP_CNItemLine(ByVal typTMS_POP_CNItemLine As cls_TMS_POP_CNItemLine, _
                ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            With typTMS_POP_CNItemLine
                ' An empty ReasonNote is reported and yields an empty string, which
                ' InsertTMS_POP_CNItemLine still passes to ExecTransaction inside its open
                ' transaction.
                If .ReasonNote = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        "[ReasonNote] cannot be empty.", MsgBoxStyle.Critical)
                    Return strSQL
                End If
                strSQL += " INSERT INTO [TMS_POP_CNItemLine] "
                strSQL += " ( "
                strSQL += "  [CNItemLineID] "
                strSQL += ", [ReasonID] "
                strSQL += ", [ReasonNote] "
                strSQL += ", [POPID] "
                strSQL += ", [ManifestLineID] "
                strSQL += ", [ProcessedDatetime] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                ' Numeric fields are concatenated as they are, while the note and the date go
                ' through the connector's Str2SQL and Date2SQL helpers. A ProcessedDatetime that
                ' was never set from the database still holds the default DateTime value when it
                ' is passed to Date2SQL.
                strSQL += "  " & .CNItemLineID
                strSQL += ", " & .ReasonID
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.ReasonNote)
                strSQL += ", " & .POPID
                strSQL += ", " & .ManifestLineID
                strSQL += ", " & typConnection.dbcConnector.Date2SQL(.ProcessedDatetime)
                strSQL += " ) "

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                    ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL
    End Function

    Public Shared Function GetSQL_Update_TMS_POP_CNItemLine(ByVal typTMS_POP_CNItemLine As cls_TMS_POP_CNItemLine, _
                ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            With typTMS_POP_CNItemLine
                ' For an object with ID 42 this yields a statement ending in WHERE [ID] = 42. An
                ' object never loaded from the table has ID 0, and the statement then targets ID
                ' 0. Unlike the insert builder, this builder makes no ReasonNote check.
                strSQL = " UPDATE [TMS_POP_CNItemLine] "
                strSQL += " SET "
                strSQL += "  [CNItemLineID] = " & .CNItemLineID
                strSQL += ", [ReasonID] = " & .ReasonID
                strSQL += ", [ReasonNote] = " & typConnection.dbcConnector.Str2SQL(.ReasonNote)
                strSQL += ", [POPID] = " & .POPID
                strSQL += ", [ManifestLineID] = " & .ManifestLineID
                strSQL += ", [ProcessedDatetime] = " & typConnection.dbcConnector.Date2SQL(.ProcessedDatetime)
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                    ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL
    End Function

    Public Shared Function GetSQL_Delete_TMS_POP_CNItemLine(ByVal typTMS_POP_CNItemLine As cls_TMS_POP_CNItemLine, _
                    ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            ' Only builds the statement; nothing in this class executes it, so the caller must run
            ' it.
            strSQL = " DELETE [TMS_POP_CNItemLine] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & typTMS_POP_CNItemLine.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended straight after the joins, so it must start with a space and its own
    ''' keyword, as in " WHERE [TMS_POP_CNItemLine].[ID] = 7". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_POP_CNItemLine(ByVal typConnection As clsConnectionVars, _
                            Optional ByVal sCondition As String = "") As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            ' Columns are qualified with the table name because TMS_ManifestLine and
            ' TMS_Consignment, joined below, also have an ID column.
            strSQL += "  [TMS_POP_CNItemLine].[ID] "
            strSQL += ", [TMS_POP_CNItemLine].[CNItemLineID] "
            strSQL += ", [TMS_POP_CNItemLine].[ReasonID] "
            strSQL += ", [TMS_POP_CNItemLine].[ReasonNote] "
            strSQL += ", [TMS_POP_CNItemLine].[POPID] "
            strSQL += ", [TMS_POP_CNItemLine].[ManifestLineID] "
            strSQL += ", [TMS_POP_CNItemLine].[ProcessedDatetime] "
            strSQL += ", TMS_Consignment.FreightTypeID "
            strSQL += " FROM [TMS_POP_CNItemLine] "
            ' The LEFT JOINs keep POP lines whose manifest line or consignment is missing.
            ' FreightTypeID is then NULL, and Populate_TMS_POP_CNItemLines skips it.
            strSQL += " LEFT JOIN TMS_ManifestLine ON TMS_ManifestLine.ID = TMS_POP_CNItemLine.ManifestLineID "
            strSQL += " LEFT JOIN TMS_Consignment ON TMS_Consignment.ID= TMS_ManifestLine.ConsignmentID "
            strSQL += sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL
    End Function

    Public Shared Function GetTMS_POP_CNItemLine(ByVal lTMS_POP_CNItemLineID As Int64, _
                       ByVal typConnection As clsConnectionVars) As cls_TMS_POP_CNItemLine

        Dim typTMS_POP_CNItemLine As New cls_TMS_POP_CNItemLine
        Try
            ' Delegates to the String overload with a WHERE clause built from the key; for key 7
            ' the SQL ends in WHERE [TMS_POP_CNItemLine].[ID] = 7. When no row matches, the
            ' returned object has ID 0.
            typTMS_POP_CNItemLine = GetTMS_POP_CNItemLine(" WHERE [TMS_POP_CNItemLine].[ID] = " & lTMS_POP_CNItemLineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_POP_CNItemLine
    End Function

    Public Shared Function GetTMS_POP_CNItemLine(ByVal sSearchClause As String, _
                         ByVal typConnection As clsConnectionVars) As cls_TMS_POP_CNItemLine

        Dim typTMS_POP_CNItemLine As New cls_TMS_POP_CNItemLine

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_POP_CNItemLine(typConnection, sSearchClause)

            ' Only row 0 is read, so when the clause matches several rows the rest are ignored.
            typTMS_POP_CNItemLine = Populate_TMS_POP_CNItemLine(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_POP_CNItemLine
    End Function

    Public Shared Function GetTMS_POP_CNItemLines(ByVal sSearchClause As String, _
                                ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_POP_CNItemLine)

        Dim typTMS_POP_CNItemLines As New List(Of cls_TMS_POP_CNItemLine)

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_POP_CNItemLine(typConnection, sSearchClause)

            ' The Populate step reports its own errors and returns normally. Only an exception
            ' escaping these calls reaches the Catch below, which returns the initial empty list.
            typTMS_POP_CNItemLines = Populate_TMS_POP_CNItemLines(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_POP_CNItemLines
    End Function

End Class
