''' <summary>
''' Maps TMS_ManifestDriver rows, which link a driver to a manifest with a MainDriver value, to
''' cls_TMS_ManifestDriver objects and builds the SQL that reads and writes them. The select joins
''' TMS_Driver, Param (twice) and TMS_Depot, so each row also carries the driver's employee number,
''' name, category, licence type and depot. GetManifestDriver returns those rows as a DataSet.
''' GetManifestDrivers turns each row into an object through Populate_TMS_ManifestDriver.
''' SaveManifestDriver joins one delete and all inserts into a single script for one ExecTransaction
''' call. Errors go to typConnection.chlHandler.Err_Handler and never reach the caller as
''' exceptions.
''' </summary>
Public Class clsTMS_ManifestDriver

#Region "Populate Function"
    ''' <summary>
    ''' DatasetIsEmpty gives one of three results. Error reports the connector's exception, False
    ''' (rows present) copies row lRow of the first table, and any other result leaves every field
    ''' 0. An lRow past the last row throws into the Catch, and the unfilled object is returned.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestDriver(ByVal dtsDataset As DataSet, _
                                           ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ManifestDriver
        Dim typTMS_ManifestDriver As New cls_TMS_ManifestDriver

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' The select qualifies [TMS_ManifestDriver].[ID], so the column named ID
                        ' here is the link row's own key and not a joined table's ID. The extra
                        ' joined columns are not copied.
                        typTMS_ManifestDriver.ID = .Item("ID")
                        typTMS_ManifestDriver.ManifestID = .Item("ManifestID")
                        typTMS_ManifestDriver.DriverID = .Item("DriverID")
                        ' MainDriver is held as an Integer and written back as that number by the
                        ' insert and update builders.
                        typTMS_ManifestDriver.MainDriver = .Item("MainDriver")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ManifestDriver
    End Function
#End Region

#Region "Update/Insert Functions"
    ''' <summary>
    ''' Runs the UPDATE keyed on ID through ExecSQL. It returns False and reports the connector's
    ''' error when ExecSQL fails, and also returns False after a caught exception.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestDriver(ByVal typTMS_ManifestDriver As cls_TMS_ManifestDriver, _
                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_TMS_ManifestDriver(typTMS_ManifestDriver, typConnection)

            blnResult = typConnection.dbcConnector.ExecSQL(strSQL)

            If blnResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Runs the INSERT through ExecSQL. ID is not part of the statement and the object's ID is not
    ''' refreshed afterwards.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestDriver(ByVal typTMS_ManifestDriver As cls_TMS_ManifestDriver, _
                        ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnResult As Boolean = False

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_TMS_ManifestDriver(typTMS_ManifestDriver, typConnection)

            blnResult = typConnection.dbcConnector.ExecSQL(strSQL)

            If blnResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function
#End Region

#Region "GetSQL Functions"
    ''' <summary>
    ''' With ManifestID 12, DriverID 4 and MainDriver 1 the statement ends VALUES ( 12, 4, 1 ). On
    ''' an exception the text becomes a LogCriticalError call instead.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ManifestDriver(ByVal typTMS_ManifestDriver As cls_TMS_ManifestDriver, _
                        ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typTMS_ManifestDriver
                strSQL = " INSERT INTO [TMS_ManifestDriver] "
                strSQL += " ( "
                strSQL += "  [ManifestID] "
                strSQL += ", [DriverID] "
                strSQL += ", [MainDriver] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                strSQL += "  " & .ManifestID
                strSQL += ", " & .DriverID
                strSQL += ", " & .MainDriver
                strSQL += " ) "

            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' For ID 3 this builds SET [ManifestID] = 12, [DriverID] = 4, [MainDriver] = 1 WHERE [ID] = 3,
    ''' so every column is overwritten from the object.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ManifestDriver(ByVal typTMS_ManifestDriver As cls_TMS_ManifestDriver, _
                        ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typTMS_ManifestDriver
                strSQL = " UPDATE [TMS_ManifestDriver] "
                strSQL += " SET "
                strSQL += "  [ManifestID] = " & .ManifestID
                strSQL += ", [DriverID] = " & .DriverID
                strSQL += ", [MainDriver] = " & .MainDriver
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL &= .ID
            End With

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes the single link row whose ID matches the object's ID. Delete_ManifestDriver reaches
    ''' this overload by wrapping a bare ID in a new object.
    ''' </summary>
    Public Overloads Shared Function GetSQL_Delete_TMS_ManifestDriver(ByVal typTMS_ManifestDriver As cls_TMS_ManifestDriver, _
                        ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [TMS_ManifestDriver] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & CStr(typTMS_ManifestDriver.ID)

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes every driver link of the manifest. SaveManifestDriver puts this first in its script
    ''' so that the inserts that follow form the whole set.
    ''' </summary>
    Public Overloads Shared Function GetSQL_Delete_TMS_ManifestDriver(ByVal lManifestID As Long, _
                        ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            strSQL = " DELETE [TMS_ManifestDriver] "
            strSQL &= " WHERE [ManifestID] = " & lManifestID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ''' <summary>
    ''' The LEFT JOINs keep link rows whose driver, category, licence type or depot row is missing,
    ''' and those columns come back null. sCondition follows the last join with no space added, so
    ''' it must start with one.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestDriver(ByVal sCondition As String, _
                        ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            ' Every joined table has its own ID, as the ON clauses show, so the link table's ID is
            ' named in full to avoid an ambiguous column.
            strSQL += "  [TMS_ManifestDriver].[ID] "
            strSQL += ", [ManifestID] "
            strSQL += ", [DriverID] "
            strSQL += ", [MainDriver] "
            strSQL += ", [TMS_Driver].[EmployeeNo] "
            strSQL += ", [TMS_Driver].[Name] "
            ' Param is joined twice under the aliases Category and LicenseType. The two
            ' Description columns are renamed so that both come back under distinct names.
            strSQL += ", [Category].[Description] AS Category "
            strSQL += ", [LicenseType].[Description] AS LicenseType "
            strSQL += ", [TMS_Depot].[Name] AS Depot "

            strSQL += " FROM [TMS_ManifestDriver] "
            strSQL += " LEFT JOIN [TMS_Driver] ON [TMS_Driver].ID = [TMS_ManifestDriver].[DriverID] "
            strSQL += " LEFT JOIN [Param] AS [Category] ON [Category].ID = [TMS_Driver].[CategoryID] "
            strSQL += " LEFT JOIN [Param] AS [LicenseType] ON [LicenseType].ID = [TMS_Driver].[LicenseTypeID] "
            strSQL += " LEFT JOIN [TMS_Depot] ON [TMS_Depot].ID = [TMS_Driver].[DepotID] "
            strSQL += sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function
#End Region

#Region "Get Functions"
    ''' <summary>
    ''' Returns one object built from the first row matching sSearchClause. No match, or a failed
    ''' query, gives an object with every field 0.
    ''' </summary>
    Public Shared Function GetTMS_ManifestDriver(ByVal sSearchClause As String, _
                        ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestDriver
        Dim typTMS_ManifestDriver As New cls_TMS_ManifestDriver

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_ManifestDriver(sSearchClause, typConnection)
            typTMS_ManifestDriver = Populate_TMS_ManifestDriver(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typTMS_ManifestDriver
    End Function

    Public Shared Function GetManifestDriver(ByVal lManifestID As Long, _
                        ByVal typConnection As clsConnectionVars) As DataSet
        Try
            Dim strSQL As String = ""
            ' For lManifestID 12 the condition becomes " WHERE ManifestID = 12", with the leading
            ' space that GetSQL_TMS_ManifestDriver needs.
            strSQL = GetSQL_TMS_ManifestDriver(" WHERE ManifestID = " & lManifestID, typConnection)

            Dim dtsDatasource As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            ' An Error result is reported but the DataSet is still returned. Every other result,
            ' empty or not, passes through gcmlFunction.SetDefault first.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDatasource)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    gcmlFunction.SetDefault(dtsDatasource, "")
            End Select

            ' If an exception is caught, execution reaches End Function without a Return, so the
            ' function yields Nothing.
            Return dtsDatasource


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Builds one object per row of the manifest's driver rows, in table order, and returns an
    ''' empty list on an error result or an exception.
    ''' </summary>
    Public Shared Function GetManifestDrivers(ByVal lManifestID As Long, _
                        ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_ManifestDriver)
        Dim lstManifestDrivers As New List(Of cls_TMS_ManifestDriver)
        Try
            Dim typManifestDrivers As New List(Of cls_TMS_ManifestDriver)
            Dim dtsManifestDrivers As DataSet
            dtsManifestDrivers = GetManifestDriver(lManifestID, typConnection)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsManifestDrivers)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    gcmlFunction.SetDefault(dtsManifestDrivers, "")

                    ' For an empty table the upper bound is -1, so the loop runs zero times. Each
                    ' Populate call checks DatasetIsEmpty again on the same DataSet.
                    For iCounter As Integer = 0 To dtsManifestDrivers.Tables(0).Rows.Count - 1
                        typManifestDrivers.Add(Populate_TMS_ManifestDriver(dtsManifestDrivers, typConnection, iCounter))
                    Next
            End Select

            ' The list is handed over only after the loop finishes, so an exception partway
            ' through returns an empty list instead of the rows read so far.
            lstManifestDrivers = typManifestDrivers
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return lstManifestDrivers
    End Function
#End Region

#Region "Save Functions"
    ''' <summary>
    ''' Builds one script of statements separated by CRLF: the delete by ManifestID, then one insert
    ''' per driver. For manifest 12 with two drivers that makes three statements, all passed to a
    ''' single ExecTransaction call. Each driver's ManifestID is overwritten in place. An empty list
    ''' leaves only the delete. A False from ExecTransaction is returned without calling
    ''' Err_Handler.
    ''' </summary>
    Public Shared Function SaveManifestDriver(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Delete_TMS_ManifestDriver(typManifest.ID, typConnection) & vbCrLf
            For i As Integer = 0 To typManifest.ManifestDriver.Count - 1
                typManifest.ManifestDriver(i).ManifestID = typManifest.ID
                strSQL &= GetSQL_Insert_TMS_ManifestDriver(typManifest.ManifestDriver(i), typConnection) & vbCrLf
            Next

            Return typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes one link row by its ID through ExecSQL. It returns False and reports the connector's
    ''' error when that fails.
    ''' </summary>
    Public Shared Function Delete_ManifestDriver(ByVal lManifestDriverID As Long, _
                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False

        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Delete_TMS_ManifestDriver(New cls_TMS_ManifestDriver With {.ID = lManifestDriverID}, typConnection)

            blnResult = typConnection.dbcConnector.ExecSQL(strSQL)

            If blnResult = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnResult
    End Function

#End Region

End Class
