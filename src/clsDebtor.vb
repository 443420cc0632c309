' Provides the data access for debtor records: reading them, checking whether a debtor number
' exists, inserting or updating them, and a few single-value lookups. Reads go through
' GetSQL_Debtor, which builds a language-aware SELECT. Populate_Debtor maps each column of that
' SELECT onto a cls_Debtor, and GetDebtor then loads the addresses, telephones and emails onto it.
' Writes assemble long SQL batches and run them through the connector held in clsConnectionVars.
' The order of steps matters: addresses are saved first so their IDs can go into the debtor row,
' and child rows are written after the debtor ID is known. Errors are reported through the
' connection's handler instead of being rethrown, so callers receive defaults such as an empty
' object, an empty string, False or Nothing.
Option Explicit On

Imports System.Drawing
Imports DBConnector
Imports CentralHandlerLibrary
Imports AdvancedTextBox
Imports ICS_Enums


''' <summary>
''' Apart from GetDetails, which implements iGetDetails for lookup controls, every member is Shared
''' and takes the connection object as a parameter, so the class keeps no state of its own. Every
''' shared method catches its own exceptions, passes them to typConnection.chlHandler.Err_Handler
''' and then returns its default, so a failure reaches the caller only as an empty or False result.
''' </summary>
Public Class clsDebtor
   Implements iGetDetails

   ''' <summary>
   ''' Turns a numeric ID into a WHERE clause and delegates to the string overload. For example,
   ''' lDebtorID 42 becomes " WHERE [ID] = 42". When no debtor has that ID, the caller gets a new
   ''' cls_Debtor with default values rather than Nothing.
   ''' </summary>
   Public Shared Function GetDebtor(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bLoadDebtorOnly As Boolean = False, Optional ByVal bGetLogo As Boolean = False) As cls_Debtor
       Dim typDebtor As New cls_Debtor

       Try
           typDebtor = GetDebtor(" WHERE [ID] = " & lDebtorID, typConnection, bLoadDebtorOnly, bGetLogo)

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return typDebtor
   End Function

   ''' <summary>
   ''' The search clause is appended after the subquery alias in GetSQL_Debtor, so it must start
   ''' with WHERE (or be empty) and can use the subquery's column names, such as [DebtorNo], which
   ''' already hold the current-language values. bGetLogo is passed both to the SQL builder and to
   ''' Populate_Debtor, because the Logo column exists in the result only when the builder was told
   ''' to select it.
   ''' </summary>
   Public Shared Function GetDebtor(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bLoadDebtorOnly As Boolean = False, Optional ByVal bGetLogo As Boolean = False) As cls_Debtor
       Dim typDebtor As New cls_Debtor
       Dim sSQL As String = ""
       Dim typDebtorData As DataSet

       Try
           sSQL = GetSQL_Debtor(sSearchClause, typConnection, bGetLogo)
           typDebtorData = typConnection.dbcConnector.GetDataSet(sSQL)

           Select Case typConnection.dbcConnector.DatasetIsEmpty(typDebtorData)
           Case TrueFalseErrorType.Error
               Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
           Case TrueFalseErrorType.False
               ' The skipped argument is lRow, which defaults to 0. If the clause matches several
               ' debtors, only the first returned row is loaded and the rest are ignored.
               typDebtor = Populate_Debtor(typDebtorData, typConnection, , bGetLogo)

               ' bLoadDebtorOnly skips four further round trips to the database. The flag lookups
               ' near the end of the class pass True because they read only columns of the Debtor
               ' row itself.
               If bLoadDebtorOnly = False Then
                   ' Each address is loaded using the ID just read from the row and is handed to
                   ' GetAddress through the debtor's own address property. Telephones and emails
                   ' are then fetched by the reference type DEBTOR plus the debtor ID.
                   Call clsAddress.GetAddress(typConnection, typDebtor.PostalAddressID, typDebtor.PostalAddress)
                   Call clsAddress.GetAddress(typConnection, typDebtor.OperationalAddressID, typDebtor.OperationalAddress)
                   typDebtor.TelephoneNumbers = clsTelephone.Populate_Telephone(typConnection, ReferenceType.DEBTOR, typDebtor.ID)
                   typDebtor.EmailAddresses = clsEmail.Populate_Email(typConnection, ReferenceType.DEBTOR, typDebtor.ID)
               End If
           End Select

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return typDebtor
   End Function

   ''' <summary>
   ''' Reads the ABN straight from the base Debtor table, not through the language join. The empty
   ''' string is returned when no row matches, when the query reports an error, or when an exception
   ''' is caught.
   ''' </summary>
   Public Shared Function GetDebtorABN(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As String
       Dim sABN As String = ""
       Dim sSQL As String = ""
       Dim typABNData As DataSet

       Try
           sSQL = " SELECT ABN FROM Debtor WHERE ID = " & lDebtorID
           typABNData = typConnection.dbcConnector.GetDataSet(sSQL)

           Select Case typConnection.dbcConnector.DatasetIsEmpty(typABNData)
           Case TrueFalseErrorType.Error
               Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
           Case TrueFalseErrorType.False
               sABN = typABNData.Tables(0).Rows(0).Item("ABN")
           End Select
       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return sABN
   End Function

   ''' <summary>
   ''' Answers whether a debtor number is already in use. lExceptID lets an edit screen leave out
   ''' the debtor being edited. For example, checking "D100" while editing debtor 7 passes 7, so
   ''' debtor 7's own row does not count as a duplicate. With the default 0, the condition becomes
   ''' "[ID] &lt;&gt; 0".
   ''' </summary>
   Public Shared Function IsExist_Debtor(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
       Dim bExist As Boolean = False
       Dim sSQL As String = ""
       Dim dstDataset As DataSet

       Try
           ' The check runs through GetSQL_Debtor, so [DebtorNo] here is the value produced by the
           ' multilingual field expression for the current language, not necessarily the raw
           ' Debtor column. Only the code goes through Str2SQL. The exclusion ID is a Long and is
           ' concatenated directly.
           sSQL = GetSQL_Debtor(" WHERE [DebtorNo] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection, False)
           dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

           ' A row found (False from DatasetIsEmpty) means the number is taken. A database error
           ' is reported and treated as "not taken", so a caller cannot tell an error from a free
           ' number by the return value alone.
           Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
           Case TrueFalseErrorType.Error
               Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
               Return False
           Case TrueFalseErrorType.False
               Return True
           Case TrueFalseErrorType.True
               Return False
           End Select

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       ' Reached only after a caught exception, because every Select branch returns. bExist is
       ' still at its initial False here.
       Return bExist
   End Function

   ''' <summary>
   ''' Creates a debtor together with its addresses, emails, telephones, comms details, GL accounts
   ''' and optional sender/receiver, as several batches on one connector transaction. With
   ''' bWithinTxn True, the caller owns the transaction: this method neither begins, commits nor
   ''' rolls back on the normal path, and it only returns the outcome. On success, typDebtor is
   ''' updated in place with the new address IDs, the new ID and, when auto-numbered, the generated
   ''' DebtorNo.
   ''' </summary>
   Public Shared Function InsertDebtor(ByVal typDebtor As cls_Debtor, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
       Dim bSuccess As Boolean
       Dim sSQL As String = ""
       Dim sBinaryCode As String = "?"
       Dim hshBinaryData As New Hashtable ' This is a hashtable to keep the binary image.  The image is passed to database using the hashtable


       Try

           ' The same flag decides at the end whether this method commits or rolls back. Begin and
           ' commit therefore always pair up within a single call.
           If bWithinTxn = False Then
               Call typConnection.dbcConnector.BeginTransaction()
           End If

           ' Addresses are saved before the debtor row because the INSERT writes their IDs. Any ID
           ' greater than -1 counts as success, so 0 is accepted and -1 stops the rest of the
           ' steps.
           typDebtor.PostalAddressID = clsAddress.SaveAddress(typDebtor.PostalAddress, typConnection)
           If typDebtor.PostalAddressID > -1 Then bSuccess = True

           If bSuccess Then
               typDebtor.OperationalAddressID = clsAddress.SaveAddress(typDebtor.OperationalAddress, typConnection)
               bSuccess = (typDebtor.OperationalAddressID > -1)
           End If

           If bSuccess Then

               If typDebtor._AutoNumber = True Then 'for auto numbering 
                   sSQL &= " DECLARE @DebtorNo AS nvarchar(20) "
                   sSQL &= " SET @DebtorNo = (" & clsCommonFunctions.GenerateNumber("DEBTOR", typConnection) & ")"
               End If

               ' sBinaryCode "?" is written into the VALUES list as the logo placeholder, and the
               ' hashtable maps that same key to the image bytes passed to ExecTransaction.
               ' Without a logo change, the literal NULL is written and the plain ExecTransaction
               ' overload is used. The two If blocks must test the same condition so that a
               ' placeholder is never sent without its data.
               If typDebtor._LogoHasChanged Then
                   hshBinaryData(sBinaryCode) = clsImages.ImageToBytes(typDebtor.Logo, eImageDocType.Debtor, typConnection)
                   sSQL &= GetSQL_Insert_Debtor(typDebtor, sBinaryCode, typConnection)
               Else
                   sSQL &= GetSQL_Insert_Debtor(typDebtor, "NULL", typConnection)
               End If

               If typDebtor._LogoHasChanged Then
                   bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL, hshBinaryData)
               Else
                   bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
               End If
           End If

           If bSuccess Then
               ' Identity is read immediately after the INSERT batch, before any other statement
               ' runs, so that it returns the ID of the debtor just inserted and not of a later
               ' child row.
               typDebtor.ID = typConnection.dbcConnector.Identity()

               ' Opens a second batch that redeclares @DebtorID with the new ID. For example, an
               ' identity of 512 gives "SET @DebtorID = 512". In NewEntry mode the email,
               ' telephone and comms SQL refer to @DebtorID instead of a number, so this
               ' declaration must stay in the same string as those fragments.
               sSQL = " DECLARE @DebtorID as BigInt " & vbNewLine
               sSQL &= " SET @DebtorID = " & typDebtor.ID & vbNewLine

               sSQL &= SaveEmails(typDebtor, typConnection, enumFormOpeningMode.NewEntry) & vbNewLine
               sSQL &= SaveTelephoneNumbers(typDebtor, typConnection, enumFormOpeningMode.NewEntry) & vbNewLine
               sSQL &= SaveDebtorCommsDetails(typDebtor, typConnection, enumFormOpeningMode.NewEntry) & vbNewLine
               bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
           End If

           'insert into debtorGLaccount table by default values
           If bSuccess Then bSuccess = clsDebtorGLAccount.SaveDebtorGLAccounts(typDebtor, typConnection)

           'If this debtor is not a parent then create a receiver automatically 
           If bSuccess And typDebtor._CreateSenderReceiver Then
               ' The stored procedure receives the new numeric ID and runs inside the same
               ' transaction, so a failure here also undoes the insert whenever this method owns
               ' the transaction.
               sSQL = "EXEC dbo.CreateSendRecvFromDebtor " & typDebtor.ID
               bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
           End If

           'Get the DebtorNo if auto numbering was used 
           If bSuccess And typDebtor._AutoNumber Then typDebtor.DebtorNo = GetDebtorNo(typDebtor.ID, typConnection)


           ' When nested in a caller's transaction, a failure is neither rolled back nor reported
           ' here. The caller must check the returned False and roll back itself.
           If bWithinTxn Then
               Return bSuccess
           Else
               If bSuccess Then
                   Call typConnection.dbcConnector.CommitTransaction()
                   Return True
               Else
                   ' Rolls back first, then reports the connector's last error. As a result, all
                   ' earlier batches, including the address saves, are undone together.
                   Call typConnection.dbcConnector.RollbackTransaction()
                   Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                                                                  typConnection.dbcConnector.GetErrorException, vbCritical)
                   Return False
               End If
           End If

       Catch ex As Exception
           ' On an exception, only a transaction this method opened is rolled back. A caller-owned
           ' transaction is left for the caller to undo.
           If bWithinTxn = False Then Call typConnection.dbcConnector.RollbackTransaction()

           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

           Return False
       End Try
   End Function

   Public Shared Function SaveDebtor(ByVal typDebtor As cls_Debtor, ByVal eMode As enumFormOpeningMode, ByVal typConnection As clsConnectionVars) As Boolean
       Dim bSuccess As Boolean
       Dim sSQL As String = ""
       Dim sBinaryCode As String = "?"
       Dim hshBinaryData As New Hashtable ' This is a hashtable to keep the binary image.  The image is passed to database using the hashtable

       Try
           typConnection.dbcConnector.BeginTransaction()
           ' As in InsertDebtor, the addresses are saved first and their returned IDs are stored
           ' on typDebtor, so the UPDATE below writes the current address IDs. Any ID of -1 or
           ' lower aborts the rest.
           typDebtor.PostalAddressID = clsAddress.SaveAddress(typDebtor.PostalAddress, typConnection)
           If typDebtor.PostalAddressID > -1 Then bSuccess = True

           If bSuccess Then
               typDebtor.OperationalAddressID = clsAddress.SaveAddress(typDebtor.OperationalAddress, typConnection)
               bSuccess = (typDebtor.OperationalAddressID > -1)
           End If

           If bSuccess Then
               ' The child-row SQL, the delivery charge account SQL and the UPDATE are
               ' concatenated into one string and executed as one batch. A failure in any of them
               ' therefore fails the whole step.
               sSQL &= SaveEmails(typDebtor, typConnection, eMode) & vbNewLine
               sSQL &= SaveTelephoneNumbers(typDebtor, typConnection, eMode) & vbNewLine
               sSQL &= SaveDebtorCommsDetails(typDebtor, typConnection, eMode) & vbNewLine
               sSQL &= SaveDebtorDeliveryChargeAccountDetails(typDebtor, typConnection) & vbNewLine

               If Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = True Or (typConnection.chlHandler.Language.CurrentLanguageID = typConnection.chlHandler.Language.DefaultLanguageID) Then
                   sSQL &= GetSQL_Update_Debtor(typDebtor, sBinaryCode, typConnection)
               Else
                   sSQL &= GetSQL_Update_Debtor_NonML(typDebtor, sBinaryCode, typConnection)
               End If

               ' The marker was already written into the SQL when the logo changed; binary data
               ' is supplied only when a logo exists. With no logo both UPDATEs write NULL
               ' instead of the marker.
               If typDebtor._LogoHasChanged Then
                   If typDebtor.Logo Is Nothing Then
                       bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                   Else
                       hshBinaryData(sBinaryCode) = clsImages.ImageToBytes(typDebtor.Logo, eImageDocType.Debtor, typConnection)
                       bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL, hshBinaryData)
                   End If
               Else
                   bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
               End If
           End If

           If bSuccess Then
               If Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = False And
                  typConnection.chlHandler.Language.CurrentLanguageID <> typConnection.chlHandler.Language.DefaultLanguageID Then
                   bSuccess = clsDebtor_ML.Update_Debtor_ML(typDebtor, typConnection)
               End If
           End If

           'try to sync deb gl accounts if no existing dgl accounts 
           If bSuccess Then
               ' Runs for edits as well as inserts, so a debtor saved before GL accounts existed
               ' gets them on its next save.
               bSuccess = clsDebtorGLAccount.SaveDebtorGLAccounts(typDebtor, typConnection)
           End If


           'If this debtor is not a parent then create a receiver automatically 
           If bSuccess And typDebtor._CreateSenderReceiver Then
               ' The procedure is called with the debtor's existing ID. It runs only when the
               ' _CreateSenderReceiver flag on the object is set, and it runs inside the same
               ' transaction.
               sSQL = "EXEC dbo.CreateSendRecvFromDebtor " & typDebtor.ID
               bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
           End If

           If bSuccess Then
               ' The commit's own result becomes the outcome, so a failed commit falls into the
               ' rollback and reporting branch below.
               bSuccess = typConnection.dbcConnector.CommitTransaction
           End If

           ' Every earlier failure reaches this single point. The rollback undoes the address
           ' saves as well, because they ran after BeginTransaction.
           If bSuccess = False Then
               typConnection.dbcConnector.RollbackTransaction()
               Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
           End If
       Catch ex As Exception
           typConnection.dbcConnector.RollbackTransaction()
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
           SaveDebtor = False
           Exit Function
       End Try

       ' On the normal path bSuccess is already True, or it is False with the rollback done and
       ' the error reported.
       SaveDebtor = bSuccess
   End Function
   ''' <summary>
   ''' Builds, but does not execute, the SQL that saves each email of the debtor, returning all the
   ''' fragments concatenated. An empty array yields "". A Nothing array raises an exception, which
   ''' is reported, and "" is returned. If one element throws, the SQL built so far for earlier
   ''' elements is returned.
   ''' </summary>
   Public Shared Function SaveEmails(ByVal typDebtor As cls_Debtor, ByVal typConnection As clsConnectionVars, Optional ByVal eMode As enumFormOpeningMode = enumFormOpeningMode.NewEntry) As String
       ' Create the SQL for Email
       Dim sSQL As String = ""
       Try
           For i As Integer = 0 To typDebtor.EmailAddresses.Length - 1
               With typDebtor.EmailAddresses(i)
                   'mark email object with the parent debtor ID. This will be used
                   'to fetch the correct SQL inside the clsEmail class function
                   If typDebtor.ID = 0 Then .ID = 0
                   ' When the debtor has no ID yet, each email's ID is reset to 0 so the email is
                   ' saved as a new row. ReferenceType and ReferenceID tie it to the debtor. For
                   ' example, with a new debtor and two emails, both get ID 0 and ReferenceID 0.
                   .ReferenceType = ReferenceType.DEBTOR
                   .ReferenceID = typDebtor.ID
                   ' In NewEntry mode, ReferenceID is still 0, so the email SQL is told to use the
                   ' batch variable @DebtorID instead. InsertDebtor declares that variable at the
                   ' head of the same batch.
                   If eMode = enumFormOpeningMode.NewEntry Then
                       ._SQL_ReferenceID = "@DebtorID"
                   End If
               End With
               sSQL &= clsEmail.GetSQL_SaveEmail(typDebtor.EmailAddresses(i), typConnection)
           Next

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return sSQL
   End Function
   Public Shared Function SaveTelephoneNumbers(ByVal typDebtor As cls_Debtor, ByVal typConnection As clsConnectionVars, Optional ByVal eMode As enumFormOpeningMode = enumFormOpeningMode.NewEntry) As String
       ' Create the SQL for telephone

       Dim sSQL As String = ""

       Try

           For i As Integer = 0 To typDebtor.TelephoneNumbers.Length - 1
               With typDebtor.TelephoneNumbers(i)
                   If typDebtor.ID = 0 Then .ID = 0
                   .ReferenceType = ReferenceType.DEBTOR
                   .ReferenceID = typDebtor.ID
                   If eMode = enumFormOpeningMode.NewEntry Then ._SQL_ReferenceID = "@DebtorID"
               End With

               sSQL &= clsTelephone.GetSQL_SaveTelephone(typDebtor.TelephoneNumbers(i), typConnection)
           Next

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return sSQL
   End Function

   Public Shared Function SaveDebtorCommsDetails(ByVal typDebtor As cls_Debtor, ByVal typConnection As clsConnectionVars, Optional ByVal eMode As enumFormOpeningMode = enumFormOpeningMode.NewEntry) As String

       Dim sSQL As String = ""

       Try

           For i As Integer = 0 To typDebtor.DebtorCommsDetails.Length - 1
               With typDebtor.DebtorCommsDetails(i)
                   If typDebtor.ID = 0 Then .ID = 0
                   .DebtorID = typDebtor.ID
                   If eMode = enumFormOpeningMode.NewEntry Then ._SQL_DebtorID = "@DebtorID"
               End With

               sSQL &= clsDebtorCommsDetails.GetSQL_SaveDebtorCommsDetails(typDebtor.DebtorCommsDetails(i), typConnection)
           Next

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return sSQL
   End Function

   ''' <summary>
   ''' Wraps the delivery charge account SQL builder with this class's error reporting. Among the
   ''' shown methods, only SaveDebtor calls it. On an exception sSQL is still Nothing, and the &amp;
   ''' concatenation in SaveDebtor treats that as an empty string.
   ''' </summary>
   Private Shared Function SaveDebtorDeliveryChargeAccountDetails(ByVal typDebtor As cls_Debtor, ByVal typConnection As clsConnectionVars) As String
       Dim sSQL As String

       Try
           sSQL = clsDeliveryChargeAccount.SaveDebtorDeliveryChargeAccountDetails(typDebtor._typDeliveryChargeAccounts, typConnection)

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return sSQL
   End Function

   ''' <summary>
   ''' Re-reads DebtorNo by ID. InsertDebtor calls it after auto-numbering because the number was
   ''' generated inside SQL and is not otherwise known to the object.
   ''' </summary>
   Private Shared Function GetDebtorNo(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As String
       Dim sDebtorNo As String = ""

       Try
           Dim sSQL As String = ""
           Dim typData As DataSet

           sSQL = "SELECT [DebtorNo] FROM [Debtor] WHERE [ID] = " & lDebtorID

           With typConnection.dbcConnector
               typData = .GetDataSet(sSQL)

               Select Case .DatasetIsEmpty(typData)

               Case TrueFalseErrorType.False
                   ' ToString turns a NULL DebtorNo into "". An unknown ID (the True case) also
                   ' leaves "", so the caller cannot tell the two apart.
                   sDebtorNo = typData.Tables(0).Rows(0).Item("DebtorNo").ToString

               Case TrueFalseErrorType.True
                   ' Debtor is not exist

               Case TrueFalseErrorType.Error
                   Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, vbCritical)

               End Select
           End With

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

       End Try

       Return sDebtorNo
   End Function

   ''' <summary>
   ''' Returns one column of one debtor as text, read from the base Debtor table, not from the
   ''' language-resolved value. sFieldName is used both in the SELECT and as the row key, so it must
   ''' be a bare column name. For example, ("CreditLimit", 42) runs "SELECT CreditLimit FROM Debtor
   ''' WHERE ID = 42" and returns the limit as a string. The empty string is returned when no row
   ''' matches.
   ''' </summary>
   Public Shared Function GetDebtorField(ByVal sFieldName As String, ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As String
       Dim sValue As String = ""
       Dim sSQL As String = ""
       Dim dstDataSet As DataSet

       Try
           sSQL = "SELECT " & sFieldName & " FROM Debtor WHERE ID = " & lDebtorID

           dstDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

           Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataSet)
           Case TrueFalseErrorType.Error
               Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
           Case TrueFalseErrorType.False
               ' ToString makes a NULL column come back as "", the same as a missing row.
               sValue = dstDataSet.Tables(0).Rows(0).Item(sFieldName).ToString()
           End Select
       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return sValue
   End Function

   ''' <summary>
   ''' Maps one row of a result built by GetSQL_Debtor onto a new cls_Debtor, picked by lRow
   ''' (0-based). Every column read here must appear in that SELECT. A missing column throws, the
   ''' exception is reported, and the object is returned filled only up to that point. After the
   ''' fields, it also loads the trading terms parameter for TermsID. An empty result returns the
   ''' default object.
   ''' </summary>
   Public Shared Function Populate_Debtor(ByVal dstDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0, Optional ByVal bGetLogo As Boolean = False) As cls_Debtor
       Dim typDebtor As New cls_Debtor

       Try
           Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

           Case TrueFalseErrorType.False

               With dstDataset.Tables(0).Rows(lRow)
                   ' Columns read without ToString or a DBNull check are assumed to be non-NULL in
                   ' the data. A NULL in one of them throws, and the debtor comes back partly
                   ' filled.
                   typDebtor.ID = .Item("ID")
                   typDebtor.DebtorNo = .Item("DebtorNo").ToString()
                   typDebtor.DebtorName = .Item("DebtorName").ToString()
                   typDebtor.PostalAddressID = .Item("PostalAddressID")
                   typDebtor.PostalBranchID = .Item("PostalBranchID")
                   typDebtor.PostalContactPerson = .Item("PostalContactPerson").ToString()
                   typDebtor.OperationalAddressID = .Item("OperationalAddressID")
                   typDebtor.OperationalBranchID = .Item("OperationalBranchID")
                   typDebtor.OperationalContactPerson = .Item("OperationalContactPerson").ToString()
                   typDebtor.OperationalSame = .Item("OperationalSame")
                   typDebtor.Notes = .Item("Notes").ToString()
                   typDebtor.TermsID = .Item("TermsID")
                   typDebtor.CreditTypeID = .Item("CreditTypeID")
                   typDebtor.CreditLimit = .Item("CreditLimit")
                   ' Val over ToString means a NULL becomes 0 instead of throwing. For example,
                   ' "1500.5" gives 1500.5 and NULL gives 0.
                   typDebtor.GroupCreditLimit = Val(.Item("GroupCreditLimit").ToString())
                   typDebtor.AccountStatusID = .Item("AccountStatusID")
                   typDebtor.CreditorAppicationlOnFile = .Item("CreditorAppicationlOnFile")
                   typDebtor.TaxExemptFlag = .Item("TaxExemptFlag")
                   typDebtor.TaxExempt = .Item("TaxExempt").ToString
                   typDebtor.SalesDiscountPercentage = .Item("SalesDiscountPercentage")
                   typDebtor.SettlementDiscountPercentage = .Item("SettlementDiscountPercentage")
                   typDebtor.IsParent = .Item("IsParent")
                   typDebtor.ParentID = .Item("ParentID")
                   typDebtor.CreditCheck = .Item("CreditCheck")
                   typDebtor.PricingCodeID = .Item("PricingCodeID")
                   typDebtor.ProofOfDelivery = .Item("ProofOfDelivery")
                   typDebtor.MinimumOrderValue = .Item("MinimumOrderValue")
                   typDebtor.OrderNoRequired = .Item("OrderNoRequired")
                   typDebtor.Partial_BackOrder = .Item("Partial_BackOrder")
                   typDebtor.InvoiceTypeID = .Item("InvoiceTypeID")
                   typDebtor.PrintInvoice = .Item("PrintInvoice")
                   typDebtor.InvoiceMethodID = .Item("InvoiceMethodID")
                   typDebtor.PaymentDetailID = .Item("PaymentDetailID")
                   typDebtor.StatementPrint = .Item("StatementPrint")
                   typDebtor.SalesGroupID = .Item("SalesGroupID")
                   typDebtor.SalesManID = .Item("SalesManID")
                   typDebtor.SalesAreaID = .Item("SalesAreaID")
                   typDebtor.CustomGroupID = .Item("CustomGroupID")
                   ' The date columns are assigned only when not NULL, so a NULL date leaves the
                   ' property at its default in cls_Debtor.
                   If Not IsDBNull(.Item("DateOpened")) Then typDebtor.DateOpened = .Item("DateOpened")
                   If Not IsDBNull(.Item("DateClosed")) Then typDebtor.DateClosed = .Item("DateClosed")
                   If Not IsDBNull(.Item("DateReceivership")) Then typDebtor.DateReceivership = .Item("DateReceivership")
                   typDebtor.CurrencyID = .Item("CurrencyID")
                   typDebtor.UserDef1 = .Item("UserDef1").ToString()
                   typDebtor.UserDef2 = .Item("UserDef2").ToString()
                   typDebtor.UserDef3 = .Item("UserDef3").ToString()
                   typDebtor.UserDef4 = .Item("UserDef4").ToString()
                   typDebtor.ABN = .Item("ABN").ToString
                   typDebtor.Active = .Item("Active")
                   If Not IsDBNull(.Item("LastUpdated")) Then typDebtor.LastUpdated = .Item("LastUpdated")
                   typDebtor.CurrentBalance = .Item("CurrentBalance")
                   typDebtor.InsuranceFlag = .Item("InsuranceFlag")
                   typDebtor.InsuranceChargeType = .Item("InsuranceChargeType")
                   typDebtor.ApplyDGRateFlag = .Item("ApplyDGRateFlag")
                   typDebtor.ApplyDGRateChargeType = .Item("ApplyDGRateChargeType")
                   typDebtor.DebtorPricingMethod = .Item("DebtorPricingMethod")
                   typDebtor.CostCentreID = .Item("CostCentreID")
                   typDebtor.DefaultBank = .Item("DefaultBank").ToString
                   typDebtor.DefaultBSB = .Item("DefaultBSB").ToString
                   typDebtor.TaxTypeID = .Item("TaxTypeID")       '3 Jan 2018
                   typDebtor.FranchiseID = .Item("FranchiseID")
                   typDebtor.DaysLateAllowed = .Item("DaysLateAllowed")
                   typDebtor.DaysEarlyAllowed = .Item("DaysEarlyAllowed")
                   typDebtor.PercUnderAllowed = .Item("PercUnderAllowed")
                   typDebtor.PercOverAllowed = .Item("PercOverAllowed")
                   typDebtor.CN_Line_CubicMandatory = .Item("CN_Line_CubicMandatory")
                   typDebtor.CN_Line_WeightMandatory = .Item("CN_Line_WeightMandatory")
                   typDebtor.AutoPrintEDIConsignment = .Item("AutoPrintEDIConsignment")
                   typDebtor.AttachConnoteListToInvoiceEmail = .Item("AttachConnoteListToInvoiceEmail")
                   typDebtor.OverseasDebtor = .Item("OverseasDebtor")
                   typDebtor.InvoiceIntervalID = .Item("InvoiceIntervalID")
                   typDebtor.ConsignmentPricingMethod = .Item("ConsignmentPricingMethod")
                   typDebtor.WeightBasicChargeMethod = .Item("WeightBasicChargeMethod")
                   typDebtor.CompBranch = .Item("CompBranch").ToString

                   ' The Logo column is present only when GetSQL_Debtor was called with bGetLogo
                   ' True, so the same flag must gate this read. When the flag is False, the Logo
                   ' property is left at its default. When the flag is True and the column is
                   ' NULL, Logo is set to Nothing.
                   If bGetLogo Then
                       If Not IsDBNull(.Item("Logo")) Then
                           typDebtor.Logo = clsImages.BytesToImage(.Item("Logo"), typConnection)
                       Else
                           typDebtor.Logo = Nothing
                       End If
                   End If

                   typDebtor.UseLogoOnDespatchDoc = .Item("UseLogoOnDespatchDoc")
                   typDebtor.DespatchCopyNames = .Item("DespatchCopyNames").ToString
                   typDebtor.OverrideDefaultDespatchCopyNames = .Item("OverrideDefaultDespatchCopyNames")
                   typDebtor.DeliveryRunID = .Item("DeliveryRunID")
                   typDebtor.AltCustomerGroupID = .Item("AltCustomerGroupID")
                   typDebtor.AutoPrintConsignment = .Item("AutoPrintConsignment")
                   typDebtor.ConsignPrinterName = .Item("ConsignPrinterName").ToString
                   typDebtor.AutoPrintConsignLabel = .Item("AutoPrintConsignLabel")
                   typDebtor.LabelPrinterName = .Item("LabelPrinterName").ToString
                   typDebtor.ItemCommodityID = .Item("ItemCommodityID")
                   typDebtor.PalletCommodityID = .Item("PalletCommodityID")
                   typDebtor.UseLogoDangerousGoodsDoc = .Item("UseLogoDangerousGoodsDoc")
                   typDebtor.CustomMessageDG = .Item("CustomMessageDG").ToString
                   typDebtor.UseCustomMessageDG = .Item("UseCustomMessageDG")
                   If Not IsDBNull(.Item("FixedPricingDate")) Then typDebtor.FixedPricingDate = .Item("FixedPricingDate")
                   typDebtor.DeliverySequenceInRun = .Item("DeliverySequenceInRun")
                   typDebtor.DocumentCopies = .Item("DocumentCopies")
                   typDebtor.StockReturnOnHold = .Item("StockReturnOnHold")
                   ' TradingName is read only when not NULL, like the dates, so a NULL keeps the
                   ' class default.
                   If Not IsDBNull(.Item("TradingName")) Then typDebtor.TradingName = .Item("TradingName")
                   typDebtor.DelivDocPrintPickFees = .Item("DelivDocPrintPickFees")
                   typDebtor.DelivDocPrintFreightCharges = .Item("DelivDocPrintFreightCharges")
                   typDebtor.DelivDocPrintProductSell = .Item("DelivDocPrintProductSell")
                   typDebtor.MinShelfLifePerc = .Item("MinShelfLifePerc")
                   typDebtor.ConsignBarcodeFmtID = .Item("ConsignBarcodeFmtID")
                   typDebtor.PromptAddConsignments = .Item("PromptAddConsignments")
                   typDebtor.ShowSKUInInvoiceAttachment = .Item("ShowSKUInInvoiceAttachment")
                   typDebtor.WMSInvoicePrintingFormatID = .Item("WMSInvoicePrintingFormatID")
                   typDebtor.WMSInvoiceEmailFormatID = .Item("WMSInvoiceEmailFormatID")
                   typDebtor.ConsignmentPickupOptionID = .Item("ConsignmentPickupOptionID")
                   typDebtor.AttachInvoiceSummary = .Item("AttachInvoiceSummary")
                   typDebtor.StatementOutstandingInvOnly = .Item("StatementOutstandingInvOnly")
                   typDebtor.InvoiceParent = .Item("InvoiceParent")
                   typDebtor.FreeStorageDays = .Item("FreeStorageDays")
                   '-------------------------------
                   typDebtor._TradingTerms = clsParamVar.GetClass(typConnection, "TRADING_TERMS", typDebtor.TermsID)
               End With

           ' A database error is reported. The True (no rows) case has no branch, so the freshly
           ' constructed debtor is returned unchanged.
           Case TrueFalseErrorType.Error

               Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

           End Select

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return typDebtor
   End Function

   ''' <summary>
   ''' Builds the UPDATE used when editing in a non-default language. It does not set DebtorNo,
   ''' DebtorName, the two contact persons, Notes, TaxExempt, UserDef1 to 4, ABN or CompBranch, so
   ''' those columns keep their stored values while SaveDebtor writes the translated text to
   ''' Debtor_ML. Numeric and flag properties are concatenated as they are. String properties go
   ''' through Str2SQL, and dates through Date2SQL.
   ''' </summary>
   Public Shared Function GetSQL_Update_Debtor_NonML(ByVal typDebtor As cls_Debtor, ByVal sImageName As String, ByVal typConnection As clsConnectionVars) As String
       Dim sSQL As String = ""

       Try

           With typDebtor
               sSQL = " UPDATE [Debtor] "
               sSQL &= " SET "
               sSQL &= "  [PostalAddressID] = " & .PostalAddressID
               sSQL &= ", [PostalBranchID] = " & .PostalBranchID
               sSQL &= ", [OperationalAddressID] = " & .OperationalAddressID
               sSQL &= ", [OperationalSame] = " & .OperationalSame
               sSQL &= ", [OperationalBranchID] = " & .OperationalBranchID
               sSQL &= ", [TermsID] = " & .TermsID
               sSQL &= ", [CreditTypeID] = " & .CreditTypeID
               sSQL &= ", [CreditLimit] = " & .CreditLimit
               sSQL &= ", [GroupCreditLimit] = " & .GroupCreditLimit
               sSQL &= ", [AccountStatusID] = " & .AccountStatusID
               sSQL &= ", [CreditorAppicationlOnFile] = " & .CreditorAppicationlOnFile
               sSQL &= ", [TaxExemptFlag] = " & .TaxExemptFlag
               sSQL &= ", [SalesDiscountPercentage] = " & .SalesDiscountPercentage
               sSQL &= ", [SettlementDiscountPercentage] = " & .SettlementDiscountPercentage
               sSQL &= ", [IsParent] = " & .IsParent
               sSQL &= ", [ParentID] = " & .ParentID
               sSQL &= ", [CreditCheck] = " & .CreditCheck
               sSQL &= ", [PricingCodeID] = " & .PricingCodeID
               sSQL &= ", [ProofOfDelivery] = " & .ProofOfDelivery
               sSQL &= ", [MinimumOrderValue] = " & .MinimumOrderValue
               sSQL &= ", [OrderNoRequired] = " & .OrderNoRequired
               sSQL &= ", [Partial_BackOrder] = " & .Partial_BackOrder
               sSQL &= ", [InvoiceTypeID] = " & .InvoiceTypeID
               sSQL &= ", [PrintInvoice] = " & .PrintInvoice
               sSQL &= ", [InvoiceMethodID] = " & .InvoiceMethodID
               sSQL &= ", [PaymentDetailID] = " & .PaymentDetailID
               sSQL &= ", [StatementPrint] = " & .StatementPrint
               sSQL &= ", [SalesGroupID] = " & .SalesGroupID
               sSQL &= ", [SalesManID] = " & .SalesManID
               sSQL &= ", [SalesAreaID] = " & .SalesAreaID
               sSQL &= ", [CustomGroupID] = " & .CustomGroupID
               sSQL &= ", [DateOpened] = " & typConnection.dbcConnector.Date2SQL(.DateOpened)
               sSQL &= ", [DateClosed] = " & typConnection.dbcConnector.Date2SQL(.DateClosed)
               sSQL &= ", [DateReceivership] = " & typConnection.dbcConnector.Date2SQL(.DateReceivership)
               sSQL &= ", [CurrencyID] = " & .CurrencyID
               sSQL &= ", [Active] = " & .Active
               ' LastUpdated comes from the server clock through getdate(), not from the object's
               ' LastUpdated value.
               sSQL &= ", [LastUpdated] = getdate() "
               sSQL &= ", [InsuranceFlag] = " & .InsuranceFlag
               sSQL &= ", [InsuranceChargeType] = " & .InsuranceChargeType
               sSQL &= ", [ApplyDGRateFlag] = " & .ApplyDGRateFlag
               sSQL &= ", [ApplyDGRateChargeType] = " & .ApplyDGRateChargeType
               sSQL &= ", [DebtorPricingMethod] = " & .DebtorPricingMethod
               sSQL &= ", [CostCentreID] = " & .CostCentreID
               sSQL &= ", [DefaultBank] = " & typConnection.dbcConnector.Str2SQL(.DefaultBank)
               sSQL &= ", [DefaultBSB] = " & typConnection.dbcConnector.Str2SQL(.DefaultBSB)
               sSQL &= ", [TaxTypeID] = " & .TaxTypeID
               sSQL &= ", [FranchiseID] = " & .FranchiseID
               sSQL &= ", [DaysLateAllowed] = " & .DaysLateAllowed
               sSQL &= ", [DaysEarlyAllowed] = " & .DaysEarlyAllowed
               sSQL &= ", [PercUnderAllowed] = " & .PercUnderAllowed
               sSQL &= ", [PercOverAllowed] = " & .PercOverAllowed
               sSQL &= ", [CN_Line_CubicMandatory] = " & .CN_Line_CubicMandatory
               sSQL &= ", [CN_Line_WeightMandatory] = " & .CN_Line_WeightMandatory
               sSQL &= ", [AutoPrintEDIConsignment] = " & .AutoPrintEDIConsignment
               sSQL &= ", [AttachConnoteListToInvoiceEmail] = " & .AttachConnoteListToInvoiceEmail
               sSQL &= ", [OverseasDebtor] = " & .OverseasDebtor
               sSQL &= ", [InvoiceIntervalID] = " & .InvoiceIntervalID
               sSQL &= ", [ConsignmentPricingMethod] = " & .ConsignmentPricingMethod
               sSQL &= ", [WeightBasicChargeMethod] = " & .WeightBasicChargeMethod

               ' The Logo column is touched only when the logo has changed. Otherwise it is left
               ' out of the SET list and keeps its stored image. sImageName is the placeholder
               ' whose bytes SaveDebtor supplies through the hashtable.
               If ._LogoHasChanged Then
                   If .Logo Is Nothing Then
                       sSQL &= ", [Logo] = NULL "
                   Else
                       sSQL &= ", [Logo] = " & sImageName
                   End If
               End If
               sSQL &= ", [UseLogoOnDespatchDoc] = " & .UseLogoOnDespatchDoc
               ' Trim with Environment.NewLine strips only the newline characters from the ends of
               ' the copy names. GetSQL_Update_Debtor uses Trim() instead, which also removes
               ' spaces.
               sSQL &= ", [DespatchCopyNames] = " & typConnection.dbcConnector.Str2SQL(.DespatchCopyNames.Trim(Environment.NewLine))
               sSQL &= ", [OverrideDefaultDespatchCopyNames] = " & .OverrideDefaultDespatchCopyNames
               sSQL &= ", [DeliveryRunID] = " & .DeliveryRunID
               sSQL &= ", [AltCustomerGroupID] = " & .AltCustomerGroupID
               sSQL &= ", [AutoPrintConsignment] = " & .AutoPrintConsignment
               sSQL &= ", [ConsignPrinterName] = " & typConnection.dbcConnector.Str2SQL(.ConsignPrinterName)
               sSQL &= ", [AutoPrintConsignLabel] = " & .AutoPrintConsignLabel
               sSQL &= ", [LabelPrinterName] = " & typConnection.dbcConnector.Str2SQL(.LabelPrinterName)
               sSQL &= ", [ItemCommodityID] = " & .ItemCommodityID
               sSQL &= ", [PalletCommodityID] = " & .PalletCommodityID
               sSQL &= ", [DeliverySequenceInRun] = " & .DeliverySequenceInRun
               sSQL &= ", [DocumentCopies] = " & .DocumentCopies
               sSQL &= ", [StockReturnOnHold] = " & .StockReturnOnHold
               sSQL &= ", [TradingName] = " & typConnection.dbcConnector.Str2SQL(.TradingName)
               sSQL &= ", [DelivDocPrintPickFees] = " & .DelivDocPrintPickFees
               sSQL &= ", [DelivDocPrintFreightCharges] = " & .DelivDocPrintFreightCharges
               sSQL &= ", [DelivDocPrintProductSell] = " & .DelivDocPrintProductSell
               sSQL &= ", [MinShelfLifePerc] = " & .MinShelfLifePerc
               sSQL &= ", [ConsignBarcodeFmtID] = " & .ConsignBarcodeFmtID
               sSQL &= ", [PromptAddConsignments] = " & .PromptAddConsignments
               sSQL &= ", [ShowSKUInInvoiceAttachment] = " & .ShowSKUInInvoiceAttachment
               sSQL &= ", [WMSInvoicePrintingFormatID] = " & .WMSInvoicePrintingFormatID
               sSQL &= ", [WMSInvoiceEmailFormatID] = " & .WMSInvoiceEmailFormatID
               sSQL &= ", [ConsignmentPickupOptionID] = " & .ConsignmentPickupOptionID
               sSQL &= ", [AttachInvoiceSummary] = " & .AttachInvoiceSummary
               sSQL &= ", [StatementOutstandingInvOnly] = " & .StatementOutstandingInvOnly
               sSQL &= ", [InvoiceParent] = " & .InvoiceParent
               sSQL &= ", [FreeStorageDays] = " & .FreeStorageDays
               ' The row is chosen by .ID alone, so the object must carry the stored debtor's ID.
               ' A debtor with ID 0 would match no row and would change nothing.
               sSQL &= " WHERE "
               sSQL &= " [ID] "
               sSQL &= " = "
               sSQL &= .ID
           End With

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return sSQL
   End Function

   ''' <summary>
   ''' Builds the full UPDATE, which writes the text columns as well. SaveDebtor uses it in the
   ''' default language or in display-only multilingual mode. The same sImageName placeholder rule
   ''' applies to the logo. CurrentBalance is deliberately left out of the SET list, so a debtor
   ''' edit never overwrites the running balance.
   ''' </summary>
   Public Shared Function GetSQL_Update_Debtor(ByVal typDebtor As cls_Debtor, ByVal sImageName As String, ByVal typConnection As clsConnectionVars) As String
       Dim sSQL As String = ""

       Try

           With typDebtor
               sSQL = " UPDATE [Debtor] "
               sSQL &= " SET "
               ' DebtorNo and DebtorName are written to the base table here. Uniqueness of
               ' DebtorNo is not checked in this method, and IsExist_Debtor exists for that check.
               sSQL &= "  [DebtorNo] = " & typConnection.dbcConnector.Str2SQL(.DebtorNo)
               sSQL &= ", [DebtorName] = " & typConnection.dbcConnector.Str2SQL(.DebtorName)
               sSQL &= ", [PostalAddressID] = " & .PostalAddressID
               sSQL &= ", [PostalBranchID] = " & .PostalBranchID
               sSQL &= ", [PostalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
               sSQL &= ", [OperationalAddressID] = " & .OperationalAddressID
               sSQL &= ", [OperationalBranchID] = " & .OperationalBranchID
               sSQL &= ", [OperationalContactPerson] = " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
               sSQL &= ", [OperationalSame] = " & .OperationalSame
               sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
               sSQL &= ", [TermsID] = " & .TermsID
               sSQL &= ", [CreditTypeID] = " & .CreditTypeID
               sSQL &= ", [CreditLimit] = " & .CreditLimit
               sSQL &= ", [GroupCreditLimit] = " & .GroupCreditLimit
               sSQL &= ", [AccountStatusID] = " & .AccountStatusID
               sSQL &= ", [CreditorAppicationlOnFile] = " & .CreditorAppicationlOnFile
               sSQL &= ", [TaxExemptFlag] = " & .TaxExemptFlag
               sSQL &= ", [TaxExempt] = " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
               sSQL &= ", [SalesDiscountPercentage] = " & .SalesDiscountPercentage
               sSQL &= ", [SettlementDiscountPercentage] = " & .SettlementDiscountPercentage
               sSQL &= ", [IsParent] = " & .IsParent
               sSQL &= ", [ParentID] = " & .ParentID
               sSQL &= ", [CreditCheck] = " & .CreditCheck
               sSQL &= ", [PricingCodeID] = " & .PricingCodeID
               sSQL &= ", [ProofOfDelivery] = " & .ProofOfDelivery
               sSQL &= ", [MinimumOrderValue] = " & .MinimumOrderValue
               sSQL &= ", [OrderNoRequired] = " & .OrderNoRequired
               sSQL &= ", [Partial_BackOrder] = " & .Partial_BackOrder
               sSQL &= ", [InvoiceTypeID] = " & .InvoiceTypeID
               sSQL &= ", [PrintInvoice] = " & .PrintInvoice
               sSQL &= ", [InvoiceMethodID] = " & .InvoiceMethodID
               sSQL &= ", [PaymentDetailID] = " & .PaymentDetailID
               sSQL &= ", [StatementPrint] = " & .StatementPrint
               sSQL &= ", [SalesGroupID] = " & .SalesGroupID
               sSQL &= ", [SalesManID] = " & .SalesManID
               sSQL &= ", [SalesAreaID] = " & .SalesAreaID
               sSQL &= ", [CustomGroupID] = " & .CustomGroupID
               sSQL &= ", [DateOpened] = " & typConnection.dbcConnector.Date2SQL(.DateOpened)
               sSQL &= ", [DateClosed] = " & typConnection.dbcConnector.Date2SQL(.DateClosed)
               sSQL &= ", [DateReceivership] = " & typConnection.dbcConnector.Date2SQL(.DateReceivership)
               sSQL &= ", [CurrencyID] = " & .CurrencyID
               sSQL &= ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
               sSQL &= ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
               sSQL &= ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
               sSQL &= ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
               sSQL &= ", [ABN] = " & typConnection.dbcConnector.Str2SQL(.ABN)
               sSQL &= ", [Active] = " & .Active
               sSQL &= ", [LastUpdated] = getdate() "
               sSQL &= ", [InsuranceFlag] = " & .InsuranceFlag
               sSQL &= ", [InsuranceChargeType] = " & .InsuranceChargeType
               sSQL &= ", [ApplyDGRateFlag] = " & .ApplyDGRateFlag
               sSQL &= ", [ApplyDGRateChargeType] = " & .ApplyDGRateChargeType
               sSQL &= ", [DebtorPricingMethod] = " & .DebtorPricingMethod
               sSQL &= ", [CostCentreID] = " & .CostCentreID
               sSQL &= ", [DefaultBank] = " & typConnection.dbcConnector.Str2SQL(.DefaultBank)
               sSQL &= ", [DefaultBSB] = " & typConnection.dbcConnector.Str2SQL(.DefaultBSB)
               sSQL &= ", [TaxTypeID] = " & .TaxTypeID        '3 Jan 2018
               sSQL &= ", [FranchiseID] = " & .FranchiseID
               sSQL &= ", [DaysLateAllowed] = " & .DaysLateAllowed
               sSQL &= ", [DaysEarlyAllowed] = " & .DaysEarlyAllowed
               sSQL &= ", [PercUnderAllowed] = " & .PercUnderAllowed
               sSQL &= ", [PercOverAllowed] = " & .PercOverAllowed
               sSQL &= ", [CN_Line_CubicMandatory] = " & .CN_Line_CubicMandatory
               sSQL &= ", [CN_Line_WeightMandatory] = " & .CN_Line_WeightMandatory
               sSQL &= ", [AutoPrintEDIConsignment] = " & .AutoPrintEDIConsignment
               sSQL &= ", [AttachConnoteListToInvoiceEmail] = " & .AttachConnoteListToInvoiceEmail
               sSQL &= ", [OverseasDebtor] = " & .OverseasDebtor
               sSQL &= ", [InvoiceIntervalID] = " & .InvoiceIntervalID
               sSQL &= ", [ConsignmentPricingMethod] = " & .ConsignmentPricingMethod
               sSQL &= ", [WeightBasicChargeMethod] = " & .WeightBasicChargeMethod
               sSQL &= ", [CompBranch] = " & typConnection.dbcConnector.Str2SQL(.CompBranch)
               ' Three cases: an unchanged logo leaves the column out of the SET list, a cleared
               ' logo writes NULL, and a new logo writes the placeholder that is bound to bytes at
               ' execution.
               If ._LogoHasChanged Then
                   If .Logo Is Nothing Then
                       sSQL &= ", [Logo] = NULL "
                   Else
                       sSQL &= ", [Logo] = " & sImageName
                   End If
               End If
               sSQL &= ", [UseLogoOnDespatchDoc] = " & .UseLogoOnDespatchDoc
               ' Trim() removes all leading and trailing white space, newlines included. The
               ' non-ML UPDATE and the INSERT trim only Environment.NewLine.
               sSQL &= ", [DespatchCopyNames] = " & typConnection.dbcConnector.Str2SQL(.DespatchCopyNames.Trim())
               sSQL &= ", [OverrideDefaultDespatchCopyNames] = " & .OverrideDefaultDespatchCopyNames
               sSQL &= ", [DeliveryRunID] = " & .DeliveryRunID
               sSQL &= ", [AltCustomerGroupID] = " & .AltCustomerGroupID
               sSQL &= ", [AutoPrintConsignment] = " & .AutoPrintConsignment
               sSQL &= ", [ConsignPrinterName] = " & typConnection.dbcConnector.Str2SQL(.ConsignPrinterName)
               sSQL &= ", [AutoPrintConsignLabel] = " & .AutoPrintConsignLabel
               sSQL &= ", [LabelPrinterName] = " & typConnection.dbcConnector.Str2SQL(.LabelPrinterName)
               sSQL &= ", [ItemCommodityID] = " & .ItemCommodityID
               sSQL &= ", [PalletCommodityID] = " & .PalletCommodityID
               sSQL &= ", [UseLogoDangerousGoodsDoc] = " & .UseLogoDangerousGoodsDoc
               sSQL &= ", [CustomMessageDG] = " & typConnection.dbcConnector.Str2SQL(.CustomMessageDG)
               sSQL &= ", [UseCustomMessageDG] = " & .UseCustomMessageDG
               sSQL &= ", [FixedPricingDate] = " & typConnection.dbcConnector.Date2SQL(.FixedPricingDate)
               sSQL &= ", [DeliverySequenceInRun] = " & .DeliverySequenceInRun
               sSQL &= ", [DocumentCopies] = " & .DocumentCopies
               sSQL &= ", [StockReturnOnHold] = " & .StockReturnOnHold
               sSQL &= ", [TradingName] = " & typConnection.dbcConnector.Str2SQL(.TradingName)
               sSQL &= ", [DelivDocPrintPickFees] = " & .DelivDocPrintPickFees
               sSQL &= ", [DelivDocPrintFreightCharges] = " & .DelivDocPrintFreightCharges
               sSQL &= ", [DelivDocPrintProductSell] = " & .DelivDocPrintProductSell
               sSQL &= ", [MinShelfLifePerc] = " & .MinShelfLifePerc
               sSQL &= ", [ConsignBarcodeFmtID] = " & .ConsignBarcodeFmtID
               sSQL &= ", [PromptAddConsignments] = " & .PromptAddConsignments
               sSQL &= ", [ShowSKUInInvoiceAttachment] = " & .ShowSKUInInvoiceAttachment
               sSQL &= ", [WMSInvoicePrintingFormatID] = " & .WMSInvoicePrintingFormatID
               sSQL &= ", [WMSInvoiceEmailFormatID] = " & .WMSInvoiceEmailFormatID
               sSQL &= ", [ConsignmentPickupOptionID] = " & .ConsignmentPickupOptionID
               sSQL &= ", [AttachInvoiceSummary] = " & .AttachInvoiceSummary
               sSQL &= ", [StatementOutstandingInvOnly] = " & .StatementOutstandingInvOnly
               sSQL &= ", [InvoiceParent] = " & .InvoiceParent
               sSQL &= ", [FreeStorageDays] = " & .FreeStorageDays
               sSQL &= " WHERE "
               sSQL &= " [ID] "
               sSQL &= " = "
               sSQL &= .ID
           End With

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return sSQL
   End Function

   ''' <summary>
   ''' Builds the INSERT for a new debtor. The column list and the VALUES list are positional, so
   ''' any column added or removed must be changed at the same position in both lists, and also in
   ''' GetSQL_Debtor and Populate_Debtor if it is to be read back. sImageName is either the "?"
   ''' placeholder or the literal NULL, as passed by InsertDebtor.
   ''' </summary>
   Public Shared Function GetSQL_Insert_Debtor(ByVal typDebtor As cls_Debtor, ByVal sImageName As String, ByVal typConnection As clsConnectionVars) As String

       Dim sSQL As String = ""

       Try

           With typDebtor
               sSQL = " INSERT INTO [Debtor] "
               sSQL &= " ( "
               sSQL &= "  [DebtorNo] "
               sSQL &= ", [DebtorName] "
               sSQL &= ", [PostalAddressID] "
               sSQL &= ", [PostalBranchID] "
               sSQL &= ", [PostalContactPerson] "
               sSQL &= ", [OperationalAddressID] "
               sSQL &= ", [OperationalBranchID] "
               sSQL &= ", [OperationalContactPerson] "
               sSQL &= ", [OperationalSame] "
               sSQL &= ", [Notes] "
               sSQL &= ", [TermsID] "
               sSQL &= ", [CreditTypeID] "
               sSQL &= ", [CreditLimit] "
               sSQL &= ", [GroupCreditLimit] "
               sSQL &= ", [AccountStatusID] "
               sSQL &= ", [CreditorAppicationlOnFile] "
               sSQL &= ", [TaxExemptFlag] "
               sSQL &= ", [TaxExempt] "
               sSQL &= ", [SalesDiscountPercentage] "
               sSQL &= ", [SettlementDiscountPercentage] "
               sSQL &= ", [IsParent] "
               sSQL &= ", [ParentID] "
               sSQL &= ", [CreditCheck] "
               sSQL &= ", [PricingCodeID] "
               sSQL &= ", [ProofOfDelivery] "
               sSQL &= ", [MinimumOrderValue] "
               sSQL &= ", [OrderNoRequired] "
               sSQL &= ", [Partial_BackOrder] "
               sSQL &= ", [InvoiceTypeID] "
               sSQL &= ", [PrintInvoice] "
               sSQL &= ", [InvoiceMethodID] "
               sSQL &= ", [PaymentDetailID] "
               sSQL &= ", [StatementPrint] "
               sSQL &= ", [SalesGroupID] "
               sSQL &= ", [SalesManID] "
               sSQL &= ", [SalesAreaID] "
               sSQL &= ", [CustomGroupID] "
               sSQL &= ", [DateOpened] "
               sSQL &= ", [DateClosed] "
               sSQL &= ", [DateReceivership] "
               sSQL &= ", [CurrencyID] "
               sSQL &= ", [UserDef1] "
               sSQL &= ", [UserDef2] "
               sSQL &= ", [UserDef3] "
               sSQL &= ", [UserDef4] "
               sSQL &= ", [ABN] "
               sSQL &= ", [Active] "
               sSQL &= ", [LastUpdated] "
               sSQL &= ", [CurrentBalance] "
               sSQL &= ", [InsuranceFlag] "
               sSQL &= ", [InsuranceChargeType] "
               sSQL &= ", [ApplyDGRateFlag] "
               sSQL &= ", [ApplyDGRateChargeType] "
               sSQL &= ", [DebtorPricingMethod] "
               sSQL &= ", [CostCentreID] "
               sSQL &= ", [DefaultBank] "
               sSQL &= ", [DefaultBSB] "
               sSQL &= ", [TaxTypeID] "
               sSQL &= ", [FranchiseID] "
               sSQL &= ", [DaysLateAllowed] "
               sSQL &= ", [DaysEarlyAllowed] "
               sSQL &= ", [PercUnderAllowed] "
               sSQL &= ", [PercOverAllowed] "
               sSQL &= ", [CN_Line_CubicMandatory] "
               sSQL &= ", [CN_Line_WeightMandatory] "
               sSQL &= ", [AutoPrintEDIConsignment] "
               sSQL &= ", [AttachConnoteListToInvoiceEmail] "
               sSQL &= ", [OverseasDebtor] "
               sSQL &= ", [InvoiceIntervalID] "
               sSQL &= ", [ConsignmentPricingMethod] "
               sSQL &= ", [WeightBasicChargeMethod] "
               sSQL &= ", [CompBranch] "
               sSQL &= ", [Logo] "
               sSQL &= ", [UseLogoOnDespatchDoc] "
               sSQL &= ", [DespatchCopyNames] "
               sSQL &= ", [OverrideDefaultDespatchCopyNames] "
               sSQL &= ", [DeliveryRunID] "
               sSQL &= ", [AltCustomerGroupID] "
               sSQL &= ", [AutoPrintConsignment] "
               sSQL &= ", [ConsignPrinterName] "
               sSQL &= ", [AutoPrintConsignLabel] "
               sSQL &= ", [LabelPrinterName] "
               sSQL &= ", [ItemCommodityID] "
               sSQL &= ", [PalletCommodityID] "
               sSQL &= ", [UseLogoDangerousGoodsDoc] "
               sSQL &= ", [CustomMessageDG] "
               sSQL &= ", [UseCustomMessageDG] "
               sSQL &= ", [FixedPricingDate] "
               sSQL &= ", [DeliverySequenceInRun] "
               sSQL &= ", [DocumentCopies] "
               sSQL &= ", [StockReturnOnHold] "
               sSQL &= ", [TradingName] "
               sSQL &= ", [DelivDocPrintPickFees]  "
               sSQL &= ", [DelivDocPrintFreightCharges] "
               sSQL &= ", [DelivDocPrintProductSell] "
               sSQL &= ", [MinShelfLifePerc] "
               sSQL &= ", [ConsignBarcodeFmtID] "
               sSQL &= ", [PromptAddConsignments] "
               sSQL &= ", [ShowSKUInInvoiceAttachment] "
               sSQL &= ", [WMSInvoicePrintingFormatID] "
               sSQL &= ", [WMSInvoiceEmailFormatID] "
               sSQL &= ", [ConsignmentPickupOptionID] "
               sSQL &= ", [AttachInvoiceSummary] "
               sSQL &= ", [StatementOutstandingInvOnly] "
               sSQL &= ", [InvoiceParent] "
               sSQL &= ", [FreeStorageDays] "
               sSQL &= " ) "
               sSQL &= " VALUES "
               sSQL &= " ( "
               ' @DebtorNo is not declared here. It relies on the DECLARE and SET that
               ' InsertDebtor prepends to the same batch when _AutoNumber is True, so this SQL
               ' cannot run on its own in that mode.
               If ._AutoNumber Then
                   sSQL &= "  @DebtorNo "
               Else
                   sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.DebtorNo)
               End If
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DebtorName)
               sSQL &= ", " & .PostalAddressID
               sSQL &= ", " & .PostalBranchID
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.PostalContactPerson)
               sSQL &= ", " & .OperationalAddressID
               sSQL &= ", " & .OperationalBranchID
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.OperationalContactPerson)
               sSQL &= ", " & .OperationalSame
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
               sSQL &= ", " & .TermsID
               sSQL &= ", " & .CreditTypeID
               sSQL &= ", " & .CreditLimit
               sSQL &= ", " & .GroupCreditLimit
               sSQL &= ", " & .AccountStatusID
               sSQL &= ", " & .CreditorAppicationlOnFile
               sSQL &= ", " & .TaxExemptFlag
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TaxExempt)
               sSQL &= ", " & .SalesDiscountPercentage
               sSQL &= ", " & .SettlementDiscountPercentage
               sSQL &= ", " & .IsParent
               sSQL &= ", " & .ParentID
               sSQL &= ", " & .CreditCheck
               sSQL &= ", " & .PricingCodeID
               sSQL &= ", " & .ProofOfDelivery
               sSQL &= ", " & .MinimumOrderValue
               sSQL &= ", " & .OrderNoRequired
               sSQL &= ", " & .Partial_BackOrder
               sSQL &= ", " & .InvoiceTypeID
               sSQL &= ", " & .PrintInvoice
               sSQL &= ", " & .InvoiceMethodID
               sSQL &= ", " & .PaymentDetailID
               sSQL &= ", " & .StatementPrint
               sSQL &= ", " & .SalesGroupID
               sSQL &= ", " & .SalesManID
               sSQL &= ", " & .SalesAreaID
               sSQL &= ", " & .CustomGroupID
               sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateOpened)
               sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateClosed)
               sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateReceivership)
               sSQL &= ", " & .CurrencyID
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ABN)
               sSQL &= ", " & .Active
               ' LastUpdated is set by the server at insert time, whatever value the object
               ' carries.
               sSQL &= ", " & "getdate()"
               ' CurrentBalance is written only on insert. Neither UPDATE builder sets it, and
               ' later changes are made through GetSQL_Update_DebtorCurrentBalance.
               sSQL &= ", " & .CurrentBalance
               sSQL &= ", " & .InsuranceFlag
               sSQL &= ", " & .InsuranceChargeType
               sSQL &= ", " & .ApplyDGRateFlag
               sSQL &= ", " & .ApplyDGRateChargeType
               sSQL &= ", " & .DebtorPricingMethod
               sSQL &= ", " & .CostCentreID
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DefaultBank)
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DefaultBSB)
               sSQL &= ", " & .TaxTypeID
               sSQL &= ", " & .FranchiseID
               sSQL &= ", " & .DaysLateAllowed
               sSQL &= ", " & .DaysEarlyAllowed
               sSQL &= ", " & .PercUnderAllowed
               sSQL &= ", " & .PercOverAllowed
               sSQL &= ", " & .CN_Line_CubicMandatory
               sSQL &= ", " & .CN_Line_WeightMandatory
               sSQL &= ", " & .AutoPrintEDIConsignment
               sSQL &= ", " & .AttachConnoteListToInvoiceEmail
               sSQL &= ", " & .OverseasDebtor
               sSQL &= ", " & .InvoiceIntervalID
               sSQL &= ", " & .ConsignmentPricingMethod
               sSQL &= ", " & .WeightBasicChargeMethod
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CompBranch)
               ' The value at this position is sImageName unquoted: "?" when a logo is bound
               ' through the hashtable, or NULL.
               sSQL &= ", " & sImageName      '<< Logo
               sSQL &= ", " & .UseLogoOnDespatchDoc
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DespatchCopyNames.Trim(Environment.NewLine))
               sSQL &= ", " & .OverrideDefaultDespatchCopyNames
               sSQL &= ", " & .DeliveryRunID
               sSQL &= ", " & .AltCustomerGroupID
               sSQL &= ", " & .AutoPrintConsignment
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ConsignPrinterName)
               sSQL &= ", " & .AutoPrintConsignLabel
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LabelPrinterName)
               sSQL &= ", " & .ItemCommodityID
               sSQL &= ", " & .PalletCommodityID
               sSQL &= ", " & .UseLogoDangerousGoodsDoc
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.CustomMessageDG)
               sSQL &= ", " & .UseCustomMessageDG
               sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.FixedPricingDate)
               sSQL &= ", " & .DeliverySequenceInRun
               sSQL &= ", " & .DocumentCopies
               sSQL &= ", " & .StockReturnOnHold
               sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TradingName)
               sSQL &= ", " & .DelivDocPrintPickFees
               sSQL &= ", " & .DelivDocPrintFreightCharges
               sSQL &= ", " & .DelivDocPrintProductSell
               sSQL &= ", " & .MinShelfLifePerc
               sSQL &= ", " & .ConsignBarcodeFmtID
               sSQL &= ", " & .PromptAddConsignments
               sSQL &= ", " & .ShowSKUInInvoiceAttachment
               sSQL &= ", " & .WMSInvoicePrintingFormatID
               sSQL &= ", " & .WMSInvoiceEmailFormatID
               sSQL &= ", " & .ConsignmentPickupOptionID
               sSQL &= ", " & .AttachInvoiceSummary
               sSQL &= ", " & .StatementOutstandingInvOnly
               sSQL &= ", " & .InvoiceParent
               sSQL &= ", " & .FreeStorageDays
               sSQL &= " ) "
           End With

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return sSQL
   End Function

   ''' <summary>
   ''' Builds the SELECT used by every full debtor read. An inner query joins Debtor to its
   ''' Debtor_ML row for the current language and exposes translatable columns through
   ''' GetSQL_MLField. It is then wrapped as a derived table named [Debtor] so that sCondition can
   ''' filter on the resolved names. For example, " WHERE [ID] = 42" is appended after ") AS
   ''' [Debtor]". The Logo column is included only when bGetLogo is True.
   ''' </summary>
   Public Shared Function GetSQL_Debtor(ByVal sCondition As String, ByVal typConnection As clsConnectionVars, Optional ByVal bGetLogo As Boolean = False) As String
       Dim sSQL As String = ""

       Try

           sSQL = " SELECT * FROM ( "

           sSQL &= " SELECT "
           sSQL &= "  [Debtor].[ID] "
           ' Populate_Debtor and the outer query read this column as DebtorNo, so the expression
           ' GetSQL_MLField returns has to produce a column of that name. The same holds for each
           ' GetSQL_MLField field below.
           sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
           sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "DebtorName", "Debtor", "Debtor_ML", "DebtorName")
           sSQL &= ", [PostalAddressID] "
           sSQL &= ", [PostalBranchID] "
           sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "PostalContactPerson", "Debtor", "Debtor_ML", "PostalContactPerson")
           sSQL &= ", [OperationalAddressID] "
           sSQL &= ", [OperationalBranchID] "
           sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "OperationalContactPerson", "Debtor", "Debtor_ML", "OperationalContactPerson")
           sSQL &= ", [OperationalSame] "
           sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "Debtor", "Debtor_ML", "Notes")
           sSQL &= ", [TermsID] "
           sSQL &= ", [CreditTypeID] "
           sSQL &= ", [CreditLimit] "
           sSQL &= ", [GroupCreditLimit] "
           sSQL &= ", [AccountStatusID] "
           sSQL &= ", [CreditorAppicationlOnFile] "
           sSQL &= ", [TaxExemptFlag] "
           sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "TaxExempt", "Debtor", "Debtor_ML", "TaxExempt")
           sSQL &= ", [SalesDiscountPercentage] "
           sSQL &= ", [SettlementDiscountPercentage] "
           sSQL &= ", [IsParent] "
           sSQL &= ", [ParentID] "
           sSQL &= ", [CreditCheck] "
           sSQL &= ", [PricingCodeID] "
           sSQL &= ", [ProofOfDelivery] "
           sSQL &= ", [MinimumOrderValue] "
           sSQL &= ", [OrderNoRequired] "
           sSQL &= ", [Partial_BackOrder] "
           sSQL &= ", [InvoiceTypeID] "
           sSQL &= ", [PrintInvoice] "
           sSQL &= ", [InvoiceMethodID] "
           sSQL &= ", [PaymentDetailID] "
           sSQL &= ", [StatementPrint] "
           sSQL &= ", [SalesGroupID] "
           sSQL &= ", [SalesManID] "
           sSQL &= ", [SalesAreaID] "
           sSQL &= ", [CustomGroupID] "
           sSQL &= ", [DateOpened] "
           sSQL &= ", [DateClosed] "
           sSQL &= ", [DateReceivership] "
           sSQL &= ", [CurrencyID] "
           sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef1", "Debtor", "Debtor_ML", "UserDef1")
           sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef2", "Debtor", "Debtor_ML", "UserDef2")
           sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef3", "Debtor", "Debtor_ML", "UserDef3")
           sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef4", "Debtor", "Debtor_ML", "UserDef4")
           sSQL &= ", [Active] "
           sSQL &= ", [LastUpdated] "
           sSQL &= ", [CurrentBalance] "
           sSQL &= ", [InsuranceFlag] "
           sSQL &= ", [InsuranceChargeType] "
           sSQL &= ", [ApplyDGRateFlag] "
           sSQL &= ", [ApplyDGRateChargeType] "
           sSQL &= ", [DebtorPricingMethod] "
           sSQL &= ", [CostCentreID] "
           sSQL &= ", [DefaultBank] "
           sSQL &= ", [DefaultBSB] "
           sSQL &= ", [ABN] "
           sSQL &= ", [TaxTypeID] "       '3 Jan 2018
           sSQL &= ", [FranchiseID] "
           sSQL &= ", [DaysLateAllowed] "
           sSQL &= ", [DaysEarlyAllowed] "
           sSQL &= ", [PercUnderAllowed] "
           sSQL &= ", [PercOverAllowed] "
           sSQL &= ", [CN_Line_CubicMandatory] "
           sSQL &= ", [CN_Line_WeightMandatory] "
           sSQL &= ", [AutoPrintEDIConsignment] "
           sSQL &= ", [AttachConnoteListToInvoiceEmail] "
           sSQL &= ", [OverseasDebtor] "
           sSQL &= ", [InvoiceIntervalID] "
           sSQL &= ", [ConsignmentPricingMethod] "
           sSQL &= ", [WeightBasicChargeMethod] "
           sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "CompBranch", "Debtor", "Debtor_ML", "CompBranch")
           ' A logo is a large column, so it is selected only on request. Populate_Debtor must
           ' receive the same flag, or it would read a column that is not there.
           If bGetLogo Then sSQL &= ", [Logo] "
           sSQL &= ", [UseLogoOnDespatchDoc] "
           sSQL &= ", [DespatchCopyNames] "
           sSQL &= ", [OverrideDefaultDespatchCopyNames] "
           sSQL &= ", [DeliveryRunID] "
           sSQL &= ", [AltCustomerGroupID] "
           ' From here on, several columns are qualified with [Debtor] so that each resolves to
           ' the Debtor table in the joined inner query. Columns left unqualified depend on their
           ' names being unique across the two tables.
           sSQL &= ", [Debtor].[AutoPrintConsignment] "
           sSQL &= ", [Debtor].[ConsignPrinterName] "
           sSQL &= ", [Debtor].[AutoPrintConsignLabel] "
           sSQL &= ", [Debtor].[LabelPrinterName] "
           sSQL &= ", [Debtor].[ItemCommodityID] "
           sSQL &= ", [Debtor].[PalletCommodityID] "
           sSQL &= ", [Debtor].[UseLogoDangerousGoodsDoc] "
           sSQL &= ", [Debtor].[CustomMessageDG] "
           sSQL &= ", [Debtor].[UseCustomMessageDG] "
           sSQL &= ", [Debtor].[FixedPricingDate] "
           sSQL &= ", [Debtor].[DeliverySequenceInRun] "
           sSQL &= ", [Debtor].[DocumentCopies] "
           sSQL &= ", [Debtor].[StockReturnOnHold] "
           sSQL &= ", [Debtor].[TradingName] "
           sSQL &= ", [Debtor].[DelivDocPrintPickFees] "
           sSQL &= ", [Debtor].[DelivDocPrintFreightCharges] "
           sSQL &= ", [Debtor].[DelivDocPrintProductSell] "
           sSQL &= ", [Debtor].[MinShelfLifePerc] "
           sSQL &= ", [Debtor].[ConsignBarcodeFmtID] "
           sSQL &= ", [Debtor].[PromptAddConsignments] "
           sSQL &= ", [Debtor].[ShowSKUInInvoiceAttachment] "
           sSQL &= ", [WMSInvoicePrintingFormatID] "
           sSQL &= ", [WMSInvoiceEmailFormatID] "
           sSQL &= ", [ConsignmentPickupOptionID] "
           sSQL &= ", [AttachInvoiceSummary] "
           sSQL &= ", [StatementOutstandingInvOnly] "
           sSQL &= ", [InvoiceParent] "
           sSQL &= ", [FreeStorageDays] "
           sSQL &= " FROM [Debtor] "
           ' The language test sits in the ON clause of a LEFT JOIN, so a debtor with no
           ' translation for the current language still returns one row, with NULL Debtor_ML
           ' columns. Moving the test to a WHERE clause would drop such debtors.
           sSQL &= " LEFT JOIN [Debtor_ML] ON [Debtor_ML].[DebtorID] = [Debtor].[ID] "
           sSQL &= " AND [Debtor_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
           ' Aliasing the inner query as [Debtor] lets callers write conditions such as [ID] or
           ' [DebtorNo] without knowing about the join.
           sSQL &= " ) AS [Debtor] "
           ' sCondition is appended exactly as given, so it needs its own leading space and WHERE
           ' keyword. An empty string returns every debtor.
           sSQL &= sCondition

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return sSQL
   End Function

   ''' <summary>
   ''' Returns, without executing, an UPDATE that adds an amount to the stored balance. Because the
   ''' SQL refers to the column itself, the current database value is used rather than a balance
   ''' held in memory. For example, a stored 100 with dAmountToBeAdded -25.5 becomes 74.5. The
   ''' trailing newline lets several of these statements be concatenated into one batch.
   ''' </summary>
   Public Shared Function GetSQL_Update_DebtorCurrentBalance(ByVal lDebtorID As Long, ByVal dAmountToBeAdded As Double, ByVal typConnection As clsConnectionVars) As String
       Dim sSQL As String = ""

       Try
           'use current database value [Debtor].[CurrentBalance] to avoid recursive updating 

           sSQL = " UPDATE [Debtor] "
           sSQL &= " SET "
           sSQL &= " [CurrentBalance] = [CurrentBalance] + " & dAmountToBeAdded & " "
           sSQL &= " WHERE "
           sSQL &= " [ID] = " & lDebtorID & " " & vbNewLine

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return sSQL
   End Function

   '-----------------------
   ' iGetDetails functions
   '-----------------------
   Public Function GetDetails(ByRef lID As Long,
                              ByRef sCode As String,
                              ByRef sDescription As String,
                              ByVal sSearch1 As String,
                              ByVal sSearch2 As String,
                              ByVal eSearch As eSearchField,
                              ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

       ' Resolves a debtor for a lookup control by ID, by code or by description, and writes the
       ' ID, the code and the name back through the ByRef parameters only when exactly one debtor
       ' matches. In every other case it returns False and leaves the ByRef values as they were.
       ' It uses the handler's DatabaseObject instead of a clsConnectionVars.
       Dim dstDataset As DataSet
       Dim sSQL As String = ""

       Try

           ' An empty code never triggers a query for a code search. A description search with an
           ' empty description still runs the query.
           If eSearch = eSearchField.Code And sCode = "" Then Return False

           ' Code and description searches wrap the query and take at most two rows. Two rows are
           ' enough to detect an ambiguous match without fetching every duplicate.
           If eSearch <> eSearchField.ID Then
               sSQL &= " SELECT TOP 2 * FROM ("
           End If

           sSQL &= " SELECT "
           sSQL &= "  [Debtor].[ID] "
           sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "DebtorNo", "Debtor", "Debtor_ML", "DebtorNo")
           sSQL &= "  , " & clsCommonFunctions.GetSQL_MLField(chlHandler, "DebtorName", "Debtor", "Debtor_ML", "DebtorName")
           sSQL &= "  , Debtor.Active "
           sSQL &= " FROM "
           sSQL &= "   [Debtor] "
           sSQL &= "   LEFT JOIN "
           sSQL &= "   [Debtor_ML] "
           sSQL &= "   ON "
           sSQL &= "   ( "
           sSQL &= "      [Debtor].ID = [Debtor_ML].DebtorID "
           sSQL &= "      AND [Debtor_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
           sSQL &= "   ) "

           ' An ID search uses no wrapper and no Active filter, so an inactive debtor can still be
           ' resolved by its ID.
           If eSearch = eSearchField.ID Then
               sSQL &= " WHERE [Debtor].[ID] = " & lID
           Else
               sSQL &= " ) As [Debtor] "
               sSQL &= " WHERE "

               Select Case eSearch
               Case eSearchField.Code

                   ' The comparison is against the current-language DebtorNo produced by the inner
                   ' query, not necessarily the raw column.
                   sSQL &= " [DebtorNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

               Case eSearchField.Description

                   sSQL &= " [DebtorName] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)

               End Select

               ' Code and description searches return only active debtors. Active is compared with
               ' the numeric value of YesNoType.Yes.
               sSQL &= " AND Active = " & YesNoType.Yes
           End If

           dstDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)

           Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstDataset)

           Case TrueFalseErrorType.Error

               Call chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, vbCritical)
               Return False

           Case TrueFalseErrorType.True

               Return False

           Case TrueFalseErrorType.False

               ' Two matches count as a failure. For example, two active debtors both named "Acme"
               ' make a description search return False, with no values written back.
               If dstDataset.Tables(0).Rows.Count > 1 Then Return False

               ' The ByRef outputs are overwritten only here, on a unique match, and are taken
               ' from the first row.
               sCode = dstDataset.Tables(0).Rows(0).Item("DebtorNo")
               sDescription = dstDataset.Tables(0).Rows(0).Item("DebtorName")
               lID = dstDataset.Tables(0).Rows(0).Item("ID")

               Return True

           End Select

       Catch ex As Exception
           ' Exceptions here are reported with vbExclamation, a lower severity than the vbCritical
           ' used elsewhere in the class, and the method then returns False.
           Call chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbExclamation)
       End Try

       Return False
   End Function

   ''' <summary>
   ''' Counts the debtors whose ParentID is lParentID. The count comes from a single COUNT(*) query,
   ''' so an error or an exception leaves the result at 0.
   ''' </summary>
   Public Shared Function GetTotalChildDebtor(ByVal lParentID As Long, ByVal typConnection As clsConnectionVars) As Long
       Dim lTotalChildDebtor As Long = 0
       Dim sSQL As String = ""
       Dim typData As DataSet

       Try
           ' IDs below 1 skip the query. Exit Function returns the Long default, 0, without
           ' touching the database.
           If lParentID < 1 Then Exit Function


           sSQL = "SELECT COUNT(*) AS [TotalRecords] FROM [Debtor] WHERE [ParentID] = " & lParentID

           With typConnection.dbcConnector
               typData = .GetDataSet(sSQL)

               Select Case .DatasetIsEmpty(typData)

               Case TrueFalseErrorType.False
                   ' COUNT(*) always returns one row, so this branch is the normal path even when
                   ' there are no children, and it yields 0 in that case.
                   lTotalChildDebtor = CLng(typData.Tables(0).Rows(0).Item("TotalRecords"))

               Case TrueFalseErrorType.True
                   ' Debtor is not exist

               Case TrueFalseErrorType.Error
                   Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, .GetErrorException, vbCritical)

               End Select
           End With

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)

       End Try

       Return lTotalChildDebtor
   End Function

   '........................................................................................................
   Public Shared Function GetDebtorEmailTypeID(ByVal lDebtorID As Long, ByVal lExportMailingTypeID As Long, ByVal typConnection As clsConnectionVars) As Long
       ' Finds the email type for one debtor and one export mailing type by passing a WHERE clause
       ' to GetDebtorCommsDetails and taking EmailTypeID from the result. 0 is returned when an
       ' exception is caught.
       Dim lEmailTypeID As Long = 0

       Try
           lEmailTypeID = clsDebtorCommsDetails.GetDebtorCommsDetails(" WHERE [DebtorID] = " & lDebtorID & " AND ExportMailingTypeID =  " & lExportMailingTypeID, typConnection).EmailTypeID

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return lEmailTypeID
   End Function
   '........................................................................................................
   Public Shared Function AttachConsignmentListWithInvoiceForEmailing(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As Boolean
       ' Loads the invoice only to get its customer ID, then loads that debtor with
       ' bLoadDebtorOnly True to skip the address, telephone and email queries. Only a flag value
       ' of exactly 1 counts as True.
       Dim bSendList As Boolean = False
       Try
           bSendList = clsDebtor.GetDebtor(clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection).CustID, typConnection, True).AttachConnoteListToInvoiceEmail = 1
       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try
       Return bSendList
   End Function

   ''' <summary>
   ''' Same path as the consignment list check above, testing AttachInvoiceSummary = 1 instead.
   ''' False is returned when the debtor is not found or an exception occurs.
   ''' </summary>
   Public Shared Function AttachInvoiceSummaryWithInvoiceForEmailing(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As Boolean
       Dim bSendList As Boolean = False

       Try
           bSendList = clsDebtor.GetDebtor(clsInvoice.GetInvoiceDetail(lInvoiceID, typConnection).CustID, typConnection, True).AttachInvoiceSummary = 1
       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return bSendList
   End Function

   ''' <summary>
   ''' Reads only the Logo column for one debtor, without the language join or the rest of the row.
   ''' Nothing is returned for a missing debtor, a NULL logo, a database error or an exception.
   ''' </summary>
   Public Shared Function GetDebtorLogo(ByVal iDebtorID As Integer, ByVal typConnection As clsConnectionVars) As Image
       Dim typLogo As Image = Nothing

       Try
           Dim sSQL As String = ""
           Dim typLogoData As DataSet

           sSQL = "SELECT Logo FROM Debtor WHERE ID = " & iDebtorID
           typLogoData = typConnection.dbcConnector.GetDataSet(sSQL)

           Select Case typConnection.dbcConnector.DatasetIsEmpty(typLogoData)
           Case TrueFalseErrorType.Error
               Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
               Return Nothing
           Case TrueFalseErrorType.True
               Return Nothing
           Case TrueFalseErrorType.False
               ' The bytes are converted to an Image only when the column is not NULL. Otherwise
               ' typLogo stays Nothing.
               If Not IsDBNull(typLogoData.Tables(0).Rows(0).Item("Logo")) Then typLogo = clsImages.BytesToImage(typLogoData.Tables(0).Rows(0).Item("Logo"), typConnection)
           End Select

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
       End Try

       Return typLogo
   End Function


   ''' <summary>
   ''' Returns the IDs of the debtors whose ParentID equals lDebtorID, in the order the query
   ''' returns them. Nothing is returned when the query reports an error or an exception is caught.
   ''' Callers must therefore check for Nothing, apart from the empty-list case.
   ''' </summary>
   Public Shared Function GetDebtorChildList(ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As List(Of Long)

       Try
           Dim sSQL As String = ""
           Dim typData As DataSet
           Dim lDebtorIDList As New List(Of Long)

           sSQL = "SELECT ID FROM Debtor WHERE ParentID = " & lDebtorID
           typData = typConnection.dbcConnector.GetDataSet(sSQL)

           ' Only the Error outcome is handled. Otherwise the loop runs over the first table's
           ' rows, so a parent with no children yields an empty list rather than Nothing.
           Select Case typConnection.dbcConnector.DatasetIsEmpty(typData)
           Case TrueFalseErrorType.Error
               Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
               Return Nothing
           End Select

           For Each row As DataRow In typData.Tables(0).Rows()
               ' Each ID is taken from the row's ID column, so the list mirrors the query result
               ' row by row.
               lDebtorIDList.Add(row("ID"))
           Next
           Return lDebtorIDList

       Catch ex As Exception
           Call typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
           Return Nothing
       End Try
   End Function
End Class
