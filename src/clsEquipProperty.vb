''' <summary>
''' Maps rows of the FML_EquipProperty table to cls_FML_EquipProperty objects and back by building
''' SQL text and running it through the connector held in clsConnectionVars. Reads go from
''' GetFML_EquipProperty to GetSQL_FML_EquipProperty, then GetDataSet, then
''' Populate_FML_EquipProperty, which fills the object from one row. Writes go from Insert or Update
''' to the matching GetSQL builder and then ExecSQL. SaveEquipProperty ties these together: it
''' stamps the set from its equipment, chooses update or insert through IsExist_EquipProperty, reads
''' back the new key after an insert, and only then hands the set to
''' clsEquipPropertyLine.SaveEquipPropertyLines. Each method catches exceptions, reports them
''' through chlHandler.Err_Handler, and then returns a default object, False or fallback SQL.
''' </summary>
Public Class clsEquipProperty

    '=======================================================================
    ' Populate a cls_FML_EquipProperty Object from the passed Dataset
    '=======================================================================
    Public Shared Function Populate_FML_EquipProperty(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_EquipProperty

        ' Created before the Try so the caller still gets an object when the result set is empty
        ' or an error occurs; it then keeps its defaults: zero IDs and Date fields at their
        ' default value.
        Dim typFML_EquipProperty As New cls_FML_EquipProperty
        Try
            ' Only the False outcome reads a row. True has no Case, so it falls through and leaves
            ' the defaults. Error is reported with the connector's stored exception.
            Dim teResult As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case teResult
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case DBConnector.TrueFalseErrorType.False
                    ' lRow must be a valid row index; a value past the last row throws, and the
                    ' Catch reports it and returns the object unfilled.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Columns are read by name, so the column order in
                        ' GetSQL_FML_EquipProperty does not matter here. A DBNull in any non-date
                        ' column fails the conversion and jumps to the Catch, keeping only the
                        ' fields already set.
                        typFML_EquipProperty.ID = .Item("ID")
                        typFML_EquipProperty.EquipmentID = .Item("EquipmentID")
                        typFML_EquipProperty.PropertySetID = .Item("PropertySetID")
                        typFML_EquipProperty.EnteredByID = .Item("EnteredByID")
                        ' Only the two dates are checked for DBNull; a null date leaves the field
                        ' at the Date default, midnight on 1 January 0001.
                        If Not IsDBNull(.Item("EnteredDate")) Then typFML_EquipProperty.EnteredDate = .Item("EnteredDate")
                        If Not IsDBNull(.Item("UpdatedDate")) Then typFML_EquipProperty.UpdatedDate = .Item("UpdatedDate")
                        typFML_EquipProperty.UpdatedByID = .Item("UpdatedByID")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typFML_EquipProperty
    End Function

    '=======================================================================
    ' Update a EquipProperty
    '=======================================================================
    Public Shared Function UpdateFML_EquipProperty(ByVal typFML_EquipProperty As cls_FML_EquipProperty, _
                                    ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            ' If the builder hit an exception, it returns the EXEC LogCriticalError text instead,
            ' so ExecSQL then runs that call rather than an update.
            sSQL = GetSQL_Update_FML_EquipProperty(typFML_EquipProperty, typConnection)
            ' ExecSQL reports success as a Boolean; on False the connector's stored exception goes
            ' to Err_Handler, and False is returned to the caller.
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bResult
    End Function

    '=======================================================================
    ' Insert a cls_FML_EquipProperty object
    '=======================================================================
    Public Shared Function InsertFML_EquipProperty(ByVal typFML_EquipProperty As cls_FML_EquipProperty, _
                                    ByVal typConnection As clsConnectionVars) As Boolean

        Dim bResult As Boolean = False
        Try
            Dim sSQL As String = ""

            ' Same flow as the update. The new row's key is not returned here; SaveEquipProperty
            ' reads it afterwards with Identity().
            sSQL = GetSQL_Insert_FML_EquipProperty(typFML_EquipProperty, typConnection)
            bResult = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bResult Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bResult
    End Function

    '=======================================================================
    ' Returns SQL Insert statement for EquipProperty
    '=======================================================================
    Public Shared Function GetSQL_Insert_FML_EquipProperty(ByVal typFML_EquipProperty As cls_FML_EquipProperty, _
                                    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_EquipProperty
                ' ID is not in the column list, so the row's key comes from the database and is
                ' read back afterwards through Identity().
                sSQL = " INSERT INTO [FML_EquipProperty] "
                sSQL &= " ( "
                sSQL &= "  [EquipmentID] "
                sSQL &= ", [PropertySetID] "
                sSQL &= ", [EnteredByID] "
                sSQL &= ", [EnteredDate] "
                sSQL &= ", [UpdatedDate] "
                sSQL &= ", [UpdatedByID] "
                sSQL &= " ) "

                sSQL &= " VALUES "
                sSQL &= " ( "

                ' Values are concatenated in the same order as the column list above. Example:
                ' EquipmentID 7, PropertySetID 3, EnteredByID 5 and UpdatedByID 0 give VALUES ( 7,
                ' 3, 5, <date>, <date>, 0 ), with the dates formatted by Date2SQL.
                sSQL &= "  " & .EquipmentID
                sSQL &= ", " & .PropertySetID
                sSQL &= ", " & .EnteredByID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.UpdatedDate)
                sSQL &= ", " & .UpdatedByID

                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On any exception the partly built text is dropped and replaced by a call to
            ' LogCriticalError named after this method, so a caller that executes the returned
            ' string runs that call instead.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    '=======================================================================
    ' Returns SQL Update statement for Update EquipProperty
    '=======================================================================
    Public Shared Function GetSQL_Update_FML_EquipProperty(ByVal typFML_EquipProperty As cls_FML_EquipProperty, _
                                    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_EquipProperty
                ' All columns except ID are written from the object's current fields, so the
                ' object must hold the full row, for instance as loaded by GetFML_EquipProperty,
                ' or stored values are replaced by defaults.
                sSQL = " UPDATE [FML_EquipProperty] "

                sSQL &= " SET "
                sSQL &= "  [EquipmentID] = " & .EquipmentID
                sSQL &= ", [PropertySetID] = " & .PropertySetID
                sSQL &= ", [EnteredByID] = " & .EnteredByID
                sSQL &= ", [EnteredDate] = " & typConnection.dbcConnector.Date2SQL(.EnteredDate)
                sSQL &= ", [UpdatedDate] = " & typConnection.dbcConnector.Date2SQL(.UpdatedDate)
                sSQL &= ", [UpdatedByID] = " & .UpdatedByID

                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The row is matched on ID alone. Example: ID 42 ends the text with " WHERE  [ID]
                ' = 42".
                sSQL &= .ID

            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    '=======================================================================
    ' Returns SQL Delete statement for Delete EquipProperty
    '=======================================================================
    Public Shared Function GetSQL_Delete_FML_EquipProperty(ByVal typFML_EquipProperty As cls_FML_EquipProperty, _
                                    ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            ' Only builds the text. It removes the header row by ID; lines in
            ' FML_EquipPropertyLine are not touched by this statement.
            sSQL = " DELETE [FML_EquipProperty] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFML_EquipProperty.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    '=======================================================================
    ' Returns SQL for EquipProperty
    '=======================================================================
    Public Shared Function GetSQL_FML_EquipProperty(ByVal typConnection As clsConnectionVars, _
                            Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            '01 - ID
            sSQL &= "  [ID] "
            '02 - EquipmentID
            sSQL &= ", [EquipmentID] "
            '03 - PropertySetID
            sSQL &= ", [PropertySetID] "
            '04 - EnteredByID
            sSQL &= ", [EnteredByID] "
            '05 - EnteredDate
            sSQL &= ", [EnteredDate] "
            '06 - UpdatedDate
            sSQL &= ", [UpdatedDate] "
            '07 - UpdatedByID
            sSQL &= ", [UpdatedByID] "
            sSQL &= " FROM [FML_EquipProperty] "
            ' sCondition is appended verbatim, so it needs its own leading space and keyword, e.g.
            ' " WHERE [ID] = 42". The default empty string selects every row of the table.
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    '=======================================================================
    ' Returns a cls_FML_EquipProperty, using one field
    '=======================================================================
    Public Shared Function GetFML_EquipProperty(ByVal lFML_EquipPropertyID As Long, _
                                             ByVal typConnection As clsConnectionVars) As cls_FML_EquipProperty

        Dim typFML_EquipProperty As New cls_FML_EquipProperty
        Try

            ' Example: 42 becomes " WHERE [ID] = 42", which is passed to the String overload
            ' because the argument is now a String.
            typFML_EquipProperty = GetFML_EquipProperty(" WHERE [ID] = " & lFML_EquipPropertyID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typFML_EquipProperty

    End Function

    '=======================================================================
    ' Returns a cls_FML_EquipProperty, using the passed condition
    '=======================================================================
    Public Shared Function GetFML_EquipProperty(sSearchClause As String, _
                            typConnection As clsConnectionVars) As cls_FML_EquipProperty

        Dim typEquipProperty As New cls_FML_EquipProperty
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_FML_EquipProperty(typConnection, sSearchClause)
            ' Populate is told to read row 0, so when the condition matches several rows only the
            ' first one returned is used. With no match, the result is a fresh default object.
            typEquipProperty = clsEquipProperty.Populate_FML_EquipProperty(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typEquipProperty
    End Function

    '=======================================================================
    ' Check if the specified ID exists for  the EquipProperty table
    '=======================================================================
    Public Shared Function IsExist_EquipProperty(ByRef typEquipProperty As cls_FML_EquipProperty, _
                            typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""

            With typEquipProperty
                ' Existence is judged by ID alone. The EquipmentID and PropertySetID that
                ' SaveEquipProperty sets take no part in the lookup.
                sCondition = " WHERE [ID] = " & .ID
            End With

            sSQL = GetSQL_FML_EquipProperty(typConnection, sCondition)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' The Error case is reported and then falls out of the Select to the final Return
            ' False, so a failed query looks the same to the caller as a missing row.
            Dim teResult As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            Select Case teResult
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                Case DBConnector.TrueFalseErrorType.False
                    typEquipProperty.ID = dtsDataset.Tables(0).Rows(0).Item("ID")
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False

    End Function

    '=======================================================================
    ' Save EquipProperty
    '=======================================================================
    Public Shared Function SaveEquipProperty(typEquip As cls_FML_Equipment, _
                                              typConnection As clsConnectionVars, _
                                              Optional bInTransaction As Boolean = False) As Boolean
        Dim bResult As Boolean = False
        Try
            ' Both keys are copied from the equipment before the existence check, so either the
            ' insert or the update writes the current parent. typEquip.ID is written as-is and
            ' must already hold the equipment's key.
            typEquip._Properties.EquipmentID = typEquip.ID
            typEquip._Properties.PropertySetID = typEquip.GeneralPropSetID

            ' True leads to an update. False, whether from a missing row or a failed lookup, leads
            ' to an insert.
            If IsExist_EquipProperty(typEquip._Properties, typConnection) Then 'This SET already exists

                ' An update stamps only the Updated fields, with the handler's UserID and the
                ' local clock. EnteredByID and EnteredDate are written back exactly as the object
                ' holds them.
                typEquip._Properties.UpdatedByID = typConnection.chlHandler.UserID
                typEquip._Properties.UpdatedDate = Now()
                bResult = UpdateFML_EquipProperty(typEquip._Properties, typConnection)

            Else 'This is a brand new SET

                ' A new set stamps only the Entered fields. UpdatedByID and UpdatedDate go into
                ' the insert with whatever they hold, which is the default if they were never set.
                typEquip._Properties.EnteredByID = typConnection.chlHandler.UserID
                typEquip._Properties.EnteredDate = Now()
                bResult = InsertFML_EquipProperty(typEquip._Properties, typConnection)
                ' Identity() is called only when the insert succeeded; otherwise the lines are
                ' skipped because bResult is False. The ID must be set before the lines are saved,
                ' since each line is stamped with it.
                If bResult Then typEquip._Properties.ID = typConnection.dbcConnector.Identity()

            End If

            ' Lines are saved only after the header write succeeded. The header runs through
            ' ExecSQL before SaveEquipPropertyLines opens its transaction, so that transaction's
            ' rollback does not undo the header.
            If bResult Then
                bResult = clsEquipPropertyLine.SaveEquipPropertyLines(typEquip._Properties, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' True only when the header write and the whole line save, including its commit, both
        ' succeeded.
        Return bResult
    End Function

End Class
