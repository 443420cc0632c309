' Maps the QA_PropertySet table to cls_QA_PropertySet objects and back, and also provides lookup
' by ID or Code. Readers build SELECT text, turn the first returned row into an object, then load
' its detail lines through clsQA_PropertySetLine. Writers build INSERT or UPDATE text and run it
' inside one transaction on the shared dbcConnector, together with saving the detail lines. Errors
' are reported through chlHandler rather than thrown, so callers see only a default object, an
' empty string or False.
Imports DBConnector
Imports CentralHandlerLibrary.Handler
Imports AdvancedTextBox
Imports System.Reflection
Public Class clsQA_PropertySet
    Implements iGetDetails

    ''' <summary>
    ''' Fills a new cls_QA_PropertySet from row iRow of the first table. When DatasetIsEmpty reports
    ''' an error, that error is reported and the default object is returned. When the dataset is
    ''' empty, the default object is returned without any report. An iRow past the last row throws,
    ''' and the Catch reports it and returns the object as filled so far.
    ''' </summary>
    Public Shared Function Populate_QA_PropertySet(ByVal dtsDataset As DataSet _
                                        , ByVal typConnection As clsConnectionVars, Optional _
                                        ByVal iRow As Integer = 0) As cls_QA_PropertySet
        Dim typQA_PropertySet As New cls_QA_PropertySet
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    With typConnection
                        .chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                            .dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    End With

                Case TrueFalseErrorType.True
                    Return typQA_PropertySet
                Case TrueFalseErrorType.False
                    Dim r As DataRow
                    r = dtsDataset.Tables(0).Rows(iRow)
                    With typQA_PropertySet

                        .ID = r.Item("ID")
                        .Code = r.Item("Code").ToString
                        .Description = r.Item("Description").ToString
                        .LastUserID = r.Item("LastUserID")
                        ' A NULL LastUpdated or EnteredDate leaves that property at its default
                        ' value instead of failing the assignment.
                        If Not IsDBNull(r.Item("LastUpdated")) Then _
                            .LastUpdated = r.Item("LastUpdated")
                        .EnteredByID = r.Item("EnteredByID")
                        If Not IsDBNull(r.Item("EnteredDate")) Then _
                                                    .EnteredDate = r.Item("EnteredDate")
                        .Active = r.Item("Active")

                    End With
                    r = Nothing
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try
        Return typQA_PropertySet
    End Function
    ''' <summary>
    ''' Runs the header UPDATE and the detail-line save as one unit: begin, execute, save lines,
    ''' commit. Any False along the way rolls back and reports the connector's last error.
    ''' </summary>
    Public Shared Function UpdateQA_PropertySet(ByVal typQA_PropertySet As cls_QA_PropertySet _
                                      , ByVal typConnection As clsConnectionVars) As Boolean

        Dim bRet As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_QA_PropertySet(typQA_PropertySet, typConnection)

            ' When the transaction cannot start, the method returns False with no rollback and no
            ' error report.
            If Not typConnection.dbcConnector.BeginTransaction Then Return False

            bRet = typConnection.dbcConnector.ExecSQL(sSQL)

            If bRet Then
                ' The line save runs inside the same open transaction, so a failure there also
                ' undoes the header update.
                bRet = clsQA_PropertySetLine.SavePropertySetLines(typQA_PropertySet, typConnection)
            End If

            If bRet Then
                bRet = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bRet Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                 typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Follows the same transaction sequence as UpdateQA_PropertySet, but first inserts the header
    ''' row.
    ''' </summary>
    Public Shared Function InsertQA_PropertySet(ByVal typQA_PropertySet As cls_QA_PropertySet _
                                    , ByVal typConnection As clsConnectionVars) As Boolean
        Dim bRet As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_QA_PropertySet(typQA_PropertySet, typConnection)
            If Not typConnection.dbcConnector.BeginTransaction Then Return False
            bRet = typConnection.dbcConnector.ExecSQL(sSQL)
            ' The identity is read right after the INSERT and stored on the object before the
            ' lines are saved. This means SavePropertySetLines receives the header carrying its
            ' new ID.
            Dim lID As Long = typConnection.dbcConnector.Identity
            typQA_PropertySet.ID = lID

            If bRet Then bRet = clsQA_PropertySetLine.SavePropertySetLines(typQA_PropertySet, typConnection)

            If bRet Then bRet = typConnection.dbcConnector.CommitTransaction

            If Not bRet Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                    typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try

        Return bRet
    End Function


    ''' <summary>
    ''' Looks for any row with the given Code other than the row whose ID is lExceptID. The
    ''' constants compare against the value returned by DatasetIsEmpty. For example, sCode "A1" with
    ''' lExceptID 5 produces "... WHERE Code = " plus Str2SQL("A1") plus " AND ID &lt;&gt; 5".
    ''' </summary>
    Public Shared Function IsExist_QA_PropertySet(ByVal sCode As String, lExceptID As Long, _
    ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Const DBC_ERROR = -1
            Const DBC_EMPTY = 0
            Const DBC_NOT_EMPTY = 1

            Dim sSQL As String = ""


            sSQL = "SELECT TOP 1 ID FROM QA_PropertySet WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)

            sSQL = sSQL & " AND ID <> " & CStr(lExceptID)

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)


            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                ' On a query error the Select falls through, so the method returns False after the
                ' error is reported.
                Case DBC_ERROR
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                        typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBC_EMPTY
                    Return True
                Case DBC_NOT_EMPTY
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns an empty string when Code or Description is blank, after reporting which field is
    ''' missing. LastUpdated is always set by the server's getdate(), not taken from the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_QA_PropertySet(ByVal typQA_PropertySet As cls_QA_PropertySet _
                               , ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typQA_PropertySet
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                    "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                    "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [QA_PropertySet] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Code] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [LastUserID] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [EnteredByID] "
                sSQL = sSQL & ", [EnteredDate] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' Numeric and Boolean properties are concatenated as their string forms. Only the
                ' text and date values go through the connector's Str2SQL and Date2SQL formatters.
                sSQL = sSQL & ", " & .LastUserID
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .EnteredByID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL = sSQL & ", " & .Active
                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            ' On an exception the returned text becomes an EXEC of LogCriticalError naming this
            ' method. A caller that executes the result runs that call instead of a partly built
            ' statement.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Applies the same blank Code and Description checks as the insert builder and returns an
    ''' empty string when either fails. The statement rewrites every column except ID and stamps
    ''' LastUpdated with getdate(). The WHERE clause matches only the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_QA_PropertySet(ByVal typQA_PropertySet As cls_QA_PropertySet _
                                , ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typQA_PropertySet
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                    "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                    "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [QA_PropertySet] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [LastUserID] = " & .LastUserID
                sSQL = sSQL & ", [LastUpdated] = getdate() "
                sSQL = sSQL & ", [EnteredByID] = " & .EnteredByID
                sSQL = sSQL & ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                    ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a delete keyed only on the object's ID, with no field validation.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_PropertySet(ByVal typQA_PropertySet As cls_QA_PropertySet _
                               , ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            sSQL = " DELETE [QA_PropertySet] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typQA_PropertySet.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                    ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must include its own leading
    ''' WHERE or ORDER BY keyword and a leading space. For example, " WHERE [ID] = 7" yields "...
    ''' FROM [QA_PropertySet]  WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_QA_PropertySet(ByVal typConnection As clsConnectionVars _
                            , Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [Code] "
            sSQL = sSQL & ", [Description] "
            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [EnteredByID] "
            sSQL = sSQL & ", [EnteredDate] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & " FROM [QA_PropertySet] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                    ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID as a WHERE clause and delegates to the string overload, so header and lines are
    ''' both loaded.
    ''' </summary>
    Public Shared Function GetQA_PropertySet(ByVal lQA_PropertySetID As Long, _
                                    ByVal typConnection As clsConnectionVars) As cls_QA_PropertySet
        Dim typQA_PropertySet As New cls_QA_PropertySet
        Try

            typQA_PropertySet = GetQA_PropertySet(" WHERE [ID] = " & lQA_PropertySetID, _
                                                        typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try
        Return typQA_PropertySet
    End Function


    ''' <summary>
    ''' Only row 0 of the result becomes the header, because Populate_QA_PropertySet is called
    ''' without iRow. Any further rows matched by sSearchClause are ignored.
    ''' </summary>
    Public Shared Function GetQA_PropertySet(ByVal sSearchClause As String _
                                    , ByVal typConnection As clsConnectionVars) As cls_QA_PropertySet
        Dim typQA_PropertySet As New cls_QA_PropertySet
        Try
            Dim sSQL As String = ""

            'Line object
            Dim typQA_PropertySetLine As New clsQA_PropertySetLine


            sSQL = GetSQL_QA_PropertySet(typConnection, sSearchClause)
            'The header line
            typQA_PropertySet = _
            Populate_QA_PropertySet(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            'The detail lines
            Call clsQA_PropertySetLine.LoadPropertySetLines(typQA_PropertySet, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, _
                ex, MsgBoxStyle.Critical)
        End Try
        Return typQA_PropertySet

    End Function

    ''' <summary>
    ''' Resolves one active or inactive set for a search box and writes its ID, Code and Description
    ''' back through the ByRef arguments. The outputs change only when exactly one row matches; any
    ''' other outcome returns False and leaves them as passed. sSearch1 and sSearch2 are not read.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            ' TOP 2 is enough to tell a unique match (one row) from an ambiguous one (two rows)
            ' without reading the whole table.
            sSQL &= " SELECT TOP 2"
            sSQL &= "  QA_PS.[ID] "
            sSQL &= ", QA_PS.[Code] "
            sSQL &= ", QA_PS.[Description] "
            sSQL &= " FROM [QA_PropertySet] QA_PS "

            ' Searching by ID ignores the Active flag, while searching by Code returns only rows
            ' with Active = 1.
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE QA_PS.[ID] = " & lID
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select
                sSQL &= " AND Active = 1"
            End If


            Dim dts As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                    chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    'Validate that we have the right row
                    If dts.Tables(0).Rows.Count > 1 Then Return False
                    sCode = dts.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dts.Tables(0).Rows(0).Item("Description").ToString
                    ' lID is replaced with the stored ID even when the search was by ID, so the
                    ' caller always ends with the database value.
                    lID = dts.Tables(0).Rows(0).Item("ID")
                    Return True

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after an exception has been reported, or when DatasetIsEmpty returns a value
        ' none of the three cases match.
        Return False
    End Function

End Class
