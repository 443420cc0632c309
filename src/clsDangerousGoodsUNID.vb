Public Class clsDangerousGoodsUNID
    Implements AdvancedTextBox.iGetDetails

#Region "Populate/Update/Insert Functions"

    ' **************************************************************************************************************
    ' Name:         Populate_DG_UNIDInfo
    '
    ' Description:  Populate the "DG_UNIDInfo" Object with values from the dtsDataset
    '
    '               PARAMETERS: dtsDataset - The dataset that contains the values to populate the object.
    '                                        This dataSet can be obtained by calling the GetDG_UNIDInfo function
    '                           typConnection - Structure that contains the Database Connector, Central Handler and
    '                                           the Multilingual Classes
    '                           iRow - The row of the dataset to read
    '                                           
    '               RETURN VALUES: cls_DG_UNIDInfo object
    ' **************************************************************************************************************
    Public Shared Function Populate_DG_UNIDInfo(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_DG_UNIDInfo
        ' Always returns an object. When the dataset is empty or errors, the defaults are kept (ID
        ' 0, empty strings, Active Yes), so callers treat ID 0 as "not found".
        Dim typDG_UNIDInfo As New cls_DG_UNIDInfo

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.True
                    'No record(s) found, return an empty object
                Case DBConnector.TrueFalseErrorType.False
                    ' iRow must be less than the row count. An out-of-range row throws and is
                    ' reported by the Catch below; fields already assigned keep their values.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typDG_UNIDInfo.ID = .Item("ID")
                        ' ToString turns a DBNull text column into "" rather than throwing.
                        typDG_UNIDInfo.UNIDText = .Item("UNIDText").ToString
                        typDG_UNIDInfo.DGClassID = .Item("DGClassID")
                        typDG_UNIDInfo.DGClassText = .Item("DGClassText").ToString
                        typDG_UNIDInfo.DGProperShippingDescription = .Item("DGProperShippingDescription").ToString
                        typDG_UNIDInfo.Active = .Item("Active")
                        ' LastUpdated is the only column tested for NULL. When it is NULL the Date
                        ' default is kept. The other non-text columns are converted directly.
                        If Not IsDBNull(.Item("LastUpdated")) Then typDG_UNIDInfo.LastUpdated = .Item("LastUpdated")
                        typDG_UNIDInfo.LastUserID = .Item("LastUserID")
                    End With
            End Select

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return typDG_UNIDInfo
    End Function

    ' **************************************************************************************************************
    ' Name:         UpdateDG_UNIDInfo
    '
    ' Description:  Update the "DG_UNIDInfo" table with values from the DG_UNIDInfo object
    '
    '               PARAMETERS: typDG_UNIDInfo - The object to update
    '                           typConnection - Structure that contains the Database Connector, Central Handler and
    '                                           the Multilingual Classes
    '               RETURN VALUES: Boolean True or False
    '
    '               REMARKS: All fields of the record are overwritten with the values of the object.
    '                        UNIDText, DGClassText and DGProperShippingDescription cannot be empty.
    ' **************************************************************************************************************
    Public Shared Function UpdateDG_UNIDInfo(ByVal typDG_UNIDInfo As cls_DG_UNIDInfo, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try
            Dim sSQL As String = ""

            ' A LastUserID of 0 means "not set", so the current handler user is stamped. Because
            ' the object is a class instance, the caller's object is changed too.
            If typDG_UNIDInfo.LastUserID = 0 Then typDG_UNIDInfo.LastUserID = typConnection.chlHandler.UserID
            sSQL = GetSQL_Update_DG_UNIDInfo(typDG_UNIDInfo, typConnection)

            ' ExecSQL returns False on failure, and the connector holds the error, which is
            ' fetched on the next line.
            blnOK = typConnection.dbcConnector.ExecSQL(sSQL)

            If blnOK = False Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        ' Returns False both when execution fails and when an exception was caught.
        Return blnOK
    End Function

    ' **************************************************************************************************************
    ' Name:         InsertDG_UNIDInfo
    '
    ' Description:  Insert a new record into the "DG_UNIDInfo" table using values from the typDG_UNIDInfo object
    '
    '               PARAMETERS: typDG_UNIDInfo - The object to Insert
    '                           typConnection - Structure that contains the Database Connector, Central Handler and
    '                                           the Multilingual Classes
    '               RETURN VALUES: Boolean True or False
    '
    '               REMARKS: UNIDText, DGClassText and DGProperShippingDescription cannot be empty.
    ' **************************************************************************************************************
    Public Shared Function InsertDG_UNIDInfo(ByVal typDG_UNIDInfo As cls_DG_UNIDInfo, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnOK As Boolean = False
        Try
            Dim sSQL As String = ""

            ' A LastUserID of 0 is replaced by the current handler user. This changes the caller's
            ' object.
            If typDG_UNIDInfo.LastUserID = 0 Then typDG_UNIDInfo.LastUserID = typConnection.chlHandler.UserID
            sSQL = GetSQL_Insert_DG_UNIDInfo(typDG_UNIDInfo, typConnection)

            blnOK = typConnection.dbcConnector.ExecSQL(sSQL)

            If blnOK = False Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function

#End Region

#Region "Delete Functions"

    ' **************************************************************************************************************
    ' Name:         IsExist_DG_UNIDInfo
    '
    ' Description:  This function checks the existence of a DG_UNIDInfo record, using 
    '               the UN number contained in sUNIDText
    ' **************************************************************************************************************
    Public Shared Function IsExist_DG_UNIDInfo(ByVal sUNIDText As String, ByVal lDG_UNIDInfoID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim udtDG_UNIDInfo As New cls_DG_UNIDInfo
            ' The UN number text is parsed to a number and looked up against the [ID] column, so
            ' this relies on each record's ID equalling its UN number. For example, "UN 1203"
            ' looks up ID 1203.
            udtDG_UNIDInfo = GetDG_UNIDInfo(GetIDFromUNID(sUNIDText), typConnection)
            ' ID 0 is what Populate_DG_UNIDInfo leaves when no row matched.
            If udtDG_UNIDInfo.ID = 0 Then Return False

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

    ' **************************************************************************************************************
    ' Name:         DeleteDG_UNIDInfo
    '
    ' Description:  This function deletes a record from DG_UNIDInfo, using 
    '               the passed lDG_UNIDInfoID value
    '
    ' Return Values: True: if successfully deleted, otherwise false
    ' **************************************************************************************************************
    Public Shared Function DeleteDG_UNIDInfo(ByVal lDG_UNIDInfoID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        ' Starts as False, so the exception path returns False.
        Dim blnOK As Boolean
        Try
            Dim sSQL As String = ""
            Dim udtDG_UNIDInfo As New cls_DG_UNIDInfo

            ' ID 0 never names a stored record. The method returns False without reporting an
            ' error.
            If lDG_UNIDInfoID = 0 Then
                Return False
            End If
            udtDG_UNIDInfo.ID = lDG_UNIDInfoID
            sSQL = GetSQL_Delete_DG_UNIDInfo(udtDG_UNIDInfo, typConnection)

            blnOK = typConnection.dbcConnector.ExecSQL(sSQL)

            If blnOK = False Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function
#End Region

#Region "Get SQL"

    ' **************************************************************************************************************
    ' Name:         GetSQL_Insert_DG_UNIDInfo
    '
    ' Description:  Build the Insert statement from the typDG_UNIDInfo Object
    '
    '               PARAMETERS: typDG_UNIDInfo - Object to Build
    '                           typConnection - Structure that contains the Database Connector, Central Handler and
    '                                           the Multilingual Classes
    '                                           
    '               RETURN VALUES: sSQL - A string containing the sql statement to Insert the record
    '
    '               REMARKS: The UNIDText, DGClassText and DGProperShippingDescription fields are required.
    ' **************************************************************************************************************
    Public Shared Function GetSQL_Insert_DG_UNIDInfo(ByVal typDG_UNIDInfo As cls_DG_UNIDInfo, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typDG_UNIDInfo
                ' The required fields are checked in this order. The first empty one is reported,
                ' and "" is returned in place of a statement.
                If .UNIDText = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[UNIDText] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .DGClassText = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[DGClassText] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .DGProperShippingDescription = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[DGProperShippingDescription] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [DG_UNIDInfo] "
                sSQL += " ( "
                sSQL += "  [ID] "
                sSQL += ", [UNIDText] "
                sSQL += ", [DGClassID] "
                sSQL += ", [DGClassText] "
                sSQL += ", [DGProperShippingDescription] "
                sSQL += ", [Active] "
                sSQL += ", [LastUpdated] "
                sSQL += ", [LastUserID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' The ID is written from the object, not generated by this statement, so the
                ' caller sets a unique ID before inserting.
                sSQL += "  " & .ID
                sSQL += ",  " & typConnection.dbcConnector.Str2SQL(.UNIDText)
                sSQL += ", " & .DGClassID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.DGClassText)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.DGProperShippingDescription)
                ' CInt writes the numeric value of the YesNoType enum.
                sSQL += ", " & CInt(.Active)
                ' The timestamp comes from the database server clock. The object's LastUpdated
                ' value is not written.
                sSQL += ", GETDATE()"
                sSQL += ", " & .LastUserID
                sSQL += " ) "
            End With

        Catch ex As Exception
            ' On an exception, a call to the LogCriticalError procedure is returned instead, so
            ' the caller executes that rather than the intended insert.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ' **************************************************************************************************************
    ' Name:         GetSQL_Update_DG_UNIDInfo
    '
    ' Description:  Build the Update statement from the typDG_UNIDInfo Object
    '
    '               PARAMETERS: typDG_UNIDInfo - Object to Build
    '                           typConnection - Structure that contains the Database Connector, Central Handler and
    '                                           the Multilingual Classes
    '                                           
    '               RETURN VALUES: A string containing the sql statement to Update the record
    '
    '               REMARKS: The UNIDText, DGClassText and DGProperShippingDescription fields are required.
    ' **************************************************************************************************************
    Public Shared Function GetSQL_Update_DG_UNIDInfo(ByVal typDG_UNIDInfo As cls_DG_UNIDInfo, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typDG_UNIDInfo
                If .UNIDText = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[UNIDText] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .DGClassText = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[DGClassText] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .DGProperShippingDescription = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, "[DGProperShippingDescription] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' Every column except ID is overwritten, so fields left at their defaults on the
                ' object overwrite stored values.
                sSQL = " UPDATE [DG_UNIDInfo] "
                sSQL += " SET "
                sSQL += "  [UNIDText] = " & typConnection.dbcConnector.Str2SQL(.UNIDText)
                sSQL += ", [DGClassID] = " & .DGClassID
                sSQL += ", [DGClassText] = " & typConnection.dbcConnector.Str2SQL(.DGClassText)
                sSQL += ", [DGProperShippingDescription] = " & typConnection.dbcConnector.Str2SQL(.DGProperShippingDescription)
                sSQL += ", [Active] = " & CInt(.Active)
                ' The server clock sets LastUpdated. The object's value is ignored.
                sSQL += ", [LastUpdated] = GETDATE() "
                sSQL += ", [LastUserID] = " & .LastUserID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' The row is matched on ID alone.
                sSQL &= .ID
            End With
        Catch ex As Exception
            ' On an exception, the caller receives a LogCriticalError call in place of the update.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ' **************************************************************************************************************
    ' Name:         GetSQL_Delete_DG_UNIDInfo
    '
    ' Description:  Build the Delete statement from the typDG_UNIDInfo Object
    '
    '               PARAMETERS: typDG_UNIDInfo - Object to Build
    '                           typConnection - Structure that contains the Database Connector, Central Handler and
    '                                           the Multilingual Classes
    '               RETURN VALUES: A string containing the sql statement to Delete
    '
    '               REMARKS: Only the ID field is required.
    ' **************************************************************************************************************
    Public Shared Function GetSQL_Delete_DG_UNIDInfo(ByVal typDG_UNIDInfo As cls_DG_UNIDInfo, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [DG_UNIDInfo] "
            sSQL += " WHERE "
            ' Only the ID is read from the object; all other fields are irrelevant here.
            sSQL += " [ID] = " & typDG_UNIDInfo.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ' **************************************************************************************************************
    ' Name:         GetSQL_DG_UNIDInfo
    '
    ' Description:  Build the Query statement to access an DG_UNIDInfo record
    '
    '               PARAMETERS: sCondition - the string containing the WHERE condition
    '                           typConnection - Structure that contains the Database Connector, Central Handler and
    '                                           the Multilingual Classes
    '               RETURN VALUES: A string containing the sql statement to Query
    ' **************************************************************************************************************
    Public Shared Function GetSQL_DG_UNIDInfo(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [UNIDText] "
            sSQL += ", [DGClassID] "
            sSQL += ", [DGClassText] "
            sSQL += ", [DGProperShippingDescription] "
            sSQL += ", [Active] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [LastUserID] "
            sSQL += " FROM [DG_UNIDInfo] "
            ' The condition is appended verbatim. It must begin with a space and WHERE, or be
            ' empty, in which case every row is selected.
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

#End Region

#Region "Get Object from DB"

    ' **************************************************************************************************************
    ' Name:         GetDG_UNIDInfo
    '
    ' Description:  This function creates a DG_UNIDInfo object, based on a passed lDG_UNIDInfoID value
    '
    '               PARAMETERS: lDG_UNIDInfoID - DG_UNIDInfo ID
    '                           typConnection - Structure that contains the Database Connector, Central Handler and
    '                                           the Multilingual Classes
    '
    '               RETURN VALUES: DG_UNIDInfo object
    ' **************************************************************************************************************
    Public Shared Function GetDG_UNIDInfo(ByVal lDG_UNIDInfoID As Long, ByVal typConnection As clsConnectionVars) As cls_DG_UNIDInfo

        Dim typDG_UNIDInfo As New cls_DG_UNIDInfo
        Try
            ' The numeric ID is turned into a WHERE clause and passed to the String overload.
            typDG_UNIDInfo = GetDG_UNIDInfo(" WHERE [ID] = " & lDG_UNIDInfoID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDG_UNIDInfo
    End Function

    ' **************************************************************************************************************
    ' Name:         GetDG_UNIDInfo
    '
    ' Description:  This function creates a DG_UNIDInfo object, based on the search clause provided
    '
    '               PARAMETERS: sSearchClause - a string containing the WHERE clause
    '                           typConnection - Structure that contains the Database Connector, Central Handler and
    '                                           the Multilingual Classes
    '
    '               RETURN VALUES: typDG_UNIDInfo object
    ' **************************************************************************************************************
    Public Shared Function GetDG_UNIDInfo(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DG_UNIDInfo
        Dim typDG_UNIDInfo As New cls_DG_UNIDInfo
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_DG_UNIDInfo(sSearchClause, typConnection)
            ' Only row 0 is read. If the clause matches several rows, whichever the server returns
            ' first is used, since no ORDER BY is given.
            typDG_UNIDInfo = Populate_DG_UNIDInfo(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDG_UNIDInfo
    End Function
#End Region

#Region "Advanced Text Box"
    Public Function GetFullClassDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal typConnection As clsConnectionVars, Optional ByRef sDGClass As String = "", Optional ByRef lDGClassID As Long = 0) As Boolean
        ' **************************************************************************************************************
        ' Name:         GetFullClassDetails
        '
        ' Description:  Populates the UNID and Proper Shipping numbers along with the DG Class and ID
        '
        ' **************************************************************************************************************
        Try
            Dim sSQL As String = ""

            sSQL += " SELECT "
            sSQL += "  UNID.[ID] "
            sSQL += ", [UNIDText] "
            sSQL += ", [DGClassID] "
            sSQL += ", [DGClassText] "
            sSQL += ", PRM.[Code] as [DGClass] "
            sSQL += ", PRM.Description AS [DGClassDesc] "
            sSQL += ", [DGProperShippingDescription] "
            sSQL += ", UNID.[Active] "
            sSQL += ", UNID.[LastUpdated] "
            sSQL += ", UNID.[LastUserID] "
            sSQL += " FROM [DG_UNIDInfo] UNID "
            ' The LEFT JOIN keeps UN rows whose DGClassID has no DG_CLASS parameter. DGClass and
            ' DGClassDesc are NULL for those rows.
            sSQL += " LEFT JOIN [Param] PRM ON UNID.DGClassID = PRM.ID AND PRM.[Param]='DG_CLASS' "

            ' Each search mode reads a different ByRef input: ID uses lID, Code uses sCode, and
            ' Description uses sDescription. Code and description matches are exact.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL += " WHERE UNID.[ID] = " & lID
            Else
                sSQL += " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL += " [UNIDText] = " & typConnection.dbcConnector.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL += " DGProperShippingDescription = " & typConnection.dbcConnector.Str2SQL(sDescription)
                End Select
            End If

            Dim dtsDataset As DataSet
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    'no record(s) found, return nothing found
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    ' With several matches, none of the ByRef outputs are changed.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then
                        'choose from many records
                        Return False
                    Else
                        'only one record return
                        sCode = dtsDataset.Tables(0).Rows(0).Item("UNIDText")
                        ' The outputs are ByRef, so the caller's variables receive the found
                        ' record's values.
                        sDescription = dtsDataset.Tables(0).Rows(0).Item("DGProperShippingDescription")
                        ' lID is overwritten with the found ID, including when the search was by
                        ' code or description.
                        lID = dtsDataset.Tables(0).Rows(0).Item("ID")
                        ' sDGClass comes from DGClassText on the UN row, not from the joined
                        ' parameter code.
                        sDGClass = dtsDataset.Tables(0).Rows(0).Item("DGClassText")
                        lDGClassID = dtsDataset.Tables(0).Rows(0).Item("DGClassID")
                        Return True
                    End If
            End Select

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, Excep, MsgBoxStyle.Critical)

        End Try
        Return False
    End Function

    ''' <summary>
    ''' This is the interface entry point. It builds the connection structure from the handler on
    ''' every call. The DG class outputs of GetFullClassDetails are not passed back through this
    ''' signature.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim typConnection As clsConnectionVars : Dim clsManageParameters As New ManageParameters.clsManageParameters
            clsManageParameters.CentralHandler = chlHandler : typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, clsManageParameters)
            Return GetFullClassDetails(lID, sCode, sDescription, sSearch1, sSearch2, eSearch, typConnection)
        Catch ex As Exception
            'Error
            chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    Public Shared Function MakeUNID(ByVal lUNID As Long) As String
        Dim sUNID As String
        ' The number is padded to at least four digits, so 3 gives "UN 0003" and 1203 gives "UN
        ' 1203". Values above 9999 keep all their digits.
        sUNID = "UN " & lUNID.ToString("0000")
        Return sUNID
    End Function

    Public Shared Function MakeUNID(ByVal sUNIDText As String) As String
        ' Any form GetIDFromUNID accepts is normalised. For example, "un1203" and "UN.1203" both
        ' give "UN 1203".
        Return MakeUNID(GetIDFromUNID(sUNIDText))
    End Function

    Public Shared Function GetIDFromUNID(ByVal sUNIDString As String) As Long
        Dim sb1 As New System.Text.StringBuilder
        ' The text is lowercased first so that the Replace calls remove both upper- and lower-case
        ' u and n. A Nothing argument throws at ToLower.
        sb1.Append(sUNIDString.ToLower)
        sb1.Replace("u", "")
        sb1.Replace("n", "")
        ' Every u, n, dot and space is removed wherever it appears, not only in a prefix. Removing
        ' dots means "12.5" becomes 125.
        sb1.Replace(".", "")
        sb1.Replace(" ", "")
        ' Val reads leading digits and stops at the first other character. "UN 1203" gives 1203,
        ' "12a3" gives 12, and "" or text with no leading digits gives 0.
        Return Val(sb1.ToString)
    End Function
#End Region

End Class
