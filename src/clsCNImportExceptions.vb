''' <summary>
''' Reads, writes and queries rows of the TMS_CNImportExceptions table, each holding a raw data
''' line, error message, file name, log time, exception type and cleared flag for one consignment,
''' and maps them to and from cls_TMS_CNImportExceptions objects. The GetSQL_ functions only build
''' SQL text by concatenation. The Insert, Update and Save functions run that text through the
''' connector held in clsConnectionVars. Reads go from GetTMS_CNImportExceptions through
''' GetSQL_TMS_CNImportExceptions and GetDataSet into Populate_TMS_CNImportExceptions. When
''' bWithinTxn is True the caller must already have begun a transaction on the same connector;
''' otherwise Update and Save open, commit or roll back their own. Errors are not thrown to callers
''' but passed to chlHandler.Err_Handler, and callers get a default object, False or fallback SQL
''' instead.
''' </summary>
Public Class clsCNImportExceptions

   Public Shared Function Populate_TMS_CNImportExceptions(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_CNImportExceptions

      Dim typTMS_CNImportExceptions As New cls_TMS_CNImportExceptions

      Try

         ' DatasetIsEmpty returns a three-way result, so an empty result and a failed query are
         ' handled separately rather than both reading as "no data".
         Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            Case DBConnector.TrueFalseErrorType.False

               ' Only the row at lRow is mapped, which is the first row by default; a row index
               ' past the end throws and lands in the Catch, so the caller gets the blank object
               ' created above.
               With dtsDataset.Tables(0).Rows(lRow)

                  ' ID, ConsignmentID, the type ID and the cleared flag are assigned without a
                  ' DBNull check, so a null in any of them throws and leaves the object partly
                  ' filled.
                  typTMS_CNImportExceptions.ID = .Item("ID")
                  typTMS_CNImportExceptions.ConsignmentID = .Item("ConsignmentID")
                  ' ToString turns a DBNull text column into an empty string rather than failing.
                  typTMS_CNImportExceptions.RawDataLine = .Item("RawDataLine").ToString()
                  typTMS_CNImportExceptions.ErrorMessage = .Item("ErrorMessage").ToString()
                  typTMS_CNImportExceptions.FileName = .Item("FileName").ToString()
                  ' A null LogWhen is skipped, so the property keeps whatever default the class
                  ' gives it.
                  If Not IsDBNull(.Item("LogWhen")) Then typTMS_CNImportExceptions.LogWhen = .Item("LogWhen")
                  typTMS_CNImportExceptions.ConsignmentImportExceptionTypeID = .Item("ConsignmentImportExceptionTypeID")
                  typTMS_CNImportExceptions.IsExceptionCleared = .Item("IsExceptionCleared")
               End With

            Case DBConnector.TrueFalseErrorType.True
               '-----------------------
               'No Records

            Case DBConnector.TrueFalseErrorType.Error
               '-----------------------
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

         End Select

      Catch ex As Exception

         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

      End Try

      ' The same instance comes back on the empty and error paths, so callers cannot tell "not
      ' found" from a filled row by the return value alone.
      Return typTMS_CNImportExceptions

   End Function

   Public Shared Function UpdateTMS_CNImportExceptions(ByVal typTMS_CNImportExceptions As cls_TMS_CNImportExceptions, ByVal typConnection As clsConnectionVars) As Boolean

      Dim bSuccessful As Boolean = False

      Try

         Dim sSQL As String = ""

         ' The transaction is opened here, so one failed statement can be undone by the rollback
         ' below without leaving a half-applied update.
         typConnection.dbcConnector.BeginTransaction()

         sSQL = GetSQL_Update_TMS_CNImportExceptions(typTMS_CNImportExceptions, typConnection)

         bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)

         ' Commit is tried only after the statement succeeded, and a failed commit also flows into
         ' the rollback branch.
         If bSuccessful Then bSuccessful = typConnection.dbcConnector.CommitTransaction()

         If Not bSuccessful Then
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
         End If

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
      End Try

      Return bSuccessful

   End Function

   Public Shared Function InsertTMS_CNImportExceptions(ByVal typTMS_CNImportExceptions As cls_TMS_CNImportExceptions, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

      Dim bSuccessful As Boolean = False

      Try

         Dim sSQL As String = ""

         sSQL = GetSQL_Insert_TMS_CNImportExceptions(typTMS_CNImportExceptions, typConnection)

         ' Within a caller's transaction the insert joins it through ExecTransaction, and
         ' committing or rolling back is left to that caller; otherwise ExecSQL runs it on its
         ' own.
         If bWithinTxn Then
            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
               bSuccessful = True
            Else
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
         Else
            If typConnection.dbcConnector.ExecSQL(sSQL) Then
               bSuccessful = True
            Else
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
         End If

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
      End Try

      Return bSuccessful

   End Function

   Public Shared Function SaveCNImportExceptions(ByVal lConsignmentID As Long, ByVal typExceptions() As cls_TMS_CNImportExceptions, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean

      Dim bSuccessful As Boolean

      Try

         Dim sSQL As String = ""
         Dim lNr As Integer

         ' A missing or empty list counts as success, so a caller can pass whatever it collected
         ' without checking first.
         If typExceptions Is Nothing Then Return True
         If typExceptions.Length = 0 Then Return True

         ' With bWithinTxn True no transaction is begun here, and the inserts ride on the caller's
         ' open one.
         If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()

         For lNr = 0 To typExceptions.Length - 1
            ' Every row is stamped with the given consignment before its SQL is built, overwriting
            ' any ConsignmentID already set on it.
            typExceptions(lNr).ConsignmentID = lConsignmentID
            sSQL = GetSQL_Insert_TMS_CNImportExceptions(typExceptions(lNr), typConnection)
            ' bSuccessful starts as False, but since the list is non-empty at least one pass sets
            ' it before it is read.
            bSuccessful = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' The first failed insert stops the loop, so with three rows failing on the second,
            ' the third is never sent and the result is False.
            If Not bSuccessful Then Exit For
         Next

         ' Commit, rollback and error reporting happen here only for a transaction this call
         ' opened; inside a caller's transaction a False result is simply returned.
         If Not bWithinTxn Then
            If bSuccessful Then bSuccessful = typConnection.dbcConnector.CommitTransaction()

            If Not bSuccessful Then
               typConnection.dbcConnector.RollbackTransaction()
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
         End If

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
         bSuccessful = False
         ' The rollback in the Catch also applies only to a transaction opened by this call.
         If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
      End Try

      Return bSuccessful

   End Function

   Public Shared Function GetSQL_Insert_TMS_CNImportExceptions(ByVal typTMS_CNImportExceptions As cls_TMS_CNImportExceptions, ByVal typConnection As clsConnectionVars) As String

      Dim sSQL As String = ""

      Try

         With typTMS_CNImportExceptions

            sSQL = " INSERT INTO [TMS_CNImportExceptions] "
            sSQL += " ( "
            sSQL += "  [ConsignmentID] "
            sSQL += ", [RawDataLine] "
            sSQL += ", [ErrorMessage] "
            sSQL += ", [FileName] "
            sSQL += ", [LogWhen] "
            sSQL += ", [ConsignmentImportExceptionTypeID] "
            sSQL += ", [IsExceptionCleared] "
            sSQL += " ) "
            sSQL += " VALUES "
            sSQL += " ( "
            ' Values are joined straight into the statement text, so numeric members go in as
            ' their string form and text and dates rely on Str2SQL and Date2SQL for their SQL
            ' literal form.
            sSQL += "  " & .ConsignmentID
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.FileName)
            sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LogWhen)
            sSQL += ",  " & .ConsignmentImportExceptionTypeID
            ' ID is left out of the column list, leaving the table to assign it.
            sSQL += ",  " & .IsExceptionCleared
            sSQL += " ) "

         End With

      Catch ex As Exception

         ' On failure a call to LogCriticalError naming this method replaces the statement, so a
         ' caller that executes the returned text still sends valid SQL.
         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

      End Try

      Return sSQL

   End Function

   Public Shared Function GetSQL_Update_TMS_CNImportExceptions(ByVal typTMS_CNImportExceptions As cls_TMS_CNImportExceptions, ByVal typConnection As clsConnectionVars) As String

      Dim sSQL As String = ""

      Try

         With typTMS_CNImportExceptions

            sSQL = " UPDATE [TMS_CNImportExceptions] "
            sSQL += " SET "
            ' Every column except ID is rewritten from the object, so fields the caller did not
            ' load are written back as whatever the object holds.
            sSQL += "  [ConsignmentID] = " & .ConsignmentID
            sSQL += ", [RawDataLine] = " & typConnection.dbcConnector.Str2SQL(.RawDataLine)
            sSQL += ", [ErrorMessage] = " & typConnection.dbcConnector.Str2SQL(.ErrorMessage)
            sSQL += ", [FileName] = " & typConnection.dbcConnector.Str2SQL(.FileName)
            sSQL += ", [LogWhen] = " & typConnection.dbcConnector.Date2SQL(.LogWhen)
            sSQL += ", [ConsignmentImportExceptionTypeID] = " & .ConsignmentImportExceptionTypeID
            sSQL += ", [IsExceptionCleared] = " & .IsExceptionCleared
            sSQL += " WHERE "
            sSQL += " [ID] "
            sSQL += " = "
            ' The WHERE uses the object's ID, so an object never read from the table matches only
            ' a row whose ID equals that property's default.
            sSQL &= .ID


         End With

      Catch ex As Exception

         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

      End Try

      Return sSQL

   End Function

   Public Shared Function GetSQL_Update_TMS_CNImportExceptionsByClearAllByConsignmentID(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As String

      Dim sSQL As String = ""

      Try


         sSQL = " UPDATE [TMS_CNImportExceptions] "
         sSQL += " SET "
         ' Concatenating the enum writes its underlying number, so every row for the consignment
         ' gets the numeric value of YesNoType.Yes.
         sSQL += " [IsExceptionCleared] = " & DBConnector.YesNoType.Yes
         sSQL += " WHERE "
         sSQL += " [ConsignmentID] "
         sSQL += " = "
         sSQL &= lConsignmentID


      Catch ex As Exception

         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

      End Try

      Return sSQL

   End Function

   Public Shared Function GetSQL_Delete_TMS_CNImportExceptions(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As String

      Dim sSQL As String = ""

      Try

         ' Deletes all exception rows for the consignment, cleared or not, rather than a single
         ' row by ID.
         sSQL = " DELETE [TMS_CNImportExceptions] "
         sSQL += " WHERE "
         sSQL += " [ConsignmentID] = " & lConsignmentID

      Catch ex As Exception

         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

      End Try

      Return sSQL

   End Function

   Public Shared Function GetSQL_TMS_CNImportExceptions(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

      Dim sSQL As String = ""

      Try

         sSQL = " SELECT "
         sSQL += "  [ID] "
         sSQL += ", [ConsignmentID] "
         sSQL += ", [RawDataLine] "
         sSQL += ", [ErrorMessage] "
         sSQL += ", [FileName] "
         sSQL += ", [LogWhen] "
         sSQL += ", [ConsignmentImportExceptionTypeID] "
         sSQL += ", [IsExceptionCleared] "
         sSQL += " FROM [TMS_CNImportExceptions] "
         ' sCondition is appended verbatim and must start with a space or keyword, for example "
         ' WHERE [ID] = 5", giving "... FROM [TMS_CNImportExceptions]  WHERE [ID] = 5".
         sSQL += sCondition

      Catch ex As Exception

         sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

      End Try

      Return sSQL

   End Function

   ''' <summary>
   ''' This overload takes a numeric ID while the one below takes a search clause as a String, so
   ''' overload resolution picks between them by argument type.
   ''' </summary>
   Public Shared Function GetTMS_CNImportExceptions(ByVal lTMS_CNImportExceptionsID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_CNImportExceptions

      Dim typTMS_CNImportExceptions As New cls_TMS_CNImportExceptions

      Try

         ' Builds the clause " WHERE [ID] = " plus the ID and hands it to the String overload,
         ' which does the query and mapping.
         typTMS_CNImportExceptions = GetTMS_CNImportExceptions(" WHERE [ID] = " & lTMS_CNImportExceptionsID, typConnection)

      Catch ex As Exception

         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

      End Try

      Return typTMS_CNImportExceptions

   End Function

   Public Shared Function GetTMS_CNImportExceptions(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_CNImportExceptions

      Dim typTMS_CNImportExceptions As New cls_TMS_CNImportExceptions

      Try

         Dim sSQL As String = ""

         sSQL = GetSQL_TMS_CNImportExceptions(sSearchClause, typConnection)

         ' Populate is called without a row index, so only the first matching row is returned even
         ' when the clause matches several.
         typTMS_CNImportExceptions = Populate_TMS_CNImportExceptions(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

      Catch ex As Exception

         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

      End Try

      Return typTMS_CNImportExceptions

   End Function

   Public Shared Function IsExistExceptions(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As Boolean
      Try
         Dim sSQL As String = ""

         ' TOP 1 is enough because only whether any uncleared row exists matters, not how many
         ' there are.
         sSQL = "SELECT TOP 1 ID FROM TMS_CNImportExceptions "
         sSQL += " WHERE ConsignmentID = " & lConsignmentID
         ' The enum is concatenated as its number, so only rows whose flag equals YesNoType.No
         ' count.
         sSQL += " AND IsExceptionCleared = " & DBConnector.YesNoType.No

         Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

         Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
            Case DBConnector.TrueFalseErrorType.False
               Return True

            Case DBConnector.TrueFalseErrorType.True
               Return False

            Case DBConnector.TrueFalseErrorType.Error
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
         End Select
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
      End Try

      ' Reached only after the error branch or the Catch, so a failed check reports True, the same
      ' answer as "uncleared exceptions exist".
      Return True
   End Function

   Public Shared Function IsExistAddressExceptions(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As Boolean
      Try
         Dim sSQL As String = ""
         Dim dtsData As DataSet
         ' The exception type ID is looked up from the parameter store by its code and passed
         ' through Val, so a non-numeric result becomes 0 and matches only rows of type 0.
         Dim lExceptionTypeID As Long = Val(clsParamVar.GetValue(typConnection, "CONSIGNMENT_IMPORT_EXCEPTION_TYPE", ManageParameters.ReturnTypes.Code, "RECEIVER_STATE_AND_POSTCODE_EXCEPTION", ManageParameters.ReturnTypes.ID, False, False))

         sSQL = "SELECT TOP 1 ID FROM TMS_CNImportExceptions "
         sSQL += " WHERE ConsignmentID = " & lConsignmentID
         ' Same check as IsExistExceptions, but narrowed to this one exception type.
         sSQL += " AND ConsignmentImportExceptionTypeID = " & lExceptionTypeID
         sSQL += " AND IsExceptionCleared = " & DBConnector.YesNoType.No

         dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

         Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
            Case DBConnector.TrueFalseErrorType.False
               Return True

            Case DBConnector.TrueFalseErrorType.True
               Return False

            Case DBConnector.TrueFalseErrorType.Error
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
         End Select
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
      End Try

      ' As in IsExistExceptions, the error paths fall through to True.
      Return True
   End Function
End Class
