''' <summary>
''' Reads and writes rows of the UserWorkCentre table as cls_UserWorkCentre objects, with the
''' UserID, WorkCentreID, AllowViewJobs, AllowCompleteJobs and Active columns. GetUserWorkCentre
''' builds a SELECT with GetSQL_UserWorkCentre, fetches a dataset through the connector and fills
''' one object with Populate_UserWorkCentre. InsertUserWorkCentre and UpdateUserWorkCentre run the
''' text from their GetSQL_ builders through ExecSQL. isExists uses that lookup to detect a second
''' row for the same user and work centre. Each method catches its exceptions and reports them
''' through chlHandler.Err_Handler rather than throwing.
''' </summary>
Public Class clsUserWorkCentre

#Region "Exists"
    ''' <summary>
    ''' Returns True when a row other than lUserWorkCentreID already pairs this work centre with
    ''' this user, so the record being edited is not counted against itself. For example, centre 3,
    ''' user 5 and record 12 query WHERE [WorkCentreID] = 3 AND [UserID] = 5 AND [ID] &lt;&gt; 12,
    ''' and a row with ID 15 makes the result True. A match is judged by ID &gt; 0, because a lookup
    ''' that finds nothing returns ID 0. Any exception is reported and the result stays False.
    ''' </summary>
    Public Shared Function isExists(ByVal lWorkCentreID As Long, ByVal lUserID As Long, ByVal lUserWorkCentreID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim typUserWorkCentre As New cls_UserWorkCentre
        isExists = False
        Try
            typUserWorkCentre = clsUserWorkCentre.GetUserWorkCentre(" WHERE [WorkCentreID] = " & lWorkCentreID & " AND [UserID] = " & lUserID & " AND [ID] <> " & lUserWorkCentreID, typConnection)
            If typUserWorkCentre.ID > 0 Then
                isExists = True
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Populate Class"

    ''' <summary>
    ''' Uses the three-way DatasetIsEmpty check: Error reports the connector's exception, an empty
    ''' dataset returns an object with ID 0, and otherwise row lRow of the first table is copied. No
    ''' column here is checked for DBNull, so a null raises an exception that is reported, and the
    ''' fields copied before it stay filled.
    ''' </summary>
    Public Shared Function Populate_UserWorkCentre(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_UserWorkCentre
        Dim typTmp As New cls_UserWorkCentre
        Try
            Dim eRecordsExist As DBConnector.TrueFalseErrorType
            eRecordsExist = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eRecordsExist <> DBConnector.TrueFalseErrorType.Error Then
                If eRecordsExist = DBConnector.TrueFalseErrorType.False Then
                    With dtsDataset.Tables(0).Rows(lRow)
                        typTmp.ID = .Item("ID")
                        typTmp.UserID = .Item("UserID")
                        typTmp.WorkCentreID = .Item("WorkCentreID")
                        typTmp.AllowViewJobs = .Item("AllowViewJobs")
                        typTmp.AllowCompleteJobs = .Item("AllowCompleteJobs")
                        typTmp.Active = .Item("Active")
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return typTmp
    End Function

#End Region

#Region "Edit UserWorkCentre"

    ''' <summary>
    ''' Overwrites every data column of the row with the object's ID and returns ExecSQL's result,
    ''' reporting the connector's last exception on False. It makes no duplicate check; isExists is
    ''' a separate call.
    ''' </summary>
    Public Shared Function UpdateUserWorkCentre(ByVal typUserWorkCentre As cls_UserWorkCentre, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateUserWorkCentre = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_UserWorkCentre(typUserWorkCentre, typConnection)

            UpdateUserWorkCentre = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not UpdateUserWorkCentre Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Insert Into UserWorkCentre"

    ''' <summary>
    ''' Adds a row from the object's fields. The ID is neither sent nor filled in afterwards, and no
    ''' duplicate check is made.
    ''' </summary>
    Public Shared Function InsertUserWorkCentre(ByVal typUserWorkCentre As cls_UserWorkCentre, ByVal typConnection As clsConnectionVars) As Boolean
        InsertUserWorkCentre = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_UserWorkCentre(typUserWorkCentre, typConnection)

            InsertUserWorkCentre = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not InsertUserWorkCentre Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get SQL Insert for UserWorkCentre"

    ''' <summary>
    ''' Builds an INSERT of five columns, leaving ID to the table. The values are converted to text
    ''' by VB's default conversion and concatenated in the same order as the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_UserWorkCentre(ByVal typUserWorkCentre As cls_UserWorkCentre, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_UserWorkCentre = ""
        Try
            With typUserWorkCentre
                GetSQL_Insert_UserWorkCentre = " INSERT INTO [UserWorkCentre] "
                GetSQL_Insert_UserWorkCentre &= " ( "
                GetSQL_Insert_UserWorkCentre &= "  [UserID] "
                GetSQL_Insert_UserWorkCentre &= ", [WorkCentreID] "
                GetSQL_Insert_UserWorkCentre &= ", [AllowViewJobs] "
                GetSQL_Insert_UserWorkCentre &= ", [AllowCompleteJobs] "
                GetSQL_Insert_UserWorkCentre &= ", [Active] "
                GetSQL_Insert_UserWorkCentre &= " ) "
                GetSQL_Insert_UserWorkCentre &= " VALUES "
                GetSQL_Insert_UserWorkCentre &= " ( "
                GetSQL_Insert_UserWorkCentre &= "  " & .UserID
                GetSQL_Insert_UserWorkCentre &= ", " & .WorkCentreID
                GetSQL_Insert_UserWorkCentre &= ", " & .AllowViewJobs
                GetSQL_Insert_UserWorkCentre &= ", " & .AllowCompleteJobs
                GetSQL_Insert_UserWorkCentre &= ", " & .Active
                GetSQL_Insert_UserWorkCentre &= " ) "
            End With
        Catch exCriticle As Exception
            ' On failure the result is an EXEC of LogCriticalError naming this method, which
            ' InsertUserWorkCentre then executes in place of the insert.
            GetSQL_Insert_UserWorkCentre = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exCriticle, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get SQL for UserWorkCentre"

    ''' <summary>
    ''' Builds an UPDATE that sets all five data columns and limits it to the object's ID. For
    ''' example, ID 8, UserID 5 and WorkCentreID 3 give SET [UserID] = 5, [WorkCentreID] = 3, ...
    ''' WHERE [ID] = 8.
    ''' </summary>
    Public Shared Function GetSQL_Update_UserWorkCentre(ByVal typUserWorkCentre As cls_UserWorkCentre, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_UserWorkCentre = ""
        Try
            With typUserWorkCentre
                GetSQL_Update_UserWorkCentre = " UPDATE [UserWorkCentre] "
                GetSQL_Update_UserWorkCentre &= " SET "
                GetSQL_Update_UserWorkCentre &= "  [UserID] = " & .UserID
                GetSQL_Update_UserWorkCentre &= ", [WorkCentreID] = " & .WorkCentreID
                GetSQL_Update_UserWorkCentre &= ", [AllowViewJobs] = " & .AllowViewJobs
                GetSQL_Update_UserWorkCentre &= ", [AllowCompleteJobs] = " & .AllowCompleteJobs
                GetSQL_Update_UserWorkCentre &= ", [Active] = " & .Active
                GetSQL_Update_UserWorkCentre &= " WHERE "
                GetSQL_Update_UserWorkCentre &= " [ID] "
                GetSQL_Update_UserWorkCentre &= " = "
                GetSQL_Update_UserWorkCentre &= .ID
            End With
        Catch exCriticle As Exception
            GetSQL_Update_UserWorkCentre = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exCriticle, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds a DELETE for a single ID, such as DELETE [UserWorkCentre] WHERE [ID] = 8. It makes no
    ''' check for an ID of 0.
    ''' </summary>
    Public Shared Function GetSQL_Delete_UserWorkCentre(ByVal typUserWorkCentre As cls_UserWorkCentre, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_UserWorkCentre = ""
        Try
            GetSQL_Delete_UserWorkCentre = " DELETE [UserWorkCentre] "
            GetSQL_Delete_UserWorkCentre &= " WHERE "
            GetSQL_Delete_UserWorkCentre &= " [ID] = " & typUserWorkCentre.ID
        Catch exCriticle As Exception
            GetSQL_Delete_UserWorkCentre = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exCriticle, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds the SELECT used by every lookup and appends sCondition after FROM exactly as given.
    ''' The column names must match the names Populate_UserWorkCentre reads.
    ''' </summary>
    Public Shared Function GetSQL_UserWorkCentre(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        GetSQL_UserWorkCentre = ""
        Try
            GetSQL_UserWorkCentre = " SELECT "
            GetSQL_UserWorkCentre &= "  [ID] "
            GetSQL_UserWorkCentre &= ", [UserID] "
            GetSQL_UserWorkCentre &= ", [WorkCentreID] "
            GetSQL_UserWorkCentre &= ", [AllowViewJobs] "
            GetSQL_UserWorkCentre &= ", [AllowCompleteJobs] "
            GetSQL_UserWorkCentre &= ", [Active] "
            GetSQL_UserWorkCentre &= " FROM [UserWorkCentre] "
            GetSQL_UserWorkCentre &= sCondition
        Catch exCriticle As Exception
            GetSQL_UserWorkCentre = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, exCriticle, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Get Single UserWorkCentre"

    ''' <summary>
    ''' Turns the key into WHERE [ID] = n for the string overload. When no row matches, the returned
    ''' object has ID 0.
    ''' </summary>
    Public Shared Function GetUserWorkCentre(ByVal lUserWorkCentreID As Long, ByVal typConnection As clsConnectionVars) As cls_UserWorkCentre
        Dim typUserWorkCentre As New cls_UserWorkCentre
        Try
            typUserWorkCentre = GetUserWorkCentre(" WHERE [ID] = " & lUserWorkCentreID, typConnection)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
        Return typUserWorkCentre
    End Function

    ''' <summary>
    ''' Keeps only row 0, so when several rows match, only the first one the database returns is
    ''' used. isExists relies on this lookup returning ID 0 when nothing matches.
    ''' </summary>
    Public Shared Function GetUserWorkCentre(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_UserWorkCentre
        GetUserWorkCentre = New cls_UserWorkCentre
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_UserWorkCentre(typConnection, sSearchClause)

            Dim dtsList As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            GetUserWorkCentre = Populate_UserWorkCentre(dtsList, typConnection)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

End Class
