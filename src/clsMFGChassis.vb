' Reads and writes rows of the MFG_Chassis table and builds their SQL text, all through the
' database connector and error handler carried in a clsConnectionVars. Reads go from
' GetMFG_Chassis to GetSQL_MFG_Chassis and then to Populate_MFG_Chassis, which copies one row into
' a cls_MFG_Chassis. Writes build a statement with a GetSQL_ function and run it through
' ExecTransaction, opening and committing their own transaction unless the caller passes
' bWithinTxn. UpdateChassisFromSalesOrder works out a chassis status from a sales order and writes
' it back, caching two status IDs in shared fields. GetDetails answers the iGetDetails lookup by
' ID or code.
Option Explicit On

Imports ICS_Enums
Imports DBConnector
Imports AdvancedTextBox

Public Class clsMFGChassis
    Implements iGetDetails

    ''' <summary>
    ''' Shared cache of the in-stock status parameter ID, kept for the whole process and across all
    ''' callers; -1 means not yet looked up, and UpdateChassisFromSalesOrder fills it on its first
    ''' call.
    ''' </summary>
    Private Shared _lStatusID_InStock As Long = -1
    ''' <summary>
    ''' Same cache for the consignment status parameter ID, with the same -1 sentinel and loading
    ''' rule.
    ''' </summary>
    Private Shared _lStatusID_OnConsignment As Long = -1


    ''' <summary>
    ''' Copies row lRow (default 0) of the dataset's first table into a new cls_MFG_Chassis. An
    ''' empty dataset gives back an object with default values. A connector error or an exception is
    ''' reported through the handler and also returns that blank or partly filled object, so the
    ''' result alone does not tell a miss from a failure. The column names read here must match
    ''' those selected by GetSQL_MFG_Chassis.
    ''' </summary>
    Public Shared Function Populate_MFG_Chassis(ByVal dtsDataset As DataSet, _
                                         ByVal typConnection As clsConnectionVars, _
                                         Optional ByVal lRow As Long = 0) As cls_MFG_Chassis

        Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
        Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
        Dim typMFG_Chassis As New cls_MFG_Chassis
        Dim dtrDatarow As DataRow

        Try
            Select Case dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False

                    ' lRow is converted with CInt and must be within the first table's row count;
                    ' an index past the end throws and is caught below.
                    dtrDatarow = dtsDataset.Tables(CInt(TablesEnumeration.First)).Rows(CInt(lRow))

                    '----- Get all the fields information from the DB -----
                    With typMFG_Chassis
                        .ID = DBKnownNullData(dtrDatarow.Item("ID"), Types.DataTypeLong)
                        .Code = DBKnownNullData(dtrDatarow.Item("Code"), Types.DataTypeString).ToString
                        .Description = DBKnownNullData(dtrDatarow.Item("Description"), Types.DataTypeString).ToString
                        .ProductID = DBKnownNullData(dtrDatarow.Item("ProductID"), Types.DataTypeLong)
                        .StatusID = DBKnownNullData(dtrDatarow.Item("StatusID"), Types.DataTypeLong)
                        .JobID = DBKnownNullData(dtrDatarow.Item("JobID"), Types.DataTypeLong)
                        .SalesOrderLineID = DBKnownNullData(dtrDatarow.Item("SalesOrderLineID"), Types.DataTypeLong)
                        .PlyColourID = DBKnownNullData(dtrDatarow.Item("PlyColourID"), Types.DataTypeLong)
                        .CushionColourID = DBKnownNullData(dtrDatarow.Item("CushionColourID"), Types.DataTypeLong)
                        .Awning = DBKnownNullData(dtrDatarow.Item("Awning"), Types.DataTypeInteger)
                        .ChassisTypeID = DBKnownNullData(dtrDatarow.Item("ChassisTypeID"), Types.DataTypeLong)
                        .Active = DBKnownNullData(dtrDatarow.Item("Active"), Types.DataTypeInteger)
                        .Notes = DBKnownNullData(dtrDatarow.Item("Notes"), Types.DataTypeString).ToString
                        .CreatedBy = DBKnownNullData(dtrDatarow.Item("CreatedBy"), Types.DataTypeLong)
                        ' The two date columns are assigned only when not null, because CDate
                        ' throws on DBNull; a null leaves the object's default date.
                        If Not IsDBNull(dtrDatarow.Item("CreatedDate")) Then .CreatedDate = CDate(dtrDatarow.Item("CreatedDate"))
                        .LastUpdatedBy = DBKnownNullData(dtrDatarow.Item("LastUpdatedBy"), Types.DataTypeLong)
                        If Not IsDBNull(dtrDatarow.Item("LastUpdatedDate")) Then .LastUpdatedDate = CDate(dtrDatarow.Item("LastUpdatedDate"))
                    End With

                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_Chassis
    End Function


    ''' <summary>
    ''' Returns True when any row other than lExceptID already uses the code, and False only when
    ''' none does. Passing the record's own ID lets an edit keep its code, while an ID no row uses
    ''' checks the whole table for a new record. A connector error or an exception is reported and
    ''' falls through to the final True, so a failed check reads as a duplicate.
    ''' </summary>
    Public Shared Function IsExist_MFG_Chassis(ByVal sCode As String, _
                                ByVal lExceptID As Long, _
                                ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQLQuery As String = ""

            '----- Check if a cls_MFG_Chassis with the same name already exists -----
            sSQLQuery = "SELECT TOP 1 ID FROM "
            sSQLQuery += " MFG_Chassis "
            ' The code goes through the connector's Str2SQL, while the numeric ID is concatenated
            ' as it is.
            sSQLQuery &= "WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode)
            sSQLQuery &= " AND ID <> " & lExceptID
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLQuery)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' A non-empty result means another row already holds this code.
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Finds the chassis by code, joins its StatusID to the Param table and reads that parameter's
    ''' Numfield1; only a value of 3 gives True. When no chassis matches, lStatusID stays 0 and the
    ''' result is False. If several chassis share the code, only the first returned row counts.
    ''' </summary>
    Public Shared Function IsChassisInStock(ByVal sChassisCode As String, ByVal typConnection As clsConnectionVars) As Boolean

        Dim lStatusID As Integer = 0
        Try
            Dim sSQLQuery As String = ""
            Dim dtsDataset As New DataSet

            sSQLQuery = "Select PRM.Numfield1,  MFG_Chassis.ID From MFG_Chassis "
            sSQLQuery &= " JOIN Param as PRM ON PRM.ID = MFG_Chassis.StatusID "
            sSQLQuery &= " WHERE MFG_Chassis.Code = " & typConnection.dbcConnector.Str2SQL(sChassisCode)
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQLQuery)

            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                ' Numfield1 is turned into text and then into a number with CInt, so a null (empty
                ' text) or non-numeric value throws, is reported and returns False.
                lStatusID = CInt(dtsDataset.Tables(CInt(TablesEnumeration.First)).Rows(0).Item("Numfield1").ToString)
            End If

            If lStatusID = 3 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Returns the lowest ID among chassis with the given code, or 0 when the code is blank,
    ''' nothing matches or the query throws.
    ''' </summary>
    Public Shared Function GetChassisID(ByVal sChassisCode As String, ByVal typConnection As clsConnectionVars) As Long

        Dim lMFG_ChassisID As Long = 0
        Dim sSQLQuery As String = ""

        '----- Check there's a chassis code to search -----
        If sChassisCode <= " " Then
            Return 0
        End If

        Try

            sSQLQuery = "SELECT TOP 1 ID FROM MFG_Chassis "
            sSQLQuery &= " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sChassisCode)
            ' Ordering by ID makes TOP 1 pick the smallest ID when a code is duplicated; rows with
            ' IDs 12 and 7 give 7.
            sSQLQuery &= " Order by ID"
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQLQuery)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                lMFG_ChassisID = CLng(dtsDataset.Tables(CInt(TablesEnumeration.First)).Rows(0).Item("ID"))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lMFG_ChassisID
    End Function


    ''' <summary>
    ''' Writes every editable column of the chassis by its ID. It returns True only if the statement
    ''' ran and, when this method owns the transaction, the commit also succeeded. With bWithinTxn
    ''' True the caller must already have begun a transaction and is left to commit or roll back,
    ''' and a failed execute is not reported here, only returned as False.
    ''' </summary>
    Public Shared Function UpdateMFG_Chassis(ByVal typMFG_Chassis As cls_MFG_Chassis, _
                                         ByVal typConnection As clsConnectionVars, _
                                         Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Dim bReturnValue As Boolean = False

        Try
            Dim sSQLQuery As String = ""

            sSQLQuery = GetSQL_Update_MFG_Chassis(typMFG_Chassis, typConnection)
            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQLQuery)

            If Not bWithinTxn Then
                '----- Commit these changes -----
                If bReturnValue = True Then bReturnValue = typConnection.dbcConnector.CommitTransaction
                ' Reached when either the execute or the commit failed; the connector's error is
                ' reported first and the transaction is then rolled back.
                If bReturnValue = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.RollbackTransaction()
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturnValue

    End Function


    ''' <summary>
    ''' Follows the same transaction pattern as UpdateMFG_Chassis. After a successful execute it
    ''' stores the new row's identity in typMFG_Chassis.ID, so the caller's object carries its
    ''' database ID afterwards.
    ''' </summary>
    Public Shared Function InsertMFG_Chassis(ByVal typMFG_Chassis As cls_MFG_Chassis, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal bWithinTxn As Boolean = False) As Boolean

        Dim bReturnValue As Boolean = False

        Try
            Dim dbcConnector As iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
            Dim sSQLQuery As String = ""

            sSQLQuery = GetSQL_Insert_MFG_Chassis(typMFG_Chassis, typConnection)
            If Not bWithinTxn Then
                dbcConnector.BeginTransaction()
            End If
            bReturnValue = dbcConnector.ExecTransaction(sSQLQuery)
            ' Identity is read straight after the INSERT and before any commit; if that commit
            ' then fails and rolls back, the object keeps the ID it was given here.
            If bReturnValue Then typMFG_Chassis.ID = dbcConnector.Identity

            '----- Commit these changes -----
            If Not bWithinTxn Then
                If bReturnValue Then bReturnValue = dbcConnector.CommitTransaction
                If Not bReturnValue Then
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    dbcConnector.RollbackTransaction()
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function


    ''' <summary>
    ''' Builds the INSERT text, in which the 16 column names and the 16 values must stay in the same
    ''' order. Strings go through Str2SQL and numbers are appended as they are. The object's ID,
    ''' created-date and last-updated values are not used. On an exception the handler reports it
    ''' and the partly built text is returned.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_Chassis(ByVal typMFG_Chassis As cls_MFG_Chassis, _
                                              ByVal typConnection As clsConnectionVars) As String

        Dim sSQLQuery As String = ""

        Try
            Dim dbcDB As iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler

            With typMFG_Chassis

                sSQLQuery = " INSERT INTO [MFG_Chassis] "
                sSQLQuery &= " ( "
                sSQLQuery &= "  [Code] "
                sSQLQuery &= ", [Description] "
                sSQLQuery &= ", [ProductID] "
                sSQLQuery &= ", [StatusID] "
                sSQLQuery &= ", [JobID] "
                sSQLQuery &= ", [SalesOrderLineID] "
                sSQLQuery &= ", [PlyColourID] "
                sSQLQuery &= ", [CushionColourID] "
                sSQLQuery &= ", [Awning] "
                sSQLQuery &= ", [ChassisTypeID] "
                sSQLQuery &= ", [Active] "
                sSQLQuery &= ", [Notes] "
                sSQLQuery &= ", [CreatedBy] "
                sSQLQuery &= ", [CreatedDate] "
                sSQLQuery &= ", [LastUpdatedBy] "
                sSQLQuery &= ", [LastUpdatedDate] "
                sSQLQuery &= " ) "
                sSQLQuery &= " VALUES "
                sSQLQuery &= " ( "
                sSQLQuery &= "  " & dbcDB.Str2SQL(.Code)
                sSQLQuery &= ", " & dbcDB.Str2SQL(.Description)
                sSQLQuery &= ", " & .ProductID
                sSQLQuery &= ", " & .StatusID
                sSQLQuery &= ", " & .JobID
                sSQLQuery &= ", " & .SalesOrderLineID
                sSQLQuery &= ", " & .PlyColourID
                sSQLQuery &= ", " & .CushionColourID
                sSQLQuery &= ", " & .Awning
                sSQLQuery &= ", " & .ChassisTypeID
                sSQLQuery &= ", " & .Active
                sSQLQuery &= ", " & dbcDB.Str2SQL(.Notes)
                sSQLQuery &= ", " & .CreatedBy
                ' CreatedDate comes from the server clock, and a new row starts with LastUpdatedBy
                ' 0 and LastUpdatedDate NULL whatever the object holds.
                sSQLQuery &= ", getdate() "
                sSQLQuery &= ", 0 "
                sSQLQuery &= ", NULL "
                sSQLQuery &= " ) "
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLQuery
    End Function


    ''' <summary>
    ''' Builds an UPDATE of every editable column for the row whose ID is typMFG_Chassis.ID.
    ''' CreatedBy and CreatedDate are left untouched, and LastUpdatedDate takes the server time. If
    ''' building throws, an EXEC LogCriticalError statement naming this method is returned instead,
    ''' so a caller that runs the result executes that procedure rather than a half-built update.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_Chassis(ByVal typMFG_Chassis As cls_MFG_Chassis, _
                                              ByVal typConnection As clsConnectionVars) As String

        Dim sSQLQuery As String = ""

        Try

            With typMFG_Chassis
                sSQLQuery = " UPDATE [MFG_Chassis] "
                sSQLQuery &= " SET "
                sSQLQuery &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQLQuery &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQLQuery &= ", [ProductID] = " & .ProductID
                sSQLQuery &= ", [StatusID] = " & .StatusID
                sSQLQuery &= ", [JobID] = " & .JobID
                sSQLQuery &= ", [SalesOrderLineID] = " & .SalesOrderLineID
                sSQLQuery &= ", [PlyColourID] = " & .PlyColourID
                sSQLQuery &= ", [CushionColourID] = " & .CushionColourID
                sSQLQuery &= ", [Awning] = " & .Awning
                sSQLQuery &= ", [ChassisTypeID] = " & .ChassisTypeID
                sSQLQuery &= ", [Active] = " & .Active
                sSQLQuery &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQLQuery &= ", [LastUpdatedBy] = " & .LastUpdatedBy
                sSQLQuery &= ", [LastUpdatedDate] = getdate() "
                sSQLQuery &= " WHERE "
                sSQLQuery &= " [ID] "
                sSQLQuery &= " = "
                sSQLQuery &= CStr(.ID)
            End With

        Catch ex As Exception
            sSQLQuery = "EXEC LogCriticalError " & "'" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLQuery
    End Function

    ''' <summary>
    ''' This overload changes only the status and link fields of the chassis whose ID is held in the
    ''' sales order's NumField1. With iLine 0 or more, ProductID and SalesOrderLineID are copied
    ''' from that sales order line. With iLine equal to eMLConst.Clear, SalesOrderLineID is set to
    ''' 0. Otherwise only StatusID and the last-updated fields change. It falls back to
    ''' LogCriticalError in the same way as the other update builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_Chassis(ByVal typSalesOrder As cls_SalesOrder, _
                                                     ByVal iLine As Integer, _
                                                     ByVal lStatusID As Long, _
                                              ByVal typConnection As clsConnectionVars) As String

        Dim sSQLQuery As String = ""

        Try

            With typSalesOrder
                sSQLQuery = " UPDATE [MFG_Chassis] "
                sSQLQuery &= " SET "
                sSQLQuery &= "  [StatusID] = " & lStatusID
                sSQLQuery &= ", [LastUpdatedBy] = " & .LastUserID
                sSQLQuery &= ", [LastUpdatedDate] = getdate() "

                If iLine >= 0 Then
                    ' iLine must be a valid index into SalesOrderLines; an out-of-range index
                    ' throws and the fallback statement is returned.
                    sSQLQuery &= ", [ProductID] = " & .SalesOrderLines(iLine).ProductID
                    sSQLQuery &= ", [SalesOrderLineID] = " & .SalesOrderLines(iLine).ID
                End If
                If iLine = ICS_Enums.eMLConst.Clear Then
                    sSQLQuery &= ", [SalesOrderLineID] = 0 "
                End If

                sSQLQuery &= " WHERE [ID] = " & CStr(.NumField1)

            End With

        Catch ex As Exception
            sSQLQuery = "EXEC LogCriticalError " & "'" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLQuery
    End Function


    ''' <summary>
    ''' Builds a DELETE for the row with the object's ID, with the same LogCriticalError fallback on
    ''' failure.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_Chassis(ByVal typMFG_Chassis As cls_MFG_Chassis, _
                                              ByVal typConnection As clsConnectionVars) As String

        Dim sSQLQuery As String = ""

        Try

            sSQLQuery = " DELETE [MFG_Chassis] "
            sSQLQuery &= " WHERE "
            sSQLQuery &= " [ID] = " & CStr(typMFG_Chassis.ID)

        Catch ex As Exception
            sSQLQuery = "EXEC LogCriticalError " & "'" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLQuery
    End Function


    ''' <summary>
    ''' Builds the SELECT of every column that Populate_MFG_Chassis reads. sCondition is appended
    ''' after the FROM clause as written, so it must carry its own keyword, for example " WHERE [ID]
    ''' = 5"; left empty, it selects every row.
    ''' </summary>
    Public Shared Function GetSQL_MFG_Chassis(ByVal typConnection As clsConnectionVars, _
                                       Optional ByVal sCondition As String = "") As String

        Dim sSQLQuery As String = ""

        Try
            sSQLQuery = " SELECT "
            sSQLQuery &= "  [ID] "
            sSQLQuery &= ", [Code] "
            sSQLQuery &= ", [Description] "
            sSQLQuery &= ", [ProductID] "
            sSQLQuery &= ", [StatusID] "
            sSQLQuery &= ", [JobID] "
            sSQLQuery &= ", [SalesOrderLineID] "
            sSQLQuery &= ", [PlyColourID] "
            sSQLQuery &= ", [CushionColourID] "
            sSQLQuery &= ", [Awning] "
            sSQLQuery &= ", [ChassisTypeID] "
            sSQLQuery &= ", [Active] "
            sSQLQuery &= ", [Notes] "
            sSQLQuery &= ", [CreatedBy] "
            sSQLQuery &= ", [CreatedDate] "
            sSQLQuery &= ", [LastUpdatedBy] "
            sSQLQuery &= ", [LastUpdatedDate] "
            sSQLQuery &= " FROM [MFG_Chassis] "
            sSQLQuery &= sCondition

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQLQuery
    End Function


    ''' <summary>
    ''' Loads one chassis by ID through the search-clause overload; when no row has that ID the
    ''' result is a new cls_MFG_Chassis with default values.
    ''' </summary>
    Public Shared Function GetMFG_Chassis(ByVal lMFG_ChassisID As Long, _
                               ByVal typConnection As clsConnectionVars) As cls_MFG_Chassis

        Dim typMFG_Chassis As New cls_MFG_Chassis

        Try

            typMFG_Chassis = GetMFG_Chassis(" WHERE [ID] = " & lMFG_ChassisID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_Chassis
    End Function

    ''' <summary>
    ''' Runs the query from GetSQL_MFG_Chassis with the given clause and copies only row 0, so a
    ''' clause matching several rows gives whichever row comes back first.
    ''' </summary>
    Public Shared Function GetMFG_Chassis(ByVal sSearchClause As String, _
                               ByVal typConnection As clsConnectionVars) As cls_MFG_Chassis

        Dim typMFG_Chassis As New cls_MFG_Chassis

        Try

            Dim dbcDB As iDatabaseInterface = typConnection.dbcConnector
            Dim chlHandler As CentralHandlerLibrary.Handler = typConnection.chlHandler
            Dim sSQLQuery As String = ""
            sSQLQuery = GetSQL_MFG_Chassis(typConnection, sSearchClause)
            typMFG_Chassis = Populate_MFG_Chassis(dbcDB.GetDataSet(sSQLQuery), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typMFG_Chassis
    End Function

#Region "cls_MFG_Chassis - iGetDetails support functions"

    '************************************************************************************
    '* Function:  GetDetails: Gets the Details from an cls_MFG_Chassis subscribing
    '*                                           to the iGetDetails interface
    '* Created:   07/2022
    '* Return:    Boolean -  True for success, false otherwise
    Public Function GetDetails(ByRef lID As Long, _
                           ByRef sCode As String, _
                           ByRef sDescription As String, _
                           ByVal sSearch1 As String, _
                           ByVal sSearch2 As String, _
                           ByVal eSearch As AdvancedTextBox.eSearchField, _
                           ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean _
                           Implements AdvancedTextBox.iGetDetails.GetDetails

        '************************************************************************************

        Try

            ' Queries through the handler's DatabaseObject, because the interface passes only a
            ' handler and no clsConnectionVars. With eSearch set to ID it searches by lID, and
            ' with Code it searches by sCode. It succeeds only when exactly one row matches, and
            ' then overwrites lID, sCode and sDescription through ByRef. No row, several rows or
            ' an error returns False and leaves them as they were passed.
            Dim sSQLQuery As String = ""

            '----- Build the Query statement -----

            '----- SELECT -----
            sSQLQuery &= " SELECT "
            sSQLQuery &= "  [MFG_Chassis].[ID] "
            sSQLQuery &= ", [MFG_Chassis].[Code] "
            sSQLQuery &= ", [MFG_Chassis].[Description] "

            '----- FROM -----
            sSQLQuery &= " FROM [MFG_Chassis] "

            '----- WHERE -----
            Select Case eSearch
                Case eSearchField.ID
                    ' lID is numeric and concatenated directly; sCode plays no part in this
                    ' branch.
                    sSQLQuery &= " WHERE [MFG_Chassis].[ID] = " & lID

                Case Else
                    sSQLQuery &= " WHERE "
                    Select Case eSearch
                        Case eSearchField.Code
                            sSQLQuery &= " [Code] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    End Select
            End Select

            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQLQuery)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                           chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    'empty dataset
                    Return False

                Case TrueFalseErrorType.False

                    ' A code shared by several chassis counts as ambiguous, so two rows with the
                    ' same code return False without touching the ByRef values.
                    If dtsDataset.Tables(CInt(TablesEnumeration.First)).Rows.Count > 1 Then
                        Return False
                    End If

                    '----- Send back the values for this record -----
                    sCode = dtsDataset.Tables(CInt(TablesEnumeration.First)).Rows(0).Item("Code").ToString
                    sDescription = dtsDataset.Tables(CInt(TablesEnumeration.First)).Rows(0).Item("Description").ToString
                    lID = DBKnownNullData(dtsDataset.Tables(CInt(TablesEnumeration.First)).Rows(0).Item("ID"), Types.DataTypeLong)
                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Sets the status of the chassis whose ID is the order's NumField1. A credit note gives the
    ''' in-stock status and clears the line link. An invoice gives the invoice status. Otherwise the
    ''' status is consignment when the order's FlagField2 is Yes, and in stock when it is not. An
    ''' order with no marine line changes nothing: a credit note returns True, and any other order
    ''' shows message clsMFGChassis_2 and returns False. Transactions follow the same bWithinTxn
    ''' rule as UpdateMFG_Chassis.
    ''' </summary>
    Public Shared Function UpdateChassisFromSalesOrder(ByVal typSalesOrder As cls_SalesOrder, _
                                                       ByVal bCreateInvoice As Boolean, _
                                                       ByVal bWithinTxn As Boolean, _
                                                       ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False
        Dim lStatusID As Long
        Dim iLine As Integer
        Try
            Dim sSQLQuery As String = ""
            Dim bIsMarine As Boolean = False

            'Get the status Ids for the chassis.
            If _lStatusID_InStock = -1 Then
                _lStatusID_InStock = typConnection.prmParameters.GetParamClass("CHASSIS_STATUS", ManageParameters.SearchParam_SortByTypes.Numfield1, eChassisStatus.InStock).ID
                If _lStatusID_InStock <= 0 Then
                    typConnection.chlHandler.MLMsg_Handler("clsMFGChassis_1", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If

            If _lStatusID_OnConsignment = -1 Then
                _lStatusID_OnConsignment = typConnection.prmParameters.GetParamClass("CHASSIS_STATUS", ManageParameters.SearchParam_SortByTypes.Numfield1, eChassisStatus.Consignment).ID
                If _lStatusID_OnConsignment <= 0 Then
                    typConnection.chlHandler.MLMsg_Handler("clsMFGChassis_1", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If

            ''see if its a marine invoice or not.
            For iLine = 0 To typSalesOrder.SalesOrderLines.Count - 1
                If clsProduct_Cached.GetProductType_FromProduct(typSalesOrder.SalesOrderLines(iLine).ProductID, typConnection).FlagField2 Then 'if is marine
                    bIsMarine = True
                    Exit For
                End If
            Next

            If bIsMarine = False Then

                If typSalesOrder.IsCreditNote Then
                    Return True
                Else
                    typConnection.chlHandler.MLMsg_Handler("clsMFGChassis_2", MsgBoxStyle.Exclamation)
                    Return False
                End If
            End If

            If typSalesOrder.IsCreditNote Then
                'Reverse the invoicing
                iLine = eMLConst.Clear
                lStatusID = clsParamVar.GetID(typConnection, "CHASSIS_STATUS", eChassisStatus.InStock, ManageParameters.ReturnTypes.Numfield1, False)
            Else
                If bCreateInvoice Then
                    lStatusID = clsParamVar.GetID(typConnection, "CHASSIS_STATUS", eChassisStatus.Invoice, ManageParameters.ReturnTypes.Numfield1, False)
                Else
                    If typSalesOrder.FlagField2 = YesNoType.Yes Then
                        lStatusID = clsParamVar.GetID(typConnection, "CHASSIS_STATUS", eChassisStatus.Consignment, ManageParameters.ReturnTypes.Numfield1, False)
                    Else
                        lStatusID = clsParamVar.GetID(typConnection, "CHASSIS_STATUS", eChassisStatus.InStock, ManageParameters.ReturnTypes.Numfield1, False)
                    End If

                End If

            End If

            ' On the non-credit path, iLine still holds the marine line index from the loop, so
            ' ProductID and SalesOrderLineID are copied from that line.
            sSQLQuery = GetSQL_Update_MFG_Chassis(typSalesOrder, iLine, lStatusID, typConnection)
            If Not bWithinTxn Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQLQuery)

            If Not bWithinTxn Then
                '----- Commit these changes -----
                If bReturnValue = True Then bReturnValue = typConnection.dbcConnector.CommitTransaction
                If bReturnValue = False Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    typConnection.dbcConnector.RollbackTransaction()
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
        Return bReturnValue
    End Function
#End Region
End Class
