' Stores and loads subcontractor payments as a header with detail lines by building SQL text and
' running it through the connection's connector. clsSubcontractorPayment works at header level: it
' binds detail lines to a grid, saves a header together with all its lines as one concatenated
' batch, cancels, and prints to PDF. clsSubcontractorPaymentDetail produces the per-line INSERT,
' UPDATE, DELETE and SELECT strings and maps a fetched row into a cls_SubcontractorPaymentDetail.
' Methods report exceptions through typConnection.chlHandler.Err_Handler and return False, a blank
' object or a string instead of throwing. Most SQL builders return an "EXEC LogCriticalError" call
' on failure, so a caller that runs the string logs the error instead of running partial SQL.
Imports System.Drawing.Printing
Imports CentralHandlerLibrary
Imports ICSGrid
Imports DBConnector

Public Class clsSubcontractorPayment
    ''' <summary>
    ''' Shared cache behind SubcontractorVar; it stays Nothing until the property is first read.
    ''' </summary>
    Shared _typSubcontractorVar As clsSubcontractorVar

    Public Shared ReadOnly Property SubcontractorVar(ByVal typConnection As clsConnectionVars) As clsSubcontractorVar
        Get
            ' Only the first read builds the instance, using that call's connection; every later
            ' read returns the same object and ignores the typConnection it is given.
            If _typSubcontractorVar Is Nothing Then
                _typSubcontractorVar = New clsSubcontractorVar(typConnection)
            End If

            Return (_typSubcontractorVar)
        End Get
    End Property

    ''' <summary>
    ''' Gives the grid an empty table whose columns match the names and types of the detail query
    ''' below, so the grid has a schema before any payment is loaded.
    ''' </summary>
    Public Shared Function InitialiseGrid(ByRef grdGrid As StdGrid, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim dtsGrid As New DataSet

            ' On a freshly created DataSet this lookup is always Nothing, so the table is always
            ' added here.
            If dtsGrid.Tables("Table") Is Nothing Then dtsGrid.Tables.Add("Table")

            Dim dtcColumnCollection As DataColumnCollection = dtsGrid.Tables("Table").Columns

            dtcColumnCollection.Add("ID", GetType(Long))
            dtcColumnCollection.Add("Day", GetType(String))
            dtcColumnCollection.Add("WorkingDate", GetType(Date))
            dtcColumnCollection.Add("HourlyRate", GetType(Decimal))
            dtcColumnCollection.Add("HoursWorked", GetType(Decimal))
            dtcColumnCollection.Add("Type", GetType(String))
            dtcColumnCollection.Add("LineNotes", GetType(String))
            dtcColumnCollection.Add("LineTotalCost", GetType(Decimal))
            dtcColumnCollection.Add("Override", GetType(Integer))
            dtcColumnCollection.Add("TypeID", GetType(Long))

            ' gcmlFunction.SetDefault is applied to the table before binding, so whatever it sets
            ' is in place when the grid first sees the columns.
            Call gcmlFunction.SetDefault(dtsGrid, "Table")

            ' The grid is bound to a DataView over the table rather than to the table itself.
            grdGrid.DataSource = New DataView(dtsGrid.Tables(0))

            blnReturn = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Aliases are chosen to match the grid columns of InitialiseGrid: WorkingHours is returned as
    ''' HoursWorked, the Param description as Type, and Day as an empty-string placeholder so that
    ''' column exists in the result.
    ''' </summary>
    Private Shared Function GetSQL_SubcontractorPaymentDetail(ByVal lSubcontractorPaymentHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL &= " SELECT "
            strSQL &= "   SPD.ID "
            strSQL &= " , '' AS [Day] "
            strSQL &= " , SPD.[WorkingDate] "
            strSQL &= " , SPD.[HourlyRate] "
            strSQL &= " , SPD.[WorkingHours] AS [HoursWorked] "
            strSQL &= " , TP.Description AS [Type] "
            strSQL &= " , SPD.LineNotes "
            strSQL &= " , SPD.LineTotalCost "
            strSQL &= " , SPD.TypeID "
            strSQL &= " , SPD.Override "
            strSQL &= " FROM "
            strSQL &= "   [SubcontractorPaymentDetail] AS [SPD] "
            ' A LEFT JOIN keeps lines whose TypeID has no Param row; their Type comes back as Null
            ' instead of the line being dropped.
            strSQL &= "   LEFT JOIN [Param] AS [TP] ON SPD.TypeID = TP.ID "
            ' The Long is concatenated as a plain integer literal, e.g. header 42 gives "WHERE
            ' SPD.[SubcontractorPaymentHeaderID] = 42".
            strSQL &= " WHERE SPD.[SubcontractorPaymentHeaderID] = " & lSubcontractorPaymentHeaderID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    Public Shared Function LoadSubcontractorPaymentDetailToGrid(ByRef grdGrid As StdGrid, ByVal lSubcontractorPaymentHeaderID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            ' Runs the detail query for one header. A header with no lines still returns the
            ' column layout, so the grid is bound to an empty view rather than left unbound.
            Dim dtsGrid As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_SubcontractorPaymentDetail(lSubcontractorPaymentHeaderID, typConnection))

            grdGrid.DataSource = New DataView(dtsGrid.Tables(0))

            blnReturn = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Saves an existing payment by replacing its lines: the header UPDATE, then a DELETE of every
    ''' line of this header, then one INSERT per line in Detail. All of it is sent as a single
    ''' batch.
    ''' </summary>
    Public Shared Function UpdateSubcontractorPayment(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            With typSubcontractorPaymentHeader
                strSQL = clsSubcontractorPaymentHeader.GetSQL_Update_SubcontractorPaymentHeader(typSubcontractorPaymentHeader, typConnection)

                strSQL &= clsSubcontractorPaymentDetail.GetSQL_Delete_SubcontractorPaymentDetail(.ID, typConnection)

                ' A Detail of length 0 leaves the header with no lines after the delete; if Detail
                ' is Nothing, reading Length throws and the method returns False.
                For Index As Integer = 0 To .Detail.Length - 1
                    ' The insert builder writes the line's own SubcontractorPaymentHeaderID when
                    ' no auto-ID text is passed, so each line is stamped with this header's ID
                    ' first; e.g. header 42 makes every line insert start its VALUES with 42.
                    .Detail(Index).SubcontractorPaymentHeaderID = .ID
                    strSQL &= clsSubcontractorPaymentDetail.GetSQL_Insert_SubcontractorPaymentDetail(.Detail(Index), typConnection)
                Next
            End With

            ' The complete batch goes to CompleteTransaction in one call, and its Boolean becomes
            ' the result.
            blnReturn = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Inserts a new header and its lines in one batch. The lines refer to the new header through a
    ''' SQL variable, because the header ID does not exist until the batch runs.
    ''' </summary>
    Public Shared Function InsertSubcontractorPayment(ByVal typSubcontractorPaymentHeader As cls_SubcontractorPaymentHeader, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim strSQL As String = ""
            ' Holds the T-SQL variable name, padded with spaces so it can be concatenated directly
            ' between keywords.
            Dim strGUID As String = " @HeaderID "

            With typSubcontractorPaymentHeader
                strSQL &= "DECLARE " & strGUID & " AS BIGINT "

                strSQL &= clsSubcontractorPaymentHeader.GetSQL_Insert_SubcontractorPaymentHeader(typSubcontractorPaymentHeader, typConnection)

                ' The new header's identity is read right after the header INSERT and before any
                ' detail INSERT, since each later insert into an identity table would change
                ' @@IDENTITY.
                strSQL &= " SET " & strGUID & " = @@IDENTITY "

                For Index As Integer = 0 To .Detail.Length - 1
                    ' Passing the variable name as sSQL_AutoID makes each line's header ID value
                    ' the text "@HeaderID" instead of the object's own
                    ' SubcontractorPaymentHeaderID.
                    strSQL &= clsSubcontractorPaymentDetail.GetSQL_Insert_SubcontractorPaymentDetail(typSubcontractorPaymentHeader.Detail(Index), typConnection, strGUID)
                Next

                If clsCommonFunctions.CompleteTransaction(typConnection, strSQL) Then
                    blnReturn = True
                Else
                    ' When the batch fails, the connector's stored exception is reported, since no
                    ' .NET exception reached this code.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Only builds the statement and leaves running it to the caller. On an exception it returns an
    ''' empty string rather than a LogCriticalError call.
    ''' </summary>
    Public Shared Function GetSQL_UpdateSubcontractorPaymentStatusAndInvoiceID(ByVal lPaymentID As Long, ByVal lStatusID As Long, ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " UPDATE [SubcontractorPaymentHeader] SET [StatusID] = " & lStatusID & ", [InvoiceID] = " & lInvoiceID & " WHERE [ID] = " & lPaymentID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    Public Shared Function GetSQL_CancelSubcontractorPaymentByID(ByVal lSubcontractorPaymentID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            ' The Cancelled status ID is looked up as a parameter value. Val then CLng turns it
            ' into a number, and text that does not start with digits becomes 0.
            Dim lCancelledStatusID As Long = CLng(Val(clsSubcontractorPaymentStatusVar.GetValue(eSubcontractorPaymentStatus.Cancelled, ManageParameters.ReturnTypes.ID, typConnection)))

            strSQL &= " UPDATE [SubcontractorPaymentHeader] "
            strSQL &= " SET [StatusID] = " & lCancelledStatusID
            strSQL &= " WHERE [ID] = " & lSubcontractorPaymentID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Runs the cancel statement as its own transaction. If the builder failed, the
    ''' LogCriticalError call is what gets executed.
    ''' </summary>
    Public Shared Function CancelSubcontractorPayment(ByVal lSubcontractorPaymentID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_CancelSubcontractorPaymentByID(lSubcontractorPaymentID, typConnection)

            blnResult = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Produces a PDF of one payment by handing the named report and a parameter table to
    ''' clsPrinting.PrintToPDF, which writes to sFilePathAndFilename and supplies the result.
    ''' </summary>
    Public Shared Function PrintPaymentToPDF(ByVal lPaymentID As Long, ByVal sFilePathAndFilename As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim objPrinterSettings As New PrinterSettings
            Dim colParamList As New Hashtable

            ' The key is the placeholder token the report expects; it maps to the payment ID to
            ' print.
            colParamList("%SubcontractorPaymentID%") = lPaymentID

            blnReturn = clsPrinting.PrintToPDF(sFilePathAndFilename, "FMS_RecipientCreatedInvoice", typConnection, colParamList)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

End Class

''' <summary>
''' Per-line data access for SubcontractorPaymentDetail: SQL builders that callers can batch, plus
''' direct insert, update and fetch helpers built on them.
''' </summary>
Public Class clsSubcontractorPaymentDetail

#Region " Populate Function "

    ''' <summary>
    ''' Maps row lRow (default 0) of the first table into a new object. An empty dataset returns the
    ''' blank object silently, while a connector error is reported and also returns a blank object.
    ''' </summary>
    Public Shared Function Populate_SubcontractorPaymentDetail(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SubcontractorPaymentDetail

        Populate_SubcontractorPaymentDetail = New cls_SubcontractorPaymentDetail

        Try
            Dim tfeReturn As TrueFalseErrorType

            tfeReturn = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Select Case tfeReturn
                Case TrueFalseErrorType.False
                    Dim dtrRow As DataRow

                    ' An lRow past the last row throws here, is caught, and the blank object is
                    ' returned.
                    dtrRow = dtsDataset.Tables(0).Rows(lRow)

                    With Populate_SubcontractorPaymentDetail
                        .ID = dtrRow("ID")
                        .SubcontractorPaymentHeaderID = dtrRow("SubcontractorPaymentHeaderID")
                        ' Only WorkingDate is checked for Null and stays at its default when
                        ' missing. A Null in WorkingHours, HourlyRate or TypeID makes its
                        ' conversion throw, so fields before it are set and later ones keep their
                        ' defaults.
                        If IsDBNull(dtrRow("WorkingDate")) = False Then
                            .WorkingDate = CDate(dtrRow("WorkingDate"))
                        End If
                        .WorkingHours = CDbl(dtrRow("WorkingHours"))
                        .HourlyRate = CDbl(dtrRow("HourlyRate"))
                        .TypeID = CLng(dtrRow("TypeID"))
                        .LineNotes = dtrRow("LineNotes").ToString
                        ' LineTotalCost is read through ToString, so it is taken as text, and a
                        ' Null becomes an empty string.
                        .LineTotalCost = dtrRow("LineTotalCost").ToString

                        ' Any nonzero Override value maps to Yes and zero maps to No.
                        If CBool(dtrRow("Override")) Then .Override = YesNoType.Yes Else .Override = YesNoType.No
                    End With

                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region " Update Function "

    ''' <summary>
    ''' Updates one line inside its own explicit transaction: begin, execute, and commit only when
    ''' the execute succeeded.
    ''' </summary>
    Public Shared Function UpdateSubcontractorPaymentDetail(ByVal typSubcontractorPaymentDetail As cls_SubcontractorPaymentDetail, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            strSQL = GetSQL_Update_SubcontractorPaymentDetail(typSubcontractorPaymentDetail, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            If blnReturn = True Then
                blnReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Catches both an execute failure and a commit failure; either way the transaction is
            ' rolled back and the connector's error is reported.
            If Not blnReturn Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

#End Region

#Region " Insert Function "

    ''' <summary>
    ''' Inserts a single line with ExecSQL directly, with no explicit transaction, so the line's own
    ''' SubcontractorPaymentHeaderID must already be set.
    ''' </summary>
    Public Shared Function InsertSubcontractorPaymentDetail(ByVal typSubcontractorPaymentDetail As cls_SubcontractorPaymentDetail, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_SubcontractorPaymentDetail(typSubcontractorPaymentDetail, typConnection)

            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                blnReturn = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

#End Region

#Region " GetSQL Insert/Update/Delete "

    ''' <summary>
    ''' sSQL_AutoID, when not empty, is written verbatim as the header ID value, which lets a batch
    ''' point the line at a SQL variable declared earlier. The column list and the VALUES list must
    ''' stay in the same order.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SubcontractorPaymentDetail(ByVal typSubcontractorPaymentDetail As cls_SubcontractorPaymentDetail, ByVal typConnection As clsConnectionVars, Optional ByVal sSQL_AutoID As String = "") As String
        Dim strSQL As String = ""

        Try
            With typSubcontractorPaymentDetail
                strSQL = " INSERT INTO [SubcontractorPaymentDetail] "
                strSQL &= " ( "
                strSQL &= "  [SubcontractorPaymentHeaderID] "
                strSQL &= ", [WorkingDate] "
                strSQL &= ", [WorkingHours] "
                strSQL &= ", [HourlyRate] "
                strSQL &= ", [TypeID] "
                strSQL &= ", [Override] "
                strSQL &= ", [LineNotes] "
                strSQL &= ", [LineTotalCost] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "

                If sSQL_AutoID <> "" Then
                    strSQL &= "  " & sSQL_AutoID
                Else
                    strSQL &= "  " & .SubcontractorPaymentHeaderID
                End If

                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.WorkingDate)
                ' Invariant culture keeps a dot as the decimal separator whatever the machine's
                ' locale, e.g. 7.5 hours is written as 7.5 and not 7,5, which SQL would read as
                ' two values.
                strSQL &= ", " & .WorkingHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & .TypeID
                ' CInt writes the numeric value of the Override enum, matching the Override column
                ' that Populate reads back with CBool.
                strSQL &= ", " & CInt(.Override)
                ' Text values go through Str2SQL rather than being concatenated raw, so they are
                ' formatted as SQL string literals.
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LineNotes)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LineTotalCost)
                strSQL &= " ) "
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Rewrites every stored column of the line whose ID matches, including its header link.
    ''' </summary>
    Public Shared Function GetSQL_Update_SubcontractorPaymentDetail(ByVal typSubcontractorPaymentDetail As cls_SubcontractorPaymentDetail, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typSubcontractorPaymentDetail
                strSQL = " UPDATE [SubcontractorPaymentDetail] "
                strSQL &= " SET "
                strSQL &= "  [SubcontractorPaymentHeaderID] = " & .SubcontractorPaymentHeaderID
                strSQL &= ", [WorkingDate] = " & typConnection.dbcConnector.Date2SQL(.WorkingDate)
                strSQL &= ", [WorkingHours] = " & .WorkingHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [HourlyRate] = " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [TypeID] = " & .TypeID
                strSQL &= ", [Override] = " & CInt(.Override)
                strSQL &= ", [LineNotes] = " & typConnection.dbcConnector.Str2SQL(.LineNotes)
                strSQL &= ", [LineTotalCost] = " & typConnection.dbcConnector.Str2SQL(.LineTotalCost)
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Same as the full update, but leaves LineNotes and LineTotalCost as they are in the database.
    ''' </summary>
    Public Shared Function GetSQL_Update_SubcontractorPaymentDetail_NonML(ByVal typSubcontractorPaymentDetail As cls_SubcontractorPaymentDetail, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typSubcontractorPaymentDetail
                strSQL = " UPDATE [SubcontractorPaymentDetail] "
                strSQL &= " SET "
                strSQL &= "  [SubcontractorPaymentHeaderID] = " & .SubcontractorPaymentHeaderID
                strSQL &= ", [WorkingDate] = " & typConnection.dbcConnector.Date2SQL(.WorkingDate)
                strSQL &= ", [WorkingHours] = " & .WorkingHours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [HourlyRate] = " & .HourlyRate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [TypeID] = " & .TypeID
                strSQL &= ", [Override] = " & CInt(.Override)
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes a single line by its own ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SubcontractorPaymentDetail(ByVal typSubcontractorPaymentDetail As cls_SubcontractorPaymentDetail, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [SubcontractorPaymentDetail] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typSubcontractorPaymentDetail.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes every line of a header; UpdateSubcontractorPayment uses this before reinserting the
    ''' current lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SubcontractorPaymentDetail(ByVal lSubcontractorPaymentHeaderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [SubcontractorPaymentDetail] "
            strSQL &= " WHERE "
            strSQL &= " [SubcontractorPaymentHeaderID] = " & lSubcontractorPaymentHeaderID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

#End Region

#Region " Get Function "

    ''' <summary>
    ''' sCondition is appended as-is after the FROM clause, so it must carry its own leading space
    ''' and WHERE or ORDER BY; an empty string selects all lines.
    ''' </summary>
    Public Shared Function GetSQL_SubcontractorPaymentDetail(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [SubcontractorPaymentHeaderID] "
            strSQL &= ", [WorkingDate] "
            strSQL &= ", [WorkingHours] "
            strSQL &= ", [HourlyRate] "
            strSQL &= ", [TypeID] "
            strSQL &= ", [Override] "
            strSQL &= ", [LineNotes] "
            strSQL &= ", [LineTotalCost] "
            strSQL &= " FROM [SubcontractorPaymentDetail] "
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the string overload, e.g. ID 15 becomes " WHERE
    ''' [ID] = 15".
    ''' </summary>
    Public Overloads Shared Function GetSubcontractorPaymentDetail(ByVal lSubcontractorPaymentDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_SubcontractorPaymentDetail

        GetSubcontractorPaymentDetail = New cls_SubcontractorPaymentDetail
        Try
            GetSubcontractorPaymentDetail = GetSubcontractorPaymentDetail(" WHERE [ID] = " & lSubcontractorPaymentDetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Only the first row is mapped, because Populate is called with its default row 0; any further
    ''' matches are ignored.
    ''' </summary>
    Public Overloads Shared Function GetSubcontractorPaymentDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SubcontractorPaymentDetail

        GetSubcontractorPaymentDetail = New cls_SubcontractorPaymentDetail
        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_SubcontractorPaymentDetail(sSearchClause, typConnection)
            GetSubcontractorPaymentDetail = Populate_SubcontractorPaymentDetail(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
