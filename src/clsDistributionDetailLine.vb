''' <summary>
''' Reads, writes and builds SQL for rows of the FMS_DistributionDetailLine table, each held in a
''' cls_FMS_DistributionDetailLine with its four columns. Reads go through
''' GetFMS_DistributionDetailLine or GetFMS_DistributionDetailLineList, which build a SELECT with
''' GetSQL_FMS_DistributionDetailLine, fetch a DataSet through typConnection.dbcConnector and
''' convert it with Populate_FMS_DistributionDetailLineList. Writes go through
''' InsertFMS_DistributionDetailLine or UpdateFMS_DistributionDetailLine, which open a transaction
''' on the shared connector, run the statement from the matching GetSQL_ builder, commit, and roll
''' back on failure. Errors are reported through typConnection.chlHandler instead of being thrown,
''' so each method hands back a value: a list, a blank object, a flag, or a logging call in place of
''' SQL.
''' </summary>
Public Class clsDistributionDetailLine

    ''' <summary>
    ''' Converts each row of the first table into one object, in row order. An empty DataSet gives
    ''' an empty list, and the connector's Error result is reported and also gives an empty list. A
    ''' DBNull or unconvertible value in any of the four columns throws inside the loop. The catch
    ''' reports it, and the list keeps only the rows read before the failing one.
    ''' </summary>
    Public Shared Function Populate_FMS_DistributionDetailLineList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_FMS_DistributionDetailLine)
        Dim lstReturnList As New List(Of cls_FMS_DistributionDetailLine)

        Try
            '*** Check for empty Dataset.
            Select Case (typConnection.dbcConnector.DatasetIsEmpty(dtsDataset))

                '*** Dataset IS populated, so go ahead and populate the object.
                Case DBConnector.TrueFalseErrorType.False

                    '*** Populate the Object from the DataSet.
                    For Each row As DataRow In dtsDataset.Tables(0).Rows()

                        '*** Read the row into a class
                        Dim newFMS_DistributionDetailLine As New cls_FMS_DistributionDetailLine
                        newFMS_DistributionDetailLine.ID = CLng(row.Item("ID"))
                        newFMS_DistributionDetailLine.DistributionDetailID = CLng(row.Item("DistributionDetailID"))
                        newFMS_DistributionDetailLine.Amount = CDec(row.Item("Amount"))
                        newFMS_DistributionDetailLine.DocumentDetailID = CLng(row.Item("DocumentDetailID"))

                        '*** Add the class to the return list.
                        lstReturnList.Add(newFMS_DistributionDetailLine)

                        row = Nothing
                    Next row

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), _
                        MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (lstReturnList)
    End Function

    ''' <summary>
    ''' Runs the statement from GetSQL_Update_FMS_DistributionDetailLine in its own transaction on
    ''' the shared connector. Commit is tried only after a successful execute, and a failure of
    ''' either one rolls back and reports the connector's stored error. True comes back only when
    ''' both succeed.
    ''' </summary>
    Public Shared Function UpdateFMS_DistributionDetailLine(ByVal typFMS_DistributionDetailLine As cls_FMS_DistributionDetailLine, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bolSuccess_flag As Boolean = False
        Dim strSQL As String    '*** SQL string to update Record.

        Try


            '*** Start transaction.
            typConnection.dbcConnector.BeginTransaction()

            '*** Create the update SQL statement.
            strSQL = GetSQL_Update_FMS_DistributionDetailLine(typFMS_DistributionDetailLine, typConnection)

            '*** Execute the SQL statement.
            bolSuccess_flag = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bolSuccess_flag Then bolSuccess_flag = typConnection.dbcConnector.CommitTransaction()

            '*** Test the results.
            If bolSuccess_flag = False Then
                '*** Update failed... rollback results.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), _
                    MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception from any step, including BeginTransaction, is also rolled back and
            ' reported here.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                MsgBoxStyle.Critical)
        End Try

        Return (bolSuccess_flag)
    End Function

    ''' <summary>
    ''' Inserts one line in its own transaction. The builder returns an empty string for a zero
    ''' amount, and OrElse short-circuits on it, so no statement runs but the transaction is still
    ''' committed. Example: Amount 0 gives "" → True → commit → True. Amount 12.5 runs the INSERT
    ''' and returns the execute-then-commit result.
    ''' </summary>
    Public Shared Function InsertFMS_DistributionDetailLine(ByVal typFMS_DistributionDetailLine As cls_FMS_DistributionDetailLine, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bolSuccess_flag As Boolean = False  '*** Assume failure.
        Dim strSQL As String    '*** SQL string containing the insert command.

        Try
            '*** Start transaction.
            typConnection.dbcConnector.BeginTransaction()

            '*** Create the insert SQL statement.
            strSQL = GetSQL_Insert_FMS_DistributionDetailLine(typFMS_DistributionDetailLine, typConnection)

            '*** Execute the SQL statement. A zero-amount line gives no statement and has nothing to write.
            bolSuccess_flag = (strSQL = "") OrElse typConnection.dbcConnector.ExecTransaction(strSQL)

            If bolSuccess_flag Then bolSuccess_flag = typConnection.dbcConnector.CommitTransaction()

            If bolSuccess_flag = False Then
                '*** Insert failed... rollback results and exit function failture.
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), _
                    MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been reported, so a later caller
                ' reading GetErrorException does not see this failure.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            '*** Error setting rollback flag.  rollback results and exit failture.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                MsgBoxStyle.Critical)
        End Try

        Return (bolSuccess_flag)
    End Function

    ''' <summary>
    ''' Builds a one-row INSERT. ID is not in the column list, so the database supplies it. A zero
    ''' Amount returns an empty string, which InsertFMS_DistributionDetailLine treats as nothing to
    ''' write.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_DistributionDetailLine(ByVal typFMS_DistributionDetailLine As cls_FMS_DistributionDetailLine, ByVal typConnection As clsConnectionVars) As String

        Dim strReturnSQL As String = ""

        Try
            If typFMS_DistributionDetailLine.Amount = 0 Then Return ""
            With typFMS_DistributionDetailLine
                strReturnSQL = " INSERT INTO [FMS_DistributionDetailLine] "
                strReturnSQL &= " ( "
                '*** External Field List.
                strReturnSQL &= "  [DistributionDetailID] "
                strReturnSQL &= ", [Amount] "
                strReturnSQL &= ", [DocumentDetailID] "
                strReturnSQL &= " ) "

                strReturnSQL &= " VALUES "
                strReturnSQL &= " ( "

                '*** External Field List.
                strReturnSQL &= "  " & .DistributionDetailID
                ' InvariantCulture forces a period as the decimal separator. 12.5 is written as
                ' 12.5 even where the current culture would give 12,5, which SQL would read as two
                ' values and so break the column count.
                strReturnSQL &= ", " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturnSQL &= ", " & .DocumentDetailID
                strReturnSQL &= " ) "

            End With
        Catch ex As Exception
            ' On failure the statement is replaced by a call to the LogCriticalError procedure
            ' with this method's name, so whoever executes the returned text runs that call
            ' instead of the insert.
            strReturnSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                MsgBoxStyle.Critical)
        End Try

        Return (strReturnSQL)

    End Function

    ''' <summary>
    ''' Rewrites the three data columns of the row whose ID matches, and never changes ID itself.
    ''' Example: ID 7, DistributionDetailID 3, Amount 12.5 and DocumentDetailID 9 give UPDATE
    ''' [FMS_DistributionDetailLine] SET [DistributionDetailID] = 3, [Amount] = 12.5,
    ''' [DocumentDetailID] = 9 WHERE [ID] = 7 (extra spaces aside).
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_DistributionDetailLine(ByVal typFMS_DistributionDetailLine As cls_FMS_DistributionDetailLine, ByVal typConnection As clsConnectionVars) As String
        Dim strReturnSQL As String = ""

        Try
            With typFMS_DistributionDetailLine
                strReturnSQL = " UPDATE [FMS_DistributionDetailLine] "
                strReturnSQL &= " SET "
                '*** Modifiable SET values
                strReturnSQL &= " [DistributionDetailID] = " & .DistributionDetailID
                strReturnSQL &= ", [Amount] = " & .Amount.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strReturnSQL &= ", [DocumentDetailID] = " & .DocumentDetailID

                strReturnSQL &= " WHERE "
                strReturnSQL &= " [ID] "
                strReturnSQL &= " = "
                ' The Long is appended as its digits with no quotes around it.
                strReturnSQL &= .ID

            End With
        Catch ex As Exception
            strReturnSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (strReturnSQL)
    End Function

    ''' <summary>
    ''' Only builds the DELETE by ID; no method of this class executes it, so the caller runs the
    ''' returned text.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_DistributionDetailLine(ByVal typFMS_DistributionDetailLine As cls_FMS_DistributionDetailLine, ByVal typConnection As clsConnectionVars) As String
        Dim strReturnSQL As String

        Try
            strReturnSQL = " DELETE [FMS_DistributionDetailLine] "
            strReturnSQL &= " WHERE "
            strReturnSQL &= " [ID] = " & typFMS_DistributionDetailLine.ID

        Catch ex As Exception
            strReturnSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturnSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must bring its own leading space and
    ''' keyword such as WHERE. The default empty condition selects every row. These four column
    ''' names are the ones Populate_FMS_DistributionDetailLineList reads by name, so a rename here
    ''' must be matched there.
    ''' </summary>
    Public Shared Function GetSQL_FMS_DistributionDetailLine(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim strReturnSQL As String

        Try
            strReturnSQL = " SELECT "
            '*** External field list.
            strReturnSQL &= "  [ID] "
            strReturnSQL &= ", [DistributionDetailID] "
            strReturnSQL &= ", [Amount] "
            strReturnSQL &= ", [DocumentDetailID] "
            strReturnSQL &= " FROM [FMS_DistributionDetailLine] "
            strReturnSQL &= sCondition

        Catch ex As Exception
            strReturnSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                MsgBoxStyle.Critical)
        End Try

        Return (strReturnSQL)

    End Function

    ''' <summary>
    ''' Wraps the ID in a clause and delegates to the string overload: 42 gives " WHERE [ID] = 42".
    ''' With no match the result is a new object whose ID is 0.
    ''' </summary>
    Public Shared Function GetFMS_DistributionDetailLine(ByVal lFMS_DistributionDetailLineID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_DistributionDetailLine
        Dim typReturnFMS_DistributionDetailLine As New cls_FMS_DistributionDetailLine

        Try
            typReturnFMS_DistributionDetailLine = GetFMS_DistributionDetailLine(" WHERE [ID] = " & lFMS_DistributionDetailLineID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                    MsgBoxStyle.Critical)
        End Try

        Return (typReturnFMS_DistributionDetailLine)
    End Function

    ''' <summary>
    ''' When the clause matches several rows, only the first is returned. Unless the clause has an
    ''' ORDER BY, the database decides which row comes first. An empty result or an exception gives
    ''' a new blank object, so callers never receive Nothing.
    ''' </summary>
    Public Shared Function GetFMS_DistributionDetailLine(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_DistributionDetailLine
        Dim typReturnDistributionDetailLine As cls_FMS_DistributionDetailLine
        Dim lstDistributionDetailLine As List(Of cls_FMS_DistributionDetailLine)

        Try
            Dim strSQL As String = GetSQL_FMS_DistributionDetailLine(typConnection, sSearchClause)
            lstDistributionDetailLine = Populate_FMS_DistributionDetailLineList(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

            If lstDistributionDetailLine.Count > 0 Then
                typReturnDistributionDetailLine = lstDistributionDetailLine.Item(0)
            Else
                typReturnDistributionDetailLine = New cls_FMS_DistributionDetailLine
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                MsgBoxStyle.Critical)
            typReturnDistributionDetailLine = New cls_FMS_DistributionDetailLine
        End Try

        Return (typReturnDistributionDetailLine)
    End Function

    ''' <summary>
    ''' Same query path as the single-record lookup, but returns every matched row. An exception
    ''' thrown here leaves the empty list created at the start.
    ''' </summary>
    Public Shared Function GetFMS_DistributionDetailLineList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_FMS_DistributionDetailLine)
        Dim lstReturnDistributionDetailLine As New List(Of cls_FMS_DistributionDetailLine)

        Try
            Dim sSQL As String = GetSQL_FMS_DistributionDetailLine(typConnection, sSearchClause)

            lstReturnDistributionDetailLine = Populate_FMS_DistributionDetailLineList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (lstReturnDistributionDetailLine)
    End Function

End Class

''' <summary>
''' Data holder for one FMS_DistributionDetailLine row. A new instance has all four fields at 0,
''' which is what the lookups return when nothing is found.
''' </summary>
Public Class cls_FMS_DistributionDetailLine
    Public ID As Long   '*** Primary Database Key.
    Public DistributionDetailID As Long
    Public Amount As Decimal
    Public DocumentDetailID As Long

    '*** Default constructor.
    Public Sub New()
    End Sub

    ''' <summary>
    ''' MemberwiseClone copies each field. All four are value types, so the copy shares nothing with
    ''' the original and can be edited on its own.
    ''' </summary>
    Public Function Clone() As cls_FMS_DistributionDetailLine
        Return DirectCast(Me.MemberwiseClone(), cls_FMS_DistributionDetailLine)
    End Function

End Class
