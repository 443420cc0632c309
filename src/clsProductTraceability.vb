' Works out and caches, per traceability ID, which batch or serial, use-by date and manufacture
' date entries a product's traceability parameter allows or requires, then applies that rule to
' grids and product lists. GetProductTraceabilityRule reads the PROD_TRACEABILITY parameter once
' per ID into a shared dictionary. It hands out clones, so callers can change what they get
' without altering the cache. The SetBatchColumnVisibility overloads show or hide date and batch
' columns from that rule. IsProductListTraceable reports whether any product in a list uses a
' traceable rule, and answers True whenever it cannot tell.
Imports DBConnector

Public Class clsProductTraceability
    ''' <summary>
    ''' The batch fields of the ICS_FIELD parameter, by its NumField1 (the label printers look them
    ''' up by these numbers).
    ''' </summary>
    Public Enum BatchFieldFixed
        BatchSerial = 2
        UseByDate = 3
        ManufactureDate = 7
    End Enum

    ''' <summary>
    ''' Shared for the life of the process and never cleared here, so a parameter edited after an
    ''' ID's first lookup is not seen again.
    ''' </summary>
    Private Shared _dicTraceability As New Dictionary(Of Long, cls_ProductTraceability)

    Public Shared Function GetProductTraceabilityRule(ByVal lTraceabilityID As Long, ByVal typConnection As clsConnectionVars) As cls_ProductTraceability
        Dim typReturn As New cls_ProductTraceability
        Try
            ' Only the first call for an ID reads parameters. Later calls are served from the
            ' cache.
            If Not _dicTraceability.ContainsKey(lTraceabilityID) Then
                Dim typTraceability As New cls_ProductTraceability
                Dim typParam As ManageParameters.cls_Param = typConnection.prmParameters.GetParamClass("PROD_TRACEABILITY", lTraceabilityID)

                With typTraceability
                    ' An Enterable flag is set only when NumFieldN equals the ID of the Yes value,
                    ' so 0 or any other value means not enterable. The Required flags come
                    ' separately from FlagFieldN = 1, so a field can be Required without being
                    ' Enterable.
                    .BatchSerialEnterable = typParam.NumField1 = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)
                    .BatchSerialRequired = typParam.FlagField1 = 1
                    .IsSerialised = typParam.FlagField4 = 1
                    .UseByDateEnterable = typParam.NumField2 = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)
                    .UseByDateRequired = typParam.FlagField2 = 1
                    .ManufactureDateEnterable = typParam.NumField3 = clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, ManageParameters.ReturnTypes.ID)
                    .ManufactureDateRequired = typParam.FlagField3 = 1

                    ' The rule is traceable if any one of the three entries is enterable.
                    If (.BatchSerialEnterable Or .UseByDateEnterable Or .ManufactureDateEnterable) Then
                        .IsTraceable = True
                    End If

                    ' NumField4 points at a TRACEABLE_WHEN parameter, whose NumField1 becomes the
                    ' eTraceableWhen value. A 0 here leaves TraceableDuring at its default.
                    If typParam.NumField4 > 0 Then
                        .TraceableDuring = clsParamVar.GetEnum(typConnection, "TRACEABLE_WHEN", typParam.NumField4, ManageParameters.ReturnTypes.NumField1, False)
                        Select Case .TraceableDuring
                            ' Only despatch and the two mobile scans make the rule special.
                            ' FlagField5 sets IsSerialisedDuring only in these cases and is
                            ' ignored for other stages.
                            Case eTraceableWhen.Despatch, eTraceableWhen.MobileScanIn, eTraceableWhen.MobileScanOut
                                .IsSpecialTraceable = True
                                If typParam.FlagField5 = 1 Then
                                    .IsSerialisedDuring = True
                                End If
                        End Select
                    End If
                End With
                ' The entry is added only after every field is read. An exception earlier leaves
                ' no entry, so the next call retries, and this call returns a blank rule.
                _dicTraceability.Add(lTraceabilityID, typTraceability)
            End If
            ' The clone is a shallow memberwise copy. Every field of the rule is a value type, so
            ' the copy is fully independent of the cache.
            typReturn = _dicTraceability(lTraceabilityID).Clone

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' For the older grid, a column is hidden by setting its width to 0. sWideColumn names the
    ''' column to stretch; when it is empty, the column is chosen from the rule.
    ''' </summary>
    Public Shared Sub SetBatchColumnVisibility(ByVal grdGrid As ICSGrid.StdGrid, ByVal lTraceabilityID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal sWideColumn As String = "")
        Try
            Dim typTraceability As cls_ProductTraceability = clsProductTraceability.GetProductTraceabilityRule(lTraceabilityID, typConnection)

            ' The rule is fetched before this check, so it gets cached even when the grid has no
            ' table style.
            If grdGrid.TableStyles.Count = 0 Then Exit Sub

            For lCount = 0 To grdGrid.TableStyles(0).GridColumnStyles.Count - 1
                With grdGrid.TableStyles(0).GridColumnStyles
                    Select Case .Item(lCount).MappingName
                        Case "UseByDate"
                            If typTraceability.UseByDateEnterable Then
                                .Item(lCount).Width = 75
                            Else
                                .Item(lCount).Width = 0
                            End If
                        Case "SerialBatch"
                            If typTraceability.BatchSerialEnterable Then
                                ' The batch column is widened only while it is hidden, so a width
                                ' already set is kept. When it is widened to 150, a GradeDesc
                                ' column wider than 100 is cut to 90 to make room.
                                If .Item(lCount).Width = 0 Then
                                    .Item(lCount).Width = 150
                                    If grdGrid.ColIndex("GradeDesc") > -1 Then
                                        If .Item(grdGrid.ColIndex("GradeDesc")).Width > 100 Then
                                            .Item(grdGrid.ColIndex("GradeDesc")).Width = 90
                                        End If
                                    End If
                                End If
                            Else
                                .Item(lCount).Width = 0
                            End If
                        Case "MfgDate"
                            If typTraceability.ManufactureDateEnterable Then
                                .Item(lCount).Width = 75
                            Else
                                .Item(lCount).Width = 0
                            End If
                    End Select
                End With
            Next

            ' The stretched column is chosen in this order: sWideColumn, then SerialBatch when
            ' batch entry is shown, then GradeDesc if present, otherwise GradeCode. IsTraceable is
            ' True whenever BatchSerialEnterable is, so the middle test depends on the batch flag
            ' alone.
            If sWideColumn <> "" Then
                gcmlFunction.ResizeGrid(grdGrid, grdGrid.ColIndex(sWideColumn), 100)
            ElseIf typTraceability.IsTraceable And typTraceability.BatchSerialEnterable Then
                gcmlFunction.ResizeGrid(grdGrid, grdGrid.ColIndex("SerialBatch"), 100)
            Else
                If grdGrid.ColIndex("GradeDesc") > -1 Then
                    gcmlFunction.ResizeGrid(grdGrid, grdGrid.ColIndex("GradeDesc"), 100)
                Else
                    gcmlFunction.ResizeGrid(grdGrid, grdGrid.ColIndex("GradeCode"), 100)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Field names are compared in lower case, and both "serialbatch" and "serial_batch" match the
    ''' batch column.
    ''' </summary>
    Public Shared Sub SetBatchColumnVisibility(ByVal gdvView As ICSGrid.XtraDBGridView, ByVal lTraceabilityID As Long, ByVal typConnection As clsConnectionVars)
        Try
            Dim typTraceability As cls_ProductTraceability = clsProductTraceability.GetProductTraceabilityRule(lTraceabilityID, typConnection)

            For lCount As Integer = 0 To gdvView.Columns.Count - 1
                With gdvView.Columns
                    Select Case .Item(lCount).FieldName.ToLower
                        Case "usebydate"
                            .Item(lCount).Visible = typTraceability.UseByDateEnterable
                        Case "serialbatch", "serial_batch"
                            .Item(lCount).Visible = typTraceability.BatchSerialEnterable
                        Case "mfgdate"
                            .Item(lCount).Visible = typTraceability.ManufactureDateEnterable
                    End Select
                End With
            Next

            ' Column sizes are recalculated only after all visibility changes are made.
            Call ICSGrid.clsGridInitialisation.SetAutoResize(gdvView)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' DISTINCT means each traceability ID is looked up once, however many products share it. True
    ''' is returned on a query error, on an empty result (after a message) and on any exception, so
    ''' an unknown state counts as traceable.
    ''' </summary>
    Public Shared Function IsProductListTraceable(ByVal typConnection As clsConnectionVars, ByVal lstProducts As List(Of Long)) As Boolean
        Try
            Dim iConn As iDatabaseInterface = typConnection.dbcConnector
            Dim chlErr As CentralHandlerLibrary.Handler = typConnection.chlHandler

            Dim sSQL As String = ""
            sSQL = "SELECT DISTINCT TraceabilityID FROM Product WHERE ID IN( "

            For i = 0 To lstProducts.Count - 1
                If i >= 1 Then
                    sSQL &= ", "
                End If
                ' IDs are joined with commas, so the list 5, 9 gives "IN( 5, 9 )".
                sSQL &= lstProducts(i)
            Next
            sSQL &= " ) "

            Dim dtsProds As DataSet = iConn.GetDataSet(sSQL)

            Select Case iConn.DatasetIsEmpty(dtsProds)
                Case TrueFalseErrorType.Error
                    chlErr.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, iConn.GetErrorException, MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.True
                    chlErr.MLMsg_Handler("clsProductTraceability_1", MsgBoxStyle.Exclamation)
                    Return True
                Case TrueFalseErrorType.False
                    For i = 0 To dtsProds.Tables(0).Rows.Count - 1
                        ' The search stops at the first traceable rule.
                        If GetProductTraceabilityRule(dtsProds.Tables(0).Rows(i).Item("TraceabilityID"), typConnection).IsTraceable Then
                            Return True
                        End If
                    Next
            End Select

            Return False
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try
    End Function
End Class

''' <summary>
''' Holds one product traceability rule as built by GetProductTraceabilityRule. Enterable fields
''' control whether an entry is shown, and Required fields come from separate parameter flags.
''' </summary>
Public Class cls_ProductTraceability
    Public BatchSerialRequired As Boolean
    Public BatchSerialEnterable As Boolean
    Public IsSerialised As Boolean
    Public UseByDateRequired As Boolean
    Public UseByDateEnterable As Boolean
    Public ManufactureDateRequired As Boolean
    Public ManufactureDateEnterable As Boolean
    Public IsTraceable As Boolean
    Public IsSpecialTraceable As Boolean
    Public TraceableDuring As eTraceableWhen
    Public IsSerialisedDuring As Boolean

    ''' <summary>
    ''' MemberwiseClone is enough because every field is a Boolean or an enum value.
    ''' </summary>
    Public Function Clone() As cls_ProductTraceability
        Return MemberwiseClone()
    End Function
End Class
