' Brings subcontractor invoice lines from an uploaded table into TMS_SubcontractorInvoiceUpload,
' checks them against subcontractors, consignments and manifests, and turns unprocessed uploads
' into manifest consignment costs. A typical run goes ValidateImport, then
' ImportSubcontractorUpload, which sends a table-valued parameter to a stored procedure and
' returns the unprocessed view. Then ProcessSubcontractorInvoices spreads each upload's charge
' over matching TMS_ManifestConsignmentCost rows, each upload in its own transaction. Manifests
' touched in that pass are collected in the Shared _lstManifestsToUpdate list. A final transaction
' then rewrites their SubcontractorCost totals, so that list must be filled before
' UpdateAllManifests runs.
Imports CentralHandlerLibrary
Imports SystemPublicInterface
Imports DBConnector
Imports CommonLibrary
Imports System.Text
Imports System.Data.SqlClient
Imports Newtonsoft.Json



''' <summary>
''' Every member used by the upload flow is Shared; the constructor and ReadFile are the only
''' instance members.
''' </summary>
Public Class clsTMS_SubcontractorInvoiceUpload
    ''' <summary>
    ''' Holds the IDs of manifests whose consignment costs were changed by
    ''' ProcessSubcontractorInvoice, for UpdateAllManifests to total afterwards. It is Shared and
    ''' is cleared at the start of each ProcessSubcontractorInvoices run.
    ''' </summary>
    Private Shared _lstManifestsToUpdate As New List(Of Long)


    Public Sub New()

    End Sub

    ''' <summary>
    ''' The uploaded table is turned into objects and back into a DataTable. Only columns named like
    ''' public fields of cls_TMS_SubcontractorInvoiceUpload survive, and every field becomes a
    ''' column. Values that fail conversion keep the field's default. The result is the set of
    ''' unprocessed uploads, including rows inserted by this call.
    ''' </summary>
    Public Shared Function ImportSubcontractorUpload(dtSubcontractorInvoiceUpload As DataTable, typConnection As clsConnectionVars) As DataView
        Dim lstSubcontractorInvoiceUpload As New List(Of cls_TMS_SubcontractorInvoiceUpload)
        Dim dtTMSSubcontractorInvoiceUpload As DataTable

        ' ToDataTable adds columns in the order GetFields reports the fields, and a structured
        ' SqlClient parameter matches DataTable columns by position, so that order must suit the
        ' stored procedure's table type.
        dtTMSSubcontractorInvoiceUpload = ToDataTable(Of cls_TMS_SubcontractorInvoiceUpload)(ToList(Of cls_TMS_SubcontractorInvoiceUpload)(dtSubcontractorInvoiceUpload))

        InsertSubcontractorInvoices(dtTMSSubcontractorInvoiceUpload, typConnection)


        Return GetTMS_SubcontractorInvoiceUploadProcessing(typConnection)

    End Function

    ''' <summary>
    ''' DataTable columns cannot be typed as Nullable(Of T), so a nullable value type is reduced to
    ''' its underlying type. For example, Nullable(Of Decimal) gives Decimal. Reference types and
    ''' plain value types come back unchanged. An exception leaves the function without a value,
    ''' giving Nothing.
    ''' </summary>
    Public Shared Function GetCoreType(t As Type) As Type
        Try
            If t IsNot Nothing And _
             IsNullable(t) Then
                If Not t.IsValueType Then
                    Return t
                Else
                    Return Nullable.GetUnderlyingType(t)
                End If
            Else
                Return t
            End If
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Fills one new T per DataRow by copying each column into the public field with the same name.
    ''' Columns without a matching field are ignored, and fields without a column keep their
    ''' defaults. Properties are not set, since only GetFields is read.
    ''' </summary>
    Public Shared Function ToList(Of T As New)(ByVal dt As DataTable) As List(Of T)
        Try
            'Define what attributes to be read from the class
            Dim fields() = GetType(T).GetFields

            'Read Attribute Names and Types
            Dim tlist As New List(Of T)
            Dim cNames As DataColumnCollection = dt.Columns

            For Each dr As DataRow In dt.Rows
                'Create the new object of the referred class type
                Dim tObject As T = Activator.CreateInstance(Of T)()

                'Now loop through all the fields the list has to offer and check it exists in the object
                For Each cName As DataColumn In cNames
                    ' The Where already restricts to fields whose name equals the column name, so
                    ' the inner If always holds here.
                    For Each field As Reflection.FieldInfo In fields.Where(Function(f) f.Name = cName.ColumnName)
                        If field.Name = cName.ColumnName Then
                            'Found Match set the value
                            Try
                                Dim coretype As Type = field.FieldType
                                ' Convert.ChangeType throws for DBNull or an unconvertible value,
                                ' and the catch below then leaves just this field at its default
                                ' while the rest of the row is still filled.
                                field.SetValue(tObject, Convert.ChangeType(dr.Item(field.Name), coretype))
                            Catch ex As Exception
                                'only affected field value remain null 
                            End Try
                        End If
                    Next
                Next
                ' Objects are added in row order, so the list index matches the source row index.
                tlist.Add(tObject)
            Next
            ' An exception outside the per-field try skips this Return, and the caller then
            ' receives Nothing.
            Return tlist

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Builds one column per public field of T and one row per item, in list order. Values are read
    ''' in the same field order as the columns, so positions line up.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Try
            ' Create a new DataTable.
            Dim dt As DataTable = New DataTable(GetType(T).Name)
            'Define what attributes to be read from the class
            Dim infoList() As Reflection.FieldInfo = GetType(T).GetFields()

            For Each info As Reflection.FieldInfo In infoList
                ' The nullable unwrap lets a Nullable field get a typed column; its Nothing values
                ' are stored in the row as DBNull.
                Dim tCore As Type = GetCoreType(info.FieldType)
                dt.Columns.Add(info.Name, tCore)

            Next

            For Each item As T In items
                Dim values(infoList.Length - 1) As Object
                'fill the datarow               
                For i As Integer = 0 To infoList.Length - 1
                    values(i) = infoList(i).GetValue(item)
                Next

                dt.Rows.Add(values)
            Next

            Return dt
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Writes results back into dtSCIU_Import, which therefore must already have Error, Duplicate,
    ''' Reversed and ID columns. Each distinct subcontractor code, consignment number and manifest
    ''' number is looked up once before the per-row loop. ErrorCount counts rows with at least one
    ''' problem. DuplicateCount counts only duplicates that block the import. If an exception is
    ''' reported, callers get Nothing.
    ''' </summary>
    Public Shared Function ValidateImport(dtSCIU_Import As DataTable, typConnection As clsConnectionVars, Optional WithReversal As Boolean = False) As ValidateImportResult
        Dim subcontractorCodes As List(Of String)
        Dim consignmentNos As List(Of String)
        Dim dtSubcontractorManifests As DataTable
        Dim validateImportResult As ValidateImportResult
        Dim lstSCIU As List(Of cls_TMS_SubcontractorInvoiceUpload)
        Dim tmsSubcontractors As List(Of cls_TMS_Subcontractor)
        Dim tmsConsignments As List(Of cls_TMS_Consignment)
        Dim tmsManifests As List(Of cls_TMS_Manifest)
        Dim dtSIUS As DataTable
        Try
            validateImportResult = New ValidateImportResult
            lstSCIU = ToList(Of cls_TMS_SubcontractorInvoiceUpload)(dtSCIU_Import)
            ' GroupBy on the key and taking the keys yields distinct values, so every IN list
            ' below carries each code or number once.
            subcontractorCodes = lstSCIU.GroupBy(Function(f) f.SubcontractorCode).Select(Function(s) s.Key).ToList
            consignmentNos = lstSCIU.GroupBy(Function(f) f.ConsignmentNo).Select(Function(s) s.Key).ToList
            tmsSubcontractors = ValidateSubcontractorCodes(subcontractorCodes, typConnection)
            tmsConsignments = ValidateConsignmentNos(consignmentNos, typConnection)
            ' Tables(0) throws inside the Try if the query failed and returned Nothing, which ends
            ' validation through the error handler.
            dtSubcontractorManifests = ValidateSubcontractorManifests(subcontractorCodes, consignmentNos, typConnection).Tables(0)

            dtSIUS = GetTMS_SubcontractorInvoiceUploads(typConnection)
            tmsManifests = ValidateManifestNos(lstSCIU.GroupBy(Function(f) f.ManifestNo).Select(Function(s) s.Key).ToList, typConnection)

            For Each drSCIU_Import As DataRow In dtSCIU_Import.Rows
                ' Error is reset per row so repeated validation of the same table does not pile up
                ' old messages. Each message is appended with a leading space.
                drSCIU_Import.Item("Error") = ""
                Dim addError As Boolean = False

                ' The uploaded SubcontractorCode is the creditor code of the subcontractor, not
                ' the subcontractor's own ID.
                If tmsSubcontractors Is Nothing OrElse tmsSubcontractors.Count = 0 OrElse tmsSubcontractors.Where(Function(f) f.Creditor.Code = drSCIU_Import.Item("SubcontractorCode").ToString).Count = 0 Then
                    drSCIU_Import.Item("Error") &= " " & drSCIU_Import.Item("SubcontractorCode") & " Subcontractor not found."
                    addError = True
                End If
                ' An uploaded ConsignmentNo is accepted if it equals either the consignment number
                ' or the consignment reference.
                If tmsConsignments Is Nothing OrElse tmsConsignments.Where(Function(f) f.Consignment_Number = drSCIU_Import.Item("ConsignmentNo").ToString Or f.Consignment_Reference = drSCIU_Import.Item("ConsignmentNo").ToString).Count = 0 Then
                    drSCIU_Import.Item("Error") &= " " & drSCIU_Import.Item("ConsignmentNo") & " Consignment not found."
                    addError = True
                End If


                ' When the manifest lookup itself failed and returned Nothing, the manifest check
                ' is skipped rather than flagging every row.
                If tmsManifests IsNot Nothing Then
                    If tmsManifests Is Nothing OrElse tmsManifests.Where(Function(f) f.ManifestNumber = drSCIU_Import.Item("ManifestNo").ToString).Count = 0 Then
                        drSCIU_Import.Item("Error") &= " " & drSCIU_Import.Item("ManifestNo") & " Manifest not found."
                        addError = True
                    End If
                End If

                ' The row must pair its subcontractor with its consignment on some manifest of
                ' that subcontractor. The manifest number plays no part in this match.
                Dim matchFound As Boolean = False
                For Each dr As DataRow In dtSubcontractorManifests.Rows
                    If ((drSCIU_Import.Item("SubcontractorCode") = dr.Item("Code") And (drSCIU_Import.Item("ConsignmentNo") = dr.Item("Consignment_Number") Or drSCIU_Import.Item("ConsignmentNo") = dr.Item("Consignment_Reference")))) Then
                        matchFound = True
                    End If
                Next
                If Not matchFound Then
                    drSCIU_Import.Item("Error") &= " No match found for Subcontractor / Consignment No "
                    addError = True
                End If

                ' Duplicate detection compares InvoiceNo, SubcontractorCode and ConsignmentNo with
                ' every stored upload. Three cases follow. With reversal on, a live stored row
                ' (Reversed 0) marks this row for reversal of that stored ID, and the row is not
                ' counted as an error. Without reversal, a previously reversed row lets this one
                ' through as a new insert with ID 0. Without reversal, a live row is an error that
                ' counts as a duplicate. With reversal on and a stored row already reversed,
                ' nothing is changed.
                For Each dr As DataRow In dtSIUS.Rows
                    If drSCIU_Import.Item("InvoiceNo") = dr.Item("InvoiceNo") And drSCIU_Import.Item("SubcontractorCode") = dr.Item("SubcontractorCode") And drSCIU_Import.Item("ConsignmentNo") = dr.Item("ConsignmentNo") Then
                        If WithReversal = True And dr.Item("Reversed") = 0 Then
                            drSCIU_Import.Item("Error") &= " Invoice Exists. Reversing"
                            drSCIU_Import.Item("Duplicate") = 1
                            drSCIU_Import.Item("Reversed") = 1
                            drSCIU_Import.Item("ID") = dr.Item("ID")
                        ElseIf WithReversal = False And dr.Item("Reversed") = 1 Then
                            drSCIU_Import.Item("Error") &= " Previously reversed. Allowed to add."
                            drSCIU_Import.Item("Duplicate") = 1
                            drSCIU_Import.Item("Reversed") = 0
                            drSCIU_Import.Item("ID") = 0

                        ElseIf WithReversal = False And dr.Item("Reversed") = 0 Then
                            drSCIU_Import.Item("Error") &= " Invoice Exists. Select reversal to remove"
                            drSCIU_Import.Item("Duplicate") = True
                            drSCIU_Import.Item("ID") = dr.Item("ID")
                            addError = True
                            validateImportResult.DuplicateCount += 1
                        End If

                    End If
                Next


                ' A row counts once in ErrorCount however many messages it gathered.
                If addError Then validateImportResult.ErrorCount += 1
            Next

            Return validateImportResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns every stored upload row, reversed or not, for the duplicate check in ValidateImport.
    ''' </summary>
    Private Shared Function GetTMS_SubcontractorInvoiceUploads(typConnection As clsConnectionVars) As DataTable
        Dim strSQL As String
        Dim dsDataset As DataSet

        Try
            strSQL = ""
            strSQL = " SELECT * FROM TMS_SubcontractorInvoiceUpload "
            dsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            Return dsDataset.Tables(0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Loads the manifests whose ManifestNumber is in the given list. The IN clause is built by
    ''' CreateSQLINStatementFromList.
    ''' </summary>
    Private Shared Function ValidateManifestNos(ManifestNos As List(Of String), typConnection As clsConnectionVars) As List(Of cls_TMS_Manifest)
        Try
            Dim strSQL As String
            Dim tmsManifests As List(Of cls_TMS_Manifest)
            Dim dsDataset As DataSet

            strSQL = ""

            ' The condition text is handed to the manifest SQL builder as-is, so it must start
            ' with WHERE.
            strSQL = clsTMS_Manifest.GetSQL_TMS_Manifest("WHERE ManifestNumber IN " & clsCommonFunctions.CreateSQLINStatementFromList(ManifestNos, typConnection), typConnection)

            dsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            tmsManifests = clsTMS_Manifest.Populate_TMS_Manifests(dsDataset, typConnection)

            Return tmsManifests
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Matches a number in either consignment column, so an upload can quote either the consignment
    ''' number or its reference.
    ''' </summary>
    Private Shared Function ValidateConsignmentNos(ConsignmentNos As List(Of String), typConnection As clsConnectionVars) As List(Of cls_TMS_Consignment)
        Try
            Dim strSQL As String
            Dim tmsConsignments As List(Of cls_TMS_Consignment)
            Dim dsDataset As DataSet

            strSQL = ""

            ' The same IN list is used twice, once for Consignment_Number and once for
            ' Consignment_Reference.
            Dim SQLStatement As String = clsCommonFunctions.CreateSQLINStatementFromList(ConsignmentNos, typConnection)
            strSQL = clsConsignment.GetSQL_TMS_Consignment("WHERE Consignment_Number IN " & SQLStatement & " OR Consignment_Reference IN " & SQLStatement, typConnection)

            dsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            tmsConsignments = clsConsignment.Populate_TMS_Consignments(dsDataset, typConnection)

            Return tmsConsignments
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Subcontractors are found through their creditor's code. The JOIN text is appended to the
    ''' subcontractor SELECT before its WHERE.
    ''' </summary>
    Private Shared Function ValidateSubcontractorCodes(SubcontractorCodes As List(Of String), typConnection As clsConnectionVars) As List(Of cls_TMS_Subcontractor)
        Try
            Dim strSQL As String
            Dim tmsSubcontractors As List(Of cls_TMS_Subcontractor)
            Dim dsDataset As DataSet

            strSQL = ""


            strSQL = clsSubcontractor.GetSQL_TMS_Subcontractor(" JOIN (SELECT ID AS C_ID, CODE FROM Creditor) AS C ON C.C_ID = TMS_Subcontractor.CreditorID WHERE C.CODE IN " & clsCommonFunctions.CreateSQLINStatementFromList(SubcontractorCodes, typConnection), typConnection)

            dsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            tmsSubcontractors = clsSubcontractor.Populate_TMS_Subcontractors(dsDataset, typConnection)

            Return tmsSubcontractors
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct consignment, manifest and creditor-code combinations where a manifest
    ''' of one of the given subcontractors carries one of the given consignments. The two lists
    ''' filter independently, so pairs not present in the upload can appear. ValidateImport then
    ''' checks each upload row's own pair against these rows.
    ''' </summary>
    Private Shared Function ValidateSubcontractorManifests(SubcontractorCodes As List(Of String), ConsignmentNos As List(Of String), typConnection As clsConnectionVars) As DataSet
        Try
            Dim strSQL As String
            Dim dsDataset As DataSet
            Dim SQLCreditorCodes As String
            Dim SQLCConsignmentNos As String

            strSQL = ""

            SQLCreditorCodes = clsCommonFunctions.CreateSQLINStatementFromList(SubcontractorCodes, typConnection)
            SQLCConsignmentNos = clsCommonFunctions.CreateSQLINStatementFromList(ConsignmentNos, typConnection)

            strSQL = " Select  DISTINCT C.Consignment_Number, C.Consignment_Reference, M.ManifestNumber,CR.Code from TMS_Manifest M "
            strSQL &= " Join TMS_ManifestLine ML ON M.ID = ML.ManifestID "
            strSQL &= " Join TMS_Consignment C ON ML.ConsignmentID = C.ID "
            strSQL &= " Join TMS_Subcontractor S ON M.SubcontractorID = S.ID "
            strSQL &= " Join Creditor CR on CR.ID = S.CreditorID "
            strSQL &= " WHERE CR.Code in " & SQLCreditorCodes

            ' The parentheses keep the OR between number and reference from escaping the
            ' creditor-code filter.
            strSQL &= " And (C.Consignment_Number IN " & SQLCConsignmentNos & " OR C.Consignment_Reference IN " & SQLCConsignmentNos & ")"

            dsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            Return dsDataset
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' True for any reference type and for Nullable(Of T). For example, String and Nullable(Of
    ''' Integer) give True, and Integer gives False.
    ''' </summary>
    Private Shared Function IsNullable(ByVal t As Type) As Boolean
        Try
            Return (Not t.IsValueType) OrElse ((t.IsGenericType) AndAlso (t.GetGenericTypeDefinition.Equals(GetType(Nullable(Of )))))

        Catch
        End Try
        Return False
    End Function

    Public Function ReadFile(Of T)(filepath As String) As DataTable
        Dim dt As DataTable


        Return dt
    End Function

    ''' <summary>
    ''' Copies row iRow of the first table into a new object. If the dataset is empty, the returned
    ''' object keeps its defaults (ID 0). If the dataset signals an error, the error is reported and
    ''' the default object is returned. A DBNull UploadDateTime leaves that field unset.
    ''' </summary>
    Public Shared Function Populate_TMS_SubcontractorInvoiceUpload(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_TMS_SubcontractorInvoiceUpload
        Dim typTMS_SubcontractorInvoiceUpload As New cls_TMS_SubcontractorInvoiceUpload
        Try
            Dim tfeResult As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tfeResult <> TrueFalseErrorType.[Error] Then
                If tfeResult = TrueFalseErrorType.[False] Then
                    With dtsDataset.Tables(0).Rows(iRow)
                        typTMS_SubcontractorInvoiceUpload.ID = CLng(.Item("ID"))
                        typTMS_SubcontractorInvoiceUpload.SubcontractorCode = .Item("SubcontractorCode").ToString
                        typTMS_SubcontractorInvoiceUpload.ConsignmentNo = .Item("ConsignmentNo").ToString
                        typTMS_SubcontractorInvoiceUpload.InvoiceNo = .Item("InvoiceNo").ToString
                        typTMS_SubcontractorInvoiceUpload.Charges = CDec(.Item("Charges"))
                        If Not IsDBNull(.Item("UploadDateTime")) Then
                            typTMS_SubcontractorInvoiceUpload.UploadDateTime = CDate(.Item("UploadDateTime"))
                        End If
                        typTMS_SubcontractorInvoiceUpload.ManifestNo = .Item("ManifestNo").ToString
                        typTMS_SubcontractorInvoiceUpload.Processed = CInt(.Item("Processed"))
                        typTMS_SubcontractorInvoiceUpload.Reversed = CInt(.Item("Reversed"))
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_SubcontractorInvoiceUpload
    End Function

    ''' <summary>
    ''' When IsInTransaction is True, the caller owns the transaction. This method then only runs
    ''' the UPDATE and returns its result, leaving commit or rollback to the caller. When it is
    ''' False, it opens, commits or rolls back its own transaction.
    ''' </summary>
    Public Shared Function UpdateTMS_SubcontractorInvoiceUpload(typTMS_SubcontractorInvoiceUpload As cls_TMS_SubcontractorInvoiceUpload, typConnection As clsConnectionVars, Optional IsInTransaction As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            If Not IsInTransaction Then
                typConnection.dbcConnector.BeginTransaction()
            End If
            strSQL = GetSQL_Update_TMS_SubcontractorInvoiceUpload(typTMS_SubcontractorInvoiceUpload, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If Not IsInTransaction Then
                If bResult Then
                    bResult = typConnection.dbcConnector.CommitTransaction()
                End If
            End If
            ' Rollback and reporting only happen for a self-owned transaction, so a failure inside
            ' a caller's transaction is signalled only by the False result.
            If Not bResult And Not IsInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            If Not IsInTransaction Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Always runs the INSERT in its own transaction, so it must not be called while another
    ''' transaction on the same connector is open.
    ''' </summary>
    Public Shared Function InsertTMS_SubcontractorInvoiceUpload(typTMS_SubcontractorInvoiceUpload As cls_TMS_SubcontractorInvoiceUpload, typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_TMS_SubcontractorInvoiceUpload(typTMS_SubcontractorInvoiceUpload, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' The connector's stored error is cleared after being reported so a later call
                ' does not report it again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    Public Shared Function InsertSubcontractorInvoices(dtSubcontractorInvoices As DataTable, typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = CStr(InsertSubcontractorInvoices(typConnection))
            Using cnConnection As SqlConnection = typConnection.dbcConnector.GetSqlConnection()
                Using cmdCommand As New SqlCommand
                    cmdCommand.Parameters.Add("@SCUI", SqlDbType.Structured).Value = dtSubcontractorInvoices
                    cmdCommand.Connection = cnConnection
                    cmdCommand.CommandText = strSQL
                    cmdCommand.CommandType = CommandType.StoredProcedure
                    cnConnection.Open()
                    cmdCommand.ExecuteNonQuery()
                    cnConnection.Close()
                End Using
            End Using
            bResult = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Writes every item in one transaction and stops at the first failed statement, rolling back
    ''' the whole batch.
    ''' </summary>
    Public Shared Function InsertSubcontractorInvoices(lstSubcontractorInvoices As List(Of cls_TMS_SubcontractorInvoiceUpload), typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim strSQL As String
        Try
            typConnection.dbcConnector.BeginTransaction()
            For Each typSubcontractorInvoice As cls_TMS_SubcontractorInvoiceUpload In lstSubcontractorInvoices
                ' Rows marked for reversal by ValidateImport (ID of the stored upload and Reversed
                ' 1) overwrite that stored row with negated charges. For example, an incoming
                ' charge of 150 is written to the stored ID as -150 with Reversed 1. Every other
                ' row is inserted as a new upload with Reversed 0.
                If typSubcontractorInvoice.ID > 0 And typSubcontractorInvoice.Reversed = 1 Then
                    typSubcontractorInvoice.Charges = typSubcontractorInvoice.Charges * -1
                    typSubcontractorInvoice.Reversed = 1
                    strSQL = GetSQL_Update_TMS_SubcontractorInvoiceUpload(typSubcontractorInvoice, typConnection)
                Else
                    typSubcontractorInvoice.Reversed = 0
                    strSQL = GetSQL_Insert_TMS_SubcontractorInvoiceUpload(typSubcontractorInvoice, typConnection)
                End If
                bResult = typConnection.dbcConnector.ExecTransaction(strSQL)
                If Not bResult Then Exit For
            Next
            If bResult Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' The ID column is not written; only the listed columns get values. Strings and dates go
    ''' through the connector's Str2SQL and Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_SubcontractorInvoiceUpload(typTMS_SubcontractorInvoiceUpload As cls_TMS_SubcontractorInvoiceUpload, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_SubcontractorInvoiceUpload
                strSQL = " INSERT INTO [TMS_SubcontractorInvoiceUpload] "
                strSQL &= " ( "
                strSQL &= "  [SubcontractorCode] "
                strSQL &= ", [InvoiceNo] "
                strSQL &= ", [ConsignmentNo] "
                strSQL &= ", [Charges] "
                strSQL &= ", [UploadDateTime] "
                strSQL &= ", [ManifestNo] "
                strSQL &= ", [Processed] "
                strSQL &= ", [Reversed] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.SubcontractorCode)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ConsignmentNo)
                ' Invariant culture keeps the decimal point a dot whatever the machine's locale,
                ' so 1234.5 is written as 1234.5 and not 1234,5.
                strSQL &= ", " & .Charges.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UploadDateTime)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ManifestNo)
                strSQL &= ", " & .Processed
                strSQL &= ", " & .Reversed
                strSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' An empty string signals a build failure to the caller.
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Rewrites every stored column of the row with the given ID from the object, so fields left
    ''' unset on the object overwrite the stored values.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_SubcontractorInvoiceUpload(typTMS_SubcontractorInvoiceUpload As cls_TMS_SubcontractorInvoiceUpload, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_SubcontractorInvoiceUpload
                strSQL = " UPDATE [TMS_SubcontractorInvoiceUpload] "
                strSQL &= " SET "
                strSQL &= "  [SubcontractorCode] = " & typConnection.dbcConnector.Str2SQL(.SubcontractorCode)
                strSQL &= ", [InvoiceNo] = " & typConnection.dbcConnector.Str2SQL(.InvoiceNo)
                strSQL &= ", [ConsignmentNo] = " & typConnection.dbcConnector.Str2SQL(.ConsignmentNo)
                strSQL &= ", [Charges] = " & .Charges.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [UploadDateTime] = " & typConnection.dbcConnector.Date2SQL(.UploadDateTime)
                strSQL &= ", [ManifestNo] = " & typConnection.dbcConnector.Str2SQL(.ManifestNo)
                strSQL &= ", [Processed] = " & .Processed
                strSQL &= ", [Reversed] = " & .Reversed
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= CStr(.ID)
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' sCondition is appended as raw SQL after the FROM clause, so it must carry its own WHERE.
    ''' </summary>
    Public Shared Function GetSQL_TMS_SubcontractorInvoiceUpload(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [SubcontractorCode] "
            strSQL &= ", [InvoiceNo] "
            strSQL &= ", [ConsignmentNo] "
            strSQL &= ", [Charges] "
            strSQL &= ", [UploadDateTime] "
            strSQL &= ", [ManifestNo] "
            strSQL &= ", [Processed] "
            strSQL &= ", [Reversed] "
            strSQL &= " FROM [TMS_SubcontractorInvoiceUpload] "
            strSQL &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            strSQL = ""
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Selects each unprocessed upload with the IDs it needs for costing. The upload's consignment
    ''' number is resolved against number or reference, taking the highest consignment ID when
    ''' several share the value. Its subcontractor code is resolved through Creditor to
    ''' TMS_Subcontractor. Uploads whose consignment or subcontractor cannot be resolved drop out of
    ''' the inner joins and stay unprocessed.
    ''' </summary>
    Public Shared Function GetSQL_SubcontractorInvoiceUploadProcessing(typConnection As clsConnectionVars) As String
        Dim strSQL As String
        Dim sbSQL As New StringBuilder
        Try
            sbSQL.AppendLine("Select SCIU.ID,  C.ID As ConsignmentID                                                                                    ")
            sbSQL.AppendLine(",CR.ID as CreditorID")
            sbSQL.AppendLine(",S.ID as SubcontractorID")
            sbSQL.AppendLine(",ISNULL(M.ID,0) AS ManifestID")
            sbSQL.AppendLine(",SCIU.Charges ")
            sbSQL.AppendLine(",SCIU.Reversed ")
            sbSQL.AppendLine("From TMS_SubcontractorInvoiceUpload SCIU                                                                                                   ")
            sbSQL.AppendLine(" JOIN (select max(ID) AS ID, Consignment_Number ")
            sbSQL.AppendLine(" FROM (")
            sbSQL.AppendLine(" select ID, Consignment_Number from TMS_Consignment")
            sbSQL.AppendLine(" union all")
            sbSQL.AppendLine(" select ID, Consignment_Reference as Consignment_Number from TMS_Consignment")
            ' The UNION ALL stacks numbers and references in one column, so grouping by it gives
            ' one consignment ID per distinct number or reference.
            sbSQL.AppendLine(" ) as a group by Consignment_Number ) AS C on SCIU.ConsignmentNo =  C.Consignment_Number ")
            sbSQL.AppendLine("Join Creditor CR On  CR.Code = SCIU.SubcontractorCode                                                                                     ")
            sbSQL.AppendLine("Join TMS_Subcontractor S On S.CreditorID = CR.ID                                                                                           ")
            ' The LEFT JOIN keeps uploads whose manifest number is not a manifest of this
            ' subcontractor; ManifestID is then 0 and costing covers all of the subcontractor's
            ' manifests for the consignment.
            sbSQL.AppendLine("left Join TMS_Manifest M On M.SubcontractorID = S.ID And M.ManifestNumber = sciu.ManifestNo                                                       ")
            sbSQL.AppendLine("Where Processed = 0                                                                                                                        ")
            strSQL = sbSQL.ToString
        Catch ex As Exception
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Supplies the stored procedure name used as CommandText by the DataTable overload, which
    ''' converts it with CStr.
    ''' </summary>
    Public Shared Function InsertSubcontractorInvoices(typConnection As clsConnectionVars) As Object
        Dim strSQL As String = ""
        Try
            strSQL = "InsertSubcontractorInvoices "
        Catch ex As Exception
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Loads one upload by primary key. If no row exists, the result is a default object with ID 0.
    ''' </summary>
    Public Shared Function GetTMS_SubcontractorInvoiceUpload(lTMS_SubcontractorInvoiceUploadID As Long, typConnection As clsConnectionVars) As cls_TMS_SubcontractorInvoiceUpload
        Dim typTMS_SubcontractorInvoiceUpload As New cls_TMS_SubcontractorInvoiceUpload
        Try
            typTMS_SubcontractorInvoiceUpload = GetTMS_SubcontractorInvoiceUpload(" WHERE [ID] = " & lTMS_SubcontractorInvoiceUploadID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_SubcontractorInvoiceUpload
    End Function

    ''' <summary>
    ''' Uses only the first returned row, so a clause matching several uploads yields the first one
    ''' the database returns.
    ''' </summary>
    Public Shared Function GetTMS_SubcontractorInvoiceUpload(sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_SubcontractorInvoiceUpload
        Dim typTMS_SubcontractorInvoiceUpload As New cls_TMS_SubcontractorInvoiceUpload
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_TMS_SubcontractorInvoiceUpload(typConnection, sSearchClause)
            typTMS_SubcontractorInvoiceUpload = Populate_TMS_SubcontractorInvoiceUpload(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typTMS_SubcontractorInvoiceUpload
    End Function

    ''' <summary>
    ''' The view is over the first table of the processing query. It is Nothing if the query failed
    ''' and the error was reported.
    ''' </summary>
    Public Shared Function GetTMS_SubcontractorInvoiceUploadProcessing(typConnection As clsConnectionVars) As DataView
        Dim typTMS_SubcontractorInvoiceUpload As New cls_TMS_SubcontractorInvoiceUpload
        Dim dvProcessing As DataView
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_SubcontractorInvoiceUploadProcessing(typConnection)
            dvProcessing = typConnection.dbcConnector.GetDataSet(strSQL).Tables(0).DefaultView
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return dvProcessing
    End Function

    ''' <summary>
    ''' Returns True when another upload with this subcontractor code exists, ignoring the row whose
    ''' ID is lExceptID. A lookup error is reported and yields False.
    ''' </summary>
    Public Shared Function IsExist_TMS_SubcontractorInvoiceUpload(sCode As String, typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Boolean
        Dim bResult As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_TMS_SubcontractorInvoiceUpload(typConnection, " WHERE [SubcontractorCode] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataset)
                Case TrueFalseErrorType.[Error]
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.[False]
                    Return True
                Case TrueFalseErrorType.[True]
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Each upload is costed and committed in its own transaction by ProcessSubcontractorInvoice,
    ''' and a failed row is rolled back without stopping the loop. Only then are the collected
    ''' manifests totalled in one final transaction. The result is False when no rows are waiting,
    ''' or when no manifest was touched, because UpdateAllManifests returns False for an empty list.
    ''' </summary>
    Public Shared Function ProcessSubcontractorInvoices(typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Dim dvProcessing As DataView
        Try
            ' The list is Shared, so it is emptied first to keep manifests from an earlier run out
            ' of this run's totals.
            _lstManifestsToUpdate.Clear()
            dvProcessing = GetTMS_SubcontractorInvoiceUploadProcessing(typConnection)
            If dvProcessing.Count > 0 Then
                ' The underlying table's rows are iterated, which are the same rows as the
                ' unfiltered DefaultView.
                For Each drSCUI As DataRow In dvProcessing.Table.Rows
                    ProcessSubcontractorInvoice(drSCUI, typConnection)
                Next
                bResult = typConnection.dbcConnector.BeginTransaction()
                If bResult Then
                    bResult = UpdateAllManifests(_lstManifestsToUpdate, typConnection)
                End If
                If Not bResult Then
                    typConnection.dbcConnector.RollbackTransaction()
                Else
                    bResult = typConnection.dbcConnector.CommitTransaction()
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' Sets each listed manifest's SubcontractorCost to the sum of all its consignment cost rows
    ''' and flags OverrideSubcost. A manifest with no cost rows is left unchanged by the inner join.
    ''' It runs inside the caller's transaction.
    ''' </summary>
    Private Shared Function UpdateAllManifests(lstManifestsToUpdate As List(Of Long), typConnection As clsConnectionVars) As Boolean
        Dim bResult As Boolean = False
        Try
            ' An empty list is treated as failure, which makes the caller roll back and return
            ' False.
            If lstManifestsToUpdate.Count = 0 Then
                Return False
            End If
            Dim strSQL As String = ""
            strSQL = " UPDATE TMS_Manifest "
            strSQL &= " SET  SubcontractorCost = MCC.Cost, OverrideSubcost=1 "
            strSQL &= " FROM "
            strSQL &= " TMS_Manifest M "
            strSQL &= " JOIN (SELECT ManifestID, SUM(Cost) AS Cost FROM TMS_ManifestConsignmentCost GROUP BY ManifestID) AS MCC ON MCC.ManifestID = M.ID "
            strSQL &= " WHERE M.ID IN " & clsCommonFunctions.CreateSQLINStatementFromList(lstManifestsToUpdate, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(strSQL)
            Return bResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return bResult
        End Try
    End Function

    ''' <summary>
    ''' Finds every manifest of this subcontractor that carries the consignment, restricted to the
    ''' upload's manifest when one was resolved. The charge is shared among them and written as
    ''' override costs. The upload is then marked processed, all in one transaction. An upload
    ''' matching no manifest still ends up marked processed with no costs written.
    ''' </summary>
    Public Shared Function ProcessSubcontractorInvoice(drSCUI As DataRow, typConnection As clsConnectionVars) As Boolean
        Try
            Dim lID As Long = CLng(drSCUI.Item("ID"))
            Dim lConsignmentID As Long = CLng(drSCUI.Item("ConsignmentID"))
            Dim lManifestID As Long = CLng(drSCUI.Item("ManifestID"))
            Dim lSubcontractorID As Long = CLng(drSCUI.Item("SubcontractorID"))
            Dim decCharges As Decimal = CDec(drSCUI.Item("Charges"))
            Dim bResult As Boolean = False
            Dim strSQL As String = ""
            ' ISNULL turns a missing cost row into MCCID 0 and Cost 0, so a manifest without a
            ' cost row counts as zero-cost below.
            strSQL = "SELECT M.ID AS ManifestID, ISNULL(MCC.ID,0) as MCCID, MCC.Override AS Override, ISNULL(MCC.Cost,0) AS Cost FROM TMS_Manifest M "
            ' Grouping the manifest lines by manifest and consignment keeps one row per manifest
            ' even when the consignment has several lines on it.
            strSQL &= " JOIN (SELECT ManifestID, ConsignmentID FROM TMS_ManifestLine GROUP BY ManifestID, ConsignmentID) AS ML ON M.ID = ML.ManifestID "
            strSQL &= " JOIN TMS_Consignment C ON ML.ConsignmentID = C.ID "
            strSQL &= " LEFT JOIN TMS_ManifestConsignmentCost MCC ON MCC.ManifestID = M.ID AND MCC.ConsignmentID = C.ID "
            strSQL &= " WHERE "
            strSQL &= " C.ID = " & lConsignmentID
            If lManifestID > 0 Then
                strSQL &= " AND M.ID = " & lManifestID
            End If
            strSQL &= " AND M.SubcontractorID = " & lSubcontractorID
            bResult = typConnection.dbcConnector.BeginTransaction()
            If bResult Then
                Dim dtManifests As DataTable = typConnection.dbcConnector.GetDataTable(strSQL)
                If bResult Then
                    dtManifests.Columns.Add("Ignore", GetType(Boolean))
                    ' If any manifest has a zero cost, the charge goes only to the zero-cost
                    ' manifests. Otherwise it is shared by all of them. For example, a charge of
                    ' 90 over costs 0, 0 and 40 ignores the 40 row and gives 45 to each of the
                    ' other two. Over costs 10 and 20 it gives 45 to both.
                    If dtManifests.Select("Cost = 0").Count >= 1 Then
                        For Each dr As DataRow In dtManifests.Rows
                            If dr.Item("Cost") > 0 Then
                                dr.Item("Ignore") = True
                            Else
                                dr.Item("Ignore") = False
                            End If
                        Next
                    Else
                        For Each dr As DataRow In dtManifests.Rows
                            dr.Item("Ignore") = False
                        Next
                    End If

                    For Each drManifest As DataRow In dtManifests.Rows
                        If Not (drManifest.Item("Ignore") = True) Then
                            If drManifest.Item("MCCID") = 0 Then
                                ' A manifest without a cost row gets a new one holding its share,
                                ' with Override 1. True passes the open transaction to the insert.
                                bResult = clsTMS_ManifestConsignmentCost.InsertTMS_ManifestConsignmentCost(New cls_TMS_ManifestConsignmentCost With {.ConsignmentID = lConsignmentID, .ManifestID = CLng(drManifest.Item("ManifestID")), .Cost = Convert.ToDouble(decCharges / dtManifests.Select("Ignore = false").Length), .Override = 1}, typConnection, True)
                            Else
                                Dim typManifestConsignmentCost As cls_TMS_ManifestConsignmentCost = clsTMS_ManifestConsignmentCost.GetTMS_ManifestConsignmentCost(drManifest.Item("MCCID"), typConnection)
                                ' An existing override cost gets the share added to it. A
                                ' calculated (non-override) cost is replaced by the share and
                                ' becomes an override. For example, an override cost of 10 plus a
                                ' share of 45 gives 55.
                                If typManifestConsignmentCost.Override = 1 Then
                                    typManifestConsignmentCost.Cost += Convert.ToDouble(decCharges / dtManifests.Select("Ignore = false").Length)
                                Else
                                    typManifestConsignmentCost.Cost = Convert.ToDouble(decCharges / dtManifests.Select("Ignore = false").Length)
                                    typManifestConsignmentCost.Override = 1
                                End If
                                bResult = clsTMS_ManifestConsignmentCost.UpdateTMS_ManifestConsignmentCost(typManifestConsignmentCost, typConnection, True)
                            End If
                            ' Stopping at the first failed write lets the rollback below undo
                            ' every cost written for this upload.
                            If Not bResult Then Exit For
                            ' Each manifest ID is recorded once, so UpdateAllManifests totals it
                            ' once per run.
                            If _lstManifestsToUpdate.Where(Function(f) f = drManifest.Item("ManifestID")).Count = 0 Then
                                _lstManifestsToUpdate.Add(CLng(drManifest.Item("ManifestID")))
                            End If
                        End If
                    Next
                End If
                If bResult Then
                    Dim typSubcontractorInvoiceUpload As cls_TMS_SubcontractorInvoiceUpload = GetTMS_SubcontractorInvoiceUpload(lID, typConnection)
                    typSubcontractorInvoiceUpload.Processed = 1
                    ' Marking the upload processed inside the same transaction as its costs means
                    ' a rollback leaves the upload unprocessed for the next run.
                    bResult = UpdateTMS_SubcontractorInvoiceUpload(typSubcontractorInvoiceUpload, typConnection, True)
                End If
            End If
            If Not bResult Then
                typConnection.dbcConnector.RollbackTransaction()
                Return False
            End If
            bResult = typConnection.dbcConnector.CommitTransaction()
            Return bResult
        Catch ex As Exception
            ' Any exception rolls back this upload's costs and processed flag; the method then
            ' returns False.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

End Class
