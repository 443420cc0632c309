' Handles data access for cycle count categories. It builds SQL text to select, insert, update and
' delete rows in WMS_CycleCountCategory, runs inserts and updates inside a transaction, fills a
' cls_WMS_CycleCountCategory from a result row, and answers lookups for an advanced text box.
' Insert and update follow the same path: begin a transaction and run the generated statement.
' When IsDefault is 1, a second statement clears IsDefault on the principal's other categories,
' and then the transaction commits or rolls back. The shared methods work through typConnection,
' whose connector holds the transaction and whose handler reports errors, while GetDetails uses
' the handler's DatabaseObject. Failures are reported and become False, empty strings or default
' objects rather than exceptions.
#Region " Imports "
Imports CentralHandlerLibrary.clsDatabase
Imports CommonLibrary.CreditCardManagementDB
Imports DBConnector

Imports System.Windows.Forms
#End Region
Public Class clsCycleCountCategory
    Implements AdvancedTextBox.iGetDetails
#Region "Insert - Update - Get"

    ''' <summary>
    ''' Populate the object from a dataset
    ''' </summary>
    ''' <param name="dtsDataset">The dataset holding the records</param>
    ''' <param name="iRow">The Record position to populate the object [Optional = 0 if you populate from a dataset holding only 1 record]</param>
    ''' <returns>The populated object or nothing if it doesn't exist</returns>
    Public Shared Function Populate_WMS_CycleCountCategory(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Int32 = 0) As cls_WMS_CycleCountCategory
        ' The object is created up front so the caller always gets an instance back. When the
        ' dataset is empty or the check fails, the result keeps its defaults, including ID 0, so
        ' callers test ID rather than Nothing.
        Dim typNewObject As New cls_WMS_CycleCountCategory
        Try
            Dim tfType As TrueFalseErrorType

            tfType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            ' DatasetIsEmpty answers False when there are rows to read. The True case, an empty
            ' dataset, matches no branch and leaves the object unfilled.
            Select Case tfType
                '*******************************************
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    '*******************************************
                Case TrueFalseErrorType.False
                    ' The column names here must match those selected by
                    ' GetSQL_WMS_CycleCountCategory. If a cast fails partway, for example on a
                    ' null PrincipalID, the error is reported and the fields set before it stay
                    ' filled.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typNewObject.ID = CLng(.Item("ID"))
                        typNewObject.Code = .Item("Code").ToString()
                        typNewObject.Description = .Item("Description").ToString()
                        typNewObject.PrincipalID = CLng(.Item("PrincipalID"))
                        typNewObject.MinCounts = CInt(.Item("MinCounts"))
                        typNewObject.MinDespatches = CInt(.Item("MinDespatches"))
                        typNewObject.NumOutsideVarianceCounts = CInt(.Item("NumOutsideVarianceCounts"))
                        typNewObject.Active = CType(.Item("Active"), YesNoType)
                        typNewObject.EnteredByID = CLng(.Item("EnteredByID"))
                        ' Each of the two dates is copied only when it is not null; otherwise it
                        ' keeps the Date default value.
                        If Not IsDBNull(.Item("DateEntered")) Then
                            typNewObject.DateEntered = CDate(.Item("DateEntered"))
                        End If
                        typNewObject.LastUserID = CLng(.Item("LastUserID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typNewObject.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typNewObject.IsDefault = CInt(.Item("IsDefault"))
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typNewObject
    End Function
    ''' <summary>
    ''' Update the database
    ''' </summary>
    ''' <param name="typWMS_CycleCountCategory">The cls_WMS_CycleCountCategory object that holds all the data</param>
    ''' <returns>True = Ok / False = Ko</returns>
    Public Shared Function UpdateWMS_CycleCountCategory(ByVal typWMS_CycleCountCategory As cls_WMS_CycleCountCategory, ByVal typConnection As clsConnectionVars) As Boolean
        'First: we initialise the result of the ExecTransaction
        Dim blnResult As Boolean = False
        ' Both statements run in one transaction, so the row update and the clearing of other
        ' defaults commit or roll back together.
        Try
            'Second: we declare the SQL variable.
            Dim strSQL As String = ""
            'Third: we begin the transaction.
            typConnection.dbcConnector.BeginTransaction()
            'We get the SQL
            strSQL = GetSQL_Update_WMS_CycleCountCategory(typWMS_CycleCountCategory, typConnection)
            'Fourth: we execute the SQL
            blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' With IsDefault = 1, the principal's other categories lose their default flag, which
            ' leaves this row as its only default. The second statement is skipped if the first
            ' one failed.
            If blnResult And typWMS_CycleCountCategory.IsDefault = 1 Then
                strSQL = GetSQL_UpdateDefaultFlag(typWMS_CycleCountCategory, typConnection)
                blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
            'Fifth: we commit or rollback the result of the ExecTransaction
            If blnResult Then
                ' The commit result replaces blnResult, so a failed commit also leads to the
                ' rollback and error report below.
                blnResult = typConnection.dbcConnector.CommitTransaction()
            End If
            If blnResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Any exception, including one raised while building the SQL, rolls the transaction
            ' back before it is reported.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function
    ''' <summary>
    ''' Insert a new record
    ''' </summary>
    ''' <param name="typWMS_CycleCountCategory">The cls_WMS_CycleCountCategory object that holds all the data</param>
    ''' <returns>True = Ok / False = Ko</returns>
    Public Shared Function InsertWMS_CycleCountCategory(ByVal typWMS_CycleCountCategory As cls_WMS_CycleCountCategory, ByVal typConnection As clsConnectionVars) As Boolean
        'First: we initialise the result of the ExecTransaction
        Dim blnResult As Boolean = False
        ' Follows the same transaction sequence as UpdateWMS_CycleCountCategory, with the new
        ' identity read back between the insert and the default-flag statement.
        Try
            'Second: we declare the SQL variable.
            Dim strSQL As String = ""
            'Third: we begin the transaction.
            typConnection.dbcConnector.BeginTransaction()
            'We get the SQL
            strSQL = GetSQL_Insert_WMS_CycleCountCategory(typWMS_CycleCountCategory, typConnection)
            'Fourth: we execute the SQL
            blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            ' The identity must be on the object before GetSQL_UpdateDefaultFlag runs, because
            ' that statement spares only the row whose ID matches. With ID still 0, it would clear
            ' the flag on the new row as well. The ID stays on the object even if the transaction
            ' is rolled back later.
            If blnResult Then
                'We get the identity
                typWMS_CycleCountCategory.ID = typConnection.dbcConnector.Identity
            End If
            If blnResult And typWMS_CycleCountCategory.IsDefault = 1 Then
                strSQL = GetSQL_UpdateDefaultFlag(typWMS_CycleCountCategory, typConnection)
                blnResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            End If
            'Fifth: we commit or rollback the result of the ExecTransaction
            If blnResult Then
                blnResult = typConnection.dbcConnector.CommitTransaction()
            End If
            If blnResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function

    Public Shared Function DoesPrincipalHaveDefault(ByVal lPrincipalID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            ' TOP 1 is enough because only existence matters. A row means the principal already
            ' has a default category and gives True. No row, a query error and an exception all
            ' give False, so a failure looks the same as having no default.
            sSQL = "SELECT TOP 1 ID FROM WMS_CycleCountCategory WHERE PrincipalID = " & lPrincipalID & " AND IsDefault = " & 1

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Get the sql to Insert a record in the database
    ''' </summary>
    ''' <param name="typWMS_CycleCountCategory">The cls_WMS_CycleCountCategory object that holds all the data</param>
    ''' <returns>The SQL Statement</returns>
    Public Shared Function GetSQL_Insert_WMS_CycleCountCategory(ByVal typWMS_CycleCountCategory As cls_WMS_CycleCountCategory, ByVal typConnection As clsConnectionVars) As String
        ' ID is left out of the column list, because the database assigns it and
        ' InsertWMS_CycleCountCategory reads it back through Identity. The column list and the
        ' VALUES list are matched by position, so a column added to one must go into the other at
        ' the same place.
        Dim strSQL As String = ""
        Try
            With typWMS_CycleCountCategory
                strSQL &= " INSERT INTO [WMS_CycleCountCategory] "
                strSQL &= " ( "
                strSQL &= "  [Code] "
                strSQL &= ", [Description] "
                strSQL &= ", [PrincipalID] "
                strSQL &= ", [MinCounts] "
                strSQL &= ", [MinDespatches] "
                strSQL &= ", [NumOutsideVarianceCounts] "
                strSQL &= ", [Active] "
                strSQL &= ", [EnteredByID] "
                strSQL &= ", [DateEntered] "
                strSQL &= ", [LastUserID] "
                strSQL &= ", [LastUpdated] "
                strSQL &= ", [IsDefault] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' Text goes through Str2SQL and dates through Date2SQL, while numbers are
                ' concatenated as they are. Active is cast with CInt so it is written as its
                ' number.
                strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= ", " & .PrincipalID
                strSQL &= ", " & .MinCounts
                strSQL &= ", " & .MinDespatches
                strSQL &= ", " & .NumOutsideVarianceCounts
                strSQL &= ", " & CInt(.Active)
                strSQL &= ", " & .EnteredByID
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                strSQL &= ", " & .LastUserID
                ' LastUpdated takes the server's current time from getdate(), not the object's
                ' LastUpdated value.
                strSQL &= ", getdate() "
                strSQL &= ", " & .IsDefault
                strSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Get the sql to Update a record in the database
    ''' </summary>
    ''' <param name="typWMS_CycleCountCategory">The cls_WMS_CycleCountCategory object that holds all the data</param>
    ''' <returns>The SQL Statement</returns>
    Public Shared Function GetSQL_Update_WMS_CycleCountCategory(ByVal typWMS_CycleCountCategory As cls_WMS_CycleCountCategory, ByVal typConnection As clsConnectionVars) As String
        ' Every column is rewritten from the object, including EnteredByID and DateEntered. Load
        ' the object in full first, for example through GetWMS_CycleCountCategory, or those
        ' columns are overwritten with default values.
        Dim strSQL As String = ""
        Try
            With typWMS_CycleCountCategory
                strSQL &= " UPDATE [WMS_CycleCountCategory] "
                strSQL &= " SET "
                strSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                strSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= ", [PrincipalID] = " & .PrincipalID
                strSQL &= ", [MinCounts] = " & .MinCounts
                strSQL &= ", [MinDespatches] = " & .MinDespatches
                strSQL &= ", [NumOutsideVarianceCounts] = " & .NumOutsideVarianceCounts
                strSQL &= ", [Active] = " & CInt(.Active)
                strSQL &= ", [EnteredByID] = " & .EnteredByID
                strSQL &= ", [DateEntered] = " & typConnection.dbcConnector.Date2SQL(.DateEntered)
                strSQL &= ", [LastUserID] = " & .LastUserID
                ' As on insert, LastUpdated comes from the server's getdate() rather than from the
                ' object.
                strSQL &= ", [LastUpdated] = getdate() "
                strSQL &= ", [IsDefault] = " & .IsDefault
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Get the sql to Delete a record in the database
    ''' </summary>
    ''' <param name="typWMS_CycleCountCategory">The cls_WMS_CycleCountCategory object that holds all the data</param>
    ''' <returns>The SQL Statement</returns>
    Public Shared Function GetSQL_Delete_WMS_CycleCountCategory(ByVal typWMS_CycleCountCategory As cls_WMS_CycleCountCategory, ByVal typConnection As clsConnectionVars) As String
        ' Only builds the DELETE text for the object's ID. Nothing here runs it or opens a
        ' transaction.
        Dim strSQL As String = ""
        Try
            strSQL &= " DELETE [WMS_CycleCountCategory] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typWMS_CycleCountCategory.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    Public Shared Function GetSQL_WMS_CycleCountCategory(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' sCondition is appended straight after the FROM clause, which already ends with a space,
        ' so callers pass a whole clause such as " WHERE [ID] = 7". The default empty string
        ' selects every row. The selected columns are the ones Populate_WMS_CycleCountCategory
        ' reads.
        Dim strSQL As String = ""
        Try
            strSQL &= " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [Code] "
            strSQL &= ", [Description] "
            strSQL &= ", [PrincipalID] "
            strSQL &= ", [MinCounts] "
            strSQL &= ", [MinDespatches] "
            strSQL &= ", [NumOutsideVarianceCounts] "
            strSQL &= ", [Active] "
            strSQL &= ", [EnteredByID] "
            strSQL &= ", [DateEntered] "
            strSQL &= ", [LastUserID] "
            strSQL &= ", [LastUpdated] "
            strSQL &= ", [IsDefault] "
            strSQL &= " FROM [WMS_CycleCountCategory] "
            strSQL &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    Public Shared Function GetSQL_UpdateDefaultFlag(ByVal typCycleCount As cls_WMS_CycleCountCategory, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Example: for a category with PrincipalID 5 and ID 12, this yields UPDATE ... SET
            ' IsDefault = 0 WHERE PrincipalID = 5 AND ID <> 12. Row 12 keeps its flag and every
            ' other category of principal 5 is cleared. On an exception the returned string is
            ' empty.
            sSQL = "UPDATE [WMS_CycleCountCategory] SET IsDefault = 0 WHERE PrincipalID = " & typCycleCount.PrincipalID & " AND ID <> " & typCycleCount.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetWMS_CycleCountCategory(ByVal lWMS_CycleCountCategoryID As Int64, ByVal typConnection As clsConnectionVars) As cls_WMS_CycleCountCategory
        Dim typObject As New cls_WMS_CycleCountCategory
        Try
            ' The argument is built as a WHERE clause, so the call resolves to the String
            ' overload. When no row has that ID, the result is a default object with ID 0.
            typObject = GetWMS_CycleCountCategory(" WHERE [ID] = " & lWMS_CycleCountCategoryID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typObject
    End Function

    Public Shared Function GetWMS_CycleCountCategory(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WMS_CycleCountCategory
        Dim typObject As New cls_WMS_CycleCountCategory
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_WMS_CycleCountCategory(typConnection, sSearchClause)

            ' Populate_WMS_CycleCountCategory reads only row 0, so when the clause matches several
            ' rows, only the first one returned is used.
            typObject = Populate_WMS_CycleCountCategory(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typObject
    End Function

    Public Shared Function IsExist_WMS_CycleCountCategory(ByVal sCode As String, ByVal lPrincipalID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Int64 = 0) As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim sSQL As String = ""
            ' Checks whether a code is already used within one principal. lExceptID leaves one row
            ' out so an edited record does not count against itself: pass its ID on update and
            ' leave 0 on insert. Example: code "A" for principal 3 with lExceptID 9 gives True
            ' only if another row of principal 3 has code "A".
            sSQL = GetSQL_WMS_CycleCountCategory(typConnection, " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND PrincipalID = " & lPrincipalID & " AND [ID] <> " & lExceptID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A query error is reported and then returns False, the same answer as no duplicate.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function
#End Region

    ''' <summary>
    ''' Responsible for populating the advanced text boxes
    ''' </summary>
    ''' <param name="lID">Object ID or code</param>
    ''' <param name="sCode">Object Code otherwise empty field</param>
    ''' <param name="sDescription">Object Description otherwise empty field</param>
    ''' <param name="sSearch1">Principal ID - for products and accounts</param>
    ''' <param name="sSearch2">Future expansion</param>
    ''' <param name="eSearch">ID, Code or Description - all other possibilities are invalid</param>
    ''' <param name="chlHandler">The handler object</param>
    ''' <returns>True or false for valid object found</returns>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            '   SELECT
            sSQL &= " SELECT "
            ' A search by ID fetches that row with no Active or principal filter. A search by code
            ' or description fetches at most two active rows. Two rows are enough to tell a single
            ' match from an ambiguous one without reading the rest.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL &= " TOP 2"
            End If
            sSQL &= "  [WMS_CycleCountCategory].[ID] " & vbNewLine
            sSQL &= ", [WMS_CycleCountCategory].[PrincipalID] " & vbNewLine
            sSQL &= ", [WMS_CycleCountCategory].[Code] " & vbNewLine
            sSQL &= ", [WMS_CycleCountCategory].[Description] " & vbNewLine
            sSQL &= " FROM [WMS_CycleCountCategory] "
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [WMS_CycleCountCategory].[ID] = " & lID
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code : sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(CStr(sCode))
                    Case AdvancedTextBox.eSearchField.Description : sSQL &= " Description = " & chlHandler.DatabaseObject.Str2SQL(CStr(sDescription))
                End Select
                'Only return active 
                sSQL &= " AND Active = 1 "
                ' An empty sSearch1 leaves the principal open. A value that is not a whole number,
                ' such as "abc", adds 1 = 0, so no row matches and the lookup fails instead of
                ' searching every principal.
                If sSearch1 <> "" Then
                    Dim lPrincipalID As Long
                    If Long.TryParse(sSearch1, lPrincipalID) Then
                        sSQL &= " AND [PrincipalID] = " & lPrincipalID
                    Else
                        sSQL &= " AND 1 = 0 "
                    End If
                End If
            End If
            Dim dtsDataset As DataSet
            dtsDataset = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    '   Checking for a MUG ... Make Up Your Mind (a more deterministic version of UYOR)
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        ' Two rows mean the code or description is not unique under the filters,
                        ' so nothing is written back to the ByRef arguments.
                        Return False
                    End If
                    ' On a single match, all three ByRef arguments are overwritten from the same
                    ' stored row, so the caller's code, description and ID stay consistent.
                    sCode = dtsDataset.Tables(0).Rows(0).Item("Code").ToString()
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("Description").ToString()
                    lID = CLng(dtsDataset.Tables(0).Rows(0).Item("ID"))
                    '*******************************************
                    Return True
                    '*******************************************
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached after an exception is reported, and gives the same False as no match.
        Return False
    End Function
End Class
