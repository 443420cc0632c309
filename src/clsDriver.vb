' Reads, inserts and updates driver rows in TMS_Driver and answers small lookups about one driver,
' using the DBConnector and error handler carried by clsConnectionVars. A read runs GetTMS_Driver,
' then GetSQL_TMS_Driver, then GetDataSet and Populate_TMS_Driver, and finally
' clsAddress.GetAddress, which fills the address. The SELECT joins TMS_Driver_ML for the current
' language and wraps the join in a derived table named TMS_Driver, so a caller's WHERE text
' filters on the combined columns. A save runs in one transaction: the address first, whose ID
' goes into the driver row, then the driver row, documents, GPS details and, for updates in a
' non-default language, the translation row. Any failed step rolls the whole save back. Errors go
' to chlHandler.Err_Handler, and the methods then return a blank driver, zero, False or a
' LogCriticalError statement.
Option Strict Off
Option Explicit On


''' <summary>
''' All query and save methods are Shared and take their connector and handler from the passed
''' clsConnectionVars. GetDetails is the only instance member, because it implements
''' AdvancedTextBox.iGetDetails, and it builds its own clsConnectionVars from the handler it is
''' given.
''' </summary>
Public Class clsDriver
    Implements AdvancedTextBox.iGetDetails
    ''' <summary>
    ''' Wraps the ID in a WHERE clause and passes it to the condition overload, so the address is
    ''' filled as well. For ID 42 the condition is " WHERE [ID] = 42", which is applied to the
    ''' derived table built by GetSQL_TMS_Driver. Every path of the other overload returns an object
    ''' and never Nothing, so callers test the returned ID to see whether the driver was found.
    ''' </summary>
    Public Shared Function GetTMS_Driver(ByVal lDriverID As Long, ByVal typConnection As clsConnectionVars) As cls_TMS_Driver

        ' Purpose : To get a TMS_Driver class from the database based on passed Driver ID
        '
        ' Inputs  : lDriverID - if this has a value then it is used to find the TMS_Driver
        '
        ' Outputs :
        '
        ' Returns : typTMS_Driver - the TMS_Driver class under the with the code
        '
        ' Date    : 10/03/04
        '
        Dim typTMS_Driver As New cls_TMS_Driver

        Try
            typTMS_Driver = GetTMS_Driver(" WHERE [ID] = " & lDriverID, typConnection)

        Catch Excep As Exception
            ' The blank driver created above is what the caller receives after the error is
            ' reported.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return typTMS_Driver

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the derived-table alias, so it must begin with "
    ''' WHERE" and may use the alias [TMS_Driver] and the column names produced by the inner SELECT.
    ''' Only the first row of the result is read. The SQL has no ORDER BY, so if the condition
    ''' matches several drivers, the database decides which one comes back, and no warning is given.
    ''' </summary>
    Public Shared Function GetTMS_Driver(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As cls_TMS_Driver

        '*****************************************************************
        ' Purpose : To get a TMS_Driver class from the database 
        '                based on passed condition
        '
        ' Inputs  : sCondition - the condition in the Where clause
        '
        ' Outputs :
        '
        ' Returns : typTMS_Driver - the TMS_Driver class
        '
        ' Date    : 10/03/04
        '****************************************************************
        Dim typTMS_Driver As New cls_TMS_Driver


        ' common variables
        Dim sSQL As String = ""
        Dim dstDataset As DataSet

        Try
            ' First Build the SQL
            sSQL = GetSQL_TMS_Driver(sCondition, typConnection)

            ' Now get the dataset
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            ' Now check for a connection error
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                ' Error case: the connector's recorded error is reported, and a fresh blank driver
                ' replaces anything built so far.
                Case DBConnector.TrueFalseErrorType.Error
                    ' Error has occurred so exit
                    typTMS_Driver = New cls_TMS_Driver
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Select

                ' When no row matches, a blank driver comes back without any call to Err_Handler,
                ' so not-found is silent for the caller.
                Case DBConnector.TrueFalseErrorType.True
                    ' Empty dataset
                    typTMS_Driver = New cls_TMS_Driver
                    Exit Select

                ' Populate_TMS_Driver reads row 0 and sets AddressID. GetAddress then uses that
                ' AddressID to fill typTMS_Driver.Address, so the address lookup must come after
                ' population.
                Case DBConnector.TrueFalseErrorType.False
                    ' Populate the dataset
                    typTMS_Driver = Populate_TMS_Driver(dstDataset, typConnection)

                    'Get the driver address class
                    Call clsAddress.GetAddress(typConnection, typTMS_Driver.AddressID, typTMS_Driver.Address)
                    Exit Select

            End Select

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return typTMS_Driver

    End Function

    ''' <summary>
    ''' Reads CategoryID straight from the base table. The result is 0, the default of the Long,
    ''' when the driver is missing, when the query fails, or when CategoryID is null. A null cannot
    ''' convert to Long, so that assignment throws and the Catch reports it. A caller cannot tell
    ''' these cases apart from a real category of 0.
    ''' </summary>
    Public Shared Function GetDriverCategoryID(ByVal lDriverID As Long, typConnection As clsConnectionVars) As Long

        ' Purpose : Returns driver category ID for given driver ID 
        '
        ' Inputs  :   lDriverID    ID of the driver.
        ' Outputs :   lCategoryID  ID of the driver category.
        '
        Dim lCategoryID As Long

        Try
            Dim sSQL As String = ""
            Dim dstDataset As DataSet

            ' lDriverID is a Long, so the concatenated text is only digits and a sign. For
            ' example, 42 gives "... WHERE ID = 42".
            sSQL = "SELECT CategoryID FROM TMS_Driver WHERE ID = " & lDriverID

            ' Get the dataset.
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                Case DBConnector.TrueFalseErrorType.Error

                    ' Error has occurred.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                ' Nothing is reported for a missing driver, and lCategoryID keeps its default of
                ' 0.
                Case DBConnector.TrueFalseErrorType.True

                    ' Empty dataset.

                Case DBConnector.TrueFalseErrorType.False
                    '
                    ' Dataset has been loaded, check to see that we have a value for
                    ' the driver based on the passed category.
                    '
                    lCategoryID = dstDataset.Tables(0).Rows(0).Item("CategoryID")

            End Select

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return lCategoryID

    End Function

    ''' <summary>
    ''' Saves an existing driver: address, driver row, documents, GPS details, then the translation
    ''' row when needed, all inside one transaction. bResult carries success from step to step. Once
    ''' it is False, every later step is skipped, and the block near the end rolls back and reports.
    ''' Returns True only after a successful commit, and False on any failure or exception.
    ''' </summary>
    Public Shared Function UpdateDriver(ByVal typDriver As cls_TMS_Driver, ByVal typConnection As clsConnectionVars) As Boolean

        '*****************************************************************
        ' Purpose : To update the TMS_Driver into the database
        '
        ' Inputs  :  typTMS_Driver - the TMS_Driver object to save.
        '
        ' Outputs :
        '
        ' Returns :
        '
        ' Date    : 10/03/04
        '****************************************************************
        Dim sSQL As String
        Dim bResult As Boolean

        Try
            ' First Build the SQL
            sSQL = ""

            ' Now start a new transaction
            bResult = typConnection.dbcConnector.BeginTransaction

            ' A failed BeginTransaction leaves bResult False, so none of the saves below run.
            If bResult = True Then

                ' Populate Address table
                typDriver.AddressID = clsAddress.SaveAddress(typDriver.Address, typConnection)
                ' SaveAddress returns the address ID the driver row points to. -1 or anything
                ' below is taken as failure. The ID is stored on typDriver before the UPDATE is
                ' built because both update builders read the object afterwards.
                If typDriver.AddressID > -1 Then
                    bResult = True
                Else
                    ' has been an error
                    bResult = False
                End If

            End If

            '
            ' Update the records
            '
            If bResult = True Then

                ' Now build the update SQL statement
                If Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = True Or typConnection.chlHandler.Language.DefaultLanguageID = typConnection.chlHandler.Language.CurrentLanguageID Then
                    ' Used when translations are display-only or the user works in the default
                    ' language. This full statement also writes EmployeeNo, Name, Position,
                    ' Comments and EmployeeNotes into TMS_Driver itself.
                    sSQL = GetSQL_Update_TMS_Driver(typDriver, typConnection)
                Else
                    ' Otherwise the NonML statement leaves those five text columns out of the base
                    ' row, so it keeps its stored values, and the clsDriver_ML step further down
                    ' writes the current language's text instead.
                    sSQL = GetSQL_Update_TMS_Driver_NonML(typDriver, typConnection)
                End If

                ' The statement runs inside the open transaction. False here skips the remaining
                ' steps and leads to the rollback.
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Documents and GPS details are saved after the driver row and inside the same
            ' transaction, so a later failure undoes them as well.
            If bResult = True Then
                ' Now save any driver documents that have been sent
                bResult = clsDriverDocument.SaveDriverDocuments(typDriver, typConnection)
            End If

            If bResult = True Then
                bResult = clsGPSDriver.SaveGPSDriver(typDriver, typConnection)
            End If

            If bResult = True Then
                ' This test is the exact negation of the one that chose the update statement,
                ' because Not (A Or B) equals Not A And Not B. The five translated texts are
                ' therefore written once, either into the base row or through clsDriver_ML.
                ' Changing one condition without the other would drop those writes or make both
                ' happen.
                If (Mod_GlobalVariables.sysInfo.MultiLingualDisplayOnly = False) And (typConnection.chlHandler.Language.DefaultLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID) Then
                    bResult = clsDriver_ML.Update_TMS_Driver_ML(typDriver, typConnection)
                End If
            End If

            ' The commit is attempted only when every earlier step succeeded, and its own result
            ' decides what is returned.
            If bResult = True Then
                ' now commit the update to the database
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            ' Reached on the first False from any step, including BeginTransaction and the commit
            ' itself. The error shown is whatever the connector last recorded.
            If Not bResult Then

                ' error so rollback then exit the function
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If

        Catch Excep As Exception

            'Rollback the transaction
            typConnection.dbcConnector.RollbackTransaction()

            ' An exception from any step also rolls back, so a partly done save is not committed.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
            Return False

        End Try

        ' Only reached with bResult True, since every False path has already returned.
        Return bResult

    End Function

    ''' <summary>
    ''' Saves a new driver with the same transaction pattern as UpdateDriver, but without a
    ''' translation step. The INSERT always writes the five text columns into TMS_Driver itself,
    ''' whatever the current language. Returns True only after the commit succeeds.
    ''' </summary>
    Public Shared Function InsertDriver(ByVal typDriver As cls_TMS_Driver, ByVal typConnection As clsConnectionVars) As Boolean

        '*****************************************************************
        ' Purpose : To insert a new driver into the database
        '
        ' Inputs  :  typTMS_Driver - the TMS_Driver Class
        '
        ' Outputs :
        '
        ' Returns :
        '
        ' Date    : 10/03/04
        '****************************************************************
        Dim sSQL As String = ""
        Dim bResult As Boolean

        Try

            ' Start new transaction
            bResult = typConnection.dbcConnector.BeginTransaction

            If bResult = True Then

                ' Populate Address table
                typDriver.AddressID = clsAddress.SaveAddress(typDriver.Address, typConnection)
                ' As in UpdateDriver, -1 or below means the address save failed. AddressID is set
                ' on typDriver before the INSERT is built because GetSQL_Insert_TMS_Driver writes
                ' .AddressID.
                If typDriver.AddressID > -1 Then
                    bResult = True
                Else
                    ' has been an error
                    bResult = False
                End If

            End If

            ' Insert the record.
            If bResult = True Then
                ' The INSERT runs in the same transaction as the address save, so a failure here
                ' also undoes the address.
                sSQL = GetSQL_Insert_TMS_Driver(typDriver, typConnection)
                bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' The new ID is read right after the INSERT and before the documents and GPS saves,
            ' which receive typDriver with its ID already set. If a later step fails, the
            ' transaction is rolled back, but typDriver keeps this ID.
            If bResult = True Then
                'Get the new Ref ID
                typDriver.ID = typConnection.dbcConnector.Identity

            End If


            If bResult = True Then
                ' Now save any driver documents that have been sent
                bResult = clsDriverDocument.SaveDriverDocuments(typDriver, typConnection)
            End If

            If bResult = True Then
                bResult = clsGPSDriver.SaveGPSDriver(typDriver, typConnection)
            End If

            If bResult = True Then
                ' Commit the update.
                bResult = typConnection.dbcConnector.CommitTransaction
            End If

            If bResult = False Then

                ' error so rollback then exit the function
                typConnection.dbcConnector.RollbackTransaction()
                ' The connector's recorded error is shown, because no exception object exists on
                ' this path.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Return False
            End If

            ' Only reached after a successful commit.
            Return True

        Catch Excep As Exception

            'Rollback the transaction
            typConnection.dbcConnector.RollbackTransaction()

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Tells whether another driver already has this EmployeeNo, excluding lExceptID so that a
    ''' driver being edited does not match its own row. It loads the full record and its address
    ''' through GetTMS_Driver and treats a returned ID above zero as found. Inactive drivers count,
    ''' because no Active filter is added. The compare uses the EmployeeNo column as produced by
    ''' GetSQL_MLField for the current language.
    ''' </summary>
    Public Shared Function IsExist_Driver(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        '*****************************************************************
        ' Purpose : To see if the passed code already exists in the database
        '               but this exclude the passed Id
        '
        ' Inputs  : sCode - the code to serach for (ExactMatch)
        '              typConnection - Db Data object
        '
        ' Outputs :
        '
        ' Returns : True or False
        '
        ' Date    : 10/03/04
        '****************************************************************
        Dim bIsExist As Boolean = False

        Try

            ' The filter runs on the derived table, so [TMS_Driver].[ID] refers to its alias. For
            ' example, editing driver 7 with code "E100" passes lExceptID 7, so only some other
            ' row with "E100" makes this True. With the default 0, only a row whose ID is 0 is
            ' excluded.
            If GetTMS_Driver(" WHERE [employeeNo] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [TMS_Driver].[ID] <> " & lExceptID, typConnection).ID > 0 Then
                bIsExist = True
            End If

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bIsExist

    End Function

    ''' <summary>
    ''' Looks in the base table for an active driver, other than lExceptID, that already has this
    ''' GPSDriverID. A query error returns True, just like a match, so callers treat an unreadable
    ''' result as "in use". bIsExist is returned only after a caught exception, and it is then
    ''' False.
    ''' </summary>
    Public Shared Function IsExist_DriverID(ByVal sDriverID As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean

        '*****************************************************************
        ' Purpose : Checks if the same GPS driver ID is already in use by another driver
        '
        ' Inputs  : sDriverID - the code to serach for 
        '              typConnection - Db Data object
        '
        ' Outputs :
        '
        ' Returns : True or False
        '
        ' Date    : 30/03/09
        '****************************************************************
        Dim bIsExist As Boolean = False

        Try
            Dim sSQL As String = ""
            Dim dstDataset As DataSet

            sSQL = "SELECT ID FROM TMS_Driver WHERE GPSDriverID = " & typConnection.dbcConnector.Str2SQL(sDriverID)
            ' Only Active = 1 rows are checked, so an inactive driver's GPS ID does not block
            ' another driver from using it.
            sSQL &= " AND Active = 1 AND ID <> " & lExceptID

            ' Get the dataset.
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                Case DBConnector.TrueFalseErrorType.Error

                    ' Errors.
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True

                Case DBConnector.TrueFalseErrorType.False
                    ' Found another driver with this ID so return true
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    ' Empty dataset so return false
                    Return False

            End Select

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bIsExist

    End Function

    ''' <summary>
    ''' Reads FlagField1 of the Param row that the driver's CategoryID points to. A query error or a
    ''' missing driver returns True rather than False. The LEFT JOIN keeps the driver row even when
    ''' no Param row matches.
    ''' </summary>
    Public Shared Function IsDriverCasual(ByVal lDriverID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        ' Purpose : Returns whether the given driver's category is "casual".
        '
        ' Inputs  :   lDriverID   ID of the driver.
        ' Returns :   True if the driver's category is flagged as casual.
        '
        Dim bResult As Boolean

        Try
            Dim sSQL As String
            Dim dstDataset As DataSet

            sSQL = "SELECT P_Category.FlagField1 FROM TMS_Driver "
            sSQL &= " LEFT JOIN Param AS P_Category ON P_Category.ID = TMS_Driver.CategoryID "
            sSQL &= " WHERE TMS_Driver.ID = " & lDriverID

            '
            ' Get the dataset
            '
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            '
            ' Now check for a connection error
            '
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                Case DBConnector.TrueFalseErrorType.Error
                    '
                    ' Error has occurred so exit
                    '
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    '
                    ' Empty dataset.
                    '
                    Return True

                Case DBConnector.TrueFalseErrorType.False
                    '
                    ' Dataset has been loaded. Return whether flag field is ticked.
                    '
                    bResult = Val(dstDataset.Tables(0).Rows(0).Item("FlagField1").ToString) = 1

            End Select

        Catch Excep As Exception
            ' After an exception, bResult is still False, unlike the error and empty cases above,
            ' which return True.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Copies one row of the first table, lRow and by default 0, into a new cls_TMS_Driver. String
    ''' columns go through ToString, so nulls become empty strings. Only the date columns are
    ''' checked for DBNull; when null, the property is left at whatever a new cls_TMS_Driver holds.
    ''' Other columns are assigned without a null check. An lRow past the end throws before any
    ''' field is set, so the Catch reports it and the blank object is returned.
    ''' </summary>
    Public Shared Function Populate_TMS_Driver(ByVal dstDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_Driver

        '*****************************************************************
        ' Purpose : To populate the cls_TMS_Driver class from the dataset
        '
        ' Inputs  : dstDataset - the dataset to get the details from
        '
        ' Outputs :
        '
        ' Returns : cls_TMS_Driver - a populated cls_TMS_Driver class
        '
        ' Date    : 10/03/04
        '****************************************************************
        Dim typTMS_Driver As New cls_TMS_Driver
        Dim drRecord As DataRow


        Try
            ' The dataset is checked again because this public method may receive any dataset. An
            ' empty dataset, the True case, has no branch here and falls through to return the
            ' blank object without a report.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                Case DBConnector.TrueFalseErrorType.Error
                    ' error so show message and exit
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Exit Select

                Case DBConnector.TrueFalseErrorType.False

                    ' Populate and return the values
                    drRecord = dstDataset.Tables(0).Rows(lRow)

                    ' Now populate the record
                    typTMS_Driver.ID = drRecord("ID")
                    typTMS_Driver.EmployeeNo = drRecord("EmployeeNo").ToString
                    typTMS_Driver.Name = drRecord("Name").ToString
                    typTMS_Driver.DepotID = drRecord("DepotID")
                    typTMS_Driver.CategoryID = drRecord("CategoryID")
                    typTMS_Driver.Position = drRecord("Position").ToString
                    typTMS_Driver.Comments = drRecord("Comments").ToString
                    typTMS_Driver.EmployeeNotes = drRecord("EmployeeNotes").ToString
                    typTMS_Driver.Active = drRecord("Active")
                    If Not IsDBNull(drRecord("LastUpdated")) Then
                        typTMS_Driver.LastUpdated = drRecord("LastUpdated")
                    End If
                    typTMS_Driver.EmployeeGroupID = drRecord("EmployeeGroupID")
                    If Not IsDBNull(drRecord("StartDate")) Then
                        typTMS_Driver.StartDate = drRecord("StartDate")
                    End If
                    If Not IsDBNull(drRecord("EndDate")) Then
                        typTMS_Driver.EndDate = drRecord("EndDate")
                    End If
                    typTMS_Driver.Salary = drRecord("Salary")
                    typTMS_Driver.Allowance = drRecord("Allowance")
                    typTMS_Driver.ContractID = drRecord("ContractID")
                    typTMS_Driver.AddressID = drRecord("AddressID")
                    typTMS_Driver.TelephoneNo = drRecord("TelephoneNo").ToString
                    typTMS_Driver.AltPhoneNo = drRecord("AltPhoneNo").ToString
                    typTMS_Driver.EmailAddress = drRecord("EmailAddress").ToString
                    typTMS_Driver.LicenseTypeID = drRecord("LicenseTypeID")
                    typTMS_Driver.LicenseStateID = drRecord("LicenseStateID")
                    If Not IsDBNull(drRecord("LicenseExpiryDate")) Then
                        typTMS_Driver.LicenseExpiryDate = drRecord("LicenseExpiryDate")
                    End If
                    If Not IsDBNull(drRecord("LicenseCheckDate")) Then
                        typTMS_Driver.LicenseCheckDate = drRecord("LicenseCheckDate")
                    End If
                    If Not IsDBNull(drRecord("DOB")) Then
                        typTMS_Driver.DOB = drRecord("DOB")
                    End If
                    typTMS_Driver.StatusID = drRecord("StatusID")
                    typTMS_Driver.MedicalOKFlag = drRecord("MedicalOKFlag")
                    If Not IsDBNull(drRecord("LastMedicalDate")) Then
                        typTMS_Driver.LastMedicalDate = drRecord("LastMedicalDate")
                    End If
                    If Not IsDBNull(drRecord("NextMedicalDue")) Then
                        typTMS_Driver.NextMedicalDue = drRecord("NextMedicalDue")
                    End If
                    typTMS_Driver.MedicalNotes = drRecord("MedicalNotes").ToString
                    typTMS_Driver.MedCheckIntervalID = drRecord("MedCheckIntervalID")
                    typTMS_Driver.IndustryBFMAccr = drRecord("IndustryBFMAccr")
                    typTMS_Driver.AccreditationNo = drRecord("AccreditationNo").ToString
                    typTMS_Driver.AccreditationCourseID = drRecord("AccreditationCourseID")
                    If Not IsDBNull(drRecord("DateIndustryAccred")) Then
                        typTMS_Driver.DateIndustryAccred = drRecord("DateIndustryAccred")
                    End If
                    typTMS_Driver.CompanyBFMAccr = drRecord("CompanyBFMAccr")
                    If Not IsDBNull(drRecord("DateCompanyAccred")) Then
                        typTMS_Driver.DateCompanyAccred = drRecord("DateCompanyAccred")
                    End If
                    typTMS_Driver.LicenceNo = drRecord("LicenceNo").ToString
                    typTMS_Driver.GPSDriverID = drRecord("GPSDriverID").ToString
                    typTMS_Driver.GPSPinCode = drRecord("GPSPinCode").ToString
                    If Not IsDBNull(drRecord("GPSLastUpdated")) Then
                        typTMS_Driver.GPSLastUpdated = drRecord("GPSLastUpdated")
                    End If
                    typTMS_Driver.Surname = drRecord("Surname").ToString
                    ' The SELECT names this column Firstname. DataRow lookup by name falls back to
                    ' a case-insensitive match when only one column fits, so "FirstName" finds it.
                    typTMS_Driver.FirstName = drRecord("FirstName").ToString
                    typTMS_Driver.SubcontractorID = drRecord("SubcontractorID")
                    typTMS_Driver.HourlyRate = drRecord("HourlyRate")
                    typTMS_Driver.LoginQuSetID = drRecord("LoginQuSetID")
                    typTMS_Driver.LogoffQuSetID = drRecord("LogoffQuSetID")

                    'Store original values - used when Updating
                    typTMS_Driver._OrigGPSDriverID = typTMS_Driver.GPSDriverID
                    ' GetSQL_Update_TMS_Driver_NonML compares these snapshots with the current
                    ' values. The comparison decides whether GPSLastUpdated is stamped and whether
                    ' Surname and FirstName are written. A driver object not filled by this method
                    ' keeps whatever its _Orig fields start with.
                    typTMS_Driver._OrigGPSPinCode = typTMS_Driver.GPSPinCode

                    ' The names here were read through the language join, so the snapshots hold
                    ' the text as loaded for the current language.
                    typTMS_Driver._OrigName = typTMS_Driver.Name
                    typTMS_Driver._OrigSurname = typTMS_Driver.Surname
                    typTMS_Driver._OrigFirstName = typTMS_Driver.FirstName

                    drRecord = Nothing

            End Select

        Catch Excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return typTMS_Driver

    End Function

    ''' <summary>
    ''' Builds the driver SELECT as a derived table aliased [TMS_Driver], so sCondition, appended
    ''' last, filters on the joined result rather than on the raw tables. The fields that can be
    ''' translated come from GetSQL_MLField, which is given the base table, TMS_Driver_ML and the
    ''' column name. The other fields are read from TMS_Driver unchanged. For example, the condition
    ''' " WHERE [ID] = 42" makes the statement end in ") AS [TMS_Driver]  WHERE [ID] = 42".
    ''' </summary>
    Public Shared Function GetSQL_TMS_Driver(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String

        '*****************************************************************
        ' Purpose : To get the Sql string that will return the TMS_Driver
        '
        ' Inputs  : sCondition - the condition in the Where clause
        '
        ' Outputs :
        '
        ' Returns : sSQL - the Sql statement as a string
        '
        ' Date    : 10/03/04
        '****************************************************************
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [TMS_Driver].[ID] "
            ' EmployeeNo and Name must come out under these names, because Populate_TMS_Driver,
            ' IsExist_Driver and the outer WHERE refer to them.
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "EmployeeNo", "TMS_Driver", "TMS_Driver_ML", "EmployeeNo")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "TMS_Driver", "TMS_Driver_ML", "Name")
            sSQL &= ", [TMS_Driver].[DepotID] "
            sSQL &= ", [TMS_Driver].[LicenseTypeID] "
            sSQL &= ", [TMS_Driver].[CategoryID] "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Position", "TMS_Driver", "TMS_Driver_ML", "Position")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Comments", "TMS_Driver", "TMS_Driver_ML", "Comments")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "EmployeeNotes", "TMS_Driver", "TMS_Driver_ML", "EmployeeNotes")
            sSQL &= ", [TMS_Driver].[Active] "
            sSQL &= ", [TMS_Driver].[LastUpdated] "
            sSQL &= ", [TMS_Driver].[EmployeeGroupID] "
            sSQL &= ", [TMS_Driver].[StartDate] "
            sSQL &= ", [TMS_Driver].[EndDate] "
            sSQL &= ", [TMS_Driver].[Salary] "
            sSQL &= ", [TMS_Driver].[Allowance] "
            sSQL &= ", [TMS_Driver].[ContractID] "
            sSQL &= ", [TMS_Driver].[AddressID] "
            sSQL &= ", [TMS_Driver].[TelephoneNo] "
            sSQL &= ", [TMS_Driver].[AltPhoneNo] "
            sSQL &= ", [TMS_Driver].[EmailAddress] "
            sSQL &= ", [TMS_Driver].[LicenseStateID] "
            sSQL &= ", [TMS_Driver].[LicenseExpiryDate] "
            sSQL &= ", [TMS_Driver].[LicenseCheckDate] "
            sSQL &= ", [TMS_Driver].[DOB] "
            sSQL &= ", [TMS_Driver].[StatusID] "
            sSQL &= ", [TMS_Driver].[MedCheckIntervalID] "
            sSQL &= ", [TMS_Driver].[MedicalOKFlag] "
            sSQL &= ", [TMS_Driver].[LastMedicalDate] "
            sSQL &= ", [TMS_Driver].[NextMedicalDue] "
            sSQL &= ", [TMS_Driver].[MedicalNotes] "
            sSQL &= ", [TMS_Driver].[IndustryBFMAccr] "
            sSQL &= ", [TMS_Driver].[AccreditationNo] "
            sSQL &= ", [TMS_Driver].[AccreditationCourseID] "
            sSQL &= ", [TMS_Driver].[DateIndustryAccred] "
            sSQL &= ", [TMS_Driver].[CompanyBFMAccr] "
            sSQL &= ", [TMS_Driver].[DateCompanyAccred] "
            sSQL &= ", [TMS_Driver].[LicenceNo] "
            sSQL &= ", [TMS_Driver].[GPSDriverID] "
            sSQL &= ", [TMS_Driver].[GPSPinCode] "
            sSQL &= ", [TMS_Driver].[GPSLastUpdated] "
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Surname", "TMS_Driver", "TMS_Driver_ML", "Surname")
            sSQL &= "," & clsCommonFunctions.GetSQL_MLField(typConnection, "Firstname", "TMS_Driver", "TMS_Driver_ML", "Firstname")
            sSQL &= ", [TMS_Driver].[SubcontractorID] "
            sSQL &= ", [TMS_Driver].[HourlyRate] "
            sSQL &= ", [TMS_Driver].[LoginQuSetID] "
            sSQL &= ", [TMS_Driver].[LogoffQuSetID] "
            sSQL &= " FROM [TMS_Driver] "
            ' LanguageID is in the ON clause rather than a WHERE, so a driver with no
            ' TMS_Driver_ML row for the current language still appears once, with null ML columns.
            ' Moving it into a WHERE would drop such drivers.
            sSQL &= " LEFT JOIN [TMS_Driver_ML] ON [TMS_Driver_ML].[DriverID] = [TMS_Driver].[ID] "
            sSQL &= " AND [TMS_Driver_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            ' Reusing the base table's name as the alias lets conditions written as
            ' [TMS_Driver].[column] work against the derived table.
            sSQL &= " ) AS [TMS_Driver] "
            sSQL &= sCondition

        Catch Excep As Exception
            ' On failure, the caller gets a call to the LogCriticalError procedure naming this
            ' method instead of a partly built SELECT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Builds an UPDATE of the driver row keyed by .ID that includes the five translatable texts,
    ''' Surname and FirstName. Strings go through Str2SQL and dates through Date2SQL; numeric and
    ''' flag values are concatenated as they are. LastUpdated is always set with the server's
    ''' GetDate().
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Driver(ByVal typTMS_Driver As cls_TMS_Driver, ByVal typConnection As clsConnectionVars) As String


        '*****************************************************************
        ' Purpose : To get the Sql statement to update the table with the 
        '                   passed class information
        '
        ' Inputs  : typTMS_Driver - the class holding the details
        '
        ' Outputs :
        '
        ' Returns : sSQL - the update sql statement
        '
        ' Date    : 10/03/04
        '****************************************************************
        Dim sSQL As String = ""

        Try
            With typTMS_Driver
                sSQL = " UPDATE [TMS_Driver] "
                sSQL &= " SET "
                sSQL &= " [EmployeeNo] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNo)
                sSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [DepotID] = " & .DepotID
                sSQL &= ", [CategoryID] = " & .CategoryID
                sSQL &= ", [Position] = " & typConnection.dbcConnector.Str2SQL(.Position)
                sSQL &= ", [Comments] = " & typConnection.dbcConnector.Str2SQL(.Comments)
                sSQL &= ", [EmployeeNotes] = " & typConnection.dbcConnector.Str2SQL(.EmployeeNotes)
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [EmployeeGroupID] = " & .EmployeeGroupID
                sSQL &= ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL &= ", [Salary] = " & .Salary
                sSQL &= ", [Allowance] = " & .Allowance
                sSQL &= ", [ContractID] = " & .ContractID
                sSQL &= ", [AddressID] = " & .AddressID
                sSQL &= ", [TelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
                sSQL &= ", [AltPhoneNo] = " & typConnection.dbcConnector.Str2SQL(.AltPhoneNo)
                sSQL &= ", [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
                sSQL &= ", [LicenseTypeID] = " & .LicenseTypeID
                sSQL &= ", [LicenseStateID] = " & .LicenseStateID
                sSQL &= ", [LicenseExpiryDate] = " & typConnection.dbcConnector.Date2SQL(.LicenseExpiryDate)
                sSQL &= ", [LicenseCheckDate] = " & typConnection.dbcConnector.Date2SQL(.LicenseCheckDate)
                sSQL &= ", [DOB] = " & typConnection.dbcConnector.Date2SQL(.DOB)
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= ", [MedicalOKFlag] = " & .MedicalOKFlag
                sSQL &= ", [MedCheckIntervalID] = " & .MedCheckIntervalID
                sSQL &= ", [LastMedicalDate] = " & typConnection.dbcConnector.Date2SQL(.LastMedicalDate)
                sSQL &= ", [NextMedicalDue] = " & typConnection.dbcConnector.Date2SQL(.NextMedicalDue)
                sSQL &= ", [MedicalNotes] = " & typConnection.dbcConnector.Str2SQL(.MedicalNotes)
                sSQL &= ", [IndustryBFMAccr] = " & .IndustryBFMAccr
                sSQL &= ", [AccreditationNo] = " & typConnection.dbcConnector.Str2SQL(.AccreditationNo)
                sSQL &= ", [AccreditationCourseID] = " & .AccreditationCourseID
                sSQL &= ", [DateIndustryAccred] = " & typConnection.dbcConnector.Date2SQL(.DateIndustryAccred)
                sSQL &= ", [CompanyBFMAccr] = " & .CompanyBFMAccr
                sSQL &= ", [DateCompanyAccred] = " & typConnection.dbcConnector.Date2SQL(.DateCompanyAccred)
                sSQL &= ", [LicenceNo] = " & typConnection.dbcConnector.Str2SQL(.LicenceNo)
                sSQL &= ", [GPSDriverID] = " & typConnection.dbcConnector.Str2SQL(.GPSDriverID)
                sSQL &= ", [GPSPinCode] = " & typConnection.dbcConnector.Str2SQL(.GPSPinCode)
                ' Here the timestamp depends on the object's _GPSDetailsChanged flag. The NonML
                ' builder instead compares the GPS fields with their loaded values.
                If ._GPSDetailsChanged Then
                    sSQL &= ", [GPSLastUpdated] = GetDate()"
                End If

                sSQL &= ", [Surname] = " & typConnection.dbcConnector.Str2SQL(.Surname)
                sSQL &= ", [FirstName] = " & typConnection.dbcConnector.Str2SQL(.FirstName)
                sSQL &= ", [SubcontractorID] = " & .SubcontractorID
                sSQL &= ", [HourlyRate] = " & .HourlyRate
                sSQL &= ", [LoginQuSetID] = " & .LoginQuSetID
                sSQL &= ", [LogoffQuSetID] = " & .LogoffQuSetID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The WHERE matches on .ID alone, so an object whose ID is not in the table
                ' updates no rows.
                sSQL &= .ID
            End With

        Catch Excep As Exception
            ' A failed build returns a LogCriticalError call, which UpdateDriver then executes in
            ' place of the UPDATE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Used for full multilingual editing in a non-default language. It leaves out EmployeeNo,
    ''' Name, Position and Comments, which clsDriver_ML saves separately, and also EmployeeNotes.
    ''' GPSLastUpdated is stamped when either GPS field differs from the snapshot taken by
    ''' Populate_TMS_Driver.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_Driver_NonML(ByVal typTMS_Driver As cls_TMS_Driver, ByVal typConnection As clsConnectionVars) As String


        '*****************************************************************
        ' Purpose : To get the Sql statement to update the table with the 
        '                   passed class information
        '
        ' Inputs  : typTMS_Driver - the class holding the details
        '
        ' Outputs :
        '
        ' Returns : sSQL - the update sql statement
        '
        ' Date    : 10/03/04
        '****************************************************************
        Dim sSQL As String = ""

        Try
            With typTMS_Driver
                sSQL = " UPDATE [TMS_Driver] "
                sSQL &= " SET "
                sSQL &= " [DepotID] = " & .DepotID
                sSQL &= ", [CategoryID] = " & .CategoryID
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [LastUpdated] = GetDate() "
                sSQL &= ", [EmployeeGroupID] = " & .EmployeeGroupID
                sSQL &= ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL &= ", [Salary] = " & .Salary
                sSQL &= ", [Allowance] = " & .Allowance
                sSQL &= ", [ContractID] = " & .ContractID
                sSQL &= ", [TelephoneNo] = " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
                sSQL &= ", [AltPhoneNo] = " & typConnection.dbcConnector.Str2SQL(.AltPhoneNo)
                sSQL &= ", [EmailAddress] = " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
                sSQL &= ", [LicenseTypeID] = " & .LicenseTypeID
                sSQL &= ", [LicenseStateID] = " & .LicenseStateID
                sSQL &= ", [LicenseExpiryDate] = " & typConnection.dbcConnector.Date2SQL(.LicenseExpiryDate)
                sSQL &= ", [LicenseCheckDate] = " & typConnection.dbcConnector.Date2SQL(.LicenseCheckDate)
                sSQL &= ", [DOB] = " & typConnection.dbcConnector.Date2SQL(.DOB)
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= ", [MedCheckIntervalID] = " & .MedCheckIntervalID
                sSQL &= ", [MedicalOKFlag] = " & .MedicalOKFlag
                sSQL &= ", [LastMedicalDate] = " & typConnection.dbcConnector.Date2SQL(.LastMedicalDate)
                sSQL &= ", [NextMedicalDue] = " & typConnection.dbcConnector.Date2SQL(.NextMedicalDue)
                sSQL &= ", [MedicalNotes] = " & typConnection.dbcConnector.Str2SQL(.MedicalNotes)
                sSQL &= ", [IndustryBFMAccr] = " & .IndustryBFMAccr
                sSQL &= ", [AccreditationNo] = " & typConnection.dbcConnector.Str2SQL(.AccreditationNo)
                sSQL &= ", [AccreditationCourseID] = " & .AccreditationCourseID
                sSQL &= ", [DateIndustryAccred] = " & typConnection.dbcConnector.Date2SQL(.DateIndustryAccred)
                sSQL &= ", [CompanyBFMAccr] = " & .CompanyBFMAccr
                sSQL &= ", [DateCompanyAccred] = " & typConnection.dbcConnector.Date2SQL(.DateCompanyAccred)
                sSQL &= ", [LicenceNo] = " & typConnection.dbcConnector.Str2SQL(.LicenceNo)
                sSQL &= ", [GPSDriverID] = " & typConnection.dbcConnector.Str2SQL(.GPSDriverID)
                sSQL &= ", [GPSPinCode] = " & typConnection.dbcConnector.Str2SQL(.GPSPinCode)
                ' For example, a loaded GPSDriverID "D1" that is now "D2" stamps the time. An
                ' unchanged ID and PIN leave the stored GPSLastUpdated alone.
                If ._OrigGPSDriverID <> .GPSDriverID Or ._OrigGPSPinCode <> .GPSPinCode Then
                    sSQL &= ", [GPSLastUpdated] = GetDate()"
                End If
                ' The names are read through the translation join, so they are written back only
                ' when they differ from the values loaded in Populate_TMS_Driver.
                If ._OrigSurname <> .Surname Then
                    sSQL &= ", [Surname] = " & typConnection.dbcConnector.Str2SQL(.Surname)
                End If
                If ._OrigFirstName <> .FirstName Then
                    sSQL &= ", [FirstName] = " & typConnection.dbcConnector.Str2SQL(.FirstName)
                End If
                ' Because Surname and FirstName are optional above, each of them begins with its
                ' own comma. The next column also starts with a comma, so the SET list stays valid
                ' either way.
                sSQL &= ", [SubcontractorID] = " & .SubcontractorID
                sSQL &= ", [HourlyRate] = " & .HourlyRate
                sSQL &= ", [LoginQuSetID] = " & .LoginQuSetID
                sSQL &= ", [LogoffQuSetID] = " & .LogoffQuSetID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The row is matched by .ID only, as in the full update.
                sSQL &= .ID

            End With

        Catch Excep As Exception
            ' As in the other builders, a failure returns a LogCriticalError call rather than part
            ' of an UPDATE.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' The column list and the VALUES list are matched by position, so a new column must go into
    ''' both at the same place. For example, LicenseTypeID follows DepotID in both. No ID column is
    ''' written: InsertDriver reads the new ID from the connector's Identity afterwards. LastUpdated
    ''' and GPSLastUpdated both take GetDate().
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_Driver(ByVal typTMS_Driver As cls_TMS_Driver, ByVal typConnection As clsConnectionVars) As String

        '*****************************************************************
        ' Purpose : To build the Insert SQl statement from the passed class
        '
        ' Inputs  : typTMS_Driver - the class holding the information
        '
        ' Outputs :
        '
        ' Returns : sSQL - the insert sql statement
        '
        ' Date    : 10/03/04
        '****************************************************************
        Dim sSQL As String = ""

        Try
            With typTMS_Driver
                sSQL = " INSERT INTO [TMS_Driver] "
                sSQL &= " ( "
                sSQL &= "  [EmployeeNo] "
                sSQL &= ", [Name] "
                sSQL &= ", [DepotID] "
                sSQL &= ", [LicenseTypeID] "
                sSQL &= ", [CategoryID] "
                sSQL &= ", [Position] "
                sSQL &= ", [Comments] "
                sSQL &= ", [EmployeeNotes] "
                sSQL &= ", [Active] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [EmployeeGroupID] "
                sSQL &= ", [StartDate] "
                sSQL &= ", [EndDate] "
                sSQL &= ", [Salary] "
                sSQL &= ", [Allowance] "
                sSQL &= ", [ContractID] "
                sSQL &= ", [AddressID] "
                sSQL &= ", [TelephoneNo] "
                sSQL &= ", [AltPhoneNo] "
                sSQL &= ", [EmailAddress] "
                sSQL &= ", [LicenseStateID] "
                sSQL &= ", [LicenseExpiryDate] "
                sSQL &= ", [LicenseCheckDate] "
                sSQL &= ", [DOB] "
                sSQL &= ", [StatusID] "
                sSQL &= ", [MedCheckIntervalID] "
                sSQL &= ", [MedicalOKFlag] "
                sSQL &= ", [LastMedicalDate] "
                sSQL &= ", [NextMedicalDue] "
                sSQL &= ", [MedicalNotes] "
                sSQL &= ", [IndustryBFMAccr] "
                sSQL &= ", [AccreditationNo] "
                sSQL &= ", [AccreditationCourseID] "
                sSQL &= ", [DateIndustryAccred] "
                sSQL &= ", [CompanyBFMAccr] "
                sSQL &= ", [DateCompanyAccred] "
                sSQL &= ", [LicenceNo] "
                sSQL &= ", [GPSDriverID] "
                sSQL &= ", [GPSPinCode] "
                sSQL &= ", [GPSLastUpdated] "
                sSQL &= ", [Surname] "
                sSQL &= ", [FirstName] "
                sSQL &= ", [SubcontractorID] "
                sSQL &= ", [HourlyRate] "
                sSQL &= ", [LoginQuSetID] "
                sSQL &= ", [LogoffQuSetID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' The values below follow the same order as the column list above.
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.EmployeeNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & .DepotID
                sSQL &= ", " & .LicenseTypeID
                sSQL &= ", " & .CategoryID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Position)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Comments)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.EmployeeNotes)
                sSQL &= ", " & .Active
                sSQL &= ", " & "GetDate()"
                sSQL &= ", " & .EmployeeGroupID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sSQL &= ", " & .Salary
                sSQL &= ", " & .Allowance
                sSQL &= ", " & .ContractID
                sSQL &= ", " & .AddressID
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.TelephoneNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AltPhoneNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.EmailAddress)
                sSQL &= ", " & .LicenseStateID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LicenseExpiryDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LicenseCheckDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DOB)
                sSQL &= ", " & .StatusID
                sSQL &= ", " & .MedCheckIntervalID
                sSQL &= ", " & .MedicalOKFlag
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.LastMedicalDate)
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.NextMedicalDue)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.MedicalNotes)
                sSQL &= ", " & .IndustryBFMAccr
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.AccreditationNo)
                sSQL &= ", " & .AccreditationCourseID
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateIndustryAccred)
                sSQL &= ", " & .CompanyBFMAccr
                sSQL &= ", " & typConnection.dbcConnector.Date2SQL(.DateCompanyAccred)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.LicenceNo)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSDriverID)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.GPSPinCode)
                sSQL &= ", " & "GetDate() "
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Surname)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.FirstName)
                sSQL &= ", " & .SubcontractorID
                sSQL &= ", " & .HourlyRate
                sSQL &= ", " & .LoginQuSetID
                sSQL &= ", " & .LogoffQuSetID
                sSQL &= " ) "
            End With

        Catch Excep As Exception
            ' A failed build returns a LogCriticalError call, which InsertDriver then executes in
            ' place of the INSERT.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns, and does not run, an UPDATE that sets one driver's StatusID. eStatus is turned into
    ''' the stored StatusID through a parameter lookup first.
    ''' </summary>
    Public Shared Function GetSQL_SetDriverStatus(ByVal lDriverID As Long, ByVal eStatus As Integer, ByVal typConnection As clsConnectionVars) As String

        '*****************************************************************
        ' Purpose : Builds the SQL statement to set current driver status
        '
        ' Inputs  : 
        '
        ' Outputs :
        '
        ' Returns : sSQL   Sql statement.
        '
        ' Date    : 09/01/06
        '****************************************************************
        Dim sSQL As String = ""

        Try
            Dim lStatusID As Long

            ' clsParamVar.GetID converts eStatus into the value written to StatusID, using the
            ' DRIVER_STATUS parameter list with the NumField1 return option.
            lStatusID = clsParamVar.GetID(typConnection, "DRIVER_STATUS", eStatus, ManageParameters.ReturnTypes.NumField1, False)

            ' The trailing semicolon and line break let callers join several of these statements
            ' into one batch. For example, driver 12 with a looked-up ID of 305 gives " UPDATE
            ' [TMS_Driver] SET [StatusID] = 305 WHERE [ID] = 12; ".
            sSQL = " UPDATE [TMS_Driver] SET [StatusID] = " & lStatusID & " WHERE [ID] = " & lDriverID & "; " & vbCrLf

        Catch Excep As Exception
            ' The caller receives a LogCriticalError call instead of the status update.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Finds a driver for AdvancedTextBox by ID, EmployeeNo or Name and hands back its ID,
    ''' EmployeeNo and Name through the ByRef arguments. Returns True only when exactly one row is
    ''' found. No match, several matches or a query error return False before any ByRef value is
    ''' changed. ID lookups ignore Active, while code and name lookups only consider active drivers.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Try
            Dim sSQL As String = ""
            Dim dstDataset As DataSet
            Dim clsCommonFunc As New ManageParameters.clsManageParameters
            Dim typConnection As clsConnectionVars

            clsCommonFunc.CentralHandler = chlHandler

            ' This instance method receives no clsConnectionVars, so one is built for each call
            ' from chlHandler's database and multilingual objects.
            typConnection = clsCommonFunctions.InitialiseConnectionVar(chlHandler, chlHandler.DatabaseObject, chlHandler.MultiLingualObject, clsCommonFunc)

            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' TOP 2 is enough to tell one match from several without reading every duplicate.
                ' The inner query is wrapped so that the code or name filter applies to the
                ' translated columns.
                sSQL = sSQL & " SELECT TOP 2 * FROM ("
            End If

            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  [TMS_Driver].[ID] "
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "EmployeeNo", "TMS_Driver", "TMS_Driver_ML", "EmployeeNo")
            sSQL = sSQL & ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "TMS_Driver", "TMS_Driver_ML", "Name")
            sSQL = sSQL & " FROM [TMS_Driver] "
            sSQL = sSQL & " LEFT JOIN [TMS_Driver_ML] "
            sSQL = sSQL & " ON [TMS_Driver_ML].[DriverID] = [TMS_Driver].[ID]"
            sSQL = sSQL & " AND [TMS_Driver_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID

            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID lookup uses the plain joined query with no derived table and no Active
                ' filter.
                sSQL = sSQL & " WHERE [TMS_Driver].[ID] = " & lID
            Else
                ' The Active filter sits inside the derived table, so it is applied before the
                ' code or name filter outside it.
                sSQL = sSQL & " WHERE TMS_Driver.Active = " & 1

                sSQL = sSQL & " ) As [TMS_Driver] "

                sSQL = sSQL & " WHERE "

                ' Code and Description each add an exact-match comparison on the translated
                ' column.
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " EmployeeNo = " & typConnection.dbcConnector.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " Name = " & typConnection.dbcConnector.Str2SQL(sDescription)
                End Select

            End If

            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    ' Two rows mean the code or name is ambiguous, so nothing is returned. For
                    ' example, two active drivers with EmployeeNo "E100" give False.
                    If dstDataset.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    ' The values are assigned straight to String parameters. A null EmployeeNo or
                    ' Name therefore throws, the Catch reports it, and the method returns False,
                    ' possibly after sCode has already changed.
                    sCode = dstDataset.Tables(0).Rows(0).Item("EmployeeNo")
                    sDescription = dstDataset.Tables(0).Rows(0).Item("Name")
                    lID = dstDataset.Tables(0).Rows(0).Item("ID")

                    Return True
            End Select


        Catch Excep As Exception
            ' chlHandler is used directly because typConnection is declared inside the Try and is
            ' out of scope here.
            chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Excep, MsgBoxStyle.Critical)
        End Try

        ' Reached after a caught exception.
        Return False
    End Function


End Class
