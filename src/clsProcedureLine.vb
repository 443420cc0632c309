''' <summary>
''' Builds the SQL text to read, insert, update, delete and copy procedure lines, runs the reads and
''' the save, and maps result rows onto cls_FML_ProcedureLine records. Reads go through
''' GetSQL_FML_ProcedureLine, whose joins add a localized type code and a per-type reference code,
''' description and block text. GetProcedureLines turns that result into a view sorted by
''' LineNumber, and GetProcedureLinesStruct passes each row of such a view to
''' Populate_FML_ProcedureLine. Saving replaces a procedure's lines as a whole: it deletes all rows
''' by ProcedureID, then inserts each line. A shared dictionary caches views per procedure ID until
''' ClearProcedureLinesCache drops it, and each SQL builder returns a LogCriticalError call in place
''' of its statement if building throws.
''' </summary>
Public Class clsProcedureLine

    ''' <summary>
    ''' Cache of line views keyed by procedure ID, shared by all callers in the process.
    ''' ClearProcedureLinesCache sets it to Nothing, and GetProcedureLines_Cached recreates it when
    ''' needed.
    ''' </summary>
    Private Shared dicProcedureLines As Dictionary(Of Long, DataView) = New Dictionary(Of Long, DataView)

    ''' <summary>
    ''' Copies row lRow (zero-based, first row by default) of the view into a new record. On a
    ''' Nothing view or a failed read the error is reported, and the record comes back with its
    ''' field defaults, or with whatever fields were set before the failure.
    ''' </summary>
    Public Shared Function Populate_FML_ProcedureLine(dtvView As DataView,
                                                 typConnection As clsConnectionVars,
                                                 Optional lRow As Long = 0) As cls_FML_ProcedureLine
        Dim typFML_ProcedureLine As cls_FML_ProcedureLine = New cls_FML_ProcedureLine
        Try
            ' With no view to read, the handler gets the connector's stored error exception
            ' instead of a caught one.
            If dtvView Is Nothing Then
                typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                With dtvView.Item(lRow)
                    typFML_ProcedureLine.ID = .Item("ID")
                    ' The display query returns LineNumber as Decimal(18,6), but the field is
                    ' Integer, so the value is rounded on assignment: a stored 2.5 becomes 2 under
                    ' banker's rounding.
                    typFML_ProcedureLine.LineNumber = .Item("LineNumber")
                    typFML_ProcedureLine.LineTypeID = .Item("LineTypeID")
                    typFML_ProcedureLine.ProductID = .Item("ProductID")
                    typFML_ProcedureLine.CommentID = .Item("CommentID")
                    ' Text fields go through ToString, so a DBNull becomes an empty string. The
                    ' numeric fields are assigned as they come, so a DBNull in one of them throws
                    ' and lands in the Catch.
                    typFML_ProcedureLine.Description = .Item("Description").ToString
                    typFML_ProcedureLine.Quantity = .Item("Quantity")
                    typFML_ProcedureLine.ProcedureID = .Item("ProcedureID")
                    typFML_ProcedureLine.BlockText = .Item("BlockText").ToString
                    ' The three display columns exist only in views built from
                    ' GetSQL_FML_ProcedureLine. A view of the bare table leaves those fields as
                    ' empty strings.
                    If dtvView.Table.Columns.Contains("ReferenceCode") Then
                        typFML_ProcedureLine._ReferenceCode = .Item("ReferenceCode").ToString()
                        typFML_ProcedureLine._ReferenceDesc = .Item("ReferenceDesc").ToString
                        typFML_ProcedureLine._DisplayBlockText = .Item("DisplayBlockText").ToString
                    End If
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFML_ProcedureLine
    End Function
    ''' <summary>
    ''' Builds an INSERT for one line that leaves out the ID column. Only Description and BlockText
    ''' pass through the connector's Str2SQL, and the numeric fields are concatenated as their text
    ''' form.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_ProcedureLine(typFML_ProcedureLine As cls_FML_ProcedureLine,
                                              typConnection As clsConnectionVars) As String
        Dim sSQLcmd As String = ""

        Try
            With typFML_ProcedureLine
                sSQLcmd = " INSERT INTO [FML_ProcedureLine] "
                sSQLcmd &= " ( "
                sSQLcmd &= "  [LineNumber] "
                sSQLcmd &= ", [LineTypeID] "
                sSQLcmd &= ", [ProductID] "
                sSQLcmd &= ", [CommentID] "
                sSQLcmd &= ", [Description] "
                sSQLcmd &= ", [Quantity] "
                sSQLcmd &= ", [ProcedureID] "
                sSQLcmd &= ", [BlockText] "
                sSQLcmd &= " ) "
                sSQLcmd &= " VALUES "
                sSQLcmd &= " ( "
                ' For example, LineNumber 4 and ProductID 17 put "  4" and ", 17" into the VALUES
                ' list.
                sSQLcmd &= "  " & .LineNumber
                sSQLcmd &= ", " & .LineTypeID
                sSQLcmd &= ", " & .ProductID
                sSQLcmd &= ", " & .CommentID
                sSQLcmd &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQLcmd &= ", " & .Quantity
                sSQLcmd &= ", " & .ProcedureID
                sSQLcmd &= ", " & typConnection.dbcConnector.Str2SQL(.BlockText)
                sSQLcmd &= " ) "
            End With
        Catch ex As Exception
            ' A failed build returns a call to LogCriticalError carrying this method's name, so a
            ' caller that runs the returned text logs the failure instead of executing a partial
            ' statement. The other builders follow the same pattern.
            sSQLcmd = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLcmd
    End Function
    ''' <summary>
    ''' Writes all editable columns back for the row whose ID matches the record's ID. ProcedureID
    ''' is rewritten as well, so the row takes whatever procedure the record names.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_ProcedureLine(typFML_ProcedureLine As cls_FML_ProcedureLine,
                                             typConnection As clsConnectionVars) As String
        Dim sSQLcmd As String = ""

        Try
            With typFML_ProcedureLine
                sSQLcmd = " UPDATE [FML_ProcedureLine] "
                sSQLcmd &= " SET "
                sSQLcmd &= "  [LineNumber] = " & .LineNumber
                sSQLcmd &= ", [LineTypeID] = " & .LineTypeID
                sSQLcmd &= ", [ProductID] = " & .ProductID
                sSQLcmd &= ", [CommentID] = " & .CommentID
                sSQLcmd &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQLcmd &= ", [Quantity] = " & .Quantity
                sSQLcmd &= ", [ProcedureID] = " & .ProcedureID
                sSQLcmd &= ", [BlockText] = " & typConnection.dbcConnector.Str2SQL(.BlockText)
                sSQLcmd &= " WHERE "
                sSQLcmd &= " [ID] "
                sSQLcmd &= " = "
                sSQLcmd &= .ID

            End With
        Catch ex As Exception
            sSQLcmd = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLcmd
    End Function

    ''' <summary>
    ''' Removes every line of one procedure, not a single line. SaveProcedureLines runs it before
    ''' reinserting the lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_ProcedureLine(lProcedureID As Long, typConnection As clsConnectionVars) As String
        Dim sSQLcmd As String = ""

        Try
            sSQLcmd = " DELETE [FML_ProcedureLine] "
            sSQLcmd &= " WHERE "
            sSQLcmd &= " [ProcedureID] = " & lProcedureID

        Catch ex As Exception
            sSQLcmd = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLcmd
    End Function

    ''' <summary>
    ''' sCondition is appended after the last join, so it must carry its own keyword. For example,
    ''' the callers in this class pass " WHERE ProcedureID = 12".
    ''' </summary>
    Public Shared Function GetSQL_FML_ProcedureLine(typConnection As clsConnectionVars,
                                                   Optional sCondition As String = "") As String
        Dim sSQLcmd As String = ""

        Try
            sSQLcmd = " SELECT "
            sSQLcmd &= "  [FML_ProcedureLine].[ID] "
            ' The cast fixes the returned LineNumber type as Decimal(18,6), whatever the table
            ' column's type is.
            sSQLcmd &= ", CAST([FML_ProcedureLine].[LineNumber] AS Decimal(18,6)) AS LineNumber"
            sSQLcmd &= ", [FML_ProcedureLine].[LineTypeID] "
            sSQLcmd &= ", [FML_ProcedureLine].[ProductID] "
            sSQLcmd &= ", [FML_ProcedureLine].[CommentID] "
            sSQLcmd &= ", [FML_ProcedureLine].[Description] "
            sSQLcmd &= ", [FML_ProcedureLine].[Quantity] "
            sSQLcmd &= ", [FML_ProcedureLine].[ProcedureID] "
            sSQLcmd &= ", [FML_ProcedureLine].[BlockText] "
            sSQLcmd &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code",
                                                             "P_LineType",
                                                             "P_LineType_ML",
                                                             "LineTypeCode")
            sSQLcmd &= ", 'ProcLine' AS GridType "
            ' The three CASE blocks choose display values by line type. The type IDs are looked up
            ' through clsProcedureLineTypeVar.GetValue while the text is built and are embedded as
            ' literals. A LineTypeID that matches none of the three WHENs yields NULL, since the
            ' CASEs have no ELSE.
            sSQLcmd &= ", CASE FML_ProcedureLine.LineTypeID " & vbNewLine
            sSQLcmd &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection) & " THEN " & vbNewLine
            sSQLcmd &= clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "")
            sSQLcmd &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.STDComment, typConnection) & " THEN " & vbNewLine
            sSQLcmd &= "       FML_StdComment.Code " & vbNewLine
            sSQLcmd &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.FreeComment, typConnection) & " THEN " & vbNewLine
            ' A free comment has no reference code, so it gets an empty string rather than NULL.
            sSQLcmd &= "       '' " & vbNewLine
            sSQLcmd &= "  END AS ReferenceCode " & vbNewLine
            sSQLcmd &= ", CASE FML_ProcedureLine.LineTypeID " & vbNewLine
            sSQLcmd &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection) & " THEN " & vbNewLine
            sSQLcmd &= clsCommonFunctions.GetSQL_MLField(typConnection, "LongDescription", "Product", "Product_ML", "")
            sSQLcmd &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.STDComment, typConnection) & " THEN " & vbNewLine
            sSQLcmd &= "       FML_StdComment.Description " & vbNewLine
            sSQLcmd &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.FreeComment, typConnection) & " THEN " & vbNewLine
            ' Free comments show their own Description and BlockText, while standard comments take
            ' theirs from the joined FML_StdComment row.
            sSQLcmd &= "       FML_ProcedureLine.Description " & vbNewLine
            sSQLcmd &= "  END AS ReferenceDesc "
            sSQLcmd &= ", CASE FML_ProcedureLine.LineTypeID " & vbNewLine
            sSQLcmd &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection) & " THEN " & vbNewLine
            sSQLcmd &= "       '' " & vbNewLine
            sSQLcmd &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.STDComment, typConnection) & " THEN " & vbNewLine
            sSQLcmd &= "       FML_StdComment.BlockText " & vbNewLine
            sSQLcmd &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.FreeComment, typConnection) & " THEN " & vbNewLine
            sSQLcmd &= "       FML_ProcedureLine.BlockText " & vbNewLine
            sSQLcmd &= "  END AS DisplayBlockText "
            sSQLcmd &= " FROM [FML_ProcedureLine] "
            ' All joins are LEFT joins, so a line keeps its row even when its type, product or
            ' comment is missing. The language tables are matched on the current language ID, and
            ' a missing translation gives NULLs instead of dropping the row.
            sSQLcmd &= " LEFT JOIN Param AS P_LineType ON P_LineType.ID = [FML_ProcedureLine].[LineTypeID] "
            sSQLcmd &= " LEFT JOIN Param_ML AS P_LineType_ML ON (P_LineType_ML.ParamID = P_LineType.ID "
            sSQLcmd &= " AND P_LineType_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"
            sSQLcmd &= " LEFT JOIN Product ON Product.ID = FML_ProcedureLine.ProductID "
            sSQLcmd &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID "
            sSQLcmd &= " AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQLcmd &= " LEFT JOIN FML_StdComment ON FML_StdComment.ID = FML_ProcedureLine.CommentID "
            sSQLcmd &= " LEFT JOIN FML_StdComment_ML ON (FML_StdComment_ML.StdCommentID = FML_StdComment.ID "
            sSQLcmd &= " AND FML_StdComment_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"
            sSQLcmd &= sCondition

        Catch ex As Exception
            sSQLcmd = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLcmd
    End Function

    Public Shared Function GetSQL_CopyProcedureLines(lProcedureID As Long, typConnection As clsConnectionVars) As String
        Dim sSQLcmd As String = ""

        Try
            sSQLcmd += "INSERT INTO FML_ProcedureLine(  "
            sSQLcmd += "  [LineNumber] "
            sSQLcmd += ", [LineTypeID] "
            sSQLcmd += ", [ProductID] "
            sSQLcmd += ", [CommentID] "
            sSQLcmd += ", [Description] "
            sSQLcmd += ", [Quantity] "
            sSQLcmd += ", [ProcedureID] "
            sSQLcmd += ", [BlockText] "
            sSQLcmd += " )" & vbNewLine
            sSQLcmd += " SELECT "
            sSQLcmd += "  [LineNumber] "
            sSQLcmd += ", [LineTypeID] "
            sSQLcmd += ", [ProductID] "
            sSQLcmd += ", [CommentID] "
            sSQLcmd += ", [Description] "
            sSQLcmd += ", [Quantity] "
            sSQLcmd += ", @ProcedureID "
            sSQLcmd += ", [BlockText] "
            sSQLcmd += " FROM FML_ProcedureLine WHERE ProcedureID = " & lProcedureID
        Catch ex As Exception
            sSQLcmd = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLcmd
    End Function

    ''' <summary>
    ''' Returns the cached view for a procedure and loads it with GetProcedureLines on the first
    ''' request. Every call for the same ID returns the same DataView object, so a Sort or RowFilter
    ''' set by one caller is seen by the next. An empty view from a failed load is cached too, and
    ''' on an exception the result is Nothing.
    ''' </summary>
    Public Shared Function GetProcedureLines_Cached(lProcedureID As Long, typConnection As clsConnectionVars) As DataView
        Try
            ' ClearProcedureLinesCache leaves the field as Nothing, so the dictionary is rebuilt
            ' here.
            If dicProcedureLines Is Nothing Then
                dicProcedureLines = New Dictionary(Of Long, DataView)
            End If
            If dicProcedureLines.Keys.Contains(lProcedureID) Then
                Return dicProcedureLines.Item(lProcedureID)
            Else
                dicProcedureLines.Add(lProcedureID, clsProcedureLine.GetProcedureLines(lProcedureID, typConnection))
                Return dicProcedureLines.Item(lProcedureID)
            End If
        Catch ex As Exception
            ' This handler call gets the class-qualified method name, while most other methods
            ' here pass only the method name.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Empties and drops the whole cache for all procedures, and returns False only when that
    ''' throws.
    ''' </summary>
    Public Shared Function ClearProcedureLinesCache(typConnection As clsConnectionVars) As Boolean
        Try
            If dicProcedureLines IsNot Nothing Then
                dicProcedureLines.Clear()
                dicProcedureLines = Nothing
            End If
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & "." & System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the shared line query for one procedure and returns its rows as a view sorted by
    ''' LineNumber. On a connector error the result is a DataView with no table, and on an exception
    ''' it is Nothing.
    ''' </summary>
    Public Shared Function GetProcedureLines(lProcedureID As Long, typConnection As clsConnectionVars) As DataView
        Try
            Dim sSQL As String = ""
            Dim dstAny As DataSet
            Dim dtvView As New DataView
            Dim eReturnCode As DBConnector.TrueFalseErrorType

            sSQL = GetSQL_FML_ProcedureLine(typConnection, " WHERE ProcedureID = " & lProcedureID)

            dstAny = typConnection.dbcConnector.GetDataSet(sSQL)
            eReturnCode = typConnection.dbcConnector.DatasetIsEmpty(dstAny)
            ' Only the Error result stops here; any other result goes on to build the view.
            If eReturnCode = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                GoTo errexit
            Else
                gcmlFunction.SetDefault(dstAny, "")
                ' Clears any default that SetDefault left on LineNumber, so rows added to this
                ' table later start without a line number.
                dstAny.Tables(0).Columns("LineNumber").DefaultValue = Nothing

                dtvView = New DataView(dstAny.Tables(0))
                dtvView.Sort = "LineNumber"

            End If
