' Loads rows of the DebtorCommsDetails table into cls_DebtorCommsDetails objects, builds the SQL
' text that selects, inserts, updates and deletes those rows, and runs the DataGrid where a user
' edits a debtor's rows. GetDebtorCommsDetails_Grid and SetGrid bind the selected rows to the
' grid. SetTableStyle must then run once on an instance: it builds the columns, caches the grid,
' the connection and each column's index in fields, and attaches the key and value handlers that
' read those fields. The handlers turn typed or browsed codes into Param IDs in the current row.
' The grid overload of Populate_DebtorCommsDetails turns the rows back into objects, and
' GetSQL_SaveDebtorCommsDetails picks a delete, update or insert for each one. Failures are passed
' to chlHandler.Err_Handler instead of being thrown to the caller.
Imports System.Windows.Forms

''' <summary>
''' The shared members work only through their arguments. The instance members share the grid and
''' connection fields that SetTableStyle fills, so each instance serves one grid.
''' </summary>
Public Class clsDebtorCommsDetails

#Region "Module Variables"
    ''' <summary>
    ''' Set only by SetTableStyle. Every cell handler reads and writes the current row of this grid,
    ''' so the handlers fail if it is still Nothing.
    ''' </summary>
    Private _grdGrid As DataGrid
    ''' <summary>
    ''' Connection kept for the handlers, which have no connection parameter of their own. They use
    ''' it for Param lookups, the ET module check and error reporting.
    ''' </summary>
    Private _typConnection As clsConnectionVars
    ''' <summary>
    ''' Each index is the position of a column in the grid's first table style, found by mapping
    ''' name in SetTableStyle. The handlers use these indexes to address cells as _grdGrid.Item(row,
    ''' index).
    ''' </summary>
    Private _iExportMailingTypeIDColumnIndex As Integer
    Private _iExportMailingTypeColumnIndex As Integer

    Private _iDeliveryMethodIDColumnIndex As Integer
    Private _iDeliveryMethodColumnIndex As Integer
    Private _iDeliveryMethodDescColumnIndex As Integer

    Private _iEmailTypeIDColumnIndex As Integer
    Private _iEmailTypeColumnIndex As Integer

    Private _iAttachFileFormatTypeIDColumnIndex As Integer
    Private _iAttachFileFormatTypeColumnIndex As Integer

#End Region 'Module Variables

#Region "Populate Objects"

    ''' <summary>
    ''' Populates a single instance of a Debtor Comms Details object.
    ''' </summary>
    ''' <param name="dtsDataset">The dataset to draw the data from.</param>
    ''' <param name="typConnection">Connection information.</param>
    ''' <param name="lRow">The row number with which to populate from in the dataset.</param>
    ''' <returns>The Debtor Comms Details object based on the dataset passed through.</returns>
    Public Overloads Shared Function Populate_DebtorCommsDetails(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = Nothing) As cls_DebtorCommsDetails
        ' Created before the Try, so the caller always gets an object back, even when the read
        ' fails part of the way through.
        Dim typDeliveryDetails As New cls_DebtorCommsDetails
        Try
            ' An empty dataset returns a blank object (no comms detail for the mailing) without reporting anything.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.Error

                    ' A failed query is reported through the connector's last error, and the
                    ' returned object keeps its default values.
                    With typConnection
                        .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End With

                ' False means the dataset has rows. lRow defaults to Nothing, which for a Long is
                ' 0, so callers that leave it out read the first row.
                Case DBConnector.TrueFalseErrorType.False

                    ' A value of lRow past the last row throws here. The Catch then reports it,
                    ' and the object keeps its default values.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Each Item value is converted to the property's type on assignment. If a
                        ' column cannot be converted, control jumps to the Catch, so the
                        ' properties assigned before it stay set and the rest keep their defaults.
                        typDeliveryDetails.ID = .Item("ID")
                        typDeliveryDetails.DebtorID = .Item("DebtorID")
                        typDeliveryDetails.ExportMailingTypeID = .Item("ExportMailingTypeID")
                        typDeliveryDetails.DeliveryMethodID = .Item("DeliveryMethodID")
                        typDeliveryDetails.EmailTypeID = .Item("EmailTypeID")
                        typDeliveryDetails.AttachFileFormatTypeID = .Item("AttachFileFormatTypeID")
                    End With

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' The display columns from the SELECT (ExportMailingType, DeliveryMethodDesc and so on)
        ' are not copied. The object carries only the record ID, the debtor ID and the four Param
        ' IDs.
        Return typDeliveryDetails
    End Function
    ''' <summary>
    ''' Populates an array of Debtor Comms Details when passed through a DataGrid object.
    ''' </summary>
    ''' <param name="grdDataGrid">The DataGrid which holds the Debtor's Delivery Details array in its DataSource.</param>
    ''' <param name="typDebtorCommsDetails">The array which is returned when the function terminates.</param>
    ''' <param name="typConnection">Connection information.</param>
    ''' <returns>True if the function completes successfully. Populates typDebtorCommsDetails with the available data.</returns>
    ''' <remarks>
    ''' Must be given an empty typDebtorCommsDetails(-1) array.
    ''' </remarks>
    Public Overloads Function Populate_DebtorCommsDetails(ByVal grdDataGrid As DataGrid, ByRef typDebtorCommsDetails() As cls_DebtorCommsDetails, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim iCount As Integer
            Dim typThisRow As DataRow
            ' The grid's DataSource is treated as a DataSet. That holds after SetGrid, which binds
            ' the DataSet from GetDebtorCommsDetails_Grid. Any other kind of source fails the
            ' conversion and the method returns False.
            Dim dts As DataSet = grdDataGrid.DataSource

            ' Emptied first so that an empty or failed dataset gives the caller a zero-length
            ' array, whatever the array held before.
            ReDim typDebtorCommsDetails(-1)
            ' Only the False case (rows present) fills the array. An empty dataset and an error
            ' both fall through, and the method still returns True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)

                Case DBConnector.TrueFalseErrorType.False

                    For iCount = 0 To dts.Tables(0).Rows.Count - 1 Step 1

                        typThisRow = dts.Tables(0).Rows(iCount)
                        ' The array grows by one element on each pass, so element iCount always
                        ' matches row iCount. With three grid rows the array ends at indexes 0 to
                        ' 2.
                        ReDim Preserve typDebtorCommsDetails(iCount)
                        ' The shared overload re-reads the same row by index, so any change to
                        ' which columns it copies also changes this loop.
                        typDebtorCommsDetails(iCount) = clsDebtorCommsDetails.Populate_DebtorCommsDetails(dts, typConnection, iCount)

                        ' The cell handlers set each ID back to 0 before they resolve a code. A
                        ' row whose four codes were all cleared therefore arrives here as all
                        ' zeros. VB's And evaluates all four comparisons, so each of the four
                        ' columns must hold a value that can be compared with 0.
                        If typThisRow.Item("ExportMailingTypeID") = 0 And _
                           typThisRow.Item("DeliveryMethodID") = 0 And _
                           typThisRow.Item("EmailTypeID") = 0 And _
                           typThisRow.Item("AttachFileFormatTypeID") = 0 Then
                            ' A flagged row with ID 7 later becomes DELETE ... WHERE [ID] = 7 in
                            ' GetSQL_SaveDebtorCommsDetails. A flagged row with ID 0 was never
                            ' saved and produces no SQL at all.
                            typDebtorCommsDetails(iCount)._IsDeleted = True
                        End If
                    Next iCount

            End Select

            ' True means only that no exception was raised. It is also returned when the dataset
            ' was empty or DatasetIsEmpty reported an error.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

#End Region 'Populate Objects

#Region "Update/Insert/Delete DB"

    ''' <summary>
    ''' Updates the passed DebtorCommsDetails record in the DB.
    ''' </summary>
    ''' <param name="typDebtorCommsDetails">The DebtorCommsDetails record details to update in the DB.</param>
    ''' <param name="typConnection">Connection information.</param>
    ''' <returns>True if the delivery details updated successfully whether an update was needed or not. False if there was an error saving to the database.</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdateDebtorCommsDetails(ByVal typDebtorCommsDetails As cls_DebtorCommsDetails, ByVal typConnection As clsConnectionVars) As Boolean
        ' Nothing for a Boolean is False. An exception raised before ExecSQL returns therefore
        ' makes the method return False.
        Dim bSuccess As Boolean = Nothing
        Try
            Dim sSQL As String = ""

            ' The UPDATE targets the record's ID and writes all five data columns, so the object
            ' must hold its full, current set of values.
            sSQL = GetSQL_Update_DebtorCommsDetails(typDebtorCommsDetails, typConnection)

            ' ExecSQL returns False on failure rather than throwing. The reason is then fetched
            ' from the connector's last error so it can be reported.
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSuccess Then
                With typConnection
                    .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Insert a new delivery record for a Debtor entry.
    ''' </summary>
    ''' <param name="typDebtorCommsDetails">Holds the data to insert about the delivery details against the Debtor.</param>
    ''' <param name="typConnection">Connection information.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertDebtorCommsDetails(ByVal typDebtorCommsDetails As cls_DebtorCommsDetails, ByVal typConnection As clsConnectionVars) As Boolean
        ' Starts as False, so an exception that stops the statement from running returns False.
        Dim bSuccess As Boolean = Nothing
        Try
            Dim sSQL As String = ""

            ' Unlike the UPDATE, the INSERT text may contain the raw SQL fragments held in the
            ' _SQL_ properties (see GetSQL_Insert_DebtorCommsDetails).
            sSQL = GetSQL_Insert_DebtorCommsDetails(typDebtorCommsDetails, typConnection)

            ' Failure is read from the return value and then reported from the connector's last
            ' error, the same way as in UpdateDebtorCommsDetails.
            bSuccess = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bSuccess Then
                With typConnection
                    .chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End With
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds an INSERT that leaves the ID out, so the database supplies it. Values are written as
    ''' bare numbers, or as unquoted SQL text when a _SQL_ property supplies one.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DebtorCommsDetails(ByVal typDebtorCommsDetails As cls_DebtorCommsDetails, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typDebtorCommsDetails
                sSQL = " INSERT INTO [DebtorCommsDetails] "
                sSQL &= " ( "
                sSQL &= "  [DebtorID] "
                sSQL &= ", [ExportMailingTypeID] "
                sSQL &= ", [DeliveryMethodID] "
                sSQL &= ", [EmailTypeID] "
                sSQL &= ", [AttachFileFormatTypeID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' A positive DebtorID is written as a number. For example, 57 gives "  57".
                ' Otherwise the _SQL_DebtorID text is placed unquoted, so it must be a complete
                ' SQL expression that yields the debtor's ID within the statement or batch being
                ' run.
                If .DebtorID > 0 Then
                    sSQL &= "  " & .DebtorID
                Else
                    sSQL &= "  " & ._SQL_DebtorID
                End If

                ' The export mailing type has no SQL-text alternative and is always written as its
                ' number, including 0.
                sSQL &= ", " & .ExportMailingTypeID

                ' The priority here is the reverse of DebtorID: a non-empty _SQL_DeliveryMethodID
                ' wins, and the numeric DeliveryMethodID is used only when the text is empty.
                If ._SQL_DeliveryMethodID <> "" Then
                    sSQL &= ", " & ._SQL_DeliveryMethodID
                Else
                    sSQL &= ", " & .DeliveryMethodID
                End If

                ' Same rule as the delivery method: non-empty SQL text takes the place of the
                ' numeric EmailTypeID.
                If ._SQL_EmailTypeID <> "" Then
                    sSQL &= ", " & ._SQL_EmailTypeID
                Else
                    sSQL &= ", " & .EmailTypeID
                End If

                ' The attachment format is always written as its number, like the export mailing
                ' type.
                sSQL &= ", " & .AttachFileFormatTypeID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the SQL is replaced by a call to LogCriticalError with this method's
            ' name. Whatever executes the returned text then runs that call instead of a partly
            ' built INSERT.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Every column is written from the object's numeric properties, and the _SQL_ text properties
    ''' are not consulted. Rows still waiting on a database-side ID must go through the INSERT path.
    ''' </summary>
    Public Shared Function GetSQL_Update_DebtorCommsDetails(ByVal typDebtorCommsDetails As cls_DebtorCommsDetails, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typDebtorCommsDetails
                sSQL = " UPDATE [DebtorCommsDetails] "
                sSQL &= " SET "
                ' DebtorID is rewritten too, so an object with a DebtorID of 0 would move the row
                ' to debtor 0.
                sSQL &= "  [DebtorID] = " & .DebtorID
                sSQL &= ", [ExportMailingTypeID] = " & .ExportMailingTypeID
                sSQL &= ", [DeliveryMethodID] = " & .DeliveryMethodID
                sSQL &= ", [EmailTypeID] = " & .EmailTypeID
                sSQL &= ", [AttachFileFormatTypeID] = " & .AttachFileFormatTypeID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' GetSQL_SaveDebtorCommsDetails calls this only for an ID greater than 0. Direct
                ' callers must supply the stored record's ID, or the statement changes no rows.
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' Same failure substitution as the insert builder, so a broken UPDATE is never
            ' returned.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    Public Shared Function GetSQL_Delete_DebtorCommsDetails(ByVal typDebtorCommsDetails As cls_DebtorCommsDetails, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' T-SQL allows DELETE followed directly by the table name, with no FROM. The ID alone
            ' picks the row.
            sSQL = " DELETE [DebtorCommsDetails] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typDebtorCommsDetails.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "GetSQL Functions"

    ''' <summary>
    ''' sCondition is appended as it stands after the last JOIN, so it must start with a space and a
    ''' clause keyword. GetDebtorCommsDetails_Grid, for example, passes " WHERE  [DebtorID] = 57".
    ''' </summary>
    Public Shared Function GetSQL_DebtorCommsDetails(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            ' ID is qualified because each joined Param alias also has an ID column, so an
            ' unqualified [ID] would be ambiguous.
            sSQL &= "  [DebtorCommsDetails].[ID] "
            sSQL &= ", [DebtorID] "
            ' These aliases become the DataTable column names. SetTableStyle's mapping names,
            ' InitialiseDataset's schema and Populate's Item lookups all depend on them, so a
            ' rename must be made in all four places.
            sSQL &= ", [ExportMailingTypeID] as [ExportMailingTypeID]"
            sSQL &= ", [Param_ExportMailing].[Code] as [ExportMailingType]"
            sSQL &= ", [DeliveryMethodID] as [DeliveryMethodID]"
            sSQL &= ", [Param_DeliveryMethod].[Code]  as [DeliveryMethod]"
            sSQL &= ", [Param_DeliveryMethod].[Description] as [DeliveryMethodDesc]"
            sSQL &= ", [EmailTypeID] as [EmailTypeID]"
            sSQL &= ", [Param_Email].[Code] as [EmailType]"
            sSQL &= ", [AttachFileFormatTypeID] as [AttachFileFormatTypeID]"
            sSQL &= ", [Param_AttachFileFormatType].[Code] as [AttachFileFormatType]"
            sSQL &= " FROM [DebtorCommsDetails] "
            ' Each ID column joins its own alias of the Param table. LEFT JOIN keeps rows whose ID
            ' is 0 or has no matching Param, and the code for such a row comes back as null.
            sSQL &= " LEFT JOIN [Param] AS [Param_Email] ON [Param_Email].[ID] = [DebtorCommsDetails].[EmailTypeID] "
            sSQL &= " LEFT JOIN [Param] AS [Param_ExportMailing] ON [Param_ExportMailing].[ID] = [DebtorCommsDetails].[ExportMailingTypeID] "
            sSQL &= " LEFT JOIN [Param] AS [Param_DeliveryMethod] ON [Param_DeliveryMethod].[ID] = [DebtorCommsDetails].[DeliveryMethodID] "
            sSQL &= " LEFT JOIN [Param] AS [Param_AttachFileFormatType] ON [Param_AttachFileFormatType].[ID] = [DebtorCommsDetails].[AttachFileFormatTypeID] "

            sSQL &= sCondition

        Catch ex As Exception
            ' Same failure substitution as the builders above: a call to LogCriticalError replaces
            ' the SELECT.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Same columns and joins as GetSQL_DebtorCommsDetails, but TOP 1 limits the result to one row.
    ''' There is no ORDER BY, so when sCondition matches several rows the database decides which one
    ''' is returned.
    ''' </summary>
    Public Shared Function GetSQL_DebtorCommsDetailsForInvoice(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            ' "top 1" is directly followed by the first column text, which starts with two spaces,
            ' so the keyword and the column stay separated.
            sSQL = " SELECT top 1"
            sSQL &= "  [DebtorCommsDetails].[ID] "
            sSQL &= ", [DebtorID] "
            sSQL &= ", [ExportMailingTypeID] as [ExportMailingTypeID]"
            sSQL &= ", [Param_ExportMailing].[Code] as [ExportMailingType]"

            sSQL &= ", [DeliveryMethodID] as [DeliveryMethodID]"
            sSQL &= ", [Param_DeliveryMethod].[Code]  as [DeliveryMethod]"
            sSQL &= ", [Param_DeliveryMethod].[Description] as [DeliveryMethodDesc]"

            sSQL &= ", [EmailTypeID] as [EmailTypeID]"
            sSQL &= ", [Param_Email].[Code] as [EmailType]"

            sSQL &= ", [AttachFileFormatTypeID] as [AttachFileFormatTypeID]"
            sSQL &= ", [Param_AttachFileFormatType].[Code] as [AttachFileFormatType]"
            sSQL &= " FROM [DebtorCommsDetails] "
            sSQL &= " LEFT JOIN [Param] AS [Param_Email] ON [Param_Email].[ID] = [DebtorCommsDetails].[EmailTypeID] "
            sSQL &= " LEFT JOIN [Param] AS [Param_ExportMailing] ON [Param_ExportMailing].[ID] = [DebtorCommsDetails].[ExportMailingTypeID] "
            sSQL &= " LEFT JOIN [Param] AS [Param_DeliveryMethod] ON [Param_DeliveryMethod].[ID] = [DebtorCommsDetails].[DeliveryMethodID] "
            sSQL &= " LEFT JOIN [Param] AS [Param_AttachFileFormatType] ON [Param_AttachFileFormatType].[ID] = [DebtorCommsDetails].[AttachFileFormatTypeID] "

            ' Appended as it stands, so the same leading-space rule applies as in
            ' GetSQL_DebtorCommsDetails.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Picks one statement per object from its _IsDeleted flag and ID. For example, deleted with ID
    ''' 12 gives a DELETE; deleted with ID 0 gives an empty string; not deleted with ID 12 gives an
    ''' UPDATE; not deleted with ID 0 gives an INSERT.
    ''' </summary>
    Public Shared Function GetSQL_SaveDebtorCommsDetails(ByVal typTDebtorCommsDetails As cls_DebtorCommsDetails, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typTDebtorCommsDetails
                ' The deletion check comes before the ID check, so a row flagged for deletion is
                ' never inserted, even when it has no ID yet.
                If ._IsDeleted Then
                    If .ID > 0 Then
                        ' The sub-builders catch their own failures and return the
                        ' LogCriticalError call. That text is what gets appended here.
                        sSQL &= GetSQL_Delete_DebtorCommsDetails(typTDebtorCommsDetails, typConnection)
                    End If
                Else
                    If .ID > 0 Then
                        sSQL &= GetSQL_Update_DebtorCommsDetails(typTDebtorCommsDetails, typConnection)
                    Else
                        sSQL &= GetSQL_Insert_DebtorCommsDetails(typTDebtorCommsDetails, typConnection)
                    End If
                End If
            End With

        Catch ex As Exception
            ' Any failure replaces whatever was built with the LogCriticalError call, in the same
            ' way as the individual builders.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region 'GetSQL Functions

#Region "Get Function"

    ''' <summary>
    ''' sSearchClause follows the joins as it stands, in the form " WHERE ...". Only the first
    ''' returned row is read, because Populate's row index defaults to 0.
    ''' </summary>
    Public Shared Function GetDebtorCommsDetails(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DebtorCommsDetails
        Dim typDeliveryDetails As New cls_DebtorCommsDetails
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_DebtorCommsDetails(typConnection, sSearchClause)

            ' The dataset goes straight into Populate. An empty result gives a default object, and
            ' a query error is reported there.
            typDeliveryDetails = Populate_DebtorCommsDetails(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDeliveryDetails
    End Function
    ''' <summary>
    ''' Same flow as GetDebtorCommsDetails, but over the TOP 1 query, so at most one row can come
    ''' back.
    ''' </summary>
    Public Shared Function GetDebtorCommsDetailsForInvoice(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DebtorCommsDetails
        Dim typDeliveryDetails As New cls_DebtorCommsDetails
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_DebtorCommsDetailsForInvoice(typConnection, sSearchClause)

            ' An empty or failed result still returns the new default object created above.
            typDeliveryDetails = Populate_DebtorCommsDetails(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDeliveryDetails
    End Function
#End Region 'Get Function

#Region "Data Grid Functions"
    ''' <summary>
    ''' Sets up the initial style and appearance for the Delivery Details grid. 
    ''' </summary>
    ''' <param name="grdGrid">The grid to initialise</param>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <remarks></remarks>
    Public Sub SetTableStyle(ByRef grdGrid As DataGrid, ByVal typConnection As clsConnectionVars)
        ' Every failure inside is sent to Err_Handler. A partly built style may then stay on the
        ' grid, and in that case the handlers are not attached.
        Try

            ' Leaves without touching any field when the grid already has a style. A second
            ' instance called on the same grid therefore keeps its grid, connection and indexes at
            ' their defaults and never gets handlers attached.
            If grdGrid.TableStyles.Count > 0 Then
                Exit Sub
            End If

            ' Stored before any column is built, because the handlers attached at the end rely on
            ' these fields.
            _grdGrid = grdGrid
            _typConnection = typConnection

            Dim tsTableStyle As New DataGridTableStyle

            ' Each code column has a companion ID column created with the plain WinForms type. The
            ' code columns use ICSGrid.DataGridTextColumn, which provides the ValueChanged event
            ' and the LastValue property that the handlers use.
            Dim ExportMailingTypeIDColumn As New DataGridTextBoxColumn
            Dim ExportMailingTypeColumn As New ICSGrid.DataGridTextColumn()

            Dim DeliveryMethodIDColumn As New DataGridTextBoxColumn
            Dim DeliveryMethodColumn As New ICSGrid.DataGridTextColumn()
            Dim DeliveryMethodDescColumn As New ICSGrid.DataGridTextColumn()

            Dim EmailTypeIDColumn As New DataGridTextBoxColumn
            Dim EmailTypeColumn As New ICSGrid.DataGridTextColumn()

            Dim AttahFileFormatTypeIDColumn As New DataGridTextBoxColumn
            Dim AttahFileFormatTypeColumn As New ICSGrid.DataGridTextColumn()

            'Created a ID column to hold Export Mailing Type.
            'Always make first column so we can get the index numbers first time of the grid row item.
            gcmlFunction.SetGridCol(ExportMailingTypeIDColumn, "ExportMailingTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(ExportMailingTypeColumn, "ExportMailingType", "Type", 100, HorizontalAlignment.Left, "", 1)
            ' Only the columns that open a Param browse get the browse-field colour. The
            ' description column is filled by the handlers and stays uncoloured.
            ExportMailingTypeColumn.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)

            'Created a ID column to hold Delivery Method.
            'Always make first column so we can get the index numbers first time of the grid row item.
            gcmlFunction.SetGridCol(DeliveryMethodIDColumn, "DeliveryMethodID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(DeliveryMethodColumn, "DeliveryMethod", "Method", 100, HorizontalAlignment.Left, "", 1)
            DeliveryMethodColumn.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)
            gcmlFunction.SetGridCol(DeliveryMethodDescColumn, "DeliveryMethodDesc", "Description", 100, HorizontalAlignment.Left, "", 1)

            'Created a ID column to hold Email Type.
            'Always make first column so we can get the index numbers first time of the grid row item.
            gcmlFunction.SetGridCol(EmailTypeIDColumn, "EmailTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(EmailTypeColumn, "EmailType", "Email Type", 100, HorizontalAlignment.Left, "", 1)
            EmailTypeColumn.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)


            'Created a ID column to hold Attach File Format Type.
            'Always make first column so we can get the index numbers first time of the grid row item.
            gcmlFunction.SetGridCol(AttahFileFormatTypeIDColumn, "AttachFileFormatTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(AttahFileFormatTypeColumn, "AttachFileFormatType", "File Type", 100, HorizontalAlignment.Left, "", 1)
            AttahFileFormatTypeColumn.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)


            With tsTableStyle
                ' A DataGridTableStyle is applied only when its MappingName matches the name of
                ' the bound table. SetGrid's DataMember and InitialiseDataset's table name are
                ' both "Table" to match.
                .MappingName = "Table"
                .RowHeadersVisible = False
                .AllowSorting = True
            End With

            ' The order of these Adds sets the column positions: ExportMailingTypeID 0,
            ' ExportMailingType 1, DeliveryMethodID 2, DeliveryMethod 3, DeliveryMethodDesc 4,
            ' EmailTypeID 5, EmailType 6, AttachFileFormatTypeID 7, AttachFileFormatType 8.
            With tsTableStyle.GridColumnStyles
                .Add(ExportMailingTypeIDColumn)
                .Add(ExportMailingTypeColumn)

                .Add(DeliveryMethodIDColumn)
                .Add(DeliveryMethodColumn)
                .Add(DeliveryMethodDescColumn)

                .Add(EmailTypeIDColumn)
                .Add(EmailTypeColumn)

                .Add(AttahFileFormatTypeIDColumn)
                .Add(AttahFileFormatTypeColumn)

                grdGrid.TableStyles.Add(tsTableStyle)

                ' The early exit above guarantees the grid had no styles, so the style just added
                ' is TableStyles(0). Because each index is looked up by mapping name, reordering
                ' the Adds does not break the handlers.
                With grdGrid.TableStyles(0).GridColumnStyles
                    _iExportMailingTypeIDColumnIndex = .IndexOf(.Item("ExportMailingTypeID"))
                    _iExportMailingTypeColumnIndex = .IndexOf(.Item("ExportMailingType"))

                    _iDeliveryMethodIDColumnIndex = .IndexOf(.Item("DeliveryMethodID"))
                    _iDeliveryMethodColumnIndex = .IndexOf(.Item("DeliveryMethod"))
                    _iDeliveryMethodDescColumnIndex = .IndexOf(.Item("DeliveryMethodDesc"))

                    _iEmailTypeIDColumnIndex = .IndexOf(.Item("EmailTypeID"))
                    _iEmailTypeColumnIndex = .IndexOf(.Item("EmailType"))

                    _iAttachFileFormatTypeIDColumnIndex = .IndexOf(.Item("AttachFileFormatTypeID"))
                    _iAttachFileFormatTypeColumnIndex = .IndexOf(.Item("AttachFileFormatType"))

                End With
            End With

            ' KeyDown on each column's editing TextBox opens a browse, and ValueChanged resolves a
            ' typed code. The description column gets no handlers, because the other handlers fill
            ' it.
            AddHandler ExportMailingTypeColumn.TextBox.KeyDown, AddressOf colExportMailingType_Keydown
            AddHandler ExportMailingTypeColumn.ValueChanged, AddressOf colExportMailingType_ValueChanged

            AddHandler DeliveryMethodColumn.TextBox.KeyDown, AddressOf colDeliveryMethod_Keydown
            AddHandler DeliveryMethodColumn.ValueChanged, AddressOf colDeliveryMethod_ValueChanged

            AddHandler EmailTypeColumn.TextBox.KeyDown, AddressOf colEmailType_Keydown
            AddHandler EmailTypeColumn.ValueChanged, AddressOf colEmailType_ValueChanged

            AddHandler AttahFileFormatTypeColumn.TextBox.KeyDown, AddressOf colAttachFileFormatType_Keydown
            AddHandler AttahFileFormatTypeColumn.ValueChanged, AddressOf colAttachFileFormatType_ValueChanged

            ' Without the ET module, the delivery method and email type columns cannot be edited
            ' by the user. Their KeyDown handlers also exit early, and the delivery method is
            ' instead set to PRINTED from the export mailing type handlers.
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.ET, typConnection, False) = False Then
                DeliveryMethodColumn.ReadOnly = True
                EmailTypeColumn.ReadOnly = True
            End If
            ' The description comes only from the matching INVOICE_METHOD Param, so it is
            ' read-only whether or not ET is installed.
            DeliveryMethodDescColumn.ReadOnly = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Builds an empty table with the same name, columns and types as the SELECT aliases. A debtor
    ''' with no rows then still binds to the style's columns, so rows can be added in the grid.
    ''' </summary>
    Private Shared Function InitialiseDataset(ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsDataset As New DataSet
        dtsDataset.Tables.Add(New DataTable("Table"))

        With dtsDataset.Tables(0).Columns
            .Add(New DataColumn("ID", GetType(Long)))
            .Add(New DataColumn("DebtorID", GetType(Long)))
            .Add(New DataColumn("ExportMailingTypeID", GetType(Long)))
            .Add(New DataColumn("ExportMailingType", GetType(String)))
            .Add(New DataColumn("DeliveryMethodID", GetType(Long)))
            .Add(New DataColumn("DeliveryMethod", GetType(String)))
            .Add(New DataColumn("DeliveryMethodDesc", GetType(String)))
            .Add(New DataColumn("EmailTypeID", GetType(Long)))
            .Add(New DataColumn("EmailType", GetType(String)))
            .Add(New DataColumn("AttachFileFormatTypeID", GetType(Long)))
            .Add(New DataColumn("AttachFileFormatType", GetType(String)))
        End With

        Return dtsDataset
    End Function

    Public Shared Function GetDebtorCommsDetails_Grid(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsDebtorCommsDetails As New DataSet
        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""

            sWhere = " WHERE "
            ' The debtor ID is written as a bare number, so the clause reads " WHERE  [DebtorID] =
            ' 57" for debtor 57.
            sWhere &= " [DebtorID] = " & lDebtorID

            sSQL = clsDebtorCommsDetails.GetSQL_DebtorCommsDetails(typConnection, sWhere)
            dtsDebtorCommsDetails = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only an empty result (True) is replaced with the blank schema. For any other result
            ' the dataset from GetDataSet is kept as it is.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDebtorCommsDetails) = DBConnector.TrueFalseErrorType.True Then
                dtsDebtorCommsDetails = InitialiseDataset(typConnection)
            End If

            gcmlFunction.SetDefault(dtsDebtorCommsDetails, "")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' If an exception occurs before GetDataSet returns, the caller gets the DataSet created at
        ' the top, which has no tables.
        Return dtsDebtorCommsDetails
    End Function
    ''' <summary>
    ''' Sets the data source for the delivery grid.
    ''' </summary>
    ''' <param name="grdDelivery">The grid to assign the data source to</param>
    ''' <param name="lDebtorID">The debtor ID to use for retrieving the data</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <remarks></remarks>
    Public Shared Sub SetGrid(ByRef grdDelivery As ICSGrid.StdGrid, ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars)
        Try
            With grdDelivery
                ' Each call fetches the debtor's rows again and replaces the grid's source, and
                ' any unsaved edits go with it. Column styles and handlers come separately from
                ' SetTableStyle.
                .DataSource = GetDebtorCommsDetails_Grid(lDebtorID, typConnection)
                .DataMember = "Table"

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Brings up the Param screen on an Export Mailing Type cell.
    ''' </summary>
    ''' <param name="sender">A DataGridTextColumn object</param>
    ''' <param name="e">Key event arguments</param>
    ''' <remarks></remarks>
    Private Sub colExportMailingType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try

            ' Keys other than the browse key pass through untouched, so normal typing then leads
            ' to ValueChanged.
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                ' Reached through the index cached by SetTableStyle, so this handler needs that
                ' call to have run on this instance.
                Dim colStyle As ICSGrid.DataGridTextColumn = _grdGrid.TableStyles(0).GridColumnStyles(_iExportMailingTypeColumnIndex)
                Dim lID As Long = Nothing
                ' lID is filled by reference. The code then reads the chosen code from the
                ' column's TextBox, so the browse is expected to write it there.
                _typConnection.prmParameters.BrowseParameter("EXPORT_MAILING_TYPE", colStyle.TextBox, Nothing, lID, "", Nothing)

                ' lID stays 0 when nothing is chosen. In that case the row is left exactly as it
                ' was.
                If lID > 0 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lID
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = colStyle.TextBox.Text
                    ' LastValue is kept in step with the cell, as in every handler after it writes
                    ' a browsed code into the grid.
                    colStyle.LastValue = colStyle.TextBox.Text

                    ' Without ET, choosing an export mailing type also sets the delivery method to
                    ' the INVOICE_METHOD Param whose code is PRINTED. If that search does not find
                    ' exactly one record, the delivery cells are left unchanged.
                    If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.ET, _typConnection, False) = False Then
                        Dim sSearchValue As String = ""
                        sSearchValue = "PRINTED"
                        Dim lParamID As Long = 0
                        If _typConnection.prmParameters.SearchParamID("INVOICE_METHOD", ManageParameters.SearchParam_Types.Code, sSearchValue, lParamID, Nothing) = ManageParameters.RecordsFound.rfOneRecord Then
                            Dim typParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lParamID)
                            ' ID, code and description are all written, so the three delivery
                            ' columns always describe the same Param.
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamID
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typParam.Code
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParam.Description
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub colExportMailingType_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sCode As String = ""
            Dim lParamID As Long

            ' The ID is zeroed before the typed code is resolved, so a code that does not resolve
            ' leaves 0. If all four IDs end at 0, Populate_DebtorCommsDetails flags the row for
            ' deletion.
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = 0
            sCode = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex).ToString

            ' Without ET the delivery method depends on the export type, so it is cleared here and
            ' set again only if the new code resolves below.
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.ET, _typConnection, False) = False Then
                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = 0
                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = ""
                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = ""
            End If

            ' A blank code skips all lookups and leaves the zeros in place. Clearing the Type cell
            ' therefore clears the export type, and also the delivery method when ET is missing.
            If sCode.Trim <> "" Then
                ' Only exactly one match counts. No matches and several matches both lead to the
                ' browse in the Else branch.
                If _typConnection.prmParameters.SearchParamID("EXPORT_MAILING_TYPE", ManageParameters.SearchParam_Types.Code, sCode, lParamID, Nothing) = ManageParameters.RecordsFound.rfOneRecord Then
                    Dim typParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("EXPORT_MAILING_TYPE", lParamID)

                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lParamID
                    ' Replaces the typed text with the stored Code of the Param that was found.
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = typParam.Code

                    If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.ET, _typConnection, False) = False Then

                        ' sCode and lParamID are reused for the second lookup. The export mailing
                        ' type ID has already been written, so overwriting them here is harmless.
                        sCode = "PRINTED"

                        If _typConnection.prmParameters.SearchParamID("INVOICE_METHOD", ManageParameters.SearchParam_Types.Code, sCode, lParamID, Nothing) = ManageParameters.RecordsFound.rfOneRecord Then
                            typParam = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lParamID)
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamID
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typParam.Code
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParam.Description
                        End If
                    End If
                Else
                    ' Did not find any matches so try getting a list to select from.
                    Dim colStyle As ICSGrid.DataGridTextColumn = _grdGrid.TableStyles(0).GridColumnStyles(_iExportMailingTypeColumnIndex)
                    Dim lID As Long = Nothing
                    ' The typed text is passed as the starting search, so the list opens filtered
                    ' to what the user entered.
                    _typConnection.prmParameters.BrowseParameter("EXPORT_MAILING_TYPE", colStyle.TextBox, Nothing, lID, sCode, Nothing)

                    ' If the browse is cancelled, the export ID stays 0 from the reset above.
                    ' Without ET the delivery method also stays cleared.
                    If lID > 0 Then
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lID
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = colStyle.TextBox.Text
                        colStyle.LastValue = colStyle.TextBox.Text

                        ' Same PRINTED default as in the direct-match branch, applied once the
                        ' browse has supplied a valid export type.
                        If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.ET, _typConnection, False) = False Then
                            sCode = "PRINTED"
                            If _typConnection.prmParameters.SearchParamID("INVOICE_METHOD", ManageParameters.SearchParam_Types.Code, sCode, lParamID, Nothing) = ManageParameters.RecordsFound.rfOneRecord Then
                                Dim typParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lParamID)
                                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamID
                                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typParam.Code
                                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParam.Description
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Brings up the Param screen on a Delivery Method cell.
    ''' </summary>
    ''' <param name="sender">A DataGridTextColumn object</param>
    ''' <param name="e">Key event arguments</param>
    ''' <remarks></remarks>
    Private Sub colDeliveryMethod_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            ' Without ET the column is read-only and this exit also blocks the browse key, so the
            ' delivery method can then change only through the PRINTED default.
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.ET, _typConnection, False) = False Then
                Exit Sub
            End If

            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim colStyle As ICSGrid.DataGridTextColumn = _grdGrid.TableStyles(0).GridColumnStyles(_iDeliveryMethodColumnIndex)
                Dim lID As Long = Nothing
                _typConnection.prmParameters.BrowseParameter("INVOICE_METHOD", colStyle.TextBox, Nothing, lID, "", Nothing)

                ' The Param is fetched before lID is checked, so this call also runs with 0 when
                ' the browse is cancelled. Its result is used only inside the If.
                Dim typParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lID)

                If lID > 0 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lID
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = colStyle.TextBox.Text
                    ' The description is taken from the Param record, because the browse writes
                    ' only the code into the TextBox.
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParam.Description
                    colStyle.LastValue = colStyle.TextBox.Text
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Validates the code entered in a Delivery Method cell.
    ''' </summary>
    ''' <param name="sender">A DataGridTextColumn object</param>
    ''' <param name="e">Event arguments</param>
    ''' <remarks></remarks>
    Private Sub colDeliveryMethod_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sCode As String = ""
            Dim lParamID As Long

            ' Both the ID and the description are reset first, so an unresolved code never leaves
            ' the old description showing next to it.
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = 0
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = ""
            sCode = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex).ToString

            If sCode.Trim <> "" Then
                ' One exact match fills the ID, the stored code and the description in a single
                ' step.
                If _typConnection.prmParameters.SearchParamID("INVOICE_METHOD", ManageParameters.SearchParam_Types.Code, sCode, lParamID, Nothing) = ManageParameters.RecordsFound.rfOneRecord Then
                    Dim typParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lParamID)
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamID
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typParam.Code
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParam.Description
                Else
                    ' Did not find any matches so try getting a list to select from.
                    Dim colStyle As ICSGrid.DataGridTextColumn = _grdGrid.TableStyles(0).GridColumnStyles(_iDeliveryMethodColumnIndex)
                    Dim lID As Long = Nothing
                    ' The browse is seeded with the typed code. The Param fetch after it runs even
                    ' when lID stays 0, but its result is used only when something was chosen.
                    _typConnection.prmParameters.BrowseParameter("INVOICE_METHOD", colStyle.TextBox, Nothing, lID, sCode, Nothing)
                    Dim typParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("INVOICE_METHOD", lID)

                    If lID > 0 Then
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lID
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = colStyle.TextBox.Text
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParam.Description
                        colStyle.LastValue = colStyle.TextBox.Text
                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Brings up the Param screen on an Email Type cell.
    ''' </summary>
    ''' <param name="sender">A DataGridTextColumn object</param>
    ''' <param name="e">Key event arguments</param>
    ''' <remarks></remarks>
    Private Sub colEmailType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            ' Same ET guard as the delivery method browse: without ET the email type cannot be
            ' browsed.
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.ET, _typConnection, False) = False Then
                Exit Sub
            End If

            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim colStyle As ICSGrid.DataGridTextColumn = _grdGrid.TableStyles(0).GridColumnStyles(_iEmailTypeColumnIndex)
                Dim lID As Long = Nothing
                ' The browse writes the chosen code into the column's TextBox. No description
                ' column exists for email type, so only the ID and the code are set.
                _typConnection.prmParameters.BrowseParameter("EMAIL_TYPE", colStyle.TextBox, Nothing, lID, "", Nothing)

                If lID > 0 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lID
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = colStyle.TextBox.Text
                    colStyle.LastValue = colStyle.TextBox.Text
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub colEmailType_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sCode As String = ""
            Dim lParamID As Long

            ' Reset to 0 before resolving, so a code that matches nothing counts as no email type
            ' for the all-zero deletion check.
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = 0
            sCode = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex).ToString

            If sCode.Trim <> "" Then
                ' A single match replaces the typed text with the stored Code. Any other count
                ' falls through to the browse.
                If _typConnection.prmParameters.SearchParamID("EMAIL_TYPE", ManageParameters.SearchParam_Types.Code, sCode, lParamID, Nothing) = ManageParameters.RecordsFound.rfOneRecord Then
                    Dim typParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("EMAIL_TYPE", lParamID)
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lParamID
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = typParam.Code
                Else
                    ' Did not find any matches so try getting a list to select from.
                    Dim colStyle As ICSGrid.DataGridTextColumn = _grdGrid.TableStyles(0).GridColumnStyles(_iEmailTypeColumnIndex)
                    Dim lID As Long = Nothing
                    ' Seeded with the typed code. If nothing is chosen, the ID keeps the 0 written
                    ' above.
                    _typConnection.prmParameters.BrowseParameter("EMAIL_TYPE", colStyle.TextBox, Nothing, lID, sCode, Nothing)

                    If lID > 0 Then
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lID
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = colStyle.TextBox.Text
                        colStyle.LastValue = colStyle.TextBox.Text
                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub colAttachFileFormatType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            ' Unlike the delivery method and email type handlers, this one has no ET check, so the
            ' attachment format can always be browsed.
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim colStyle As ICSGrid.DataGridTextColumn = _grdGrid.TableStyles(0).GridColumnStyles(_iAttachFileFormatTypeColumnIndex)
                Dim lID As Long = Nothing
                ' The lookups use the EMAIL_ATTACH_FILE_TYPE Param group, which is the same group
                ' ValueChanged searches.
                _typConnection.prmParameters.BrowseParameter("EMAIL_ATTACH_FILE_TYPE", colStyle.TextBox, Nothing, lID, "", Nothing)

                If lID > 0 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lID
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = colStyle.TextBox.Text
                    colStyle.LastValue = colStyle.TextBox.Text
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub colAttachFileFormatType_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim sCode As String = ""
            Dim lParamID As Long

            ' The ID is zeroed before the typed code is resolved, as in the other ValueChanged
            ' handlers.
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = 0
            sCode = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex).ToString

            If sCode.Trim <> "" Then
                ' Exactly one Param with this code in the group is needed for a direct fill.
                If _typConnection.prmParameters.SearchParamID("EMAIL_ATTACH_FILE_TYPE", ManageParameters.SearchParam_Types.Code, sCode, lParamID, Nothing) = ManageParameters.RecordsFound.rfOneRecord Then
                    Dim typParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("EMAIL_ATTACH_FILE_TYPE", lParamID)
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lParamID
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = typParam.Code
                Else
                    ' Did not find any matches so try getting a list to select from.
                    Dim colStyle As ICSGrid.DataGridTextColumn = _grdGrid.TableStyles(0).GridColumnStyles(_iAttachFileFormatTypeColumnIndex)
                    Dim lID As Long = Nothing
                    ' Seeded with the typed code, and the ID stays 0 if nothing is chosen.
                    _typConnection.prmParameters.BrowseParameter("EMAIL_ATTACH_FILE_TYPE", colStyle.TextBox, Nothing, lID, sCode, Nothing)

                    If lID > 0 Then
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lID
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = colStyle.TextBox.Text
                        colStyle.LastValue = colStyle.TextBox.Text
                    End If
                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region 'Data Grid Functions

End Class
