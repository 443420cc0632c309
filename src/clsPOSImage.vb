' Maps rows of the POSImage table to cls_POSImage objects and writes them back. The read methods
' build a SELECT, run it through typConnection.dbcConnector and copy ID, POSGroupID, Name and
' Description into objects. Each object is also given the POS image reference type ID, which comes
' from a GetClass lookup rather than from the row. Insert, update and delete each run their SQL
' and the related data binding or click function calls between BeginTransaction and a commit or
' rollback on the same connector. Failures are reported to typConnection.chlHandler.Err_Handler,
' and the method then returns its default: an empty object, an empty list, an empty SQL string or
' False.
Imports ICS_Enums
Imports ManageParameters
Imports CommonLibrary
Imports DBStructure.clsParamVar

Public Class clsPOSImage

    ''' <summary>
    ''' Reads a single row, the one at index iRow of the first table. If DatasetIsEmpty reports True
    ''' (no rows), neither branch runs and the new cls_POSImage comes back with its default values.
    ''' For example, a dataset with three rows and iRow 2 fills the object from the third row.
    ''' </summary>
    Public Shared Function Populate_POSImage(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_POSImage
        Dim typReturn As New cls_POSImage
        Dim eErrCode As DBConnector.TrueFalseErrorType

        Try
            eErrCode = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eErrCode
                Case DBConnector.TrueFalseErrorType.False
                    'POPULATE CLASS DATA MEMBERS
                    Dim drwData As DataRow
                    ' iRow must be below the row count. Otherwise Rows(iRow) throws, the Catch
                    ' reports it, and the still-empty typReturn is returned.
                    drwData = dtsDataset.Tables(0).Rows(iRow)
                    ' ID and POSGroupID are assigned straight from their columns, so a DBNull
                    ' there fails conversion and lands in the Catch. Name and Description use
                    ' ToString, which turns DBNull into an empty string.
                    typReturn.ID = drwData("ID")
                    typReturn.POSGroupID = drwData("POSGroupID")
                    typReturn.Name = drwData("Name").ToString()
                    typReturn.Description = drwData("Description").ToString()
                    ' The reference type ID is the same for every image. It is looked up in
                    ' POS_ATTRIBUTE_REFERENCE by ePOSAttributeReference.POS_Image, and the data
                    ' binding and click function calls later pair it with ID to find this image's
                    ' links.
                    Dim iTypeID As Long = GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_Image, False).ID
                    typReturn.ReferenceTypeID = iTypeID

                Case DBConnector.TrueFalseErrorType.Error
                    ' The Error result means the connector holds an exception of its own, so that
                    ' exception is reported instead of one from this method.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Builds one cls_POSImage per row with the constructor that takes the connection. An empty or
    ''' failed dataset gives an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function Populate_POSImages(dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_POSImage)
        Dim typReturn As New List(Of cls_POSImage)
        Try
            Dim eErrCode = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case eErrCode
                Case DBConnector.TrueFalseErrorType.False
                    'POPULATE CLASS DATA MEMBERS
                    For Each drwData As DataRow In dtsDataset.Tables(0).Rows
                        ' typItem is declared As Object, so the property assignments that follow
                        ' are resolved at run time. Only the Add into the typed list checks that
                        ' it is a cls_POSImage.
                        Dim typItem As Object = New cls_POSImage(typConnection) With {.ID = drwData("ID")}
                        typItem.ID = drwData("ID")
                        typItem.POSGroupID = drwData("POSGroupID")
                        typItem.Name = drwData("Name").ToString()
                        typItem.Description = drwData("Description").ToString()
                        ' The lookup runs once per row, so n rows cause n identical GetClass
                        ' calls.
                        Dim iTypeID As Long = GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_Image, False).ID
                        typItem.ReferenceTypeId = iTypeID
                        typReturn.Add(typItem)
                    Next
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Runs the UPDATE, then saves DataBindingList while the transaction is still open. A True
    ''' result needs both the UPDATE and the commit to succeed. ReferenceTypeID must already be set
    ''' on typPOSImage, as Populate does, because it is passed to the binding save.
    ''' </summary>
    Public Shared Function UpdatePOSImage(typPOSImage As cls_POSImage, typConnection As clsConnectionVars) As Boolean
        Dim bolReturn As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = clsPOSImage.GetSQL_Update_POSImage(typPOSImage, typConnection)
            bolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' This call runs even when ExecTransaction returned False. The rollback below follows
            ' in that case.
            clsPOSDataBinding.SavePOSDataBindings(typPOSImage.ID, typPOSImage.ReferenceTypeID, typConnection, typPOSImage.DataBindingList)
            ' The commit result becomes the return value, so a failed commit also leads to the
            ' rollback and the error report.
            If bolReturn Then bolReturn = typConnection.dbcConnector.CommitTransaction
            If Not bolReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As System.Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturn
    End Function

    ''' <summary>
    ''' Inserts the row and reads the new key from Identity() into typPOSImage.ID. That changes the
    ''' caller's object, and the key is read before any binding rows are written. Each binding is
    ''' then pointed at the new row before it is inserted.
    ''' </summary>
    Public Shared Function InsertPOSImage(typPOSImage As cls_POSImage, typConnection As clsConnectionVars) As Boolean
        Dim bolReturn As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()
            Dim sSQL As String = clsPOSImage.GetSQL_Insert_POSImage(typPOSImage, typConnection)
            bolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            typPOSImage.ID = typConnection.dbcConnector.Identity()
            ' Set here because a new object may not yet carry the reference type. The binding loop
            ' below copies it onto every binding.
            typPOSImage.ReferenceTypeID = GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ReturnTypes.NumField1, ePOSAttributeReference.POS_Image, False).ID

            For Each typDataBindingItem As cls_POSDataBinding In typPOSImage.DataBindingList
                ' Overwrites any earlier ReferenceID, so bindings copied from another image are
                ' re-pointed at this new row.
                typDataBindingItem.ReferenceID = typPOSImage.ID
                typDataBindingItem.ReferenceTypeID = typPOSImage.ReferenceTypeID
                clsPOSDataBinding.InsertPOSDataBinding(typDataBindingItem, typConnection)
            Next

            If bolReturn Then bolReturn = typConnection.dbcConnector.CommitTransaction
            If Not bolReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the stored exception once it has been reported, so a later
                ' GetErrorException call does not return this stale error.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As System.Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturn
    End Function

    ''' <summary>
    ''' Does not remove the POSImage row. It sets POSGroupID to 0 through the normal UPDATE, then
    ''' removes the data binding and click function links keyed by ID and ReferenceTypeID, all in
    ''' one transaction.
    ''' </summary>
    Public Shared Function DeletePOSImage(typPOSImage As cls_POSImage, typConnection As clsConnectionVars) As Boolean
        Dim bolReturn As Boolean = False
        Try
            typConnection.dbcConnector.BeginTransaction()

            ' This changes the caller's object. An image in group 5 shows group 0 in memory even
            ' if the transaction is later rolled back.
            typPOSImage.POSGroupID = 0
            Dim sSQL As String = clsPOSImage.GetSQL_Update_POSImage(typPOSImage, typConnection)
            bolReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSImage.ID, typPOSImage.ReferenceTypeID, typConnection)
            clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSImage.ID, typPOSImage.ReferenceTypeID, typConnection)

            If bolReturn Then bolReturn = typConnection.dbcConnector.CommitTransaction
            If Not bolReturn Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As System.Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bolReturn
    End Function

    ''' <summary>
    ''' ID is left out so the database assigns it. POSGroupID is concatenated as a number, and Name
    ''' and Description are passed through Str2SQL to become SQL literals. For example, POSGroupID 3
    ''' yields VALUES ( 3, followed by the two Str2SQL results. On an exception the method returns
    ''' an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSImage(
                     typPOSImage As cls_POSImage,
                     typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSImage
                sSQL = " INSERT INTO [POSImage] "
                sSQL &= " ( "
                sSQL &= "  [POSGroupID] "
                sSQL &= ", [Name] "
                sSQL &= ", [Description] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .POSGroupID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Overwrites all three data columns of the row whose ID matches. For example, ID 12 ends the
    ''' text with WHERE [ID] = 12.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSImage(
                     typPOSImage As cls_POSImage,
                     typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typPOSImage
                sSQL = " UPDATE [POSImage] "
                sSQL &= " SET "
                sSQL &= "  [POSGroupID] = " & .POSGroupID
                sSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE keyed only on ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSImage(
                     typPOSImage As cls_POSImage,
                     typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [POSImage] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPOSImage.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is spliced between FROM and GROUP BY, so it must be empty or a WHERE clause
    ''' starting with a space. Because only the table aliased PI is queried, unqualified names such
    ''' as [ID] or [Name] in the condition resolve to it. Grouping on every selected column merges
    ''' identical rows.
    ''' </summary>
    Public Shared Function GetSQL_POSImage(
                     typConnection As clsConnectionVars,
                     Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [PI].[ID] "
            sSQL &= ", [PI].[POSGroupID] "
            sSQL &= ", [PI].[Name] "
            sSQL &= ", [PI].[Description] "
            sSQL &= " FROM [POSImage] [PI] "

            sSQL &= sCondition

            sSQL &= " GROUP BY "
            sSQL &= "  [PI].[ID] "
            sSQL &= ", [PI].[POSGroupID] "
            sSQL &= ", [PI].[Name] "
            sSQL &= ", [PI].[Description] "
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and hands it to the string overload. An ID with no matching
    ''' row gives a default cls_POSImage.
    ''' </summary>
    Public Shared Function GetPOSImage(lPOSImageID As Long, typConnection As clsConnectionVars) As cls_POSImage
        Dim typReturn As New cls_POSImage
        Try
            typReturn = GetPOSImage(" WHERE [ID] = " & lPOSImageID, typConnection)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Populate_POSImage is called with its default iRow of 0, so a clause matching several rows
    ''' returns only the first row the database gives back.
    ''' </summary>
    Public Shared Function GetPOSImage(sSearchClause As String, typConnection As clsConnectionVars) As cls_POSImage
        Dim typReturn As New cls_POSImage
        Try
            Dim sSQL As String = clsPOSImage.GetSQL_POSImage(typConnection, sSearchClause)
            typReturn = clsPOSImage.Populate_POSImage(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Same query path as GetPOSImage, but every matching row becomes a list item. No matches gives
    ''' an empty list.
    ''' </summary>
    Public Shared Function GetPOSImages(sSearchClause As String, typConnection As clsConnectionVars) As List(Of cls_POSImage)
        Dim typReturn As New List(Of cls_POSImage)
        Try
            Dim sSQL As String = clsPOSImage.GetSQL_POSImage(typConnection, sSearchClause)
            typReturn = clsPOSImage.Populate_POSImages(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Returns True when some row other than lExceptID has the given Name. For example, when
    ''' renaming image 7 to "Logo", passing 7 keeps the row itself from counting. With the default
    ''' of 0, every row is compared. A database error also returns False, the same as no match.
    ''' </summary>
    Public Shared Function IsExist_POSImage(
                                sCode As String,
                                typConnection As clsConnectionVars,
                                Optional lExceptID As Long = 0) As Boolean
        Dim bolReturn As Boolean = False
        Try
            Dim sSQL As String = clsPOSImage.GetSQL_POSImage(typConnection, " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Reached only after the Catch, because each Select branch returns directly. The result is
        ' therefore False.
        Return bolReturn
    End Function

End Class
