''' <summary>
''' Moves answer records between the TMS_QAAnswer table and cls_TMS_QAAnswer objects, and decides
''' which identifying fields an answer may or must carry for its reference type. To read,
''' GetTMS_QAAnswer builds a WHERE clause and GetSQL_TMS_QAAnswer builds the SELECT around it. The
''' connector fetches a DataSet, and Populate_TMS_QAAnswer copies one row into a new object. To
''' write, InsertTMS_QAAnswer and UpdateTMS_QAAnswer build statement text with the GetSQL_* builders
''' and run it through the connection's connector. Every method catches its own exceptions and
''' reports them to the connection's error handler, so callers get back a default object, False or
''' fallback statement text instead of an exception.
''' </summary>
Public Class clsTMSQAAnswer

    ''' <summary>
    ''' Flags filled in by GetRequiredCriteria, with a Required and an Allowed pair for each
    ''' identifying field; any flag not set there keeps the Boolean default of False.
    ''' </summary>
    Public Class CriteriaRequired
        Public ManifestIDRequired As Boolean
        Public ManifestIDAllowed As Boolean
        Public DriverIDRequired As Boolean
        Public DriverIDAllowed As Boolean
        Public FleetIDRequired As Boolean
        Public FleetIDAllowed As Boolean
        Public VehicleTypeIDRequired As Boolean
        Public VehicleTypeIDAllowed As Boolean
        ''' <summary>
        ''' GetRequiredCriteria never sets this, so it is always False in the objects that method
        ''' returns.
        ''' </summary>
        Public DateRequiresTimeAlso As Boolean
        Public CanSpawnQuestions As Boolean
        Public AnswerIndexUsed As Boolean
    End Class

    ''' <summary>
    ''' Passes the answer's ReferenceType to the Long overload; if typTMSAnswer is Nothing, the
    ''' resulting exception is logged and Nothing is returned.
    ''' </summary>
    Public Shared Function GetRequiredCriteria(ByVal typTMSAnswer As cls_TMS_QAAnswer, ByVal typConnection As clsConnectionVars) As CriteriaRequired
        Dim RequiredCriteria As CriteriaRequired = Nothing
        Try
            RequiredCriteria = GetRequiredCriteria(typTMSAnswer.ReferenceType, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return RequiredCriteria
    End Function

    ''' <summary>
    ''' Always returns an object, even for an unknown reference type: Case Else throws, the
    ''' exception is logged, and the caller gets CanSpawnQuestions True with every ID flag False.
    ''' </summary>
    Public Shared Function GetRequiredCriteria(ByVal lReferenceType As Long, ByVal typConnection As clsConnectionVars) As CriteriaRequired
        Dim RequiredCriteria As New CriteriaRequired
        Try
            ' These defaults are set before the Select so they hold in every branch, including the
            ' one that throws.
            RequiredCriteria.CanSpawnQuestions = True
            RequiredCriteria.AnswerIndexUsed = False
            ' Any value that converts to none of the listed enum members falls to Case Else.
            Select Case CType(lReferenceType, eQA_ReferenceType)
                ' All four IDs are allowed, and none is required, because the Required flags keep
                ' their False default.
                Case eQA_ReferenceType.TMS_QAAnswer
                    RequiredCriteria.ManifestIDAllowed = True
                    RequiredCriteria.DriverIDAllowed = True
                    RequiredCriteria.VehicleTypeIDAllowed = True
                    RequiredCriteria.FleetIDAllowed = True
                Case eQA_ReferenceType.TripEventType,
                     eQA_ReferenceType.IncidentType,
                     eQA_ReferenceType.InjuryType,
                     eQA_ReferenceType.DamageType
                    ' These four event kinds end up with exactly the same flags as the
                    ' TMS_QAAnswer case; the settings repeat defaults and are kept per branch so
                    ' each kind can be changed on its own.
                    RequiredCriteria.CanSpawnQuestions = True
                    RequiredCriteria.ManifestIDAllowed = True
                    RequiredCriteria.DriverIDAllowed = True
                    RequiredCriteria.VehicleTypeIDAllowed = True
                    RequiredCriteria.FleetIDAllowed = True

                    ' Setting one of these to True would make that ID mandatory only for the four
                    ' kinds in this Case.
                    RequiredCriteria.ManifestIDRequired = False
                    RequiredCriteria.DriverIDRequired = False
                    RequiredCriteria.VehicleTypeIDRequired = False
                    RequiredCriteria.FleetIDRequired = False
                Case Else
                    Throw New Exception("eQA_ReferenceType not handled!")
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return RequiredCriteria
    End Function

    ''' <summary>
    ''' Copies row lRow (default 0) of the first table into a new object. For an empty DataSet, it
    ''' returns the untouched default object with ID 0. If the connector reports an error state,
    ''' that error is logged with critical style and the default object is returned.
    ''' </summary>
    Public Shared Function Populate_TMS_QAAnswer(ByVal dtsDataset As DataSet, _
                                    ByVal typConnection As clsConnectionVars, _
                                    Optional ByVal lRow As Long = 0) As cls_TMS_QAAnswer

        Dim typ_TMS_QAAnswer As New cls_TMS_QAAnswer
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Case DBConnector.TrueFalseErrorType.True
                'no rows, nothing to do
            Case DBConnector.TrueFalseErrorType.False
                ' If lRow is past the last row, the indexer throws before any field is set, so the
                ' caller gets the default object after the error is logged.
                Dim drow As DataRow = dtsDataset.Tables(0).Rows(CInt(lRow))
                ' Going through ToString and Val maps DBNull to 0, because "" yields 0. Val also
                ' reads only the leading number, so "12abc" gives 12, not an error.
                typ_TMS_QAAnswer.ID = CLng(Val(drow("ID").ToString))
                typ_TMS_QAAnswer.ManifestID = CLng(Val(drow("ManifestID").ToString))
                typ_TMS_QAAnswer.DriverID = CLng(Val(drow("DriverID").ToString))
                typ_TMS_QAAnswer.VehicleTypeID = CLng(Val(drow("VehicleTypeID").ToString))
                typ_TMS_QAAnswer.FleetID = CLng(Val(drow("FleetID").ToString))
                typ_TMS_QAAnswer.TripPlanID = CLng(Val(drow("TripPlanID").ToString))
                typ_TMS_QAAnswer.ReferenceType = CLng(Val(drow("ReferenceType").ToString))
                typ_TMS_QAAnswer.QuestionSetID = CLng(Val(drow("QuestionSetID").ToString))
                ' Val always reads "." as the decimal point regardless of culture, so "51.5"
                ' becomes 51.5D.
                typ_TMS_QAAnswer.Latitude = CDec(Val(drow("Latitude").ToString))
                typ_TMS_QAAnswer.Longitude = CDec(Val(drow("Longitude").ToString))
                typ_TMS_QAAnswer.UserID = CLng(Val(drow("UserID").ToString))
                ' When AnswerTime is null, the object keeps its default AnswerTime.
                If Not IsDBNull(drow("AnswerTime")) Then
                    typ_TMS_QAAnswer.AnswerTime = CDate(drow("AnswerTime"))
                End If
                ' The image is cleared first, so a null column always yields Nothing; otherwise
                ' the stored bytes are turned into an Image by clsImages.BytesToImage.
                typ_TMS_QAAnswer.SignatureImage = Nothing
                If Not IsDBNull(drow("SignatureImage")) Then
                    Dim dbImage As Image = clsImages.BytesToImage(CType(drow("SignatureImage"), Byte()), typConnection)
                    typ_TMS_QAAnswer.SignatureImage = dbImage
                End If
                drow = Nothing
            Case Else 'error in Dataset
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
        Return typ_TMS_QAAnswer
    End Function

    ''' <summary>
    ''' Builds the UPDATE with an empty image string, so the SignatureImage column is left as
    ''' stored. Returns the result of ExecSQL and logs the connector's error when that result is
    ''' False.
    ''' </summary>
    Public Shared Function UpdateTMS_QAAnswer(ByVal typTMS_QAAnswer As cls_TMS_QAAnswer, _
                               ByVal typConnection As clsConnectionVars) As Boolean

        ' Assigning to the function name sets the return value, so an exception anywhere below
        ' still returns False.
        UpdateTMS_QAAnswer = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_TMS_QAAnswer(typTMS_QAAnswer, typConnection, "")
            UpdateTMS_QAAnswer = typConnection.dbcConnector.ExecSQL(sSQL)
            If UpdateTMS_QAAnswer = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Inserts the answer; sImageAsString is passed through unchanged to become the SignatureImage
    ''' value.
    ''' </summary>
    Public Shared Function InsertTMS_QAAnswer(ByVal typTMS_QAAnswer As cls_TMS_QAAnswer, _
                                               ByVal typConnection As clsConnectionVars, _
                                               Optional ByVal sImageAsString As String = "") As Boolean

        InsertTMS_QAAnswer = False
        Try

            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_TMS_QAAnswer(typTMS_QAAnswer, typConnection, sImageAsString)
            InsertTMS_QAAnswer = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertTMS_QAAnswer = True Then
                ' On success, the new row's identity value from the connector is written into the
                ' passed object's ID.
                typTMS_QAAnswer.ID = typConnection.dbcConnector.Identity()
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Builds an INSERT by concatenating property values into the text. ID is left out of both
    ''' lists, so the database supplies it. The column list and the VALUES list must stay in the
    ''' same order; for example, ManifestID 5 becomes "  5" as the first value.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_QAAnswer(ByVal typTMS_QAAnswer As cls_TMS_QAAnswer, _
                                               ByVal typConnection As clsConnectionVars, _
                                               Optional ByVal sImageAsString As String = "") As String

        GetSQL_Insert_TMS_QAAnswer = ""
        Try
            With typTMS_QAAnswer

                GetSQL_Insert_TMS_QAAnswer = " INSERT INTO [TMS_QAAnswer] "
                GetSQL_Insert_TMS_QAAnswer &= " ( "
                GetSQL_Insert_TMS_QAAnswer &= "  [ManifestID] "
                GetSQL_Insert_TMS_QAAnswer &= ", [Latitude] "
                GetSQL_Insert_TMS_QAAnswer &= ", [Longitude] "
                GetSQL_Insert_TMS_QAAnswer &= ", [DriverID] "
                GetSQL_Insert_TMS_QAAnswer &= ", [UserID] "
                GetSQL_Insert_TMS_QAAnswer &= ", [FleetID] "
                GetSQL_Insert_TMS_QAAnswer &= ", [TripPlanID] "
                GetSQL_Insert_TMS_QAAnswer &= ", [AnswerTime] "
                ' The SignatureImage column and its value are both added only when sImageAsString
                ' is non-empty, so this test and the one in VALUES must always match.
                If sImageAsString <> "" Then
                    GetSQL_Insert_TMS_QAAnswer &= ", [SignatureImage] "
                End If
                GetSQL_Insert_TMS_QAAnswer &= ", [ReferenceType] "
                GetSQL_Insert_TMS_QAAnswer &= ", [QuestionSetID] "
                GetSQL_Insert_TMS_QAAnswer &= ", [VehicleTypeID] "
                GetSQL_Insert_TMS_QAAnswer &= " ) "
                GetSQL_Insert_TMS_QAAnswer &= " VALUES "
                GetSQL_Insert_TMS_QAAnswer &= " ( "
                GetSQL_Insert_TMS_QAAnswer &= "  " & .ManifestID
                GetSQL_Insert_TMS_QAAnswer &= ", " & .Latitude
                GetSQL_Insert_TMS_QAAnswer &= ", " & .Longitude
                GetSQL_Insert_TMS_QAAnswer &= ", " & .DriverID
                GetSQL_Insert_TMS_QAAnswer &= ", " & .UserID
                GetSQL_Insert_TMS_QAAnswer &= ", " & .FleetID
                GetSQL_Insert_TMS_QAAnswer &= ", " & .TripPlanID
                ' Date2SQL turns AnswerTime into the connector's date literal form rather than
                ' using the default string conversion.
                GetSQL_Insert_TMS_QAAnswer &= ", " & typConnection.dbcConnector.Date2SQL(.AnswerTime)
                If sImageAsString <> "" Then
                    ' The text is added verbatim, so it must already be a complete SQL expression
                    ' for the image value.
                    GetSQL_Insert_TMS_QAAnswer &= ", " & sImageAsString
                End If
                GetSQL_Insert_TMS_QAAnswer &= ", " & .ReferenceType
                GetSQL_Insert_TMS_QAAnswer &= ", " & .QuestionSetID
                GetSQL_Insert_TMS_QAAnswer &= ", " & .VehicleTypeID
                GetSQL_Insert_TMS_QAAnswer &= " ) "

            End With

        Catch ex As Exception
            ' On failure, the returned text is replaced by a LogCriticalError call naming this
            ' method, so running it logs the failure instead of running a half-built statement.
            GetSQL_Insert_TMS_QAAnswer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets every column except ID for the row whose ID matches the object.
    ''' SignatureImage is changed only when sImageAsString is non-empty.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_QAAnswer(ByVal typTMS_QAAnswer As cls_TMS_QAAnswer, _
                                                 ByVal typConnection As clsConnectionVars, _
                                                 Optional ByVal sImageAsString As String = "") As String

        GetSQL_Update_TMS_QAAnswer = ""
        Try

            With typTMS_QAAnswer

                GetSQL_Update_TMS_QAAnswer = " UPDATE [TMS_QAAnswer] "
                GetSQL_Update_TMS_QAAnswer &= " SET "
                GetSQL_Update_TMS_QAAnswer &= "  [ManifestID] = " & .ManifestID
                GetSQL_Update_TMS_QAAnswer &= ", [Latitude] = " & .Latitude
                GetSQL_Update_TMS_QAAnswer &= ", [Longitude] = " & .Longitude
                GetSQL_Update_TMS_QAAnswer &= ", [DriverID] = " & .DriverID
                GetSQL_Update_TMS_QAAnswer &= ", [UserID] = " & .UserID
                GetSQL_Update_TMS_QAAnswer &= ", [FleetID] = " & .FleetID
                GetSQL_Update_TMS_QAAnswer &= ", [TripPlanID] = " & .TripPlanID
                GetSQL_Update_TMS_QAAnswer &= ", [AnswerTime] = " & typConnection.dbcConnector.Date2SQL(.AnswerTime)
                If sImageAsString <> "" Then
                    GetSQL_Update_TMS_QAAnswer &= ", [SignatureImage] = " & sImageAsString
                End If
                GetSQL_Update_TMS_QAAnswer &= ", [ReferenceType] = " & .ReferenceType
                GetSQL_Update_TMS_QAAnswer &= ", [QuestionSetID] = " & .QuestionSetID
                GetSQL_Update_TMS_QAAnswer &= ", [VehicleTypeID] = " & .VehicleTypeID
                GetSQL_Update_TMS_QAAnswer &= " WHERE "
                GetSQL_Update_TMS_QAAnswer &= " [ID] "
                GetSQL_Update_TMS_QAAnswer &= " = "
                ' ID is appended last, after WHERE [ID] =, so an object with ID 42 produces a
                ' statement ending in "=42".
                GetSQL_Update_TMS_QAAnswer &= .ID

            End With

        Catch ex As Exception
            GetSQL_Update_TMS_QAAnswer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds the text only and runs nothing; the caller must execute it. Omitting FROM is accepted
    ''' by SQL Server's DELETE syntax.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_QAAnswer(ByVal typTMS_QAAnswer As cls_TMS_QAAnswer, _
                                                ByVal typConnection As clsConnectionVars) As String

        GetSQL_Delete_TMS_QAAnswer = ""
        Try

            GetSQL_Delete_TMS_QAAnswer = " DELETE [TMS_QAAnswer] "
            GetSQL_Delete_TMS_QAAnswer &= " WHERE "
            GetSQL_Delete_TMS_QAAnswer &= " [ID] = " & typTMS_QAAnswer.ID

        Catch ex As Exception
            GetSQL_Delete_TMS_QAAnswer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' sCondition is appended directly after the FROM clause, so it must bring its own leading
    ''' space and keyword, such as " WHERE [ID] = 7". Populate_TMS_QAAnswer reads these columns by
    ''' name, so every column it reads must stay in this list.
    ''' </summary>
    Public Shared Function GetSQL_TMS_QAAnswer(ByVal typConnection As clsConnectionVars, _
                                           Optional ByVal sCondition As String = "") As String

        GetSQL_TMS_QAAnswer = ""
        Try

            GetSQL_TMS_QAAnswer = " SELECT "
            GetSQL_TMS_QAAnswer &= "  [ID] "
            GetSQL_TMS_QAAnswer &= ", [ManifestID] "
            GetSQL_TMS_QAAnswer &= ", [Latitude] "
            GetSQL_TMS_QAAnswer &= ", [Longitude] "
            GetSQL_TMS_QAAnswer &= ", [DriverID] "
            GetSQL_TMS_QAAnswer &= ", [UserID] "
            GetSQL_TMS_QAAnswer &= ", [FleetID] "
            GetSQL_TMS_QAAnswer &= ", [TripPlanID] "
            GetSQL_TMS_QAAnswer &= ", [AnswerTime] "
            GetSQL_TMS_QAAnswer &= ", [SignatureImage] "
            GetSQL_TMS_QAAnswer &= ", [ReferenceType] "
            GetSQL_TMS_QAAnswer &= ", [QuestionSetID] "
            GetSQL_TMS_QAAnswer &= ", [VehicleTypeID] "
            GetSQL_TMS_QAAnswer &= " FROM [TMS_QAAnswer] "
            GetSQL_TMS_QAAnswer &= sCondition

        Catch ex As Exception
            ' Same fallback as the other builders, so a caller that runs this text logs the
            ' failure instead of querying.
            GetSQL_TMS_QAAnswer = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause; for ID 42 the clause is " WHERE [ID] = 42". When no row
    ''' matches, the empty-DataSet path returns a default object with ID 0.
    ''' </summary>
    Public Shared Function GetTMS_QAAnswer(ByVal lTMS_QAAnswerID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_QAAnswer
        GetTMS_QAAnswer = New cls_TMS_QAAnswer
        Try
            GetTMS_QAAnswer = GetTMS_QAAnswer(" WHERE [ID] = " & lTMS_QAAnswerID.ToString, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Only the first row is read, so a clause that matches several rows returns just the one the
    ''' database lists first.
    ''' </summary>
    Public Shared Function GetTMS_QAAnswer(ByVal sSearchClause As String, _
                                            ByVal typConnection As clsConnectionVars) As cls_TMS_QAAnswer
        GetTMS_QAAnswer = New cls_TMS_QAAnswer
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_TMS_QAAnswer(typConnection, sSearchClause)
            GetTMS_QAAnswer = Populate_TMS_QAAnswer(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex)
        End Try
    End Function

End Class
