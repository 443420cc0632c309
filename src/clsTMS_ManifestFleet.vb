' Maps TMS_ManifestFleet rows, each tying a manifest to a fleet vehicle with load totals, to and
' from cls_TMS_ManifestFleet objects. The GetSQL_ functions only build SQL text. The save, delete
' and tracking methods hand that text to the connector's ExecSQL or ExecTransaction. The read
' methods run the shared SELECT and pass its DataSet to Populate_TMS_ManifestFleet row by row.
' Each method takes a clsConnectionVars whose dbcConnector runs the SQL and whose chlHandler
' reports errors, which are caught rather than thrown. Totals are adjusted in place, so every add
' needs a matching remove to keep them right.
Imports System.Data.SqlClient
Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums
Imports ICS_Security
Imports CommonLibrary
Imports ManageParameters
Imports AdvancedTextBox

''' <summary>
''' Holds only Shared functions, so it is called by class name and keeps no state between calls.
''' </summary>
Public Class clsTMS_ManifestFleet

#Region "Populate Methods"

    ''' <summary>
    ''' Copies one row of the first table of dtsDataset into a new object, reading the row at index
    ''' lRow (0, the first row, by default). Only these ten columns are mapped. FleetNo,
    ''' RegistrationNo, VehicleTypeDesc and the capacity columns that the shared SELECT also returns
    ''' stay in the DataSet only. When DatasetIsEmpty reports the set empty, no case matches and the
    ''' object comes back with zero IDs and totals.
    ''' </summary>
    Public Shared Function Populate_TMS_ManifestFleet(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_ManifestFleet

        Dim typNew_TMS_ManifestFleet As New cls_TMS_ManifestFleet

        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' CInt narrows the Long index; an index past the last row throws and is
                    ' reported by the Catch below.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        ' A DBNull in any numeric column makes CType throw; the Catch reports it,
                        ' and the fields set before that column stay on the returned object.
                        typNew_TMS_ManifestFleet.ID = CType(.Item("ID"), Long)
                        typNew_TMS_ManifestFleet.ManifestID = CType(.Item("ManifestID"), Long)
                        typNew_TMS_ManifestFleet.FleetID = CType(.Item("FleetID"), Long)
                        typNew_TMS_ManifestFleet.Weight = CType(.Item("Weight"), Double)
                        typNew_TMS_ManifestFleet.Cubic = CType(.Item("Cubic"), Double)
                        typNew_TMS_ManifestFleet.Items = CType(.Item("Items"), Double)
                        typNew_TMS_ManifestFleet.Pallets = CType(.Item("Pallets"), Double)
                        typNew_TMS_ManifestFleet.PalletSpaces = CType(.Item("PalletSpaces"), Double)
                        typNew_TMS_ManifestFleet.Consignments = CType(.Item("Consignments"), Integer)
                        ' VehicleType comes from the LEFT JOIN on TMS_VehicleType, so it can be
                        ' DBNull; ToString turns that into an empty string instead of throwing.
                        typNew_TMS_ManifestFleet._VehicleType = .Item("VehicleType").ToString

                    End With

                ' Error means the connector failed on the query; its stored exception is reported
                ' and the default object is still returned.
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typNew_TMS_ManifestFleet

    End Function

#End Region

#Region "SAVE Methods"
    ''' <summary>
    ''' Writes every column of the object over the row whose ID equals its ID and returns the
    ''' connector's result. The guard checks ManifestID, not ID, so an object must still carry its
    ''' manifest for the update to run.
    ''' </summary>
    Public Shared Function UpdateTMS_ManifestFleet(ByVal typTMS_ManifestFleet As cls_TMS_ManifestFleet, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnIsUpdated As Boolean = False
        Try
            Dim strSQL As String = ""
            'Check required data
            If typTMS_ManifestFleet.ManifestID = 0 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Unable to save manifest fleet; no valid manifest selected.", MsgBoxStyle.Critical)
                Return False
            End If


            With typTMS_ManifestFleet

                'SQL build for TMS_ManifestFleet
                strSQL = GetSQL_Update_TMS_ManifestFleet(typTMS_ManifestFleet, typConnection)
                'Execute SQL
                blnIsUpdated = typConnection.dbcConnector.ExecSQL(strSQL)

                'Check for error
                If blnIsUpdated = False Then

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                End If

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnIsUpdated

    End Function

    ''' <summary>
    ''' Adds a new row from the object, then copies the connector's Identity into its ID so the
    ''' caller can later update or delete that row.
    ''' </summary>
    Public Shared Function InsertTMS_ManifestFleet(ByVal typTMS_ManifestFleet As cls_TMS_ManifestFleet, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnIsUpdated As Boolean = False
        Try
            Dim strSQL As String = ""
            'Check required data
            If typTMS_ManifestFleet.ManifestID = 0 Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Unable to save manifest fleet; no valid manifest selected.", MsgBoxStyle.Critical)
                Return False
            End If

            With typTMS_ManifestFleet

                'SQL build for TMS_ManifestFleet
                strSQL = GetSQL_Insert_TMS_ManifestFleet(typTMS_ManifestFleet, typConnection)
                'Execute SQL
                blnIsUpdated = typConnection.dbcConnector.ExecSQL(strSQL)

                'Check for error
                If blnIsUpdated = False Then

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

                End If
                typTMS_ManifestFleet.ID = typConnection.dbcConnector.Identity
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnIsUpdated

    End Function

    ''' <summary>
    ''' Builds the INSERT text. ID is not inserted, because InsertTMS_ManifestFleet reads the new
    ''' key back from the connector's Identity. Column names and values are paired by position, so a
    ''' new column needs an entry in the same place in both lists. For ManifestID 42, FleetID 7 and
    ''' all totals 0, the values part reads ( 42, 7, 0, 0, 0, 0, 0, 0 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_ManifestFleet(ByVal typTMS_ManifestFleet As cls_TMS_ManifestFleet, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try

            With typTMS_ManifestFleet
                strSQL = " INSERT INTO [TMS_ManifestFleet] "
                strSQL &= " ( "
                strSQL &= "  [ManifestID] "
                strSQL &= ", [FleetID] "
                strSQL &= ", [Weight] "
                strSQL &= ", [Cubic] "
                strSQL &= ", [Items] "
                strSQL &= ", [Pallets] "
                strSQL &= ", [PalletSpaces] "
                strSQL &= ", [Consignments] "
                strSQL &= " ) "
                strSQL &= " VALUES "
                strSQL &= " ( "
                ' Values are appended unquoted through VB's & conversion, so every field written
                ' here must stay numeric.
                strSQL &= "  " & .ManifestID
                strSQL &= ", " & .FleetID
                strSQL &= ", " & .Weight
                strSQL &= ", " & .Cubic
                strSQL &= ", " & .Items
                strSQL &= ", " & .Pallets
                strSQL &= ", " & .PalletSpaces
                strSQL &= ", " & .Consignments
                strSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the text is replaced by a call carrying this method's name, e.g. EXEC
            ' LogCriticalError 'GetSQL_Insert_TMS_ManifestFleet'. A caller that runs the result
            ' then executes that call instead of a half-built statement.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL

    End Function

    ''' <summary>
    ''' Sets all eight data columns, not just changed ones, so the object must hold the full current
    ''' row, such as one read by Populate_TMS_ManifestFleet; fields left at zero overwrite the
    ''' stored totals with zeros.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_ManifestFleet(ByVal typTMS_ManifestFleet As cls_TMS_ManifestFleet, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""
        Try

            With typTMS_ManifestFleet
                strSQL = " UPDATE [TMS_ManifestFleet] "
                strSQL &= " SET "
                strSQL &= "  [ManifestID] = " & .ManifestID
                strSQL &= ", [FleetID] = " & .FleetID
                strSQL &= ", [Weight] = " & .Weight
                strSQL &= ", [Cubic] = " & .Cubic
                strSQL &= ", [Items] = " & .Items
                strSQL &= ", [Pallets] = " & .Pallets
                strSQL &= ", [PalletSpaces] = " & .PalletSpaces
                strSQL &= ", [Consignments] = " & .Consignments
                strSQL &= " WHERE "
                strSQL &= " [ID] "
                strSQL &= " = "
                strSQL &= .ID
            End With

        Catch ex As Exception
            ' Same fallback as in GetSQL_Insert_TMS_ManifestFleet.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Deletes one row by the object's ID. Only ID is read, which is why Delete_ManifestFleet
    ''' passes an object built with just that field.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestFleet(ByVal typTMS_ManifestFleet As cls_TMS_ManifestFleet, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            'DELETE SQL
            strSQL &= " DELETE [TMS_ManifestFleet] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typTMS_ManifestFleet.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function
    ''' <summary>
    ''' Overload keyed on ManifestID: it removes every fleet row of that manifest, and
    ''' SaveManifestFleet runs it before re-inserting the current list.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_ManifestFleet(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            'DELETE SQL
            strSQL &= " DELETE [TMS_ManifestFleet] "
            strSQL &= " WHERE "
            strSQL &= " [ManifestID] = " & lManifestID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Shared SELECT for all reads. sCondition is appended as is, so it must start with WHERE or
    ''' another clause; GetManifestFleet passes " WHERE ManifestID = 42" for manifest 42, and an
    ''' empty string returns every row. The LEFT JOINs keep fleet rows whose Fleet or vehicle type
    ''' is missing, returning those columns as NULL.
    ''' </summary>
    Public Shared Function GetSQL_TMS_ManifestFleet(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            strSQL = " SELECT "
            ' ID is qualified because Fleet and TMS_VehicleType also have ID columns, as the join
            ' conditions show; an unqualified ID here or in sCondition would be ambiguous.
            strSQL &= "  [TMS_ManifestFleet].[ID] "
            strSQL &= ", [ManifestID] "
            strSQL &= ", [FleetID] "
            strSQL &= ", [FleetNo] "
            strSQL &= ", [RegistrationNo] "
            strSQL &= ", [Weight] "
            strSQL &= ", [Cubic] "
            strSQL &= ", [Items] "
            strSQL &= ", [Pallets] "
            strSQL &= ", [PalletSpaces] "
            strSQL &= ", [Consignments] "
            ' Aliased to VehicleType, the name Populate_TMS_ManifestFleet reads into _VehicleType.
            strSQL &= ", [TMS_VehicleType].[Code] AS [VehicleType]"
            strSQL &= ", [TMS_VehicleType].[Description] AS [VehicleTypeDesc]"
            strSQL &= ", [Fleet].[CubicCapacity] "
            strSQL &= ", [Fleet].[WeightCapacity] "
            strSQL &= ", [Fleet].[PalletCapacity] "
            strSQL &= " FROM [TMS_ManifestFleet] "
            strSQL &= " LEFT JOIN [Fleet] ON [Fleet].ID = [TMS_ManifestFleet].FleetID "
            strSQL &= " LEFT JOIN [TMS_VehicleType] ON [TMS_VehicleType].ID = [Fleet].VehicleTypeID "
            strSQL &= sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE that adds the summed measures of a set of tracking rows to one manifest
    ''' fleet row's totals, or subtracts them. It changes Consignments by exactly 1 however many
    ''' rows are summed. The source is TMS_ManifestLine when lstManifestLineID is given and
    ''' TMS_ConsignmentPlanning otherwise. Rows are picked by sTrackingIDSQLVar when it is
    ''' non-empty, else by lstManifestLineID, else by lstTrackingID, so lstTrackingID is ignored
    ''' once either of the others is supplied.
    ''' </summary>
    Public Shared Function GetSQL_AlterManifestFleetTotals(ByVal lManifestFleetID As Long, ByVal lstTrackingID As List(Of Long), ByVal bIsIncrease As Boolean, ByVal typConnection As clsConnectionVars, Optional sTrackingIDSQLVar As String = "", Optional lstManifestLineID As List(Of Long) = Nothing) As String

        Dim strSQL As String = ""

        Try
            Dim sOperator As String = ""
            ' bIsIncrease only picks the sign, and the same sums apply either way, so a decrease
            ' undoes an earlier increase only if the tracking rows' measures are unchanged.
            If bIsIncrease Then
                sOperator = "+"
            Else
                sOperator = "-"
            End If

            strSQL = " UPDATE [MFlt] "
            strSQL &= " SET " & vbCrLf
            strSQL &= "   [Weight] = [Weight] " & sOperator & " ItemTotals.[TotalWeight] " & vbCrLf
            strSQL &= " , [Cubic] = [Cubic] " & sOperator & " ItemTotals.[TotalCubic] " & vbCrLf
            strSQL &= " , [Items] = [Items] " & sOperator & " ItemTotals.[TotalItems] " & vbCrLf
            strSQL &= " , [Pallets] = [Pallets] " & sOperator & " ItemTotals.[TotalPallets] " & vbCrLf
            strSQL &= " , [PalletSpaces] = [PalletSpaces] " & sOperator & " ItemTotals.[TotalPalletSpaces] " & vbCrLf
            ' Example: Consignments 4 becomes 5 on increase, even when three tracking rows of the
            ' same consignment are summed.
            strSQL &= " , [Consignments] = [Consignments] " & sOperator & " 1 " & vbCrLf
            strSQL &= " FROM [TMS_ManifestFleet] AS [MFlt] " & vbCrLf
            ' The derived table has no GROUP BY, so it yields exactly one aggregate row; ON 1 = 1
            ' attaches that row to the single MFlt row chosen by the final WHERE.
            strSQL &= " LEFT JOIN (SELECT  " & vbCrLf
            ' A row with CNItemLineID > 0 contributes its one item line. A row with CNItemLineID 0
            ' contributes all consignment lines of its consignment, since that join also requires
            ' CNItemLineID = 0. Example: an item-line row of weight 120 plus a whole-consignment
            ' row with lines of 30 and 50 give TotalWeight 200, so Weight 1000 becomes 1200 on
            ' increase.
            strSQL &= "       SUM(CASE WHEN TRK.CNItemLineID > 0 THEN TMS_CNItemLine.Weight ELSE TMS_ConsignmentLine.Weight END) AS [TotalWeight] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN TRK.CNItemLineID > 0 THEN TMS_CNItemLine.Cubic ELSE TMS_ConsignmentLine.Cubic END) AS [TotalCubic] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN TRK.CNItemLineID > 0 THEN TMS_CNItemLine.Items ELSE TMS_ConsignmentLine.Items END) AS [TotalItems] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN TRK.CNItemLineID > 0 THEN TMS_CNItemLine.Pallets ELSE TMS_ConsignmentLine.Pallets END) AS [TotalPallets] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN TRK.CNItemLineID > 0 THEN TMS_CNItemLine.PalletSpaces ELSE TMS_ConsignmentLine.PalletSpaces END) AS [TotalPalletSpaces] " & vbCrLf
            strSQL &= "   FROM " & vbCrLf
            If lstManifestLineID IsNot Nothing Then
                strSQL &= "       [TMS_ManifestLine] AS [TRK] " & vbCrLf
            Else
                strSQL &= "       [TMS_ConsignmentPlanning] AS [TRK] " & vbCrLf
            End If
            strSQL &= "   LEFT JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = TRK.ConsignmentID AND TRK.CNItemLineID = 0 " & vbCrLf
            strSQL &= "   LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = TRK.CNItemLineID " & vbCrLf
            ' sTrackingIDSQLVar is inserted as raw SQL and compared with TRK.ID, so it must be an
            ' expression valid in the batch this text runs in, such as a variable declared earlier
            ' in it.
            If sTrackingIDSQLVar <> "" Then
                strSQL &= "   WHERE [TRK].ID = " & sTrackingIDSQLVar & vbCrLf
            Else
                If lstManifestLineID IsNot Nothing Then
                    ' String.Join turns a list holding 5 and 9 into IN( 5,9).
                    strSQL &= "   WHERE [TRK].ID IN( " & String.Join(",", lstManifestLineID) & ")" & vbCrLf
                Else
                    strSQL &= "   WHERE [TRK].ID IN( " & String.Join(",", lstTrackingID) & ")" & vbCrLf
                End If
            End If
            strSQL &= " ) AS ItemTotals ON 1 = 1 " & vbCrLf
            ' Two line breaks end the statement, so the next one in a joined batch starts on its
            ' own line.
            strSQL &= " WHERE [MFlt].[ID] = " & lManifestFleetID & vbCrLf & vbCrLf
        Catch ex As Exception
            ' Same fallback as in GetSQL_Insert_TMS_ManifestFleet.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

    ''' <summary>
    ''' Single-line form of GetSQL_AlterManifestFleetTotals that always reads TMS_ManifestLine and
    ''' selects only lManifestLineID. The sums, the choice between item line and consignment lines,
    ''' and the change of 1 on Consignments work the same way. AddTrackingToManifestFleet and
    ''' RemoveTrackingFromManifestFleet call it with opposite signs.
    ''' </summary>
    Public Shared Function GetSQL_AlterManifestFleetTotalsFromManifestLine(ByVal lManifestFleetID As Long, ByVal lManifestLineID As Long, ByVal bIsIncrease As Boolean, ByVal typConnection As clsConnectionVars) As String

        Dim strSQL As String = ""

        Try
            Dim sOperator As String = ""
            If bIsIncrease Then
                sOperator = "+"
            Else
                sOperator = "-"
            End If

            strSQL = " UPDATE [MFlt] "
            strSQL &= " SET " & vbCrLf
            strSQL &= "   [Weight] = [Weight] " & sOperator & " ItemTotals.[TotalWeight] " & vbCrLf
            strSQL &= " , [Cubic] = [Cubic] " & sOperator & " ItemTotals.[TotalCubic] " & vbCrLf
            strSQL &= " , [Items] = [Items] " & sOperator & " ItemTotals.[TotalItems] " & vbCrLf
            strSQL &= " , [Pallets] = [Pallets] " & sOperator & " ItemTotals.[TotalPallets] " & vbCrLf
            strSQL &= " , [PalletSpaces] = [PalletSpaces] " & sOperator & " ItemTotals.[TotalPalletSpaces] " & vbCrLf
            strSQL &= " , [Consignments] = [Consignments] " & sOperator & " 1 " & vbCrLf
            strSQL &= " FROM [TMS_ManifestFleet] AS [MFlt] " & vbCrLf
            strSQL &= " LEFT JOIN (SELECT  " & vbCrLf
            strSQL &= "       SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Weight ELSE TMS_ConsignmentLine.Weight END) AS [TotalWeight] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Cubic ELSE TMS_ConsignmentLine.Cubic END) AS [TotalCubic] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Items ELSE TMS_ConsignmentLine.Items END) AS [TotalItems] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.Pallets ELSE TMS_ConsignmentLine.Pallets END) AS [TotalPallets] " & vbCrLf
            strSQL &= "     , SUM(CASE WHEN ManifestLine.CNItemLineID > 0 THEN TMS_CNItemLine.PalletSpaces ELSE TMS_ConsignmentLine.PalletSpaces END) AS [TotalPalletSpaces] " & vbCrLf
            strSQL &= "   FROM " & vbCrLf
            strSQL &= "       [TMS_ManifestLine] AS [ManifestLine] " & vbCrLf
            strSQL &= "   LEFT JOIN TMS_ConsignmentLine ON TMS_ConsignmentLine.ConsignmentID = ManifestLine.ConsignmentID AND ManifestLine.CNItemLineID = 0 " & vbCrLf
            strSQL &= "   LEFT JOIN TMS_CNItemLine ON TMS_CNItemLine.ID = ManifestLine.CNItemLineID " & vbCrLf
            ' The line must still exist when this runs, because the totals come from its current
            ' data, not from values passed in.
            strSQL &= "   WHERE [ManifestLine].ID = " & lManifestLineID & vbCrLf
            strSQL &= " ) AS ItemTotals ON 1 = 1 " & vbCrLf
            strSQL &= " WHERE [MFlt].[ID] = " & lManifestFleetID & vbCrLf & vbCrLf
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL

    End Function

#End Region

    ''' <summary>
    ''' Runs the shared SELECT with sSearchClause appended as is and maps only the first returned
    ''' row. Further matches are ignored, and with none the result is a default object with ID 0.
    ''' </summary>
    Public Shared Function GetTMS_ManifestFleet(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_TMS_ManifestFleet
        Dim lstItems As New cls_TMS_ManifestFleet

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_ManifestFleet(sSearchClause, typConnection)

            lstItems = Populate_TMS_ManifestFleet(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstItems
    End Function

    ''' <summary>
    ''' Returns the raw DataSet of all fleet rows of one manifest, with every SELECT column,
    ''' including ones Populate_TMS_ManifestFleet does not map, such as FleetNo and the capacities.
    ''' On a query error the error is reported and the DataSet is still returned; only an exception
    ''' leaves the result Nothing.
    ''' </summary>
    Public Shared Function GetManifestFleet(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As DataSet
        Dim dtsResult As DataSet = Nothing

        Try
            Dim dtsItems As DataSet
            Dim strSQL As String = ""

            strSQL = GetSQL_TMS_ManifestFleet(" WHERE ManifestID = " & lManifestID, typConnection)

            dtsItems = typConnection.dbcConnector.GetDataSet(strSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsItems)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    ' Runs for both empty and non-empty sets; only the Error case skips it.
                    gcmlFunction.SetDefault(dtsItems, "")
            End Select

            dtsResult = dtsItems
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsResult
    End Function

    ''' <summary>
    ''' Turns GetManifestFleet's DataSet into objects, calling Populate_TMS_ManifestFleet once per
    ''' row index. Rows collect in a local list that becomes the result only after the loop ends, so
    ''' an exception part way through returns an empty list, not a partial one.
    ''' </summary>
    Public Shared Function GetManifestFleets(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_TMS_ManifestFleet)
        Dim lstItems As New List(Of cls_TMS_ManifestFleet)

        Try
            Dim dtsItems As DataSet
            Dim lstFleets As New List(Of cls_TMS_ManifestFleet)
            dtsItems = GetManifestFleet(lManifestID, typConnection)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsItems)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case Else
                    gcmlFunction.SetDefault(dtsItems, "")
                    With dtsItems
                        For intRow As Integer = 0 To .Tables(0).Rows.Count - 1
                            lstFleets.Add(Populate_TMS_ManifestFleet(dtsItems, typConnection, intRow))
                        Next
                    End With
            End Select

            lstItems = lstFleets
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstItems
    End Function

    ''' <summary>
    ''' Replaces all fleet rows of a manifest with typManifest.ManifestFleet: one DELETE by
    ''' ManifestID, then one INSERT per entry, joined into one batch for ExecTransaction. Example:
    ''' manifest 42 with two fleets gives the ManifestID = 42 DELETE followed by two INSERTs. The
    ''' entries' ID fields are not updated with the new keys, and the old row IDs no longer exist
    ''' after the save.
    ''' </summary>
    Public Shared Function SaveManifestFleet(ByVal typManifest As cls_TMS_Manifest, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_Delete_TMS_ManifestFleet(typManifest.ID, typConnection) & vbCrLf


            ' The ID = 0 check sits inside the loop, so with an empty list it never runs and the
            ' batch is only the DELETE, which clears the manifest's fleets.
            For i As Integer = 0 To typManifest.ManifestFleet.Count - 1


                If typManifest.ID = 0 Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "Unable to save manifest fleet; no valid manifest selected.", MsgBoxStyle.Critical)
                    Return False
                End If
                ' Stamps the parent ID onto each entry before its INSERT is built, which also
                ' changes the caller's objects.
                typManifest.ManifestFleet(i).ManifestID = typManifest.ID
                strSQL &= GetSQL_Insert_TMS_ManifestFleet(typManifest.ManifestFleet(i), typConnection) & vbCrLf
            Next

            Return typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Deletes one fleet row by ID through the object overload of GetSQL_Delete_TMS_ManifestFleet,
    ''' which reads only ID, so a throwaway object carrying just that value is enough.
    ''' </summary>
    Public Shared Function Delete_ManifestFleet(ByVal lManifestFleetID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnIsSaved As Boolean = False
        Try
            Dim strSQL As String = ""


            'SQL build for TMS_ManifestFleet
            strSQL = GetSQL_Delete_TMS_ManifestFleet(New cls_TMS_ManifestFleet With {.ID = lManifestFleetID}, typConnection)
            'Execute SQL
            blnIsSaved = typConnection.dbcConnector.ExecSQL(strSQL)

            'Check for error
            If blnIsSaved = False Then

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnIsSaved

    End Function

    ''' <summary>
    ''' Adds one manifest line's measures to a fleet row's totals and raises Consignments by 1. Call
    ''' it once the line row is saved, since the SQL reads the line by ID.
    ''' </summary>
    Public Shared Function AddTrackingToManifestFleet(ByVal lManifestFleetID As Long, ByVal lManifestLineID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnIsUpdated As Boolean = False
        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_AlterManifestFleetTotalsFromManifestLine(lManifestFleetID, lManifestLineID, True, typConnection)

            blnIsUpdated = typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnIsUpdated

    End Function

    ''' <summary>
    ''' Reverses AddTrackingToManifestFleet for the same line by subtracting its current measures
    ''' and 1 consignment. Run it before the line row is deleted or its data changes, or the
    ''' subtraction will not match what was added.
    ''' </summary>
    Public Shared Function RemoveTrackingFromManifestFleet(ByVal lManifestFleetID As Long, ByVal lManifestLineID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnIsUpdated As Boolean = False
        Try

            Dim strSQL As String = ""

            strSQL = GetSQL_AlterManifestFleetTotalsFromManifestLine(lManifestFleetID, lManifestLineID, False, typConnection)

            blnIsUpdated = typConnection.dbcConnector.ExecTransaction(strSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnIsUpdated

    End Function

End Class
