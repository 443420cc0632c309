' Reads and writes sender/receiver records in the SenderReceiver table, building its statements as
' SQL text and running them through the connector held in the clsConnectionVars argument. The
' shared GetSQL_ functions produce the insert, update, delete and select text.
' InsertSenderReceiver and UpdateSenderReceiver combine that text with the address, e-mail,
' telephone, depot and delivery charge account saves inside a transaction. GetSenderReceiver loads
' a row through Populate_SenderReceiver and then fills its address, telephone and e-mail children.
' Text columns are multilingual: the select joins SenderReceiver_ML for the current language, and
' updates split between the base table and the language table depending on the language settings.
#Region " Imports "

Imports CentralHandlerLibrary
Imports DBConnector
Imports ICS_Enums.Publics
Imports ICS_Security.Security

#End Region 'Imports

''' <summary>
''' Apart from GetDetails, which serves the AdvancedTextBox lookup interface through an instance,
''' every member is shared and takes its database connector, error handler and current user from the
''' clsConnectionVars argument.
''' </summary>
Public Class clsSenderReceiver
    Implements AdvancedTextBox.iGetDetails

#Region " Public Shared Functions "

    ''' <summary>
    ''' Builds the UPDATE used when editing in a non-default language. It writes only the
    ''' language-independent columns and leaves Code, Name, ContactPerson, Notes and UserDef1 to
    ''' UserDef4 untouched, because UpdateSenderReceiver sends those through clsSenderReceiver_ML
    ''' instead. DateCreated and CreatedByID are written back from the object, so the object must
    ''' carry the values loaded from the row.
    ''' </summary>
    Public Shared Function GetSQL_Update_SenderReceiver_NonML(ByVal typSenderReceiver As cls_SenderReceiver, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typSenderReceiver

                sSQL = " UPDATE [SenderReceiver] "
                sSQL += " SET "
                sSQL += "  [AddressID] = " & CStr(.AddressID)
                sSQL += ", [PickupDeliveryAreaID] = " & .PickupDeliveryAreaID
                sSQL += ", [Active] = " & CStr(.Active)
                sSQL += ", [DebtorID] = " & CStr(.DebtorID)
                sSQL += ", [CreditorID] = " & CStr(.CreditorID)
                sSQL += ", [DebtorDefault] = " & CStr(.DebtorDefault)
                sSQL += ", [CreditorDefault] = " & CStr(.CreditorDefault)
                sSQL += ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL += ", [CreatedByID] = " & CStr(.CreatedByID)
                sSQL += ", [LastUpdated] = GETDATE() "
                sSQL += ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL += ", [SalesmanID] = " & CStr(.SalesmanID)
                sSQL += ", [SalesAreaID] = " & CStr(.SalesAreaID)
                sSQL += ", [DealerID] = " & CStr(.DealerID)
                sSQL += ", [DeliveryRunID] = " & CStr(.DeliveryRunID)
                sSQL += ", [DropSequence] = " & CStr(.DropSequence)
                sSQL += ", [ChargeZoneID] = " & CStr(.ChargeZoneID)
                sSQL += ", [FreightTypeID] = " & CStr(.FreightTypeID)
                sSQL += ", [PreDeliveryConfirmation] = " & CStr(.PreDeliveryConfirmation)
                sSQL += ", [SalesWarehouseID] = " & CStr(.SalesWarehouseID)
                sSQL += ", [MergeBackOrdersFlag] = " & CStr(.MergeBackOrdersFlag)
                sSQL += ", [SubContractorChargeAccountID] = " & CStr(.SubcontractorChargeAccountID)
                sSQL += ", [SubContractorCalculationAccountID] = " & CStr(.SubContractorCalculationAccountID)
                sSQL += ", [SenderReceiverGroupID] = " & CStr(.SenderReceiverGroupID)
                sSQL += ", [DirectDeliveryFlag] = " & CStr(.DirectDeliveryFlag)
                sSQL += ", [ConsignmentPickupOptionID] = " & CStr(.ConsignmentPickupOptionID)
                sSQL += ", [VendorNumber] = " & typConnection.dbcConnector.Str2SQL(.VendorNumber)
                sSQL += ", [ExciseDoesNotApply] = " & CStr(.ExciseDoesNotApply)
                sSQL += ", [SpecialInstructions] = " & typConnection.dbcConnector.Str2SQL(.SpecialInstructions)
                sSQL += ", [HandUnloadFlag] = " & CStr(.HandUnloadFlag)
                sSQL += ", [TailLiftFlag] = " & CStr(.TailLiftFlag)
                sSQL += ", [DangerousGoodsFlag] = " & CStr(.DangerousGoodsFlag)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL += CStr(.ID)

            End With

        Catch ex As Exception
            ' On any failure the half-built text is replaced by an EXEC of LogCriticalError naming
            ' this method, and the error is also reported through Err_Handler. A caller that
            ' appends this result to a batch therefore runs that call rather than a truncated
            ' UPDATE.
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod().Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds the full UPDATE, writing the multilingual text columns (Code, Name, ContactPerson,
    ''' Notes, UserDef1 to UserDef4) straight into the base table along with the remaining columns.
    ''' UpdateSenderReceiver uses it when multilingual editing is display-only or the current
    ''' language is the default. Text goes through Str2SQL, DateCreated through Date2SQL, and
    ''' numeric IDs and flags are inserted with CStr.
    ''' </summary>
    Public Shared Function GetSQL_Update_SenderReceiver(ByVal typSenderReceiver As cls_SenderReceiver, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typSenderReceiver

                sSQL = " UPDATE [SenderReceiver] "
                sSQL += " SET "
                sSQL += "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL += ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", [Active] = " & CStr(.Active)
                sSQL += ", [AddressID] = " & CStr(.AddressID)
                sSQL += ", [DebtorID] = " & CStr(.DebtorID)
                sSQL += ", [CreditorID] = " & CStr(.CreditorID)
                sSQL += ", [PickupDeliveryAreaID] = " & CStr(.PickupDeliveryAreaID)
                sSQL += ", [DateCreated] = " & typConnection.dbcConnector.Date2SQL(.DateCreated)
                sSQL += ", [CreatedByID] = " & CStr(.CreatedByID)
                ' LastUpdated is stamped by the database server and UpdatedByID by the logged-on
                ' user, so any values in the object's LastUpdated or UpdatedByID are not used
                ' here.
                sSQL += ", [LastUpdated] = GETDATE() "
                sSQL += ", [UpdatedByID] = " & typConnection.chlHandler.UserID
                sSQL += ", [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL += ", [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL += ", [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL += ", [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL += ", [DebtorDefault] = " & CStr(.DebtorDefault)
                sSQL += ", [CreditorDefault] = " & CStr(.CreditorDefault)
                sSQL += ", [SalesmanID] = " & CStr(.SalesmanID)
                sSQL += ", [SalesAreaID] = " & CStr(.SalesAreaID)
                sSQL += ", [DealerID] = " & CStr(.DealerID)
                sSQL += ", [DeliveryRunID] = " & CStr(.DeliveryRunID)
                sSQL += ", [DropSequence] = " & CStr(.DropSequence)
                sSQL += ", [ChargeZoneID] = " & CStr(.ChargeZoneID)
                sSQL += ", [FreightTypeID] = " & CStr(.FreightTypeID)
                sSQL += ", [PreDeliveryConfirmation] = " & CStr(.PreDeliveryConfirmation)
                sSQL += ", [SalesWarehouseID] = " & CStr(.SalesWarehouseID)
                sSQL += ", [MergeBackOrdersFlag] = " & CStr(.MergeBackOrdersFlag)
                sSQL += ", [SubContractorChargeAccountID] = " & CStr(.SubcontractorChargeAccountID)
                sSQL += ", [SubContractorCalculationAccountID] = " & CStr(.SubContractorCalculationAccountID)
                sSQL += ", [SenderReceiverGroupID] = " & CStr(.SenderReceiverGroupID)
                sSQL += ", [DirectDeliveryFlag] = " & CStr(.DirectDeliveryFlag)
                sSQL += ", [ConsignmentPickupOptionID] = " & CStr(.ConsignmentPickupOptionID)
                sSQL += ", [VendorNumber] = " & typConnection.dbcConnector.Str2SQL(.VendorNumber)
                sSQL += ", [ExciseDoesNotApply] = " & CStr(.ExciseDoesNotApply)
                sSQL += ", [SpecialInstructions] = " & typConnection.dbcConnector.Str2SQL(.SpecialInstructions)
                sSQL += ", [HandUnloadFlag] = " & CStr(.HandUnloadFlag)
                sSQL += ", [TailLiftFlag] = " & CStr(.TailLiftFlag)
                sSQL += ", [DangerousGoodsFlag] = " & CStr(.DangerousGoodsFlag)
                sSQL += " WHERE [ID] = " & CStr(.ID)

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod().Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a single INSERT whose 38 column names are paired by position with the VALUES list
    ''' below, so a column added or removed must change both lists at the same position.
    ''' InsertSenderReceiver places this text inside a batch and follows it directly with the
    ''' identity capture.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SenderReceiver(ByVal typSenderReceiver As cls_SenderReceiver, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try

            With typSenderReceiver

                sSQL = " INSERT INTO [SenderReceiver] "
                sSQL += " ( "
                sSQL += "  [Code] "
                sSQL += ", [Name] "
                sSQL += ", [ContactPerson] "
                sSQL += ", [Notes] "
                sSQL += ", [Active] "
                sSQL += ", [AddressID] "
                sSQL += ", [DebtorID] "
                sSQL += ", [CreditorID] "
                sSQL += ", [PickupDeliveryAreaID] "
                sSQL += ", [DateCreated] "
                sSQL += ", [CreatedByID] "
                sSQL += ", [UserDef1] "
                sSQL += ", [UserDef2] "
                sSQL += ", [UserDef3] "
                sSQL += ", [UserDef4] "
                sSQL += ", [DebtorDefault] "
                sSQL += ", [CreditorDefault] "
                sSQL += ", [SalesmanID] "
                sSQL += ", [SalesAreaID] "
                sSQL += ", [DealerID] "
                sSQL += ", [DeliveryRunID] "
                sSQL += ", [DropSequence] "
                sSQL += ", [ChargeZoneID] "
                sSQL += ", [FreightTypeID] "
                sSQL += ", [PreDeliveryConfirmation] "
                sSQL += ", [SalesWarehouseID] "
                sSQL += ", [MergeBackOrdersFlag] "
                sSQL += ", [SubcontractorChargeAccountID] "
                sSQL += ", [SubcontractorCalculationAccountID] "
                sSQL += ", [SenderReceiverGroupID] "
                sSQL += ", [DirectDeliveryFlag] "
                sSQL += ", [ConsignmentPickupOptionID] "
                sSQL += ", [VendorNumber] "
                sSQL += ", [ExciseDoesNotApply] "
                sSQL += ", [SpecialInstructions] "
                sSQL += ", [HandUnloadFlag] "
                sSQL += ", [TailLiftFlag] "
                sSQL += ", [DangerousGoodsFlag] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSQL += ", " & CStr(.Active)
                sSQL += ", " & CStr(.AddressID)
                sSQL += ", " & CStr(.DebtorID)
                sSQL += ", " & CStr(.CreditorID)
                sSQL += ", " & CStr(.PickupDeliveryAreaID)
                ' DateCreated and CreatedByID come from the server clock and the logged-on user,
                ' not from the object, so values set on a new object before the insert are
                ' discarded.
                sSQL += ", " & "GETDATE() "
                sSQL += ", " & typConnection.chlHandler.UserID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
                sSQL += ", " & CStr(.DebtorDefault)
                sSQL += ", " & CStr(.CreditorDefault)
                sSQL += ", " & CStr(.SalesmanID)
                sSQL += ", " & CStr(.SalesAreaID)
                sSQL += ", " & CStr(.DealerID)
                sSQL += ", " & CStr(.DeliveryRunID)
                sSQL += ", " & CStr(.DropSequence)
                sSQL += ", " & CStr(.ChargeZoneID)
                sSQL += ", " & CStr(.FreightTypeID)
                sSQL += ", " & CStr(.PreDeliveryConfirmation)
                sSQL += ", " & CStr(.SalesWarehouseID)
                sSQL += ", " & CStr(.MergeBackOrdersFlag)
                sSQL += ", " & CStr(.SubcontractorChargeAccountID)
                sSQL += ", " & CStr(.SubContractorCalculationAccountID)
                sSQL += ", " & CStr(.SenderReceiverGroupID)
                sSQL += ", " & CStr(.DirectDeliveryFlag)
                sSQL += ", " & CStr(.ConsignmentPickupOptionID)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.VendorNumber)
                sSQL += ", " & CStr(.ExciseDoesNotApply)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.SpecialInstructions)
                sSQL += ", " & CStr(.HandUnloadFlag)
                sSQL += ", " & CStr(.TailLiftFlag)
                sSQL += ", " & CStr(.DangerousGoodsFlag)
                sSQL += " ) "


            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod().Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Only the base SenderReceiver row with the object's ID is targeted by this text. On failure
    ''' the same LogCriticalError substitution as the other builders is returned.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SenderReceiver(ByVal typSenderReceiver As cls_SenderReceiver, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""

        Try


            sSQL = " DELETE [SenderReceiver] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typSenderReceiver.ID


        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod().Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Generates the SQL statement needed for the Populate/GetDetails procedures.
    ''' </summary>
    ''' <returns>SQL Statement</returns>
    Public Shared Function GetSQL_SenderReceiver(sCondition As String, typConnection As clsConnectionVars) As String

        ' The select is wrapped in a derived table re-aliased as [SenderReceiver], and sCondition
        ' is appended after that alias. A condition on [Code] or [Name] therefore compares the
        ' language-resolved values, and an empty condition returns all rows. For example,
        ' sCondition ' WHERE ID = 42' yields the single row with ID 42.
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT * FROM ("
            sSQL += " SELECT "
            sSQL += "  [SenderReceiver].[ID] "
            ' GenerateMLFieldStatement fragments are concatenated with no separator before the
            ' next column. Each returned fragment must therefore end with its own comma, which is
            ' why there is a leading comma before Code but none before [DebtorID] or [Active].
            sSQL += ", " & typConnection.chlHandler.GenerateMLFieldStatement("Code", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("Name", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("ContactPerson", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("Notes", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += "  [DebtorID] "
            sSQL += ", [CreditorID] "
            sSQL += ", [AddressID] "
            sSQL += ", [PickupDeliveryAreaID] "
            sSQL += ", [DateCreated] "
            sSQL += ", [CreatedByID] "
            sSQL += ", [LastUpdated] "
            sSQL += ", [UpdatedByID] "
            sSQL += ", " & typConnection.chlHandler.GenerateMLFieldStatement("UserDef1", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("UserDef2", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("UserDef3", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += typConnection.chlHandler.GenerateMLFieldStatement("UserDef4", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += "  [Active] "
            sSQL += ", [DebtorDefault] "
            sSQL += ", [CreditorDefault] "
            sSQL += ", [SalesManID] "
            sSQL += ", [SalesAreaID] "
            sSQL += ", [DealerID] "
            sSQL += ", [DeliveryRunID] "
            sSQL += ", [DropSequence] "
            sSQL += ", [ChargeZoneID] "
            sSQL += ", [FreightTypeID] "
            sSQL += ", [PreDeliveryConfirmation] "
            sSQL += ", [SalesWarehouseID] "
            sSQL += ", [MergeBackOrdersFlag] "
            sSQL += ", [SubcontractorChargeAccountID] "
            sSQL += ", [SubcontractorCalculationAccountID] "
            sSQL += ", [SenderReceiverGroupID] "
            sSQL += ", [DirectDeliveryFlag] "
            sSQL += ", [ConsignmentPickupOptionID] "
            sSQL += ", [VendorNumber] "
            sSQL += ", [ExciseDoesNotApply] "
            sSQL += ", [SpecialInstructions] "
            sSQL += ", [HandUnloadFlag] "
            sSQL += ", [TailLiftFlag] "
            sSQL += ", [DangerousGoodsFlag] "
            sSQL += " FROM [SenderReceiver] "
            ' The language restriction sits in the ON clause of a LEFT JOIN. A record without a
            ' translation row for the current language still appears once, with its
            ' SenderReceiver_ML columns null, instead of being dropped as a WHERE filter would do.
            sSQL += " LEFT JOIN [SenderReceiver_ML] "
            sSQL += " ON [SenderReceiver_ML].[SenderReceiverID] = [SenderReceiver].[ID]"
            sSQL += " AND [SenderReceiver_ML].[LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
            sSQL += " ) AS [SenderReceiver] "
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod().Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Populates the cls_SenderReceiver object from the records data.
    ''' </summary>
    ''' <param name="dstDataset">Dataset which contains the records details.</param>
    ''' <returns>Populated class object or a empty class object if populate failed.</returns>
    Public Shared Function Populate_SenderReceiver(ByVal dstDataset As DataSet, ByVal typConnection As clsConnectionVars) As cls_SenderReceiver

        'Local Object Declarations
        Dim returnObj As New cls_SenderReceiver              'sets the return object/value.

        ' Only the first row of the first table is read, and extra rows are ignored. On an empty
        ' dataset or an error the freshly constructed object is returned unchanged, and
        ' GetSenderReceiver treats an ID of 0 as that blank result.
        Try

            'check that the incoming dataset contains a record
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                ' DatasetIsEmpty answers in three states: True for no rows, False for at least one
                ' row, and Error when the connector failed. In the Error case the connector's
                ' stored exception is reported.
                Case TrueFalseErrorType.True
                    'Return blank object. (This is for if the record has previously been deleted)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.False
                    'Normal process.

                    Dim drwCurrent As DataRow = dstDataset.Tables(0).Rows(0)

                    With returnObj

                        .ID = CLng(drwCurrent.Item("ID"))
                        .Code = drwCurrent.Item("Code").ToString
                        .Name = drwCurrent.Item("Name").ToString
                        .ContactPerson = drwCurrent.Item("ContactPerson").ToString
                        .Notes = drwCurrent.Item("Notes").ToString
                        .Active = CInt(drwCurrent.Item("Active"))
                        .DebtorID = CLng(drwCurrent.Item("DebtorID"))
                        .CreditorID = CLng(drwCurrent.Item("CreditorID"))
                        .AddressID = CLng(drwCurrent.Item("AddressID"))
                        .PickupDeliveryAreaID = CLng(drwCurrent.Item("PickupDeliveryAreaID"))
                        ' DateCreated and LastUpdated are the only columns checked for DBNull. A
                        ' DBNull in any numeric column makes CLng or CInt raise; the catch reports
                        ' it and returns the object with only the fields set before that point.
                        If Not IsDBNull(drwCurrent.Item("DateCreated")) Then .DateCreated = CDate(drwCurrent.Item("DateCreated"))
                        .CreatedByID = CLng(drwCurrent.Item("CreatedByID"))
                        If Not IsDBNull(drwCurrent.Item("LastUpdated")) Then .LastUpdated = CDate(drwCurrent.Item("LastUpdated"))
                        .UpdatedByID = CLng(drwCurrent.Item("UpdatedByID"))
                        .UserDef1 = drwCurrent.Item("UserDef1").ToString
                        .UserDef2 = drwCurrent.Item("UserDef2").ToString
                        .UserDef3 = drwCurrent.Item("UserDef3").ToString
                        .UserDef4 = drwCurrent.Item("UserDef4").ToString
                        .DebtorDefault = CInt(drwCurrent.Item("DebtorDefault"))
                        .CreditorDefault = CInt(drwCurrent.Item("CreditorDefault"))

                        '-------------------------------------------------------------------------------------------------
                        ' Added SalesmanID
                        '-------------------------------------------------------------------------------------------------
                        .SalesmanID = CLng(drwCurrent.Item("SalesmanID"))

                        '-------------------------------------------------------------------------------------------------
                        ' Added SalesAreaID
                        '-------------------------------------------------------------------------------------------------
                        .SalesAreaID = CLng(drwCurrent.Item("SalesAreaID"))

                        '-------------------------------------------------------------------------------------------------
                        ' Added DealerID
                        '-------------------------------------------------------------------------------------------------
                        .DealerID = CLng(drwCurrent.Item("DealerID"))

                        '-------------------------------------------------------------------------------------------------
                        ' Added DeliveryRunID
                        '-------------------------------------------------------------------------------------------------
                        .DeliveryRunID = CLng(drwCurrent.Item("DeliveryRunID"))
                        ' The delivery run read from the row is kept separately.
                        ' UpdateSenderReceiver compares it with DeliveryRunID at save time and
                        ' resets DropSequence to 0 when the run has changed.
                        ._OrigDeliveryRunID = CLng(drwCurrent.Item("DeliveryRunID"))
                        .DropSequence = CInt(drwCurrent.Item("DropSequence"))

                        '-------------------------------------------------------------------------------------------------
                        ' Added ChargeZoneID
                        '-------------------------------------------------------------------------------------------------
                        .ChargeZoneID = CLng(drwCurrent.Item("ChargeZoneID"))

                        '-------------------------------------------------------------------------------------------------
                        ' Added FreightTypeID
                        '-------------------------------------------------------------------------------------------------
                        .FreightTypeID = CLng(drwCurrent.Item("FreightTypeID"))

                        .PreDeliveryConfirmation = CInt(drwCurrent.Item("PreDeliveryConfirmation"))
                        .SalesWarehouseID = CLng(drwCurrent.Item("SalesWarehouseID"))

                        .MergeBackOrdersFlag = CInt(drwCurrent.Item("MergeBackOrdersFlag"))

                        '-------------------------------------------------------------------------------------------------
                        ' SubContractor Changes
                        '-------------------------------------------------------------------------------------------------
                        .SubcontractorChargeAccountID = CLng(drwCurrent.Item("SubcontractorChargeAccountID"))
                        .SubContractorCalculationAccountID = CLng(drwCurrent.Item("SubcontractorCalculationAccountID"))

                        '-------------------------------------------------------------------------------------------------
                        ' Added SenderReceiverGroupID
                        '-------------------------------------------------------------------------------------------------
                        .SenderReceiverGroupID = CLng(drwCurrent.Item("SenderReceiverGroupID"))

                        '-------------------------------------------------------------------------------------------------
                        ' #Sender Receivers with consignments
                        '-------------------------------------------------------------------------------------------------
                        .DirectDeliveryFlag = CInt(drwCurrent.Item("DirectDeliveryFlag"))
                        .ConsignmentPickupOptionID = CLng(drwCurrent.Item("ConsignmentPickupOptionID"))

                        ' CStr raises on DBNull, whereas the ToString calls used for the other
                        ' text columns return an empty string. This column must hold a value for
                        ' population to reach the remaining fields.
                        .VendorNumber = CStr(drwCurrent.Item("VendorNumber"))
                        .ExciseDoesNotApply = CInt(drwCurrent.Item("ExciseDoesNotApply"))
                        .SpecialInstructions = drwCurrent.Item("SpecialInstructions").ToString()
                        .HandUnloadFlag = CInt(drwCurrent.Item("HandUnloadFlag"))
                        .TailLiftFlag = CInt(drwCurrent.Item("TailLiftFlag"))
                        .DangerousGoodsFlag = CInt(drwCurrent.Item("DangerousGoodsFlag"))

                    End With

            End Select

        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        Return returnObj

    End Function

    ''' <summary>
    ''' Checks if the record already exists.
    ''' </summary>
    ''' <param name="sCode">The code of the record to search for.</param>
    ''' <returns>TRUE if exists, otherwise FALSE.</returns>
    Public Shared Function IsExist_SenderReceiver(ByVal sCode As String,
                                                  ByVal lSearchID As Long,
                                                  ByVal bDebtor As Boolean,
                                                  ByVal typConnection As clsConnectionVars,
                                                  Optional ByVal lExceptID As Long = 0,
                                                  Optional ByRef lExistID As Long = 0) As Boolean

        ' Builds a filter on Code within one debtor or creditor, excludes lExceptID, and runs it
        ' through GetSQL_SenderReceiver, so Code is compared after language resolution. With the
        ' default lExceptID of 0, only an ID of 0 is excluded; passing the ID of the record being
        ' edited stops it matching itself. For example, code ABC, lSearchID 12, bDebtor True and
        ' lExceptID 30 give a WHERE on the Str2SQL form of ABC, And [ID] <> 30, And [DebtorID] =
        ' 12.
        Dim bReturn As Boolean = False

        Try

            Dim sSearch As String = ""
            Dim dstTemp As DataSet
            Dim sSQL As String = ""

            'Add the code into the search.
            sSearch = " WHERE [Code] = " & typConnection.dbcConnector.Str2SQL(sCode)
            sSearch &= " And [ID] <> " & lExceptID
            If bDebtor Then
                sSearch &= " And [DebtorID] = " & lSearchID

            Else
                sSearch &= " And [CreditorID] = " & lSearchID

            End If

            'Retrieve the record sent in from the database.
            sSQL = GetSQL_SenderReceiver(sSearch, typConnection)
            dstTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            'Check if the record is empty.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstTemp)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True         'Prevents updating.
                Case TrueFalseErrorType.True
                    Return bReturn
                Case TrueFalseErrorType.False
                    'A record exists.
                    lExistID = CLng(dstTemp.Tables(0).Rows(0).Item("ID"))
                    ' Only the first matching row's ID is passed back through lExistID. With no
                    ' ORDER BY, which row comes first among several sharing the code is left to
                    ' the database.
                    Return True

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' The exception path answers True, as the Error case does, so a caller never proceeds
            ' on a duplicate check that did not complete.
            Return True
        End Try

        Return bReturn

    End Function

    ''' <summary>
    ''' Updates the SenderReceiver record in the database.
    ''' </summary>
    ''' <returns>SUCCESSFUL (True, False)</returns>
    Public Shared Function UpdateSenderReceiver(ByVal typSenderReceiver As cls_SenderReceiver, ByVal typConnection As clsConnectionVars, Optional ByVal bWIthinTxn As Boolean = False) As Boolean

        ' Saves an existing record in this order: address; then one batch of e-mails, telephones,
        ' the row update and delivery charge accounts; then depots; then multilingual text. It
        ' stops at the first failure. When bWIthinTxn is True the caller owns the transaction, so
        ' nothing is begun, committed or rolled back here and a False result leaves the rollback
        ' to the caller.
        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = ""

            If Not bWIthinTxn Then
                bReturn = typConnection.dbcConnector.BeginTransaction
            Else
                bReturn = True
            End If

            If bReturn = False Then
                'if the transaction failed don't bother doing anything else.
                Return bReturn
            End If

            'Save Address
            typSenderReceiver.AddressID = clsAddress.SaveAddress(typSenderReceiver.Address, typConnection)
            ' SaveAddress returns the address ID, and any value of -1 or lower is taken as
            ' failure. The ID is stored on the object before the update text is built, so the
            ' AddressID column receives the saved address.
            If typSenderReceiver.AddressID > -1 Then
                bReturn = True
            Else
                bReturn = False
            End If

            ' For example, a record loaded on run 4 and moved to run 9 is saved with DropSequence
            ' 0, since its old drop position belonged to run 4.
            If typSenderReceiver.DeliveryRunID <> typSenderReceiver._OrigDeliveryRunID Then
                'The Deliveryrun has changed, unset the dropsequence
                typSenderReceiver.DropSequence = 0
            End If

            If bReturn Then
                ' E-mails, telephones, the row update and the charge accounts are joined into one
                ' text and sent in a single ExecTransaction call, so they succeed or fail as one
                ' call. The contact helpers' output is separated by vbNewLine.
                sSQL = SaveEmails(typSenderReceiver, typConnection) + vbNewLine
                sSQL += SaveTelephoneNumbers(typSenderReceiver, typConnection) + vbNewLine
                ' Exactly one update form is chosen. The full form is used when multilingual
                ' editing is display-only or the current language is the default; otherwise the
                ' non-multilingual form is used, and its omitted text columns are written later by
                ' clsSenderReceiver_ML.
                If sysInfo.MultiLingualDisplayOnly Or typConnection.chlHandler.Language.CurrentLanguageID = typConnection.chlHandler.Language.DefaultLanguageID Then
                    sSQL += GetSQL_Update_SenderReceiver(typSenderReceiver, typConnection)
                Else
                    sSQL += GetSQL_Update_SenderReceiver_NonML(typSenderReceiver, typConnection)
                End If
                sSQL += SaveSenderReceiverDeliveryChargeAccountDetails(typSenderReceiver, typConnection) + vbNewLine

                bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

            ' Depots are saved only after the batch has succeeded, and a failed depot save turns
            ' the whole method into a rollback when it owns the transaction.
            If bReturn Then
                'Save the Delivery Run Depots
                bReturn = clsSenderReceiverDepot.SaveSenderReceiverDepot(typSenderReceiver, typConnection)
            End If

            'If in multilingual mode and the current language is NOT the same as the default language.
            If bReturn AndAlso Not sysInfo.MultiLingualDisplayOnly And Not typConnection.chlHandler.Language.CurrentLanguageID() = typConnection.chlHandler.Language.DefaultLanguageID Then
                'Update the multilingual fields
                bReturn = clsSenderReceiver_ML.Update_SenderReceiver_ML(typSenderReceiver, typConnection)
            End If

            ' Only the owner of the transaction commits. On failure, the error shown is the
            ' connector's last recorded exception, since no local exception exists on this path.
            If Not bWIthinTxn Then
                If bReturn Then
                    bReturn = typConnection.dbcConnector.CommitTransaction
                End If

                If bReturn = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                End If
            End If

        Catch ex As Exception
            bReturn = False
            If Not bWIthinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn
    End Function

    ''' <summary>
    ''' Inserts the SenderReceiver record in the database.
    ''' </summary>
    ''' <returns>SUCCESSFUL (True, False)</returns>
    Public Shared Function InsertSenderReceiver(ByVal typSenderReceiver As cls_SenderReceiver,
                                                ByVal typConnection As clsConnectionVars,
                                                Optional ByRef lNewID As Long = 0,
                                                Optional ByVal bWithinTxn As Boolean = False) As Boolean

        ' Creates a new record. The address is saved first, then one query inserts the row and
        ' saves its e-mails and telephones using the identity held in @SenderReceiverID, and then
        ' depots and delivery charge accounts are saved against the new ID. lNewID returns the
        ' identity to the caller, and the object's ID is set to it when the insert succeeds.
        Dim bReturn As Boolean = False

        Try

            Dim sSQL As String = ""

            'reset the ID as this is a new record.
            typSenderReceiver.ID = 0

            'If inserting at the parent level can't start a transaction as this will nest them, if we need a specific level to wrap the transaction then the caller should do it.
            'There are 2 types of inserts that can call into this and we only want to wrap once.
            If Not bWithinTxn Then typConnection.dbcConnector.BeginTransaction()

            'Save Address
            typSenderReceiver.AddressID = clsAddress.SaveAddress(typSenderReceiver.Address, typConnection)
            ' Unlike the update path, bReturn starts False and is raised only here. A failed
            ' address save therefore skips every later step and ends with a False result.
            If typSenderReceiver.AddressID > -1 Then
                bReturn = True
            End If

            If bReturn Then
                ' The batch runs through GetDataSet rather than ExecTransaction because its final
                ' SELECT returns the new identity. @@IDENTITY is captured immediately after the
                ' INSERT, before any child statement in the batch can insert rows of its own.
                sSQL += "Declare @SenderReceiverID As BigInt " + vbNewLine
                sSQL += GetSQL_Insert_SenderReceiver(typSenderReceiver, typConnection)                          'Gets the SQL to create the record.
                sSQL += "Set @SenderReceiverID = @@IDENTITY " + vbNewLine                                       'Returns the ID of the new record.
                ' The e-mail and telephone helpers are skipped when their arrays are Nothing.
                ' Because the object's ID was reset to 0 above, the helpers clear each child's ID
                ' and point it at @SenderReceiverID, a variable that exists only inside this
                ' batch.
                If Not IsNothing(typSenderReceiver.Email) Then                                                  'Save the emails
                    sSQL += clsSenderReceiver.SaveEmails(typSenderReceiver, typConnection) + vbNewLine
                End If
                If Not IsNothing(typSenderReceiver.Telephone) Then                                              'Save the telephone numbers
                    sSQL += clsSenderReceiver.SaveTelephoneNumbers(typSenderReceiver, typConnection) + vbNewLine
                End If

                ' This final SELECT makes the new identity come back as column ID in the first row
                ' of the first table.
                sSQL += " Select @SenderReceiverID As ID "

                Dim dstTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                ' Any result other than Error is taken as success, and the first row's ID is read
                ' as the new identity.
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dstTemp)

                    Case TrueFalseErrorType.Error
                        bReturn = False

                    Case Else
                        lNewID = CLng(dstTemp.Tables(0).Rows(0).Item("ID"))     'Populate the new record ID.

                End Select

            End If

            'Save the Delivery Run Depots
            If bReturn Then
                ' The new ID must be on the object before depots are saved and before the charge
                ' accounts are stamped below, since both read it from typSenderReceiver.ID.
                typSenderReceiver.ID = lNewID
                bReturn = clsSenderReceiverDepot.SaveSenderReceiverDepot(typSenderReceiver, typConnection)
            End If

            If bReturn Then
                'Save the Charge Accounts.
                For Each oAccount As cls_DeliveryChargeAccount In typSenderReceiver._typDeliveryChargeAccounts
                    ' Charge account SQL is built after the insert batch has run, outside the
                    ' scope of @SenderReceiverID. Each account therefore receives the real numeric
                    ' ID as its ReferenceID.
                    oAccount.ReferenceID = typSenderReceiver.ID
                Next

                sSQL = SaveSenderReceiverDeliveryChargeAccountDetails(typSenderReceiver, typConnection)
                ' An empty result means there are no account statements to run, and bReturn keeps
                ' its current value.
                If sSQL <> "" Then bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            End If

            If Not bWithinTxn Then
                If bReturn Then
                    bReturn = typConnection.dbcConnector.CommitTransaction()
                End If

                If bReturn = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return False
                End If
            End If

        Catch ex As Exception
            bReturn = False
            If Not bWithinTxn Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

    Public Shared Function SaveEmails(
                                           ByVal typSenderReceiver As cls_SenderReceiver,
                                           ByVal typConnection As clsConnectionVars
                                      ) As String

        Dim sReturn As String = ""

        Try


            For i As Integer = 0 To typSenderReceiver.Email.Length - 1

                With typSenderReceiver.Email(i)
                    .ReferenceType = ReferenceType.SENDERRECEIVER
                    .ReferenceID = typSenderReceiver.ID
                    ._SQL_ReferenceID = "@SenderReceiverID"

                    If typSenderReceiver.ID = 0 Then
                        .ID = 0
                    End If
                End With

                sReturn += (clsEmail.GetSQL_SaveEmail(typSenderReceiver.Email(i), typConnection))
            Next


        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod().Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function
    ''' <summary>
    ''' Applies the same stamping and concatenation as SaveEmails to the Telephone array, using
    ''' clsTelephone.GetSQL_SaveTelephone. Both helpers must keep using the variable name that
    ''' InsertSenderReceiver declares in its batch.
    ''' </summary>
    Public Shared Function SaveTelephoneNumbers(
                                           ByVal typSenderReceiver As cls_SenderReceiver,
                                           ByVal typConnection As clsConnectionVars
                                      ) As String

        Dim sReturn As String = ""

        Try

            For i As Integer = 0 To typSenderReceiver.Telephone.Length - 1

                With typSenderReceiver.Telephone(i)
                    .ReferenceType = ReferenceType.SENDERRECEIVER
                    .ReferenceID = typSenderReceiver.ID
                    ._SQL_ReferenceID = "@SenderReceiverID"

                    If typSenderReceiver.ID = 0 Then
                        .ID = 0
                    End If
                End With

                sReturn += (clsTelephone.GetSQL_SaveTelephone(typSenderReceiver.Telephone(i), typConnection))
            Next


        Catch ex As Exception
            sReturn = "EXEC LogCriticalError '" + System.Reflection.MethodInfo.GetCurrentMethod().Name + "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sReturn

    End Function


    ''' <summary>
    ''' Returns a populated class object from the supplied search clause.
    ''' </summary>
    ''' <param name="sSearchClause">Condition to select the record.</param>
    ''' <returns>Populated class object or empty class object if the get failed.</returns>
    Public Shared Function GetSenderReceiver(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_SenderReceiver

        'Local Object Declarations
        Dim returnObj As New cls_SenderReceiver                 'sets the return object/value.

        ' sSearchClause is appended after the derived table built by GetSQL_SenderReceiver, as in
        ' ' WHERE ID = 42', so it sees the language-resolved columns, and only the first returned
        ' row is loaded. On success the address is loaded by AddressID and the telephone and
        ' e-mail lists by the record ID. On error or no rows, the object created by New is
        ' returned.
        Try

            'Local Object Declarations
            Dim dstDataset As DataSet               'Dataset to hold the record.
            Dim sSQL As String = ""                 'SQL statement.

            'get the SQL statement for the lookup.
            sSQL = clsSenderReceiver.GetSQL_SenderReceiver(sSearchClause, typConnection)

            'get the record from the database.
            dstDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            'check that the incoming dataset contains a record
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dstDataset)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

                Case TrueFalseErrorType.True
                    'Return blank object. (This is for if the record has previously been deleted)

                Case TrueFalseErrorType.False
                    'Normal process.

                    returnObj = clsSenderReceiver.Populate_SenderReceiver(dstDataset, typConnection)

                    ' An ID of 0 after population means nothing usable was read. Empty arrays are
                    ' set instead of querying children for ID 0, so callers can loop over
                    ' Telephone and Email without a Nothing check.
                    If returnObj.ID = 0 Then
                        returnObj.Telephone = New cls_Telephone() {}
                        returnObj.Email = New cls_Email() {}
                    Else

                        With returnObj
                            clsAddress.GetAddress(typConnection, .AddressID, .Address)
                            .Telephone = clsTelephone.Populate_Telephone(typConnection, ReferenceType.SENDERRECEIVER, .ID)
                            .Email = clsEmail.Populate_Email(typConnection, ReferenceType.SENDERRECEIVER, .ID)
                        End With

                    End If


            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return returnObj

    End Function

    ''' <summary>
    ''' IDs below 1 return a blank object without touching the database. Any other value becomes a
    ''' clause, for example 42 becomes ' WHERE ID = 42', which is passed to the string overload
    ''' above.
    ''' </summary>
    Public Shared Function GetSenderReceiver(ByVal lSenderReceiverID As Long, ByVal typConnection As clsConnectionVars) As cls_SenderReceiver

        Dim objectSR As New cls_SenderReceiver

        Try

            If lSenderReceiverID < 1 Then Return objectSR

            objectSR = GetSenderReceiver(" WHERE ID = " & lSenderReceiverID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return objectSR

    End Function

    ''' <summary>
    ''' Resolves one sender/receiver for the advanced text box from an ID, a code or a name. It
    ''' writes the found ID, Code and Name back through the ByRef arguments and returns True only
    ''' for exactly one match. When sSearch1 or sSearch2 yield a positive number, they narrow the
    ''' match to a debtor or a creditor.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Try
            Dim sSQL As String = ""

            If (eSearch = AdvancedTextBox.eSearchField.Code) And (sCode = "") Then
                Return False
            End If

            ' For code and name searches the inner select is wrapped so TOP 2 applies to the
            ' resolved columns. Fetching two rows is enough to tell a unique match from an
            ' ambiguous one, which is rejected further down; the parenthesis opened here is closed
            ' only in the matching branch below.
            If eSearch <> AdvancedTextBox.eSearchField.ID Then

                sSQL += " SELECT TOP 2 * FROM ("
            End If

            sSQL += " SELECT "
            sSQL += "  [SenderReceiver].[ID] "
            sSQL += ", " & chlHandler.GenerateMLFieldStatement("Code", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += chlHandler.GenerateMLFieldStatement("Name", "SenderReceiver", "SenderReceiver_ML", "")
            sSQL += "  [DebtorID] "
            sSQL += ", [CreditorID] "
            sSQL += " FROM [SenderReceiver] "
            sSQL += " LEFT JOIN [SenderReceiver_ML] "
            sSQL += "    ON [SenderReceiver_ML].[SenderReceiverID] = [SenderReceiver].[ID]"
            sSQL += "    AND [SenderReceiver_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID

            If eSearch = AdvancedTextBox.eSearchField.ID Then

                ' ID lookups have no wrapper to close and no Active filter, so an inactive record
                ' can still be resolved from a stored ID.
                sSQL += " WHERE [SenderReceiver].[ID] = " & lID
            Else
                ' Without any code, name, debtor or creditor value there is nothing to search on,
                ' so the lookup returns False before querying.
                If sCode = "" And sDescription = "" And sSearch1 = "" And sSearch2 = "" Then Return False

                ' Active is filtered inside the derived table. The closing parenthesis and alias
                ' then complete the wrapper, leaving the outer WHERE to compare the
                ' language-resolved Code or Name.
                sSQL += " WHERE [SenderReceiver].[Active] = " & YesNoType.Yes & " ) As [SenderReceiver] "
                sSQL += " WHERE "

                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL += " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL += " [Name] = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select

                ' When GetValue gives a positive number for sSearch1, that debtor's rows are
                ' accepted together with rows with DebtorID 0 and rows of the debtor whose
                ' DebtorNo is 'WEBCODE'. For example, a value of 15 lets DebtorID 15, 0 or that
                ' debtor's ID through.
                If gcmlFunction.GetValue(sSearch1, -1) > 0 Then
                    sSQL += " AND ([DebtorID] = " & gcmlFunction.GetValue(sSearch1, -1) & " OR [DebtorID] = 0 OR DebtorID = (select ID from Debtor where DebtorNo ='WEBCODE'))"
                End If

                ' The creditor filter works the same way but accepts only the given creditor or
                ' CreditorID 0, with no WEBCODE exception.
                If gcmlFunction.GetValue(sSearch2, -1) > 0 Then
                    sSQL += " AND ([CreditorID] = " & gcmlFunction.GetValue(sSearch2, -1) & " OR [CreditorID] = 0)"
                End If

            End If

            Dim dstData As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)

            'Test the results
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dstData)
                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    ' Two rows mean the code or name matches more than one record. Nothing is
                    ' chosen, and the ByRef arguments keep their input values.
                    If dstData.Tables(0).Rows.Count > 1 Then
                        'too many rows
                        Return False
                    Else
                        'Populate the variables
                        sCode = CStr(dstData.Tables(0).Rows(0).Item("Code"))
                        sDescription = (CStr(dstData.Tables(0).Rows(0).Item("Name")))
                        lID = CLng(dstData.Tables(0).Rows(0).Item("ID"))
                        Return True
                    End If

                Case Else
                    Return False
            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Exclamation)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Picks the default active sender/receiver for a debtor (bDebtor True) or a creditor. Rows are
    ''' ordered by the matching default flag, descending, and at most two are fetched. The first row
    ''' wins if its flag is Yes; otherwise a lone row is chosen as the only candidate, and two
    ''' unflagged rows give 0. For example, a creditor with two active unflagged rows returns 0,
    ''' while one with a single unflagged row returns that row's ID.
    ''' </summary>
    Public Shared Function GetDefaultSenderReceiverID(ByVal lSearchID As Long, ByVal bDebtor As Boolean, ByVal typConnection As clsConnectionVars, Optional lExceptID As Long = 0) As Long

        Dim lReturn As Long = 0

        Try

            Dim sSQL As String = ""
            Dim sSearch As String = ""
            Dim dstTemp As DataSet
            Dim sOrderBy As String = ""

            If bDebtor Then
                sSearch &= " WHERE DebtorID = " & lSearchID
                sOrderBy &= " ORDER BY DebtorDefault Desc "
            Else
                sSearch &= " WHERE CreditorID = " & lSearchID
                sOrderBy &= " ORDER BY CreditorDefault Desc "
            End If

            sSearch &= " AND Active = " & YesNoType.Yes

            ' With lExceptID set, the search looks for another record that is already the default,
            ' leaving out the one being edited. For example, lExceptID 30 for debtor 12 returns
            ' the ID of another active default row of debtor 12, or 0 when there is none.
            If lExceptID > 0 Then
                sSearch &= " AND ID <> " & lExceptID
                If bDebtor Then
                    sSearch &= " AND DebtorDefault = " & YesNoType.Yes
                Else
                    sSearch &= " AND CreditorDefault = " & YesNoType.Yes
                End If
            End If

            'Retrieve the record sent in from the database.
            sSQL &= " SELECT TOP 2 * FROM ("
            sSQL &= GetSQL_SenderReceiver(sSearch, typConnection)
            sSQL &= ") AS [Tmp] "

            sSQL &= sOrderBy

            With typConnection.dbcConnector

                dstTemp = .GetDataSet(sSQL)

                Select Case .DatasetIsEmpty(dstTemp)

                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, .GetErrorException(), MsgBoxStyle.Critical)

                    Case TrueFalseErrorType.False

                        With dstTemp.Tables(0)
                            'default by checking the default flag.
                            If (bDebtor And .Rows.Item(0)("DebtorDefault") = YesNoType.Yes) Or (Not bDebtor And .Rows.Item(0)("CreditorDefault") = YesNoType.Yes) Then
                                lReturn = .Rows.Item(0)("ID")
                            ElseIf .Rows.Count < 2 Then
                                'only one account, default it.
                                lReturn = .Rows.Item(0)("ID")
                            End If
                        End With

                End Select

            End With


        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

        ' 0 is also the result on a database error, an exception, or when no row matches.
        Return lReturn

    End Function

    ''' <summary>
    ''' Runs the SQL to update the drop sequence for every record passed in from the dataview.
    ''' </summary>
    ''' <param name="lDeliveryRunID">Delivery run ID.</param>
    ''' <param name="dtvLines">Dataview of the senderreceiver lines with the updated drop sequence.</param>
    ''' <returns>Boolean</returns>
    Public Shared Function UpdateDropSequenceNumbers(
                                    ByVal lDeliveryRunID As Long,
                                    ByVal dtvLines As DataView,
                                    ByVal typConnection As clsConnectionVars) As Boolean

        ' Opens its own transaction and runs one UPDATE per row of dtvLines, each setting
        ' DropSequence for that row's ID only while the record is still on lDeliveryRunID. The
        ' first failing statement stops the loop and everything is rolled back. With an empty
        ' view, bSuccess stays as BeginTransaction returned it, and the transaction is simply
        ' committed.
        Dim bSuccess As Boolean = False

        Try

            Dim sSQL As String = ""

            bSuccess = typConnection.dbcConnector.BeginTransaction()

            If bSuccess Then
                'Loop for each row to create the update statement.
                For Each drwRow As DataRowView In dtvLines
                    ' For example, a row with ID 8 and DropSequence 3 on run 5 gives UPDATE
                    ' SenderReceiver SET DropSequence = 3 WHERE ID = 8 AND DeliveryRunID = 5.
                    sSQL = "UPDATE SenderReceiver SET DropSequence = " & drwRow.Item("DropSequence")
                    sSQL &= " WHERE ID = " & drwRow.Item("ID").ToString
                    sSQL &= " AND DeliveryRunID = " & lDeliveryRunID

                    bSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If Not bSuccess Then
                        Exit For        'There was a problem or there are no lines.
                    End If

                Next
            End If

            'Process if the update was successful.
            If bSuccess Then
                bSuccess = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A failure at any point, including the commit, rolls back all drop sequence changes
            ' made by this call and reports the connector's last error.
            If Not bSuccess Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name,
                                                     typConnection.dbcConnector.GetErrorException(),
                                                     MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            bSuccess = False
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name,
                                     ex,
                                     MsgBoxStyle.Critical)
        End Try

        Return bSuccess

    End Function

    ''' <summary>
    ''' Delegates to clsDeliveryChargeAccount with the record's _typDeliveryChargeAccounts list and
    ''' returns the SQL text it builds, which the update path appends to its batch and the insert
    ''' path executes on its own. On an exception, the error is reported and Nothing is returned.
    ''' </summary>
    Private Shared Function SaveSenderReceiverDeliveryChargeAccountDetails(ByVal typSenderReceiver As cls_SenderReceiver, ByVal typConnection As clsConnectionVars) As String
        Try

            Return clsDeliveryChargeAccount.SaveDebtorDeliveryChargeAccountDetails(typSenderReceiver._typDeliveryChargeAccounts, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' toActive True sets Active to YesNoType.Yes. False sets it to YesNoType.No.
    ''' </summary>
    Public Shared Function SetActive(ByVal lSenderReceiverID As Long, ByVal toActive As Boolean, ByVal typConnection As clsConnectionVars) As Boolean

        ' Sets Active to YesNoType.Yes or No for one record and stamps LastUpdated and
        ' UpdatedByID; IDs of 0 or below return False without running SQL. The Active <> iActive
        ' condition leaves a record already in the requested state untouched, so its LastUpdated
        ' is not refreshed. The result is whatever ExecSQL reports.
        Dim bReturn As Boolean = True

        Try

            Dim iActive As Integer = YesNoType.Yes
            If toActive = False Then iActive = YesNoType.No

            Dim sSQL As String = ""
            If lSenderReceiverID <= 0 Then Return False

            sSQL = "UPDATE SenderReceiver SET Active = " & iActive
            sSQL += ", [LastUpdated] = GETDATE() "
            sSQL += ", [UpdatedByID] = " & typConnection.chlHandler.UserID
            sSQL += " WHERE ID = " & lSenderReceiverID
            sSQL += " AND Active <> " & iActive

            bReturn = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturn

    End Function

#End Region 'Public Shared Functions

End Class
