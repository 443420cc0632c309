''' <summary>
''' Loads, builds and saves TMS_GPSDriver rows, each linking a driver to a GPS driver ID within a
''' fleet. GetGPSDrivers runs GetSQL_TMS_GPSDriver for one driver, which also joins the fleet group
''' parameter and its text in the current language, and returns the whole DataSet.
''' Populate_TMS_GPSDriver turns one row of such a DataSet into a cls_TMS_GPSDriver and records the
''' fleet it was loaded with. SaveGPSDriver replaces a driver's GPS links from its DriverFleetGroups
''' list with one delete by DriverID, then one insert per entry. Errors go to Err_Handler, and
''' builders return an EXEC LogCriticalError statement when building fails.
''' </summary>
Public Class clsGPSDriver

    ''' <summary>
    ''' Populate object TMS_GPSDriver from datatable row
    ''' </summary>
    Public Shared Function Populate_TMS_GPSDriver( _
            ByVal dtsDataset As DataSet, _
            ByVal typConnection As clsConnectionVars, _
            Optional ByVal lRow As Long = 0) As cls_TMS_GPSDriver

        ' The function's own name serves as the result variable. Assigning it before the Try means
        ' a blank object is returned when the set is empty or unreadable, or when a column fails
        ' to convert.
        Populate_TMS_GPSDriver = New cls_TMS_GPSDriver

        Try
            ' Rows are read only when DatasetIsEmpty returns False, meaning the set has data. True
            ' (empty) leaves the blank object, and Error is reported with the connector's last
            ' error.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                typConnection.dbcConnector.GetErrorException(), _
                                MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False
                    ' lRow is not checked against the row count. An index past the last row raises
                    ' an exception that the Catch reports, and the blank object is still returned.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        Populate_TMS_GPSDriver.ID = .Item("ID")
                        Populate_TMS_GPSDriver.DriverID = .Item("DriverID")
                        Populate_TMS_GPSDriver.GPSDriverID = .Item("GPSDriverID")
                        Populate_TMS_GPSDriver.FleetID = .Item("FleetID")
                        ' Copies the loaded FleetID into _OrigFleetID. This keeps the fleet as
                        ' read from the database, unchanged if FleetID is edited later.
                        Populate_TMS_GPSDriver._OrigFleetID = Populate_TMS_GPSDriver.FleetID
                    End With

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' This function saves all the GPS driver records of the driver
    ''' </summary>
    Public Shared Function SaveGPSDriver(typDriver As cls_TMS_Driver, _
                                         ByVal typConnection As clsConnectionVars) As Boolean
        Dim sSQL As String = ""

        Try
            'first delete GPS drivers matching drivers
            sSQL = GetSQL_Delete_TMS_GPSDriver(typDriver.ID, typConnection)
            ' If the delete fails, Exit Function returns the Boolean default, False, and no insert
            ' is tried.
            Dim bSuccess As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

            If Not bSuccess Then
                Exit Function
            End If

            ' Each entry of DriverFleetGroups becomes one TMS_GPSDriver row. An empty list skips
            ' the loop and returns True after the delete, leaving the driver with no GPS links.
            For i As Integer = 0 To typDriver.DriverFleetGroups.Count - 1

                ' Setting DriverID first lets entries added before the driver had its ID be saved
                ' against it.
                typDriver.DriverFleetGroups(i).DriverID = typDriver.ID
                sSQL = GetSQL_Insert_TMS_GPSDriver(typDriver.DriverFleetGroups(i), typConnection)
                bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                If Not bSuccess Then
                    ' The first failed insert stops the loop and False is returned. The remaining
                    ' entries are not inserted.
                    Exit For
                End If

            Next

            Return bSuccess

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function


    ''' <summary>
    ''' This function creates an SQL statement for inserting a TMS_GPSDriver record
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_GPSDriver(typTMS_GPSDriver As cls_TMS_GPSDriver, typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""

        Try
            With typTMS_GPSDriver
                ' All three values are numeric and concatenated directly. ID is omitted, so the
                ' database assigns it.
                mySQL = " INSERT INTO [TMS_GPSDriver] "
                mySQL += " ( "
                mySQL += "  [DriverID] "
                mySQL += ", [GPSDriverID] "
                mySQL += ", [FleetID] "
                mySQL += " ) "
                mySQL += " VALUES "
                mySQL += " ( "
                mySQL += "  " & .DriverID
                mySQL += ", " & .GPSDriverID
                mySQL += ", " & .FleetID
                mySQL += " ) "
            End With

        Catch ex As Exception
            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return mySQL

    End Function


    ''' <summary>
    ''' This function creates an SQL statement for updating a TMS_GPSDriver record
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_GPSDriver(typTMS_GPSDriver As cls_TMS_GPSDriver, typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""
        Try
            With typTMS_GPSDriver
                ' Rewrites every column, DriverID included, of the row found by ID, so the entry
                ' must already have been saved.
                mySQL = " UPDATE [TMS_GPSDriver] "
                mySQL += " SET "
                mySQL += "  [DriverID] = " & .DriverID
                mySQL += ", [GPSDriverID] = " & .GPSDriverID
                mySQL += ", [FleetID] = " & .FleetID
                mySQL += " WHERE "
                mySQL += " [ID] "
                mySQL += " = "
                mySQL &= .ID
            End With

        Catch ex As Exception
            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return mySQL

    End Function


    ''' <summary>
    ''' This function creates an SQL statement for deleting a TMS_GPSDriver record
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_GPSDriver(lDriverID As Long, typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""

        Try
            ' Matches on DriverID, so it removes every GPS link of the driver at once.
            ' SaveGPSDriver depends on this before it reinserts.
            mySQL = " DELETE [TMS_GPSDriver] "
            mySQL += " WHERE "
            mySQL += " [DriverID] = " & lDriverID

        Catch ex As Exception
            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return mySQL
    End Function


    ''' <summary>
    ''' This function creates an SQL statement for retrieving TMS_GPSDriver records
    ''' </summary>
    Public Shared Function GetSQL_TMS_GPSDriver(sCondition As String, typConnection As clsConnectionVars) As String
        Dim mySQL As String = ""

        Try
            mySQL = " SELECT "
            mySQL += "  [TMS_GPSDriver].[ID] "
            mySQL += ", [TMS_GPSDriver].[DriverID] "
            mySQL += ", [TMS_GPSDriver].[GPSDriverID] "
            mySQL += ", [TMS_GPSDriver].[FleetID] "
            ' The joined Param table also has an ID column, so the fleet group's own ID is
            ' returned under the separate name FleetGroupID.
            mySQL += ", P_FleetGroup.ID AS FleetGroupID "
            mySQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_FleetGroup", "P_FleetGroup_ML", "FleetGroupCode")
            mySQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_FleetGroup", "P_FleetGroup_ML", "FleetGroupDesc")
            ' LEFT JOINs keep GPS rows whose FleetID matches no parameter, leaving the fleet group
            ' columns null. A group matches where Param is 'FLEET_GROUP' and NumField1 equals
            ' FleetID.
            mySQL += " FROM [TMS_GPSDriver] "
            'Add 'FLEET_GROUP' param
            mySQL += " LEFT JOIN Param AS P_FleetGroup ON (P_FleetGroup.Param = 'FLEET_GROUP' AND P_FleetGroup.NumField1 = TMS_GPSDriver.FleetID) "
            ' The Param_ML row is joined only for the current language. When that language has no
            ' row, the join finds nothing but the GPS row is kept.
            mySQL += " LEFT JOIN Param_ML AS P_FleetGroup_ML ON (P_FleetGroup_ML.ParamID = P_FleetGroup.ID AND P_FleetGroup_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"

            ' The condition follows the joins, so it must name columns with their table, as
            ' GetGPSDrivers does with [TMS_GPSDriver].[DriverID]. A bare [ID] would match both
            ' TMS_GPSDriver and Param.
            mySQL += sCondition

        Catch ex As Exception
            mySQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return mySQL

    End Function


    ''' <summary>
    ''' This function returns a dataset of the TMS_GPSDriver records for a given driver ID
    ''' </summary>
    Public Shared Function GetGPSDrivers(lDriverID As Long, typConnection As clsConnectionVars) As DataSet
        Dim dtsDataset As New DataSet
        Try
            Dim sSQL As String = ""

            sSQL = clsGPSDriver.GetSQL_TMS_GPSDriver(" WHERE [TMS_GPSDriver].[DriverID] = " & lDriverID, typConnection)

            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
            ' An empty result is not an error. Every outcome other than Error is passed to
            ' gcmlFunction.SetDefault before the DataSet is returned.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case Else
                    Call gcmlFunction.SetDefault(dtsDataset, "")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' On a read error the DataSet from GetDataSet is returned as it is. If an exception
        ' happened before that assignment, the new empty DataSet is returned.
        Return dtsDataset
    End Function

End Class
