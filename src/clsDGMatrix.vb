' Reads, writes and checks rows of TMS_DGMatrix, each pairing two DG class IDs and two UN ID
' numbers. Read paths build a SELECT with GetSQL_TMS_DGMatrix, fetch a DataView and map one row
' through Populate_TMS_DGMatrix. Write paths wrap SQL from the insert or update builder in a
' transaction on the shared dbcConnector, then commit or roll back. The validation methods gather
' the classes and UN numbers involved and look for matrix rows whose both sides appear in that
' set, either asking the user whether to continue or rejecting outright. Failures are reported
' through chlHandler.Err_Handler and surface as False, an empty string or a default object.
Imports DBConnector
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports System.Web

Public Class clsDGMatrix

#Region "TMS_DGMatrix"
    ''' <summary>
    ''' Maps row iRow of dtvLines onto a new cls_TMS_DGMatrix. When the view has iRow or fewer rows,
    ''' the object comes back with its defaults: ID 0, class IDs 0 and empty UN numbers. Callers can
    ''' therefore test ID to tell that nothing was found.
    ''' </summary>
    Public Shared Function Populate_TMS_DGMatrix(ByVal dtvLines As DataView, ByVal typConnection As clsConnectionVars, ByVal iRow As Integer) As cls_TMS_DGMatrix
        Dim typTMS_DGMatrix As New cls_TMS_DGMatrix

        Try

            ' A missing view or table is treated as a failed read and reported with the
            ' connector's stored error; the default object is still returned.
            If dtvLines Is Nothing OrElse dtvLines.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            ElseIf dtvLines.Count > iRow Then
                Dim drwRow As DataRowView = dtvLines(iRow)

                ' Numeric columns are assigned without conversion, so a DBNull here throws into
                ' the Catch and leaves the remaining fields at their defaults.
                typTMS_DGMatrix.ID = drwRow.Item("ID")

                typTMS_DGMatrix.DGClassID1 = drwRow.Item("DGClassID1")
                typTMS_DGMatrix.DGClassID2 = drwRow.Item("DGClassID2")

                ' ToString turns a DBNull UN number into an empty string, which matches the
                ' field's default.
                typTMS_DGMatrix.DGUNIDNumber1 = drwRow.Item("DGUNIDNumber1").ToString()
                typTMS_DGMatrix.DGUNIDNumber2 = drwRow.Item("DGUNIDNumber2").ToString()

                drwRow = Nothing

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTMS_DGMatrix

    End Function
    ''' <summary>
    ''' Runs one UPDATE in its own transaction. The result is True only when both the statement and
    ''' the commit succeed; any other outcome rolls back and reports the connector error.
    ''' </summary>
    Public Shared Function UpdateTMS_DGMatrix(ByVal typTMS_DGMatrix As cls_TMS_DGMatrix, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnRet As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_TMS_DGMatrix(typTMS_DGMatrix, typConnection)

            blnRet = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' The commit is attempted only after a successful execute, and a failed commit also
            ' falls into the rollback below.
            If blnRet Then
                blnRet = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnRet Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRet

    End Function
    ''' <summary>
    ''' Follows the same transaction pattern as UpdateTMS_DGMatrix, but for an INSERT. After
    ''' reporting a failure it also clears the connector's stored error, so a later call does not
    ''' report it again.
    ''' </summary>
    Public Shared Function InsertTMS_DGMatrix(ByVal typTMS_DGMatrix As cls_TMS_DGMatrix, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnRet As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_TMS_DGMatrix(typTMS_DGMatrix, typConnection)

            blnRet = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnRet Then
                blnRet = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnRet Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnRet

    End Function
    ''' <summary>
    ''' Saves a whole edited list in one transaction. An entry flagged _IsDeleted is deleted by ID,
    ''' one with ID above 0 is updated, and one with ID 0 or less is inserted. The first failing
    ''' statement stops the loop and the whole batch is rolled back, so either every entry is saved
    ''' or none is.
    ''' </summary>
    Public Shared Function SaveDGMatrixEntries(lstDGMatrix As List(Of cls_TMS_DGMatrix), typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            ' blnRet starts as the result of BeginTransaction. If the transaction cannot start,
            ' the loop is skipped and the rollback and error report below run. An empty list
            ' commits an empty transaction and returns True.
            Dim blnRet As Boolean = typConnection.dbcConnector.BeginTransaction

            If blnRet Then

                For Each typDGMatrix In lstDGMatrix

                    ' The delete flag is checked first, so a flagged entry is never updated or
                    ' inserted even when its ID is set.
                    If typDGMatrix._IsDeleted Then
                        sSQL = "DELETE FROM TMS_DGMatrix WHERE ID = " & typDGMatrix.ID
                    ElseIf typDGMatrix.ID > 0 Then
                        sSQL = GetSQL_Update_TMS_DGMatrix(typDGMatrix, typConnection)
                    Else
                        sSQL = GetSQL_Insert_TMS_DGMatrix(typDGMatrix, typConnection)
                    End If

                    blnRet = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If Not blnRet Then
                        Exit For
                    End If

                Next

            End If

            If blnRet Then
                blnRet = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnRet Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

            Return blnRet

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Builds the INSERT text with ID left out of the column list. Class IDs are written as bare
    ''' numbers, and the UN numbers go through Str2SQL. On an exception the result is an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_DGMatrix(ByVal typTMS_DGMatrix As cls_TMS_DGMatrix, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_DGMatrix

                sSQL = " INSERT INTO [TMS_DGMatrix] "

                sSQL += " ( "

                sSQL += "  [DGClassID1] "
                sSQL += ", [DGClassID2] "

                sSQL += ", [DGUNIDNumber1] "
                sSQL += ", [DGUNIDNumber2] "

                sSQL += " ) "

                sSQL += " VALUES "

                sSQL += " ( "

                sSQL += "  " & .DGClassID1
                sSQL += ", " & .DGClassID2

                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber2)

                sSQL += " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Builds an UPDATE that rewrites all four data columns of the row matched by the entry's ID;
    ''' for ID 12 the text ends in WHERE [ID] = 12. On an exception the result is an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_DGMatrix(ByVal typTMS_DGMatrix As cls_TMS_DGMatrix, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typTMS_DGMatrix

                sSQL = " UPDATE [TMS_DGMatrix] "
                sSQL += " SET "

                sSQL += "  [DGClassID1] = " & .DGClassID1
                sSQL += ", [DGClassID2] = " & .DGClassID2

                sSQL += ", [DGUNIDNumber1] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber1)
                sSQL += ", [DGUNIDNumber2] = " & typConnection.dbcConnector.Str2SQL(.DGUNIDNumber2)

                sSQL += " WHERE "

                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended right after FROM [TMS_DGMatrix] with no separator, so it must start
    ''' with a space, e.g. " WHERE [ID] = 5". The default empty string selects every row, and the
    ''' listed column names are the ones Populate_TMS_DGMatrix reads.
    ''' </summary>
    Public Shared Function GetSQL_TMS_DGMatrix(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "

            sSQL += "  [ID] "

            sSQL += ", [DGClassID1] "
            sSQL += ", [DGClassID2] "

            sSQL += ", [DGUNIDNumber1] "
            sSQL += ", [DGUNIDNumber2] "

            sSQL += " FROM [TMS_DGMatrix] "

            sSQL += sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Turns an ID into a " WHERE [ID] = n" clause and delegates to the string overload.
    ''' </summary>
    Public Shared Function GetTMS_DGMatrix(ByVal lTMS_DGMatrixID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_DGMatrix
        Dim typTMS_DGMatrix As New cls_TMS_DGMatrix

        Try

            typTMS_DGMatrix = GetTMS_DGMatrix(" WHERE [ID] = " & lTMS_DGMatrixID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_DGMatrix
    End Function
    ''' <summary>
    ''' Only the first result row (iRow 0) is mapped. With no match, the returned object keeps ID 0
    ''' and empty UN numbers.
    ''' </summary>
    Public Shared Function GetTMS_DGMatrix(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_DGMatrix
        Dim typTMS_DGMatrix As New cls_TMS_DGMatrix

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_DGMatrix(typConnection, sSearchClause)
            typTMS_DGMatrix = Populate_TMS_DGMatrix(typConnection.dbcConnector.GetDataView(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_DGMatrix

    End Function

#End Region

#Region "Custom Presets"

    ''' <summary>
    ''' Checks whether adding the given planning rows to manifest lManifestID brings together any
    ''' class pair, then any UN number pair, listed in TMS_DGMatrix. Each check that finds pairs
    ''' shows them in a Yes/No message. Answering No, or a query error, returns False; True comes
    ''' only when both checks find nothing or the user accepts both.
    ''' </summary>
    Public Shared Function ValidateAddConsignmentsToManifest(lstPlanningID As List(Of Long), lManifestID As Long, typConnection As clsConnectionVars) As Boolean
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_CheckDGClassClash(lstPlanningID, lManifestID, typConnection)

            Dim dsDataset As DataSet
            dsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty returns False when rows came back, meaning at least one matrix pair
            ' matched. True means no pair was found, and the code moves on to the next check.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.False
                    Dim sDGClassNames As String = ""

                    For Each row As DataRow In dsDataset.Tables(0).Rows
                        ' Adds one line per matched pair, with the two class codes separated by a
                        ' tab, passed to the message as its argument.
                        sDGClassNames &= row("DGClass1Code").ToString() & vbTab & row("DGClass2Code").ToString() & vbNewLine
                    Next

                    Dim res = typConnection.chlHandler.MLMsg_Handler("clsDGMatrix_1", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, sDGClassNames)
                    If res = MsgBoxResult.No Then
                        Return False
                    End If

                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
            End Select


            ' The UN number check runs only after the class check has found nothing or the user
            ' has accepted it.
            sSQL = GetSQL_CheckUNIDNumberClash(lstPlanningID, lManifestID, typConnection)

            dsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.False
                    Dim sDGUNIDNames As String = ""

                    For Each row As DataRow In dsDataset.Tables(0).Rows
                        sDGUNIDNames &= row("DGUNIDNumber1").ToString() & vbTab & row("DGUNIDNumber2").ToString() & vbNewLine
                    Next

                    Dim res = typConnection.chlHandler.MLMsg_Handler("clsDGMatrix_2", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, sDGUNIDNames)
                    If res = MsgBoxResult.No Then
                        Return False
                    End If

                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
            End Select

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
    ''' <summary>
    ''' Builds a T-SQL batch in two parts. First, a table variable is filled with the DG class IDs
    ''' already on the manifest's lines plus those of the planning rows being added. Then the
    ''' TMS_DGMatrix rows whose both class IDs are in that set are returned with their Param codes.
    ''' Example: the manifest holds class 5 and a planning row adds class 9, so rows (5, 9), (9, 5)
    ''' and any row pairing a present class with itself all match.
    ''' </summary>
    Private Shared Function GetSQL_CheckDGClassClash(lstPlanningID As List(Of Long), lManifestID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL &= "DECLARE @DGClasses AS TABLE" & vbNewLine
            sSQL &= "(" & vbNewLine
            sSQL &= vbTab & "DGClassID Bigint" & vbNewLine
            sSQL &= ")" & vbNewLine

            sSQL &= "INSERT INTO @DGClasses(DGClassID)" & vbNewLine
            sSQL &= "SELECT" & vbNewLine
            sSQL &= vbTab & "*" & vbNewLine
            sSQL &= "FROM" & vbNewLine
            sSQL &= "(" & vbNewLine
            ' For a row with CNItemLineID 0, the first join supplies the consignment's lines;
            ' otherwise the item line's consignment line is used. ISNULL takes whichever join
            ' matched.
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) AS DGClassID " & vbNewLine
            sSQL &= vbTab & "FROM TMS_ManifestLine " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ManifestLine.ConsignmentID AND TMS_ManifestLine.CNItemLineID = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= vbTab & "WHERE TMS_ManifestLine.ManifestID = " & lManifestID & vbNewLine
            ' Lines whose class is NULL or 0 are excluded, so they cannot match the matrix.
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0" & vbNewLine
            ' GROUP BY removes duplicate classes within each source. UNION ALL may still repeat a
            ' class across the two sources, which the IN tests below tolerate.
            sSQL &= vbTab & "GROUP BY ConsignLine.DGClassID, ItemLine.DGClassID" & vbNewLine

            sSQL &= vbTab & "UNION ALL " & vbNewLine
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) AS DGClassID " & vbNewLine
            sSQL &= vbTab & "FROM TMS_ConsignmentPlanning " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ConsignmentPlanning.ConsignmentID AND TMS_ConsignmentPlanning.CNItemLineID = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            ' lstPlanningID is joined into a comma list, so IDs 3 and 7 give IN(3,7).
            sSQL &= vbTab & "WHERE TMS_ConsignmentPlanning.ID IN(" & String.Join(",", lstPlanningID) & ")"
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0" & vbNewLine
            sSQL &= vbTab & "GROUP BY ConsignLine.DGClassID, ItemLine.DGClassID" & vbNewLine
            sSQL &= ") AS ManifestDGClasses" & vbNewLine

            sSQL &= "SELECT P_DGClass1.Code AS DGClass1Code, P_DGClass2.Code AS DGClass2Code "
            sSQL &= "FROM "
            sSQL &= vbTab & "TMS_DGMatrix "
            ' The left joins keep a matrix row even when its Param entry is missing. The code
            ' column is then NULL and reads as an empty string through the caller's ToString.
            sSQL &= "LEFT JOIN Param AS P_DGClass1 ON P_DGClass1.ID = TMS_DGMatrix.DGClassID1 "
            sSQL &= "LEFT JOIN Param AS P_DGClass2 ON P_DGClass2.ID = TMS_DGMatrix.DGClassID2 "
            sSQL &= "WHERE TMS_DGMatrix.DGClassID1 in (SELECT DGClassID FROM @DGClasses) "
            sSQL &= "AND TMS_DGMatrix.DGClassID2 IN (SELECT DGClassID FROM @DGClasses) "


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' On failure the returned batch is an EXEC statement instead of the check, so the
            ' caller still has SQL to run.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Builds the same two-part batch as GetSQL_CheckDGClassClash, but collects UN numbers into an
    ''' NVarchar(12) table variable. It returns the matrix rows whose both UN numbers are present.
    ''' </summary>
    Private Shared Function GetSQL_CheckUNIDNumberClash(lstPlanningID As List(Of Long), lManifestID As Long, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            sSQL &= "DECLARE @UNIDNumbers AS TABLE" & vbNewLine
            sSQL &= "( " & vbNewLine
            sSQL &= "    UNID_Number NVarchar(12) " & vbNewLine
            sSQL &= ") " & vbNewLine
            sSQL &= "INSERT INTO @UNIDNumbers(UNID_Number) " & vbNewLine
            sSQL &= "SELECT " & vbNewLine
            sSQL &= vbTab & "DGUNIDNumber " & vbNewLine
            sSQL &= "FROM " & vbNewLine
            sSQL &= "( " & vbNewLine
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber) AS DGUNIDNumber " & vbNewLine
            sSQL &= vbTab & "FROM TMS_ManifestLine " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ManifestLine.ConsignmentID AND TMS_ManifestLine.CNItemLineID = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ManifestLine.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= vbTab & "WHERE TMS_ManifestLine.ManifestID = " & lManifestID & vbNewLine
            ' Only lines that carry a DG class contribute their UN numbers, the same filter the
            ' class check uses.
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0 " & vbNewLine
            sSQL &= vbTab & "GROUP BY ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber " & vbNewLine

            sSQL &= vbTab & "UNION ALL " & vbNewLine
            sSQL &= vbTab & "SELECT ISNULL(ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber) AS DGUNIDNumber " & vbNewLine
            sSQL &= vbTab & "FROM TMS_ConsignmentPlanning " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ConsignLine ON ConsignLine.ConsignmentID = TMS_ConsignmentPlanning.ConsignmentID AND TMS_ConsignmentPlanning.CNItemLineID = 0 " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_CNItemLine on TMS_CNItemLine.ID = TMS_ConsignmentPlanning.CNItemLineID " & vbNewLine
            sSQL &= vbTab & "LEFT JOIN TMS_ConsignmentLine AS ItemLine ON ItemLine.ID = TMS_CNItemLine.ConsignmentLineID " & vbNewLine
            sSQL &= vbTab & "WHERE TMS_ConsignmentPlanning.ID IN(" & String.Join(Of Long)(",", lstPlanningID) & ")"
            sSQL &= vbTab & "AND ISNULL(ConsignLine.DGClassID, ItemLine.DGClassID) > 0 " & vbNewLine
            sSQL &= vbTab & "GROUP BY ConsignLine.DGUNIDNumber, ItemLine.DGUNIDNumber " & vbNewLine
            sSQL &= ") AS ManifestDGNumbers" & vbNewLine

            sSQL &= "SELECT TMS_DGMatrix.DGUNIDNumber1, TMS_DGMatrix.DGUNIDNumber2 " & vbNewLine
            sSQL &= "FROM " & vbNewLine
            sSQL &= vbTab & "TMS_DGMatrix " & vbNewLine
            sSQL &= "WHERE TMS_DGMatrix.DGUNIDNumber1 IN (SELECT UNID_Number FROM @UNIDNumbers) " & vbNewLine
            sSQL &= "AND TMS_DGMatrix.DGUNIDNumber2 IN (SELECT UNID_Number FROM @UNIDNumbers) " & vbNewLine


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
        End Try

        Return sSQL

    End Function
    ''' <summary>
    ''' Rejects a candidate set of classes and UN numbers without asking the user. It returns False
    ''' when any TMS_DGMatrix row has both classes in lstDGClasses or both UN numbers in
    ''' lstDGUNIDNumber, and also on any query error. True means neither query found a row.
    ''' </summary>
    Public Shared Function ValidateDGCombinations(lstDGClasses As List(Of Long), lstDGUNIDNumber As List(Of String), typConnection As clsConnectionVars) As Boolean
        Try

            Dim sSQL As String = ""
            Dim dsDataset As DataSet
            Dim blnFirst As Boolean = True

            ' The same class list fills both IN lists. Classes 2 and 4 give IN(2,4) twice and
            ' match pairs (2,4), (4,2), (2,2) and (4,4).
            sSQL = "SELECT * FROM TMS_DGMatrix WHERE DGClassID1 IN(" & String.Join(",", lstDGClasses) & ")"
            sSQL &= " AND DGClassID2 IN(" & String.Join(",", lstDGClasses) & ")"

            dsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.False
                    Return False
                Case TrueFalseErrorType.True
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
            End Select

            sSQL = "SELECT TMS_DGMatrix.DGUNIDNumber1, TMS_DGMatrix.DGUNIDNumber2 " & vbNewLine
            sSQL &= "FROM " & vbNewLine
            sSQL &= vbTab & "TMS_DGMatrix " & vbNewLine
            sSQL &= "WHERE TMS_DGMatrix.DGUNIDNumber1 IN ("

            ' blnFirst puts a comma before every value except the first, and each value is
            ' formatted by Str2SQL as in the insert and update builders. The flag is reset before
            ' the second list is built.
            For Each sUNIDNUmber In lstDGUNIDNumber
                If Not blnFirst Then
                    sSQL &= ", "
                End If
                sSQL &= typConnection.dbcConnector.Str2SQL(sUNIDNUmber)
                blnFirst = False
            Next

            sSQL &= ") " & vbNewLine
            sSQL &= "AND TMS_DGMatrix.DGUNIDNumber2 IN ("

            blnFirst = True
            For Each sUNIDNUmber In lstDGUNIDNumber
                If Not blnFirst Then
                    sSQL &= ", "
                End If
                sSQL &= typConnection.dbcConnector.Str2SQL(sUNIDNUmber)
                blnFirst = False
            Next

            sSQL &= ") " & vbNewLine

            dsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.False
                    Return False
                Case TrueFalseErrorType.True
                Case Else
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
            End Select

            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
#End Region

End Class
