Option Explicit On

''' <summary>
''' Reads and writes CompanyChild rows in the parent database and registers the parent in each child
''' database over a separate connection. It keeps FMS_GL_Location.IsChildLocation in step with the
''' linked locations, and serves lookups by ID or code through iGetDetails.
''' </summary>
Public Class clsCompanyChild
    Implements AdvancedTextBox.iGetDetails

#Region "GET"
#Region "CompanyChild"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populates an object of type cls_CompanyChild
    ''' </summary>
    ''' <param name="dtsDataset">Dataset to read from</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <param name="lRow">Row number</param>
    ''' <returns>cls_CompanyChild</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function Populate_CompanyChild(ByVal dtsDataset As DataSet,
                                                 ByVal typConnection As clsConnectionVars,
                                                 Optional ByVal lRow As Long = 0) As cls_CompanyChild
        ' Comes back with ID 0 when the dataset is empty or the check fails, so callers test ID =
        ' 0 for "not found".
        Dim typCompanyChild As New cls_CompanyChild

        Try
            'Make sure there's something in the dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' DatasetIsEmpty codes as used throughout this class: -1 means the query failed, 0
                ' means rows were returned, and any other value means no rows.
                Case -1
                    'Error handled in main proc
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    'Return object
                    Return typCompanyChild
                Case 0
                    'Data found
                Case Else
                    'No data
                    Return typCompanyChild
            End Select


            Dim dtrDataRow As DataRow
            ' lRow must be a valid row index. CInt narrows it, so a value past the row count or
            ' past Integer range throws. That exception is caught below and the object is returned
            ' as filled so far.
            dtrDataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
            'Populate object
            With typCompanyChild
                'Key
                .ID = CLng(dtrDataRow("ID"))
                'General
                .CompanyCode = dtrDataRow("CompanyCode").ToString
                .IPAddress = dtrDataRow("IPAddress").ToString
                .PortNumber = CInt(dtrDataRow("PortNumber"))
                .DatabaseName = dtrDataRow("DatabaseName").ToString
                .GLLocationID = CLng(dtrDataRow("GLLocationID"))
                .EmailAddress = dtrDataRow("EmailAddress").ToString
                'Audit
                .EnteredByID = CLng(dtrDataRow("EnteredByID"))
                ' Only the two date columns tolerate DBNull. A null in a numeric column makes CLng
                ' or CInt throw, and the object comes back filled only up to that column.
                If Not IsDBNull(dtrDataRow("DateEntered")) Then .DateEntered = CDate(dtrDataRow("DateEntered"))
                .LastUpdatedByID = CLng(dtrDataRow("LastUpdatedByID"))
                If Not IsDBNull(dtrDataRow("LastUpdated")) Then .LastUpdated = CDate(dtrDataRow("LastUpdated"))
                .UserName = dtrDataRow("Username").ToString
                .Password = dtrDataRow("Password").ToString

                'Store original values which are needed for updating
                ._OrigIPAddress = .IPAddress
                ' These _Orig copies let SaveParentDetails and DeleteCompanyChild tell whether
                ' server, database or port changed, and reach the database the record was last
                ' saved with.
                ._OrigPortNo = .PortNumber
                ._OrigDatabaseName = .DatabaseName
                ._OrigUserName = .UserName
                ._OrigPassword = .Password
                ._OrigGLLocationID = .GLLocationID

            End With
            'no row
            dtrDataRow = Nothing

        Catch ex As Exception
            'Some other error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCompanyChild

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Updates a Company
    ''' </summary>
    ''' <param name="typCompanyChild">CompanyChild object to update</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>Boolean</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function UpdateCompanyChild(ByVal typCompanyChild As cls_CompanyChild,
                                              ByVal typConnection As clsConnectionVars) As Boolean
        ' SaveParentDetails writes to the child database over its own connection and commits there
        ' on its own. A rollback of this transaction does not undo the parent entry it added or
        ' removed.
        Dim bOK As Boolean = False

        Try
            Dim sSQL As String = ""

            'Start transaction 
            If Not typConnection.dbcConnector.BeginTransaction() Then Return False

            'Check if we need to update parent
            bOK = SaveParentDetails(typCompanyChild, typConnection)

            'If we are OK, then update existing Parent entry
            If bOK Then
                'Set IsChildLocation
                sSQL = GetSQL_UpdateLocation(typCompanyChild.ID, True, typConnection)
                ' Runs before the CompanyChild row is updated, so the join still reaches the old
                ' GLLocationID and clears its flag. Moved after the update, it would clear the new
                ' location instead.
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'If we are OK, then execute current transaction
            If bOK Then
                sSQL = GetSQL_Update_CompanyChild(typCompanyChild, typConnection)
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            'If we are OK, then update existing Parent entry
            If bOK Then
                'Set IsChildLocation
                sSQL = GetSQL_UpdateLocation(typCompanyChild.ID, False, typConnection)
                ' Runs after the row update, so the join now reaches the new GLLocationID and sets
                ' its flag. Example: moving from location 12 to 15 clears 12 above and sets 15
                ' here. When the location is unchanged, the same one is cleared and then set,
                ' ending at 1.
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If


            If bOK Then
                'If OK then commit transaction
                bOK = typConnection.dbcConnector.CommitTransaction()

            End If
            ' Reached for any failed step, including the commit. The error is reported only when
            ' the connector holds an exception.
            If Not bOK Then
                'Rollback if error has occured
                typConnection.dbcConnector.RollbackTransaction()

                'Handle error (out of if statement so we can use this message during debug)
                If typConnection.dbcConnector.GetErrorException Is Nothing = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            'Rollback Transaction            
            typConnection.dbcConnector.RollbackTransaction()

            'Handle error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK
    End Function

    ''' <summary>
    ''' Inserts a CompanyChild
    ''' </summary>
    ''' <param name="typCompanyChild"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function InsertCompanyChild(ByVal typCompanyChild As cls_CompanyChild,
                                              ByVal typConnection As clsConnectionVars) As Boolean
        ' As in UpdateCompanyChild, the child database is written before this transaction and is
        ' not covered by its rollback.
        Dim bOK As Boolean = False

        Try
            Dim sSQL As String = ""

            'Start transaction 
            If Not typConnection.dbcConnector.BeginTransaction() Then Return False

            'Check if we need to update parent
            bOK = SaveParentDetails(typCompanyChild, typConnection)

            'If we are OK, then execute current transaction
            If bOK Then
                'Insert
                sSQL = GetSQL_Insert_CompanyChild(typCompanyChild, typConnection)
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                If bOK Then typCompanyChild.ID = typConnection.dbcConnector.Identity
            End If

            'If we are OK, then update existing Parent entry
            If bOK Then
                'Set IsChildLocation
                sSQL = GetSQL_UpdateLocation(typCompanyChild.ID, False, typConnection)
                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If


            If bOK Then
                'If OK then commit transaction
                bOK = typConnection.dbcConnector.CommitTransaction()

            End If
            If Not bOK Then
                'Rollback if error has occured
                typConnection.dbcConnector.RollbackTransaction()

                'Handle error (out of if statement so we can use this message during debug)
                If typConnection.dbcConnector.GetErrorException Is Nothing = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            'Rollback Transaction
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bOK


    End Function

    ''' <summary>
    ''' Deletes a child company and updates the parent
    ''' </summary>
    ''' <param name="lCompanyChildID">The ID to delete</param>
    ''' <param name="typConnection">Database connection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function DeleteCompanyChild(ByVal lCompanyChildID As Long,
                                              ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSql As String = ""
            Dim typCompanyChild As cls_CompanyChild
            Dim db As New DBConnector.SQLServer
            Dim sTemp As String = ""

            Dim crypto As New CommonLibrary.Encryption("CommonLibrary.Encryption")

            'Get the current record 
            typCompanyChild = GetCompanyChild(lCompanyChildID, typConnection)

            'Check
            If typCompanyChild.ID = 0 Then Return False

            ' If the child database can't be opened, its CompanyParent rows stay and the local
            ' delete still goes ahead.
            With typCompanyChild
                'Decrypt password
                sTemp = ._OrigPassword
                ' Only the copy in sTemp is decrypted, so the record keeps the stored form of the
                ' password. The _Orig values point at the database the record was last saved with.
                crypto.Decrypt(sTemp)

                'First delete any parent entries
                If db.OpenConnection(._OrigIPAddress,
                                     ._OrigPortNo,
                                     ._OrigDatabaseName,
                                     ._OrigUserName,
                                     sTemp) = True Then
                    'Delete child record
                    db.ExecSQL("DELETE FROM CompanyParent")

                    db.CloseDatabase()

                End If

            End With

            'Start transaction 
            If Not typConnection.dbcConnector.BeginTransaction() Then Return False

            '  Update location table first (so that it can be selected as a child company again)
            sSql = GetSQL_UpdateLocation(lCompanyChildID, True, typConnection)

            'Delete record
            sSql &= vbNewLine & GetSQL_Delete_CompanyChild(lCompanyChildID, typConnection)

            'Execute
            Dim bOK As Boolean = typConnection.dbcConnector.ExecTransaction(sSql)

            ' The location update and the DELETE went to the server as one batch with the update
            ' first. The update finds the location through the CompanyChild row that the DELETE
            ' removes, so in the reverse order no location would be cleared.
            If bOK Then
                'If OK then commit transaction
                bOK = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bOK Then
                'Rollback if error has occured
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

            Return bOK


        Catch ex As Exception
            'Rollback Transaction
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the parent details in the child database
    ''' </summary>
    ''' <param name="typCompanyChild"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function SaveParentDetails(ByVal typCompanyChild As cls_CompanyChild,
                                              ByVal typConnection As clsConnectionVars) As Boolean

        Try

            'Decrypt Password
            Dim db As New DBConnector.SQLServer
            Dim sTemp As String = ""

            Dim crypto As New CommonLibrary.Encryption("CommonLibrary.Encryption")

            'Get parent details of child being updated (orig parent in case parnt detailson child have been updated)
            Dim typCompanyParent As New cls_CompanyParent
            Dim sParentSQL As String = ""

            ' Starts True because an update that keeps the same server, database name and port
            ' skips both blocks. It must still report success without touching the child database.
            Dim bOK As Boolean = True

            'Updating details stored on child table
            With typCompanyChild
                'Check that orig details are not the same as new (def not same if ID = 0, as it's an insert)
                If _
                    .ID > 0 _
                    And (._OrigIPAddress <> .IPAddress _
                         Or ._OrigDatabaseName <> .DatabaseName _
                         Or ._OrigPortNo <> .PortNumber) Then
                    'Decrypt the Password
                    sTemp = ._OrigPassword
                    ' Reached only for an existing record whose server, database name or port
                    ' changed. A change of username or password alone leaves the parent entry
                    ' where it is. The _Orig credentials are used because the old entry lives in
                    ' the database the record was last saved with. If that database can't be
                    ' opened, the removal is skipped and the new registration still goes ahead.
                    crypto.Decrypt(sTemp)

                    'Delete parent entry in orig database
                    If db.OpenConnection(._OrigIPAddress,
                                         ._OrigPortNo,
                                         ._OrigDatabaseName,
                                         ._OrigUserName,
                                         sTemp) = True Then

                        'Delete parent entry record
                        db.ExecSQL("DELETE FROM CompanyParent")

                        'Close database
                        db.CloseDatabase()

                    End If
                End If

                'Check if insert or update
                If _
                    .ID = 0 _
                    Or (._OrigIPAddress <> .IPAddress _
                        Or ._OrigDatabaseName <> .DatabaseName _
                        Or ._OrigPortNo <> .PortNumber) Then

                    'Open child database
                    sTemp = .Password
                    ' Reached for an insert (ID 0) or a moved database. The parent is registered
                    ' in the database the record now points at, using the new credentials.
                    crypto.Decrypt(sTemp)

                    'Open connection
                    If db.OpenConnection(.IPAddress,
                                         .PortNumber,
                                         .DatabaseName,
                                         .UserName,
                                         sTemp) = True Then
                        'Check whether database already has a Parent
                        'The active child database could already have a parent defined
                        If (clsCompanyParent.Populate_CompanyParent(db.GetDataSet(clsCompanyParent.GetSQL_CompanyParent(typConnection)), typConnection).ID > 0) Then
                            ' When GetCompanyParent reports an existing parent, the link is
                            ' refused. Returning False makes the caller roll back its own
                            ' transaction.
                            typConnection.chlHandler.MLMsg_Handler("clsCompanyChild_2", MsgBoxStyle.Exclamation)
                            'close connection
                            db.CloseDatabase()
                            Return False
                        End If

                        'Start transaction
                        bOK = db.BeginTransaction

                        'Insert SQL for parent, and get parent details
                        If bOK Then
                            ' This transaction is on the child connection only and commits
                            ' independently of the caller's transaction on the parent database.
                            typCompanyParent = clsCompanyParent.Populate_ChildParent(typCompanyChild, typConnection)
                            sParentSQL = clsCompanyParent.GetSQL_Insert_CompanyParent(typCompanyParent, typConnection)
                            bOK = db.ExecTransaction(sParentSQL)
                        End If

                        If bOK Then
                            bOK = db.CommitTransaction
                        End If

                        If Not bOK Then
                            'Rollback if error has occured
                            db.RollbackTransaction()
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, db.GetErrorException, MsgBoxStyle.Critical)
                        End If

                        'Close database
                        db.CloseDatabase()

                    Else
                        ' The child database could not be opened, and the connection error text
                        ' goes into the message. Returning False stops the caller before it writes
                        ' anything to the parent database.
                        typConnection.chlHandler.MLMsg_Handler("clsCompanyChild_1", MsgBoxStyle.Exclamation, db.GetErrorException.Message)
                        Return False

                    End If

                End If
            End With

            Return bOK


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a string containing the sql for InsertCompanyChild
    ''' </summary>
    ''' <param name="typCompanyChild">CompanyChild object to insert</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>String</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_CompanyChild(ByVal typCompanyChild As cls_CompanyChild,
                                                      ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typCompanyChild
                'Start SQL string
                sSQL = " INSERT INTO [CompanyChild] "

                sSQL &= " ( "
                sSQL &= "  [CompanyCode] "
                sSQL &= ", [IPAddress] "
                sSQL &= ", [PortNumber] "
                sSQL &= ", [DatabaseName] "
                sSQL &= ", [GLLocationID] "
                sSQL &= ", [EmailAddress] "

                'add audit fields
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [DateEntered] "
                sSQL &= ", [LastUpdatedByID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [Username] "
                sSQL &= ", [Password] "
                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.CompanyCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.IPAddress)
                ' Numeric fields go in unquoted; only string fields pass through Str2SQL.
                sSQL &= ", " & .PortNumber
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DatabaseName)
                sSQL &= ", " & .GLLocationID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.EmailAddress)

                'audit fields
                sSQL &= ", " & .EnteredByID
                ' DateEntered and LastUpdated take the server clock, not values from the object.
                sSQL &= ", GetDate() "
                sSQL &= ", " & .LastUpdatedByID
                sSQL &= ", getdate() "
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserName)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Password)

                sSQL &= " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text calls LogCriticalError instead of holding a partial
            ' statement. Whatever the caller executes then logs the error rather than running
            ' broken SQL. The other SQL builders below do the same.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a string containing the sql for UpdateCompanyChild
    ''' </summary>
    ''' <param name="typCompanyChild">CompanyChild object to update</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>String</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_CompanyChild(ByVal typCompanyChild As cls_CompanyChild,
                                                      ByVal typConnection As clsConnectionVars) As String
        ' EnteredByID and DateEntered are not written, so they keep the values set at insert. The
        ' object's ID selects the row.
        Dim sSQL As String = ""

        Try
            With typCompanyChild
                'Start SQL string
                sSQL = " UPDATE [CompanyChild] "

                'Fields to Update
                sSQL &= " SET "
                sSQL &= "  [CompanyCode] = " & typConnection.dbcConnector.Str2SQL(.CompanyCode)
                sSQL &= ", [IPAddress] = " & typConnection.dbcConnector.Str2SQL(.IPAddress)
                sSQL &= ", [PortNumber] = " & .PortNumber
                sSQL &= ", [DatabaseName] = " & typConnection.dbcConnector.Str2SQL(.DatabaseName)
                sSQL &= ", [GLLocationID] = " & .GLLocationID
                sSQL &= ", [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(.EmailAddress)

                'audit fields
                sSQL &= ", [LastUpdatedByID] = " & .LastUpdatedByID
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [Username] = " & typConnection.dbcConnector.Str2SQL(.UserName)
                sSQL &= ", [Password] = " & typConnection.dbcConnector.Str2SQL(.Password)

                'Key
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' SQL for deleting records from the CompanyChild Table
    ''' </summary>
    ''' <param name="lCompanyChildID">The item to delete</param>
    ''' <param name="typConnection">Database connection</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Delete_CompanyChild(ByVal lCompanyChildID As Long,
                                                      ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            sSql = " DELETE [CompanyChild] "
            sSql &= " WHERE "
            sSql &= " [ID] = " & lCompanyChildID
        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a string containing the sql for the basic select statement
    ''' </summary>
    ''' <param name="typConnection">Connection variables</param>
    ''' <param name="sCondition">condition for the select</param>
    ''' <returns>String</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetSQL_CompanyChild(ByVal typConnection As clsConnectionVars,
                                               Optional ByVal sCondition As String = "") As String
        ' sCondition is appended as given after FROM. It must start with a space and WHERE, or be
        ' empty to return every row.
        Dim sSQL As String = ""
        Try

            'Select statement
            sSQL = " SELECT "

            'Add fields to collect
            'Key
            sSQL &= "  [ID] "
            'General
            sSQL &= ", [CompanyCode] "
            sSQL &= ", [IPAddress] "
            sSQL &= ", [PortNumber] "
            sSQL &= ", [DatabaseName] "
            sSQL &= ", [GLLocationID] "
            sSQL &= ", [EmailAddress] "
            'Audit 
            sSQL &= ", [EnteredByID] "
            sSQL &= ", [DateEntered] "
            sSQL &= ", [LastUpdatedByID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [Username] "
            sSQL &= ", [Password] "

            'Add From clause
            sSQL &= " FROM [CompanyChild] "

            'Where string
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Sets IsChildLocation on whichever location the stored CompanyChild row points at, found
    ''' through the join. It does not use the GLLocationID held by the object in memory. bRollback
    ''' True writes 0 (link cleared) and False writes 1. Example: row 7 saved with GLLocationID 12
    ''' updates location 12, even if the object now holds 15.
    ''' </summary>
    Private Shared Function GetSQL_UpdateLocation(ByVal lCompanyChildID As Long,
                                                  ByVal bRollback As Boolean,
                                                  ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try
            'Update the child location so that it can no longer be deleted
            sSql = "UPDATE FMS_GL_Location SET IsChildLocation = "
            If bRollback Then
                'set to 0
                sSql &= 0
            Else
                'set to 1
                sSql &= 1
            End If
            sSql &= " FROM FMS_GL_Location "
            sSql &= " INNER JOIN CompanyChild ON CompanyChild.GLLocationID = FMS_GL_Location.ID "
            sSql &= " WHERE CompanyChild.ID = " & lCompanyChildID

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql
    End Function

#End Region

#Region "List Of CompanyChildren"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Returns a list of CompanyChild objects
    ''' </summary>
    ''' <param name="dbcConnector">Database connection</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>Populated List of CompanyChild objects</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetCompanyChildren(ByVal dbcConnector As DBConnector.SQLServer,
                                              ByVal typConnection As clsConnectionVars) As List(Of cls_CompanyChild)
        ' The query runs on the passed dbcConnector, while errors are reported through
        ' typConnection. A failure gives an empty list, the same as no rows.
        Dim lstCompanyChild As New List(Of cls_CompanyChild)

        Try
            Dim sSQL As String = ""
            Dim dsSQL As DataSet


            sSQL = GetSQL_CompanyChild(typConnection)


            With dbcConnector
                dsSQL = .GetDataSet(sSQL)

                'Make sure there's something in the dataset
                Select Case .DatasetIsEmpty(dsSQL)
                    Case -1
                        'Error handled in main proc
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case 1
                        'No data
                    Case 0
                        'Populate collection
                        For lCounter As Integer = 0 To dsSQL.Tables(0).Rows.Count - 1
                            lstCompanyChild.Add(Populate_CompanyChild(dsSQL, typConnection, lCounter))
                        Next
                End Select

            End With


        Catch ex As Exception
            'Some other error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstCompanyChild

    End Function
#End Region

#Region "Single CompanyChild"

    ''' <summary>
    ''' Returns a Single CompanyChild object
    ''' </summary>
    ''' <param name="lCompanyChildID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCompanyChild(ByVal lCompanyChildID As Long,
                                           ByVal typConnection As clsConnectionVars) As cls_CompanyChild
        Dim typCompanyChild As New cls_CompanyChild

        Try
            typCompanyChild = GetCompanyChild(" WHERE [ID] = " & lCompanyChildID, typConnection)

        Catch ex As Exception
            'Some other error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCompanyChild

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Gets a single instance of CompanyChild from a SQL statement
    ''' </summary>
    ''' <param name="sSearchClause">Where statement</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <returns>cls_CompanyChild</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function GetCompanyChild(ByVal sSearchClause As String,
                                           ByVal typConnection As clsConnectionVars) As cls_CompanyChild

        ' Only the first row of the result is used, so a clause matching several rows yields the
        ' first one.
        Dim typCompanyChild As New cls_CompanyChild

        Try
            Dim sSQL As String = ""

            'Get SQL for basic select
            sSQL = GetSQL_CompanyChild(typConnection, sSearchClause)

            'Populate component
            typCompanyChild = Populate_CompanyChild(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            'Some other error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCompanyChild

    End Function
#End Region

#Region "Miscellaneous"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     Returns whether any child company records exist
    ''' </summary>
    ''' <param name="typConnection">Connection Variables</param>
    ''' <returns>Children exist or not</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function HasChildren(ByVal typConnection As clsConnectionVars) As Boolean
        ' TOP 1 is enough because only existence matters. A failed query is reported and counts as
        ' no children.
        Try
            Dim sSQL As String = ""
            Dim dsSQL As DataSet

            sSQL = "SELECT TOP 1 ID FROM CompanyChild "

            With typConnection.dbcConnector
                dsSQL = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dsSQL)
                    Case -1
                        'Error handled in main proc
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case 0
                        Return True
                    Case Else
                        Return False
                End Select

            End With

        Catch ex As Exception
            'Some other error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns the ID for a company from the company code
    ''' </summary>
    ''' <param name="sCompanyCode">The Company's Code</param>
    ''' <param name="dbcConnector">The database connection</param>
    ''' <param name="typConnection">database configuration</param>
    ''' <returns>The ID, or -1 if not found</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCompanyChildIDFromCode(ByVal sCompanyCode As String,
                                                     ByVal dbcConnector As DBConnector.iDatabaseInterface,
                                                     ByVal typConnection As clsConnectionVars) As Long

        ' Returns the first matching ID, or -1 when nothing matches or the query fails.
        Try
            Dim sSQL As String = ""
            Dim dsSQL As DataSet

            sSQL = "SELECT ID FROM CompanyChild WHERE CompanyCode = " & dbcConnector.Str2SQL(sCompanyCode)

            With dbcConnector
                dsSQL = .GetDataSet(sSQL)

                'Make sure there's something in the dataset
                Select Case .DatasetIsEmpty(dsSQL)
                    Case -1
                        'Error handled in main proc
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case 0
                        'ID's match
                        Return CLng(dsSQL.Tables(0).Rows(0)("ID"))
                    Case Else
                        'No data
                End Select

            End With

        Catch ex As Exception
            'Some other error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return -1

    End Function
#End Region

#Region "Data validation"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Confirms a unique company code for adding new CompanyChild
    ''' </summary>
    ''' <param name="sCompanyCode">Company code to test for existance</param>
    ''' <param name="typConnection">Connection variables</param>
    ''' <param name="lExceptID">ID to exclude</param>
    ''' <returns>True if company code exists on another record, otherwise false</returns>
    ''' -----------------------------------------------------------------------------
    Public Shared Function IsExist_CompanyChild(ByVal sCompanyCode As String,
                                                ByVal lExceptID As Long,
                                                ByVal typConnection As clsConnectionVars) As Boolean

        ' lExceptID keeps the record being edited from matching itself. Every failure path returns
        ' True, so the code counts as taken and the save can't proceed on an error.
        Try
            Dim sSQL As String = ""

            'Select statement
            sSQL = "SELECT ID FROM CompanyChild WHERE CompanyCode = " & typConnection.dbcConnector.Str2SQL(sCompanyCode) & " AND ID <> " & lExceptID

            With typConnection.dbcConnector

                Select Case .DatasetIsEmpty(.GetDataSet(sSQL))
                    Case -1
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        Return True 'error
                    Case 0 'Already exists
                        Return True
                    Case 1 'New Record
                        Return False
                End Select

            End With

        Catch ex As Exception
            'Some other error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True

        End Try

        Return True
    End Function

    ''' <summary>
    ''' Checks that the database is not already in use by another child company
    ''' </summary>
    ''' <param name="sIPAddress">IP Address</param>
    ''' <param name="iPortNo">The Port Number</param>
    ''' <param name="sDatabaseName">The database name</param>
    ''' <param name="lExceptID">The ID to excliude</param>
    ''' <param name="typConnection">The connection object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsExist_CompanyChildDatabase(ByVal sIPAddress As String,
                                                        ByVal iPortNo As Integer,
                                                        ByVal sDatabaseName As String,
                                                        ByVal lExceptID As Long,
                                                        ByVal typConnection As clsConnectionVars) As Boolean
        ' A database is identified by server, name and port together, so the same name on another
        ' port is a different database. Failures return True, as in IsExist_CompanyChild.
        Try
            Dim sSQL As String = ""

            'Select statement
            sSQL = "SELECT ID FROM CompanyChild "
            sSQL &= " WHERE IPAddress = " & typConnection.dbcConnector.Str2SQL(sIPAddress)
            sSQL &= " AND DatabaseName = " & typConnection.dbcConnector.Str2SQL(sDatabaseName)
            sSQL &= " AND PortNumber = " & iPortNo
            sSQL &= " AND ID <> " & lExceptID

            With typConnection.dbcConnector

                Select Case .DatasetIsEmpty(.GetDataSet(sSQL))
                    Case -1
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                        Return True 'error
                    Case 0 'Already exists
                        Return True
                    Case 1 'New Record
                        Return False
                End Select

            End With

        Catch ex As Exception
            'Some other error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Determines if The location is linked to any company then.
    ''' Only allows the relationship once.
    ''' </summary>
    ''' <param name="lGLLocationID">GLLocationID</param>
    ''' <param name="lExceptID">Record to ignore</param>
    ''' <param name="typConnection">Connection information</param>
    ''' <returns>True OR False</returns>
    ''' <remarks></remarks>
    Public Shared Function IsLocationUsed(ByVal lGLLocationID As Long,
                                          ByVal lExceptID As Long,
                                          ByVal typConnection As clsConnectionVars) As Boolean
        ' Unlike the two checks above, a failed query or exception here is reported and returns
        ' False, so the location counts as free.
        Try
            Dim sSQL As String = ""

            'Select statement
            sSQL = "SELECT ID FROM CompanyChild WHERE GLLocationID = " & lGLLocationID & " AND ID <> " & lExceptID

            With typConnection.dbcConnector

                Select Case .DatasetIsEmpty(.GetDataSet(sSQL))
                    Case -1
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, .GetErrorException, MsgBoxStyle.Critical)
                    Case 0
                        'Already used
                        Return True
                    Case 1 'New Record
                        'Not used
                        Return False
                End Select

            End With

        Catch ex As Exception
            'Some other error
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region
#End Region

    ''' <summary>
    ''' Gets details for the child company
    ''' </summary>
    ''' <param name="lID">The ID of the company</param>
    ''' <param name="sCode">The Company Code</param>
    ''' <param name="sDescription">The database name</param>
    ''' <param name="sSearch1">
    ''' first search (either Code or Description) for Code/Description Search Field (
    ''' first part of ID Search Field</param>
    ''' <param name="sSearch2">second search for CodeDescription Search Field</param>
    ''' <param name="eSearch">How to search for the details, see iGetDetails for options</param>
    ''' <param name="chlHandler">The Company Parent's Database Handler</param>
    ''' <returns>Returns success/failure of GetDetails</returns>
    ''' <remarks></remarks>
    Public Function GetDetails(ByRef lID As Long,
                               ByRef sCode As String,
                               ByRef sDescription As String,
                               ByVal sSearch1 As String,
                               ByVal sSearch2 As String,
                               ByVal eSearch As AdvancedTextBox.eSearchField,
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        ' The ByRef lID, sCode and sDescription are overwritten only on a single match.
        ' sDescription receives the database name.
        Try
            Dim sSQL As String
            Dim dsDataSet As DataSet

            sSQL = ""
            sSQL &= " SELECT "
            ' TOP 2 rather than TOP 1, so that a code shared by more than one row can be detected
            ' and rejected below.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then sSQL &= " TOP 2 "
            sSQL &= "    [CompanyChild].[ID] "
            sSQL &= "  , [CompanyChild].[CompanyCode] "
            sSQL &= "  , [CompanyChild].[DatabaseName] "
            sSQL &= " FROM "
            sSQL &= "   [CompanyChild] "

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                'ID search
                sSQL &= " WHERE [CompanyChild].[ID] = " & lID
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " [CompanyCode] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    ' A description search matches nothing and ends in the no-data path.
                    Case AdvancedTextBox.eSearchField.Description
                        'Should never occur!!!
                        sSQL &= " ID = -1 "
                End Select
            End If

            dsDataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsDataSet)
                Case -1
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case 1
                    Return False
                Case 0
                    ' More than one match counts as failure, and the ByRef outputs are left as
                    ' passed in.
                    If dsDataSet.Tables(0).Rows.Count > 1 Then Return False 'Must be only 1 record

                    'Code and Description field check
                    sCode = dsDataSet.Tables(0).Rows(0)("CompanyCode").ToString
                    sDescription = dsDataSet.Tables(0).Rows(0)("DatabaseName").ToString
                    lID = CLng(dsDataSet.Tables(0).Rows(0)("ID"))

                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        'Failed to get records
        Return False


    End Function

#Region "Send Email"

    ''' <summary>
    ''' Sends the stetup email to the chlid company
    ''' </summary>
    ''' <param name="typChild">The child company to send the email to</param>
    ''' <param name="sSubject">The subject line to use</param>
    ''' <param name="sMessage">The message to send</param>
    ''' <param name="typConnection">The connection object</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SendChildMail(ByVal typChild As cls_CompanyChild,
                                         ByVal sSubject As String,
                                         ByVal sMessage As String,
                                         ByVal typConnection As clsConnectionVars) As Boolean

        ' Val turns a non-numeric parameter value into 0, and that 0 is then passed as the
        ' EMAIL_SETUP type.
        Try
            'get multi-company email config details
            Dim lEmailType As Long = CLng(Val(typConnection.prmParameters.GetParamID("EMAILING_TYPE", ManageParameters.SearchParam_Types.NumField1, 4, ManageParameters.SearchParam_SortByTypes.SortOrder)))

            'Now get the email parameters from EMAIL_SEUTP   
            Dim typEmailParams As ManageParameters.cls_Param = typConnection.prmParameters.GetParamClass("EMAIL_SETUP", ManageParameters.SearchParam_SortByTypes.Code, lEmailType)

            ' ID 0 means no EMAIL_SETUP entry exists for that type, so nothing is sent.
            If typEmailParams.ID = 0 Then
                typConnection.chlHandler.MLMsg_Handler("MultiCompanyEmailMissingDetails", MsgBoxStyle.Exclamation)
                Return False
            End If

            'set up mail object
            Dim clsMail As New CentralHandlerLibrary.clsMail(typEmailParams.TextField1)

            'set up the send params
            'parameters in EMAIL_SETUP list  - Account(Description),Email(email), Pop3(TextField1)
            If clsMail.SendMail(sSubject, sMessage, typEmailParams.Description, typChild.EmailAddress, "", "", True, Nothing) = False Then
                'problem send mail - let the user know
                typConnection.chlHandler.MLMsg_Handler("MultiCompanyEmailError", MsgBoxStyle.Exclamation, clsMail.ErrorException.Message)
            End If

            ' A failed send only shows a message and still returns True. False means the setup was
            ' missing or an exception occurred.
            Return True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

#End Region

End Class
