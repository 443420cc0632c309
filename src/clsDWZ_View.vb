''' <summary>
''' Maps rows of the [DWZ_View] table to cls_DWZ_View objects and keeps a database view, named
''' cls_DWZ_View.Prefix plus the record's Name, in step with each insert or update. Reads build a
''' SELECT with GetSQL_DWZ_View, fetch it through the shared dbcConnector, and copy the first row
''' with Populate_DWZ_View. Writes open a transaction on that same connector and run the generated
''' INSERT or UPDATE. They then issue CREATE VIEW or ALTER VIEW with the stored SQL_Statement as the
''' view body, and commit only when every step returned True. Each public method catches exceptions
''' and reports them through chlHandler.Err_Handler, so callers get a default object, False or a
''' string instead of an exception.
''' </summary>
Public Class clsDWZ_View

   ''' <summary>
   ''' Copies one row of the first table into a new cls_DWZ_View; iRow picks the row and defaults to
   ''' 0. An out-of-range iRow throws inside the Try before any field is set, so the caller gets the
   ''' untouched new object.
   ''' </summary>
   Public Shared Function Populate_DWZ_View(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, _
                                         Optional ByVal iRow As Integer = 0) As cls_DWZ_View

      Dim typReturnParameter As New cls_DWZ_View

      Try
         With typConnection.dbcConnector
            ' DatasetIsEmpty gives three outcomes: Error when the check failed, False when rows
            ' exist, True when there are none.
            Select Case .DatasetIsEmpty(dtsDataset)
               Case DBConnector.TrueFalseErrorType.Error
                  typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                       .GetErrorException, MsgBoxStyle.Critical)
               Case DBConnector.TrueFalseErrorType.False

                  With dtsDataset.Tables(0).Rows(iRow)
                     ' CLng throws on a DBNull here, in EnteredByID or in LastUserID, which ends
                     ' in the Catch with later fields left unset; text columns read DBNull as an
                     ' empty string through ToString.
                     typReturnParameter.ID = CLng(.Item("ID"))
                     typReturnParameter.Name = .Item("Name").ToString()
                     typReturnParameter.Description = .Item("Description").ToString()
                     typReturnParameter.SQL_Statement = .Item("SQL_Statement").ToString()
                     typReturnParameter.Notes = .Item("Notes").ToString()
                     typReturnParameter.EnteredByID = CLng(.Item("EnteredByID"))
                     typReturnParameter.LastUserID = CLng(.Item("LastUserID"))
                     ' The two date columns are the only guarded ones; a null keeps the property
                     ' at whatever value a new object starts with.
                     If Not IsDBNull(.Item("LastUpdated")) Then typReturnParameter.LastUpdated = CDate(.Item("LastUpdated"))
                     If Not IsDBNull(.Item("DateEntered")) Then typReturnParameter.DateEntered = CDate(.Item("DateEntered"))
                  End With
               ' An empty result is not treated as an error; the returned object simply keeps its
               ' starting values.
               Case DBConnector.TrueFalseErrorType.True
            End Select

         End With

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

      Return typReturnParameter

   End Function

   ''' <summary>
   ''' Saves the record and renames or redefines its view as one transaction. It returns True only
   ''' if the UPDATE, an optional DROP, the CREATE or ALTER and the commit all succeed.
   ''' </summary>
   Public Shared Function UpdateDWZ_View(ByVal typDWZ_View As cls_DWZ_View, ByVal typConnection As clsConnectionVars) As Boolean

      Dim bReturnValue As Boolean = False

      Try
         Dim sSQL As String = ""

         ' The stored record is read before the transaction starts so its old Name is known and a
         ' renamed record's old view can be dropped.
         Dim typOldView As cls_DWZ_View = GetDWZ_View(typDWZ_View.ID, typConnection)

         With typConnection.dbcConnector
            .BeginTransaction()

            sSQL = GetSQL_Update_DWZ_View(typDWZ_View, typConnection)

            ' An empty string means a validation check in GetSQL_Update_DWZ_View failed and was
            ' already reported, so the transaction just opened is rolled back.
            If sSQL.Trim = "" Then
               .RollbackTransaction()
               Return False
            End If

            bReturnValue = .ExecTransaction(sSQL)

            ' Example: old Name "Sales", new Name "Sales2"; Prefix & "Sales" is dropped if
            ' present, and below CREATE is chosen because Prefix & "Sales2" does not exist yet.
            If bReturnValue AndAlso typOldView.Name <> "" AndAlso typOldView.Name <> typDWZ_View.Name _
               AndAlso ViewExists_InDB(cls_DWZ_View.Prefix & typOldView.Name, typConnection) Then
               bReturnValue = .ExecSQL("DROP VIEW " & QuoteViewName(cls_DWZ_View.Prefix & typOldView.Name))
            End If

            ' Checking the database rather than the record lets the same code handle a rename, a
            ' first save and a view removed outside this class.
            If Not ViewExists_InDB(cls_DWZ_View.Prefix & typDWZ_View.Name, typConnection) Then
               sSQL = "CREATE VIEW "
            Else
               sSQL = "ALTER VIEW "
            End If

            ' The view name is bracket-quoted, but SQL_Statement is appended verbatim as the view
            ' body, so it must be a complete SELECT.
            sSQL &= QuoteViewName(cls_DWZ_View.Prefix & typDWZ_View.Name) & " AS " & typDWZ_View.SQL_Statement

            ' Each step runs only if every earlier one returned True, so the first failure skips
            ' the rest and falls through to the rollback below.
            If bReturnValue Then
               bReturnValue = .ExecSQL(sSQL)
            End If
            If bReturnValue Then
               bReturnValue = .CommitTransaction()
            End If

            If Not bReturnValue Then
               .RollbackTransaction()
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    .GetErrorException, MsgBoxStyle.Critical)
            End If


         End With

      Catch ex As Exception
         ' Any exception rolls back the open transaction before it is reported.
         typConnection.dbcConnector.RollbackTransaction()
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

      Return (bReturnValue)

   End Function

   ''' <summary>
   ''' Inserts the record, writes the new ID onto the passed object, then creates or alters the
   ''' matching view and commits, all in one transaction.
   ''' </summary>
   Public Shared Function InsertDWZ_View(ByVal typDWZ_View As cls_DWZ_View, ByVal typConnection As clsConnectionVars) As Boolean

      Dim bReturnValue As Boolean = False

      Try
         Dim sSQL As String = ""

         With typConnection.dbcConnector
            .BeginTransaction()

            sSQL = GetSQL_Insert_DWZ_View(typDWZ_View, typConnection)

            If sSQL.Trim = "" Then
               .RollbackTransaction()
               Return False
            End If

            bReturnValue = .ExecTransaction(sSQL)

            If bReturnValue Then
               ' Identity() is read straight after the INSERT in the same transaction. The ID
               ' stays on the caller's object even if a later step rolls back.
               typDWZ_View.ID = .Identity()
            End If

            ' If a view with this name already exists in the database it is redefined with ALTER
            ' rather than failing on CREATE.
            If Not ViewExists_InDB(cls_DWZ_View.Prefix & typDWZ_View.Name, typConnection) Then
               sSQL = "CREATE VIEW "
            Else
               sSQL = "ALTER VIEW "
            End If

            sSQL &= QuoteViewName(cls_DWZ_View.Prefix & typDWZ_View.Name) & " AS " & typDWZ_View.SQL_Statement

            If bReturnValue Then
               bReturnValue = .ExecSQL(sSQL)
            End If
            If bReturnValue Then
               bReturnValue = .CommitTransaction()
            End If

            If Not bReturnValue Then
               .RollbackTransaction()
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    .GetErrorException, MsgBoxStyle.Critical)
               ' The connector's stored error is cleared once it has been reported.
               .ClearErrorException()
            End If


         End With

      Catch ex As Exception
         typConnection.dbcConnector.RollbackTransaction()
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

      Return (bReturnValue)

   End Function

   ''' <summary>
   ''' Builds the INSERT text. It returns an empty string, after reporting, when Name or
   ''' SQL_Statement is empty; both writers treat that empty string as the signal to abort.
   ''' </summary>
   Public Shared Function GetSQL_Insert_DWZ_View(ByVal typDWZ_View As cls_DWZ_View, _
                                                 ByVal typConnection As clsConnectionVars) As String

      Dim sReturnValue As String = ""

      Try
         With typDWZ_View
            If .Name = "" Then
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    "Name cannot be blank.", MsgBoxStyle.Critical)
               Return sReturnValue
            End If
            If .SQL_Statement = "" Then
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    "SQL_Statement cannot be empty.", MsgBoxStyle.Critical)
               Return sReturnValue
            End If
            sReturnValue = " INSERT INTO [DWZ_View] "
            sReturnValue &= " ( "

            sReturnValue &= "  [Name] "
            sReturnValue &= ", [Description] "
            sReturnValue &= ", [SQL_Statement] "
            sReturnValue &= ", [Notes] "
            sReturnValue &= ", [EnteredByID] "
            sReturnValue &= ", [LastUserID] "
            sReturnValue &= ", [LastUpdated] "
            sReturnValue &= ", [DateEntered] "

            sReturnValue &= " ) "
            sReturnValue &= " VALUES "
            sReturnValue &= " ( "

            ' Text columns go through Str2SQL, while the two user IDs are concatenated as plain
            ' numbers.
            sReturnValue &= "  " & typConnection.dbcConnector.Str2SQL(.Name)
            sReturnValue &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
            sReturnValue &= ", " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
            sReturnValue &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
            sReturnValue &= ", " & .EnteredByID
            sReturnValue &= ", " & .LastUserID
            ' Both LastUpdated and DateEntered take the server's getdate(); any dates set on the
            ' object are ignored.
            sReturnValue &= ", getdate() "
            sReturnValue &= ", getdate() "
            sReturnValue &= " ) "

         End With

      Catch ex As Exception
         ' On an exception the result is an EXEC LogCriticalError command naming this method, not
         ' an empty string. Callers that only test for an empty string will run that command
         ' instead.
         sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sReturnValue

   End Function

   ''' <summary>
   ''' Builds the UPDATE text keyed on ID. DateEntered is left out, so the first entry date
   ''' survives; LastUpdated is set to getdate().
   ''' </summary>
   Public Shared Function GetSQL_Update_DWZ_View(ByVal typDWZ_View As cls_DWZ_View, _
                                          ByVal typConnection As clsConnectionVars) As String

      Dim sReturnValue As String = ""

      Try
         With typDWZ_View
            If .Name = "" Then
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    "[Name] cannot be empty.", MsgBoxStyle.Critical)
               Return sReturnValue
            End If
            If .SQL_Statement = "" Then
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    "[SQL_Statement] cannot be empty.", MsgBoxStyle.Critical)
               Return sReturnValue
            End If
            ' Unlike the insert builder, this one also refuses an empty Notes.
            If .Notes = "" Then
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                    "[Notes] cannot be empty.", MsgBoxStyle.Critical)
               Return sReturnValue
            End If
            sReturnValue = " UPDATE [DWZ_View] "
            sReturnValue &= " SET "
            sReturnValue &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
            sReturnValue &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
            sReturnValue &= ", [SQL_Statement] = " & typConnection.dbcConnector.Str2SQL(.SQL_Statement)
            sReturnValue &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
            sReturnValue &= ", [EnteredByID] = " & .EnteredByID
            sReturnValue &= ", [LastUserID] = " & .LastUserID
            sReturnValue &= ", [LastUpdated] = getdate() "

            sReturnValue &= " WHERE "
            sReturnValue &= " [ID] "
            sReturnValue &= " = "
            ' The ID is appended as a number, e.g. ID 42 ends the statement with " WHERE [ID] =
            ' 42".
            sReturnValue &= .ID

         End With

      Catch ex As Exception
         sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sReturnValue

   End Function

   ''' <summary>
   ''' Builds a DELETE keyed only on ID; it does not touch the database view named after the record.
   ''' </summary>
   Public Shared Function GetSQL_Delete_DWZ_View(ByVal typDWZ_View As cls_DWZ_View, _
                                          ByVal typConnection As clsConnectionVars) As String

      Dim sReturnValue As String = ""

      Try

         sReturnValue = " DELETE [DWZ_View] "
         sReturnValue &= " WHERE "
         sReturnValue &= " [ID] = " & typDWZ_View.ID

      Catch ex As Exception
         sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sReturnValue

   End Function


   ''' <summary>
   ''' sCondition is appended verbatim after the FROM clause, so it must start with a keyword such
   ''' as WHERE or ORDER BY. An empty condition selects every row.
   ''' </summary>
   Public Shared Function GetSQL_DWZ_View(ByVal typConnection As clsConnectionVars, _
                                            Optional ByVal sCondition As String = "") As String

      Dim sReturnValue As String = ""

      Try

         sReturnValue = " SELECT "
         sReturnValue &= "  [ID] "
         sReturnValue &= ", [Name] "
         sReturnValue &= ", [Description] "
         sReturnValue &= ", [SQL_Statement] "
         sReturnValue &= ", [Notes] "
         sReturnValue &= ", [EnteredByID] "
         sReturnValue &= ", [LastUserID] "
         sReturnValue &= ", [LastUpdated] "
         sReturnValue &= ", [DateEntered] "
         sReturnValue &= " FROM [DWZ_View] "

         sReturnValue &= sCondition

      Catch ex As Exception
         sReturnValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

      Return sReturnValue

   End Function

   ''' <summary>
   ''' Wraps the ID in " WHERE [ID] = n" and delegates to the string overload; no match returns an
   ''' object with its starting values.
   ''' </summary>
   Public Shared Function GetDWZ_View(ByVal lDWZ_ViewID As Long, ByVal typConnection As clsConnectionVars) As cls_DWZ_View

      Dim typReturnParameter As New cls_DWZ_View

      Try
         typReturnParameter = GetDWZ_View(" WHERE [ID] = " & lDWZ_ViewID, _
                                            typConnection)

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

      Return typReturnParameter

   End Function

   ''' <summary>
   ''' Only row 0 is read, so a clause matching several rows returns whichever one the server lists
   ''' first.
   ''' </summary>
   Public Shared Function GetDWZ_View(ByVal sSearchClause As String, _
                                        ByVal typConnection As clsConnectionVars) As cls_DWZ_View

      Dim typReturnParameter As New cls_DWZ_View

      Try
         Dim sSQL As String = ""

         sSQL = GetSQL_DWZ_View(typConnection, sSearchClause)
         typReturnParameter = Populate_DWZ_View(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

      Return typReturnParameter

   End Function

   ''' <summary>
   ''' Returns True when some row other than lExceptID has the Name sCode. When editing, pass the
   ''' record's own ID so it does not count as its own duplicate; the default 0 only excludes a row
   ''' whose ID is 0.
   ''' </summary>
   Public Shared Function IsExist_DWZ_View(ByVal sCode As String, _
                               ByVal typConnection As clsConnectionVars, _
                               Optional ByVal lExceptID As Long = 0) As Boolean

      Dim bReturnValue As Boolean = False

      Try
         Dim sSQL As String = ""

         ' The name goes through Str2SQL, while lExceptID is appended as a number.
         sSQL = GetSQL_DWZ_View(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)

         Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
         With typConnection.dbcConnector
            Select Case .DatasetIsEmpty(dtsData)
               Case DBConnector.TrueFalseErrorType.Error
                  typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                       .GetErrorException, MsgBoxStyle.Critical)
                  ' A failed query returns False, the same answer as no duplicate.
                  Return False
               Case DBConnector.TrueFalseErrorType.False
                  Return True
               Case DBConnector.TrueFalseErrorType.True
                  Return False
            End Select
         End With

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      End Try

      Return (bReturnValue)

   End Function

   ''' <summary>
   ''' Wraps the name in brackets and doubles any closing bracket inside it, so "a]b" becomes
   ''' "[a]]b]".
   ''' </summary>
   Private Shared Function QuoteViewName(ByVal sViewName As String) As String
      Return "[" & sViewName.Replace("]", "]]") & "]"
   End Function

   ''' <summary>
   ''' Looks in sys.objects for a view (type 'V') with exactly this name, in any schema. A query
   ''' error counts as not existing and is not reported, while an exception is reported and also
   ''' returns False.
   ''' </summary>
   Public Shared Function ViewExists_InDB(ByVal sViewName As String, ByVal typConnection As clsConnectionVars) As Boolean

      Try
         Dim dtsData As DataSet
         Dim sSQL As String = ""

         sSQL = "SELECT  name"
         sSQL &= " FROM sys.objects "
         sSQL &= " WHERE type = 'V' and name = " & typConnection.dbcConnector.Str2SQL(sViewName)

         dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
         With typConnection.dbcConnector
            Select Case .DatasetIsEmpty(dtsData)
               Case DBConnector.TrueFalseErrorType.Error
                  Return False
               Case DBConnector.TrueFalseErrorType.True
                  Return False
               Case DBConnector.TrueFalseErrorType.False
                  Return True
            End Select

         End With

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
         Return False
      End Try

      Return False

   End Function

End Class
