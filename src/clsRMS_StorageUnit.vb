' Maps rows of the RMS_StorageUnit table to and from DBStructure.cls_RMS_StorageUnit objects by
' building SQL text and running it through the DBConnector held in a clsConnectionVars. Reads go
' from GetRMS_StorageUnit (by ID or by clause) to GetSQL_RMS_StorageUnit, then GetDataSet, then
' Populate_RMS_StorageUnit. Inserts and updates open a transaction on the shared connector, run
' the generated statement, save the unit's lines through clsRMS_StorageUnitLines in that same
' transaction, then commit or roll back. Caught errors go to the connection's
' chlHandler.Err_Handler, after which each method returns its fallback: an empty object, False, or
' a LogCriticalError statement. The file also declares a small field-only class,
' cls_RMS_PickPutaway.
Imports AdvancedTextBox.clsAdvancedSearch
Imports CentralHandlerLibrary.Handler
Imports DBConnector.clsDBConnector
Imports ICS_Enums.Enums

Public Class clsRMS_StorageUnit
    Implements AdvancedTextBox.iGetDetails
#Region "Database Procedures"

#Region "Data Access Layer"

#Region "Insert Statements"

#Region "Populate"
    ''' <summary>
    ''' Copies one row of the first table into a new cls_RMS_StorageUnit, reading columns by name.
    ''' lRow defaults to 0, the first row. An empty dataset returns the object with every field at
    ''' its default. An lRow past the last row raises inside the Try, and the object comes back with
    ''' whatever fields were set before the failure.
    ''' </summary>
    Public Shared Function Populate_RMS_StorageUnit(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As DBStructure.cls_RMS_StorageUnit
        Const strERROR_DESCRIPTION As String = "Could not Populate the database"
        Dim typRMS_StorageUnit As New DBStructure.cls_RMS_StorageUnit

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True
                    'NO RECORDS were retrieved
                Case DBConnector.TrueFalseErrorType.False
                    'return the requested row
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Every column except LastUpdated goes through CLng, CInt or CType with no
                        ' DBNull check, so a null in any of them raises here and ends up in the
                        ' Catch.
                        typRMS_StorageUnit.ID = CLng(.Item("ID"))
                        typRMS_StorageUnit.Code = .Item("Code").ToString
                        typRMS_StorageUnit.Description = .Item("Description").ToString
                        typRMS_StorageUnit.WarehouseID = CLng(.Item("WarehouseID"))
                        typRMS_StorageUnit.LocalPort = .Item("LocalPort").ToString
                        typRMS_StorageUnit.RemoteIPAddress = .Item("RemoteIPAddress").ToString
                        typRMS_StorageUnit.RemotePort = CInt(.Item("RemotePort"))
                        typRMS_StorageUnit.Carriages = CInt(.Item("Carriages"))
                        typRMS_StorageUnit.Notes = .Item("Notes").ToString
                        ' The flag columns hold integers cast to YesNoType; Insert and Update
                        ' write them back with CInt, so the same integer value round-trips.
                        typRMS_StorageUnit.Active = CType(CInt(.Item("Active")), DBConnector.YesNoType)
                        ' LastUpdated is the one nullable column handled; when it is null the
                        ' field keeps its default date.
                        If Not IsDBNull(.Item("LastUpdated")) Then
                            typRMS_StorageUnit.LastUpdated = CDate(.Item("LastUpdated"))
                        End If
                        typRMS_StorageUnit.LastUpdatedBy = CLng(.Item("LastUpdatedBy"))
                        typRMS_StorageUnit.Split = CType(CInt(.Item("Split")), DBConnector.YesNoType)
                        typRMS_StorageUnit.StartCarriage = CInt(.Item("StartCarriage"))
                        typRMS_StorageUnit.LockedCount = CInt(.Item("LockedCount"))
                        typRMS_StorageUnit.CarriageLocked = CInt(.Item("CarriageLocked"))
                        typRMS_StorageUnit.AisleOpen = CInt(.Item("AisleOpen"))
                        typRMS_StorageUnit.ConnectionMessage = CType(CInt(.Item("ConnectionMessage")), DBConnector.YesNoType)
                        typRMS_StorageUnit.SecureUnit = CType(CInt(.Item("SecureUnit")), DBConnector.YesNoType)
                    End With
                ' The connector could not tell whether the dataset was empty, so its stored
                ' exception is reported and an unfilled object is returned.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRMS_StorageUnit
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Saves an existing unit and its lines as one unit of work; returns True only if the update,
    ''' the lines save and the commit all succeed.
    ''' </summary>
    Public Shared Function UpdateRMS_StorageUnit(ByVal typRMS_StorageUnit As DBStructure.cls_RMS_StorageUnit, ByVal typConnection As clsConnectionVars) As Boolean
        Const strERROR_DESCRIPTION As String = "Could not Update the database"
        Dim bReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            ' The transaction must be open before both the unit statement and the lines save, so
            ' that one rollback undoes them together.
            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Update_RMS_StorageUnit(typRMS_StorageUnit, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)

            If bReturn = True Then
                ' Lines are only saved once the unit row has been written; if they fail, the
                ' rollback below also undoes the unit update.
                bReturn = DBStructure.clsRMS_StorageUnitLines.SaveRMS_StorageUnitLines(typRMS_StorageUnit, typConnection)
            End If

            If bReturn Then
                ' The commit result replaces bReturn, so a failed commit also takes the rollback
                ' and error-report path.
                bReturn = typConnection.dbcConnector.CommitTransaction
            End If

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

#End Region

#End Region

#Region "Insert"
    ''' <summary>
    ''' Same flow as UpdateRMS_StorageUnit, but adds a new row and assigns the database-generated ID
    ''' to the passed object.
    ''' </summary>
    Public Shared Function InsertRMS_StorageUnit(ByVal typRMS_StorageUnit As DBStructure.cls_RMS_StorageUnit, ByVal typConnection As clsConnectionVars) As Boolean
        Const strERROR_DESCRIPTION As String = "Could not insert into the database"
        Dim bReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            strSQL = GetSQL_Insert_RMS_StorageUnit(typRMS_StorageUnit, typConnection)
            bReturn = typConnection.dbcConnector.ExecTransaction(strSQL)
            If bReturn = True Then
                ' Identity is read straight after the insert and stored on the object, so
                ' SaveRMS_StorageUnitLines, which receives that object, sees the new ID. The
                ' object keeps this ID even if the transaction is later rolled back.
                typRMS_StorageUnit.ID = typConnection.dbcConnector.Identity

                bReturn = DBStructure.clsRMS_StorageUnitLines.SaveRMS_StorageUnitLines(typRMS_StorageUnit, typConnection)
            End If

            If bReturn Then bReturn = typConnection.dbcConnector.CommitTransaction

            If Not bReturn Then
                typConnection.dbcConnector.RollbackTransaction
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

#End Region

#Region "SQL Statements"

#Region "Insert"
    ''' <summary>
    ''' The column list and the VALUES list are matched by position, so any column added or moved
    ''' must change both in the same place. ID is left out because the database generates it.
    ''' </summary>
    Public Shared Function GetSQL_Insert_RMS_StorageUnit(ByVal typRMS_StorageUnit As DBStructure.cls_RMS_StorageUnit, ByVal typConnection As clsConnectionVars) As String
        Const strERROR_DESCRIPTION As String = "Could not insert into the database"
        Dim strReturn As String = ""

        Try
            With typRMS_StorageUnit
                strReturn = " INSERT INTO [RMS_StorageUnit] "
                strReturn &= " ( "
                strReturn &= "  [Code] "
                strReturn &= ", [Description] "
                strReturn &= ", [WarehouseID] "
                strReturn &= ", [LocalPort] "
                strReturn &= ", [RemoteIPAddress] "
                strReturn &= ", [RemotePort] "
                strReturn &= ", [Carriages] "
                strReturn &= ", [Notes] "
                strReturn &= ", [Active] "
                strReturn &= ", [LastUpdated] "
                strReturn &= ", [LastUpdatedBy] "
                strReturn &= ", [Split] "
                strReturn &= ", [StartCarriage] "
                strReturn &= ", [LockedCount] "
                strReturn &= ", [CarriageLocked] "
                strReturn &= ", [AisleOpen] "
                strReturn &= ", [ConnectionMessage] "
                strReturn &= ", [SecureUnit] "
                strReturn &= " ) "
                strReturn &= " VALUES "
                strReturn &= " ( "
                ' Text fields go through Str2SQL; numeric fields are concatenated as their plain
                ' string form, and YesNoType fields as their integer value via CInt.
                strReturn &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                strReturn &= ", " & .WarehouseID
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.LocalPort)
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.RemoteIPAddress)
                strReturn &= ", " & .RemotePort
                strReturn &= ", " & .Carriages
                strReturn &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                strReturn &= ", " & CInt(.Active)
                ' The server clock fills LastUpdated, so any LastUpdated value on the object is
                ' ignored on insert.
                strReturn &= ", getdate() " 'LastUpdated
                strReturn &= ", " & .LastUpdatedBy
                strReturn &= ", " & CInt(.Split)
                strReturn &= ", " & .StartCarriage
                strReturn &= ", " & .LockedCount
                strReturn &= ", " & .CarriageLocked
                strReturn &= ", " & .AisleOpen
                strReturn &= ", " & CInt(.ConnectionMessage)
                strReturn &= ", " & CInt(.SecureUnit)
                strReturn &= " ) "
            End With
        Catch ex As Exception
            ' On failure the caller receives a call to LogCriticalError named after this method
            ' instead of a half-built statement, so executing it logs the problem rather than
            ' changing RMS_StorageUnit.
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' Builds an UPDATE that rewrites every column except ID, keyed on the object's ID. An ID of 0
    ''' only matches a row if one exists with ID 0, so the statement otherwise changes nothing.
    ''' </summary>
    Public Shared Function GetSQL_Update_RMS_StorageUnit(ByVal typRMS_StorageUnit As DBStructure.cls_RMS_StorageUnit, ByVal typConnection As clsConnectionVars) As String
        Const strERROR_DESCRIPTION As String = "Could not Update the database"
        Dim strReturn As String = ""

        Try
            With typRMS_StorageUnit
                strReturn = " UPDATE [RMS_StorageUnit] "
                strReturn &= " SET "
                strReturn &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                strReturn &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strReturn &= ", [WarehouseID] = " & .WarehouseID
                strReturn &= ", [LocalPort] = " & typConnection.dbcConnector.Str2SQL(.LocalPort)
                strReturn &= ", [RemoteIPAddress] = " & typConnection.dbcConnector.Str2SQL(.RemoteIPAddress)
                strReturn &= ", [RemotePort] = " & .RemotePort
                strReturn &= ", [Carriages] = " & .Carriages
                strReturn &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                strReturn &= ", [Active] = " & CInt(.Active)
                ' As on insert, LastUpdated is always set from getdate() on the server, not from
                ' the object.
                strReturn &= ", [LastUpdated] = getdate() "
                strReturn &= ", [LastUpdatedBy] = " & .LastUpdatedBy
                strReturn &= ", [Split] = " & CInt(.Split)
                strReturn &= ", [StartCarriage] = " & .StartCarriage
                strReturn &= ", [LockedCount] = " & .LockedCount
                strReturn &= ", [CarriageLocked] = " & .CarriageLocked
                strReturn &= ", [AisleOpen] = " & .AisleOpen
                strReturn &= ", [ConnectionMessage] = " & CInt(.ConnectionMessage)
                strReturn &= ", [SecureUnit] = " & CInt(.SecureUnit)
                strReturn &= " WHERE "
                strReturn &= " [ID] "
                strReturn &= " = "
                ' For ID 42 the statement ends with " WHERE  [ID]  = 42".
                strReturn &= .ID
            End With
        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' Only builds the DELETE text for the object's ID; nothing in this class executes it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_RMS_StorageUnit(ByVal typRMS_StorageUnit As DBStructure.cls_RMS_StorageUnit, ByVal typConnection As clsConnectionVars) As String
        Const strERROR_DESCRIPTION As String = "Could not Delete from the database"
        Dim strReturn As String = ""

        Try
            strReturn = " DELETE [RMS_StorageUnit] "
            strReturn &= " WHERE "
            strReturn &= " [ID] = " & typRMS_StorageUnit.ID
        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function
