' Maps rows of the FMS_JournalHeader table to and from cls_FMS_JournalHeader objects and builds
' the T-SQL that reads, inserts, updates, approves and deletes them. Most Shared methods only
' return SQL text. InsertFMS_JournalHeader, UpdateFMS_JournalHeader, Remove_IfEmptyJournal and the
' GetFMS_JournalHeader overloads run that text through the dbcConnector held in clsConnectionVars.
' Reads go from GetSQL_FMS_JournalHeader to GetDataSet to Populate_FMS_JournalHeader. Failures are
' passed to chlHandler.Err_Handler rather than thrown, so callers get a blank object, False, or an
' SQL string that calls LogCriticalError. GetDetails serves the AdvancedTextBox lookup by
' resolving one header from its ID, FolioNo or description.
Imports AdvancedTextBox.eSearchField
Imports DBConnector.TrueFalseErrorType

''' <summary>
''' GetDetails is the only instance member; everything else is Shared, so an instance is needed only
''' where the iGetDetails interface is consumed.
''' </summary>
Public Class clsJournalHeader
    Implements AdvancedTextBox.iGetDetails


    ''' <summary>
    ''' Copies row lRow of the first table into a new object and always returns that object, so an
    ''' empty dataset or a failure yields one with default field values. The SELECT from
    ''' GetSQL_FMS_JournalHeader must supply every column named here.
    ''' </summary>
    Public Shared Function Populate_FMS_JournalHeader(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_JournalHeader

        Dim datRow As DataRow
        Dim typFMS_JournalHeader As New cls_FMS_JournalHeader
        ' ReDim to -1 leaves JournalDetail as a zero-length array rather than Nothing, so its
        ' Length can be read at once.
        ReDim typFMS_JournalHeader.JournalDetail(-1)

        Try
            ' DatasetIsEmpty is tested twice: an Error result goes to the handler below, and only
            ' a non-empty dataset is mapped, so an empty one falls through to the blank object.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) <> DBConnector.TrueFalseErrorType.Error Then
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = False Then

                    ' lRow defaults to 0, the first row. An index at or past Rows.Count raises,
                    ' and the Catch reports it.
                    datRow = dtsDataset.Tables(0).Rows(lRow)

                    ' Only the date columns have DBNull guards. The other non-string columns are
                    ' assigned as they come, so the row must hold values there; a failed
                    ' conversion jumps to the Catch, and the object comes back with only the
                    ' fields set so far.
                    typFMS_JournalHeader.ID = datRow.Item("ID")
                    ' ToString turns a DBNull text column into an empty string instead of failing.
                    typFMS_JournalHeader.JournalNo = datRow.Item("JournalNo").ToString
                    typFMS_JournalHeader.FolioNo = datRow.Item("FolioNo").ToString
                    typFMS_JournalHeader.JournalTypeID = datRow.Item("JournalTypeID")
                    typFMS_JournalHeader.JournalReference = datRow.Item("JournalReference").ToString
                    typFMS_JournalHeader.ReverseJournalReferenceID = datRow.Item("ReverseJournalReferenceID")
                    typFMS_JournalHeader.JournalDescription = datRow.Item("JournalDescription").ToString
                    typFMS_JournalHeader.ReviewProcessStatusID = datRow.Item("ReviewProcessStatusID")
                    typFMS_JournalHeader.Amount = datRow.Item("Amount")
                    typFMS_JournalHeader.GL_PeriodID = datRow.Item("GL_PeriodID")
                    ' A NULL date leaves the property at its default rather than failing the
                    ' conversion.
                    If IsDBNull(datRow.Item("JournalDate")) = False Then typFMS_JournalHeader.JournalDate = datRow.Item("JournalDate")
                    If IsDBNull(datRow.Item("CreatedDate")) = False Then typFMS_JournalHeader.CreatedDate = datRow.Item("CreatedDate")
                    typFMS_JournalHeader.CreatedByID = datRow.Item("CreatedByID")
                    If IsDBNull(datRow.Item("ApprovedDate")) = False Then typFMS_JournalHeader.ApprovedDate = datRow.Item("ApprovedDate")
                    typFMS_JournalHeader.ApprovedByID = datRow.Item("ApprovedByID")
                    If IsDBNull(datRow.Item("PostedDate")) = False Then typFMS_JournalHeader.PostedDate = datRow.Item("PostedDate")
                    typFMS_JournalHeader.PostedByID = datRow.Item("PostedByID")
                    typFMS_JournalHeader.BatchNo = datRow.Item("BatchNo").ToString
                    typFMS_JournalHeader.Active = datRow.Item("Active")
                    typFMS_JournalHeader.IsBankRec = datRow.Item("IsBankRec")
                    If IsDBNull(datRow.Item("LastUpdateDate")) = False Then typFMS_JournalHeader.LastUpdateDate = datRow.Item("LastUpdateDate")
                    typFMS_JournalHeader.LastUpdateByID = datRow.Item("LastUpdateByID")
                    typFMS_JournalHeader.SalePurchaseFlag = datRow.Item("SalePurchaseFlag")
                    typFMS_JournalHeader.TaxInclusiveFlag = datRow.Item("TaxInclusiveFlag")
                    typFMS_JournalHeader.TaxAmount = datRow.Item("TaxAmount")
                    typFMS_JournalHeader.TaxOverrideFlag = datRow.Item("TaxOverrideFlag")

                    datRow = Nothing
                End If
            Else
                typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException,
                    MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typFMS_JournalHeader

    End Function

    ''' <summary>
    ''' Builds the full-row UPDATE, executes it, and returns True only when ExecSQL succeeds. If the
    ''' builder failed, the LogCriticalError string it returned is what gets executed.
    ''' </summary>
    Public Shared Function UpdateFMS_JournalHeader(ByVal typFMS_JournalHeader As cls_FMS_JournalHeader, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_FMS_JournalHeader(typFMS_JournalHeader, typConnection)
            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException,
                    MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    Public Shared Function InsertFMS_JournalHeader(ByVal typFMS_JournalHeader As cls_FMS_JournalHeader, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Insert_FMS_JournalHeader(typFMS_JournalHeader, True, typConnection)

            If typConnection.dbcConnector.ExecSQL(strSQL) Then
                bReturn = True
            Else
                typConnection.chlHandler.Err_Handler(
                    Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException,
                    MsgBoxStyle.Critical)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    Public Shared Function GetSQL_Insert_FMS_JournalHeader(ByVal typFMS_JournalHeader As cls_FMS_JournalHeader, ByVal bDeclareFolioNo As Boolean, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            If bDeclareFolioNo Then
                sSQL &= " DECLARE  @FolioNo  AS NVARCHAR(50) "
            End If
            ' The text from GetFolioNo is wrapped in parentheses as a scalar subquery, so the
            ' server computes the folio number when the batch runs, in the same batch as the
            ' INSERT. The subquery must return at most one row.
            sSQL &= " SET  @FolioNo  = (" & clsJournalFunction.GetFolioNo(typConnection) & ") " & vbNewLine

            With typFMS_JournalHeader
                sSQL &= " INSERT INTO [FMS_JournalHeader] "
                sSQL &= " ( "
                sSQL &= "  [JournalNo] "
                sSQL &= ", [FolioNo] "
                sSQL &= ", [JournalTypeID] "
                sSQL &= ", [JournalReference] "
                sSQL &= ", [ReverseJournalReferenceID] "
                sSQL &= ", [JournalDescription] "
                sSQL &= ", [ReviewProcessStatusID] "
                sSQL &= ", [Amount] "
                sSQL &= ", [GL_PeriodID] "
                sSQL &= ", [JournalDate] "
                sSQL &= ", [CreatedDate] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [ApprovedDate] "
                sSQL &= ", [ApprovedByID] "
                sSQL &= ", [PostedByID] "
                sSQL &= ", [BatchNo] "
                sSQL &= ", [Active] "
                sSQL &= ", [IsBankRec] "
                sSQL &= ", [LastUpdateDate] "
                sSQL &= ", [LastUpdateByID] "
                sSQL &= ", [SalePurchaseFlag] "
                sSQL &= ", [TaxInclusiveFlag] "
                sSQL &= ", [TaxAmount] "
                sSQL &= ", [TaxOverrideFlag] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' The object's FolioNo is ignored here. The value written is @FolioNo, and
                ' PostedDate is not inserted at all.
                sSQL &= " " & typConnection.dbcConnector.Str2SQL(.JournalNo)
                sSQL &= ",  @FolioNo "
                sSQL &= ", " & .JournalTypeID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.JournalReference)
                sSQL &= ", " & .ReverseJournalReferenceID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.JournalDescription)
                sSQL &= ", " & .ReviewProcessStatusID
                ' InvariantCulture keeps the decimal point a dot. For example, 1234.5 becomes
                ' 1234.5 rather than 1234,5 under a comma-decimal culture, which SQL would read as
                ' two values.
                sSQL &= ", " & Convert.ToString(.Amount, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & .GL_PeriodID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.JournalDate)
                ' CreatedDate comes from the server clock, so the object's CreatedDate is not used
                ' on insert.
                sSQL &= ", getdate() "
                sSQL &= ", " & .CreatedByID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
                sSQL &= ", " & .ApprovedByID
                sSQL &= ", " & .PostedByID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.BatchNo)
                ' CInt turns each flag into a numeric literal. A VB Boolean True gives -1, which a
                ' bit column stores as 1.
                sSQL &= ", " & CInt(.Active)
                sSQL &= ", " & CInt(.IsBankRec)
                sSQL &= ", getdate() "
                ' LastUpdateByID is written from CreatedByID, so a new row names its creator as
                ' its last updater.
                sSQL &= ", " & .CreatedByID
                sSQL &= ", " & .SalePurchaseFlag
                sSQL &= ", " & CInt(.TaxInclusiveFlag)
                sSQL &= ", " & Convert.ToString(.TaxAmount, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", " & CInt(.TaxOverrideFlag)
                sSQL &= " ) "
            End With

        Catch excError As Exception
            ' On failure the returned text runs LogCriticalError with the method name, so a caller
            ' that executes the string logs the failure instead of running a half-built statement.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Rewrites every editable column of the row whose ID matches. JournalNo, FolioNo and
    ''' PostedDate are left as they are, and LastUpdateDate takes the server clock. CreatedDate is
    ''' written back from the object, so the object should come from Populate_FMS_JournalHeader or
    ''' otherwise hold the stored value.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_JournalHeader(ByVal typFMS_JournalHeader As cls_FMS_JournalHeader, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typFMS_JournalHeader
                sSQL = " UPDATE [FMS_JournalHeader] "
                sSQL &= " SET "
                sSQL &= "  [JournalTypeID] = " & .JournalTypeID
                sSQL &= ", [JournalReference] = " & typConnection.dbcConnector.Str2SQL(.JournalReference)
                sSQL &= ", [ReverseJournalReferenceID] = " & .ReverseJournalReferenceID
                sSQL &= ", [JournalDescription] = " & typConnection.dbcConnector.Str2SQL(.JournalDescription)
                sSQL &= ", [ReviewProcessStatusID] = " & .ReviewProcessStatusID
                sSQL &= ", [Amount] = " & Convert.ToString(.Amount, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [GL_PeriodID] = " & .GL_PeriodID
                sSQL &= ", [JournalDate] = " & typConnection.dbcConnector.Date2SQL(.JournalDate)
                sSQL &= ", [CreatedDate] = " & typConnection.dbcConnector.Date2SQL(.CreatedDate)
                sSQL &= ", [CreatedByID] = " & .CreatedByID
                sSQL &= ", [LastUpdateDate] = getdate() "
                sSQL &= ", [LastUpdateByID] = " & .LastUpdateByID
                sSQL &= ", [ApprovedDate] = " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
                sSQL &= ", [ApprovedByID] = " & .ApprovedByID
                sSQL &= ", [PostedByID] = " & .PostedByID
                sSQL &= ", [BatchNo] = " & typConnection.dbcConnector.Str2SQL(.BatchNo)
                sSQL &= ", [Active] = " & CInt(.Active)
                sSQL &= ", [IsBankRec] = " & CInt(.IsBankRec)
                sSQL &= ", [SalePurchaseFlag] = " & .SalePurchaseFlag
                sSQL &= ", [TaxInclusiveFlag] = " & CInt(.TaxInclusiveFlag)
                sSQL &= ", [TaxAmount] = " & Convert.ToString(.TaxAmount, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TaxOverrideFlag] = " & CInt(.TaxOverrideFlag)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' .ID is concatenated as a literal, and this condition is the only filter on the
                ' statement.
                sSQL &= .ID
            End With

        Catch excError As Exception
            ' Same fallback as the insert builder: a logging EXEC replaces the partial UPDATE.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Unlike GetSQL_Update_FMS_JournalHeader, this writes FolioNo from the object. It leaves
    ''' JournalNo, JournalReference, JournalDescription, BatchNo, IsBankRec and PostedDate
    ''' unchanged.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_JournalHeader_NonML(ByVal typFMS_JournalHeader As cls_FMS_JournalHeader, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typFMS_JournalHeader
                sSQL = " UPDATE [FMS_JournalHeader] "
                sSQL &= " SET "
                sSQL &= "  [FolioNo] = " & typConnection.dbcConnector.Str2SQL(.FolioNo)
                sSQL &= ", [JournalTypeID] = " & .JournalTypeID
                sSQL &= ", [ReverseJournalReferenceID] = " & .ReverseJournalReferenceID
                sSQL &= ", [ReviewProcessStatusID] = " & .ReviewProcessStatusID
                sSQL &= ", [Amount] = " & Convert.ToString(.Amount, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [GL_PeriodID] = " & .GL_PeriodID
                sSQL &= ", [JournalDate] = " & typConnection.dbcConnector.Date2SQL(.JournalDate)
                sSQL &= ", [CreatedDate] = " & typConnection.dbcConnector.Date2SQL(.CreatedDate)
                sSQL &= ", [CreatedByID] = " & .CreatedByID
                sSQL &= ", [LastUpdateDate] = getdate() "
                sSQL &= ", [LastUpdateByID] = " & .LastUpdateByID
                sSQL &= ", [ApprovedDate] = " & typConnection.dbcConnector.Date2SQL(.ApprovedDate)
                sSQL &= ", [ApprovedByID] = " & .ApprovedByID
                sSQL &= ", [PostedByID] = " & .PostedByID
                sSQL &= ", [Active] = " & CInt(.Active)
                sSQL &= ", [SalePurchaseFlag] = " & .SalePurchaseFlag
                sSQL &= ", [TaxInclusiveFlag] = " & CInt(.TaxInclusiveFlag)
                sSQL &= ", [TaxAmount] = " & Convert.ToString(.TaxAmount, Globalization.CultureInfo.InvariantCulture)
                sSQL &= ", [TaxOverrideFlag] = " & CInt(.TaxOverrideFlag)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Removes only the header row with this ID and does not execute the statement. Detail rows are
    ''' not touched; Remove_IfEmptyJournal is the path that checks for them first.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_JournalHeader(ByVal typFMS_JournalHeader As cls_FMS_JournalHeader, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_JournalHeader] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_JournalHeader.ID

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Selects the 26 columns that Populate_FMS_JournalHeader reads by name, so a column removed
    ''' here makes that method fail. sCondition is appended as-is after FROM, so it must carry its
    ''' own leading space and WHERE or ORDER BY keyword. An empty sCondition returns every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_JournalHeader(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [JournalNo] "
            sSQL &= ", [FolioNo] "
            sSQL &= ", [JournalTypeID] "
            sSQL &= ", [JournalReference] "
            sSQL &= ", [ReverseJournalReferenceID] "
            sSQL &= ", [JournalDescription] "
            sSQL &= ", [ReviewProcessStatusID] "
            sSQL &= ", [Amount] "
            sSQL &= ", [GL_PeriodID] "
            sSQL &= ", [JournalDate] "
            sSQL &= ", [CreatedDate] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [LastUpdateDate] "
            sSQL &= ", [LastUpdateByID] "
            sSQL &= ", [ApprovedDate] "
            sSQL &= ", [ApprovedByID] "
            sSQL &= ", [PostedDate] "
            sSQL &= ", [PostedByID] "
            sSQL &= ", [BatchNo] "
            sSQL &= ", [Active] "
            sSQL &= ", [IsBankRec] "
            sSQL &= ", [SalePurchaseFlag] "
            sSQL &= ", [TaxInclusiveFlag] "
            sSQL &= ", [TaxAmount] "
            sSQL &= ", [TaxOverrideFlag] "
            sSQL &= " FROM [FMS_JournalHeader] "
            sSQL &= sCondition

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Delegates to the string overload with a WHERE on ID. An ID that matches nothing yields the
    ''' blank object from Populate_FMS_JournalHeader.
    ''' </summary>
    Shared Function GetFMS_JournalHeader(ByVal lFMS_JournalHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_JournalHeader

        Dim typFMS_JournalHeader As New cls_FMS_JournalHeader

        Try
            typFMS_JournalHeader = GetFMS_JournalHeader(" WHERE [ID] = " & lFMS_JournalHeaderID, typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typFMS_JournalHeader

    End Function

    ''' <summary>
    ''' When the clause matches several rows, only row 0 is mapped. With no ORDER BY, the server
    ''' decides which row comes first.
    ''' </summary>
    Shared Function GetFMS_JournalHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_JournalHeader

        Dim typFMS_JournalHeader As New cls_FMS_JournalHeader

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_FMS_JournalHeader(typConnection, sSearchClause)
            typFMS_JournalHeader = Populate_FMS_JournalHeader(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typFMS_JournalHeader

    End Function

    ''' <summary>
    ''' Returns three UPDATE statements for one header, separated only by newlines, which SQL Server
    ''' runs in sequence as one batch. They recompute Amount, set DocumentPeriodID, and set
    ''' ForwardDatedDocsFlag.
    ''' </summary>
    Public Shared Function GetSQL_UpdateAmountAndDate(ByVal dAmount As Decimal, ByVal lJournalHeaderID As Long, ByVal dteJournalDate As Date, ByVal lGLPeriodID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " UPDATE [FMS_JournalHeader] " & vbNewLine
            sSQL &= " SET " & vbNewLine
            ' The LEFT JOIN leaves Lines.Amount NULL when the header has no positive detail lines,
            ' and the CASE turns that into 0 rather than writing NULL.
            sSQL &= " [Amount] = ROUND(CASE WHEN Lines.Amount IS NULL THEN 0 ELSE Lines.Amount END,2) " & vbNewLine
            ' JournalDate and GL_PeriodID change together only when ValidDate accepts the date.
            ' Otherwise both keep their stored values, so the period stays matched to the date.
            If gcmlFunction.ValidDate(dteJournalDate) Then
                sSQL &= ", [JournalDate] = " & typConnection.dbcConnector.Date2SQL(dteJournalDate) & vbNewLine
                sSQL &= ", [GL_PeriodID] = " & lGLPeriodID & vbNewLine
            End If
            sSQL &= " FROM FMS_JournalHeader " & vbNewLine
            sSQL &= " LEFT JOIN ( " & vbNewLine
            ' Each positive line is converted by dividing by its ExchangeRate and rounding to 2
            ' places, unless the rate is 0. For example, lines of 100 at rate 2, 50 at rate 0 and
            ' -150 at rate 1 sum to 50 + 50 = 100, since the negative line is excluded.
            sSQL &= "   SELECT SUM(CASE WHEN ExchangeRate <> 0 THEN ROUND(Amount / ExchangeRate, 2) ELSE Amount END) AS Amount " & vbNewLine
            sSQL &= "   , JournalHeaderID " & vbNewLine
            sSQL &= "   FROM FMS_JournalDetail "
            sSQL &= "   WHERE Amount > 0 AND JournalHeaderID = " & lJournalHeaderID & vbNewLine
            sSQL &= "   GROUP BY JournalHeaderID " & vbNewLine
            sSQL &= " ) AS Lines ON Lines.JournalHeaderID = FMS_JournalHeader.ID " & vbNewLine
            sSQL &= " WHERE " & vbNewLine
            sSQL &= " [ID] = " & lJournalHeaderID & vbNewLine

            ' DocumentPeriodID takes the one period shared by all distribution lines, or 0 when
            ' they differ. For example, periods 5 and 5 give 5, while 5 and 6 give 0. With no
            ' lines, MIN and MAX are NULL, the comparison is not true, and the result is 0. MIN
            ' and MAX skip NULL periods.
            sSQL &= " UPDATE [FMS_JournalHeader] " & vbNewLine
            sSQL &= " SET DocumentPeriodID = " & vbNewLine
            sSQL &= "   (SELECT CASE WHEN MIN(DocumentPeriodID) = MAX(DocumentPeriodID) THEN MIN(DocumentPeriodID) ELSE 0 END " & vbNewLine
            sSQL &= "   FROM FMS_DistributionDetail " & vbNewLine
            sSQL &= "   WHERE JournalHeaderID = [FMS_JournalHeader].ID) " & vbNewLine
            sSQL &= " WHERE ID = " & lJournalHeaderID & vbNewLine

            ' Sets ForwardDatedDocsFlag to 1 when any distribution line has a GL_PeriodID different
            ' from its DocumentPeriodID, else 0. A line with NULL in either column counts as
            ' different. With no lines SUM is NULL, so the result is 0.
            sSQL &= " UPDATE [FMS_JournalHeader] " & vbNewLine
            sSQL &= " SET ForwardDatedDocsFlag = " & vbNewLine
            sSQL &= "   CASE WHEN " & vbNewLine
            sSQL &= "     (SELECT SUM(CASE WHEN GL_PeriodID = DocumentPeriodID THEN 0 ELSE 1 END) AS DiffCount " & vbNewLine
            sSQL &= "     FROM FMS_DistributionDetail " & vbNewLine
            sSQL &= "     WHERE JournalHeaderID = [FMS_JournalHeader].ID) > 0 THEN 1 " & vbNewLine
            sSQL &= "     ELSE 0 " & vbNewLine
            sSQL &= "   END " & vbNewLine
            sSQL &= " WHERE ID = " & lJournalHeaderID & vbNewLine

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Sets the review status without checking the current one. lUserID defaults to 0, so
    ''' LastUpdateByID becomes 0 when the caller omits it.
    ''' </summary>
    Public Shared Function GetSQL_UpdateJournalStatus(ByVal lJournalID As Long, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lUserID As Long = 0) As String

        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE [FMS_JournalHeader] "
            sSQL &= "SET [ReviewProcessStatusID] = " & lStatusID
            sSQL &= ", [LastUpdateDate] = getdate()"
            sSQL &= ", [LastUpdateByID] =" & lUserID
            sSQL &= " WHERE [ID] = " & lJournalID & " " & vbNewLine

        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The extra condition on ReviewProcessStatusID means the row changes only while it still has
    ''' lExistStatusID. If its status has already moved on, the statement affects zero rows. The
    ''' approver is taken from chlHandler.UserID, not from a parameter.
    ''' </summary>
    Public Shared Function GetSQL_ApproveJournal(ByVal lJournalID As Long, ByVal lApprovedStatusID As Long, ByVal lExistStatusID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE [FMS_JournalHeader] "
            sSQL &= "SET [ReviewProcessStatusID] = " & lApprovedStatusID
            sSQL &= ", ApprovedByID = " & typConnection.chlHandler.UserID
            sSQL &= ", ApprovedDate = GetDate() "
            sSQL &= " WHERE [ID] = " & lJournalID & " " & vbNewLine
            sSQL &= " AND [ReviewProcessStatusID] = " & lExistStatusID
        Catch excError As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Searching by ID uses lID alone. Searching by Code or Description matches FolioNo or
    ''' JournalDescription exactly, optionally narrowed by sSearch1 as a JournalTypeID. On a single
    ''' match it fills the ByRef lID, sCode and sDescription and returns True.
    ''' </summary>
    Public Function GetDetails(
        ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String,
        ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField,
        ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean _
        Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim strSQL As String = ""

            strSQL = " SELECT "
            ' TOP 2 is enough to tell a unique match from an ambiguous one without fetching every
            ' match.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then _
                strSQL &= " TOP 2 "
            strSQL &= "  [ID], "
            strSQL &= "  [FolioNo], "
            strSQL &= "  [JournalDescription] "
            strSQL &= " FROM [FMS_JournalHeader] "
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                strSQL &= " WHERE [ID] = " & lID
            Else 'start condition
                strSQL &= " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        strSQL &= " [FolioNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        strSQL &= " [JournalDescription] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                If sSearch1 <> "" Then
                    ' Val reads the leading number, so "12ab" gives 12 and "abc" gives 0. The
                    ' latter filters on JournalTypeID 0.
                    strSQL &= " AND [JournalTypeID] = " & CLng(Val(sSearch1))
                End If
            End If
            Dim dtsData As DataSet

            dtsData = chlHandler.DatabaseObject.GetDataSet(strSQL)

            ' No rows is reported through the handler and returns False.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                Case True
                    chlHandler.Err_Handler(
                        Reflection.MethodBase.GetCurrentMethod.Name,
                        chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    GetDetails = False
                Case False
                    ' Two rows means the code or description is ambiguous, so False is returned
                    ' with no message and the ByRef values are left unchanged.
                    If dtsData.Tables(0).Rows.Count > 1 Then
                        GetDetails = False
                    Else
                        sCode = dtsData.Tables(0).Rows(0).Item("FolioNo")
                        sDescription = dtsData.Tables(0).Rows(0).Item("JournalDescription")
                        lID = dtsData.Tables(0).Rows(0).Item("ID")
                        GetDetails = True
                    End If
            End Select

        Catch exCurrent As Exception
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, exCurrent, MsgBoxStyle.Critical)
            GetDetails = False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the header only when it has no detail rows. Returns True only after the DELETE
    ''' executes; it returns False when details exist, when the check query gives nothing, or when
    ''' the delete fails.
    ''' </summary>
    Public Shared Function Remove_IfEmptyJournal(lJournalHeaderID As Long, typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False
        Try
            Dim StrSQL As String = ""
            Dim dtsDeleteJournal As New DataSet
            ''Chk if there is no journal detail record existsin Db 
            ''if found no then need to delete the journal header
            StrSQL = "SELECT isnull(MAX(ID),0) from FMS_JournalDetail WHERE JournalHeaderID = " & _
                lJournalHeaderID
            ' ISNULL(MAX(ID),0) always yields one row. It holds 0 when no detail exists for the
            ' header, and otherwise the highest detail ID.
            dtsDeleteJournal = typConnection.dbcConnector.GetDataSet(StrSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDeleteJournal) = DBConnector.TrueFalseErrorType.False Then
                ' A value above 0 means at least one detail line is still attached, so the header
                ' is kept.
                If dtsDeleteJournal.Tables(0).Rows(0)(0) > 0 Then
                    Return False
                    'if still record exists then no need to delete the journal header.. just skip
                Else
                    'No record found then proceed to delete from journalHeader table also
                End If
            Else
                Return False
            End If

            ' This point is reached only after the check has found no detail rows.
            StrSQL = "DELETE FMS_JournalHeader where ID = " & lJournalHeaderID
            If typConnection.dbcConnector.ExecSQL(StrSQL) Then
                Return True
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
        Return blnReturn
    End Function

End Class
