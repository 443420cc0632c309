' Maps cost centres in a child company's database to cost centres on the parent by reading and
' writing rows of the ChildCostCentreMapping table. The GetSQL_ functions only build statement
' text. The save and update functions run that text through a database connector, and
' GetChildCostCentreMapping joins the SELECT builder to Populate_ChildCostCentreMapping to turn
' the first result row into a cls_ChildCostCentreMapping. Errors go to the connection's error
' handler instead of being thrown, so callers see failure only as a False return, a default object
' or a logging statement in place of the SQL. SaveChildCostCentreMapping holds two transactions at
' once: one on the parent connection and one on a second connection it opens to the child
' database.
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsChildCostCentreMapping


    ''' <summary>
    ''' Copies row lRow of the view into a new mapping object. When the view has no more than lRow
    ''' rows (for example lRow 0 on an empty view), it returns a default object with no fields set.
    ''' OrigCostCentreID is the alias added by GetSQL_ChildCostCentreMapping, so the view must come
    ''' from that query or carry that column.
    ''' </summary>
    Public Shared Function Populate_ChildCostCentreMapping(ByVal dtvView As DataView, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_ChildCostCentreMapping
        Dim typChildCostCentreMapping As New cls_ChildCostCentreMapping

        Try  'Errorhandled
            'Populate_ChildCostCentreMapping user structure
            ' with values in each dataview row

            If dtvView Is Nothing OrElse dtvView.Table Is Nothing Then
                ' A missing view or table is reported with the connector's last stored error
                ' instead of an exception raised here.
                typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                If dtvView.Count > lRow Then
                    With dtvView(CInt(lRow))
                        ' CLng on a DBNull value throws, so every column read below except
                        ' LastUpdated must be non-null. A throw lands in the Catch, and the partly
                        ' filled object is still returned.
                        typChildCostCentreMapping.ID = CLng(.Item("ID"))
                        typChildCostCentreMapping.CompanyChildID = CLng(.Item("CompanyChildID"))
                        typChildCostCentreMapping.ChildCostCentreID = CLng(.Item("ChildCostCentreID"))
                        typChildCostCentreMapping.ChildCostCentreCode = .Item("ChildCostCentreCode").ToString
                        typChildCostCentreMapping.ChildCostCentreDesc = .Item("ChildCostCentreDesc").ToString
                        typChildCostCentreMapping.CostCentreID = CLng(.Item("CostCentreID"))
                        typChildCostCentreMapping.LastUserID = CLng(.Item("LastUserID"))
                        ' LastUpdated is the only column checked for DBNull; when it is null the
                        ' field keeps its default.
                        If IsDBNull(.Item("LastUpdated")) = False Then
                            typChildCostCentreMapping.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        ' Keeping the loaded cost centre ID lets SaveChildCostCentreMapping tell
                        ' whether CostCentreID was changed.
                        typChildCostCentreMapping._OrigCostCentreID = CLng(.Item("OrigCostCentreID"))
                    End With
                End If 'If dtvView.Count > lRow Then
            End If 'dtvView Is Nothing OrElse dtvView.Table Is Nothing 
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), ex, MsgBoxStyle.Critical)
        End Try
        Return typChildCostCentreMapping
    End Function

    ''' <summary>
    ''' Runs the ID-keyed UPDATE with no transaction and returns the connector's success flag. A
    ''' failure is reported, not thrown.
    ''' </summary>
    Public Shared Function UpdateChildCostCentreMapping(ByVal typChildCostCentreMapping As cls_ChildCostCentreMapping, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnSuccess As Boolean = False

        Try  'Errorhandled
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_ChildCostCentreMapping(typChildCostCentreMapping, typConnection)

            blnSuccess = typConnection.dbcConnector.ExecSQL(sSQL)


            If blnSuccess = False Then
                typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), ex, MsgBoxStyle.Critical)
        End Try
        Return blnSuccess
    End Function

    ''' <summary>
    ''' Upserts a mapping keyed on CompanyChildID plus ChildCostCentreID in one batch. It inserts
    ''' when no row matches; otherwise it refreshes only the code and description and leaves
    ''' CostCentreID as stored. The batch runs on the supplied connector, while the INSERT text is
    ''' built with the connector held in typConnection.
    ''' </summary>
    Public Shared Function SaveChildCostCentreMappingFromChild(ByVal typChildCostCentreMapping As cls_ChildCostCentreMapping, ByVal dbcConnector As iDatabaseInterface, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnSuccess As Boolean = False

        Try  'Errorhandled
            Dim sSQL As String = ""
            With typChildCostCentreMapping
                sSQL = " IF NOT EXISTS(SELECT ID FROM ChildCostCentreMapping WHERE CompanyChildID = " & .CompanyChildID
                sSQL &= " AND ChildCostCentreID = " & .ChildCostCentreID & " ) " & vbCrLf
                sSQL &= " BEGIN " & vbCrLf
                ' If the insert builder fails it returns the LogCriticalError EXEC, and that
                ' statement runs in this branch in place of an insert.
                sSQL &= GetSQL_Insert_ChildCostCentreMapping(typChildCostCentreMapping, typConnection) & vbCrLf
                sSQL &= " END ELSE "
                sSQL &= " BEGIN " & vbCrLf
                sSQL &= "   UPDATE ChildCostCentreMapping SET ChildCostCentreCode = " & dbcConnector.Str2SQL(.ChildCostCentreCode)
                sSQL &= "   , ChildCostCentreDesc = " & dbcConnector.Str2SQL(.ChildCostCentreDesc)
                sSQL &= "   WHERE CompanyChildID = " & .CompanyChildID & " AND ChildCostCentreID = " & .ChildCostCentreID & vbCrLf
                sSQL &= " END "

                blnSuccess = dbcConnector.ExecTransaction(sSQL)
            End With

        Catch ex As Exception
            ' This rollback covers an exception raised while building or running the batch.
            dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), ex, MsgBoxStyle.Critical)
        End Try
        Return blnSuccess
    End Function

    ''' <summary>
    ''' Saves edited mappings on the parent. For each mapping whose cost centre changed, it also
    ''' clears RequiresApproval on the matching cost centre in the child database. Both connections
    ''' hold open transactions through the loop, and a failure at any step rolls both back. Commits
    ''' run parent first, then child.
    ''' </summary>
    Public Shared Function SaveChildCostCentreMapping(ByVal typCompanyChild As cls_CompanyChild, ByVal lstCostCentreMappings As List(Of cls_ChildCostCentreMapping), ByVal typConnection As clsConnectionVars) As Boolean
        Dim dbChild As New DBConnector.SQLServer
        Try  'Errorhandled
            Dim i As Integer
            Dim sSQL As String = ""
            Dim sDecPassword As String = ""

            ' sDecPassword is passed to Decrypt before being used as the child login password.
            Dim cpt As New CommonLibrary.Encryption("CommonLibrary.Encryption")

            With typCompanyChild
                sDecPassword = .Password
                cpt.Decrypt(sDecPassword)
                ' If the connection fails, a warning shows the child connector's error message and
                ' False is returned before either transaction starts.
                If dbChild.OpenConnection(.IPAddress, CStr(.PortNumber), .DatabaseName, .UserName, sDecPassword) = False Then
                    typConnection.chlHandler.MLMsg_Handler("clsChildCostCentreMapping", MsgBoxStyle.Exclamation, dbChild.GetErrorException.Message)
                    Return False
                    Exit Function
                Else
                    ' If the child transaction cannot start, the child connection is closed and no
                    ' parent transaction is begun.
                    If dbChild.BeginTransaction = False Then dbChild.CloseDatabase() : Return False : Exit Function
                End If
            End With

            ' The parent transaction starts only after the child one, so a failure here must also
            ' roll back and close the child.
            If typConnection.dbcConnector.BeginTransaction = False Then dbChild.RollbackTransaction() : dbChild.CloseDatabase() : Return False : Exit Function

            Dim blnSuccess As Boolean
            '6.	Save the changes to the CostCentre Mappings on the parent
            For i = 0 To lstCostCentreMappings.Count - 1

                ' blnSuccess keeps its default False when the list is empty, so an empty list
                ' skips both commits, rolls both sides back and returns False.
                sSQL = GetSQL_Update_ChildCostCentreMapping(lstCostCentreMappings(i), typConnection)
                blnSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                If blnSuccess = False Then Exit For

                Dim typChildCostCentreMapping As cls_ChildCostCentreMapping = lstCostCentreMappings(i)
                With typChildCostCentreMapping
                    ' The child update runs only when CostCentreID differs from the loaded
                    ' _OrigCostCentreID. For example, an original of 5 changed to 7 updates the
                    ' child, while a mapping left at 5 only updates the parent row.
                    If blnSuccess = True And .CostCentreID <> ._OrigCostCentreID Then
                        'update child
                        sSQL = "UPDATE FMS_GL_CostCentre SET RequiresApproval = 0 WHERE ID = " & .ChildCostCentreID
                        blnSuccess = dbChild.ExecTransaction(sSQL)
                        If blnSuccess = False Then Exit For
                    End If
                End With

            Next

            ' Each commit runs only if everything before it succeeded; the first False skips any
            ' later commit.
            If blnSuccess = True Then blnSuccess = typConnection.dbcConnector.CommitTransaction
            If blnSuccess = True Then blnSuccess = dbChild.CommitTransaction
            If blnSuccess = False Then
                dbChild.RollbackTransaction()
                typConnection.dbcConnector.RollbackTransaction()
                ' Only an error held by the parent connector is reported here. A failure on the
                ' child side alone is rolled back without a message.
                If typConnection.dbcConnector.GetErrorException Is Nothing = False Then
                    typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If
            dbChild.CloseDatabase()
            Return blnSuccess
        Catch ex As Exception
            ' The exception path rolls back both transactions and closes the child connection
            ' before returning False.
            dbChild.RollbackTransaction()
            dbChild.CloseDatabase()
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT for every mapping column except ID and stamps LastUpdated with the server's
    ''' getdate(). Text values pass through Str2SQL; numeric values are concatenated directly.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ChildCostCentreMapping(ByVal typChildCostCentreMapping As cls_ChildCostCentreMapping, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try  'Errorhandled

            With typChildCostCentreMapping
                sSQL = " INSERT INTO [ChildCostCentreMapping] "
                sSQL &= " ( "
                sSQL &= "  [CompanyChildID] "
                sSQL &= ", [ChildCostCentreID] "
                sSQL &= ", [ChildCostCentreCode] "
                sSQL &= ", [ChildCostCentreDesc] "
                sSQL &= ", [CostCentreID] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [LastUpdated] "
                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .CompanyChildID
                sSQL &= ", " & .ChildCostCentreID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ChildCostCentreCode)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ChildCostCentreDesc)
                sSQL &= ", " & .CostCentreID
                sSQL &= ", " & .LastUserID
                sSQL &= ", getdate() "
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On failure the returned text becomes an EXEC of LogCriticalError with the method
            ' name, so code that executes the string logs the error instead of writing.
            sSQL = "EXEC LogCriticalError '" & CStr(Reflection.MethodBase.GetCurrentMethod.Name) & "'"
            typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Rewrites every column of the row whose ID matches the object's ID, including CompanyChildID
    ''' and ChildCostCentreID. An object with a default ID of 0 targets ID 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_ChildCostCentreMapping(ByVal typChildCostCentreMapping As cls_ChildCostCentreMapping, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try  'Errorhandled

            With typChildCostCentreMapping
                sSQL = " UPDATE [ChildCostCentreMapping] "
                sSQL &= " SET "
                sSQL &= "  [CompanyChildID] = " & .CompanyChildID
                sSQL &= ", [ChildCostCentreID] = " & .ChildCostCentreID
                sSQL &= ", [ChildCostCentreCode] = " & typConnection.dbcConnector.Str2SQL(.ChildCostCentreCode)
                sSQL &= ", [ChildCostCentreDesc] = " & typConnection.dbcConnector.Str2SQL(.ChildCostCentreDesc)
                sSQL &= ", [CostCentreID] = " & .CostCentreID
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= ", [LastUpdated] = getdate() "

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & CStr(Reflection.MethodBase.GetCurrentMethod.Name) & "'"
            typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE that removes one row selected by ID only.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ChildCostCentreMapping(ByVal typChildCostCentreMapping As cls_ChildCostCentreMapping, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try  'Errorhandled
            sSQL = " DELETE [ChildCostCentreMapping] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typChildCostCentreMapping.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & CStr(Reflection.MethodBase.GetCurrentMethod.Name) & "'"
            typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended straight after the joins, so the caller must supply the leading
    ''' keyword, e.g. " WHERE ChildCostCentreMapping.ID = 3".
    ''' </summary>
    Public Shared Function GetSQL_ChildCostCentreMapping(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try  'Errorhandled

            sSQL = " SELECT "
            sSQL &= "  [ChildCostCentreMapping].[ID] "
            sSQL &= ", [ChildCostCentreMapping].[CompanyChildID] "
            sSQL &= ", [ChildCostCentreMapping].[ChildCostCentreID] "
            sSQL &= ", [ChildCostCentreMapping].[ChildCostCentreCode] "
            sSQL &= ", [ChildCostCentreMapping].[ChildCostCentreDesc] "
            sSQL &= ", [ChildCostCentreMapping].[CostCentreID] "
            sSQL &= ", [ChildCostCentreMapping].[LastUserID] "
            sSQL &= ", [ChildCostCentreMapping].[LastUpdated] "
            ' The parent cost centre's code and description are selected in the current language
            ' through the ML field helper, relying on the two left joins below.
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "FMS_GL_CostCentre", "FMS_GL_CostCentre_ML", "CostCentreCode")
            sSQL &= ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "FMS_GL_CostCentre", "FMS_GL_CostCentre_ML", "CostCentreDesc")
            ' CostCentreID is selected a second time as OrigCostCentreID so Populate can record
            ' the value as it was loaded.
            sSQL &= ", [ChildCostCentreMapping].[CostCentreID] AS [OrigCostCentreID] "
            sSQL &= " FROM [ChildCostCentreMapping] "
            ' Left joins keep mapping rows whose cost centre or translation is missing. The
            ' language filter sits in the join condition so it does not drop those rows.
            sSQL &= " LEFT JOIN FMS_GL_CostCentre ON FMS_GL_CostCentre.ID = ChildCostCentreMapping.CostCentreID "
            sSQL &= " LEFT JOIN FMS_GL_CostCentre_ML ON (FMS_GL_CostCentre_ML.GL_CostCentreID = FMS_GL_CostCentre.ID "
            sSQL &= " AND FMS_GL_CostCentre_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            sSQL &= sCondition


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & CStr(Reflection.MethodBase.GetCurrentMethod.Name) & "'"
            typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Returns the first row matching the search clause, or a default object when nothing matches.
    ''' </summary>
    Public Shared Function GetChildCostCentreMapping(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ChildCostCentreMapping
        Dim typChildCostCentreMapping As New cls_ChildCostCentreMapping
        Try  'Errorhandled
            Dim sSQL As String = ""
            Dim dsDataSet As DataSet
            Dim dtvView As New DataView

            sSQL = clsChildCostCentreMapping.GetSQL_ChildCostCentreMapping(typConnection, sSearchClause)

            dsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' When the connector returns -1 for the dataset, the view stays a new DataView with no
            ' table. Populate then takes its Nothing branch and reports the connector's last
            ' error.
            If typConnection.dbcConnector.DatasetIsEmpty(dsDataSet) <> -1 Then
                dtvView = New DataView(dsDataSet.Tables(0))
            End If

            ' Populate ChildCostCentreMapping with the details of the current row 
            typChildCostCentreMapping = clsChildCostCentreMapping.Populate_ChildCostCentreMapping(dtvView, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(CStr(Reflection.MethodBase.GetCurrentMethod.Name), ex, MsgBoxStyle.Critical)
        End Try
        Return typChildCostCentreMapping
    End Function

End Class
