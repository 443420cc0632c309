' Builds and runs the SQL that reads, inserts and updates pickup/delivery area rows, and maps a
' result row onto a cls_PickupDeliveryArea. Reads go through GetSQL_PickupDeliveryArea, which
' joins the per-language _ML table, the depot and the delivery zone, and then through
' Populate_PickupDeliveryArea, which reads the first row. Writes build a statement with a GetSQL_
' builder and run it inside one transaction on typConnection.dbcConnector together with the
' multi-language text and the area-depot links. The transaction is committed only if every step
' succeeds. Every method reports failures through typConnection.chlHandler.Err_Handler rather than
' throwing.
Imports System.Reflection
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports AdvancedTextBox

''' <summary>
''' Every shared member needs a clsConnectionVars for both its database connector and its error
''' handler. GetDetails is the only instance member, and it serves the iGetDetails lookup contract.
''' </summary>
Public Class clsPickupDeliveryArea

   Implements iGetDetails

   ''' <summary>
   ''' Copies row lRow of the first table onto a new object. If the dataset is empty, the new object
   ''' comes back with its default values, and the lookups further down depend on that.
   ''' </summary>
   Public Shared Function Populate_PickupDeliveryArea(ByVal dstDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_PickupDeliveryArea
      Populate_PickupDeliveryArea = New cls_PickupDeliveryArea

      Try

         With typConnection
            ' DatasetIsEmpty returns three states. True leaves the defaults in place. False fills
            ' the object from the row. Any other value counts as a connector error and is sent to
            ' the handler.
            Select Case .dbcConnector.DatasetIsEmpty(dstDataset)
               Case TrueFalseErrorType.True
               Case TrueFalseErrorType.False
                  With dstDataset.Tables(0).Rows(lRow)
                     Populate_PickupDeliveryArea.ID = .Item("ID")
                     ' ToString turns a DBNull text column into an empty string. The ID, flag and
                     ' foreign-key columns are assigned raw and have no such guard.
                     Populate_PickupDeliveryArea.Code = .Item("Code").ToString
                     Populate_PickupDeliveryArea.Description = .Item("Description").ToString
                     Populate_PickupDeliveryArea.DepotID = .Item("DepotID")
                     Populate_PickupDeliveryArea.DeliveryZoneID = .Item("DeliveryZoneID")
                     Populate_PickupDeliveryArea.Notes = .Item("Notes").ToString
                     Populate_PickupDeliveryArea.Active = .Item("Active")

                     ' LastUpdated is the only column checked for DBNull, so a NULL date leaves
                     ' the property at its default instead of being assigned.
                     If Not IsDBNull(.Item("LastUpdated")) Then
                        Populate_PickupDeliveryArea.LastUpdated = .Item("LastUpdated")
                     End If

                     Populate_PickupDeliveryArea.UserDef1 = .Item("UserDef1").ToString
                     Populate_PickupDeliveryArea.UserDef2 = .Item("UserDef2").ToString
                     Populate_PickupDeliveryArea.UserDef3 = .Item("UserDef3").ToString
                     Populate_PickupDeliveryArea.UserDef4 = .Item("UserDef4").ToString
                     Populate_PickupDeliveryArea.OnforwardFlag = .Item("OnforwardFlag")
                     Populate_PickupDeliveryArea.OnforwarderID = .Item("OnforwarderID")
                     Populate_PickupDeliveryArea.DepotFlag = .Item("DepotFlag")
                     Populate_PickupDeliveryArea.SubcontractorID = .Item("SubcontractorID")
                     Populate_PickupDeliveryArea.DeliveryRunID = .Item("DeliveryRunID")
                     ' These four columns come from the depot and delivery-zone joins. They exist
                     ' only when the dataset was built by GetSQL_PickupDeliveryArea, whose aliases
                     ' match these names.
                     Populate_PickupDeliveryArea._DepotCode = .Item("DepotCode").ToString
                     Populate_PickupDeliveryArea._DepotName = .Item("DepotName").ToString
                     Populate_PickupDeliveryArea._DeliveryZoneCode = .Item("DeliveryZoneCode").ToString
                     Populate_PickupDeliveryArea._DeliveryZoneDesc = .Item("DeliveryZoneDescription").ToString

                  End With
               Case Else
                  .chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, .dbcConnector.GetErrorException())
            End Select
         End With

      Catch excError As Exception

         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)

      End Try

   End Function

   ''' <summary>
   ''' Builds an UPDATE keyed on .ID that rewrites every column, including the text fields.
   ''' UpdatePickupDeliveryArea uses it when the current language is the default one or the display
   ''' is multilingual-only.
   ''' </summary>
   Public Shared Function GetSQL_Update_PickupDeliveryArea(ByVal typPickupDeliveryArea As cls_PickupDeliveryArea,
                                       ByVal typConnection As clsConnectionVars) As String
      Dim sSQL As String = ""
      Try

         With typPickupDeliveryArea

            ' A record with an empty Code is reported and an empty string is returned. No
            ' statement is built in that case.
            If .Code = "" Then
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.")
               Return sSQL
            End If

            sSQL = " UPDATE [PickupDeliveryArea] "

            sSQL += " SET "
            sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
            sSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
            ' Numeric and flag values are concatenated unquoted. Only the text fields go through
            ' Str2SQL and the date through Date2SQL.
            sSQL += ", [DepotID] = " & .DepotID
            sSQL += ", [DeliveryZoneID] = " & .DeliveryZoneID
            sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
            sSQL += ", [Active] = " & .Active
            sSQL += ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
            sSQL += ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
            sSQL += ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
            sSQL += ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
            sSQL += ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
            sSQL += ", [OnforwardFlag] = " & .OnforwardFlag
            sSQL += ", [OnforwarderID] = " & .OnforwarderID
            sSQL += ", [DepotFlag] = " & .DepotFlag
            sSQL += ", [SubcontractorID] = " & .SubcontractorID
            sSQL += ", [DeliveryRunID] = " & .DeliveryRunID


            sSQL += " WHERE "
            sSQL += " [ID] "
            sSQL += " = "
            sSQL &= .ID

         End With

      Catch excError As Exception
         ' On an exception, the caller gets a call to LogCriticalError carrying this method's name
         ' instead of a half-built UPDATE. When that call is executed, the failure is logged
         ' rather than running partial SQL.
         sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)
      End Try

      Return sSQL

   End Function

   ''' <summary>
   ''' Builds an UPDATE that leaves out Code, Description, Notes and UserDef1–4. When editing in a
   ''' non-default language, the base row keeps its default-language text and only the
   ''' language-independent columns change. The translated text is written separately by
   ''' clsPickupDeliveryArea_ML.Update_PickupDeliveryArea_ML.
   ''' </summary>
   Public Shared Function GetSQL_Update_PickupDeliveryArea_NonML(ByVal typPickupDeliveryArea As cls_PickupDeliveryArea,
                                                 ByVal typConnection As clsConnectionVars) As String
      Dim sSQL As String = ""
      Try

         With typPickupDeliveryArea

            If .Code = "" Then
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.")
               Return sSQL
            End If

            sSQL = " UPDATE [PickupDeliveryArea] "

            sSQL += " SET "
            sSQL += " [DepotID] = " & .DepotID
            sSQL += ", [DeliveryZoneID] = " & .DeliveryZoneID
            sSQL += ", [Active] = " & .Active
            sSQL += ", [LastUpdated] = " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
            sSQL += ", [OnforwardFlag] = " & .OnforwardFlag
            sSQL += ", [OnforwarderID] = " & .OnforwarderID
            sSQL += ", [DepotFlag] = " & .DepotFlag
            sSQL += ", [SubcontractorID] = " & .SubcontractorID
            sSQL += ", [DeliveryRunID] = " & .DeliveryRunID

            sSQL += " WHERE "
            sSQL += " [ID] "
            sSQL += " = "
            sSQL &= .ID

         End With

      Catch excError As Exception
         sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)
      End Try

      Return sSQL

   End Function

   ''' <summary>
   ''' Builds an INSERT of every column except ID. The VALUES list must stay in the same order as
   ''' the column list above it. ID is read back afterwards by InsertPickupDeliveryArea through
   ''' Identity().
   ''' </summary>
   Public Shared Function GetSQL_Insert_PickupDeliveryArea(ByVal typPickupDeliveryArea As cls_PickupDeliveryArea,
                                          ByVal typConnection As clsConnectionVars) As String
      Dim sSQL As String = ""
      Try

         With typPickupDeliveryArea

            If .Code = "" Then
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, "[Code] cannot be empty.")
               Return sSQL
            End If

            sSQL = " INSERT INTO [PickupDeliveryArea] "
            sSQL += " ( "
            sSQL += "  [Code] "
            sSQL += ", [Description] "
            sSQL += ", [DepotID] "
            sSQL += ", [DeliveryZoneID] "
            sSQL += ", [Notes] "
            sSQL += ", [Active] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [UserDef1] "
            sSQL += ", [UserDef2] "
            sSQL += ", [UserDef3] "
            sSQL += ", [UserDef4] "
            sSQL += ", [OnforwardFlag] "
            sSQL += ", [OnforwarderID] "
            sSQL += ", [DepotFlag] "
            sSQL += ", [SubcontractorID] "
            sSQL += ", [DeliveryRunID] "

            sSQL += " ) "
            sSQL += " VALUES "
            sSQL += " ( "
            sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
            sSQL += ", " & .DepotID
            sSQL += ", " & .DeliveryZoneID
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
            sSQL += ", " & .Active
            sSQL += ", " & typConnection.dbcConnector.Date2SQL(.LastUpdated)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
            sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
            sSQL += ", " & .OnforwardFlag
            sSQL += ", " & .OnforwarderID
            sSQL += ", " & .DepotFlag
            sSQL += ", " & .SubcontractorID
            sSQL += ", " & .DeliveryRunID

            sSQL += " ) "

         End With

      Catch excError As Exception
         sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)
      End Try

      Return sSQL

   End Function

   ''' <summary>
   ''' Deletes by ID only. Rows in the _ML and area-depot tables are not touched by this statement.
   ''' </summary>
   Public Shared Function GetSQL_Delete_PickupDeliveryArea(ByVal typPickupDeliveryArea As cls_PickupDeliveryArea,
                                          ByVal typConnection As clsConnectionVars) As String
      Dim sSQL As String = ""

      Try

         sSQL = " DELETE [PickupDeliveryArea] "
         sSQL += " WHERE "
         sSQL += " [ID] = " & typPickupDeliveryArea.ID

      Catch excError As Exception
         sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)
      End Try

      Return sSQL

   End Function

   ''' <summary>
   ''' Returns a SELECT over a derived table aliased PickupDeliveryArea. Because of the wrapping,
   ''' sCondition can filter or sort on output aliases such as Code, DepotID or DepotFlag by their
   ''' plain names. sCondition is appended unchanged, so it must begin with its own keyword, for
   ''' example " WHERE [ID] = 5".
   ''' </summary>
   Public Shared Function GetSQL_PickupDeliveryArea(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
      Dim sSQL As String = ""

      Try

         sSQL = "SELECT * FROM ("
         sSQL += " SELECT "
         sSQL += "  [PickupDeliveryArea].[ID] "
         ' Each text column is produced by clsCommonFunctions.GetSQL_MLField from a base table and
         ' its _ML alias. The last argument is the output column name that
         ' Populate_PickupDeliveryArea later reads.
         sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "PickupDeliveryArea", "PickupDeliveryArea_ML", "Code")
         sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "PickupDeliveryArea", "PickupDeliveryArea_ML", "Description")
         sSQL += ", PickupDeliveryArea.[DepotID] "
         sSQL += ", PickupDeliveryArea.[DeliveryZoneID] "
         sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Notes", "PickupDeliveryArea", "PickupDeliveryArea_ML", "Notes")
         sSQL += ", PickupDeliveryArea.[Active] "
         sSQL += ", PickupDeliveryArea.[LastUpdated] "
         sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef1", "PickupDeliveryArea", "PickupDeliveryArea_ML", "UserDef1")
         sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef2", "PickupDeliveryArea", "PickupDeliveryArea_ML", "UserDef2")
         sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef3", "PickupDeliveryArea", "PickupDeliveryArea_ML", "UserDef3")
         sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "UserDef4", "PickupDeliveryArea", "PickupDeliveryArea_ML", "UserDef4")
         sSQL += ", PickupDeliveryArea.[OnforwardFlag] "
         sSQL += ", PickupDeliveryArea.[OnforwarderID] "
         sSQL += ", PickupDeliveryArea.[DepotFlag] "
         sSQL += ", PickupDeliveryArea.[SubcontractorID] "
         sSQL += ", PickupDeliveryArea.[DeliveryRunID] "
         sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Depot", "Depot_ML", "DepotCode")
         sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "Depot", "Depot_ML", "DepotName")
         sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "DelZone", "DelZone_ML", "DeliveryZoneCode")
         sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "DelZone", "DelZone_ML", "DeliveryZoneDescription")
         sSQL += " FROM [PickupDeliveryArea] "
         ' The _ML join is limited to the current language ID, so each area matches at most the
         ' rows for that language. Because it is a LEFT JOIN, areas with no translation are still
         ' returned.
         sSQL += " LEFT JOIN [PickupDeliveryArea_ML] ON [PickupDeliveryArea_ML].[PickupDeliveryAreaID] = [PickupDeliveryArea].[ID] "
         sSQL += "     AND [PickupDeliveryArea_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
         ' Depot comes from TMS_Depot and the delivery zone from the PARAM table. Each has its own
         ' language-filtered _ML join, which feeds the DepotCode, DepotName, DeliveryZoneCode and
         ' DeliveryZoneDescription columns.
         sSQL += " LEFT JOIN TMS_Depot AS Depot ON Depot.ID = PickupDeliveryArea.DepotID "
         sSQL += " LEFT JOIN TMS_Depot_ML AS Depot_ML ON Depot_ML.DepotID = Depot.ID "
         sSQL += "     AND Depot_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
         sSQL += " LEFT JOIN PARAM AS DelZone ON PickupDeliveryArea.DeliveryZoneID = DelZone.ID "
         sSQL += " LEFT JOIN Param_ML AS DelZone_ML ON DelZone_ML.ParamID = DelZone.ID "
         sSQL += "     AND DelZone_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & vbNewLine
         sSQL += ") AS PickupDeliveryArea "

         sSQL = sSQL & sCondition

      Catch excError As Exception
         sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)
      End Try

      Return sSQL

   End Function

   ''' <summary>
   ''' Looks up a single area by ID by passing " WHERE [ID] = n" to the string overload. For
   ''' example, ID 42 becomes " WHERE [ID] = 42".
   ''' </summary>
   Public Shared Function GetPickupDeliveryArea(ByVal lPickupDeliveryAreaID As Long,
                                  ByVal typConnection As clsConnectionVars) As cls_PickupDeliveryArea
      GetPickupDeliveryArea = New cls_PickupDeliveryArea
      Try

         GetPickupDeliveryArea = GetPickupDeliveryArea(" WHERE [ID] = " & lPickupDeliveryAreaID, typConnection)

      Catch excError As Exception

         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)

      End Try

   End Function

   ''' <summary>
   ''' Runs the search and returns only the first matching row. When nothing matches, the object is
   ''' new and unfilled, and callers test its ID to tell that apart from a hit.
   ''' </summary>
   Public Shared Function GetPickupDeliveryArea(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PickupDeliveryArea
      GetPickupDeliveryArea = New cls_PickupDeliveryArea
      Try

         Dim sSQL As String = ""
         Dim dstDataset As DataSet

         sSQL = GetSQL_PickupDeliveryArea(sSearchClause, typConnection)

         dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

         Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            Case TrueFalseErrorType.True
            Case TrueFalseErrorType.False
               GetPickupDeliveryArea = Populate_PickupDeliveryArea(dstDataset, typConnection)
            Case Else
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
         End Select

      Catch excError As Exception

         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)

      End Try

   End Function


   ''' <summary>
   ''' Saves an existing area as a single transaction. The steps are the base-table UPDATE, then the
   ''' translated text when editing in a non-default language, then the area-depot links. Each step
   ''' runs only if the previous one returned True.
   ''' </summary>
   Public Shared Function UpdatePickupDeliveryArea(ByVal typPickupDeliveryArea As cls_PickupDeliveryArea,
                         ByVal typConnection As clsConnectionVars) As Boolean
      UpdatePickupDeliveryArea = False
      Dim bError As Boolean = False

      Try
         Dim sSQL As String = ""

         ' Full update when the display is multilingual-only or the current language is the
         ' default. Otherwise the non-ML update runs, so default-language text in the base table
         ' is not overwritten by a translation.
         If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
            sSQL = GetSQL_Update_PickupDeliveryArea(typPickupDeliveryArea, typConnection)
         Else
            sSQL = GetSQL_Update_PickupDeliveryArea_NonML(typPickupDeliveryArea, typConnection)
         End If

         typConnection.dbcConnector.BeginTransaction()

         bError = typConnection.dbcConnector.ExecTransaction(sSQL)

         ' This is the mirror of the condition above. The _ML row is written only in the case
         ' where the non-ML update ran, so the text fields are stored exactly once.
         If bError AndAlso (Not sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID) Then
            bError = clsPickupDeliveryArea_ML.Update_PickupDeliveryArea_ML(typPickupDeliveryArea, typConnection)
         End If

         If bError = True Then
            ' SaveAreaDepots runs inside the same transaction. A failure there also rolls back the
            ' area update.
            bError = clsPickupDeliveryAreaDepot.SaveAreaDepots(typPickupDeliveryArea, typConnection)
         End If

         If bError = True Then
            typConnection.dbcConnector.CommitTransaction()
            UpdatePickupDeliveryArea = True
         Else
            ' On failure the transaction is rolled back and the connector's last error is
            ' reported. The same path runs when the builder returned an empty statement for an
            ' empty Code.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
            UpdatePickupDeliveryArea = False
         End If

      Catch excError As Exception

         typConnection.dbcConnector.RollbackTransaction()

         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)

      End Try

      ' bError is True on success. The caller receives it directly, so True means everything was
      ' saved.
      Return bError

   End Function


   ''' <summary>
   ''' Inserts a new area and its depot links in one transaction. No _ML row is written here, so the
   ''' text goes into the base table whatever the current language is.
   ''' </summary>
   Public Shared Function InsertPickupDeliveryArea(ByVal typPickupDeliveryArea As cls_PickupDeliveryArea,
                         ByVal typConnection As clsConnectionVars) As Boolean
      InsertPickupDeliveryArea = False
      Dim bError As Boolean = False
      Try
         Dim sSQL As String = ""

         ' Unlike the update path, the insert runs only if BeginTransaction reports success.
         bError = typConnection.dbcConnector.BeginTransaction()

         If bError Then
            sSQL = GetSQL_Insert_PickupDeliveryArea(typPickupDeliveryArea, typConnection)
            bError = typConnection.dbcConnector.ExecTransaction(sSQL)
            If bError Then
               ' The new identity is read inside the transaction, straight after the INSERT. This
               ' puts the new ID on the object before SaveAreaDepots receives it.
               typPickupDeliveryArea.ID = typConnection.dbcConnector.Identity()
            End If
         End If

         If bError = True Then
            bError = clsPickupDeliveryAreaDepot.SaveAreaDepots(typPickupDeliveryArea, typConnection)
         End If

         If bError Then
            typConnection.dbcConnector.CommitTransaction()
            InsertPickupDeliveryArea = True
         Else
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
            InsertPickupDeliveryArea = False
         End If

      Catch excError As Exception

         typConnection.dbcConnector.RollbackTransaction()

         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)

      End Try

      Return bError

   End Function

   ''' <summary>
   ''' Reports whether any area other than lExceptID is flagged (DepotFlag = Yes) as the depot's own
   ''' area. For example, with depot 3 and lExceptID 10, a flagged area 7 on depot 3 gives True.
   ''' Passing 0 excludes nothing unless a row has ID 0.
   ''' </summary>
   Public Shared Function IsExistDepotArea(ByVal lDepotID As Long, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
      IsExistDepotArea = Nothing
      Try

         Dim sSQL As String = ""

         sSQL = "SELECT ID FROM PickupDeliveryArea WHERE DepotID = " & lDepotID
         sSQL += " AND DepotFlag = " & YesNoType.Yes
         sSQL += " AND ID <> " & lExceptID

         Dim dstDataset As DataSet

         dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

         Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            ' A query error returns True, the same as a match. Callers therefore treat a failed
            ' check as a conflict instead of allowing a second flagged area.
            Case TrueFalseErrorType.Error
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
               Return True
            Case TrueFalseErrorType.False
               Return True  ' record found
            Case TrueFalseErrorType.True
               Return False ' data not found
         End Select

      Catch excError As Exception

         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)

      End Try

   End Function

   ''' <summary>
   ''' Tests whether another area already uses sCode. The filter runs on the derived select, so
   ''' [Code] is the column produced by GetSQL_MLField for the current language. lExceptID excludes
   ''' the record being edited. It defaults to 0 for a new record.
   ''' </summary>
   Public Shared Function IsExist_PickupDeliveryArea(ByVal sCode As String,
                                          ByVal typConnection As clsConnectionVars,
                                          Optional lExceptID As Long = 0) As Boolean
      IsExist_PickupDeliveryArea = False
      Try
         Dim typPickupDeliveryArea As cls_PickupDeliveryArea = GetPickupDeliveryArea(" WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID, typConnection)

         ' A hit is detected by the returned object having an ID above zero. No match returns the
         ' unfilled default object.
         If typPickupDeliveryArea.ID > 0 Then
            IsExist_PickupDeliveryArea = True
         Else
            IsExist_PickupDeliveryArea = False
         End If

      Catch excError As Exception

         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)

      End Try

   End Function

   ''' <summary>
   ''' Implements the AdvancedTextBox lookup. It hands the table, the Code and Description columns,
   ''' the _ML table and its foreign key column to CommonGetDetails.GenericGetDetails, which fills
   ''' the ByRef lID, sCode and sDescription. The last argument is passed as False.
   ''' </summary>
   Public Function GetDetails(ByRef lID As Long,
                              ByRef sCode As String,
                              ByRef sDescription As String,
                              ByVal sSearch1 As String,
                              ByVal sSearch2 As String,
                              ByVal eSearch As eSearchField,
                              ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
      Try
         GetDetails = False

         Dim TGD As New CommonGetDetails(chlHandler)

         GetDetails = TGD.GenericGetDetails(lID, sCode, sDescription, sSearch1, sSearch2, eSearch, "[PickupDeliveryArea]", "Code", "Description", "", "", "[PickupDeliveryArea_ML]", "PickupDeliveryAreaID", False)

      Catch excError As Exception
         ' Any exception is reported with an exclamation style and the lookup returns False.
         chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, vbExclamation)

         GetDetails = False
      End Try

   End Function


   ''' <summary>
   ''' Loads both areas with two separate queries and returns True only when their DepotID values
   ''' are equal. For example, sender area 5 on depot 3 and receiver area 9 on depot 3 give True,
   ''' while depot 3 against depot 4 gives False.
   ''' </summary>
   Public Shared Function CompareDepots(ByVal lSenderAreaID As Long, ByVal lReceiverAreaID As Long, ByVal typConnection As clsConnectionVars) As Boolean
      CompareDepots = False
      Try
         ' An ID with no matching row yields a default object, so its default DepotID takes part
         ' in the comparison.
         Dim tSenderArea As cls_PickupDeliveryArea = GetPickupDeliveryArea(lSenderAreaID, typConnection)
         Dim tReceiverArea As cls_PickupDeliveryArea = GetPickupDeliveryArea(lReceiverAreaID, typConnection)

         If tSenderArea.DepotID = tReceiverArea.DepotID Then
            Return True
         End If

      Catch excError As Exception
         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Exclamation)
         Return False
      End Try
   End Function

   ''' <summary>
   ''' Returns the first area flagged (DepotFlag = Yes) as the given depot's own area, read through
   ''' the full multi-language select. If no area is flagged, an unfilled object is returned.
   ''' </summary>
   Public Shared Function GetDepotArea(ByVal lDepotID As Long, ByVal typConnection As clsConnectionVars) As cls_PickupDeliveryArea
      GetDepotArea = New cls_PickupDeliveryArea
      Try

         Dim sSQL As String = ""
         Dim dstDataset As DataSet

         sSQL = GetSQL_PickupDeliveryArea(" WHERE DepotID = " & lDepotID & " AND   DepotFlag = " & YesNoType.Yes, typConnection)

         dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

         Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            Case TrueFalseErrorType.True
            Case TrueFalseErrorType.False
               GetDepotArea = Populate_PickupDeliveryArea(dstDataset, typConnection)
            Case Else
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
         End Select

      Catch excError As Exception

         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)

      End Try

   End Function

   ''' <summary>
   ''' Returns True when the depot is either linked to the area through PickupDeliveryAreaDepot or
   ''' is the area's own DepotID. For example, area 12 with DepotID 4 accepts depot 4 with no link
   ''' row, but accepts depot 7 only if a link row (12, 7) exists.
   ''' </summary>
   Public Shared Function IsDepotValidForArea(ByVal lDepotID As Long, ByVal lAreaID As Long, ByVal typConnection As clsConnectionVars) As Boolean
      Try
         Dim sSQL As String = ""

         sSQL = "SELECT ID FROM PickupDeliveryAreaDepot WHERE PickupDeliveryAreaID = " & lAreaID & " AND DepotID = " & lDepotID
         ' UNION ALL combines both sources into one result. A row from either side makes the
         ' dataset non-empty, and duplicates do not matter because only emptiness is tested.
         sSQL = sSQL & " UNION ALL SELECT ID FROM PickupDeliveryArea WHERE DepotID = " & lDepotID & " AND ID = " & lAreaID
         Dim dstDataset As DataSet

         dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

         Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
            ' A query error is reported and treated as not valid. An exception falls through to
            ' the final Return False, so failures never approve a depot.
            Case TrueFalseErrorType.Error
               typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException())
               Return False
            Case TrueFalseErrorType.True
               Return False ' data not found
            Case Else
               Return True  ' record found
         End Select

      Catch excError As Exception

         typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, excError)

      End Try

      Return False
   End Function

End Class
