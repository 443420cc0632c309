' Reads, writes and gathers rows of FML_FMWorkCentre, each linking a formula to a work centre with
' minimum, maximum and default quantities plus Active and IsDefault flags. Shared builder methods
' produce SQL text. The insert, update, copy and fetch methods run that text through the
' connection's dbcConnector. Fetched rows become objects through Populate_FML_FMWorkCentre, and
' lookups can also attach the related work centre from clsWorkCentre. Collectors for a master
' batch, a batch card list, a formula tree and grid rows all pass each found record through
' AddToFMWorkCentreList, so a list holds each ID once. GetDetails answers the AdvancedTextBox
' lookup that LoadFormWorkCentreDetails runs before copying the chosen record into the focused
' grid row.
Imports CentralHandlerLibrary
Imports DBConnector
Imports DevExpress.XtraGrid.Views.Grid
Imports CommonLibrary

''' <summary>
''' Implements iGetDetails so that an instance can serve as an AdvancedTextBox DetailsObject, as
''' LoadFormWorkCentreDetails sets up. Every other member is Shared and keeps no state between
''' calls.
''' </summary>
Public Class clsFMWorkCentre
    Implements AdvancedTextBox.iGetDetails

#Region "Populate Record"
    ''' <summary>
    ''' Builds one object from row lRow of the dataset's first table. When the set is empty or
    ''' reports an error, the newly constructed object comes back with no field read from data.
    ''' Callers detect that case by testing ID &gt; 0 or by letting AddToFMWorkCentreList reject ID
    ''' 0.
    ''' </summary>
    Public Shared Function Populate_FML_FMWorkCentre(ByVal dtsDataset As DataSet,
                   ByVal typConnection As clsConnectionVars,
                   Optional ByVal lRow As Long = 0) As cls_FML_FMWorkCentre

        Dim typFML_FMWorkCentre As New cls_FML_FMWorkCentre

        Try

            ' DatasetIsEmpty gives a three-way result. The True case, meaning no rows, has no
            ' branch here, so the blank object falls through to the Return.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException(), _
                                                         MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False

                    ' lRow is not range-checked. An index past the last row, or a failed
                    ' conversion further down, throws into the Catch, and any fields already
                    ' assigned stay set on the returned object.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))

                        typFML_FMWorkCentre.ID = CLng(.Item("ID"))
                        typFML_FMWorkCentre.FormulaID = CLng(.Item("FormulaID"))
                        typFML_FMWorkCentre.WorkCentreID = CLng(.Item("WorkCentreID"))
                        typFML_FMWorkCentre.MinQuantity = CDbl(.Item("MinQuantity"))
                        typFML_FMWorkCentre.MaxQuantity = CDbl(.Item("MaxQuantity"))
                        typFML_FMWorkCentre.DefaultQuantity = CDbl(.Item("DefaultQuantity"))
                        ' Active and IsDefault are stored as integers and cast back to YesNoType.
                        ' The builders below write them out again with CInt.
                        typFML_FMWorkCentre.Active = CType(.Item("Active"), YesNoType)
                        ' Lastupdated is the only column tested for DBNull before conversion. A
                        ' null in any other column makes its CLng or CDbl throw, which the Catch
                        ' reports.
                        If IsDBNull(.Item("Lastupdated")) = False Then typFML_FMWorkCentre.Lastupdated = CDate(.Item("Lastupdated"))
                        typFML_FMWorkCentre.LastUserID = CLng(.Item("LastUserID"))
                        typFML_FMWorkCentre.IsDefault = CType(.Item("IsDefault"), YesNoType)
                        typFML_FMWorkCentre.CapacityUOMID = CLng(.Item("CapacityUOMID"))


                    End With

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)

        End Try

        Return typFML_FMWorkCentre

    End Function
#End Region

#Region "Update Record"
    ''' <summary>
    ''' Saves an existing row inside one transaction. If the record is the default, the method first
    ''' clears every default flag for its formula, then writes the row, then commits. Any failed
    ''' step rolls back and reports the connector's stored error. The result is True only when the
    ''' commit itself succeeded.
    ''' </summary>
    Public Shared Function UpdateFML_FMWorkCentre(ByVal typFML_FMWorkCentre As cls_FML_FMWorkCentre, _
                                                  ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""

            ' bResult starts from BeginTransaction. A failed begin therefore skips both statements
            ' and the commit, and goes straight to the rollback and report branch.
            bResult = typConnection.dbcConnector.BeginTransaction

            ' Example: saving ID 12 of formula 5 with IsDefault Yes first sets IsDefault to No on
            ' every formula 5 row, including 12. The update then writes Yes back to 12, leaving it
            ' as the formula's only default. Running the steps the other way round would clear the
            ' new default.
            If typFML_FMWorkCentre.IsDefault = YesNoType.Yes Then
                sSQL = "UPDATE FML_FMWorkCentre SET IsDefault = " & CInt(YesNoType.No) & " WHERE FormulaID = " & typFML_FMWorkCentre.FormulaID
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bResult = True Then
                sSQL = GetSQL_Update_FML_FMWorkCentre(typFML_FMWorkCentre, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If
            
            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            ' The connector's error is reported and then cleared, so a later failure check does
            ' not pick up this call's error again.
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)

                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception
            ' An exception also rolls back. bResult keeps whatever value it held when the
            ' exception was thrown.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)

        End Try

        Return bResult

    End Function
#End Region

#Region "Insert Record"
    ''' <summary>
    ''' Follows the same transaction sequence as UpdateFML_FMWorkCentre, including clearing the
    ''' formula's other defaults before a default row is written. The difference is that the row is
    ''' inserted, and its new key is read back before the commit.
    ''' </summary>
    Public Shared Function InsertFML_FMWorkCentre(ByVal typFML_FMWorkCentre As cls_FML_FMWorkCentre, _
                                                  ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim sSQL As String = ""

            bResult = typConnection.dbcConnector.BeginTransaction

            If typFML_FMWorkCentre.IsDefault = YesNoType.Yes Then
                sSQL = "UPDATE FML_FMWorkCentre SET IsDefault = " & CInt(YesNoType.No) & " WHERE FormulaID = " & typFML_FMWorkCentre.FormulaID
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            If bResult = True Then
                sSQL = GetSQL_Insert_FML_FMWorkCentre(typFML_FMWorkCentre, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' Identity is read immediately after the insert succeeds and before the commit, on
                ' the same connector. The new key is stored in typFML_FMWorkCentre.ID.
                If bResult Then typFML_FMWorkCentre.ID = typConnection.dbcConnector.Identity
            End If

            
            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()

                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                     typConnection.dbcConnector.GetErrorException, _
                                                     MsgBoxStyle.Critical)

                typConnection.dbcConnector.ClearErrorException()

            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)

        End Try

        Return bResult

    End Function
