''' <summary>
''' Settings for one bar code definition: how a scanned code splits into product, batch, date,
''' quantity and other fields. It also holds working values filled while a code is read.
''' </summary>
Public Class cls_BarCodeRead

    '====================================================================================================================================================================
    ' Meta properties of class - when changed, only need to be changed here, and will automatically pass through to other functions referring to this class
    Public ID As Long = 0                                           'Meta. Not persisted. Value set while processing sample data only.
    Public Code As String = ""                                      'Meta. Not persisted. Used to group and associate various lines, with different definitions into one "Record".
    Public Description As String = ""                               'Meta. Not persisted. 
    Public LongDescription As String = ""                           'Meta. Not persisted. 
    Public DefinitionDisplay As String = ""                         'Meta. Not persisted. 

    '====================================================================================================================================================================

    '====================================================================================================================================================================
    ' Class Properties
    Public MaxLength As Long = 0                                    'Specifies the Maximum Length of the selected Section within the Bar Code. If the bar code selected does not conform to this, when reading it will cause an error.
    Public MinLength As Long = 0                                    'Specifies the Minimum Length of the selected Section within the Bar Code. If the bar code selected does not conform to this, when reading it will cause an error.
    ''' <summary>
    ''' The pipe separates the constants. Each constant names a multi-character section, in the
    ''' order the sections appear.
    ''' </summary>
    Public MapConstants As String = ""                              'Used for multiple character sections / fields, called constants and delimited with a | (pipe character). Eg: GRV_HEADER | TRX | ID | YYYYMMDD
    ''' <summary>
    ''' The pipe separates the section markers. They line up by position with the sections of the
    ''' bar code.
    ''' </summary>
    Public MapFields As String = ""                                 'Used for single character sections, but could be multi-character Example: V | S | N | S | B | Q 
    Public CharForProduct As String = ""                            'Char used to indicate start of Product Code. Example; Not used. 
    Public CharForProductPart2 As String = ""                       'Char used to indicate start of Part 2 of the Product Code. Example; Not used. 
    Public CharForProductPart3 As String = ""                       'Char used to indicate start of Part 3 of the Product Code. Example; Not used. 
    Public CharForProductPart4 As String = ""                       'Char used to indicate start of Part 4 of the Product Code. Example; Not used. 
    Public CharForProductBarcode As String = ""
    Public CharForBatchLot As String = ""                           'Char used to indicate start of Batch Lot. Example; Not used. 
    Public CharForBatchDate As String = ""                          'Char used to indicate start of Batch Date. Example; N
    Public CharForSerialNo As String = ""                           'Char used to indicate start of Serial No. Example; Not used. 
    Public CharForGrade As String = ""                              'Char used to indicate start of Grade. Example; Not used. 
    Public CharForUOM As String = ""                                'Char used to indicate start of UOM. Example; U
    Public CharForQuantity As String = ""                           'Char used to indicate start of Quantity. Example; Q
    Public CharForUseBy As String = ""                              'Char used to indicate start of Use By. Example; I
    ''' <summary>
    ''' A YesNoType is set from a plain number here. No (0) is the default, so automatic product
    ''' creation is off unless configured.
    ''' </summary>
    Public CanBeSupplierProductCode As DBConnector.YesNoType = 0    'If this is true, the GRV Process may create a product automatically, with the SupplierCode as the Product Code.
    Public CanBeCustomerProductCode As DBConnector.YesNoType = 0    'If this is true, the PL/SO Process may create a product automatically, with the CustomerCode as the Product Code.
    Public SpecificSupplierID As Long = 0                           'A specific supplier you wish to create products under . 
    Public SpecificPrincipalID As Long = 0                          'A specific principal you wish to create products under. 
    Public UserID As Long = 0
    ''' <summary>
    ''' There is no initial value, so this starts as the default Date (01/01/0001 00:00) until it is
    ''' set.
    ''' </summary>
    Public LastUpdated As Date
    ''' <summary>
    ''' New definitions start as active (1).
    ''' </summary>
    Public Active As DBConnector.YesNoType = 1
    '====================================================================================================================================================================

    '====================================================================================================================================================================
    ' Public variables used to hold data while processing
    Public _ProductCode As String = ""
    ''' <summary>
    ''' The underscore fields hold the result of one read. They are only set when the object is
    ''' created, so a reused instance keeps the previous read's values unless the caller clears
    ''' them.
    ''' </summary>
    Public _ProductID As Long = 0
    Public _SupplierProductCode As String = ""
    Public _SupplierID As Long = 0
    Public _Batch As String = ""
    Public _sBatchDate As String = ""
    Public _SerialNo As String = ""
    Public _Grade As String = ""
    Public _GradeID As Long = 0
    Public _ProdWHBatchID As Long = 0
    Public _MatchErrorMessage = ""

End Class
