' Maps rows of the LoyaltyCustomerCard table to and from cls_LoyaltyCustomerCard objects, and
' defines a separate bindable customer model for screens. Reads build a SELECT of the four columns
' with GetSQL_LoyaltyCustomerCard, append a caller's clause, fetch it through the connector's
' GetDataSet, and turn the first table's rows into entities in Populate_LoyaltyCustomerCardList.
' Writes build an INSERT or UPDATE string from the entity's fields and run it in a transaction
' that is committed only when execution succeeds and rolled back otherwise. Each method catches
' its exceptions and passes them to the connection's chlHandler.Err_Handler, then returns a
' default value: an empty list, False, an empty or logging SQL string, or a new entity.
' cls_POSLoyaltyCustomer raises PropertyChanged from its display setters and keeps its address,
' email and phone objects in step with its flat text properties.
Imports CentralHandlerLibrary
Imports icsSync.cls_Sync

Public Class clsLoyaltyCustomerCard

    ''' <summary>
    ''' Populates a List(Of [Entity]) containing the [Entity] entries.
    ''' </summary>
    ''' <param name="dtsDataset">The dataset to populate the List from.</param>
    Public Shared Function Populate_LoyaltyCustomerCardList(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As List(Of cls_LoyaltyCustomerCard)
        ' Starts empty, so an empty dataset, a connector error and an exception before any row is
        ' added all return an empty list rather than Nothing.
        Dim retValue As New List(Of cls_LoyaltyCustomerCard)

        Try

            ' DatasetIsEmpty answers three ways: True when there are no rows, False when rows
            ' exist, Error when the connector failed; only False leads to decoding.
            Dim retDS As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If retDS <> DBConnector.TrueFalseErrorType.Error Then
                ' New dataset is populated
                If retDS = DBConnector.TrueFalseErrorType.False Then
                    ' iterate thru the data rows in the data table
                    ' and create a new entity class for each row
                    ' then apend the class to the entity list
                    For Each drwDataRow As DataRow In dtsDataset.Tables(0).Rows
                        Dim typLoyaltyCustomerCard As New cls_LoyaltyCustomerCard
                        '######################################################
                        ' Decode the data row into
                        ' a Enitity Class
                        '######################################################
                        typLoyaltyCustomerCard.ID = drwDataRow.Item("ID")
                        typLoyaltyCustomerCard.LoyaltyCustomerID = drwDataRow.Item("LoyaltyCustomerID")
                        ' Barcode goes through ToString, so a DBNull barcode becomes an empty
                        ' string instead of throwing.
                        typLoyaltyCustomerCard.Barcode = drwDataRow.Item("Barcode").ToString
                        typLoyaltyCustomerCard.StatusID = drwDataRow.Item("StatusID")

                        '######################################################
                        ' Add the Entity Class to the list
                        '######################################################
                        retValue.Add(typLoyaltyCustomerCard)
                    Next
                End If
            Else
                ' an error from the dbconnector
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try
        Return retValue
    End Function

#Region "LoyaltyCustomerCard SQL"


    ''' <summary>
    ''' Runs the UPDATE built by GetSQL_Update_LoyaltyCustomerCard inside its own transaction and
    ''' returns True only when both execution and commit report success.
    ''' </summary>
    Public Shared Function UpdateLoyaltyCustomerCard(ByVal typLoyaltyCustomerCard As cls_LoyaltyCustomerCard, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = ""
            ' ##########################################
            ' Start a SQL Transaction
            ' ##########################################
            typConnection.dbcConnector.BeginTransaction()

            'create the SQL

            sSQL = GetSQL_Update_LoyaltyCustomerCard(typLoyaltyCustomerCard, typConnection)
            ' When the barcode is empty the builder reports that and returns an empty string,
            ' which is still passed here; the value ExecTransaction returns for it then decides
            ' commit or rollback.
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn = True Then
                ' we need to check the result of the Update before
                ' we commit the SQL Transaction
                blnReturn = typConnection.dbcConnector.CommitTransaction
            End If

            ' Reached when execution failed and also when the commit itself failed, so one
            ' rollback-and-report path covers both.
            If blnReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                ' an error from the dbconnector
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch Ex As Exception
            ' Any exception after BeginTransaction ends here with a rollback before the report, so
            ' a half-run update is never committed by this method.
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Same transaction steps as UpdateLoyaltyCustomerCard, with the INSERT from
    ''' GetSQL_Insert_LoyaltyCustomerCard; nothing reads the new row's ID back, so the passed
    ''' entity's ID stays as it was.
    ''' </summary>
    Public Shared Function InsertLoyaltyCustomerCard(ByVal typLoyaltyCustomerCard As cls_LoyaltyCustomerCard, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnReturn As Boolean = False

        Try
            Dim sSQL As String = ""

            ' ##########################################
            ' Start a SQL Transaction
            ' ##########################################
            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_LoyaltyCustomerCard(typLoyaltyCustomerCard, typConnection)
            blnReturn = typConnection.dbcConnector.ExecTransaction(sSQL)

            If blnReturn = True Then
                ' we need to check the result of the Insert before
                ' we commit the SQL Transaction

                blnReturn = typConnection.dbcConnector.CommitTransaction()
            End If

            If blnReturn = False Then
                typConnection.dbcConnector.RollbackTransaction()
                ' an error from the dbconnector
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' After it has been reported, the connector's stored error is cleared here on the
                ' insert path only.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch Ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try
        Return blnReturn
    End Function


    ''' <summary>
    ''' Builds the INSERT text, or reports and returns "" when Barcode is empty; ID is not in the
    ''' column list, so the entity's ID is never written. Example: LoyaltyCustomerID 12, Barcode
    ''' "ABC", StatusID 1 gives VALUES ( 12, then the Str2SQL form of ABC, then 1 ).
    ''' </summary>
    Public Shared Function GetSQL_Insert_LoyaltyCustomerCard(ByVal typLoyaltyCustomerCard As cls_LoyaltyCustomerCard, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try

            With typLoyaltyCustomerCard
                ' A Nothing string also compares equal to "" in VB, so both are refused here,
                ' while a barcode made only of spaces passes.
                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Barcode] cannot be empty.", vbCritical)
                    Return sSQL
                End If
                sSQL = " INSERT INTO [LoyaltyCustomerCard] "
                sSQL &= " ( "
                sSQL &= "  [LoyaltyCustomerID] "
                sSQL &= ", [Barcode] "
                sSQL &= ", [StatusID] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                ' The Long fields are appended with &, which writes their plain digits with no
                ' quoting, e.g. 12 becomes 12 in the statement.
                sSQL &= .LoyaltyCustomerID
                ' Barcode, the only text column, is the only value passed through Str2SQL before
                ' it goes into the statement.
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Barcode)
                sSQL &= ", " & .StatusID
                sSQL &= " ) "
            End With

        Catch Ex As Exception
            ' On an exception the caller receives this EXEC string naming the failed method in
            ' place of any partly built INSERT, and the transaction methods execute whatever
            ' string they are given.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites all three synced columns of the row whose ID matches.
    ''' Example: ID 7, LoyaltyCustomerID 12, StatusID 1 ends with SET [LoyaltyCustomerID] = 12 ...
    ''' [StatusID] = 1 WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_Update_LoyaltyCustomerCard(ByVal typLoyaltyCustomerCard As cls_LoyaltyCustomerCard, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            With typLoyaltyCustomerCard
                If .Barcode = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Barcode] cannot be empty.", vbCritical)
                    Return sSQL
                End If
                sSQL = " UPDATE [LoyaltyCustomerCard] "
                sSQL &= " SET "
                sSQL &= "  [LoyaltyCustomerID] = " & .LoyaltyCustomerID
                sSQL &= ", [Barcode] = " & typConnection.dbcConnector.Str2SQL(.Barcode)
                sSQL &= ", [StatusID] = " & .StatusID
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The WHERE uses only ID, so the entity must still carry the ID it was loaded
                ' with; an entity with ID 0 gives WHERE [ID] = 0.
                sSQL &= .ID
            End With
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Needs only ID, so there is no barcode check; ID 7 gives DELETE [LoyaltyCustomerCard] WHERE
    ''' [ID] = 7. It only returns the text and does not run it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_LoyaltyCustomerCard(ByVal typLoyaltyCustomerCard As cls_LoyaltyCustomerCard, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [LoyaltyCustomerCard] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typLoyaltyCustomerCard.ID
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' sCondition is appended verbatim after the FROM, so it must bring its own leading space and
    ''' keyword, such as " WHERE [ID] = 5" or " ORDER BY [Barcode]"; the default "" selects every
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_LoyaltyCustomerCard(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [LoyaltyCustomerID] "
            sSQL &= ", [Barcode] "
            sSQL &= ", [StatusID] "
            sSQL &= " FROM [LoyaltyCustomerCard] "
            sSQL &= sCondition
        Catch Ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Retrieve a single [Entity] entry.
    ''' </summary>
    ''' <param name="lLoyaltyCustomerCardID">The ID of the instance to retrieve.</param>
    Public Shared Function GetLoyaltyCustomerCard(ByVal lLoyaltyCustomerCardID As Long, ByVal typConnection As clsConnectionVars) As cls_LoyaltyCustomerCard
        ' Starts as a new entity so that an exception still returns an object with default fields.
        Dim retValue As New cls_LoyaltyCustomerCard

        Try
            ' Delegates to the String overload with a WHERE on ID, e.g. 42 gives " WHERE [ID] =
            ' 42".
            retValue = GetLoyaltyCustomerCard(" WHERE [ID] = " & lLoyaltyCustomerCardID, typConnection)

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Returns the first matching card, or a new cls_LoyaltyCustomerCard with ID 0 and an empty
    ''' Barcode when nothing matches or the load reported an error and produced an empty list.
    ''' </summary>
    Public Shared Function GetLoyaltyCustomerCard(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_LoyaltyCustomerCard
        Dim retValue As cls_LoyaltyCustomerCard
        Dim retList As New List(Of cls_LoyaltyCustomerCard)

        Try
            Dim sSQL As String = ""
            ' Get the indexed data
            sSQL = GetSQL_LoyaltyCustomerCard(typConnection, sSearchClause)
            retList = Populate_LoyaltyCustomerCardList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
            ' When several rows match, only the first is returned and the rest are dropped.
            If retList.Count > 0 Then
                Return retList(0)
            Else
                Return New cls_LoyaltyCustomerCard
            End If

        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Same read path as GetLoyaltyCustomerCard but returns every matching row; when loading fails
    ''' the result is an empty list.
    ''' </summary>
    Public Shared Function GetLoyaltyCustomerCardList(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_LoyaltyCustomerCard)
        Dim retValue As New List(Of cls_LoyaltyCustomerCard)
        Try
            Dim sSQL As String = ""
            ' Get the indexed data
            sSQL = GetSQL_LoyaltyCustomerCard(typConnection, sSearchClause)
            retValue = Populate_LoyaltyCustomerCardList(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try
        Return retValue
    End Function


    ''' <summary>
    ''' Tells whether a card other than the one with ID lExceptID already uses sCode as its barcode.
    ''' Example: when editing card 5 with barcode "X", pass 5 so card 5's own row is not counted;
    ''' with the default 0 only a row with ID 0 is skipped.
    ''' </summary>
    Public Shared Function IsExist_LoyaltyCustomerCard(ByVal sCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal lExceptID As Long = 0) As Boolean
        Dim retValue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_LoyaltyCustomerCard(typConnection, " WHERE [Barcode] = " & typConnection.dbcConnector.Str2SQL(sCode) & " AND [ID] <> " & lExceptID)
            Dim dst As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' A False result (rows found) means the barcode is taken, and a True result (no rows)
            ' means it is free.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dst)
                Case DBConnector.TrueFalseErrorType.Error
                    ' an error from the dbconnector
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    ' A connector error is reported and then returned as True, so the barcode is
                    ' not treated as unique when the check could not be made.
                    Return True
                Case DBConnector.TrueFalseErrorType.False
                    Return True ' there is at least one entry, so it is not unique
                Case DBConnector.TrueFalseErrorType.True
                    Return False ' no entries found, therefore it is unique
            End Select
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, Ex, vbCritical)
        End Try
        ' Reached after an exception, or if DatasetIsEmpty returns a value none of the cases
        ' names; either way the result is False.
        Return retValue
    End Function

#End Region


End Class

''' <summary>
''' Each public field matches a column of the same name read in Populate_LoyaltyCustomerCardList.
''' The Field attributes set Sync to False only on ID, and only LoyaltyCustomerID carries a
''' DependantClass and a GUIDLookup against the LoyaltyCustomer table.
''' </summary>
<Table("LoyaltyCustomerCard", IsSync:=True, SyncType:="icsSync.cls_Sync")> _
Public Class cls_LoyaltyCustomerCard
    Inherits icsSync.cls_Sync

    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_LoyaltyCustomer", GUIDLookup:=True, GUIDLookupTable:="LoyaltyCustomer")> Public LoyaltyCustomerID As Long
    ''' <summary>
    ''' Starts as "", so a new card is refused by both SQL builders until a barcode is set.
    ''' </summary>
    <Field(Sync:=True)> Public Barcode As String = ""
    <Field(Sync:=True)> Public StatusID As Long
End Class


''' <summary>
''' Customer model for binding: each display setter stores its value and raises PropertyChanged with
''' that property's name. Address and email text live inside the held cls_Address and cls_Email
''' objects rather than in fields of their own, while phone numbers are kept twice, as cls_Telephone
''' objects and as plain text.
''' </summary>
Public Class cls_POSLoyaltyCustomer
    Implements ComponentModel.INotifyPropertyChanged

    Private _lID As Long
    Private _sCode As String = ""
    Private _lRegistrationID As Long
    Private _sFirstName As String = ""
    Private _sSurname As String = ""
    Private _lPoints As Long
    Private _sBarcode As String = ""
    Private _sNotes As String = ""
    Private _sHomePhone As String = ""
    Private _sMobilePhone As String = ""

    Private _ynTaxExempt As DBConnector.YesNoType
    Private _ynBusiness As DBConnector.YesNoType

    ''' <summary>
    ''' Created with the object so the address-backed properties have something to read and write
    ''' before Address is ever assigned.
    ''' </summary>
    Private _typAddress As New cls_Address
    Private _typEmail As New cls_Email
    Private _lstTelephones As New List(Of cls_Telephone)

    Private _lHomePhoneTypeID As Long
    Private _typHomePhone As New cls_Telephone
    Private _lMobilePhoneTypeID As Long
    Private _typMobilePhone As New cls_Telephone

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged


    <ComponentModel.Bindable(True)>
    Public Property ID() As Long
        Get
            Return _lID
        End Get
        Set(ByVal value As Long)
            _lID = value
            ' The name passed in the event args must match the property name exactly; a binding
            ' listening for "ID" ignores a change raised under any other name.
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("ID"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property Code() As String
        Get
            Return _sCode
        End Get
        Set(ByVal value As String)
            _sCode = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Code"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property Points() As Long
        Get
            Return _lPoints
        End Get
        Set(ByVal value As Long)
            _lPoints = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Points"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property RegistrationID() As Long
        Get
            Return _lRegistrationID
        End Get
        Set(ByVal value As Long)
            _lRegistrationID = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("RegistrationID"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property Barcode() As String
        Get
            Return _sBarcode
        End Get
        Set(ByVal value As String)
            _sBarcode = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Barcode"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property FirstName() As String
        Get
            Return _sFirstName
        End Get
        Set(ByVal value As String)
            _sFirstName = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("FirstName"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public ReadOnly Property FullName() As String
        Get
            ' Computed on each read and never raises PropertyChanged itself; "Ann" and "Lee" give
            ' "Ann Lee", and an empty surname leaves a trailing space.
            Return _sFirstName & " " & _sSurname
        End Get
    End Property

    <ComponentModel.Bindable(True)>
    Public Property AddressLine() As String
        Get
            Return _typAddress.Address
        End Get
        Set(ByVal value As String)
            ' The value is written into the held address object rather than into a field of this
            ' class, so the Address getter returns it too.
            _typAddress.Address = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("AddressLine"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property CountryID() As Integer
        Get
            Return _typAddress.CountryID
        End Get
        Set(ByVal value As Integer)
            _typAddress.CountryID = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("CountryID"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property PostCode() As String
        Get
            Return _typAddress.Postcode
        End Get
        Set(ByVal value As String)
            _typAddress.Postcode = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("PostCode"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property StateID() As Integer
        Get
            Return _typAddress.StateID
        End Get
        Set(ByVal value As Integer)
            _typAddress.StateID = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("StateID"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property Suburb() As String
        Get
            Return _typAddress.Suburb
        End Get
        Set(ByVal value As String)
            _typAddress.Suburb = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Suburb"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property Notes() As String
        Get
            Return _sNotes
        End Get
        Set(ByVal value As String)
            _sNotes = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Notes"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property Surname() As String
        Get
            Return _sSurname
        End Get
        Set(ByVal value As String)
            _sSurname = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Surname"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property EMailAddress() As String
        Get
            Return _typEmail.EmailAddress
        End Get
        Set(ByVal value As String)
            _typEmail.EmailAddress = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("EMailAddress"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property HomePhoneNo() As String
        Get
            Return _sHomePhone
        End Get
        Set(ByVal value As String)
            ' This text is kept apart from _typHomePhone; setting HomePhoneNo does not change the
            ' cls_Telephone object.
            _sHomePhone = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("HomePhoneNo"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property MobilePhoneNo() As String
        Get
            Return _sMobilePhone
        End Get
        Set(ByVal value As String)
            _sMobilePhone = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("MobilePhoneNo"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property TaxExempt() As DBConnector.YesNoType
        Get
            Return _ynTaxExempt
        End Get
        Set(ByVal value As DBConnector.YesNoType)
            _ynTaxExempt = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("TaxExempt"))
        End Set
    End Property

    <ComponentModel.Bindable(True)>
    Public Property Business() As DBConnector.YesNoType
        Get
            Return _ynBusiness
        End Get
        Set(ByVal value As DBConnector.YesNoType)
            _ynBusiness = value
            RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs("Business"))
        End Set
    End Property

    Public Property Address() As cls_Address
        Get
            Return _typAddress
        End Get
        Set(ByVal value As cls_Address)
            ' Stores the new object, then writes each of its values back through the matching
            ' property; the values do not change, but this raises PropertyChanged for AddressLine,
            ' Suburb, PostCode, StateID and CountryID.
            _typAddress = value
            AddressLine = value.Address
            Suburb = value.Suburb
            PostCode = value.Postcode
            StateID = value.StateID
            CountryID = value.CountryID
        End Set
    End Property

    Public Property Email() As cls_Email
        Get
            Return _typEmail
        End Get
        Set(ByVal value As cls_Email)
            ' Nothing is replaced with a new empty cls_Email, so EMailAddress always has an object
            ' to read from.
            If value Is Nothing Then
                _typEmail = New cls_Email
            Else
                _typEmail = value
            End If
            ' Goes through the property so bound controls receive the EMailAddress change.
            EMailAddress = _typEmail.EmailAddress
        End Set
    End Property

    Public Property HomePhone() As cls_Telephone
        Get
            Return _typHomePhone
        End Get
        Set(ByVal value As cls_Telephone)
            If value Is Nothing Then
                _typHomePhone = New cls_Telephone
            Else
                _typHomePhone = value
            End If
            ' Copies the object's number into HomePhoneNo so the bound text and the event follow
            ' the new object; a Nothing value was first replaced by a new empty cls_Telephone.
            HomePhoneNo = _typHomePhone.TelephoneNo
        End Set
    End Property

    Public Property MobilePhone() As cls_Telephone
        Get
            Return _typMobilePhone
        End Get
        Set(ByVal value As cls_Telephone)
            If value Is Nothing Then
                _typMobilePhone = New cls_Telephone
            Else
                _typMobilePhone = value
            End If
            MobilePhoneNo = _typMobilePhone.TelephoneNo
        End Set
    End Property

    Public Property Telephones() As List(Of cls_Telephone)
        Get
            Return _lstTelephones
        End Get
        Set(ByVal value As List(Of cls_Telephone))
            ' Both phone objects are reset before matching, so a list with no entry of a type
            ' leaves that phone empty. HomePhoneTypeID and MobilePhoneTypeID must be set before
            ' this property; otherwise matching uses their current values, 0 at first.
            _lstTelephones = value

            _typHomePhone = New cls_Telephone
            _typMobilePhone = New cls_Telephone

            For Each newPhone As cls_Telephone In value
                ' A later entry of the same type replaces an earlier one: with HomePhoneTypeID 1
                ' and entries of types 1, 2 and 1, the third entry becomes the home phone. If both
                ' type IDs are equal, ElseIf sends every match to home and mobile stays empty.
                If newPhone.TelephoneTypeID = HomePhoneTypeID Then
                    _typHomePhone = newPhone
                ElseIf newPhone.TelephoneTypeID = MobilePhoneTypeID Then
                    _typMobilePhone = newPhone
                End If
            Next
            ' Refreshing both text properties raises PropertyChanged for HomePhoneNo and
            ' MobilePhoneNo, so bound controls show the picked numbers.
            HomePhoneNo = _typHomePhone.TelephoneNo
            MobilePhoneNo = _typMobilePhone.TelephoneNo
        End Set
    End Property

    Public Property HomePhoneTypeID() As Long
        Get
            Return _lHomePhoneTypeID
        End Get
        Set(ByVal value As Long)
            ' Zero is ignored and keeps the previous type ID, so once set it cannot be cleared
            ' back to 0; unlike the display setters, no PropertyChanged is raised.
            If value = 0 Then Exit Property
            _lHomePhoneTypeID = value
        End Set
    End Property

    Public Property MobilePhoneTypeID() As Long
        Get
            Return _lMobilePhoneTypeID
        End Get
        Set(ByVal value As Long)
            If value = 0 Then Exit Property
            _lMobilePhoneTypeID = value
        End Set
    End Property

End Class
