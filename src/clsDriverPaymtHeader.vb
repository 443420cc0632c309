' Maps rows of the TMS_DriverPaymtHeader table to cls_TMS_DriverPaymtHeader objects and back by
' building SQL text through string concatenation and running it on the dbcConnector held in
' clsConnectionVars. Reads go from GetDriverPaymtHeader to GetSQL_DriverPaymtHeader, then
' GetDataSet, then Populate_DriverPaymtHeader. Writes go from Insert or Update to their GetSQL_
' builder and then to ExecSQL or a transaction. Every method is Shared and keeps no state, so the
' connection object is the only shared context: its dbcConnector runs statements and its
' chlHandler receives errors. Errors are reported to chlHandler rather than thrown, so callers see
' failure only as a False result, a default-valued object, or an EXEC LogCriticalError statement
' returned by a builder.
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports DBConnector.DBCommands
Imports CentralHandlerLibrary.clsConstants
Imports ICS_Enums
Imports ICS_Security
Imports DBConnector
Imports CommonLibrary.clsCommonFunctions


''' <summary>
''' Holds no fields; each call takes the connection explicitly, so the methods may be called in any
''' order and from any caller that owns a clsConnectionVars.
''' </summary>
Public Class clsDriverPaymtHeader
	'---------------------------------------------------------------------------
	' Method :    Populate_DriverPaymtHeader
	' Purpose :   Populate the object with the values from the dataset 
	' Result :    object
	' Params :    ByVal dtsDataset as DataSet
	'             ByVal typConnection as clsConnectionVars
    '             ByVal lRow as Long
	' Modified :  
	'     Ref. no.    Date        By      
	'---------------------------------------------------------------------------
	Public Shared Function Populate_DriverPaymtHeader(ByVal dtsDataset As System.Data.DataSet, _
										   ByVal typConnection As DBStructure.clsConnectionVars, _
                                  Optional ByVal lRow As Long = 0) As DBStructure.cls_TMS_DriverPaymtHeader
        ' Created before the Try so that the caller always receives an object, even when the
        ' dataset check fails or a column cast throws.
        Dim objDriverPaymtHeader As New cls_TMS_DriverPaymtHeader

        Try

            'loop thru filled dataset
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                ' Only a definite False from the emptiness check reads a row; any other result
                ' apart from Error leaves the new object with its default values.
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow selects the row in the first table; with the default 0 only the first
                    ' returned row is read, so a query matching several rows yields just that one.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Columns other than PaymentDate, CreatedDate and LastUpdated are cast
                        ' without a DBNull check, so a null in one of them throws here and the
                        ' Catch returns an object filled only up to the failing column.
                        objDriverPaymtHeader.ID = CType(.Item("ID"), Long)
                        objDriverPaymtHeader.PaymentNo = .Item("PaymentNo").ToString
                        ' PaymentDate may be null in the table; when it is, the property keeps
                        ' whatever default the new object gave it.
                        If Not (IsDBNull(.Item("PaymentDate"))) Then
                            objDriverPaymtHeader.PaymentDate = CType(.Item("PaymentDate"), Date)
                        End If
                        objDriverPaymtHeader.DriverID = CType(.Item("DriverID"), Long)
                        objDriverPaymtHeader.HourlyRate = CType(.Item("HourlyRate"), Decimal)
                        objDriverPaymtHeader.Notes = .Item("Notes").ToString
                        objDriverPaymtHeader.TotalDeliveryHours = CType(.Item("TotalDeliveryHours"), Decimal)
                        objDriverPaymtHeader.TotalPickupHours = CType(.Item("TotalPickupHours"), Decimal)
                        objDriverPaymtHeader.TotalDeliveryCost = CType(.Item("TotalDeliveryCost"), Decimal)
                        objDriverPaymtHeader.TotalPickupCost = CType(.Item("TotalPickupCost"), Decimal)
                        objDriverPaymtHeader.TotalAmount = CType(.Item("TotalAmount"), Decimal)
                        objDriverPaymtHeader.StatusID = CType(.Item("StatusID"), Long)
                        objDriverPaymtHeader.GLLocationID = CType(.Item("GLLocationID"), Long)
                        objDriverPaymtHeader.CreatedBy = CType(.Item("CreatedBy"), Long)
                        objDriverPaymtHeader.LastUpdatedBy = CType(.Item("LastUpdatedBy"), Long)
                        objDriverPaymtHeader.NetAmount = CType(.Item("NetAmount"), Decimal)
                        objDriverPaymtHeader.TotalTax = CType(.Item("TotalTax"), Decimal)
                        If Not (IsDBNull(.Item("CreatedDate"))) Then
                            objDriverPaymtHeader.CreatedDate = CType(.Item("CreatedDate"), Date)
                        End If
                        If Not (IsDBNull(.Item("LastUpdated"))) Then
                            objDriverPaymtHeader.LastUpdated = CType(.Item("LastUpdated"), Date)
                        End If
                        ' The stored value is cast straight to the YesNoType enum, so the column
                        ' holds the enum's underlying number.
                        objDriverPaymtHeader.Printed = CType(.Item("Printed"), YesNoType)
                    End With
                ' The connector reports its own failure through GetErrorException, which is passed
                ' on so that the handler gets the database error rather than a local exception.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                      typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            ' Reports the exception without rethrowing; execution continues to the assignment
            ' below, which still returns the object.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                                      MsgBoxStyle.Critical)
        End Try

        ' Reached on every path, including after an error, which is why the result is never
        ' Nothing.
        Populate_DriverPaymtHeader = objDriverPaymtHeader

    End Function

    '---------------------------------------------------------------------------
    ' Method :    UpdateDriverPaymtHeader
    ' Purpose :   Update the DriverPaymtHeader table
    ' Result :    True (succeded), False (failed) 
    ' Params :    ByVal typConnection as clsConnectionVars
    ' Modified : 
    '     Ref. no.    Date        By      
    '---------------------------------------------------------------------------
    Public Shared Function UpdateDriverPaymtHeader(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, _
                                        ByVal typConnection As clsConnectionVars) As Boolean
        ' False is the result on every failure path, including an exception thrown before the
        ' transaction result is known.
        UpdateDriverPaymtHeader = False

        Try

            Dim sSQL As String = ""
            ' The UPDATE runs inside a transaction so that it is committed only after it has
            ' executed successfully.
            typConnection.dbcConnector.BeginTransaction()

            ' The builder does not execute anything; on failure it returns a logging statement
            ' instead of the UPDATE, and that text is what runs here.
            sSQL = GetSQL_Update_DriverPaymtHeader(typDriverPaymtHeader, typConnection)
            UpdateDriverPaymtHeader = typConnection.dbcConnector.ExecTransaction(sSQL)


            ' Commit is attempted only after a successful execute, and its own result replaces the
            ' return value, so a failed commit also makes the method return False.
            If UpdateDriverPaymtHeader Then
                UpdateDriverPaymtHeader = typConnection.dbcConnector.CommitTransaction
            End If
            ' Catches both a failed execute and a failed commit: either way the transaction is
            ' rolled back before the error is reported.
            If Not UpdateDriverPaymtHeader Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                  typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function
    '---------------------------------------------------------------------------
    ' Method :    InsertDriverPaymtHeader
    ' Purpose :   Insert in the DriverPaymtHeader table
    ' Result :    True (succeded), False (failed) 
    ' Params :    ByVal typConnection as clsConnectionVars
    ' Modified : 
    '     Ref. no.    Date        By      
    '---------------------------------------------------------------------------
    Public Shared Function InsertDriverPaymtHeader(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, _
                                        ByVal typConnection As clsConnectionVars) As Boolean
        ' Stays False unless ExecSQL reports success for a real INSERT; no transaction is used, so
        ' the batch runs as a single statement.
        InsertDriverPaymtHeader = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_DriverPaymtHeader(typDriverPaymtHeader, typConnection)
            ' Every GetSQL_ builder in this class returns text starting with this exact prefix
            ' when it fails, and the ordinal comparison requires an exact, case-sensitive match of
            ' that prefix.
            If sSQL.StartsWith("EXEC LogCriticalError", StringComparison.Ordinal) Then
                ' The statement could not be built, so only the logging call runs and no row is inserted.
                typConnection.dbcConnector.ExecSQL(sSQL)
            ElseIf typConnection.dbcConnector.ExecSQL(sSQL) Then
                ' The return value only says that ExecSQL succeeded; the new ID and the generated
                ' PaymentNo are not read back.
                InsertDriverPaymtHeader = True
            Else
                ' Reached when the INSERT itself fails at the database; the builder raised no
                ' error in this case, so this is the only report of it.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                  typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '---------------------------------------------------------------------------
    ' Method :    GetSQL_Insert_DriverPaymtHeader
    ' Purpose :   Construct sql statement to insert into the database
    ' Result :    string
    ' Params :    ByVal typDriverPaymtHeader as cls_TMS_DriverPaymtHeader
    '             ByVal typConnection as clsConnectionVars
    ' Modified : 
    '     Ref. no.    Date        By      
    '---------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_DriverPaymtHeader(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, _
                            ByVal typConnection As clsConnectionVars) As String
        ' The text is built by appending, so it must start empty; a failure replaces the partial
        ' text entirely in the Catch.
        GetSQL_Insert_DriverPaymtHeader = ""

        Try
            ' One variable name is used in three places: the DECLARE, the SET and the VALUES list,
            ' so all three must stay in step if it is renamed.
            Dim sPaymentNo As String = " @PaymentNo "
            GetSQL_Insert_DriverPaymtHeader &= " DECLARE " & sPaymentNo & " AS VARCHAR(50) "
            ' Whatever SQL text GenerateNumber returns is wrapped in parentheses as the value
            ' assigned to the variable, so it must evaluate to one value; the number is therefore
            ' produced when the batch runs, not while the string is built.
            GetSQL_Insert_DriverPaymtHeader &= " SET " & sPaymentNo & " = " & "(" & clsCommonFunctions.GenerateNumber(typConnection, "DRIVER_PAYMT", "", "", False, "", 0, False) & " ) "

            With typDriverPaymtHeader
                ' Column order in this list must match the value order in VALUES below one for
                ' one; adding a column means adding it in both places at the same position.
                GetSQL_Insert_DriverPaymtHeader &= " INSERT INTO [TMS_DriverPaymtHeader] "
                GetSQL_Insert_DriverPaymtHeader &= " ( "
                GetSQL_Insert_DriverPaymtHeader &= "  [PaymentNo] "
                GetSQL_Insert_DriverPaymtHeader &= ", [PaymentDate] "
                GetSQL_Insert_DriverPaymtHeader &= ", [DriverID] "
                GetSQL_Insert_DriverPaymtHeader &= ", [HourlyRate] "
                GetSQL_Insert_DriverPaymtHeader &= ", [Notes] "
                GetSQL_Insert_DriverPaymtHeader &= ", [TotalDeliveryHours] "
                GetSQL_Insert_DriverPaymtHeader &= ", [TotalPickupHours] "
                GetSQL_Insert_DriverPaymtHeader &= ", [TotalDeliveryCost] "
                GetSQL_Insert_DriverPaymtHeader &= ", [TotalPickupCost] "
                GetSQL_Insert_DriverPaymtHeader &= ", [TotalAmount] "
                GetSQL_Insert_DriverPaymtHeader &= ", [StatusID] "
                GetSQL_Insert_DriverPaymtHeader &= ", [GLLocationID] "
                GetSQL_Insert_DriverPaymtHeader &= ", [CreatedBy] "
                GetSQL_Insert_DriverPaymtHeader &= ", [LastUpdatedBy] "
                GetSQL_Insert_DriverPaymtHeader &= ", [NetAmount] "
                GetSQL_Insert_DriverPaymtHeader &= ", [TotalTax] "
                GetSQL_Insert_DriverPaymtHeader &= ", [CreatedDate] "
                GetSQL_Insert_DriverPaymtHeader &= ", [LastUpdated] "
                GetSQL_Insert_DriverPaymtHeader &= ", [Printed] "
                GetSQL_Insert_DriverPaymtHeader &= " ) "
                GetSQL_Insert_DriverPaymtHeader &= " VALUES "
                GetSQL_Insert_DriverPaymtHeader &= " ( "
                ' PaymentNo comes from the variable set above, never from the object's PaymentNo
                ' property.
                GetSQL_Insert_DriverPaymtHeader &= "  " & sPaymentNo
                ' Dates and text go through the connector's Date2SQL and Str2SQL helpers, while
                ' numeric fields are concatenated directly as their string form.
                GetSQL_Insert_DriverPaymtHeader &= ", " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                GetSQL_Insert_DriverPaymtHeader &= ", " & .DriverID
                GetSQL_Insert_DriverPaymtHeader &= ", " & .HourlyRate
                GetSQL_Insert_DriverPaymtHeader &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Insert_DriverPaymtHeader &= ", " & .TotalDeliveryHours
                GetSQL_Insert_DriverPaymtHeader &= ", " & .TotalPickupHours
                GetSQL_Insert_DriverPaymtHeader &= ", " & .TotalDeliveryCost
                GetSQL_Insert_DriverPaymtHeader &= ", " & .TotalPickupCost
                GetSQL_Insert_DriverPaymtHeader &= ", " & .TotalAmount
                GetSQL_Insert_DriverPaymtHeader &= ", " & .StatusID
                GetSQL_Insert_DriverPaymtHeader &= ", " & .GLLocationID
                GetSQL_Insert_DriverPaymtHeader &= ", " & .CreatedBy
                GetSQL_Insert_DriverPaymtHeader &= ", " & .LastUpdatedBy
                GetSQL_Insert_DriverPaymtHeader &= ", " & .NetAmount
                GetSQL_Insert_DriverPaymtHeader &= ", " & .TotalTax
                ' CreatedDate and LastUpdated both take the database server's clock at insert
                ' time; the object's own date values are ignored.
                GetSQL_Insert_DriverPaymtHeader &= ", " & "getdate() "
                GetSQL_Insert_DriverPaymtHeader &= ", " & "getdate() "
                ' Concatenating the enum writes its underlying number, which matches how
                ' Populate_DriverPaymtHeader casts the column back.
                GetSQL_Insert_DriverPaymtHeader &= ", " & CType(.Printed, YesNoType)
                GetSQL_Insert_DriverPaymtHeader &= " ) "
            End With

        Catch ex As Exception
            ' Replaces any partial SQL with a call that logs the failing method's name, so that
            ' the caller executes a logging call instead of an incomplete statement.
            GetSQL_Insert_DriverPaymtHeader = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '---------------------------------------------------------------------------
    ' Method :    GetSQL_Update_DriverPaymtHeader
    ' Purpose :   Construct sql statement to update database
    ' Result :    string
    ' Params :    ByVal typDriverPaymtHeader as cls_TMS_DriverPaymtHeader
    '             ByVal typConnection as clsConnectionVars
    ' Modified :  
    '     Ref. no.    Date        By      
    '---------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_DriverPaymtHeader(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, _
                            ByVal typConnection As clsConnectionVars) As String
        GetSQL_Update_DriverPaymtHeader = ""

        Try

            With typDriverPaymtHeader
                ' Assigned with = rather than &= so that the statement always starts fresh.
                GetSQL_Update_DriverPaymtHeader = " UPDATE [TMS_DriverPaymtHeader] "
                GetSQL_Update_DriverPaymtHeader &= " SET "
                ' PaymentNo, CreatedBy and CreatedDate are not in the SET list, so an update never
                ' changes the values written at insert.
                GetSQL_Update_DriverPaymtHeader &= "  [PaymentDate] = " & typConnection.dbcConnector.Date2SQL(.PaymentDate)
                GetSQL_Update_DriverPaymtHeader &= ", [DriverID] = " & .DriverID
                GetSQL_Update_DriverPaymtHeader &= ", [HourlyRate] = " & .HourlyRate
                GetSQL_Update_DriverPaymtHeader &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                GetSQL_Update_DriverPaymtHeader &= ", [TotalDeliveryHours] = " & .TotalDeliveryHours
                GetSQL_Update_DriverPaymtHeader &= ", [TotalPickupHours] = " & .TotalPickupHours
                GetSQL_Update_DriverPaymtHeader &= ", [TotalDeliveryCost] = " & .TotalDeliveryCost
                GetSQL_Update_DriverPaymtHeader &= ", [TotalPickupCost] = " & .TotalPickupCost
                GetSQL_Update_DriverPaymtHeader &= ", [TotalAmount] = " & .TotalAmount
                GetSQL_Update_DriverPaymtHeader &= ", [StatusID] = " & .StatusID
                GetSQL_Update_DriverPaymtHeader &= ", [GLLocationID] = " & .GLLocationID
                GetSQL_Update_DriverPaymtHeader &= ", [NetAmount] = " & .NetAmount
                GetSQL_Update_DriverPaymtHeader &= ", [TotalTax] = " & .TotalTax
                GetSQL_Update_DriverPaymtHeader &= ", [LastUpdatedBy] = " & .LastUpdatedBy
                ' LastUpdated is always set from the server clock; the object's LastUpdated
                ' property is ignored.
                GetSQL_Update_DriverPaymtHeader &= ", [LastUpdated] = getdate() "
                GetSQL_Update_DriverPaymtHeader &= ", [Printed] = " & CType(.Printed, YesNoType)
                GetSQL_Update_DriverPaymtHeader &= " WHERE "
                GetSQL_Update_DriverPaymtHeader &= " [ID] "
                GetSQL_Update_DriverPaymtHeader &= " = "
                ' The row is chosen only by the object's ID. For example, ID 42 ends the statement
                ' with WHERE [ID] = 42, and an ID that matches no row updates nothing.
                GetSQL_Update_DriverPaymtHeader &= .ID
            End With

        Catch ex As Exception
            ' Same failure contract as the insert builder: the caller receives a logging statement
            ' in place of the UPDATE.
            GetSQL_Update_DriverPaymtHeader = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '---------------------------------------------------------------------------
    ' Method :    GetSQL_Update_DriverPaymtHeader_NonML
    ' Purpose :   Construct sql statement to update database
    ' Result :    string
    ' Params :    ByVal typDriverPaymtHeader as cls_TMS_DriverPaymtHeader
    '             ByVal typConnection as clsConnectionVars
    ' Modified :  
    '     Ref. no.    Date        By      
    '---------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_DriverPaymtHeader_NonML(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, _
                        ByVal typConnection As clsConnectionVars) As String
        ' Builds the same UPDATE as GetSQL_Update_DriverPaymtHeader, but PaymentDate and Notes are
        ' left out, so those two columns keep their stored values.
        GetSQL_Update_DriverPaymtHeader_NonML = ""

        Try

            With typDriverPaymtHeader
                ' Apart from the missing two columns, the SET list here follows the same order of
                ' fields, with LastUpdated again taken from getdate().
                GetSQL_Update_DriverPaymtHeader_NonML = " UPDATE [TMS_DriverPaymtHeader] "
                GetSQL_Update_DriverPaymtHeader_NonML &= " SET "
                GetSQL_Update_DriverPaymtHeader_NonML &= "  [DriverID] = " & .DriverID
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [HourlyRate] = " & .HourlyRate
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [TotalDeliveryHours] = " & .TotalDeliveryHours
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [TotalPickupHours] = " & .TotalPickupHours
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [TotalDeliveryCost] = " & .TotalDeliveryCost
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [TotalPickupCost] = " & .TotalPickupCost
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [TotalAmount] = " & .TotalAmount
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [StatusID] = " & .StatusID
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [GLLocationID] = " & .GLLocationID
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [LastUpdatedBy] = " & .LastUpdatedBy
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [LastUpdated] = getdate() "
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [NetAmount] = " & .NetAmount
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [TotalTax] = " & .TotalTax
                GetSQL_Update_DriverPaymtHeader_NonML &= ", [Printed] = " & CType(.Printed, YesNoType)
                GetSQL_Update_DriverPaymtHeader_NonML &= " WHERE "
                GetSQL_Update_DriverPaymtHeader_NonML &= " [ID] "
                GetSQL_Update_DriverPaymtHeader_NonML &= " = "
                GetSQL_Update_DriverPaymtHeader_NonML &= .ID
            End With

        Catch ex As Exception
            ' A failure returns the same logging statement form as the other builders, naming this
            ' method.
            GetSQL_Update_DriverPaymtHeader_NonML = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '---------------------------------------------------------------------------
    '  Method :    GetSQL_Delete_DriverPaymtHeader
    '  Purpose :   Construct sql statement to delete the object
    'Result :    string
    'Params :    ByVal typDriverPaymtHeader as cls_TMS_DriverPaymtHeader
    '            ByVal typConnection as clsConnectionVars
    ' Modified : 
    '     Ref. no.    Date        By      
    '---------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_DriverPaymtHeader(ByVal typDriverPaymtHeader As cls_TMS_DriverPaymtHeader, _
                        ByVal typConnection As clsConnectionVars) As String
        ' Only builds the text; executing it and any transaction are left to the caller.
        GetSQL_Delete_DriverPaymtHeader = ""

        Try

            ' T-SQL accepts DELETE without FROM, so this removes only the rows whose ID matches
            ' below.
            GetSQL_Delete_DriverPaymtHeader = " DELETE [TMS_DriverPaymtHeader] "
            GetSQL_Delete_DriverPaymtHeader &= " WHERE "
            GetSQL_Delete_DriverPaymtHeader &= " [ID] = " & typDriverPaymtHeader.ID

        Catch ex As Exception
            ' On failure the caller gets a logging statement instead of the DELETE, so running the
            ' result then deletes nothing.
            GetSQL_Delete_DriverPaymtHeader = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '--------------------------------------------------------------------------------
    ' Method :    GetSQL_DriverPaymtHeader
    ' Purpose :   Construct sql statement to select from Database
    ' Result :    sql statement
    ' Params :    ByVal sCondition as string
    '             ByVal typConnection as clsConnectionVars
    ' Modified : 
    '     Ref. no.    Date        By      
    '---------------------------------------------------------------------------
    Public Shared Function GetSQL_DriverPaymtHeader(ByVal sCondition As String, _
                                           ByVal typConnection As clsConnectionVars) As String
        ' The select list here names the same columns that Populate_DriverPaymtHeader reads by
        ' name, so any column added to one must be added to the other.
        GetSQL_DriverPaymtHeader = ""

        Try

            GetSQL_DriverPaymtHeader = " SELECT "
            GetSQL_DriverPaymtHeader &= "  [ID] "
            GetSQL_DriverPaymtHeader &= ", [PaymentNo] "
            GetSQL_DriverPaymtHeader &= ", [PaymentDate] "
            GetSQL_DriverPaymtHeader &= ", [DriverID] "
            GetSQL_DriverPaymtHeader &= ", [HourlyRate] "
            GetSQL_DriverPaymtHeader &= ", [Notes] "
            GetSQL_DriverPaymtHeader &= ", [TotalDeliveryHours] "
            GetSQL_DriverPaymtHeader &= ", [TotalPickupHours] "
            GetSQL_DriverPaymtHeader &= ", [TotalDeliveryCost] "
            GetSQL_DriverPaymtHeader &= ", [TotalPickupCost] "
            GetSQL_DriverPaymtHeader &= ", [TotalAmount] "
            GetSQL_DriverPaymtHeader &= ", [StatusID] "
            GetSQL_DriverPaymtHeader &= ", [GLLocationID] "
            GetSQL_DriverPaymtHeader &= ", [NetAmount] "
            GetSQL_DriverPaymtHeader &= ", [TotalTax] "
            GetSQL_DriverPaymtHeader &= ", [CreatedBy] "
            GetSQL_DriverPaymtHeader &= ", [LastUpdatedBy] "
            GetSQL_DriverPaymtHeader &= ", [CreatedDate] "
            GetSQL_DriverPaymtHeader &= ", [LastUpdated] "
            GetSQL_DriverPaymtHeader &= ", [Printed] "
            GetSQL_DriverPaymtHeader &= " FROM [TMS_DriverPaymtHeader] "
            ' The condition is appended as given, so it must carry its own keyword such as WHERE;
            ' the trailing space after the table name separates the two.
            GetSQL_DriverPaymtHeader &= sCondition

        Catch ex As Exception
            ' If this logging statement is passed to GetDataSet instead of a SELECT, the populate
            ' step receives no header row.
            GetSQL_DriverPaymtHeader = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '--------------------------------------------------------------------------------
    ' Method :    GetDriverPaymtHeader
    ' Purpose :   Populate object from Database using primary key
    ' Result :    object
    ' Params :    ByVal lDriverPaymtHeaderID as Long
    '             ByVal typConnection as clsConnectionVars
    ' Modified : 
    '     Ref. no.    Date        By      
    '--------------------------------------------------------------------------------
    Public Shared Function GetDriverPaymtHeader(ByVal lDriverPaymtHeaderID As Long, _
                                      ByVal typConnection As clsConnectionVars) As DBStructure.cls_TMS_DriverPaymtHeader
        ' Starts with a fresh object so that an exception still returns a non-null result with
        ' default values.
        GetDriverPaymtHeader = New cls_TMS_DriverPaymtHeader

        Try

            ' The string argument makes this call resolve to the search-clause overload; for
            ' example, ID 42 gives the clause WHERE [ID] = 42.
            GetDriverPaymtHeader = GetDriverPaymtHeader(" WHERE [ID] = " & lDriverPaymtHeaderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _
                  ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '--------------------------------------------------------------------------------
    ' Method :    GetDriverPaymtHeader
    ' Purpose :   Populate object from Database using where clause
    ' Result :    object
    ' Params :    ByVal sSearchClause as string
    '             ByVal typConnection as clsConnectionVars
    ' Modified :  
    '     Ref. no.    Date        By      
    '--------------------------------------------------------------------------------
    Public Shared Function GetDriverPaymtHeader(ByVal sSearchClause As String, _
                                      ByVal typConnection As clsConnectionVars) As DBStructure.cls_TMS_DriverPaymtHeader
        ' Same default as the ID overload: a failure anywhere below leaves this empty object as
        ' the result.
        GetDriverPaymtHeader = New cls_TMS_DriverPaymtHeader

        Try
            'local declarations
            Dim sSQL As String = ""

            'generate sql statement to select 1 object
            sSQL = GetSQL_DriverPaymtHeader(sSearchClause, typConnection)

            'instantiate and populate DriverPaymtHeader object
            GetDriverPaymtHeader = clsDriverPaymtHeader.Populate_DriverPaymtHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _
                           ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Marks one payment header as printed without touching any other column, including LastUpdated
    ''' and LastUpdatedBy.
    ''' </summary>
    Public Shared Function UpdatePrintedFlag(ByVal lPaymentID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' No transaction is opened, so the single UPDATE either succeeds on its own or is reported
        ' as failed.
        UpdatePrintedFlag = False

        Try

            Dim sSQL As String = ""

            sSQL = " UPDATE [TMS_DriverPaymtHeader] "
            ' The enum value concatenates as its underlying number, the same form the insert and
            ' update builders write.
            sSQL &= " SET [Printed] = " & YesNoType.Yes
            sSQL &= " WHERE [ID] = " & lPaymentID

            ' The return value is ExecSQL's success flag; an ID that matches no row is not
            ' distinguished from a real update here.
            UpdatePrintedFlag = typConnection.dbcConnector.ExecSQL(sSQL)

            ' A failed execute is reported with the connector's own error, while exceptions go to
            ' the Catch below; both leave the result False.
            If Not UpdatePrintedFlag Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                              typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Marks many payment headers as printed with a single UPDATE, so all the listed rows are
    ''' changed by one statement.
    ''' </summary>
    Public Shared Function UpdatePrintedFlag(ByVal lstPaymentIDs As List(Of Long), ByVal typConnection As clsConnectionVars) As Boolean
        UpdatePrintedFlag = False

        Try

            Dim sSQL As String = ""

            sSQL = " UPDATE [TMS_DriverPaymtHeader] "
            sSQL &= " SET [Printed] = " & YesNoType.Yes
            ' The IN list is filled by the loop below and closed after it, so the parentheses
            ' always stay balanced.
            sSQL &= " WHERE [ID] IN ( "

            ' A separator is added before every ID except the first. For example, IDs 5, 9 and 12
            ' produce IN ( 5, 9, 12 ); a repeated ID simply matches the same row again.
            For i As Integer = 0 To lstPaymentIDs.Count - 1
                If i > 0 Then
                    sSQL &= ", "
                End If
                ' Each ID is a Long and is written as its plain number, so no quoting is needed.
                sSQL &= lstPaymentIDs(i)
            Next

            sSQL &= " ) "

            ' A list that is Nothing throws on Count above, and that exception lands in the Catch,
            ' which leaves the result False.
            UpdatePrintedFlag = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not UpdatePrintedFlag Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                              typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
