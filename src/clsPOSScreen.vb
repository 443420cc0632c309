' Maps rows of the POSScreen table to cls_POSScreen objects and builds the SQL text that reads,
' inserts, updates and deletes them. Reads go through GetSQL_POSScreen, which takes a condition
' from the caller. The SQL then goes to GetDataSet on the shared connector, and the result goes to
' one of the Populate functions. Writes run one statement from a GetSQL_ builder inside a
' connector transaction and commit only after that statement runs. Every method catches its own
' exceptions and passes them to the connection's handler, so callers get a blank object, an empty
' list, an empty string or False instead of an exception.
Option Explicit On

Imports DBConnector
Imports CentralHandlerLibrary
Imports Multilingual

''' <summary>
''' Holds only shared functions. Each one takes the clsConnectionVars whose connector and handler it
''' uses, so no instance or stored state is needed.
''' </summary>
Public Class clsPOSScreen

    ''' <summary>
    ''' Fills one cls_POSScreen from row iRow of the first table. When DatasetIsEmpty reports True,
    ''' nothing is copied and the new blank object is returned. An iRow past the last row throws
    ''' inside the Try, is reported, and also gives the blank object.
    ''' </summary>
    Public Shared Function Populate_POSScreen(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSScreen
        Dim tPOSScreen As New cls_POSScreen(typConnection)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    Dim dtrRow As DataRow = dtsDataset.Tables(0).Rows(iRow)
                    ' ID and Active are assigned without ToString and rely on implicit conversion,
                    ' so a DBNull in either column raises an exception that the Catch reports.
                    ' Name and Description use ToString, so a DBNull there becomes an empty
                    ' string.
                    tPOSScreen.ID = dtrRow("ID")
                    tPOSScreen.ScreenName = dtrRow("Name").ToString
                    tPOSScreen.Description = dtrRow("Description").ToString
                    tPOSScreen.Active = dtrRow("Active")
                    dtrRow = Nothing
                ' Error means the connector could not check the dataset, so its stored exception
                ' is reported instead of a thrown one.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return tPOSScreen
    End Function

    ''' <summary>
    ''' Uses the same column mapping as Populate_POSScreen for every row in order. An empty dataset
    ''' gives an empty list, and an exception partway through returns the rows already added.
    ''' </summary>
    Public Shared Function Populate_POSScreens(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_POSScreen)
        Dim tPOSScreenList As New List(Of cls_POSScreen)
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim tPOSScreen As New cls_POSScreen(typConnection)
                        tPOSScreen.ID = dtrRow("ID")
                        tPOSScreen.ScreenName = dtrRow("Name").ToString
                        tPOSScreen.Description = dtrRow("Description").ToString
                        tPOSScreen.Active = dtrRow("Active")
                        tPOSScreenList.Add(tPOSScreen)
                    Next
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return tPOSScreenList
    End Function
    ''' <summary>
    ''' Runs the UPDATE built from typPOSScreen as a single transaction. Commit is tried only when
    ''' ExecTransaction succeeds. A failed exec or a failed commit both roll back and report the
    ''' connector's stored error, so the result is True only when the change is committed.
    ''' </summary>
    Public Shared Function UpdatePOSScreen(ByVal typPOSScreen As cls_POSScreen, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bIsSuccess As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_POSScreen(typPOSScreen, typConnection)
            bIsSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bIsSuccess Then bIsSuccess = typConnection.dbcConnector.CommitTransaction()

            If Not (bIsSuccess) Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            ' This rollback covers exceptions thrown after BeginTransaction, so the transaction is
            ' not left open.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bIsSuccess
    End Function

    ''' <summary>
    ''' Follows the same transaction pattern as UpdatePOSScreen, but with the INSERT statement. ID
    ''' is left out of the column list, so its value is up to the database.
    ''' </summary>
    Public Shared Function InsertPOSScreen(ByVal typPOSScreen As cls_POSScreen, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bIsSuccess As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_POSScreen(typPOSScreen, typConnection)
            bIsSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bIsSuccess Then bIsSuccess = typConnection.dbcConnector.CommitTransaction()

            If Not (bIsSuccess) Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' Insert also clears the connector's stored error after reporting it;
                ' UpdatePOSScreen does not.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bIsSuccess
    End Function

    ''' <summary>
    ''' Builds the INSERT text by appending fragments, and the leading spaces keep the fragments
    ''' apart. Name and Description go through the connector's Str2SQL, while Active is converted
    ''' with CInt and written as a bare number.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSScreen(ByVal typPOSScreen As cls_POSScreen, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSScreen
                sSQL += " INSERT INTO [POSScreen] "

                sSQL += " ( "
                sSQL += "  [Name] "
                sSQL += ", [Description] "
                sSQL += ", [Active] "
                sSQL += " ) "

                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.ScreenName)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", " & CStr(CInt(.Active))
                sSQL += " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites Name, Description and Active on the row whose ID matches. For
    ''' ID 12 the statement ends in " WHERE  [ID]  = 12".
    ''' </summary>
    Public Shared Function GetSQL_Update_POSScreen(ByVal typPOSScreen As cls_POSScreen, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typPOSScreen
                sSQL = " UPDATE [POSScreen] "

                sSQL += " SET "
                sSQL += "  [Name] = " & typConnection.dbcConnector.Str2SQL(.ScreenName)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", [Active] = " & CInt(.Active)

                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Only builds a DELETE keyed on ID, for example " DELETE [POSScreen]  WHERE  [ID] = 7".
    ''' Nothing is executed here, so the caller must run the text.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSScreen(ByVal typPOSScreen As cls_POSScreen, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [POSScreen] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & CStr(typPOSScreen.ID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the SELECT shared by every read. sCondition is placed between FROM and GROUP BY, so
    ''' it must be a complete clause that starts with a space, such as " WHERE [ID] = 5". An empty
    ''' string selects all rows. The GROUP BY lists exactly the four selected columns, so it merges
    ''' only rows that match in all of them.
    ''' </summary>
    Public Shared Function GetSQL_POSScreen(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  PS.[ID] "
            sSQL += ", PS.[Name] "
            sSQL += ", PS.[Description] "
            sSQL += ", PS.[Active] "
            sSQL += " FROM [POSScreen] PS "

            sSQL += sCondition

            sSQL += " GROUP BY "
            sSQL += "  PS.[ID] "

            sSQL += ", PS.[Name] "
            sSQL += ", PS.[Description] "
            sSQL += ", PS.[Active] "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
            sSQL = ""
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Turns the ID into a WHERE clause and hands it to the string overload; ID 5 becomes " WHERE
    ''' [ID] = 5". The object created first is replaced by that result and is returned only if the
    ''' call throws.
    ''' </summary>
    Public Shared Function GetPOSScreen(ByVal lPOSScreenID As Long, ByVal typConnection As clsConnectionVars) As cls_POSScreen
        Dim tPOSScreen As New cls_POSScreen(typConnection)
        Try
            tPOSScreen = GetPOSScreen(" WHERE [ID] = " & CStr(lPOSScreenID), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return tPOSScreen
    End Function
    ''' <summary>
    ''' Returns the first row that matches sSearchClause, or a blank cls_POSScreen when none
    ''' matches. Because row 0 is always used, any further matches are ignored.
    ''' </summary>
    Public Shared Function GetPOSScreen(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_POSScreen
        Dim tPOSScreen As New cls_POSScreen(typConnection)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSScreen(typConnection, sSearchClause)
            tPOSScreen = clsPOSScreen.Populate_POSScreen(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return tPOSScreen
    End Function
    ''' <summary>
    ''' List form of GetPOSScreen. The SELECT has no ORDER BY, so rows come back in whatever order
    ''' the database gives.
    ''' </summary>
    Public Shared Function GetPOSScreens(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_POSScreen)
        Dim tPOSScreenList As New List(Of cls_POSScreen)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_POSScreen(typConnection, sSearchClause)
            tPOSScreenList = clsPOSScreen.Populate_POSScreens(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return tPOSScreenList
    End Function
    ''' <summary>
    ''' Checks whether another screen already uses the name sCode. lExceptID excludes one row so
    ''' that an edited screen does not match itself, and the default of 0 excludes only ID 0. For
    ''' example, renaming screen 3 to a name held by screen 8 returns True, while keeping screen 3's
    ''' own name returns False.
    ''' </summary>
    Public Shared Function IsExist_POSScreen(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim bIsExist As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_POSScreen(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & CStr(lExceptID))

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty answers whether the result is empty, so False here means a match
            ' exists. An error is reported and treated as no match.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' Reached after a caught exception, or when DatasetIsEmpty returns a value that none of
        ' the cases handle; in both cases the result is False.
        Return bIsExist
    End Function
End Class
