Option Strict On

Imports CentralHandlerLibrary
Imports DBConnector
Imports icsSync

''' <summary>
''' Class dealing with the DB Table POSTCODE
''' </summary>
''' <remarks></remarks>
Public Class clsPostcode
#Region "Populate"
    ''' <summary>
    ''' Function to populate an object from records in a Dataset
    ''' </summary>
    ''' <param name="dtsDataSet">The Dataset holding the records</param>
    ''' <param name="typConnection">The connection object for the database</param>
    ''' <param name="lRow">The row number of the record in the dataset to be populated</param>
    ''' <returns>Populated object or Nothing if errors occured</returns>
    ''' <remarks></remarks>
    Public Shared Function Populate_Postcode(dtsDataset As DataSet, _
     typConnection As clsConnectionVars, _
                                             Optional lRow As Int64 = 0 _
                                       ) As cls_Postcode
        ' On an empty dataset or any error the caller receives this default object, not
        ' Nothing, with ID 0 and empty strings. Checking ID tells a loaded record from a
        ' default one.
        Dim typPostcode As New cls_Postcode

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler _
                                    (System.Reflection.MethodBase.GetCurrentMethod.Name _
                                    , typConnection.dbcConnector.GetErrorException() _
                                    , MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    'No Records
                Case TrueFalseErrorType.False

                    ' CInt throws for a row number beyond the Int32 range, and an index past
                    ' the last row throws as well. Both end in the Catch, and the default
                    ' object is returned.
                    With dtsDataset.Tables(0).Rows(CInt(lRow))
                        'Populate Table Object
                        typPostcode.ID = CLng(.Item("ID"))
                        ' DBNull becomes an empty string through ToString. A DBNull in one of
                        ' the CLng fields throws instead and leaves the remaining fields at
                        ' their defaults.
                        typPostcode.Postcode = .Item("Postcode").ToString
                        typPostcode.Suburb = .Item("Suburb").ToString
                        typPostcode.State = .Item("State").ToString
                        typPostcode.StateID = CLng(.Item("StateID"))
                        typPostcode.Active = CType(.Item("Active"), YesNoType)
                        typPostcode.CountryID = CLng(.Item("CountryID"))
                        typPostcode.PostcodeTypeID = CLng(.Item("PostcodeTypeID"))
                        ' Val reads "1" as True and "0" or an empty value as False.
                        ' GetSQL_Postcode supplies 1 when a type has no flag.
                        typPostcode._Physical = Val(.Item("Physical").ToString) > 0
                    End With

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
                        (System.Reflection.MethodBase.GetCurrentMethod.Name _
                        , ex _
                        , MsgBoxStyle.Critical)
        End Try

        Return typPostcode
    End Function

#End Region

#Region "Update"
    ''' <summary>
    ''' Function to Update Records in the Database from the information in the Object
    ''' </summary>
    ''' <param name="typPostcode">The object to be updated on the database</param>
    ''' <param name="typConnection">The connection object for the database</param>
    ''' <returns>True or False if the execution of the SQL Command was successful or not</returns>
    ''' <remarks></remarks>
    Public Shared Function UpdatePostcode _
     (typPostcode As cls_Postcode, _
      typConnection As clsConnectionVars) As Boolean
        Dim bSuccessful As Boolean = False

        Try
            Dim sSQL As String = ""

            ' After a missing Postcode, Suburb or State, the builder has already reported the
            ' error and returns an empty string. That string is still passed to ExecSQL, whose
            ' result becomes the return value.
            sSQL = GetSQL_Update_Postcode(typPostcode, typConnection)


            bSuccessful = typConnection.dbcConnector.ExecSQL(sSQL)

            If bSuccessful = False Then
                typConnection.chlHandler.Err_Handler _
                    (System.Reflection.MethodBase.GetCurrentMethod.Name _
                     , typConnection.dbcConnector.GetErrorException() _
                     , MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                , ex _
                , MsgBoxStyle.Critical)
        End Try

        Return bSuccessful
    End Function
#End Region

#Region "Insert"
    ''' <summary>
    ''' Function to Insert Records into the database based on the information in the Object
    ''' </summary>
    ''' <param name="typPostcode">The object to be inserted into the database</param>
    ''' <param name="typConnection">The connection object for the database</param>
    ''' <returns>True or False if the execution of the SQL Command was successful or not</returns>
    ''' <remarks></remarks>
    Public Shared Function InsertPostcode _
     (typPostcode As cls_Postcode, _
      typConnection As clsConnectionVars) As Boolean

        Dim bSuccessful As Boolean = False

        Try
            Dim sSQL As String = ""

            ' As in UpdatePostcode, a validation failure in the builder still reaches ExecSQL
            ' as an empty string.
            sSQL = GetSQL_Insert_Postcode(typPostcode, typConnection)


            bSuccessful = typConnection.dbcConnector.ExecSQL(sSQL)

            If bSuccessful = False Then
                typConnection.chlHandler.Err_Handler _
                    (System.Reflection.MethodBase.GetCurrentMethod.Name _
                     , typConnection.dbcConnector.GetErrorException() _
                     , MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                 , ex _
                 , MsgBoxStyle.Critical)
        End Try

        Return bSuccessful
    End Function
#End Region

#Region "Is Suburb/Postcode Unique In Table"
    ''' <summary>
    ''' This function will check if the Suburb and/or Postcode is in the table on it's own (ie unique)
    ''' </summary>
    ''' <param name="sTest1">Suburb to look to match (if empty all suburb records will be returned)</param>
    ''' <param name="sTest2">Postcose to look to match (if empty all postcode records will be returned)</param>
    ''' <param name="sTest3">State to look to match (if empty all state records will be returned)</param>
    ''' <param name="lStateID">Poscode State</param>
    ''' <param name="bExactMatch">Only applicable when searching for Suburb or State. If true an Exact match is found.
    ''' If false a Percentage match on the word will be found.</param>
    ''' <param name="typConnection">The connection object for the database</param>
    ''' <param name="lExistID">ID of exsting record when returning true</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function SuburbPcodeUniqueInTable _
     (ByRef sTest1 As String _
     , ByRef sTest2 As String _
     , ByRef sTest3 As String _
     , lStateID As Int64 _
     , bExactMatch As Boolean _
     , typConnection As clsConnectionVars _
     , Optional ByRef lExistID As Int64 = 0) As Boolean

        Dim bSuccessful As Boolean = False

        Try
            Dim sSelectSQL As String = ""
            Dim dtsDataSet As DataSet
            Dim sSQL As String = ""
            Dim sTable As String = "Postcode"
            ' Left empty, so the SQL builder selects plain columns and adds no _ML join.
            Dim sTable_ML As String = ""
            Dim sField1 As String = "Suburb"
            Dim sField2 As String = "Postcode"
            Dim sField3 As String = "State"
            Dim sPercentSignBefore1 As String = ""
            Dim sPercentSignAfter1 As String = ""
            Dim sPercentSignBefore2 As String = ""
            Dim sPercentSignAfter2 As String = ""
            ' bExactMatch governs only the Suburb and State comparisons. When it is False only
            ' a trailing percent is added, so "Rich" matches suburbs starting with Rich, not
            ' ones merely containing it.
            If bExactMatch Then
                sPercentSignBefore1 = " = "
                sPercentSignAfter1 = ""
            Else
                sPercentSignBefore1 = " LIKE "
                sPercentSignAfter1 = "%"
            End If
            ' The Postcode comparison has its own rule and ignores bExactMatch. Exactly four
            ' characters after trimming compare with equals, and anything else becomes a
            ' prefix LIKE. For example "3000" gives = 3000, while "30" gives LIKE with the
            ' pattern 30%.
            If sTest2.Trim.Length = 4 Then
                sPercentSignBefore2 = " = "
                sPercentSignAfter2 = ""
            Else
                sPercentSignBefore2 = " LIKE "
                sPercentSignAfter2 = "%"
            End If
            ' Set default based on supplied parameters
            sSelectSQL = " WHERE 1 = 1"
            If sTest1.Length > 0 Then
                sSelectSQL += " AND [" & sField1 & "] " & sPercentSignBefore1 _
                    & typConnection.dbcConnector.Str2SQL(sTest1.Trim & sPercentSignAfter1)
            End If
            ' The Suburb condition above is added only for a non-empty sTest1, so an empty
            ' sTest1 matches every suburb. Length is tested untrimmed here, so a blank-only
            ' sTest2 still adds a condition, trimmed to a bare %.
            If sTest2.Length > 0 Then
                sSelectSQL += " AND [" & sField2 & "] " & sPercentSignBefore2 _
                    & typConnection.dbcConnector.Str2SQL(sTest2.Trim & sPercentSignAfter2)
            End If
            If sTest3.Length > 0 Then
                sSelectSQL += " AND [" & sField3 & "] " & sPercentSignBefore1 _
                    & typConnection.dbcConnector.Str2SQL(sTest3.Trim & sPercentSignAfter1)
            End If
            sSQL = GetSQL_SuburbPcodeUniqueInTable(sTable, sField1, typConnection, sField2, sField3, sTable_ML, sSelectSQL)

            dtsDataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler _
                        (System.Reflection.MethodBase.GetCurrentMethod.Name _
                        , typConnection.dbcConnector.GetErrorException() _
                        , MsgBoxStyle.Critical)
                    ' An error and no match both return False, so the result alone cannot tell
                    ' them apart.
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Several matches count as too general. The result is False, and lExistID
                    ' and the three ByRef strings keep the caller's values.
                    If dtsDataSet.Tables(0).Rows.Count > 1 Then
                        ' Too General
                        Return False
                    End If
                    ' Get ID
                    lExistID = CLng(dtsDataSet.Tables(0).Rows(0)("ID"))
                    ' Return the exact Test1 back
                    sTest1 = dtsDataSet.Tables(0).Rows(0)(sField1).ToString
                    ' Return the exact Test2 back
                    sTest2 = dtsDataSet.Tables(0).Rows(0)(sField2).ToString
                    ' Return the exact Test3 back
                    sTest3 = dtsDataSet.Tables(0).Rows(0)(sField3).ToString
                    ' True comes only from a single matching row. By then sTest1, sTest2,
                    ' sTest3 and lExistID hold the stored spelling and ID.
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                , ex _
                , MsgBoxStyle.Critical)
            Return False
        End Try

        ' This line is reached only if DatasetIsEmpty yields none of the three handled values,
        ' and bSuccessful is still False then.
        Return bSuccessful
    End Function
    ''' <summary>
    ''' This function will return the SQL to check unique Suburb Postcode
    ''' in the table
    ''' </summary>
    ''' <param name="sTable">Table name</param>
    ''' <param name="sField1">First field name</param>
    ''' <param name="typConnection">Current Connection object</param>
    ''' <param name="sField2">Second field name</param>
    ''' <param name="sField3">Third field name</param>
    ''' <param name="sTable_ML">Multilingual table Field</param>
    ''' <param name="sCondition">Condition string</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_SuburbPcodeUniqueInTable _
     (ByVal sTable As String _
     , sField1 As String _
     , typConnection As clsConnectionVars _
     , Optional sField2 As String = "" _
     , Optional sField3 As String = "" _
     , Optional sTable_ML As String = "" _
     , Optional sCondition As String = "") As String

        Dim sSQL As String = ""
        Try
            ' The query is wrapped in a derived table aliased as sTable. This lets sCondition
            ' use bare column names whether they come from the base table or from the
            ' multilingual field expressions.
            sSQL = " SELECT * FROM ("

            sSQL += " SELECT "

            sSQL += " [" & sTable & "].[ID] "
            ' sTable_ML only acts as a switch. The joined table is always named sTable &
            ' "_ML", whatever value sTable_ML holds.
            If sTable_ML.Trim.Length > 0 Then
                ' Multilingual used
                sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, sField1, sTable _
                                                                       , sTable & "_ML", sField1)

                If sField2.Length > 0 Then
                    sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, sField2, sTable _
                                                                           , sTable & "_ML", sField2)
                End If

                If sField3.Length > 0 Then
                    sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, sField3, sTable _
                                                                           , sTable & "_ML", sField3)
                End If

            Else
                sSQL += ", [" & sTable & "].[" & sField1 & "]"
                If sField2.Length > 0 Then
                    sSQL += ", [" & sTable & "].[" & sField2 & "]"
                End If
                If sField3.Length > 0 Then
                    sSQL += ", [" & sTable & "].[" & sField3 & "]"
                End If
            End If

            sSQL += " FROM [" & sTable & "] "
            If sTable_ML.Trim.Length > 0 Then
                sSQL += " LEFT JOIN [" & sTable & "_ML] "
                ' The join key follows a naming pattern. For sTable "Postcode" it is
                ' [Postcode_ML].[PostcodeID] = [Postcode].[ID].
                sSQL += " ON [" & sTable & "_ML].[" & sTable & "ID] = [" & sTable & "].[ID]"
                ' The language filter sits in the ON clause of a LEFT JOIN. Rows without a
                ' translation for the current language are still returned rather than dropped.
                sSQL += " AND [" & sTable & "_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            End If
            sSQL += " ) AS [" & sTable & "] "

            ' sCondition is appended as raw SQL. It must begin with its own WHERE and use
            ' names visible on the outer alias.
            sSQL += sCondition

        Catch ex As Exception
            ' On any exception the partly built text is discarded, and the caller receives a
            ' call to LogCriticalError naming this method instead.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                , ex _
                , MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

