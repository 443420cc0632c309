' Reads, inserts and updates tyre repair records in the TMS_TyreRepairs table. It builds SQL text
' by string concatenation and runs it through the connector held in a clsConnectionVars. Reads go
' from GetTMS_TyreRepairs through GetSQL_TMS_TyreRepairs and GetDataSet into
' Populate_TMS_TyreRepairs, which copies one row into a cls_TMS_TyreRepairs and also keeps the
' loaded RepairType and StatusID in its _Orig_ fields. Update compares the loaded StatusID with
' the current one to decide whether to add the tyre's retread apply or reverse SQL to the same
' batch, so the object it receives should carry the _Orig_ values set when it was loaded. Failures
' go to the handler's Err_Handler, and the caller gets a default object, False, or a
' LogCriticalError statement rather than an exception.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports Multilingual
Imports ManageParameters


''' <summary>
''' All data access is Shared. GetDetails is the only instance member and is reached through the
''' iGetDetails interface.
''' </summary>
Public Class clsTyreRepairs
    Implements iGetDetails

#Region "Table Connection Functions"

    ' Description: [Returns a line from the dataset.]
    Public Shared Function Populate_TMS_TyreRepairs(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_TMS_TyreRepairs
        Dim rowTyreRepairs As DataRow
        ' The object is created before the Try so that an empty dataset, an error result or an
        ' exception still returns an instance that holds its default values.
        Dim typTyreRepairs As New cls_TMS_TyreRepairs
        Try


            ' DatasetIsEmpty gives three outcomes. Only the False outcome, meaning rows are
            ' present, copies any data.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    'error in dataset
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                ' An empty result copies nothing, and the caller gets the default object back
                ' unchanged.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    ' lRow is a Long but the row index is an Integer, so CInt is applied first.
                    ' With the default of 0 the first row is read. An index past the last row
                    ' throws, the Catch below handles it, and no fields are set.
                    rowTyreRepairs = dtsDataset.Tables(0).Rows(CInt(lRow))

                    With rowTyreRepairs
                        typTyreRepairs.ID = CLng(.Item("ID"))
                        ' Calling .ToString turns a DBNull into an empty string, so the text
                        ' columns load even when the database holds null. The numeric columns have
                        ' no such guard.
                        typTyreRepairs.RepairNo = CStr(.Item("RepairNo").ToString)
                        typTyreRepairs.RepairType = CInt(.Item("RepairType"))
                        ' The loaded value is kept beside the editable one so that later code can
                        ' tell what was read from the database.
                        typTyreRepairs._Orig_RepairType = CInt(.Item("RepairType"))
                        typTyreRepairs.TyreID = CLng(.Item("TyreID"))
                        typTyreRepairs.DepotID = CLng(.Item("DepotID"))
                        ' The date columns may be null. A DBNull leaves the property at its
                        ' default instead of throwing in CDate.
                        If Not (IsDBNull(.Item("RepairDate"))) Then
                            typTyreRepairs.RepairDate = CDate(.Item("RepairDate"))
                        End If
                        If Not (IsDBNull(.Item("EnteredDate"))) Then
                            typTyreRepairs.EnteredDate = CDate(.Item("EnteredDate"))
                        End If
                        If Not (IsDBNull(.Item("LastUpdatedDate"))) Then
                            typTyreRepairs.LastUpdatedDate = CDate(.Item("LastUpdatedDate"))
                        End If
                        typTyreRepairs.EnteredBy = CLng(.Item("EnteredBy"))
                        typTyreRepairs.LastUpdatedBy = CLng(.Item("LastUpdatedBy"))
                        typTyreRepairs.Repairer = CStr(.Item("Repairer").ToString)
                        typTyreRepairs.EmployeeID = CLng(.Item("EmployeeID"))
                        typTyreRepairs.CreditorID = CLng(.Item("CreditorID"))
                        typTyreRepairs.InvoiceID = CLng(.Item("InvoiceID"))
                        typTyreRepairs.Description = CStr(.Item("Description").ToString)
                        typTyreRepairs.RepairCost = CDbl(.Item("RepairCost"))
                        typTyreRepairs.OtherCost = CDbl(.Item("OtherCost"))
                        typTyreRepairs.CaseKms = CDbl(.Item("CaseKms"))
                        typTyreRepairs.RetreadKms = CDbl(.Item("RetreadKms"))
                        typTyreRepairs.RetreadCount = CInt(.Item("RetreadCount"))
                        typTyreRepairs.StatusID = CLng(.Item("StatusID"))
                        ' UpdateTMS_TyreRepairs compares this copy with StatusID to detect a
                        ' change of status since loading.
                        typTyreRepairs._Orig_StatusID = CLng(.Item("StatusID"))
                    End With

            End Select

        Catch ex As Exception
            ' If a conversion fails partway through, the fields assigned before the failure stay
            ' set on the returned object.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTyreRepairs


    End Function


    ''' <summary>
    ''' Builds one batch of text: the UPDATE, then any retread SQL for the tyre. It runs the batch
    ''' with a single ExecSQL call and returns that call's result.
    ''' </summary>
    Public Shared Function UpdateTMS_TyreRepairs(ByVal typTMS_TyreRepairs As cls_TMS_TyreRepairs, typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False
        Try
            'update parent record
            sSQL = ""
            ' The UPDATE comes first, and any tyre SQL is appended after it.
            sSQL = GetSQL_Update_TMS_TyreRepairs(typTMS_TyreRepairs, typConnection)


            With typTMS_TyreRepairs
                'if repaired or completed then add an operation to the tyre record so it becomes 
                'available for service
                If .RepairType = eTyreRepairType.Retread And ._Orig_StatusID = clsTyreRepairStatusVar.StatusID_Entered And (.StatusID = clsTyreRepairStatusVar.StatusID_Repaired Or .StatusID = clsTyreRepairStatusVar.StatusID_Completed) Then
                    sSQL += clsTyre.GetSQL_Retread_Apply(.TyreID, typConnection)
                End If

                'if the repair record was repaired or completed and now
                ' its entered or cancelled, reverse the retread addition
                If .RepairType = eTyreRepairType.Retread And (._Orig_StatusID = clsTyreRepairStatusVar.StatusID_Repaired Or ._Orig_StatusID = clsTyreRepairStatusVar.StatusID_Completed) And (.StatusID = clsTyreRepairStatusVar.StatusID_Entered Or .StatusID = clsTyreRepairStatusVar.StatusID_Cancelled) Then
                    ' Reversal is made only when the loaded status was Repaired or Completed and the new status
                    ' is Entered or Cancelled. CInt rounds RetreadKms to the nearest whole number,
                    ' with halves going to the even number: 1500.5 gives 1500 and 1501.5 gives
                    ' 1502.
                    sSQL += clsTyre.GetSQL_Retread_Reverse(.TyreID, CInt(.RetreadKms), typConnection)
                End If

            End With


            ' All statements go to the database in one ExecSQL call.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)


            ' A False result is reported with the connector's last stored exception, and False is
            ' passed back to the caller.
            If Not bReturn Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts a new repair and, for a Retread that is already Repaired or Completed, applies the
    ''' retread to the tyre in the same batch.
    ''' </summary>
    Public Shared Function InsertTMS_TyreRepairs(typTMS_TyreRepairs As cls_TMS_TyreRepairs, typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String
        Dim bReturn As Boolean = False
        Try
            sSQL = ""
            sSQL = GetSQL_Insert_TMS_TyreRepairs(typTMS_TyreRepairs, typConnection)

            With typTMS_TyreRepairs

                'if repaired or completed then add an operation to the tyre record so it becomes 
                'available for service
                If .RepairType = eTyreRepairType.Retread And (.StatusID = clsTyreRepairStatusVar.StatusID_Repaired Or .StatusID = clsTyreRepairStatusVar.StatusID_Completed) Then

                    sSQL += clsTyre.GetSQL_Retread_Apply(.TyreID, typConnection)
                End If

            End With

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bReturn Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function


#End Region

#Region "SQL String Generation Functions"

    ' Description: [Generates the Insert SQL string required to insert a record. Returns a string.]
    Public Shared Function GetSQL_Insert_TMS_TyreRepairs(typTMS_TyreRepairs As cls_TMS_TyreRepairs, typConnection As clsConnectionVars) As String
        ' The repair number is produced inside the batch and not taken from the object. The text
        ' declares @TyreRepairNo, fills it, and then uses it in the VALUES list. ID is not in the
        ' column list.
        Dim sSQL As String = ""

        Try

            With typTMS_TyreRepairs

                sSQL += " DECLARE @TyreRepairNo AS nvarchar(20) "
                ' The text returned by GenerateNumber sits inside parentheses on a SET, so it is
                ' run as a scalar SQL expression in the same batch as the INSERT.
                sSQL += " SET @TyreRepairNo = (" & clsCommonFunctions.GenerateNumber(typConnection, "TYREREPAIRS", "", "", False, "", 0, False) & ")"

                sSQL += " INSERT INTO [TMS_TyreRepairs] "
                sSQL += " ( "
                sSQL += "  [RepairNo] "
                sSQL += ", [RepairType] "
                sSQL += ", [TyreID] "
                sSQL += ", [DepotID] "
                sSQL += ", [RepairDate] "
                sSQL += ", [EnteredDate] "
                sSQL += ", [LastUpdatedDate] "
                sSQL += ", [EnteredBy] "
                sSQL += ", [LastUpdatedBy] "
                sSQL += ", [Repairer] "
                sSQL += ", [EmployeeID] "
                sSQL += ", [CreditorID] "
                sSQL += ", [InvoiceID] "
                sSQL += ", [Description] "
                sSQL += ", [RepairCost] "
                sSQL += ", [OtherCost] "
                sSQL += ", [CaseKms] "
                sSQL += ", [RetreadKms] "
                sSQL += ", [RetreadCount] "
                sSQL += ", [StatusID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += " @TyreRepairNo "
                ' Numbers are appended through VB's string conversion, while dates and text pass
                ' through the connector's Date2SQL and Str2SQL helpers.
                sSQL += ", " & .RepairType
                sSQL += ", " & .TyreID
                sSQL += ", " & .DepotID
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.RepairDate)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdatedDate)
                sSQL += ", " & .EnteredBy
                sSQL += ", " & .LastUpdatedBy
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Repairer)
                sSQL += ", " & .EmployeeID
                sSQL += ", " & .CreditorID
                sSQL += ", " & .InvoiceID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", " & .RepairCost
                sSQL += ", " & .OtherCost
                sSQL += ", " & .CaseKms
                sSQL += ", " & .RetreadKms
                sSQL += ", " & .RetreadCount
                sSQL += ", " & .StatusID
                sSQL += " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text becomes a LogCriticalError call that names this method.
            ' A caller that runs the result therefore runs that call instead of a partly built
            ' INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL


    End Function


    ' Description: [Generates the Update SQL string required to update a record. Returns string.]
    Public Shared Function GetSQL_Update_TMS_TyreRepairs(typTMS_TyreRepairs As cls_TMS_TyreRepairs, typConnection As clsConnectionVars) As String
        ' The UPDATE leaves out EnteredDate and EnteredBy, so those columns keep the values
        ' written at insert. Unlike the insert, it writes RepairNo from the object.
        Dim sSQL As String = ""
        Try
            With typTMS_TyreRepairs
                sSQL = " UPDATE [TMS_TyreRepairs] "
                sSQL += " SET "
                sSQL = sSQL & "  [RepairNo] = " & typConnection.dbcConnector.Str2SQL(.RepairNo)
                sSQL = sSQL & ", [RepairType] = " & .RepairType
                sSQL = sSQL & ", [TyreID] = " & .TyreID
                sSQL = sSQL & ", [DepotID] = " & .DepotID
                sSQL = sSQL & ", [RepairDate] = " & typConnection.dbcConnector.Date2SQL(.RepairDate)
                sSQL = sSQL & ", [LastUpdatedDate] = " & typConnection.dbcConnector.Date2SQL(.LastUpdatedDate)
                sSQL = sSQL & ", [LastUpdatedBy] = " & .LastUpdatedBy
                sSQL = sSQL & ", [Repairer] = " & typConnection.dbcConnector.Str2SQL(.Repairer)
                sSQL = sSQL & ", [EmployeeID] = " & .EmployeeID
                sSQL = sSQL & ", [CreditorID] = " & .CreditorID
                sSQL = sSQL & ", [InvoiceID] = " & .InvoiceID
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [RepairCost] = " & .RepairCost
                sSQL = sSQL & ", [OtherCost] = " & .OtherCost
                sSQL = sSQL & ", [CaseKms] = " & .CaseKms
                sSQL = sSQL & ", [RetreadKms] = " & .RetreadKms
                sSQL = sSQL & ", [RetreadCount] = " & .RetreadCount
                sSQL = sSQL & ", [StatusID] = " & .StatusID
                ' Only the row whose ID matches the object's ID is changed.
                sSQL = sSQL & " WHERE [ID] = " & .ID


            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    ' Description: [Generates the Delete SQL string required to delete a record. Returns string.]
    Public Shared Function GetSQL_Delete_TMS_TyreRepairs(typTMS_TyreRepairs As cls_TMS_TyreRepairs, typConnection As clsConnectionVars) As String
        ' Only builds the DELETE text. No method in this class runs it.
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [TMS_TyreRepairs] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typTMS_TyreRepairs.ID


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try
        Return sSQL
    End Function

    '' Description: [Generates the Select SQL string required to get one ore more records. Returns string.]
    Public Shared Function GetSQL_TMS_TyreRepairs(ByVal sCondition As String, typConnection As clsConnectionVars) As String
        ' The column list matches the names that Populate_TMS_TyreRepairs reads by key.
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "

            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [RepairNo] "
            sSQL = sSQL & ", [RepairType] "
            sSQL = sSQL & ", [TyreID] "
            sSQL = sSQL & ", [DepotID] "
            sSQL = sSQL & ", [RepairDate] "
            sSQL = sSQL & ", [EnteredDate] "
            sSQL = sSQL & ", [LastUpdatedDate] "
            sSQL = sSQL & ", [EnteredBy] "
            sSQL = sSQL & ", [LastUpdatedBy] "
            sSQL = sSQL & ", [Repairer] "
            sSQL = sSQL & ", [EmployeeID] "
            sSQL = sSQL & ", [CreditorID] "
            sSQL = sSQL & ", [InvoiceID] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & ", [RepairCost] "
            sSQL = sSQL & ", [OtherCost] "
            sSQL = sSQL & ", [CaseKms] "
            sSQL = sSQL & ", [RetreadKms] "
            sSQL = sSQL & ", [RetreadCount] "
            sSQL = sSQL & ", [StatusID] "
            sSQL = sSQL & " FROM [TMS_TyreRepairs] "
            ' sCondition is appended exactly as given, so it must begin with a space and its own
            ' WHERE or ORDER BY. An empty string selects every row.
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "Populate Type Classes Functions"

    ' Description: [Retrieves one or more records and load one ore more type classes. Returns filled or empty type class.]
    Public Shared Function GetTMS_TyreRepairs(ByVal lTMS_TyreRepairsID As Long, typConnection As clsConnectionVars) As cls_TMS_TyreRepairs
        Dim typReturn As New cls_TMS_TyreRepairs

        Try
            ' The ID overload builds a WHERE clause on ID and hands it to the string overload.
            typReturn = GetTMS_TyreRepairs(" WHERE [ID] = " & lTMS_TyreRepairsID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn

    End Function

    ' Description: [Retrieves one or more records and load one ore more type classes. Returns filled or empty type class.]
    Public Shared Function GetTMS_TyreRepairs(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_TyreRepairs
        ' Loads only the first row of the result (lRow 0), even if the clause matches several
        ' records.
        Dim sSQL As String
        Dim typReturn As New cls_TMS_TyreRepairs
        Dim dtsDataset As DataSet

        Try

            sSQL = ""
            sSQL = GetSQL_TMS_TyreRepairs(sSearchClause, typConnection)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            typReturn = clsTyreRepairs.Populate_TMS_TyreRepairs(dtsDataset, typConnection, 0)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

#End Region

#Region "iGetDetails Members"

    ' Description: [iGetDetails]
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails

        ' Looks up a single repair by ID or by RepairNo. On a unique match it fills the three
        ' ByRef outputs and returns True. No match, more than one match or an error returns False.
        Dim sSQL As String = ""
        Dim dtsTyreRepairs As DataSet

        Try

            If Not (eSearch = eSearchField.ID) Then
                ' For code and description searches the query is wrapped as a derived table and
                ' limited to two rows. Reading two rows is enough to tell a unique match from an
                ' ambiguous one without fetching every match.
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [TMS_TyreRepairs].[ID] "
            sSQL = sSQL & ", [TMS_TyreRepairs].[RepairNo] "
            sSQL = sSQL & " FROM [TMS_TyreRepairs] "

            If eSearch = eSearchField.ID Then

                sSQL = sSQL & " WHERE [TMS_TyreRepairs].[ID] = " & lID

            Else

                sSQL = sSQL & " ) As [TMS_TyreRepairs] "
                sSQL = sSQL & " WHERE "
                Select Case eSearch

                    Case eSearchField.Code
                        ' Both the Code and the Description search compare against RepairNo,
                        ' because that is the only text column selected.
                        sSQL = sSQL & " RepairNo = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case eSearchField.Description
                        sSQL = sSQL & " RepairNo = " & chlHandler.DatabaseObject.Str2SQL(sDescription)

                End Select

            End If

            dtsTyreRepairs = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsTyreRepairs)

                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False
                    ' For example, if sCode "R100" matches three rows, TOP 2 returns two, the
                    ' count is over 1, and False is returned with the ByRef outputs left as they
                    ' were.
                    If dtsTyreRepairs.Tables(0).Rows.Count > 1 Then
                        'more than one found
                        Return False
                    Else

                        ' sCode and sDescription both receive RepairNo.
                        sCode = CStr(dtsTyreRepairs.Tables(0).Rows(0)("RepairNo"))
                        sDescription = CStr(dtsTyreRepairs.Tables(0).Rows(0)("RepairNo"))
                        lID = CLng(dtsTyreRepairs.Tables(0).Rows(0)("ID"))
                        Return True
                    End If

            End Select

        Catch ex As Exception
            ' Exceptions here are reported with an Exclamation style, and the method then falls
            ' through to return False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)

        End Try

        Return False

    End Function

#End Region

#Region "Specialised Get Functions"

    '' Description: Checks for repair already in progress
    Public Shared Function IsExist_TyreRepair(lTyreID As Long, typConnection As clsConnectionVars, Optional lExceptID As Long = 0,
 Optional eRepairType As eTyreRepairType = Nothing) As Boolean
        ' Returns True when the tyre already has a repair in Entered status, optionally leaving
        ' out one record ID and filtering by repair type. On any error it also returns True, so a
        ' save that checks it stops.
        Dim sSearch As String = ""
        Dim sSQL As String = ""
        Dim dtsTemp As DataSet
        Dim lStatusID_Entered As Long

        Try

            ' The Entered status ID is looked up through clsParamVar each time, not taken from
            ' clsTyreRepairStatusVar.
            lStatusID_Entered = clsParamVar.GetID(typConnection, "TYREREPAIR_STATUS", 1, ReturnTypes.NumField1, False)

            'check for exisiting records

            sSearch = " WHERE TyreID = " & lTyreID
            sSearch = sSearch & " AND StatusID = " & lStatusID_Entered

            ' Passing the ID of the record being edited keeps that record from counting against
            ' itself. A value of 0 or less excludes nothing.
            If lExceptID > 0 Then
                sSearch = sSearch & " AND ID <> " & lExceptID
            End If

            ' Nothing for an enum is its zero value, so the RepairType filter is added only for a
            ' non-zero type.
            If Not (eRepairType = Nothing) Then
                sSearch = sSearch & " AND RepairType = " & eRepairType
            End If

            sSQL = GetSQL_TMS_TyreRepairs(sSearch, typConnection)

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)

                ' A failed query is treated as a match, so the caller acts as if a repair already
                ' exists.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    'if we have an error assume that entry already exists!
                    Return True

                Case TrueFalseErrorType.True
                    'entry doesnt exist
                    Return False

                Case TrueFalseErrorType.False
                    'entry exists
                    Return True

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        'if we get this far, there has been an error, so return true so save process 
        'doesnt proceed
        Return True
    End Function

    ''' <summary>
    ''' Sums RepairCost plus OtherCost across every repair of the tyre, whatever its status. For
    ''' example, rows (100, 20) and (50, 0) give 170.
    ''' </summary>
    Public Shared Function GetTotalRepairCost(lTyreID As Long, typConnection As clsConnectionVars) As Decimal
        Dim sSQL As String = ""
        Dim dtsTyreRepairs As DataSet
        ' New Decimal starts at zero, which is what is returned when the query fails.
        Dim decTotalCost As New Decimal

        Try
            sSQL += " SELECT "
            sSQL += "  SUM (RepairCost + OtherCost) AS TotalCost "
            sSQL += " FROM TMS_TyreRepairs "
            sSQL += " WHERE TyreID = " & lTyreID

            dtsTyreRepairs = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTyreRepairs)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False
                    ' SUM with no matching rows still returns one row holding NULL. ToString turns
                    ' that into an empty string and Val turns it into 0, so a tyre with no repairs
                    ' yields 0. A row where either cost is NULL adds NULL, which SUM skips.
                    decTotalCost = CDec(Val(dtsTyreRepairs.Tables(0).Rows(0)("TotalCost").ToString))

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return decTotalCost
    End Function

#End Region

End Class
