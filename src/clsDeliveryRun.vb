' Reads and writes delivery runs in the DeliveryRun table and answers scheduling questions about
' them. Inserts and updates build their SQL text through the GetSQL_ builders and run it inside
' one connector transaction, together with the run's days, its post codes and, for a non-default
' language, its translated text; if any step returns False, everything is rolled back. Reads go
' through GetSQL_DeliveryRun and Populate_DeliveryRun, which copies one result row into a
' cls_DeliveryRun, and callers treat an ID of 0 as not found. Other methods pick the run serving a
' post code, step forward over working days and test whether an order fits the fleet capacity of a
' proposed manifest. Each method reports exceptions to a central handler and returns a default
' value rather than rethrowing.
Imports DBConnector
Imports CommonLibrary
''' <summary>
''' All data methods are Shared. An instance is needed only for GetDetails, which lets an
''' AdvancedTextBox look up a delivery run by ID, code or description through the iGetDetails
''' interface.
''' </summary>
Public Class clsDeliveryRun : Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Copies row lRow (the first row by default) of the first table into a new cls_DeliveryRun. If
    ''' the dataset is empty or errored, the new object comes back with its default values, so
    ''' callers see ID 0.
    ''' </summary>
    Public Shared Function Populate_DeliveryRun(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_DeliveryRun

        Dim typDeliveryRun As New cls_DeliveryRun

        Try

            ' DatasetIsEmpty returns a three-way result: False means rows are present, True means
            ' no rows and Error means the query failed. No rows is not handled here, so it
            ' silently yields the blank object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False

                    ' The ID, code, description, depot, subcontractor, Active, Notes and
                    ' DoNotScheduleFlag columns are converted without a DBNull check, so the query
                    ' must return values for them. The nullable date and flag columns below are
                    ' guarded and keep the class defaults when null.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        typDeliveryRun.ID = CLng(.Item("ID"))
                        typDeliveryRun.Code = .Item("Code").ToString
                        typDeliveryRun.Description = .Item("Description").ToString
                        typDeliveryRun.DepotID = CLng(.Item("DepotID"))
                        typDeliveryRun.SubcontractorID = CLng(.Item("SubcontractorID"))

                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typDeliveryRun.LastUpdated = CDate(.Item("LastUpdated"))
                        End If

                        typDeliveryRun.Active = CInt(.Item("Active"))
                        typDeliveryRun.Notes = .Item("Notes").ToString
                        typDeliveryRun.DoNotScheduleFlag = CInt(.Item("DoNotScheduleFlag"))

                        If Not IsDBNull(.Item("AutoManifestTimeFrom")) Then
                            typDeliveryRun.AutoManifestTimeFrom = CDate(.Item("AutoManifestTimeFrom"))
                        End If
                        If Not IsDBNull(.Item("AutoManifestTimeTo")) Then
                            typDeliveryRun.AutoManifestTimeTo = CDate(.Item("AutoManifestTimeTo"))
                        End If
                        If Not IsDBNull(.Item("CutOffTime")) Then
                            typDeliveryRun.CutOffTime = CDate(.Item("CutOffTime"))
                        End If
                        If Not IsDBNull(.Item("NextDayCutOffFlag")) Then
                            ' The stored 1/0 column becomes a Boolean here. The insert and update
                            ' builders turn it back into 1 or 0 with IIf.
                            typDeliveryRun.NextDayCutOffFlag = (.Item("NextDayCutOffFlag") = 1)
                        End If

                    End With

                Case TrueFalseErrorType.Error
                    ' Reports the connector's own stored exception, because a failed query raises
                    ' no .NET exception in this method.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        Return typDeliveryRun

    End Function

    ''' <summary>
    ''' Saves an existing run, its days, its translated text and its post codes as one transaction.
    ''' It returns True only when every step and the commit succeed.
    ''' </summary>
    Public Shared Function UpdateDeliveryRun(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            ' In single-language display mode, or when the user works in the default language, the
            ' base row takes every column, including Code and Description. Otherwise only the
            ' language-neutral columns are written to the base row, so the default-language text
            ' is not overwritten by a translation.
            If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                sSQL = GetSQL_Update_DeliveryRun(typDeliveryRun, typConnection)
            Else
                sSQL = GetSQL_Update_DeliveryRun_NonML(typDeliveryRun, typConnection)
            End If

            ' Each step runs only if the previous one returned True. The first False skips the
            ' remaining steps and falls through to the rollback below.
            bReturn = typConnection.dbcConnector.BeginTransaction
            If bReturn Then
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bReturn Then
                bReturn = clsDeliveryRunDay.SaveDeliveryRunDays(typDeliveryRun, typConnection)
            End If
            ' This is the exact complement of the test above. Translated text is saved through
            ' clsDeliveryRun_ML only on the path that skipped Code and Description in the base
            ' table.
            If bReturn AndAlso (Not sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                bReturn = clsDeliveryRun_ML.Update_DeliveryRun_ML(typDeliveryRun, typConnection)
            End If
            If bReturn Then
                bReturn = clsDeliveryRunPostCode.SaveDeliveryRunPostCodes(typDeliveryRun, typConnection)
            End If
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            ' Any False result, including a failed BeginTransaction or CommitTransaction, rolls
            ' back the day, translation and post code changes made inside the transaction.
            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Creates a new run with its days and post codes in one transaction and writes the generated
    ''' ID back into typDeliveryRun. No translation rows are written on insert.
    ''' </summary>
    Public Shared Function InsertDeliveryRun(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_DeliveryRun(typDeliveryRun, typConnection)

            bReturn = typConnection.dbcConnector.BeginTransaction
            If bReturn Then
                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            If bReturn Then
                ' Identity is read straight after the INSERT and before any other statement, so
                ' the child saves that follow get the new run's ID. If the transaction is later
                ' rolled back, the object keeps this ID even though the row does not exist.
                typDeliveryRun.ID = typConnection.dbcConnector.Identity
                bReturn = clsDeliveryRunDay.SaveDeliveryRunDays(typDeliveryRun, typConnection)
            End If
            If bReturn Then
                bReturn = clsDeliveryRunPostCode.SaveDeliveryRunPostCodes(typDeliveryRun, typConnection)
            End If
            If bReturn Then
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Builds the INSERT text by concatenation. Strings and dates pass through the connector's
    ''' Str2SQL and Date2SQL, and numbers are written with CStr.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DeliveryRun(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDeliveryRun

                sSQL = " INSERT INTO [DeliveryRun] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [DepotID] "
                sSQL &= ", [SubcontractorID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [Active] "
                sSQL &= ", [Notes] "
                sSQL &= ", [DoNotScheduleFlag] "
                sSQL &= ", [AutoManifestTimeFrom] "
                sSQL &= ", [AutoManifestTimeTo] "
                sSQL &= ", [CutOffTime] "
                sSQL &= ", [NextDayCutOffFlag] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & CStr(.DepotID)
                sSQL &= ", " & CStr(.SubcontractorID)
                ' LastUpdated takes the database server's clock through getdate(). Any value set
                ' on the object is ignored when writing.
                sSQL &= ", " & "getdate() "
                sSQL &= ", " & CStr(.Active)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & CStr(.DoNotScheduleFlag)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.AutoManifestTimeFrom)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.AutoManifestTimeTo)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.CutOffTime)
                ' IIf returns an Object holding 1 or 0, so the string concatenation produces the
                ' literal digit.
                sSQL &= ", " & IIf(.NextDayCutOffFlag, 1, 0)
                sSQL &= " ) "

            End With

        Catch ex As Exception
            ' On failure the method returns a call to the LogCriticalError procedure, named after
            ' this method, instead of partial SQL. A caller that executes the result then logs the
            ' failure rather than running a broken statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the full update for the default-language path, covering every editable column, and
    ''' keys the row by the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_DeliveryRun(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDeliveryRun

                sSQL = " UPDATE [DeliveryRun] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", [DepotID] = " & CStr(.DepotID)
                sSQL &= ", [SubcontractorID] = " & CStr(.SubcontractorID)
                sSQL &= ", [LastUpdated] = " & "getdate() "
                sSQL &= ", [Active] = " & CStr(.Active)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [DoNotScheduleFlag] = " & CStr(.DoNotScheduleFlag)
                sSQL &= ", [AutoManifestTimeFrom] = " & typConnection.dbcConnector.Date2SQL(.AutoManifestTimeFrom)
                sSQL &= ", [AutoManifestTimeTo] = " & typConnection.dbcConnector.Date2SQL(.AutoManifestTimeTo)
                sSQL &= ", [CutOffTime] = " & typConnection.dbcConnector.Date2SQL(.CutOffTime)
                sSQL &= ", [NextDayCutOffFlag] = " & IIf(.NextDayCutOffFlag, 1, 0)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds the update used when editing in a non-default language. It touches only DepotID,
    ''' LastUpdated, Active, Notes and DoNotScheduleFlag. Code, Description, SubcontractorID, the
    ''' auto-manifest times, CutOffTime and NextDayCutOffFlag keep their stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_DeliveryRun_NonML(ByVal typDeliveryRun As cls_DeliveryRun, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typDeliveryRun

                sSQL = " UPDATE [DeliveryRun] "
                sSQL &= " SET "
                sSQL &= "  [DepotID] = " & CStr(.DepotID)
                sSQL &= ", [LastUpdated] = " & "getdate() "
                sSQL &= ", [Active] = " & CStr(.Active)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [DoNotScheduleFlag] = " & CStr(.DoNotScheduleFlag)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= CStr(.ID)

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns the standard column list that Populate_DeliveryRun expects. The query ends with a
    ''' trailing space, so sCondition can be appended directly.
    ''' </summary>
    Public Shared Function GetSQL_DeliveryRun(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [DepotID] "
            sSQL &= ", [SubcontractorID] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [Active] "
            sSQL &= ", [Notes] "
            sSQL &= ", [DoNotScheduleFlag] "
            sSQL &= ", [AutoManifestTimeFrom] "
            sSQL &= ", [AutoManifestTimeTo] "
            sSQL &= ", [CutOffTime] "
            sSQL &= ", [NextDayCutOffFlag] "
            sSQL &= " FROM [DeliveryRun] "

            ' sCondition is appended verbatim and must carry its own WHERE keyword. An empty
            ' string selects every run, and Populate_DeliveryRun then takes only the first row
            ' returned.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Loads one run by its numeric ID through the string-clause overload. An unknown ID yields an
    ''' object with ID 0.
    ''' </summary>
    Public Shared Function GetDeliveryRun(ByVal lDeliveryRunID As Long, ByVal typConnection As clsConnectionVars) As cls_DeliveryRun


        Dim typReturnStructure As New cls_DeliveryRun

        Try

            typReturnStructure = GetDeliveryRun(" WHERE [ID] = " & lDeliveryRunID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnStructure

    End Function

    ''' <summary>
    ''' Finds the run serving a post code and suburb, with the date defaulting to today. The
    ''' optional parameter's default of midnight on the zero date equals Nothing for a Date, which
    ''' is why the test below can detect an omitted argument.
    ''' </summary>
    Public Shared Function GetDeliveryRunFromPostcode(ByVal sPostCode As String, ByVal sSuburb As String, ByVal typConnection As clsConnectionVars, Optional ByVal dteDeliveryDate As Date = #12:00:00 AM#) As cls_DeliveryRun

        Dim typReturnStructure As New cls_DeliveryRun

        Try

            If dteDeliveryDate = Nothing Then
                dteDeliveryDate = Today
            End If

            typReturnStructure = GetNextAvailDeliveryRun(sPostCode, sSuburb, dteDeliveryDate, typConnection)

            ' When no run matches the exact post code and suburb pair, the search is retried on
            ' the post code alone. For example, post code 3000 with a misspelt suburb still finds
            ' the run listed for 3000. A blank post code is not retried.
            If typReturnStructure.ID = 0 And sPostCode.Trim > "" Then typReturnStructure = GetNextAvailDeliveryRun(sPostCode, "", dteDeliveryDate, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnStructure

    End Function

    ''' <summary>
    ''' Combines GetSQL_DeliveryRun and Populate_DeliveryRun. If several rows match the clause, the
    ''' first one returned wins.
    ''' </summary>
    Public Shared Function GetDeliveryRun(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DeliveryRun

        Dim sSQL As String = ""

        Dim typReturnStructure As New cls_DeliveryRun

        Try

            sSQL = GetSQL_DeliveryRun(sSearchClause, typConnection)
            typReturnStructure = Populate_DeliveryRun(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnStructure

    End Function

    ''' <summary>
    ''' Returns True when another run already uses sCode. lExistID excludes the record being edited,
    ''' so it does not match itself. Pass the edited run's ID, or an ID that no row uses when adding
    ''' a new run. A failed query also returns False.
    ''' </summary>
    Public Shared Function IsExist_DeliveryRun(ByVal sCode As String, ByVal lExistID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""

            Dim dtsDataset As DataSet

            sSQL = GetSQL_DeliveryRun("WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND ID <> " & lExistID, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Resolves a lookup for an AdvancedTextBox. It fills lID, sCode and sDescription and returns
    ''' True only when exactly one row matches. Connection settings are built here from the handler,
    ''' because this is an instance method called through the interface.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try

            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            Dim typConnection As clsConnectionVars

            Dim objManageParameters As New ManageParameters.clsManageParameters : objManageParameters.CentralHandler = chlHandler
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, objManageParameters)

            ' For code or description searches, the inner query is wrapped in a derived table
            ' limited to two rows. Two rows are enough to tell a unique match from an ambiguous
            ' one without reading every match.
            If Not eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " SELECT TOP 2 * FROM ("
            End If

            sSQL &= " SELECT "
            sSQL &= "  [DeliveryRun].[ID] "
            ' Code and Description come through GetSQL_MLField. Together with the left join on the
            ' current language, this lets the outer filter compare against the text the user sees.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "DeliveryRun", "DeliveryRun_ML", "Code")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "DeliveryRun", "DeliveryRun_ML", "Description")
            sSQL &= ", DeliveryRun.DepotID "
            sSQL &= ", DeliveryRun.AutoManifestTimeFrom "
            sSQL &= ", DeliveryRun.AutoManifestTimeTo "
            sSQL &= " FROM [DeliveryRun] "
            sSQL &= " LEFT JOIN [DeliveryRun_ML] "
            sSQL &= " ON [DeliveryRun_ML].[DeliveryRunID] = [DeliveryRun].[ID]"
            sSQL &= " AND [DeliveryRun_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            ' An ID lookup returns the run even when it is inactive, while code and description
            ' searches only consider runs with Active = 1.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [DeliveryRun].[ID] = " & CStr(lID)
            Else
                sSQL &= " WHERE DeliveryRun.Active = " & CStr(1)
            End If


            If Not eSearch = AdvancedTextBox.eSearchField.ID Then

                sSQL &= " ) As [DeliveryRun] "
                sSQL &= " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " Code = " & typConnection.dbcConnector.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " Description = " & typConnection.dbcConnector.Str2SQL(sDescription)
                End Select

                ' sSearch1 optionally restricts matches to one depot. Val turns a non-numeric
                ' value into 0, which skips the filter. InvariantCulture keeps the number free of
                ' locale separators in the SQL.
                If Val(sSearch1) > 0 Then
                    sSQL &= " AND DepotID = " & Val(sSearch1).ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If

            End If

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the code or description is ambiguous. For example, two active
                    ' runs with the same description in different depots return False unless
                    ' sSearch1 names a depot.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False

                    sCode = CStr(dtsDataset.Tables(0).Rows(0).Item("Code"))
                    sDescription = CStr(dtsDataset.Tables(0).Rows(0).Item("Description"))
                    lID = CLng(dtsDataset.Tables(0).Rows(0).Item("ID"))

                    Return True

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Exclamation)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Asks the database function GetNextavailScheduleDate for the first schedulable date of a run
    ''' on or after the start date. lWarehouseID is passed through to that function, with 0 by
    ''' default.
    ''' </summary>
    Public Shared Function GetNextAvailScheduleDate(ByVal lDeliveryRunID As Long, dteStartDate As Date, typConnection As clsConnectionVars, Optional ByVal lWarehouseID As Long = 0) As Date

        Try

            Dim sSQL As String = ""
            sSQL &= "SELECT " & "dbo.GetNextavailScheduleDate(" & lDeliveryRunID & ", " & typConnection.dbcConnector.Date2SQL(dteStartDate) & "," & lWarehouseID & ") AS SchedDate"

            Dim dtsDataset As DataSet
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' A query error returns the start date unchanged. An empty result falls out of
                    ' the Select and also reaches the final return of dteStartDate.
                    Return dteStartDate
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    If IsDBNull(dtsDataset.Tables(0).Rows(0).Item("SchedDate")) Then
                        ' A NULL result, meaning no date is available, returns Nothing, which for
                        ' a Date is the zero date and not the start date. Callers must tell these
                        ' two outcomes apart.
                        Return Nothing
                    Else
                        Return CDate(dtsDataset.Tables(0).Rows(0).Item("SchedDate"))
                    End If
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dteStartDate
    End Function

    ''' <summary>
    ''' Picks the active, schedulable run serving a post code (and suburb, when given) that can be
    ''' scheduled soonest. lDefaultID marks a preferred run that is kept even when it has no
    ''' available date.
    ''' </summary>
    Public Shared Function GetNextAvailDeliveryRun(ByVal sPostCode As String, ByVal sSuburb As String, dteStartDate As Date, typConnection As clsConnectionVars, Optional ByVal lDefaultID As Long = 0, Optional ByVal lWarehouseID As Long = 0) As cls_DeliveryRun

        Dim typReturnStructure As New cls_DeliveryRun

        Try

            Dim sSQL As String = ""
            sSQL &= "SELECT TOP 2 * FROM ( "
            sSQL &= "SELECT DeliveryRun.* "
            ' The schedule date is computed per candidate run inside the derived table, so the
            ' outer query can filter and sort on it.
            sSQL &= ", " & "dbo.GetNextavailScheduleDate(DeliveryRun.ID, " & typConnection.dbcConnector.Date2SQL(dteStartDate) & "," & lWarehouseID & ") AS SchedDate"
            sSQL &= ", CASE WHEN DeliveryRun.ID = " & lDefaultID & " THEN 1 ELSE 0 END AS DefaultEntry "
            sSQL &= " FROM DeliveryRun "
            ' The post code and suburb tests sit in the INNER JOIN, so only runs with a matching
            ' DeliveryRunPostCode row are candidates. A blank suburb matches any suburb for that
            ' post code.
            sSQL &= " INNER JOIN DeliveryRunPostCode ON DeliveryRunPostCode.DeliveryRunID = DeliveryRun.ID "
            sSQL &= " AND DeliveryRunPostCode.PostCode = " & typConnection.dbcConnector.Str2SQL(sPostCode)

            If sSuburb.Trim > "" Then
                sSQL &= " AND DeliveryRunPostCode.Suburb = " & typConnection.dbcConnector.Str2SQL(sSuburb)
            End If

            sSQL &= " WHERE DeliveryRun.Active = 1 AND DeliveryRun.DoNotScheduleFlag = 0 "
            ' Rows sort by date ascending, and DefaultEntry descending breaks ties in favour of
            ' the preferred run. For example, with run 5 (the default) available on the 3rd and
            ' run 7 on the 2nd, run 7 is chosen; if both are available on the 2nd, run 5 is
            ' chosen. SQL Server sorts NULL first, so a default run with no date comes ahead of
            ' any dated run.
            sSQL &= " ) AS DeliveryRuns WHERE SchedDate IS NOT NULL OR DefaultEntry = 1 ORDER BY SchedDate, DefaultEntry DESC "

            Dim dtsDataset As DataSet
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False

                    ' Only the first row is mapped. The extra SchedDate and DefaultEntry columns
                    ' are ignored by Populate_DeliveryRun and read separately below.
                    typReturnStructure = Populate_DeliveryRun(dtsDataset, typConnection)

                    ' _NextAvailDate stays at its default when the chosen row is the default run
                    ' with no available date.
                    If Not IsDBNull(dtsDataset.Tables(0).Rows(0).Item("SchedDate")) Then
                        typReturnStructure._NextAvailDate = CDate(dtsDataset.Tables(0).Rows(0).Item("SchedDate"))
                    End If

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnStructure

    End Function

    ''' <summary>
    ''' Moves forward from the start date, counting only the weekdays flagged 1 in the delivery
    ''' cycle setup. The start date itself is never counted. For example, starting on a Friday with
    ''' 2 working days and Monday to Friday valid, Saturday and Sunday are skipped and the result is
    ''' Tuesday.
    ''' </summary>
    Public Shared Function GetAdvanceWorkingDay(ByVal dteStartDate As Date, iNumWorkingDays As Integer, typConnection As clsConnectionVars) As Date
        Dim dteReturnDate As Date
        Dim iCount As Integer
        Try

            Dim typCycleSetup As cls_TMS_DelivCycleSetup = clsDelivCycleSetup.GetTMS_DelivCycleSetup("", typConnection)

            ' Without any cycle setup row the result is simply two calendar days later, whatever
            ' iNumWorkingDays is.
            If typCycleSetup.ID = 0 Then
                Return dteStartDate.AddDays(2)
            End If

            dteReturnDate = dteStartDate
            ' Zero or a negative iNumWorkingDays leaves the loop unentered and returns the start
            ' date.
            While iCount < iNumWorkingDays
                dteReturnDate = dteReturnDate.AddDays(1)
                Dim bValidDay As Boolean = False
                Select Case dteReturnDate.DayOfWeek
                    Case DayOfWeek.Monday
                        bValidDay = (typCycleSetup.Monday_Valid = 1)
                    Case DayOfWeek.Tuesday
                        bValidDay = (typCycleSetup.Tuesday_Valid = 1)
                    Case DayOfWeek.Wednesday
                        bValidDay = (typCycleSetup.Wednesday_Valid = 1)
                    Case DayOfWeek.Thursday
                        bValidDay = (typCycleSetup.Thursday_Valid = 1)
                    Case DayOfWeek.Friday
                        bValidDay = (typCycleSetup.Friday_valid = 1)
                    Case DayOfWeek.Saturday
                        bValidDay = (typCycleSetup.Saturday_valid = 1)
                    Case DayOfWeek.Sunday
                        bValidDay = (typCycleSetup.Sunday_valid = 1)
                End Select

                If bValidDay Then
                    iCount += 1
                End If
            End While

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dteReturnDate
    End Function

    ''' <summary>
    ''' Decides whether a sales order fits on a proposed manifest for its delivery run on
    ''' datCheckDate. On the first manifest whose fleet can take the order's weight and cubic, it
    ''' sets lPreferManifestID and returns True. It returns True when there are no proposed
    ''' manifests, and False when no manifest fits or the order has no run or no lines.
    ''' </summary>
    Public Shared Function CheckFleetCapacity(typSalesOrder As cls_SalesOrder, datCheckDate As Date, typConnection As clsConnectionVars, ByRef lPreferManifestID As Long) As Boolean

        Try

            If typSalesOrder.DeliveryRunID = 0 Then Return False

            If typSalesOrder.SalesOrderLines.Count = 0 Then Return False


            Dim dblNewOrderWeight As Decimal
            Dim dblNewOrderCubic As Decimal
            ' The order's load is the sum of per-unit product volume and weight times the quantity
            ' ordered on each line.
            For Each typSalesOrderLine As cls_SalesOrderLine In typSalesOrder.SalesOrderLines
                dblNewOrderCubic += typSalesOrderLine._ProductVolume * typSalesOrderLine.QtyOrdered
                dblNewOrderWeight += typSalesOrderLine._ProductWeight * typSalesOrderLine.QtyOrdered
            Next

            ' The consignment of the first line is excluded from each manifest's assigned totals
            ' below. This way, an order that already sits on that manifest is not counted twice
            ' when it is checked again.
            Dim lConsignmentID As Long = typSalesOrder.SalesOrderLines(0).ConsignmentID

            Dim sSQL As String
            sSQL = "SELECT TMS_Manifest.ID FROM TMS_Manifest"
            sSQL &= vbNewLine & "LEFT JOIN TMS_ManifestDeliveryRun ON TMS_ManifestDeliveryRun.ManifestID = TMS_Manifest.ID"
            ' A manifest qualifies either through its own DeliveryRunID or through a link row in
            ' TMS_ManifestDeliveryRun. Only manifests in the Proposed status whose estimated start
            ' falls on the check date are considered.
            sSQL &= vbNewLine & "WHERE (TMS_Manifest.DeliveryRunID = " & typSalesOrder.DeliveryRunID & " OR TMS_ManifestDeliveryRun.DeliveryRunID = " & typSalesOrder.DeliveryRunID & ")"
            sSQL &= vbNewLine & "AND CAST(EstStartDateTime AS DATE) = " & typConnection.dbcConnector.Date2SQL(datCheckDate)
            sSQL &= vbNewLine & "AND TMS_Manifest.StatusID = " & clsTMS_Manifest.GetManifestStatusID(e_ManifestStatus.Proposed, typConnection)

            Dim dtsManifest As DataSet
            dtsManifest = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsManifest)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False

                    For Each drManifest As DataRow In dtsManifest.Tables(0).Rows
                        Dim lManifestID As Long = CLng(drManifest.Item("ID"))
                        Dim dblConAssignedWeight As Decimal
                        Dim dblConAssignedCubic As Decimal
                        Dim dblCurrentConWeight As Decimal
                        Dim dblCurrentConCubic As Decimal
                        Dim dblManifestCapacityWeight As Decimal
                        Dim dblManifestCapacityCubic As Decimal


                        'Get Assigned Weight and Cubic for manifest 
                        sSQL = " SELECT ISNULL(SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Weight ELSE TMS_ConsignmentLine.Weight END), 0) AS [TotalWeight] "
                        ' Each manifest line contributes its consignment item line's weight and
                        ' cubic when it refers to one. Otherwise it contributes the whole
                        ' consignment line's values, whose join applies only when CNItemLineID is
                        ' 0. ISNULL turns an empty manifest into zero totals.
                        sSQL &= vbNewLine & ", ISNULL(SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Cubic ELSE TMS_ConsignmentLine.Cubic END), 0) AS [TotalCubic] "
                        sSQL &= vbNewLine & " FROM [TMS_ManifestLine] AS ManifestLine"
                        sSQL &= vbNewLine & " LEFT JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = ManifestLine.ConsignmentID AND ManifestLine.CNItemLineID = 0"
                        sSQL &= vbNewLine & " LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = ManifestLine.CNItemLineID"
                        sSQL &= vbNewLine & " LEFT JOIN TMS_ConsignmentLine AS CNLine ON CNLine.ID = TMS_CNItemLine.ConsignmentLineID "
                        sSQL &= vbNewLine & " WHERE ManifestLine.ManifestID = " & lManifestID
                        sSQL &= vbNewLine & " AND ManifestLine.ConsignmentID <> " & lConsignmentID

                        Dim dtsAssignedWC As DataSet

                        dtsAssignedWC = typConnection.dbcConnector.GetDataSet(sSQL)

                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsAssignedWC)
                            Case TrueFalseErrorType.Error
                                'NOTHING TO DO
                            Case TrueFalseErrorType.True
                                'NOTHING TO DO
                            Case TrueFalseErrorType.False
                                dblConAssignedWeight = CDec(dtsAssignedWC.Tables(0).Rows(0).Item("TotalWeight"))
                                dblConAssignedCubic = CDec(dtsAssignedWC.Tables(0).Rows(0).Item("TotalCubic"))
                        End Select

                        'Get assigned Weight and Cubic capacity of manifest
                        sSQL = "SELECT ISNULL(SUM(Fleet.WeightCapacity), 0) AS Weight"
                        ' Capacity is the combined weight and cubic capacity of all fleet units
                        ' assigned to the manifest. A manifest with no fleet has zero capacity and
                        ' can only accept an order with no weight or cubic.
                        sSQL &= vbNewLine & " , ISNULL(SUM(Fleet.CubicCapacity), 0) AS Cubic"
                        sSQL &= vbNewLine & "FROM TMS_ManifestFleet"
                        sSQL &= vbNewLine & " LEFT JOIN Fleet on TMS_ManifestFleet.FleetID = Fleet.ID"
                        sSQL &= vbNewLine & " WHERE ManifestID = " & DirectCast(drManifest.Item("id"), Long)

                        Dim dtsAssignedFleetCapacity As DataSet

                        dtsAssignedFleetCapacity = typConnection.dbcConnector.GetDataSet(sSQL)

                        Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsAssignedFleetCapacity)
                            Case TrueFalseErrorType.Error
                                'NOTHING TO DO
                            Case TrueFalseErrorType.True
                                'NOTHING TO DO
                            Case TrueFalseErrorType.False
                                dblManifestCapacityWeight = CDec(dtsAssignedFleetCapacity.Tables(0).Rows(0).Item("Weight"))
                                dblManifestCapacityCubic = CDec(dtsAssignedFleetCapacity.Tables(0).Rows(0).Item("Cubic"))
                        End Select

                        ' Weight and cubic must both fit. For example, 800 kg already assigned
                        ' plus a 150 kg order against 1000 kg capacity passes the weight test at
                        ' 950, but the manifest is still rejected if the cubic total goes over its
                        ' limit.
                        If dblConAssignedWeight - dblCurrentConWeight + dblNewOrderWeight <= dblManifestCapacityWeight _
                            AndAlso dblConAssignedCubic - dblCurrentConCubic + dblNewOrderCubic <= dblManifestCapacityCubic Then
                            lPreferManifestID = lManifestID
                            Return True
                        End If

                    Next

                Case TrueFalseErrorType.True
                    ' With no proposed manifest for that run and date, nothing limits capacity, so
                    ' the order is accepted without a preferred manifest.
                    Return True

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
