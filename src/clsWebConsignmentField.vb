' Reads and writes the WebConsignmentField table, whose rows pair a web user ID with a consignment
' field ID. The GetSQL_ functions only build SQL text. InsertWebConsignmentField and
' UpdateWebConsignmentField run that text through ExecSQL, and the read methods build a SELECT
' with a caller-supplied clause and map the returned rows through Populate_WebConsignmentField.
' When a builder throws, it returns an EXEC LogCriticalError statement instead of partial SQL, so
' any caller that executes the result logs the failure. Every method reports exceptions to
' chlHandler and returns a default value instead of rethrowing.
Option Strict Off
Option Explicit On

Imports CentralHandlerLibrary
Imports System.Data
Imports DBConnector.DBError
Imports System.Reflection

Public Class clsWebConsignmentField

#Region "Instatiate"
    ''' <summary>
    ''' Maps row lRow (default 0) into a new object. For an empty or errored DataSet it returns the
    ''' object unfilled. An out-of-range lRow or a DBNull column throws inside the Try, so a partly
    ''' filled object is returned.
    ''' </summary>
    Public Shared Function Populate_WebConsignmentField(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_WebConsignmentField
        Dim typWebConsignmentField As New cls_WebConsignmentField
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case 1
                Case 0

                    With dtsDataset.Tables(0).Rows(lRow)

                        typWebConsignmentField.ID = .Item("ID")

                        typWebConsignmentField.WebUserID = .Item("WebUserID")

                        typWebConsignmentField.ConsignmentFieldID = .Item("ConsignmentFieldID")

                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typWebConsignmentField
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Returns ExecSQL's result. If an exception is caught the function value is never assigned and
    ''' stays False.
    ''' </summary>
    Public Shared Function UpdateWebConsignmentField(typWebConsignmentField As cls_WebConsignmentField, typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Update_WebConsignmentField(typWebConsignmentField, typConnection)

            UpdateWebConsignmentField = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A False result from ExecSQL is reported using the connector's stored exception.
            If UpdateWebConsignmentField = False Then typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#End Region

#Region "Insert"

    Public Shared Function InsertWebConsignmentField(typWebConsignmentField As cls_WebConsignmentField, typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""

        Try

            ' If the builder failed, sSQL is the LogCriticalError statement, so that statement is
            ' what gets executed.
            sSQL = GetSQL_Insert_WebConsignmentField(typWebConsignmentField, typConnection)

            InsertWebConsignmentField = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertWebConsignmentField = False Then typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#End Region

#Region "GetSQL - Insert"

    ''' <summary>
    ''' ID is not among the inserted columns, so this statement never sets it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WebConsignmentField(typWebConsignmentField As cls_WebConsignmentField, typConnection As clsConnectionVars) As String
        GetSQL_Insert_WebConsignmentField = ""
        Try

            With typWebConsignmentField

                GetSQL_Insert_WebConsignmentField = " INSERT INTO [WebConsignmentField] "
                GetSQL_Insert_WebConsignmentField &= " ( "

                GetSQL_Insert_WebConsignmentField &= "  [WebUserID] "
                GetSQL_Insert_WebConsignmentField &= ", [ConsignmentFieldID] "

                GetSQL_Insert_WebConsignmentField &= " ) "
                GetSQL_Insert_WebConsignmentField &= " VALUES "
                GetSQL_Insert_WebConsignmentField &= " ( "

                ' A WebUserID of zero or less is replaced by the ._SQL_WebUserID text, inserted as
                ' it stands. With WebUserID 42 and ConsignmentFieldID 7 the values read "( 42, 7
                ' )".
                If .WebUserID > 0 Then GetSQL_Insert_WebConsignmentField &= "  " & CStr(.WebUserID) Else GetSQL_Insert_WebConsignmentField &= "  " & ._SQL_WebUserID

                ' ConsignmentFieldID is always written as a number, with no fallback.
                GetSQL_Insert_WebConsignmentField &= ", " & CStr(.ConsignmentFieldID)

                GetSQL_Insert_WebConsignmentField &= " ) "

            End With
        Catch ex As Exception
            GetSQL_Insert_WebConsignmentField = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#End Region

#Region "GetSQL - Update"

    ''' <summary>
    ''' Overwrites both columns of the row matching .ID, with no fallback for WebUserID. For
    ''' example, ID 5, user 42 and field 7 give "UPDATE [WebConsignmentField] SET [WebUserID] = 42,
    ''' [ConsignmentFieldID] = 7 WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_Update_WebConsignmentField(typWebConsignmentField As cls_WebConsignmentField, typConnection As clsConnectionVars) As String
        GetSQL_Update_WebConsignmentField = ""
        Try

            With typWebConsignmentField

                GetSQL_Update_WebConsignmentField = " UPDATE [WebConsignmentField] "
                GetSQL_Update_WebConsignmentField &= " SET "

                GetSQL_Update_WebConsignmentField &= "  [WebUserID] = " & CStr(.WebUserID)
                GetSQL_Update_WebConsignmentField &= ", [ConsignmentFieldID] = " & CStr(.ConsignmentFieldID)

                GetSQL_Update_WebConsignmentField &= " WHERE "
                GetSQL_Update_WebConsignmentField &= " [ID] "
                GetSQL_Update_WebConsignmentField &= " = "
                GetSQL_Update_WebConsignmentField &= .ID

            End With
        Catch ex As Exception
            GetSQL_Update_WebConsignmentField = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#End Region

#Region "GetSQL - Delete"

    ''' <summary>
    ''' Builds a delete for the single row with the object's ID. This file only builds the statement
    ''' and does not execute it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WebConsignmentField(typWebConsignmentField As cls_WebConsignmentField, typConnection As clsConnectionVars) As String
        GetSQL_Delete_WebConsignmentField = ""
        Try

            GetSQL_Delete_WebConsignmentField = " DELETE [WebConsignmentField] "
            GetSQL_Delete_WebConsignmentField &= " WHERE "
            GetSQL_Delete_WebConsignmentField &= " [ID] = " & typWebConsignmentField.ID

        Catch ex As Exception
            GetSQL_Delete_WebConsignmentField = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Overload that deletes every row belonging to one web user, rather than a single row by ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WebConsignmentField(lWebUserID As Long, typConnection As clsConnectionVars) As String
        GetSQL_Delete_WebConsignmentField = ""
        Try

            GetSQL_Delete_WebConsignmentField = " DELETE [WebConsignmentField] "
            GetSQL_Delete_WebConsignmentField &= " WHERE "
            GetSQL_Delete_WebConsignmentField &= " [WebUserID] = " & lWebUserID

        Catch ex As Exception
            GetSQL_Delete_WebConsignmentField = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

