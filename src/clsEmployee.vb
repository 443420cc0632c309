' Reads, inserts and updates employee records together with their address, email addresses and
' telephone numbers, and answers code, name and ID lookups for a text box through iGetDetails.
' Reads go through GetSQL_Employee, which joins Employee to Employee_ML for the current language,
' and then through Populate_Employee, which copies a result row into a cls_Employee. Saves open a
' transaction on the shared connector and save the address first, because its new ID goes into the
' employee row. They then run batches made by concatenating SQL from the GetSQL_ builders with the
' email and telephone SQL, and commit or roll back as one unit. Every method reports errors
' through the connection's Err_Handler instead of throwing.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums

''' <summary>
''' All members except GetDetails are Shared and take the connection and handler as a
''' clsConnectionVars argument, so the class keeps no state of its own; GetDetails is an instance
''' method because the iGetDetails interface requires it, and it uses the handler's DatabaseObject
''' instead.
''' </summary>
Public Class clsEmployee
   Implements iGetDetails

#Region " Functions / Subroutines "


   ''' <summary>
   ''' Copies row lRow of the first table into a new cls_Employee; when the dataset is empty or the
   ''' connector reports an error, the object comes back with its defaults, so callers cannot tell
   ''' "no row" from "blank employee" by the result alone.
   ''' </summary>
   Public Shared Function Populate_Employee(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_Employee

      Dim typEmployee As New cls_Employee

      Try

         ' DatasetIsEmpty is read here and elsewhere in this class as -1 for an error, 0 for rows
         ' present and 1 for no rows; only the 0 case loads data.
         Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Case -1
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            Case -0
               'load result into class
               With dtsDataset.Tables(0).Rows(lRow)
                  typEmployee.ID = .Item("ID")
                  typEmployee.EmployeeNo = .Item("EmployeeNo").ToString
                  typEmployee.Name = .Item("Name").ToString
                  ' A NULL LastUpdated is skipped so the property keeps its default instead of
                  ' failing on a DBNull conversion.
                  If Not (IsDBNull(.Item("LastUpdated"))) Then
                     typEmployee.LastUpdated = .Item("LastUpdated")
                  End If
                  typEmployee.Active = .Item("Active")
                  typEmployee.LastUserID = .Item("LastUserID")
                  ' Any stored value other than Yes, including No or an unexpected number, is
                  ' normalised to No.
                  If .Item("IsCounterStaff") = YesNoType.Yes Then
                     typEmployee.IsCounterStaff = YesNoType.Yes
                  Else
                     typEmployee.IsCounterStaff = YesNoType.No
                  End If
                  typEmployee.SalesmanID = .Item("SalesmanID")
                  typEmployee.EmployeeTypeID = .Item("EmployeeTypeID")
                  typEmployee.AddressID = .Item("AddressID")
                  typEmployee.PricingDebtorID = .Item("PricingDebtorID")
                  typEmployee.CardNumber = .Item("CardNumber").ToString
                  typEmployee.MaxDiscount = .Item("MaxDiscount")
                  typEmployee.DefaultWarehouseID = .Item("DefaultWarehouseID")
                  typEmployee.DefaultDepotID = .Item("DefaultDepotID")
               End With

         End Select

      Catch ex As Exception
         ' A conversion failure on any column lands here after earlier properties were already
         ' set, so the returned object can be partly filled.
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return typEmployee

   End Function

   ''' <summary>
   ''' Saves an existing employee in one transaction: address first, then one batch holding the
   ''' email SQL, the telephone SQL and the employee UPDATE, then the multilingual row when needed.
   ''' Returns True only when every step and the commit succeed; on any failure the transaction is
   ''' rolled back and the error is reported.
   ''' </summary>
   Public Shared Function UpdateEmployee(ByVal typEmployee As cls_Employee, _
                                         ByVal eMode As enumFormOpeningMode, _
                                         ByVal typConnection As clsConnectionVars) As Boolean

      'PURPOSE: Update the record with details on the screen along with Email Addresses and Telephone Numbers
      'PARAMETERS: typEmployee, eMode, typConnection

      Dim bOK As Boolean = False

      Try
         Dim sSQL As String = ""

         ' The transaction must be open before SaveAddress runs, so that the address save is
         ' rolled back along with the rest when a later step fails.
         typConnection.dbcConnector.BeginTransaction()

         'Update / Insert Address record and get ID
         typEmployee.AddressID = clsAddress.SaveAddress(typEmployee.EmployeeAddress, typConnection)

         ' SaveAddress returns the address ID, and a negative value is treated as failure; a
         ' result of 0 or more lets the save continue and is written into the employee row.
         If typEmployee.AddressID > -1 Then
            bOK = True
         End If

         If bOK = True Then
            'Save Email addresses
            sSQL = sSQL & SaveEmails(typEmployee, typConnection, eMode) & vbNewLine

            'Save Telephone numbers
            sSQL = sSQL & SaveTelephoneNumbers(typEmployee, typConnection, eMode) & vbNewLine

            'Save or update the main record
            If sysInfo.MultiLingualDisplayOnly Or _
               (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
               ' Only the default-language text lives in the base table. So EmployeeNo and Name
               ' are written there when display-only multilingual mode is set or the user is on
               ' the default language; otherwise the NonML builder leaves those two columns out.
               sSQL = sSQL & GetSQL_Update_Employee(typEmployee, typConnection)
            Else
               sSQL = sSQL & GetSQL_Update_Employee_NonML(typEmployee, typConnection)
            End If
            ' The email and telephone statements run in the same batch as the employee UPDATE. A
            ' failure in any of them fails the whole batch and leads to the rollback below.
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
         End If


         If bOK = True Then
            ' This condition is the exact complement of the one used to choose the builder above
            ' (Not A And Not B equals Not (A Or B)). The EmployeeNo and Name left out of the base
            ' update are therefore written to Employee_ML here, within the same transaction.
            If Not sysInfo.MultiLingualDisplayOnly And _
               Not (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
               bOK = clsEmployee_ML.Update_Employee_ML(typEmployee, typConnection)
            End If
         End If

         'Commit or rollback transaction
         If bOK = True Then
            ' Commit is attempted only after every step has succeeded; a failed commit also sets
            ' bOK to False and falls through to the rollback.
            bOK = typConnection.dbcConnector.CommitTransaction
         End If

         ' One rollback path covers a negative address ID, a failed batch, a failed multilingual
         ' update and a failed commit; the connector's stored error is what gets reported.
         If bOK = False Then
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         End If

      Catch ex As Exception
         ' Exceptions thrown after BeginTransaction are rolled back here as well, so no partial
         ' address or child rows are left behind.
         typConnection.dbcConnector.RollbackTransaction()
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
         bOK = False
      End Try

      Return bOK

   End Function

   ''' <summary>
   ''' Inserts a new employee in two batches inside one transaction. The first batch inserts the
   ''' Employee row so its identity can be read, and the second inserts the email addresses and
   ''' telephone numbers that reference that new ID.
   ''' </summary>
   Public Shared Function InsertEmployee(ByVal typEmployee As cls_Employee, _
                                         ByVal typConnection As clsConnectionVars) As Boolean
      'PURPOSE: Insert the record with details on the screen along with Email Addresses and Telephone Numbers
      'PARAMETERS: typEmployee -  The Employee to insert
      Dim bOK As Boolean = False

      Try
         Dim sSQL As String = ""

         'Start transaction
         typConnection.dbcConnector.BeginTransaction()

         'Update / Insert Address record and get ID
         typEmployee.AddressID = clsAddress.SaveAddress(typEmployee.EmployeeAddress, typConnection)

         If typEmployee.AddressID > -1 Then
            bOK = True
         End If

         'Insert the Employee record
         If bOK = True Then
            sSQL = GetSQL_Insert_Employee(typEmployee, typConnection)
            ' The employee INSERT must run on its own so that the connector's Identity returns
            ' this row's ID before the child SQL is built.
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
         End If

         'Save Email addresses and telephone Numbers
         If bOK = True Then
            ' The new key is written back into the caller's object, so after a successful insert
            ' typEmployee.ID holds the database ID; it is not reset if a later step rolls back.
            typEmployee.ID = typConnection.dbcConnector.Identity

            ' Declares the @EmployeeID variable that SaveEmails and SaveTelephoneNumbers reference
            ' in DT_INSERT mode. For example, an identity of 57 produces "SET @EmployeeID = 57"
            ' ahead of the child statements.
            sSQL = " DECLARE @EmployeeID as BigInt " & vbNewLine
            sSQL = sSQL & " SET @EmployeeID = " & typEmployee.ID & vbNewLine

            'Save Email addresses
            sSQL = sSQL & SaveEmails(typEmployee, typConnection) & vbNewLine

            'Save Telephone numbers
            sSQL = sSQL & SaveTelephoneNumbers(typEmployee, typConnection) & vbNewLine

            'Execute Transaction
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
         End If

         'Commit or rollback transaction
         If bOK = True Then
            bOK = typConnection.dbcConnector.CommitTransaction
         End If

         If bOK = False Then
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         End If

      Catch ex As Exception
         typConnection.dbcConnector.RollbackTransaction()
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
         bOK = False
      End Try

      Return bOK

   End Function

   ''' <summary>
   ''' Builds, without running it, the SQL that saves every email address of the employee, tagging
   ''' each one with the EMPLOYEE reference type and the employee's ID. The default mode DT_INSERT
   ''' is what InsertEmployee relies on. An empty array gives an empty string.
   ''' </summary>
   Public Shared Function SaveEmails(ByVal typEmployee As cls_Employee, ByVal typConnection As clsConnectionVars, _
                                     Optional ByVal eMode As enumFormOpeningMode = enumFormOpeningMode.DT_INSERT) As String
      Dim sSQL As String = ""

      Try
         'Insert or update Email addresses
         For lCount As Integer = 0 To typEmployee.EmailAddresses.Length - 1
            With typEmployee.EmailAddresses(lCount)
               ' An employee with no ID yet cannot own existing email rows, so each child ID is
               ' cleared to 0 in that case.
               If typEmployee.ID = 0 Then
                  .ID = 0
               End If
               .ReferenceType = ReferenceType.EMPLOYEE
               .ReferenceID = typEmployee.ID

               ' In insert mode the reference is written into the SQL as the batch variable
               ' @EmployeeID rather than as a literal ID, which ties the children to the DECLARE
               ' that InsertEmployee puts at the top of its batch.
               If eMode = enumFormOpeningMode.DT_INSERT Then
                  ._SQL_ReferenceID = "@EmployeeID"
               End If
            End With

            sSQL = sSQL & clsEmail.GetSQL_SaveEmail(typEmployee.EmailAddresses(lCount), typConnection)
         Next

      Catch ex As Exception
         ' On failure the partial SQL is replaced by a call to LogCriticalError carrying this
         ' method's name, so the caller's batch does not run half-built statements.
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sSQL
   End Function

   Public Shared Function SaveTelephoneNumbers(ByVal typEmployee As cls_Employee, ByVal typConnection As clsConnectionVars, _
                                               Optional ByVal eMode As enumFormOpeningMode = enumFormOpeningMode.DT_INSERT) As String
      Dim sSQL As String = ""

      Try
         'Insert or update Telephone numbers
         For lCount As Integer = 0 To typEmployee.TelephoneNumbers.Length - 1
            With typEmployee.TelephoneNumbers(lCount)
               If typEmployee.ID = 0 Then
                  .ID = 0
               End If
               .ReferenceType = ReferenceType.EMPLOYEE
               .ReferenceID = typEmployee.ID

               If eMode = enumFormOpeningMode.DT_INSERT Then
                  ._SQL_ReferenceID = "@EmployeeID"
               End If
            End With

            sSQL = sSQL & clsTelephone.GetSQL_SaveTelephone(typEmployee.TelephoneNumbers(lCount), typConnection)
         Next

      Catch ex As Exception
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sSQL
   End Function

   ''' <summary>
   ''' Returns True when another employee already has this EmployeeNo. lExceptID lets an edited
   ''' record ignore itself; passing 0 checks every row. Returns False when no match is found, and
   ''' also after any error.
   ''' </summary>
   Public Shared Function IsExist_Employee(ByVal sEmployeeNo As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
      'PURPOSE: To check the new validy of the code used
      'PARAMETERS: sEmployeeNo - check the records supplied for existence
      Dim dtsData As DataSet
      Dim sSQL As String = ""
      Dim sSearch As String = ""

      Try
         ' For example, EmployeeNo "E100" with lExceptID 12 gives "WHERE EmployeeNo = <Str2SQL of
         ' E100> AND ID <> 12". This clause filters the derived table from GetSQL_Employee, so it
         ' matches the language-resolved EmployeeNo.
         sSearch = "WHERE EmployeeNo = " & typConnection.dbcConnector.Str2SQL(sEmployeeNo) & _
                   "  AND ID <> " & lExceptID

         sSQL = GetSQL_Employee(typConnection, sSearch)


         dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

         ' Rows present (0) means the number is taken; no rows (1) means it is free; an error (-1)
         ' is reported and falls through to return False.
         Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
            Case -1
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Case -0
               Return True
            Case 1
               Return False
         End Select

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return False
   End Function

   ''' <summary>
   ''' Builds the INSERT for one employee. The column list and the VALUES list must keep the same
   ''' order, so a new column has to be added at the same position in both. Strings go through
   ''' Str2SQL, while numeric and enum fields are concatenated as they are.
   ''' </summary>
   Public Shared Function GetSQL_Insert_Employee(ByVal typEmployee As cls_Employee, ByVal typConnection As clsConnectionVars) As String
      'PURPOSE: Create the Insert SQL
      'PARAMETERS:
      '       typEmployee  - The Employee to insert.

      Dim sSQL As String = ""
      Dim typP As cls_Employee

      Try
         typP = typEmployee

         sSQL = " INSERT INTO [Employee] "
         sSQL = sSQL & " ( "
         sSQL = sSQL & "  [EmployeeNo] "
         sSQL = sSQL & ", [Name] "
         sSQL = sSQL & ", [IsCounterStaff] "
         sSQL = sSQL & ", [SalesmanID] "
         sSQL = sSQL & ", [EmployeeTypeID] "
         sSQL = sSQL & ", [AddressID] "
         sSQL = sSQL & ", [Active] "
         sSQL = sSQL & ", [LastUpdated] "
         sSQL = sSQL & ", [LastUserID] "
         sSQL = sSQL & ", [PricingDebtorID] "
         sSQL = sSQL & ", [CardNumber] "
         sSQL = sSQL & ", [MaxDiscount] "
         sSQL = sSQL & ", [DefaultWarehouseID] "
         sSQL = sSQL & ", [DefaultDepotID] "
         sSQL = sSQL & " ) "


         sSQL = sSQL & " VALUES "
         sSQL = sSQL & " ( "
         sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(typP.EmployeeNo)
         sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(typP.Name)
         sSQL = sSQL & ", " & typP.IsCounterStaff
         sSQL = sSQL & ", " & typP.SalesmanID
         sSQL = sSQL & ", " & typP.EmployeeTypeID
         sSQL = sSQL & ", " & typP.AddressID
         sSQL = sSQL & ", " & typP.Active
         ' LastUpdated is stamped with the database server's getdate() rather than any value held
         ' in the object.
         sSQL = sSQL & ", getdate() "
         sSQL = sSQL & ", " & typP.LastUserID
         sSQL = sSQL & ", " & typP.PricingDebtorID
         sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(typP.CardNumber)
         sSQL = sSQL & ", " & typP.MaxDiscount
         sSQL = sSQL & ", " & typP.DefaultWarehouseID
         sSQL = sSQL & ", " & typP.DefaultDepotID
         sSQL = sSQL & " ) "

      Catch ex As Exception
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sSQL
   End Function

   ''' <summary>
   ''' Builds a full UPDATE of every editable column for the row whose ID equals typEmployee.ID,
   ''' including EmployeeNo and Name; UpdateEmployee uses it only in the default-language or
   ''' display-only case.
   ''' </summary>
   Public Shared Function GetSQL_Update_Employee(ByVal typEmployee As cls_Employee, ByVal typConnection As clsConnectionVars) As String
      'PURPOSE: Create the Update SQL
      'PARAMETERS:
      '       typEmployee  - The Employee to update.

      Dim sSQL As String = ""
      Dim typP As cls_Employee

      Try
         typP = typEmployee

         sSQL = " UPDATE [Employee] "
         sSQL = sSQL & " SET "
         sSQL = sSQL & "  [EmployeeNo] = " & typConnection.dbcConnector.Str2SQL(typP.EmployeeNo)
         sSQL = sSQL & ", [Name] = " & typConnection.dbcConnector.Str2SQL(typP.Name)
         sSQL = sSQL & ", [IsCounterStaff] = " & typP.IsCounterStaff
         sSQL = sSQL & ", [SalesmanID] = " & typP.SalesmanID
         sSQL = sSQL & ", [EmployeeTypeID] = " & typP.EmployeeTypeID
         sSQL = sSQL & ", [AddressID] = " & typP.AddressID
         sSQL = sSQL & ", [Active] = " & typP.Active
         sSQL = sSQL & ", [LastUpdated] = getdate() "
         sSQL = sSQL & ", [LastUserID] = " & typP.LastUserID
         sSQL = sSQL & ", [PricingDebtorID] = " & typP.PricingDebtorID
         sSQL = sSQL & ", [CardNumber] = " & typConnection.dbcConnector.Str2SQL(typP.CardNumber)
         sSQL = sSQL & ", [MaxDiscount] = " & typP.MaxDiscount
         sSQL = sSQL & ", [DefaultWarehouseID] = " & typP.DefaultWarehouseID
         sSQL = sSQL & ", [DefaultDepotID] = " & typP.DefaultDepotID
         sSQL = sSQL & " WHERE "
         sSQL = sSQL & " [ID] "
         sSQL = sSQL & " = "
         sSQL = sSQL & typP.ID


      Catch ex As Exception
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sSQL
   End Function
   ''' <summary>
   ''' Same UPDATE as GetSQL_Update_Employee without EmployeeNo and Name. When a non-default
   ''' language is being edited, those two values are saved by clsEmployee_ML instead of overwriting
   ''' the base table's default-language text.
   ''' </summary>
   Public Shared Function GetSQL_Update_Employee_NonML(ByVal typEmployee As cls_Employee, ByVal typConnection As clsConnectionVars) As String
      'PURPOSE: Create the Update SQL when on a non-default Field in a Multilingual System.
      '         This prevents updated the Base table which has no effect when in ML land.
      'PARAMETERS:
      '       typEmployee  - The Employee to update.

      Dim sSQL As String = ""
      Dim typP As cls_Employee

      Try
         typP = typEmployee

         sSQL = " UPDATE [Employee] "
         sSQL = sSQL & " SET "
         sSQL = sSQL & "  [IsCounterStaff] = " & typP.IsCounterStaff
         sSQL = sSQL & ", [SalesmanID] = " & typP.SalesmanID
         sSQL = sSQL & ", [EmployeeTypeID] = " & typP.EmployeeTypeID
         sSQL = sSQL & ", [AddressID] = " & typP.AddressID
         sSQL = sSQL & ", [Active] = " & typP.Active
         sSQL = sSQL & ", [LastUpdated] = getdate() "
         sSQL = sSQL & ", [LastUserID] = " & typP.LastUserID
         sSQL = sSQL & ", [PricingDebtorID] = " & typP.PricingDebtorID
         sSQL = sSQL & ", [CardNumber] = " & typConnection.dbcConnector.Str2SQL(typP.CardNumber)
         sSQL = sSQL & ", [MaxDiscount] = " & typP.MaxDiscount
         sSQL = sSQL & ", [DefaultWarehouseID] = " & typP.DefaultWarehouseID
         sSQL = sSQL & ", [DefaultDepotID] = " & typP.DefaultDepotID
         sSQL = sSQL & " WHERE "
         sSQL = sSQL & " [ID] "
         sSQL = sSQL & " = "
         sSQL = sSQL & typP.ID


      Catch ex As Exception
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sSQL
   End Function

   ''' <summary>
   ''' Builds only the DELETE of the Employee row by ID; the address, email and telephone rows are
   ''' not touched by this SQL.
   ''' </summary>
   Public Shared Function GetSQL_Delete_Employee(ByVal typEmployee As cls_Employee, ByVal typConnection As clsConnectionVars) As String
      'PURPOSE: Create the Delete SQL
      'PARAMETERS:
      '       typEmployee  - The Employee to delete.

      Dim sSQL As String = ""

      Try
         sSQL = " DELETE [Employee] "
         sSQL = sSQL & " WHERE "
         sSQL = sSQL & " [ID] = " & typEmployee.ID

      Catch ex As Exception
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sSQL
   End Function

   ''' <summary>
   ''' Returns the employee columns as a derived table named Employee. EmployeeNo and Name come from
   ''' GetSQL_MLField for the current language, joined to Employee_ML by employee and language. The
   ''' optional sCondition is appended after the closing alias, so it must start with WHERE or ORDER
   ''' BY and must use the derived table's column names.
   ''' </summary>
   Public Shared Function GetSQL_Employee(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
      Dim sSQL As String = ""

      Try
         sSQL = "SELECT * FROM ( "

         sSQL = sSQL & " SELECT "
         sSQL = sSQL & "  [Employee].[ID] "
         sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "EmployeeNo", "Employee", "Employee_ML", "EmployeeNo")
         sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "Employee", "Employee_ML", "Name")
         sSQL = sSQL & ", [Employee].[LastUpdated] "
         sSQL = sSQL & ", [Employee].[Active] "
         sSQL = sSQL & ", [Employee].[LastUserID] "
         sSQL = sSQL & ", [Employee].[IsCounterStaff] "
         sSQL = sSQL & ", [Employee].[SalesmanID] "
         sSQL = sSQL & ", [Employee].[EmployeeTypeID] "
         sSQL = sSQL & ", [Employee].[AddressID] "
         sSQL = sSQL & ", [Employee].[PricingDebtorID] "
         sSQL = sSQL & ", [Employee].[CardNumber] "
         sSQL = sSQL & ", [Employee].[MaxDiscount] "
         sSQL = sSQL & ", [Employee].[DefaultWarehouseID] "
         sSQL = sSQL & ", [Employee].[DefaultDepotID] "
         sSQL = sSQL & " FROM [Employee] "
         sSQL = sSQL & " LEFT JOIN [Employee_ML] ON ([Employee_ML].[EmployeeID] = [Employee].[ID] "
         ' LEFT JOIN keeps employees that have no Employee_ML row for this language, so a missing
         ' translation does not hide the employee.
         sSQL = sSQL & " AND [Employee_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
         sSQL = sSQL & " ) AS Employee "

         ' The condition text is appended exactly as given, so callers must supply any needed
         ' leading space and escape any values they embed.
         sSQL = sSQL & sCondition

      Catch ex As Exception
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sSQL

   End Function

   ''' <summary>
   ''' Loads one full employee by ID, delegating to the clause overload. For example, ID 42 gives
   ''' the clause " WHERE [ID] = 42" against the derived table. When no row matches, a blank
   ''' cls_Employee is returned.
   ''' </summary>
   Public Shared Function GetEmployee(ByVal lEmployeeID As Long, _
                                      ByVal typConnection As clsConnectionVars) As cls_Employee
      Dim typEmployee As New cls_Employee

      Try
         typEmployee = GetEmployee(" WHERE [ID] = " & lEmployeeID, typConnection)

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return typEmployee

   End Function

   ''' <summary>
   ''' Loads the first employee matching sSearchClause through GetSQL_Employee and
   ''' Populate_Employee; extra matching rows are ignored. Set bLoadEmployeeOnly to True to skip the
   ''' address, telephone and email queries.
   ''' </summary>
   Public Shared Function GetEmployee(ByVal sSearchClause As String, _
                                      ByVal typConnection As clsConnectionVars, _
                                      Optional ByVal bLoadEmployeeOnly As Boolean = False) As cls_Employee

      Dim typEmployee As New cls_Employee
      Dim dtsData As DataSet
      Dim sSQL As String = ""

      Try

         sSQL = GetSQL_Employee(typConnection, sSearchClause)

         dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

         Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

            Case -1
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)


            Case -0
               'load result into class
               typEmployee = Populate_Employee(dtsData, typConnection)
               ' The related data is fetched only after Populate_Employee has set AddressID and
               ' ID, because those values are the keys for these three lookups.
               If bLoadEmployeeOnly = False Then
                  clsAddress.GetAddress(typConnection, typEmployee.AddressID, typEmployee.EmployeeAddress)
                  typEmployee.TelephoneNumbers = clsTelephone.Populate_Telephone(typConnection, ReferenceType.EMPLOYEE, typEmployee.ID)
                  typEmployee.EmailAddresses = clsEmail.Populate_Email(typConnection, ReferenceType.EMPLOYEE, typEmployee.ID)
               End If

         End Select

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      Return typEmployee

   End Function

   ''' <summary>
   ''' Reads only the SalesmanID column for one employee straight from the base table. It returns 0
   ''' when the employee is missing or an error occurs, so 0 cannot be told apart from a real
   ''' salesman ID of 0.
   ''' </summary>
   Public Shared Function GetSalesmanID(ByVal lEmployeeID As Long, _
                                        ByVal typConnection As clsConnectionVars) As Long

      Dim lSalesmanID As Long = 0
      Dim dtsData As DataSet
      Dim sSQL As String = ""

      Try

         sSQL = "SELECT [SalesmanID] FROM [Employee] WHERE [ID] = " & lEmployeeID
         dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

         Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)

            Case -1
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)


            Case -0
               lSalesmanID = dtsData.Tables(0).Rows(0).Item("SalesmanID")
         End Select

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try

      'and return
      Return lSalesmanID

   End Function

   ''' <summary>
   ''' Lookup for the text box. sCode, sDescription and lID are both inputs and outputs: the search
   ''' reads sCode for a code search, sDescription for a name search or lID for an ID search, and
   ''' all three are overwritten only when exactly one row matches.
   ''' </summary>
   Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
      'PURPOSE: Carry out a Value Search / List Search or Exact Identity Search
      'PARAMETERS:
      '           sSearch1 : The first Search Field
      '           sSearch2 : The second Search Field
      '           eSearch  : The Type of Search : eSearchField
      '           chlHandler.  : CentralHandlerLibrary
      'RETURNS: EXACT IDENTITY SEARCH: T/F
      '         VALUE SEARCH: True if Unique and False if not unique
      '         LIST SEARCH : True - Row Selected, False - No Row Selected

      Dim dtsDataset As DataSet
      Dim sSQL As String = ""

      Try

         'GET THE SQL
         '***********
         If eSearch <> eSearchField.ID Then
            ' Code and name searches wrap the query in SELECT TOP 2, so that uniqueness can be
            ' judged by fetching at most two rows instead of counting all matches.
            sSQL = sSQL & " SELECT TOP 2 * FROM ("
         End If
         sSQL = sSQL & " SELECT "
         sSQL = sSQL & "  [Employee].[ID] "
         sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "EmployeeNo", "Employee", "Employee_ML", "EmployeeNo")
         sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Name", "Employee", "Employee_ML", "Name")
         sSQL = sSQL & " FROM [Employee] "
         sSQL = sSQL & " LEFT JOIN [Employee_ML] ON ([Employee_ML].[EmployeeID] = [Employee].[ID]"
         sSQL = sSQL & " AND [Employee_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & ") " & vbNewLine

         If eSearch = eSearchField.ID Then
            ' An ID search filters the base table directly, with no TOP or derived-table wrapper.
            sSQL = sSQL & " WHERE [Employee].[ID] = " & lID
         Else
            sSQL = sSQL & " ) As [Employee] "
            'Search on the first Search value
            sSQL = sSQL & " WHERE "
            Select Case eSearch
               Case eSearchField.Code
                  sSQL = sSQL & " EmployeeNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)

               Case eSearchField.Description
                  sSQL = sSQL & " Name = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
            End Select
         End If

         'GET THE ROW
         '***********
         dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)
         Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)

            Case -1
               chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
               Return False

            Case 1
               'No record
               Return False

            Case -0
               ' Two rows back from a TOP 2 search means the code or name is not unique, so False
               ' is returned and the ByRef values are left as they were.
               If dtsDataset.Tables(0).Rows.Count > 1 Then
                  Return False
               End If

               'LOAD the fields with Data from the row
               sCode = dtsDataset.Tables(0).Rows(0).Item("EmployeeNo").ToString
               ' The EmployeeNo and Name returned are the language-resolved values from
               ' GetSQL_MLField, not necessarily the base-table text.
               sDescription = dtsDataset.Tables(0).Rows(0).Item("Name").ToString
               lID = dtsDataset.Tables(0).Rows(0).Item("ID")

               Return True

         End Select

      Catch ex As Exception
         chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

      End Try

      ' Reached only after an exception, because every Select branch above returns on its own.
      Return False
   End Function

#End Region ' Functions / Subroutines

End Class
