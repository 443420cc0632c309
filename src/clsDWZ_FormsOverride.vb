Imports DBConnector

Public Class clsDWZ_FormsOverride

#Region "Populate"

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' The Populate function will navigate the passed dataset and populate a DWZ_FormsOverride object.
    ''' </summary>
    ''' <param name="dtsDataset">A filled dataset filled with a record from the DWZ_FormsOverride table.</param>
    ''' <param name="typConnection">Connection information used to connect to the DB server.</param>
    ''' <returns>cls_DWZ_FormsOverride</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Shared Function Populate_DWZ_FormsOverride(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_DWZ_FormsOverride

        Dim typDWZ_FormsOverride As New cls_DWZ_FormsOverride

        Try

            ' check for empty dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True ' no data
                Case TrueFalseErrorType.False ' got data

                    ' populate an object variable from the DataSet
                    With dtsDataset.Tables(0).Rows(iRow)

                        typDWZ_FormsOverride.ID = .Item("ID")
                        typDWZ_FormsOverride.ReportItemID = .Item("ReportItemID")
                        typDWZ_FormsOverride.OverrideID = .Item("OverrideID")
                        typDWZ_FormsOverride.RefTypeID = .Item("RefTypeID")
                        typDWZ_FormsOverride.ReferenceID = .Item("ReferenceID")
                        typDWZ_FormsOverride.DWZFormID = .Item("DWZFormID")
                        typDWZ_FormsOverride.Notes = .Item("Notes").ToString()
                        If Not IsDBNull(.Item("CreatedDate")) Then typDWZ_FormsOverride.CreatedDate = .Item("CreatedDate")
                        typDWZ_FormsOverride.CreatedByID = .Item("CreatedByID")
                        If Not IsDBNull(.Item("LastUpdatedDate")) Then typDWZ_FormsOverride.LastUpdatedDate = .Item("LastUpdatedDate")
                        typDWZ_FormsOverride.LastUpdatedByID = .Item("LastUpdatedByID")
                        typDWZ_FormsOverride.Active = .Item("Active")

                    End With

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDWZ_FormsOverride
    End Function

#End Region

#Region "Update"

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' The SQLUpdate function will attempt to update a DWZ_FormsOverride in the database.
    ''' </summary>
    ''' <param name="typDWZ_FormsOverride">cls_DWZ_FormsOverride object to update</param>
    ''' <param name="typConnection">Object containing connection information to the SQL server</param>
    ''' <returns>Boolean defining the status of the update.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Shared Function UpdateDWZ_FormsOverride(ByVal typDWZ_FormsOverride As cls_DWZ_FormsOverride, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            ' begin the transaction
            typConnection.dbcConnector.BeginTransaction()

            ' get the update SQL
            sSQL = GetSQL_Update_DWZ_FormsOverride(typDWZ_FormsOverride, typConnection)

            ' execute update
            blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' commit the transaction
            If blnSuccess Then
                blnSuccess = typConnection.dbcConnector.CommitTransaction
            End If

            ' check for a failure
            If Not blnSuccess Then
                ' roll back the transaction
                typConnection.dbcConnector.RollbackTransaction()

                ' handle the error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' roll back the transaction
            typConnection.dbcConnector.RollbackTransaction()

            ' handle the exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess

    End Function

#End Region

#Region "Insert"

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' The SQLInsert function will attempt to insert a DWZ_FormsOverride into the database.
    ''' </summary>
    ''' <param name="typDWZ_FormsOverride">cls_DWZ_FormsOverride object to insert</param>
    ''' <param name="typConnection">Object containing connection information to the SQL server</param>
    ''' <returns>Boolean defining the status of the insert.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Shared Function InsertDWZ_FormsOverride(ByVal typDWZ_FormsOverride As cls_DWZ_FormsOverride, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnSuccess As Boolean = False

        Try
            Dim sSQL As String = ""

            ' begin the transaction
            typConnection.dbcConnector.BeginTransaction()

            ' get the insert SQL
            sSQL = GetSQL_Insert_DWZ_FormsOverride(typDWZ_FormsOverride, typConnection)

            ' execute insert
            blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' commit the transaction
            If blnSuccess Then
                blnSuccess = typConnection.dbcConnector.CommitTransaction
            End If

            ' check for a failure
            If Not blnSuccess Then
                ' roll back the transaction
                typConnection.dbcConnector.RollbackTransaction()

                ' handle the error
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' clear the existing error exception from the connector
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            ' roll back the transaction
            typConnection.dbcConnector.RollbackTransaction()

            ' handle the exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnSuccess

    End Function

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' The SQLInsert function will generate a SQL statement to insert a DWZ_FormsOverride into the database.
    ''' </summary>
    ''' <param name="typDWZ_FormsOverride">cls_DWZ_FormsOverride object to insert</param>
    ''' <param name="typConnection">Object containing connection information to the SQL server</param>
    ''' <returns>String containing the SQL statement to insert a DWZ_FormsOverride into the database.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_DWZ_FormsOverride(ByVal typDWZ_FormsOverride As cls_DWZ_FormsOverride, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typDWZ_FormsOverride

                ' build the insert statement
                sSQL = " INSERT INTO [DWZ_FormsOverride] "
                sSQL &= " ( "
                sSQL &= "  [ReportItemID] "
                sSQL &= ", [OverrideID] "
                sSQL &= ", [RefTypeID] "
                sSQL &= ", [ReferenceID] "
                sSQL &= ", [DWZFormID] "
                sSQL &= ", [Notes] "
                sSQL &= ", [CreatedDate] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [LastUpdatedDate] "
                sSQL &= ", [LastUpdatedByID] "
                sSQL &= ", [Active] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .ReportItemID
                sSQL &= ", " & .OverrideID
                sSQL &= ", " & .RefTypeID
                sSQL &= ", " & .ReferenceID
                sSQL &= ", " & .DWZFormID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", GETDATE() "
                sSQL &= ", " & .CreatedByID
                sSQL &= ", GETDATE() "
                sSQL &= ", " & .LastUpdatedByID
                sSQL &= ", " & .Active
                sSQL &= " ) "

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' The SQLUpdate function will generate a SQL statement to update a DWZ_FormsOverride in the database.
    ''' </summary>
    ''' <param name="typDWZ_FormsOverride">cls_DWZ_FormsOverride object to update</param>
    ''' <param name="typConnection">Object containing connection information to the SQL server</param>
    ''' <returns>String containing the SQL statement to update a DWZ_FormsOverride in the database.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_DWZ_FormsOverride(ByVal typDWZ_FormsOverride As cls_DWZ_FormsOverride, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typDWZ_FormsOverride

                ' build the update statement
                sSQL = " UPDATE [DWZ_FormsOverride] "
                sSQL &= " SET "
                sSQL &= "  [ReportItemID] = " & .ReportItemID
                sSQL &= ", [OverrideID] = " & .OverrideID
                sSQL &= ", [RefTypeID] = " & .RefTypeID
                sSQL &= ", [ReferenceID] = " & .ReferenceID
                sSQL &= ", [DWZFormID] = " & .DWZFormID
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [LastUpdatedDate] = GETDATE() "
                sSQL &= ", [LastUpdatedByID] = " & .LastUpdatedByID
                sSQL &= ", [Active] = " & .Active
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "Delete"

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' The SQLDelete function will generate a SQL statement to delete a DWZ_FormsOverride from the database.
    ''' </summary>
    ''' <param name="typDWZ_FormsOverride">cls_DWZ_FormsOverride object</param>
    ''' <param name="typConnection">Object containing connection information to the SQL server.</param>
    ''' <returns>String containing the SQL statement to delete a DWZ_FormsOverride from the database.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_DWZ_FormsOverride(ByVal typDWZ_FormsOverride As cls_DWZ_FormsOverride, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [DWZ_FormsOverride] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typDWZ_FormsOverride.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "Select"

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' The SQLSelect function will generate a SQL statement to retreive a DWZ_FormsOverride from the database.
    ''' </summary>
    ''' <param name="typConnection">Object containing connection information to the SQL server.</param>
    ''' <param name="sCondition">The where clause used to retreive the DWZ_FormsOverride.</param>
    ''' <returns>String containing the SQL statement to retreive the DWZ_FormsOverride from the database.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Shared Function GetSQL_DWZ_FormsOverride(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            ' build the select statement
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [ReportItemID] "
            sSQL &= ", [OverrideID] "
            sSQL &= ", [RefTypeID] "
            sSQL &= ", [ReferenceID] "
            sSQL &= ", [DWZFormID] "
            sSQL &= ", [Notes] "
            sSQL &= ", [CreatedDate] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [LastUpdatedDate] "
            sSQL &= ", [LastUpdatedByID] "
            sSQL &= ", [Active] "
            sSQL &= " FROM [DWZ_FormsOverride] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' The Select function will attempt to load a DWZ_FormsOverride from the database.
    ''' </summary>
    ''' <param name="lDWZ_FormsOverrideID">ID of the DWZ_FormsOverride to load from the database.</param>
    ''' <param name="typConnection">Object containing connection information to the SQL server.</param>
    ''' <returns>cls_DWZ_FormsOverride containing the requested DWZ_FormsOverride.</returns>
    ''' <remarks>
    ''' The lDWZ_FormsOverrideID parameter should be set to the ID of the desired DWZ_FormsOverride.
    ''' </remarks>
    ''' ----------------------------------------------------------------------------------------
    Public Shared Function GetDWZ_FormsOverride(ByVal lDWZ_FormsOverrideID As Int64, ByVal typConnection As clsConnectionVars) As cls_DWZ_FormsOverride
        Dim typDWZ_FormsOverride As New cls_DWZ_FormsOverride

        Try
            typDWZ_FormsOverride = GetDWZ_FormsOverride(" WHERE [ID] = " & lDWZ_FormsOverrideID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDWZ_FormsOverride
    End Function

    ''' ----------------------------------------------------------------------------------------
    ''' <summary>
    ''' The Select function will attempt to load a DWZ_FormsOverride from the database.
    ''' </summary>
    ''' <param name="sSearchClause">The where clause used to retreive the DWZ_FormsOverride.</param>
    ''' <param name="typConnection">Object containing connection information to the SQL server.</param>
    ''' <returns>cls_DWZ_FormsOverride containing the requested DWZ_FormsOverride.</returns>
    ''' ----------------------------------------------------------------------------------------
    Public Shared Function GetDWZ_FormsOverride(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DWZ_FormsOverride
        Dim typDWZ_FormsOverride As New cls_DWZ_FormsOverride

        Try
            Dim sSQL As String = ""

            ' get the select SQL
            sSQL = GetSQL_DWZ_FormsOverride(typConnection, sSearchClause)

            typDWZ_FormsOverride = Populate_DWZ_FormsOverride(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typDWZ_FormsOverride
    End Function

#End Region

End Class
