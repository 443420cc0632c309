' Reads and writes rows of the ImportMapping table, each held in a cls_ImportMapping. The SQL
' builders produce plain statement text from the object's fields, with strings quoted through
' Str2SQL. Insert and Update run that text inside a transaction. The lookup overloads compose a
' WHERE clause, pass it to GetSQL_ImportMapping, and turn the first returned row into an object
' through Populate_ImportMapping. IsExist_ImportMapping checks for an existing type and data pair,
' and GetDetails serves code and description lookups through iGetDetails. Errors are reported
' through the handler instead of thrown, so callers see an empty object, False, or a logging
' statement in place of SQL.
Imports AdvancedTextBox
Imports DBConnector
Imports CentralHandlerLibrary.useful
Imports CentralHandlerLibrary
Imports ManageParameters

Public Class clsImportMapping
    Implements iGetDetails

#Region "DB Functions"
    ''' <summary>
    ''' Maps one row (iRow, the first by default) of the first table onto a new object. An empty
    ''' result set returns the defaults with ID 0, so ID 0 signals that no row was found; the Error
    ''' case reports the connector's stored exception.
    ''' </summary>
    Public Shared Function Populate_ImportMapping(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_ImportMapping
        Dim typImportMapping As New cls_ImportMapping

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        typImportMapping.ID = .Item("ID")
                        typImportMapping.MappingType = .Item("MappingType")
                        typImportMapping.MappingData = .Item("MappingData").ToString
                        typImportMapping.Description = .Item("Description").ToString
                        typImportMapping.ReferenceID = .Item("ReferenceID")
                        typImportMapping.Numfield1 = .Item("Numfield1")
                        typImportMapping.Flagfield1 = .Item("Flagfield1")
                        typImportMapping.Active = .Item("Active")
                        ' Only the two dates are guarded against DBNull; a null in any other
                        ' column makes its assignment throw, and the catch reports it and returns
                        ' the object filled so far.
                        If IsDBNull(.Item("CreatedDate")) = False Then typImportMapping.CreatedDate = .Item("CreatedDate")
                        typImportMapping.CreatedByID = .Item("CreatedByID")
                        If IsDBNull(.Item("LastUpdatedDate")) = False Then typImportMapping.LastUpdatedDate = .Item("LastUpdatedDate")
                        typImportMapping.LastUserID = .Item("LastUserID")

                    End With
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typImportMapping
    End Function

    ''' <summary>
    ''' Runs the update in its own transaction and commits only when execution succeeded; a failed
    ''' execute or commit rolls back and reports the connector's error. Returns True only after a
    ''' successful commit.
    ''' </summary>
    Public Shared Function UpdateImportMapping(typImportMapping As cls_ImportMapping, typConnection As clsConnectionVars) As Boolean
        Dim bIsOk As Boolean = False
        Dim sSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_ImportMapping(typImportMapping, typConnection)

            bIsOk = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bIsOk = True Then
                bIsOk = typConnection.dbcConnector.CommitTransaction()
            End If

            If bIsOk = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' Exceptions roll back as well as reported failures do.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOk
    End Function

    ''' <summary>
    ''' Same transaction pattern as UpdateImportMapping; the new row's ID is not read back, so the
    ''' object's ID stays as it was.
    ''' </summary>
    Public Shared Function InsertImportMapping(typImportMapping As cls_ImportMapping, typConnection As clsConnectionVars) As Boolean
        Dim bIsOk As Boolean = False
        Dim sSQL As String = ""

        Try
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_ImportMapping(typImportMapping, typConnection)

            bIsOk = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bIsOk = True Then bIsOk = typConnection.dbcConnector.CommitTransaction()

            If bIsOk = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Unlike the update path, the insert clears the connector's stored error once it
                ' has been reported.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsOk
    End Function

    ''' <summary>
    ''' Builds the INSERT text, and the VALUES list must stay in the same order as the column list.
    ''' String fields go through Str2SQL, while numeric fields and the Active enum are appended as
    ''' their numbers.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ImportMapping(typImportMapping As cls_ImportMapping, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typImportMapping
                sSQL = " INSERT INTO [ImportMapping] "
                sSQL += " ( "
                sSQL += "  [MappingType] "
                sSQL += ", [MappingData] "
                sSQL += ", [Description] "
                sSQL += ", [ReferenceID] "
                sSQL += ", [Numfield1] "
                sSQL += ", [Flagfield1] "
                sSQL += ", [Active] "
                sSQL += ", [CreatedDate] "
                sSQL += ", [CreatedByID] "
                sSQL += ", [LastUpdatedDate] "
                sSQL += ", [LastUserID] "
                sSQL += " ) "

                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .MappingType
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.MappingData)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", " & .ReferenceID
                sSQL += ", " & .Numfield1
                sSQL += ", " & .Flagfield1
                sSQL += ", " & .Active
                ' Both dates come from the server clock and both user columns from the current
                ' handler user, so the object's CreatedDate, CreatedByID, LastUpdatedDate and
                ' LastUserID are not used here.
                sSQL += ", getdate() "
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += ", getdate() "
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError naming this method, so a
            ' caller that runs the result logs the error instead of executing a partial statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Builds the UPDATE for the row whose ID equals the object's ID. CreatedDate and CreatedByID
    ''' are left untouched, while the last-update columns are stamped with the server time and the
    ''' current user.
    ''' </summary>
    Public Shared Function GetSQL_Update_ImportMapping(typImportMapping As cls_ImportMapping, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typImportMapping
                sSQL = " UPDATE [ImportMapping] "
                sSQL += " SET "
                sSQL += "  [MappingType] = " & .MappingType
                sSQL += ", [MappingData] = " & typConnection.dbcConnector.Str2SQL(.MappingData)
                sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL += ", [ReferenceID] = " & .ReferenceID
                sSQL += ", [Numfield1] = " & .Numfield1
                sSQL += ", [Flagfield1] = " & .Flagfield1
                sSQL += ", [Active] = " & .Active
                sSQL += ", [LastUpdatedDate] = getdate() "
                sSQL += ", [LastUserID] = " & typConnection.chlHandler.UserID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Only builds the DELETE text for the object's ID; running it is up to the caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ImportMapping(typImportMapping As cls_ImportMapping, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [ImportMapping] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typImportMapping.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must begin with a space and its own WHERE;
    ''' an empty condition selects every row. No ORDER BY is added, so row order is whatever the
    ''' server returns.
    ''' </summary>
    Public Shared Function GetSQL_ImportMapping(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [MappingType] "
            sSQL += ", [MappingData] "
            sSQL += ", [Description] "
            sSQL += ", [ReferenceID] "
            sSQL += ", [Numfield1] "
            sSQL += ", [Flagfield1] "
            sSQL += ", [Active] "
            sSQL += ", [CreatedDate] "
            sSQL += ", [CreatedByID] "
            sSQL += ", [LastUpdatedDate] "
            sSQL += ", [LastUserID] "
            sSQL += " FROM [ImportMapping] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetImportMapping(lImportMappingID As Long, typConnection As clsConnectionVars) As cls_ImportMapping
        Dim typImportMapping As New cls_ImportMapping

        Try
            ' Example: ID 42 produces the clause " WHERE [ID] = 42", which is handed to the string
            ' overload below.
            typImportMapping = GetImportMapping(" WHERE [ID] = " & lImportMappingID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typImportMapping
    End Function

    ''' <summary>
    ''' Returns the first matching row only; with no match the result has ID 0.
    ''' </summary>
    Public Shared Function GetImportMapping(sSearchClause As String, typConnection As clsConnectionVars) As cls_ImportMapping
        Dim typImportMapping As New cls_ImportMapping

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_ImportMapping(typConnection, sSearchClause)
            typImportMapping = Populate_ImportMapping(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typImportMapping
    End Function
    ''' <summary>
    ''' Looks up an active mapping by type and exact data; if several active rows match, the first
    ''' row returned wins.
    ''' </summary>
    Public Shared Function GetImportMapping(eMappingType As eImportMappingType, sMappingData As String, typConnection As clsConnectionVars) As cls_ImportMapping
        Dim typImportMapping As New cls_ImportMapping

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            sCondition &= " WHERE MappingType = " & eMappingType
            sCondition &= " AND   MappingData = " & typConnection.dbcConnector.Str2SQL(sMappingData)
            sCondition &= " AND   Active = " & YesNoType.Yes
            sSQL = GetSQL_ImportMapping(typConnection, sCondition)
            typImportMapping = Populate_ImportMapping(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typImportMapping
    End Function

    ''' <summary>
    ''' Same as the overload above with Numfield1 added to the filter; the Long argument is compared
    ''' with a column that cls_ImportMapping holds as Double.
    ''' </summary>
    Public Shared Function GetImportMapping(eMappingType As eImportMappingType, sMappingData As String, lNumfield1 As Long, typConnection As clsConnectionVars) As cls_ImportMapping
        Dim typImportMapping As New cls_ImportMapping

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            sCondition &= " WHERE MappingType = " & eMappingType
            sCondition &= " AND   MappingData = " & typConnection.dbcConnector.Str2SQL(sMappingData)
            sCondition &= " AND   Numfield1 = " & lNumfield1
            sCondition &= " AND   Active = " & YesNoType.Yes
            sSQL = GetSQL_ImportMapping(typConnection, sCondition)
            typImportMapping = Populate_ImportMapping(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typImportMapping
    End Function

    ''' <summary>
    ''' Returns True when a row with the same type and data exists, apart from the excepted ID.
    ''' Active is not filtered, so inactive rows count too. Example: type 2, data 'ABC', lExceptID
    ''' 15 returns True if any row other than ID 15 has type 2 and data 'ABC'.
    ''' </summary>
    Public Shared Function IsExist_ImportMapping(iMappingType As Integer, sMappingData As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0, Optional lWithinID As Long = 0) As Boolean
        Dim bIsExist As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""
            sWhere &= " WHERE [MappingType] = " & iMappingType
            sWhere &= " AND   [MappingData] = " & typConnection.dbcConnector.Str2SQL(sMappingData)
            ' With the default lExceptID of 0 this filter only excludes a row whose ID is 0; pass
            ' the edited record's ID so it does not match itself.
            sWhere &= " AND   [ID] <> " & lExceptID
            ' lWithinID 0 means no Numfield1 restriction.
            If lWithinID <> 0 Then sWhere &= " AND   [Numfield1] = " & lWithinID

            sSQL = GetSQL_ImportMapping(typConnection, sWhere)
            Dim rdoRS As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A query error is reported and returned as False, the same as 'not found'.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(rdoRS)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bIsExist
    End Function

    ''' <summary>
    ''' Resolves an import mapping for iGetDetails by ID or by MappingData (passed in sCode). It is
    ''' restricted to the mapping type in sSearch1 and, when sSearch2 is not blank, to that
    ''' Numfield1. The ByRef ID, code and description are overwritten only on exactly one match;
    ''' otherwise they keep their input values and the result is False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            sSQL &= " SELECT "
            ' TOP 2 is enough to tell a unique code from an ambiguous one; two rows lead to False
            ' below.
            If eSearch <> eSearchField.ID Then sSQL &= " TOP 2 "
            sSQL &= "   [ImportMapping].[ID] "
            sSQL &= " , [ImportMapping].[MappingData] "
            sSQL &= " , [ImportMapping].[Description] "
            sSQL &= " FROM [ImportMapping] "
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [ImportMapping].[ID] = " & lID
            ElseIf eSearch = eSearchField.Code Then
                sSQL &= "WHERE MappingData = " & chlHandler.DatabaseObject.Str2SQL(sCode)
            End If
            ' The type arrives as a string and is compared as a quoted value.
            sSQL &= " AND [MappingType] = " & chlHandler.DatabaseObject.Str2SQL(sSearch1)
            If sSearch2 <> "" Then sSQL &= " AND [Numfield1] = " & chlHandler.DatabaseObject.Str2SQL(sSearch2)

            Dim rdoRS As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(rdoRS)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' More than one row means the code is ambiguous, so nothing is passed back to
                    ' the caller.
                    If rdoRS.Tables(0).Rows.Count > 1 Then Return False
                    ' Values are read into locals first, so the ByRef arguments are assigned only
                    ' after all three reads succeed; a failed read falls to the catch and returns
                    ' False.
                    Dim sNewCode As String = rdoRS.Tables(0).Rows(0).Item("MappingData")
                    Dim sNewDescription As String = rdoRS.Tables(0).Rows(0).Item("Description")
                    Dim lNewID As Long = rdoRS.Tables(0).Rows(0).Item("ID")
                    sCode = sNewCode
                    sDescription = sNewDescription
                    lID = lNewID
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function
#End Region

End Class

''' <summary>
''' Plain holder for one ImportMapping row; its fields mirror the columns read in
''' Populate_ImportMapping and written by the SQL builders. An ID of 0 means no row was loaded.
''' </summary>
Public Class cls_ImportMapping
    Public ID As Long
    Public MappingType As Integer           'Codes from enum eImportMappingType
    Public MappingData As String = ""
    Public Description As String = ""
    Public ReferenceID As Long
    Public Numfield1 As Double
    Public Flagfield1 As Integer
    ''' <summary>
    ''' New objects default to active, so an insert without setting Active stores an active mapping.
    ''' </summary>
    Public Active As YesNoType = YesNoType.Yes
    Public CreatedDate As DateTime
    Public CreatedByID As Long
    Public LastUpdatedDate As DateTime
    Public LastUserID As Long
End Class
