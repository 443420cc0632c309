''' <summary>
''' Maps rows of the DWZ_Builder_Field table to and from cls_DWZ_Builder_Field objects, and converts
''' between three ways of naming a column type. Reads go through GetSQL_DWZ_Builder_Field with a
''' caller-supplied clause, then dbcConnector.GetDataSet, then Populate_DWZ_Builder_FieldList, which
''' copies columns into objects. Writes go through SaveDWZ_Builder_Field, which looks the ID up
''' first and then calls Insert or Update; each of these builds SQL text with a GetSQL_ builder and
''' runs it with ExecTransaction. Every method takes the same clsConnectionVars: its connector runs
''' the SQL and holds the last error, and its handler receives every report, because these methods
''' catch failures and return defaults rather than throw. The shared type helpers map
''' enumSQLDataType to T-SQL column text and to a broad category, and parse type names given as
''' text.
''' </summary>
Public Class clsDWZ_Builder_Field
#Region "SQL Helpers"

    ''' <summary>
    ''' Builds one object per row of the first table and returns them in row order. An empty dataset
    ''' gives an empty list. A connector error is reported and also gives an empty list. A
    ''' conversion failure on any row is caught and reported, and the objects added before that row
    ''' are still returned, so the result can be a partial list.
    ''' </summary>
    Public Shared Function Populate_DWZ_Builder_FieldList(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_DWZ_Builder_Field)
        Dim lrtnList As New List(Of cls_DWZ_Builder_Field)

        Try
            ' DatasetIsEmpty returns a three-way result; the True (empty) case has no branch here,
            ' so it falls through with the list still empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    For Each drwData As DataRow In dtsDataset.Tables(0).Rows
                        Dim typDWZ_Builder_Field As New cls_DWZ_Builder_Field

                        typDWZ_Builder_Field.ID = drwData("ID")
                        typDWZ_Builder_Field.DWZBuilderViewID = drwData("DWZBuilderViewID")
                        typDWZ_Builder_Field.DWZBuilderID = drwData("DWZBuilderID")
                        ' ToString turns a DBNull text column into an empty string instead of
                        ' failing the assignment.
                        typDWZ_Builder_Field.Name = drwData("Name").ToString
                        typDWZ_Builder_Field.FieldAlias = drwData("FieldAlias").ToString
                        ' Val turns the column value into a Double, and Math.Abs makes it
                        ' non-negative, so a flag stored as -1 is read as 1 and 0 stays 0; the
                        ' same pattern is used for every flag column below.
                        typDWZ_Builder_Field.IncludeInSearch = Math.Abs(Val(drwData("IncludeInSearch")))
                        typDWZ_Builder_Field.AdvancedSearchType = drwData("AdvancedSearchType")
                        typDWZ_Builder_Field.TotalPerPage = Math.Abs(Val(drwData("TotalPerPage")))
                        typDWZ_Builder_Field.DefaultSearch = Math.Abs(Val(drwData("DefaultSearch")))
                        typDWZ_Builder_Field.SupressInReport = Math.Abs(Val(drwData("SupressInReport")))
                        typDWZ_Builder_Field.FieldOrder = drwData("FieldOrder")
                        typDWZ_Builder_Field.SortBy = Math.Abs(Val(drwData("SortBy")))
                        typDWZ_Builder_Field.SortAscending = Math.Abs(Val(drwData("SortAscending")))
                        typDWZ_Builder_Field.SortOrder = drwData("SortOrder")
                        typDWZ_Builder_Field.Width = drwData("Width")
                        typDWZ_Builder_Field.SqlDataType = drwData("SqlDataType")
                        typDWZ_Builder_Field.IsVirtual = Math.Abs(Val(drwData("IsVirtual")))
                        typDWZ_Builder_Field.VirtualString = drwData("VirtualString").ToString
                        typDWZ_Builder_Field.DisplayFormat = drwData("DisplayFormat").ToString
                        typDWZ_Builder_Field.TotalFunction = drwData("TotalFunction").ToString
                        lrtnList.Add(typDWZ_Builder_Field)
                    Next
                ' The connector's stored exception is passed on, because on this path no .NET
                ' exception has been raised to catch.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lrtnList
    End Function

    ''' <summary>
    ''' Copies a single row, chosen by lRow, which defaults to the first row. An empty dataset, a
    ''' connector error, or an lRow past the last row all return a new object with no columns
    ''' copied. The out-of-range row throws before any assignment, and the Catch reports it.
    ''' </summary>
    Public Shared Function Populate_DWZ_Builder_Field(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_DWZ_Builder_Field
        Dim typDWZ_Builder_Field As New cls_DWZ_Builder_Field
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow is a Long and is narrowed to the Integer index that Rows expects; the
                    ' lookup throws if the row does not exist.
                    Dim drwData As DataRow = dtsDataset.Tables(0).Rows(lRow)
                    typDWZ_Builder_Field.ID = drwData("ID")
                    typDWZ_Builder_Field.DWZBuilderViewID = drwData("DWZBuilderViewID")
                    typDWZ_Builder_Field.DWZBuilderID = drwData("DWZBuilderID")
                    typDWZ_Builder_Field.Name = drwData("Name").ToString
                    typDWZ_Builder_Field.FieldAlias = drwData("FieldAlias").ToString
                    typDWZ_Builder_Field.IncludeInSearch = Math.Abs(Val(drwData("IncludeInSearch")))
                    typDWZ_Builder_Field.AdvancedSearchType = drwData("AdvancedSearchType")
                    typDWZ_Builder_Field.TotalPerPage = Math.Abs(Val(drwData("TotalPerPage")))
                    typDWZ_Builder_Field.DefaultSearch = Math.Abs(Val(drwData("DefaultSearch")))
                    typDWZ_Builder_Field.SupressInReport = Math.Abs(Val(drwData("SupressInReport")))
                    typDWZ_Builder_Field.FieldOrder = drwData("FieldOrder")
                    typDWZ_Builder_Field.SortBy = Math.Abs(Val(drwData("SortBy")))
                    typDWZ_Builder_Field.SortAscending = Math.Abs(Val(drwData("SortAscending")))
                    typDWZ_Builder_Field.SortOrder = drwData("SortOrder")
                    typDWZ_Builder_Field.Width = drwData("Width")
                    typDWZ_Builder_Field.SqlDataType = drwData("SqlDataType")
                    typDWZ_Builder_Field.IsVirtual = Math.Abs(Val(drwData("IsVirtual")))
                    typDWZ_Builder_Field.VirtualString = drwData("VirtualString").ToString
                    typDWZ_Builder_Field.DisplayFormat = drwData("DisplayFormat").ToString
                    typDWZ_Builder_Field.TotalFunction = drwData("TotalFunction").ToString
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDWZ_Builder_Field
    End Function

    ''' <summary>
    ''' Builds the UPDATE text and runs it in a transaction; the result is True only if
    ''' ExecTransaction reports success. If the builder rejects the object, it has already reported
    ''' why and returns an empty string, which is still passed to ExecTransaction.
    ''' </summary>
    Public Shared Function UpdateDWZ_Builder_Field(typDWZ_Builder_Field As cls_DWZ_Builder_Field, typConnection As clsConnectionVars) As Boolean
        Dim lrtn As Boolean = False
        Try
            Dim sSQL As String = GetSQL_Update_DWZ_Builder_Field(typDWZ_Builder_Field, typConnection)
            lrtn = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' A False result is reported with the connector's stored exception, so the caller sees
            ' the database error as well as the False return.
            If lrtn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lrtn
    End Function

    ''' <summary>
    ''' Builds the INSERT text and runs it in a transaction. On success the new identity is written
    ''' into the passed object, which is why a second SaveDWZ_Builder_Field of the same object
    ''' updates instead of inserting. A False result is returned without a report from this method.
    ''' </summary>
    Public Shared Function InsertDWZ_Builder_Field(typDWZ_Builder_Field As cls_DWZ_Builder_Field, typConnection As clsConnectionVars) As Boolean
        Dim lrtn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_DWZ_Builder_Field(typDWZ_Builder_Field, typConnection)
            lrtn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If lrtn = True Then
                ' Identity is read from the same connector immediately after the insert, so no
                ' other statement may run on that connector between these two steps.
                typDWZ_Builder_Field.ID = typConnection.dbcConnector.Identity
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lrtn
    End Function

    ''' <summary>
    ''' Looks up the stored row by ID. A found row is updated; otherwise the object is inserted.
    ''' Insert writes the new identity back into the object, so saving the same object a second time
    ''' updates instead of inserting again. A failed lookup is reported and saves nothing.
    ''' </summary>
    Public Shared Function SaveDWZ_Builder_Field(typDWZ_Builder_Field As cls_DWZ_Builder_Field, typConnection As clsConnectionVars) As Boolean
        ' Starts as False, so the Error branch below returns False without attempting a write.
        Dim lrtn As Boolean

        '' find Existing One
        Dim dtsTest As DataSet = typConnection.dbcConnector.GetDataSet(GetSQL_DWZ_Builder_Field(typConnection, " WHERE [ID] = " & typDWZ_Builder_Field.ID))
        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTest)
            Case DBConnector.TrueFalseErrorType.Error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Case DBConnector.TrueFalseErrorType.True
                lrtn = InsertDWZ_Builder_Field(typDWZ_Builder_Field, typConnection)
            ' Case Else covers the False result, meaning at least one row with this ID exists.
            Case Else
                lrtn = UpdateDWZ_Builder_Field(typDWZ_Builder_Field, typConnection)
        End Select

        Return lrtn
    End Function

    ''' <summary>
    ''' Returns INSERT text for one field, or an empty string after a report if Name or FieldAlias
    ''' is empty. [ID] is left out of the column list because the database assigns it, and
    ''' InsertDWZ_Builder_Field later reads it back through Identity. The column list and the VALUES
    ''' list are matched by position, so a new column must be added to both lists at the same place.
    ''' Text properties go through Str2SQL, while numeric and flag properties are appended with
    ''' &amp; as their string form.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DWZ_Builder_Field(typDWZ_Builder_Field As cls_DWZ_Builder_Field, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typDWZ_Builder_Field
                ' In VB, a Nothing string compares equal to "", so an unset Name is rejected here
                ' as well as an empty one.
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .FieldAlias = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[FieldAlias] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [DWZ_Builder_Field] "
                sSQL += " ( "
                sSQL += "  [DWZBuilderID] "
                sSQL += ", [DWZBuilderViewID] "
                sSQL += ", [Name] "
                sSQL += ", [FieldAlias] "
                sSQL += ", [IncludeInSearch] "
                sSQL += ", [AdvancedSearchType] "
                sSQL += ", [TotalPerPage] "
                sSQL += ", [DefaultSearch] "
                sSQL += ", [SupressInReport] "
                sSQL += ", [FieldOrder] "
                sSQL += ", [SortBy] "
                sSQL += ", [SortAscending] "
                sSQL += ", [SortOrder] "
                sSQL += ", [Width] "
                sSQL += ", [SqlDataType] "
                sSQL += ", [IsVirtual] "
                sSQL += ", [VirtualString] "
                sSQL += ", [DisplayFormat] "
                sSQL += ", [TotalFunction] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' This is the first value and pairs with [DWZBuilderID]; each following value
                ' pairs with the column at the same position above.
                sSQL += "  " & .DWZBuilderID
                sSQL += ", " & .DWZBuilderViewID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.FieldAlias)
                sSQL += ", " & .IncludeInSearch
                sSQL += ", " & .AdvancedSearchType
                sSQL += ", " & .TotalPerPage
                sSQL += ", " & .DefaultSearch
                sSQL += ", " & .SupressInReport
                sSQL += ", " & .FieldOrder
                sSQL += ", " & .SortBy
                sSQL += ", " & .SortAscending
                sSQL += ", " & .SortOrder
                sSQL += ", " & .Width
                sSQL += ", " & .SqlDataType
                sSQL += ", " & .IsVirtual
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.VirtualString)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.DisplayFormat)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.TotalFunction)
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On an exception, the builder returns a call to LogCriticalError with this method's
            ' name in place of a half-built statement, so a caller that runs the result executes
            ' that call instead.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns UPDATE text that overwrites every stored column except [ID] for the row whose ID
    ''' matches the object. It applies the same Name and FieldAlias checks as the insert builder and
    ''' returns an empty string after a report if either fails. SET pairs each column with its value
    ''' by name, so the order of assignments here, such as [SupressInReport] coming late, does not
    ''' matter.
    ''' </summary>
    Public Shared Function GetSQL_Update_DWZ_Builder_Field(typDWZ_Builder_Field As cls_DWZ_Builder_Field, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typDWZ_Builder_Field
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .FieldAlias = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[FieldAlias] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [DWZ_Builder_Field] "
                sSQL += " SET "
                sSQL += " [DWZBuilderID] = " & .DWZBuilderID
                sSQL += ", [DWZBuilderViewID] = " & .DWZBuilderViewID
                sSQL += ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", [FieldAlias] = " & typConnection.dbcConnector.Str2SQL(.FieldAlias)
                sSQL += ", [IncludeInSearch] = " & .IncludeInSearch
                sSQL += ", [AdvancedSearchType] = " & .AdvancedSearchType
                sSQL += ", [TotalPerPage] = " & .TotalPerPage
                sSQL += ", [DefaultSearch] = " & .DefaultSearch
                sSQL += ", [FieldOrder] = " & .FieldOrder
                sSQL += ", [SortBy] = " & .SortBy
                sSQL += ", [SortAscending] = " & .SortAscending
                sSQL += ", [SortOrder] = " & .SortOrder
                sSQL += ", [Width] = " & .Width
                sSQL += ", [SqlDataType] = " & .SqlDataType
                sSQL += ", [IsVirtual] = " & .IsVirtual
                sSQL += ", [VirtualString] = " & typConnection.dbcConnector.Str2SQL(.VirtualString)
                sSQL += ", [DisplayFormat] = " & typConnection.dbcConnector.Str2SQL(.DisplayFormat)
                sSQL += ", [SupressInReport] = " & .SupressInReport
                sSQL += ", [TotalFunction] = " & typConnection.dbcConnector.Str2SQL(.TotalFunction)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' The ID is appended last with no quotes; &= and += behave the same here for
                ' string concatenation.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns DELETE text for the one row whose ID matches the object. Unlike the insert and
    ''' update builders, it does not check Name or FieldAlias.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DWZ_Builder_Field(typDWZ_Builder_Field As cls_DWZ_Builder_Field, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [DWZ_Builder_Field] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typDWZ_Builder_Field.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' This overload takes a Long instead of an object and deletes every field row of one builder,
    ''' matched on [DWZBuilderID] rather than [ID].
    ''' </summary>
    Public Shared Function GetSQL_Delete_DWZ_Builder_Field(lBuilderID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [DWZ_Builder_Field] "
            sSQL += " WHERE "
            sSQL += " [DWZBuilderID] = " & lBuilderID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Returns SELECT text for all columns of the table. sCondition is appended directly after the
    ''' FROM clause, so it must carry its own leading space and keyword, as in " WHERE
    ''' [DWZBuilderID] = 3"; the default empty string returns every row. Populate reads columns by
    ''' name, so the column order here is free.
    ''' </summary>
    Public Shared Function GetSQL_DWZ_Builder_Field(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [DWZBuilderID] "
            sSQL += ", [DWZBuilderViewID] "
            sSQL += ", [Name] "
            sSQL += ", [FieldAlias] "
            sSQL += ", [IncludeInSearch] "
            sSQL += ", [AdvancedSearchType] "
            sSQL += ", [TotalPerPage] "
            sSQL += ", [DefaultSearch] "
            sSQL += ", [SupressInReport] "
            sSQL += ", [FieldOrder] "
            sSQL += ", [SortBy] "
            sSQL += ", [SortAscending] "
            sSQL += ", [SortOrder] "
            sSQL += ", [Width] "
            sSQL += ", [SqlDataType] "
            sSQL += ", [IsVirtual] "
            sSQL += ", [VirtualString] "
            sSQL += ", [DisplayFormat] "
            sSQL += ", [TotalFunction] "
            sSQL += " FROM [DWZ_Builder_Field] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up one field by ID. For example, 42 becomes the clause " WHERE [ID] = 42". No match
    ''' returns a new default object, and whatever the clause overload returns, including Nothing,
    ''' is passed back unchanged.
    ''' </summary>
    Public Shared Function GetDWZ_Builder_Field(lDWZ_Builder_FieldID As Long, typConnection As clsConnectionVars) As cls_DWZ_Builder_Field
        Dim ltyDWZ_Builder_Field As New cls_DWZ_Builder_Field
        Try
            ltyDWZ_Builder_Field = GetDWZ_Builder_Field(" WHERE [ID] = " & lDWZ_Builder_FieldID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ltyDWZ_Builder_Field
    End Function

    ''' <summary>
    ''' Returns only the first object the clause matches, or a new default object when none match.
    ''' Because Populate catches its own errors, a failed query usually shows up here as an empty
    ''' list and so as a default object. Only an exception raised in this method itself is reported
    ''' and leads to Nothing.
    ''' </summary>
    Public Shared Function GetDWZ_Builder_Field(sSearchClause As String, typConnection As clsConnectionVars) As cls_DWZ_Builder_Field
        Try
            Dim sSQL As String = ""
            Dim ltypList As List(Of cls_DWZ_Builder_Field)
            sSQL = GetSQL_DWZ_Builder_Field(typConnection, sSearchClause)
            ltypList = Populate_DWZ_Builder_FieldList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            If ltypList.Count > 0 Then
                Return ltypList(0)
            Else
                Return New cls_DWZ_Builder_Field
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only through the Catch, because both branches above return.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns every object the clause matches, in the order the query returns rows. Errors give an
    ''' empty or partial list rather than Nothing, so callers can loop over the result without a
    ''' null check.
    ''' </summary>
    Public Shared Function GetDWZ_Builder_FieldList(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_DWZ_Builder_Field)
        Dim ltypList As New List(Of cls_DWZ_Builder_Field)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DWZ_Builder_Field(typConnection, sSearchClause)
            ltypList = Populate_DWZ_Builder_FieldList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return ltypList
    End Function

#End Region

#Region "Shared Functions"

    ''' <summary>
    ''' Gives the T-SQL column type text for each SQL type. int and smallInt both widen to BIGINT,
    ''' and nText maps to NVARCHAR(MAX). Unknown and any other value return an empty string, which
    ''' callers must check for before using it in DDL.
    ''' </summary>
    Public Shared Function GetSQLTypeString(eSQLType As cls_DWZ_Builder_Field.enumSQLDataType) As String
        Select Case eSQLType
            Case cls_DWZ_Builder_Field.enumSQLDataType.nVarChar, cls_DWZ_Builder_Field.enumSQLDataType.nText
                Return "NVARCHAR(MAX)"
            Case cls_DWZ_Builder_Field.enumSQLDataType.bigInt, cls_DWZ_Builder_Field.enumSQLDataType.int, cls_DWZ_Builder_Field.enumSQLDataType.smallInt
                Return "BIGINT"
            Case cls_DWZ_Builder_Field.enumSQLDataType.decimalNumber
                Return "DECIMAL(18,6)"
            Case cls_DWZ_Builder_Field.enumSQLDataType.dateTime
                Return "DATETIME"
            Case cls_DWZ_Builder_Field.enumSQLDataType.bit
                Return "BIT"
            Case cls_DWZ_Builder_Field.enumSQLDataType.Binary
                Return "VARBINARY(MAX)"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Folds each SQL type into a broad category, with bit counted as Number. Unknown and any other
    ''' unlisted value keep the Unknown starting value.
    ''' </summary>
    Public Shared Function GetOverallTypeFromSQLType(eSqlDataType As cls_DWZ_Builder_Field.enumSQLDataType, typConnection As clsConnectionVars) As cls_DWZ_Builder_Field.enumOverallDataType
        Dim eOverallType As cls_DWZ_Builder_Field.enumOverallDataType = cls_DWZ_Builder_Field.enumOverallDataType.Unknown
        Try
            Select Case eSqlDataType
                Case cls_DWZ_Builder_Field.enumSQLDataType.bigInt, cls_DWZ_Builder_Field.enumSQLDataType.decimalNumber, cls_DWZ_Builder_Field.enumSQLDataType.int, cls_DWZ_Builder_Field.enumSQLDataType.bit, cls_DWZ_Builder_Field.enumSQLDataType.smallInt
                    eOverallType = cls_DWZ_Builder_Field.enumOverallDataType.Number
                Case cls_DWZ_Builder_Field.enumSQLDataType.nVarChar, cls_DWZ_Builder_Field.enumSQLDataType.nText
                    eOverallType = cls_DWZ_Builder_Field.enumOverallDataType.Text
                Case cls_DWZ_Builder_Field.enumSQLDataType.dateTime
                    eOverallType = cls_DWZ_Builder_Field.enumOverallDataType.Date
                Case cls_DWZ_Builder_Field.enumSQLDataType.Binary
                    eOverallType = cls_DWZ_Builder_Field.enumOverallDataType.Binary
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eOverallType
    End Function

    ''' <summary>
    ''' Wraps the enum overload after parsing the text. For example, " integer " becomes Number and
    ''' then bigInt, while " decimal " gives decimalNumber so its fraction is kept.
    ''' </summary>
    Public Shared Function GetSQLDataTypeFromOverallType(SOverallType As String, typConnection As clsConnectionVars) As cls_DWZ_Builder_Field.enumSQLDataType
        Dim eSqlDataType As cls_DWZ_Builder_Field.enumSQLDataType = cls_DWZ_Builder_Field.enumSQLDataType.Unknown
        Try
            ' The IsNot Nothing check only guards this comparison. A Nothing input goes on to
            ' GetOverallTypeFromString, where ToUpper throws; that exception is caught and
            ' reported there, Unknown is returned, and the enum overload then maps Unknown to
            ' nVarChar.
            If SOverallType IsNot Nothing AndAlso SOverallType.ToUpper.Trim = "DECIMAL" Then
                Return cls_DWZ_Builder_Field.enumSQLDataType.decimalNumber
            End If
            eSqlDataType = GetSQLDataTypeFromOverallType(GetOverallTypeFromString(SOverallType, typConnection), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eSqlDataType
    End Function

    ''' <summary>
    ''' Picks one storage type per category: Number always becomes bigInt, and Binary and Unknown
    ''' fall to nVarChar through Case Else. A round trip is therefore not exact; for example,
    ''' decimalNumber goes to Number and then back to bigInt, and Binary comes back as nVarChar.
    ''' </summary>
    Public Shared Function GetSQLDataTypeFromOverallType(eOverAllType As cls_DWZ_Builder_Field.enumOverallDataType, typConnection As clsConnectionVars) As cls_DWZ_Builder_Field.enumSQLDataType
        Dim eSqlDataType As cls_DWZ_Builder_Field.enumSQLDataType = cls_DWZ_Builder_Field.enumSQLDataType.Unknown
        Try
            Select Case eOverAllType
                Case cls_DWZ_Builder_Field.enumOverallDataType.Date
                    eSqlDataType = cls_DWZ_Builder_Field.enumSQLDataType.dateTime
                Case cls_DWZ_Builder_Field.enumOverallDataType.Text
                    eSqlDataType = cls_DWZ_Builder_Field.enumSQLDataType.nVarChar
                Case cls_DWZ_Builder_Field.enumOverallDataType.Number
                    eSqlDataType = cls_DWZ_Builder_Field.enumSQLDataType.bigInt
                Case Else
                    eSqlDataType = cls_DWZ_Builder_Field.enumSQLDataType.nVarChar
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eSqlDataType
    End Function

    ''' <summary>
    ''' Matches the name after trimming and upper-casing, so " integer " and "INTEGER" both give
    ''' Number. Any unrecognised name, such as "Boolean", gives Text rather than Unknown. Unknown is
    ''' returned only when the input itself fails, as with Nothing, and that failure is reported.
    ''' </summary>
    Public Shared Function GetOverallTypeFromString(SOverallType As String, typConnection As clsConnectionVars) As cls_DWZ_Builder_Field.enumOverallDataType
        Dim eExcelDataType As cls_DWZ_Builder_Field.enumOverallDataType = cls_DWZ_Builder_Field.enumOverallDataType.Unknown
        Try
            Select Case SOverallType.ToUpper.Trim
                Case "STRING"
                    eExcelDataType = cls_DWZ_Builder_Field.enumOverallDataType.Text
                Case "DATETIME"
                    eExcelDataType = cls_DWZ_Builder_Field.enumOverallDataType.Date
                Case "NUMBER", "INTEGER", "DECIMAL"
                    eExcelDataType = cls_DWZ_Builder_Field.enumOverallDataType.Number
                Case Else
                    eExcelDataType = cls_DWZ_Builder_Field.enumOverallDataType.Text
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eExcelDataType
    End Function

#End Region

End Class
