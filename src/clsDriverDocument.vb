''' <summary>
''' Reads, builds and saves TMS_DriverDocument rows, the documents attached to a driver. A read goes
''' from GetTMS_DriverDocument to GetSQL_TMS_DriverDocument, which appends a condition from the
''' caller. The statement then goes to the connector's GetDataView, and Populate_TMS_DriverDocument
''' copies one row of the result into a cls_TMS_DriverDocument. A write goes through
''' SaveDriverDocuments, which replaces the driver's whole document set with one delete by DriverID
''' and then one insert per document. Failures are reported through the connection's
''' chlHandler.Err_Handler rather than thrown, and the SQL builders return an EXEC LogCriticalError
''' statement instead of the requested one when building fails.
''' </summary>
Public Class clsDriverDocument
    ''' <summary>
    ''' Populate object TMS_DriverDocument from datatable row
    ''' </summary>
    Public Shared Function Populate_TMS_DriverDocument( _
            ByVal dtvView As DataView, _
            typConnection As clsConnectionVars, _
            Optional lRow As Long = 0) As cls_TMS_DriverDocument

        ' The object is created before the Try, so a default-filled instance is still returned
        ' when the view is missing, has no row at lRow, or a column fails to read.
        Dim typTMS_DriverDocument As New cls_TMS_DriverDocument

        Try
            ' A missing view or table raises no exception of its own, so the connector's last
            ' error exception is reported instead, and the blank object is returned.
            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        typConnection.dbcConnector.GetErrorException(), _
                        MsgBoxStyle.Critical)
            ElseIf dtvView.Count > lRow Then
                ' Only a row that exists is read. With lRow = 0 and an empty view (Count 0) the
                ' ElseIf is false, so a search that matches nothing yields a blank object rather
                ' than an error.
                With dtvView(CInt(lRow))
                    ' ID, DriverID and AddedByID are assigned from the row without a null check
                    ' and rely on implicit conversion. A null in any of them raises an exception
                    ' that the Catch reports, and the fields after it keep their defaults.
                    typTMS_DriverDocument.ID = .Item("ID")
                    ' ToString turns a null FileName or DisplayFileName into an empty string
                    ' instead of failing.
                    typTMS_DriverDocument.FileName = .Item("FileName").ToString()
                    typTMS_DriverDocument.DriverID = .Item("DriverID")
                    typTMS_DriverDocument.DisplayFileName = .Item("DisplayFileName").ToString()
                    ' WhenAdded is the only field checked for DBNull. When it is null, the field
                    ' keeps whatever default cls_TMS_DriverDocument gives it.
                    If Not IsDBNull(.Item("WhenAdded")) Then
                        typTMS_DriverDocument.WhenAdded = .Item("WhenAdded")
                    End If
                    typTMS_DriverDocument.AddedByID = .Item("AddedByID")
                End With
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_DriverDocument

    End Function

    ''' <summary>
    ''' This function saves all the TMS_DriverDocument records of the TMS_Driver
    ''' </summary>
    Public Shared Function SaveDriverDocuments(typDriver As cls_TMS_Driver, _
                                               typConnection As clsConnectionVars) As Boolean
        Dim i As Integer
        Dim sSQL As String = ""
        Dim bSuccess As Boolean

        Try
            ' The driver's existing documents are removed first, by DriverID, so that
            ' typDriver.DriverDocuments becomes the complete set. A document missing from the list
            ' is gone after a successful save.
            sSQL = clsDriverDocument.GetSQL_Delete_TMS_DriverDocument(typDriver.ID, typConnection)
            bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' A failed delete returns before any insert, so no rows are added on top of the old
            ' set.
            If Not bSuccess Then
                Return False
            End If
            ' With an empty DriverDocuments list the loop never runs and bSuccess still holds True
            ' from the delete. The method then returns True, having only removed the driver's
            ' documents.
            For i = 0 To typDriver.DriverDocuments.Count - 1

                ' Each document gets the driver's ID before its insert is built. This lets
                ' documents created before the driver had an ID be saved under it.
                typDriver.DriverDocuments(i).DriverID = typDriver.ID
                sSQL = clsDriverDocument.GetSQL_Insert_TMS_DriverDocument(typDriver.DriverDocuments(i), typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                If Not bSuccess Then
                    ' The first failed insert ends the loop and False is returned. Later documents
                    ' in the list are not attempted.
                    Exit For
                End If

            Next
            Return bSuccess
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodBase.GetCurrentMethod().Name, _
                ex, _
                MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' This function creates an SQL statement for inserting a TMS_DriverDocument record
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_DriverDocument( _
            typTMS_DriverDocument As cls_TMS_DriverDocument, _
            typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""

        Try
            With typTMS_DriverDocument
                ' ID is left out of the column list, so the new row takes its ID from the
                ' database. String and date values go through the connector's Str2SQL and
                ' Date2SQL, while the numeric DriverID and AddedByID are concatenated as they are.
                mySQL = " INSERT INTO [TMS_DriverDocument] "
                mySQL += " ( "
                mySQL += "  [FileName] "
                mySQL += ", [DriverID] "
                mySQL += ", [DisplayFileName] "
                mySQL += ", [WhenAdded] "
                mySQL += ", [AddedByID] "
                mySQL += " ) "
                mySQL += " VALUES "
                mySQL += " ( "
                mySQL += "  " & typConnection.dbcConnector.Str2SQL(.FileName)
                mySQL += ", " & .DriverID
                mySQL += ", " & typConnection.dbcConnector.Str2SQL(.DisplayFileName)
                mySQL += ", " & typConnection.dbcConnector.Date2SQL(.WhenAdded)
                mySQL += ", " & .AddedByID
                mySQL += " ) "
            End With

        Catch ex As Exception
            ' On failure the caller receives an EXEC of LogCriticalError naming this method, never
            ' a half-built INSERT.
            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                        ex, _
                        MsgBoxStyle.Critical)
        End Try

        Return mySQL
    End Function

    ''' <summary>
    ''' This function creates an SQL statement for updating a TMS_DriverDocument record
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_DriverDocument( _
            typTMS_DriverDocument As cls_TMS_DriverDocument, _
            typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""

        Try
            With typTMS_DriverDocument
                ' Every column except ID is rewritten and the row is found by its ID, so .ID must
                ' belong to a document that has already been saved.
                mySQL = " UPDATE [TMS_DriverDocument] "
                mySQL += " SET "
                mySQL += "  [FileName] = " & typConnection.dbcConnector.Str2SQL(.FileName)
                mySQL += ", [DriverID] = " & .DriverID
                mySQL += ", [DisplayFileName] = " & typConnection.dbcConnector.Str2SQL(.DisplayFileName)
                mySQL += ", [WhenAdded] = " & typConnection.dbcConnector.Date2SQL(.WhenAdded)
                mySQL += ", [AddedByID] = " & .AddedByID
                mySQL += " WHERE "
                mySQL += " [ID] "
                mySQL += " = "
                ' For a document with ID 7 the statement ends with "WHERE [ID] = 7", give or take
                ' spacing.
                mySQL &= .ID
            End With

        Catch ex As Exception
            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                           ex, _
                           MsgBoxStyle.Critical)
        End Try

        Return mySQL
    End Function

    ''' <summary>
    ''' This function creates an SQL statement for deleting a TMS_DriverDocument record
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_DriverDocument(lDriverID As Long, typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""

        Try
            ' This matches on DriverID, not on a document ID, so it removes every document of the
            ' driver at once. SaveDriverDocuments relies on this to replace the whole set.
            mySQL = " DELETE [TMS_DriverDocument] "
            mySQL += " WHERE "
            mySQL += " [DriverID] = " & lDriverID
        Catch ex As Exception

            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return mySQL

    End Function

    ''' <summary>
    ''' This function creates an SQL statement for retrieving TMS_DriverDocument records
    ''' </summary>
    Public Shared Function GetSQL_TMS_DriverDocument(sCondition As String, typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""

        Try
            mySQL = " SELECT "
            mySQL += "  [ID] "
            mySQL += ", [FileName] "
            mySQL += ", [DriverID] "
            mySQL += ", [DisplayFileName] "
            mySQL += ", [WhenAdded] "
            mySQL += ", [AddedByID] "
            mySQL += " FROM [TMS_DriverDocument] "
            ' sCondition is appended verbatim after the FROM clause, so it must start with a space
            ' and its own keyword, e.g. " WHERE [ID] = 5". An empty string selects every row of
            ' the table.
            mySQL += sCondition
        Catch ex As Exception
            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return mySQL
    End Function

    ''' <summary>
    ''' This function returns a populated cls_TMS_DriverDocument object for a given cls_TMS_DriverDocument ID
    ''' </summary>
    Public Shared Function GetTMS_DriverDocument(lTMS_DriverDocumentID As Long, typConnection As clsConnectionVars) As cls_TMS_DriverDocument
        Dim typTMS_DriverDocument As New cls_TMS_DriverDocument

        Try
            ' Concatenating the Long produces a String, so this call goes to the String overload
            ' and not back to itself. For ID 42 the search clause is " WHERE [ID] = 42".
            typTMS_DriverDocument = clsDriverDocument.GetTMS_DriverDocument(" WHERE [ID] = " & lTMS_DriverDocumentID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_DriverDocument

    End Function

    ''' <summary>
    ''' This function returns a populated cls_TMS_DriverDocument object for a given search
    ''' </summary>
    Public Shared Function GetTMS_DriverDocument(sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_DriverDocument
        Dim typTMS_DriverDocument As New cls_TMS_DriverDocument

        Try
            Dim sSQL As String = ""

            sSQL = clsDriverDocument.GetSQL_TMS_DriverDocument(sSearchClause, typConnection)
            ' Only row 0 of the result is used. If the search matches several documents the rest
            ' are ignored, and if it matches none a blank object comes back.
            typTMS_DriverDocument = clsDriverDocument.Populate_TMS_DriverDocument(typConnection.dbcConnector.GetDataView(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTMS_DriverDocument

    End Function

End Class
