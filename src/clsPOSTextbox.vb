' Loads, saves and builds SQL for POSTextbox rows. Reads flow from GetPOSTextbox or
' GetPOSTextboxes to GetSQL_POSTextbox, which wraps the caller's WHERE text in a SELECT. The
' result goes to dbcConnector.GetDataSet, and the Populate_* methods map the rows onto
' cls_POSTextbox objects. Writes open a transaction on the shared typConnection.dbcConnector, run
' SQL from the GetSQL_* builders, handle the control's attributes, data bindings and click
' functions under the same ID and ReferenceTypeID, then commit or roll back. Each method catches
' exceptions, reports them through typConnection.chlHandler and returns a default instead of
' rethrowing.
Imports DBConnector

Public Class clsPOSTextbox


#Region "Population Functions"

    ''' <summary>
    ''' Maps row iRow of the first table onto a new cls_POSTextbox. It defaults to the first row,
    ''' and any other rows are ignored. On an empty or failed dataset the untouched new instance is
    ''' returned, so callers get an object rather than Nothing.
    ''' </summary>
    Public Shared Function Populate_POSTextbox(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_POSTextbox

        Dim typPOSTextbox As New cls_POSTextbox

        Try

            ' DatasetIsEmpty gives a three-way result: Error (reported here), True (no rows) or
            ' False (rows present). Only the False case reads any data.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    'Some error occured
                    typConnection.chlHandler.Err_Handler( _
                     System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException, _
                     MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'The result set was Empty - return the empty iitem template
                Case TrueFalseErrorType.False

                    ' An iRow past the last row throws inside the Try. The error is reported and
                    ' the partly filled object is still returned.
                    With dtsDataset.Tables(0).Rows(iRow)

                        typPOSTextbox.ID = .Item("ID")
                        typPOSTextbox.POSGroupID = .Item("POSGroupID")
                        typPOSTextbox.Name = .Item("Name").ToString
                        typPOSTextbox.Description = .Item("Description").ToString

                        ' ReferenceTypeID is not a column of POSTextbox. It comes from the
                        ' POS_ATTRIBUTE_REFERENCE parameter entry for POS_Textbox, and with ID it
                        ' keys the textbox's data bindings and click functions in the save and
                        ' delete methods.
                        Dim lrefTypeID As Long = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ManageParameters.ReturnTypes.NumField1, ePOSAttributeReference.POS_Textbox, False).ID
                        typPOSTextbox.ReferenceTypeID = lrefTypeID

                    End With
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
              System.Reflection.MethodInfo.GetCurrentMethod.Name, _
              ex, MsgBoxStyle.Critical)
        End Try


        Return typPOSTextbox

    End Function


    ''' <summary>
    ''' Same mapping as Populate_POSTextbox, but for every row of the first table. An empty or
    ''' failed dataset yields an empty list, not Nothing.
    ''' </summary>
    Public Shared Function Populate_POSTextboxes( _
      ByVal dtsDataset As DataSet, _
      ByVal typConnection As clsConnectionVars _
      ) As List(Of cls_POSTextbox)

        Dim lstPOSTextboxes As New List(Of cls_POSTextbox)

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    'Some error occured
                    typConnection.chlHandler.Err_Handler( _
                     System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException, _
                     MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'The result set was Empty - return the empty iitem template
                Case TrueFalseErrorType.False

                    For Each drwRow As DataRow In dtsDataset.Tables(0).Rows

                        Dim typPOSTextbox As Object
                        ' The item is held as Object, so the property assignments below are
                        ' late-bound and resolved at run time. That is why ReferenceTypeId matches
                        ' ReferenceTypeID despite the different casing.
                        typPOSTextbox = New cls_POSTextbox(typConnection) With {.ID = drwRow.Item("ID")}

                        typPOSTextbox.ID = drwRow.Item("ID")
                        typPOSTextbox.POSGroupID = drwRow.Item("POSGroupID")
                        typPOSTextbox.Name = drwRow.Item("Name").ToString
                        typPOSTextbox.Description = drwRow.Item("Description").ToString

                        ' The lookup arguments do not depend on the row, so each item gets the
                        ' same reference type.
                        Dim lrefTypeID As Long = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ManageParameters.ReturnTypes.NumField1, ePOSAttributeReference.POS_Textbox, False).ID
                        typPOSTextbox.ReferenceTypeId = lrefTypeID

                        lstPOSTextboxes.Add(typPOSTextbox)

                    Next

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
              System.Reflection.MethodInfo.GetCurrentMethod.Name, _
              ex, MsgBoxStyle.Critical)
        End Try


        Return lstPOSTextboxes

    End Function

#End Region

#Region "Database Functions : Save, Delete"

    ''' <summary>
    ''' Rewrites the textbox row and re-saves its data bindings and click functions inside one
    ''' transaction. It returns True only if both the UPDATE and the commit succeed.
    ''' </summary>
    Public Shared Function UpdatePOSTextbox( _
           ByVal typPOSTextbox As cls_POSTextbox, _
           ByVal typConnection As clsConnectionVars _
           ) As Boolean

        Dim blnRtnValue As Boolean = False

        Try

            typConnection.dbcConnector.BeginTransaction()

            Dim strSQL As String

            strSQL = GetSQL_Update_POSTextbox(typPOSTextbox, typConnection)
            blnRtnValue = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' These child saves run even when the UPDATE failed, and their results are not
            ' checked. Only blnRtnValue decides between commit and rollback.
            Call DBStructure.clsPOSDataBinding.SavePOSDataBindings(typPOSTextbox.ID, typPOSTextbox.ReferenceTypeID, typConnection, typPOSTextbox.DataBindingList)
            Call DBStructure.clsPOSClickFunction.SavePOSClickFunctions(typPOSTextbox.ID, typPOSTextbox.ReferenceTypeID, typConnection, typPOSTextbox.ClickFunctionList)

            ' A False from CommitTransaction drops into the rollback-and-report branch below.
            If blnRtnValue Then
                blnRtnValue = typConnection.dbcConnector.CommitTransaction
            End If

            If Not blnRtnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                typConnection.dbcConnector.GetErrorException, _
                MsgBoxStyle.Critical)
            End If

        Catch ex As Exception

            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)

        End Try

        Return blnRtnValue

    End Function

    ''' <summary>
    ''' Inserts a new textbox, writes the generated ID back into typPOSTextbox, then inserts its
    ''' attributes, data bindings and click functions with that ID, all before committing. The
    ''' caller's object keeps the new ID even if the transaction is later rolled back.
    ''' </summary>
    Public Shared Function InsertPOSTextbox( _
           ByVal typPOSTextbox As cls_POSTextbox, _
           ByVal typConnection As clsConnectionVars _
            ) As Boolean

        Dim blnRtnValue As Boolean = False

        Try

            typConnection.dbcConnector.BeginTransaction()

            Dim strSQL As String = GetSQL_Insert_POSTextbox(typPOSTextbox, typConnection)
            blnRtnValue = typConnection.dbcConnector.ExecTransaction(strSQL)

            ' Identity is read straight after the INSERT and before any child insert runs, so the
            ' children are keyed to the new textbox row.
            typPOSTextbox.ID = typConnection.dbcConnector.Identity

            ' The caller's ReferenceTypeID is overwritten with the same parameter lookup that
            ' Populate_POSTextbox uses.
            typPOSTextbox.ReferenceTypeID = clsParamVar.GetClass(typConnection, "POS_ATTRIBUTE_REFERENCE", ManageParameters.ReturnTypes.NumField1, ePOSAttributeReference.POS_Textbox, False).ID

            'Save POS Attributes
            For Each tmp In typPOSTextbox.AttributeList
                ' Each child is re-pointed at this textbox before it is inserted. This links the
                ' children that were attached to the object before it had an ID.
                tmp.ReferenceID = typPOSTextbox.ID
                tmp.ReferenceTypeID = typPOSTextbox.ReferenceTypeID
                clsPOSAttribute.InsertPOSAttribute(tmp, typConnection)
            Next

            'Save POS DataBindings
            For Each tmp In typPOSTextbox.DataBindingList
                tmp.ReferenceID = typPOSTextbox.ID
                tmp.ReferenceTypeID = typPOSTextbox.ReferenceTypeID
                DBStructure.clsPOSDataBinding.InsertPOSDataBinding(tmp, typConnection)
            Next

            'Save POS Click Functions
            For Each tmp In typPOSTextbox.ClickFunctionList
                tmp.ReferenceID = typPOSTextbox.ID
                tmp.ReferenceTypeID = typPOSTextbox.ReferenceTypeID
                DBStructure.clsPOSClickFunction.InsertPOSClickFunction(tmp, typConnection)
            Next

            If blnRtnValue Then
                blnRtnValue = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not blnRtnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler( _
               System.Reflection.MethodInfo.GetCurrentMethod.Name, _
              typConnection.dbcConnector.GetErrorException, _
               MsgBoxStyle.Critical)
                ' The connector's stored error is cleared once reported, so a later operation does
                ' not report it again.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return blnRtnValue

    End Function

    ''' <summary>
    ''' Does not remove the row. It sets POSGroupID to 0, writes that through the normal UPDATE,
    ''' then removes the control's data-binding and click-function links. The caller's object keeps
    ''' POSGroupID = 0 even if the transaction rolls back.
    ''' </summary>
    Public Shared Function DeletePOSTextbox( _
       ByVal typPOSTextbox As cls_POSTextbox, _
       ByVal typConnection As clsConnectionVars _
       ) As Boolean

        Dim blnRtnValue As Boolean = False

        Try

            typConnection.dbcConnector.BeginTransaction()

            typPOSTextbox.POSGroupID = 0
            Dim strSQL As String
            strSQL = GetSQL_Update_POSTextbox(typPOSTextbox, typConnection)
            blnRtnValue = typConnection.dbcConnector.ExecTransaction(strSQL)

            Call DBStructure.clsPOSDataBinding.RemovePOSDataBindingLinksForControl(typPOSTextbox.ID, typPOSTextbox.ReferenceTypeID, typConnection)
            Call DBStructure.clsPOSClickFunction.RemovePOSClickFunctionsLinksForControl(typPOSTextbox.ID, typPOSTextbox.ReferenceTypeID, typConnection)

            If blnRtnValue Then
                blnRtnValue = typConnection.dbcConnector.CommitTransaction
            End If

            If Not blnRtnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler( _
                 System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                 typConnection.dbcConnector.GetErrorException, _
                 MsgBoxStyle.Critical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler( _
            System.Reflection.MethodInfo.GetCurrentMethod.Name, _
            ex, MsgBoxStyle.Critical)
        End Try

        Return blnRtnValue
    End Function

#End Region

#Region "Query Functions"

    ''' <summary>
    ''' Builds the INSERT for a new row. ID is left out because the database assigns it, and
    ''' InsertPOSTextbox reads it back through Identity.
    ''' </summary>
    Public Shared Function GetSQL_Insert_POSTextbox( _
        ByVal typPOSTextbox As cls_POSTextbox, _
        ByVal typConnection As clsConnectionVars _
        ) As String

        Dim strSQL As String = ""

        Try


            With typPOSTextbox

                strSQL = " INSERT INTO [POSTextbox] "
                strSQL &= " ( "
                strSQL &= "  [POSGroupID] "
                strSQL &= ", [Name] "
                strSQL &= ", [Description] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' The numeric POSGroupID is concatenated as-is, while text values go through
                ' Str2SQL. For POSGroupID 3 this gives " VALUES (  3, " followed by Str2SQL's
                ' rendering of Name and Description.
                strSQL &= "  " & .POSGroupID
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= " ) "

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Rewrites POSGroupID, Name and Description of the row matching .ID. With ID 42 the statement
    ''' ends " WHERE  [ID]  = 42". An ID matching no row updates nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_POSTextbox( _
        ByVal typPOSTextbox As cls_POSTextbox, _
        ByVal typConnection As clsConnectionVars _
        ) As String

        Dim strSQL As String = ""

        Try

            With typPOSTextbox

                strSQL = " UPDATE [POSTextbox] "
                strSQL &= " SET "
                strSQL &= "  [POSGroupID] = " & .POSGroupID
                strSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                strSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds " DELETE [POSTextbox]  WHERE  [ID] = n" for the object's ID. It is built only and not
    ''' executed here.
    ''' </summary>
    Public Shared Function GetSQL_Delete_POSTextbox( _
        ByVal typPOSTextbox As cls_POSTextbox, _
        ByVal typConnection As clsConnectionVars _
        ) As String

        Dim strSQL As String = ""

        Try

            strSQL = " DELETE [POSTextbox] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typPOSTextbox.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' sCondition is inserted verbatim between FROM and GROUP BY. It must therefore be empty or a
    ''' clause starting with a space, such as " WHERE [ID] = 5". The table is aliased [PT], so
    ''' unqualified column names still resolve.
    ''' </summary>
    Public Shared Function GetSQL_POSTextbox( _
      ByVal typConnection As clsConnectionVars, _
      Optional ByVal sCondition As String = "" _
      ) As String

        Dim strSQL As String = ""

        'SELECT Clause
        Try
            strSQL = " SELECT "
            strSQL &= "  [PT].[ID] "
            strSQL &= ", [PT].[POSGroupID] "
            strSQL &= ", [PT].[Name] "
            strSQL &= ", [PT].[Description] "

            'FROM Clause
            strSQL &= " FROM [POSTextbox] [PT] "

            'WHERE Clause
            strSQL &= sCondition

            'GROUP BY Clause
            strSQL &= " GROUP BY "
            ' Grouping by every selected column collapses duplicate rows, so each distinct textbox
            ' appears once.
            strSQL &= "  [PT].[ID] "
            strSQL &= ", [PT].[POSGroupID] "
            strSQL &= ", [PT].[Name] "
            strSQL &= ", [PT].[Description] "

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
                System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                ex, MsgBoxStyle.Critical)

            strSQL = ""

        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Wraps an ID in a WHERE clause and defers to the string overload. For example, 42 becomes "
    ''' WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetPOSTextbox( _
      ByVal lPOSTextboxID As Long, _
      ByVal typConnection As clsConnectionVars _
      ) As cls_POSTextbox

        Dim strConditon As String
        Dim typPOSTextbox As New cls_POSTextbox

        Try

            strConditon = " WHERE [ID] = " & lPOSTextboxID
            typPOSTextbox = clsPOSTextbox.GetPOSTextbox(strConditon, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
             System.Reflection.MethodInfo.GetCurrentMethod.Name, _
             ex, MsgBoxStyle.Critical)

        End Try

        Return typPOSTextbox

    End Function

    ''' <summary>
    ''' Returns the first matching row only. When nothing matches it returns a blank cls_POSTextbox
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function GetPOSTextbox( _
      ByVal sSearchClause As String, _
      ByVal typConnection As clsConnectionVars _
      ) As cls_POSTextbox

        Dim typPOSTextbox As New cls_POSTextbox

        Try

            Dim strSQL As String = GetSQL_POSTextbox(typConnection, sSearchClause)

            typPOSTextbox = clsPOSTextbox.Populate_POSTextbox( _
                                typConnection.dbcConnector.GetDataSet(strSQL), _
                                typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
             System.Reflection.MethodInfo.GetCurrentMethod.Name, _
             ex, MsgBoxStyle.Critical)
        End Try

        Return typPOSTextbox

    End Function

    ''' <summary>
    ''' Same query path as the single-item overload, but every matching row is mapped into the list.
    ''' </summary>
    Public Shared Function GetPOSTextboxes( _
      ByVal sSearchClause As String, _
      ByVal typConnection As clsConnectionVars _
      ) As List(Of cls_POSTextbox)

        Dim lstPOSTextboxes As New List(Of cls_POSTextbox)


        Try

            Dim strSQL As String = GetSQL_POSTextbox(typConnection, sSearchClause)

            lstPOSTextboxes = clsPOSTextbox.Populate_POSTextboxes( _
                                typConnection.dbcConnector.GetDataSet(strSQL), _
                                typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
             System.Reflection.MethodInfo.GetCurrentMethod.Name, _
             ex, MsgBoxStyle.Critical)
        End Try

        Return lstPOSTextboxes

    End Function

    ''' <summary>
    ''' Checks whether another textbox already uses the name sCode. For example, with sCode "Qty"
    ''' and lExceptID 7, it looks for rows named "Qty" whose ID is not 7, so an edited record does
    ''' not match itself. With the default of 0 every row is considered.
    ''' </summary>
    Public Shared Function IsExist_POSTextbox( _
      ByVal sCode As String, _
      ByVal typConnection As clsConnectionVars, _
      Optional ByVal lExceptID As Long = 0) As Boolean

        Dim blnRtnValue As Boolean = False

        Try
            Dim strSQL As String = GetSQL_POSTextbox(typConnection, _
                                    " WHERE [Name] = " & _
                                    typConnection.dbcConnector.Str2SQL(sCode) & _
                                    " AND [ID] <> " & lExceptID)

            Dim dtsPOSTextbox As DataSet
            dtsPOSTextbox = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsPOSTextbox)
                Case TrueFalseErrorType.Error
                    'Some error occured
                    typConnection.chlHandler.Err_Handler( _
                     System.Reflection.MethodInfo.GetCurrentMethod.Name, _
                     typConnection.dbcConnector.GetErrorException, _
                     MsgBoxStyle.Critical)
                    ' A query error is reported and treated as "name not found".
                    Return False
                Case TrueFalseErrorType.True
                    'The result set was Empty
                    Return False
                Case TrueFalseErrorType.False
                    Return True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler( _
              System.Reflection.MethodInfo.GetCurrentMethod.Name, _
              ex, MsgBoxStyle.Critical)
        End Try

        ' Reached only after an exception, so the result is then False.
        Return blnRtnValue

    End Function

#End Region

End Class
