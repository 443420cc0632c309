' Rewrites a product's batch traceability values, or the date, shift and work centre of its
' batch-card completions, across the database by composing one T-SQL script and running it in a
' single transaction. A caller fills BatchChangeInfo, sets ModifyType and calls Process, which
' runs Initialise to reset state, validate the request and, for traceability changes, discover
' batch-bearing tables from the system catalog. Per-table builders then append statements to
' _sbUpdateScript and gather record locks; the locks are checked, the script runs, and the change
' is reported and logged. Clause builders read the shared _sfldname* column names, which each
' builder sets for its table first.
Option Explicit On
Imports System.Collections.Generic
Imports CentralHandlerLibrary
Imports DBConnector
Imports MfgDate = System.Nullable(Of Date)
Imports UseByDate = System.Nullable(Of Date)
Imports CompletionDate = System.Nullable(Of Date)
Imports BatchCardID = System.Nullable(Of Long)
Imports SingleCompletionID = System.Nullable(Of Long)

''' <summary>
''' Holds the state of one modification run. Initialise clears the table list, lock list, ignore
''' list and script at the start of every Process call, while the _sfldname* names are overwritten
''' by each builder and the affected-shift list is cleared in BuildAffectedShifts, so an instance
''' can be given another request and processed again.
''' </summary>
Public Class clsModifyTraceabilityFunction

    ''' <summary>
    ''' Selects the branch taken by both Initialise and Process. Undefined, or any value not listed,
    ''' makes both return False before any SQL is built or run, so a caller must set ModifyType
    ''' before calling Process.
    ''' </summary>
    Public Enum enumModifyType
        Undefined = 0
        BatchTraceability = 1
        BatchCardCompletions = 10
    End Enum


    ''' <summary>
    ''' One set of batch identity values. BatchChangeInfo holds two: the values rows carry now, used
    ''' to find them, and the values to write. The UseNull flags matter for the search set: they
    ''' make the clause builders and the stocktake and order checks demand IS NULL for a date
    ''' instead of leaving it out.
    ''' </summary>
    Public Class clsSerialInfo
        Implements IEquatable(Of clsSerialInfo)
        Implements ICloneable

#Region " Class global variables "

        ''' <summary>
        ''' Starts as String.Empty; CheckTraceability, the clause builders and the log text read
        ''' .Length or .ToString on it, so it should not be set to Nothing.
        ''' </summary>
        Public SerialBatch As String                                    ' Name of Serial Number
        Public UseByDate As UseByDate                   ' Use By Date
        Public MfgDate As MfgDate
        ''' <summary>
        ''' Each flag is tested before the matching value wherever they are read, so a set flag wins
        ''' over a value: UseNullUseByDate and UseNullMfgDate turn the date condition into IS NULL,
        ''' and UseNullSerialBatch writes the serial equality even when SerialBatch is empty. Equals
        ''' ignores all three flags.
        ''' </summary>
        Public UseNullUseByDate As Boolean
        Public UseNullMfgDate As Boolean
        Public UseNullSerialBatch As Boolean

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Instantiates the class
        ''' </summary>
        Public Sub New()

            SerialBatch = String.Empty
            UseNullUseByDate = False
            UseNullMfgDate = False
            UseNullSerialBatch = False
        End Sub

#End Region

#Region " Procedures and Functions "

        ''' <summary>
        ''' Two sets are equal when the serial batches match under VB's = operator and each date
        ''' pair is either both missing or both present with the same value, time included. The
        ''' UseNull flags take no part. A Nothing argument gives False.
        ''' CheckInputBatchTraceabilityDetails uses this to reject a request whose new values match
        ''' the old ones.
        ''' </summary>
        Public Overloads Function Equals(other As clsSerialInfo) As Boolean Implements IEquatable(Of clsSerialInfo).Equals
            Dim bReturn As Boolean = False
            Try
                If other Is Nothing Then Exit Try
                Dim bMfgDateSame As Boolean = False
                Dim bUseByDateSame As Boolean = False
                ' Three-way date test: both missing counts as the same, both present compares the
                ' full Date value, and one present with one missing counts as different. For
                ' example, an old Mfg date with a value against a new one without gives False even
                ' if the serials match.
                If Not Me.MfgDate.HasValue And Not other.MfgDate.HasValue Then
                    bMfgDateSame = True
                ElseIf Me.MfgDate.HasValue AndAlso other.MfgDate.HasValue Then
                    bMfgDateSame = (Me.MfgDate.Value = other.MfgDate.Value)
                Else
                    bMfgDateSame = False
                End If
                If Not Me.UseByDate.HasValue And Not other.UseByDate.HasValue Then
                    bUseByDateSame = True
                ElseIf Me.UseByDate.HasValue AndAlso other.UseByDate.HasValue Then
                    bUseByDateSame = (Me.UseByDate.Value = other.UseByDate.Value)
                Else
                    bUseByDateSame = False
                End If

                If (Me.SerialBatch = other.SerialBatch) _
                        AndAlso (bUseByDateSame = True) _
                        AndAlso (bMfgDateSame = True) Then
                    bReturn = True
                End If
            Catch ex As Exception
                ' do nothing
            End Try

            Return bReturn
        End Function

        ''' <summary>
        ''' Shallow copy via MemberwiseClone; every field here is a String, Boolean or Nullable(Of
        ''' Date), so changing a field on the copy leaves the original untouched.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return Me.MemberwiseClone
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Describes one group of batch-card completions. The current set (typCompletion) selects rows
    ''' through whichever of its IDs and date are set; the new set (typNewCompletion) supplies the
    ''' replacement date, shift and work centre. The Code, Desc and BatchCardNumber strings are used
    ''' only for messages, log text and lock reference codes.
    ''' </summary>
    Public Class clsCompletionInfo
        Implements IEquatable(Of clsCompletionInfo)
        Implements ICloneable

#Region " Class global variables "

        Public SingleCompletionID As SingleCompletionID
        Public CompletionDate As CompletionDate
        Public BatchCardID As BatchCardID
        Public WorkCentreID As Long
        Public ShiftID As Long
        Public WorkCentreCode As String
        Public WorkCentreDesc As String
        Public ShiftCode As String
        Public ShiftDesc As String
        Public BatchCardNumber As String

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Instantiates the class
        ''' </summary>
        Public Sub New()

        End Sub

#End Region

#Region " Procedures and Functions "

        ''' <summary>
        ''' Equal when work centre, shift and completion date match; BatchCardID and
        ''' SingleCompletionID are ignored. The date comparison uses the full value including time,
        ''' and because comparing Nullable values where either is missing yields Nothing, which an
        ''' If treats as False, two sets without a date are not equal. CheckInputCompletionDetails
        ''' uses this to reject a request that would change nothing.
        ''' </summary>
        Public Overloads Function Equals(other As clsCompletionInfo) As Boolean Implements IEquatable(Of clsCompletionInfo).Equals
            Dim bReturn As Boolean = False
            Try
                If other Is Nothing Then Exit Try

                If (Me.WorkCentreID = other.WorkCentreID) _
                        AndAlso (Me.ShiftID = other.ShiftID) _
                        AndAlso (Me.CompletionDate = other.CompletionDate) Then
                    bReturn = True
                End If
            Catch ex As Exception
                ' do nothing
            End Try

            Return bReturn
        End Function

        ''' <summary>
        ''' Shallow copy; all fields are value types, Nullable values or strings, so the copy is
        ''' independent of the original.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return Me.MemberwiseClone
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Describes one table that holds batch values. CollectAllBatchRelatedTables fills the column
    ''' names from the catalog, CollectTablesWithColumn fills only TableName and fldLikeColumn, and
    ''' ValidateBatchRelatedTables adds KeepTimeOnMfgDate and the Link* fields. An empty column name
    ''' means the table has no such column.
    ''' </summary>
    Public Class clsTableWithBatchDetails

#Region " Class global variables "

        Public TableName As String
        Public fldSerialBatch As String
        Public fldUseByDate As String
        Public fldMfgDate As String
        ''' <summary>
        ''' When True, the new manufacture date is applied by shifting the existing value by whole
        ''' days, keeping its time of day. For example, a value at 14:30 moved three days later
        ''' becomes DATEADD(d,3,value), still at 14:30.
        ''' </summary>
        Public KeepTimeOnMfgDate As Boolean = False
        ''' <summary>
        ''' Name of the table's own ProductID column, or empty. Builders filter on it when set and
        ''' otherwise fall back to the Link* join.
        ''' </summary>
        Public fldProductID As String
        ''' <summary>
        ''' Column name returned by the LIKE search in CollectTablesWithColumn;
        ''' BuildProdWHTableScript repoints this column from the old row ID to the new one.
        ''' </summary>
        Public fldLikeColumn As String
        ''' <summary>
        ''' Used when the table has no ProductID column: the product is reached by joining
        ''' LinkProductTable on its ID = &lt;linkProductJoinField&gt; of the batch table, then
        ''' filtering LinkProductField by the product.
        ''' </summary>
        Public LinkProductTable As String
        Public LinkProductField As String
        Public linkProductJoinField As String

#End Region

    End Class

    ''' <summary>
    ''' The request a caller fills before Process. The serial pair drives traceability changes and
    ''' the completion pair drives completion changes; the four sub-objects are created with the
    ''' instance so callers can set their fields directly.
    ''' </summary>
    Public Class clsBatchChangeInfo

#Region " Class global variables "

        ''' <summary>
        ''' Tells CheckTraceability which values are mandatory and AnyRecordsInAssignedCustomerOrder
        ''' whether the product is serialised. If it is Nothing, CheckTraceability returns False and
        ''' so a BatchTraceability request fails in Initialise.
        ''' </summary>
        Public Traceability As cls_ProductTraceability
        ''' <summary>
        ''' Filter applied to every update and lock query; Initialise rejects a request where it is
        ''' 0.
        ''' </summary>
        Public ProductID As Long
        Public ProductCode As String
        Public ProductDesc As String

        ''' <summary>
        ''' Values the affected rows carry now; the current-trace clause is built from these.
        ''' </summary>
        Public typSerial As New clsSerialInfo
        ''' <summary>
        ''' Values to write; the new-trace clause and the SET lists are built from these.
        ''' </summary>
        Public typNewSerial As New clsSerialInfo

        ''' <summary>
        ''' Criteria for the completion rows to move; see GetSQL_CurrentFMLCompletionsClause.
        ''' </summary>
        Public typCompletion As New clsCompletionInfo
        Public typNewCompletion As New clsCompletionInfo

#End Region

    End Class


#Region " Class global variables "

    Dim _eModifyType As enumModifyType
    Dim _mtypBatchChangeInfo As clsBatchChangeInfo
    ''' <summary>
    ''' Column names the clause builders splice into SQL. They start with these defaults, but each
    ''' per-table builder and CollectAllTransactionTypes overwrite them before building clauses and
    ''' nothing restores them, so a clause built without setting them first uses the names of the
    ''' last table handled.
    ''' </summary>
    Dim _sfldnameSerialBatch As String = "SerialBatch"
    Dim _sfldnameUseByDate As String = "UseByDate"
    Dim _sfldnameMfgDate As String = "MfgDate"
    ''' <summary>
    ''' The single script run by RunCompiledScripts. Initialise empties it and writes the variable
    ''' declarations first; each table builder then appends its statements, so the order of
    ''' _glTablesWithBatchDetails is the order of execution.
    ''' </summary>
    Dim _sbUpdateScript As New System.Text.StringBuilder
    ''' <summary>
    ''' Locks collected while the script is built, checked by CheckAnyRecordLocks. Duplicates are
    ''' skipped with List.Contains, so which entries count as duplicates depends on how
    ''' cls_RecordLock defines equality.
    ''' </summary>
    Dim _glLocksToCheck As New List(Of cls_RecordLock)
    Dim _glTablesWithBatchDetails As New List(Of clsTableWithBatchDetails)
    ''' <summary>
    ''' Table names excluded from both catalog queries; filled in Initialise and written into a NOT
    ''' IN list.
    ''' </summary>
    Dim _glTablesToIgnore As New List(Of String)
    ''' <summary>
    ''' Work centre and shift pairs whose time cards are reconciled after a completion change; built
    ''' by BuildAffectedShifts before the update runs.
    ''' </summary>
    Dim _glAffectedShifts As New List(Of clsBatchCardCompletion.WCShift)

    ' connection holder
    Dim _typConnection As clsConnectionVars

#End Region

