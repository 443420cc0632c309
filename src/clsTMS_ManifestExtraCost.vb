' Maps rows of the TMS_ManifestExtraCost table to and from cls_TMS_ManifestExtraCost objects by
' building SQL text and running it through the connection's dbcConnector. Reads go from
' GetSQL_TMS_ManifestExtraCost (a select joined to the charge and unit-of-measure lookups in the
' current language) to GetDataSet, then either to Populate_TMS_ManifestExtraCost for one object or
' straight back as a dataset for a whole manifest. Writes use the insert and update builders, and
' SaveManifestExtraCosts replaces a manifest's whole set by deleting its rows and re-inserting
' every cost in one batch. Errors are passed to chlHandler.Err_Handler and not rethrown here, so
' callers get a default object, False, Nothing or a logging statement.
Imports System.Reflection
Imports System.Globalization

Public Class clsTMS_ManifestExtraCost

    ''' <summary>
    ''' Copies row lRow of the first table into a new object. ChargeCode, PricingCodeID, UOMCode and
    ''' ApplyFuelLevy exist only in the joined select from GetSQL_TMS_ManifestExtraCost, so the
    ''' dataset must carry those columns. On an empty dataset or any error the freshly constructed
    ''' object is returned with its default values.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestExtraCost(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ManifestExtraCost

        '---------------------------------------------------------------------
        ' Populates class from dataset
        '---------------------------------------------------------------------
        Dim dtrDataRow As DataRow
        Dim typTMS_ManifestExtraCost As New cls_TMS_ManifestExtraCost

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.True
                    ' Do Nothing - No data returned
                Case DBConnector.TrueFalseErrorType.False
                    ' An lRow beyond the row count throws here, and the Catch then returns the
                    ' still-empty object.
                    dtrDataRow = dtsDataset.Tables(0).Rows(lRow)
                    ' These fields are assigned straight from Item, so a DBNull in any of them
                    ' throws and leaves this and all later fields unset.
                    typTMS_ManifestExtraCost.ID = dtrDataRow.Item("ID")
                    typTMS_ManifestExtraCost.ManifestID = dtrDataRow.Item("ManifestID")
                    typTMS_ManifestExtraCost.ChargeID = dtrDataRow.Item("ChargeID")
                    typTMS_ManifestExtraCost.UOMID = dtrDataRow.Item("UOMID")
                    ' ToString turns a DBNull description into an empty string instead of failing.
                    typTMS_ManifestExtraCost.Description = dtrDataRow.Item("Description").ToString()
                    typTMS_ManifestExtraCost.Quantity = dtrDataRow.Item("Quantity")
                    typTMS_ManifestExtraCost.Rate = dtrDataRow.Item("Rate")
                    typTMS_ManifestExtraCost.Total = dtrDataRow.Item("Total")
                    typTMS_ManifestExtraCost.Override = dtrDataRow.Item("Override")
                    ' These four columns come from LEFT JOINs and are NULL when no lookup row
                    ' matches.
                    typTMS_ManifestExtraCost._ChargeCode = dtrDataRow.Item("ChargeCode").ToString()
                    ' Val on the string form gives a number even for NULL, for example "12" gives
                    ' 12 and an empty string gives 0.
                    typTMS_ManifestExtraCost._PricingCodeID = Val(dtrDataRow.Item("PricingCodeID").ToString)
                    typTMS_ManifestExtraCost._UOMCode = dtrDataRow.Item("UOMCode").ToString
                    typTMS_ManifestExtraCost._ApplyFuelLevy = Val(dtrDataRow.Item("ApplyFuelLevy").ToString)
                    dtrDataRow = Nothing

                ' The connector reported a failure rather than an empty result, so its stored
                ' exception is passed on.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (typTMS_ManifestExtraCost)

    End Function

    ''' <summary>
    ''' Builds the UPDATE text and runs it with ExecSQL. The result is ExecSQL's own flag, or False
    ''' when an exception occurs before it is set.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestExtraCost(ByVal typTMS_ManifestExtraCost As cls_TMS_ManifestExtraCost, ByVal typConnection As clsConnectionVars) As Boolean

        '---------------------------------------------------------------------
        ' Pass class containing record to update
        '---------------------------------------------------------------------

        Dim blnSuccess As Boolean = False

        Try

            Dim sSQL As String = ""
            ' If the builder failed, sSQL holds the LogCriticalError call, and that is what gets
            ' executed here in place of the update.
            sSQL = GetSQL_Update_TMS_ManifestExtraCost(typTMS_ManifestExtraCost, typConnection)
            blnSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not blnSuccess Then typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (blnSuccess)

    End Function

    ''' <summary>
    ''' Builds the INSERT text and runs it with ExecSQL, reporting the connector's last exception
    ''' when it returns False.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestExtraCost(ByVal typTMS_ManifestExtraCost As cls_TMS_ManifestExtraCost, ByVal typConnection As clsConnectionVars) As Boolean

        '---------------------------------------------------------------------
        ' Pass class containing record to insert
        '---------------------------------------------------------------------

        Dim blnSuccess As Boolean = False

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_ManifestExtraCost(typTMS_ManifestExtraCost, typConnection)
            blnSuccess = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not blnSuccess Then typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (blnSuccess)

    End Function

    ''' <summary>
    ''' The VALUES list must stay in the same order as the column list. ID is not part of either, so
    ''' the table supplies it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ManifestExtraCost(ByVal typTMS_ManifestExtraCost As cls_TMS_ManifestExtraCost, ByVal typConnection As clsConnectionVars) As String

        '---------------------------------------------------------------------
        ' Pass class containing record to insert
        '---------------------------------------------------------------------

        Dim sSQL As String = ""

        Try

            Dim c As cls_TMS_ManifestExtraCost = typTMS_ManifestExtraCost
            sSQL = " INSERT INTO [TMS_ManifestExtraCost] "
            sSQL &= " ( "
            sSQL &= "  [ManifestID] "
            sSQL &= ", [ChargeID] "
            sSQL &= ", [UOMID] "
            sSQL &= ", [Description] "
            sSQL &= ", [Quantity] "
            sSQL &= ", [Rate] "
            sSQL &= ", [Total] "
            sSQL &= ", [Override] "
            sSQL &= " ) "
            sSQL &= " VALUES "
            sSQL &= " ( "
            ' The three key columns are concatenated unquoted as numbers.
            sSQL &= "  " & c.ManifestID
            sSQL &= ", " & c.ChargeID
            sSQL &= ", " & c.UOMID
            ' Str2SQL produces the literal for the free-text description, which is the only text
            ' column written.
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(c.Description)
            ' Invariant culture keeps a period as the decimal separator whatever the machine
            ' culture, so 12,5 in a comma culture is written as 12.5.
            sSQL &= ", " & Convert.ToString(c.Quantity, CultureInfo.InvariantCulture)
            sSQL &= ", " & Convert.ToString(c.Rate, CultureInfo.InvariantCulture)
            sSQL &= ", " & Convert.ToString(c.Total, CultureInfo.InvariantCulture)
            sSQL &= ", " & c.Override
            sSQL &= " ) "
            c = Nothing

        Catch ex As Exception
            ' On failure the caller receives an EXEC of LogCriticalError with this method's name,
            ' so running the string logs the failure instead of changing data.
            sSQL = "EXEC LogCriticalError " & "'" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function

    ''' <summary>
    ''' Writes the same columns as the insert, matched on c.ID, so the object must carry the ID of
    ''' an existing row.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ManifestExtraCost(ByVal typTMS_ManifestExtraCost As cls_TMS_ManifestExtraCost, ByVal typConnection As clsConnectionVars) As String

        '---------------------------------------------------------------------
        ' Pass class containing record to update
        '---------------------------------------------------------------------

        Dim sSQL As String = ""

        Try

            Dim c As cls_TMS_ManifestExtraCost = typTMS_ManifestExtraCost
            sSQL = " UPDATE [TMS_ManifestExtraCost] "
            sSQL &= " SET "
            sSQL &= "  [ManifestID] = " & c.ManifestID
            sSQL &= ", [ChargeID] = " & c.ChargeID
            sSQL &= ", [UOMID] = " & c.UOMID
            sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(c.Description)
            sSQL &= ", [Quantity] = " & Convert.ToString(c.Quantity, CultureInfo.InvariantCulture)
            sSQL &= ", [Rate] = " & Convert.ToString(c.Rate, CultureInfo.InvariantCulture)
            sSQL &= ", [Total] = " & Convert.ToString(c.Total, CultureInfo.InvariantCulture)
            sSQL &= ", [Override] = " & c.Override

            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= "" & c.ID
            c = Nothing

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function

    ''' <summary>
    ''' Matches on ManifestID rather than ID, so it removes every extra cost of that manifest.
    ''' SaveManifestExtraCosts relies on this.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestExtraCost(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As String

        '---------------------------------------------------------------------
        ' Delete record
        '---------------------------------------------------------------------

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [TMS_ManifestExtraCost] "
            sSQL &= " WHERE "
            sSQL &= " [ManifestID] = " & lManifestID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the joins, so it must begin with a space and its own
    ''' keyword, as in " WHERE ManifestID = 5".
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestExtraCost(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        '---------------------------------------------------------------------
        'Pass criteria to build SQL statement
        '---------------------------------------------------------------------
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "

            sSQL &= "  [TMS_ManifestExtraCost].[ID] "
            sSQL &= ", [TMS_ManifestExtraCost].[ManifestID] "
            sSQL &= ", [TMS_ManifestExtraCost].[ChargeID] "
            sSQL &= ", [TMS_ManifestExtraCost].[UOMID] "
            sSQL &= ", [TMS_ManifestExtraCost].[Description] "
            sSQL &= ", [TMS_ManifestExtraCost].[Quantity] "
            sSQL &= ", [TMS_ManifestExtraCost].[Rate] "
            sSQL &= ", [TMS_ManifestExtraCost].[Total] "
            sSQL &= ", [TMS_ManifestExtraCost].[Override] "
            ' The last argument names the result column, which must match the name
            ' Populate_TMS_ManifestExtraCost reads.
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "TMS_ExtraCost", "TMS_ExtraCost_ML", "ChargeCode")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_UOM", "P_UOM_ML", "UOMCode")
            sSQL &= ", TMS_ExtraCost.PricingCodeID "
            sSQL &= ", TMS_ExtraCost.ApplyFuelLevy "
            sSQL &= " FROM [TMS_ManifestExtraCost] "
            ' LEFT JOINs keep a cost row even when its charge or unit lookup is missing; those
            ' columns then come back NULL.
            sSQL &= " LEFT JOIN TMS_ExtraCost ON TMS_ExtraCost.ID = TMS_ManifestExtraCost.ChargeID "
            sSQL &= " LEFT JOIN TMS_ExtraCost_ML ON (TMS_ExtraCost_ML.TMS_ExtraCostID = TMS_ExtraCost.ID "
            ' The language filter sits in the ON clause rather than a WHERE, so a missing
            ' translation does not drop the row.
            sSQL &= " AND TMS_ExtraCost_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            ' The P_UOM and P_UOM_ML aliases must match the table names passed to GetSQL_MLField
            ' above.
            sSQL &= " LEFT JOIN Param AS P_UOM ON P_UOM.ID = TMS_ManifestExtraCost.UOMID "
            sSQL &= " LEFT JOIN Param_ML AS P_UOM_ML ON (P_UOM_ML.ParamID = P_UOM.ID AND P_UOM_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (sSQL)

    End Function

    ''' <summary>
    ''' Runs the select for the given clause and returns an object built from the first row only,
    ''' even when several rows match.
    ''' </summary>
    Public Shared Function GetTMS_ManifestExtraCost(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestExtraCost

        '---------------------------------------------------------------------
        ' Return class built from table given one matching row
        '---------------------------------------------------------------------

        Dim typTMS_ManifestExtraCost As New cls_TMS_ManifestExtraCost

        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_ManifestExtraCost(sSearchClause, typConnection)
            ' If the query returns no rows, this is a default object, not Nothing.
            typTMS_ManifestExtraCost = (Populate_TMS_ManifestExtraCost(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return (typTMS_ManifestExtraCost)

    End Function

    ''' <summary>
    ''' Returns the raw dataset of one manifest's costs for callers that work with rows rather than
    ''' objects.
    ''' </summary>
    Public Shared Function GetManifestExtraCosts(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As DataSet

        '---------------------------------------------------------------------
        ' Returns dataset of the extra costs of a manifest
        '---------------------------------------------------------------------

        Try
            Dim dsDataSet As DataSet
            Dim sSQL As String = ""
            ' lManifestID is a Long, so only digits reach the WHERE text.
            sSQL = GetSQL_TMS_ManifestExtraCost(" WHERE ManifestID = " & lManifestID, typConnection)
            dsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsDataSet)

                ' The dataset is still returned after the error is reported.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    ' Every non-error result, including an empty one, passes through SetDefault
                    ' before it is returned.
                    gcmlFunction.SetDefault(dsDataSet, "")

            End Select

            Return (dsDataSet)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' Reached only when an exception was caught above.
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds one script, a delete of all the manifest's existing costs followed by one INSERT per
    ''' cost, each on its own line, and hands it to ExecTransaction. For example, manifest 7 with
    ''' two costs gives the delete for ManifestID 7 and then two inserts. An empty list leaves only
    ''' the delete, which clears the manifest's costs.
    ''' </summary>
    Public Shared Function SaveManifestExtraCosts(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars) As Boolean

        '---------------------------------------------------------------------
        'Saves the extra costs of a manifest
        '---------------------------------------------------------------------
        Try
            Dim sSQL As String = ""
            ' typManifest.ID must already be set, because both the delete and the inserts use it.
            sSQL = GetSQL_Delete_TMS_ManifestExtraCost(typManifest.ID, typConnection) & vbCrLf
            Dim i As Integer

            For i = 0 To typManifest.ManifestExtraCosts.Count - 1
                ' Overwrites ManifestID on the caller's cost objects so that every insert points
                ' at this manifest.
                typManifest.ManifestExtraCosts(i).ManifestID = typManifest.ID
                sSQL &= GetSQL_Insert_TMS_ManifestExtraCost(typManifest.ManifestExtraCosts(i), typConnection) & vbCrLf
            Next
            ' Unlike UpdateTMS_ManifestExtraCost and InsertTMS_ManifestExtraCost, a False result
            ' here is returned without calling Err_Handler.
            Return (typConnection.dbcConnector.ExecTransaction(sSQL))

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return (False)
        End Try

    End Function

End Class
