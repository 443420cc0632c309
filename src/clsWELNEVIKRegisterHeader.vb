' Builds SQL text for the WELNEVIKRegisterHeader table by joining strings, and runs it through the
' connector held in clsConnectionVars. Reads go from GetWELNEVIKRegisterHeader to
' GetSQL_WELNEVIKRegisterHeader, then GetDataSet, then Populate_WELNEVIKRegisterHeader; inserts
' and updates build their statement with a GetSQL_ method and pass it to ExecSQL. Failures are
' reported through chlHandler.Err_Handler instead of being thrown, so each method returns a
' default value: False, an empty string or a new object. When a SQL builder fails, it returns an
' EXEC LogCriticalError statement in place of the query. GetDetails serves the search box: it
' builds its own connection variables from the handler and creates the shared status variable on
' clsWELNEVIKRegister on first use.
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ICS_Security
Imports System.Data.OleDb
Imports System.Text
Imports DBStructure.clsWELNEVIKRegisterDetail
Imports ManageParameters
''' <summary>
''' Data access for WELNEVIKRegisterHeader rows: SQL builders for read, insert, update and delete, the
''' stored register file, and the search-box lookup through iGetDetails.
''' </summary>
Public Class clsWELNEVIKRegisterHeader
    Implements iGetDetails
    ''' <summary>
    ''' Copies one row of a header query into a cls_WELNEVIKRegisterHeader. An empty dataset or an error
    ''' returns a new default object, so callers should check ID rather than expect Nothing.
    ''' </summary>
    Public Shared Function Populate_WELNEVIKRegisterHeader(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars,
                                                      Optional ByVal lRow As Long = 0) As cls_WELNEVIKRegisterHeader

        ' This default object is what callers get back when the dataset is empty, when the
        ' connector reports an error, or when an exception is raised before any field is set.
        Dim typWELNEVIKRegisterHeader As New cls_WELNEVIKRegisterHeader

        Try
            ' DatasetIsEmpty gives three states; the True branch is empty on purpose, so an empty
            ' result leaves the default object untouched.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' An lRow past the last row throws here, before any field is set, and the
                    ' Catch then returns the default object.
                    With dtsDataset.Tables(0).Rows(lRow)
                        typWELNEVIKRegisterHeader.ID = .Item("ID")
                        ' Calling ToString on a DBNull gives an empty string, so the text columns
                        ' become "" when NULL rather than failing.
                        typWELNEVIKRegisterHeader.RegisterNo = .Item("RegisterNo").ToString()
                        typWELNEVIKRegisterHeader.DebtorID = .Item("DebtorID")
                        ' The nullable dates are only assigned when present, so a NULL leaves the
                        ' object's own default date in place.
                        If Not IsDBNull(.Item("DateFrom")) Then typWELNEVIKRegisterHeader.DateFrom = .Item("DateFrom")
                        If Not IsDBNull(.Item("DateTo")) Then typWELNEVIKRegisterHeader.DateTo = .Item("DateTo")
                        typWELNEVIKRegisterHeader.TotalAmount = .Item("TotalAmount")
                        typWELNEVIKRegisterHeader.Notes = .Item("Notes").ToString()
                        typWELNEVIKRegisterHeader.WELNEVIK_File = .Item("WELNEVIK_File").ToString()
                        typWELNEVIKRegisterHeader.WELNEVIK_Filename = .Item("WELNEVIK_Filename").ToString()
                        typWELNEVIKRegisterHeader.CreatedBy = .Item("CreatedBy")
                        If Not IsDBNull(.Item("CreatedDate")) Then typWELNEVIKRegisterHeader.CreatedDate = .Item("CreatedDate")
                        typWELNEVIKRegisterHeader.StatusID = .Item("StatusID")
                    End With
                Case TrueFalseErrorType.Error
                    ' In the Error state the connector holds its own exception, and that exception
                    ' is the one reported.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typWELNEVIKRegisterHeader

    End Function
    Public Shared Function UpdateWELNEVIKRegisterHeader(ByVal typWELNEVIKRegisterHeader As cls_WELNEVIKRegisterHeader, ByVal typConnection As clsConnectionVars) As Boolean

        ' The result starts as False, so an exception raised while building or running the SQL
        ' returns False.
        Dim bolRet As Boolean = False
        Try

            Dim strSQL As String = ""

            ' If the builder failed, strSQL holds the LogCriticalError call, and ExecSQL runs that
            ' call instead of the update.
            strSQL = GetSQL_Update_WELNEVIKRegisterHeader(typWELNEVIKRegisterHeader, typConnection)

            bolRet = typConnection.dbcConnector.ExecSQL(strSQL)

            ' A False from ExecSQL means the connector kept the exception, so that exception is
            ' passed to the handler.
            If bolRet = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bolRet

    End Function
    Public Shared Function InsertWELNEVIKRegisterHeader(ByVal typWELNEVIKRegisterHeader As cls_WELNEVIKRegisterHeader, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bolRet As Boolean = False
        Try
            Dim strSQL As String = ""
            ' No register number override is passed here, so the insert always uses the object's
            ' own RegisterNo quoted through Str2SQL.
            strSQL = GetSQL_Insert_WELNEVIKRegisterHeader(typWELNEVIKRegisterHeader, typConnection)
            bolRet = typConnection.dbcConnector.ExecSQL(strSQL)

            If bolRet = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bolRet

    End Function
    Public Shared Function GetSQL_Insert_WELNEVIKRegisterHeader(ByVal typWELNEVIKRegisterHeader As cls_WELNEVIKRegisterHeader, ByVal typConnection As clsConnectionVars, Optional sWELNEVIKRegisterNo As String = "") As String

        Dim strSQL As String = ""

        Try
            With typWELNEVIKRegisterHeader

                strSQL = " INSERT INTO [WELNEVIKRegisterHeader] "
                strSQL &= " ( "
                strSQL &= "  [RegisterNo] "
                strSQL &= ", [DebtorID] "
                strSQL &= ", [DateFrom] "
                strSQL &= ", [DateTo] "
                strSQL &= ", [TotalAmount] "
                strSQL &= ", [Notes] "
                strSQL &= ", [WELNEVIK_File] "
                strSQL &= ", [WELNEVIK_Filename] "
                strSQL &= ", [CreatedBy] "
                strSQL &= ", [CreatedDate] "
                strSQL &= ", [StatusID] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' When sWELNEVIKRegisterNo is given it is appended as is, unquoted, so the caller must
                ' pass a complete SQL expression; otherwise the object's RegisterNo is quoted
                ' through Str2SQL.
                If sWELNEVIKRegisterNo = "" Then
                    strSQL &= "  " & typConnection.dbcConnector.Str2SQL(.RegisterNo)
                Else
                    strSQL &= "  " & sWELNEVIKRegisterNo
                End If
                ' DebtorID and StatusID are numeric and go into the SQL unquoted.
                strSQL &= ", " & .DebtorID
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateFrom)
                strSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateTo)
                ' The invariant culture keeps '.' as the decimal separator, so 1234.5 is written
                ' as "1234.5" even when the current culture would give "1234,5", which SQL would
                ' read as two values.
                strSQL &= ", " & Convert.ToString(.TotalAmount, System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.WELNEVIK_File)
                strSQL &= ", " & typConnection.dbcConnector.Str2SQL(.WELNEVIK_Filename)
                ' CreatedBy comes from the current handler's UserID and CreatedDate from the
                ' server's getdate(), so the object's own CreatedBy and CreatedDate are not used
                ' on insert.
                strSQL &= ", " & typConnection.chlHandler.UserID
                strSQL &= ", getdate() "
                strSQL &= ", " & .StatusID
                strSQL &= " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text is a call to LogCriticalError that carries the method
            ' name, so any caller that executes the text runs that call.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function
    Public Shared Function GetSQL_Update_WELNEVIKRegisterHeader(ByVal typWELNEVIKRegisterHeader As cls_WELNEVIKRegisterHeader, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""


        Try
            With typWELNEVIKRegisterHeader

                strSQL = " UPDATE [WELNEVIKRegisterHeader] "
                strSQL &= " SET "
                ' CreatedBy and CreatedDate are left out of the SET list, so an update keeps the
                ' values recorded at insert.
                strSQL &= "  [RegisterNo] = " & typConnection.dbcConnector.Str2SQL(.RegisterNo)
                strSQL &= ", [DebtorID] = " & .DebtorID
                strSQL &= ", [DateFrom] = " & typConnection.dbcConnector.Date2SQL(.DateFrom)
                strSQL &= ", [DateTo] = " & typConnection.dbcConnector.Date2SQL(.DateTo)
                strSQL &= ", [TotalAmount] = " & Convert.ToString(.TotalAmount, System.Globalization.CultureInfo.InvariantCulture)
                strSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strSQL &= ", [WELNEVIK_File] = " & typConnection.dbcConnector.Str2SQL(.WELNEVIK_File)
                strSQL &= ", [WELNEVIK_Filename] = " & typConnection.dbcConnector.Str2SQL(.WELNEVIK_Filename)
                strSQL &= ", [StatusID] = " & .StatusID
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                ' The row is matched only on the object's ID, so the object must come from a read
                ' or carry the ID of an existing row.
                strSQL &= .ID

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function
    Public Shared Function GetSQL_Delete_WELNEVIKRegisterHeader(ByVal typWELNEVIKRegisterHeader As cls_WELNEVIKRegisterHeader, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            ' Only the header row with this ID is removed; this statement touches no other table.
            strSQL = " DELETE [WELNEVIKRegisterHeader] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typWELNEVIKRegisterHeader.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return strSQL

    End Function
    Public Shared Function GetSQL_WELNEVIKRegisterHeader(ByVal sCondition As String,
                                                  ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try

            strSQL = " SELECT "
            strSQL &= "  [ID] "
            strSQL &= ", [RegisterNo] "
            strSQL &= ", [DebtorID] "
            strSQL &= ", [DateFrom] "
            strSQL &= ", [DateTo] "
            strSQL &= ", [TotalAmount] "
            strSQL &= ", [Notes] "
            strSQL &= ", [WELNEVIK_File] "
            strSQL &= ", [WELNEVIK_Filename] "
            strSQL &= ", [CreatedBy] "
            strSQL &= ", [CreatedDate] "
            strSQL &= ", [StatusID] "
            strSQL &= " FROM [WELNEVIKRegisterHeader] "
            ' sCondition is appended straight after the FROM clause, so it must carry its own
            ' keyword, such as " WHERE [ID] = 5"; an empty condition selects every row.
            strSQL &= sCondition

        Catch ex As Exception

            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try

        Return strSQL

    End Function
    Public Shared Function GetWELNEVIKRegisterHeader(ByVal lWELNEVIKRegisterHeaderID As Long,
                                           ByVal typConnection As clsConnectionVars) As cls_WELNEVIKRegisterHeader

        Dim cls_WELNEVIKRegisterHeader As New cls_WELNEVIKRegisterHeader
        Try

            ' For ID 42 this builds " WHERE [ID] = 42" and passes it to the String overload, which
            ' handles the query and the row copy.
            cls_WELNEVIKRegisterHeader = GetWELNEVIKRegisterHeader(" WHERE [ID] = " & lWELNEVIKRegisterHeaderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try

        Return cls_WELNEVIKRegisterHeader

    End Function
    Public Shared Function GetWELNEVIKRegisterHeader(ByVal sSearchClause As String,
                                           ByVal typConnection As clsConnectionVars) As cls_WELNEVIKRegisterHeader

        Dim cls_WELNEVIKRegisterHeader As New cls_WELNEVIKRegisterHeader
        Try

            Dim strSQL As String = ""
            strSQL = GetSQL_WELNEVIKRegisterHeader(sSearchClause, typConnection)
            ' Populate reads only row 0, so when the clause matches several rows, only the first
            ' row returned is used.
            cls_WELNEVIKRegisterHeader = Populate_WELNEVIKRegisterHeader(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try

        Return cls_WELNEVIKRegisterHeader

    End Function
    ''' <summary>
    ''' Returns "" when no row has this ID or when the query fails, so "" is the not-found value.
    ''' </summary>
    Friend Shared Function GetRegisterNo(ByVal lHeaderID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sWELNEVIKRegisterNo As String = ""
        Try

            Dim strSQL As String = ""
            strSQL = " SELECT [RegisterNo] FROM [WELNEVIKRegisterHeader] WHERE [ID] = " & lHeaderID
            Dim dasDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dasDataset)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' A NULL RegisterNo also gives "" through ToString.
                    sWELNEVIKRegisterNo = dasDataset.Tables(0).Rows(0).Item("RegisterNo").ToString
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)

        End Try

        Return sWELNEVIKRegisterNo

    End Function
    Friend Shared Function SaveWELNEVIKFileToDatabase(ByVal stbFileContent As StringBuilder,
                                ByVal sFilename As String,
                                ByVal lHeaderID As Long,
                                ByVal typConnection As clsConnectionVars) As Boolean

        Dim bolRet As Boolean = False
        Try
            Dim strSQL As String = ""
            ' The key "?" matches the positional placeholder in the SET clause, so the file
            ' content is passed as a parameter and is not written into the SQL text.
            Dim colParametersValues As New Hashtable
            colParametersValues("?") = stbFileContent.ToString()

            strSQL &= " UPDATE [WELNEVIKRegisterHeader] "
            ' The filename is quoted inline through Str2SQL, while only the file content goes in
            ' through the parameter.
            strSQL &= "    SET [WELNEVIK_Filename] = " & typConnection.dbcConnector.Str2SQL(sFilename)
            strSQL &= "      , [WELNEVIK_FILE] = ? "
            strSQL &= " WHERE [ID] = " & lHeaderID

            ' ExecTransaction binds the file content as an OLE DB LongVarChar parameter; a False
            ' result is reported with the connector's stored exception.
            bolRet = typConnection.dbcConnector.ExecTransaction(strSQL, colParametersValues, DbType.String, OleDbType.LongVarChar)
            If bolRet = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bolRet
    End Function
    ''' <summary>
    ''' Looks up a register for the search box: by exact ID, or by register number when searching by
    ''' code or description. It returns True only for exactly one match, and then writes back lID
    ''' and sCode and clears sDescription.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField,
                               chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim strSQL As String = ""
            Dim dasDataset As DataSet
            Dim typConnection As clsConnectionVars
            Dim objManageParameters As New clsManageParameters
            objManageParameters.CentralHandler = chlHandler
            ' The interface passes only the handler, so the connection variables are built here
            ' from the handler's database and multilingual objects on each call.
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject,
                                                                       objManageParameters)
            ' The status variable is shared on clsWELNEVIKRegister and is created only once, on
            ' the first call that finds it still Nothing.
            If clsWELNEVIKRegister.typWELNEVIKRegisterStatusVar Is Nothing Then
                clsWELNEVIKRegister.typWELNEVIKRegisterStatusVar = New clsWELNEVIKRegisterStatusVar(typConnection)
            End If

            ' For code or description searches the query is wrapped in a TOP 2 outer select, so
            ' two rows are enough to tell a unique match from an ambiguous one.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then strSQL &= " SELECT TOP 2 * FROM ("

            strSQL &= " SELECT "
            strSQL &= "    WELNEVIKRegisterHeader.[ID] "
            strSQL &= "  , WELNEVIKRegisterHeader.RegisterNo "
            strSQL &= "  , WELNEVIKRegisterHeader.StatusID "
            strSQL &= " FROM "
            strSQL &= "   [WELNEVIKRegisterHeader] "
            ' An ID lookup adds no status filter, so it finds a register in any status.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                strSQL &= " WHERE [WELNEVIKRegisterHeader].[ID] = " & lID
            Else
                ' The inner select is closed and aliased as [Register], so the outer WHERE refers
                ' to its columns without the table prefix.
                strSQL &= " ) As [Register] "
                strSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        strSQL &= " [RegisterNo] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        ' Text typed in the description box is also compared with RegisterNo, so
                        ' both boxes search the same column.
                        strSQL &= " [RegisterNo] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
                ' Code and description searches only match registers whose StatusID is the ID of
                ' the Created status, looked up through the shared status variable.
                strSQL &= " AND StatusID = " & clsWELNEVIKRegister.typWELNEVIKRegisterStatusVar.GetValue(eWELNEVIKRegisterStatus.Created, ReturnTypes.ID, typConnection)
            End If

            dasDataset = chlHandler.DatabaseObject.GetDataSet(strSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dasDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Two rows mean the typed number is ambiguous; False is returned and the ByRef
                    ' arguments are left as they were passed.
                    If dasDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    ' The values are copied from the single row, and the description is blanked
                    ' because the query returns no description column.
                    sCode = dasDataset.Tables(0).Rows(0)("RegisterNo")
                    sDescription = ""
                    lID = dasDataset.Tables(0).Rows(0)("ID")
                    Return True
            End Select

        Catch ex As Exception
            ' Exceptions in this method are reported with vbExclamation, unlike the vbCritical
            ' used elsewhere, and execution then falls through to return False.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbExclamation)
        End Try
        Return False
    End Function
End Class