errexit:
            GetProcedureLines = dtvView
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as GetProcedureLines and turns it into an array of records in LineNumber
    ''' order. For 3 rows the array is resized to indices 0 to 2 and filled from view rows 0, 1 and
    ''' 2. A connector error jumps past the Return, so the result is Nothing. An exception returns
    ''' whatever the array held, which is the empty array if it came before the ReDim.
    ''' </summary>
    Public Shared Function GetProcedureLinesStruct(lProcedureID As Long, typConnection As clsConnectionVars) As cls_FML_ProcedureLine()
        Dim typProcedureLines() As cls_FML_ProcedureLine = New cls_FML_ProcedureLine() {}
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FML_ProcedureLine(typConnection, " WHERE ProcedureID = " & lProcedureID)

            Dim dstAny As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim eReturnCode = typConnection.dbcConnector.DatasetIsEmpty(dstAny)

            If eReturnCode = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                GoTo errexit
            Else
                gcmlFunction.SetDefault(dstAny, "")
                dstAny.Tables(0).Columns("LineNumber").DefaultValue = Nothing

                Dim dtvView As New DataView(dstAny.Tables(0))
                dtvView.Sort = "LineNumber"
                ReDim typProcedureLines(dtvView.Count - 1)
                For I = 0 To dtvView.Count - 1
                    typProcedureLines(I) = clsProcedureLine.Populate_FML_ProcedureLine(dtvView, typConnection, I)
                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProcedureLines
