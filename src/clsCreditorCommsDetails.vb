' Loads, edits and saves the communication settings rows held for a creditor. Each row ties a
' creditor to an export mailing type, delivery method, email type, attachment file format,
' telephone type and fax type, and each is stored as the ID of a record in the shared Param table.
' Shared functions build SELECT, INSERT, UPDATE and DELETE text by string concatenation and map
' the first row of a result into a cls_CreditorCommsDetails. For editing, SetGrid binds a
' creditor's rows to a grid, and SetTableStyle, called on an instance, lays out the columns and
' attaches handlers that turn typed or browsed codes into IDs. Populate_CreditorCommsDetails then
' reads the edited grid back into an array, and GetSQL_SaveCreditorCommsDetails picks delete,
' update or insert text for each element.
Option Explicit On

Imports CommonLibrary
Imports System.Reflection
Imports System.Web
Imports DBConnector
Imports ICS_Enums
Imports ManageParameters
Imports System.Windows.Forms
Imports ICSGrid

''' <summary>
''' Instance state exists only for the grid editor. SetTableStyle stores the grid, the connection
''' and the column positions in fields so the event handlers can reach them, since their signatures
''' only carry sender and event args. Every other member is Shared and keeps no state between calls.
''' </summary>
Public Class clsCreditorCommsDetails

    'class global variables for GRID events
    Private _grdGrid As DataGrid
    ''' <summary>
    ''' Positions of each column within the single table style, filled by SetTableStyle after the
    ''' styles are added. Handlers pass them with CurrentRowIndex to _grdGrid.Item to read and write
    ''' cells of the row being edited. They stay 0 until SetTableStyle runs, but the handlers are
    ''' attached in that same method, so they never see the unset values.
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
    Private _iTelephoneTypeIDColumnIndex As Integer
    Private _iTelephoneTypeColumnIndex As Integer
    Private _iFaxTypeIDColumnIndex As Integer
    Private _iFaxTypeColumnIndex As Integer
    ''' <summary>
    ''' Connection captured by SetTableStyle for the handlers, which use it for parameter lookups,
    ''' browse lists, module checks and error reporting.
    ''' </summary>
    Private _typConnection As clsConnectionVars


    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_CreditorCommsDetails. DatasetIsEmpty gives
    ''' three outcomes: Error is reported through the handler, True (no rows) skips the copy, and
    ''' False reads the row. In every case, including a caught exception such as lRow beyond the row
    ''' count, the caller gets an object back, blank or partly filled, and never Nothing.
    ''' </summary>
    Friend Shared Function Populate_CreditorCommsDetails(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_CreditorCommsDetails

        Dim typCreditorCommsDetails As New cls_CreditorCommsDetails
        Dim drRow As DataRow
        Dim tfError As TrueFalseErrorType

        Try

            'check for any errors
            tfError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' Error is tested first so that a failed query is reported rather than treated as an
            ' empty one.
            If tfError <> TrueFalseErrorType.Error Then
                If tfError = TrueFalseErrorType.False Then
                    'retrieve the requested record in the table
                    drRow = dtsDataset.Tables(0).Rows(CInt(lRow))

                    ' These six columns are converted with CLng directly, so a DBNull in any of
                    ' them raises an InvalidCastException. The Catch below reports that exception,
                    ' and the properties after the failing one keep their defaults.
                    typCreditorCommsDetails.ID = CLng(drRow("ID"))
                    typCreditorCommsDetails.CreditorID = CLng(drRow("CreditorID"))
                    typCreditorCommsDetails.ExportMailingTypeID = CLng(drRow("ExportMailingTypeID"))
                    typCreditorCommsDetails.DeliveryMethodID = CLng(drRow("DeliveryMethodID"))
                    typCreditorCommsDetails.EmailTypeID = CLng(drRow("EmailTypeID"))
                    typCreditorCommsDetails.AttachFileFormatTypeID = CLng(drRow("AttachFileFormatTypeID"))
                    ' Telephone and fax types may be null in the row. A null becomes 0, the same
                    ' value the insert and update SQL writes back and the deletion test in the
                    ' grid overload treats as empty.
                    If Not IsDBNull(drRow("TelephoneTypeID")) Then typCreditorCommsDetails.TelephoneTypeID = CLng(drRow("TelephoneTypeID")) Else typCreditorCommsDetails.TelephoneTypeID = 0
                    If Not IsDBNull(drRow("FaxTypeID")) Then typCreditorCommsDetails.FaxTypeID = CLng(drRow("FaxTypeID")) Else typCreditorCommsDetails.FaxTypeID = 0

                    drRow = Nothing
                End If
            Else
                'There was an error with the dataset

                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' The partly built object is still returned after the error is reported.
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCreditorCommsDetails
    End Function


    ''' <summary>
    ''' Rebuilds typCreditorCommsDetails from the DataSet bound to grdDataGrid, one element per row
    ''' in row order, so grid row n maps to array element n. The DataSource must be a DataSet, as
    ''' SetGrid assigns; any other source fails the CType, and the method reports the error and
    ''' returns False. It returns True whenever no exception occurs, including when the dataset is
    ''' empty or flagged as an error, in which case the array is left empty.
    ''' </summary>
    Public Function Populate_CreditorCommsDetails(ByVal grdDataGrid As DataGrid, ByRef typCreditorCommsDetails() As cls_CreditorCommsDetails, ByVal typConnection As clsConnectionVars) As Boolean

        Dim ds As DataSet
        Dim lScan As Integer
        Dim tfError As TrueFalseErrorType

        Try
            'redim typCreditorCommsDetails array
            ReDim typCreditorCommsDetails(-1)

            'Get the dataset behind the datagrid
            ds = CType(grdDataGrid.DataSource, DataSet)

            'check for any errors
            tfError = typConnection.dbcConnector.DatasetIsEmpty(ds)

            ' Rows are only read when the TrueFalseErrorType result has the value 0. Any other
            ' result skips the loop but still reaches Return True.
            If tfError = 0 Then
                'There is no error and it contains data
                For lScan = 0 To ds.Tables(0).Rows.Count - 1
                    ' A row whose six type IDs are all 0 is flagged _IsDeleted. Clearing every
                    ' code in the grid therefore turns a saved row into a DELETE when
                    ' GetSQL_SaveCreditorCommsDetails builds its SQL. And does not
                    ' short-circuit, so all six values are read and compared on every row.
                    Dim dtRow As DataRow = ds.Tables(0).Rows(lScan)
                    ' ReDim Preserve grows the array by one slot per row: for three rows it goes
                    ' from 1 to 2 to 3 elements, copying the earlier elements each time. The
                    ' deletion test that follows reads the first four IDs straight from the
                    ' DataRow, but telephone and fax from the populated object, where a null has
                    ' already become 0.
                    ReDim Preserve typCreditorCommsDetails(0 To lScan)
                    'Populate the array from the dataset
                    typCreditorCommsDetails(lScan) = Populate_CreditorCommsDetails(ds, typConnection, lScan)

                    'check if record has been deleted
                    If dtRow("ExportMailingTypeID") = 0 And dtRow("DeliveryMethodID") = 0 And dtRow("EmailTypeID") = 0 _
                    And dtRow("AttachFileFormatTypeID") = 0 And typCreditorCommsDetails(lScan).TelephoneTypeID = 0 And typCreditorCommsDetails(lScan).FaxTypeID = 0 Then
                        'mark fields as deleted
                        typCreditorCommsDetails(lScan)._IsDeleted = True
                    End If
                    dtRow = Nothing
                Next
            End If

            ' True means only that nothing threw, not that any rows were found.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the UPDATE text and runs it through ExecSQL, returning ExecSQL's Boolean. If the SQL
    ''' builder hits an exception, it returns an EXEC LogCriticalError statement instead, and that
    ''' statement is what ExecSQL then runs here.
    ''' </summary>
    Friend Shared Function UpdateCreditorCommsDetails(ByVal typCreditorCommsDetails As cls_CreditorCommsDetails, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnReturn As Boolean = False
        Dim strSQL As String = ""

        Try
            'get the sql string for the updating
            strSQL = GetSQL_Update_CreditorCommsDetails(typCreditorCommsDetails, typConnection)
            'execute the update SQL
            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            ' For a Boolean, Nothing is False, so this branch runs when ExecSQL reports failure,
            ' and it passes on the exception the connector recorded.
            If blnReturn = Nothing Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Same flow as UpdateCreditorCommsDetails, but for an INSERT. No new ID is read back, so the
    ''' object passed in keeps ID 0 after a successful insert.
    ''' </summary>
    Friend Shared Function InsertCreditorCommsDetails(ByVal typCreditorCommsDetails As cls_CreditorCommsDetails, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnReturn As Boolean = False
        Dim strSQL As String = ""

        Try
            'Get the SQL string for the inserting
            strSQL = GetSQL_Insert_CreditorCommsDetails(typCreditorCommsDetails, typConnection)
            'execute the insert SQL
            blnReturn = typConnection.dbcConnector.ExecSQL(strSQL)
            If blnReturn = Nothing Then
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnReturn
    End Function

    ''' <summary>
    ''' Builds a single-row INSERT with every type ID concatenated as a number. The ID column is
    ''' left out of the column list, so the table has to supply it. For CreditorID 12 and type IDs
    ''' 3, 4, 5, 6, 0, 0, the VALUES part reads ( 12, 3, 4, 5, 6, 0, 0 ).
    ''' </summary>
    Friend Shared Function GetSQL_Insert_CreditorCommsDetails(ByVal typCreditorCommsDetails As cls_CreditorCommsDetails, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Dim typData As cls_CreditorCommsDetails

        Try
            typData = typCreditorCommsDetails

            strSQL = " INSERT INTO [CreditorCommsDetails] "
            strSQL &= " ( "
            strSQL &= "  [CreditorID] "
            strSQL &= ", [ExportMailingTypeID] "
            strSQL &= ", [DeliveryMethodID] "
            strSQL &= ", [EmailTypeID] "
            strSQL &= ", [AttachFileFormatTypeID] "
            strSQL &= ", [TelephoneTypeID] "
            strSQL &= ", [FaxTypeID] "
            strSQL &= " ) "
            strSQL &= " VALUES "
            strSQL &= " ( "
            'If it exists then put in it's ID in
            If typData.CreditorID > 0 Then
                strSQL &= "  " & typData.CreditorID
            Else
                strSQL &= "  " & typData._SQL_CreditorID
            End If
            strSQL &= ", " & typData.ExportMailingTypeID
            strSQL &= ", " & typData.DeliveryMethodID
            strSQL &= ", " & typData.EmailTypeID
            strSQL &= ", " & typData.AttachFileFormatTypeID
            ' Telephone and fax IDs of 0 are written as the number 0, not as NULL.
            strSQL &= ", " & typData.TelephoneTypeID
            strSQL &= ", " & typData.FaxTypeID
            strSQL &= " ) "

            typData = Nothing

        Catch ex As Exception
            ' On an exception, the result is replaced by a call to LogCriticalError naming this
            ' method. A caller that executes the returned text therefore logs the failure instead
            ' of running a half-built statement.
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Overwrites every stored column of the row whose ID equals typData.ID. An object whose type
    ''' IDs were never set would therefore write 0 into all of them. GetSQL_SaveCreditorCommsDetails
    ''' only calls this for IDs above 0.
    ''' </summary>
    Friend Shared Function GetSQL_Update_CreditorCommsDetails(ByVal typCreditorCommsDetails As cls_CreditorCommsDetails, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Dim typData As cls_CreditorCommsDetails

        Try
            typData = typCreditorCommsDetails

            strSQL = " UPDATE [CreditorCommsDetails] "
            strSQL &= " SET "
            ' CreditorID is written as a plain number here even when it is 0; _SQL_CreditorID is
            ' only consulted by the insert.
            strSQL &= "  [CreditorID] = " & typData.CreditorID
            strSQL &= ", [ExportMailingTypeID] = " & typData.ExportMailingTypeID
            strSQL &= ", [DeliveryMethodID] = " & typData.DeliveryMethodID
            strSQL &= ", [EmailTypeID] = " & typData.EmailTypeID
            strSQL &= ", [AttachFileFormatTypeID] = " & typData.AttachFileFormatTypeID
            strSQL &= ", [TelephoneTypeID] = " & typData.TelephoneTypeID
            strSQL &= ", [FaxTypeID] = " & typData.FaxTypeID
            strSQL &= " WHERE "
            strSQL &= " [ID] "
            strSQL &= " = "
            strSQL &= typData.ID

            typData = Nothing

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Uses the T-SQL form DELETE table WHERE, with no FROM, to remove the row keyed by the
    ''' object's ID. Every other property of the object is ignored.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_CreditorCommsDetails(ByVal typCreditorCommsDetails As cls_CreditorCommsDetails, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [CreditorCommsDetails] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typCreditorCommsDetails.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Returns the base SELECT for the table with sCondition appended verbatim, so the condition
    ''' must start with WHERE and may add ORDER BY. An empty string selects every row. Each type ID
    ''' is joined to its own alias of Param to bring back its Code, and the delivery method also
    ''' brings back its Description.
    ''' </summary>
    Friend Shared Function GetSQL_CreditorCommsDetails(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            ' ID is qualified because every joined Param alias also has an ID column. The other
            ' columns are unqualified and resolve to CreditorCommsDetails only as long as Param
            ' has no columns of the same names.
            strSQL &= "  [CreditorCommsDetails].[ID] "
            strSQL &= ", [CreditorID] "
            strSQL &= ", [ExportMailingTypeID] as [ExportMailingTypeID]"
            strSQL &= ", [Param_ExportMailing].[Code] as [ExportMailingType]"
            strSQL &= ", [DeliveryMethodID] as [DeliveryMethodID]"
            strSQL &= ", [Param_DeliveryMethod].[Code]  as [DeliveryMethod]"
            strSQL &= ", [Param_DeliveryMethod].[Description] as [DeliveryMethodDesc]"
            strSQL &= ", [EmailTypeID] as [EmailTypeID]"
            strSQL &= ", [Param_Email].[Code] as [EmailType]"
            strSQL &= ", [AttachFileFormatTypeID] as [AttachFileFormatTypeID]"
            strSQL &= ", [Param_AttachFileFormatType].[Code] as [AttachFileFormatType]"
            strSQL &= ", [TelephoneTypeID] as [TelephoneTypeID]"
            strSQL &= ", [Param_TelephoneType].[Code] as [TelephoneType]"
            strSQL &= ", [FaxTypeID] as [FaxTypeID]"
            strSQL &= ", [Param_FaxType].[Code] as [FaxType]"
            strSQL &= " FROM [CreditorCommsDetails] "
            ' LEFT JOIN keeps a row whose type ID is 0 or matches no Param record. Its code column
            ' then comes back as DBNull, while the ID column keeps its stored value.
            strSQL &= " LEFT JOIN [Param] AS [Param_Email] ON [Param_Email].[ID] = [CreditorCommsDetails].[EmailTypeID] "
            strSQL &= " LEFT JOIN [Param] AS [Param_ExportMailing] ON [Param_ExportMailing].[ID] = [CreditorCommsDetails].[ExportMailingTypeID] "
            strSQL &= " LEFT JOIN [Param] AS [Param_DeliveryMethod] ON [Param_DeliveryMethod].[ID] = [CreditorCommsDetails].[DeliveryMethodID] "
            strSQL &= " LEFT JOIN [Param] AS [Param_AttachFileFormatType] ON [Param_AttachFileFormatType].[ID] = [CreditorCommsDetails].[AttachFileFormatTypeID] "
            strSQL &= " LEFT JOIN [Param] AS [Param_TelephoneType] ON [Param_TelephoneType].[ID] = [CreditorCommsDetails].[TelephoneTypeID] "
            strSQL &= " LEFT JOIN [Param] AS [Param_FaxType] ON [Param_FaxType].[ID] = [CreditorCommsDetails].[FaxTypeID] "
            ' Only the trailing space of the last join separates it from the condition, so both
            ' "WHERE ..." and " WHERE ..." produce valid text.
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Same column list and joins as GetSQL_CreditorCommsDetails, but limited with TOP 1, so the
    ''' result has at most one row whatever sCondition matches. Unless sCondition adds an ORDER BY,
    ''' SQL does not fix which matching row that is. The column list is repeated rather than shared,
    ''' so a column added to one builder must also be added to the other.
    ''' </summary>
    Friend Shared Function GetSQL_CreditorCommsDetailsForInvoice(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT top 1"
            strSQL &= "  [CreditorCommsDetails].[ID] "
            strSQL &= ", [CreditorID] "
            strSQL &= ", [ExportMailingTypeID] as [ExportMailingTypeID]"
            strSQL &= ", [Param_ExportMailing].[Code] as [ExportMailingType]"
            strSQL &= ", [DeliveryMethodID] as [DeliveryMethodID]"
            strSQL &= ", [Param_DeliveryMethod].[Code]  as [DeliveryMethod]"
            strSQL &= ", [Param_DeliveryMethod].[Description] as [DeliveryMethodDesc]"
            strSQL &= ", [EmailTypeID] as [EmailTypeID]"
            strSQL &= ", [Param_Email].[Code] as [EmailType]"
            strSQL &= ", [AttachFileFormatTypeID] as [AttachFileFormatTypeID]"
            strSQL &= ", [Param_AttachFileFormatType].[Code] as [AttachFileFormatType]"
            strSQL &= ", [TelephoneTypeID] as [TelephoneTypeID]"
            strSQL &= ", [Param_TelephoneType].[Code] as [TelephoneType]"
            strSQL &= ", [FaxTypeID] as [FaxTypeID]"
            strSQL &= ", [Param_FaxType].[Code] as [FaxType]"
            strSQL &= " FROM [CreditorCommsDetails] "
            strSQL &= " LEFT JOIN [Param] AS [Param_Email] ON [Param_Email].[ID] = [CreditorCommsDetails].[EmailTypeID] "
            strSQL &= " LEFT JOIN [Param] AS [Param_ExportMailing] ON [Param_ExportMailing].[ID] = [CreditorCommsDetails].[ExportMailingTypeID] "
            strSQL &= " LEFT JOIN [Param] AS [Param_DeliveryMethod] ON [Param_DeliveryMethod].[ID] = [CreditorCommsDetails].[DeliveryMethodID] "
            strSQL &= " LEFT JOIN [Param] AS [Param_AttachFileFormatType] ON [Param_AttachFileFormatType].[ID] = [CreditorCommsDetails].[AttachFileFormatTypeID] "
            strSQL &= " LEFT JOIN [Param] AS [Param_TelephoneType] ON [Param_TelephoneType].[ID] = [CreditorCommsDetails].[TelephoneTypeID] "
            strSQL &= " LEFT JOIN [Param] AS [Param_FaxType] ON [Param_FaxType].[ID] = [CreditorCommsDetails].[FaxTypeID] "
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Chooses one statement per object. _IsDeleted with ID above 0 gives a DELETE; _IsDeleted with
    ''' ID 0 gives an empty string, as there is no stored row to remove. Otherwise, ID above 0 gives
    ''' an UPDATE and ID 0 gives an INSERT. For example, a flagged object with ID 0 returns "",
    ''' while the same flags on ID 7 return DELETE [CreditorCommsDetails] WHERE [ID] = 7. The text
    ''' is returned, not executed.
    ''' </summary>
    Public Shared Function GetSQL_SaveCreditorCommsDetails(ByVal typTCreditorCommsDetails As cls_CreditorCommsDetails, ByVal typConnection As clsConnectionVars) As String

        Dim strReturn As String = ""
        Dim typData As cls_CreditorCommsDetails

        Try
            typData = typTCreditorCommsDetails

            ' The deleted flag is checked before the ID, so a flagged object never turns into an
            ' update or insert.
            If typData._IsDeleted Then
                If typData.ID > 0 Then
                    strReturn &= GetSQL_Delete_CreditorCommsDetails(typTCreditorCommsDetails, typConnection)
                End If
            Else
                If typData.ID > 0 Then
                    strReturn &= GetSQL_Update_CreditorCommsDetails(typTCreditorCommsDetails, typConnection)
                Else
                    strReturn &= GetSQL_Insert_CreditorCommsDetails(typTCreditorCommsDetails, typConnection)
                End If
            End If

            typData = Nothing

        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturn
    End Function


    ''' <summary>
    ''' Wraps the string overload with a WHERE on the row ID and returns whatever that overload
    ''' returns, a blank object when nothing matches.
    ''' </summary>
    Friend Shared Function GetCreditorCommsDetails(lCreditorCommsDetailsID As Long, typConnection As clsConnectionVars) As cls_CreditorCommsDetails

        Dim typReturn As New cls_CreditorCommsDetails

        Try
            typReturn = GetCreditorCommsDetails(" WHERE [ID] = " & lCreditorCommsDetailsID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Runs the SELECT built from sSearchClause and maps row 0 only; further matching rows are
    ''' ignored. No match, a failed query or an exception gives a blank cls_CreditorCommsDetails
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function GetCreditorCommsDetails(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_CreditorCommsDetails

        Dim typReturn As New cls_CreditorCommsDetails
        Dim strSQL As String = ""

        Try
            strSQL = GetSQL_CreditorCommsDetails(sSearchClause, typConnection)
            ' Row 0 is requested explicitly, so an empty result is handled by the shared
            ' Populate's empty check and not by an index error.
            typReturn = Populate_CreditorCommsDetails(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Returns the creditor's rows as the DataSet from GetDataSet, without the empty-schema
    ''' fallback that GetCreditorCommsDetails_Grid applies. If an exception is caught, the caller
    ''' gets the empty DataSet created here.
    ''' </summary>
    Public Shared Function GetCreditorCommsDetails_Dataset(lCreditorID As Long, typConnection As clsConnectionVars) As DataSet

        Dim dsReturn As New DataSet
        Dim strSQL As String = ""

        Try
            strSQL = GetSQL_CreditorCommsDetails("WHERE [CreditorID] = " & lCreditorID, typConnection)
            dsReturn = typConnection.dbcConnector.GetDataSet(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dsReturn
    End Function

    ''' <summary>
    ''' Same mapping as GetCreditorCommsDetails, but through the TOP 1 query, so at most one row is
    ''' fetched from the database before row 0 is mapped.
    ''' </summary>
    Public Shared Function GetCreditorCommsDetailsForInvoice(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_CreditorCommsDetails

        Dim typReturn As New cls_CreditorCommsDetails
        Dim strSQL As String = ""

        Try
            strSQL = GetSQL_CreditorCommsDetailsForInvoice(sSearchClause, typConnection)
            typReturn = Populate_CreditorCommsDetails(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ' This method sets a grid table style and also adds handlers for when it has been created
    Public Sub SetTableStyle(ByRef grdGrid As DataGrid, typConnection As clsConnectionVars)

        Try
            ' A grid that already has a table style is left untouched. Repeat calls therefore
            ' neither duplicate columns nor attach the handlers a second time, and this instance's
            ' fields are only set when it styles a grid with no styles. That empty collection also
            ' guarantees that TableStyles(0), used throughout the handlers, is the style added
            ' here.
            If grdGrid.TableStyles.Count > 0 Then Exit Sub

            ' set global variables
            _grdGrid = grdGrid
            ' Kept in fields because the event handlers receive only sender and event args, and
            ' they read the grid and connection from here.
            _typConnection = typConnection

            'define a default grid style
            Dim ts As New DataGridTableStyle
            ' Each code has two columns: a plain text box column for its ID, and an ICSGrid column
            ' for the editable code. The ICSGrid column supplies the ValueChanged event and the
            ' LastValue property that the handlers use.
            Dim gclExportMailingTypeID As New DataGridTextBoxColumn
            Dim gclExportMailingType As New ICSGrid.DataGridTextColumn
            Dim gclDeliveryMethodID As New DataGridTextBoxColumn
            Dim gclDeliveryMethod As New ICSGrid.DataGridTextColumn
            Dim gclDeliveryMethodDesc As New ICSGrid.DataGridTextColumn
            Dim gclEmailTypeID As New DataGridTextBoxColumn
            Dim gclEmailType As New ICSGrid.DataGridTextColumn
            Dim gclAttachFileFormatTypeID As New DataGridTextBoxColumn
            Dim gclAttachFileFormatType As New ICSGrid.DataGridTextColumn
            Dim gclTelephoneTypeID As New DataGridTextBoxColumn
            Dim gclTelephoneType As New ICSGrid.DataGridTextColumn
            Dim gclFaxTypeID As New DataGridTextBoxColumn
            Dim gclFaxType As New ICSGrid.DataGridTextColumn

            'configure grid columns
            gcmlFunction.SetGridCol(gclExportMailingTypeID, _
            "ExportMailingTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            ' The ID columns are given width 0, so they stay in the style, keeping an index the
            ' handlers can write to, without taking visible space. The code columns are 100 wide.
            gcmlFunction.SetGridCol(gclExportMailingType, _
            "ExportMailingType", "Type", 100, HorizontalAlignment.Left, "", 1)
            ' The browse-field colour goes on each code column whose handlers open a browse list,
            ' and not on DeliveryMethodDesc, which has no handler.
            gclExportMailingType.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)

            gcmlFunction.SetGridCol(gclDeliveryMethodID, _
            "DeliveryMethodID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(gclDeliveryMethod, _
            "DeliveryMethod", "Method", 100, HorizontalAlignment.Left, "", 1)
            gclDeliveryMethod.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)

            gcmlFunction.SetGridCol(gclDeliveryMethodDesc, _
            "DeliveryMethodDesc", "Description", 100, HorizontalAlignment.Left, "", 1)

            gcmlFunction.SetGridCol(gclEmailTypeID, _
            "EmailTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(gclEmailType, _
            "EmailType", "Email Type", 100, HorizontalAlignment.Left, "", 1)
            gclEmailType.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)

            gcmlFunction.SetGridCol(gclAttachFileFormatTypeID, _
            "AttachFileFormatTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(gclAttachFileFormatType, _
            "AttachFileFormatType", "File Type", 100, HorizontalAlignment.Left, "", 1)
            gclAttachFileFormatType.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)

            gcmlFunction.SetGridCol(gclTelephoneTypeID, _
            "TelephoneTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(gclTelephoneType, _
            "TelephoneType", "Telephone Type", 100, HorizontalAlignment.Left, "", 1)
            gclTelephoneType.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)

            gcmlFunction.SetGridCol(gclFaxTypeID, _
            "FaxTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(gclFaxType, _
            "FaxType", "Fax Type", 100, HorizontalAlignment.Left, "", 1)
            gclFaxType.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)

            'add all column styles to grid
            With ts
                ' MappingName must equal the DataTable name "Table", which InitialiseDataset uses
                ' and SetGrid sets as DataMember. With any other name, the DataGrid would not
                ' apply this style to the table.
                .MappingName = "Table"
                .RowHeadersVisible = False
                .AllowSorting = True
                ' The order of these Add calls fixes the on-screen column order and the indexes
                ' recorded below: ExportMailingTypeID 0, ExportMailingType 1, DeliveryMethodID 2,
                ' DeliveryMethod 3, DeliveryMethodDesc 4, and so on up to FaxType 12.
                .GridColumnStyles.Add(gclExportMailingTypeID)
                .GridColumnStyles.Add(gclExportMailingType)
                .GridColumnStyles.Add(gclDeliveryMethodID)
                .GridColumnStyles.Add(gclDeliveryMethod)
                .GridColumnStyles.Add(gclDeliveryMethodDesc)
                .GridColumnStyles.Add(gclEmailTypeID)
                .GridColumnStyles.Add(gclEmailType)
                .GridColumnStyles.Add(gclAttachFileFormatTypeID)
                .GridColumnStyles.Add(gclAttachFileFormatType)
                .GridColumnStyles.Add(gclTelephoneTypeID)
                .GridColumnStyles.Add(gclTelephoneType)
                .GridColumnStyles.Add(gclFaxTypeID)
                .GridColumnStyles.Add(gclFaxType)
            End With
            ' Add the style to the grid.
            grdGrid.TableStyles.Add(ts)

            'Record column index (used to simplify grid event code)
            With grdGrid.TableStyles(0).GridColumnStyles
                ' Indexes are looked up by mapping name rather than hard-coded, so reordering the
                ' Add calls above still leaves the handlers pointing at the right cells.
                _iExportMailingTypeIDColumnIndex = .IndexOf(.Item("ExportMailingTypeID"))
                _iExportMailingTypeColumnIndex = .IndexOf(.Item("ExportMailingType"))
                _iDeliveryMethodIDColumnIndex = .IndexOf(.Item("DeliveryMethodID"))
                _iDeliveryMethodColumnIndex = .IndexOf(.Item("DeliveryMethod"))
                _iDeliveryMethodDescColumnIndex = .IndexOf(.Item("DeliveryMethodDesc"))
                _iEmailTypeIDColumnIndex = .IndexOf(.Item("EmailTypeID"))
                _iEmailTypeColumnIndex = .IndexOf(.Item("EmailType"))
                _iAttachFileFormatTypeIDColumnIndex = .IndexOf(.Item("AttachFileFormatTypeID"))
                _iAttachFileFormatTypeColumnIndex = .IndexOf(.Item("AttachFileFormatType"))
                _iTelephoneTypeIDColumnIndex = .IndexOf(.Item("TelephoneTypeID"))
                _iTelephoneTypeColumnIndex = .IndexOf(.Item("TelephoneType"))
                _iFaxTypeIDColumnIndex = .IndexOf(.Item("FaxTypeID"))
                _iFaxTypeColumnIndex = .IndexOf(.Item("FaxType"))
            End With

            'Add handlers for the grid events
            With gclExportMailingType
                ' Only the six code columns get handlers. The ID columns are written only by those
                ' handlers.
                AddHandler .TextBox.KeyDown, AddressOf colExportMailingType_Keydown
                AddHandler .ValueChanged, AddressOf colExportMailingType_ValueChanged
            End With

            'Add handlers for the grid events
            With gclDeliveryMethod
                AddHandler .TextBox.KeyDown, AddressOf colDeliveryMethod_Keydown
                AddHandler .ValueChanged, AddressOf colDeliveryMethod_ValueChanged
            End With

            With gclEmailType
                AddHandler .TextBox.KeyDown, AddressOf colEmailType_Keydown
                AddHandler .ValueChanged, AddressOf colEmailType_ValueChanged
            End With

            With gclAttachFileFormatType
                AddHandler .TextBox.KeyDown, AddressOf colAttachFileFormatType_Keydown
                AddHandler .ValueChanged, AddressOf colAttachFileFormatType_ValueChanged
            End With

            With gclTelephoneType
                AddHandler .TextBox.KeyDown, AddressOf colTelephoneType_Keydown
                AddHandler .ValueChanged, AddressOf colTelephoneType_ValueChanged
            End With

            With gclFaxType
                AddHandler .TextBox.KeyDown, AddressOf colFaxType_Keydown
                AddHandler .ValueChanged, AddressOf colFaxType_ValueChanged
            End With

            'make delivery method and email type read only if the PrintPost module is not installed
            If Not clsModulesInstalled.IsModuleInst(enumICSModules.CONFIRM_PRINT_POST, _typConnection, False) Then
                gclDeliveryMethod.ReadOnly = True
                gclEmailType.ReadOnly = True
            End If

            ' The description is only ever filled from the chosen DELIVERY_METHOD record, so it is
            ' locked in every case.
            gclDeliveryMethodDesc.ReadOnly = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

    ''' <summary>
    ''' Builds an empty DataSet with one table named "Table", whose columns match the SELECT in
    ''' GetSQL_CreditorCommsDetails. The grid can then bind and apply its style even when the query
    ''' failed.
    ''' </summary>
    Private Shared Function InitialiseDataset(typConnection As clsConnectionVars) As DataSet
        'declare and create a dataset with a single table
        Dim dtsData As New DataSet
        dtsData.Tables.Add(New DataTable("Table"))

        'define columns
        Dim col As DataColumnCollection = dtsData.Tables(0).Columns
        ' These names must match the mapping names in SetTableStyle and the names read by
        ' Populate_CreditorCommsDetails; a name missing here leaves that grid column with nothing
        ' to bind to.
        col.Add(New DataColumn("ID", GetType(Long)))
        col.Add(New DataColumn("CreditorID", GetType(Long)))
        col.Add(New DataColumn("ExportMailingTypeID", GetType(Long)))
        col.Add(New DataColumn("ExportMailingType", GetType(String)))
        col.Add(New DataColumn("DeliveryMethodID", GetType(Long)))
        col.Add(New DataColumn("DeliveryMethod", GetType(String)))
        col.Add(New DataColumn("DeliveryMethodDesc", GetType(String)))
        col.Add(New DataColumn("EmailTypeID", GetType(Long)))
        col.Add(New DataColumn("EmailType", GetType(String)))
        col.Add(New DataColumn("AttachFileFormatTypeID", GetType(Long)))
        col.Add(New DataColumn("AttachFileFormatType", GetType(String)))
        col.Add(New DataColumn("TelephoneTypeID", GetType(Long)))
        col.Add(New DataColumn("TelephoneType", GetType(String)))
        col.Add(New DataColumn("FaxTypeID", GetType(Long)))
        col.Add(New DataColumn("FaxType", GetType(String)))

        Return dtsData
    End Function

    ''' <summary>
    ''' Loads the creditor's rows for the grid editor and always returns a DataSet, even when the
    ''' load fails.
    ''' </summary>
    Public Shared Function GetCreditorCommsDetails_Grid(ByVal lCreditorID As Long, ByVal typConnection As clsConnectionVars) As DataSet

        Dim dtsData As New DataSet
        Dim strSQL As String = ""

        Try

            strSQL = GetSQL_CreditorCommsDetails(" WHERE " & _
                                                 " [CreditorID] = " & lCreditorID, typConnection)
            dtsData = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Only an Error result swaps in the empty schema. A query that succeeds with no rows
            ' is kept exactly as GetDataSet returned it.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.Error Then
                dtsData = InitialiseDataset(typConnection)
            End If

            'set any default values
            gcmlFunction.SetDefault(dtsData, "")

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsData
    End Function

    ''' <summary>
    ''' Binds the creditor's rows to grdDelivery, with DataMember "Table" to match the table name
    ''' and the style's MappingName. It does not style the grid: SetTableStyle does that and
    ''' attaches the handlers.
    ''' </summary>
    Public Shared Sub SetGrid(ByRef grdDelivery As ICSGrid.StdGrid, ByVal lCreditorID As Long, ByVal typConnection As clsConnectionVars)

        Try
            With grdDelivery
                .DataSource = GetCreditorCommsDetails_Grid(lCreditorID, typConnection)
                .DataMember = "Table"
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#Region "Grid Events"

    ''' <summary>
    ''' On the browse key, opens the EXPORT_MAILING_TYPE list against the cell's text box. lstrCode
    ''' comes back as the chosen Param ID, and 0 leaves the row unchanged. A choice writes the ID
    ''' and code, then applies the same two defaults as colExportMailingType_ValueChanged: the
    ''' PRINTED delivery method when the print-post module is absent, and the attachment file type
    ''' when only one exists.
    ''' </summary>
    Private Sub colExportMailingType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        Try
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim lstrCode As Long
                Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iExportMailingTypeColumnIndex), ICSGrid.DataGridTextColumn)
                ' The browse starts with empty search text, unlike the ValueChanged path, which
                ' starts from what the user typed.
                _typConnection.prmParameters.BrowseParameter("EXPORT_MAILING_TYPE", gclGrid.TextBox, Nothing, lstrCode, "", Nothing)
                If lstrCode > 0 Then
                    ' Both the ID and the visible code are written, so the DataSet row that
                    ' Populate_CreditorCommsDetails reads holds the ID and not just the text.
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lstrCode
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = gclGrid.TextBox.Text
                    CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text

                    'if we don't have the PrintPost module, then set the export mailing type to Printed & default Post Delivery Method
                    If Not clsModulesInstalled.IsModuleInst(enumICSModules.CONFIRM_PRINT_POST, _typConnection, False) Then
                        Dim lParamID As Long
                        Dim strParamText As String = ""
                        strParamText = "PRINTED"
                        ' The PRINTED delivery method is applied only when exactly one
                        ' DELIVERY_METHOD record has that code. None or several leave the delivery
                        ' columns as they were.
                        Select Case _typConnection.prmParameters.SearchParamID("DELIVERY_METHOD", SearchParam_Types.Code, strParamText, lParamID, Nothing)
                            Case RecordsFound.OneOnly
                                Dim typParam As cls_Param = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lParamID)
                                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamID
                                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typParam.Code
                                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParam.Description
                        End Select
                    End If

                    'set email attachment file type to default (1st in list)
                    'always report word doc format at the moment
                    Dim ds As DataSet = _typConnection.prmParameters.GetParamDataset("EMAIL_ATTACH_FILE_TYPE", True, False)
                    Dim gclGridFileType As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iAttachFileFormatTypeColumnIndex), ICSGrid.DataGridTextColumn)
                    ' The default applies only when GetParamDataset returns exactly one row. With
                    ' zero rows, or two or more, nothing changes and the user picks the file type.
                    If ds.Tables(0).Rows.Count = 1 Then
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = ds.Tables(0).Rows(0).Item("ID")
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = ds.Tables(0).Rows(0).Item("Code")
                        CType(gclGridFileType, DataGridTextColumn).LastValue = gclGridFileType.TextBox.Text
                    End If

                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when the code text in the cell changes, and resolves the text to an EXPORT_MAILING_TYPE
    ''' record. A code matching exactly one record is written back as that record's Code, while no
    ''' match or several matches open the browse list filtered by the typed text.
    ''' </summary>
    Private Sub colExportMailingType_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

        Try

            Dim strValue As String = ""
            Dim lstrCode As Long
            Dim typParam As cls_Param
            Dim lBrowseCode As Long

            ' Clearing the ID before the lookup means a failed match or a cancelled browse leaves
            ' 0, never the previous type's ID beside new text.
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = 0
            strValue = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex).ToString

            'clear delivery method if we don't have PrintPost module as we'll be setting to PRINTED as default
            If Not clsModulesInstalled.IsModuleInst(enumICSModules.CONFIRM_PRINT_POST, _typConnection, False) Then
                ' The delivery method is emptied here and refilled with PRINTED only once a
                ' mailing type resolves, so an unresolved mailing type leaves the delivery method
                ' empty too.
                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = 0
                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = ""
                _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = ""
            End If

            ' Blank text stops here, so the row keeps the zeroed ID and no attachment default is
            ' applied.
            If strValue.Trim <> "" Then
                ' Worked case: a code matching two records returns something other than OneOnly,
                ' and the browse opens filtered by that text. If the user closes it, lBrowseCode
                ' stays 0, so the ID remains 0 while the typed text stays in the cell.
                Select Case _typConnection.prmParameters.SearchParamID("EXPORT_MAILING_TYPE", SearchParam_Types.Code, strValue, lstrCode, Nothing)
                    Case RecordsFound.OneOnly
                        typParam = _typConnection.prmParameters.GetParamClass("EXPORT_MAILING_TYPE", lstrCode)
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lstrCode
                        ' Writing the record's Code back means the cell shows exactly the code
                        ' stored on the record, not the raw text that matched it.
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = typParam.Code

                        'if we don't have the PrintPost module, then set the export mailing type to Printed & default Post Delivery Method
                        If Not clsModulesInstalled.IsModuleInst(enumICSModules.CONFIRM_PRINT_POST, _typConnection, False) Then
                            Dim lParamID As Long
                            Dim strPost As String = ""
                            strPost = "PRINTED"
                            Select Case _typConnection.prmParameters.SearchParamID("DELIVERY_METHOD", SearchParam_Types.Code, strPost, lParamID, Nothing)
                                Case RecordsFound.OneOnly
                                    Dim typPostParam As cls_Param = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lParamID)
                                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamID
                                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typPostParam.Code
                                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typPostParam.Description
                            End Select
                        End If

                    ' Case Else covers every result other than exactly one match, including no
                    ' match at all.
                    Case Else
                        Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iExportMailingTypeColumnIndex), ICSGrid.DataGridTextColumn)
                        ' The typed text is passed as the browse's starting search, so the list
                        ' opens narrowed to likely candidates.
                        _typConnection.prmParameters.BrowseParameter("EXPORT_MAILING_TYPE", gclGrid.TextBox, Nothing, lBrowseCode, strValue, Nothing)
                        If lBrowseCode > 0 Then
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeIDColumnIndex) = lBrowseCode
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iExportMailingTypeColumnIndex) = gclGrid.TextBox.Text
                            CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text

                            'if we don't have the PrintPost module, then set the export mailing type to Printed & default Post Delivery Method
                            If Not clsModulesInstalled.IsModuleInst(enumICSModules.CONFIRM_PRINT_POST, _typConnection, False) Then
                                Dim lParamID As Long
                                Dim strPost As String = ""
                                strPost = "PRINTED"
                                Select Case _typConnection.prmParameters.SearchParamID("DELIVERY_METHOD", SearchParam_Types.Code, strPost, lParamID, Nothing)
                                    Case RecordsFound.OneOnly
                                        Dim typPostParam As cls_Param = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lParamID)
                                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lParamID
                                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typPostParam.Code
                                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typPostParam.Description
                                End Select
                            End If
                        End If
                End Select

                'set email attachment file type to default (1st in list)
                'always report word doc format at the moment
                Dim ds As DataSet = _typConnection.prmParameters.GetParamDataset("EMAIL_ATTACH_FILE_TYPE", True, False)
                Dim gclGridFileType As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iAttachFileFormatTypeColumnIndex), ICSGrid.DataGridTextColumn)
                ' This default runs for any non-blank text, whether or not the mailing type
                ' resolved. When exactly one file type exists, it overwrites whatever attachment
                ' type the row already had.
                If ds.Tables(0).Rows.Count = 1 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = ds.Tables(0).Rows(0).Item("ID")
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = ds.Tables(0).Rows(0).Item("Code")
                    CType(gclGridFileType, DataGridTextColumn).LastValue = gclGridFileType.TextBox.Text
                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub


    ''' <summary>
    ''' Does nothing without the print-post module, matching the locked column set by SetTableStyle.
    ''' After a choice, the ID, the code and the record's Description are written together, so the
    ''' three columns always describe the same record.
    ''' </summary>
    Private Sub colDeliveryMethod_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        Try
            If Not clsModulesInstalled.IsModuleInst(enumICSModules.CONFIRM_PRINT_POST, _typConnection, False) Then Exit Sub

            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim lstrCode As Long
                Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iDeliveryMethodColumnIndex), ICSGrid.DataGridTextColumn)
                _typConnection.prmParameters.BrowseParameter("DELIVERY_METHOD", gclGrid.TextBox, Nothing, lstrCode, "", Nothing)
                ' GetParamClass is called before the lstrCode check, so a cancelled browse still
                ' requests ID 0; its result is only used when lstrCode is above 0.
                Dim typParam As cls_Param = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lstrCode)
                If lstrCode > 0 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lstrCode
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = gclGrid.TextBox.Text
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParam.Description
                    CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text

                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves typed text against DELIVERY_METHOD. Unlike the KeyDown handler, it does not check
    ''' the print-post module before acting.
    ''' </summary>
    Private Sub colDeliveryMethod_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

        Try

            Dim strValue As String = ""
            Dim lstrCode As Long
            Dim typParam As cls_Param
            Dim lBrowseCode As Long

            ' Both the ID and the description are cleared before resolving, so a description never
            ' stays beside a method it no longer matches.
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = 0
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = ""
            strValue = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex).ToString
            If strValue.Trim <> "" Then
                ' One match takes the record's Code and Description. Any other result opens the
                ' browse filtered by the typed text, and a cancel leaves the ID 0 and the
                ' description empty.
                Select Case _typConnection.prmParameters.SearchParamID("DELIVERY_METHOD", SearchParam_Types.Code, strValue, lstrCode, Nothing)
                    Case RecordsFound.OneOnly
                        typParam = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lstrCode)
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lstrCode
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = typParam.Code
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParam.Description
                    Case Else
                        Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iDeliveryMethodColumnIndex), ICSGrid.DataGridTextColumn)
                        _typConnection.prmParameters.BrowseParameter("DELIVERY_METHOD", gclGrid.TextBox, Nothing, lBrowseCode, strValue, Nothing)
                        ' As in the KeyDown handler, the record is fetched before lBrowseCode is
                        ' checked and is only used when a choice was made.
                        typParam = _typConnection.prmParameters.GetParamClass("DELIVERY_METHOD", lBrowseCode)
                        If lBrowseCode > 0 Then
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodIDColumnIndex) = lBrowseCode
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodColumnIndex) = gclGrid.TextBox.Text
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iDeliveryMethodDescColumnIndex) = typParam.Description
                            CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text
                        End If
                End Select
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Gated on the print-post module like the delivery method handler. A chosen EMAIL_TYPE record
    ''' fills only the ID and code, since this column has no description.
    ''' </summary>
    Private Sub colEmailType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        Try
            If Not clsModulesInstalled.IsModuleInst(enumICSModules.CONFIRM_PRINT_POST, _typConnection, False) Then Exit Sub

            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim lstrCode As Long
                Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iEmailTypeColumnIndex), ICSGrid.DataGridTextColumn)
                _typConnection.prmParameters.BrowseParameter("EMAIL_TYPE", gclGrid.TextBox, Nothing, lstrCode, "", Nothing)
                If lstrCode > 0 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lstrCode
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = gclGrid.TextBox.Text
                    CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text

                End If
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Zeroes the ID, then resolves the text against EMAIL_TYPE in the same three ways as the other
    ''' code columns. Blank text leaves 0, one match sets the ID and Code, and otherwise a filtered
    ''' browse runs, where a cancel leaves 0.
    ''' </summary>
    Private Sub colEmailType_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

        Try

            Dim strValue As String = ""
            Dim lstrCode As Long
            Dim typParam As cls_Param
            Dim lBrowseCode As Long

            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = 0
            strValue = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex).ToString
            If strValue.Trim <> "" Then
                Select Case _typConnection.prmParameters.SearchParamID("EMAIL_TYPE", SearchParam_Types.Code, strValue, lstrCode, Nothing)
                    Case RecordsFound.OneOnly
                        typParam = _typConnection.prmParameters.GetParamClass("EMAIL_TYPE", lstrCode)
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lstrCode
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = typParam.Code

                    Case Else
                        Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iEmailTypeColumnIndex), ICSGrid.DataGridTextColumn)
                        _typConnection.prmParameters.BrowseParameter("EMAIL_TYPE", gclGrid.TextBox, Nothing, lBrowseCode, strValue, Nothing)
                        If lBrowseCode > 0 Then
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeIDColumnIndex) = lBrowseCode
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iEmailTypeColumnIndex) = gclGrid.TextBox.Text
                            CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text
                        End If
                End Select
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Browses EMAIL_ATTACH_FILE_TYPE, the same list the export mailing handlers draw their single
    ''' default from. There is no module check, so this column stays editable whether or not the
    ''' print-post module is installed.
    ''' </summary>
    Private Sub colAttachFileFormatType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        Try
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim lstrCode As Long
                Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iAttachFileFormatTypeColumnIndex), ICSGrid.DataGridTextColumn)
                _typConnection.prmParameters.BrowseParameter("EMAIL_ATTACH_FILE_TYPE", gclGrid.TextBox, Nothing, lstrCode, "", Nothing)
                If lstrCode > 0 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lstrCode
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = gclGrid.TextBox.Text
                    CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text

                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Resolves typed text against EMAIL_ATTACH_FILE_TYPE. An unresolved code leaves the ID 0 while
    ''' the text remains, and the deletion test counts that 0 as empty.
    ''' </summary>
    Private Sub colAttachFileFormatType_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

        Try

            Dim strValue As String = ""
            Dim lstrCode As Long
            Dim typParam As cls_Param
            Dim lBrowseCode As Long

            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = 0
            strValue = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex).ToString
            If strValue.Trim <> "" Then
                Select Case _typConnection.prmParameters.SearchParamID("EMAIL_ATTACH_FILE_TYPE", SearchParam_Types.Code, strValue, lstrCode, Nothing)
                    Case RecordsFound.OneOnly
                        typParam = _typConnection.prmParameters.GetParamClass("EMAIL_ATTACH_FILE_TYPE", lstrCode)
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lstrCode
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = typParam.Code

                    Case Else
                        Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iAttachFileFormatTypeColumnIndex), ICSGrid.DataGridTextColumn)
                        _typConnection.prmParameters.BrowseParameter("EMAIL_ATTACH_FILE_TYPE", gclGrid.TextBox, Nothing, lBrowseCode, strValue, Nothing)
                        If lBrowseCode > 0 Then
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeIDColumnIndex) = lBrowseCode
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iAttachFileFormatTypeColumnIndex) = gclGrid.TextBox.Text
                            CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text
                        End If
                End Select
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Telephone and fax types both come from the TELEPHONE_TYPE list. The INNERSQL entry passed to
    ''' BrowseParameter restricts it here to records with FlagField1 = 0, while the fax handlers use
    ''' FlagField1 = 1.
    ''' </summary>
    Private Sub colTelephoneType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        Try
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim lstrCode As Long
                Dim hshOptionalSearchFields As New Hashtable
                hshOptionalSearchFields("INNERSQL") = "FlagField1 = 0"
                Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iTelephoneTypeColumnIndex), ICSGrid.DataGridTextColumn)
                _typConnection.prmParameters.BrowseParameter("TELEPHONE_TYPE", gclGrid.TextBox, Nothing, lstrCode, "", hshOptionalSearchFields)
                If lstrCode > 0 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeIDColumnIndex) = lstrCode
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeColumnIndex) = gclGrid.TextBox.Text
                    CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text

                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub colTelephoneType_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

        Try

            Dim strValue As String = ""
            Dim lstrCode As Long
            Dim typParam As cls_Param
            Dim lBrowseCode As Long

            ' The same filter goes to both SearchParamID and BrowseParameter, so a typed code can
            ' only resolve to a record in the FlagField1 = 0 subset, even if a record outside it
            ' shares the code.
            Dim hshOptionalSearchFields As New Hashtable
            hshOptionalSearchFields("INNERSQL") = "FlagField1 = 0"

            ' A zeroed TelephoneTypeID also feeds the deletion test when the grid is read back.
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeIDColumnIndex) = 0
            strValue = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeColumnIndex).ToString
            If strValue.Trim <> "" Then
                Select Case _typConnection.prmParameters.SearchParamID("TELEPHONE_TYPE", SearchParam_Types.Code, strValue, lstrCode, hshOptionalSearchFields)
                    Case RecordsFound.OneOnly
                        typParam = _typConnection.prmParameters.GetParamClass("TELEPHONE_TYPE", lstrCode)
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeIDColumnIndex) = lstrCode
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeColumnIndex) = typParam.Code

                    Case Else
                        Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iTelephoneTypeColumnIndex), ICSGrid.DataGridTextColumn)
                        _typConnection.prmParameters.BrowseParameter("TELEPHONE_TYPE", gclGrid.TextBox, Nothing, lBrowseCode, strValue, hshOptionalSearchFields)
                        If lBrowseCode > 0 Then
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeIDColumnIndex) = lBrowseCode
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iTelephoneTypeColumnIndex) = gclGrid.TextBox.Text
                            CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text
                        End If
                End Select
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' "FlagField1 = " &amp; 1 produces the same text, FlagField1 = 1, that colFaxType_ValueChanged
    ''' builds as a literal. The chosen record's ID goes into FaxTypeID even though the list browsed
    ''' is TELEPHONE_TYPE.
    ''' </summary>
    Private Sub colFaxType_Keydown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)

        Try
            If gcmlFunction.IsBrowseKeyPressed(e) Then
                Dim lstrCode As Long
                Dim hshOptionalSearchFields As New Hashtable
                hshOptionalSearchFields("INNERSQL") = "FlagField1 = " & 1
                Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iFaxTypeColumnIndex), ICSGrid.DataGridTextColumn)
                _typConnection.prmParameters.BrowseParameter("TELEPHONE_TYPE", gclGrid.TextBox, Nothing, lstrCode, "", hshOptionalSearchFields)
                If lstrCode > 0 Then
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iFaxTypeIDColumnIndex) = lstrCode
                    _grdGrid.Item(_grdGrid.CurrentRowIndex, _iFaxTypeColumnIndex) = gclGrid.TextBox.Text
                    CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text

                End If
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors colTelephoneType_ValueChanged on the FlagField1 = 1 subset. A code typed here that
    ''' exists only among FlagField1 = 0 records finds no match and falls through to the filtered
    ''' browse.
    ''' </summary>
    Private Sub colFaxType_ValueChanged(ByVal sender As Object, ByVal e As EventArgs)

        Try

            Dim strValue As String = ""
            Dim lstrCode As Long
            Dim typParam As cls_Param
            Dim lBrowseCode As Long

            Dim hshOptionalSearchFields As New Hashtable
            hshOptionalSearchFields("INNERSQL") = "FlagField1 = 1"

            ' Zeroed first so that a code that does not resolve within the fax subset never leaves
            ' the previous FaxTypeID in place.
            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iFaxTypeIDColumnIndex) = 0
            strValue = _grdGrid.Item(_grdGrid.CurrentRowIndex, _iFaxTypeColumnIndex).ToString
            If strValue.Trim <> "" Then
                Select Case _typConnection.prmParameters.SearchParamID("TELEPHONE_TYPE", SearchParam_Types.Code, strValue, lstrCode, hshOptionalSearchFields)
                    Case RecordsFound.OneOnly
                        typParam = _typConnection.prmParameters.GetParamClass("TELEPHONE_TYPE", lstrCode)
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iFaxTypeIDColumnIndex) = lstrCode
                        _grdGrid.Item(_grdGrid.CurrentRowIndex, _iFaxTypeColumnIndex) = typParam.Code

                    Case Else
                        Dim gclGrid As DataGridTextColumn = CType(_grdGrid.TableStyles(0).GridColumnStyles(_iFaxTypeColumnIndex), ICSGrid.DataGridTextColumn)
                        _typConnection.prmParameters.BrowseParameter("TELEPHONE_TYPE", gclGrid.TextBox, Nothing, lBrowseCode, strValue, hshOptionalSearchFields)
                        If lBrowseCode > 0 Then
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iFaxTypeIDColumnIndex) = lBrowseCode
                            _grdGrid.Item(_grdGrid.CurrentRowIndex, _iFaxTypeColumnIndex) = gclGrid.TextBox.Text
                            CType(gclGrid, DataGridTextColumn).LastValue = gclGrid.TextBox.Text
                        End If
                End Select
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
