' Maps the FMS_GL_MappingHeader table to and from in-memory header objects by building SELECT,
' INSERT, UPDATE and DELETE text through string concatenation and running it on the connector held
' in clsConnectionVars. Reads go from GetFMS_GL_MappingHeader to GetSQL_FMS_GL_MappingHeader, then
' through the connector's dataset into Populate_FMS_GL_MappingHeader, which fills one header from
' one row. SaveGLMapping writes a header and its detail lines inside one transaction and commits
' only when every statement succeeds. Errors go to the connection's handler instead of being
' thrown, so callers see a default object, False, or a logging command string. Two field-only
' classes hold the header and its string-keyed detail lines.
Option Strict On
Option Explicit On

Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.clsCentralHandler
Imports System.Windows.Forms
Imports ICS_Enums.CommonLibrary
Imports DBConnector.clsDBConnectionEnums
Imports DBConnector
Imports System.Reflection
Imports ManageParameters
Imports ICS_Enums

Public Class clsGLMappingHeader

    ''' <summary>
    ''' Fills a new header from row lRow of the first table. When the dataset is empty or reports an
    ''' error, the header keeps its defaults, such as ID 0, and callers can tell this case only by
    ''' that ID. lRow goes through CInt, so a value above the Int32 range throws and is handled by
    ''' the catch.
    ''' </summary>
    Public Shared Function Populate_FMS_GL_MappingHeader(ByVal dtsDataset As DataSet,
                                             ByVal typConnection As clsConnectionVars,
                                             Optional ByVal lRow As Long = 0) As cls_FMS_GLMappingHeader

        Dim FMS_GL_MappingHeader As New cls_FMS_GLMappingHeader
        Dim dtrDR As DataRow 'Data Reader ROW

        Try

            ' DatasetIsEmpty gives three results. Error reports the connector's stored exception,
            ' False means rows exist, and the remaining case leaves the header at its defaults.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                       typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    dtrDR = dtsDataset.Tables(0).Rows(CInt(lRow))

                    FMS_GL_MappingHeader.ID = CLng(dtrDR("ID"))
                    FMS_GL_MappingHeader.GLMappingTypeID = CLng(dtrDR("GLMappingTypeID"))
                    FMS_GL_MappingHeader.TypeDescription = dtrDR("TypeDescription").ToString
                    FMS_GL_MappingHeader.Notes = dtrDR("Notes").ToString
                    ' Only LastUpdated is tested for DBNull. A null in any numeric or date column
                    ' makes CLng or CDate throw, and the catch then returns a header filled only
                    ' up to that column.
                    If Not IsDBNull(dtrDR("LastUpdated")) Then FMS_GL_MappingHeader.LastUpdated = CDate(dtrDR("LastUpdated"))
                    FMS_GL_MappingHeader.LastUpdatedByID = CLng(dtrDR("LastUpdatedByID"))
                    FMS_GL_MappingHeader.CreatedByID = CLng(dtrDR("CreatedByID"))
                    FMS_GL_MappingHeader.CreatedDate = CDate(dtrDR("CreatedDate"))

                    dtrDR = Nothing

                Case Else
                    'Return nothing
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return FMS_GL_MappingHeader

    End Function

    ''' <summary>
    ''' Runs the UPDATE directly with ExecSQL, outside any transaction. When the result is False,
    ''' the connector's stored exception is passed to the handler.
    ''' </summary>
    Public Shared Function UpdateFMS_GL_MappingHeader(ByVal typFMS_GL_MappingHeader As cls_FMS_GLMappingHeader,
                                        ByVal typConnection As clsConnectionVars) As Boolean

        Dim bln_RetVal As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_FMS_GL_MappingHeader(typFMS_GL_MappingHeader, typConnection)
            bln_RetVal = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bln_RetVal Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                       typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bln_RetVal

    End Function

    ''' <summary>
    ''' Runs the INSERT without reading back the identity, so the passed header keeps its old ID.
    ''' SaveGLMapping is the path that captures the new ID.
    ''' </summary>
    Public Shared Function InsertFMS_GL_MappingHeader(ByVal typFMS_GL_MappingHeader As cls_FMS_GLMappingHeader,
                                        ByVal typConnection As clsConnectionVars) As Boolean

        Dim bln_RetVal As Boolean = False

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_FMS_GL_MappingHeader(typFMS_GL_MappingHeader, typConnection)
            bln_RetVal = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bln_RetVal Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                       typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bln_RetVal

    End Function

    ''' <summary>
    ''' Numeric fields are concatenated unquoted and text fields go through Str2SQL. LastUpdated
    ''' comes from the server's getdate(), and CreatedDate is not in the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FMS_GL_MappingHeader(ByVal typFMS_GL_MappingHeader As cls_FMS_GLMappingHeader,
                                                ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typFMS_GL_MappingHeader
                sSQL = " INSERT INTO [FMS_GL_MappingHeader] "
                sSQL &= " ( "
                sSQL &= "  [GLMappingTypeID] "

                sSQL &= ", [TypeDescription] "
                sSQL &= ", [Notes] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUpdatedByID] "
                sSQL &= ", [CreatedByID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .GLMappingTypeID 'Can't be input as a string so we don't add single ticks

                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TypeDescription)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", getdate() "
                ' LastUpdatedByID fills both the LastUpdatedByID and CreatedByID columns, and the
                ' object's CreatedByID is not read. For example, LastUpdatedByID 12 with
                ' CreatedByID 0 writes 12 to both columns.
                sSQL &= ", " & .LastUpdatedByID
                sSQL &= ", " & .LastUpdatedByID
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On an exception, the returned text becomes an EXEC LogCriticalError call naming this
            ' method, so a caller that executes the result runs that call instead of a half-built
            ' statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Rewrites every editable column of the single row whose ID matches, stamps LastUpdated on the
    ''' server, and leaves both Created columns unchanged.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_GL_MappingHeader(ByVal typFMS_GL_MappingHeader As cls_FMS_GLMappingHeader,
                                                ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typFMS_GL_MappingHeader
                sSQL = " UPDATE [FMS_GL_MappingHeader] "
                sSQL &= " SET "
                sSQL &= "  [GLMappingTypeID] = " & .GLMappingTypeID
                sSQL &= ", [TypeDescription] = " & typConnection.dbcConnector.Str2SQL(.TypeDescription)
                sSQL &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [LastUpdatedByID] = " & .LastUpdatedByID

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Removes only the header row with the matching ID. Detail rows are deleted separately,
    ''' through clsGLMappingDetail.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_GL_MappingHeader(ByVal typFMS_GL_MappingHeader As cls_FMS_GLMappingHeader,
                                            ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FMS_GL_MappingHeader] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFMS_GL_MappingHeader.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended directly after the table name with no separator, so it must begin
    ''' with a space and a keyword, as in " WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FMS_GL_MappingHeader(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "

            sSQL &= ", [GLMappingTypeID] "
            sSQL &= ", [TypeDescription] "
            sSQL &= ", [Notes] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUpdatedByID] "
            sSQL &= ", [CreatedDate] "
            sSQL &= ", [CreatedByID] "
            sSQL &= " FROM [FMS_GL_MappingHeader] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Turns the ID into a WHERE clause and passes it to the string overload. For example, 5
    ''' becomes " WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetFMS_GL_MappingHeader(ByVal lFMS_GL_MappingHeaderID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_GLMappingHeader

        Dim typFMS_GL_MappingHeader As New cls_FMS_GLMappingHeader

        Try
            typFMS_GL_MappingHeader = GetFMS_GL_MappingHeader(" WHERE [ID] = " & lFMS_GL_MappingHeaderID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_GL_MappingHeader

    End Function

    ''' <summary>
    ''' Only row 0 of the result is mapped, even if the clause matches several rows. A clause that
    ''' matches nothing gives a default header.
    ''' </summary>
    Public Shared Function GetFMS_GL_MappingHeader(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_GLMappingHeader

        Dim typFMS_GL_MappingHeader As New cls_FMS_GLMappingHeader

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FMS_GL_MappingHeader(typConnection, sSearchClause)
            typFMS_GL_MappingHeader = Populate_FMS_GL_MappingHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFMS_GL_MappingHeader

    End Function

    ''' <summary>
    ''' Saves the header and its details as one unit. The header's database ID is returned through
    ''' the ByRef lGLMappingID, and the Boolean result is the commit outcome.
    ''' </summary>
    Public Shared Function SaveGLMapping(ByVal typGLMapping As cls_FMS_GLMappingHeader, ByRef lGLMappingID As Long, ByVal eMode As enumFormOpeningMode, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bln_RetVal As Boolean = False

        Try

            Dim sSQL As String = ""
            Dim blnOK As Boolean = False
            Dim db As iDatabaseInterface = typConnection.dbcConnector
            blnOK = db.BeginTransaction

            ' An ID above zero marks an existing row. It is updated and all of its detail rows are
            ' deleted, so the loop below can reinsert the current set. Any other ID inserts a new
            ' header. For example, header 7 with three details updates row 7, deletes the details
            ' of 7, and then inserts three details with GL_MappingHeaderID 7.
            If typGLMapping.ID > 0 Then
                sSQL = GetSQL_Update_FMS_GL_MappingHeader(typGLMapping, typConnection) & vbNewLine & vbNewLine

                blnOK = db.ExecTransaction(sSQL)
                If blnOK Then
                    lGLMappingID = typGLMapping.ID
                    ' The delete statement is built from lGLMappingID, so it must come after the
                    ' assignment above.
                    sSQL = clsGLMappingDetail.GetSQL_Delete_FMS_GL_MappingDetail(lGLMappingID, typConnection)
                    blnOK = db.ExecTransaction(sSQL)
                End If
            Else
                sSQL = GetSQL_Insert_FMS_GL_MappingHeader(typGLMapping, typConnection) & vbNewLine & vbNewLine
                blnOK = db.ExecTransaction(sSQL)
                ' Identity is read immediately after the header insert, before any detail insert
                ' replaces it. The header object's own ID is not updated; only lGLMappingID
                ' receives the new value.
                If blnOK Then lGLMappingID = db.Identity
            End If
            If blnOK Then
                ' This is a second reference to the same header object, not a copy, so both names
                ' reach the same detail dictionary.
                Dim typGLMappingHeader As cls_FMS_GLMappingHeader = typGLMapping

                ' Each detail gets the header ID before its INSERT is built, and afterwards its ID
                ' is set to the new identity. These assignments change the caller's detail objects
                ' in place and are not undone if the transaction later rolls back. Only values
                ' change during the loop, never keys, so enumerating Keys stays valid.
                For Each strKey As String In typGLMappingHeader.GLMappingDetail.Keys
                    typGLMapping.GLMappingDetail(strKey).GL_MappingHeaderID = lGLMappingID
                    sSQL = clsGLMappingDetail.GetSQL_Insert_FMS_GL_MappingDetail(typGLMappingHeader.GLMappingDetail(strKey), typConnection)
                    blnOK = typConnection.dbcConnector.ExecTransaction(sSQL)
                    ' The first failed insert stops the loop with blnOK False, which leads to the
                    ' rollback below.
                    If Not blnOK Then Exit For
                    typGLMapping.GLMappingDetail(strKey).ID = typConnection.dbcConnector.Identity
                Next

                typGLMappingHeader = Nothing
            End If
            ' The commit runs only if every statement succeeded, and the commit's own result
            ' becomes the return value.
            If blnOK Then
                blnOK = db.CommitTransaction
            Else
                db.RollbackTransaction()
            End If
            bln_RetVal = blnOK
            db = Nothing

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bln_RetVal

    End Function

    ''' <summary>
    ''' Returns a cls_Param with only ID set, or a default one if nothing matches. sGLMappingCode is
    ''' appended right after "FROM Param" with no separator, so it must begin with a space, as in "
    ''' WHERE ...". TOP 1 keeps whichever row the server returns first.
    ''' </summary>
    Public Shared Function GetGLMappingCodeIDFromParam(ByVal sGLMappingCode As String, ByVal typConnection As clsConnectionVars) As cls_Param

        Dim typCode As New cls_Param

        Try
            Dim sSQL As String = ""

            sSQL = "SELECT TOP 1 ID AS ID"
            sSQL &= " FROM Param"
            sSQL &= sGLMappingCode

            Dim dbsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dbsDataSet)

                ' An empty result matches neither case, so typCode.ID keeps its default.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False

                    Dim dtrRow As DataRow

                    dtrRow = dbsDataSet.Tables(0).Rows(0)
                    typCode.ID = CLng(dtrRow("ID"))
                    dtrRow = Nothing

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typCode


    End Function

