' Reads, maps and writes the support lines that belong to a support note, building every SQL
' statement as a string. GetSQL_SupportLine supplies the joined SELECT. GetSupportLines filters
' that SELECT by note and line type, and Populate_SupportLine turns one row of the result into a
' cls_SupportLine. The insert, update and delete builders return SQL text that InsertSupportLine,
' UpdateSupportLine and SaveSupportLines pass to the connector. Exceptions in every method are
' reported through typConnection.chlHandler.Err_Handler, and each SQL builder returns an EXEC
' LogCriticalError statement instead of its SQL when building throws.
Option Strict Off
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports CommonLibrary

Public Class clsSupportLine

    ''' <summary>
    ''' Returns all Support Lines for the Support Note that have the given Line Type.
    ''' </summary>
    ''' <param name="typConnection">Instance of clsConnectionVars class holding DB connection variables.</param>
    ''' <returns>Data Set.</returns>
    ''' <remarks>If the data set can't be fetched an error message is shown.</remarks>
    Public Shared Function GetSupportLines(lSupportNoteID As Long, eLineType As eSupportLineType, typConnection As clsConnectionVars) As DataSet
        Dim dtsDataset As DataSet
        Dim sSql As String = ""

        Try
            
            ' The note ID and the line type are concatenated as numbers, so note 42 gives "WHERE
            ' SupportNoteID = 42 AND LineType = " followed by the enum's numeric value.
            ' GetSQL_SupportLine appends this condition straight after its last JOIN.
            sSql = GetSQL_SupportLine(typConnection, "WHERE SupportNoteID = " & lSupportNoteID & " AND LineType = " & eLineType)
            ' Only ACTUAL lines are sorted, by transaction date; lines of any other type come back
            ' in whatever order the database returns them. The ORDER BY has to follow the WHERE,
            ' so it is appended to the finished statement rather than passed in the condition.
            if(eLineType = ICS_Enums.eSupportLineType.ACTUAL)then
                sSql = sSql & " order by SupportLine.[TransactionDate]"
            end if
            

            ''get the data set - no localised field names
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSql)

            ' An Error result is reported but does not stop the method, so the dataset is still
            ' passed to SetDefault and returned. An empty result is returned with no message.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
            End If
            Call Mod_GlobalVariables.gcmlFunction.SetDefault(dtsDataset, "")
            GetSupportLines = dtsDataset

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
            ' The function exits here before assigning its result, so after an exception the
            ' caller receives Nothing rather than a dataset.
            Exit Function
        End Try

    End Function


    ''' <summary>
    ''' Populates the SupportLine type object with all the information for the Support Line given on the dataset row provided.
    ''' </summary>
    ''' <param name="dtsDataset">Data Set to populate Support Line object with.</param>
    ''' <param name="typConnection">Instance of clsConnectionVars class holding DB connection variables.</param>
    ''' <param name="lRow">Row in data set to populate object with. Default is 0.</param>
    ''' <returns>ICS Support Line object containing data from given data set</returns>
    ''' <remarks>If the data set can't be populated an error message is shown.</remarks>
    Public Shared Function Populate_SupportLine(dtsDataset As DataSet, eLineType As eSupportLineType, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_SupportLine
        ' The object is created up front so that an empty dataset, an error or an exception still
        ' returns an instance, holding whatever fields were set before the failure.
        Dim typSupportLine As New cls_SupportLine
        Try
            With typConnection.dbcConnector
                ' DatasetIsEmpty has three outcomes. False means rows exist and the requested row
                ' is mapped, True leaves the new object at its defaults, and Error is reported.
                Select Case .DatasetIsEmpty(dtsDataset)

                    Case TrueFalseErrorType.False
                        ''take the given row
                        With dtsDataset.Tables(0).Rows(lRow)


                            ' lRow must be within the first table's rows. An out-of-range index,
                            ' or a DBNull in any column converted with CLng or CDbl, throws, and
                            ' the catch below reports it.
                            typSupportLine.ID = CLng(.Item("ID"))
                            typSupportLine.SupportNoteID = CLng(.Item("SupportNoteID"))
                            ' The line type comes from the caller's argument, not from the row, so
                            ' it must match the type the dataset was fetched with.
                            typSupportLine.LineType = eLineType
                            typSupportLine.TypeID = CLng(.Item("TypeID"))
                            ' Only the two date columns are checked for DBNull; when a date is
                            ' null, its property keeps its default value.
                            If Not IsDBNull(.Item("TransactionDate")) Then typSupportLine.TransactionDate = CDate(.Item("TransactionDate"))
                            typSupportLine.LineDetail = .Item("LineDetail")
                            typSupportLine.Hours = CDbl(.Item("Hours"))
                            typSupportLine.Rate = CDbl(.Item("Rate"))
                            typSupportLine.Extension = CDbl(.Item("Extension"))
                            typSupportLine.EnteredByID = CLng(.Item("EnteredByID"))
                            If Not IsDBNull(.Item("LastUpdated")) Then typSupportLine.LastUpdated = CDate(.Item("LastUpdated"))
                        End With
                    Case TrueFalseErrorType.True
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                                 .GetErrorException,
                                                                 MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try
        Return typSupportLine
    End Function


    ''' <summary>
    ''' Updates this SupportLine's information.
    ''' </summary>
    ''' <param name="typSupportLine">ICS SupportLine type object to be updated.</param>
    ''' <param name="typConnection">Instance of clsConnectionVars class holding DB connection variables.</param>
    ''' <returns>True or False</returns>
    Public Shared Function UpdateSupportLine(typSupportLine As cls_SupportLine, typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False

        Try


            Dim sSql As String = ""

            ' The statement rewrites every column of the row whose ID matches typSupportLine.ID.
            ' It is run with ExecSQL, whereas SaveSupportLines uses ExecTransaction.
            sSql = GetSQL_Update_SupportLine(typSupportLine, typConnection)


            ''execute SQL
            bRet = typConnection.dbcConnector.ExecSQL(sSql)

            ''if SQL failed/didn't affect anything
            If bRet = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try

        UpdateSupportLine = bRet
    End Function

    ''' <summary>
    ''' Inserts one line as a new row through ExecSQL. A False result is reported with the
    ''' connector's stored exception and returned, and an exception also yields False because bRet
    ''' starts False.
    ''' </summary>
    Public Shared Function InsertSupportLine(typSupportLine As cls_SupportLine, typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False

        Try
            Dim sSql As String = ""
                sSql = GetSQL_Insert_SupportLine(typSupportLine, typConnection)

            ''execute SQL
            bRet = typConnection.dbcConnector.ExecSQL(sSql)

            ''if SQL failed/didn't affect anything
            If bRet = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException,
                                                         MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try

        InsertSupportLine = bRet
    End Function


    ''' <summary>
    ''' Returns the SQL to insert this Support Line into the DB as a new record.
    ''' </summary>
    ''' <param name="typSupportLine">The SupportLine object to be inserted into the DB as a new record.</param>
    ''' <param name="typConnection">Instance of clsConnectionVars class holding DB connection variables.</param>
    ''' <returns>SQL.</returns>
    Public Shared Function GetSQL_Insert_SupportLine(typSupportLine As cls_SupportLine, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typSupportLine
                ''build SQL
                strSQL = " INSERT INTO [SupportLine] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [SupportNoteID] "
                strSQL = strSQL & ", [LineType] "
                strSQL = strSQL & ", [TypeID] "
                strSQL = strSQL & ", [TransactionDate] "
                strSQL = strSQL & ", [LineDetail] "
                strSQL = strSQL & ", [Hours] "
                strSQL = strSQL & ", [Rate] "
                strSQL = strSQL & ", [Extension] "
                strSQL = strSQL & ", [EnteredByID] "
                strSQL = strSQL & ", [LastUpdated] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & .SupportNoteID
                ' LineType is an enum, so it is written as its underlying numeric value.
                strSQL = strSQL & ", " & .LineType
                strSQL = strSQL & ", " & .TypeID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.LineDetail)
                ' Numbers use the invariant culture so the decimal separator is always a point.
                ' Hours 1.5 becomes "1.5", whereas a comma-decimal culture would give "1,5" and
                ' the comma would split it into two values.
                strSQL = strSQL & ", " & .Hours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .Rate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL = strSQL & ", " & .Extension.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' EnteredByID is taken from the current user in chlHandler, not from the object,
                ' and LastUpdated comes from the server's getdate(). The object's own values for
                ' these two fields are ignored.
                strSQL = strSQL & ", " & typConnection.chlHandler.UserID
                strSQL = strSQL & ", getdate() "
                strSQL = strSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a statement that calls LogCriticalError with this
            ' method's name, and that statement is executed in place of the insert.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Returns the SQL to update this Support Line in the DB.
    ''' </summary>
    ''' <param name="typSupportLine">The SupportLine object to be updated.</param>
    ''' <param name="typConnection">Instance of clsConnectionVars class holding DB connection variables.</param>
    ''' <returns>SQL.</returns>
    Public Shared Function GetSQL_Update_SupportLine(typSupportLine As cls_SupportLine, typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            With typSupportLine
                ''build SQL
                sSql = " UPDATE [SupportLine] "
                sSql = sSql & " SET "
                ' Every column is written, including SupportNoteID and LineType, so any field left
                ' at its default in the object overwrites the stored value.
                sSql = sSql & "  [SupportNoteID] = " & .SupportNoteID
                sSql = sSql & ", [LineType] = " & .LineType
                sSql = sSql & ", [TypeID] = " & .TypeID
                sSql = sSql & ", [TransactionDate] = " & typConnection.dbcConnector.Date2SQL(.TransactionDate)
                sSql = sSql & ", [LineDetail] = " & typConnection.dbcConnector.Str2SQL(.LineDetail)
                sSql = sSql & ", [Hours] = " & .Hours.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSql = sSql & ", [Rate] = " & .Rate.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSql = sSql & ", [Extension] = " & .Extension.ToString(System.Globalization.CultureInfo.InvariantCulture)
                ' EnteredByID is reset to the current user on every update, so afterwards it holds
                ' whoever made the update, not whoever first entered the line.
                sSql = sSql & ", [EnteredByID] = " & typConnection.chlHandler.UserID
                sSql = sSql & ", [LastUpdated] = getdate() "
                sSql = sSql & " WHERE "
                ' The match is on ID alone, so an object with ID 17 yields "WHERE  [ID]  = 17".
                ' The object's ID must therefore be the one it was loaded with.
                sSql = sSql & " [ID] "
                sSql = sSql & " = "
                sSql = sSql & .ID
            End With

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Builds a delete of every line of the note, whatever its line type. SaveSupportLines runs it
    ''' before reinserting the note's lines.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SupportLine(lSupportNoteID As Long, typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try


            sSql = " DELETE [SupportLine] "
            sSql = sSql & " WHERE "
            sSql = sSql & " [SupportNoteID] = " & lSupportNoteID


        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the last JOIN, so it must be empty (all lines) or
    ''' begin with WHERE, and any ORDER BY has to be added after it.
    ''' </summary>
    Public Shared Function GetSQL_SupportLine(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSql As String = ""

        Try

            sSql = " SELECT "
            ' ID is qualified with its table because Param, Param_ML and User, joined below, also
            ' have an ID column.
            sSql = sSql & "  [SupportLine].[ID] "
            sSql = sSql & ", [SupportNoteID] "
            sSql = sSql & ", [LineType] "
            sSql = sSql & ", [TypeID] "
            sSql = sSql & ", [TransactionDate] "
            sSql = sSql & ", [LineDetail] "
            sSql = sSql & ", [Hours] "
            sSql = sSql & ", [Rate] "
            sSql = sSql & ", [Extension] "
            sSql = sSql & ", [SupportLine].[EnteredByID] "
            sSql = sSql & ", [SupportLine].[LastUpdated] "
            
            ' The type's Code and Description are built by GetSQL_MLField from the P_Type and
            ' P_Type_ML aliases of the joins below, under the names TypeCode and TypeDesc.
            sSql = sSql & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Type", "P_Type_ML", "TypeCode")
            sSql = sSql & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Type", "P_Type_ML", "TypeDesc")
            sSql = sSql & ", [P_Type].[Numfield1] as Rate"
            
            sSql = sSql & ", [User].[Username] "            

            sSql = sSql & " FROM [SupportLine] "
            ' LEFT JOINs keep a line in the result even when its TypeID has no Param row or its
            ' EnteredByID no User row; the joined columns are then null.
            sSql = sSql & " LEFT JOIN [Param] as [P_Type] on [P_Type].[ID] = [SupportLine].[TypeID]"
            sSql = sSql & " LEFT JOIN [Param_ML] as [P_Type_ML] on [P_Type_ML].ID = [P_Type].[ID]"
            sSql = sSql & " LEFT JOIN [User] on [User].[ID] = [SupportLine].[EnteredByID]"
            sSql = sSql & sCondition

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
        End Try
        Return sSql
    End Function

    ''' <summary>
    ''' Saves Support Lines to the DB.
    ''' </summary>
    Public Shared Function SaveSupportLines(typSupportNote As cls_Support_Notes, typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean
        Dim iLoop As Integer
        Try

            ''delete all of the Support Lines for this Support Note
            Dim sSql As String = ""
            ' The note's existing lines, of every type, are deleted first so that the inserts
            ' below replace them. Running the inserts first would let the delete remove the new
            ' rows too.
            sSql = GetSQL_Delete_SupportLine(typSupportNote.ID, typConnection)
            bRet = typConnection.dbcConnector.ExecTransaction(sSql)

            ''if SQL failed/didn't affect anything
            If bRet = False Then
                ' This early return, and a failed insert below, give False without calling
                ' Err_Handler, so reporting is left to the caller.
                Return False
            End If

            ''save each support line to the DB
            With typSupportNote
                ' An empty SupportLines array skips the loop, and the result is that of the
                ' delete. A Nothing array makes Length throw after the delete has already run.
                For iLoop = 0 To .SupportLines.Length - 1

                    ' Each line is stamped with the note's ID before its SQL is built, because the
                    ' insert writes .SupportNoteID. This also changes the caller's line objects.
                    typSupportNote.SupportLines(iLoop).SupportNoteID = typSupportNote.ID

                    sSql = GetSQL_Insert_SupportLine(typSupportNote.SupportLines(iLoop), typConnection)

                    ''execute SQL
                    bRet = typConnection.dbcConnector.ExecTransaction(sSql)

                    ''if SQL failed/didn't affect anything
                    If bRet = False Then
                        ' The first failed insert stops the loop: lines before it have been sent,
                        ' and lines after it are not attempted.
                        Exit For
                    End If

                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     ex,
                                                     MsgBoxStyle.Critical)
            Return False
        End Try

        SaveSupportLines = bRet
    End Function

End Class
