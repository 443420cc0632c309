''' <summary>
''' Maps rows of FML_EquipPropertyLine, the value lines of an equipment property set, to
''' cls_FML_EquipPropertyLine objects and builds the SQL that inserts, updates, deletes and selects
''' them. Reads follow the same path as the header class: GetFML_EquipPropertyLine builds a
''' condition, GetSQL_FML_EquipPropertyLine appends it to the SELECT, and
''' Populate_FML_EquipPropertyLine fills one object from the result. SaveEquipPropertyLines is the
''' path that clsEquipProperty.SaveEquipProperty uses. It needs the parent set's ID to be final,
''' because it deletes every line carrying that EquipPropertyID and reinserts the list inside one
''' connector transaction. The per-line update and single-line delete builders are not called on
''' that save path.
''' </summary>
Public Class clsEquipPropertyLine

    '=======================================================================
    ' Populate a cls_FML_EquipPropertyLine Object from the passed Dataset
    '=======================================================================
    Public Shared Function Populate_FML_EquipPropertyLine(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_EquipPropertyLine

        ' Returned with its defaults when the result set is empty or an error occurs.
        Dim typFML_EquipPropertyLine As New cls_FML_EquipPropertyLine
        Try
            ' Only the False outcome reads a row. True leaves the defaults, and Error is reported
            ' with the connector's stored exception.
            Dim teResult As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case teResult
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Columns are read by name. A DBNull in any column except ValueText fails
                        ' the conversion and ends in the Catch, keeping the fields already read.
                        typFML_EquipPropertyLine.ID = .Item("ID")
                        typFML_EquipPropertyLine.EquipPropertyID = .Item("EquipPropertyID")
                        typFML_EquipPropertyLine.MasterPropertyID = .Item("MasterPropertyID")
                        typFML_EquipPropertyLine.LineNo = .Item("LineNo")
                        ' ToString turns a null ValueText into an empty string instead of failing
                        ' the assignment.
                        typFML_EquipPropertyLine.ValueText = .Item("ValueText").ToString
                        typFML_EquipPropertyLine.ValueNumber = .Item("ValueNumber")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typFML_EquipPropertyLine
    End Function

    '=======================================================================
    ' Update a EquipPropertyLine
    '=======================================================================
    Public Shared Function UpdateFML_EquipPropertyLine(ByVal typFML_EquipPropertyLine As cls_FML_EquipPropertyLine, _
                                    ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            ' If the builder failed, the LogCriticalError call replaces the UPDATE and ExecSQL
            ' runs it. A False from ExecSQL is reported with the connector's stored exception.
            sSQL = GetSQL_Update_FML_EquipPropertyLine(typFML_EquipPropertyLine, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bResult
    End Function

    '=======================================================================
    ' Insert a cls_FML_EquipPropertyLine object
    '=======================================================================
    Public Shared Function InsertFML_EquipPropertyLine(ByVal typFML_EquipPropertyLine As cls_FML_EquipPropertyLine, _
                                    ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            ' SaveEquipPropertyLines does not go through here; it passes the same builder's SQL to
            ' ExecTransaction so the insert joins its transaction.
            sSQL = GetSQL_Insert_FML_EquipPropertyLine(typFML_EquipPropertyLine, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bResult
    End Function

    '=======================================================================
    ' Returns SQL Insert statement for EquipPropertyLine
    '=======================================================================
    Public Shared Function GetSQL_Insert_FML_EquipPropertyLine(ByVal typFML_EquipPropertyLine As cls_FML_EquipPropertyLine, _
                                    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_EquipPropertyLine
                ' ID is not in the column list. EquipPropertyID must already hold the parent set's
                ' key, and SaveEquipPropertyLines sets it just before calling this builder.
                sSQL = " INSERT INTO [FML_EquipPropertyLine] "
                sSQL &= " ( "
                sSQL &= "  [EquipPropertyID] "
                sSQL &= ", [MasterPropertyID] "
                sSQL &= ", [LineNo] "
                sSQL &= ", [ValueText] "
                sSQL &= ", [ValueNumber] "
                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "

                sSQL &= "  " & .EquipPropertyID
                sSQL &= ", " & .MasterPropertyID
                sSQL &= ", " & .LineNo
                ' Only ValueText goes through Str2SQL; the other fields are concatenated as their
                ' string form. Example: EquipPropertyID 12, MasterPropertyID 4, LineNo 1 and
                ' ValueNumber 25 give VALUES ( 12, 4, 1, <text>, 25 ).
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ValueText)
                sSQL &= ", " & .ValueNumber

                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On exception the partial text is replaced by the LogCriticalError call named after
            ' this method. Inside SaveEquipPropertyLines, ExecTransaction then runs that call in
            ' place of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    '=======================================================================
    ' Returns SQL Update statement for Update EquipPropertyLine
    '=======================================================================
    Public Shared Function GetSQL_Update_FML_EquipPropertyLine(ByVal typFML_EquipPropertyLine As cls_FML_EquipPropertyLine, _
                                    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_EquipPropertyLine
                sSQL = " UPDATE [FML_EquipPropertyLine] "

                sSQL &= " SET "
                ' All columns except ID are written from the object, and the line is matched by
                ' its own ID. Example: ID 88 ends the text with " WHERE  [ID]  = 88".
                sSQL &= "  [EquipPropertyID] = " & .EquipPropertyID
                sSQL &= ", [MasterPropertyID] = " & .MasterPropertyID
                sSQL &= ", [LineNo] = " & .LineNo
                sSQL &= ", [ValueText] = " & typConnection.dbcConnector.Str2SQL(.ValueText)
                sSQL &= ", [ValueNumber] = " & .ValueNumber

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    '=======================================================================
    ' Returns SQL Delete statement for Delete EquipPropertyLine
    '=======================================================================
    Public Shared Function GetSQL_Delete_FML_EquipPropertyLine(ByVal lEquipPropertyID As Long, _
                                    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Removes every line of one set at once. Example: EquipPropertyID 12 gives " DELETE
            ' [FML_EquipPropertyLine]  WHERE  [EquipPropertyID] = 12".
            sSQL = " DELETE [FML_EquipPropertyLine] "
            sSQL &= " WHERE "
            sSQL &= " [EquipPropertyID] = " & lEquipPropertyID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Overload that deletes a single line by its own ID. It is chosen when a
    ''' cls_FML_EquipPropertyLine is passed; a Long argument selects the set-wide overload above.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_EquipPropertyLine(ByVal typFML_EquipPropertyLine As cls_FML_EquipPropertyLine, _
                                    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FML_EquipPropertyLine] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFML_EquipPropertyLine.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    '=======================================================================
    ' Returns SQL for EquipPropertyLine
    '=======================================================================
    Public Shared Function GetSQL_FML_EquipPropertyLine(ByVal typConnection As clsConnectionVars, _
                            Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try

            ' These names must match those read by name in Populate_FML_EquipPropertyLine. No
            ' ORDER BY is added, so the condition decides row order, and with it which row
            ' Populate reads.
            sSQL = " SELECT "
            '01 - ID
            sSQL &= "  [ID] "
            '02 - EquipPropertyID
            sSQL &= ", [EquipPropertyID] "
            '03 - MasterPropertyID
            sSQL &= ", [MasterPropertyID] "
            '04 - LineNo
            sSQL &= ", [LineNo] "
            '05 - ValueText
            sSQL &= ", [ValueText] "
            '06 - ValueNumber
            sSQL &= ", [ValueNumber] "
            sSQL &= " FROM [FML_EquipPropertyLine] "
            ' Appended verbatim, so the condition needs its own leading space and keyword. An
            ' empty condition selects all lines of all sets.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    '=======================================================================
    ' Returns a cls_FML_EquipPropertyLine, using one field
    '=======================================================================
    Public Shared Function GetFML_EquipPropertyLine(ByVal lFML_EquipPropertyLineID As Long, _
                                             ByVal typConnection As clsConnectionVars) As cls_FML_EquipPropertyLine

        Dim typFML_EquipPropertyLine As New cls_FML_EquipPropertyLine
        Try

            ' Example: 88 becomes " WHERE [ID] = 88" and goes to the String overload.
            typFML_EquipPropertyLine = GetFML_EquipPropertyLine(" WHERE [ID] = " & lFML_EquipPropertyLineID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typFML_EquipPropertyLine

    End Function

    '=======================================================================
    ' Returns a cls_FML_EquipPropertyLine, using the passed condition
    '=======================================================================
    Public Shared Function GetFML_EquipPropertyLine(ByVal sSearchClause As String, _
                            ByVal typConnection As clsConnectionVars) As cls_FML_EquipPropertyLine

        Dim typEquipPropertyLine As New cls_FML_EquipPropertyLine
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FML_EquipPropertyLine(typConnection, sSearchClause)
            ' Only row 0 is read, so a condition that matches several lines, such as one on
            ' EquipPropertyID, returns just the first row.
            typEquipPropertyLine = clsEquipPropertyLine.Populate_FML_EquipPropertyLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typEquipPropertyLine
    End Function

    '=======================================================================
    ' Save EquipPropertyLines
    '=======================================================================
    Public Shared Function SaveEquipPropertyLines(typEquipProperty As cls_FML_EquipProperty, _
                                               typConnection As clsConnectionVars) As Boolean
        ' Replaces the stored lines with the list: all existing rows of the set are deleted, then
        ' every line is inserted anew. Lines removed from the list disappear, and an empty list
        ' leaves the set with no lines.
        Try
            ' bResult starts False, but the delete assigns it before the loop reads it.
            Dim sSQL As String = "", bResult As Boolean = False

            ' The delete and all inserts run in one transaction: if any of them fails, everything
            ' is rolled back and the stored lines are left as they were.
            typConnection.dbcConnector.BeginTransaction()

            'Delete ALL lines
            sSQL = GetSQL_Delete_FML_EquipPropertyLine(typEquipProperty.ID, typConnection)
            ' The Long overload is chosen because ID is a Long, so this removes lines by
            ' EquipPropertyID rather than one line by its own ID. A failed delete keeps every
            ' insert from running.
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            For iLine As Integer = 0 To typEquipProperty.Lines.Count - 1
                ' Tested before each insert, so the first failure, from the delete or any insert,
                ' ends the loop. Example: with three lines and the second insert failing, the
                ' third is never sent and control reaches the rollback.
                If Not bResult Then Exit For
                ' Each line is restamped with the parent's ID, which for a new set is the
                ' Identity() value just read. LineNo is written as each object holds it and is not
                ' renumbered here.
                typEquipProperty.Lines(iLine).EquipPropertyID = typEquipProperty.ID
                sSQL = GetSQL_Insert_FML_EquipPropertyLine(typEquipProperty.Lines(iLine), typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            Next

            If bResult Then
                ' With no earlier failure the result is whatever CommitTransaction reports, so a
                ' failed commit still returns False.
                bResult = typConnection.dbcConnector.CommitTransaction()
            Else
                typConnection.dbcConnector.RollbackTransaction()
            End If

            Return bResult

        Catch ex As Exception
            ' Rolls back whatever part of the delete and inserts ran before the exception, then
            ' reports it.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try
    End Function

End Class