End Class

''' <summary>
''' Holds one mapping line. GL_MappingHeaderID and ID are overwritten by SaveGLMapping when the line
''' is saved.
''' </summary>
Public Class cls_FMS_GLMappingDetail

    Public ID As Long
    Public GL_MappingHeaderID As Long
    Public GL_LocationID As Long
    Public GL_AccountID As Long

    Public Extrend_GL_Loc As String = ""
    Public Extrend_GL_Acct As String = ""

    Public GLMappingLinesNotes As String = ""

    ''' <summary>
    ''' MemberwiseClone copies every field. All fields are Long or String, and strings are
    ''' immutable, so changing the copy's fields never changes the original. If the clone throws,
    ''' the fresh default instance is returned.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_GLMappingDetail

        Dim typNewEntity As New cls_FMS_GLMappingDetail
        Try

            typNewEntity = DirectCast(MemberwiseClone(), cls_FMS_GLMappingDetail)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typNewEntity

    End Function

End Class


''' <summary>
''' Holds one header row plus its detail lines, keyed by string. SaveGLMapping writes those lines in
''' dictionary order.
''' </summary>
Public Class cls_FMS_GLMappingHeader

    Public ID As Long

    Public GLMappingTypeID As Long
    Public TypeDescription As String = ""
    Public Notes As String = ""

    Public LastUpdated As Date
    Public LastUpdatedByID As Long
    Public CreatedDate As Date
    Public CreatedByID As Long

    Public GLMappingDetail As New Dictionary(Of String, cls_FMS_GLMappingDetail)


    ''' <summary>
    ''' If MemberwiseClone throws, the caller gets the fresh default header instead of a copy.
    ''' </summary>
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_GLMappingHeader

        Dim typNewEntity As New cls_FMS_GLMappingHeader
        Try

            typNewEntity = DirectCast(MemberwiseClone(), cls_FMS_GLMappingHeader)
            ' The shallow copy would share the original dictionary, so the clone gets its own
            ' dictionary and adding or removing keys on one does not affect the other. The detail
            ' objects themselves are shared, so a field change on a detail, such as the IDs set by
            ' SaveGLMapping, shows in both.
            typNewEntity.GLMappingDetail = New Dictionary(Of String, cls_FMS_GLMappingDetail)
            With typNewEntity
                For Each strKey As String In GLMappingDetail.Keys
                    .GLMappingDetail.Add(strKey, GLMappingDetail(strKey))
                Next
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typNewEntity

    End Function

End Class