#End Region

#Region "Get Insert Record SQL"
    ''' <summary>
    ''' Lists ten columns and leaves out ID. InsertFML_FMWorkCentre reads that value back from the
    ''' connector's Identity. Lastupdated comes from the server's getdate(), not from the object.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_FMWorkCentre(ByVal typFML_FMWorkCentre As cls_FML_FMWorkCentre, _
                                                          ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""


        Try


            With typFML_FMWorkCentre

                sSQL = " INSERT INTO [FML_FMWorkCentre] "
                sSQL = sSQL & " ( "

                sSQL = sSQL & "  [FormulaID] "
                sSQL = sSQL & ", [WorkCentreID] "
                sSQL = sSQL & ", [MinQuantity] "
                sSQL = sSQL & ", [MaxQuantity] "
                sSQL = sSQL & ", [DefaultQuantity] "
                sSQL = sSQL & ", [Active] "
                sSQL = sSQL & ", [Lastupdated] "
                sSQL = sSQL & ", [LastUserID] "
                sSQL = sSQL & ", [IsDefault] "
                sSQL = sSQL & ", [CapacityUOMID] "
                sSQL = sSQL & " ) "

                sSQL = sSQL & " VALUES "

                sSQL = sSQL & " ( "

                ' Long IDs are concatenated with & and become plain digit text. CInt(.Active) and
                ' CInt(.IsDefault) below turn the enums into their numbers in the same way.
                sSQL = sSQL & "  " & .FormulaID
                sSQL = sSQL & ", " & .WorkCentreID
                ' The doubles are formatted with the invariant culture, so the decimal separator
                ' is always a dot. Under a culture that uses commas, 2.5 would otherwise become
                ' "2,5", which SQL would read as two separate values and the column count would no
                ' longer match.
                sSQL = sSQL & ", " & .MinQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .MaxQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & .DefaultQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", " & CInt(.Active)
                sSQL = sSQL & ", getdate() "
                sSQL = sSQL & ", " & .LastUserID
                sSQL = sSQL & ", " & CInt(.IsDefault)
                sSQL = sSQL & ", " & .CapacityUOMID
                sSQL = sSQL & " ) "

            End With

        Catch ex As Exception

            ' On failure the method returns a LogCriticalError EXEC string instead of a half-built
            ' statement, passing this method's name. Whatever executes the result runs that
            ' procedure.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function
#End Region

#Region "Get Update Record SQL"
    ''' <summary>
    ''' Writes every column except ID, including FormulaID, so the method can move a row to another
    ''' formula. Lastupdated is again set by getdate() on the server.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_FMWorkCentre(ByVal typFML_FMWorkCentre As cls_FML_FMWorkCentre, _
                                                          ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typFML_FMWorkCentre

                sSQL = " UPDATE [FML_FMWorkCentre] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [FormulaID] = " & .FormulaID
                sSQL = sSQL & ", [WorkCentreID] = " & .WorkCentreID
                sSQL = sSQL & ", [MinQuantity] = " & .MinQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [MaxQuantity] = " & .MaxQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [DefaultQuantity] = " & .DefaultQuantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL = sSQL & ", [Active] = " & CInt(.Active)
                sSQL = sSQL & ", [Lastupdated] = getdate() "
                sSQL = sSQL & ", [LastUserID] = " & .LastUserID
                sSQL = sSQL & ", [IsDefault] = " & CInt(.IsDefault)
                sSQL = sSQL & ", [CapacityUOMID] = " & .CapacityUOMID

                sSQL = sSQL & " WHERE "

                ' ID is the only condition, so exactly the row the object was loaded from, or
                ' inserted as, is overwritten.
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID

            End With

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function
#End Region

#Region "Get Copy Record SQL"
    ''' <summary>
    ''' Builds an INSERT ... SELECT that copies a formula's active rows under a new FormulaID.
    ''' Quantities, flags, Lastupdated and LastUserID are kept from the source rows. Example: old
    ''' formula 7 has three rows, two of them active. The statement inserts two rows with FormulaID
    ''' set to lFormulaID, and each row gets a new key.
    ''' </summary>
    Public Shared Function GetSQL_Copy_FML_FMWorkCentre(ByVal lOldFormulaID As Long, ByVal lFormulaID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " INSERT INTO [FML_FMWorkCentre] "
            sSQL = sSQL & " ( "

            sSQL = sSQL & "  [FormulaID] "
            sSQL = sSQL & ", [WorkCentreID] "
            sSQL = sSQL & ", [MinQuantity] "
            sSQL = sSQL & ", [MaxQuantity] "
            sSQL = sSQL & ", [DefaultQuantity] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [Lastupdated] "
            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & ", [IsDefault] "
            sSQL = sSQL & ", [CapacityUOMID] "

            sSQL = sSQL & " ) "
            sSQL = sSQL & " SELECT "
            ' The new formula ID is emitted as a literal in the select list, so every copied row
            ' takes it in place of the source FormulaID.
            sSQL = sSQL & lFormulaID & " AS FormulaID "
            sSQL = sSQL & ", [WorkCentreID] "
            sSQL = sSQL & ", [MinQuantity] "
            sSQL = sSQL & ", [MaxQuantity] "
            sSQL = sSQL & ", [DefaultQuantity] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [Lastupdated] "
            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & ", [IsDefault] "
            sSQL = sSQL & ", [CapacityUOMID] "

            sSQL = sSQL & " FROM [FML_FMWorkCentre] "
            ' Concatenating YesNoType.Yes with & emits the enum's numeric value, the same text
            ' CInt produces in the other builders.
            sSQL = sSQL & " WHERE [FML_FMWorkCentre].[FormulaID] = " & lOldFormulaID & " AND Active = " & YesNoType.Yes

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function
#End Region

#Region "Get Delete Record SQL"
    ''' <summary>
    ''' Deletes by ID only. Unlike the Active filters used elsewhere, this physically removes the
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_FMWorkCentre(ByVal typFML_FMWorkCentre As cls_FML_FMWorkCentre,
                                                          ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            sSQL = " DELETE [FML_FMWorkCentre] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typFML_FMWorkCentre.ID

        Catch ex As Exception

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function
#End Region

#Region "Get Records SQL"
    ''' <summary>
    ''' Selects all eleven columns. Populate_FML_FMWorkCentre reads them by name, so their order
    ''' does not matter to it. sCondition is appended exactly as given, so callers must supply the
    ''' leading " WHERE " and its spacing themselves. An empty condition returns every row in the
    ''' table.
    ''' </summary>
    Public Shared Function GetSQL_FML_FMWorkCentre(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [FormulaID] "
            sSQL = sSQL & ", [WorkCentreID] "
            sSQL = sSQL & ", [MinQuantity] "
            sSQL = sSQL & ", [MaxQuantity] "
            sSQL = sSQL & ", [DefaultQuantity] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & ", [Lastupdated] "
            sSQL = sSQL & ", [LastUserID] "
            sSQL = sSQL & ", [IsDefault] "
            sSQL = sSQL & ", [CapacityUOMID] "
            sSQL = sSQL & " FROM [FML_FMWorkCentre] "
            sSQL = sSQL & sCondition

        Catch ex As Exception

            'Call the Central Error Handler, which Logs and Reports the Error.

            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                                        MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function
#End Region

#Region "Get Record from ID"
    ''' <summary>
    ''' Wraps the search-clause overload with a condition on ID. When no row matches, the blank
    ''' object from Populate_FML_FMWorkCentre is returned.
    ''' </summary>
    Public Shared Function GetFML_FMWorkCentre(ByVal lFML_FMWorkCentreID As Long, _
                                 ByVal typConnection As clsConnectionVars, _
                                 Optional ByVal bGetWorkCentre As Boolean = False) As cls_FML_FMWorkCentre

        Dim typGetFML_FMWorkCentre As New cls_FML_FMWorkCentre

        Try

            typGetFML_FMWorkCentre = GetFML_FMWorkCentre(" WHERE [ID] = " & lFML_FMWorkCentreID, typConnection, bGetWorkCentre)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                                                MsgBoxStyle.Critical)

        End Try

        Return typGetFML_FMWorkCentre

    End Function
    ''' <summary>
    ''' Looks up the row for a formula and work centre pair. If several rows share the pair, only
    ''' the first row returned is populated.
    ''' </summary>
    Public Shared Function GetFML_FMWorkCentre(ByVal lFormulaID As Long,
                                               ByVal lWorkCentreID As Long,
                                               ByVal typConnection As clsConnectionVars,
                                               Optional ByVal bGetWorkCentre As Boolean = False) As cls_FML_FMWorkCentre

        Dim typGetFML_FMWorkCentre As New cls_FML_FMWorkCentre

        Try

            typGetFML_FMWorkCentre = GetFML_FMWorkCentre(" WHERE [FormulaID] = " & lFormulaID & " AND [WorkCentreID] = " & lWorkCentreID, _
                                                         typConnection, _
                                                         bGetWorkCentre)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                                                MsgBoxStyle.Critical)
        End Try

        Return typGetFML_FMWorkCentre
    End Function

    ''' <summary>
    ''' Every single-record lookup ends here. The method builds the SELECT, fetches the data and
    ''' populates from row 0 only. When asked, and only if a row was found, it also loads the linked
    ''' work centre into _WorkCentre.
    ''' </summary>
    Public Shared Function GetFML_FMWorkCentre(ByVal sSearchClause As String, _
                                          ByVal typConnection As clsConnectionVars,
                                          Optional ByVal bGetWorkCentre As Boolean = False) As cls_FML_FMWorkCentre

        Dim typGetFML_FMWorkCentre As New cls_FML_FMWorkCentre

        Try

            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            'Get the SQL to Retrieve the record.
            sSQL = GetSQL_FML_FMWorkCentre(typConnection, sSearchClause)

            'Get the data from the database into a dataset.
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            'Call the populate function which uses the dataset to populate the object.
            typGetFML_FMWorkCentre = Populate_FML_FMWorkCentre(dtsDataset, typConnection)

            ' The ID > 0 test skips the work centre query when nothing matched. VB's And evaluates
            ' both operands, but neither has side effects here.
            If bGetWorkCentre And typGetFML_FMWorkCentre.ID > 0 Then
                typGetFML_FMWorkCentre._WorkCentre = clsWorkCentre.GetMFG_WorkCentre(typGetFML_FMWorkCentre.WorkCentreID, typConnection)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                                                MsgBoxStyle.Critical)

        End Try

        Return typGetFML_FMWorkCentre

    End Function
#End Region

#Region "Get All FM Work Centres"
    ''' <summary>
    ''' Returns one object per matching row, in the order the query returns them, each optionally
    ''' with its work centre loaded. Unlike the collectors further down, it does not remove
    ''' duplicates.
    ''' </summary>
    Public Shared Function GetAllFMWorkCentres(sSearchClause As String, _
                                              ByVal typConnection As clsConnectionVars,
                                               Optional ByVal bGetWorkCentres As Boolean = False) As List(Of cls_FML_FMWorkCentre)
        Dim lstFMWorkCentres As New List(Of cls_FML_FMWorkCentre)

        Try

            Dim sSQL As String = ""
            Dim dsResults As DataSet
            ' Populate_FML_FMWorkCentre creates a new object on every call. Reassigning this
            ' variable inside the loop therefore gives each list entry its own instance.
            Dim typMasterBatch As New cls_FML_FMWorkCentre

            'Get the SQL to Retrieve the record.
            sSQL = GetSQL_FML_FMWorkCentre(typConnection, sSearchClause)

            'Get the data from the database into a dataset.
            dsResults = typConnection.dbcConnector.GetDataSet(sSQL)

            'For each FM Work Centre returned, Populate the Object & Insert into the List 
            For lPointer As Integer = 0 To dsResults.Tables(0).Rows.Count - 1

                ' lPointer is passed as the row index, so each pass reads its own row rather than
                ' row 0.
                typMasterBatch = Populate_FML_FMWorkCentre(dsResults, typConnection, lPointer)

                If bGetWorkCentres And typMasterBatch.ID > 0 Then
                    typMasterBatch._WorkCentre = clsWorkCentre.GetMFG_WorkCentre(typMasterBatch.WorkCentreID, typConnection)
                End If

                lstFMWorkCentres.Add(typMasterBatch)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                                                MsgBoxStyle.Critical)
        End Try

        Return lstFMWorkCentres
    End Function
    ''' <summary>
    ''' The condition is fixed to a formula's rows with Active = 1, so inactive links never appear
    ''' in this list.
    ''' </summary>
    Public Shared Function GetAllFMWorkCentres(ByVal lFormulaID As Long,
                                               ByVal typConnection As clsConnectionVars,
                                               Optional ByVal bGetWorkCentres As Boolean = False) As List(Of cls_FML_FMWorkCentre)

        Dim lstFMWorkCentres As New List(Of cls_FML_FMWorkCentre)

        Try

            Dim sSQL As String = ""
            Dim dsResults As DataSet
            Dim typMasterBatch As New cls_FML_FMWorkCentre

            'Get the SQL to Retrieve the record.
            sSQL = GetSQL_FML_FMWorkCentre(typConnection, " WHERE [FormulaID] = " & lFormulaID.ToString & " AND [Active] = 1")

            'Get the data from the database into a dataset.
            dsResults = typConnection.dbcConnector.GetDataSet(sSQL)

            'For each FM Work Centre returned, Populate the Object & Insert into the List 
            For lPointer As Integer = 0 To dsResults.Tables(0).Rows.Count - 1

                typMasterBatch = Populate_FML_FMWorkCentre(dsResults, typConnection, lPointer)

                If bGetWorkCentres And typMasterBatch.ID > 0 Then
                    typMasterBatch._WorkCentre = clsWorkCentre.GetMFG_WorkCentre(typMasterBatch.WorkCentreID, typConnection)
                End If

                lstFMWorkCentres.Add(typMasterBatch)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                                                MsgBoxStyle.Critical)
        End Try

        Return lstFMWorkCentres

    End Function

    ''' <summary>
    ''' Gathers the work centre records relevant to a master batch. The master batch's own
    ''' FMWorkCentreID record, with its work centre loaded, is added first. Next, the batch card ID
    ''' string produced by FillListOfAllBatches is resolved to records. Each of those goes through
    ''' AddToFMWorkCentreList, so an ID appears once and the master batch's own record keeps the
    ''' first position.
    ''' </summary>
    Public Shared Function GetFMWorkCentresFromMasterBatch(typMasterBatch As cls_FML_MasterBatch, typConnection As clsConnectionVars) As List(Of cls_FML_FMWorkCentre)

        Dim lstFMWorkCentres As New List(Of cls_FML_FMWorkCentre)

        Try
            Dim sBatchCardIDs As String = ""
            Dim lstBatchCardFMWorkCentres As New List(Of cls_FML_FMWorkCentre)

            'Add the Formula Level WorkCentres first
            AddToFMWorkCentreList(GetFML_FMWorkCentre(typMasterBatch.FMWorkCentreID, typConnection, True), lstFMWorkCentres, typConnection)

            'Get a list of BatchCards assoctiated with this MasterBatch
            clsMasterBatchPlanning.FillListOfAllBatches(typMasterBatch.ID, typConnection, False, sBatchCardIDs)

            'Then Add All the Batch Card WC's
            lstBatchCardFMWorkCentres = GetFMWorkCentresForBatchCardIDList(sBatchCardIDs, typConnection)
            ' The batch card list has already been de-duplicated within itself. It is merged again
            ' here because it may repeat the master batch's own record.
            For lBCWCPointer As Integer = 0 To lstBatchCardFMWorkCentres.Count - 1
                AddToFMWorkCentreList(lstBatchCardFMWorkCentres(lBCWCPointer), lstFMWorkCentres, typConnection)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                MsgBoxStyle.Critical)

        End Try

        Return lstFMWorkCentres

    End Function
    ''' <summary>
    ''' Takes batch card IDs as comma-separated text, for example "10,11,12", and returns the
    ''' distinct records those cards plan against. An empty string returns an empty list without
    ''' querying.
    ''' </summary>
    Public Shared Function GetFMWorkCentresForBatchCardIDList(sBatchCardIDs As String, typConnection As clsConnectionVars) As List(Of cls_FML_FMWorkCentre)

        Dim lstFMWorkCentres As New List(Of cls_FML_FMWorkCentre)

        Try
            Dim dsResults As DataSet
            Dim sSQL As String = ""

            If sBatchCardIDs = "" Then Return lstFMWorkCentres

            sSQL = " SELECT"
            sSQL &= " BC.FormulaID"
            sSQL &= " ,BC.FMWorkCentreID "
            sSQL &= " FROM"
            sSQL &= " FML_BatchCard BC"

            ' Each card is joined to its plan rows, then to the FML_FMWorkCentre row whose formula
            ' and work centre match the plan. Grouping on formula and that row's ID leaves one row
            ' per distinct pair. Example: card 10 of formula 5 has plans at work centre 3 twice
            ' and at work centre 4 once, giving two rows, one for the 5/3 record and one for the
            ' 5/4 record.
            sSQL = " SELECT"
            sSQL &= " BC.FormulaID"
            sSQL &= " ,FMWC.ID AS FMWorkCentreID  "
            sSQL &= " FROM"
            sSQL &= " FML_BatchCard BC"
            sSQL &= " LEFT JOIN FML_BatchCardPlan BCP ON BCP.BatchCardID = BC.ID"
            sSQL &= " LEFT JOIN FML_FMWorkCentre FMWC ON FMWC.FormulaID = BC.FormulaID AND FMWC.WorkCentreID = BCP.WorkCentreID"
            ' The ID text is placed inside IN (...) exactly as passed, so it must already be a
            ' valid comma-separated list of numbers.
            sSQL &= " WHERE BC.ID IN (" & sBatchCardIDs & ")"
            sSQL &= " GROUP BY BC.FormulaID, FMWC.ID "

            'Get the data from the database into a dataset.
            dsResults = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsResults)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         typConnection.dbcConnector.GetErrorException(),
                                                         MsgBoxStyle.Critical)
                ' No rows means no card matched, and the empty list is returned.
                Case TrueFalseErrorType.True

                Case TrueFalseErrorType.False

                    ' When the LEFT JOIN finds no record, FMWorkCentreID is NULL. ToString then
                    ' gives "", Val gives 0, and the lookup for ID 0 produces a record that
                    ' AddToFMWorkCentreList refuses.
                    For lBC As Integer = 0 To dsResults.Tables(0).Rows.Count - 1
                        'Add the Batch Card Level WorkCentres
                        AddToFMWorkCentreList(GetFML_FMWorkCentre(CLng(Val(dsResults.Tables(0).Rows(lBC).Item("FMWorkCentreID").ToString)), typConnection, True), lstFMWorkCentres, typConnection)
                    Next
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                MsgBoxStyle.Critical)
        End Try

        Return lstFMWorkCentres

    End Function
