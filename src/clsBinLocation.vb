' Reads, checks and writes rows of the WMS_BinLocation table, building each SQL statement as text
' and running it through the connector carried in clsConnectionVars. Reads go through
' GetSQL_WMS_BinLocation, which wraps the table in a derived table whose Code and Description are
' resolved for the current language, so any caller condition filters on those resolved values.
' Populate_WMS_BinLocationList then maps the returned rows into cls_WMS_BinLocation objects.
' Writes choose between a full UPDATE and one that leaves Code and Description alone, handing
' those text fields to clsBinLocation_ML when a non-default language is active. Errors go to the
' handler's Err_Handler and come back as False, empty or default results rather than exceptions,
' and GetDetails is the only method that needs an instance, reading the exclude-WIP flag set by
' the constructor.
Imports System.Data.SqlClient

''' <summary>
''' Implements the AdvancedTextBox lookup interface so a text box can resolve a typed bin code or
''' description into an ID; every other routine is Shared and takes its connection as a parameter.
''' </summary>
Public Class clsBinLocation
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Read only by GetDetails: when True, code and description lookups skip any bin whose type is
    ''' the work-in-progress type.
    ''' </summary>
    Dim _bExcludeWIP As Boolean

    Sub New()

    End Sub

    ''' <summary>
    ''' Only stores the flag; the connection is used solely to report an exception, so the instance
    ''' keeps no reference to it.
    ''' </summary>
    Sub New(ByVal bExcludeWIP As Boolean, ByVal typConnection As clsConnectionVars)
        Try
            _bExcludeWIP = bExcludeWIP

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the INSERT directly with ExecSQL, outside any transaction, so a caller that needs the
    ''' insert grouped with other statements must not rely on this method for that.
    ''' </summary>
    Public Shared Function InsertBinLocation(ByVal typWMS_BinLocation As cls_WMS_BinLocation, typConnection As clsConnectionVars) As Boolean


        Try

            Dim sSQL As String = ""

            ' If Code is empty the builder reports the problem itself and returns an empty string,
            ' which is then passed to ExecSQL as it is.
            sSQL = GetSQL_Insert_WMS_BinLocation(typWMS_BinLocation, typConnection)

            'Execute SQL Command
            If typConnection.dbcConnector.ExecSQL(sSQL) = False Then
                ' ExecSQL only signals failure with False, so the connector's stored exception is
                ' fetched to give the error report its detail.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Return False
            End If

            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
            Return False
        End Try

    End Function

    '   ======================================================================================================
    '    Procedure : Update_BinLocation
    '    Purpose   :
    '    Inputs    : BinLocation Structure - typBinLocation
    '    Outputs   : Boolean - True or false, depending on if call was successful
    '   ======================================================================================================
    Public Shared Function UpdateBinLocation(ByVal typWMS_BinLocation As cls_WMS_BinLocation, typConnection As clsConnectionVars, Optional ByVal bWIthinTxn As Boolean = False) As Boolean

        ' Chooses the statement by language: when display-only multilingual mode is on, or the
        ' user works in the default language, the full UPDATE writes Code and Description to the
        ' base row. Otherwise the NonML UPDATE leaves them untouched and clsBinLocation_ML writes
        ' them. With bWIthinTxn False this method begins, commits or rolls back its own
        ' transaction; with True the caller is expected to have begun one, receives only the
        ' result and must commit or roll back itself.
        Dim sSQL As String = ""
        Dim bResult As Boolean

        Try
            'Get UPDATE statement
            If (Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = True Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
                sSQL = GetSQL_Update_WMS_BinLocation(typWMS_BinLocation, typConnection)
            Else
                sSQL = GetSQL_Update_WMS_BinLocation_NonML(typWMS_BinLocation, typConnection)
            End If

            'Execute SQL Command
            If bWIthinTxn = False Then typConnection.dbcConnector.BeginTransaction()


            ' ExecTransaction is used on both paths, so the statement joins either the transaction
            ' opened just above or the caller's open one.
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' This is the exact negation of the earlier language test, so the multilingual write
            ' runs only after the NonML statement succeeded. For example, with default language 1,
            ' current language 2 and display-only off, the NonML SQL runs and then the ML row is
            ' updated.
            If bResult = True AndAlso (Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = False And Not (typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID)) Then
                ' Both statements sit in the same transaction, so a failure here makes the
                ' rollback below undo the base-row update as well.
                bResult = clsBinLocation_ML.Update_WMS_BinLocation_ML(typWMS_BinLocation, typConnection)
            End If

            If bWIthinTxn = False Then
                If bResult = True Then
                    typConnection.dbcConnector.CommitTransaction()
                    Return True
                Else
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                End If
            Else
                ' In caller-owned mode a failure is neither rolled back nor reported here; the
                ' caller sees only False.
                Return bResult
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
            Return False
        End Try
    End Function

    '   ======================================================================================================
    '    Procedure : Get_BinLocation
    '    Purpose   :
    '    Inputs    : Long - lBinLocationID, ID of BinLocation to return
    '    Outputs   : BinLocation Structure - typBinLocation, populated with BinLocation information
    '   ======================================================================================================
    Public Shared Function GetWMS_BinLocation(ByVal lBinLocationID As Long, typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_WMS_BinLocation

        ' Turns the ID into the condition " WHERE [ID] = n" and reuses the condition overload, so
        ' the same language resolution and the same empty-object result on no match apply. If that
        ' overload hits an exception it returns Nothing, and so does this method. bHeaderOnly is
        ' passed through but neither overload reads it.
        Dim typBinLocation As New cls_WMS_BinLocation

        Try
            typBinLocation = GetWMS_BinLocation(" WHERE [ID] = " & lBinLocationID, typConnection, bHeaderOnly)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

        Return typBinLocation
    End Function

    '   ======================================================================================================
    '    Procedure : Get_BinLocation
    '    Purpose   :
    '    Inputs    : String - sCondition
    '    Outputs   : BinLocation Structure - typBinLocation, populated with BinLocation information
    '   ======================================================================================================
    Public Shared Function GetWMS_BinLocation(ByVal sCondition As String, typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As cls_WMS_BinLocation

        ' Returns the first mapped row when several match, and a fresh default cls_WMS_BinLocation
        ' when none match. Because this variable starts without an object, an exception before it
        ' is assigned makes the method return Nothing rather than an empty bin.
        Dim typBinLocation As cls_WMS_BinLocation
        Dim colBinLocation As List(Of cls_WMS_BinLocation) = New List(Of cls_WMS_BinLocation)

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_BinLocation(typConnection, sCondition)
            ' Populate_WMS_BinLocationList reports a failed dataset itself and returns an empty
            ' list, which sends control to the default-object branch below.
            colBinLocation = Populate_WMS_BinLocationList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

            If colBinLocation.Count > 0 Then
                typBinLocation = colBinLocation(0)
            Else
                typBinLocation = New cls_WMS_BinLocation
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

        Return typBinLocation
    End Function

    ''' <summary>
    ''' Same query path as the single-row overload but returns every matching row; the result is an
    ''' empty list on no match and on any error.
    ''' </summary>
    Public Shared Function GetWMS_BinLocations(ByVal sCondition As String, typConnection As clsConnectionVars, Optional ByVal bHeaderOnly As Boolean = False) As List(Of cls_WMS_BinLocation)

        Dim colBinLocation As List(Of cls_WMS_BinLocation) = New List(Of cls_WMS_BinLocation)

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_WMS_BinLocation(typConnection, sCondition)
            colBinLocation = Populate_WMS_BinLocationList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

        Return colBinLocation
    End Function

    '   ======================================================================================================
    '    Procedure : IsExist_BinLocation
    '    Purpose   : Determines if a Code exists on WMS_BinLocation table
    '    Inputs    : String - sCode, Code for BinLocation to check
    '                Long - iBinLocationID, ID of BinLocation to ignore
    '    Outputs   : Boolean - True or False, depending on existence
    '   ======================================================================================================
    Public Shared Function IsExist_BinLocation(ByVal sCode As String, ByVal lWarehouseID As Long, typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        ' Returns True when another bin in the same warehouse already uses the code. lExceptID is
        ' the record being edited, so it does not clash with itself; with the default 0 only a row
        ' whose ID is 0 is skipped. On a query error the method also returns True, so a caller
        ' using it to block duplicates refuses the save rather than allowing a possible duplicate.
        ' Code is compared against the language-resolved value in the derived table.
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            ' Str2SQL is applied to the code, the only text value here; warehouse and except IDs
            ' are Long values concatenated as numbers. For example, code A-01, warehouse 3 and
            ' except 17 give a condition ending " AND ID <> 17 AND WarehouseID = 3".
            sCondition = " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            sCondition = sCondition & " AND ID <> " & lExceptID
            sCondition = sCondition & " AND WarehouseID = " & lWarehouseID

            sSQL = GetSQL_WMS_BinLocation(typConnection, sCondition)

            ' DatasetIsEmpty answers with three states: False means rows came back, so the code
            ' exists; True means no row, so it is free; Error is treated like existing.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(sSQL))
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns True when another active bin in the warehouse already occupies the same aisle, bay
    ''' and height. Because of the Active = 1 filter, an inactive bin never blocks a position. For
    ''' example, aisle 2, bay 5, height 1 in warehouse 3 with except ID 17 matches any other active
    ''' bin at 2/5/1 there. A query error also counts as occupied.
    ''' </summary>
    Public Shared Function IsExist_BinPosition(ByVal iAisle As Integer, ByVal iBay As Integer, ByVal iHeight As Integer, ByVal lWarehouseID As Long, ByVal lExceptID As Long, typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            sCondition = " WHERE "
            sCondition = sCondition & " Aisle = " & iAisle
            sCondition = sCondition & " AND Bay = " & iBay
            sCondition = sCondition & " AND Height = " & iHeight
            sCondition = sCondition & " AND ID <> " & lExceptID
            sCondition = sCondition & " AND WarehouseID = " & lWarehouseID
            sCondition = sCondition & " AND Active = " & 1

            sSQL = GetSQL_WMS_BinLocation(typConnection, sCondition)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(sSQL))
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Returns True when the warehouse already has a bin of the work-in-progress type other than
    ''' lExceptID. It queries the base table directly, without the language-resolving wrapper,
    ''' because only the ID and type are needed. A query error again counts as existing.
    ''' </summary>
    Public Shared Function IsExistWIPLocation(ByVal lWarehouseID As Long, ByVal lExceptID As Long, typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""

            sSQL = "SELECT TOP 1 ID FROM WMS_BinLocation "
            sSQL = sSQL & " WHERE WarehouseID =" & lWarehouseID
            ' The work-in-progress type's row ID is looked up through clsBinLocationTypeVar at run
            ' time, so it is never hard-coded.
            sSQL = sSQL & " AND BinTypeID = " & clsBinLocationTypeVar.GetID(BinLocationType.WorkInProgress, typConnection)
            sSQL = sSQL & " AND ID <> " & lExceptID

            Select Case typConnection.dbcConnector.DatasetIsEmpty(typConnection.dbcConnector.GetDataSet(sSQL))
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

        Return True
    End Function

    '   ======================================================================================================
    '    Procedure : Populate_WMS_BinLocationList
    '    Purpose   : Populates a BinLocation structure with values from the specified row of a dataset
    '    Inputs    : Dataset  - Dataset to populate from
    '                Row - Row of Datatset to populate from
    '    Outputs   : BinLocation Structure - Populated structure
    '   ======================================================================================================
    Public Shared Function Populate_WMS_BinLocationList(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars) As List(Of cls_WMS_BinLocation)

        ' Maps every row of the first table into a new cls_WMS_BinLocation, in row order. An empty
        ' dataset and a failed dataset both give an empty list; only the failure is reported. Each
        ' column other than LastUpdated is assigned without a null check, so a DBNull there raises
        ' an exception. That exception is caught and reported, and the list returned then holds
        ' only the rows mapped before it.
        Dim typBinLocation As cls_WMS_BinLocation
        Dim resDataset As DBConnector.TrueFalseErrorType

        Dim colBinLocation As New List(Of cls_WMS_BinLocation)

        Try
            resDataset = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If resDataset <> DBConnector.TrueFalseErrorType.Error Then
                If resDataset = DBConnector.TrueFalseErrorType.False Then
                    For Each dtrData As DataRow In dtsDataset.Tables(0).Rows

                        typBinLocation = New cls_WMS_BinLocation
                        typBinLocation.ID = dtrData("ID")
                        typBinLocation.WarehouseID = dtrData("WarehouseID")
                        ' ToString lets a DBNull Code or Description come through as text instead
                        ' of failing the assignment, unlike the numeric columns.
                        typBinLocation.Code = dtrData("Code").ToString
                        typBinLocation.Description = dtrData("Description").ToString
                        typBinLocation.BinClassID = dtrData("BinClassID")
                        typBinLocation.BinTypeID = dtrData("BinTypeID")
                        typBinLocation.Aisle = dtrData("Aisle")
                        typBinLocation.Bay = dtrData("Bay")
                        typBinLocation.Height = dtrData("Height")
                        typBinLocation.Length = dtrData("Length")
                        typBinLocation.Width = dtrData("Width")
                        typBinLocation.HeightDim = dtrData("HeightDim")
                        typBinLocation.Weight = dtrData("Weight")
                        typBinLocation.VolumeUse = dtrData("VolumeUse")
                        typBinLocation.WeightUse = dtrData("WeightUse")
                        typBinLocation.WHAreaID = dtrData("WHAreaID")
                        typBinLocation.AccessRatingID = dtrData("AccessRatingID")
                        typBinLocation.TemperatureZoneID = dtrData("TemperatureZoneID")
                        typBinLocation.PrincipalID = dtrData("PrincipalID")
                        typBinLocation.DGClassID = dtrData("DGClassID")
                        typBinLocation.RMS_CarriageID = dtrData("RMS_CarriageID")
                        typBinLocation.Active = dtrData("Active")
                        ' LastUpdated is the one column allowed to be null; when it is, the
                        ' object's property keeps whatever value the new object started with.
                        If IsDBNull(dtrData("LastUpdated")) = False Then typBinLocation.LastUpdated = dtrData("LastUpdated")
                        typBinLocation.PickSequenceNo = dtrData("PickSequenceNo")
                        typBinLocation.QuantityUse = dtrData("QuantityUse")
                        typBinLocation.StorageType = dtrData("StorageType")
                        typBinLocation.PickfaceFlag = dtrData("PickfaceFlag")
                        colBinLocation.Add(typBinLocation)
                    Next
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

        Return colBinLocation
    End Function

    '   ======================================================================================================
    '    Procedure : Populate_BinLocation
    '    Purpose   : Populates a BinLocation structure with values from the specified row of a dataset
    '    Inputs    : Dataset  - Dataset to populate from
    '                Row - Row of Datatset to populate from
    '    Outputs   : BinLocation Structure - Populated structure
    '   ======================================================================================================
    Public Shared Function Populate_WMS_BinLocation(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_WMS_BinLocation

        ' Maps the whole dataset and then indexes it, so lRow counts from 0. An empty or failed
        ' dataset gives an empty list, and indexing it throws out of this method, since there is
        ' no handler here.
        Return Populate_WMS_BinLocationList(dtsDataset, typConnection)(lRow)

    End Function

    '   ======================================================================================================
    '    Procedure : GetSQL_Update_WMS_BinLocation
    '    Purpose   : Produces a SQL UPDATE query for a BinLocation structure
    '    Inputs    : BinLocation structure - typBinLocation, BinLocation to produce SQL for
    '    Outputs   : String - SQL Statement
    '   ======================================================================================================
    Public Shared Function GetSQL_Update_WMS_BinLocation(typWMS_BinLocation As cls_WMS_BinLocation, typConnection As clsConnectionVars) As String

        ' Builds the full UPDATE used in the default-language case, writing Code and Description
        ' to the base row along with every other column except PickSequenceNo. Leaving
        ' PickSequenceNo out means editing a bin keeps its pick order. The row is chosen by .ID,
        ' so an unsaved object with ID 0 updates only a row whose ID is 0.
        Dim sSQL As String = ""

        Try
            With typWMS_BinLocation
                ' An empty code stops the build: the error is shown and an empty string is
                ' returned instead of SQL.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                ' Build UPDATE statement
                '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                sSQL = " UPDATE [WMS_BinLocation] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [WarehouseID] = " & .WarehouseID
                sSQL = sSQL & ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", [BinClassID] = " & .BinClassID
                sSQL = sSQL & ", [BinTypeID] = " & .BinTypeID
                sSQL = sSQL & ", [Aisle] = " & .Aisle
                sSQL = sSQL & ", [Bay] = " & .Bay
                sSQL = sSQL & ", [Height] = " & .Height
                sSQL = sSQL & ", [Length] = " & .Length
                sSQL = sSQL & ", [Width] = " & .Width
                sSQL = sSQL & ", [HeightDim] = " & .HeightDim
                sSQL = sSQL & ", [Weight] = " & .Weight
                sSQL = sSQL & ", [VolumeUse] = " & .VolumeUse
                sSQL = sSQL & ", [WeightUse] = " & .WeightUse
                sSQL = sSQL & ", [WHAreaID] = " & .WHAreaID
                sSQL = sSQL & ", [AccessRatingID] = " & .AccessRatingID
                sSQL = sSQL & ", [TemperatureZoneID] = " & .TemperatureZoneID
                sSQL = sSQL & ", [PrincipalID] = " & .PrincipalID
                sSQL = sSQL & ", [DGClassID] = " & .DGClassID
                sSQL = sSQL & ", [RMS_CarriageID] = " & .RMS_CarriageID
                sSQL = sSQL & ", [Active] = " & .Active
                ' The timestamp comes from the database server's GetDate(), not from the object's
                ' LastUpdated property.
                sSQL = sSQL & ", [LastUpdated] = GetDate() "
                sSQL = sSQL & ", [QuantityUse] = " & .QuantityUse
                sSQL = sSQL & ", [StorageType] = " & .StorageType
                sSQL = sSQL & ", [PickfaceFlag] = " & .PickfaceFlag

                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            ' On an exception the returned text becomes a call to the LogCriticalError procedure
            ' named after this method, so a caller that runs the result logs the failure instead
            ' of running a partial statement.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

        GetSQL_Update_WMS_BinLocation = sSQL

    End Function

    ''' <summary>
    ''' Same UPDATE as GetSQL_Update_WMS_BinLocation but without Code and Description, used when a
    ''' non-default language is active. Those base columns keep their stored values, and
    ''' UpdateBinLocation writes the text fields through clsBinLocation_ML in the same transaction.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_BinLocation_NonML(typWMS_BinLocation As cls_WMS_BinLocation, typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try
            With typWMS_BinLocation
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' The statement below still stamps LastUpdated with the server's GetDate(), so the
                ' value set here only changes the object in memory.
                If IsDBNull(.LastUpdated) Then .LastUpdated = DateTime.Now

                sSQL = " UPDATE [WMS_BinLocation] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [WarehouseID] = " & .WarehouseID
                sSQL = sSQL & ", [BinClassID] = " & .BinClassID
                sSQL = sSQL & ", [BinTypeID] = " & .BinTypeID
                sSQL = sSQL & ", [Aisle] = " & .Aisle
                sSQL = sSQL & ", [Bay] = " & .Bay
                sSQL = sSQL & ", [Height] = " & .Height
                sSQL = sSQL & ", [Length] = " & .Length
                sSQL = sSQL & ", [Width] = " & .Width
                sSQL = sSQL & ", [HeightDim] = " & .HeightDim
                sSQL = sSQL & ", [Weight] = " & .Weight
                sSQL = sSQL & ", [VolumeUse] = " & .VolumeUse
                sSQL = sSQL & ", [WeightUse] = " & .WeightUse
                sSQL = sSQL & ", [WHAreaID] = " & .WHAreaID
                sSQL = sSQL & ", [AccessRatingID] = " & .AccessRatingID
                sSQL = sSQL & ", [TemperatureZoneID] = " & .TemperatureZoneID
                sSQL = sSQL & ", [PrincipalID] = " & .PrincipalID
                sSQL = sSQL & ", [DGClassID] = " & .DGClassID
                sSQL = sSQL & ", [RMS_CarriageID] = " & .RMS_CarriageID
                sSQL = sSQL & ", [Active] = " & .Active
                sSQL = sSQL & ", [LastUpdated] = GetDate() "
                sSQL = sSQL & ", [QuantityUse] = " & .QuantityUse
                sSQL = sSQL & ", [StorageType] = " & .StorageType
                sSQL = sSQL & ", [PickfaceFlag] = " & .PickfaceFlag
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID
            End With

        Catch ex As Exception
            ' Same fallback as the full update: the caller receives a LogCriticalError call
            ' instead of SQL.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

        Return sSQL
    End Function

    '   ======================================================================================================
    '    Procedure : GetSQL_Insert_WMS_BinLocation
    '    Purpose   : Produces a SQL INSERT query for a BinLocation structure
    '    Inputs    : BinLocation structure - typBinLocation, BinLocation to produce SQL for
    '    Outputs   : String - SQL Statement
    '   ======================================================================================================
    Public Shared Function GetSQL_Insert_WMS_BinLocation(typWMS_BinLocation As cls_WMS_BinLocation, typConnection As clsConnectionVars) As String

        ' Builds an INSERT whose column list and VALUES list must stay in the same order, one
        ' value per column. If a column is added to one list and not the other, the statement
        ' fails or shifts values into the wrong columns. ID is not supplied, so the database
        ' assigns it, and PickSequenceNo is not written here; within this class only
        ' UpdateSequenceNumbers sets it. The same empty-Code check and LogCriticalError fallback
        ' as the update builders apply.
        Dim sSQL As String = ""

        Try
            With typWMS_BinLocation
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' As in the update builders, the inserted timestamp comes from GetDate() below, so
                ' this assignment affects only the object.
                If IsDBNull(.LastUpdated) Then .LastUpdated = DateTime.Now

                '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                ' Build INSERT statement
                '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                sSQL = " INSERT INTO [WMS_BinLocation] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [WarehouseID] "
                sSQL = sSQL & ", [Code] "
                sSQL = sSQL & ", [Description] "
                sSQL = sSQL & ", [BinClassID] "
                sSQL = sSQL & ", [BinTypeID] "
                sSQL = sSQL & ", [Aisle] "
                sSQL = sSQL & ", [Bay] "
                sSQL = sSQL & ", [Height] "
                sSQL = sSQL & ", [Length] "
                sSQL = sSQL & ", [Width] "
                sSQL = sSQL & ", [HeightDim] "
                sSQL = sSQL & ", [Weight] "
                sSQL = sSQL & ", [VolumeUse] "
                sSQL = sSQL & ", [WeightUse] "
                sSQL = sSQL & ", [WHAreaID] "
                sSQL = sSQL & ", [AccessRatingID] "
                sSQL = sSQL & ", [TemperatureZoneID] "
                sSQL = sSQL & ", [PrincipalID] "
                sSQL = sSQL & ", [DGClassID] "
                sSQL = sSQL & ", [RMS_CarriageID] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [LastUpdated] "
                sSQL = sSQL & ", [QuantityUse] "
                sSQL = sSQL & ", [StorageType] "
                sSQL = sSQL & ", [PickfaceFlag] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .WarehouseID
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL = sSQL & ", " & .BinClassID
                sSQL = sSQL & ", " & .BinTypeID
                sSQL = sSQL & ", " & .Aisle
                sSQL = sSQL & ", " & .Bay
                sSQL = sSQL & ", " & .Height
                sSQL = sSQL & ", " & .Length
                sSQL = sSQL & ", " & .Width
                sSQL = sSQL & ", " & .HeightDim
                sSQL = sSQL & ", " & .Weight
                sSQL = sSQL & ", " & .VolumeUse
                sSQL = sSQL & ", " & .WeightUse
                sSQL = sSQL & ", " & .WHAreaID
                sSQL = sSQL & ", " & .AccessRatingID
                sSQL = sSQL & ", " & .TemperatureZoneID
                sSQL = sSQL & ", " & .PrincipalID
                sSQL = sSQL & ", " & .DGClassID
                sSQL = sSQL & ", " & .RMS_CarriageID
                sSQL = sSQL & ", " & .Active
                ' Server time is used for the new row's LastUpdated, matching the update
                ' statements.
                sSQL = sSQL & ", " & "GetDate() "
                sSQL = sSQL & ", " & .QuantityUse
                sSQL = sSQL & ", " & .StorageType
                sSQL = sSQL & ", " & .PickfaceFlag
                sSQL = sSQL & " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

        GetSQL_Insert_WMS_BinLocation = sSQL

    End Function

    '   ======================================================================================================
    '    Procedure : GetSQL_WMS_BinLocation
    '    Purpose   : Produces a SQL SELECT query for a BinLocation record(s)
    '    Inputs    : Condition - String, WHERE condition for SQL query
    '                GetTop1 - Boolean, True: Return only the top record, False: Return all records
    '    Outputs   : String - SQL Statement
    '   ======================================================================================================
    Public Shared Function GetSQL_WMS_BinLocation(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "", Optional ByVal bGetTop1 As Boolean = False) As String

        ' Produces the SELECT that every read in this class uses: an inner query joins each bin to
        ' its multilingual row for the current language, and the outer query exposes the result
        ' under the alias WMS_BinLocation. sCondition is appended after that alias, so it filters
        ' on the resolved Code and Description. For example, " WHERE [ID] = 42" yields "... ) AS
        ' [WMS_BinLocation]  WHERE [ID] = 42". Callers pass the full clause, including the WHERE
        ' keyword.
        Dim sSQL As String = ""

        Try
            sSQL = sSQL & " SELECT "
            If bGetTop1 Then sSQL = sSQL & " TOP 2 "
            sSQL = sSQL & " * FROM ( "
            sSQL = sSQL & " SELECT " & " [WMS_BinLocation].[ID] AS [ID], "
            sSQL = sSQL & "  [WMS_BinLocation].[WarehouseID] as [WarehouseID] "
            ' Code and Description come from GenerateMLFieldStatement rather than plain columns,
            ' which is how one SELECT can return text for the current language. BinClassID follows
            ' with no leading comma, so the field list depends on the generated text's exact
            ' ending.
            sSQL = sSQL & ", " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "WMS_BinLocation", "WMS_BinLocation_ML", "")
            sSQL = sSQL & typConnection.chlHandler.GenerateMLFieldStatement("Description", "WMS_BinLocation", "WMS_BinLocation_ML", "")
            sSQL = sSQL & "  [BinClassID] "
            sSQL = sSQL & ", [BinTypeID] "
            sSQL = sSQL & ", [Aisle] "
            sSQL = sSQL & ", [Bay] "
            sSQL = sSQL & ", [Height] "
            sSQL = sSQL & ", [Length] "
            sSQL = sSQL & ", [Width] "
            sSQL = sSQL & ", [HeightDim] "
            sSQL = sSQL & ", [Weight] "
            sSQL = sSQL & ", [VolumeUse] "
            sSQL = sSQL & ", [WeightUse] "
            sSQL = sSQL & ", [WHAreaID] "
            sSQL = sSQL & ", [AccessRatingID] "
            sSQL = sSQL & ", [TemperatureZoneID] "
            sSQL = sSQL & ", [PrincipalID] "
            sSQL = sSQL & ", [DGClassID] "
            sSQL = sSQL & ", [RMS_CarriageID] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [LastUpdated] "
            sSQL = sSQL & ", [PickSequenceNo] "
            sSQL = sSQL & ", [QuantityUse] "
            sSQL = sSQL & ", [StorageType] "
            sSQL = sSQL & ", [PickfaceFlag] "
            sSQL = sSQL & " FROM [WMS_BinLocation] "
            sSQL = sSQL & " LEFT JOIN [WMS_BinLocation_ML] ON "
            sSQL = sSQL & " [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID]"
            ' On SQL Server the language test goes into the join's ON clause, so bins without a
            ' row for the current language are still returned. On other databases it becomes a
            ' WHERE on the inner query that keeps rows with no multilingual match (ID IS NULL) or
            ' with the current language.
            If typConnection.dbcConnector.GetDatabaseType = "SQL Server" Then
                sSQL = sSQL & " AND [WMS_BinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            Else
                sSQL = sSQL & " WHERE [WMS_BinLocation_ML].[ID] IS NULL OR [WMS_BinLocation_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            End If
            ' The alias reuses the table name, so a condition written against WMS_BinLocation
            ' columns works unchanged against the wrapped result.
            sSQL = sSQL & ") AS [WMS_BinLocation] "
            sSQL = sSQL & sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
        End Try

        GetSQL_WMS_BinLocation = sSQL
    End Function

    '   ======================================================================================================
    '    Procedure : GetDetails - Implementation of iGetDetails
    '    Purpose   : Selects a Location based on Warehouse
    '    Inputs    : Long - lID, On Return: ID of BinLocation
    '                String - sCode, Code for BinLocation to search for or on Return: Its Code
    '                String - sDescription, Description for BinLocation to search for or on Return: Its Description
    '                String - sSearch1, WarehouseID
    '                         String - sSearch2, TypeID
    '                eSearchField - eSearch, Search on ID, Code or Description?
    '    Outputs   : Boolean - Details found
    '   ======================================================================================================
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean _
     Implements AdvancedTextBox.iGetDetails.GetDetails


        ' Resolves one bin for the lookup text box and writes its ID, Code and Description back
        ' through the ByRef parameters, returning True only when exactly one row matches. An ID
        ' search queries the joined table directly and ignores sSearch1, sSearch2 and the
        ' exclude-WIP flag. A Code or Description search wraps the join in "SELECT TOP 2 * FROM
        ' (...)" so the outer WHERE can test the resolved text. Two rows are enough to detect an
        ' ambiguous match, which returns False rather than guessing.
        Try
            'Working Variables
            Dim sSQL As String = ""
            Dim dtsData As DataSet

            'Build Select query
            sSQL = ""
            ' The wrapper is opened only for text searches; the matching close and alias are
            ' appended in the text-search branch below, so both must change together.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then sSQL = sSQL & " SELECT TOP 2 * FROM ("
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [WMS_BinLocation].[ID], "    '1
            sSQL = sSQL & "  [WMS_BinLocation].[BinTypeID], "
            sSQL = sSQL & chlHandler.GenerateMLFieldStatement("Code", "WMS_BinLocation", "WMS_BinLocation_ML", "")
            sSQL = sSQL & chlHandler.GenerateMLFieldStatement("Description", "WMS_BinLocation", "WMS_BinLocation_ML", "")
            ' Cuts the last four characters of the generated field text so the SELECT list runs
            ' straight into FROM; this depends on the exact text GenerateMLFieldStatement appends
            ' at its end.
            sSQL = sSQL.Substring(0, sSQL.Length - 4)
            sSQL = sSQL & " FROM [WMS_BinLocation] "
            sSQL = sSQL & " LEFT JOIN [WMS_BinLocation_ML] ON [WMS_BinLocation_ML].[WMS_BinLocationID] = [WMS_BinLocation].[ID]"
            sSQL = sSQL & " AND [WMS_BinLocation_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & " " & vbNewLine
            'Decide how to find Bin
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                'Find bin based on ID
                sSQL = sSQL & " WHERE [WMS_BinLocation].[ID] = " & lID

            Else

                'Set up sql
                If sSearch1 <> "" Then sSQL = sSQL & " WHERE WMS_BinLocation.WarehouseID = " & Long.Parse(sSearch1)
                ' sSearch1 is parsed as a Long, so a non-numeric value throws, is reported by the
                ' outer Catch and the lookup returns False. An empty sSearch1 searches every
                ' warehouse.
                sSQL = sSQL & " ) As [WMS_BinLocation] "
                sSQL = sSQL & " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL = sSQL & " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL = sSQL & " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select


                'Check if second condition needed
                If sSearch2.Length > 0 Then
                    If IsNumeric(sSearch2) = True Then
                        ' A numeric sSearch2 is read as a bin type ID. Any other text is appended
                        ' as an SQL condition of its own, so it may refer only to the outer
                        ' query's columns: ID, BinTypeID, Code and Description.
                        sSQL = sSQL & " AND BinTypeID = " & sSearch2
                    Else
                        sSQL = sSQL & " AND " & sSearch2
                    End If
                End If

                'Don't select the WIP bin
                If _bExcludeWIP Then
                    ' GetID needs a clsConnectionVars, but this interface method receives only the
                    ' handler, so a temporary one is assembled from the handler's database,
                    ' multilingual and parameter objects.
                    Dim typConnection As New clsConnectionVars

                    Dim prmParameters As New ManageParameters.clsManageParameters
                    prmParameters.CentralHandler = chlHandler

                    typConnection.chlHandler = chlHandler
                    typConnection.dbcConnector = chlHandler.DatabaseObject
                    typConnection.mlpProcessor = chlHandler.MultiLingualObject
                    typConnection.prmParameters = prmParameters
                    sSQL = sSQL & " AND BinTypeID <> " & clsBinLocationTypeVar.GetID(BinLocationType.WorkInProgress, typConnection)

                End If


            End If

            'Get dataset
            dtsData = chlHandler.DatabaseObject.GetDataSet(sSQL)

            'Check result
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)
                ' A failed query is reported and treated as not found.
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    'If more than 1 record then error
                    If dtsData.Tables(0).Rows.Count > 1 Then
                        ' More than one match counts as not found and leaves the ByRef values
                        ' unchanged, so the user must type something more exact.
                        Return False
                    End If
                    'Return data
                    With dtsData.Tables(0).Rows(0)
                        ' The ByRef values are overwritten only on a single match; on False the
                        ' caller's ID, code and description keep what they held.
                        sCode = .Item("Code")
                        sDescription = .Item("Description")
                        lID = .Item("ID")
                    End With
                    Return True
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    '   ======================================================================================================
    '    Procedure : UpdateSequenceNumbers
    '    Purpose   : To update Sequence Numbers to new sequence.
    '    Inputs    : DataGridView
    '    Outputs   : 
    '   ======================================================================================================
    Public Shared Function UpdateSequenceNumbers(ByVal lWarehouseID As Long, ByVal dtvLines As DataView, typConnection As clsConnectionVars) As Boolean

        ' Applies a new pick order: each row of dtvLines supplies PickSequenceNo, Aisle and Bay,
        ' and every bin at that aisle and bay in the warehouse gets the number, whatever its
        ' height. For example, a row with aisle 3, bay 7 and sequence 12 sets 12 on all bins at
        ' 3/7. All updates share one transaction and the loop stops at the first failure, so
        ' either every row is applied or the work is rolled back. An empty view commits an empty
        ' transaction and returns the commit result.
        Dim sSQL As String

        Dim bResult As Boolean

        Try
            sSQL = ""

            ' If the transaction cannot be started, the loop is skipped and bResult stays False,
            ' so the rollback and error report below still run.
            bResult = typConnection.dbcConnector.BeginTransaction()

            If bResult = True Then

                For Each drvLine As DataRowView In dtvLines
                    sSQL = "UPDATE WMS_BinLocation SET PickSequenceNo = " & drvLine("PickSequenceNo")
                    sSQL = sSQL & " WHERE Aisle = " & drvLine("Aisle") & " AND Bay = " & drvLine("Bay")
                    sSQL = sSQL & " AND WarehouseID = " & lWarehouseID
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bResult = False Then
                        Exit For
                    End If
                Next
            End If

            If bResult = True Then
                ' The commit's own result is kept, so a failed commit also reaches the rollback
                ' and error report.
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' An exception while the transaction may be open rolls it back before reporting, so no
            ' partial sequence update stays pending.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
            Return False
        End Try

        Return bResult

    End Function

    '====================================================================================
    ' MakeBinLocation Inactive
    '====================================================================================
    ' - This function makes a bin location inactive
    '====================================================================================
    Public Shared Function MakeBinLocation_Inactive(lBinLocationID As Long, typConnection As clsConnectionVars) As Boolean

        ' Deactivates a bin rather than deleting it, so references to its ID stay valid; inactive
        ' bins are also ignored by IsExist_BinPosition. ExecSQL's result is returned as it is, and
        ' a False from it is not reported here.
        Dim sSQL As String = ""

        Try
            sSQL = " UPDATE WMS_BinLocation Set Active = 0 "
            sSQL = sSQL & " WHERE ID = " & lBinLocationID

            Return typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
            Return False
        End Try

    End Function

    '   ======================================================================================================
    '    Procedure : SaveDefaultLocation
    '    Purpose   : 
    '    Inputs    : typWarehouse
    '    Outputs   : Boolean
    '   ======================================================================================================
    Public Shared Function SaveDefaultLocation(typWarehouse As cls_WMS_Warehouse, typConnection As clsConnectionVars) As Boolean

        ' Creates the DEFAULT bin for a warehouse. The warehouse is first reloaded by Code, so the
        ' caller's object only needs a valid Code and the ID comes from the database. Bin type and
        ' access rating come from the BIN_LOCATION default values through Val, so a missing or
        ' non-numeric setting becomes 0. No existence check is made here, so a second call for the
        ' same warehouse attempts another insert of code DEFAULT.
        Dim typBinLocation As cls_WMS_BinLocation
        Dim clsDefaultValue As clsDefaultValueVar
        Dim lAreaID As Long

        Try

            typBinLocation = New cls_WMS_BinLocation

            clsDefaultValue = New clsDefaultValueVar(typConnection, "BIN_LOCATION")

            'Get WH Default Area Id
            typWarehouse = clsWarehouse.GetWarehouse(typConnection, " WHERE Code = " & typConnection.dbcConnector.Str2SQL(typWarehouse.Code), True, False)
            ' The bin is placed in the warehouse's default area, so that area must resolve for the
            ' ID just loaded.
            lAreaID = clsWarehouseArea.GetDefaultWHArea(typWarehouse.ID, typConnection)

            'Fill structure
            typBinLocation.Code = "DEFAULT"
            typBinLocation.WarehouseID = typWarehouse.ID
            typBinLocation.Description = typWarehouse.Description
            typBinLocation.BinTypeID = Val(clsDefaultValue.GetValue("DEFAULT_BINTYPE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            typBinLocation.StorageType = 1
            ' Aisle, bay and height are each set to 99; properties not filled in here keep the
            ' values a new cls_WMS_BinLocation starts with.
            typBinLocation.Aisle = 99
            typBinLocation.Bay = 99
            typBinLocation.Height = 99
            typBinLocation.WHAreaID = lAreaID
            typBinLocation.AccessRatingID = Val(clsDefaultValue.GetValue("DEFAULT_ACCESSRATING", clsDefaultValueVar.EnumReturnValue.DefaultValue))
            typBinLocation.Active = 1
            ' InsertBinLocation stamps LastUpdated with the server's GetDate(), so this local time
            ' only affects the object.
            typBinLocation.LastUpdated = Now

            'Update record
            Return clsBinLocation.InsertBinLocation(typBinLocation, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex)
            Return False
        End Try

    End Function

End Class
