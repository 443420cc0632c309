' Exports one manifest's consignment lines to a CSV file and then flags the manifest as sent to
' the carrier. If no file name is passed in, the name is built from the task schedule
' configuration for the manifest's subcontractor, and the user confirms it in a save dialog. The
' file format picks which grid definition supplies the columns. That grid is filled for the
' manifest ID and written out comma delimited.
Imports System.Text
Imports System.Windows.Forms
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports CommonLibrary
Imports DBConnector
Imports ICSGrid
Imports ManageParameters

Partial Public Class clsTMS_Manifest
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Values start at 1, so a default zero value matches neither member.
    ''' </summary>
    Public Enum e_OperatorType
        NOT_EQUAL = 1
        EQUAL = 2
    End Enum


#Region "Class Methods"

    ''' <summary>
    ''' An empty sFileName starts the configuration lookup and the save dialog, and sFileFormat may
    ''' then be replaced by the FILE_FORMAT setting. A non-empty sFileName skips both, and the
    ''' passed format is used as given.
    ''' </summary>
    Public Shared Sub ExportManifestDetails(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars,
        Optional ByVal sFileName As String = "", Optional ByVal sFileFormat As String = "")

        Try
            Dim SaveFileDialog As New SaveFileDialog
            Dim sGridReference As String = ""

            If sFileName = "" Then

                Dim sbSQL As New StringBuilder
                Dim dsTaskSchedule As DataSet
                Dim typManifest As cls_TMS_Manifest
                Dim sSearch As String = ""
                Dim objSub As New clsSubcontractor

                typManifest = GetTMS_Manifest(lManifestID, typConnection, True)
                ' sSearch is what the query below compares against the SUBCONTRACTOR_CODE
                ' configuration value to find the subcontractor's task schedule.
                objSub.GetDetails(typManifest.SubcontractorID, sSearch, "", "", "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

                sbSQL.Append("SELECT TaskSchedule.ID FROM TaskSchedule ")
                sbSQL.AppendLine("INNER JOIN TaskScheduleConfig ON TaskScheduleConfig.TaskScheduleID = TaskSchedule.ID ")

                ' The task ID and the config ID both come from parameter lookups rather than fixed
                ' values in the SQL.
                sbSQL.AppendLine(" WHERE TaskSchedule.TaskID = " & clsParamVar.GetID(typConnection, "TASKSCHEDULE", 94, ReturnTypes.NumField1, False))
                sbSQL.Append("AND TaskScheduleConfig.TaskConfigID = ")
                sbSQL.AppendLine(clsParamVar.GetNumericValue(typConnection, "TASKSCHEDULECONFIG", ReturnTypes.Value, "SUBCONTRACTOR_CODE", ReturnTypes.NumField1, False, False))
                sbSQL.AppendLine(" AND TaskScheduleConfig.ConfigValue = " & typConnection.dbcConnector.Str2SQL(sSearch))

                dsTaskSchedule = typConnection.dbcConnector.GetDataSet(sbSQL.ToString)

                ' If rows are found, the name is built from configuration. On a query error, the
                ' error is reported and sFileName stays empty for the dialog. With no schedule,
                ' the manifest number alone is used.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTaskSchedule)
                    Case TrueFalseErrorType.False

                        'Populate the File Name
                        Dim lTaskScheduleID As Long = dsTaskSchedule.Tables(0).Rows(0).Item("ID")
                        ' Only the first matching schedule is used when several rows come back.
                        Dim typTaskScheduleConfig_Lines As List(Of cls_TaskScheduleConfig) = clsTaskScheduleConfig.GetTaskScheduleConfig_Lines(lTaskScheduleID, typConnection, False)

                        ' DONE_FOLDER is prepended and FILE_PREFIX is appended to whatever
                        ' sFileName holds at that point, so the folder is kept whichever
                        ' line comes first.
                        For Each typTaskScheduleConfig As cls_TaskScheduleConfig In typTaskScheduleConfig_Lines

                            ' Each config line is classified by its parameter description, and
                            ' lines with other names are ignored.
                            Dim sConfigName As String = clsParamVar.GetValue(typConnection, "TASKSCHEDULECONFIG", 6, typTaskScheduleConfig.TaskConfigID, ReturnTypes.Description, False, False)

                            If sConfigName = "FILE_PREFIX" Then
                                sFileName = sFileName & typTaskScheduleConfig.ConfigValue
                            ElseIf sConfigName = "FILE_FORMAT" Then
                                sFileFormat = typTaskScheduleConfig.ConfigValue
                            ElseIf sConfigName = "DONE_FOLDER" Then

                                ' Example: DONE_FOLDER "C:\Out" and FILE_PREFIX "MAN_" with
                                ' manifest number 123 give "C:\Out\MAN_123.csv". A folder already
                                ' ending in a backslash gets no second one.
                                If typTaskScheduleConfig.ConfigValue = "" OrElse typTaskScheduleConfig.ConfigValue.EndsWith("\") Then
                                    sFileName = typTaskScheduleConfig.ConfigValue & sFileName
                                Else
                                    sFileName = typTaskScheduleConfig.ConfigValue & "\" & sFileName
                                End If

                            End If
                        Next

                        ' The manifest number and extension always come after any prefix.
                        sFileName = sFileName & typManifest.ManifestNumber & ".csv"
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Case Else
                        sFileName = typManifest.ManifestNumber & ".csv"
                End Select

                ' A false return means the user cancelled, so nothing is exported and the manifest
                ' is not flagged.
                If Not gcmlFunction.GetSaveAsFilename(SaveFileDialog, sFileName, sFileName, "CSV (Comma Delimited) (*.csv)|*.csv") Then
                    Exit Sub
                End If

                If sFileName = "" Then
                    Exit Sub
                End If

            End If

            If sFileFormat <> "" Then

                Dim lExportFormatID As Long

                ' The format text maps to a grid info ID, whose Name is the grid reference to
                ' load.
                lExportFormatID = clsParamVar.GetNumericValue(typConnection, "MANIFEST_EXPORT_FORMAT", ReturnTypes.Value, sFileFormat, ReturnTypes.NumField1, False, False)

                sGridReference = clsGridInfo.GetSQLStatement("WHERE ID = " & lExportFormatID, typConnection).Name
            Else
                ' With no format, the standard consignments-by-subcontractor grid is used.
                sGridReference = "grdManifestConsignmentsBySubcontractor"
            End If


            Dim grdExport As New DBGrid

            grdExport.InitialiseGrid(sGridReference, typConnection.dbcConnector, typConnection.chlHandler)
            ' The grid's SQL holds a %ManifestID% placeholder, which is filled before the refresh.
            grdExport.SQLVariables("%ManifestID%") = CStr(lManifestID)

            grdExport.RefreshData()

            ' An empty result writes no file and leaves SentToCarrierFlag unchanged.
            If grdExport.DataSource Is Nothing OrElse CType(grdExport.DataSource, DataView).Table Is Nothing OrElse CType(grdExport.DataSource, DataView).Table.Rows.Count = 0 Then
                Exit Sub
            End If

            'Export the grid
            Call AdvancedSearch.clsExportClass.ExportFileCommaDelimited(grdExport, sFileName, True, False, False)

            ' This is reached only after the export call returns without throwing, so a failed
            ' write does not flag the manifest.
            typConnection.dbcConnector.ExecSQL("UPDATE TMS_Manifest SET SentToCarrierFlag = 1 WHERE ID = " & lManifestID)

        Catch Excep As Exception
            ' Any exception stops the remaining steps, including the flag update, and is reported
            ' as critical.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try
    End Sub

#End Region

End Class
