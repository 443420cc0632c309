' Stores and maintains a manufacturing job's colour rows, each keyed by job, colour object,
' material and colour, and uses them to swap the products on the job's processes for matching
' products in another material or colour. Generate_JobProductColour_FromJobProducts rebuilds a
' job's rows from the substitute colour objects recorded on its processes. It marks every row
' inactive, inserts or reactivates one row per distinct combination, and deletes what is still
' inactive. Reading a row through GetMFG_JobProductColour and Populate_MFG_JobProductColour also
' loads its substitution list. JobProductColour_ProcessSubstitutions takes the material or colour
' requested on a colour row, rebuilds that list across the job and its child jobs, finds a
' substitute product for each process and writes them in one transaction. Each method catches its
' exceptions and passes them to the connection's error handler.
Imports DBConnector

''' <summary>
''' Holds only shared functions; every call gets the connection, whose connector runs the SQL and
''' transactions and whose handler reports errors and supplies the current user ID.
''' </summary>
Public Class clsMFGJobProductColour

    ''' <summary>
    ''' Copies row iRow of the first table into a new colour object. When the connector reports the
    ''' dataset empty, no Case matches and the object comes back with its default values, which
    ''' callers detect by checking whether ID is above zero. After the fields are copied it loads
    ''' the row's substitution list, so populating a row runs a second query.
    ''' </summary>
    Public Shared Function Populate_MFG_JobProductColour(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_MFG_JobProductColour
        Dim typMFG_JobProductColour As New cls_MFG_JobProductColour
        Dim dtrRow As DataRow

        Try
            ' Only the False result leads to reading a row; Error reports the connector's stored
            ' exception, and an empty result returns the untouched new object.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.False
                    ' An iRow outside the table's rows throws, and the Catch below reports it and
                    ' returns the object as filled so far.
                    dtrRow = dtsDataset.Tables(0).Rows(iRow)

                    typMFG_JobProductColour.ID = dtrRow.Item("ID")
                    typMFG_JobProductColour.JobID = dtrRow.Item("JobID")
                    typMFG_JobProductColour.ProductColourObjectID = dtrRow.Item("ProductColourObjectID")
                    typMFG_JobProductColour.ProductMaterialID = dtrRow.Item("ProductMaterialID")
                    typMFG_JobProductColour.IsAllMaterials = dtrRow.Item("IsAllMaterials")
                    typMFG_JobProductColour.ProductColourID = dtrRow.Item("ProductColourID")
                    typMFG_JobProductColour.AutoSubstituteOnChangeOfColour = dtrRow.Item("AutoSubstituteOnChangeOfColour")
                    ' LastUpdated is the only column checked for DBNull here; a null leaves that
                    ' field at its default.
                    If IsDBNull(dtrRow.Item("LastUpdated")) = False Then typMFG_JobProductColour.LastUpdated = dtrRow.Item("LastUpdated")
                    typMFG_JobProductColour.LastUserID = dtrRow.Item("LastUserID")
                    typMFG_JobProductColour.Active = dtrRow.Item("Active")
                    ' Passing False limits the search to this row's own JobID. The returned list
                    ' is stored even when the callee's query fails, in which case it is empty.
                    typMFG_JobProductColour._lstJobProductSubstitutions = GetJobProductSubstitutionList(typMFG_JobProductColour, typConnection, False)


                    dtrRow = Nothing
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                         typConnection.dbcConnector.GetErrorException, vbCritical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, vbCritical)
        End Try

        ' Returned after errors too, so callers get a default or partly filled object rather than
        ' an exception.
        Return typMFG_JobProductColour
    End Function

    ''' <summary>
    ''' Applies the material or colour change requested on the colour row to every matching process
    ''' of the job and its child jobs. It returns False without writing when no change is requested,
    ''' when no process matches, or when any process has no substitute product.
    ''' bValidateOnlyNoUpdate stops after those checks and returns True. bDoNotUpdateCommitments is
    ''' passed through unchanged to each process update.
    ''' </summary>
    Public Shared Function JobProductColour_ProcessSubstitutions(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour,
                                                ByVal typConnection As clsConnectionVars,
                                                ByVal bValidateOnlyNoUpdate As Boolean,
                                                Optional ByVal bDoNotUpdateCommitments As Boolean = False) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim typMFG_BOMProcess As New cls_MFG_BOMProcess

            If JobProductColour_ChangeRequested(typMFG_JobProductColour, typConnection) = False Then
                Return False
            End If
            ' The returned list is not used here; the callee stores it on
            ' _lstJobProductSubstitutions, which the checks below read. Because a change has been
            ' confirmed above, every entry gets its ChangeTo values and a substitute-product
            ' lookup.
            GetJobProductSubstitutionList(typMFG_JobProductColour, typConnection, True)

            If typMFG_JobProductColour._lstJobProductSubstitutions.Count = 0 Then Return False

            For Each typJobProductSubstitution As clsJobProductSubstitution In typMFG_JobProductColour._lstJobProductSubstitutions
                ' A single missing substitute refuses the whole change, so no process is updated
                ' unless every matching one can be.
                If typJobProductSubstitution.bSubstituteNotFound = True Then Return False
            Next

            ' Validation mode ends here, after the substitute lookups have run but before anything
            ' is written.
            If bValidateOnlyNoUpdate = True Then Return True

            ' All process updates share this one transaction so they commit or roll back together.
            typConnection.dbcConnector.BeginTransaction()
            For Each typJobProductSubstitution As clsJobProductSubstitution In typMFG_JobProductColour._lstJobProductSubstitutions

                ' A ChangeToProductID of zero means the target matched the current product, so
                ' GetJobProductSubstitution reset it, and the entry is skipped.
                If typJobProductSubstitution.ChangeToProductID > 0 Then
                    typMFG_BOMProcess = clsMFGJobProcess.GetMFGJobProcess(typConnection,
                                                                        typJobProductSubstitution.JobProcessID)
                    ' The process records the colour object it was substituted under;
                    ' GetJobProductSubstitutionList checks this column when a product carries more
                    ' than one colour object.
                    typMFG_BOMProcess.SubstituteProductColourObjectID = typJobProductSubstitution.ChangeToProductColourObjectID

                    ' Only a process whose ID is above zero is updated.
                    If typMFG_BOMProcess.ID > 0 Then
                        bReturn = clsMFGJobProcess.UpdateMFG_JobSubstituteProductID(typConnection,
                        typMFG_BOMProcess, typJobProductSubstitution.ChangeToProductID,
                           True, bDoNotUpdateCommitments)
                        ' The first failed update stops the loop with bReturn False, which
                        ' triggers the rollback below.
                        If bReturn = False Then Exit For

                    End If
                End If



            Next
            ' bReturn is also still False when no entry reached an update, for example when every
            ' entry had ChangeToProductID 0, so that case rolls back and returns False as well.
            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()

                Return False
            End If
            ' The final result is the commit's success, not only the updates'.
            bReturn = typConnection.dbcConnector.CommitTransaction


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Reports whether the colour row asks for a different material or colour; a requested ID of
    ''' zero or below means no request for that part. Example: ProductMaterialID 5 and
    ''' ProductColourID 10 with _ChangeToProductMaterialID 0 and _ChangeToProductColourID 12 give
    ''' True through the colour test, while _ChangeToProductColourID 10 fails both tests and gives
    ''' False.
    ''' </summary>
    Public Shared Function JobProductColour_ChangeRequested(
                                             ByVal typMFG_JobProductColour As cls_MFG_JobProductColour,
                                             ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            With typMFG_JobProductColour
                If ._ChangeToProductMaterialID > 0 And
                    ._ChangeToProductMaterialID <> .ProductMaterialID Then
                    bReturn = True
                End If
                If ._ChangeToProductColourID > 0 And
                    ._ChangeToProductColourID <> .ProductColourID Then
                    bReturn = True
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Finds the processes of the job, or with bIncludeSubJobs of the job's whole child list, whose
    ''' product belongs to the row's colour object, material and colour. It returns one substitution
    ''' entry per process. When the row requests a change, each entry gets its target material and
    ''' colour and a substitute product lookup. On success the list is also stored on the row's
    ''' _lstJobProductSubstitutions; on a query error an empty list is returned and the row's list
    ''' is left as it was.
    ''' </summary>
    Public Shared Function GetJobProductSubstitutionList(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour, ByVal typConnection As clsConnectionVars, ByVal bIncludeSubJobs As Boolean) As List(Of clsJobProductSubstitution)
        Dim lstSubstitutions As New List(Of clsJobProductSubstitution)

        Try
            Dim sSQL As String = ""
            Dim dtsJobs As DataSet
            Dim typJobProductSubstitution As New clsJobProductSubstitution
            Dim typProduct As New cls_Product
            Dim sListOfAllChildJobs As String = ""
            Dim bChangeToProductColourObjectIDRequested As Boolean = False
            bChangeToProductColourObjectIDRequested = JobProductColour_ChangeRequested(typMFG_JobProductColour, typConnection)

            If bIncludeSubJobs = True Then
                ' The result is placed inside an IN (...) clause below, so it has to be a
                ' comma-separated list of job IDs.
                sListOfAllChildJobs = clsMFGJob.GetListOfAllChildJobs(typConnection, typMFG_JobProductColour.JobID, True, True)
            End If

            sSQL = "Select "
            sSQL += " PRC.JobID as JobID "
            sSQL += ", JOB.JobNumber as JobNumber "
            sSQL += ", JOB.StatusID as JobStatusID "
            sSQL += ", PRC.ID as JobProcessID "
            sSQL += ", PRD.ID as ProductID "
            sSQL += ", PRD.Code as ProductCode "
            sSQL += ", PRD.LongDescription as ProductDescription "
            ' The row's colour object is selected as a literal because a product can hold it in
            ' any of three slots; the loop below takes it from the row object rather than from
            ' this column.
            sSQL += ", " & typMFG_JobProductColour.ProductColourObjectID & " as ProductColourObjectID "
            sSQL += ", PRD.ProductMaterialID "
            sSQL += ", PRD.ProductColourID "
            sSQL += ", 0 AS ChangeToProductID "
            sSQL += ", '' AS ChangeToProductCode "
            sSQL += ", '' AS ChangeToProductDescription "
            sSQL += ", 0 AS ChangeToProductColourObjectID "
            sSQL += ", '' AS ChangeToProductMaterialID "
            sSQL += ", 0 AS ChangeToProductColourID "
            sSQL += " from MFG_JobProcess PRC "
            sSQL += " JOIN MFG_Job JOB on JOB.ID = PRC.JobID "
            sSQL += " JOIN Product PRD ON PRD.ID = PRC.ProductID "

            If bIncludeSubJobs = False Then
                sSQL += " WHERE PRC.JobID = " & typMFG_JobProductColour.JobID
            Else
                sSQL += " WHERE Prc.JobID IN (" & sListOfAllChildJobs & ")"
            End If

            ' A product matches when the row's colour object sits in any of its three
            ' colour-object slots.
            sSQL += " AND ( PRD.ProductColourObjectID = " & typMFG_JobProductColour.ProductColourObjectID
            sSQL += " OR PRD.ProductColourObjectID2 = " & typMFG_JobProductColour.ProductColourObjectID
            sSQL += " OR PRD.ProductColourObjectID3 = " & typMFG_JobProductColour.ProductColourObjectID & " )"

            ' A product whose second and third slots are both 0 matches on the slot test alone;
            ' otherwise the process must already record this object as its substitute. Example:
            ' product slots (4, 7, 0) on a process with SubstituteProductColourObjectID 7 match
            ' row object 7 but not row object 4.
            sSQL += " AND (SubstituteProductColourObjectID = " & typMFG_JobProductColour.ProductColourObjectID
            sSQL += " OR (PRD.ProductColourObjectID2 = 0 AND PRD.ProductColourObjectID3 = 0 ))"

            ' An IsAllMaterials of 0 limits matches to the row's material; any other value accepts
            ' every material.
            If typMFG_JobProductColour.IsAllMaterials = 0 Then
                sSQL += " AND PRD.ProductMaterialID = " & typMFG_JobProductColour.ProductMaterialID
            End If
            ' A row colour of zero or below accepts any product whose colour is above zero.
            If typMFG_JobProductColour.ProductColourID > 0 Then
                sSQL += " and PRD.ProductColourID = " & typMFG_JobProductColour.ProductColourID
            Else
                sSQL += " and PRD.ProductColourID > 0 "
            End If

            dtsJobs = typConnection.dbcConnector.GetDataSet(sSQL)

            ' No rows is not an error: the loop then runs zero times and an empty list is stored
            ' and returned.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsJobs) = TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException(), vbCritical)
                Return lstSubstitutions
            End If

            For Each dtrRow As DataRow In dtsJobs.Tables(0).Rows
                typJobProductSubstitution = New clsJobProductSubstitution

                With typJobProductSubstitution
                    .JobID = dtrRow("JobID")
                    .JobNumber = dtrRow("JobNumber")
                    .JobStatusID = dtrRow("JobStatusID")
                    .JobProcessID = dtrRow("JobProcessID")
                    .ProductID = dtrRow("ProductID")
                    .ProductCode = dtrRow("ProductCode")
                    .ProductDescription = dtrRow("ProductDescription")
                    .ProductColourObjectID = typMFG_JobProductColour.ProductColourObjectID
                    .ProductMaterialID = dtrRow("ProductMaterialID")
                    .ProductColourID = dtrRow("ProductColourID")

                    ' No lookup runs unless a change is requested, and then the ChangeTo fields
                    ' keep the new entry's defaults.
                    If bChangeToProductColourObjectIDRequested = True Then
                        ' The colour object stays the same; only material and colour can change,
                        ' and a requested value of zero or below keeps the product's own value.
                        ' Example: a product with material 3 and colour 10, given a request of
                        ' material 0 and colour 12, gets target material 3 and colour 12.
                        .ChangeToProductColourObjectID = .ProductColourObjectID
                        If typMFG_JobProductColour._ChangeToProductMaterialID > 0 Then
                            .ChangeToProductMaterialID = typMFG_JobProductColour._ChangeToProductMaterialID
                        Else
                            .ChangeToProductMaterialID = .ProductMaterialID
                        End If

                        If typMFG_JobProductColour._ChangeToProductColourID > 0 Then
                            .ChangeToProductColourID = typMFG_JobProductColour._ChangeToProductColourID
                        Else
                            .ChangeToProductColourID = .ProductColourID
                        End If

                        ' The entry is filled by reference, either with the substitute product or
                        ' with bSubstituteNotFound set; the Boolean result is not used.
                        GetJobProductSubstitution(typJobProductSubstitution, typConnection)
                    End If
                End With

                lstSubstitutions.Add(typJobProductSubstitution)
            Next

            ' Stored on the row so that JobProductColour_ProcessSubstitutions can read the list
            ' without using this return value.
            typMFG_JobProductColour._lstJobProductSubstitutions = lstSubstitutions
            Return lstSubstitutions

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return lstSubstitutions

    End Function

    ''' <summary>
    ''' Finds the active product with the entry's target colour object, material and colour, and
    ''' writes it into the entry's ChangeTo product fields by reference. A True result means a
    ''' substitute was found. False with bSubstituteNotFound still False means no change is needed,
    ''' while False with it True means no product matched.
    ''' </summary>
    Public Shared Function GetJobProductSubstitution(ByRef typJobProductSubstitution As clsJobProductSubstitution, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim typSubstituteProduct As New cls_Product


            With typJobProductSubstitution
                .bSubstituteNotFound = False
                .bInsufficientStock = False
                ' A zero target falls back to the current value, so a caller can set only the part
                ' it wants to change.
                If .ChangeToProductColourObjectID = 0 Then
                    .ChangeToProductColourObjectID = .ProductColourObjectID
                End If

                If .ChangeToProductMaterialID = 0 Then
                    .ChangeToProductMaterialID = .ProductMaterialID
                End If

                If .ChangeToProductColourID = 0 Then
                    .ChangeToProductColourID = .ProductColourID
                End If

                ' When the target equals the current product in all three parts there is nothing
                ' to substitute. The ChangeTo fields and ChangeToProductID are reset to 0, and
                ' JobProductColour_ProcessSubstitutions skips entries with ChangeToProductID 0.
                If .ChangeToProductColourObjectID = .ProductColourObjectID And
                    .ChangeToProductMaterialID = .ProductMaterialID And
                    .ChangeToProductColourID = .ProductColourID Then

                    .ChangeToProductColourObjectID = 0

                    .ChangeToProductMaterialID = 0
                    .ChangeToProductColourID = 0
                    .ChangeToProductID = 0
                    .bSubstituteNotFound = False
                    .bInsufficientStock = False

                    Return False
                End If


                ' This WHERE text is passed to clsProduct.GetProduct. It matches the target colour
                ' object in any of the three slots and the material and colour exactly, and it
                ' leaves out inactive products.
                sSQL = " WHERE (ProductColourObjectID = " & .ChangeToProductColourObjectID
                sSQL += " OR ProductColourObjectID2 = " & .ChangeToProductColourObjectID
                sSQL += " OR ProductColourObjectID3 = " & .ChangeToProductColourObjectID & ")"
                sSQL += " AND ProductMaterialID = " & .ChangeToProductMaterialID
                sSQL += " AND ProductColourID = " & .ChangeToProductColourID
                sSQL += " AND Active = 1 " & vbCrLf
                typSubstituteProduct = clsProduct.GetProduct(typConnection, sSQL, False, False)

                ' A product ID above zero counts as found; otherwise the entry is flagged, which
                ' makes JobProductColour_ProcessSubstitutions refuse the whole change.
                If typSubstituteProduct.ID > 0 Then
                    bReturn = True
                    .ChangeToProductID = typSubstituteProduct.ID
                    .ChangeToProductCode = typSubstituteProduct.Code
                    .ChangeToProductDescription = typSubstituteProduct.LongDescription
                    .bSubstituteNotFound = False
                Else
                    .bSubstituteNotFound = True
                    Return False
                End If

                .bInsufficientStock = False

            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Writes every column of the row by ID inside its own transaction. It commits only when the
    ''' statement succeeds; otherwise it rolls back and reports the connector's error. LastUpdated
    ''' and LastUserID come from the server clock and the current user, not from the object.
    ''' </summary>
    Public Shared Function UpdateMFG_JobProductColour(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour,
                                                      ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_MFG_JobProductColour(typMFG_JobProductColour, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn = True Then
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException(), vbCritical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bReturn
    End Function


    ''' <summary>
    ''' Looks for a row with the same job, colour object, material and colour, active or not, since
    ''' the lookup has no Active filter. The lookup goes through Populate_MFG_JobProductColour, so a
    ''' found row also has its substitution list queried.
    ''' </summary>
    Public Shared Function ifExistsMFG_JobProductColour(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour,
                              ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturn As Boolean = False

        Try
            With typMFG_JobProductColour
                Dim typNEW As cls_MFG_JobProductColour = GetMFG_JobProductColour(" WHERE ProductColourObjectID = " & .ProductColourObjectID & " AND ProductMaterialID = " & .ProductMaterialID & " AND ProductColourID = " & .ProductColourID & " AND JobID = " & .JobID, typConnection)

                If typNEW.ID > 0 Then
                    Return True

                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                             ex, vbCritical)
        End Try


        Return bReturn
    End Function

    ''' <summary>
    ''' Sets Active to 1 on rows with the same four-part key that ifExistsMFG_JobProductColour
    ''' checks, without a transaction, and returns the ExecSQL result.
    ''' </summary>
    Public Shared Function MFG_JobProductColour_MakeActive(ByVal typConnection As clsConnectionVars,
                                        ByVal typMFG_JobProductColour As cls_MFG_JobProductColour) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            With typMFG_JobProductColour
                sSQL = " UPDATE MFG_JobProductColour SET Active = 1 "
                sSQL += " WHERE ProductColourObjectID = " & .ProductColourObjectID
                sSQL += " AND ProductMaterialID = " & .ProductMaterialID
                sSQL += " AND ProductColourID = " & .ProductColourID
                sSQL += " AND JobID = " & .JobID

                bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, vbCritical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts the row unless its four-part key already exists; in that case it returns False
    ''' without reporting an error, and Generate_JobProductColour_FromJobProducts uses that False to
    ''' reactivate the existing row instead.
    ''' </summary>
    Public Shared Function InsertMFG_JobProductColour(ByVal typConnection As clsConnectionVars,
                            ByVal typMFG_JobProductColour As cls_MFG_JobProductColour) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""

            If ifExistsMFG_JobProductColour(typMFG_JobProductColour, typConnection) = True Then
                Return False
            End If

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_MFG_JobProductColour(typConnection, typMFG_JobProductColour)
            bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturn = True Then
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If bReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                     typConnection.dbcConnector.GetErrorException(), vbCritical)
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, vbCritical)
        End Try

        Return bReturn
    End Function


    ''' <summary>
    ''' Builds the INSERT text from the object's values. Active is always written as 1 whatever the
    ''' object holds, and LastUpdated and LastUserID come from the server clock and the handler's
    ''' UserID.
    ''' </summary>
    Public Shared Function GetSQL_Insert_MFG_JobProductColour(ByVal typConnection As clsConnectionVars,
                                                              ByVal typMFG_JobProductColour As cls_MFG_JobProductColour) As String
        Dim SQL As String = ""

        Try

            With typMFG_JobProductColour
                SQL = " INSERT INTO [MFG_JobProductColour] "
                SQL += " ( "
                SQL += "  [JobID] "
                SQL += ", [ProductColourObjectID] "
                SQL += ", [ProductMaterialID] "
                SQL += ", [IsAllMaterials] "
                SQL += ", [ProductColourID] "
                SQL += ", [AutoSubstituteOnChangeOfColour] "

                SQL += ", [LastUpdated] "
                SQL += ", [LastUserID] "
                SQL += ", [Active] "
                SQL += " ) "
                SQL += " VALUES "
                SQL += " ( "

                SQL += "  " & .JobID
                SQL += ", " & .ProductColourObjectID
                SQL += ", " & .ProductMaterialID
                SQL += ", " & .IsAllMaterials
                SQL += ", " & .ProductColourID
                SQL += ", " & .AutoSubstituteOnChangeOfColour

                SQL += ", getdate() "
                SQL += ", " & typConnection.chlHandler.UserID
                SQL += ", 1 "
                SQL += " ) "

            End With

        Catch ex As Exception
            ' On failure the text becomes a call to the LogCriticalError procedure with this
            ' method's name, so a caller that executes the returned SQL runs that call instead.
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return SQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE of every column, with Active taken from the object, for the row whose ID
    ''' matches the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Update_MFG_JobProductColour(
                            ByVal typMFG_JobProductColour As cls_MFG_JobProductColour,
                            ByVal typConnection As clsConnectionVars) As String
        Dim SQL As String = ""

        Try
            With typMFG_JobProductColour
                SQL = " UPDATE [MFG_JobProductColour] "
                SQL += " SET "

                SQL += "  [JobID] = " & .JobID
                SQL += ", [ProductColourObjectID] = " & .ProductColourObjectID
                SQL += ", [ProductMaterialID] = " & .ProductMaterialID
                SQL += ", [IsAllMaterials] = " & .IsAllMaterials
                SQL += ", [ProductColourID] = " & .ProductColourID
                SQL += ", [AutoSubstituteOnChangeOfColour] = " & .AutoSubstituteOnChangeOfColour

                SQL += ", [LastUpdated] = getdate() "
                SQL += ", [LastUserID] = " & typConnection.chlHandler.UserID
                SQL += ", [Active] = " & .Active

                SQL += " WHERE "
                SQL += " [ID] "
                SQL += " = "
                SQL &= .ID

            End With

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return SQL

    End Function


    ''' <summary>
    ''' Builds a DELETE for the row with the object's ID; the error path returns the same
    ''' LogCriticalError call as the other builders.
    ''' </summary>
    Public Shared Function GetSQL_Delete_MFG_JobProductColour(ByVal typMFG_JobProductColour As cls_MFG_JobProductColour, ByVal typConnection As clsConnectionVars) As String
        Dim SQL As String = ""

        Try
            SQL = " DELETE [MFG_JobProductColour] "
            SQL += " WHERE "
            SQL += " [ID] = " & typMFG_JobProductColour.ID

        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return SQL
    End Function


    ''' <summary>
    ''' sWhere is appended after the FROM clause, which ends with a space, so the text passed in has
    ''' to carry its own WHERE keyword, as every caller here does.
    ''' </summary>
    Public Shared Function GetSQL_MFG_JobProductColour(ByVal typConnection As clsConnectionVars, Optional ByVal sWhere As String = "", Optional ByVal bMatchProductColours As Boolean = True) As String
        Dim SQL As String = ""

        Try
            SQL = " SELECT "

            SQL += "  JBC.[ID] "
            SQL += ", JBC.[JobID] "
            SQL += ", JBC.[ProductColourObjectID] "
            SQL += ", JBC.[ProductMaterialID] "
            SQL += ", JBC.[IsAllMaterials] "
            SQL += ", JBC.[ProductColourID] "
            SQL += ", JBC.[AutoSubstituteOnChangeOfColour] "

            SQL += ", JBC.[LastUpdated] "
            SQL += ", JBC.[LastUserID] "
            SQL += ", JBC.[Active] " & vbCrLf
            SQL += " FROM [MFG_JobProductColour] as JBC "

            SQL += sWhere


        Catch ex As Exception
            SQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return SQL
    End Function

    ''' <summary>
    ''' Loads one row by ID; an unknown ID gives the same default object that
    ''' Populate_MFG_JobProductColour returns for an empty result.
    ''' </summary>
    Public Shared Function GetMFG_JobProductColour(ByVal lMFG_JobProductColourID As Long, ByVal typConnection As clsConnectionVars) As cls_MFG_JobProductColour
        Dim typMFG_JobProductColour As New cls_MFG_JobProductColour
        Try
            typMFG_JobProductColour = GetMFG_JobProductColour(" WHERE [ID] = " & lMFG_JobProductColourID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                 ex, vbCritical)
        End Try
        Return typMFG_JobProductColour
    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and populates from the first row only; any further
    ''' matching rows are ignored.
    ''' </summary>
    Public Shared Function GetMFG_JobProductColour(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_MFG_JobProductColour
        Dim objMFG_JobProductColour As New cls_MFG_JobProductColour

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_MFG_JobProductColour(typConnection, sSearchClause, True)
            objMFG_JobProductColour = Populate_MFG_JobProductColour(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                   ex, vbCritical)
        End Try

        Return objMFG_JobProductColour
    End Function

    ''' <summary>
    ''' Turns each of the job's colour rows, active or inactive, into a substitution entry. The
    ''' ChangeTo colour object and material equal the current ones and the ChangeTo colour is the
    ''' row's colour, so each entry describes an existing colour with no change applied. The entry's
    ''' own ProductColourID is not filled here.
    ''' </summary>
    Public Shared Function GetMFG_JobSummaryColour_list(ByVal lJobID As Long,
                ByVal bPopulateAsChanges As Boolean,
                ByVal typConnection As clsConnectionVars) As List(Of clsJobProductSubstitution)
        Dim lstColours As New List(Of clsJobProductSubstitution)

        Try
            Dim sSQL As String = ""
            Dim dtsRows As New DataSet
            Dim typJobProductSubstitution As New clsJobProductSubstitution
            Dim sWhere As String = "WHERE JobID = " & lJobID

            sSQL = GetSQL_MFG_JobProductColour(typConnection, sWhere, True)
            dtsRows = typConnection.dbcConnector.GetDataSet(sSQL)
            ' If the query returns no table, reading Tables(0) throws, and the Catch reports it
            ' and returns the entries built so far.
            For Each drwRow As DataRow In dtsRows.Tables(0).Rows
                typJobProductSubstitution = New clsJobProductSubstitution
                typJobProductSubstitution.ProductColourObjectID = drwRow("ProductColourObjectID")
                typJobProductSubstitution.ChangeToProductColourObjectID = drwRow("ProductColourObjectID")
                typJobProductSubstitution.ProductMaterialID = drwRow("ProductMaterialID")
                typJobProductSubstitution.ChangeToProductMaterialID = drwRow("ProductMaterialID")
                typJobProductSubstitution.ChangeToProductColourID = drwRow("ProductColourID")
                lstColours.Add(typJobProductSubstitution)
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name,
                                                ex, vbCritical)
        End Try

        Return lstColours
    End Function

    ''' <summary>
    ''' Rebuilds typMFGJob's colour rows from the substitute colour objects recorded on the
    ''' processes of that job, or of the chosen top job and all its children when bIncludeSubJobs is
    ''' set. Rows whose combination still appears keep their ID, and rows whose combination is gone
    ''' are removed. It returns the grouped query result, which includes the parameter codes for
    ''' display.
    ''' </summary>
    Public Shared Function Generate_JobProductColour_FromJobProducts(ByVal typConnection As clsConnectionVars,
                                                                     ByRef typMFGJob As cls_MFG_Job,
                                                                     ByVal bIncludeSubJobs As Boolean,
                                                                     ByVal bFromTopMostJob As Boolean) As DataSet

        Try
            Dim iStepIndex As Integer
            Dim sSQL As String = ""
            Dim dtsProduct As New DataSet
            Dim typMFG_JobProductColour As New cls_MFG_JobProductColour
            Dim lstColours As New List(Of cls_MFG_JobProductColour)
            Dim sListOfAllChildJobs As String = ""
            Dim lTopMostJobID As Long = typMFGJob.ID
            ' With bFromTopMostJob and a known top job, processes are gathered from the top of the
            ' tree, but the rows written and deleted still belong to typMFGJob.ID. Example: job 42
            ' with TopMostJobID 40 collects processes under job 40 and stores the rows for job 42.
            If bFromTopMostJob = True And typMFGJob.TopMostJobID > 0 Then
                lTopMostJobID = typMFGJob.TopMostJobID
            End If
            ' When the chosen job ID is zero or below, the empty dataset is returned before any
            ' row is changed.
            If lTopMostJobID <= 0 Then
                Return dtsProduct
            End If
            If bIncludeSubJobs = True Then
                sListOfAllChildJobs = clsMFGJob.GetListOfAllChildJobs(typConnection, lTopMostJobID, True, True)

            End If


            ' This is the mark step: every existing row of the job is made inactive, and only the
            ' combinations found below are turned back on before the final delete.
            sSQL = " UPDATE MFG_JobProductColour SET Active = 0 "
            sSQL += " WHERE JobID = " & typMFGJob.ID
            typConnection.dbcConnector.ExecSQL(sSQL)

            iStepIndex = 1


            ' Grouping by material, colour and substitute colour object gives one row per distinct
            ' combination, however many processes share it, and the MAX columns pick one parameter
            ' code for each. Only processes with a substitute colour object above zero and
            ' IsAddedProduct 0 count.
            sSQL = " SELECT PRC.SubstituteProductColourObjectID as ProductColourObjectID"
            sSQL += ", PRD.ProductMaterialID "
            sSQL += ", PRD.ProductColourID "
            sSQL += ", MAX(PRC.SubstituteProductColourObjectID) as SubstituteProductColourObjectID "
            sSQL += ", MAX(OBJ.CODE) as OBJCode "
            sSQL += ", MAX(MAT.CODE) as MATCode "
            sSQL += ", MAX(CLR.CODE) as COLCode "
            sSQL += " from MFG_JobProcess PRC "

            sSQL += " JOIN MFG_Job JOB ON JOB.ID = PRC.JobID "

            sSQL += " JOIN Product PRD ON PRD.ID = PRC.ProductID "
            sSQL += " LEFT JOIN Param CLR on CLR.ID = PRD.ProductColourID "
            sSQL += " LEFT JOIN Param MAT on MAT.ID = PRD.ProductMaterialID "
            sSQL += " LEFT JOIN Param OBJ on OBJ.ID = PRC.SubstituteProductColourObjectID "

            If bIncludeSubJobs = False Then
                sSQL += " WHERE PRC.JobID = " & typMFGJob.ID
            Else
                sSQL += " WHERE Prc.JobID IN (" & sListOfAllChildJobs & ")"
            End If
            sSQL += " AND PRC.SubstituteProductColourObjectID > 0 "
            sSQL += " AND IsAddedProduct = 0 "
            sSQL += " GROUP BY ProductMaterialID, ProductColourID"
            sSQL += " , SubstituteProductColourObjectID "

            dtsProduct = typConnection.dbcConnector.GetDataSet(sSQL)

            For Each drwRow As DataRow In dtsProduct.Tables(0).Rows

                typMFG_JobProductColour = New cls_MFG_JobProductColour
                With typMFG_JobProductColour
                    .JobID = typMFGJob.ID
                    .ProductColourObjectID = drwRow("ProductColourObjectID")
                    ' ProductColourObjectID and SubstituteProductColourObjectID both come from the
                    ' grouped PRC.SubstituteProductColourObjectID, so they carry the same value.
                    If Val(drwRow("SubstituteProductColourObjectID")) > 0 Then
                        .ProductColourObjectID = drwRow("SubstituteProductColourObjectID")
                    End If
                    .ProductMaterialID = drwRow("ProductMaterialID")
                    .ProductColourID = drwRow("ProductColourID")
                    .Active = 1
                    ' Insert returns False when the key already exists, often as one of the rows
                    ' just marked inactive, and also when the insert fails; either way the row is
                    ' then reactivated by key.
                    If .JobID > 0 Then
                        If InsertMFG_JobProductColour(typConnection, typMFG_JobProductColour) = False Then
                            MFG_JobProductColour_MakeActive(typConnection, typMFG_JobProductColour)
                        End If
                    End If

                End With
                lstColours.Add(typMFG_JobProductColour)
            Next


            iStepIndex = iStepIndex + 1
            ' This is the sweep: rows still inactive had no matching combination in the query and
            ' are deleted.
            sSQL = " DELETE FROM MFG_JobProductColour "
            sSQL += " WHERE ACTIVE = 0 AND JobID = " & typMFGJob.ID
            typConnection.dbcConnector.ExecSQL(sSQL)
            Return dtsProduct


        Catch ex As Exception
            ' After an exception the function reaches End Function without a Return, so the caller
            ' gets Nothing, and any rows marked inactive above stay inactive.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function


End Class
