' Validates an imported table of subcontractor zone rows against the database, and inserts zone
' lines in bulk. ToList copies DataTable rows onto the public fields of a type by matching column
' names, and ToDataTable does the reverse. ValidateImport maps the import table twice, once as
' zones and once as postcodes. It runs three batched lookups and then walks each row, writing
' error text into "Error" and resolved IDs into "_SubcontractorID", "SubcontractorZoneID" and
' "PostcodeID", so the caller's table must already contain those columns.
' InsertSubcontractorZoneLines writes lines inside a single database transaction, and failures are
' reported through the connection's error handler.
Imports System.Reflection
Imports DBConnector.DBConnector

Public Class clsTMS_SubcontractorZoneUpload

    Shared _lstManifestsToUpdate As New List(Of Long)

#Region "Upload Import"

    ''' <summary>
    ''' Gives the type a DataColumn can hold: a Nullable(Of X) becomes X, while reference types and
    ''' plain value types come back unchanged. For example, Integer? becomes Integer, String stays
    ''' String, and Integer stays Integer.
    ''' </summary>
    Public Shared Function GetCoreType(t As Type) As Type
        Try
            ' "And" does not short-circuit, so IsNullable still runs when t is Nothing; it catches
            ' the failure and returns False, so the Else branch hands back Nothing.
            If t IsNot Nothing And IsNullable(t) Then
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
    ''' Builds one new T for each row and fills only the public fields whose names equal a column
    ''' name. Properties and columns with no matching field are ignored, and an empty table gives an
    ''' empty list.
    ''' </summary>
    Public Shared Function ToList(Of T As New)(dt As DataTable) As List(Of T)

        Try

            Dim columnNames As DataColumnCollection = dt.Columns
            Dim lst As New List(Of T)()

            Dim fields As FieldInfo() = GetType(T).GetFields()

            For Each dr As DataRow In dt.Rows
                Dim objT As T = Activator.CreateInstance(Of T)()

                For Each cn As DataColumn In columnNames

                    ' The name match is exact and case-sensitive, so a column "code" does not fill
                    ' a field "Code".
                    For Each f As FieldInfo In fields.Where(Function(c) c.Name = cn.ColumnName)
                        If f.Name = cn.ColumnName Then
                            Try
                                Dim newT As Type = f.FieldType
                                ' Convert.ChangeType throws on values such as DBNull going into a
                                ' Long field; the empty Catch leaves that field at its default and
                                ' moves on to the next column.
                                f.SetValue(objT, Convert.ChangeType(dr(f.Name), newT))
                            Catch ex As Exception

                            End Try
                        End If
                    Next

                Next

                lst.Add(objT)
            Next

            Return lst
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Creates one column for each public field, in the order GetFields returns them. Nullable
    ''' field types are unwrapped through GetCoreType, because DataColumn does not accept
    ''' Nullable(Of T).
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Try
            Dim dataTable As New DataTable(GetType(T).Name)
            Dim Props As FieldInfo() = GetType(T).GetFields()
            Dim coreType As Type

            For Each prop As FieldInfo In Props
                coreType = clsTMS_SubcontractorZoneUpload.GetCoreType(prop.FieldType)
                dataTable.Columns.Add(prop.Name, coreType)

            Next

            For Each item As T In items
                ' The array is indexed the same way as Props, so each value lands in the column
                ' created for its field.
                Dim Values(Props.Length - 1) As Object

                For i As Integer = 0 To Props.Length - 1
                    Values(i) = Props(i).GetValue(item)
                Next

                dataTable.Rows.Add(Values)
            Next

            Return dataTable
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Counts rows with a blocking error in Result.ErrorCount and leaves the details in each row. A
    ''' zone code that is not yet known is not an error. On an exception the handler is called and
    ''' the function returns Nothing.
    ''' </summary>
    Public Shared Function ValidateImport(dtSCIU_Import As DataTable, ByVal typConnection As clsConnectionVars) As ValidateZoneImportResult
        Try
            Dim Result As New ValidateZoneImportResult
            ' The row's "Code" column is read as the zone code and "SubcontractorCode" as the
            ' subcontractor.
            Dim lstImportTMS_SubcontractorZone As List(Of cls_TMS_SubcontractorZone) = clsTMS_SubcontractorZoneUpload.ToList(Of cls_TMS_SubcontractorZone)(dtSCIU_Import)
            'Return List of unique subcontractor codes / zone codes
            Dim groups = lstImportTMS_SubcontractorZone.GroupBy(Function(f) f.SubcontractorCode).Select(Function(s) s.Key)

            'Returns a list of subcontractor objects that match those in the datatable
            Dim SubcontractorList As List(Of cls_TMS_Subcontractor) = clsTMS_SubcontractorZoneUpload.ValidateSubcontractorCodes(groups.ToList, typConnection)

            'Return List of unique subcontractor codes / zone codes
            groups = lstImportTMS_SubcontractorZone.GroupBy(Function(f) f.Code).Select(Function(s) s.Key)

            'Returns a list of zone objects that match those in the datatable
            Dim ZoneList As List(Of cls_TMS_SubcontractorZone) = clsTMS_SubcontractorZoneUpload.ValidateZoneCodes(groups.ToList, typConnection)

            ' Mapping the same table onto cls_Postcode picks up its Postcode field without a
            ' second import table.
            Dim lstImportPostcodes As List(Of cls_Postcode) = clsTMS_SubcontractorZoneUpload.ToList(Of cls_Postcode)(dtSCIU_Import)
            'Return List of unique postcodes
            Dim postcodes = lstImportPostcodes.GroupBy(Function(f) f.Postcode).Select(Function(s) s.Key)

            'Returns a list of postcode objects that match those in the datatable
            Dim PostcodeList As List(Of cls_Postcode) = clsTMS_SubcontractorZoneUpload.ValidatePostcodes(postcodes.ToList, typConnection)

            For Each row As DataRow In dtSCIU_Import.Rows

                ' Clearing the error text first lets the same table be validated again without old
                ' messages piling up.
                row("Error") = ""

                Dim NeedsErrorCount As Boolean = False
                Dim returnSubcontractor As New cls_TMS_Subcontractor
                Dim returnZone As New cls_TMS_SubcontractorZone
                Dim returnPostcode As New cls_Postcode


                ' The comparison ignores case, so a row code "abc01" matches a creditor code
                ' "ABC01".
                If SubcontractorList Is Nothing OrElse SubcontractorList.Count = 0 OrElse
                    SubcontractorList.Where(Function(f) f.Creditor.Code.ToLower = row("SubcontractorCode").ToString.ToLower).Count = 0 Then
                    row("Error") &= " Subcontractor '" & row("SubcontractorCode") & "' not found."
                    NeedsErrorCount = True
                Else
                    returnSubcontractor = SubcontractorList.Where(Function(f) f.Creditor.Code.ToLower = row("SubcontractorCode").ToString.ToLower).FirstOrDefault()
                    row("_SubcontractorID") = returnSubcontractor.ID
                End If

                ' Zones are looked up only once the subcontractor has resolved. ZoneList holds
                ' matching codes for every subcontractor, so it must be narrowed to this
                ' subcontractor's ID first.
                If NeedsErrorCount = False Then
                    Dim SubcontractorZone As List(Of cls_TMS_SubcontractorZone) = ZoneList.Where(Function(f) f.SubcontractorID = returnSubcontractor.ID).ToList()

                    If SubcontractorZone Is Nothing OrElse SubcontractorZone.Count = 0 OrElse
                     SubcontractorZone.Where(Function(f) f.Code.ToLower = row("Code").ToString.ToLower).Count = 0 Then
                        ' An unknown zone code marks a new zone with ID -1. The row's
                        ' SubcontractorZoneID is left as it was, and the "already used" check
                        ' further down is skipped because it needs ID > 0.
                        NeedsErrorCount = False
                        returnZone = New cls_TMS_SubcontractorZone
                        returnZone.ID = -1

                    Else
                        returnZone = ZoneList.Where(Function(f) f.Code.ToLower = row("Code").ToString.ToLower And f.SubcontractorID = returnSubcontractor.ID).FirstOrDefault()

                        If returnZone.SubcontractorID = returnSubcontractor.ID Then
                            row("SubcontractorZoneID") = returnZone.ID

                        End If

                    End If

                End If

                ' Postcode checks run only when the subcontractor step passed. Because every later
                ' step is also guarded by the flag, each row ends up with at most one error
                ' message.
                If NeedsErrorCount = False Then
                    If PostcodeList Is Nothing OrElse PostcodeList.Count = 0 OrElse
                    PostcodeList.Where(Function(f) f.Postcode.ToLower = row("Postcode").ToString.ToLower).Count = 0 Then
                        row("Error") &= " Postcode '" & row("Postcode") & "' not found."
                        NeedsErrorCount = True
                    Else
                        ' The postcode is known to exist at this point, so a Nothing result means
                        ' the suburb differs, compared without case. For example, postcode 2000
                        ' exists but the typed suburb belongs to another postcode.
                        returnPostcode = PostcodeList.Where(Function(f) f.Postcode.ToLower = row("Postcode").ToString.ToLower And f.Suburb.ToLower = row("Suburb").ToString.ToLower).FirstOrDefault()
                        If returnPostcode Is Nothing Then
                            row("Error") &= " Suburb / Postcode combination of '" & row("Suburb") & " " & row("Postcode") & "' not found."
                            NeedsErrorCount = True
                        End If
                        If NeedsErrorCount = False Then
                            'Maybe there are existing zone lines and the export / import was done on a subset (manually deleted unrequired suburbs)...
                            Dim lstExisting As List(Of cls_TMS_SubcontractorZoneLine) = clsTMS_SubcontractorZoneUpload.IsPostcodeExistOnSubcontractorZoneLine(New List(Of Long) From {returnPostcode.ID}, returnSubcontractor, typConnection)

                            ' Applies only to existing zones (ID > 0); a new zone (-1) never trips
                            ' this check, even if lines exist elsewhere.
                            If lstExisting.Count > 0 And returnZone.ID > 0 Then
                                Dim lstLines As New List(Of cls_TMS_SubcontractorZoneLine)
                                ' Tells apart a clash inside the target zone from a clash in
                                ' another zone of the same subcontractor, so each gets its own
                                ' message.
                                lstLines = lstExisting.Where(Function(f) f.SubcontractorZoneID = returnZone.ID).ToList()
                                If lstLines.Count > 0 Then
                                    row("Error") &= " Suburb / Postcode combination of '" & row("Suburb") & " " & row("Postcode") & "' is already used in zone '" & returnZone.Code & "', description '" & returnZone.Description & "'. Please remove this from the list before saving."
                                Else
                                    row("Error") &= " Suburb / Postcode combination of '" & row("Suburb") & " " & row("Postcode") & "' is already used in another zone. Please remove this from the list before saving."
                                End If
                                NeedsErrorCount = True
                            End If
                        End If

                    End If

                    If NeedsErrorCount = False Then
                        ' PostcodeID is written only for rows with no error, so a filled ID marks
                        ' a row as valid.
                        row("PostcodeID") = returnPostcode.ID
                    End If

                End If
                'Show count
                If NeedsErrorCount Then
                    Result.ErrorCount += 1
                End If

            Next
            Return Result

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Joins Creditor so that subcontractors can be filtered by creditor code, with the IN list
    ''' built by CreateSQLINStatementFromList. Returns Nothing if an exception occurs.
    ''' </summary>
    Private Shared Function ValidateSubcontractorCodes(SubcontractorCodes As List(Of String), typConnection As clsConnectionVars) As List(Of cls_TMS_Subcontractor)
        Try

            Dim sSQL As String = ""
            sSQL = clsSubcontractor.GetSQL_TMS_Subcontractor(" JOIN (SELECT ID AS C_ID, CODE FROM Creditor) AS C ON C.C_ID = TMS_Subcontractor.CreditorID WHERE C.CODE IN " & clsCommonFunctions.CreateSQLINStatementFromList(SubcontractorCodes, typConnection), typConnection)
            Dim dsSubcontractor As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Return clsSubcontractor.Populate_TMS_Subcontractors(dsSubcontractor, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Returns zones with the listed codes across all subcontractors; the caller narrows them down
    ''' by SubcontractorID.
    ''' </summary>
    Private Shared Function ValidateZoneCodes(ZoneCodes As List(Of String), typConnection As clsConnectionVars) As List(Of cls_TMS_SubcontractorZone)
        Try

            Dim sSQL As String = ""
            sSQL = clsTMS_SubcontractorZone.GetSQL_TMS_SubcontractorZone(" WHERE TMS_SubcontractorZone.Code IN " & clsCommonFunctions.CreateSQLINStatementFromList(ZoneCodes, typConnection), typConnection)
            Dim dsSubcontractorZone As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Return clsTMS_SubcontractorZoneUpload.ToList(Of cls_TMS_SubcontractorZone)(dsSubcontractorZone.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Returns every suburb row for the listed postcodes, so the caller can match the suburb
    ''' itself.
    ''' </summary>
    Private Shared Function ValidatePostcodes(Postcodes As List(Of String), typConnection As clsConnectionVars) As List(Of cls_Postcode)
        Try

            Dim sSQL As String = ""
            sSQL = clsPostcode.GetSQL_Postcode(typConnection, " WHERE Postcode IN " & clsCommonFunctions.CreateSQLINStatementFromList(Postcodes, typConnection))
            Dim dsPostcodes As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Return clsTMS_SubcontractorZoneUpload.ToList(Of cls_Postcode)(dsPostcodes.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Joining TMS_SubcontractorZone limits the result to lines held in zones owned by the given
    ''' subcontractor.
    ''' </summary>
    Private Shared Function IsPostcodeExistOnSubcontractorZoneLine(PostcodeIDs As List(Of Long), typSubContractor As cls_TMS_Subcontractor, typConnection As clsConnectionVars) As List(Of cls_TMS_SubcontractorZoneLine)
        Try

            Dim sSQL As String = ""
            Dim sbSQL As New Text.StringBuilder("")
            sbSQL.AppendLine("join TMS_SubcontractorZone SZ on SubcontractorZoneID =  SZ.ID")
            sbSQL.AppendLine("WHERE PostCodeID IN " & clsCommonFunctions.CreateSQLINStatementFromList(PostcodeIDs, typConnection))
            sbSQL.AppendLine(" AND SZ.SubContractorID = " & typSubContractor.ID)
            sSQL = clsTMS_SubcontractorZoneLine.GetSQL_TMS_SubcontractorZoneLine(sbSQL.ToString, typConnection)
            Dim dsPostcodes As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Return clsTMS_SubcontractorZoneUpload.ToList(Of cls_TMS_SubcontractorZoneLine)(dsPostcodes.Tables(0))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

    ''' <summary>
    ''' Every insert shares one transaction, so either all lines are saved or none are. An empty
    ''' list commits nothing and returns the result of the commit.
    ''' </summary>
    Public Shared Function InsertSubcontractorZoneLines(lstSubcontractorZoneLines As List(Of cls_TMS_SubcontractorZoneLine), typConnection As clsConnectionVars) As Boolean
        Dim blnSuccess As Boolean = False

        Try

            typConnection.dbcConnector.BeginTransaction()

            For Each line In lstSubcontractorZoneLines
                Dim sSQL As String = ""

                sSQL = clsTMS_SubcontractorZoneLine.GetSQL_Insert_TMS_SubcontractorZoneLine(line, typConnection)
                blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                ' The first failed statement rolls back the whole batch, passes the connector's
                ' stored error to the handler and clears it, so it does not carry over to the next
                ' call.
                If Not blnSuccess Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    typConnection.dbcConnector.ClearErrorException()
                    Return False
                End If
            Next

            ' Success depends on the commit, not only on the individual inserts.
            blnSuccess = typConnection.dbcConnector.CommitTransaction()

            Return blnSuccess
        Catch ex As Exception
            ' Rolls back whatever was started, then falls through to return blnSuccess.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return blnSuccess

    End Function

    ''' <summary>
    ''' True for any reference type or Nullable(Of T), and False for plain value types such as
    ''' Integer. The Catch returns False when t is Nothing.
    ''' </summary>
    Private Shared Function IsNullable(t As Type) As Boolean
        Try
            Return Not t.IsValueType OrElse _
                   (t.IsGenericType AndAlso _
                    t.GetGenericTypeDefinition() Is GetType(Nullable(Of )))

        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region


End Class
