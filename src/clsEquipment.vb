' Reads, validates and writes equipment records in the FML_Equipment table. Each SQL statement is
' built as a string and run through the connector carried by clsConnectionVars; the lookup uses
' the handler's database object instead. Reads flow from GetFML_Equipment to GetSQL_FML_Equipment,
' then GetDataSet, then Populate_FML_Equipment, which maps one row onto a cls_FML_Equipment. Saves
' flow from InsertEquipment or UpdateEquipment to the matching GetSQL builder, then ExecSQL
' (optionally with the image bytes bound to a "?" parameter), then
' clsEquipProperty.SaveEquipProperty. Failures are reported through Err_Handler and signalled to
' callers by False, an empty string or an unfilled object rather than by a thrown exception.
Imports DBConnector
Imports AdvancedTextBox
Imports ICS.MultiLanguage
Imports ICSGrid
Imports ICS.ClientSpecificInterface

Public Class clsEquipment
    Implements iGetDetails

    ''' <summary>
    ''' Looks up one equipment row for a lookup box; the search mode picks the WHERE clause. On a
    ''' unique hit, the three ByRef arguments are overwritten with the stored ID, code and
    ''' description. Returns False for no match, for more than one match, or on any error, and in
    ''' those cases the ByRef values are left as they were. sSearch1 and sSearch2 are not read here.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Dim dts As DataSet
        Dim sSQL As String = ""

        Try
            ' TOP 2 rather than TOP 1 lets an ambiguous code be detected, because two returned
            ' rows mean the match is not unique.
            sSQL = sSQL & " SELECT TOP 2"

            sSQL = sSQL & "  [FML_Equipment].[ID] "
            sSQL = sSQL & ", [FML_Equipment].[Code] "
            sSQL = sSQL & ", [FML_Equipment].[Description] "

            sSQL = sSQL & " FROM [FML_Equipment] "

            ' An ID search ignores the Active flag, so an inactive record can still be resolved by
            ' its key. A code search below only matches rows with Active = 1.
            If eSearch = eSearchField.ID Then
                sSQL = sSQL & " WHERE [FML_Equipment].[ID] = " & lID
            Else
                sSQL = sSQL & " WHERE "

                ' Only the Code mode adds a condition here; Str2SQL turns the text into a SQL
                ' string literal.
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL = sSQL & " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                End Select

                sSQL = sSQL & " AND Active = " & 1
            End If

            dts = chlHandler.DatabaseObject.GetDataSet(sSQL)

            ' DatasetIsEmpty gives a three-way result: Error for a failed query, True for no rows,
            ' False for at least one row.
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' With TOP 2, a count of 2 means the code is shared by several rows, so no
                    ' single record is chosen.
                    If dts.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If
                    sCode = dts.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dts.Tables(0).Rows(0).Item("Description").ToString
                    ' ID is written back as well, so a code search also gives the caller the
                    ' record's key.
                    lID = CLng(dts.Tables(0).Rows(0).Item("ID"))
                    Return True
            End Select

        Catch excError As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Maps one row of a dataset shaped by GetSQL_FML_Equipment onto a new cls_FML_Equipment; lRow
    ''' picks the row and defaults to the first. An empty dataset or a query error yields the
    ''' untouched new object. An exception part-way through returns whatever fields had already been
    ''' set.
    ''' </summary>
    Public Shared Function Populate_FML_Equipment(dtsDataset As DataSet,
                                                  typConnection As clsConnectionVars,
                                                  Optional lRow As Long = 0) As cls_FML_Equipment
        Dim dtrRow As DataRow
        Dim typData As New cls_FML_Equipment


        Try
            ' Only the False branch (rows present) fills the object; when there are no rows,
            ' nothing is done and the new object is returned as it is.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

                Case TrueFalseErrorType.False
                    ' lRow is narrowed with CInt, so it must be a valid zero-based index below the
                    ' row count.
                    dtrRow = dtsDataset.Tables(0).Rows(CInt(lRow))

                    With typData
                        ' Key
                        .ID = CLng(dtrRow.Item("ID"))

                        ' Data
                        .Code = dtrRow.Item("Code").ToString
                        .Description = dtrRow.Item("Description").ToString
                        .Model = dtrRow.Item("Model").ToString
                        .Serial = dtrRow.Item("Serial").ToString
                        .PartNumber = dtrRow.Item("PartNumber").ToString
                        .Manufacturer = dtrRow.Item("Manufacturer").ToString
                        ' These ID columns are converted without a DBNull check, so a null in any
                        ' of them raises an exception and ends the mapping early.
                        .WarehouseID = CLng(dtrRow.Item("WarehouseID"))
                        .WorkCentreID = CLng(dtrRow.Item("WorkCentreID"))
                        ' Nullable dates are assigned only when present, leaving the property at
                        ' its default otherwise.
                        If Not CBool(IsDBNull((dtrRow.Item("PurchaseDate")))) Then
                            .PurchaseDate = CDate(dtrRow.Item("PurchaseDate"))
                        End If
                        ' The stored bytes are turned back into an image through
                        ' clsImages.BytesToImage only when the column holds data.
                        If Not CBool(IsDBNull((dtrRow.Item("EquipImage")))) Then .EquipImage = clsImages.BytesToImage(CType(dtrRow.Item("EquipImage"), Byte()), typConnection)
                        .GeneralPropSetID = CLng(dtrRow.Item("GeneralPropSetID"))
                        .TestingQuSetID = CLng(dtrRow.Item("TestingQuSetID"))

                        ' Standard Footer
                        If Not CBool(IsDBNull((dtrRow.Item("DateCreated")))) Then
                            .DateCreated = CDate(dtrRow.Item("DateCreated"))
                        End If
                        .CreatedByID = CLng(dtrRow.Item("CreatedByID"))
                        If Not CBool(IsDBNull((dtrRow.Item("LastUpdated")))) Then
                            .LastUpdated = CDate(dtrRow.Item("LastUpdated"))
                        End If
                        .UpdatedByID = CLng(dtrRow.Item("UpdatedByID"))
                        ' Active is cast straight to YesNoType, the same enum the SQL builders
                        ' write back as an integer.
                        .Active = CType(dtrRow.Item("Active"), YesNoType)
                    End With
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return typData
    End Function

    ''' <summary>
    ''' Runs an update built by GetSQL_Update_FML_Equipment. sImageName is spliced into the
    ''' statement as the EquipImage value, so it must already be a SQL expression. Unlike
    ''' UpdateEquipment, no parameters are passed and equipment properties are not saved.
    ''' </summary>
    Public Shared Function UpdateFML_Equipment(typFML_Equipment As cls_FML_Equipment,
                                               sImageName As String,
                                               typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try
            ' When validation in the builder fails, it returns an empty string, which is still
            ' sent to ExecSQL; whatever ExecSQL returns for it becomes the result.
            sSQL = GetSQL_Update_FML_Equipment(typFML_Equipment, sImageName, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            ' A False from ExecSQL is reported with the connector's last exception before being
            ' returned.
            If Not bReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Insert counterpart of UpdateFML_Equipment with the same contract: sImageName goes in
    ''' verbatim as the EquipImage value, no parameters are bound, and neither the new identity nor
    ''' the properties are handled.
    ''' </summary>
    Public Shared Function InsertFML_Equipment(typFML_Equipment As cls_FML_Equipment,
                                               sImageName As String,
                                               typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Dim sSQL As String = ""

        Try
            sSQL = GetSQL_Insert_FML_Equipment(typFML_Equipment, sImageName, typConnection)
            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

            If Not bReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts a new equipment row, stores the generated key on the object and then saves its
    ''' properties. Once the insert succeeds, the result is whatever SaveEquipProperty returns.
    ''' </summary>
    Public Shared Function InsertEquipment(typEquipment As cls_FML_Equipment, typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim hshParameters As New Hashtable
            ' "?" is both the text placed in the VALUES list for EquipImage and the key in the
            ' parameter table, so the connector can bind the image bytes to it.
            Dim sCharSeq As String = "?"
            With typEquipment
                ' When the image is unchanged, the column is written as a literal NULL and the
                ' plain ExecSQL overload is used, since there is nothing to bind.
                If ._ImageHasChanged Then
                    hshParameters(sCharSeq) = clsImages.ImageToBytes(.EquipImage, eImageDocType.Equipment, typConnection)
                    sSQL = GetSQL_Insert_FML_Equipment(typEquipment, sCharSeq, typConnection)
                Else
                    sSQL = GetSQL_Insert_FML_Equipment(typEquipment, "NULL", typConnection)
                End If
            End With

            ' The same flag decides which overload runs, so the SQL and the parameter table agree
            ' on whether the placeholder is present.
            If typEquipment._ImageHasChanged Then
                bReturn = typConnection.dbcConnector.ExecSQL(sSQL, hshParameters)
            Else
                bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            ' Identity is read straight after the insert, so the object carries its new key before
            ' SaveEquipProperty receives it.
            If bReturn Then typEquipment.ID = typConnection.dbcConnector.Identity

            If bReturn Then
                bReturn = clsEquipProperty.SaveEquipProperty(typEquipment, typConnection, False)
            End If

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Updates the existing row matched by the object's ID, then saves its properties. Once the
    ''' update succeeds, the result is whatever SaveEquipProperty returns.
    ''' </summary>
    Public Shared Function UpdateEquipment(typEquipment As cls_FML_Equipment,
                                           typConnection As clsConnectionVars) As Boolean
        Dim bReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim hshParameters As New Hashtable
            Dim sCharSeq As String = "?"

            ' The SQL is built with "?" up front. GetSQL_Update_FML_Equipment adds the EquipImage
            ' assignment only when _ImageHasChanged is set, so the placeholder appears exactly
            ' when the parameter table below is filled.
            sSQL = GetSQL_Update_FML_Equipment(typEquipment, sCharSeq, typConnection)
            If typEquipment._ImageHasChanged Then
                hshParameters(sCharSeq) = clsImages.ImageToBytes(typEquipment.EquipImage, eImageDocType.Equipment, typConnection)
                bReturn = typConnection.dbcConnector.ExecSQL(sSQL, hshParameters)
            Else
                ' With no image change, the stored image keeps its value because the column is
                ' absent from the SET list.
                bReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            End If

            If bReturn Then
                bReturn = clsEquipProperty.SaveEquipProperty(typEquipment, typConnection, False)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Builds the INSERT text for one record. Code, Description and Model are required and checked
    ''' in that order; the first empty one is reported and an empty string is returned. Numbers are
    ''' concatenated as they are, strings go through Str2SQL and dates through Date2SQL.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_Equipment(typFML_Equipment As cls_FML_Equipment,
                                                       sImageName As String,
                                                       typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            With typFML_Equipment
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", vbCritical)
                    Return sReturn
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", vbCritical)
                    Return sReturn
                End If
                If .Model = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Model] cannot be empty.", vbCritical)
                    Return sReturn
                End If

                sReturn = " INSERT INTO [FML_Equipment] "
                sReturn = sReturn & " ( "

                sReturn = sReturn & "  [Code] "
                sReturn = sReturn & ", [Description] "
                sReturn = sReturn & ", [Model] "
                sReturn = sReturn & ", [Serial] "
                sReturn = sReturn & ", [PartNumber] "
                sReturn = sReturn & ", [Manufacturer] "
                sReturn = sReturn & ", [WarehouseID] "
                sReturn = sReturn & ", [WorkCentreID] "
                sReturn = sReturn & ", [PurchaseDate] "
                sReturn = sReturn & ", [EquipImage] "
                sReturn = sReturn & ", [GeneralPropSetID] "
                sReturn = sReturn & ", [TestingQuSetID] "

                sReturn = sReturn & ", [DateCreated] "
                sReturn = sReturn & ", [CreatedByID] "
                sReturn = sReturn & ", [LastUpdated] "
                sReturn = sReturn & ", [UpdatedByID] "
                sReturn = sReturn & ", [Active] "

                sReturn = sReturn & " ) "
                sReturn = sReturn & " VALUES "
                sReturn = sReturn & " ( "
                sReturn = sReturn & "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sReturn = sReturn & ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sReturn = sReturn & ", " & typConnection.dbcConnector.Str2SQL(.Model)
                sReturn = sReturn & ", " & typConnection.dbcConnector.Str2SQL(.Serial)
                sReturn = sReturn & ", " & typConnection.dbcConnector.Str2SQL(.PartNumber)
                sReturn = sReturn & ", " & typConnection.dbcConnector.Str2SQL(.Manufacturer)
                sReturn = sReturn & ", " & .WarehouseID
                sReturn = sReturn & ", " & .WorkCentreID
                sReturn = sReturn & ", " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                ' sImageName is placed as it is, so callers pass either the literal NULL or the
                ' name of a bound parameter.
                sReturn = sReturn & ", " & sImageName
                sReturn = sReturn & ", " & .GeneralPropSetID
                sReturn = sReturn & ", " & .TestingQuSetID

                sReturn = sReturn & ", " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sReturn = sReturn & ", " & .CreatedByID
                ' LastUpdated comes from the database server clock, while DateCreated is taken
                ' from the object.
                sReturn = sReturn & ", getdate() "
                sReturn = sReturn & ", " & .UpdatedByID
                ' Active is written as the integer value of the enum, matching the cast back in
                ' Populate_FML_Equipment.
                sReturn = sReturn & ", " & CInt(.Active)

                sReturn = sReturn & " ) "
            End With
        Catch excError As Exception
            ' On an exception, the caller receives a call to the LogCriticalError procedure
            ' carrying this method's name instead of a partial statement.
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Builds the UPDATE text with the same required-field checks as the insert builder. The key is
    ''' never written, and the image only sometimes; every other column is rewritten from the
    ''' object, including DateCreated and CreatedByID. The object must therefore hold the stored
    ''' values, for example by having been loaded through Populate_FML_Equipment.
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_Equipment(typFML_Equipment As cls_FML_Equipment,
                                                       sImageName As String,
                                                       typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            With typFML_Equipment
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.", vbCritical)
                    Return sReturn
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Description] cannot be empty.", vbCritical)
                    Return sReturn
                End If
                If .Model = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Model] cannot be empty.", vbCritical)
                    Return sReturn
                End If

                sReturn = " UPDATE [FML_Equipment] "
                sReturn = sReturn & " SET "

                sReturn = sReturn & "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sReturn = sReturn & ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sReturn = sReturn & ", [Model] = " & typConnection.dbcConnector.Str2SQL(.Model)
                sReturn = sReturn & ", [Serial] = " & typConnection.dbcConnector.Str2SQL(.Serial)
                sReturn = sReturn & ", [PartNumber] = " & typConnection.dbcConnector.Str2SQL(.PartNumber)
                sReturn = sReturn & ", [Manufacturer] = " & typConnection.dbcConnector.Str2SQL(.Manufacturer)
                sReturn = sReturn & ", [WarehouseID] = " & .WarehouseID
                sReturn = sReturn & ", [WorkCentreID] = " & .WorkCentreID
                sReturn = sReturn & ", [PurchaseDate] = " & typConnection.dbcConnector.Date2SQL(.PurchaseDate)
                ' EquipImage is touched only when the image changed, which lets UpdateEquipment
                ' omit the parameter otherwise.
                If ._ImageHasChanged Then
                    sReturn = sReturn & ", [EquipImage] = " & sImageName
                End If
                sReturn = sReturn & ", [GeneralPropSetID] = " & .GeneralPropSetID
                sReturn = sReturn & ", [TestingQuSetID] = " & .TestingQuSetID

                sReturn = sReturn & ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sReturn = sReturn & ", [CreatedByID] = " & .CreatedByID
                sReturn = sReturn & ", [LastUpdated] = getdate() "
                sReturn = sReturn & ", [UpdatedByID] = " & .UpdatedByID
                sReturn = sReturn & ", [Active] = " & CInt(.Active)

                ' The row is matched on the object's ID alone.
                sReturn = sReturn & " WHERE "
                sReturn = sReturn & " [ID] "
                sReturn = sReturn & " = "
                sReturn = sReturn & .ID
            End With
        Catch excError As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Builds a DELETE for the row whose ID matches the object; nothing is validated or executed
    ''' here.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_Equipment(typFML_Equipment As cls_FML_Equipment,
                                                       typConnection As clsConnectionVars) As String
        Dim sReturn As String = ""

        Try
            sReturn = " DELETE [FML_Equipment] "
            sReturn = sReturn & " WHERE "
            sReturn = sReturn & " [ID] = " & typFML_Equipment.ID
        Catch excError As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Builds the SELECT for every column Populate_FML_Equipment reads. sCondition is appended
    ''' directly after the FROM clause, so it must supply its own keyword; for example " WHERE [ID]
    ''' = 5" gives "... FROM [FML_Equipment]  WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_FML_Equipment(typConnection As clsConnectionVars,
                                                Optional sCondition As String = "") As String
        Dim sReturn As String = ""

        Try
            sReturn = " SELECT "

            sReturn = sReturn & "  [ID] "
            sReturn = sReturn & ", [Code] "
            sReturn = sReturn & ", [Description] "
            sReturn = sReturn & ", [Model] "
            sReturn = sReturn & ", [Serial] "
            sReturn = sReturn & ", [PartNumber] "
            sReturn = sReturn & ", [Manufacturer] "
            sReturn = sReturn & ", [WarehouseID] "
            sReturn = sReturn & ", [WorkCentreID] "
            sReturn = sReturn & ", [PurchaseDate] "
            sReturn = sReturn & ", [EquipImage] "
            sReturn = sReturn & ", [GeneralPropSetID] "
            sReturn = sReturn & ", [TestingQuSetID] "

            sReturn = sReturn & ", [DateCreated] "
            sReturn = sReturn & ", [CreatedByID] "
            sReturn = sReturn & ", [LastUpdated] "
            sReturn = sReturn & ", [UpdatedByID] "
            sReturn = sReturn & ", [Active] "

            sReturn = sReturn & " FROM [FML_Equipment] "
            sReturn = sReturn & sCondition
        Catch excError As Exception
            sReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return sReturn
    End Function

    ''' <summary>
    ''' Turns an ID into a WHERE clause for the clause-based overload; for example, 42 gives " WHERE
    ''' [ID] = 42".
    ''' </summary>
    Public Shared Function GetFML_Equipment(lFML_EquipmentID As Long, typConnection As clsConnectionVars) As cls_FML_Equipment
        Dim typReturn As New cls_FML_Equipment

        Try
            typReturn = GetFML_Equipment(" WHERE [ID] = " & lFML_EquipmentID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only the first returned row. With no match,
    ''' the freshly created object comes back unfilled.
    ''' </summary>
    Public Shared Function GetFML_Equipment(sSearchClause As String, typConnection As clsConnectionVars) As cls_FML_Equipment
        Dim typReturn As New cls_FML_Equipment

        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_FML_Equipment(typConnection, sSearchClause)
            typReturn = Populate_FML_Equipment(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try

        Return typReturn
    End Function

    ''' <summary>
    ''' Describes when the most recent answer was recorded for a piece of equipment, as a formatted
    ''' date plus a rough age. The work-centre and question-set filters apply only when their IDs
    ''' are above zero. The default text is returned when no answer exists or an error occurs.
    ''' </summary>
    Public Shared Function GetLastTestDescription(lWorkCentreID As Long, lQuestionSetID As Long, lEquipmentID As Long, typConnection As clsConnectionVars) As String
        Dim sReturn As String = "(no previous tests)"
        Try
            Dim sSQL As String = ""
            Dim sCondSQL As String = ""
            sCondSQL = " WHERE "
            sCondSQL = sCondSQL & " EquipmentID = " & lEquipmentID
            If lWorkCentreID > 0 Then
                sCondSQL = sCondSQL & " AND WorkCentreID = " & lWorkCentreID
            End If
            If lQuestionSetID > 0 Then
                sCondSQL = sCondSQL & " AND QuestionSetID = " & lQuestionSetID
            End If
            ' ReferenceType is fixed at 20 for every query.
            sCondSQL = sCondSQL & " AND ReferenceType = " & 20
            ' Newest first, so row 0 below is the latest answer.
            sCondSQL = sCondSQL & " ORDER BY AnswerDate DESC "
            sSQL = clsFMLQAAnswer.GetSQL_FML_QAAnswer(typConnection, sCondSQL)
            Dim dstData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstData)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.False
                    Dim dtAnswerDate As Date = CDate(dstData.Tables(0).Rows(0).Item("AnswerDate"))
                    ' The age is measured against the local clock; an answer date in the future
                    ' gives a negative span and falls into the first branch.
                    Dim tsDiff As TimeSpan = Now.Subtract(dtAnswerDate)
                    If tsDiff.TotalMinutes < 2 Then
                        sReturn = typConnection.mlpProcessor.FormatDate(dtAnswerDate, "DATE_AndTime") & " (< 2 mins ago)"
                    ElseIf tsDiff.TotalDays > 1 Then
                        If tsDiff.TotalDays < 2 Then
                            sReturn = typConnection.mlpProcessor.FormatDate(dtAnswerDate, "DATE_AndTime") & " (> 1 day ago)"
                        Else
                            sReturn = typConnection.mlpProcessor.FormatDate(dtAnswerDate, "DATE_AndTime") & " (> " & tsDiff.TotalDays.ToString("0") & " days ago)"
                        End If
                    Else
                        ' Spans from 2 minutes up to a day are shown as hours and minutes by
                        ' reading the span's ticks as a time of day; for example, 3 hours 5
                        ' minutes gives "(03:05 ago)".
                        sReturn = typConnection.mlpProcessor.FormatDate(dtAnswerDate, "DATE_AndTime") & " (" & (New Date(tsDiff.Ticks)).ToString("HH:mm") & " ago)"
                    End If
            End Select

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try
        Return sReturn
    End Function

    ''' <summary>
    ''' Checks whether any equipment row already uses the given code, whatever its Active state. A
    ''' positive lExceptID leaves that record out, so an edited record can be checked without
    ''' matching itself; zero or less checks every row.
    ''' </summary>
    Public Shared Function IsExistEquipment(sCode As String,
                                            typConnection As clsConnectionVars,
                                            Optional lExceptID As Long = 0) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsEquipment As DataSet
            Dim sCondition As String = ""
            sCondition = " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            If lExceptID > 0 Then
                sCondition = sCondition & " AND ID <> " & lExceptID
            End If
            sSQL = GetSQL_FML_Equipment(typConnection, sCondition)
            dtsEquipment = typConnection.dbcConnector.GetDataSet(sSQL)

            ' A query error returns False, the same as no match, so callers cannot tell the two
            ' apart from the result alone.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsEquipment)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, vbCritical)
        End Try
        Return False
    End Function

End Class