#End Region

#Region "Get FM WorkCentre Levels"
    ''' <summary>
    ''' Collects the default work centre record of a top-level formula and of every formula nested
    ''' beneath it, in depth-first order. A formula ID of 0 returns an empty list.
    ''' </summary>
    Public Shared Function GetFMWorkCentreLevels(ByVal lTopLevelFormulaID As Long, typConnection As clsConnectionVars) As List(Of cls_FML_FMWorkCentre)

        Dim lstFMWorkCentres As New List(Of cls_FML_FMWorkCentre)

        Try
            'Start with the WorkCentre Level on the TLF
            'Check the Formula passed in.
            If lTopLevelFormulaID <> 0 Then
                GetFMWorkCentreSubLevels(lTopLevelFormulaID, lstFMWorkCentres, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                                                 MsgBoxStyle.Critical)

        End Try

        Return lstFMWorkCentres

    End Function
    ''' <summary>
    ''' Recursive step. It adds this formula's default record, then descends into each line's
    ''' sub-formula, or into the formula of a pre-pack or packaging product. The list is passed
    ''' ByRef, so every level appends to the same instance.
    ''' </summary>
    Private Shared Sub GetFMWorkCentreSubLevels(ByVal lFormulaID As Long,
                                                ByRef lstAllFMWorkCentres As List(Of cls_FML_FMWorkCentre),
                                                typConnection As clsConnectionVars)
        Try

            Dim typCurrentFormula As New cls_FML_Formula
            Dim typFMWorkCentre As New cls_FML_FMWorkCentre
            Dim typCurrentFormulaLine As cls_FML_FormulaLine
            Dim typProduct As New cls_Product

            If lFormulaID = 0 Then
                Exit Sub
            End If

            ' The condition tests IsDefault only, not Active. When several rows are flagged as
            ' default, only the first returned row is used.
            AddToFMWorkCentreList(GetFML_FMWorkCentre(" WHERE [FormulaID]= " & lFormulaID.ToString & " AND [IsDefault] = 1", typConnection, True), lstAllFMWorkCentres, typConnection)

            typCurrentFormula = clsFormula.GetFML_Formula(lFormulaID, typConnection, False, False)

            ' Example: formula 1 has a line with OtherFormulaID 8, and a packaging line whose
            ' product has FormulaID 9. The list receives 1's default, then 8's default along with
            ' anything below 8, then 9's default.
            For lFLPointer As Integer = 0 To typCurrentFormula.FormulaLines.Count - 1
                typCurrentFormulaLine = typCurrentFormula.FormulaLines(lFLPointer)

                ' A line with an OtherFormulaID is followed only through that ID, and is never
                ' also checked as pre-pack or packaging. A formula reached by more than one line
                ' is walked each time, but de-duplication keeps its record once.
                If typCurrentFormulaLine.OtherFormulaID > 0 Then
                    GetFMWorkCentreSubLevels(typCurrentFormulaLine.OtherFormulaID, lstAllFMWorkCentres, typConnection)
                ElseIf typCurrentFormulaLine.IsPrePack Or typCurrentFormulaLine.IsPackaging Then

                    typProduct = clsProduct.GetProduct(typConnection, typCurrentFormulaLine.ProductID, False, True)
                    ' A product with no formula, meaning FormulaID 0 or less, ends that branch.
                    If typProduct.FormulaID > 0 Then
                        GetFMWorkCentreSubLevels(typProduct.FormulaID, lstAllFMWorkCentres, typConnection)
                    End If
                End If
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                 MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

#Region "Add to FMWorkCentre List"
    ''' <summary>
    ''' Appends a record to the list in place, unless a record with the same ID is already there. It
    ''' returns False only for a record whose ID is 0. A skipped duplicate still returns True. None
    ''' of the shown callers read the result.
    ''' </summary>
    Public Shared Function AddToFMWorkCentreList(typFMWorkCentre As cls_FML_FMWorkCentre, lstMBFormWorkCentres As List(Of cls_FML_FMWorkCentre), typConnection As clsConnectionVars) As Boolean

        AddToFMWorkCentreList = True

        Try
            Dim bAddWorkCentre As Boolean = True

            If typFMWorkCentre IsNot Nothing Then
                If typFMWorkCentre.ID = 0 Then
                    ' An ID of 0 marks a lookup that found no row. Returning here keeps these
                    ' blank objects out of every collected list.
                    AddToFMWorkCentreList = False
                    Exit Function
                End If
            End If

            'Check if the passed in WorkCentre is already in the List
            'Don't add duplicates nor the Default record.
            For Each typListMemberFormula In lstMBFormWorkCentres
                ' Matching is by ID alone. Example: with IDs 4 and 9 already in the list, a record
                ' with ID 9 is skipped and one with ID 12 is appended at the end.
                If typListMemberFormula.ID = typFMWorkCentre.ID Then
                    bAddWorkCentre = False
                    Exit For
                End If
            Next

            'If the WorkCentre passed in is not already in the List then Add it.
            If bAddWorkCentre Then
                lstMBFormWorkCentres.Add(typFMWorkCentre)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "Get FM WorkCentres from Grid"
    ''' <summary>
    ''' Builds a list from every grid row's FMWorkCentreID cell. Each record is reloaded from the
    ''' database with its work centre. Rows whose cell is empty or zero resolve to ID 0 and are left
    ''' out, and repeated IDs are kept once.
    ''' </summary>
    Public Shared Function GetFMWCListFromGrid(gdvGrid As ICSGrid.XtraDBGridView, typConnection As clsConnectionVars) As List(Of cls_FML_FMWorkCentre)

        Dim lstFMWorkCentres As New List(Of cls_FML_FMWorkCentre)

        Try

            Dim typFML_FMWorkCentre As New cls_FML_FMWorkCentre

            'Loop through the entire grid
            For lGridRowPointer As Integer = 0 To gdvGrid.RowCount - 1

                AddToFMWorkCentreList(GetFML_FMWorkCentre(CLng(Val(gdvGrid.GetRowCellValue(lGridRowPointer, "FMWorkCentreID").ToString)), typConnection, True), lstFMWorkCentres, typConnection)

            Next lGridRowPointer

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                                                 MsgBoxStyle.Critical)

        End Try

        Return lstFMWorkCentres

    End Function
#End Region

#Region "Get FMWorkCentre from List"
    ''' <summary>
    ''' Returns the first list entry for the formula. If none matches, or the list is Nothing, a
    ''' newly constructed blank object is returned instead.
    ''' </summary>
    Public Shared Function GetFMWCListItem(lFormulaID As Long, lstMBFormWorkCentres As List(Of cls_FML_FMWorkCentre), typConnection As clsConnectionVars) As cls_FML_FMWorkCentre

        Dim typFMWorkCentre As New cls_FML_FMWorkCentre

        Try
            If lstMBFormWorkCentres Is Nothing Then Return typFMWorkCentre

            'Add the Manually picked passed in Formula to the Return List.
            For Each typListMemberFormula In lstMBFormWorkCentres
                ' The first match wins. If the list holds several entries for one formula, list
                ' order decides which is returned, for example the master batch's own record,
                ' which GetFMWorkCentresFromMasterBatch places first.
                If typListMemberFormula.FormulaID = lFormulaID Then
                    typFMWorkCentre = typListMemberFormula
                    Exit For
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                MsgBoxStyle.Critical)
        End Try

        Return typFMWorkCentre

    End Function

    ''' <summary>
    ''' The grid version of GetFMWCListItem. It finds the first row whose FormulaID cell equals
    ''' lFormulaID and reloads that row's FMWorkCentreID record from the database. If no row
    ''' matches, a blank object is returned.
    ''' </summary>
    Public Shared Function GetFMWCGridItem(ByVal lFormulaID As Long, gdvGrid As ICSGrid.XtraDBGridView, typConnection As clsConnectionVars) As cls_FML_FMWorkCentre

        Dim typFMWorkCentre As New cls_FML_FMWorkCentre

        Try
            'Check to see if the Formula ID exists on the View, To stop Duplicates
            For lGridRowPointer As Integer = 0 To gdvGrid.RowCount - 1

                ' Val turns the cell text into a Double for comparison with the Long. An empty
                ' cell gives 0 and matches only a formula ID of 0.
                If lFormulaID = Val(gdvGrid.GetRowCellValue(lGridRowPointer, "FormulaID").ToString) Then
                    typFMWorkCentre = GetFML_FMWorkCentre(CLng(Val(gdvGrid.GetRowCellValue(lGridRowPointer, "FMWorkCentreID").ToString)), typConnection, True)
                    Exit For
                End If

            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                MsgBoxStyle.Critical)
        End Try

        Return typFMWorkCentre

    End Function
