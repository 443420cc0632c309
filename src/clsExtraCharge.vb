' Maps ExtraCharge rows to cls_ExtraCharge objects and builds the SQL that reads, inserts, updates
' and deletes them. Most reads build a SELECT string, run it through dbcConnector.GetDataSet and
' hand the result to Populate_ExtraCharge, which fills only from the first table's first row.
' Reads come in two flavours: the GetSQL_ExtraCharge path takes Code and Description from
' GetSQL_MLField for the current language, and the _Condition and _Code path reads the base table
' as stored. Writes pick between a full update and a non-multilingual one from the language
' settings, then write the translation through clsExtraCharge_ML. Errors go to
' chlHandler.Err_Handler, and callers get a default object, False or 0 rather than an exception.
Imports System.Reflection
Imports CentralHandlerLibrary
Imports DBConnector
Imports AdvancedTextBox

''' <summary>
''' All data access is through Shared members that take a clsConnectionVars. GetDetails is the only
''' instance member, and it exists for the iGetDetails lookup contract.
''' </summary>
Public Class clsExtraCharge
    Implements iGetDetails
#Region "Populate"

    '''<summary>Populate cls_ExtraCharge with data from a DataRow</summary>
    Public Shared Function Populate_ExtraCharge(ByVal dtrRow As DataRow, _
                                       ByVal typConnection As clsConnectionVars) As cls_ExtraCharge

        ' Created up front so every exit returns an object. If nothing is read, it keeps the
        ' default values from its constructor.
        Dim typReturn As New cls_ExtraCharge()
        Try

            ' DatasetIsEmpty returns one of three states. False means there is data to copy, True
            ' means nothing is copied, and Error is reported through GetErrorException.
            Dim chkDatasetIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtrRow.Table.DataSet)
            If chkDatasetIsEmpty <> TrueFalseErrorType.Error Then
                If chkDatasetIsEmpty = TrueFalseErrorType.False Then
                    With dtrRow
                        ' These conversions run in order. If one column is DBNull or has the wrong
                        ' type, the exception skips the rest, and the fields set before it keep
                        ' their values in the returned object.
                        typReturn.ID = CLng(.Item("ID"))
                        typReturn.Code = .Item("Code").ToString()
                        typReturn.Description = .Item("Description").ToString()
                        typReturn.GLAccountID = CLng(.Item("GLAccountID"))
                        typReturn.TypeID = CLng(.Item("TypeID"))
                        ' LastUpdated is the only column checked for DBNull, so a NULL here leaves
                        ' the property at its default.
                        If IsDBNull(.Item("LastUpdated")) = False Then typReturn.LastUpdated = CDate(.Item("LastUpdated"))
                        typReturn.LastUpdatedUserID = CLng(.Item("LastUpdatedUserID"))
                        typReturn.Active = CType(.Item("Active"), YesNoType)
                        typReturn.NonEditable = CType(.Item("NonEditable"), YesNoType)
                        typReturn.ApplyFuelLevy = CType(.Item("ApplyFuelLevy"), YesNoType)
                        typReturn.ApplyToMinimum = CType(.Item("ApplyToMinimum"), YesNoType)
                        ' Val over ToString turns NULL into 0, because DBNull.ToString gives an
                        ' empty string. For example, "12" gives 12 and a NULL gives 0.
                        typReturn.PricingCodePID = Val(.Item("PricingCodePID").ToString)
                        typReturn.UseCostCentreFlag = CType(.Item("UseCostCentreFlag"), YesNoType)
                        typReturn.ManualServiceFlag = CType(.Item("ManualServiceFlag"), YesNoType)
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn

    End Function

    '''<summary>Populate cls_ExtraCharge with data from a DataSet</summary>
    Public Shared Function Populate_ExtraCharge(ByVal dtsDataset As DataSet, _
                                       ByVal typConnection As clsConnectionVars, _
                                       Optional ByVal lRow As Long = 0) As cls_ExtraCharge

        Dim typReturn As New cls_ExtraCharge()
        Try

            ' A missing DataSet or an empty first table returns the default object without calling
            ' the DataRow overload.
            If dtsDataset Is Nothing OrElse dtsDataset.Tables(0).Rows.Count = 0 Then Return typReturn

            ' lRow defaults to the first row. An lRow past the last row throws, and the Catch
            ' below handles it, so the default object comes back.
            typReturn = Populate_ExtraCharge(dtsDataset.Tables(0).Rows(lRow), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn

    End Function

#End Region
#Region "Update - Insert"

    '''<summary>Update data in ExtraCharge with data from a cls_ExtraCharge object</summary>
    Public Shared Function UpdateExtraCharge(ByVal typExtraCharge As cls_ExtraCharge, _
                                        ByVal typConnection As clsConnectionVars) As Boolean

        ' False is the result on every path except a successful ExecSQL, together with a
        ' successful ML update when one is needed.
        UpdateExtraCharge = False

        Try

            Dim sSql As String = ""

            ' The full update, including Code and Description, runs when multilingual display is
            ' on or the user works in the default language. In any other language the base-table
            ' text is left alone by using the NonML SQL.
            If Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = True Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                sSql = GetSQL_Update_ExtraCharge(typExtraCharge, typConnection)
            Else
                sSql = GetSQL_Update_ExtraCharge_NonML(typExtraCharge, typConnection)
            End If

            UpdateExtraCharge = typConnection.dbcConnector.ExecSQL(sSql)
            If UpdateExtraCharge = True Then
                ' This test is the exact negation of the one above. So the ML update runs only
                ' after the NonML SQL succeeded, and its result replaces the return value.
                If Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = False And typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                    UpdateExtraCharge = clsExtraCharge_ML.Update_ExtraCharge_ML(typExtraCharge, typConnection)
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, _
                                      typConnection.dbcConnector.GetErrorException(), _
                                      MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    '''<summary>Insert data into ExtraCharge with data from a cls_ExtraCharge object</summary>
    '''<remarks>Assigns the new ID to cls_ExtraCharge object</remarks>
    Public Shared Function InsertExtraCharge(ByVal typExtraCharge As cls_ExtraCharge, _
                                        ByVal typConnection As clsConnectionVars) As Boolean

        ' The function returns False unless ExecSQL succeeds, so callers can use the result to
        ' know whether typExtraCharge.ID was replaced.
        InsertExtraCharge = False

        Try

            Dim sSql As String = ""

            sSql = GetSQL_Insert_ExtraCharge(typExtraCharge, typConnection)

            If typConnection.dbcConnector.ExecSQL(sSql) = True Then
                ' The new key comes from the connector's Identity call straight after the INSERT.
                ' The object passed in is changed in place, and on failure it keeps its old ID.
                typExtraCharge.ID = typConnection.dbcConnector.Identity()
                InsertExtraCharge = True
            Else
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, _
                                      typConnection.dbcConnector.GetErrorException(), _
                                      MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function

    ''''<summary>Build SQL clause to insert data into ExtraCharge with data from a cls_ExtraCharge object</summary>
    Public Shared Function GetSQL_Insert_ExtraCharge(ByVal typExtraCharge As cls_ExtraCharge, _
                                                    ByVal typConnection As clsConnectionVars) As String

        Dim sSql As String = ""
        Try
            With typExtraCharge
                ' Code and Description must be non-empty. If either is empty, the error is
                ' reported and an empty string is returned instead of an INSERT.
                If .Code = "" Then
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, "[Code] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If
                If .Description = "" Then
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, "[Description] cannot be empty.", MsgBoxStyle.Critical)
                    Return sSql
                End If

                ' The column list and the VALUES list below must stay in the same order, because
                ' values are matched to columns by position.
                sSql = " INSERT INTO [ExtraCharge] "
                sSql += " ( "
                sSql += "  [Code] "
                sSql += ", [Description] "
                sSql += ", [GLAccountID] "
                sSql += ", [TypeID] "
                sSql += ", [LastUpdated] "
                sSql += ", [LastUpdatedUserID] "
                sSql += ", [Active] "
                sSql += ", [NonEditable] "
                sSql += ", [ApplyFuelLevy] "
                sSql += ", [ApplyToMinimum] "
                sSql += ", [PricingCodePID] "
                sSql += ", [UseCostCentreFlag] "
                sSql += ", [ManualServiceFlag] "
                sSql += " ) "
                sSql += " VALUES "
                sSql += " ( "
                ' Text values go through Str2SQL, while numeric and enum values are added as plain
                ' text.
                sSql += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSql += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                sSql += ", " & .GLAccountID.ToString
                sSql += ", " & .TypeID.ToString
                ' The database clock sets LastUpdated, so the object's own LastUpdated value is
                ' never written.
                sSql += ", getdate() "
                sSql += ", " & .LastUpdatedUserID.ToString
                ' CInt writes each YesNoType flag as its numeric enum value.
                sSql += ", " & CInt(.Active).ToString
                sSql += ", " & CInt(.NonEditable).ToString
                sSql += ", " & CInt(.ApplyFuelLevy).ToString
                sSql += ", " & CInt(.ApplyToMinimum).ToString
                sSql += ", " & .PricingCodePID.ToString
                sSql += ", " & CInt(.UseCostCentreFlag).ToString
                sSql += ", " & CInt(.ManualServiceFlag).ToString
                sSql += " ) "
            End With

        Catch ex As Exception
            ' On an exception the method returns an EXEC of LogCriticalError naming this method.
            ' Whatever runs the string then calls that procedure instead of getting a partly built
            ' statement.
            sSql = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''''<summary>Build SQL clause to update data in ExtraCharge with data from a cls_ExtraCharge object</summary>
    Public Shared Function GetSQL_Update_ExtraCharge(ByVal typExtraCharge As cls_ExtraCharge, _
                                                ByVal typConnection As clsConnectionVars) As String

        Dim sSql As String = ""

        Try
            With typExtraCharge
                ' This overwrites every editable column, including Code and Description, on the
                ' row whose ID matches. LastUpdated is set by getdate(), not taken from the
                ' object.
                sSql = " UPDATE [ExtraCharge] "
                sSql += " SET "
                sSql += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSql += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                sSql += ", [GLAccountID] = " & .GLAccountID.ToString
                sSql += ", [TypeID] = " & .TypeID.ToString
                sSql += ", [NonEditable] = " & CInt(.NonEditable).ToString
                sSql += ", [ApplyFuelLevy] = " & CInt(.ApplyFuelLevy).ToString
                sSql += ", [ApplyToMinimum] = " & CInt(.ApplyToMinimum).ToString
                sSql += ", [PricingCodePID] = " & .PricingCodePID.ToString
                sSql += ", [UseCostCentreFlag] = " & CInt(.UseCostCentreFlag).ToString
                sSql += ", [ManualServiceFlag] = " & CInt(.ManualServiceFlag).ToString
                sSql += ", [Active] = " & CInt(.Active).ToString
                sSql += ", [LastUpdated] = getdate() "
                sSql += ", [LastUpdatedUserID] = " & .LastUpdatedUserID.ToString
                sSql += " WHERE "
                sSql += " [ID] "
                sSql += " = "
                sSql += .ID.ToString
            End With

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' This is the same UPDATE as GetSQL_Update_ExtraCharge without Code and Description.
    ''' UpdateExtraCharge uses it when text is edited in a non-default language, so the
    ''' base-language text is kept and the translation is stored by clsExtraCharge_ML.
    ''' </summary>
    Public Shared Function GetSQL_Update_ExtraCharge_NonML(ByVal typExtraCharge As cls_ExtraCharge, _
                                            ByVal typConnection As clsConnectionVars) As String

        Dim sSql As String = ""

        Try
            With typExtraCharge
                sSql = " UPDATE [ExtraCharge] "
                sSql += " SET "
                sSql += "  [GLAccountID] = " & .GLAccountID.ToString
                sSql += ", [TypeID] = " & .TypeID.ToString
                sSql += ", [NonEditable] = " & CInt(.NonEditable).ToString
                sSql += ", [ApplyFuelLevy] = " & CInt(.ApplyFuelLevy).ToString
                sSql += ", [ApplyToMinimum] = " & CInt(.ApplyToMinimum).ToString
                sSql += ", [PricingCodePID] = " & .PricingCodePID.ToString
                sSql += ", [UseCostCentreFlag] = " & CInt(.UseCostCentreFlag).ToString
                sSql += ", [ManualServiceFlag] = " & CInt(.ManualServiceFlag).ToString
                sSql += ", [Active] = " & CInt(.Active).ToString
                sSql += ", [LastUpdated] = getdate() "
                sSql += ", [LastUpdatedUserID] = " & .LastUpdatedUserID.ToString
                sSql += " WHERE "
                sSql += " [ID] "
                sSql += " = "
                sSql += .ID.ToString
            End With

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

