' Reads, writes and builds SQL for AreaToAreaCustomer rows, which link an AreaToAreaID to a
' DebtorID. The Get functions build a SELECT through GetSQL_AreaToAreaCustomer, run it with the
' connector's GetDataSet, and pass the DataSet to Populate_AreaToAreaCustomer, which copies one
' row into a cls_AreaToAreaCustomer. Insert and Update build their statement with the matching
' GetSQL function and run it with ExecSQL. The delete builders only return text for the caller to
' run. Failures are reported through typConnection.chlHandler instead of being thrown, so callers
' get a default object, False or a fallback statement.
Imports System
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsAreaToAreaCustomer
#Region "Populate Functions"
    Public Overloads Shared Function Populate_AreaToAreaCustomer(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_AreaToAreaCustomer
        ' DESCRIPTION: populating the data in the table into the array

        Dim typAreaToAreaCustomer As New cls_AreaToAreaCustomer

        Try

            ' DatasetIsEmpty is called twice. The outer test only rules out the Error result,
            ' whose stored exception is reported in the Else. The inner test copies a row only
            ' when the set is not empty, so an empty result returns the new object unchanged, with
            ' ID 0.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) <> DBConnector.TrueFalseErrorType.Error Then
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                    ' lRow picks the row, and the only caller here passes the default 0. A row
                    ' index past the end, or a value that cannot be assigned to its field, raises
                    ' into the Catch, and the object comes back with only the fields set before
                    ' it.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typAreaToAreaCustomer.ID = .Item("ID")
                        typAreaToAreaCustomer.AreaToAreaID = .Item("AreaToAreaID")
                        typAreaToAreaCustomer.DebtorID = .Item("DebtorID")
                        ' DebtorNo and DebtorName are columns produced by the joins in
                        ' GetSQL_AreaToAreaCustomer, so a DataSet from a query without them fails
                        ' at this point.
                        typAreaToAreaCustomer._DebtorNo = .Item("DebtorNo")
                        typAreaToAreaCustomer._DebtorName = .Item("DebtorName")
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typAreaToAreaCustomer
    End Function
#End Region


#Region "Update Functions"
    ''' <summary>
    ''' Overwrites AreaToAreaID and DebtorID of the row whose ID equals typAreaToAreaCustomer.ID. It
    ''' returns ExecSQL's result, and it also returns False when an exception was caught.
    ''' </summary>
    Public Overloads Shared Function UpdateAreaToAreaCustomer(ByVal typAreaToAreaCustomer As cls_AreaToAreaCustomer, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bRet As Boolean = False

        Try
            Dim sSQL As String = ""

            ' If building fails, the builder returns the EXEC LogCriticalError statement instead,
            ' and that statement is what ExecSQL runs here.
            sSQL = GetSQL_Update_AreaToAreaCustomer(typAreaToAreaCustomer, typConnection)

            bRet = typConnection.dbcConnector.ExecSQL(sSQL)

            ' ExecSQL returns only a Boolean, so the exception reported is the one stored in the
            ' connector.
            If bRet = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRet
    End Function
#End Region


#Region "Insert Functions"
    ''' <summary>
    ''' Adds a link row. The object's ID is neither sent nor updated afterwards, so the caller's
    ''' object keeps its old ID.
    ''' </summary>
    Public Overloads Shared Function InsertAreaToAreaCustomer(ByVal typAreaToAreaCustomer As cls_AreaToAreaCustomer, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bRet As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_AreaToAreaCustomer(typAreaToAreaCustomer, typConnection)

            bRet = typConnection.dbcConnector.ExecSQL(sSQL)

            If bRet = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bRet

    End Function
#End Region


#Region "GetSQL Functions"
    ''' <summary>
    ''' Only builds the INSERT text, leaving ID out of the column list. The Long fields are appended
    ''' unquoted; for example, AreaToAreaID 12 and DebtorID 340 give VALUES ( 12, 340 ).
    ''' </summary>
    Public Overloads Shared Function GetSQL_Insert_AreaToAreaCustomer(ByVal typAreaToAreaCustomer As cls_AreaToAreaCustomer, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typAreaToAreaCustomer

                sSQL = " INSERT INTO [AreaToAreaCustomer] "
                sSQL += " ( "
                sSQL += "  [AreaToAreaID] "
                sSQL += ", [DebtorID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .AreaToAreaID
                sSQL += ", " & .DebtorID
                sSQL += " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text becomes an EXEC LogCriticalError call that names this
            ' method, so a caller that executes the result runs that call instead of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Rewrites both link columns for the row matched by .ID. For example, ID 5, AreaToAreaID 12
    ''' and DebtorID 340 give SET [AreaToAreaID] = 12, [DebtorID] = 340 WHERE [ID] = 5.
    ''' </summary>
    Public Overloads Shared Function GetSQL_Update_AreaToAreaCustomer(ByVal typAreaToAreaCustomer As cls_AreaToAreaCustomer, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typAreaToAreaCustomer

                sSQL = " UPDATE [AreaToAreaCustomer] "
                sSQL += " SET "
                sSQL += "  [AreaToAreaID] = " & .AreaToAreaID
                sSQL += ", [DebtorID] = " & .DebtorID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Builds a delete for every link row of one AreaToAreaID, which may be many rows. The overload
    ''' below targets a single row by its ID.
    ''' </summary>
    Public Overloads Shared Function GetSQL_Delete_AreaToAreaCustomer(ByVal AreaToAreaID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [AreaToAreaCustomer] "
            sSQL += " WHERE "
            sSQL += " [AreaToAreaID] = " & AreaToAreaID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function
    Public Overloads Shared Function GetSQL_Delete_AreaToAreaCustomer(ByVal typAreaToAreaCustomer As cls_AreaToAreaCustomer, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [AreaToAreaCustomer] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typAreaToAreaCustomer.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Wraps the joined SELECT in a derived table named AreaToAreaCustomer, so sCondition can use
    ''' plain column names such as [ID] or the computed DebtorName. Because it is appended as is,
    ''' sCondition must start with its own keyword, e.g. ' WHERE [ID] = 5', or be empty.
    ''' </summary>
    Public Shared Function GetSQL_AreaToAreaCustomer(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            'Donates = displayed fields 

            sSQL = " SELECT * FROM ("

            'Donates
            sSQL += " SELECT "
            'AreaToAreaCustomer
            sSQL += "  A2AC.[ID] "
            sSQL += ", A2AC.[AreaToAreaID] "
            sSQL += ", A2AC.[DebtorID] "
            ' ISNULL prefers the Debtor_ML text for the current language and falls back to the
            ' Debtor row. When neither join matches, the column is NULL.
            sSQL += ", ISNULL(DML.DebtorNo, D.DebtorNo) AS DebtorNo "
            sSQL += ", ISNULL(DML.DebtorName, D.DebtorName) AS DebtorName "

            'Tables
            sSQL += " FROM [AreaToAreaCustomer] A2AC "
            sSQL += "     LEFT JOIN [Debtor] D ON D.ID = A2AC.[DebtorID] "
            ' The language test sits in the join condition rather than a WHERE, so debtors without
            ' a translated row still appear. The language ID is fixed into the text at build time.
            sSQL += "     LEFT JOIN Debtor_ML DML ON DML.DebtorID = D.ID AND DML.LanguageID = " & sysInfo.CurrentLanguageID

            'Feltételek beállítása
            sSQL += " ) AS AreaToAreaCustomer "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Get Functions"
    ''' <summary>
    ''' Delegates to the string overload with a WHERE on the derived table's [ID]. An unknown ID
    ''' yields a new object with ID 0.
    ''' </summary>
    Public Overloads Shared Function GetAreaToAreaCustomer(ByVal lAreaToAreaCustomerID As Long, ByVal typConnection As clsConnectionVars) As cls_AreaToAreaCustomer
        Dim typAreaToAreaCustomer As New cls_AreaToAreaCustomer
        Try
            typAreaToAreaCustomer = GetAreaToAreaCustomer(" WHERE [ID] = " & lAreaToAreaCustomerID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typAreaToAreaCustomer
    End Function
    ''' <summary>
    ''' Only the first row of the result is copied. The SELECT has no ORDER BY, so a clause matching
    ''' several rows returns whichever row the server lists first.
    ''' </summary>
    Public Overloads Shared Function GetAreaToAreaCustomer(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_AreaToAreaCustomer
        Dim typAreaToAreaCustomer As New cls_AreaToAreaCustomer
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_AreaToAreaCustomer(sSearchClause, typConnection)

            typAreaToAreaCustomer = Populate_AreaToAreaCustomer(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typAreaToAreaCustomer
    End Function
#End Region


End Class