#End Region

#Region "GetSQL - Select"

    ''' <summary>
    ''' sCondition is appended straight after the FROM, so it must start with a space and a keyword
    ''' such as " WHERE". An empty value selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WebConsignmentField(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_WebConsignmentField = ""
        Try

            GetSQL_WebConsignmentField = " SELECT "

            GetSQL_WebConsignmentField &= "  [ID] "

            GetSQL_WebConsignmentField &= ", [WebUserID] "

            GetSQL_WebConsignmentField &= ", [ConsignmentFieldID] "

            GetSQL_WebConsignmentField &= " FROM [WebConsignmentField] "
            GetSQL_WebConsignmentField &= sCondition

        Catch ex As Exception
            GetSQL_WebConsignmentField = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    Public Shared Function GetWebConsignmentField(lWebConsignmentFieldID As Long, typConnection As clsConnectionVars) As cls_WebConsignmentField
        GetWebConsignmentField = New cls_WebConsignmentField
        Try

            ' The argument is a String, so this call resolves to the search-clause overload rather
            ' than calling itself.
            GetWebConsignmentField = GetWebConsignmentField(" WHERE [ID] = " & lWebConsignmentFieldID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty list on no rows, a query error or an exception. Results are gathered in a
    ''' local list that is assigned only after the loop, so an exception part-way through returns an
    ''' empty list rather than a partial one.
    ''' </summary>
    Public Shared Function GetWebConsignmentFields(lWebUserID As Long, typConnection As clsConnectionVars) As List(Of cls_WebConsignmentField)
        GetWebConsignmentFields = New List(Of cls_WebConsignmentField)
        Try

            Dim lstWebConsignmentFields As New List(Of cls_WebConsignmentField)
            Dim sSQL As String = ""

            sSQL = GetSQL_WebConsignmentField(typConnection, " WHERE [WebUserID] = " & lWebUserID)

            Dim dtsWebConsignmentFields As DataSet

            With typConnection.dbcConnector
                dtsWebConsignmentFields = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dtsWebConsignmentFields)
                    Case -1
                        typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, .GetErrorException, vbCritical)
                    Case 1
                    Case 0
                        ' Each call re-checks the DataSet inside Populate and maps row i.
                        For i As Integer = 0 To dtsWebConsignmentFields.Tables(0).Rows.Count - 1
                            lstWebConsignmentFields.Add(Populate_WebConsignmentField(dtsWebConsignmentFields, typConnection, i))
                        Next i
                End Select

            End With
            GetWebConsignmentFields = lstWebConsignmentFields
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function

    ''' <summary>
    ''' Returns only the first row when the clause matches several rows. When nothing matches,
    ''' Populate returns an unfilled object.
    ''' </summary>
    Public Shared Function GetWebConsignmentField(sSearchClause As String, typConnection As clsConnectionVars) As cls_WebConsignmentField
        GetWebConsignmentField = New cls_WebConsignmentField
        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_WebConsignmentField(typConnection, sSearchClause)
            ' The DataSet goes straight to Populate, which reports a query error itself and
            ' returns an empty object for no rows.
            Return Populate_WebConsignmentField(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function


#End Region

End Class
