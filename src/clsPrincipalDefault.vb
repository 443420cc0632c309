' Reads, saves and looks up principal default rows by building SQL text and running it through the
' connector held in the connection object. Each row holds the customer-order and stock-order
' charging units of measure for a principal, warehouse and product group. Reads wrap a query with
' joins that resolve each unit's code and description, then Populate_WMS_PrincipalDefault maps one
' row into a cls_PrincipalDefault. Writes build an INSERT or UPDATE and run it inside a
' transaction, which is committed only if it executes and rolled back otherwise. Failures go to
' the connection's error handler, and the method then returns its starting value: a blank object,
' False or a logging statement.
Option Strict On
Option Explicit On
Imports ICS_Enums
Imports DBConnector
Imports CentralHandlerLibrary
Public Class clsPrincipalDefault

    ''' <summary>
    ''' Fills a new object from row iRow of the first table. An empty dataset gives a blank object
    ''' with ID 0 and Active left at Yes. A row index past the end, or a failed conversion, is
    ''' caught and reported, and the partly filled object is still returned.
    ''' </summary>
    Public Shared Function Populate_WMS_PrincipalDefault(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_PrincipalDefault

        Dim typWMS_PrincipalDefault As New cls_PrincipalDefault
        Try
            ' DatasetIsEmpty answers with three states, and only False (rows present) leads to the
            ' mapping below.
            Dim eDatasetState As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If eDatasetState <> TrueFalseErrorType.Error Then
                If eDatasetState = TrueFalseErrorType.False Then
                    With dtsDataset.Tables(0).Rows(iRow)
                        ' CLng on a DBNull value throws, so these columns must be non-null. Any
                        ' failure stops the mapping at that column.
                        typWMS_PrincipalDefault.ID = CLng(.Item("ID"))
                        typWMS_PrincipalDefault.PrincipalID = CLng(.Item("PrincipalID"))
                        typWMS_PrincipalDefault.WarehouseID = CLng(.Item("WarehouseID"))
                        typWMS_PrincipalDefault.ProductGroupID = CLng(.Item("ProductGroupID"))
                        typWMS_PrincipalDefault.CustOrderChargingUOM = CLng(.Item("CustOrderChargingUOM"))
                        typWMS_PrincipalDefault.StockOrderChargingUOM = CLng(.Item("StockOrderChargingUOM"))
                        typWMS_PrincipalDefault.CreatedByID = CLng(.Item("CreatedByID"))
                        typWMS_PrincipalDefault.UpdatedByID = CLng(.Item("UpdatedByID"))
                        ' A null date leaves the field at the default Date value rather than
                        ' failing the conversion.
                        If Not IsDBNull(.Item("DateCreated")) Then
                            typWMS_PrincipalDefault.DateCreated = CDate(.Item("DateCreated"))
                        End If
                        If Not IsDBNull(.Item("DateUpdated")) Then
                            typWMS_PrincipalDefault.DateUpdated = CDate(.Item("DateUpdated"))
                        End If
                        typWMS_PrincipalDefault.Active = CType(.Item("Active"), YesNoType)

                        ' These four columns exist only in the query built by
                        ' GetSQL_WMS_PrincipalDefault, so a DataSet from any other query makes
                        ' these lookups throw. ToString turns a DBNull from an unmatched join into
                        ' an empty string.
                        typWMS_PrincipalDefault._CO_ChargingUOMCode = .Item("CO_ChargingUOMCode").ToString
                        typWMS_PrincipalDefault._CO_ChargingUOMDesc = .Item("CO_ChargingUOMDesc").ToString
                        typWMS_PrincipalDefault._SO_ChargingUOMCode = .Item("SO_ChargingUOMCode").ToString
                        typWMS_PrincipalDefault._SO_ChargingUOMDesc = .Item("SO_ChargingUOMDesc").ToString

                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_PrincipalDefault
    End Function

    ''' <summary>
    ''' Returns True only when the UPDATE executes and the commit also succeeds.
    ''' </summary>
    Public Shared Function UpdateWMS_PrincipalDefault(ByVal typWMS_PrincipalDefault As cls_PrincipalDefault, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bNoErrors As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_WMS_PrincipalDefault(typWMS_PrincipalDefault, typConnection)
            bNoErrors = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bNoErrors Then
                bNoErrors = typConnection.dbcConnector.CommitTransaction()
            End If
            ' Covers both an execute failure and a commit failure. The rollback runs first, then
            ' the connector's stored error is reported.
            If Not bNoErrors Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            ' An exception anywhere after BeginTransaction also rolls back, so no transaction is
            ' left open on the connector.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bNoErrors
    End Function

    ''' <summary>
    ''' Same flow as UpdateWMS_PrincipalDefault. The ID the database assigns is not read back, so
    ''' the passed object keeps its old ID.
    ''' </summary>
    Public Shared Function InsertWMS_PrincipalDefault(ByVal typWMS_PrincipalDefault As cls_PrincipalDefault, ByVal typConnection As clsConnectionVars) As Boolean


        Dim bNoErrors As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_WMS_PrincipalDefault(typWMS_PrincipalDefault, typConnection)
            bNoErrors = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bNoErrors Then
                bNoErrors = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bNoErrors Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                ' Clears the connector's stored error once it has been reported; the update method
                ' does not do this step.
                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bNoErrors
    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the database supplies it. Each value is joined into
    ''' the text as is: longs as digits, dates through Date2SQL and Active as the enum's number. On
    ''' an exception the result is an EXEC LogCriticalError statement naming this method, so the
    ''' caller executes that instead of an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_PrincipalDefault(ByVal typWMS_PrincipalDefault As cls_PrincipalDefault, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typWMS_PrincipalDefault

                sSQL = " INSERT INTO [WMS_PrincipalDefault] "
                sSQL += " ( "
                sSQL += "  [PrincipalID] "
                sSQL += ", [WarehouseID] "
                sSQL += ", [ProductGroupID] "
                sSQL += ", [CustOrderChargingUOM] "
                sSQL += ", [StockOrderChargingUOM] "
                sSQL += ", [CreatedByID] "
                sSQL += ", [UpdatedByID] "
                sSQL += ", [DateCreated] "
                sSQL += ", [DateUpdated] "
                sSQL += ", [Active] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .PrincipalID
                sSQL += ", " & .WarehouseID
                sSQL += ", " & .ProductGroupID
                sSQL += ", " & .CustOrderChargingUOM
                sSQL += ", " & .StockOrderChargingUOM
                sSQL += ", " & .CreatedByID
                sSQL += ", " & .UpdatedByID
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL += ", " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                sSQL += ", " & CInt(.Active)
                sSQL += " ) "

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Overwrites every column, CreatedByID and DateCreated included, so the object should be fully
    ''' loaded first or those columns take its zero and default values. An object whose ID was never
    ''' set targets [ID] = 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_PrincipalDefault(ByVal typWMS_PrincipalDefault As cls_PrincipalDefault, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            With typWMS_PrincipalDefault

                sSQL = " UPDATE [WMS_PrincipalDefault] "
                sSQL += " SET "
                sSQL += "  [PrincipalID] = " & .PrincipalID
                sSQL += ", [WarehouseID] = " & .WarehouseID
                sSQL += ", [ProductGroupID] = " & .ProductGroupID
                sSQL += ", [CustOrderChargingUOM] = " & .CustOrderChargingUOM
                sSQL += ", [StockOrderChargingUOM] = " & .StockOrderChargingUOM
                sSQL += ", [CreatedByID] = " & .CreatedByID
                sSQL += ", [UpdatedByID] = " & .UpdatedByID
                sSQL += ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL += ", [DateUpdated] = " & typConnection.dbcConnector.Date2SQL(.DateUpdated)
                sSQL += ", [Active] = " & CInt(.Active)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Only builds the DELETE text for the object's ID; no method here executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_WMS_PrincipalDefault(ByVal typWMS_PrincipalDefault As cls_PrincipalDefault, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [WMS_PrincipalDefault] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typWMS_PrincipalDefault.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Wraps the SELECT in a derived table named WMS_PrincipalDefault. This lets sCondition filter
    ''' and sort on plain column names and on the aliased UOM columns. sCondition is appended
    ''' verbatim, so it must carry its own WHERE or ORDER BY and a leading space.
    ''' </summary>
    Public Shared Function GetSQL_WMS_PrincipalDefault(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try
            sSQL = " SELECT * FROM (" & vbNewLine
            sSQL += " SELECT " & vbNewLine
            sSQL += "  PDEF.[ID] " & vbNewLine
            sSQL += ", PDEF.[PrincipalID] " & vbNewLine
            sSQL += ", PDEF.[WarehouseID] " & vbNewLine
            sSQL += ", PDEF.[ProductGroupID] " & vbNewLine
            sSQL += ", PDEF.[CustOrderChargingUOM] " & vbNewLine
            ' ISNULL takes the translated code and description for the current language from
            ' Param_ML when that row exists. Otherwise it falls back to the base Param values.
            sSQL += ", ISNULL(COPUOMML.Code, COPUOM.Code) AS CO_ChargingUOMCode " & vbNewLine
            sSQL += ", ISNULL(COPUOMML.Description, COPUOM.Description) AS CO_ChargingUOMDesc " & vbNewLine
            sSQL += ", PDEF.[StockOrderChargingUOM] " & vbNewLine
            sSQL += ", ISNULL(SOPUOMML.Code, SOPUOM.Code) AS SO_ChargingUOMCode " & vbNewLine
            sSQL += ", ISNULL(SOPUOMML.Description, SOPUOM.Description) AS SO_ChargingUOMDesc " & vbNewLine
            sSQL += ", PDEF.[CreatedByID] " & vbNewLine
            sSQL += ", PDEF.[UpdatedByID] " & vbNewLine
            sSQL += ", PDEF.[DateCreated] " & vbNewLine
            sSQL += ", PDEF.[DateUpdated] " & vbNewLine
            sSQL += ", PDEF.[Active] " & vbNewLine
            sSQL += " FROM [WMS_PrincipalDefault] PDEF " & vbNewLine
            ' LEFT JOINs keep a default row even when its UOM ID has no matching Param row of type
            ' UNIT_OF_MEASURE. In that case the code and description come back null.
            sSQL += " LEFT JOIN Param COPUOM ON COPUOM.ID = PDEF.CustOrderChargingUOM AND COPUOM.Param = 'UNIT_OF_MEASURE' " & vbNewLine
            ' The language ID is read from sysInfo when the text is built, so the same text reused
            ' after a language change still uses the old language.
            sSQL += " LEFT JOIN Param_ML COPUOMML ON COPUOMML.ParamID = COPUOM.ID AND COPUOMML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL += " LEFT JOIN Param SOPUOM ON SOPUOM.ID = PDEF.StockOrderChargingUOM AND SOPUOM.Param = 'UNIT_OF_MEASURE' " & vbNewLine
            sSQL += " LEFT JOIN Param_ML SOPUOMML ON SOPUOMML.ParamID = SOPUOM.ID AND SOPUOMML.LanguageID = " & sysInfo.CurrentLanguageID & vbNewLine
            sSQL += " ) AS WMS_PrincipalDefault " & vbNewLine
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL

    End Function

    ''' <summary>
    ''' Looks up by primary key. No match yields a blank object with ID 0.
    ''' </summary>
    Public Shared Function GetPrincipalDefault(ByVal lWMS_PrincipalDefaultID As Long, ByVal typConnection As clsConnectionVars) As cls_PrincipalDefault

        Dim typWMS_PrincipalDefault As New cls_PrincipalDefault
        Try

            typWMS_PrincipalDefault = GetWMS_PrincipalDefault(" WHERE [ID] = " & lWMS_PrincipalDefaultID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_PrincipalDefault
    End Function

    ''' <summary>
    ''' Each key matches either its exact value or 0 as a wildcard, and only Active = 1 rows count.
    ''' With positive IDs, the descending sort puts specific values ahead of wildcards, and
    ''' principal outranks warehouse, which outranks product group. Populate then takes the first
    ''' row. Example: rows (0,0,0), (5,0,0) and (5,3,0), with a request for principal 5, warehouse
    ''' 3, group 7, all match and sort as (5,3,0), (5,0,0), (0,0,0), so (5,3,0) is returned.
    ''' </summary>
    Public Shared Function GetPrincipalDefault(ByVal lPrincipalID As Long, ByVal lWarehouseID As Long, ByVal lProductGroupdID As Long, ByVal typConnection As clsConnectionVars) As cls_PrincipalDefault

        Dim typWMS_PrincipalDefault As New cls_PrincipalDefault
        Try
            typWMS_PrincipalDefault = GetWMS_PrincipalDefault(" WHERE " _
                                                              & " (PrincipalID = 0 OR PrincipalID = " & lPrincipalID & " ) " & vbNewLine _
                                                              & " AND (WarehouseID = 0 OR WarehouseID = " & lWarehouseID & " ) " & vbNewLine _
                                                              & " AND (ProductGroupID = 0 OR ProductGroupID = " & lProductGroupdID & " ) " & vbNewLine _
                                                              & " AND Active = 1 " & vbNewLine _
                                                              & " ORDER BY PrincipalID DESC, WarehouseID DESC, ProductGroupID DESC " & vbNewLine _
                                                              , typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_PrincipalDefault
    End Function

    ''' <summary>
    ''' Builds the query, fetches it and maps only the first row. When several rows match, the ORDER
    ''' BY in sSearchClause decides which one wins.
    ''' </summary>
    Public Shared Function GetWMS_PrincipalDefault(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PrincipalDefault

        Dim typWMS_PrincipalDefault As New cls_PrincipalDefault
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_PrincipalDefault(typConnection, sSearchClause)

            ' An error from GetDataSet is not checked here. Populate's DatasetIsEmpty call sees it
            ' and reports it.
            typWMS_PrincipalDefault = Populate_WMS_PrincipalDefault(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_PrincipalDefault
    End Function


    ''' <summary>
    ''' True when any row has exactly these three keys, whatever its Active flag or ID. Here 0 is
    ''' matched literally, not as a wildcard. An error and an empty result both return False, so the
    ''' caller cannot tell them apart.
    ''' </summary>
    Public Shared Function Exists(ByVal typPrincipalDefault As cls_PrincipalDefault, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bNoErrors As Boolean = False
        Try
            Dim sSavedSQL As String = ""
            Dim dsTemp As DataSet
            Dim sCriteria As String = ""

            sCriteria = " WHERE "
            sCriteria += " (PrincipalID = " & typPrincipalDefault.PrincipalID.ToString & " ) "
            sCriteria += " AND (WarehouseID = " & typPrincipalDefault.WarehouseID.ToString & " ) "
            sCriteria += " AND (ProductGroupID = " & typPrincipalDefault.ProductGroupID.ToString & " ) "

            sSavedSQL = GetSQL_WMS_PrincipalDefault(typConnection, sCriteria)
            dsTemp = typConnection.dbcConnector.GetDataSet(sSavedSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsTemp)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    bNoErrors = True
                ' No matching row leaves the result False without reporting anything.
                Case TrueFalseErrorType.True
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bNoErrors

    End Function

End Class