#Region " Constructors "

	''' <summary>
	''' Instantiates the class
	''' </summary>
	Public Sub New(ByVal typConnection As clsConnectionVars)

        ' Creates an empty request so BatchChangeInfo can be filled without the caller creating
        ' one.
        Try
            _mtypBatchChangeInfo = New clsBatchChangeInfo
            _typConnection = typConnection
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Type of action requested
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ModifyType() As enumModifyType
		Get
			Return _eModifyType
		End Get
		Set(ByVal Value As enumModifyType)
			_eModifyType = Value
		End Set
    End Property

    ''' <summary>
    ''' Returns the live request object, so callers normally change its fields rather than replace
    ''' it; whatever object is held here is read by everything from Initialise on.
    ''' </summary>
    Public Property BatchChangeInfo() As clsBatchChangeInfo
        Get
            Return _mtypBatchChangeInfo
        End Get
        Set(value As clsBatchChangeInfo)
            _mtypBatchChangeInfo = value
        End Set
    End Property

#End Region

#Region " Procedures and Functions "

    ''' <summary>
    ''' Modifies the batch details in every place where references used to be made to the old batch, in their prior version.
    ''' </summary>
    ''' <returns>Boolean indicating success - or failure - of the update on the Database.</returns>
    ''' <remarks></remarks>
    Public Function Process() As Boolean
        ' Returns True only when validation, the user's confirmation and the selected branch all
        ' succeed. A declined prompt or a failure before the script runs returns False with
        ' nothing written; a completion change whose time-card reconciliation fails returns False
        ' after its script has committed.
        Dim bReturn As Boolean = False

        Try
            ' Must run first: it clears the previous run's lists and script, seeds the script with
            ' the declarations, validates the request and, for traceability changes, loads and
            ' checks the table list that ProcessBatchTraceability walks.
            If Not Initialise() Then Exit Try

            Select Case ModifyType
                Case enumModifyType.Undefined
                    Exit Try

                Case enumModifyType.BatchTraceability
                    Dim eResult As MsgBoxResult
                    ' With messages suppressed the confirmation counts as Yes, so unattended
                    ' callers proceed; the completion branch below asks through MLMsg_Handler
                    ' without this check.
                    If _typConnection.chlHandler.SuppressMessages Then
                        eResult = MsgBoxResult.Yes
                    Else
                        ' The prompt text takes two placeholders: the old and the new batch
                        ' description, as formatted by GetLogEntryForSingleBatch.
                        eResult = _typConnection.chlHandler.MLMsg_Handler("clsModifyTraceabilityFunction_2", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2,
                                                  New String() {Me.GetLogEntryForSingleBatch(BatchChangeInfo.typSerial), Me.GetLogEntryForSingleBatch(BatchChangeInfo.typNewSerial)})
                    End If

                    ' Any answer other than Yes leaves Process returning False before any script
                    ' is built.
                    If eResult <> MsgBoxResult.Yes Then Exit Try

                    If Not Me.ProcessBatchTraceability Then Exit Try

                Case enumModifyType.BatchCardCompletions
                    ' The prompt shows the current completion details, with the Single prefix and
                    ' batch card where set, and the new details.
                    Dim eResult As MsgBoxResult = _typConnection.chlHandler.MLMsg_Handler("clsModifyTraceabilityFunction_1", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2,
                                                  New String() {Me.GetLogEntryForSingleCompletion(BatchChangeInfo.typCompletion, True), Me.GetLogEntryForSingleCompletion(BatchChangeInfo.typNewCompletion, False)})
                    If eResult <> MsgBoxResult.Yes Then Exit Try

                    If Not Me.ProcessFMLCompletions= True Then Exit Try

                Case Else
                    Exit Try

            End Select

            ' Reached only when the selected branch finished without leaving the Try early.
            bReturn = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Declares the cursor and quantity variables used by BuildProdWHTableScript once, at the top
    ''' of the script. T-SQL does not allow a variable to be declared twice in one batch, and the
    ''' WMS_ProdWHBatch and WMS_ProdWHBatchBin cursor blocks reuse the same names, so the
    ''' declarations cannot sit inside those blocks.
    ''' </summary>
    Private Function GetSQL_GlobalDeclarations() As String
        Dim sSQL As String = String.Empty

        Try

            sSQL = " DECLARE @Old_ProdWHBatchBinID BIGINT " & vbCrLf
            sSQL &= " DECLARE @Old_SerialBatchID BIGINT " & vbCrLf
            sSQL &= " DECLARE @SerialBatchID BIGINT " & vbCrLf
            sSQL &= " DECLARE @ProdWHBatchBinID BIGINT " & vbCrLf
            sSQL &= " DECLARE @ReservedQty DECIMAL(18,6) " & vbCrLf
            sSQL &= " DECLARE @SOHQty DECIMAL(18,6) " & vbCrLf
            sSQL &= " DECLARE @CommittedQty DECIMAL(18,6) " & vbCrLf
            sSQL &= " DECLARE @OnOrderQty DECIMAL(18,6) " & vbCrLf
            sSQL &= " DECLARE @InTransitQty DECIMAL(18,6) " & vbCrLf
            sSQL &= " DECLARE @WIPQty DECIMAL(18,6) " & vbCrLf
            ' Zero starting values; each FETCH overwrites the ID pair and the SELECT before a
            ' merge overwrites the quantities used by that merge.
            sSQL &= " SET @Old_ProdWHBatchBinID = 0 " & vbCrLf
            sSQL &= " SET @Old_SerialBatchID = 0 " & vbCrLf
            sSQL &= " SET @SerialBatchID = 0 " & vbCrLf
            sSQL &= " SET @ProdWHBatchBinID = 0 " & vbCrLf
            sSQL &= " SET @SOHQty = 0 " & vbCrLf
            sSQL &= " SET @CommittedQty = 0 " & vbCrLf
            sSQL &= " SET @OnOrderQty = 0 " & vbCrLf
            sSQL &= " SET @InTransitQty = 0 " & vbCrLf
            sSQL &= " SET @WIPQty = 0 " & vbCrLf
            sSQL &= " SET @ReservedQty = 0 " & vbCrLf

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Lists every table and column pair whose column name matches the LIKE pattern, minus ignored
    ''' tables. For example, '%ProdWHBatchBin%' returns one row per referencing column, and
    ''' CollectTablesWithColumn turns each into a table entry with fldLikeColumn set.
    ''' </summary>
    Private Function GetSQL_TablesWithLikeColumn(ByVal sColumnLike As String) As String
        Dim sSQL As String = String.Empty

        Try

            sSQL &= " SELECT "
            sSQL &= " t.name AS table_name,"
            sSQL &= " c.name  "
            sSQL &= " FROM sys.tables AS t"
            sSQL &= " INNER JOIN sys.columns c ON t.OBJECT_ID = c.OBJECT_ID"
            sSQL &= " WHERE c.name "
            sSQL &= " " & vbTab & "LIKE " & _typConnection.dbcConnector.Str2SQL(sColumnLike)
            If _glTablesToIgnore.Count > 0 Then
                ' Joins the ignore names with ',' so that wrapping the result in quotes gives a
                ' list: A and B become 'A','B'. The names come from Initialise and are inserted as
                ' they are.
                Dim sIgnoreList As String = String.Join("','", _glTablesToIgnore.ToArray)
                sSQL &= " " & vbTab & "AND t.name NOT IN (" & "'" & sIgnoreList & "') " & vbCrLf
            End If
            sSQL &= " ORDER BY table_name "

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Finds each table column matching %Serial%Batch% (SerialBatchID excluded) and, from the same
    ''' table, left-joins the names of a use-by column, a manufacture or completion date column and
    ''' a ProductID column, each found by name pattern. A table without one of these gets NULL in
    ''' that column of the result.
    ''' </summary>
    Private Function GetSQL_TablesWithBatchDetails() As String
        Dim sSQL As String = String.Empty

        Try
            sSQL &= " SELECT " & vbCrLf
            sSQL &= " t.name AS table_name," & vbCrLf
            sSQL &= " c.name  AS SerialBatchColumnName" & vbCrLf
            sSQL &= " ,USEBY.column_name AS UseByDateColumnName" & vbCrLf
            sSQL &= " ,MFG.column_name  AS MfgDateColumnName" & vbCrLf
            sSQL &= " ,PROD.column_name  AS ProductIDColumnName" & vbCrLf
            sSQL &= " FROM sys.tables AS t" & vbCrLf
            sSQL &= " INNER JOIN sys.columns c ON t.OBJECT_ID = c.OBJECT_ID" & vbCrLf
            sSQL &= " LEFT JOIN" & vbCrLf
            sSQL &= " (" & vbCrLf
            sSQL &= " " & vbTab & "SELECT t.name AS table_name," & vbCrLf
            sSQL &= " " & vbTab & "c.name AS column_name" & vbCrLf
            sSQL &= " " & vbTab & "FROM sys.tables AS t" & vbCrLf
            sSQL &= " " & vbTab & "INNER JOIN sys.columns c ON t.OBJECT_ID = c.OBJECT_ID" & vbCrLf
            sSQL &= " " & vbTab & "WHERE c.name " & vbCrLf
            sSQL &= " " & vbTab & vbTab & "LIKE '%Use%By%'" & vbCrLf
            sSQL &= " ) USEBY ON USEBY.table_name = t.name " & vbCrLf
            sSQL &= " LEFT JOIN" & vbCrLf
            sSQL &= " (" & vbCrLf
            sSQL &= " " & vbTab & "SELECT t.name AS table_name," & vbCrLf
            sSQL &= " " & vbTab & "c.name AS column_name" & vbCrLf
            sSQL &= " " & vbTab & "FROM sys.tables AS t" & vbCrLf
            sSQL &= " " & vbTab & "INNER JOIN sys.columns c ON t.OBJECT_ID = c.OBJECT_ID" & vbCrLf
            ' The manufacture date may be named like Mfg…Date, Complet…Date or Manu…Date;
            ' whichever exists becomes the table's fldMfgDate.
            sSQL &= " " & vbTab & "WHERE c.name LIKE '%Mfg%Date%' " & vbCrLf
            sSQL &= " " & vbTab & vbTab & "OR c.name LIKE '%Complet%Date%' " & vbCrLf
            sSQL &= " " & vbTab & vbTab & "OR c.name LIKE '%Manu%Date%' " & vbCrLf
            sSQL &= " ) MFG ON MFG.table_name = t.name " & vbCrLf
            sSQL &= " LEFT JOIN" & vbCrLf
            sSQL &= " (" & vbCrLf
            sSQL &= " " & vbTab & "SELECT t.name AS table_name," & vbCrLf
            sSQL &= " " & vbTab & "c.name AS column_name" & vbCrLf
            sSQL &= " " & vbTab & "FROM sys.tables AS t" & vbCrLf
            sSQL &= " " & vbTab & "INNER JOIN sys.columns c ON t.OBJECT_ID = c.OBJECT_ID" & vbCrLf
            sSQL &= " " & vbTab & "WHERE c.name " & vbCrLf
            ' LIKE without wildcards matches only a column named exactly ProductID.
            sSQL &= " " & vbTab & vbTab & "LIKE 'ProductID'" & vbCrLf
            sSQL &= " ) PROD ON PROD.table_name = t.name " & vbCrLf
            sSQL &= " WHERE c.name " & vbCrLf
            ' SerialBatchID is left out because it holds a row ID rather than batch text; ID
            ' references are repointed by BuildProdWHTableScript instead.
            sSQL &= " " & vbTab & "LIKE '%Serial%Batch%' AND c.name <> 'SerialBatchID'" & vbCrLf
            If _glTablesToIgnore.Count > 0 Then
                Dim sIgnoreList As String = String.Join("','", _glTablesToIgnore.ToArray)
                sSQL &= " " & vbTab & "AND t.name NOT IN (" & "'" & sIgnoreList & "') " & vbCrLf
            End If
            sSQL &= " ORDER BY table_name " & vbCrLf

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a parenthesised AND of conditions from typCompletion, adding each only when set: same
    ''' calendar day for the date, ShiftID and WorkCentreID when above 0, BatchCardID and the row ID
    ''' when they have values. Example: date set, ShiftID 3, WorkCentreID 0, BatchCardID 42 gives (
    ''' DATEDIFF(d,CompletionDate, &lt;date&gt;)=0 AND ShiftID = 3 AND BatchCardID = 42 ). Columns
    ''' are unprefixed, so the surrounding query must expose them unambiguously.
    ''' </summary>
    Private Function GetSQL_CurrentFMLCompletionsClause() As String
        Dim sClause As String = String.Empty

        Try

            ' Counts conditions already written so AND goes only between them; every clause
            ' builder below uses the same counter pattern.
            Dim iIteration As Integer = 0
            With _mtypBatchChangeInfo.typCompletion
                sClause &= " ( "

                If .CompletionDate.HasValue Then
                    If iIteration > 0 Then sClause &= " AND "
                    ' A day difference of 0 matches any time on the same calendar day, so stored
                    ' times do not stop a match.
                    sClause &= " DATEDIFF(d,CompletionDate, " & _typConnection.dbcConnector.Date2SQL(.CompletionDate.Value) & ")=0 " & vbCrLf
                    iIteration += 1
                End If
                If .ShiftID > 0 Then
                    If iIteration > 0 Then sClause &= " AND "
                    sClause &= " ShiftID = " & .ShiftID.ToString & vbCrLf
                    iIteration += 1
                End If
                If .WorkCentreID > 0 Then
                    If iIteration > 0 Then sClause &= " AND "
                    sClause &= " WorkCentreID = " & .WorkCentreID.ToString & vbCrLf
                    iIteration += 1
                End If
                If .BatchCardID.HasValue Then
                    If iIteration > 0 Then sClause &= " AND "
                    sClause &= " BatchCardID = " & .BatchCardID.ToString & vbCrLf
                    iIteration += 1
                End If
                If .SingleCompletionID.HasValue Then
                    If iIteration > 0 Then sClause &= " AND "
                    ' SingleCompletionID narrows the match to one completion row by its ID.
                    sClause &= " ID = " & .SingleCompletionID.ToString & vbCrLf
                    iIteration += 1
                End If

                sClause &= " ) "
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sClause
    End Function

    ''' <summary>
    ''' Matches rows that already carry the new values; BuildProdWHTableScript uses it as the join
    ''' that finds an existing target row. Unlike the current-trace clause it never writes IS NULL:
    ''' a missing new date adds no condition, while the serial equality is always written, even for
    ''' an empty serial. bOmitMfgDate leaves the manufacture date out.
    ''' </summary>
    Private Function GetSQL_NewTraceClause(ByVal sTablePrefix As String, ByVal bOmitMfgDate As Boolean) As String
        Dim sClause As String = String.Empty

        Try

            Dim iIteration As Integer = 0
            With _mtypBatchChangeInfo.typNewSerial
                sClause &= " ( "

                If .UseByDate.HasValue Then
                    If iIteration > 0 Then sClause &= " AND "
                    ' The prefix is glued onto the column name, so NewEntry. gives
                    ' DATEDIFF(d,NewEntry.UseByDate, <date>)=0.
                    sClause &= " DATEDIFF(d," & sTablePrefix & _sfldnameUseByDate & ", " & _typConnection.dbcConnector.Date2SQL(.UseByDate.Value) & ")=0 " & vbCrLf
                    iIteration += 1
                End If
                If Not bOmitMfgDate Then
                    If .MfgDate.HasValue Then
                        If iIteration > 0 Then sClause &= " AND "
                        sClause &= " DATEDIFF(d," & sTablePrefix & _sfldnameMfgDate & ", " & _typConnection.dbcConnector.Date2SQL(.MfgDate.Value) & ")=0 " & vbCrLf
                        iIteration += 1
                    End If
                End If

                If iIteration > 0 Then sClause &= " AND "
                sClause &= sTablePrefix & _sfldnameSerialBatch & " = " & _typConnection.dbcConnector.Str2SQL(.SerialBatch) & vbCrLf

                sClause &= " ) "
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sClause
    End Function

    ''' <summary>
    ''' Matches rows that carry the current values. A null flag writes IS NULL; a date with a value
    ''' writes a same-day DATEDIFF test; a date with neither adds nothing; the serial equality
    ''' appears when the flag is set or the serial is non-empty. Example: UseNullUseByDate True,
    ''' MfgDate set, serial B7 gives ( UseByDate IS NULL AND DATEDIFF(d,MfgDate, &lt;date&gt;)=0 AND
    ''' SerialBatch = &lt;Str2SQL of B7&gt; ), with the column names taken from the _sfldname*
    ''' fields.
    ''' </summary>
    Private Function GetSQL_CurrentTraceClause(ByVal sTablePrefix As String, ByVal bPrependANDIfNotEmpty As Boolean) As String
        Dim sClause As String = String.Empty

        Try

            Dim iIteration As Integer = 0
            With _mtypBatchChangeInfo.typSerial
                sClause &= " ( "

                If .UseNullUseByDate Then
                    If iIteration > 0 Then sClause &= " AND "
                    sClause &= "" & sTablePrefix & _sfldnameUseByDate & " IS NULL " & vbCrLf
                    iIteration += 1
                ElseIf .UseByDate.HasValue Then
                    If iIteration > 0 Then sClause &= " AND "
                    sClause &= " DATEDIFF(d," & sTablePrefix & _sfldnameUseByDate & ", " & _typConnection.dbcConnector.Date2SQL(.UseByDate.Value) & ")=0 " & vbCrLf
                    iIteration += 1
                End If
                If .UseNullMfgDate Then
                    If iIteration > 0 Then sClause &= " AND "
                    sClause &= "" & sTablePrefix & _sfldnameMfgDate & " IS NULL " & vbCrLf
                    iIteration += 1
                ElseIf .MfgDate.HasValue Then
                    If iIteration > 0 Then sClause &= " AND "
                    sClause &= " DATEDIFF(d," & sTablePrefix & _sfldnameMfgDate & ", " & _typConnection.dbcConnector.Date2SQL(.MfgDate.Value) & ")=0 " & vbCrLf
                    iIteration += 1
                End If

                If .UseNullSerialBatch Then
                    If iIteration > 0 Then sClause &= " AND "
                    sClause &= sTablePrefix & _sfldnameSerialBatch & " = " & _typConnection.dbcConnector.Str2SQL(.SerialBatch) & vbCrLf
                    iIteration += 1
                ElseIf .SerialBatch.Length > 0 Then
                    If iIteration > 0 Then sClause &= " AND "
                    sClause &= sTablePrefix & _sfldnameSerialBatch & " = " & _typConnection.dbcConnector.Str2SQL(.SerialBatch) & vbCrLf
                    iIteration += 1
                End If

                sClause &= " ) "

                ' No condition written means an empty string rather than empty parentheses;
                ' otherwise bPrependANDIfNotEmpty adds a leading AND so the result can follow an
                ' existing condition, as in CollectAllTransactionTypes and
                ' BuildFMLCompletionsScript.
                If iIteration = 0 Then
                    sClause = String.Empty
                ElseIf bPrependANDIfNotEmpty Then
                    sClause = " AND " & sClause
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sClause
    End Function

    ''' <summary>
    ''' Builds the SET list that moves completions: the date column named by _sfldnameMfgDate
    ''' (CompletionDate when called from ProcessFMLCompletions), then ShiftID and WorkCentreID, each
    ''' only when set or above 0. Within Process all three are present, because
    ''' CheckNewCompletionValues requires them.
    ''' </summary>
    Private Function GetSQL_NewFMLCompletionsUpdate(ByVal bKeepTimeOnMfgDate As Boolean) As String
        Dim sClause As String = String.Empty

        Try

            Dim iIteration As Integer = 0
            With _mtypBatchChangeInfo.typNewCompletion
                If .CompletionDate.HasValue Then
                    If iIteration > 0 Then sClause &= ", "
                    If bKeepTimeOnMfgDate Then
                        ' Keeps the stored time: the column is shifted by the whole-day difference
                        ' to the new date. A completion at 06:15 moved to the previous day gives
                        ' DATEDIFF = -1, and DATEADD(d,-1,...) keeps 06:15.
                        sClause &= _sfldnameMfgDate & " = DATEADD(d,DATEDIFF(d," & _sfldnameMfgDate & "," & _typConnection.dbcConnector.Date2SQL(.CompletionDate.Value) & ")," & _sfldnameMfgDate & ")" & vbCrLf
                    Else
                        sClause &= _sfldnameMfgDate & " = " & _typConnection.dbcConnector.Date2SQL(.CompletionDate.Value) & vbCrLf
                    End If
                    iIteration += 1
                End If

                If .ShiftID > 0 Then
                    If iIteration > 0 Then sClause &= ", "
                    sClause &= "ShiftID = " & .ShiftID.ToString & vbCrLf
                    iIteration += 1
                End If
                If .WorkCentreID > 0 Then
                    If iIteration > 0 Then sClause &= ", "
                    sClause &= "WorkCentreID = " & .WorkCentreID.ToString & vbCrLf
                    iIteration += 1
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sClause
    End Function

    ''' <summary>
    ''' Builds the SET list that writes the new trace values with the given column prefix. A new
    ''' date without a value leaves that column unchanged rather than setting NULL, while the serial
    ''' batch is always assigned, empty or not. Every caller in this class passes False for
    ''' bOmitMfgDate.
    ''' </summary>
    Private Function GetSQL_NewTraceUpdate(ByVal sTablePrefix As String, ByVal bOmitMfgDate As Boolean, ByVal bKeepTimeOnMfgDate As Boolean) As String
        Dim sClause As String = String.Empty

        Try

            Dim iIteration As Integer = 0
            With _mtypBatchChangeInfo.typNewSerial
                If .UseByDate.HasValue Then
                    If iIteration > 0 Then sClause &= ", "
                    sClause &= sTablePrefix & _sfldnameUseByDate & " = " & _typConnection.dbcConnector.Date2SQL(.UseByDate.Value) & vbCrLf
                    iIteration += 1
                End If
                If Not bOmitMfgDate And .MfgDate.HasValue Then
                    If iIteration > 0 Then sClause &= ", "
                    If bKeepTimeOnMfgDate Then
                        ' With KeepTimeOnMfgDate the date is shifted by whole days so the existing
                        ' time of day survives; otherwise the column is overwritten with the new
                        ' value as Date2SQL renders it.
                        sClause &= sTablePrefix & _sfldnameMfgDate & " = DATEADD(d,DATEDIFF(d," & sTablePrefix & _sfldnameMfgDate & "," & _typConnection.dbcConnector.Date2SQL(.MfgDate.Value) & ")," & sTablePrefix & _sfldnameMfgDate & ")" & vbCrLf
                    Else
                        sClause &= sTablePrefix & _sfldnameMfgDate & " = " & _typConnection.dbcConnector.Date2SQL(.MfgDate.Value) & vbCrLf
                    End If
                    iIteration += 1
                End If

                If iIteration > 0 Then sClause &= ", "
                sClause &= sTablePrefix & _sfldnameSerialBatch & " = " & _typConnection.dbcConnector.Str2SQL(.SerialBatch) & vbCrLf
                iIteration += 1
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sClause
    End Function

    ''' <summary>
    ''' Runs the pattern search and returns one entry per matching column, with TableName and
    ''' fldLikeColumn set. A query error is reported and an empty list returned, the same result as
    ''' finding nothing.
    ''' </summary>
    Private Function CollectTablesWithColumn(ByVal sLikeColumn As String) As List(Of clsTableWithBatchDetails)
        Dim lstReturn As New List(Of clsTableWithBatchDetails)

        Try

            Dim sSQL As String = GetSQL_TablesWithLikeColumn(sLikeColumn)
            Dim dsState As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsState)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try

                Case TrueFalseErrorType.False
                    For Each dvRowView As DataRowView In dsState.Tables(0).DefaultView
                        Dim typTableInfo As New clsTableWithBatchDetails

                        With typTableInfo
                            ' The query aliases the column as table_name; DataTable column lookup
                            ' falls back to a case-insensitive match, so Table_Name finds it.
                            .TableName = CType(dvRowView("Table_Name"), String)
                            .fldLikeColumn = dvRowView("name").ToString
                        End With

                        lstReturn.Add(typTableInfo)
                    Next

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstReturn
    End Function

    ''' <summary>
    ''' Turns the catalog query rows into table entries. A NULL column name, where a table has no
    ''' such column, becomes an empty string through ToString on DBNull, which the builders test
    ''' with &lt;&gt; "". A query error is reported and an empty list returned.
    ''' </summary>
    Private Function CollectAllBatchRelatedTables() As List(Of clsTableWithBatchDetails)
        Dim lstReturn As New List(Of clsTableWithBatchDetails)

        Try

            Dim sSQL As String = GetSQL_TablesWithBatchDetails()
            Dim dsState As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsState)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try

                Case TrueFalseErrorType.False
                    For Each dvRowView As DataRowView In dsState.Tables(0).DefaultView
                        ' The product table itself is skipped; comparing in lower case makes any
                        ' casing of its name match.
                        If dvRowView("Table_Name").ToString.ToLower = "product" Then Continue For
                        Dim typTableInfo As New clsTableWithBatchDetails

                        With typTableInfo
                            .TableName = CType(dvRowView("Table_Name"), String)
                            .fldSerialBatch = dvRowView("SerialBatchColumnName").ToString
                            .fldUseByDate = dvRowView("UseByDateColumnName").ToString
                            .fldMfgDate = dvRowView("MfgDateColumnName").ToString
                            .fldProductID = dvRowView("ProductIDColumnName").ToString
                        End With

                        lstReturn.Add(typTableInfo)
                    Next

            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstReturn
    End Function

    ''' <summary>
    ''' Collects the distinct stock transaction types that have rows for this product with the
    ''' current batch values, so ProcessBatchTraceability can refuse types it does not recognise
    ''' before any script is built.
    ''' </summary>
    Private Function CollectAllTransactionTypes() As List(Of StockTransType)
        Dim lstReturn As New List(Of StockTransType)

        Try

            Dim sSQL As String = ""
            Dim ds As DataSet
            Dim thisSTran As New cls_WMS_StockTransaction
            Dim sWhere As String = ""

            lstReturn.Clear()

            ' Get the data for the Serial holders that match
            _sfldnameSerialBatch = "Serial_Batch"
            ' The stock transaction table names its serial column Serial_Batch, so the shared
            ' names are set before building the clause; they stay set after this method returns.
            _sfldnameUseByDate = "UseByDate"
            _sfldnameMfgDate = "MfgDate"
            sWhere = " WHERE " & vbCrLf
            sWhere &= " ProductID = " & _mtypBatchChangeInfo.ProductID.ToString & vbCrLf
            ' With bPrependANDIfNotEmpty True the clause either adds AND ( ... ) after the product
            ' test or adds nothing.
            sWhere &= GetSQL_CurrentTraceClause("", True)
            sSQL = clsStockTransaction.GetSQL_WMS_StockTransaction(_typConnection, sWhere)
            ds = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try

                Case TrueFalseErrorType.False
                    For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        thisSTran = clsStockTransaction.Populate_WMS_StockTransaction(ds, _typConnection, i)

                        ' Adds each type once, so a type found on many rows appears once in the
                        ' result.
                        If Not lstReturn.Contains(thisSTran.TransactionType) Then
                            lstReturn.Add(thisSTran.TransactionType)
                        End If
                    Next
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstReturn
    End Function

    ''' <summary>
    ''' Builds the multi-line text written to the log after a completion change: product code and
    ''' description, then a From line and a To line.
    ''' </summary>
    Private Function GetModifiedCompletionLogEntry() As String
        Dim sReturn As String = String.Empty

        Try

            sReturn = "Changed batch completion details for Product " & _mtypBatchChangeInfo.ProductCode & " " & _mtypBatchChangeInfo.ProductDesc & vbCrLf
            sReturn &= "From: "
            sReturn &= GetLogEntryForSingleCompletion(_mtypBatchChangeInfo.typCompletion, True) & vbCrLf
            sReturn &= "To: "
            sReturn &= GetLogEntryForSingleCompletion(_mtypBatchChangeInfo.typNewCompletion, False) & vbCrLf

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Log text for a traceability change, in the same From/To layout, built from the two serial
    ''' sets.
    ''' </summary>
    Private Function GetModifiedBatchLogEntry() As String
        Dim sReturn As String = String.Empty

        Try

            sReturn = "Changed batch details for Product " & _mtypBatchChangeInfo.ProductCode & " " & _mtypBatchChangeInfo.ProductDesc & vbCrLf
            sReturn &= "From: "
            sReturn &= GetLogEntryForSingleBatch(_mtypBatchChangeInfo.typSerial) & vbCrLf
            sReturn &= "To: "
            sReturn &= GetLogEntryForSingleBatch(_mtypBatchChangeInfo.typNewSerial) & vbCrLf

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Formats one completion set for prompts and logs as Completion date - 'dd/MM/yyyy', Work
    ''' Centre - code, Shift - code. For the current set, a SingleCompletionID above 0 adds a Single
    ''' prefix and a BatchCardID adds the batch card number. CompletionDate must have a value;
    ''' otherwise .Value throws, the handler reports it and the text built so far is returned.
    ''' </summary>
    Private Function GetLogEntryForSingleCompletion(ByVal typSerial As clsCompletionInfo, ByVal bIsCurrentDetails As Boolean) As String
        Dim sReturn As String = String.Empty

        Try

            With typSerial
                If bIsCurrentDetails AndAlso .SingleCompletionID.HasValue Then
                    If .SingleCompletionID > 0 Then
                        sReturn &= "Single "
                    End If
                End If
                sReturn &= "Completion date - '" & .CompletionDate.Value.ToString("dd/MM/yyyy") & "'"
                sReturn &= ", Work Centre - " & .WorkCentreCode
                sReturn &= ", Shift - " & .ShiftCode
                If bIsCurrentDetails And .BatchCardID.HasValue Then
                    sReturn &= ", Batch Card - " & .BatchCardNumber
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Formats one serial set as Serial batch - 'X', then the Use By and Mfg dates as dd/MM/yyyy,
    ''' or NULL when the flag is set; a date with neither a flag nor a value is left out.
    ''' </summary>
    Private Function GetLogEntryForSingleBatch(ByVal typSerial As clsSerialInfo) As String
        Dim sReturn As String = String.Empty

        Try

            With typSerial
                sReturn &= "Serial batch - '" & .SerialBatch.ToString & "'"
                If .UseNullUseByDate Then
                    sReturn &= ", Use By Date - NULL "
                ElseIf .UseByDate.HasValue Then
                    sReturn &= ", Use By Date - '" & .UseByDate.Value.ToString("dd/MM/yyyy") & "'"
                End If
                If .UseNullMfgDate Then
                    sReturn &= ", Mfg Date - NULL"
                ElseIf .MfgDate.HasValue Then
                    sReturn &= ", Mfg Date - '" & .MfgDate.Value.ToString("dd/MM/yyyy") & "'"
                End If

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Checks that the product's required traceability values are present in the search set, the
    ''' new set, or both, as the two flags choose. Example: BatchSerialRequired and
    ''' UseByDateRequired True, checking the new set only, new serial L1 with no use-by date gives
    ''' False. Returns False when BatchChangeInfo or Traceability is Nothing.
    ''' </summary>
    Private Function CheckTraceability(ByVal bCheckSearchForTraceability As Boolean, ByVal bCheckNewTraceability As Boolean) As Boolean

        Dim bProceed As Boolean = False
        Try
            If _mtypBatchChangeInfo Is Nothing Then Exit Try
            With _mtypBatchChangeInfo
                If .Traceability Is Nothing Then Exit Try
                If .Traceability.BatchSerialRequired = True Then
                    If bCheckSearchForTraceability AndAlso .typSerial.SerialBatch.Length = 0 Then
                        Exit Try
                    End If
                    If bCheckNewTraceability AndAlso .typNewSerial.SerialBatch.Length = 0 Then
                        Exit Try
                    End If
                End If

                If .Traceability.UseByDateRequired = True Then
                    If bCheckSearchForTraceability AndAlso Not .typSerial.UseByDate.HasValue Then
                        Exit Try
                    End If
                    ' Is Nothing on a Nullable(Of Date) is the same test as the Not HasValue used
                    ' above.
                    If bCheckNewTraceability AndAlso .typNewSerial.UseByDate Is Nothing Then
                        Exit Try
                    End If
                End If

                If .Traceability.ManufactureDateRequired = True Then
                    If bCheckSearchForTraceability AndAlso .typSerial.MfgDate Is Nothing Then
                        Exit Try
                    End If
                    If bCheckNewTraceability AndAlso .typNewSerial.MfgDate Is Nothing Then
                        Exit Try
                    End If
                End If
            End With

            bProceed = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bProceed
    End Function

    ''' <summary>
    ''' Public check of the new values alone, the same test Initialise applies, so a caller can
    ''' validate before calling Process.
    ''' </summary>
    Function CheckNewTraceabilityValues() As Boolean
        Try
            Return CheckTraceability(False, True)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' The new completion set needs a non-zero shift and work centre and a date: each is written by
    ''' GetSQL_NewFMLCompletionsUpdate, and the date is also needed by BuildAffectedNewShifts and
    ''' the log text.
    ''' </summary>
    Function CheckNewCompletionValues() As Boolean
        Dim bReturn As Boolean = False

        Try
            If _mtypBatchChangeInfo Is Nothing Then Exit Try
            With _mtypBatchChangeInfo
                If .typNewCompletion.ShiftID = 0 Then Exit Try
                If .typNewCompletion.WorkCentreID = 0 Then Exit Try
                If Not .typNewCompletion.CompletionDate.HasValue Then Exit Try
            End With

            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Looks up a WMS_ProdWHBatchBin record for this product with exactly the new batch values and
    ''' non-zero stock, and returns True when the record handed back has SOHQty 0; since the WHERE
    ''' text excludes zero stock, that means no such row was picked up. Any exception gives False.
    ''' </summary>
    Public Function CheckExistingStockForSerialisedProduct() As Boolean
        Try
            Dim sSQL As String = ""

            sSQL = "WHERE ProductID = " & _mtypBatchChangeInfo.ProductID
            sSQL &= " AND Serial_Batch = " & _typConnection.dbcConnector.Str2SQL(_mtypBatchChangeInfo.typNewSerial.SerialBatch)
            ' Dates are compared with = here, time included, and a missing new date requires NULL,
            ' unlike the same-day DATEDIFF tests in the clause builders.
            If _mtypBatchChangeInfo.typNewSerial.UseByDate.HasValue Then
                sSQL &= " AND UseByDate = " & _typConnection.dbcConnector.Date2SQL(_mtypBatchChangeInfo.typNewSerial.UseByDate.Value)
            Else
                sSQL &= " AND UseByDate IS NULL "
            End If
            If _mtypBatchChangeInfo.typNewSerial.MfgDate.HasValue Then
                sSQL &= " AND MfgDate = " & _typConnection.dbcConnector.Date2SQL(_mtypBatchChangeInfo.typNewSerial.MfgDate.Value)
            Else
                sSQL &= " AND MfgDate IS NULL "
            End If
            sSQL &= " AND SOHQty <> 0 "

            Dim typPWHB As cls_WMS_ProdWHBatchBin
            typPWHB = clsProductWarehouseBatchBin.GetWMS_ProdWHBatchBin(sSQL, _typConnection)

            If typPWHB.SOHQty = 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks every collected lock and returns True only when none is held. All held locks are
    ''' gathered into one message so the user sees them together; a CheckLock error stops the loop
    ''' at once and returns False, the error having been reported by clsRecordLock.
    ''' </summary>
    Private Function CheckAnyRecordLocks() As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sAnyLocked As String = String.Empty
            Dim sSuser As String = String.Empty
            For Each rlLock As cls_RecordLock In _glLocksToCheck
                Select Case clsRecordLock.CheckLock(rlLock, False, _typConnection, sSuser, "", False, False, 0)
                    Case TrueFalseErrorType.Error
                        ' Do Nothing Error was Reported at the class level.
                        Exit Try
                    Case TrueFalseErrorType.True
                        ' The lock type's display name is looked up from the RECORD_LOCK_TYPE
                        ' parameters by the lock's RefTypeID, to fill the stdRecordLocked_2
                        ' message together with the reference code and sSuser.
                        Dim sLocked As String = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.ID, rlLock.RefTypeID, ManageParameters.SearchParam_SortByTypes.ID)
                        sAnyLocked &= _typConnection.chlHandler.GetMLMessage("stdRecordLocked_2", New String() {sLocked, rlLock.ReferenceCode, sSuser}) & vbCrLf
                    Case TrueFalseErrorType.False
                        ' Do Nothing
                End Select
            Next
            If sAnyLocked <> "" Then
                _typConnection.chlHandler.Msg_Handler(sAnyLocked, MsgBoxStyle.Exclamation)
            Else
                bReturn = True
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' For one batch table, works out which parent document its rows belong to, queries the parents
    ''' whose rows for this product carry the current batch values, and adds a lock entry for each.
    ''' Tables with no parent mapping, WMS_StockTransaction among them, return True without adding
    ''' anything. The shared column names are set first because GetSQL_CurrentTraceClause reads
    ''' them.
    ''' </summary>
    Private Function BuildRecordLocksToCheck(ByVal typTableInfo As clsTableWithBatchDetails) As Boolean
        Dim bReturn As Boolean = False

        Try
            ' Brackets are stripped and re-added so a name given with or without them matches the
            ' bracketed Case labels: WMS_PackageLine and [WMS_PackageLine] both become
            ' [WMS_PackageLine].
            Dim sTableWithSquareBraces As String = "[" & typTableInfo.TableName.Replace("[", "").Replace("]", "") & "]"
            Dim sRefTable As String = String.Empty, sRefTableID As String = String.Empty, sRefTableRef As String = String.Empty
            Dim lRefTypeID As Long
            Dim sAddSQL As String = String.Empty

            _sfldnameSerialBatch = typTableInfo.fldSerialBatch
            _sfldnameUseByDate = typTableInfo.fldUseByDate
            _sfldnameMfgDate = typTableInfo.fldMfgDate

            Select Case sTableWithSquareBraces
                Case "[WMS_StockTransaction]"
                    bReturn = True
                    Exit Try
                Case "[WMS_StockSnapshotDetail]"
                    ' Each mapped table sets the lock type (looked up from RECORD_LOCK_TYPE by a
                    ' fixed NumField1 value), the parent table, the column in the batch table that
                    ' points at the parent, and the parent column shown to the user.
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      164, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[Stocktake]"
                    sRefTableID = "StockSnapshotID"
                    sRefTableRef = "SnapshotNo"
                Case "[StocktakeLine]"
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      164, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[Stocktake]"
                    sRefTableID = "StocktakeID"
                    sRefTableRef = "SnapshotNo"
                Case "[FML_BatchCardCompletion]", "[FML_BatchCardCompletePart]", "[FML_BatchCardOverCompLog]", "[FML_BatchCardPartsUsed]"
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      105, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[FML_BatchCard]"
                    sRefTableID = "BatchCardID"
                    sRefTableRef = "BatchNumber"
                Case "[CustomerOrderBatchDetail]"
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      33, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[CustomerOrder]"
                    sRefTableID = "CustomerOrderID"
                    sRefTableRef = "OrderNo"
                Case "[MFG_JobCompleteLine]", "[MFG_JobPartsUsed]"
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      94, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[MFG_Job]"
                    sRefTableID = "JobID"
                    sRefTableRef = "JobNumber"
                Case "[PurchaseCreditBatchDetail]"
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      174, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[PurchaseCredit]"
                    sRefTableID = "PurchaseCreditID"
                    sRefTableRef = "Reference"
                Case "[PurchaseOrderBatchDetail]"
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      87, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[PurchaseOrder]"
                    sRefTableID = "PurchaseOrderID"
                    sRefTableRef = "OrderNo"
                Case "[SalesOrderBatchDetail]"
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      91, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[SalesOrder]"
                    sRefTableID = "SalesOrderID"
                    sRefTableRef = "OrderNo"
                Case "[StockMovementBatchDetail]"
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      199, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[StockMovement]"
                    sRefTableID = "StockMovementID"
                    sRefTableRef = "StockMovementNo"
                Case "[FML_BatchPickJobBatchBin]"
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      105, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[FML_BatchCard]"
                    sRefTableID = "BatchCardID"
                    sRefTableRef = "BatchNumber"
                    ' Pick-job batch bins do not point at the batch card directly, so the query
                    ' walks FML_BatchCard A to FML_BatchPickJob B to the bin table C; the product
                    ' is filtered on the card when fldProductID is set, otherwise on the linked
                    ' line table D.
                    sAddSQL = " SELECT " & vbCrLf
                    sAddSQL &= " A.ID " & vbCrLf
                    sAddSQL &= " ,A." & sRefTableRef & " " & vbCrLf
                    sAddSQL &= " FROM " & sRefTable & " A " & vbCrLf
                    sAddSQL &= " LEFT JOIN FML_BatchPickJob B ON B." & sRefTableID & " = A.ID " & vbCrLf
                    sAddSQL &= " LEFT JOIN " & sTableWithSquareBraces & " C ON C.BatchPickJobID = B.ID " & vbCrLf
                    If typTableInfo.LinkProductTable <> "" Then
                        sAddSQL &= " LEFT JOIN [" & typTableInfo.LinkProductTable & "] D ON D.ID = C." & typTableInfo.linkProductJoinField & vbCrLf
                    End If
                    sAddSQL &= " WHERE "
                    If typTableInfo.fldProductID <> "" Then
                        sAddSQL &= " A." & typTableInfo.fldProductID & " = " & _mtypBatchChangeInfo.ProductID & vbCrLf
                        sAddSQL &= " AND "
                    ElseIf typTableInfo.LinkProductTable <> "" Then
                        sAddSQL &= " D." & typTableInfo.LinkProductField & " = " & _mtypBatchChangeInfo.ProductID & vbCrLf
                        sAddSQL &= " AND "
                    End If
                    sAddSQL &= GetSQL_CurrentTraceClause("C.", False)
                Case "[StockOrderBatch]", "[StockOrderBatchDetail]"
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      59, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[StockOrder]"
                    sRefTableID = "StockOrderID"
                    sRefTableRef = "OrderNo"
                    ' Stock order batches hang off StockOrderLine, so the query joins the order A
                    ' through the line B to the batch table C and tests the current batch values
                    ' on C.
                    sAddSQL = " SELECT " & vbCrLf
                    sAddSQL &= " A.ID " & vbCrLf
                    sAddSQL &= " ,A." & sRefTableRef & " " & vbCrLf
                    sAddSQL &= " FROM " & sRefTable & " A " & vbCrLf
                    sAddSQL &= " LEFT JOIN StockOrderLine B ON B." & sRefTableID & " = A.ID " & vbCrLf
                    sAddSQL &= " LEFT JOIN " & sTableWithSquareBraces & " C ON C.StockOrderLineID = B.ID " & vbCrLf
                    sAddSQL &= " WHERE "
                    If typTableInfo.fldProductID <> "" Then
                        sAddSQL &= " A." & typTableInfo.fldProductID & " = " & _mtypBatchChangeInfo.ProductID & vbCrLf
                        sAddSQL &= " AND "
                    End If
                    sAddSQL &= GetSQL_CurrentTraceClause("C.", False)
                Case "[MFG_PickJobBatchBin]"
                    lRefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      94, ManageParameters.SearchParam_SortByTypes.ID)
                    sRefTable = "[MFG_Job]"
                    sRefTableID = "JobID"
                    sRefTableRef = "JobNumber"
                    ' Same shape for MFG pick jobs: MFG_Job A, MFG_PickJob B, then the batch bins
                    ' C.
                    sAddSQL = " SELECT " & vbCrLf
                    sAddSQL &= " A.ID " & vbCrLf
                    sAddSQL &= " ,A." & sRefTableRef & " " & vbCrLf
                    sAddSQL &= " FROM " & sRefTable & " A " & vbCrLf
                    sAddSQL &= " LEFT JOIN MFG_PickJob B ON B." & sRefTableID & " = A.ID " & vbCrLf
                    sAddSQL &= " LEFT JOIN " & sTableWithSquareBraces & " C ON C.PickJobID = B.ID " & vbCrLf
                    sAddSQL &= " WHERE "
                    If typTableInfo.fldProductID <> "" Then
                        sAddSQL &= " A." & typTableInfo.fldProductID & " = " & _mtypBatchChangeInfo.ProductID & vbCrLf
                        sAddSQL &= " AND "
                    End If
                    sAddSQL &= GetSQL_CurrentTraceClause("C.", False)
                Case Else
                    bReturn = True
                    Exit Try
            End Select

            ' Generic case for tables whose rows point straight at the parent through sRefTableID.
            ' For SalesOrderBatchDetail it gives SELECT A.ID, A.OrderNo FROM [SalesOrder] A LEFT
            ' JOIN [SalesOrderBatchDetail] B ON B.SalesOrderID = A.ID WHERE <product test> AND
            ' <current values on B>, with the product test on B or on the linked table C.
            If sRefTable <> "" AndAlso sAddSQL = "" Then
                sAddSQL = " SELECT " & vbCrLf
                sAddSQL &= " A.ID " & vbCrLf
                sAddSQL &= " ,A." & sRefTableRef & " " & vbCrLf
                sAddSQL &= " FROM " & sRefTable & " A " & vbCrLf
                sAddSQL &= " LEFT JOIN " & sTableWithSquareBraces & " B ON B." & sRefTableID & " = A.ID " & vbCrLf
                If typTableInfo.LinkProductTable <> "" Then
                    sAddSQL &= " LEFT JOIN [" & typTableInfo.LinkProductTable & "] C ON C.ID = B." & typTableInfo.linkProductJoinField & vbCrLf
                End If
                sAddSQL &= " WHERE "
                If typTableInfo.fldProductID <> "" Then
                    sAddSQL &= " B." & typTableInfo.fldProductID & " = " & _mtypBatchChangeInfo.ProductID & vbCrLf
                    sAddSQL &= " AND "
                ElseIf typTableInfo.LinkProductTable <> "" Then
                    sAddSQL &= " C." & typTableInfo.LinkProductField & " = " & _mtypBatchChangeInfo.ProductID & vbCrLf
                    sAddSQL &= " AND "
                End If
                sAddSQL &= GetSQL_CurrentTraceClause("B.", False)
            End If

            Dim dsState As DataSet = _typConnection.dbcConnector.GetDataSet(sAddSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsState)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Exit Try

                Case TrueFalseErrorType.False
                    For Each dvRowView As DataRowView In dsState.Tables(0).DefaultView
                        Dim typLock As New cls_RecordLock

                        typLock.RefTypeID = lRefTypeID
                        ' ID and the reference column (OrderNo, JobNumber and so on) come from the
                        ' parent row; the reference code is what the lock message shows.
                        typLock.ReferenceID = CType(dvRowView("ID"), Long)
                        typLock.ReferenceCode = CType(dvRowView(sRefTableRef), String)

                        ' A parent with many matching batch rows is returned many times; Contains
                        ' keeps one entry, relying on cls_RecordLock equality.
                        If Not _glLocksToCheck.Contains(typLock) Then
                            _glLocksToCheck.Add(typLock)
                        End If
                    Next

            End Select
            bReturn = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Adds two locks for a completion set that has a date: one keyed by work centre, shift and
    ''' date, and one keyed by the calendar day alone. ProcessFMLCompletions calls this for both the
    ''' current and the new set, so shifts on both sides of the move are checked. A set without a
    ''' date adds nothing.
    ''' </summary>
    Private Sub BuildStaffRecordLocksToCheck(ByVal typOfCompletionDetail As clsCompletionInfo)
        Try
            With typOfCompletionDetail
                If .CompletionDate.HasValue Then

                    Dim recLock As cls_RecordLock

                    recLock = New cls_RecordLock
                    recLock.RefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      189, ManageParameters.SearchParam_SortByTypes.ID)
                    recLock.ReferenceID = .WorkCentreID
                    recLock.ReferenceID_2 = .ShiftID
                    recLock.ReferenceDate = .CompletionDate.Value
                    ' Reference text reads as <work centre code>, Shift <shift code> starting
                    ' <short date>, for the lock message.
                    recLock.ReferenceCode = .WorkCentreCode & ", Shift " & .ShiftCode & " starting " & _typConnection.mlpProcessor.FormatDate(.CompletionDate.Value, "DATE_Short")
                    If Not _glLocksToCheck.Contains(recLock) Then
                        _glLocksToCheck.Add(recLock)
                    End If

                    recLock = New cls_RecordLock
                    recLock.RefTypeID = _typConnection.prmParameters.GetParamID("RECORD_LOCK_TYPE", ManageParameters.SearchParam_Types.NumField1,
                                                                      153, ManageParameters.SearchParam_SortByTypes.ID)
                    ' The day-level lock uses the Ticks of midnight on that date as its ID, so
                    ' every time on the same day gives the same ReferenceID.
                    recLock.ReferenceID = .CompletionDate.Value.Date.Ticks
                    recLock.ReferenceCode = .CompletionDate.Value.Date.ToShortDateString
                    If Not _glLocksToCheck.Contains(recLock) Then
                        _glLocksToCheck.Add(recLock)
                    End If

                End If

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the affected-shift list from scratch: the shifts of the completions being moved,
    ''' then the shift they move to. A failure on the current side stops before the new side.
    ''' </summary>
    Private Function BuildAffectedShifts() As Boolean
        Dim bReturn As Boolean = False
        Try

            _glAffectedShifts.Clear()

            ' First the current shifts affected
            bReturn = BuildAffectedCurrentShifts()
            If bReturn = False Then Exit Try

            ' Then the new affected shifts
            bReturn = BuildAffectedNewShifts()

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Queries the live completions that match the current criteria, takes each one's shift start
    ''' date from dbo.GetCompletionShiftDetails, and records each distinct start date, work centre
    ''' and shift. It must run before the script executes, because afterwards those rows no longer
    ''' match the current criteria.
    ''' </summary>
    Private Function BuildAffectedCurrentShifts() As Boolean
        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = String.Empty
            sSQL &= " SELECT " & vbCrLf
            sSQL &= "   BCC.WorkCentreID" & vbCrLf
            sSQL &= "   ,BCC.ShiftID" & vbCrLf
            sSQL &= "   ,BCC.BatchCardID" & vbCrLf
            sSQL &= "   ,BCC.CompletionDate " & vbCrLf
            sSQL &= "   ,ISNULL(dbo.ConvertToProductUOM(BCC.ProductID, BCC.UOMID, BCC.ActualQty),0) AS [CompletedQty] " & vbCrLf
            sSQL &= "   ,BCC.UOMID " & vbCrLf
            sSQL &= "   ,REPDATE.ShiftStartDateOnly " & vbCrLf
            sSQL &= " FROM [FML_BatchCardCompletion] BCC" & vbCrLf
            sSQL &= " CROSS APPLY dbo.GetCompletionShiftDetails(BCC.CompletionDate, BCC.ShiftID) REPDATE " & vbCrLf
            sSQL &= " WHERE " & vbCrLf
            ' Not reversed, not itself a reversal, positive quantity: the same live-row test
            ' BuildFMLCompletionsScript puts on the update, so the shifts recorded belong to rows
            ' the update can move.
            sSQL &= "   BCC.IsReversed = 0 AND BCC.ReverseCompletionID = 0 AND BCC.ActualQty>0 " & vbCrLf
            sSQL &= " AND " & vbCrLf
            ' The criteria clause follows the AND written just above, so it must not start with
            ' one.
            sSQL &= GetSQL_CurrentFMLCompletionsClause()
            Dim dsState As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsState)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    bReturn = False
                    Exit Try
                Case TrueFalseErrorType.False
                    For Each dvRowView As DataRowView In dsState.Tables(0).DefaultView
                        Dim objWCShift As New clsBatchCardCompletion.WCShift
                        objWCShift.dtDateShiftStart = CType(dvRowView("ShiftStartDateOnly"), Date)
                        objWCShift.lWorkCentreID = CType(dvRowView("WorkCentreID"), Long)
                        objWCShift.lShiftID = CType(dvRowView("ShiftID"), Long)
                        ' Several completions in one shift give one entry; duplicates are detected
                        ' through WCShift equality.
                        If Not _glAffectedShifts.Contains(objWCShift) Then
                            _glAffectedShifts.Add(objWCShift)
                        End If
                    Next
            End Select

            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Adds the shift the completions move into, taking the start date from
    ''' dbo.GetCompletionShiftDetails for the new date and shift, and the IDs from the new set. With
    ''' no new date it returns True and adds nothing.
    ''' </summary>
    Private Function BuildAffectedNewShifts() As Boolean
        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = String.Empty
            If Not _mtypBatchChangeInfo.typNewCompletion.CompletionDate.HasValue Then
                Return True
            End If

            sSQL &= " SELECT * FROM dbo.GetCompletionShiftDetails("
            sSQL &= _typConnection.dbcConnector.Date2SQL(_mtypBatchChangeInfo.typNewCompletion.CompletionDate.Value)
            sSQL &= ", "
            sSQL &= _mtypBatchChangeInfo.typNewCompletion.ShiftID.ToString
            sSQL &= ") "

            Dim dsState As DataSet = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(dsState)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    bReturn = False
                    Exit Try
                Case TrueFalseErrorType.False
                    For Each dvRowView As DataRowView In dsState.Tables(0).DefaultView
                        Dim objWCShift As New clsBatchCardCompletion.WCShift
                        objWCShift.dtDateShiftStart = CType(dvRowView("ShiftStartDateOnly"), Date)
                        objWCShift.lWorkCentreID = _mtypBatchChangeInfo.typNewCompletion.WorkCentreID
                        objWCShift.lShiftID = _mtypBatchChangeInfo.typNewCompletion.ShiftID
                        If Not _glAffectedShifts.Contains(objWCShift) Then
                            _glAffectedShifts.Add(objWCShift)
                        End If
                    Next
            End Select

            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Runs a traceability change: refuses unrecognised stock transaction types, builds the script
    ''' and lock list table by table, checks the locks, runs the script, then shows the result with
    ''' the record count and writes the log entry.
    ''' </summary>
    Private Function ProcessBatchTraceability() As Boolean
        Dim bReturn As Boolean = False
        Dim lRecordsAffected As Long

        Try

            ' First of all let's find all transaction types that can possibly have references to this batch
            Dim lstTransTypes As List(Of StockTransType) = Me.CollectAllTransactionTypes
            ' Recognised types need no extra handling here; the list exists so that a type not
            ' named below throws, which the Catch reports, making the method return False before
            ' any script is built.
            For Each enTransType As StockTransType In lstTransTypes
                Select Case enTransType
                    Case StockTransType.STOCKDESPATCH

                    Case StockTransType.STOCKRECEIPT

                    Case StockTransType.STOCKMOVEMENT

                    Case StockTransType.RMJOB

                    Case StockTransType.STOCKADJUST

                    Case StockTransType.MFGJOBCOMPLETION

                    Case StockTransType.MFGJOBISSUE

                    Case StockTransType.BATCHCARDCOMPLETION

                    Case StockTransType.BATCHCARDISSUE

                    Case StockTransType.STOCKTAKE

                    Case StockTransType.STOCKPICK

                    Case StockTransType.PUTAWAY

                    Case StockTransType.PALLETDESPATCH

                    Case StockTransType.PURCHASECREDIT

                    Case StockTransType.STOCKREGRADE

                    Case StockTransType.REMOVESHIPPER

                    Case StockTransType.RETURNSHIPPER

                    Case StockTransType.TYREENTRY

                    Case Else
                        Throw New Exception("New unmanaged transaction type found when modifying traceability details.  Please contact support")
                End Select
            Next

            ' second, build the update scripts for all the tables that have reference to the batch
            For Each typTableInfo As clsTableWithBatchDetails In _glTablesWithBatchDetails
                ' Each builder appends to the shared script and lock list; a failure stops here,
                ' before anything has been executed, so the database is left as it was.
                If Not BuildScriptsForTable(typTableInfo) Then Exit Try
            Next

            ' Locks are checked only after every table has added its parent locks.
            bReturn = CheckAnyRecordLocks()
            If bReturn = False Then Exit Try

            bReturn = CheckAnyRecordLocks()
            If bReturn = False Then Exit Try

            ' Receives the record count reported by the connector, shown in the message below.
            bReturn = Me.RunCompiledScripts(lRecordsAffected)
            If bReturn = False Then Exit Try

            ' Log the changes at the batch level
            _typConnection.chlHandler.MLMsg_Handler("clsModifyTraceabilityFunction_4", MsgBoxStyle.Information,
                                                    New String() {Me.GetLogEntryForSingleBatch(BatchChangeInfo.typSerial), Me.GetLogEntryForSingleBatch(BatchChangeInfo.typNewSerial),
                                                    lRecordsAffected, BatchChangeInfo.ProductCode})
            ' Written to the log through LogError after the change has been committed.
            _typConnection.chlHandler.LogError("Modified Traceability Details", Me.GetModifiedBatchLogEntry)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Moves stock rows of WMS_ProdWHBatch or WMS_ProdWHBatchBin to the new batch. A row with the
    ''' new values may already exist for the same warehouse, product, principal, grade and (for
    ''' bins) location, so a cursor pairs each old row with that row: without one the old row is
    ''' renamed in place; with one the old quantities are added to it, the old row is deleted and
    ''' every column that referenced the old ID is repointed.
    ''' </summary>
    Private Function BuildProdWHTableScript(ByVal typTableInfo As clsTableWithBatchDetails) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sTableWithSquareBraces As String = "[" & typTableInfo.TableName.Replace("[", "").Replace("]", "") & "]"
            Dim sSQL As String = String.Empty
            Dim sNewEntry As String = String.Empty
            Dim sOrigEntry As String = String.Empty

            _sfldnameSerialBatch = typTableInfo.fldSerialBatch
            _sfldnameUseByDate = typTableInfo.fldUseByDate
            _sfldnameMfgDate = typTableInfo.fldMfgDate

            Dim glTables As List(Of clsTableWithBatchDetails)
            Select Case typTableInfo.TableName.ToUpper
                Case "WMS_ProdWHBatch".ToUpper
                    ' Every table holding a column like %Serial%BatchID% must be one of the
                    ' expected referrers; any other throws, so nothing runs while a reference
                    ' would be left behind.
                    glTables = Me.CollectTablesWithColumn("%Serial%BatchID%")
                    sNewEntry = "@SerialBatchID"
                    sOrigEntry = "@Old_SerialBatchID"
                    For Each typReferingTable As clsTableWithBatchDetails In glTables
                        Select Case typReferingTable.TableName.ToUpper
                            Case "CustomerOrderBatchDetail".ToUpper
                                ' do nothing
                            Case "PurchaseCreditBatchDetail".ToUpper
                                ' do nothing 
                            Case "SalesOrderBatchDetail".ToUpper
                                ' do nothing 
                            Case Else
                                Throw New Exception("Unexpected table with a pointer to SerialBatchID found.  Please contact support")
                        End Select
                    Next
                Case "WMS_ProdWHBatchBin".ToUpper
                    ' The bin table's referrers, found by column name, must likewise all be on the
                    ' expected list.
                    glTables = Me.CollectTablesWithColumn("%ProdWHBatchBin%")
                    sNewEntry = "@ProdWHBatchBinID"
                    sOrigEntry = "@Old_ProdWHBatchBinID"
                    For Each typReferingTable As clsTableWithBatchDetails In glTables
                        Select Case typReferingTable.TableName.ToUpper
                            Case "CustomerOrderBatchBin".ToUpper
                                ' do nothing
                            Case "CustomerOrderBatchDetail".ToUpper
                                ' do nothing 
                            Case "FML_BatchPickJobBatchBin".ToUpper
                                ' do nothing 
                            Case "MFG_PickJobBatchBin".ToUpper
                                ' do nothing 
                            Case "PurchaseCreditBatchDetail".ToUpper
                                ' do nothing 
                            Case "SalesOrderBatchBin".ToUpper
                                ' do nothing 
                            Case "SalesOrderBatchDetail".ToUpper
                                ' do nothing 
                            Case "StockMovementBatchDetail".ToUpper
                                ' do nothing 
                            Case "TMS_ServiceJobLine".ToUpper
                                ' do nothing 
                            Case "WMS_ProdWHBatchBinReceipt".ToUpper
                                ' do nothing 
                            Case "WMS_ProdWHBatchBinReceiptTransaction".ToUpper
                                ' do nothing 
                            Case Else
                                Throw New Exception("Unexpected table with a pointer to ProdWHBatchBinID found.  Please contact support")
                        End Select
                    Next
                    ' WMS_ProdWHBatchBinReceiptTransaction passes the check but is taken off the
                    ' repoint list, so its references keep the old ID. Exit For right after Remove
                    ' stops the loop before the enumerator sees the changed list, which List(Of T)
                    ' would reject with an exception.
                    For Each typReferingTable As clsTableWithBatchDetails In glTables
                        If typReferingTable.TableName.ToUpper = "WMS_ProdWHBatchBinReceiptTransaction".ToUpper Then
                            glTables.Remove(typReferingTable)
                            Exit For
                        End If
                    Next
                ' Only the two stock tables are handled; BuildScriptsForTable sends no others
                ' here.
                Case Else
                    Exit Try
            End Select

            ' DEALLOCATE at the end of the block frees the LOCAL cursor name, so when both stock
            ' tables are in the script the second block can declare Csr again.
            sSQL &= " DECLARE Csr Cursor LOCAL FOR " & vbCrLf
            sSQL &= "   SELECT OrigEntry.ID AS OrigEntryID, NewEntry.ID AS NewEntryID " & vbCrLf
            sSQL &= "   FROM " & typTableInfo.TableName & " AS OrigEntry " & vbCrLf
            ' LEFT JOIN keeps old rows with no counterpart; their NewEntryID is NULL, which the
            ' ISNULL test below sends to the rename branch.
            sSQL &= "   LEFT JOIN " & typTableInfo.TableName & " AS NewEntry ON NewEntry.WarehouseID = OrigEntry.WarehouseID " & vbCrLf
            sSQL &= "   AND NewEntry.ProductID = OrigEntry.ProductID" & vbCrLf
            sSQL &= "   AND NewEntry.PrincipalID = OrigEntry.PrincipalID " & vbCrLf
            ' Bin rows must also share the bin location to count as the same place.
            If typTableInfo.TableName.ToUpper = "WMS_ProdWHBatchBin".ToUpper Then
                sSQL &= " AND NewEntry.BinLocationID = OrigEntry.BinLocationID " & vbCrLf
            End If
            sSQL &= "   AND NewEntry.GradeID = OrigEntry.GradeID " & vbCrLf
            ' The counterpart must carry the new values, tested on NewEntry columns.
            sSQL &= "   AND " & Me.GetSQL_NewTraceClause("NewEntry.", False) & vbCrLf
            sSQL &= "   WHERE " & vbCrLf
            If typTableInfo.fldProductID <> "" Then
                sSQL &= " OrigEntry.[" & typTableInfo.fldProductID & "] = " & _mtypBatchChangeInfo.ProductID.ToString & vbCrLf
                sSQL &= " AND " & vbCrLf
            End If
            ' Old rows are selected by the current values on OrigEntry columns.
            sSQL &= "" & GetSQL_CurrentTraceClause("OrigEntry.", False) & vbCrLf
            sSQL &= " OPEN Csr " & vbCrLf
            ' Fetches into the variables declared by GetSQL_GlobalDeclarations: @Old_SerialBatchID
            ' and @SerialBatchID for the batch table, @Old_ProdWHBatchBinID and @ProdWHBatchBinID
            ' for the bin table.
            sSQL &= " FETCH NEXT FROM Csr INTO " & sOrigEntry & ", " & sNewEntry & vbCrLf
            sSQL &= " WHILE @@FETCH_STATUS = 0 " & vbCrLf
            sSQL &= " BEGIN " & vbCrLf
            ' No counterpart: rename the old row in place. Example: bin row 10 with batch A, and
            ' no row with batch B in the same place, is simply updated to B.
            sSQL &= "   IF ISNULL(" & sNewEntry & ",0) = 0 " & vbCrLf
            sSQL &= "   BEGIN " & vbCrLf
            sSQL &= " UPDATE " & sTableWithSquareBraces & vbCrLf
            sSQL &= " SET  " & vbCrLf
            sSQL &= "" & GetSQL_NewTraceUpdate("", False, typTableInfo.KeepTimeOnMfgDate) & vbCrLf
            sSQL &= " WHERE ID = " & sOrigEntry
            sSQL &= vbCrLf
            sSQL &= "    END " & vbCrLf
            sSQL &= "   ELSE " & vbCrLf
            sSQL &= "    BEGIN " & vbCrLf

            ' Merge branch. Example for bins: old row 10 with SOH 5 and reserved 1, new row 20
            ' with SOH 3 and reserved 0; row 20 becomes SOH 8 and reserved 1, row 10 is deleted,
            ' and references to 10 are set to 20.
            Select Case typTableInfo.TableName.ToUpper
                Case "WMS_ProdWHBatch".ToUpper
                    sSQL &= " SELECT @SOHQty=SOHQty " & vbCrLf
                    sSQL &= "        ,@CommittedQty=CommittedQty " & vbCrLf
                    sSQL &= "        ,@OnOrderQty=OnOrderQty " & vbCrLf
                    sSQL &= "        ,@InTransitQty=InTransitQty " & vbCrLf
                    sSQL &= "        ,@WIPQty=WIPQty " & vbCrLf
                    sSQL &= " FROM " & sTableWithSquareBraces & vbCrLf
                    sSQL &= " WHERE ID = " & sOrigEntry & vbCrLf & vbCrLf
                    sSQL &= " UPDATE " & sTableWithSquareBraces & vbCrLf
                    sSQL &= " SET SOHQty = SOHQty +@SOHQty " & vbCrLf
                    sSQL &= "     ,CommittedQty = CommittedQty +@CommittedQty " & vbCrLf
                    sSQL &= "     ,OnOrderQty = OnOrderQty +@OnOrderQty " & vbCrLf
                    sSQL &= "     ,InTransitQty = InTransitQty +@InTransitQty " & vbCrLf
                    sSQL &= "     ,WIPQty = WIPQty +@WIPQty " & vbCrLf
                    sSQL &= " WHERE ID = " & sNewEntry & vbCrLf & vbCrLf
                Case "WMS_ProdWHBatchBin".ToUpper
                    sSQL &= " SELECT @SOHQty=SOHQty " & vbCrLf
                    sSQL &= "        ,@ReservedQty=ReservedQty " & vbCrLf
                    sSQL &= " FROM " & sTableWithSquareBraces & vbCrLf
                    sSQL &= " WHERE ID = " & sOrigEntry & vbCrLf & vbCrLf
                    sSQL &= " UPDATE " & sTableWithSquareBraces & vbCrLf
                    sSQL &= " SET SOHQty = SOHQty +@SOHQty " & vbCrLf
                    sSQL &= "     ,ReservedQty = ReservedQty +@ReservedQty " & vbCrLf
                    sSQL &= " WHERE ID = " & sNewEntry & vbCrLf & vbCrLf
            End Select

            ' The old row is deleted only after its quantities have been added to the counterpart.
            sSQL &= " DELETE FROM " & sTableWithSquareBraces & vbCrLf
            sSQL &= " WHERE ID = " & sOrigEntry & vbCrLf & vbCrLf

            ' Repoints each referring column, e.g. UPDATE [SalesOrderBatchDetail] SET
            ' <column>=@ProdWHBatchBinID WHERE <column>=@Old_ProdWHBatchBinID; this sits in the
            ' merge branch because a renamed row keeps its ID.
            For Each typReferingTable As clsTableWithBatchDetails In glTables
                Dim sTableName As String = "[" & typReferingTable.TableName.Replace("[", "").Replace("]", "") & "]"

                sSQL &= " UPDATE " & sTableName & vbCrLf
                sSQL &= " SET " & typReferingTable.fldLikeColumn & "=" & sNewEntry & vbCrLf
                sSQL &= " WHERE " & typReferingTable.fldLikeColumn & "=" & sOrigEntry & vbCrLf
                sSQL &= vbCrLf & vbCrLf
            Next

            sSQL &= "   END " & vbCrLf & vbCrLf
            sSQL &= "   FETCH NEXT FROM Csr INTO " & sOrigEntry & ", " & sNewEntry & vbCrLf
            sSQL &= " END " & vbCrLf & vbCrLf
            sSQL &= " CLOSE Csr " & vbCrLf
            sSQL &= " DEALLOCATE Csr " & vbCrLf

            ' Only appended here; the cursor runs when RunCompiledScripts executes the whole
            ' script.
            _sbUpdateScript.Append(sSQL)

            bReturn = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Handles WMS_PackageLine: first stamps LastUpdated on every WMS_Package that has lines of
    ''' this product with the current values, then rewrites those lines. The package update must
    ''' come first, because once the lines carry the new values its subquery would no longer find
    ''' them.
    ''' </summary>
    Private Function BuildPackageLineTableScript(ByVal typTableInfo As clsTableWithBatchDetails) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sTableWithSquareBraces As String = "[" & typTableInfo.TableName.Replace("[", "").Replace("]", "") & "]"
            Dim sSQL As String = String.Empty

            ' Any other table returns False.
            If typTableInfo.TableName.ToUpper <> "WMS_PackageLine".ToUpper Then Exit Try

            With _mtypBatchChangeInfo
                _sfldnameSerialBatch = typTableInfo.fldSerialBatch
                _sfldnameUseByDate = typTableInfo.fldUseByDate
                _sfldnameMfgDate = typTableInfo.fldMfgDate
                If Not BuildRecordLocksToCheck(typTableInfo) Then Exit Try

                sSQL = " UPDATE [WMS_Package] " & vbCrLf
                sSQL &= " SET LastUpdated = GETDATE() " & vbCrLf
                sSQL &= " WHERE ID IN " & vbCrLf
                sSQL &= " ( " & vbCrLf
                sSQL &= "   SELECT PackageID FROM " & sTableWithSquareBraces & vbCrLf
                sSQL &= "   WHERE  " & vbCrLf
                If typTableInfo.fldProductID <> "" Then
                    sSQL &= " [" & typTableInfo.fldProductID & "] = " & .ProductID.ToString
                    sSQL &= " AND "
                End If
                sSQL &= "" & GetSQL_CurrentTraceClause("", False)
                sSQL &= " ) " & vbCrLf & vbCrLf
                sSQL &= " UPDATE " & sTableWithSquareBraces & vbCrLf
                sSQL &= " SET  " & vbCrLf
                sSQL &= "" & GetSQL_NewTraceUpdate("", False, typTableInfo.KeepTimeOnMfgDate)
                sSQL &= " WHERE "
                If typTableInfo.fldProductID <> "" Then
                    sSQL &= " [" & typTableInfo.fldProductID & "] = " & .ProductID.ToString
                    sSQL &= " AND "
                End If
                sSQL &= "" & GetSQL_CurrentTraceClause("", False)
                sSQL &= vbCrLf
            End With

            _sbUpdateScript.Append(sSQL)

            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Dispatches one table: the two stock tables go to the cursor merge, WMS_PackageLine to its
    ''' package-aware update, and every other table gets a plain UPDATE of the rows for this product
    ''' that carry the current values. Lock collection runs on each path.
    ''' </summary>
    Private Function BuildScriptsForTable(ByVal typTableInfo As clsTableWithBatchDetails) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sTableWithSquareBraces As String = "[" & typTableInfo.TableName.Replace("[", "").Replace("]", "") & "]"
            Dim sSQL As String = String.Empty

            Select Case typTableInfo.TableName.ToUpper
                Case "WMS_ProdWHBatch".ToUpper,
                    "WMS_ProdWHBatchBin".ToUpper
                    If Not BuildProdWHTableScript(typTableInfo) Then Exit Try
                    If Not BuildRecordLocksToCheck(typTableInfo) Then Exit Try
                    bReturn = True
                    Exit Try
                Case "WMS_PackageLine".ToUpper
                    If Not BuildPackageLineTableScript(typTableInfo) Then Exit Try
                    If Not BuildRecordLocksToCheck(typTableInfo) Then Exit Try
                    bReturn = True
                    Exit Try
            End Select

            With _mtypBatchChangeInfo
                _sfldnameSerialBatch = typTableInfo.fldSerialBatch
                _sfldnameUseByDate = typTableInfo.fldUseByDate
                _sfldnameMfgDate = typTableInfo.fldMfgDate
                If Not BuildRecordLocksToCheck(typTableInfo) Then Exit Try

                sSQL = vbCrLf
                sSQL &= " UPDATE " & sTableWithSquareBraces & vbCrLf
                sSQL &= " SET  " & vbCrLf
                ' In an UPDATE ... FROM, the unprefixed SET columns belong to the updated table,
                ' which is also alias A. For PurchaseOrderBatchDetail this gives UPDATE ... SET
                ' <new values> FROM [PurchaseOrderBatchDetail] A LEFT JOIN [PurchaseOrderLine] B
                ' ON B.ID = A.PurchaseOrderLineID WHERE B.[ProductID] = <product> AND <current
                ' values on A>.
                sSQL &= "" & GetSQL_NewTraceUpdate("", False, typTableInfo.KeepTimeOnMfgDate)
                sSQL &= " FROM " & sTableWithSquareBraces & " A " & vbCrLf
                If typTableInfo.LinkProductTable <> "" Then
                    sSQL &= " LEFT JOIN [" & typTableInfo.LinkProductTable & "] B " & "ON B.ID" & " = A." & typTableInfo.linkProductJoinField & vbCrLf
                End If
                sSQL &= " WHERE "
                ' A ProductID column on the table takes precedence over the link;
                ' ServerStockOrderReceiptBatches and ServerPurchaseOrderBinLine get link fields
                ' without the ProductID-column check, so if they have that column it is the one
                ' used.
                If typTableInfo.fldProductID <> "" Then
                    sSQL &= " A.[" & typTableInfo.fldProductID & "] = " & .ProductID.ToString
                    sSQL &= " AND "
                ElseIf typTableInfo.LinkProductTable <> "" Then
                    sSQL &= " B.[" & typTableInfo.LinkProductField & "] = " & .ProductID.ToString
                    sSQL &= " AND "
                End If
                sSQL &= "" & GetSQL_CurrentTraceClause("A.", False)
                sSQL &= vbCrLf
            End With

            _sbUpdateScript.Append(sSQL)

            bReturn = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the UPDATE that moves live completions of this product from the current date, shift,
    ''' work centre and batch card criteria to the new ones, keeping each row's time of day. The
    ''' trace clause is appended with AND only when typSerial holds values, so with an empty search
    ''' set only the completion criteria apply.
    ''' </summary>
    Private Function BuildFMLCompletionsScript(ByVal typTableInfo As clsTableWithBatchDetails) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = String.Empty

            _sfldnameSerialBatch = typTableInfo.fldSerialBatch
            _sfldnameUseByDate = typTableInfo.fldUseByDate
            _sfldnameMfgDate = typTableInfo.fldMfgDate

            With _mtypBatchChangeInfo
                sSQL = " UPDATE FML_BatchCardCompletion "
                sSQL &= " SET  "
                ' True keeps the time of day on CompletionDate.
                sSQL &= "" & Me.GetSQL_NewFMLCompletionsUpdate(True)
                sSQL &= " WHERE ProductID = " & .ProductID.ToString
                ' Live rows only, matching the filter used when gathering affected shifts.
                sSQL &= " AND [ReverseCompletionID] = 0 AND [IsReversed] = 0 AND [ActualQty] > 0 " & vbCrLf
                sSQL &= " AND "
                sSQL &= Me.GetSQL_CurrentFMLCompletionsClause()
                sSQL &= Me.GetSQL_CurrentTraceClause("", True)

            End With

            _sbUpdateScript.Append(sSQL)

            bReturn = True

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    Private Function ProcessFMLCompletions() As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim lRecordsAffected As Long
            ' Describes FML_BatchCardCompletion with CompletionDate in the manufacture-date slot,
            ' so the shared date column name points the update and trace clauses at
            ' CompletionDate.
            Dim typBCC As New clsTableWithBatchDetails
            With typBCC
                .TableName = "FML_BatchCardCompletion"
                .fldProductID = "ProductID"
                .fldSerialBatch = "SerialBatch"
                .fldUseByDate = "UseByDate"
                .fldMfgDate = "CompletionDate"
            End With

            If Not Me.BuildFMLCompletionsScript(typBCC) Then Exit Try
            ' Collects batch card locks through the generic parent query, filtered by ProductID
            ' and the current trace clause on the completion rows.
            bReturn = Me.BuildRecordLocksToCheck(typBCC)
            If bReturn = False Then Exit Try
            ' Day and shift locks for both sides of the move.
            Me.BuildStaffRecordLocksToCheck(_mtypBatchChangeInfo.typCompletion)
            Me.BuildStaffRecordLocksToCheck(_mtypBatchChangeInfo.typNewCompletion)
            ' Shifts are gathered now, while the rows still match the current criteria.
            bReturn = Me.BuildAffectedShifts
            If bReturn = False Then Exit Try

            ' Locks are checked before the confirmation and again after it, since a record can be
            ' locked while the prompt is open.
            If Not Me.CheckAnyRecordLocks Then Exit Try

            Dim eAnswer As MsgBoxResult = _typConnection.chlHandler.MLMsg_Handler("clsModifyTraceabilityFunction_6",
                                                                                   MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
            If eAnswer <> MsgBoxResult.Yes Then Exit Try

            If Not Me.CheckAnyRecordLocks Then Exit Try

            bReturn = Me.RunCompiledScripts(lRecordsAffected)
            If bReturn = False Then Exit Try

            ' Recalculate the Staff hours on the affected machines
            bReturn = ReCalculateStaffHours()
            ' Time cards are reconciled after the commit, outside the transaction; a failure here
            ' returns False with the completion change already saved.
            If bReturn = False Then Exit Try

            ' Log the changes at the batch level
            _typConnection.chlHandler.MLMsg_Handler("clsModifyTraceabilityFunction_5", MsgBoxStyle.Information,
                                                    New String() {Me.GetLogEntryForSingleCompletion(BatchChangeInfo.typCompletion, True), Me.GetLogEntryForSingleCompletion(BatchChangeInfo.typNewCompletion, False),
                                                    lRecordsAffected, BatchChangeInfo.ProductCode})
            ' The result message and log entry follow the recalculation.
            _typConnection.chlHandler.LogError("Modified FML Completion Details", Me.GetModifiedCompletionLogEntry)


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Every discovered table must be named here; an unknown one throws, so no script runs against
    ''' a table whose batch handling has not been set out. Some tables get KeepTimeOnMfgDate, and
    ''' tables that reach the product through a line table get the Link* fields.
    ''' </summary>
    Private Function ValidateBatchRelatedTables() As Boolean
        Dim bReturn As Boolean = False

        Try
            For Each typBatchTable As clsTableWithBatchDetails In _glTablesWithBatchDetails
                Dim bIncludeProductID As Boolean = False

                Select Case typBatchTable.TableName.ToUpper
                    Case "CustomerOrderBatchDetail".ToUpper
                        ' No productID to add
                    Case "FML_BatchCardCompletePart".ToUpper
                        'Do nothing
                    Case "FML_BatchCardOverCompLog".ToUpper
                        'Do nothing
                    Case "FML_BatchCardPartsUsed".ToUpper
                        'Do nothing
                    Case "FML_PositiveReleaseHeader".ToUpper
                        'Do nothing
                    Case "MFG_JobPartsUsed".ToUpper
                        'Do nothing
                    Case "MFG_PickJobBatchBin".ToUpper
                        'Do nothing
                    Case "QA_PropertyValue".ToUpper
                        'Do nothing
                    Case "SalesOrderBatchDetail".ToUpper
                        'Do nothing
                    Case "StockMovementBatchDetail".ToUpper
                        'Do nothing
                    Case "StockRegradeLine".ToUpper
                        'Do nothing
                    Case "StocktakeLine".ToUpper
                        'Do nothing
                    Case "WMS_PackageDetailImport".ToUpper
                        'Do nothing
                    Case "WMS_PackageLine".ToUpper
                        'Do nothing
                    Case "WMS_ProdWHBatchBin".ToUpper
                        'Do nothing
                    Case "WMS_ProdWHBatch".ToUpper
                        'Do nothing
                    Case "WMS_PutAwayBatchBin".ToUpper
                        'Do nothing

                    Case "WMS_StockSnapshotDetail".ToUpper
                        'Do nothing
                    Case "WMS_StockTransaction".ToUpper
                        'Do nothing
                    Case "WMS_StockSnapshotTransaction".ToUpper
                        'Do nothing
                    Case "FML_BatchCardCompletion".ToUpper
                        ' Completion dates here carry a time that the rewrite keeps.
                        typBatchTable.KeepTimeOnMfgDate = True
                    Case "FML_BatchPickJobBatchBin".ToUpper
                        ' The product is on the pick job line, reached through BatchPickJobLineID.
                        typBatchTable.LinkProductTable = "FML_BatchPickJobLine"
                        typBatchTable.linkProductJoinField = "BatchPickJobLineID"
                        typBatchTable.LinkProductField = "ProductID"
                        bIncludeProductID = True
                    Case "MFG_JobCompleteLine".ToUpper
                        typBatchTable.LinkProductTable = "MFG_Job"
                        typBatchTable.linkProductJoinField = "JobID"
                        typBatchTable.LinkProductField = "ProductID"
                        bIncludeProductID = True
                        typBatchTable.KeepTimeOnMfgDate = True
                    Case "PurchaseCreditBatchDetail".ToUpper
                        typBatchTable.LinkProductTable = "PurchaseCreditLine"
                        typBatchTable.linkProductJoinField = "PurchaseCreditLineID"
                        typBatchTable.LinkProductField = "ProductID"
                        bIncludeProductID = True
                    Case "PurchaseOrderBatchDetail".ToUpper
                        typBatchTable.LinkProductTable = "PurchaseOrderLine"
                        typBatchTable.linkProductJoinField = "PurchaseOrderLineID"
                        typBatchTable.LinkProductField = "ProductID"
                        bIncludeProductID = True
                    Case "StockOrderBatch".ToUpper
                        typBatchTable.LinkProductTable = "StockOrderLine"
                        typBatchTable.linkProductJoinField = "StockOrderLineID"
                        typBatchTable.LinkProductField = "ProductID"
                        bIncludeProductID = True
                    Case "StockOrderBatchDetail".ToUpper
                        typBatchTable.LinkProductTable = "StockOrderLine"
                        typBatchTable.linkProductJoinField = "StockOrderLineID"
                        typBatchTable.LinkProductField = "ProductID"
                        bIncludeProductID = True
                    Case "ServerCustomerOrderPickBatches".ToUpper
                        typBatchTable.LinkProductTable = "CustomerOrderLine"
                        typBatchTable.linkProductJoinField = "CustomerOrderLineID "
                        typBatchTable.LinkProductField = "ProductID"
                        bIncludeProductID = True
                    Case "ServerStockOrderReceiptBatches".ToUpper
                        typBatchTable.LinkProductTable = "StockOrderLine"
                        typBatchTable.linkProductJoinField = "StockOrderLineID "
                        typBatchTable.LinkProductField = "ProductID"
                        ' Link fields are set, but the ProductID-column check below is skipped for
                        ' this table.
                        bIncludeProductID = False
                    Case "ServerCustomerOrderBulkPickBatches".ToUpper
                        ' do nothing
                    Case "WMS_StockValuationBatchBin".ToUpper
                        ' do nothing
                    Case "ServerPurchaseOrderBinLine".ToUpper
                        typBatchTable.LinkProductTable = "PurchaseOrderLine"
                        typBatchTable.linkProductJoinField = "PurchaseOrderLineID "
                        typBatchTable.LinkProductField = "ProductID"
                        bIncludeProductID = False
                    Case Else
                        Throw New Exception("Unmanaged table found: " & typBatchTable.TableName & ". Please contact support")
                End Select

                ' A table given a product link must not also have its own ProductID column, since
                ' the builders would then use that column instead of the link.
                If bIncludeProductID AndAlso (typBatchTable.fldProductID <> "") Then
                    Throw New Exception("Unexpected ProductID column found in table: " & typBatchTable.TableName & ". Please contact support")
                End If
            Next

            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Resets per-run state, seeds the script and validates the request for the chosen mode; for
    ''' traceability changes it also replaces the table list with a fresh catalog scan and checks
    ''' every entry.
    ''' </summary>
    Private Function Initialise() As Boolean
        Dim bReturn As Boolean = False

        Try
            _glTablesWithBatchDetails.Clear()
            _glLocksToCheck.Clear()
            ' Length = 0 empties the builder so the previous run's statements are not executed
            ' again.
            _sbUpdateScript.Length = 0
            _glTablesToIgnore.Clear()
            _glTablesToIgnore.Add("CustomerOrderBatch")
            _glTablesToIgnore.Add("PurchaseOrderBatch")
            _glTablesToIgnore.Add("SalesOrderBatch")
            _glTablesToIgnore.Add("StockDespatchLine")
            _glTablesToIgnore.Add("StockReceiptBatch")
            _glTablesToIgnore.Add("WMS_ProductBatch")
            _glTablesToIgnore.Add("ServerCustomerOrderPickTraceOut")

            ' Declarations go first because later statements use the variables.
            Me._sbUpdateScript.AppendLine(GetSQL_GlobalDeclarations)

            Select Case ModifyType
                Case enumModifyType.Undefined
                    Exit Try

                Case enumModifyType.BatchTraceability
                    If Not CheckInputBatchTraceabilityDetails() Then Exit Try
                    ' Replaces the list with a fresh scan; ValidateBatchRelatedTables then sets
                    ' per-table options on these same entries, which the builders read.
                    _glTablesWithBatchDetails = CollectAllBatchRelatedTables()

                    If Not Me.ValidateBatchRelatedTables Then Exit Try

                Case enumModifyType.BatchCardCompletions
                    If Not CheckInputCompletionDetails() Then Exit Try

                Case Else
                    Exit Try

            End Select

            bReturn = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Executes the whole script in one transaction and commits; if execution or commit fails it
    ''' rolls back, reports the connector's error and returns False, so the statements apply
    ''' together or not at all. lRecordsAffected takes the connector's RecordsAffected only on
    ''' success and stays 0 otherwise.
    ''' </summary>
    Private Function RunCompiledScripts(Optional ByRef lRecordsAffected As Long = 0) As Boolean
        Dim bReturn As Boolean = False

        Try
            lRecordsAffected = 0
            bReturn = _typConnection.dbcConnector.BeginTransaction
            ' If the transaction cannot start, nothing has run, so there is nothing to roll back.
            If bReturn = False Then Exit Try
            bReturn = _typConnection.dbcConnector.ExecTransaction(_sbUpdateScript.ToString)
            If bReturn Then
                bReturn = _typConnection.dbcConnector.CommitTransaction
            End If

            If bReturn = False Then
                _typConnection.dbcConnector.RollbackTransaction()
                _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                lRecordsAffected = _typConnection.dbcConnector.RecordsAffected
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Requires a product, the new values required by the product's traceability settings, and a
    ''' difference between the old and new serial sets; only the new set is checked for required
    ''' values.
    ''' </summary>
    Private Function CheckInputBatchTraceabilityDetails() As Boolean

        Dim bCanProceed As Boolean = False
        Try
            With _mtypBatchChangeInfo
                If .ProductID = 0 Then Exit Try
                If CheckTraceability(False, True) = False Then Exit Try
                ' Check that the new and old batch details are different
                If .typSerial.Equals(.typNewSerial) Then
                    Exit Try
                End If
            End With

            bCanProceed = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCanProceed
    End Function

    ''' <summary>
    ''' Requires a product, a complete new completion set, and a difference between old and new in
    ''' work centre, shift or date.
    ''' </summary>
    Private Function CheckInputCompletionDetails() As Boolean

        Dim bCanProceed As Boolean = False
        Try
            With _mtypBatchChangeInfo
                If .ProductID = 0 Then Exit Try
                If Me.CheckNewCompletionValues <> True Then Exit Try
                ' Check that the new and old batch details are different
                If .typCompletion.Equals(.typNewCompletion) Then
                    Exit Try
                End If
            End With

            bCanProceed = True
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bCanProceed
    End Function


    ''' <summary>
    ''' Checks that there are no Stocktake records under the details provided
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AnyRecordsInStocktake() As Boolean
        ' in all cases we don't want to change the traceability in this function
        ' either it is in Stocktake, or there is an error: in either case we mustn't allow it to be changed,
        ' so to be safe return true
        Try
            Dim sSQL As String = ""
            Dim ds As DataSet

            ' Looks for one bin row of this product that is in a stocktake and carries the current
            ' values, matched like GetSQL_CurrentTraceClause but on fixed column names. An empty
            ' result (DatasetIsEmpty True) is the only path that returns False.
            sSQL = "SELECT TOP 1 WMS_ProdWHBatchBin.ID "
            sSQL &= "FROM WMS_ProdWHBatchBin "
            sSQL &= " WHERE ProductID = " & _mtypBatchChangeInfo.ProductID
            sSQL &= " AND InStocktake = " & 1
            With _mtypBatchChangeInfo.typSerial
                If .UseNullUseByDate Then
                    sSQL &= " AND UseByDate IS NULL " & vbCrLf
                ElseIf .UseByDate.HasValue Then
                    sSQL &= " AND DATEDIFF(d, UseByDate, " & _typConnection.dbcConnector.Date2SQL(.UseByDate.Value) & ")=0 " & vbCrLf
                End If

                If .UseNullMfgDate Then
                    sSQL &= "AND MfgDate IS NULL " & vbCrLf
                ElseIf .MfgDate.HasValue Then
                    sSQL &= " AND DATEDIFF(d, MfgDate, " & _typConnection.dbcConnector.Date2SQL(.MfgDate.Value) & ")=0 " & vbCrLf
                End If

                If .UseNullSerialBatch Then
                    sSQL &= "AND Serial_Batch = " & _typConnection.dbcConnector.Str2SQL(.SerialBatch) & vbCrLf
                ElseIf .SerialBatch.Length > 0 Then
                    sSQL &= "AND Serial_Batch = " & _typConnection.dbcConnector.Str2SQL(.SerialBatch) & vbCrLf
                End If
            End With

            ds = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True

                Case TrueFalseErrorType.False
                    Return True

                Case TrueFalseErrorType.True
                    Return False

                Case Else
                    ' do nothing
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Checks that there are no orders, not at the shipping states, with stock that has been assigned but not shipped in the table
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AnyRecordsInAssignedCustomerOrder() As Boolean
        ' in all cases we don't want to change the traceability in this function
        ' either it is in Assigned Qty at an order that has not shipped, or there is an error: in either case we mustn't allow it to be changed,
        ' so to be safe return true
        Try
            Dim sSQL As String = ""
            Dim ds As DataSet

            ' Looks for one customer order, in either of two statuses read from
            ' CUSTOMER_ORDER_PHYSICAL_STATUS and with AssignedToID above 0, whose batch details
            ' point at a bin row of this product with the current values. When one is found its
            ' number is shown as OrderNo-BackOrderNo and True is returned.
            sSQL = "SELECT TOP 1 WMS_ProdWHBatchBin.ID, CustomerOrder.OrderNo + '-' + CustomerOrder.BackOrderNo AS OrderNo "
            sSQL &= "FROM WMS_ProdWHBatchBin "
            sSQL &= " INNER JOIN CustomerOrderBatchDetail ON CustomerOrderBatchDetail.ProdWHBatchBinID = WMS_Prodwhbatchbin.ID"
            sSQL &= " INNER JOIN CustomerOrder ON CustomerOrder.ID = CustomerOrderBatchDetail.CustomerOrderID "
            sSQL &= " WHERE WMS_ProdWHBatchBin.ProductID = " & _mtypBatchChangeInfo.ProductID
            With _mtypBatchChangeInfo.typSerial
                If .UseNullUseByDate Then
                    sSQL &= " AND WMS_ProdWHBatchBin.UseByDate IS NULL " & vbCrLf
                ElseIf .UseByDate.HasValue Then
                    sSQL &= " AND DATEDIFF(d, WMS_ProdWHBatchBin.UseByDate, " & _typConnection.dbcConnector.Date2SQL(.UseByDate.Value) & ")=0 " & vbCrLf
                End If

                If .UseNullMfgDate Then
                    sSQL &= "AND WMS_ProdWHBatchBin.MfgDate IS NULL " & vbCrLf
                ElseIf .MfgDate.HasValue Then
                    sSQL &= " AND DATEDIFF(d, WMS_ProdWHBatchBin.MfgDate, " & _typConnection.dbcConnector.Date2SQL(.MfgDate.Value) & ")=0 " & vbCrLf
                End If

                If .UseNullSerialBatch Then
                    sSQL &= "AND WMS_ProdWHBatchBin.Serial_Batch = " & _typConnection.dbcConnector.Str2SQL(.SerialBatch) & vbCrLf
                ElseIf .SerialBatch.Length > 0 Then
                    sSQL &= "AND WMS_ProdWHBatchBin.Serial_Batch = " & _typConnection.dbcConnector.Str2SQL(.SerialBatch) & vbCrLf
                End If
            End With

            sSQL &= " AND CustomerOrder.OperationalStatusID IN (" & clsParamVar.GetID(_typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 3, ManageParameters.ReturnTypes.NumField1, False)
            sSQL &= " , " & clsParamVar.GetID(_typConnection, "CUSTOMER_ORDER_PHYSICAL_STATUS", 4, ManageParameters.ReturnTypes.NumField1, False) & ")"
            sSQL &= " AND CustomerOrder.AssignedToID > 0 "
            ' For serialised products only picked detail lines count. Traceability must be set; if
            ' it is Nothing the exception is reported and True returned.
            If _mtypBatchChangeInfo.Traceability.IsSerialised Then
                sSQL &= " AND CustomerOrderBatchDetail.PickedFlag = " & 1
            End If

            ds = _typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case _typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case TrueFalseErrorType.Error
                    _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True

                Case TrueFalseErrorType.False
                    _typConnection.chlHandler.MLMsg_Handler("clsModifyTraceabilityFunction_7", MsgBoxStyle.Exclamation, New String() {ds.Tables(0).Rows(0)("OrderNo").ToString})
                    Return True

                Case TrueFalseErrorType.True
                    Return False

                Case Else
                    ' do nothing
            End Select

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Reconciles batch time cards for each affected shift using the date part of its start,
    ''' stopping at the first failure. An empty list returns True.
    ''' </summary>
    Private Function ReCalculateStaffHours() As Boolean
        Dim bResult As Boolean = True

        Try
            For Each objAffectedWCShift As clsBatchCardCompletion.WCShift In _glAffectedShifts
                bResult = clsTimeCard.ReconcileShiftBatchTimeCards(objAffectedWCShift.dtDateShiftStart.Date, objAffectedWCShift.lWorkCentreID, objAffectedWCShift.lShiftID, False, _typConnection, False)
                If Not bResult Then Exit For
            Next

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bResult
    End Function

#End Region

End Class
