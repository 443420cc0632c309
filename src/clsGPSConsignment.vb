' Keeps a table of GPS consignment records in step with manifest lines. It reads rows into
' cls_TMS_GPSConsignment objects, builds insert, update, delete and select statements as
' concatenated SQL text, and runs single-column flag updates. Match_TMS_GPSConsignment is the main
' pass: it creates or relinks records for upcoming manifest lines, refreshes records whose line
' has changed, and flags records whose line is gone with the request "delete".
' DeleteOldGPSConsignment then purges records that neither side has found and flags stale records
' on undispatched manifests for deletion. The columns ICSGPSRequest ("add", "change", "changegps",
' "delete"), ICSJobFound, GPSJobFound and Processed carry state between these methods and between
' runs, and errors are caught and handed to the connection's chlHandler rather than thrown.
Imports System.Reflection
Imports CentralHandlerLibrary.Handler
Imports CommonLibrary.clsCommon
Imports DBConnector
Imports DBConnector.DBConnector
Imports DBStructure.DBStructure
Imports ICS_Enums.ICS_Enums
Imports ManageParameters.ManageParameters
Imports SystemPublicInterface.SystemPublicInterface
Imports icsSync.icsSync

''' <summary>
''' Holds only Shared methods and no fields, so it keeps no state of its own; every read and write
''' goes through the clsConnectionVars passed in, whose dbcConnector runs SQL and whose chlHandler
''' reports errors.
''' </summary>
Public Class clsGPSConsignment

    ''' <summary>
    ''' Copies row lRow of the first table into a new object. When the dataset is empty the object
    ''' comes back with its default values, which is why callers such as Match_TMS_GPSConsignment
    ''' test ID &lt;= 0 to mean "not found". On a connector error or an exception the error is
    ''' reported and whatever fields were set so far are returned.
    ''' </summary>
    Public Shared Function Populate_TMS_GPSConsignment(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_TMS_GPSConsignment

        Dim typThis As New cls_TMS_GPSConsignment
        Dim drwRecord As DataRow

        Try

            ' DatasetIsEmpty has three outcomes; True (empty) has no branch, so the object is
            ' returned unfilled.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                
                Case TrueFalseErrorType.False

                    ' lRow is a zero-based row index; a value past the last row raises an
                    ' exception that the Catch below reports.
                    drwRecord = dtsDataset.Tables(0).Rows(CInt(lRow))
                    
                    typThis.ID = drwRecord.Item("ID")
                    ' Text columns go through ToString, which turns a DBNull into an empty string;
                    ' the three date columns are assigned only when not DBNull and otherwise keep
                    ' the object's default; the remaining columns are assigned with no null check.
                    typThis.GPSConsignmentID = drwRecord.Item("GPSConsignmentID").ToString()
                    typThis.GPSUnitID = drwRecord.Item("GPSUnitID").ToString()
                    typThis.GPSJobFound = drwRecord.Item("GPSJobFound")
                    typThis.GPSStatus = drwRecord.Item("GPSStatus").ToString()
                    typThis.GPSText = drwRecord.Item("GPSText").ToString()
                    If Not IsDBNull(drwRecord.Item("GPSDateTime")) Then
                        typThis.GPSDateTime = drwRecord.Item("GPSDateTime")
                    End If
                    typThis.ICSJobFound = drwRecord.Item("ICSJobFound")
                    typThis.ICSTrackingID = drwRecord.Item("ICSTrackingID")
                    typThis.ICSConsignmentID = drwRecord.Item("ICSConsignmentID")
                    typThis.ICSManifestID = drwRecord.Item("ICSManifestID")
                    If Not IsDBNull(drwRecord.Item("ICSChangedDate")) Then
                        typThis.ICSChangedDate = drwRecord.Item("ICSChangedDate")
                    End If
                    typThis.ICSGPSRequest = drwRecord.Item("ICSGPSRequest").ToString()
                    If Not IsDBNull(drwRecord.Item("ICSGPSRequestDate")) Then
                        typThis.ICSGPSRequestDate = drwRecord.Item("ICSGPSRequestDate")
                    End If
                    typThis.Active = drwRecord.Item("Active")
                    typThis.GPSFleetID = drwRecord.Item("GPSFleetID")
                    typThis.ICSFleetID = drwRecord.Item("ICSFleetID")
                    typThis.ICSUnitID = drwRecord.Item("ICSUnitID")
                    typThis.ICSOrderPosition = drwRecord.Item("ICSOrderPosition")
                    typThis.GPSOrderPosition = drwRecord.Item("GPSOrderPosition")
                    typThis.Processed = drwRecord.Item("Processed")

                    typThis.ICSGPSSystemID = drwRecord.Item("ICSGPSSystemID")

                    drwRecord = Nothing

                Case TrueFalseErrorType.Error

                    ' Error means the select itself failed, so the connector's stored exception is
                    ' reported and a default object is returned.
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typThis

    End Function

    ''' <summary>
    ''' Builds the full-row update and runs it, returning the ExecSQL result, or False if anything
    ''' throws. sCalledFrom is passed on to the SQL builder unchanged.
    ''' </summary>
    Public Shared Function UpdateTMS_GPSConsignment(typTMS_GPSConsignment As cls_TMS_GPSConsignment, typConnection As clsConnectionVars, sCalledFrom As String) As Boolean

        Dim bolReturn As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Update_TMS_GPSConsignment(typTMS_GPSConsignment, typConnection, sCalledFrom)

            bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            ' A False result both returns False and reports the connector's last error.
            If Not bolReturn Then

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End If


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bolReturn

    End Function


    ''' <summary>
    ''' Validates, defaults and inserts a new record. Nothing here reads back the new row's ID, so
    ''' the passed object still has its old ID after a successful insert.
    ''' </summary>
    Public Shared Function InsertTMS_GPSConsignment(typTMS_GPSConsignment As cls_TMS_GPSConsignment, typConnection As clsConnectionVars) As Boolean

        Dim bolReturn As Boolean = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_TMS_GPSConsignment(typTMS_GPSConsignment, typConnection)

            ' The insert only runs when the builder produced text; an empty result from a failed
            ' validation leaves bolReturn False, so the connector's last error is reported below
            ' as well as the builder's own message.
            If sSQL <> "" Then
                bolReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If Not bolReturn Then

                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

            End If


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return bolReturn

    End Function

    ''' <summary>
    ''' Builds the INSERT text and also changes the passed object: defaults are filled in and Active
    ''' is forced to 1, so the caller sees those values afterwards. When either GPS key is empty it
    ''' reports and returns an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_GPSConsignment(typTMS_GPSConsignment As cls_TMS_GPSConsignment, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Dim sMsg As String = ""

        Try

            With typTMS_GPSConsignment

                If .GPSConsignmentID = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[GPSConsignmentID] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                ' The message carries the ICS consignment and manifest IDs so the failing record
                ' can be traced back to its manifest.
                If .GPSUnitID = "" Then
                    sMsg = "[GPSUnitID] cannot be empty for consignment " & .GPSConsignmentID & " (consignment ID = " & .ICSConsignmentID & ", manifest ID = " & .ICSManifestID & ")."
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, sMsg, MsgBoxStyle.Critical)
                    Return sSQL
                End If
                ' A record with no GPS status is written with GPSJobFound 0, whatever the caller
                ' had set.
                If .GPSStatus = "" Then
                    .GPSStatus = ""
                    .GPSJobFound = 0
                End If
                If .GPSText = "" Then
                    .GPSText = ""
                End If
                ' When the record points at no manifest line and no manifest, ICSJobFound is
                ' cleared and ICSChangedDate is backdated seven days; if GPSJobFound is also 0,
                ' such a row meets the first delete in DeleteOldGPSConsignment.
                If .ICSTrackingID = 0 And .ICSTrackingID = 0 And .ICSManifestID = 0 Then
                    .ICSJobFound = 0
                    .ICSChangedDate = Date.Now.AddDays(- 7)
                End If
                ' Every inserted record starts active, regardless of the object's Active value.
                .Active = 1

                ' The column list and the VALUES list must stay in the same order; both hold 21
                ' columns and leave out ID.
                sSQL = " INSERT INTO [TMS_GPSConsignment] "
                sSQL &= " ( "
                sSQL &= "  [GPSConsignmentID] "
                sSQL &= ", [GPSUnitID] "
                sSQL &= ", [GPSJobFound] "
                sSQL &= ", [GPSStatus] "
                sSQL &= ", [GPSText] "
                sSQL &= ", [GPSDateTime] "
                sSQL &= ", [ICSJobFound] "
                sSQL &= ", [ICSTrackingID] "
                sSQL &= ", [ICSConsignmentID] "
                sSQL &= ", [ICSManifestID] "
                sSQL &= ", [ICSChangedDate] "
                sSQL &= ", [ICSGPSRequest] "
                sSQL &= ", [ICSGPSRequestDate] "
                sSQL &= ", [Active] "
                sSQL &= ", [GPSFleetID] "
                sSQL &= ", [ICSFleetID] "
                sSQL &= ", [ICSUnitID] "
                sSQL &= ", [ICSOrderPosition] "
                sSQL &= ", [GPSOrderPosition] "
                sSQL &= ", [Processed] "
                sSQL &= ", [ICSGPSSystemID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Text values go through Str2SQL and dates through Date2SQL; numeric fields are
                ' concatenated in their string form with no quoting.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.GPSConsignmentID)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSUnitID)
                sSQL &= ", " & .GPSJobFound
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSStatus)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSText)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.GPSDateTime)
                sSQL &= ", " & .ICSJobFound
                sSQL &= ", " & .ICSTrackingID
                sSQL &= ", " & .ICSConsignmentID
                sSQL &= ", " & .ICSManifestID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ICSChangedDate)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ICSGPSRequest)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.ICSGPSRequestDate)
                sSQL &= ", " & .Active
                sSQL &= ", " & .GPSFleetID
                sSQL &= ", " & .ICSFleetID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.ICSUnitID)
                sSQL &= ", " & .ICSOrderPosition
                sSQL &= ", " & .GPSOrderPosition
                sSQL &= ", " & .Processed
                sSQL &= ", " & .ICSGPSSystemID
                sSQL &= " ) "


            End With

        Catch ex As Exception

            ' On an exception the returned text is a call to the LogCriticalError procedure naming
            ' this method, so a caller that executes the result runs that call instead of the
            ' insert.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Builds an UPDATE that rewrites every column of the row whose [ID] equals the object's ID, so
    ''' fields the caller never loaded are written back from the object as they stand. Unlike the
    ''' insert it applies no defaults and leaves Active as the object holds it.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_GPSConsignment(typTMS_GPSConsignment As cls_TMS_GPSConsignment, typConnection As clsConnectionVars, sCalledFrom As String) As String

        Dim sSQL As String = ""

        Try

            With typTMS_GPSConsignment

                If .GPSConsignmentID = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[GPSConsignmentID] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If
                If .GPSUnitID = "" Then
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, "[GPSUnitID] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [TMS_GPSConsignment] "
                sSQL &= " SET "
                sSQL &= "  [GPSConsignmentID] = " & typConnection.dbcConnector.Str2SQL(.GPSConsignmentID)
                sSQL &= ", [GPSUnitID] = " & typConnection.dbcConnector.Str2SQL(.GPSUnitID)
                sSQL &= ", [GPSJobFound] = " & .GPSJobFound
                sSQL &= ", [GPSStatus] = " & typConnection.dbcConnector.Str2SQL(.GPSStatus)
                sSQL &= ", [GPSText] = " & typConnection.dbcConnector.Str2SQL(.GPSText)
                sSQL &= ", [GPSDateTime] = " & typConnection.dbcConnector.Date2SQL(.GPSDateTime)
                sSQL &= ", [ICSJobFound] = " & .ICSJobFound
                sSQL &= ", [ICSTrackingID] = " & .ICSTrackingID
                sSQL &= ", [ICSConsignmentID] = " & .ICSConsignmentID
                sSQL &= ", [ICSManifestID] = " & .ICSManifestID
                sSQL &= ", [ICSChangedDate] = " & typConnection.dbcConnector.Date2SQL(.ICSChangedDate)
                sSQL &= ", [ICSGPSRequest] = " & typConnection.dbcConnector.Str2SQL(.ICSGPSRequest)
                sSQL &= ", [ICSGPSRequestDate] = " & typConnection.dbcConnector.Date2SQL(.ICSGPSRequestDate)
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [GPSFleetID] = " & .GPSFleetID
                sSQL &= ", [ICSFleetID] = " & .ICSFleetID
                sSQL &= ", [ICSUnitID] = " & typConnection.dbcConnector.Str2SQL(.ICSUnitID)
                sSQL &= ", [ICSOrderPosition] = " & .ICSOrderPosition
                sSQL &= ", [GPSOrderPosition] = " & .GPSOrderPosition
                sSQL &= ", [Processed] = " & .Processed
                sSQL &= ", [ICSGPSSystemID] = " & .ICSGPSSystemID
                ' GPSVehicle, GPSDriver and the three GPS time columns are written here but are
                ' neither inserted nor read by the select, so their values come only from what the
                ' caller set on the object.
                sSQL &= ", GPSVehicle = " & typConnection.dbcConnector.Str2SQL(.GPSVehicle)
                sSQL &= ", GPSDriver = " & typConnection.dbcConnector.Str2SQL(.GPSDriver)
                sSQL &= ", [GPSStartTime] = " & typConnection.dbcConnector.Date2SQL(.GPSStartTime)
                sSQL &= ", [GPSPickUpTime] = " & typConnection.dbcConnector.Date2SQL(.GPSPickupTime)
                sSQL &= ", [GPSCompleteTime] = " & typConnection.dbcConnector.Date2SQL(.GPSCompleteTime)

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID

            End With

        Catch ex As Exception

            ' As in the insert builder, an exception replaces the text with a LogCriticalError
            ' call that the caller will then execute.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' Only builds the statement; nothing in this class runs it. T-SQL accepts DELETE followed
    ''' directly by the table name.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_GPSConsignment(typTMS_GPSConsignment As cls_TMS_GPSConsignment, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [TMS_GPSConsignment] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typTMS_GPSConsignment.ID

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must be empty or begin with a
    ''' keyword such as WHERE or ORDER BY; the FROM text already ends in a space. The column list
    ''' matches exactly the columns Populate_TMS_GPSConsignment reads, so adding a column means
    ''' changing both.
    ''' </summary>
    Public Shared Function GetSQL_TMS_GPSConsignment(sCondition As String, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [GPSConsignmentID] "
            sSQL &= ", [GPSUnitID] "
            sSQL &= ", [GPSJobFound] "
            sSQL &= ", [GPSStatus] "
            sSQL &= ", [GPSText] "
            sSQL &= ", [GPSDateTime] "
            sSQL &= ", [ICSJobFound] "
            sSQL &= ", [ICSTrackingID] "
            sSQL &= ", [ICSConsignmentID] "
            sSQL &= ", [ICSManifestID] "
            sSQL &= ", [ICSChangedDate] "
            sSQL &= ", [ICSGPSRequest] "
            sSQL &= ", [ICSGPSRequestDate] "
            sSQL &= ", [Active] "
            sSQL &= ", [GPSFleetID] "
            sSQL &= ", [ICSFleetID] "
            sSQL &= ", [ICSUnitID] "
            sSQL &= ", [ICSOrderPosition] "
            sSQL &= ", [GPSOrderPosition] "
            sSQL &= ", [Processed] "
            sSQL &= ", [ICSGPSSystemID] "

            sSQL &= " FROM [TMS_GPSConsignment] "
            sSQL &= sCondition

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Overload resolution picks this version for a Long argument; it wraps the ID in a WHERE
    ''' clause and defers to the string overload, which reports its own errors.
    ''' </summary>
    Public Shared Function GetTMS_GPSConsignment(lTMS_GPSConsignmentID As Long, typConnection As clsConnectionVars) As cls_TMS_GPSConsignment

        Dim typTMS_GPSConsignment As New cls_TMS_GPSConsignment

        Try

            typTMS_GPSConsignment = GetTMS_GPSConsignment(" WHERE [ID] = " & lTMS_GPSConsignmentID, typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTMS_GPSConsignment

    End Function

    ''' <summary>
    ''' Only the first returned row is used and the select has no ORDER BY, so when several rows
    ''' match, which one is returned is left to the database. No match yields a new object with
    ''' default values.
    ''' </summary>
    Public Shared Function GetTMS_GPSConsignment(sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_GPSConsignment

        Dim typTMS_GPSConsignment As New cls_TMS_GPSConsignment

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_GPSConsignment(sSearchClause, typConnection)

            typTMS_GPSConsignment = Populate_TMS_GPSConsignment(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return typTMS_GPSConsignment

    End Function
    ''' <summary>
    ''' Clears GPSJobFound on one record when lGPSConsignmentID is positive; otherwise on every
    ''' active record, narrowed when lGPSSystemID is positive to that system or system 0. Example:
    ''' (0, 3) updates active rows whose ICSGPSSystemID is 0 or 3, while (0, 0) updates every active
    ''' row.
    ''' </summary>
    Public Shared Function SetGPSNotFound(lGPSConsignmentID As Long, lGPSSystemID As Long, typConnection As clsConnectionVars)

        Dim sSQL = ""

        sSQL = " UPDATE [TMS_GPSConsignment] "
        sSQL &= " SET [GPSJobFound] = 0 "
        sSQL &= " FROM [TMS_GPSConsignment] "
        If lGPSConsignmentID > 0 Then
            sSQL &= "WHERE [ID] = " & lGPSConsignmentID
        Else
            sSQL &= "WHERE [Active] = 1"
            If lGPSSystemID > 0 Then
                sSQL &= " AND (ICSGPSSystemID = 0 OR ICSGPSSystemID = " & lGPSSystemID & " )"
            End If
        End If

        Try
            If Not (typConnection.dbcConnector.ExecSQL(sSQL)) Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Uses the same targeting as SetGPSNotFound but clears Processed instead. With sType
    ''' "manifest", a positive ID is read as an ICS manifest ID, so every record on that manifest is
    ''' reset. Example: (57, 0, "manifest") resets all rows with ICSManifestID 57.
    ''' </summary>
    Public Shared Function SetGPSNotProcessed(lGPSConsignmentID As Long, lGPSSystemID As Long, sType As String, typConnection As clsConnectionVars)

        Dim sSQL = ""

        sSQL = " UPDATE [TMS_GPSConsignment] "
        sSQL &= " SET Processed = 0 "
        sSQL &= " FROM [TMS_GPSConsignment] "
        If lGPSConsignmentID > 0 Then
            If sType = "manifest" Then
                sSQL &= "WHERE ICSManifestID = " & lGPSConsignmentID
            Else
                sSQL &= "WHERE [ID] = " & lGPSConsignmentID
            End If
        Else
            sSQL &= "WHERE [Active] = 1"
            If lGPSSystemID > 0 Then
                sSQL &= " AND (ICSGPSSystemID = 0 OR ICSGPSSystemID = " & lGPSSystemID & " )"
            End If
        End If

        Try
            If Not (typConnection.dbcConnector.ExecSQL(sSQL)) Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Flags the records of one ICS consignment with a "change" request stamped with the current
    ''' time, but only active ones whose GPSDateTime falls within the last 24 hours; older or
    ''' inactive rows keep their current request. Processed is not touched.
    ''' </summary>
    Public Shared Function SetGPSChanged(lConsignmentID As Long, typConnection As clsConnectionVars)

        Try

            Dim sSQL = ""

            sSQL = " UPDATE [TMS_GPSConsignment] "
            sSQL &= " SET ICSGPSRequest = 'change', ICSGPSRequestDate = '" & Format(Date.Now, "yyyy/MM/dd HH:mm:ss") & "'"
            sSQL &= "WHERE [ICSConsignmentID] = " & lConsignmentID
            sSQL &= "AND [Active] = 1 AND GPSDateTime > '" & Format(Date.Now.AddDays(-1), "yyyy/MM/dd HH:mm:ss") & "'"

            If Not (typConnection.dbcConnector.ExecSQL(sSQL)) Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function
    ''' <summary>
    ''' Marks one record by ID, or with sType "manifest" every record on that ICS manifest, as
    ''' processed. Unlike SetGPSNotProcessed there is no test for a positive ID, so 0 is used as
    ''' given.
    ''' </summary>
    Public Shared Function SetGPSAsProcessed(lGPSConsignmentID As Long, sType As String, typConnection As clsConnectionVars)

        Dim sSQL = ""

        sSQL = " UPDATE [TMS_GPSConsignment] "
        sSQL &= " SET "
        sSQL &= " Processed = 1 "
        sSQL &= " FROM [TMS_GPSConsignment] "
        If sType = "manifest" Then
            sSQL &= "WHERE ICSManifestID = " & lGPSConsignmentID
        Else
            sSQL &= "WHERE [ID] = " & lGPSConsignmentID
        End If

        Try
            If Not (typConnection.dbcConnector.ExecSQL(sSQL)) Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Runs three passes in order and returns True when any record was inserted, updated or
    ''' flagged. An exception in any pass is reported and makes the result False, even when earlier
    ''' passes have already written changes.
    ''' </summary>
    Public Shared Function Match_TMS_GPSConsignment(sCondition As String, typConnection As clsConnectionVars) As Boolean

        Dim bolReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet
            Dim drwRecord As DataRow
            Dim sICSId As String = ""
            Dim lICSManifstId As Long = 0
            Dim lICSTrackingID As Long
            Dim lICSFleetId As Long
            Dim sICSVehicle As String = ""
            Dim vICSGPSSystemID As Object = 0
            Dim sMsg As String = ""
            Dim sGPSId As String = ""

            Dim typManifestLine As New cls_TMS_ManifestLine
            Dim typManifest As New cls_TMS_Manifest
            Dim typFleet As New cls_Fleet
            Dim typGPSConsignment As New cls_TMS_GPSConsignment

            ' Dates are formatted as day strings and compared as text literals in SQL, so each
            ' bound is midnight at the start of that day; the window below runs from midnight
            ' today up to, not including, midnight 21 days on.
            Dim dToday As String = Format(Date.Today, "yyyy/MM/dd")
            Dim dNextDay = Format(Date.Today.AddDays(+1), "yyyy/MM/dd")
            Dim dNext21Days As String = Format(Date.Today.AddDays(+21), "yyyy/MM/dd")
            Dim lDispatchedId As Long = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 1, CType(4, ManageParameters.ReturnTypes), False)
            Dim lEnteredID As Long = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 0, CType(4, ManageParameters.ReturnTypes), False)


            'gets all manifestlines entered for today where gps data doesn't exist
            sSQL = " SELECT TMS_ManifestLine.ID TRKID, TMS_ManifestLine.ManifestFleetID, MANF.FleetID as MANFFleetID, "
            sSQL &= " ManifestID, TMS_Consignment.Consignment_Number ConNum "
            sSQL &= " FROM TMS_ManifestLine "
            sSQL &= " JOIN TMS_Manifest AS MANF ON (MANF.ID = TMS_ManifestLine.ManifestID)"
            sSQL &= " JOIN TMS_Consignment ON (TMS_Consignment.ID = TMS_ManifestLine.ConsignmentID)"
            sSQL &= " WHERE "
            ' A line qualifies when any one of its manifest's estimated start, actual start or
            ' entry date falls in the window. Example: a manifest entered last week but estimated
            ' to start tomorrow qualifies through its estimated start.
            sSQL &= "  (  ( MANF.EstStartDateTime >= '" & dToday & "' AND MANF.EstStartDateTime < '" & dNext21Days & "' ) "
            sSQL &= "  OR  ( MANF.ActStartDateTime >= '" & dToday & "' AND MANF.ActStartDateTime < '" & dNext21Days & "' ) "
            sSQL &= "  OR  ( MANF.DateEntered >= '" & dToday & "' AND MANF.DateEntered < '" & dNext21Days & "' ) "
            sSQL &= " )"
            ' Existence is tested by line ID, and a record with the same consignment number on
            ' another existing line also excludes this line.
            sSQL &= " AND NOT EXISTS (Select NULL from TMS_GPSConsignment WHERE TMS_GPSConsignment.ICSTrackingID = TMS_ManifestLine.ID) "
            sSQL &= " AND NOT EXISTS (Select NULL from TMS_GPSConsignment GPSC JOIN TMS_ManifestLine GPSL ON GPSL.ID = GPSC.ICSTrackingID WHERE GPSC.GPSConsignmentID = TMS_Consignment.Consignment_Number) "
            sSQL &= " ORDER BY TMS_ManifestLine.ID "

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only an error is handled here; an empty result just gives the loop below nothing to
            ' do.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

            'loops through all results
            For Each drwRecord In dtsData.Tables(0).Rows

                ' For Each evaluated the row collection once, so reassigning dtsData for the fleet
                ' query inside this loop does not change which rows are visited.
                lICSTrackingID = drwRecord.Item("TRKID")
                lICSManifstId = drwRecord.Item("ManifestID")
                sICSId = drwRecord.Item("ConNum")

                ' The manifest supplies the fleet, and the line supplies the IDs, movement date
                ' and order position copied into the GPS record.
                typManifest = clsTMS_Manifest.GetTMS_Manifest(lICSManifstId, typConnection, False)
                typManifestLine = clsManifestLine.GetTMS_ManifestLine(lICSTrackingID, typConnection)

                ' Reset for each row so values from the previous line cannot carry over.
                sICSVehicle = ""
                vICSGPSSystemID = 0
                typFleet = New cls_Fleet

                ' The fleet is chosen in order: the manifest's own FleetID, then the line's
                ' ManifestFleetID, then the query below. Example: manifest FleetID 0 and line
                ' ManifestFleetID 12 gives fleet 12 without querying.
                lICSFleetId = typManifest.FleetID
                If lICSFleetId = 0 Then
                    lICSFleetId = typManifestLine.ManifestFleetID
                End If

                If lICSFleetId = 0 Then

                    'gets mft fleetid based on the first fleet on the trip with a gps unit and system id
                    sSQL = " SELECT TOP 1 FleetID FROM TMS_ManifestFleet "
                    sSQL &= " JOIN Fleet ON Fleet.ID = TMS_ManifestFleet.FleetID "
                    sSQL &= " WHERE TMS_ManifestFleet.ManifestID = " & lICSManifstId
                    ' GPSUnit > ' ' rejects empty and all-blank units. Both a unit and a
                    ' non-zero system ID are required, matching the check after the fleet
                    ' lookup.
                    sSQL &= " AND (Fleet.GPSUnit > ' ' AND Fleet.GPSSystemID > 0) "
                    sSQL &= " ORDER BY GPSSystemID, GPSUnit "

                    ' A failure in this lookup is swallowed and leaves the fleet at 0, so the line
                    ' is simply skipped.
                    Try
                        dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
                        If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False Then
                            lICSFleetId = dtsData.Tables(0).Rows(0).Item("FleetID")
                        End If
                    Catch ex As Exception

                    End Try
                End If

                If lICSFleetId <> 0 Then
                    typFleet = clsFleet.GetFleet(lICSFleetId, typConnection)
                    ' A fleet whose trimmed GPSUnit is empty or whose GPSSystemID is 0 is skipped
                    ' by the empty Then branch. Example: a GPSUnit of three spaces trims to "",
                    ' and "" <= "" is True.
                    If typFleet.GPSUnit.Trim() <= "" Or typFleet.GPSSystemID = 0 Then
                    Else
                        sGPSId = sICSId

                        ' The consignment number is the GPS-side key. Because the second NOT
                        ' EXISTS test above excludes lines whose number already has a record tied
                        ' to an existing line, any record found here belongs to a line that no
                        ' longer exists, and it is relinked to this line rather than duplicated.
                        typGPSConsignment = GetTMS_GPSConsignment(" WHERE GPSConsignmentID = " & typConnection.dbcConnector.Str2SQL(sGPSId), typConnection)
                        With typGPSConsignment
                            .ICSUnitID = typFleet.GPSUnit.Trim()
                            .GPSConsignmentID = sGPSId
                            .ICSGPSRequestDate = Date.Now
                            .ICSTrackingID = typManifestLine.ID
                            .ICSConsignmentID = typManifestLine.ConsignmentID
                            .ICSManifestID = typManifestLine.ManifestID
                            .ICSFleetID = lICSFleetId
                            .ICSGPSSystemID = typFleet.GPSSystemID
                            .ICSChangedDate = typManifestLine.LastMovementDate
                            .ICSOrderPosition = typManifestLine.OrderPosition
                            ' The request starts as "change", becomes "changegps" when the fleet's
                            ' unit differs from the unit the GPS side holds, and is overwritten
                            ' with "add" below when no record exists yet.
                            .ICSGPSRequest = "change"
                            If .ICSUnitID <> .GPSUnitID Then
                                .ICSGPSRequest = "changegps"
                            End If

                            ' A new record gets empty GPS-side values, and GPSOrderPosition starts
                            ' equal to the ICS order position, so the second pass's order-position
                            ' test only fires after the line is reordered.
                            If .ID <= 0 Then
                                .GPSDateTime = Date.Now.AddHours(-1)
                                .GPSJobFound = 0
                                .GPSStatus = ""
                                .GPSText = ""
                                .GPSFleetID = 0
                                .ICSGPSRequest = "add"
                                .GPSOrderPosition = .ICSOrderPosition
                                .GPSUnitID = typFleet.GPSUnit.Trim()
                            End If

                            ' Both inserted and updated records are marked found on the ICS side
                            ' and unprocessed.
                            .ICSJobFound = 1
                            .Processed = 0
                        End With

                        ' A positive ID means the lookup found an existing record, which is
                        ' updated; otherwise a new row is inserted.
                        If typGPSConsignment.ID <= 0 Then
                            InsertTMS_GPSConsignment(typGPSConsignment, typConnection)
                        Else
                            UpdateTMS_GPSConsignment(typGPSConsignment, typConnection, "Match_TMS_GPSConsignment1")
                        End If

                        bolReturn = True

                    End If

                End If

            Next ' drwRecord

            'updates the GPS details if an item is changed in the manifest
            sSQL = " SELECT  TMS_ManifestLine.ID TRKID, TMS_ManifestLine.ManifestID, "
            sSQL &= " TMS_GPSConsignment.ID as GPSID"
            sSQL &= " FROM [TMS_ManifestLine] "
            sSQL &= " JOIN TMS_GPSConsignment ON TMS_ManifestLine.ID = TMS_GPSConsignment.ICSTrackingID "
            sSQL &= " JOIN TMS_Manifest ON TMS_Manifest.ID = TMS_GPSConsignment.ICSManifestID "
            ' This DateEntered belongs to the manifest stored on the GPS record (ICSManifestID),
            ' which can differ from the line's current manifest used by the checks inside the
            ' loop.
            sSQL &= " WHERE TMS_Manifest.DateEntered >= " & typConnection.dbcConnector.Date2SQL(Today)
            ' Any one of four triggers selects a row: the line moved after ICSChangedDate, it now
            ' sits on another manifest, its order position differs from GPSOrderPosition, or the
            ' GPS side has not found the job. The loop re-tests these against freshly loaded
            ' objects.
            sSQL &= " AND (TMS_ManifestLine.LastMovementDate > TMS_GPSConsignment.ICSChangedDate "
            sSQL &= " OR TMS_ManifestLine.ManifestID <> TMS_GPSConsignment.ICSManifestID "
            sSQL &= " OR TMS_ManifestLine.OrderPosition <> TMS_GPSConsignment.GPSOrderPosition "
            sSQL &= " OR TMS_GPSConsignment.GPSJobFound = 0 "
            sSQL &= " )"
            sSQL &= " ORDER BY TMS_ManifestLine.ID "

            Try
                dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Catch ex As Exception

            End Try

            'loops through all results
            For Each drwRecord In dtsData.Tables(0).Rows

                ' ManifestID here is the line's current manifest, used for the entry-date check
                ' and both fleet lookups below.
                lICSTrackingID = drwRecord.Item("TRKID")
                lICSManifstId = drwRecord.Item("ManifestID")

                Dim lGPSId As Long = drwRecord.Item("GPSID")

                typManifestLine = clsManifestLine.GetTMS_ManifestLine(lICSTrackingID, typConnection)
                typGPSConsignment = GetTMS_GPSConsignment(lGPSId, typConnection)

                lICSTrackingID = typGPSConsignment.ICSTrackingID
                ' The fleet and system ID start from the record's stored values and are kept when
                ' neither fleet query below returns a row.
                lICSFleetId = typGPSConsignment.ICSFleetID
                vICSGPSSystemID = typGPSConsignment.ICSGPSSystemID

                ' The manifest is loaded only for its entry date, truncated to the day.
                Dim dManifestDateEntered As Date = clsTMS_Manifest.GetTMS_Manifest(lICSManifstId, typConnection, False).DateEntered.Date
                ' A record the GPS side no longer finds and reports as "deleted" or "completed" is
                ' left alone.
                If typGPSConsignment.GPSJobFound = 0 Then
                    If typGPSConsignment.GPSStatus = "deleted" Or typGPSConsignment.GPSStatus = "completed" Then
                        'skips the GPS record if the job has been newly moved to yesterday. It will be caught by the above part.
                        GoTo skipRecord
                    End If
                End If
                ' Skips the row when none of the line-side triggers hold and the line's manifest
                ' was entered before today, so GPSJobFound = 0 alone selected it. Example: an
                ' unchanged line on a manifest entered yesterday, with GPSJobFound 0 and an empty
                ' status, is skipped.
                If typManifestLine.LastMovementDate <= typGPSConsignment.ICSChangedDate And typManifestLine.ManifestID = typGPSConsignment.ICSManifestID _
                    And typManifestLine.OrderPosition = typGPSConsignment.GPSOrderPosition And dManifestDateEntered < Date.Today Then
                    GoTo skipRecord
                End If

                'If dealing with a manifest update
                sMsg = " "

                If typGPSConsignment.GPSJobFound = 0 Then
                    sMsg = " GPSJobFound=0 "
                End If
                If typManifestLine.LastMovementDate > typGPSConsignment.ICSChangedDate Then
                    sMsg &= " LastMovementvChanged:" & Format("yyyy/MM/dd HH:mm:ss", typManifestLine.LastMovementDate)
                End If
                If typManifestLine.ManifestID <> typGPSConsignment.ICSManifestID Then
                    sMsg &= " ManifestID changed:" & typManifestLine.ManifestID
                End If
                If typManifestLine.OrderPosition <> typGPSConsignment.GPSOrderPosition Then
                    sMsg &= " Order position changed to:" & typManifestLine.OrderPosition
                End If

                ' First choice of vehicle is the fleet already stored on the record, provided it
                ' is still assigned to this line's manifest.
                sICSVehicle = ""
                sSQL = " SELECT TOP 1 Fleet.GPSUnit, FleetID, Fleet.GPSSystemID "
                sSQL &= " FROM [TMS_ManifestFleet] "
                sSQL &= " JOIN Fleet ON Fleet.ID = TMS_ManifestFleet.FleetID "
                sSQL &= " WHERE TMS_ManifestFleet.ManifestID = " & lICSManifstId
                sSQL &= " AND Fleet.ID = " & lICSFleetId

                dtsData = typConnection.dbcConnector.GetDataSet(sSQL)

                ' When found, the unit and system ID are taken from that fleet while lICSFleetId
                ' keeps the stored value.
                If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False Then
                    drwRecord = dtsData.Tables(0).Rows(0)
                    sICSVehicle = drwRecord.Item("GPSUnit").ToString()
                    vICSGPSSystemID = drwRecord.Item("GPSSystemID").ToString()
                End If

                ' Fallback when the stored fleet has left the manifest or has no unit. This query
                ' accepts a fleet with either a unit or a system ID, unlike the first pass, which
                ' requires both, and it picks the lowest system ID first. If it also finds
                ' nothing, ICSUnitID is written empty, which differs from any non-empty GPSUnitID
                ' and so gives "changegps".
                If sICSVehicle = "" Then
                    'gets mft fleetid based on the first fleet on the trip with a gps unit and system id
                    sSQL = " SELECT TOP 1 Fleet.GPSUnit, Fleet.ID, Fleet.GPSSystemID  "
                    sSQL &= " FROM [TMS_ManifestFleet] "
                    sSQL &= " JOIN Fleet ON Fleet.ID = TMS_ManifestFleet.FleetID "
                    sSQL &= " WHERE TMS_ManifestFleet.ManifestID = " & lICSManifstId
                    sSQL &= " AND (Fleet.GPSUnit > ' ' OR Fleet.GPSSystemID > 0)  "
                    sSQL &= " ORDER BY GPSSystemID, GPSUnit "

                    dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
                    If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False Then
                        drwRecord = dtsData.Tables(0).Rows(0)
                        sICSVehicle = drwRecord.Item("GPSUnit").ToString()
                        lICSFleetId = drwRecord.Item("ID")
                        vICSGPSSystemID = drwRecord.Item("GPSSystemID")
                    End If
                End If

                ' The ICS side of the record is refreshed from the line; the GPS-side fields keep
                ' their stored values.
                With typGPSConsignment
                    .ICSTrackingID = typManifestLine.ID
                    .ICSConsignmentID = typManifestLine.ConsignmentID
                    .ICSManifestID = lICSManifstId
                    .ICSFleetID = lICSFleetId
                    .ICSGPSSystemID = vICSGPSSystemID
                    .ICSUnitID = sICSVehicle
                    .ICSGPSRequest = "change"
                    .ICSGPSRequestDate = Date.Now
                    ' Example: a line last moved at 10:00:00 is stored as 10:00:01, so the
                    ' LastMovementDate > ICSChangedDate trigger stays off until the line moves
                    ' again after that instant.
                    .ICSChangedDate = typManifestLine.LastMovementDate
                    'need to jump this by a second to avoid race condition
                    .ICSChangedDate = .ICSChangedDate.AddSeconds(1)
                    If .ICSUnitID <> .GPSUnitID Then
                        .ICSGPSRequest = "changegps"
                    End If
                    .ICSJobFound = 1
                    .Processed = 0
                End With

                ' The update's result is not checked; bolReturn only records that a change was
                ' attempted.
                UpdateTMS_GPSConsignment(typGPSConsignment, typConnection, "Match_TMS_GPSConsignment2")
                bolReturn = True
skipRecord:
            Next

            '------------------------------
            'Mark records for deletion

            'finds trips that are no longer relevant and updates the active flag and set the request to delete 
            '(so this program doesn't have to constantly check trips that have already been deleted)

            sSQL = " SELECT TMS_GPSConsignment.ID as GPSID "
            ' Selects records whose line no longer exists, leaving out those already in exactly
            ' the state this pass writes: request "delete", active and unprocessed. A flagged
            ' record that is later marked Processed = 1 matches again and is reset to unprocessed
            ' on the next run.
            sSQL &= " FROM TMS_GPSConsignment "
            sSQL &= " WHERE NOT EXISTS (Select NULL from TMS_ManifestLine WHERE TMS_ManifestLine.ID = TMS_GPSConsignment.ICSTrackingID ) "
            sSQL &= " AND NOT (ICSGPSRequest = 'delete' AND Active = 1 AND Processed = 0) "
            sSQL &= " ORDER BY TMS_GPSConsignment.ID "

            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            For Each drwRecord In dtsData.Tables(0).Rows
                typGPSConsignment = GetTMS_GPSConsignment(CLng(drwRecord.Item("GPSID")), typConnection)
                ' ICSJobFound is cleared here, so once the GPS side also reports GPSJobFound 0 the
                ' row meets the first delete in DeleteOldGPSConsignment.
                With typGPSConsignment
                    .ICSGPSRequest = "delete"
                    .ICSGPSRequestDate = Date.Now
                    .ICSJobFound = 0
                    .Active = 1
                    .Processed = 0
                End With

                UpdateTMS_GPSConsignment(typGPSConsignment, typConnection, "Match_TMS_GPSConsignment3")
                bolReturn = True
            Next


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bolReturn = False

        End Try

        Return bolReturn

    End Function

    ''' <summary>
    ''' Returns no value; failures are either reported or swallowed. The dispatched status ID comes
    ''' from the same clsParamVar call Match_TMS_GPSConsignment makes, and stays 0 if that lookup
    ''' throws, in which case the status filter compares against 0.
    ''' </summary>
    Public Shared Function DeleteOldGPSConsignment(typConnection As clsConnectionVars)
        'deletes gps consignment records that are found neither by the gps system nor in the manifests,
        'then marks old gps consignment records of manifests that are not dispatched for deletion

        Dim sSQL As String = ""
        Dim dtsData As DataSet
        Dim lDispatchedId As Long = 0
        Dim typGPSConsignment As New cls_TMS_GPSConsignment
        ' Despite its name, dToday holds the date seven days back, and every date test below
        ' compares against midnight of that day. Example: run on the 15th, the cutoff is midnight
        ' on the 8th.
        Dim dToday As String = Format(Date.Today.AddDays(-7), "yyyy/MM/dd")

        Dim lGPSId As Long = 0

        Try
            lDispatchedId = clsParamVar.GetID(typConnection, "MANIFEST_STATUS", 1, CType(4, ManageParameters.ReturnTypes), False)
        Catch ex As Exception

        End Try

        ' Purges every row flagged as not found on both sides, including rows flagged for deletion
        ' by the third pass of Match_TMS_GPSConsignment once the GPS side also clears GPSJobFound.
        sSQL = " Delete From TMS_GPSConsignment "
        sSQL &= " WHERE GPSJobFound = 0 "
        sSQL &= " AND ICSJobFound = 0 "

        Try
            If Not typConnection.dbcConnector.ExecSQL(sSQL) Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        ' -1 is the starting key so the first query accepts any ID above it; 0 ends the loop.
        lGPSId = -1

        'finds unwanted gpsconsignment
        While lGPSId <> 0

            ' Fetches one qualifying record at a time in ID order, starting after the last one
            ' handled, so the loop moves forward even though the update does not remove rows.
            ' Example: with IDs 5 and 9 qualifying, the queries take ID > -1 (gets 5), ID > 5
            ' (gets 9), then ID > 9 (empty, ends).
            sSQL = " SELECT TOP 1 TMS_GPSConsignment.ID GPSID "
            sSQL &= " FROM TMS_GPSConsignment "
            ' The filters sit in the ON clause of an inner join, which has the same effect here as
            ' putting them in a WHERE clause.
            sSQL &= " JOIN TMS_Manifest ON (TMS_Manifest.ID = ICSManifestID)"
            sSQL &= " AND TMS_Manifest.StatusID <> " & lDispatchedId
            sSQL &= " AND TMS_GPSConsignment.ID > " & lGPSId
            ' A record qualifies only when all three dates are before the cutoff, the GPS side
            ' still reports the job, and its manifest is not in the dispatched status.
            sSQL &= " AND TMS_GPSConsignment.ICSChangedDate < '" & dToday & "'"
            sSQL &= " AND TMS_GPSConsignment.ICSGPSRequestDate < '" & dToday & "'"
            sSQL &= " AND TMS_GPSConsignment.GPSDateTime < '" & dToday & "'"
            sSQL &= " AND TMS_GPSConsignment.GPSJobfound = 1 "
            sSQL &= " ORDER BY TMS_GPSConsignment.ID "

            Try
                dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
                lGPSId = 0
                If typConnection.dbcConnector.DatasetIsEmpty(dtsData) = TrueFalseErrorType.False Then
                    lGPSId = dtsData.Tables(0).Rows(0).Item("GPSID")
                End If

            Catch ex As Exception
                ' Any failure ends the loop instead of retrying the same key.
                lGPSId = 0
            End Try

            If lGPSId <= 0 Then
                Exit While
            End If

            typGPSConsignment = GetTMS_GPSConsignment(lGPSId, typConnection)

            With typGPSConsignment
                ' Only the request and its date change. Setting ICSGPSRequestDate to now also
                ' keeps this row out of the request-date test on later runs until that date is
                ' older than the cutoff again.
                .ICSGPSRequest = "delete"
                .ICSGPSRequestDate = Date.Now
            End With
            UpdateTMS_GPSConsignment(typGPSConsignment, typConnection, "DeleteOldGPSConsignment")

        End While


    End Function


End Class
