' Loads, saves and queries the procedure lines of a batch card, moving them between the
' FML_BatchCardProcLine table and arrays of cls_FML_BatchCardProcLine held on a cls_FML_BatchCard.
' Reading starts in GetBatchCardLines, which runs one of two SELECT builders and returns a view
' sorted by LineNumber. Populate_FML_BatchCardProcLine then turns one row of that view into one
' line object. Saving is delete-and-reinsert: SaveBatchProcLines compares the current lines with
' the copy kept at load time and, when they differ or either side is empty, deletes every line of
' the card and runs one batch of INSERT statements. GetBatchCardProcLines instead builds new lines
' from a procedure's lines by merging them into an empty batch card result. Each SQL builder
' returns an EXEC LogCriticalError statement instead of its query when it fails, and errors are
' reported through typConnection.chlHandler.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports DBConnector
Imports LANTAVIA_Security
Imports LANTAVIA_Enums
Imports Multilingual.clsValuesML

''' <summary>
''' Holds only shared members; all state arrives through the batch card, view and connection
''' arguments.
''' </summary>
Public Class clsBatchCardProcLine

    ''' <summary>
    ''' Copies one view row into a new line object; lRow defaults to 0, the first row in the view's
    ''' order.
    ''' </summary>
    Public Shared Function Populate_FML_BatchCardProcLine(dtvView As DataView, _
                                                              typConnection As clsConnectionVars, _
                                                              Optional lRow As Long = 0) As cls_FML_BatchCardProcLine
        ' The object is created before the Try and returned after it, so the caller always gets an
        ' object back, even when the view is Nothing or a conversion throws; its fields then keep
        ' whatever was set before the failure.
        Dim typFML_BatchCardProcLine As New cls_FML_BatchCardProcLine

        Try
            'Check that the dataview has been populated before procedding
            If dtvView Is Nothing Then
                ' With no view, the error reported is the connector's last stored exception rather
                ' than one raised here, and the empty object is returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                          typConnection.dbcConnector.GetErrorException, _
                                                          MsgBoxStyle.Critical)
            Else
                ' lRow indexes the view, not the table, so with the LineNumber sort from
                ' GetBatchCardLines row 0 is the lowest line number rather than the first stored
                ' row.
                With dtvView.Item(lRow)
                    typFML_BatchCardProcLine.ID = CLng(.Item("ID"))
                    ' LineNumber arrives as Decimal(18,6) from the SELECT builders; CInt rounds
                    ' half to even, so 3.000000 gives 3 and 2.5 would give 2.
                    typFML_BatchCardProcLine.LineNumber = CInt(.Item("LineNumber"))
                    typFML_BatchCardProcLine.LineTypeID = CLng(.Item("LineTypeID"))
                    typFML_BatchCardProcLine.ProductID = CLng(.Item("ProductID"))
                    ' CLng and CDbl fail on DBNull, so a NULL in any ID or numeric column throws
                    ' and lands in the Catch with the object only partly filled.
                    typFML_BatchCardProcLine.CommentID = CLng(.Item("CommentID"))
                    ' ToString turns DBNull into an empty string, so NULL text columns do not
                    ' throw.
                    typFML_BatchCardProcLine.Description = .Item("Description").ToString
                    typFML_BatchCardProcLine.Quantity = CDbl(.Item("Quantity"))
                    typFML_BatchCardProcLine.BatchCardID = CLng(.Item("BatchCardID"))
                    typFML_BatchCardProcLine.BlockText = .Item("BlockText").ToString
                    ' ReferenceCode, ReferenceDesc and DisplayBlockText are computed by the SELECT
                    ' builders rather than stored in the table; they fill the underscore fields,
                    ' which the INSERT and UPDATE builders never write back.
                    typFML_BatchCardProcLine._ReferenceCode = .Item("ReferenceCode").ToString
                    typFML_BatchCardProcLine._ReferenceDesc = .Item("ReferenceDesc").ToString
                    typFML_BatchCardProcLine._DisplayBlockText = .Item("DisplayBlockText").ToString
                End With

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFML_BatchCardProcLine

    End Function


    ''' <summary>
    ''' Loads the stored lines of typBatchCard.ID into both BatchProcLines and Orig_BatchProcLines,
    ''' giving SaveBatchProcLines the baseline it compares against.
    ''' </summary>
    Public Shared Sub PopulateProcedureLines(typBatchCard As cls_FML_BatchCard, _
                                               typConnection As clsConnectionVars)
        Try

            Dim dtvBatchCardLines As DataView
            Dim typBatchProcLines As cls_FML_BatchCardProcLine
            Dim lCount As Integer

            dtvBatchCardLines = GetBatchCardLines(typBatchCard.ID, typConnection)

            'Check that the dataview has been populated before proceeding

            If dtvBatchCardLines Is Nothing Then
                ' A Nothing view comes only from an exception in GetBatchCardLines; both arrays
                ' are set empty rather than left Nothing, so their Length reads 0.
                typBatchCard.BatchProcLines = New cls_FML_BatchCardProcLine() {}
                typBatchCard.Orig_BatchProcLines = New cls_FML_BatchCardProcLine() {}
                Exit Sub
            End If

            ' With zero rows the bounds are 0 To -1, which gives zero-length arrays; three rows
            ' give indices 0 to 2 in both arrays.
            ReDim typBatchCard.BatchProcLines(0 To dtvBatchCardLines.Count - 1)
            ReDim typBatchCard.Orig_BatchProcLines(0 To dtvBatchCardLines.Count - 1)


            For lCount = 0 To dtvBatchCardLines.Count - 1

                ' lCount is the view index, so both arrays come out in LineNumber order.
                typBatchProcLines = Populate_FML_BatchCardProcLine(dtvBatchCardLines, typConnection, lCount)
                typBatchCard.BatchProcLines(lCount) = typBatchProcLines
                ' The same object is stored in both arrays, not a copy.
                typBatchCard.Orig_BatchProcLines(lCount) = typBatchProcLines

            Next


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Builds one INSERT for a single line from the object's fields; ID is not in the column list,
    ''' so it is not written here.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_BatchCardProcLine(typFML_BatchCardProcLine As cls_FML_BatchCardProcLine, _
                                                                   typConnection As clsConnectionVars) As String
        Dim sReturnString As String = ""

        Try
            With typFML_BatchCardProcLine

                'Start statement
                sReturnString = " INSERT INTO [FML_BatchCardProcLine] "
                sReturnString &= " ( "

                'Add field names
                sReturnString &= "  [LineNumber] "
                sReturnString &= ", [LineTypeID] "
                sReturnString &= ", [ProductID] "
                sReturnString &= ", [CommentID] "
                sReturnString &= ", [Description] "
                sReturnString &= ", [Quantity] "
                sReturnString &= ", [BatchCardID] "
                ' The column list and the value list below must stay in the same order; a new
                ' field has to be added in both places.
                sReturnString &= ", [BlockText] "

                'End field names
                sReturnString &= " ) "

                'Start Values
                sReturnString &= " VALUES "
                sReturnString &= " ( "

                'Add values
                sReturnString &= "  " & .LineNumber
                ' The Long fields are concatenated directly; whole numbers carry no group or
                ' decimal separators, so their text does not depend on culture.
                sReturnString &= ", " & .LineTypeID
                sReturnString &= ", " & .ProductID
                sReturnString &= ", " & .CommentID
                ' Text values go through Str2SQL rather than being concatenated as they stand.
                sReturnString &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' Quantity uses the invariant culture, so 2.5 is written as 2.5; under a culture
                ' with a comma decimal separator it would read 2,5 and split into two values,
                ' shifting every later column.
                sReturnString &= ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturnString &= ", " & .BatchCardID
                sReturnString &= ", " & typConnection.dbcConnector.Str2SQL(.BlockText)

                'End Values
                sReturnString &= " ) "

            End With

        Catch ex As Exception
            ' On failure the caller still gets a string it can execute: a call to LogCriticalError
            ' naming this method, which runs instead of a partial INSERT.
            sReturnString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnString

    End Function

    ''' <summary>
    ''' Builds an UPDATE for one line keyed on its ID, setting the same eight columns the INSERT
    ''' writes and formatting them the same way.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_BatchCardProcLine(typFML_BatchCardProcLine As cls_FML_BatchCardProcLine, _
                                                                   typConnection As clsConnectionVars) As String
        Dim sReturnString As String = ""

        Try
            With typFML_BatchCardProcLine

                'Start statement
                sReturnString = " UPDATE [FML_BatchCardProcLine] "

                'Add set values
                sReturnString &= " SET "

                'Add fields and values to be updated

                sReturnString &= "  [LineNumber] = " & .LineNumber
                sReturnString &= ", [LineTypeID] = " & .LineTypeID
                sReturnString &= ", [ProductID] = " & .ProductID
                sReturnString &= ", [CommentID] = " & .CommentID
                sReturnString &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sReturnString &= ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sReturnString &= ", [BatchCardID] = " & .BatchCardID
                sReturnString &= ", [BlockText] = " & typConnection.dbcConnector.Str2SQL(.BlockText)

                'End Values
                'Add the where clause

                sReturnString &= " WHERE "
                sReturnString &= " [ID] "
                sReturnString &= " = "
                ' ID is appended as a number, so an object whose ID is 0 gives WHERE [ID] = 0.
                sReturnString &= .ID

            End With

        Catch ex As Exception
            sReturnString = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturnString

    End Function


    ''' <summary>
    ''' Removes every line of a batch card, not a single line: lBatchCardID 42 gives DELETE
    ''' [FML_BatchCardProcLine] WHERE [BatchCardID] = 42, with extra spaces.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_BatchCardProcLine(lBatchCardID As Long, _
                                                              typConnection As clsConnectionVars) As String
        Dim sRt As String = ""

        Try
            sRt = " DELETE [FML_BatchCardProcLine] "
            sRt &= " WHERE "
            sRt &= " [BatchCardID] = " & lBatchCardID

        Catch ex As Exception
            sRt = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRt

    End Function

    ''' <summary>
    ''' Builds the SELECT used to load lines, with display columns resolved in the current language;
    ''' sCondition is appended as it stands after the joins, so it must supply its own WHERE
    ''' keyword, as GetBatchCardLines does.
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchCardProcLine(typConnection As clsConnectionVars, _
                                                      Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            'Generate Select Statement
            sSQL = " SELECT "
            sSQL &= "  [FML_BatchCardProcLine].[ID] "
            ' LineNumber comes back as Decimal(18,6) whatever its stored type;
            ' Populate_FML_BatchCardProcLine converts it with CInt.
            sSQL &= ", CAST([FML_BatchCardProcLine].[LineNumber] AS Decimal(18,6)) AS LineNumber "
            sSQL &= ", [FML_BatchCardProcLine].[LineTypeID] "
            sSQL &= ", [FML_BatchCardProcLine].[ProductID] "
            sSQL &= ", [FML_BatchCardProcLine].[CommentID] "
            sSQL &= ", [FML_BatchCardProcLine].[Description] "
            sSQL &= ", [FML_BatchCardProcLine].[Quantity] "
            sSQL &= ", [FML_BatchCardProcLine].[BatchCardID] "
            sSQL &= ", [FML_BatchCardProcLine].[BlockText] "
            ' OrigQuantity is not a table column: every row gets 0 typed as Decimal(18,6).
            sSQL &= ", CAST(0 AS Decimal(18,6)) AS OrigQuantity "

            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_LineType", "P_LineType_ML", "LineTypeCode")
            ' Every row carries the literal 'ProcLine' in GridType.
            sSQL &= ", 'ProcLine' AS GridType "
            sSQL &= ", CASE FML_BatchCardProcLine.LineTypeID " & vbNewLine
            ' The WHEN values are fetched at build time from clsProcedureLineTypeVar.GetValue.
            ' There is no ELSE, so a LineTypeID matching none of the three gives NULL for
            ' ReferenceCode, ReferenceDesc and DisplayBlockText.
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection) & " THEN " & vbNewLine

            Dim sProductReferenceCodeFromML As String = clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "")
            ' For product lines the code is the multilingual field from Product and Product_ML
            ' built by GetSQL_MLField; standard comments use FML_StdComment.Code and free comments
            ' an empty string.
            sSQL &= sProductReferenceCodeFromML

            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.STDComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       FML_StdComment.Code " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.FreeComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       '' " & vbNewLine
            sSQL &= "  END AS ReferenceCode " & vbNewLine

            sSQL &= ", CASE FML_BatchCardProcLine.LineTypeID " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection) & " THEN " & vbNewLine

            ' ReferenceDesc takes the product's long description, the standard comment's
            ' description, or the line's own Description for a free comment.
            Dim sProductNameFromML As String = clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "")
            sSQL &= sProductNameFromML

            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.STDComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       FML_StdComment.Description " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.FreeComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       FML_BatchCardProcLine.Description " & vbNewLine
            sSQL &= "  END AS ReferenceDesc "

            ' DisplayBlockText is empty for products and otherwise comes from the standard comment
            ' or from the line's own BlockText.
            sSQL &= ", CASE FML_BatchCardProcLine.LineTypeID " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection) & " THEN " & vbNewLine
            sSQL &= "       '' " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.STDComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       FML_StdComment.BlockText " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.FreeComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       FML_BatchCardProcLine.BlockText " & vbNewLine
            sSQL &= "  END AS DisplayBlockText "

            sSQL &= " FROM [FML_BatchCardProcLine] "
            ' All joins are LEFT JOINs, so a line still appears when its parameter, product,
            ' comment or translation row is missing; the joined columns are then NULL.
            sSQL &= " LEFT JOIN Param AS P_LineType ON P_LineType.ID = [FML_BatchCardProcLine].[LineTypeID] "
            sSQL &= " LEFT JOIN Param_ML AS P_LineType_ML ON (P_LineType_ML.ParamID = P_LineType.ID "
            ' Each _ML table is joined on the current language ID, so translated text is taken
            ' only in that language.
            sSQL &= " AND P_LineType_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"

            'Create link to the Product table for items of type Product
            sSQL &= " LEFT JOIN Product ON Product.ID = FML_BatchCardProcLine.ProductID "
            sSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID "
            sSQL &= " AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            'Create the Link to the FML_StdComment table for items of type Std Comment
            sSQL &= " LEFT JOIN FML_StdComment ON FML_StdComment.ID = FML_BatchCardProcLine.CommentID "
            sSQL &= " LEFT JOIN FML_StdComment_ML ON (FML_StdComment_ML.StdCommentID = FML_StdComment.ID "
            sSQL &= " AND FML_StdComment_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"

            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Wraps the same inner query as GetSQL_FML_BatchCardProcLine in a derived table named
    ''' ProcedureListing. The outer SELECT trims the columns and combines the description and block
    ''' text into one ReferenceDesc. sCondition applies to the outer query, so it refers to
    ''' ProcedureListing's column aliases, without the FML_BatchCardProcLine prefix.
    ''' </summary>
    Public Shared Function GetSQL_FML_BatchCardProcLine_TouchScreen(typConnection As clsConnectionVars,
                                                     Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL &= " ID "
            sSQL &= " ,LineNumber "
            sSQL &= " ,LineTypeID "
            sSQL &= " ,ProductID "
            sSQL &= " ,CommentID "
            sSQL &= " ,Description "
            sSQL &= " ,Quantity "
            sSQL &= " ,BatchCardID "
            sSQL &= " ,OrigQuantity "
            sSQL &= " ,ProductID "
            sSQL &= " ,LineTypeCode "
            sSQL &= " ,ReferenceCode "
            ' Both parts are cast to NVARCHAR(MAX) before joining with +, and with SQL Server's
            ' default settings + yields NULL when either side is NULL. A product line gives its
            ' name followed by a space, since its DisplayBlockText is ''.
            sSQL &= " ,CAST(ReferenceDescription AS NVARCHAR(MAX)) + ' ' + CAST(DisplayBlockText AS NVARCHAR(MAX)) As [ReferenceDesc]"
            sSQL &= " FROM ("

            'Generate Select Statement
            sSQL &= " SELECT "
            sSQL &= "  [FML_BatchCardProcLine].[ID] "
            sSQL &= ", CAST([FML_BatchCardProcLine].[LineNumber] AS Decimal(18,6)) AS LineNumber "
            sSQL &= ", [FML_BatchCardProcLine].[LineTypeID] "
            sSQL &= ", [FML_BatchCardProcLine].[ProductID] "
            sSQL &= ", [FML_BatchCardProcLine].[CommentID] "
            sSQL &= ", [FML_BatchCardProcLine].[Description] "
            sSQL &= ", [FML_BatchCardProcLine].[Quantity] "
            sSQL &= ", [FML_BatchCardProcLine].[BatchCardID] "
            sSQL &= ", [FML_BatchCardProcLine].[BlockText] "
            sSQL &= ", CAST(0 AS Decimal(18,6)) AS OrigQuantity "

            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "P_LineType", "P_LineType_ML", "LineTypeCode")
            sSQL &= ", 'ProcLine' AS GridType "
            sSQL &= ", CASE FML_BatchCardProcLine.LineTypeID " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection) & " THEN " & vbNewLine

            Dim sProductReferenceCodeFromML As String = clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "Code", "Product", "Product_ML", "")
            sSQL &= sProductReferenceCodeFromML

            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.STDComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       FML_StdComment.Code " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.FreeComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       '' " & vbNewLine
            sSQL &= "  END AS ReferenceCode " & vbNewLine

            sSQL &= ", CASE FML_BatchCardProcLine.LineTypeID " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection) & " THEN " & vbNewLine

            Dim sProductNameFromML As String = clsCommonFunctions.GetSQL_MLField(typConnection.chlHandler, "LongDescription", "Product", "Product_ML", "")
            sSQL &= sProductNameFromML

            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.STDComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       FML_StdComment.Description " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.FreeComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       FML_BatchCardProcLine.Description " & vbNewLine
            ' The inner query names this ReferenceDescription because the outer query uses
            ' ReferenceDesc for the combined text.
            sSQL &= "  END AS ReferenceDescription "

            sSQL &= ", CASE FML_BatchCardProcLine.LineTypeID " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.Product, typConnection) & " THEN " & vbNewLine
            sSQL &= "       '' " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.STDComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       FML_StdComment.BlockText " & vbNewLine
            sSQL &= "   WHEN " & clsProcedureLineTypeVar.GetValue(eProcedureLineType.FreeComment, typConnection) & " THEN " & vbNewLine
            sSQL &= "       FML_BatchCardProcLine.BlockText " & vbNewLine
            sSQL &= "  END AS DisplayBlockText "

            sSQL &= " FROM [FML_BatchCardProcLine] "
            sSQL &= " LEFT JOIN Param AS P_LineType ON P_LineType.ID = [FML_BatchCardProcLine].[LineTypeID] "
            sSQL &= " LEFT JOIN Param_ML AS P_LineType_ML ON (P_LineType_ML.ParamID = P_LineType.ID "
            sSQL &= " AND P_LineType_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"

            'Create link to the Product table for items of type Product
            sSQL &= " LEFT JOIN Product ON Product.ID = FML_BatchCardProcLine.ProductID "
            sSQL &= " LEFT JOIN Product_ML ON (Product_ML.ProductID = Product.ID "
            sSQL &= " AND Product_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            'Create the Link to the FML_StdComment table for items of type Std Comment
            sSQL &= " LEFT JOIN FML_StdComment ON FML_StdComment.ID = FML_BatchCardProcLine.CommentID "
            sSQL &= " LEFT JOIN FML_StdComment_ML ON (FML_StdComment_ML.StdCommentID = FML_StdComment.ID "
            sSQL &= " AND FML_StdComment_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " )"
            ' SQL Server requires an alias on a derived table; sCondition follows the alias.
            sSQL &= " ) AS ProcedureListing "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Runs one of the two SELECT builders filtered on lBatchCardID and returns a view over the
    ''' first result table, sorted by LineNumber.
    ''' </summary>
    Public Shared Function GetBatchCardLines(lBatchCardID As Long,
                          typConnection As clsConnectionVars, Optional bModifyForTouchScreen As Boolean = False) As DataView
        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet

            Dim dtvDataView As New DataView

            If bModifyForTouchScreen Then
                sSQL = GetSQL_FML_BatchCardProcLine_TouchScreen(typConnection, " WHERE BatchCardID = " & lBatchCardID)
            Else
                ' GetBatchCardProcLines passes 0 here to get a view whose table carries the full
                ' column set.
                sSQL = GetSQL_FML_BatchCardProcLine(typConnection, " WHERE BatchCardID = " & lBatchCardID)
            End If

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only the Error result is reported; an empty result and a filled one both take Case
            ' Else, so a query with no rows yields a view with zero rows rather than Nothing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    ' After a reported error the method returns the blank DataView created above,
                    ' which has no table, rather than Nothing.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                Case Else

                    gcmlFunction.SetDefault(dtsData, "")
                    ' After defaults are set across the data set, LineNumber alone is left with no
                    ' default, so rows added later start without a line number.
                    dtsData.Tables(0).Columns.Item("LineNumber").DefaultValue = Nothing

                    dtvDataView = New DataView(dtsData.Tables(0))

                    ' The sort fixes the view order that every index-based reader in this class
                    ' relies on.
                    dtvDataView.Sort = "LineNumber"

            End Select


            Return dtvDataView

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Nothing is returned only from this exception path.
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Saves the batch card's lines by replacing them wholesale. It returns True when nothing
    ''' needed writing or every statement ran, and False when an execution fails or an exception is
    ''' caught.
    ''' </summary>
    Public Shared Function SaveBatchProcLines(typBatchCard As cls_FML_BatchCard, typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim lCount As Integer
            Dim bDeleteExisting As Boolean = False
            Dim bMustUpdateLine As Boolean = False

            'Check if the local grid is empty
            If typBatchCard.BatchProcLines Is Nothing OrElse typBatchCard.BatchProcLines.Length = 0 Then
                'Empty the local class
                'All the lines in the database should be deleted
                bDeleteExisting = True
            End If

            'Compare the class to the original version
            'If the sizes of the two arrays are different then Compare will cause
            'an exception so we need to put in a check first
            If typBatchCard.Orig_BatchProcLines Is Nothing OrElse typBatchCard.Orig_BatchProcLines.Count() = 0 Then
                ' With no baseline there is nothing to compare against, so the stored lines are
                ' cleared and the current ones inserted.
                bDeleteExisting = True
            Else
                'If there is a difference then we need to delete the all existing lines and resave the lines

                If Not clsCommonFunctions.EqualClassValues(typConnection, typBatchCard.BatchProcLines, typBatchCard.Orig_BatchProcLines, New List(Of String)) Then

                    ' Any difference, even in one field of one line, replaces every stored line of
                    ' the card.
                    bDeleteExisting = True
                    bMustUpdateLine = True

                End If
            End If

            'Delete all existing lines
            If bDeleteExisting Then

                'Delete all lines for the batch card
                sSQL = GetSQL_Delete_FML_BatchCardProcLine(typBatchCard.ID, typConnection)

                ' The delete is its own ExecTransaction call, separate from the insert batch
                ' below; a False here stops before any insert is sent.
                If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                    Return False
                End If

            End If

            ' Traced cases: unchanged lines with a non-empty baseline leave both flags False and
            ' nothing is written. An emptied grid with a baseline sets the delete flag; the loop
            ' then runs zero times and only the delete executes.
            If bDeleteExisting Or bMustUpdateLine Then

                sSQL = ""

                For lCount = 0 To typBatchCard.BatchProcLines.Length - 1

                    ' Each line gets the card's ID before its INSERT is built, so lines created
                    ' from a procedure or taken from another card are saved under this card.
                    typBatchCard.BatchProcLines(lCount).BatchCardID = typBatchCard.ID

                    ' All INSERTs are joined into one string, separated by a space and a newline,
                    ' and sent as a single batch.
                    sSQL = sSQL & GetSQL_Insert_FML_BatchCardProcLine(typBatchCard.BatchProcLines(lCount), typConnection) & " " & vbNewLine


                Next

                ' An empty string means there were no lines, so no second call is made.
                If sSQL <> "" Then

                    If Not typConnection.dbcConnector.ExecTransaction(sSQL) Then
                        Return False
                    End If

                End If

            End If

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Rebuilds a line array from a grid's view and hands it back through the ByRef argument; the
    ''' function itself sets no return value.
    ''' </summary>
    Public Shared Function PopulateProcLinesClass(dtvProcGridContents As DataView,
                                                  ByRef atypBatchProcLines As cls_FML_BatchCardProcLine(),
                                                          typConnection As clsConnectionVars)
        Try
            Dim atypProcLines As New List(Of cls_FML_BatchCardProcLine)
            Dim typProcLines As cls_FML_BatchCardProcLine

            'Populate all the operations lines
            For lCount As Integer = 0 To dtvProcGridContents.Count - 1

                ' Rows are read by view index and the count comes from the view, so rows hidden
                ' from the view, such as deleted rows, are not read.
                typProcLines = Populate_FML_BatchCardProcLine(dtvProcGridContents, typConnection, lCount)
                atypProcLines.Add(typProcLines)

            Next

            ' The ByRef array is replaced only after every row has been read, so an exception
            ' leaves the caller's array as it was.
            atypBatchProcLines = atypProcLines.ToArray
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Creates batch card lines from the lines of procedure lProcedureID.
    ''' </summary>
    Public Shared Function GetBatchCardProcLines(lProcedureID As Long, typConnection As clsConnectionVars) As cls_FML_BatchCardProcLine()

        Dim atypFML_BatchCardProcLine As cls_FML_BatchCardProcLine()

        Try
            ' ReDim to -1 gives a zero-length array, which is returned when the procedure has no
            ' lines.
            ReDim atypFML_BatchCardProcLine(-1)

            Dim dtvProcLines As DataView = clsProcedureLine.GetProcedureLines(lProcedureID, typConnection)

            If dtvProcLines Is Nothing OrElse dtvProcLines.Count = 0 Then
                Return atypFML_BatchCardProcLine
            End If


            ' Batch card ID 0 supplies the batch card column layout and LineNumber sort to hold
            ' the procedure rows.
            Dim dtvPopulatedBatchCard As DataView = GetBatchCardLines(0, typConnection)
            'Merge rows from the datasets into the same row
            dtvPopulatedBatchCard.Table.DataSet.Merge(dtvProcLines.Table.DataSet)
            'This does not create proper original rows as it reports that everything is changed
            'When the update is run this causes entire table to re-insert
            dtvPopulatedBatchCard.Table.AcceptChanges()

            'Even though it should be fine to just use the max number of rows from the  it is quite possible that the production list can be modified by the business
            'As this could redcue the number of rows then if it loops based on the product list
            'we loop through the dataview created from the two datasets
            'At least by adding the typFML_ProcOperations would technically allow it to expand
            ReDim atypFML_BatchCardProcLine(dtvProcLines.Count - 1)
            ' Rows are read through the merged view, so the array follows its LineNumber order and
            ' each object is filled from the batch card column set.
            For lRowCount As Integer = 0 To dtvPopulatedBatchCard.Count - 1

                Dim typFML_ProcOperation As cls_FML_BatchCardProcLine = Populate_FML_BatchCardProcLine(dtvPopulatedBatchCard, _
                                                                                                     typConnection, _
                                                                                                     lRowCount)

                atypFML_BatchCardProcLine(lRowCount) = typFML_ProcOperation

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' This return also runs after the Catch, so a failure part way through gives back the
        ' array as far as it was filled.
        Return atypFML_BatchCardProcLine


    End Function
End Class
