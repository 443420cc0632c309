' Reads and writes rows of the QA_PropertyValue table and their child lines by building T-SQL text
' through string concatenation and running it with the connector held in clsConnectionVars. Reads
' build a SELECT with GetSQL_QA_PropertyValue plus a caller-supplied WHERE clause, then map rows
' into cls_QA_PropertyValue with Populate_QA_PropertyValue; some loaders then fetch child lines
' through clsQA_PropertyValueLine. Saving goes from SaveQAPropertyValue to
' IsExistQA_PropertyValue, which matches on the natural key and copies the found ID back, and then
' to Update or Insert, which write the header and the lines in one transaction unless the caller
' already owns one. Errors go to chlHandler.Err_Handler instead of being thrown, so callers see
' default objects, empty strings or False on failure. CheckForSupplier and ChooseSupplier work out
' which supplier a product's default record uses, asking the user when a product has several
' active supplier links.
Imports DBConnector
Public Class clsQA_PropertyValue

#Region "Database Routines"

    ''' <summary>
    ''' Maps row iRow (the first row by default) of the first table into a new object. If the
    ''' dataset is empty or the connector reports an error, the fresh default object is returned
    ''' unchanged. A null date column leaves that date at its default of year 1, which
    ''' IsExistQA_PropertyValue treats as no date. The other columns are converted without a null
    ''' check, so a null there throws into the Catch and the object comes back only partly filled.
    ''' </summary>
    Public Shared Function Populate_QA_PropertyValue(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_QA_PropertyValue

        Populate_QA_PropertyValue = New cls_QA_PropertyValue

        Try

            ' DatasetIsEmpty returns a three-way value: False means there are rows, True means
            ' there are none, and Error means the query failed. The True case has no branch, so it
            ' falls through and returns the default object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' An iRow past the last row throws here and ends up in the Catch below.
                        Populate_QA_PropertyValue.ID = CLng(.Item("ID"))
                        Populate_QA_PropertyValue.ProductID = CLng(.Item("ProductID"))
                        Populate_QA_PropertyValue.SupplierID = CLng(.Item("SupplierID"))
                        Populate_QA_PropertyValue.Serial_Batch = .Item("Serial_Batch").ToString
                        If Not IsDBNull(.Item("MfgDate")) Then
                            Populate_QA_PropertyValue.MfgDate = CDate(.Item("MfgDate"))
                        End If
                        If Not IsDBNull(.Item("UseByDate")) Then
                            Populate_QA_PropertyValue.UseByDate = CDate(.Item("UseByDate"))
                        End If
                        Populate_QA_PropertyValue.EnteredByID = CLng(.Item("EnteredByID"))
                        If Not IsDBNull(.Item("EnteredDate")) Then
                            Populate_QA_PropertyValue.EnteredDate = CDate(.Item("EnteredDate"))
                        End If
                        Populate_QA_PropertyValue.LastUserID = CLng(.Item("LastUserID"))
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            Populate_QA_PropertyValue.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        Populate_QA_PropertyValue.Active = CType(.Item("Active"), YesNoType)
                    End With

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' The object is passed ByRef because, on a match, the found row's ID is written into it, so a
    ''' following Update targets that row. The match uses ProductID, SupplierID, Serial_Batch,
    ''' MfgDate and UseByDate. The result is False both when no row matches and when the lookup
    ''' fails, so a failed lookup leads SaveQAPropertyValue to insert.
    ''' </summary>
    Public Shared Function IsExistQA_PropertyValue(ByRef typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As clsConnectionVars) As Boolean

        IsExistQA_PropertyValue = False

        Try
            Dim sSQL As String = ""
            Dim sSearchClause As String = ""
            Dim dtsSearch As DataSet

            With typQA_PropertyValue

                sSearchClause = " WHERE [ProductID] = " & CStr(.ProductID)
                sSearchClause &= " AND [SupplierID] = " & CStr(.SupplierID)
                sSearchClause &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)

                ' A date still at its default (year 1) means it was never set. SQL "=" never
                ' matches NULL, so the IS NULL branch is needed to find records stored without
                ' that date. For example, an unset MfgDate adds " AND [MfgDate] IS NULL ".
                If .MfgDate.Year > 1 Then
                    sSearchClause &=
                        " AND [MfgDate]" &
                        " = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                Else
                    sSearchClause &= " AND [MfgDate] IS NULL "
                End If
                If .UseByDate.Year > 1 Then
                    sSearchClause &=
                        " AND [UseByDate]" &
                        " = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                Else
                    sSearchClause &= " AND [UseByDate] IS NULL "
                End If
            End With


            sSQL = GetSQL_QA_PropertyValue(typConnection, sSearchClause)
            dtsSearch = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSearch)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    ' If several rows share the same key, only the first row's ID is taken.
                    typQA_PropertyValue.ID = CLng(dtsSearch.Tables(0).Rows(0).Item("ID"))
                    Return True

                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' When bInTransaction is False, opens its own transaction and commits only if both the header
    ''' update and the line save succeed; otherwise it rolls back and reports. When bInTransaction
    ''' is True, the caller owns the transaction, so there is no begin, commit or rollback here, and
    ''' a plain False result is returned without going through the error handler.
    ''' </summary>
    Public Shared Function UpdateQA_PropertyValue(ByVal typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As clsConnectionVars, Optional ByVal bInTransaction As Boolean = False) As Boolean

        UpdateQA_PropertyValue = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_QA_PropertyValue(typQA_PropertyValue, typConnection)

            If (Not bInTransaction) Then
                ' If the transaction cannot be started, returns False without reporting anything.
                If Not typConnection.dbcConnector.BeginTransaction() Then Return False
            End If
            UpdateQA_PropertyValue = typConnection.dbcConnector.ExecSQL(sSQL)

            If (UpdateQA_PropertyValue) Then

                ' Lines are saved only after the header row succeeds, and in the same transaction,
                ' so either both are kept or neither is.
                UpdateQA_PropertyValue = clsQA_PropertyValueLine.SavePropertyValueLines(typQA_PropertyValue, typConnection)
            End If
            ' The commit result becomes the return value, so a failed commit falls into the
            ' rollback branch that follows.
            If (UpdateQA_PropertyValue And Not bInTransaction) Then UpdateQA_PropertyValue = typConnection.dbcConnector.CommitTransaction()
            If (Not UpdateQA_PropertyValue And Not bInTransaction) Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Follows the same transaction pattern as UpdateQA_PropertyValue, with two differences. It
    ''' stores the new identity in the object before the lines are saved. On failure it always calls
    ''' the error handler, even inside a caller's transaction, but it rolls back only a transaction
    ''' it opened itself.
    ''' </summary>
    Public Shared Function InsertQA_PropertyValue(ByVal typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As clsConnectionVars, Optional ByVal bInTransaction As Boolean = False) As Boolean

        InsertQA_PropertyValue = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_QA_PropertyValue(typQA_PropertyValue, typConnection)

            If (Not bInTransaction) Then
                If Not typConnection.dbcConnector.BeginTransaction() Then Return False
            End If
            InsertQA_PropertyValue = typConnection.dbcConnector.ExecSQL(sSQL)

            ' Must come before SavePropertyValueLines, which receives the object carrying this ID.
            ' It runs whether or not ExecSQL succeeded.
            typQA_PropertyValue.ID = typConnection.dbcConnector.Identity()

            If (InsertQA_PropertyValue) Then

                ' Runs only if the header insert succeeded, in the same transaction as the insert.
                InsertQA_PropertyValue = clsQA_PropertyValueLine.SavePropertyValueLines(typQA_PropertyValue, typConnection)
            End If

            If Not bInTransaction Then
                If InsertQA_PropertyValue Then InsertQA_PropertyValue = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not InsertQA_PropertyValue Then
                If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            If Not bInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds the INSERT text. A ProductID of 0 is reported and yields "" instead of SQL.
    ''' EnteredByID and EnteredDate come from the object (SaveQAPropertyValue fills them for new
    ''' rows). LastUserID comes from the handler's current user, not from the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_QA_PropertyValue(ByVal typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Insert_QA_PropertyValue = ""

        Try
            With typQA_PropertyValue

                If .ProductID = 0 Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ("[ProductID] cannot be zero."), MsgBoxStyle.Critical)
                    Return ""
                End If

                GetSQL_Insert_QA_PropertyValue = " INSERT INTO [QA_PropertyValue] "
                GetSQL_Insert_QA_PropertyValue &= " ( "
                GetSQL_Insert_QA_PropertyValue &= "  [ProductID] "
                GetSQL_Insert_QA_PropertyValue &= ", [SupplierID] "
                GetSQL_Insert_QA_PropertyValue &= ", [Serial_Batch] "
                GetSQL_Insert_QA_PropertyValue &= ", [MfgDate] "
                GetSQL_Insert_QA_PropertyValue &= ", [UseByDate] "
                GetSQL_Insert_QA_PropertyValue &= ", [EnteredByID] "
                GetSQL_Insert_QA_PropertyValue &= ", [EnteredDate] "
                GetSQL_Insert_QA_PropertyValue &= ", [LastUserID] "
                GetSQL_Insert_QA_PropertyValue &= ", [LastUpdated] "
                GetSQL_Insert_QA_PropertyValue &= ", [Active] "
                GetSQL_Insert_QA_PropertyValue &= " ) "
                GetSQL_Insert_QA_PropertyValue &= " VALUES "
                GetSQL_Insert_QA_PropertyValue &= " ( "
                GetSQL_Insert_QA_PropertyValue &= "  " & CStr(.ProductID)
                GetSQL_Insert_QA_PropertyValue &= ", " & CStr(.SupplierID)
                GetSQL_Insert_QA_PropertyValue &= ", " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                GetSQL_Insert_QA_PropertyValue &= ", " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Insert_QA_PropertyValue &= ", " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Insert_QA_PropertyValue &= ", " & CStr(.EnteredByID)
                GetSQL_Insert_QA_PropertyValue &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                ' The current user from the handler, not the object's LastUserID field.
                GetSQL_Insert_QA_PropertyValue &= ", " & CStr(typConnection.chlHandler.UserID)
                ' LastUpdated uses the database server's clock, while SaveQAPropertyValue sets
                ' EnteredDate from the local machine's clock.
                GetSQL_Insert_QA_PropertyValue &= ", getdate() "
                ' CStr of the YesNoType enum writes its numeric value into the statement.
                GetSQL_Insert_QA_PropertyValue &= ", " & CStr(.Active)
                GetSQL_Insert_QA_PropertyValue &= " ) "

            End With

        Catch ex As Exception
            ' On an exception, the returned text is a call to the LogCriticalError procedure with
            ' this method's name, so a caller's ExecSQL runs the logging procedure in place of the
            ' insert.
            GetSQL_Insert_QA_PropertyValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE keyed on ID that rewrites every column from the object, including the
    ''' natural key and the entered-by fields. The object must therefore hold the row's full current
    ''' state, not only the fields that changed. A ProductID of 0 is rejected the same way as in the
    ''' insert builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_QA_PropertyValue(ByVal typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As clsConnectionVars) As String

        GetSQL_Update_QA_PropertyValue = ""

        Try
            With typQA_PropertyValue

                If .ProductID = 0 Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ("[ProductID] cannot be zero."), MsgBoxStyle.Critical)
                    Return ""
                End If

                GetSQL_Update_QA_PropertyValue = " UPDATE [QA_PropertyValue] "
                GetSQL_Update_QA_PropertyValue &= " SET "
                GetSQL_Update_QA_PropertyValue &= "  [ProductID] = " & CStr(.ProductID)
                GetSQL_Update_QA_PropertyValue &= ", [SupplierID] = " & CStr(.SupplierID)
                GetSQL_Update_QA_PropertyValue &= ", [Serial_Batch] = " & typConnection.dbcConnector.Str2SQL(.Serial_Batch)
                GetSQL_Update_QA_PropertyValue &= ", [MfgDate] = " & typConnection.dbcConnector.Date2SQL(.MfgDate)
                GetSQL_Update_QA_PropertyValue &= ", [UseByDate] = " & typConnection.dbcConnector.Date2SQL(.UseByDate)
                GetSQL_Update_QA_PropertyValue &= ", [EnteredByID] = " & CStr(.EnteredByID)
                GetSQL_Update_QA_PropertyValue &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                GetSQL_Update_QA_PropertyValue &= ", [LastUserID] = " & CStr(typConnection.chlHandler.UserID)
                GetSQL_Update_QA_PropertyValue &= ", [LastUpdated] = getdate() "
                GetSQL_Update_QA_PropertyValue &= ", [Active] = " & CStr(.Active)
                GetSQL_Update_QA_PropertyValue &= " WHERE "

                GetSQL_Update_QA_PropertyValue &= " [ID] "
                GetSQL_Update_QA_PropertyValue &= " = "
                ' The Long ID is joined to the string by implicit conversion.
                GetSQL_Update_QA_PropertyValue &= .ID
            End With

        Catch ex As Exception
            ' Same fallback as the insert builder: the logging call replaces the update statement.
            GetSQL_Update_QA_PropertyValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Deletes by ID only; no child lines are touched by this statement.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_PropertyValue(ByVal typQA_PropertyValue As cls_QA_PropertyValue, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_QA_PropertyValue = ""

        Try
            GetSQL_Delete_QA_PropertyValue = " DELETE [QA_PropertyValue] "
            GetSQL_Delete_QA_PropertyValue = GetSQL_Delete_QA_PropertyValue & " WHERE "
            GetSQL_Delete_QA_PropertyValue = GetSQL_Delete_QA_PropertyValue & " [ID] = " & CStr(typQA_PropertyValue.ID)

        Catch ex As Exception
            GetSQL_Delete_QA_PropertyValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Shared SELECT used by every reader here. sCondition is appended as-is after the FROM, so it
    ''' must supply its own leading space and WHERE keyword. The column list must keep every name
    ''' that Populate_QA_PropertyValue reads.
    ''' </summary>
    Public Shared Function GetSQL_QA_PropertyValue(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        GetSQL_QA_PropertyValue = ""

        Try

            GetSQL_QA_PropertyValue = " SELECT "

            GetSQL_QA_PropertyValue &= "  [ID] "
            GetSQL_QA_PropertyValue &= ", [ProductID] "
            GetSQL_QA_PropertyValue &= ", [SupplierID] "
            GetSQL_QA_PropertyValue &= ", [Serial_Batch] "
            GetSQL_QA_PropertyValue &= ", [MfgDate] "
            GetSQL_QA_PropertyValue &= ", [UseByDate] "
            GetSQL_QA_PropertyValue &= ", [EnteredByID] "
            GetSQL_QA_PropertyValue &= ", [EnteredDate] "
            GetSQL_QA_PropertyValue &= ", [LastUserID] "
            GetSQL_QA_PropertyValue &= ", [LastUpdated] "
            GetSQL_QA_PropertyValue &= ", [Active] "

            GetSQL_QA_PropertyValue &= " FROM [QA_PropertyValue] "

            GetSQL_QA_PropertyValue &= sCondition

        Catch ex As Exception
            GetSQL_QA_PropertyValue = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Delegates to the search-clause overload. Unlike GetQA_PropertyValues and the
    ''' product/supplier overload, it does not load child lines.
    ''' </summary>
    Public Shared Function GetQA_PropertyValue(ByVal lQA_PropertyValueID As Long, ByVal typConnection As clsConnectionVars) As cls_QA_PropertyValue

        GetQA_PropertyValue = New cls_QA_PropertyValue

        Try

            GetQA_PropertyValue = GetQA_PropertyValue(" WHERE [ID] = " & lQA_PropertyValueID, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns only the first row of the result, mapped without its lines; no match gives a default
    ''' object.
    ''' </summary>
    Public Shared Function GetQA_PropertyValue(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_QA_PropertyValue

        GetQA_PropertyValue = New cls_QA_PropertyValue

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_QA_PropertyValue(typConnection, sSearchClause)
            GetQA_PropertyValue = Populate_QA_PropertyValue(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Maps every row, loads its lines, and adds it to the list. Populate returns a new object on
    ''' each call, so the list entries are distinct. If an exception occurs partway through, the
    ''' Catch returns whatever has been added so far.
    ''' </summary>
    Public Shared Function GetQA_PropertyValues(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_QA_PropertyValue)

        GetQA_PropertyValues = New List(Of cls_QA_PropertyValue)

        Try

            Dim sSQL As String = ""
            Dim dtsSearch As DataSet
            Dim typQA_PropertyValue As New cls_QA_PropertyValue
            Dim iRow As Integer

            sSQL = GetSQL_QA_PropertyValue(typConnection, sSearchClause)
            dtsSearch = typConnection.dbcConnector.GetDataSet(sSQL)

            For iRow = 0 To dtsSearch.Tables(0).Rows.Count - 1
                typQA_PropertyValue = Populate_QA_PropertyValue(dtsSearch, typConnection, iRow)
                clsQA_PropertyValueLine.LoadPropertyValueLines(typQA_PropertyValue, typConnection)
                GetQA_PropertyValues.Add(typQA_PropertyValue)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Finds the product's default record for one supplier, meaning an empty Serial_Batch and both
    ''' dates NULL. With bFindSupplierID set, CheckForSupplier may replace lSupplierID: with 0 when
    ''' there are no active links, with the only link's SupplierID, or with the user's pick. For
    ''' example, with two active links where the user picks the one with SupplierID 5, the search
    ''' uses [SupplierID] = 5. If CheckForSupplier returns False, the SupplierID passed in is kept.
    ''' </summary>
    Public Shared Function GetQA_PropertyValue(ByVal lProductID As Long,
                                               ByVal lSupplierID As Long,
                                               ByVal bFindSupplierID As Boolean,
                                               ByVal typConnection As clsConnectionVars) As cls_QA_PropertyValue

        GetQA_PropertyValue = New cls_QA_PropertyValue

        Try

            Dim sSQL As String = ""
            Dim sSearchClause As String = ""
            Dim idefaultSupplierProductProperty As Long

            If bFindSupplierID Then
                If CheckForSupplier(lProductID, idefaultSupplierProductProperty, False, typConnection) Then
                    lSupplierID = idefaultSupplierProductProperty
                End If
            End If
            sSearchClause = " WHERE [ProductID] = " & lProductID.ToString
            sSearchClause &= " AND [SupplierID] = " & CStr(lSupplierID)
            sSearchClause &= " AND Serial_Batch = " & typConnection.dbcConnector.Str2SQL("")
            sSearchClause &= " AND [MfgDate] IS NULL "
            sSearchClause &= " AND [UseByDate] IS NULL "
            sSQL = GetSQL_QA_PropertyValue(typConnection, sSearchClause)
            GetQA_PropertyValue = Populate_QA_PropertyValue(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
            ' Lines are loaded even when no row matched, onto the default object.
            clsQA_PropertyValueLine.LoadPropertyValueLines(GetQA_PropertyValue, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns True with lFoundSupplierID set once the supplier is settled. It returns False when
    ''' the user declines or cancels, and also on error. With no active links the result is 0 and
    ''' True. With one link, its SupplierID is written before any prompt, so it is set even when the
    ''' user answers No. With several links, the user may first be asked, and is then asked to pick
    ''' until the pick matches.
    ''' </summary>
    Public Shared Function CheckForSupplier(ByVal lProductID As Long,
                                            ByRef lFoundSupplierID As Long,
                                            ByVal bPromptIfThereIsASupplierEntry As Boolean,
                                            ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSQL As String = ""
            Dim sSearchClause As String = ""
            Dim lChosenSupplierProductID, itmpSupplierProductCount As Long

            sSearchClause = " WHERE [ProductID] = " & lProductID.ToString & " AND Active = " & CStr(1)
            sSQL = clsSupplierProduct.GetSQL_WMS_SupplierProduct(typConnection, sSearchClause, False)
            Dim dtsSupplierProduct As DataSet
            dtsSupplierProduct = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim typWMS_SupplierProduct As cls_WMS_SupplierProduct
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSupplierProduct)
                Case TrueFalseErrorType.False
                    Dim oResponse As MsgBoxResult = MsgBoxResult.Retry
                    ' The row count is taken through the DefaultView, which matches the table's
                    ' row count when no filter is set on the view.
                    itmpSupplierProductCount = dtsSupplierProduct.Tables(0).DefaultView.Count
                    If itmpSupplierProductCount = 1 Then
                        typWMS_SupplierProduct = clsSupplierProduct.Populate_WMS_SupplierProduct(dtsSupplierProduct, typConnection, 0)
                        lFoundSupplierID = typWMS_SupplierProduct.SupplierID
                        If bPromptIfThereIsASupplierEntry Then
                            oResponse = typConnection.chlHandler.MLMsg_Handler("frmQA_PropertyValue_8", vbQuestion + vbYesNo)
                            Return (oResponse = vbYes)
                        Else
                            Return True
                        End If
                    ElseIf itmpSupplierProductCount = 0 Then
                        lFoundSupplierID = 0
                        Return True
                    Else

                        If bPromptIfThereIsASupplierEntry Then
                            oResponse = typConnection.chlHandler.MLMsg_Handler("frmQA_PropertyValue_7", vbQuestion + vbYesNo)
                            If oResponse = MsgBoxResult.Yes Then
                                oResponse = MsgBoxResult.Retry
                            Else
                                Return False
                            End If
                        Else
                            oResponse = MsgBoxResult.Retry
                        End If

                        ' vbYesNo + vbOKCancel adds up to 5, the value of vbRetryCancel, so the
                        ' message after a non-matching pick offers Retry and Cancel. Only Retry
                        ' keeps this loop going.
                        Do While oResponse = MsgBoxResult.Retry
                            If ChooseSupplier(lProductID, lChosenSupplierProductID, typConnection) Then
                                For iRow As Integer = 0 To dtsSupplierProduct.Tables(0).DefaultView.Count - 1
                                    typWMS_SupplierProduct = clsSupplierProduct.Populate_WMS_SupplierProduct(dtsSupplierProduct, typConnection, iRow)
                                    ' The pick is accepted only if it is one of this product's
                                    ' active supplier-product rows in the dataset, compared by row
                                    ' ID.
                                    If lChosenSupplierProductID = typWMS_SupplierProduct.ID Then
                                        lFoundSupplierID = typWMS_SupplierProduct.SupplierID
                                        Return True
                                    End If
                                Next
                                oResponse = typConnection.chlHandler.MLMsg_Handler("frmQA_PropertyValue_5", vbCritical + vbQuestion + vbYesNo + vbOKCancel)
                            Else
                                Return False
                            End If
                        Loop
                        Return False
                    End If
                Case TrueFalseErrorType.True
                    lFoundSupplierID = 0
                    Return True
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Reached after the Error case or an exception.
        Return False

    End Function

    ''' <summary>
    ''' Sets up an AdvancedTextBox lookup on the supplier-product list, with the product ID as the
    ''' search value. After LookupCode(True), a positive ID is taken as the chosen supplier-product
    ''' row ID and True is returned. Any other ID means nothing was chosen, and the result is False.
    ''' </summary>
    Private Shared Function ChooseSupplier(ByVal lProductID As Long,
                             ByRef lChosenSupplierProductID As Long,
                             ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim icsTextBox As New AdvancedTextBox.AdvancedTextBox

            icsTextBox.CentralHandler = typConnection.chlHandler
            icsTextBox.DetailsObject = New clsCreditor
            icsTextBox.MenuName = "mnusupplierproduct_listbox"
            icsTextBox.ParamName = ""
            icsTextBox.Code = ""
            icsTextBox.Text = ""
            icsTextBox.AlwaysExactMatch = True
            ' Set together with SearchField1Value, which carries the product ID as text.
            icsTextBox.SearchCondition("LOCK_PRODUCT") = True
            icsTextBox.SearchField1Value = CStr(lProductID)
            icsTextBox.LookupCode(True)

            If icsTextBox.ID > 0 Then
                lChosenSupplierProductID = icsTextBox.ID
                Return True
            End If

            icsTextBox = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region ' Database Routines

    ''' <summary>
    ''' Entry point for saving: it updates a row that matches on the natural key and inserts
    ''' otherwise. The existence check runs before, and outside, the transaction that Update or
    ''' Insert opens. On a match, the object's ID is overwritten with the existing row's ID. Updates
    ''' write back whatever EnteredByID and EnteredDate the object already holds.
    ''' </summary>
    Public Shared Function SaveQAPropertyValue(ByVal typQAPropertyValue As cls_QA_PropertyValue,
                                               typConnection As clsConnectionVars,
                                               Optional ByVal bInTransaction As Boolean = False) As Boolean

        Try

            SaveQAPropertyValue = False

            If clsQA_PropertyValue.IsExistQA_PropertyValue(typQAPropertyValue, typConnection) Then
                SaveQAPropertyValue = clsQA_PropertyValue.UpdateQA_PropertyValue(typQAPropertyValue, typConnection, bInTransaction)
            Else
                ' Only new rows get entered-by stamps: the current user and the local clock.
                typQAPropertyValue.EnteredByID = typConnection.chlHandler.UserID
                typQAPropertyValue.EnteredDate = Now
                SaveQAPropertyValue = clsQA_PropertyValue.InsertQA_PropertyValue(typQAPropertyValue, typConnection, bInTransaction)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

End Class
