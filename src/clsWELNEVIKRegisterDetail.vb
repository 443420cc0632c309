' Maps rows of the WELNEVIKRegisterDetail table to cls_WELNEVIKRegisterDetail objects and builds
' the SELECT, INSERT, UPDATE and DELETE text for them. A read runs GetWELNEVIKRegisterDetail, then
' GetSQL_WELNEVIKRegisterDetail, then the connector's GetDataSet, then
' Populate_WELNEVIKRegisterDetail on the first row. A write runs the Insert or Update method, then
' its GetSQL_ builder, then ExecSQL. Every value is joined into the SQL text as a literal rather
' than passed as a parameter. When a builder catches an error, it returns an EXEC LogCriticalError
' statement naming itself in place of the requested SQL.
Imports CentralHandlerLibrary
Imports System.Windows.Forms
Imports ManageParameters


''' <summary>
''' Shared helpers that map WELNEVIKRegisterDetail rows to cls_WELNEVIKRegisterDetail and build the SQL to
''' read and write them. Errors go to chlHandler and are not rethrown.
''' </summary>
Public Class clsWELNEVIKRegisterDetail
    ''' <summary>
    ''' Reads only the row at index lRow of the first table. When DatasetIsEmpty reports an empty
    ''' set, the new object comes back with ID, WELNEVIKRegisterHeaderID and InvoiceID all left at
    ''' 0, so a caller can test ID = 0 for not found. A row index past the end, or a column value
    ''' that will not convert to Long, lands in the catch, and any fields set before that point are
    ''' kept.
    ''' </summary>
    Public Shared Function Populate_WELNEVIKRegisterDetail(ByVal dtsDataset As System.Data.DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WELNEVIKRegisterDetail
        Dim typWELNEVIKRegisterDetail As New cls_WELNEVIKRegisterDetail
        Try
            Dim typResult As DBConnector.TrueFalseErrorType

            typResult = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If typResult = DBConnector.TrueFalseErrorType.False Then
                With dtsDataset.Tables(0).Rows(lRow)
                    typWELNEVIKRegisterDetail.ID = .Item("ID")
                    typWELNEVIKRegisterDetail.WELNEVIKRegisterHeaderID = .Item("WELNEVIKRegisterHeaderID")
                    typWELNEVIKRegisterDetail.InvoiceID = .Item("InvoiceID")

                End With
            ElseIf typResult = DBConnector.TrueFalseErrorType.Error Then
                ' An Error result means the emptiness check itself failed, so the connector's
                ' stored exception is reported and the default object is returned.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typWELNEVIKRegisterDetail
    End Function
    Public Shared Function UpdateWELNEVIKRegisterDetail(ByVal typWELNEVIKRegisterDetail As cls_WELNEVIKRegisterDetail, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            ' The UPDATE matches on ID, so typWELNEVIKRegisterDetail.ID must already hold the row's
            ' key.
            sSQL = GetSQL_Update_WELNEVIKRegisterDetail(typWELNEVIKRegisterDetail, typConnection)

            ' If the builder failed, sSQL is the EXEC LogCriticalError statement and that is what
            ' runs here, so bReturn reflects that statement rather than an update.
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bReturn
    End Function
    ''' <summary>
    ''' ID is not in the INSERT column list, so the object's ID is never written, and this method
    ''' does not read back the ID the new row receives.
    ''' </summary>
    Public Shared Function InsertWELNEVIKRegisterDetail(ByVal typWELNEVIKRegisterDetail As cls_WELNEVIKRegisterDetail, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_WELNEVIKRegisterDetail(typWELNEVIKRegisterDetail, typConnection)

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If bReturn = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try

        Return bReturn
    End Function
    ''' <summary>
    ''' Numbers are joined with CStr, so HeaderID 5 and InvoiceID 12 give INSERT INTO
    ''' [WELNEVIKRegisterDetail] ( [WELNEVIKRegisterHeaderID] , [InvoiceID] ) VALUES ( 5, 12 ), with
    ''' the spacing of the fragments.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WELNEVIKRegisterDetail(ByVal typWELNEVIKRegisterDetail As cls_WELNEVIKRegisterDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWELNEVIKRegisterDetail
                sSQL = " INSERT INTO [WELNEVIKRegisterDetail] "
                sSQL &= " ( "
                sSQL &= "  [WELNEVIKRegisterHeaderID] "
                sSQL &= ", [InvoiceID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & CStr(.WELNEVIKRegisterHeaderID)
                sSQL &= ", " & CStr(.InvoiceID)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function
    Public Shared Function GetSQL_Update_WELNEVIKRegisterDetail(ByVal typWELNEVIKRegisterDetail As cls_WELNEVIKRegisterDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWELNEVIKRegisterDetail
                sSQL = " UPDATE [WELNEVIKRegisterDetail] "
                sSQL &= " SET "
                sSQL &= "  [WELNEVIKRegisterHeaderID] = " & CStr(.WELNEVIKRegisterHeaderID)
                sSQL &= ", [InvoiceID] = " & CStr(.InvoiceID)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' With ID 7 the statement ends in WHERE [ID] = 7; an ID left at 0 matches only a
                ' row whose key is 0.
                sSQL &= CStr(.ID)
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Only the ID field is read, so ID 7 gives DELETE [WELNEVIKRegisterDetail] WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WELNEVIKRegisterDetail(ByVal typWELNEVIKRegisterDetail As cls_WELNEVIKRegisterDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [WELNEVIKRegisterDetail] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typWELNEVIKRegisterDetail.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function
    Public Shared Function GetSQL_WELNEVIKRegisterDetail(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [WELNEVIKRegisterHeaderID] "
            sSQL &= ", [InvoiceID] "
            sSQL &= " FROM [WELNEVIKRegisterDetail] "
            ' sCondition is appended as it stands, with no keyword added, so it must begin with a
            ' space and its own WHERE; an empty string selects every row.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function
    ''' <summary>
    ''' Wraps the ID as " WHERE [ID] = n" and hands it to the String overload, which Visual Basic
    ''' picks by the argument's type.
    ''' </summary>
    Public Shared Function GetWELNEVIKRegisterDetail(ByVal lWELNEVIKRegisterDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_WELNEVIKRegisterDetail
        Dim typWELNEVIKRegisterDetail As New cls_WELNEVIKRegisterDetail
        Try
            typWELNEVIKRegisterDetail = GetWELNEVIKRegisterDetail(" WHERE [ID] = " & lWELNEVIKRegisterDetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typWELNEVIKRegisterDetail
    End Function
    Public Shared Function GetWELNEVIKRegisterDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_WELNEVIKRegisterDetail
        Dim typWELNEVIKRegisterDetail As New cls_WELNEVIKRegisterDetail
        Try
            Dim dtsChargeType As DataSet
            Dim sSQL As String = ""
            sSQL = GetSQL_WELNEVIKRegisterDetail(sSearchClause, typConnection)
            dtsChargeType = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Populate is called without lRow, so only the first returned row is used: a clause
            ' matching several rows yields whichever row the database returns first, and one
            ' matching none yields an object with ID 0.
            typWELNEVIKRegisterDetail = Populate_WELNEVIKRegisterDetail(dtsChargeType, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, vbCritical)
        End Try
        Return typWELNEVIKRegisterDetail
    End Function
End Class