#End Region

#Region "Load FM Work Centre Details"
    ''' <summary>
    ''' Opens a work centre lookup for the focused grid row and writes the result into that row's
    ''' DataView record. A temporary AdvancedTextBox is set up with this class as its DetailsObject
    ''' and runs LookupCode. When the lookup ends with an ID above 0, the record is loaded and
    ''' copied into the row. Otherwise the row is optionally blanked. The grid is then refreshed.
    ''' </summary>
    Public Shared Sub LoadFormWorkCentreDetails(ByVal gdvGrid As ICSGrid.XtraDBGridView, bAlwaysBrowse As Boolean, bEmptyRowIfWCNotChosen As Boolean, typConnection As clsConnectionVars)

        Try
            'Check if WorkCentre exists already to the FormulaID.
            Dim typFMWorkCentre As New cls_FML_FMWorkCentre
            Dim txtFMWorkCentre As New AdvancedTextBox.AdvancedTextBox
            txtFMWorkCentre.CentralHandler = typConnection.chlHandler
            txtFMWorkCentre.MenuName = "mnuFMWorkCentre_Listbox"
            txtFMWorkCentre.ParamName = ""
            txtFMWorkCentre.DetailsObject = New clsFMWorkCentre
            ' The focused row's FormulaID becomes the first search value. In GetDetails, a
            ' positive sSearch1 restricts matches to that formula or to FormulaID 0.
            txtFMWorkCentre.SearchField1Value = CStr(gdvGrid.GetFocusedRowCellValue("FormulaID"))
            txtFMWorkCentre.SearchField2Value = "LOCK FORMULA LOCK ACTIVE"

            If gdvGrid.GetFocusedValue IsNot Nothing Then
                txtFMWorkCentre.Text = ""
            Else
                txtFMWorkCentre.Text = ""
            End If
            ' The ID is reset before the lookup, so a value above 0 afterwards can only come from
            ' this lookup.
            txtFMWorkCentre.ID = 0

            txtFMWorkCentre.LookupCode(bAlwaysBrowse)

            ' The grid's DataSource must be a DataView. Any other type makes this CType throw, and
            ' the Catch reports it.
            Dim oView As DataView = CType(gdvGrid.DataSource, DataView)

            If txtFMWorkCentre.ID > 0 Then

                'Populate local Variables with the values for this Work Centre
                typFMWorkCentre = GetFML_FMWorkCentre(txtFMWorkCentre.ID, typConnection, True)

                ' The DataView row is addressed by the grid control's CurrentRowIndex, not by the
                ' view's focused handle.
                With oView(CType(gdvGrid.GridControl, ICSGrid.XtraDBGrid).CurrentRowIndex)

                    'The WorkCentre already exists on the Formula so the Details will be refreshed as WorkCentres cannot be duplicates.
                    .Item("FMWorkCentreID") = typFMWorkCentre.ID
                    .Item("WorkCentreID") = typFMWorkCentre.WorkCentreID
                    ' _WorkCentre is available here because the lookup above passed True with an
                    ' ID above 0.
                    .Item("WorkCentreCode") = typFMWorkCentre._WorkCentre.Code
                    .Item("WorkCentreDesc") = typFMWorkCentre._WorkCentre.Description
                    ' DefaultDesc holds display text, so the flag is turned into "Yes" or "No"
                    ' rather than stored as a number.
                    If typFMWorkCentre.IsDefault = YesNoType.Yes Then
                        .Item("DefaultDesc") = "Yes"
                    Else
                        .Item("DefaultDesc") = "No"
                    End If
                    .Item("MinQuantity") = typFMWorkCentre.MinQuantity
                    .Item("MaxQuantity") = typFMWorkCentre.MaxQuantity
                    .Item("DefaultQuantity") = typFMWorkCentre.DefaultQuantity
                    ' The warehouse columns are written only when the view's table has them. This
                    ' lets the same routine serve grids with and without those columns.
                    If oView.Table.Columns.Contains("CompWHCode") Then
                        Dim objWarehouse As New clsWarehouse
                        Dim sWarehouseCode As String = ""

                        ' Searched by ID with the work centre's components warehouse ID, the same
                        ' way this class's GetDetails fills sCode when called by ID. The code then
                        ' goes into CompWHCode.
                        objWarehouse.GetDetails(typFMWorkCentre._WorkCentre.ComponentsWhsID, sWarehouseCode, "", "",
                                             "", AdvancedTextBox.eSearchField.ID, typConnection.chlHandler)

                        .Item("CompWHCode") = sWarehouseCode
                    End If
                    If oView.Table.Columns.Contains("CompWHID") Then
                        .Item("CompWHID") = typFMWorkCentre._WorkCentre.ComponentsWhsID
                    End If

                End With


            ElseIf bEmptyRowIfWCNotChosen Then

                ' Used when the lookup produced no ID and the caller asked for a cleared row. Work
                ' centre fields are reset to 0 or empty text, and CompWHCode is cleared when
                ' present.
                With oView(CType(gdvGrid.GridControl, ICSGrid.XtraDBGrid).CurrentRowIndex)
                    .Item("FMWorkCentreID") = 0
                    .Item("WorkCentreID") = 0
                    .Item("WorkCentreCode") = ""
                    .Item("WorkCentreDesc") = ""
                    .Item("DefaultDesc") = ""
                    .Item("MinQuantity") = 0
                    .Item("MaxQuantity") = 0
                    .Item("DefaultQuantity") = 0
                    If oView.Table.Columns.Contains("CompWHCode") Then
                        .Item("CompWHCode") = ""
                    End If
                End With

            End If

            ' The DataView edits only appear on screen after the grid control reloads its data
            ' source.
            CType(gdvGrid.GridControl, ICSGrid.XtraDBGrid).RefreshDataSource()

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                MsgBoxStyle.Critical)

        End Try

    End Sub