#End Region
#Region "Delete"

    '''<summary>Build SQL clause to Delete data in ExtraCharge with data from a cls_ExtraCharge object</summary>
    Public Shared Function GetSQL_Delete_ExtraCharge(ByVal typExtraCharge As cls_ExtraCharge, _
                                                ByVal typConnection As clsConnectionVars) As String

        Dim sSql As String = ""

        Try

            ' This only builds the statement; it does not run it. The ID is joined into the string
            ' by implicit conversion, so ID 42 gives " DELETE [ExtraCharge]  WHERE  [ID] = 42".
            sSql = " DELETE [ExtraCharge] "
            sSql += " WHERE "
            sSql += " [ID] = " & typExtraCharge.ID

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

#End Region
#Region "Get"


    ''' <summary>
    ''' Builds a language-aware SELECT. sCondition is appended as given, so it must be a full clause
    ''' such as " WHERE [ID] = 5" or a JOIN followed by a WHERE.
    ''' </summary>
    Public Shared Function GetSQL_ExtraCharge(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        Dim sSql As String = ""

        Try

            ' The inner query is wrapped as a derived table aliased ExtraCharge. That lets
            ' sCondition refer to Code and Description as the columns GetSQL_MLField produced, and
            ' to plain names such as PricingCodePID.
            sSql = " SELECT * FROM ("
            sSql += " SELECT "
            sSql += "  [ExtraCharge].[ID] "
            sSql += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ExtraCharge", "ExtraCharge_ML", "Code")
            sSql += "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ExtraCharge", "ExtraCharge_ML", "Description")

            sSql += ", [ExtraCharge].[GLAccountID] "
            sSql += ", [ExtraCharge].[TypeID] "
            sSql += ", [ExtraCharge].[LastUpdated] "
            sSql += ", [ExtraCharge].[LastUpdatedUserID] "
            sSql += ", [ExtraCharge].[Active] "
            sSql += ", [ExtraCharge].[NonEditable] "
            sSql += ", [ExtraCharge].[ApplyFuelLevy] "
            sSql += ", [ExtraCharge].[ApplyToMinimum] "
            sSql += ", [ExtraCharge].[PricingCodePID] "
            sSql += ", [ExtraCharge].[UseCostCentreFlag] "
            sSql += ", [ExtraCharge].[ManualServiceFlag] "

            sSql += " FROM [ExtraCharge] "
            ' A LEFT JOIN keeps charges that have no ExtraCharge_ML row for the current language.
            ' The language filter sits in the ON clause rather than a WHERE, so those charges are
            ' not dropped.
            sSql += " LEFT JOIN [ExtraCharge_ML] ON [ExtraCharge_ML].[ExtraChargeID] = [ExtraCharge].[ID] "
            sSql += " AND [ExtraCharge_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSql += " ) AS [ExtraCharge] "
            sSql += sCondition

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function



    '''<summary>Build SQL clause to retrieve data from ExtraCharge for a particular Condition</summary>
    Public Shared Function GetSQL_ExtraCharge_Condition(ByVal sCondition As String, _
                                            ByVal typConnection As clsConnectionVars) As String

        Dim sSql As String = ""

        Try
            ' Reads the base table only, with no ML join. Code and Description here are the stored
            ' values whatever the current language.
            sSql = " SELECT "
            sSql += "  [ID] "
            sSql += ", [Code] "
            sSql += ", [Description] "
            sSql += ", [GLAccountID] "
            sSql += ", [TypeID] "
            sSql += ", [LastUpdated] "
            sSql += ", [LastUpdatedUserID] "
            sSql += ", [Active] "
            sSql += ", [NonEditable] "
            sSql += ", [ApplyFuelLevy] "
            sSql += ", [ApplyToMinimum] "
            sSql += ", [PricingCodePID] "
            sSql += ", [UseCostCentreFlag] "
            sSql += ", [ManualServiceFlag] "
            sSql += " FROM [ExtraCharge] "

            sSql += sCondition

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    '''<summary>Build SQL clause to retrieve data from ExtraCharge for a particular Code</summary>
    Public Shared Function GetSQL_ExtraCharge_Code(ByVal sCode As String, _
                                            ByVal typConnection As clsConnectionVars) As String

        Dim sSql As String = ""

        Try
            sSql = " SELECT "
            sSql += "  [ID] "
            sSql += ", [Code] "
            sSql += ", [Description] "
            sSql += ", [GLAccountID] "
            sSql += ", [TypeID] "
            sSql += ", [LastUpdated] "
            sSql += ", [LastUpdatedUserID] "
            sSql += ", [Active] "
            sSql += ", [NonEditable] "
            sSql += ", [ApplyFuelLevy] "
            sSql += ", [ApplyToMinimum] "
            sSql += ", [PricingCodePID] "
            sSql += ", [UseCostCentreFlag] "
            sSql += ", [ManualServiceFlag] "
            sSql += " FROM [ExtraCharge] "
            ' Matches the base-table Code, not a translated one, so a code typed in another
            ' language may not be found here.
            sSql += " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode)

        Catch ex As Exception
            sSql = "EXEC LogCriticalError '" & MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' This goes through the base-table _Condition path. GetExtraCharge(Long) below does the same
    ''' ID lookup but with language-resolved text.
    ''' </summary>
    Public Shared Function GetExtraCharge_ID(ByVal lExtraChargeID As Long, _
                                    ByVal typConnection As clsConnectionVars) As cls_ExtraCharge

        Dim typReturn As New cls_ExtraCharge()
        Try
            typReturn = GetExtraCharge_Condition(" WHERE [ID] = " & lExtraChargeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    '''<summary>Generic Get function for a ExtraCharge object by specific search Condition</summary>
    Public Shared Function GetExtraCharge_Condition(ByVal sSearchClause As String, _
                                        ByVal typConnection As clsConnectionVars) As cls_ExtraCharge

        Dim typReturn As New cls_ExtraCharge()
        Try

            Dim sSql As String = ""

            ' sSearchClause is appended as given after FROM [ExtraCharge]. If several rows match,
            ' only the first one returned is used by Populate_ExtraCharge.
            sSql = GetSQL_ExtraCharge_Condition(sSearchClause, typConnection)

            typReturn = Populate_ExtraCharge(typConnection.dbcConnector.GetDataSet(sSql), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' An exception here returns ID -1, while a lookup that finds nothing returns the
            ' default object. IsExist_ExtraCharge tests ID > 0, so both cases count as not found
            ' there.
            If typReturn.ID = 0 Then typReturn.ID = -1
        End Try
        Return typReturn

    End Function

    ''' <summary>
    ''' This is a base-table lookup by code. It returns the default object when no row has that
    ''' exact Code.
    ''' </summary>
    Public Shared Function GetExtraCharge_Code(ByVal sCode As String, _
                                        ByVal typConnection As clsConnectionVars) As cls_ExtraCharge

        Dim typReturn As New cls_ExtraCharge()
        Try

            Dim sSql As String = ""

            sSql = GetSQL_ExtraCharge_Code(sCode, typConnection)

            typReturn = Populate_ExtraCharge(typConnection.dbcConnector.GetDataSet(sSql), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' The function returns the ID of the first matching row. When nothing matches, or an error is
    ''' reported, no value is assigned and VB returns the Long default of 0.
    ''' </summary>
    Public Shared Function GetExtraChargeID(ByVal sSearchClause As String, _
                                   ByVal typConnection As clsConnectionVars) As Long

        Try

            Dim sSql As String = ""
            Dim chkDatasetIsEmpty As TrueFalseErrorType

            sSql = GetSQL_ExtraCharge_Condition(sSearchClause, typConnection)
            Dim dtsResult As DataSet = typConnection.dbcConnector.GetDataSet(sSql)

            chkDatasetIsEmpty = typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
            If chkDatasetIsEmpty <> TrueFalseErrorType.Error Then
                If chkDatasetIsEmpty = TrueFalseErrorType.False Then
                    ' Only the ID column of the first row is read, even when the clause matches
                    ' several rows.
                    GetExtraChargeID = CLng(dtsResult.Tables(0).Rows(0).Item("ID"))
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, _
                                    typConnection.dbcConnector.GetErrorException(), _
                                        MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, _
                                                 ex, _
                                                 MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' This builds " WHERE [ID] = n" and passes it to the String overload. The result therefore
    ''' carries Code and Description for the current language.
    ''' </summary>
    Public Shared Function GetExtraCharge(ByVal lExtraChargeID As Long, _
                                        ByVal typConnection As clsConnectionVars) As cls_ExtraCharge

        Dim typReturn As New cls_ExtraCharge()
        Try
            typReturn = GetExtraCharge(" WHERE [ID] = " & lExtraChargeID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    '''<summary>Generic Get function for a ExtraCharge object by specific search Condition</summary>
    Public Shared Function GetExtraCharge(ByVal sSearchClause As String, _
                                        ByVal typConnection As clsConnectionVars) As cls_ExtraCharge

        Dim typReturn As New cls_ExtraCharge()
        Try

            Dim sSql As String = ""

            ' This is the language-aware SELECT. A clause that refers to Code or Description
            ' compares against the resolved values, not the base columns.
            sSql = GetSQL_ExtraCharge(sSearchClause, typConnection)

            Dim dtsResult As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSql)

            typReturn = Populate_ExtraCharge(dtsResult, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn

    End Function

    '''<summary>Get function for a ExtraCharge object by internal pricing code</summary>
    Public Shared Function GetExtraCharge_ENum(ByVal eNumInternalPricing As Int32, ByVal typConnection As clsConnectionVars) As cls_ExtraCharge

        Dim typReturn As New cls_ExtraCharge()
        Try
            Dim sSQL As String = ""
            ' Links each charge to its internal pricing code in two steps. PricingCodePID must
            ' point at a param row of type PRICING_CODE, that row's NumField10 must point at an
            ' INTERNAL_PRICING_CODE row, and that row's NumField1 must equal eNumInternalPricing.
            ' For example, a value of 3 ends the clause with " WHERE PENUM.NumField1 = 3".
            sSQL = GetSQL_ExtraCharge(" INNER JOIN param PCODE ON PCODE.ID = PricingCodePID AND PCODE.Param = " & typConnection.dbcConnector.Str2SQL("PRICING_CODE") & _
                                      " INNER JOIN param PENUM ON PENUM.ID = PCODE.NumField10 AND PENUM.Param = " & typConnection.dbcConnector.Str2SQL("INTERNAL_PRICING_CODE") & _
                                      " WHERE PENUM.NumField1 = " & Val(eNumInternalPricing), typConnection)


            Dim dtsResult As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only the False state loads data. True, meaning no charge maps to that internal code,
            ' leaves the default object, and Error is reported before returning it.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Case TrueFalseErrorType.False
                    typReturn = Populate_ExtraCharge(dtsResult, typConnection)
                Case TrueFalseErrorType.True
                    'nothing found
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typReturn
    End Function

    ''' <summary>
    ''' Checks whether a code is already used. lExceptID leaves out the record being edited, so
    ''' saving a charge under its own code does not count as a clash, while the default of 0 checks
    ''' against all rows.
    ''' </summary>
    Public Shared Function IsExist_ExtraCharge(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        IsExist_ExtraCharge = False
        Try

            Dim sSql As String = " WHERE [Code] = "
            sSql += typConnection.dbcConnector.Str2SQL(sCode)
            sSql += " AND [ID] <> " & lExceptID.ToString
            Dim typList As cls_ExtraCharge = GetExtraCharge_Condition(sSql, typConnection)
            ' GetExtraCharge_Condition returns ID 0 for no match and -1 after an exception, so
            ' only a positive ID counts as a match.
            If typList.ID > 0 Then IsExist_ExtraCharge = True

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Function


    ''' <summary>
    ''' Returns True when at least one charge linked to the TransportConMin internal pricing code
    ''' has ApplyFuelLevy set. TOP 1 is enough, because only whether a row exists matters.
    ''' </summary>
    Public Shared Function Is_TransportConMin_ApplyFuelLevy(ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSql As String = ""
            sSql = " SELECT TOP 1 "
            sSql += " EXC.ID , INT.CODE as INTCODE, INT.NumField1 asINTEnum "
            sSql += " FROM [ExtraCharge] as EXC "
            sSql += " JOIN Param as PRM ON PRM.ID = EXC.PricingCodePID "
            ' The Param links are the same as in GetExtraCharge_ENum, but without the PRICING_CODE
            ' type check on PRM. The INTERNAL_PRICING_CODE check is written as a literal rather
            ' than through Str2SQL.
            sSql += " JOIN Param as INT ON INT.ID = PRM.NumField10 and INT.Param = 'INTERNAL_PRICING_CODE' "
            sSql += " WHERE INT.Numfield1 = " & ICS_Enums.eInternalPricingCodes.TransportConMin
            sSql += " AND ApplyFuelLevy = 1"
            Dim dtsResult As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    ' An error returns False, the same as finding nothing, so callers cannot tell
                    ' the two apart from the result.
                    Return False
                Case TrueFalseErrorType.False
                    If dtsResult.Tables(0).Rows.Count > 0 Then
                        Return True
                    End If
                Case TrueFalseErrorType.True
                    'nothing found        
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Returns True when at least one charge linked to the FuelLevy internal pricing code has
    ''' ApplyToMinimum set.
    ''' </summary>
    Public Shared Function Is_FuelLevy_ApplyToMin(ByVal typConnection As clsConnectionVars) As Boolean

        Try

            Dim sSql As String = ""
            sSql = " SELECT TOP 1 "
            sSql += "  EXC.ID , INT.CODE as INTCODE, INT.NumField1 asINTEnum "
            sSql += " FROM [ExtraCharge] as EXC "
            ' These are LEFT JOINs, but the WHERE test on INT.Numfield1 rejects rows where INT is
            ' NULL. So only charges with a complete link to a matching internal code can be
            ' returned, as with inner joins.
            sSql += " LEFT JOIN Param as PRM ON PRM.ID = EXC.PricingCodePID "
            sSql += " LEFT JOIN Param as INT ON INT.ID = PRM.NumField10 and INT.Param = 'INTERNAL_PRICING_CODE' "
            sSql += " WHERE INT.Numfield1 = " & ICS_Enums.eInternalPricingCodes.FuelLevy
            sSql += " AND ApplyToMinimum = 1"
            Dim dtsResult As System.Data.DataSet = typConnection.dbcConnector.GetDataSet(sSql)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.False
                    If dtsResult.Tables(0).Rows.Count > 0 Then
                        Return True
                    End If
                Case TrueFalseErrorType.True
                    'nothing found        
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

#End Region

    ''' <summary>
    ''' This is the iGetDetails lookup. lID, sCode and sDescription are in and out values, and on
    ''' True they are overwritten with the single matching record. On False they keep whatever the
    ''' caller passed in.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, sSearch1 As String, sSearch2 As String, eSearch As eSearchField, chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""
            Dim typManageParameters = New ManageParameters.clsManageParameters
            typManageParameters.CentralHandler = chlHandler
            ' Each call builds its own connection variables from chlHandler, so it needs no
            ' clsConnectionVars from the caller.
            Dim typConnection As clsConnectionVars = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, typManageParameters)

            ' A code search with no code returns at once, before any SQL is built.
            If eSearch = eSearchField.Code And sCode = "" Then Return False

            'Get Recordset 
            sSQL += " SELECT TOP 2 * FROM ("
            ' The inner SELECT is wrapped as the derived table Charges, so the WHERE below
            ' compares against the language-resolved Code and Description rather than the base
            ' columns.
            sSQL += "   SELECT "
            sSQL += "  [ExtraCharge].[ID] "
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "ExtraCharge", "ExtraCharge_ML", "Code")
            sSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "ExtraCharge", "ExtraCharge_ML", "Description")
            sSQL += " FROM [ExtraCharge] "
            sSQL += " LEFT JOIN [ExtraCharge_ML] ON ([ExtraCharge_ML].[ExtraChargeID] = [ExtraCharge].[ID] "
            sSQL += " AND [ExtraCharge_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ")"
            sSQL += " ) AS Charges "

            'Get Recordset by specific search value 
            If eSearch = eSearchField.ID Then
                ' An ID search skips the empty-input check below, so lID 0 still runs the query.
                ' It then normally returns False because no row matches.
                sSQL += " WHERE [ID] = " & lID
            Else
                ' For the other search types, the search returns False without querying when
                ' sCode, sDescription, sSearch1 and sSearch2 are all empty.
                If sCode = "" And sDescription = "" And sSearch1 = "" And sSearch2 = "" Then Return False
                sSQL += " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        ' Only Code and Description searches add a condition here. sSearch1 and
                        ' sSearch2 count only in the emptiness check above and are not used in the
                        ' query.
                        sSQL += " [Code] = " & typConnection.dbcConnector.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL += " [Description] = " & typConnection.dbcConnector.Str2SQL(sDescription)
                End Select
            End If

            Dim dtsResult As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim chkDatasetIsEmpty As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsResult)
            Select Case chkDatasetIsEmpty
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' TOP 2 is used to detect more than one match. For example, a Description
                    ' search that matches two charges returns two rows and gives False, leaving
                    ' the ByRef values as the caller set them.
                    If dtsResult.Tables(0).Rows.Count > 1 Then Return False

                    With dtsResult.Tables(0).Rows(0)
                        ' Code and Description are copied before lID, and all three come from the
                        ' same single row.
                        sCode = .Item("Code").ToString()
                        sDescription = .Item("Description").ToString()
                        lID = CLng(.Item("ID"))
                    End With
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' This is reached after a caught exception, and also if DatasetIsEmpty returns a value the
        ' Select Case does not list.
        Return False

    End Function
End Class
