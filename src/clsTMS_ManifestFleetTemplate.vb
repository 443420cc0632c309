' Builds and runs SQL for the TMS_ManifestFleetTemplate table, which holds the per-fleet load
' figures of a manifest. The GetSQL_ functions only produce SQL text, and the other functions pass
' that text to the connection's database connector and report any failure through its handler.
' Saving replaces a manifest's rows as a whole by sending one delete and then one insert per fleet
' entry in a single transaction. Reading joins each row to Fleet and TMS_VehicleType and turns the
' result into a DataSet or a list of fleet objects. When building SQL fails, each builder returns
' a LogCriticalError call in place of the statement, so callers that run it get a log entry.
Imports CentralHandlerLibrary

Public Class clsTMS_ManifestFleetTemplate
    Inherits clsTMS_ManifestFleet

    Public Shared Function GetSQL_Insert_TMS_ManifestFleet(ByVal typTMS_ManifestFleet As cls_TMS_ManifestFleet, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_ManifestFleet = ""
        Try
            With typTMS_ManifestFleet
                ' Values are joined in as bare text with no quotes, so every field must turn into
                ' a valid SQL literal. The ID column is left out, so the table is expected to
                ' assign it.
                GetSQL_Insert_TMS_ManifestFleet = " INSERT INTO [TMS_ManifestFleetTemplate] "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & " ( "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & "  [ManifestID] "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", [FleetID] "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", [Weight] "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", [Cubic] "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", [Items] "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", [Pallets] "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", [PalletSpaces] "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", [Consignments] "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & " ) "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & " VALUES "
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & " ( "
                ' For ManifestID 42, FleetID 7 and zeros for the rest, the result reads "INSERT
                ' INTO [TMS_ManifestFleetTemplate] ( [ManifestID] , ... ) VALUES ( 42, 7, 0, 0, 0,
                ' 0, 0, 0 )".
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & "  " & .ManifestID
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", " & .FleetID
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", " & .Weight
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", " & .Cubic
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", " & .Items
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", " & .Pallets
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", " & .PalletSpaces
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & ", " & .Consignments
                GetSQL_Insert_TMS_ManifestFleet = GetSQL_Insert_TMS_ManifestFleet & " ) "
            End With
        Catch myException As Exception
            ' A failure replaces any partial statement with a procedure call that names this
            ' method. Anything that runs the returned text then logs the failure and does not run
            ' a broken insert.
            GetSQL_Insert_TMS_ManifestFleet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Matches on ManifestID, so one statement removes every fleet row of that manifest.
    ''' SaveManifestFleet needs this before it inserts the current set of rows.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestFleet(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_ManifestFleet = ""
        Try
            GetSQL_Delete_TMS_ManifestFleet = GetSQL_Delete_TMS_ManifestFleet & " DELETE [TMS_ManifestFleetTemplate] "
            GetSQL_Delete_TMS_ManifestFleet = GetSQL_Delete_TMS_ManifestFleet & " WHERE "
            GetSQL_Delete_TMS_ManifestFleet = GetSQL_Delete_TMS_ManifestFleet & " [ManifestID] = " & lManifestID
        Catch myException As Exception
            GetSQL_Delete_TMS_ManifestFleet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Removes just the one row whose ID column equals lID, unlike the manifest-wide delete above.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_SingleManifestFleet(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_SingleManifestFleet = ""
        Try
            GetSQL_Delete_TMS_SingleManifestFleet = GetSQL_Delete_TMS_SingleManifestFleet & " DELETE [TMS_ManifestFleetTemplate] "
            GetSQL_Delete_TMS_SingleManifestFleet = GetSQL_Delete_TMS_SingleManifestFleet & " WHERE "
            GetSQL_Delete_TMS_SingleManifestFleet = GetSQL_Delete_TMS_SingleManifestFleet & " [ID] = " & lID
        Catch myException As Exception
            GetSQL_Delete_TMS_SingleManifestFleet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns the connector's ExecSQL result. On a false result, the connector's last error
    ''' exception goes to the handler, and the caller still gets False.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestFleet(ByVal typTMS_ManifestFleet As cls_TMS_ManifestFleet, ByVal typConnection As clsConnectionVars) As Boolean
        InsertTMS_ManifestFleet = False
        Try
            Dim strSQL As String
            strSQL = ""
            ' If the builder failed, this holds the LogCriticalError call, and that call is what
            ' gets executed here.
            strSQL = GetSQL_Insert_TMS_ManifestFleet(typTMS_ManifestFleet, typConnection)
            InsertTMS_ManifestFleet = typConnection.dbcConnector.ExecSQL(strSQL)
            If InsertTMS_ManifestFleet = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Replaces the manifest's stored fleet rows with the entries now in typManifest.ManifestFleet.
    ''' It returns the ExecTransaction result, or False after an exception.
    ''' </summary>
    Public Shared Function SaveManifestFleet(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim strSQL As String
            strSQL = ""

            ' The delete comes first in the script so that old rows are gone before the new ones
            ' go in. Without it, each save would add duplicates. With an empty ManifestFleet list,
            ' only this delete runs and the manifest ends up with no fleet rows.
            strSQL = GetSQL_Delete_TMS_ManifestFleet(typManifest.ID, typConnection) & vbNewLine
            Dim c_int1 As Integer
            For c_int1 = 0 To typManifest.ManifestFleet.Count - 1
                ' Each entry gets the parent's ID, which changes the caller's objects, so rows
                ' added before the manifest had an ID still link to it.
                typManifest.ManifestFleet(c_int1).ManifestID = typManifest.ID
                ' Statements are separated by line breaks into one script. For manifest 42 with
                ' two fleet entries, the script is one DELETE line and two INSERT lines.
                strSQL = strSQL & GetSQL_Insert_TMS_ManifestFleet(typManifest.ManifestFleet(c_int1), typConnection) & vbNewLine
            Next
            ' All statements go to the connector as one transaction, so a failed insert should not
            ' leave the manifest with only some of its rows.
            SaveManifestFleet = typConnection.dbcConnector.ExecTransaction(strSQL)
        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended exactly as given right after the joins. It must therefore begin with
    ''' a space and a clause such as " WHERE ManifestID = 42", or be empty to select every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestFleet(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        GetSQL_TMS_ManifestFleet = ""
        Try
            GetSQL_TMS_ManifestFleet = " SELECT "

            ' Only ID is qualified with the table name. The other plain column names must be
            ' unique across the three joined tables, or SQL Server rejects the query as ambiguous.
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & "  [TMS_ManifestFleetTemplate].[ID] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [ManifestID] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [FleetID] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [FleetNo] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [RegistrationNo] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [Weight] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [Cubic] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [Items] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [Pallets] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [PalletSpaces] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [Consignments] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [TMS_VehicleType].[Code] AS [VehicleType]"
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [Fleet].[CubicCapacity] "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & ", [Fleet].[WeightCapacity] "

            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & " FROM [TMS_ManifestFleetTemplate] "
            ' LEFT JOINs keep template rows whose FleetID or VehicleTypeID has no match. Such rows
            ' return NULL for the Fleet capacity columns and for VehicleType.
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & " LEFT JOIN [Fleet] ON [Fleet].ID = [TMS_ManifestFleetTemplate].FleetID "
            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & " LEFT JOIN [TMS_VehicleType] ON [TMS_VehicleType].ID = [Fleet].VehicleTypeID "

            GetSQL_TMS_ManifestFleet = GetSQL_TMS_ManifestFleet & sCondition

        Catch myException As Exception
            GetSQL_TMS_ManifestFleet = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Returns the joined rows for one manifest. If an exception is caught, the function returns
    ''' Nothing, because no value is assigned before the Catch.
    ''' </summary>
    Public Shared Function GetManifestFleet(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        Try
            Dim dstTMS_ManifestFleet As DataSet
            Dim strSQL As String
            Dim iDBResult As DBConnector.TrueFalseErrorType
            strSQL = ""

            strSQL = GetSQL_TMS_ManifestFleet(" WHERE ManifestID = " & lManifestID, typConnection)

            dstTMS_ManifestFleet = typConnection.dbcConnector.GetDataSet(strSQL)
            ' Only the Error result is reported. For any other result, the DataSet is returned,
            ' and it may have no rows.
            iDBResult = typConnection.dbcConnector.DatasetIsEmpty(dstTMS_ManifestFleet)
            If iDBResult = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            Else
                ' Called only when the emptiness check did not return Error, so it never runs on a
                ' DataSet that failed to load.
                gcmlFunction.SetDefault(dstTMS_ManifestFleet, "")
            End If

            GetManifestFleet = dstTMS_ManifestFleet

        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Starts with an empty list, so callers get a list with no items, not Nothing, when there are
    ''' no rows or the load fails.
    ''' </summary>
    Public Shared Function GetManifestFleetClass(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_ManifestFleet)
        GetManifestFleetClass = New List(Of cls_TMS_ManifestFleet)
        Dim iDBResult As DBConnector.TrueFalseErrorType
        Try
            Dim dstManifestFleet As DataSet = GetManifestFleet(lManifestID, typConnection)
            iDBResult = typConnection.dbcConnector.DatasetIsEmpty(dstManifestFleet)
            ' Rows are converted only when DatasetIsEmpty returns the enum value 0. Every other
            ' result leaves the list empty.
            If iDBResult = 0 Then
                For c_int As Integer = 0 To dstManifestFleet.Tables(0).Rows.Count - 1
                    ' The base class's Populate_TMS_ManifestFleet reads row c_int of the DataSet,
                    ' so list order follows the query's row order.
                    GetManifestFleetClass.Add(clsTMS_ManifestFleet.Populate_TMS_ManifestFleet(dstManifestFleet, typConnection, c_int))
                Next
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    Public Shared Function Delete_ManifestFleet(ByVal lManifestFleetID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Delete_ManifestFleet = False
        Try
            Dim strSQL As String
            strSQL = ""

            ' Passes lManifestFleetID to the manifest-wide builder, so every row whose ManifestID
            ' equals this value is deleted.
            strSQL = GetSQL_Delete_TMS_ManifestFleet(lManifestFleetID, typConnection)
            Delete_ManifestFleet = typConnection.dbcConnector.ExecSQL(strSQL)
            If Delete_ManifestFleet = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function


    Public Shared Function Delete_SingleManifestFleet(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Delete_SingleManifestFleet = False
        Try
            Dim strSQL As String
            strSQL = ""

            ' Uses the ID-based builder, so at most the one row with that primary key is affected.
            strSQL = GetSQL_Delete_TMS_SingleManifestFleet(lID, typConnection)
            Delete_SingleManifestFleet = typConnection.dbcConnector.ExecSQL(strSQL)
            If Delete_SingleManifestFleet = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch myException As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, myException, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
