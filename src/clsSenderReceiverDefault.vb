' Maps SenderReceiverDefault table rows to and from cls_SenderReceiverDefault objects. The GetSQL_
' functions build SQL text by concatenating field values, and Update and Insert run that text
' through ExecSQL. Each GetSenderReceiverDefault overload builds a WHERE clause, passes it through
' GetSQL_SenderReceiverDefault and GetDataSet, and hands the result to
' Populate_SenderReceiverDefault, which reads a single row. Lookups by sender, receiver and debtor
' treat 0 as a wildcard and sort descending so the most specific row lands at index 0. Every
' method reports failures through chlHandler.Err_Handler instead of throwing.
Imports CentralHandlerLibrary
Imports System.Reflection
Imports DBConnector
Imports DBConnector.DBConnector

Public Class clsSenderReceiverDefault
'''<summary>
''' Populate a Sender Receiver Default
''' </summary>
    Public Shared Function Populate_SenderReceiverDefault(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SenderReceiverDefault
        ' The object is created before the Try so that Finally always has something to return:
        ' when the dataset is empty or in error, the caller gets a default object with ID 0,
        ' Active Yes and every flag No.
        Dim typItem As New cls_SenderReceiverDefault

        Try
            'populate properties with data from dataset
            Dim eIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            ' DatasetIsEmpty is three-state: False means rows exist and are read, True leaves the
            ' defaults untouched, and Error is reported below.
            If eIsEmpty = TrueFalseErrorType.[False] Then

                ' lRow is narrowed to Integer; an index past the last row throws, is caught, and
                ' the untouched default object is still returned by Finally.
                Dim row As DataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                With row

                    ' These columns are cast directly, so a DBNull here throws partway through and
                    ' Finally returns the partly filled object.
                    typItem.ID = CType(.Item("ID"), Long)
                    typItem.SenderID = CType(.Item("SenderID"), Long)
                    typItem.ReceiverID = CType(.Item("ReceiverID"), Long)
                    typItem.DebtorID = CType(.Item("DebtorID"), Long)
                    typItem.Active = CType(.Item("Active"), YesNoType)
                    ' Flag columns go through Val of the text, so DBNull becomes "" and then 0,
                    ' and "1" becomes 1, before the cast to YesNoType; a null flag therefore never
                    ' throws.
                    typItem.ApplyConMinimumFlag = CType(Val(.Item("ApplyConMinimumFlag").ToString), YesNoType)
                    typItem.DoNotApplyConMinimumFlag = CType(Val(.Item("DoNotApplyConMinimumFlag").ToString), YesNoType)

                    typItem.ApplyHandUnloadFlag = CType(Val(.Item("ApplyHandUnloadFlag").ToString), YesNoType)
                    typItem.DoNotApplyHandUnloadFlag = CType(Val(.Item("DoNotApplyHandUnloadFlag").ToString), YesNoType)
                    typItem.MandatoryWeightFlag = CType(Val(.Item("MandatoryWeightFlag").ToString), YesNoType)
                    typItem.MandatoryCubicFlag = CType(Val(.Item("MandatoryCubicFlag").ToString), YesNoType)
                    typItem.ConsolidateInwardConsignments = CType(Val(.Item("ConsolidateInwardConsignments").ToString), YesNoType)


                    ' Dates are guarded against DBNull; a null leaves the field at Date.MinValue.
                    If Not IsDBNull(.Item("DateCreated")) Then
                        typItem.DateCreated = CType(.Item("DateCreated"), Date)
                    End If

                    typItem.CreatedByID = CType(.Item("CreatedByID"), Long)


                    If Not IsDBNull(.Item("LastUpdated")) Then
                        typItem.LastUpdated = CType(.Item("LastUpdated"), Date)
                    End If

                    typItem.UpdatedByID = CType(.Item("UpdatedByID"), Long)

                End With
            ElseIf eIsEmpty = TrueFalseErrorType.Error Then
                ' An Error state carries no exception of its own, so the connector's last stored
                ' exception is reported instead.
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally
            'return
            Populate_SenderReceiverDefault = typItem

        End Try

    End Function

    ''' <summary>
    ''' Update a Sender Receiver Default in database
    ''' </summary>
    Public Shared Function UpdateSenderReceiverDefault(ByVal typSenderReceiverDefault As cls_SenderReceiverDefault, ByVal typConnection As clsConnectionVars) As Boolean
        ' The result starts as False, so any path that fails or throws returns False.
        UpdateSenderReceiverDefault = False
        Dim sSQL As String

        Try
            sSQL = ""

            'get sql
            sSQL = GetSQL_Update_SenderReceiverDefault(typSenderReceiverDefault, typConnection)

            'execute
            UpdateSenderReceiverDefault = typConnection.dbcConnector.ExecSQL(sSQL)
            ' When ExecSQL returns False, the connector's stored exception is reported; the result
            ' stays False for the caller.
            If UpdateSenderReceiverDefault = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally

        End Try

    End Function

    ''' <summary>
    '''  Insert a new Sender Receiver Default in database
    ''' </summary>
    Public Shared Function InsertSenderReceiverDefault(ByVal typSenderReceiverDefault As cls_SenderReceiverDefault, ByVal typConnection As clsConnectionVars) As Boolean
        InsertSenderReceiverDefault = False
        Dim sSQL As String

        Try
            sSQL = ""

            'get sql
            sSQL = GetSQL_Insert_SenderReceiverDefault(typSenderReceiverDefault, typConnection)
            'execute
            InsertSenderReceiverDefault = typConnection.dbcConnector.ExecSQL(sSQL)
            ' Same failure handling as the update: on a False result the connector's stored error
            ' is reported and False is returned.
            If InsertSenderReceiverDefault = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally

        End Try

    End Function

    ''' <summary>
    '''  Get Sql (Insert) for a Sender Receiver Default
    ''' </summary>
    Public Shared Function GetSQL_Insert_SenderReceiverDefault(ByVal typSenderReceiverDefault As cls_SenderReceiverDefault, ByVal typConnection As clsConnectionVars) As String
        ' * create statement for INSERTING a record in the database from the memory object
        GetSQL_Insert_SenderReceiverDefault = ""
        Dim sSQL As String

        Try
            sSQL = ""

            With typSenderReceiverDefault
                '  SQL - string
                sSQL = ""
                ' The column list must stay in the same order as the VALUES list below; adding a
                ' column means adding it to both lists.
                sSQL = sSQL & " INSERT INTO [SenderReceiverDefault] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [SenderID] "
                sSQL = sSQL & ", [ReceiverID] "
                sSQL = sSQL & ", [DebtorID] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [ApplyConMinimumFlag] "
                sSQL = sSQL & ", [DoNotApplyConMinimumFlag] "
                sSQL = sSQL & ", [ApplyHandUnloadFlag] "
                sSQL = sSQL & ", [DoNotApplyHandUnloadFlag] "
                sSQL = sSQL & ", [MandatoryWeightFlag] "
                sSQL = sSQL & ", [MandatoryCubicFlag] "
                sSQL = sSQL & ", [ConsolidateInwardConsignments] "
                sSQL = sSQL & ", [DateCreated] "
                sSQL = sSQL & ", [CreatedByID] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [UpdatedByID] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & CStr(.SenderID)
                sSQL = sSQL & ", " & CStr(.ReceiverID)
                sSQL = sSQL & ", " & CStr(.DebtorID)
                ' CStr writes each YesNoType as its numeric value, so these need no quoting in the
                ' SQL.
                sSQL = sSQL & ", " & CStr(.Active)


                sSQL = sSQL & ", " & CStr(.ApplyConMinimumFlag)
                sSQL = sSQL & ", " & CStr(.DoNotApplyConMinimumFlag)


                sSQL = sSQL & ", " & CStr(.ApplyHandUnloadFlag)
                sSQL = sSQL & ", " & CStr(.DoNotApplyHandUnloadFlag)


                sSQL = sSQL & ", " & CStr(.MandatoryWeightFlag)
                sSQL = sSQL & ", " & CStr(.MandatoryCubicFlag)
                sSQL = sSQL & ", " & CStr(.ConsolidateInwardConsignments)
                ' Only DateCreated is formatted by Date2SQL; the object's LastUpdated is ignored,
                ' and the server's getdate() is stored instead.
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL = sSQL & ", " & CStr(.CreatedByID)
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & CStr(.UpdatedByID)
                sSQL = sSQL & " ) "
            End With

        Catch ex As Exception
            ' On failure the caller receives an EXEC of LogCriticalError naming this method in
            ' place of the INSERT, and InsertSenderReceiverDefault runs that text through ExecSQL.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally
            GetSQL_Insert_SenderReceiverDefault = sSQL

        End Try

    End Function

    ''' <summary>
    '''  Get Sql (Update) for a Sender Receiver Default
    ''' </summary>
    Public Shared Function GetSQL_Update_SenderReceiverDefault(ByVal typSenderReceiverDefault As cls_SenderReceiverDefault, ByVal typConnection As clsConnectionVars) As String
        ' * create statement for UPDATING a record in the database from the memory object
        GetSQL_Update_SenderReceiverDefault = ""
        Dim sSQL As String

        Try
            sSQL = ""

            With typSenderReceiverDefault
                '  SQL - string
                sSQL = ""
                sSQL = sSQL & " UPDATE [SenderReceiverDefault] "
                sSQL = sSQL & " SET "

                sSQL = sSQL & "  [SenderID] = " & CStr(.SenderID)
                sSQL = sSQL & ", [ReceiverID] = " & CStr(.ReceiverID)
                sSQL = sSQL & ", [DebtorID] = " & CStr(.DebtorID)
                sSQL = sSQL & ", [Active] = " & CStr(.Active)
                ' DateCreated and CreatedByID are rewritten from the object, so it must carry the
                ' stored values (for example, from Populate_SenderReceiverDefault) or they are
                ' overwritten.
                sSQL = sSQL & ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)

                sSQL = sSQL & ", [CreatedByID] = " & CStr(.CreatedByID)
                ' LastUpdated is always set to the server time; the object's own LastUpdated is
                ' not written.
                sSQL = sSQL & ", [LastUpdated] = getdate() "

                sSQL = sSQL & ", [UpdatedByID] = " & CStr(.UpdatedByID)
                sSQL = sSQL & ", [ApplyConMinimumFlag] = " & CStr(.ApplyConMinimumFlag)
                sSQL = sSQL & ", [DoNotApplyConMinimumFlag] = " & CStr(.DoNotApplyConMinimumFlag)

                sSQL = sSQL & ", [ApplyHandUnloadFlag] = " & CStr(.ApplyHandUnloadFlag)
                sSQL = sSQL & ", [DoNotApplyHandUnloadFlag] = " & CStr(.DoNotApplyHandUnloadFlag)

                sSQL = sSQL & ", [MandatoryWeightFlag] = " & CStr(.MandatoryWeightFlag)
                sSQL = sSQL & ", [MandatoryCubicFlag] = " & CStr(.MandatoryCubicFlag)

                sSQL = sSQL & ", [ConsolidateInwardConsignments] = " & CStr(.ConsolidateInwardConsignments)
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                ' The update targets exactly one ID; a default object has ID 0, so updating one
                ' that was never loaded targets ID 0.
                sSQL = sSQL & " = " & CStr(.ID)
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally
            GetSQL_Update_SenderReceiverDefault = sSQL

        End Try

    End Function

    ''' <summary>
    '''  Get Sql  to delete a Sender Receiver Default
    ''' </summary>
    Public Shared Function GetSQL_Delete_SenderReceiverDefault(ByVal typSenderReceiverDefault As cls_SenderReceiverDefault, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_SenderReceiverDefault = ""

        Dim sSQL As String


        Try
            ' Only the text is built here and nothing in this class executes it; the row is
            ' matched by ID alone.
            sSQL = " DELETE [SenderReceiverDefault] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & CStr(typSenderReceiverDefault.ID)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally

            'return
            GetSQL_Delete_SenderReceiverDefault = sSQL

        End Try

    End Function

    ''' <summary>
    '''  Get Sql to get a dataset of Sender Receiver Defaults
    ''' </summary>
    Public Shared Function GetSQL_SenderReceiverDefault(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        GetSQL_SenderReceiverDefault = ""

        Dim sSQL As String = ""


        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [SenderID] "
            sSQL = sSQL & ", [ReceiverID] "
            sSQL = sSQL & ", [DebtorID] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [ApplyConMinimumFlag] "
            sSQL = sSQL & ", [DoNotApplyConMinimumFlag] "
            sSQL = sSQL & ", [ApplyHandUnloadFlag] "
            sSQL = sSQL & ", [DoNotApplyHandUnloadFlag] "
            sSQL = sSQL & ", [MandatoryWeightFlag] "
            sSQL = sSQL & ", [MandatoryCubicFlag] "
            sSQL = sSQL & ", [ConsolidateInwardConsignments] "

            sSQL = sSQL & ", [DateCreated] "
            sSQL = sSQL & ", [CreatedByID] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [UpdatedByID] "

            sSQL = sSQL & " FROM [SenderReceiverDefault] "
            ' sCondition is appended verbatim, so it must begin with a space and a WHERE or ORDER
            ' BY clause; for example, " WHERE [ID] = 5" gives "... FROM [SenderReceiverDefault]
            ' WHERE [ID] = 5".
            sSQL = sSQL & sCondition


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally
            'return
            GetSQL_SenderReceiverDefault = sSQL

        End Try

    End Function
    ''' <summary>
    ''' Gets a Sender Receiver default by ID
    ''' </summary>
    Public Shared Function GetSenderReceiverDefault(ByVal lSenderReceiverDefaultID As Long, ByVal typConnection As clsConnectionVars) As cls_SenderReceiverDefault
        ' If the inner call throws, this default object is what the caller receives.
        GetSenderReceiverDefault = New cls_SenderReceiverDefault

        Try
            ' The argument is a String, so overload resolution picks the search-clause overload
            ' rather than recursing into this Long one.
            GetSenderReceiverDefault = GetSenderReceiverDefault(" WHERE [ID] = " & lSenderReceiverDefaultID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally

        End Try

    End Function
    ''' <summary>
    ''' Gets a Sender Receiver Default by a condition
    ''' </summary>
    Public Shared Function GetSenderReceiverDefault(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SenderReceiverDefault
        GetSenderReceiverDefault = New cls_SenderReceiverDefault

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_SenderReceiverDefault(sSearchClause, typConnection)
            ' Populate_SenderReceiverDefault reads only row 0, so when the clause matches several
            ' rows the rest are ignored and the ORDER BY decides which one wins.
            GetSenderReceiverDefault = Populate_SenderReceiverDefault(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Gets a Sender Receiver Defaults by Sender and Receiver
    ''' </summary>
    Public Shared Function GetSenderReceiverDefault(ByVal lSenderID As Long, ByVal lReceiverID As Long, ByVal typConnection As clsConnectionVars) As cls_SenderReceiverDefault
        GetSenderReceiverDefault = New cls_SenderReceiverDefault

        Try
            Dim sSQL As String = ""
            ' A stored 0 acts as a wildcard and descending order puts specific rows first, with
            ' ReceiverID taking priority. For sender 5 and receiver 9, the order is (5,9), (0,9),
            ' (5,0), (0,0), so (0,9) beats (5,0).
            sSQL = GetSQL_SenderReceiverDefault(" WHERE " _
                                                & " (SenderID = " & lSenderID.ToString & " OR SenderID = 0) " _
                                                & " AND (ReceiverID = " & lReceiverID.ToString & " OR ReceiverID = 0) " _
                                                & " ORDER BY ReceiverID DESC, SenderID DESC " _
                                                , typConnection)
            GetSenderReceiverDefault = Populate_SenderReceiverDefault(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally

        End Try

    End Function

    Public Shared Function GetSenderReceiverDefault(ByVal lSenderID As Long, ByVal lReceiverID As Long, ByVal lDebtorID As Long, ByVal typConnection As clsConnectionVars) As cls_SenderReceiverDefault
        GetSenderReceiverDefault = New cls_SenderReceiverDefault

        Try
            Dim sSQL As String = ""
            Dim sFilter As String = ""

            sFilter = " WHERE "
            sFilter = sFilter & " (SenderID = " & lSenderID.ToString & " OR SenderID = 0) "
            sFilter = sFilter & " AND (ReceiverID = " & lReceiverID.ToString & " OR ReceiverID = 0) "

            ' The debtor is filtered only when it is positive, and it then ranks above receiver
            ' and sender: for debtor 7, a row with DebtorID 7 and ReceiverID 0 beats one with
            ' DebtorID 0 and ReceiverID 9. With 0 or less, rows for any debtor can match.
            If lDebtorID > 0 Then
                sFilter = sFilter & " AND (DebtorID = " & lDebtorID.ToString & " OR DebtorID = 0) "
                sFilter = sFilter & " ORDER BY DebtorID DESC, ReceiverID DESC, SenderID DESC"
            Else
                sFilter = sFilter & " ORDER BY ReceiverID DESC, SenderID DESC "
            End If

            sSQL = GetSQL_SenderReceiverDefault(sFilter, typConnection)
            GetSenderReceiverDefault = Populate_SenderReceiverDefault(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Checks if a Sender Receiver Default Exists
    ''' </summary>
    Public Shared Function Exists(ByVal typSenderReceiverDefault As cls_SenderReceiverDefault, ByVal typConnection As clsConnectionVars) As Boolean
        Exists = False

        Try
            Dim sSQL As String = ""

            ' The match is exact on all three IDs, with no wildcard and no check on Active or ID,
            ' so a record that is already saved finds itself.
            sSQL = GetSQL_SenderReceiverDefault(" WHERE " _
                                                & " (SenderID = " & typSenderReceiverDefault.SenderID.ToString & " ) " _
                                                & " AND (ReceiverID = " & typSenderReceiverDefault.ReceiverID.ToString & " ) " _
                                                & " AND (DebtorID = " & typSenderReceiverDefault.DebtorID.ToString & " ) " _
                                                , typConnection)


            Dim dtsDS As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Error is reported and leaves Exists False; False means the dataset has rows, so the
            ' combination exists; True means no rows.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDS)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.[False]
                    Exists = True

                Case TrueFalseErrorType.[True]
                    ''do nothing


            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        Finally

        End Try

    End Function

End Class
