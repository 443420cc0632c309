''' <summary>
''' Builds SQL text for the PickupDeliveryArea_ML table and saves one area's per-language text
''' columns. Update_PickupDeliveryArea_ML first calls IsExist_PickupDeliveryArea_ML, which builds a
''' SELECT through GetSQL_PickupDeliveryArea_ML and checks whether the returned dataset is empty.
''' Depending on that answer, it takes the UPDATE or the INSERT builder and runs the text through
''' ExecTransaction. Every builder and the existence check read the language from
''' typConnection.chlHandler.Language.CurrentLanguageID, so the language in force at save time
''' decides which row is matched or created. Problems are reported through chlHandler.Err_Handler
''' rather than thrown to the caller.
''' </summary>
Public Class clsPickupDeliveryArea_ML

    ''' <summary>
    ''' Builds an INSERT for the current language; the area's own ID goes into
    ''' [PickupDeliveryAreaID], and the table's [ID] column is not in the column list.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PickupDeliveryArea_ML(ByVal typPickupDeliveryArea As cls_PickupDeliveryArea,
                                                               ByVal typConnection As clsConnectionVars) As [String]
        Dim sSQL As [String] = ""
        Try
            With typPickupDeliveryArea

                ' An empty Code is reported and an empty string is returned instead of SQL, so no
                ' partial statement leaves this method.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " INSERT INTO [PickupDeliveryArea_ML] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Description] "
                sSQL &= ", [Notes] "
                sSQL &= ", [UserDef1] "
                sSQL &= ", [UserDef2] "
                sSQL &= ", [UserDef3] "
                sSQL &= ", [UserDef4] "
                sSQL &= ", [PickupDeliveryAreaID] "
                sSQL &= ", [LanguageID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' Text columns go through Str2SQL before concatenation, while the two ID values
                ' below are appended as plain numbers.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                ' Example: area ID 42 with current language 3 ends the statement with ", 42, 3 )".
                sSQL &= ", " & .ID
                sSQL &= ", " & typConnection.chlHandler.Language.CurrentLanguageID
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' On an exception, the caller gets an EXEC LogCriticalError statement naming this
            ' method, so Update_PickupDeliveryArea_ML would execute that call in place of the
            ' insert.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column, including the two key columns set to the same
    ''' values the WHERE clause matches on.
    ''' </summary>
    Public Shared Function GetSQL_Update_PickupDeliveryArea_ML(ByVal typPickupDeliveryArea As cls_PickupDeliveryArea,
                                                               ByVal typConnection As clsConnectionVars) As [String]
        Dim sSQL As [String] = ""
        Try
            With typPickupDeliveryArea

                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                                                         "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSQL
                End If

                sSQL = " UPDATE [PickupDeliveryArea_ML] "
                sSQL &= " SET "
                sSQL &= " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
                sSQL &= " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & ", "
                sSQL &= " [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes) & ", "
                sSQL &= " [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1) & ", "
                sSQL &= " [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2) & ", "
                sSQL &= " [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3) & ", "
                sSQL &= " [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4) & ", "
                sSQL &= " [PickupDeliveryAreaID] = " & .ID & ", "
                sSQL &= " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & " "
                ' Example: area ID 42 and language 3 give "WHERE [PickupDeliveryAreaID] = 42 AND
                ' [LanguageID] = 3", so other languages' rows for the area are untouched.
                sSQL &= " WHERE "
                sSQL &= " [PickupDeliveryAreaID] "
                sSQL &= " = "
                sSQL &= .ID
                sSQL &= " AND "
                sSQL &= " [LanguageID] = "
                sSQL &= typConnection.chlHandler.Language.CurrentLanguageID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must start with a space and its
    ''' own keyword; an empty condition selects all rows for all languages.
    ''' </summary>
    Public Shared Function GetSQL_PickupDeliveryArea_ML(ByVal sCondition As [String],
                                                        ByVal typConnection As clsConnectionVars) As [String]
        Dim sSQL As [String] = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Description] "
            sSQL &= ", [Notes] "
            sSQL &= ", [UserDef1] "
            sSQL &= ", [UserDef2] "
            sSQL &= ", [UserDef3] "
            sSQL &= ", [UserDef4] "
            sSQL &= ", [PickupDeliveryAreaID] "
            sSQL &= ", [LanguageID] "
            sSQL &= " FROM [PickupDeliveryArea_ML] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Returns True only when the generated statement executes successfully; every other path
    ''' leaves the result False.
    ''' </summary>
    Public Shared Function Update_PickupDeliveryArea_ML(ByVal typPickupDeliveryArea As cls_PickupDeliveryArea,
                                                        ByVal typConnection As clsConnectionVars) As [Boolean]
        Update_PickupDeliveryArea_ML = False

        Try
            Dim sSQL As [String] = ""

            ' IsExist returns False on a query error as well as on no match, so a failed lookup
            ' leads to an INSERT attempt.
            If IsExist_PickupDeliveryArea_ML(typPickupDeliveryArea.ID, typConnection.chlHandler.Language.CurrentLanguageID, typConnection) Then
                sSQL = GetSQL_Update_PickupDeliveryArea_ML(typPickupDeliveryArea, typConnection)
            Else
                sSQL = GetSQL_Insert_PickupDeliveryArea_ML(typPickupDeliveryArea, typConnection)
            End If
            If typConnection.dbcConnector.ExecTransaction(sSQL) Then
                Update_PickupDeliveryArea_ML = True
                Exit Function
            Else
                ' A failed execution is reported with the connector's last error and the function
                ' returns False.
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                                                     typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            Update_PickupDeliveryArea_ML = False
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when a row exists for this area ID and language ID pair.
    ''' </summary>
    Public Shared Function IsExist_PickupDeliveryArea_ML(ByVal lPickupDeliveryAreaID As Int64, ByVal iLanguageID As Int32,
                                                         ByVal typConnection As clsConnectionVars) As [Boolean]
        IsExist_PickupDeliveryArea_ML = False

        Try
            Dim sSQL As [String] = ""
            Dim dtsTable As DataSet = Nothing
            ' The condition begins with a space so it joins cleanly after "FROM
            ' [PickupDeliveryArea_ML]".
            sSQL = GetSQL_PickupDeliveryArea_ML(" WHERE [PickupDeliveryAreaID] = " & lPickupDeliveryAreaID & " AND [LanguageID] = " & iLanguageID,
                                                typConnection)

            dtsTable = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A result that is not empty (No) means the row exists; empty (Yes) or an error gives
            ' False, and any other value falls through to the initial False.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTable)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name,
                                                         typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.YesNoType.No
                    Return True
                Case DBConnector.YesNoType.Yes
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
