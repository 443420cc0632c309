' Maps rows of the SYN_Records table to cls_SYN_Records objects and back, building SQL text by
' concatenation and running it through the DBConnector held in the clsConnectionVars argument. A
' read goes from GetSYN_Records by ID to GetSYN_Records by clause, then to GetSQL_SYN_Records for
' the SELECT text, then GetDataSet, then Populate_SYN_Records on row 0. A write goes through
' InsertSYN_Records or UpdateSYN_Records, which take their statement from the matching GetSQL_
' builder and pass it to ExecSQL. Every method catches its own exceptions and reports them through
' chlHandler.Err_Handler instead of rethrowing, so callers get a default object, False or
' substitute SQL rather than an exception.
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Security
Imports ICS_Enums
Imports PdfSharp.Drawing

Public Class clsSYN_Records

    ''' <summary>
    ''' Copies row lRow (0 by default) of the first table into a new cls_SYN_Records. An empty
    ''' dataset returns the object untouched, so ID stays 0, which the lookups treat as not found. A
    ''' row index past the end, or a DBNull in ID, JogLogID, ReferenceTypeID or ReferenceID, throws
    ''' on assignment and lands in the Catch, which reports it and returns whatever fields were
    ''' already set.
    ''' </summary>
    Public Shared Function Populate_SYN_Records(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SYN_Records

        Dim typSYN_Records As New cls_SYN_Records
        Dim drwTemp As DataRow

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    ' Handle error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.True
                    ' do nothing
                Case Else
                    ' Populate
                    drwTemp = dtsDataset.Tables(0).Rows(lRow)

                    typSYN_Records.ID = drwTemp("ID")
                    typSYN_Records.JogLogID = drwTemp("JogLogID")
                    typSYN_Records.ReferenceTypeID = drwTemp("ReferenceTypeID")
                    typSYN_Records.ReferenceID = drwTemp("ReferenceID")
                    ' A NULL SyncDateTime is skipped, leaving the field at DateTime's default
                    ' rather than failing the cast.
                    If IsDBNull(drwTemp("SyncDateTime")) = False Then
                        typSYN_Records.SyncDateTime = drwTemp("SyncDateTime")
                    End If


                    drwTemp = Nothing

            End Select

        Catch
            ' Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return typSYN_Records

    End Function

    ''' <summary>
    ''' Returns the ExecSQL result for the UPDATE text. A False result is reported with the
    ''' connector's last error exception, and an exception is reported without one, both leaving
    ''' False.
    ''' </summary>
    Public Shared Function UpdateSYN_Records(ByVal typSYN_Records As cls_SYN_Records, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String
            sSQL = GetSQL_Update_SYN_Records(typSYN_Records, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch
            ' Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Same flow as UpdateSYN_Records with the INSERT text; the ID the new row receives is not read
    ''' back into typSYN_Records.
    ''' </summary>
    Public Shared Function InsertSYN_Records(ByVal typSYN_Records As cls_SYN_Records, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try

            Dim sSQL As String
            sSQL = GetSQL_Insert_SYN_Records(typSYN_Records, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If bResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch
            ' Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the database rather than the object supplies it.
    ''' Example: JogLogID 5, ReferenceTypeID 2 and ReferenceID 900 give VALUES (  5, 2, 900,
    ''' followed by the Date2SQL text of SyncDateTime.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SYN_Records(ByVal typSYN_Records As cls_SYN_Records, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typSYN_Records

                sSQL = " INSERT INTO [SYN_Records] "
                sSQL += " ( "
                sSQL += "  [JogLogID] "
                sSQL += ", [ReferenceTypeID] "
                sSQL += ", [ReferenceID] "
                sSQL += ", [SyncDateTime] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .JogLogID
                sSQL += ", " & .ReferenceTypeID
                sSQL += ", " & .ReferenceID
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.SyncDateTime)

                sSQL += " ) "

            End With
        Catch
            ' Handle error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            ' The returned text becomes an EXEC LogCriticalError call naming this method, so a
            ' caller that executes it runs that call instead of a partial statement.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites all four data columns for the row whose ID equals .ID; an object whose ID was never
    ''' set (0) only matches a row with ID 0, if one exists.
    ''' </summary>
    Public Shared Function GetSQL_Update_SYN_Records(ByVal typSYN_Records As cls_SYN_Records, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typSYN_Records

                sSQL = " UPDATE [SYN_Records] "
                sSQL += " SET "
                sSQL += "  [JogLogID] = " & .JogLogID
                sSQL += ", [ReferenceTypeID] = " & .ReferenceTypeID
                sSQL += ", [ReferenceID] = " & .ReferenceID
                sSQL += ", [SyncDateTime] = " & typConnection.dbcConnector.Date2SQL(.SyncDateTime)


                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID

            End With
        Catch
            ' Handle error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds, but does not run, a DELETE matching only on ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SYN_Records(ByVal typSYN_Records As cls_SYN_Records, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [SYN_Records] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typSYN_Records.ID

        Catch
            ' Handle error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must be a complete clause such as " WHERE
    ''' [ID] = 3"; with no condition every row is selected.
    ''' </summary>
    Public Shared Function GetSQL_SYN_Records(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [JogLogID] "
            sSQL += ", [ReferenceTypeID] "
            sSQL += ", [ReferenceID] "
            sSQL += ", [SyncDateTime] "
            sSQL += " FROM [SYN_Records] "
            sSQL += sCondition

        Catch
            ' Handle error
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds " WHERE [ID] = n" and delegates to the String overload; ID 42 yields SELECT ... FROM
    ''' [SYN_Records]  WHERE [ID] = 42.
    ''' </summary>
    Public Shared Function GetSYN_Records(ByVal lSYN_RecordsID As Long, ByVal typConnection As clsConnectionVars) As cls_SYN_Records

        Dim typSYN_Records As New cls_SYN_Records

        Try

            typSYN_Records = GetSYN_Records(" WHERE [ID] = " & lSYN_RecordsID, typConnection)

        Catch
            ' Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return typSYN_Records

    End Function

    ''' <summary>
    ''' Populates from row 0 only, so when the clause matches several rows just the first one
    ''' returned is used.
    ''' </summary>
    Public Shared Function GetSYN_Records(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SYN_Records

        Dim typSYN_Records As New cls_SYN_Records
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_SYN_Records(typConnection, sSearchClause)
            typSYN_Records = Populate_SYN_Records(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch
            ' Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, , vbCritical)
        End Try

        Return typSYN_Records

    End Function

End Class