#End Region

#Region "Select"
    ''' <summary>
    ''' sCondition is appended unchanged after the FROM clause, so it must be valid SQL such as "
    ''' WHERE [ID] = 5" or an ORDER BY. An empty condition selects every row.
    ''' Populate_RMS_StorageUnit reads these columns by name, so each name here must match the names
    ''' it uses.
    ''' </summary>
    Public Shared Function GetSQL_RMS_StorageUnit(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Const strERROR_DESCRIPTION As String = "Could not Select from the database"
        Dim strReturn As String = ""

        Try
            'start with the select statement
            strReturn = " SELECT "
            strReturn &= "  [ID] "
            strReturn &= ", [Code] "
            strReturn &= ", [Description] "
            strReturn &= ", [WarehouseID] "
            strReturn &= ", [LocalPort] "
            strReturn &= ", [RemoteIPAddress] "
            strReturn &= ", [RemotePort] "
            strReturn &= ", [Carriages] "
            strReturn &= ", [Notes] "
            strReturn &= ", [Active] "
            strReturn &= ", [LastUpdated] "
            strReturn &= ", [LastUpdatedBy] "
            strReturn &= ", [Split] "
            strReturn &= ", [StartCarriage] "
            strReturn &= ", [LockedCount] "
            strReturn &= ", [CarriageLocked] "
            strReturn &= ", [AisleOpen] "
            strReturn &= ", [ConnectionMessage] "
            strReturn &= ", [SecureUnit] "

            'add the rest
            strReturn &= " FROM [RMS_StorageUnit] "
            strReturn &= sCondition
        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function
#End Region

    ''' <summary>
    ''' Builds an UPDATE that sets AisleOpen to -1 and clears LockedCount and CarriageLocked for one
    ''' unit ID. The vbCrLf breaks only split the text across lines and do not change the statement.
    ''' </summary>
    Public Shared Function GetSQL_UnlockStorageUnit(ByVal lStorageUnitID As Long, typConnection As clsConnectionVars) As String
        Const strERROR_DESCRIPTION As String = "Could not unlock from the database"
        Dim strReturn As String = ""

        Try
            strReturn = " UPDATE [RMS_StorageUnit] " & vbCrLf
            strReturn &= " SET "
            strReturn &= "  [AisleOpen] = -1 " & vbCrLf
            strReturn &= ", [LockedCount] = 0 " & vbCrLf
            strReturn &= ", [CarriageLocked] = 0 " & vbCrLf
            strReturn &= " WHERE [ID] = " & lStorageUnitID & vbCrLf
        Catch ex As Exception
            strReturn = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strReturn
    End Function


#End Region

#End Region

#Region "Helper Functions"

#Region "Current Record"
    ''' <summary>
    ''' Turns an ID into a search clause and defers to the clause overload. For ID 42 the clause is
    ''' " WHERE [ID] = 42". A missing ID gives back an object with default fields.
    ''' </summary>
    Public Shared Function GetRMS_StorageUnit(ByVal lRMS_StorageUnitID As Long, ByVal typConnection As clsConnectionVars) As DBStructure.cls_RMS_StorageUnit
        Dim typRMS_StorageUnit As New DBStructure.cls_RMS_StorageUnit

        Try
            typRMS_StorageUnit = GetRMS_StorageUnit(" WHERE [ID] = " & lRMS_StorageUnitID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRMS_StorageUnit
    End Function
#End Region

#Region "Search Clause"
    ''' <summary>
    ''' Runs the SELECT with the given clause and populates only the first row, since
    ''' Populate_RMS_StorageUnit is called without lRow. Any further rows the clause matches are
    ''' ignored.
    ''' </summary>
    Public Shared Function GetRMS_StorageUnit(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As DBStructure.cls_RMS_StorageUnit
        Const strERROR_DESCRIPTION As String = "Could not Populate the database"
        Dim dtsDataset As DataSet
        Dim strSQL As String = ""
        Dim typRMS_StorageUnit As New DBStructure.cls_RMS_StorageUnit

        Try
            strSQL = GetSQL_RMS_StorageUnit(typConnection, sSearchClause)

            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            typRMS_StorageUnit = Populate_RMS_StorageUnit(dtsDataset, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRMS_StorageUnit
    End Function
#End Region

    ''' <summary>
    ''' Instance method required by AdvancedTextBox.iGetDetails. It passes the ByRef ID, code and
    ''' description straight to clsCommonFunctions.GetDetail with this table and its Code and
    ''' Description columns. sSearch1 and sSearch2 are not passed on. Errors are reported with an
    ''' exclamation style, and the method then returns False.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, _
                               ByRef sCode As String, _
                               ByRef sDescription As String, _
                               ByVal sSearch1 As String, _
                               ByVal sSearch2 As String, _
                               ByVal eSearch As AdvancedTextBox.eSearchField, _
                               ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Return clsCommonFunctions.GetDetail(lID, sCode, sDescription, eSearch, "RMS_StorageUnit", "Code", "Description", False, "", chlHandler, "")
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Returns True when some other row already uses sCode. Rows whose ID equals lExistID are
    ''' excluded, so passing the record's own ID lets an edited unit keep its code without matching
    ''' itself. For a new record, an ID no row uses checks every row.
    ''' </summary>
    Public Shared Function IsExist_StorageUnit(ByVal sCode As String, ByVal lExistID As Long, typConnection As clsConnectionVars) As Boolean
        Const strERROR_DESCRIPTION As String = "Could not check if record exists"
        Dim strSQL As String = ""
        Dim dtsDataset As DataSet

        Try
            ' sCode goes through Str2SQL while lExistID is concatenated as a number. Code "A1"
            ' with lExistID 7 yields " WHERE Code = " plus Str2SQL("A1") plus " AND ID <> 7".
            strSQL = GetSQL_RMS_StorageUnit(typConnection, " WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND ID <> " & lExistID)
            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                ' A connector error is reported, and control then falls through to the final
                ' Return False, so it reads the same as "no duplicate".
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False
    End Function

#Region "Static transaction"
    ''' <summary>
    ''' Runs the unlock statement through clsCommonFunctions.CompleteTransaction rather than
    ''' managing the transaction here. A False result is reported using the connector's last
    ''' exception and is passed back to the caller.
    ''' </summary>
    Public Shared Function UnlockStorageUnit(ByVal lStorageUnitID As Long, typConnection As clsConnectionVars) As Boolean
        Const strERROR_DESCRIPTION As String = "Could not unlock database"
        Dim bReturn As Boolean = False

        Try
            Dim strSQL As String = ""

            strSQL = GetSQL_UnlockStorageUnit(lStorageUnitID, typConnection)
            bReturn = clsCommonFunctions.CompleteTransaction(typConnection, strSQL)

            If Not bReturn Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bReturn
    End Function

#End Region

#End Region

#End Region

End Class

''' <summary>
''' Field-only holder for a pick or putaway record; its type and status fields use the
''' eRMS_PickPutawayType and eRMS_PickPutawayStatus enums from ICS_Enums, and no code in this file
''' reads or writes it.
''' </summary>
Public Class cls_RMS_PickPutaway
    Public ID As Long
    Public RecordID As Long
    Public PickPutAwayType As eRMS_PickPutawayType
    Public PickTypeID As Long
    Public Status As eRMS_PickPutawayStatus
    Public RecStatusID As Long
End Class
