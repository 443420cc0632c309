' Maps rows of the SalesOrderPackage table to cls_SalesOrderPackage objects and builds and runs
' the SQL that inserts, updates, deletes and selects them. Every shared method takes a
' clsConnectionVars: its dbcConnector runs the SQL and reports emptiness or errors, and its
' chlHandler.Err_Handler receives failures caught inside each Try block, so callers get a default
' object, False or an empty list. SaveSalesOrderPackages is the main write path: it first clears
' the order's links and un-reserves their WMS_Package rows, then reinserts each package line and
' marks its package reserved or despatched. GetSalesOrderPackage reads back by running
' GetSQL_SalesOrderPackage and filling one object per row through Populate_SalesOrderPackage. All
' SQL text is built by concatenating the values straight into the statement.
Imports DBConnector

Public Class clsSalesOrderPackage

    ''' <summary>
    ''' Reads row lRow (default 0) of the dataset's first table. An empty dataset or a connector
    ''' error leaves the returned object with its default field values. A row index past the end
    ''' throws, and the Catch returns the object as it stands.
    ''' </summary>
    Public Shared Function Populate_SalesOrderPackage(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_SalesOrderPackage

        Dim typReturn As New cls_SalesOrderPackage

        Try

            ' DatasetIsEmpty gives a three-way answer, so an error is kept apart from an empty
            ' result.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True    'If true then the dataset is empty - do not throw error
                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)

                        ' Each Item is an Object converted implicitly to the field's type. A value
                        ' that cannot convert throws, which leaves this field and every later one
                        ' at its default.
                        typReturn.ID = .Item("ID")
                        typReturn.SalesOrderID = .Item("SalesOrderID")
                        typReturn.PackageID = .Item("PackageID")
                        typReturn.CreatedAfterDespatch = .Item("CreatedAfterDespatch")

                    End With

                Case TrueFalseErrorType.Error
                    'some error occurred, display error message
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Builds the statement with GetSQL_Update_SalesOrderPackage and runs it with ExecSQL. When
    ''' ExecSQL returns False, the connector's last stored exception is passed to the error handler,
    ''' and False is returned.
    ''' </summary>
    Public Shared Function UpdateSalesOrderPackage(ByVal typSalesOrderPackage As cls_SalesOrderPackage, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bRval As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Update_SalesOrderPackage(typSalesOrderPackage, typConnection)

            bRval = typConnection.dbcConnector.ExecSQL(sSQL)

            If bRval = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRval

    End Function

    ''' <summary>
    ''' Works the same way as UpdateSalesOrderPackage. The new key is not read back here, so the
    ''' object's ID is left unchanged, unlike in SaveSalesOrderPackages.
    ''' </summary>
    Public Shared Function InsertSalesOrderPackage(ByVal typSalesOrderPackage As cls_SalesOrderPackage, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bRval As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_SalesOrderPackage(typSalesOrderPackage, typConnection)

            bRval = typConnection.dbcConnector.ExecSQL(sSQL)

            If bRval = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bRval

    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the database must supply it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SalesOrderPackage(ByVal typSalesOrderPackage As cls_SalesOrderPackage, ByVal typConnection As clsConnectionVars) As String
        Dim sRVal As String = ""

        Try
            ' This function will generate the SQL string used to insert a new record

            With typSalesOrderPackage
                ' Start the SQL statement

                sRVal = " INSERT INTO [SalesOrderPackage] "

                ' Specify the individual fields that are being inserted
                sRVal &= " ( "
                sRVal &= "  [SalesOrderID] "
                sRVal &= ", [PackageID] "
                sRVal &= ", [CreatedAfterDespatch] "
                sRVal &= " ) "

                'Now the values
                sRVal &= " VALUES "
                sRVal &= " ( "

                sRVal &= "  " & .SalesOrderID
                sRVal &= ", " & .PackageID
                ' CInt(True) is -1 in Visual Basic, so True is written as -1 and False as 0.
                sRVal &= ", " & CInt(.CreatedAfterDespatch)
                sRVal &= " ) "
            End With
        Catch ex As Exception
            ' If building the text fails, the caller gets an EXEC LogCriticalError call naming
            ' this method instead of a half-built statement, so running the result still logs the
            ' failure.
            sRVal = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRVal


    End Function

    ''' <summary>
    ''' All three columns are rewritten, keyed by ID. For example, ID 5, SalesOrderID 12, PackageID
    ''' 40 and CreatedAfterDespatch False give SET [SalesOrderID] = 12, [PackageID] = 40,
    ''' [CreatedAfterDespatch] = 0 WHERE [ID] = 5.
    ''' </summary>
    Public Shared Function GetSQL_Update_SalesOrderPackage(ByVal typSalesOrderPackage As cls_SalesOrderPackage, ByVal typConnection As clsConnectionVars) As String
        Dim sRVal As String = ""

        Try

            With typSalesOrderPackage
                ' Start the SQL statement
                sRVal = " UPDATE [SalesOrderPackage] "
                sRVal &= " SET "

                'Now the field/ value pairs
                sRVal &= "  [SalesOrderID] = " & .SalesOrderID
                sRVal &= ", [PackageID] = " & .PackageID
                sRVal &= ", [CreatedAfterDespatch] = " & CInt(.CreatedAfterDespatch)

                ' Add the where clause so that only one record is updated
                sRVal &= " WHERE "
                sRVal &= " [ID] "
                sRVal &= " = "
                sRVal &= .ID
            End With

        Catch ex As Exception
            sRVal = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRVal


    End Function

    ''' <summary>
    ''' Deletes the single row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SalesOrderPackage(ByVal typSalesOrderPackage As cls_SalesOrderPackage, ByVal typConnection As clsConnectionVars) As String
        Dim sRVal As String = ""

        Try
            sRVal = " DELETE [SalesOrderPackage] "
            sRVal &= " WHERE "
            sRVal &= " [ID] = " & typSalesOrderPackage.ID

        Catch ex As Exception
            sRVal = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRVal

    End Function

    ''' <summary>
    ''' sCondition is appended exactly as given after FROM, so it must carry its own leading space
    ''' and keyword, e.g. " WHERE SalesOrderID = 7". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_SalesOrderPackage(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sRVal As String = ""

        Try
            sRVal = " SELECT "
            sRVal &= "  [ID] "
            sRVal &= ", [SalesOrderID] "
            sRVal &= ", [PackageID] "
            sRVal &= ", [CreatedAfterDespatch] "
            sRVal &= " FROM [SalesOrderPackage] "
            sRVal &= sCondition
        Catch ex As Exception
            sRVal = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sRVal

    End Function

    ''' <summary>
    ''' Returns two statements in one batch. The UPDATE must come first because its join needs the
    ''' SalesOrderPackage rows that the DELETE then removes, so every package linked to the order is
    ''' un-reserved before the links are dropped.
    ''' </summary>
    Public Shared Function GetSQL_RollbackPackages(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sRVal As String = ""

        Try
            sRVal = " UPDATE WMS_Package SET IsReserved = 0 " & vbNewLine
            sRVal &= " FROM WMS_Package " & vbNewLine
            sRVal &= " INNER JOIN SalesOrderPackage ON SalesOrderPackage.PackageID = WMS_Package.ID " & vbNewLine
            sRVal &= " WHERE SalesOrderPackage.SalesOrderID = " & lSalesOrderID & vbNewLine
            sRVal &= " DELETE FROM SalesOrderPackage WHERE SalesOrderID = " & lSalesOrderID & vbNewLine
        Catch ex As Exception
            sRVal = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sRVal

    End Function

    ''' <summary>
    ''' A save replaces all of the order's package links with PackageLines. bDespatch chooses
    ''' whether each package is marked despatched or only reserved.
    ''' </summary>
    Public Shared Function SaveSalesOrderPackages(ByVal typSalesOrder As cls_SalesOrder, ByVal bDespatch As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSQL As String = ""
        Dim bIsTransactionGood As Boolean

        Try


            ' An order already in Despatched status is not changed by a non-despatch save, and the
            ' call still reports success.
            If typSalesOrder.OperationalStatusID = clsSalesOrderPhysicalStatusVariables.GetStatusID(eSalesOrdPhysicalStatus.Despatched, typConnection) _
                    AndAlso bDespatch = False Then
                Return True   'you cannot save alight changes
            End If

            ' Clearing the existing links first is what lets the loop insert every line afresh
            ' without creating duplicate links.
            sSQL = GetSQL_RollbackPackages(typSalesOrder.ID, typConnection)
            bIsTransactionGood = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bIsTransactionGood Then

                'insert all packages OR update their reserved /despatch status
                For iCount As Integer = 0 To typSalesOrder.PackageLines.Count - 1
                    ' The insert SQL reads SalesOrderID from the line, so the order's ID must be
                    ' stamped on before the line is inserted.
                    typSalesOrder.PackageLines(iCount).SalesOrderID = typSalesOrder.ID

                    sSQL = GetSQL_Insert_SalesOrderPackage(typSalesOrder.PackageLines(iCount), typConnection)
                    bIsTransactionGood = typConnection.dbcConnector.ExecTransaction(sSQL)

                    ' After a successful insert, Identity() writes the new database key back into
                    ' the line's ID.
                    If bIsTransactionGood = False Then Exit For Else typSalesOrder.PackageLines(iCount).ID = typConnection.dbcConnector.Identity()

                    If bDespatch = True Then
                        ' A nonzero IsCreditNote counts as True. A credit note clears IsDespatched
                        ' but leaves DateDespatched and DespatchedByID as they were.
                        If CInt(typSalesOrder.IsCreditNote) Then
                            sSQL = "UPDATE WMS_Package SET IsDespatched = " & 0
                            sSQL &= " WHERE ID = " & typSalesOrder.PackageLines(iCount).PackageID
                        Else
                            sSQL = "UPDATE WMS_Package SET IsDespatched = " & 1
                            ' The despatch time comes from the database server's GETDATE(), and
                            ' the user comes from the error handler's UserID.
                            sSQL &= " ,DateDespatched = GETDATE(), DespatchedByID = " & typConnection.chlHandler.UserID
                            sSQL &= " WHERE ID = " & typSalesOrder.PackageLines(iCount).PackageID
                        End If

                        bIsTransactionGood = typConnection.dbcConnector.ExecTransaction(sSQL)
                    Else    'reserve the package
                        ' Without despatch, the package is only reserved, which undoes the
                        ' un-reserve done by the rollback batch.
                        sSQL = "UPDATE WMS_Package SET IsReserved = " & 1
                        sSQL &= " WHERE ID = " & typSalesOrder.PackageLines(iCount).PackageID
                        bIsTransactionGood = typConnection.dbcConnector.ExecTransaction(sSQL)
                    End If

                    ' The loop stops at the first failed statement, so later lines are not saved
                    ' and the method returns False.
                    If bIsTransactionGood = False Then Exit For

                Next
            End If


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Any exception makes the save report failure.
            bIsTransactionGood = False
        End Try

        ' If the rollback batch fails, the loop is skipped and False is returned. If PackageLines
        ' is empty, the result is that of the rollback batch.
        Return bIsTransactionGood
    End Function

    ''' <summary>
    ''' Returns every link row for the order. The list is empty when no rows match or when the query
    ''' reports an error.
    ''' </summary>
    Public Shared Function GetSalesOrderPackage(ByVal lSalesOrderID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_SalesOrderPackage)
        Dim typList As New List(Of cls_SalesOrderPackage)

        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet
            Dim lstPackages As New List(Of cls_SalesOrderPackage)

            sSQL = GetSQL_SalesOrderPackage(typConnection, " WHERE SalesOrderID = " & lSalesOrderID)
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.True    'If true then the dataset is empty - do not throw error
                Case TrueFalseErrorType.False
                    For iCount As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                        ' Each call fills one object from its own row index of the same dataset.
                        lstPackages.Add(Populate_SalesOrderPackage(dsData, typConnection, iCount))
                    Next
                    'some error occurred, display error message
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            ' The list is assigned only after all rows are read, so an exception part-way through
            ' returns an empty list rather than a partial one.
            typList = lstPackages
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typList
    End Function

End Class