errexit:
    End Function

    ''' <summary>
    ''' Replaces the stored lines of typProcedure with its ProcedureLines array. All rows for its ID
    ''' are deleted first, then each line is inserted with ProcedureID set to that ID, which also
    ''' changes the caller's line objects. A Nothing or empty array after a successful delete leaves
    ''' the procedure with no lines and returns True.
    ''' </summary>
    Public Shared Function SaveProcedureLines(typProcedure As cls_FML_Procedure,
                                              typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean
        Try
            Dim sSQLcmd As String = ""

            sSQLcmd = clsProcedureLine.GetSQL_Delete_FML_ProcedureLine(typProcedure.ID, typConnection)
            ' Each statement runs through its own ExecTransaction call, and a failed delete
            ' returns False before any insert is tried.
            bResult = typConnection.dbcConnector.ExecTransaction(sSQLcmd)
            If bResult = False Then
                SaveProcedureLines = False
                GoTo errorExit
            End If
            If typProcedure.ProcedureLines Is Nothing Then
                SaveProcedureLines = True
                GoTo errorExit
            End If
            If typProcedure.ProcedureLines.Length = 0 Then
                SaveProcedureLines = True
                GoTo errorExit
            End If
            For i = 0 To typProcedure.ProcedureLines.Length - 1
                typProcedure.ProcedureLines(i).ProcedureID = typProcedure.ID
                sSQLcmd = clsProcedureLine.GetSQL_Insert_FML_ProcedureLine(typProcedure.ProcedureLines(i), typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQLcmd)
                ' The first failed insert stops the loop and the method returns False. Lines
                ' inserted before it are not removed here.
                If bResult = False Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(
                System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        SaveProcedureLines = bResult
errorExit:
    End Function

End Class