#End Region

#Region "Check if FMWorkCentre already exists for the Passed in Formula"
    ''' <summary>
    ''' Checks whether a row links the work centre to the formula, regardless of Active. It returns
    ''' False only when the query succeeds and finds nothing. A query error or an exception returns
    ''' True.
    ''' </summary>
    Public Shared Function IsExistFMWorkCentre(ByVal lWorkCentreID As Long, ByVal lFormulaID As Long, typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet

            sSQL = " SELECT ID FROM FML_FMWorkCentre WHERE "
            sSQL = sSQL & " WorkCentreID = " & lWorkCentreID
            sSQL = sSQL & " AND FormulaID = " & lFormulaID

            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                         typConnection.dbcConnector.GetErrorException(), _
                                                         MsgBoxStyle.Critical)
                    ' An error is answered the same way as a found row. A caller guarding an
                    ' insert therefore declines to add a link it could not check.
                    Return True

                Case TrueFalseErrorType.False
                    'Work Centre Already Exists
                    Return True

                Case TrueFalseErrorType.True
                    Return False

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, _
                                                MsgBoxStyle.Critical)
        End Try

        'Be defensive on the Work Centre && Formula.
        Return True

    End Function
#End Region

#Region "Get Default FMWorkCentreID"
    ''' <summary>
    ''' Attempts to get the passed in FormulaID's default WorkCentre ID or a Vanilla(0) WorkCentre
    ''' </summary>
    ''' <returns>FMWorkCentreID</returns>
    Public Shared Function GetFMWorkCentreID(lFormulaID As Long, typConnection As clsConnectionVars) As Long

        ' If no Return line is reached, the function falls off its end and returns 0, the default
        ' for Long. That covers no rows, an error, and the ambiguous case below.
        Try
            Dim sSQL As String = ""
            Dim dsData As DataSet

            ' Fetches the formula's active default row together with active rows of formula 0.
            ' IsDefault DESC sorts any default first, and TOP 2 is enough to tell one candidate
            ' from several. Example: formula 5 with active default ID 20, plus a formula 0 row
            ' with ID 1 and IsDefault 0, gives 20 then 1, so 20 is returned.
            sSQL = "SELECT TOP 2 FML_FMWorkCentre.ID, IsDefault "
            sSQL = sSQL & " FROM FML_FMWorkCentre "
            sSQL = sSQL & " WHERE ((FormulaID = " & lFormulaID & " AND IsDefault = " & YesNoType.Yes & ") OR FormulaID = 0) "
            sSQL = sSQL & " AND Active = " & YesNoType.Yes
            sSQL = sSQL & " ORDER BY IsDefault DESC "

            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name,
                                                         typConnection.dbcConnector.GetErrorException(),
                                                         MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'No rows
                Case TrueFalseErrorType.False

                    With dsData.Tables(0)
                        ' The first row is accepted when it is flagged as default, or when it is
                        ' the only row. Example: formula 5 has no default and there are two
                        ' non-default formula 0 rows. The count is 2 and row 0 is not a default,
                        ' so nothing is returned here.
                        If .Rows.Count = 1 Or .Rows(0).Item("IsDefault") = YesNoType.Yes Then
                            Return CLng(dsData.Tables(0).Rows(0).Item("ID"))
                        End If
                    End With

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex,
                                                MsgBoxStyle.Critical)

        End Try

    End Function
#End Region

#Region "Get Details"
    ''' <summary>
    ''' Function to return the Details of this Work Centre ready for inserting into the Work Centre Textbox on the Form and Grid
    ''' to allow for duplicate Capability Codes in the database.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, 
                               ByRef sCode As String, 
                               ByRef sDescription As String, 
                               ByVal sSearch1 As String, 
                               ByVal sSearch2 As String, 
                               ByVal eSearch As AdvancedTextBox.eSearchField, 
                               ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        ' Resolves a lookup to exactly one record. It fills lID, sCode and sDescription and
        ' returns True only for a single match. No rows, more than one row, an error or an
        ' exception all return False.
        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet

            ' Non-ID searches wrap the query as a derived table so that the outer WHERE can filter
            ' on the computed Code. TOP 2 is enough to separate one match from several.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [FML_FMWorkCentre].[ID] "
            sSQL = sSQL & ", [FML_FMWorkCentre].[FormulaID] "
            ' The outer filter and the reads below use the names Code and Description, which are
            ' the last argument of each GetSQL_MLField call.
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Code", "MFG_WorkCentre", "MFG_WorkCentre_ML",
                                                                   "Code")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(chlHandler, "Description", "MFG_WorkCentre", "MFG_WorkCentre_ML",
                                                       "Description")
            sSQL = sSQL & " FROM [FML_FMWorkCentre]"
            sSQL = sSQL & " LEFT JOIN [MFG_WorkCentre] ON [MFG_WorkCentre].[ID] = [FML_FMWorkCentre].[WorkCentreID] "
            ' The current-language condition sits in the LEFT JOIN's ON clause, not in a WHERE.
            ' Work centres with no row in that language are therefore still returned.
            sSQL = sSQL & " LEFT JOIN [MFG_WorkCentre_ML] ON ([MFG_WorkCentre_ML].[WorkCentreID] = [MFG_WorkCentre].[ID]"
            sSQL = sSQL & " AND [MFG_WorkCentre_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID & ") " & vbNewLine

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' A search by ID needs no wrapper or TOP, since ID selects at most one row.
                sSQL = sSQL & " WHERE [FML_FMWorkCentre].[ID] = " & lID
            Else
                ' The derived table takes the alias FML_FMWorkCentre, so its ID, FormulaID, Code
                ' and Description columns can be referenced by plain name outside it.
                sSQL = sSQL & " ) As [FML_FMWorkCentre] "
                sSQL = sSQL & " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        ' Str2SQL is used to turn the typed sCode into a quoted SQL text value for
                        ' the comparison.
                        sSQL = sSQL & " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select

                ' Example: sSearch1 "5" adds AND (FormulaID = 0 OR FormulaID = 5), so generic
                ' formula 0 records and formula 5 records both qualify. If the code matches one of
                ' each, two rows come back and the lookup returns False.
                If Val(sSearch1) > 0 Then
                    sSQL = sSQL & " AND (FormulaID = 0 OR FormulaID = " & Val(sSearch1) & ")"
                End If

            End If

            'Get a Datasdet of all the records returned by the SQL
            dtsData = chlHandler.DatabaseObject.GetDataSet(sSQL)

            'Populate the CodeID passed in by Ref with the required WorkCentrseID 
            'Populate the CodeCode with the WorkCentre Code for display
            'Populate the CodeDesc with the WorkCentre Description for display
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsData)

                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                           chlHandler.DatabaseObject.GetErrorException(), _
                                           MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    Return False

                Case TrueFalseErrorType.False

                    ' Several matches count as ambiguous. The method returns before touching the
                    ' ByRef values, which keep what the caller passed in.
                    If dtsData.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    sCode = dtsData.Tables(0).Rows(0)("Code").ToString
                    sDescription = dtsData.Tables(0).Rows(0)("Description").ToString
                    ' lID is overwritten with the found key, so a lookup by code returns the
                    ' chosen record's ID to the caller.
                    lID = CLng(dtsData.Tables(0).Rows(0)("ID"))
                    Return True

                Case Else
                    'Should never need to be here!
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function
#End Region

#Region "Copy FM WorkCentres"
    ''' <summary>
    ''' Copies a formula's active links to another formula by running the statement from
    ''' GetSQL_Copy_FML_FMWorkCentre. It calls ExecTransaction directly, with no BeginTransaction or
    ''' CommitTransaction in this method. The result is ExecTransaction's return value, or False
    ''' after an exception.
    ''' </summary>
    Public Shared Function CopyFMWorkCentres(ByVal lOldFormulaID As Long,
                                             ByVal lFormulaID As Long,
                                             ByVal typConnection As clsConnectionVars) As Boolean

        CopyFMWorkCentres = False

        Try

            Dim sSQL As String = ""

            sSQL = GetSQL_Copy_FML_FMWorkCentre(lOldFormulaID, lFormulaID, typConnection)

            CopyFMWorkCentres = typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)

        End Try

    End Function
#End Region

End Class
