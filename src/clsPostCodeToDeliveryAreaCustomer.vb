''' <summary>
''' Maps rows of the PostCodeToDeliveryAreaCustomer table to and from
''' cls_PostCodeToDeliveryAreaCustomer objects; each row links a customer and a pickup/delivery area
''' to a postcode-to-area record. Reads build a joined SELECT in
''' GetSQL_PostCodeToDeliveryAreaCustomer, fetch a DataSet or DataView through
''' typConnection.dbcConnector, and copy rows into objects with Populate. Writes build INSERT,
''' UPDATE or DELETE text and run it through the connector's BeginTransaction, ExecTransaction,
''' CommitTransaction and RollbackTransaction calls. UpdatePostCodeToDeliveryAreaCustomer_FromLst
''' saves a parent's whole child list in one transaction. Every method catches exceptions, reports
''' them through typConnection.chlHandler.Err_Handler and returns a fallback value rather than
''' rethrowing.
''' </summary>
Public Class clsPostCodeToDeliveryAreaCustomer

    ''' <summary>
    ''' argument Function information: Function expects dataset
    '''(mandatory) And connection variables type;
    '''[(optional)irow] or sear(used no row dentifier passed)
    '''[(optional)smatch] or de(used identifier Is where clause empty)
    ''' 	Populate() populates the Business
    '''		Object Class Of PostCodeToDeliveryAreaCustomer
    ''' </summary>
    Public Shared Function Populate_PostCodeToDeliveryAreaCustomer(ByVal dtsDataset As DataSet, _
                                                         ByVal typConnection As clsConnectionVars, _
                                                         Optional ByVal iRow As Integer = 0) As cls_PostCodeToDeliveryAreaCustomer
        ' The object is created before the Try, so a blank instance (ID 0, empty strings) is
        ' returned when the dataset is empty, the row index is out of range or a column is
        ' missing.
        Dim typPostCodeToDeliveryAreaCustomer As New cls_PostCodeToDeliveryAreaCustomer
        Try

            ' DatasetIsEmpty gives a three-way result. Only False (the dataset has data) copies a
            ' row. True falls through and returns the blank object. Error reports the exception
            ' the connector holds.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    ' iRow picks a row of the first table. An index past the last row throws and
                    ' is caught below, and the caller still gets the blank object.
                    With dtsDataset.Tables(0).Rows(iRow)

                        ' Each column is copied only when it is not DBNull, so a NULL leaves the
                        ' field at its default. For example, a NULL CustomerID stays 0, and the
                        ' list loader then drops the row. Every named column must exist in the
                        ' result; otherwise the lookup throws and the remaining fields stay unset.
                        If Not (IsDBNull(.Item("ID"))) Then typPostCodeToDeliveryAreaCustomer.ID = .Item("ID")
                        If Not (IsDBNull(.Item("PostCodeToDeliveryAreaID"))) Then typPostCodeToDeliveryAreaCustomer.PostCodeToDeliveryAreaID = .Item("PostCodeToDeliveryAreaID")
                        If Not (IsDBNull(.Item("CustomerID"))) Then typPostCodeToDeliveryAreaCustomer.CustomerID = .Item("CustomerID")
                        If Not (IsDBNull(.Item("PickupDeliveryAreaID"))) Then typPostCodeToDeliveryAreaCustomer.PickupDeliveryAreaID = .Item("PickupDeliveryAreaID")
                        If Not (IsDBNull(.Item("DateCreated"))) Then typPostCodeToDeliveryAreaCustomer.DateCreated = .Item("DateCreated")
                        If Not (IsDBNull(.Item("CreatedByID"))) Then typPostCodeToDeliveryAreaCustomer.CreatedByID = .Item("CreatedByID")
                        If Not (IsDBNull(.Item("DateUpdated"))) Then typPostCodeToDeliveryAreaCustomer.DateUpdated = .Item("DateUpdated")
                        If Not (IsDBNull(.Item("UpdatedByID"))) Then typPostCodeToDeliveryAreaCustomer.UpdatedByID = .Item("UpdatedByID")
                        ' These four display values come from the joined Debtor and
                        ' PickupDeliveryArea aliases. Because the joins are LEFT JOINs, a missing
                        ' debtor or area gives NULL and leaves the string empty.
                        If Not (IsDBNull(.Item("CustomerCode"))) Then typPostCodeToDeliveryAreaCustomer._CustomerCode = .Item("CustomerCode")
                        If Not (IsDBNull(.Item("CustomerName"))) Then typPostCodeToDeliveryAreaCustomer._CustomerName = .Item("CustomerName")
                        If Not (IsDBNull(.Item("AreaCode"))) Then typPostCodeToDeliveryAreaCustomer._AreaCode = .Item("AreaCode")
                        If Not (IsDBNull(.Item("AreaDescription"))) Then typPostCodeToDeliveryAreaCustomer._AreaDescription = .Item("AreaDescription")
                    End With

                ' On a connector error the blank object is still returned after the report.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch exErr As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try

        Return typPostCodeToDeliveryAreaCustomer

    End Function

    ''' <summary>
    '''    Populate_PostCodeToDeliveryAreaCustomer_lst() populates the Business
    '''		List Object  of PostCodeToDeliveryAreaCustomer by its Identifier, Code or Name
    ''' </summary>
    Public Shared Function Populate_PostCodeToDeliveryAreaCustomer_lst(ByVal dtsDataset As DataSet, _
                                                          ByVal typConnection As clsConnectionVars, _
                                                          ByVal lPostCodeToDeliveryAreaID As Long) As List(Of cls_PostCodeToDeliveryAreaCustomer)
        ' The returned list starts empty and is replaced only after the loop finishes. An
        ' exception on any row therefore discards the rows already collected and yields an empty
        ' list.
        Dim lstPostCodeToDeliveryAreaCustomers As New List(Of cls_PostCodeToDeliveryAreaCustomer)

        Try
            Dim lstPopulatedPostCodeToDeliveryAreaCustomer As New List(Of cls_PostCodeToDeliveryAreaCustomer)
            Dim iRowCounter As Integer

            ' With no dataset nothing is read. Tables(0) on a DataSet with no tables throws rather
            ' than returning Nothing, and the Catch turns that into an empty list.
            If IsNothing(dtsDataset) Then Exit Try
            If IsNothing(dtsDataset.Tables(0)) Then Exit Try

            Dim typPostCodeToDeliveryAreaCustomer As cls_PostCodeToDeliveryAreaCustomer
            For iRowCounter = 0 To dtsDataset.Tables(0).Rows.Count - 1
                ' Populate re-checks the whole dataset for emptiness on every call before it reads
                ' row iRowCounter.
                typPostCodeToDeliveryAreaCustomer = Populate_PostCodeToDeliveryAreaCustomer(dtsDataset, typConnection, iRowCounter)
                ' Only rows where both CustomerID and PickupDeliveryAreaID are above zero are
                ' kept. Rows whose join or data left either at 0 are dropped.
                With typPostCodeToDeliveryAreaCustomer
                    ''not good by CR is accepted by codecollection by pasing 0 and not empty
                    If .CustomerID > 0 AndAlso .PickupDeliveryAreaID > 0 Then
                        ' A parent ID above zero overwrites each kept row's own link. For example,
                        ' lPostCodeToDeliveryAreaID 9 makes every kept row point to 9, while 0
                        ' keeps the stored value.
                        If lPostCodeToDeliveryAreaID > 0 Then .PostCodeToDeliveryAreaID = lPostCodeToDeliveryAreaID
                        lstPopulatedPostCodeToDeliveryAreaCustomer.Add(typPostCodeToDeliveryAreaCustomer)
                    End If
                End With

            Next

            lstPostCodeToDeliveryAreaCustomers = lstPopulatedPostCodeToDeliveryAreaCustomer
        Catch exErr As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try

        Return lstPostCodeToDeliveryAreaCustomers

    End Function

    '''<summary>
    ''' Update() updates reacord of PostCodeToDeliveryAreaCustomer in SQL Server Database
    '''Using HandlerClass.(System.InvalidCastExc System.InvalidOperatioors are handled by the hand
    '''</summary>
    Public Shared Function UpdatePostCodeToDeliveryAreaCustomer(ByVal typPostCodeToDeliveryAreaCustomer As cls_PostCodeToDeliveryAreaCustomer, ByVal typConnection As clsConnectionVars) As Boolean
        ' Starts False, so an exception before the statement runs returns False.
        Dim bReturnValue As Boolean = False
        Try
            Dim strSQLStatement As String = ""

            ' Opens a transaction of its own. Unlike the _FromLst method, it takes no flag for
            ' joining a caller's transaction.
            typConnection.dbcConnector.BeginTransaction()
            ' Add the Structure into the SQL String
            strSQLStatement = GetSQL_Update_PostCodeToDeliveryAreaCustomer(typPostCodeToDeliveryAreaCustomer, typConnection)
            ' log it and check it
            bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQLStatement)

            ' Commits only after a successful execute. A failed commit also leaves bReturnValue
            ' False, so the rollback and error report below run for either failure.
            If bReturnValue = True Then bReturnValue = typConnection.dbcConnector.CommitTransaction()

            If bReturnValue = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch exErr As Exception
            ' Rolls back the transaction opened above before reporting, and the method returns
            ' whatever bReturnValue held when the exception occurred.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue
    End Function
    ''' <summary>
    ''' Saves the parent's lstPostCodeToDeliveryAreaCustomer in three steps: it inserts new entries,
    ''' updates existing ones, then deletes stored rows in scope that are not in the list. The scope
    ''' is the parent, or customer lByCustomerID when that is nonzero. With bWithinTransaction True
    ''' the method joins the caller's transaction and leaves commit or rollback to the caller;
    ''' otherwise it opens and ends its own.
    ''' </summary>
    Public Shared Function UpdatePostCodeToDeliveryAreaCustomer_FromLst(ByVal typPostCodeToDeliveryArea As cls_PostCodeToDeliveryArea, _
                                                            ByVal typConnection As clsConnectionVars, _
                                                            ByVal lByCustomerID As Long, _
                                                            Optional ByVal bWithinTransaction As Boolean = False) As Boolean

        Try

            ' initialise
            Dim strSQLStatement As String = ""
            ' Starts True because no BeginTransaction is called inside a caller's transaction, and
            ' the check below must still pass.
            Dim bReturnValue As Boolean = True
            Dim typPostCodeToDeliveryAreaCustomer As cls_PostCodeToDeliveryAreaCustomer
            ' Collects, comma-separated, the IDs touched by the save. The seed "0" keeps the NOT
            ' IN list from being empty; after saving IDs 12 and 15 it reads "0, 12, 15".
            Dim ListPostCodeToDeliveryAreaCustomer As String = "0"


            ''if it is nor within transaction begin the transaction
            If Not (bWithinTransaction) Then bReturnValue = typConnection.dbcConnector.BeginTransaction()

            ''if the transaction could not be started, stop here
            If bReturnValue = False Then Return False

            ' A missing list (Nothing) stops before the delete step, so stored rows stay as they
            ' are. An empty list instead runs the delete with "0" alone and removes every row in
            ' scope.
            If typPostCodeToDeliveryArea.lstPostCodeToDeliveryAreaCustomer Is Nothing Then
                If Not (bWithinTransaction) Then bReturnValue = typConnection.dbcConnector.CommitTransaction()
                If Not (bWithinTransaction) AndAlso bReturnValue = False Then typConnection.dbcConnector.RollbackTransaction()
                Return bReturnValue
            End If

            'Do while there are PostCodeToDeliveryAreaCustomer exist OR until an error occurs

            For Each typPostCodeToDeliveryAreaCustomer In typPostCodeToDeliveryArea.lstPostCodeToDeliveryAreaCustomer
                ' Entries with no customer or no area are skipped entirely. Their IDs never reach
                ' the keep list, so any stored row with such an ID is deleted below.
                If typPostCodeToDeliveryAreaCustomer.CustomerID <> 0 AndAlso typPostCodeToDeliveryAreaCustomer.PickupDeliveryAreaID <> 0 Then


                    ' A saved parent (ID above 0) stamps its ID on each child. This covers
                    ' children that were added before the parent had an ID.
                    If typPostCodeToDeliveryArea.ID > 0 Then typPostCodeToDeliveryAreaCustomer.PostCodeToDeliveryAreaID = typPostCodeToDeliveryArea.ID


                    ' Children that still have no parent ID are neither saved nor added to the
                    ' keep list.
                    If typPostCodeToDeliveryAreaCustomer.PostCodeToDeliveryAreaID <> 0 Then 'just to filter out the client rows
                        ' ID 0 marks a new child, which gets an INSERT; any other ID gets an
                        ' UPDATE. That UPDATE changes nothing when the stored link values already
                        ' match.
                        If typPostCodeToDeliveryAreaCustomer.ID = 0 Then
                            strSQLStatement = GetSQL_Insert_PostCodeToDeliveryAreaCustomer(typPostCodeToDeliveryAreaCustomer, typConnection)
                        Else
                            strSQLStatement = GetSQL_Update_PostCodeToDeliveryAreaCustomer(typPostCodeToDeliveryAreaCustomer, typConnection)
                        End If

                        bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQLStatement)
                        ' After an insert, the new key is read back with Identity() and written to
                        ' the child object. The caller's list then holds database IDs, and a
                        ' second save updates these rows instead of inserting them again.
                        If typPostCodeToDeliveryAreaCustomer.ID = 0 Then typPostCodeToDeliveryAreaCustomer.ID = typConnection.dbcConnector.Identity()
                        ListPostCodeToDeliveryAreaCustomer &= ", " & typPostCodeToDeliveryAreaCustomer.ID

                        ' The first failed statement stops the loop. bReturnValue is then False,
                        ' which skips the delete and, for a method-owned transaction, triggers the
                        ' rollback.
                        If bReturnValue = False Then Exit For
                    End If
                End If

            Next

            '' delete the ones not in our list
            ' get rid of any we did not touch (this is what has been deleted)
            strSQLStatement = " DELETE from [PostCodeToDeliveryAreaCustomer] WHERE "

            ' With lByCustomerID 0 the delete covers the parent's rows; otherwise it covers every
            ' row of that customer across all parents. For example, parent 7 with kept IDs 12 and
            ' 15 gives a WHERE of PostCodeToDeliveryAreaID = 7 AND ID NOT IN (0, 12, 15).
            If lByCustomerID = 0 Then
                strSQLStatement &= " PostCodeToDeliveryAreaID = " & typPostCodeToDeliveryArea.ID
            Else
                strSQLStatement &= " CustomerID = " & lByCustomerID
            End If
            strSQLStatement &= " AND ID NOT IN (" & ListPostCodeToDeliveryAreaCustomer & ")"

            ' The delete runs only when every save in the loop succeeded.
            If bReturnValue Then bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQLStatement)

            ''  if the transaction was not past in 
            If Not (bWithinTransaction) Then
                ' Only a transaction this method opened is committed or rolled back here. Inside a
                ' caller's transaction the result is just returned, and the caller acts on it.
                If bReturnValue Then bReturnValue = typConnection.dbcConnector.CommitTransaction() ' if transaction failed dont try commit
                If bReturnValue = False Then typConnection.dbcConnector.RollbackTransaction()
            End If

            Return bReturnValue
        Catch exErr As Exception
            ' Rolls back only its own transaction and returns False. A caller's transaction stays
            ' open for the caller to roll back.
            If Not (bWithinTransaction) Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    '''<summary>
    ''' Insert() creates new reacord of PostCodeToDeliveryAreaCustomer in SQL Server Database
    ''' Calls the function that generates INSERT String.
    '''   Customized Codes with business rules can be added -- ADDITIONS to be marked
    '''</summary>
    Public Shared Function InsertPostCodeToDeliveryAreaCustomer(ByVal typPostCodeToDeliveryAreaCustomer As cls_PostCodeToDeliveryAreaCustomer, ByVal typConnection As clsConnectionVars) As Boolean
        ' Starts False, so an exception before execution returns False.
        Dim bReturnValue As Boolean = False
        Try
            Dim strSQLStatement As String = ""

            typConnection.dbcConnector.BeginTransaction()
            ' Add the Structure into the SQL String
            strSQLStatement = GetSQL_Insert_PostCodeToDeliveryAreaCustomer(typPostCodeToDeliveryAreaCustomer, typConnection)
            ' log it and check it
            bReturnValue = typConnection.dbcConnector.ExecTransaction(strSQLStatement)

            ' Same sequence as the update method: execute, then commit on success, then roll back
            ' and report if either step failed.
            If bReturnValue = True Then bReturnValue = typConnection.dbcConnector.CommitTransaction()
            If bReturnValue = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the connector's stored error after reporting it; the update method does
                ' not do this.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch exErr As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue
    End Function


    '''<summary>
    ''' GetSQL_Insert_PostCodeToDeliveryAreaCustomer() Returns as string the INSERT SQL for the PostCodeToDeliveryAreaCustomer
    ''' record
    '''	Logs the errors it encouters using the Function <see cref="clsERRHandler.Err_Handler()">Err_Handler</see> ,
    '''  RETURNS THE SQL STRING ,else empty string on error
    '''<remarks>
    '''		MUST have structure instance populated
    '''</remarks>
    ''' </summary>
    Public Shared Function GetSQL_Insert_PostCodeToDeliveryAreaCustomer(ByVal typPostCodeToDeliveryAreaCustomer As cls_PostCodeToDeliveryAreaCustomer, _
            ByVal typConnection As clsConnectionVars) As String
        Dim strReturnVal As String = ""


        Try
            With typPostCodeToDeliveryAreaCustomer
                ' For area 7, customer 42, pickup area 3 and user 5, this builds INSERT INTO
                ' [PostCodeToDeliveryAreaCustomer] ( [PostCodeToDeliveryAreaID], [CustomerID],
                ' [PickupDeliveryAreaID], [CreatedByID], [UpdatedByID] ) VALUES ( 7, 42, 3, 5, 5
                ' ). ID, DateCreated and DateUpdated are not in the column list.
                strReturnVal = " INSERT INTO [PostCodeToDeliveryAreaCustomer] "
                strReturnVal = strReturnVal & " ( "
                strReturnVal = strReturnVal & "  [PostCodeToDeliveryAreaID] "
                strReturnVal = strReturnVal & ", [CustomerID] "
                strReturnVal = strReturnVal & ", [PickupDeliveryAreaID] "
                strReturnVal = strReturnVal & ", [CreatedByID] "
                strReturnVal = strReturnVal & ", [UpdatedByID] "
                strReturnVal = strReturnVal & " ) "
                strReturnVal = strReturnVal & " VALUES "
                strReturnVal = strReturnVal & " ( "
                strReturnVal = strReturnVal & "  " & .PostCodeToDeliveryAreaID
                strReturnVal = strReturnVal & ", " & .CustomerID
                strReturnVal = strReturnVal & ", " & .PickupDeliveryAreaID
                ' Both the creator and the updater come from the current handler's UserID, not
                ' from the object's CreatedByID and UpdatedByID fields.
                strReturnVal = strReturnVal & ", " & typConnection.chlHandler.UserID
                strReturnVal = strReturnVal & ", " & typConnection.chlHandler.UserID
                strReturnVal = strReturnVal & " ) "
            End With

        Catch exErr As Exception
            ' On exception the result is an EXEC LogCriticalError statement naming this method
            ' instead of an INSERT. A caller that executes it runs that procedure.
            strReturnVal = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try
        Return strReturnVal
    End Function

    '''<summary>
    ''' GetSQL_Update_PostCodeToDeliveryAreaCustomer() Returns as string the Update SQL for the PostCodeToDeliveryAreaCustomer
    ''' record
    '''	logs the errors it encouters using the Function <see cref="clsERRHandler.Err_Handler()">Err_Handler</see> ,
    '''  RETURNS empty string on error
    '''<remarks>
    '''		MUST have structure instance populated
    '''</remarks>
    ''' </summary>
    Public Shared Function GetSQL_Update_PostCodeToDeliveryAreaCustomer(ByVal typPostCodeToDeliveryAreaCustomer As cls_PostCodeToDeliveryAreaCustomer, _
                    ByVal typConnection As clsConnectionVars) As String

        Dim strReturnVal As String = ""

        Try

            With typPostCodeToDeliveryAreaCustomer
                ' Sets the three link columns and stamps DateUpdated with the server's GetDate()
                ' and UpdatedByID with the current user. The row is matched on ID.
                strReturnVal = " UPDATE [PostCodeToDeliveryAreaCustomer] "
                strReturnVal = strReturnVal & " SET "

                strReturnVal = strReturnVal & "  [PostCodeToDeliveryAreaID] = " & .PostCodeToDeliveryAreaID
                strReturnVal = strReturnVal & ", [CustomerID] = " & .CustomerID
                strReturnVal = strReturnVal & ", [PickupDeliveryAreaID] = " & .PickupDeliveryAreaID
                strReturnVal = strReturnVal & ", [DateUpdated] = GetDate() "
                strReturnVal = strReturnVal & ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                ' The extra condition after the ID match means the row changes only when a link
                ' value differs. For example, row 12 already holding 7, 42 and 3 is left alone, so
                ' its DateUpdated and UpdatedByID keep their old values.
                strReturnVal = strReturnVal & " WHERE "
                strReturnVal = strReturnVal & " [ID] "
                strReturnVal = strReturnVal & " = "
                strReturnVal = strReturnVal & .ID
                'ADDED within statement so that to see if user really is changing vals
                strReturnVal = strReturnVal & " AND (PostCodeToDeliveryAreaID <> " & .PostCodeToDeliveryAreaID
                strReturnVal = strReturnVal & " OR CustomerID <> " & .CustomerID
                strReturnVal = strReturnVal & " OR PickupDeliveryAreaID <> " & .PickupDeliveryAreaID & ")"
            End With
        Catch exErr As Exception
            ' As in the insert builder, an exception yields an EXEC LogCriticalError statement
            ' rather than an UPDATE.
            strReturnVal = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try

        Return strReturnVal
    End Function
    '''<summary>
    ''' Delete() deletes reacord of PostCodeToDeliveryAreaCustomer from SQL Server Database
    '''	returns empty string , if any error
    '''<remarks>
    '''	returns empty string , if any error
    '''</remarks>
    ''' </summary>
    Public Shared Function GetSQL_Delete_PostCodeToDeliveryAreaCustomer(ByVal typPostCodeToDeliveryAreaCustomer As cls_PostCodeToDeliveryAreaCustomer, _
                         ByVal typConnection As clsConnectionVars) As String

        Dim strReturnVal As String = ""

        Try

            ' Targets a single row by ID only. The SQL is returned to the caller, not executed
            ' here.
            strReturnVal = " DELETE [PostCodeToDeliveryAreaCustomer] "
            strReturnVal = strReturnVal & " WHERE "
            strReturnVal = strReturnVal & " [ID] = " & typPostCodeToDeliveryAreaCustomer.ID
        Catch exErr As Exception
            ' An exception yields the EXEC LogCriticalError statement in place of the DELETE.
            strReturnVal = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try

        Return strReturnVal
    End Function

    ''' <summary>
    ''' Builds the SELECT with the table aliased PCC. sCondition is appended verbatim, so it needs
    ''' its own leading space and keyword and must use the aliases, for example " WHERE PCC.[ID] =
    ''' 12".
    ''' </summary>
    Public Shared Function GetSQL_PostCodeToDeliveryAreaCustomer(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sRet As String = ""

        Try

            sRet = " SELECT "
            sRet &= "  PCC.[ID] "
            sRet &= ", PCC.[PostCodeToDeliveryAreaID] "
            sRet &= ", PCC.[CustomerID] "
            sRet &= ", PCC.[PickupDeliveryAreaID] "
            sRet &= ", PCC.[DateCreated] "
            sRet &= ", PCC.[CreatedByID] "
            sRet &= ", PCC.[DateUpdated] "
            sRet &= ", PCC.[UpdatedByID] "
            ' The customer's code and name come from Debtor, and the customer's own area comes
            ' from PickupDeliveryArea.
            sRet &= ", CUS.DebtorNo as CustomerCode "
            sRet &= ", CUS.DebtorName as CustomerName "
            sRet &= ", AREA.Code as AreaCode "
            sRet &= ", AREA.Description as AreaDescription "
            ' The parent's active flag, suburb and postcode and its default area (DFTAREA) are not
            ' read by Populate. They reach callers only through the DataView or DataSet.
            sRet &= ", PDA.Active "
            sRet &= ", PDA.Suburb "
            sRet &= ", PDA.PostCode "
            sRet &= ", DFTAREA.Code as DefaultAreaCode "
            sRet &= ", DFTAREA.Description as DefaultAreaDescription "
            sRet &= " FROM [PostCodeToDeliveryAreaCustomer] as PCC "

            ' The LEFT JOINs keep link rows whose debtor, area or parent is missing, with NULLs in
            ' those columns.
            sRet &= " LEFT JOIN Debtor CUS on CUS.ID = PCC.CustomerID "
            sRet &= " LEFT JOIN PickupDeliveryArea AREA ON AREA.ID = PCC.PickupDeliveryAreaID "
            sRet &= " LEFT JOIN PostCodeToDeliveryArea PDA ON PDA.ID = PCC.PostCodeToDeliveryAreaID "
            sRet &= " LEFT JOIN PickupDeliveryArea DFTAREA ON DFTAREA.ID = PDA.PickupDeliveryAreaID "

            sRet &= sCondition


        Catch exErr As Exception
            ' An exception returns the EXEC LogCriticalError statement instead of the SELECT.
            sRet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try

        Return sRet
    End Function

    ''' <summary>
    ''' Wraps the key in a WHERE on PCC.[ID] and delegates to the String overload. An unknown ID
    ''' returns a blank object with ID 0.
    ''' </summary>
    Public Shared Function GetPostCodeToDeliveryAreaCustomer(ByVal lPostCodeToDeliveryAreaCustomerID As Long, ByVal typConnection As clsConnectionVars) As cls_PostCodeToDeliveryAreaCustomer
        Dim typPostCodeToDeliveryAreaCustomer As New cls_PostCodeToDeliveryAreaCustomer
        Try
            ' The String argument makes this call resolve to the other overload, not back to this
            ' one.
            typPostCodeToDeliveryAreaCustomer = GetPostCodeToDeliveryAreaCustomer(" WHERE PCC.[ID] = " & lPostCodeToDeliveryAreaCustomerID, typConnection)
        Catch exErr As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try
        Return typPostCodeToDeliveryAreaCustomer

    End Function

    ''' <summary>
    ''' Runs the joined SELECT with sSearchClause and maps only the first row; further matching rows
    ''' are ignored.
    ''' </summary>
    Public Shared Function GetPostCodeToDeliveryAreaCustomer(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PostCodeToDeliveryAreaCustomer
        ' Created up front, so an empty result or an exception yields a blank object.
        Dim typPostCodeToDeliveryAreaCustomer As New cls_PostCodeToDeliveryAreaCustomer
        Try

            Dim dtsDataSet As DataSet

            ' initialise
            Dim strSQLStatement As String = ""


            ' Create the SQL String
            strSQLStatement = GetSQL_PostCodeToDeliveryAreaCustomer(typConnection, sSearchClause)


            ' Call Dataset and pass the sql string
            dtsDataSet = typConnection.dbcConnector.GetDataSet(strSQLStatement)

            ' Populate the structure but only if you have a row
            ' (populate generates an error if no rows exist)
            ' 1 Populate the structure with the first row specified by optional 
            ' parameter number 3
            typPostCodeToDeliveryAreaCustomer = Populate_PostCodeToDeliveryAreaCustomer(dtsDataSet, typConnection)
        Catch exErr As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try

        Return typPostCodeToDeliveryAreaCustomer

    End Function

    ''' <summary>
    ''' DBGet() Returns populated Dataview from the Table:PostCodeToDeliveryAreaCustomer 
    ''' With Condition as given
    ''' </summary>
    Public Shared Function GetPostCodeToDeliveryAreaCustomer_Dataview(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As DataView

        ' Created up front, so a new empty DataView is returned when building or running the query
        ' throws.
        Dim dtvDataView As New DataView


        Try

            ' initialise
            Dim strSQLStatement As String = ""

            ' Create the SQL String
            strSQLStatement = GetSQL_PostCodeToDeliveryAreaCustomer(typConnection, sSearchClause)


            ' Call Dataset and pass the sql string
            dtvDataView = typConnection.dbcConnector.GetDataView(strSQLStatement)

        Catch exErr As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exErr, MsgBoxStyle.Critical)
        End Try
        Return dtvDataView
    End Function

End Class