#End Region

#Region "SQL Builder"
    ''' <summary>
    ''' Function to build Insert SQL command based on contents of received object
    ''' </summary>
    ''' <param name="typPostcode"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Insert_Postcode _
     (typPostcode As cls_Postcode, _
      typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typPostcode
                ' In Visual Basic a Nothing string also equals "", so an unset Postcode is
                ' rejected here too. Every failed check reports the error and returns an empty
                ' string.
                If .Postcode = "" Then
                    typConnection.chlHandler.Err_Handler _
                        (System.Reflection.MethodBase.GetCurrentMethod.Name _
                         , "[Postcode] cannot be empty." _
                         , MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .Suburb = "" Then
                    typConnection.chlHandler.Err_Handler _
                        (System.Reflection.MethodBase.GetCurrentMethod.Name _
                         , "[Suburb] cannot be empty." _
                         , MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' A nonzero StateID overwrites any State already on the object with the text
                ' from the STATE parameter lookup, and the change stays on the caller's
                ' object. The empty State check below runs afterwards, so a lookup that yields
                ' no text stops the insert.
                If .StateID <> 0 Then
                    ' Default a State based on the StateID
                    .State = clsParamVar.GetValue _
                        (typConnection, "STATE", ManageParameters.ReturnTypes.ID, .StateID, ManageParameters.ReturnTypes.id, False, False)
                End If
                If .State = "" Then
                    typConnection.chlHandler.Err_Handler _
                        (System.Reflection.MethodBase.GetCurrentMethod.Name _
                         , "[State] cannot be empty." _
                         , MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' ID is not in the column list, so its value comes from the database rather
                ' than from the object.
                sSQL = " INSERT INTO [Postcode] "

                sSQL += " ( "

                sSQL += "  [Postcode] "

                sSQL += ", [Suburb] "


                sSQL += ", [State] "


                sSQL += ", [StateID] "


                sSQL += ", [Active] "


                sSQL += ", [CountryID] "


                sSQL += ", [PostcodeTypeID] "

                sSQL += " ) "

                sSQL += " VALUES "

                sSQL += " ( "

                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Postcode)

                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Suburb)

                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.State)

                sSQL += ", " & CType(.StateID, String)

                ' Active is stored as the underlying number of its YesNoType value.
                sSQL += ", " & CStr(CType(.Active, Int32))

                sSQL += ", " & CStr(.CountryID)

                sSQL += ", " & CStr(.PostcodeTypeID)

                sSQL += " ) "

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                , ex _
                , MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Function to build Update SQL command based on contents of received object
    ''' </summary>
    ''' <param name="typPostcode"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Update_Postcode _
     (typPostcode As cls_Postcode, _
      typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typPostcode
                If .Postcode = "" Then
                    typConnection.chlHandler.Err_Handler _
                        (System.Reflection.MethodBase.GetCurrentMethod.Name _
                         , "[Postcode] cannot be empty." _
                         , MsgBoxStyle.Critical)
                    Return sSQL
                End If

                If .Suburb = "" Then
                    typConnection.chlHandler.Err_Handler _
                        (System.Reflection.MethodBase.GetCurrentMethod.Name _
                         , "[Suburb] cannot be empty." _
                         , MsgBoxStyle.Critical)
                    Return sSQL
                End If

                ' Unlike the insert builder, State is checked as supplied and is not refilled
                ' from StateID.
                If .State = "" Then
                    typConnection.chlHandler.Err_Handler _
                        (System.Reflection.MethodBase.GetCurrentMethod.Name _
                         , "[State] cannot be empty." _
                         , MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [Postcode] "

                sSQL += " SET "

                sSQL += "  [Postcode] = " & typConnection.dbcConnector.Str2SQL(.Postcode)

                sSQL += ", [Suburb] = " & typConnection.dbcConnector.Str2SQL(.Suburb)

                sSQL += ", [State] = " & typConnection.dbcConnector.Str2SQL(.State)

                sSQL += ", [StateID] = " & CType(.StateID, String)

                sSQL += ", [Active] = " & CStr(CType(.Active, Int32))

                sSQL += ", [CountryID] = " & CStr(.CountryID)

                sSQL += ", [PostcodeTypeID] = " & CStr(.PostcodeTypeID)

                ' Only the row whose ID equals the object's ID is changed. An object that was
                ' never loaded still has ID 0.
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                , ex _
                , MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
    ''' <summary>
    ''' Function to build Delete SQL command based on contents of received object
    ''' </summary>
    ''' <param name="typPostcode">Current object.</param>
    ''' <param name="typConnection">Database Connection object.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSQL_Delete_Postcode _
     (typPostcode As cls_Postcode, _
      typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try

            ' Only the ID selects the row, and no other field of the object is read.
            sSQL = " DELETE [Postcode] "

            sSQL += " WHERE "

            sSQL += " [ID] = " & CType(typPostcode.ID, String)

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                , ex _
                , MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    Public Shared Function GetSQL_Postcode _
        (typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT * FROM ("

            sSQL += " SELECT "

            sSQL += "  PC.[ID] "

            sSQL += ", PC.[Postcode] "

            sSQL += ", PC.[Suburb] "

            sSQL += ", PC.[State] "

            sSQL += ", PC.[StateID] "

            sSQL += ", PC.[Active] "


            sSQL += ", PC.[CountryID] "


            sSQL += ", PC.[PostcodeTypeID] "

            ' Because of the LEFT JOIN, a postcode whose type has no matching parameter row,
            ' or a null Flagfield1, is reported as Physical = 1.
            sSQL += ", ISNULL(PTYPE.Flagfield1,1) AS Physical "

            sSQL += " FROM [Postcode] PC "

            ' The Param match is limited to POSTCODE_TYPE rows, so an ID belonging to another
            ' parameter list is not taken as a postcode type.
            sSQL += " LEFT JOIN [Param] PTYPE ON PTYPE.ID = [PostcodeTypeID] AND PTYPE.Param = 'POSTCODE_TYPE' "

            ' The alias [Postcode] lets callers' conditions use plain column names, including
            ' the computed Physical column.
            sSQL += " ) AS [Postcode] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                , ex _
                , MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function
#End Region

#Region "Get"
    Public Shared Function GetPostcode _
    (lPostcodeID As Int64 _
    , typConnection As clsConnectionVars) As cls_Postcode
        Dim typPostcode As New cls_Postcode
        Try
            typPostcode = GetPostcode _
                (" WHERE [ID] = " & CStr(lPostcodeID) _
                , typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                , ex _
                , MsgBoxStyle.Critical)
        End Try
        Return typPostcode
    End Function
    ''' <summary>
    ''' sSearchClause is appended as raw SQL and must include its own WHERE.
    ''' </summary>
    Public Shared Function GetPostcode _
(sSearchClause As String _
, typConnection As clsConnectionVars) As cls_Postcode
        Dim typPostcode As New cls_Postcode
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Postcode(typConnection, sSearchClause)
            ' Only row 0 is read. With several matches the rest are ignored, and with none the
            ' default object from Populate_Postcode comes back.
            typPostcode = Populate_Postcode _
                (typConnection.dbcConnector.GetDataSet(sSQL) _
                , typConnection _
                , 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                , ex _
                , MsgBoxStyle.Critical)
        End Try
        Return typPostcode
    End Function
    ''' <summary>
    ''' Function that returns a list of the Postcode objects found in the database
    ''' given the supplied parameters.
    ''' </summary>
    ''' <param name="sPostCode">Postcode.</param>
    ''' <param name="typConnection">Database Connection object.</param>
    ''' <param name="bPhysicalOnly"></param>
    ''' <returns>List of Postcode objects</returns>
    ''' <remarks></remarks>
    Public Shared Function GetPostcodes _
     (sPostCode As String, _
      typConnection As clsConnectionVars,
        bPhysicalOnly As Boolean) As List(Of cls_Postcode)
        Dim lstPostcodes As New List(Of cls_Postcode)
        Try
            Dim sSQL As String = ""

            ' Postcode must match exactly after trimming, and no LIKE or prefix rule applies
            ' here.
            sSQL = GetSQL_Postcode(typConnection, " WHERE Postcode = " & typConnection.dbcConnector.Str2SQL(sPostCode.Trim))

            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            With ds
                Dim typPostcode As cls_Postcode
                ' Populate return object
                For i As Int32 = 0 To .Tables(0).Rows.Count - 1
                    typPostcode = Populate_Postcode(ds, typConnection, i)
                    ' Every row is kept unless bPhysicalOnly is set, in which case only rows
                    ' whose type counts as physical are kept.
                    If bPhysicalOnly = False Or typPostcode._Physical Then
                        lstPostcodes.Add(typPostcode)
                    End If
                Next
            End With

        Catch ex As Exception
            ' An exception leaves the list holding whatever rows were added before it.
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                , ex _
                , MsgBoxStyle.Critical)
        End Try

        Return lstPostcodes
    End Function
#End Region

    Public Shared Function IsExistingPostCode _
            (typPostcode As cls_Postcode, _
             typConnection As clsConnectionVars) As Boolean

        ' This starts as True, so an error or exception reports the record as existing and
        ' callers treat it as a duplicate.
        Dim bExisting As Boolean = True
        Try
            Dim sSearch As String = ""
            Dim sSQL As String = ""
            ' All three fields must match exactly, and inactive rows are included in the
            ' check.
            sSearch = " WHERE Suburb = " & typConnection.dbcConnector.Str2SQL(typPostcode.Suburb)
            sSearch &= " AND Postcode = " & typConnection.dbcConnector.Str2SQL(typPostcode.Postcode)
            sSearch &= " AND State = " & typConnection.dbcConnector.Str2SQL(typPostcode.State)
            ' Excluding the object's own ID stops an update from finding the record it is
            ' editing. A new object with ID 0 is compared against all rows.
            sSearch &= " AND ID <> " & CStr(typPostcode.ID)

            sSQL = GetSQL_Postcode(typConnection, sSearch)
            Dim dtsDataSet As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataSet)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler _
                        (System.Reflection.MethodBase.GetCurrentMethod.Name _
                        , typConnection.dbcConnector.GetErrorException() _
                        , MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                    ' OK - not existing
                    bExisting = False
                Case TrueFalseErrorType.False
                    ' Found - existing
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler _
                (System.Reflection.MethodBase.GetCurrentMethod.Name _
                , ex _
                , MsgBoxStyle.Critical)
        End Try

        Return bExisting
    End Function
End Class
#Region "iFind"
''' <summary>
''' Class inheriting from the iGetDetails Interface.
''' This interface is used to look up postcode details for a search text box.
''' </summary>
''' <remarks></remarks>
Public Class clsSuburbPostcode
    Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Interface used to get the ID, Suburb and Postcode details for the postcode entered by the user.
    ''' </summary>
    ''' <param name="lID">Holds the Postcode ID</param>
    ''' <param name="sSuburb">Holds the Suburb name entered by the user</param>
    ''' <param name="sPostcode">Holds the Postcode entered by the user</param>
    ''' <param name="sSearch1">Holds the Suburb Search string</param>
    ''' <param name="sSearch2">Holds the Postcode Search string</param>
    ''' <param name="eSearch">How to search for the details. Either Suburb, Postcode or ID</param>
    ''' <param name="chlHandler">The CHL Handler that holds the connection to the database</param>
    ''' <returns>True if the details exist or false if they do not</returns>
    ''' <remarks></remarks>
    Public Function GetDetails(ByRef lID As Long, ByRef sSuburb As String, ByRef sPostcode As String, sSearch1 As String, sSearch2 As String, eSearch As AdvancedTextBox.eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            'Check that the postcode passed in is an existing postcode
            Dim sPostcodeSQL As String = ""

            ' Two rows are enough to tell a single match from an ambiguous one.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then sPostcodeSQL &= " SELECT TOP 2 * FROM ("
            sPostcodeSQL &= " SELECT "
            sPostcodeSQL &= "  * "
            sPostcodeSQL &= " FROM "
            sPostcodeSQL &= "   [Postcode] "
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sPostcodeSQL &= " WHERE [ID] = " & lID
            Else
                sPostcodeSQL &= " ) As [Postcode] "
                sPostcodeSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Description
                        sPostcodeSQL &= " [Suburb] = " & chlHandler.DatabaseObject.Str2SQL(sSuburb)
                        ' In a Suburb search the Postcode narrows the match only when it is
                        ' numeric, and other text is ignored.
                        If sPostcode.Trim <> "" AndAlso IsNumeric(sPostcode.Trim) Then
                            sPostcodeSQL &= " AND [Postcode] = " & chlHandler.DatabaseObject.Str2SQL(sPostcode)
                        End If
                    Case AdvancedTextBox.eSearchField.Code
                        sPostcodeSQL &= " [Postcode] = " & chlHandler.DatabaseObject.Str2SQL(sPostcode)
                End Select
            End If
            Dim dtsPostcodes As DataSet = chlHandler.DatabaseObject.GetDataSet(sPostcodeSQL)

            'Select and return the populated postcode details
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsPostcodes)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' Several matches return False and leave lID, sSuburb and sPostcode as
                    ' they were passed in.
                    If dtsPostcodes.Tables(0).Rows.Count > 1 Then Return False

                    ' A DBNull in these columns makes CType throw, which ends in the Catch and
                    ' a False result.
                    sPostcode = CType(dtsPostcodes.Tables(0).Rows(0)("Postcode"), String)
                    sSuburb = CType(dtsPostcodes.Tables(0).Rows(0)("Suburb"), String)
                    lID = CType(dtsPostcodes.Tables(0).Rows(0)("ID"), Long)
                    Return True
            End Select
        Catch Exp As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Exp, MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function
End Class
#End Region
