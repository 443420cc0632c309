Imports DBConnector
Imports CommonLibrary
Imports ICS_Enums

'Everything sthat has to do with XtraGrid Options
Public Class clsXtraGridEditorHelper

#Region "Class Properties"
    ''' <summary>
    ''' Set only in the constructor. It supplies database access, parameter lookup and error
    ''' reporting.
    ''' </summary>
    Private _typConnection As clsConnectionVars

#End Region

    '****************************************************************************************
    'InitTableObjectComboBox - Populates an xtragrid editor Repository.ComboBoxItem editor 
    'with table data.  It does not use enumerators, meaning that you can not pass a field
    'that contains an enum value and display text field.  This is used to display simple data items.  
    'IMPORTANT:  The codefiled and descfielf are directly inserted into the SQL Code in the function.  
    'This means that this can not be used for anything that is not legit SQL Code.
    '****************************************************************************************
    Public Sub InitTableObjectComboBox(ByVal cbComboEditor As DevExpress.XtraEditors.Repository.RepositoryItemComboBox, ByVal TableName As String, ByVal CodeField As String, ByVal DescField As String, _
                                       ByVal EnumField As String, Optional ByVal sEmptyEntryName As String = "", Optional ByVal bUseCodeForToString As Boolean = False)

        Dim sSQL As String
        Dim ParamView As DataView
        Dim TrueFalse As DBConnector.TrueFalseErrorType
        Dim GridObject As clsGenericSimpleGridObject

        Try

            ' The query always returns the aliases ID, Code, Description and Numfield1 that the
            ' row loop reads. An empty field name is replaced by a constant. For example,
            ' CodeField "", DescField "Name", EnumField "" and table tX give SELECT ID, '' AS
            ' Code, Name AS Description, 0 AS Numfield1 FROM tX. The table must have an ID column.
            sSQL = ""
            sSQL += " SELECT " & vbNewLine
            sSQL += " ID " & vbNewLine
            If CodeField = "" Then
                sSQL += " ,'' AS Code " & vbNewLine
            Else
                sSQL += " ," & CodeField & " AS Code " & vbNewLine
            End If
            If DescField = "" Then
                sSQL += " ,'' AS Description " & vbNewLine
            Else
                sSQL += " ," & DescField & " AS Description " & vbNewLine
            End If
            If EnumField = "" Then
                sSQL += " ,0 AS Numfield1 " & vbNewLine
            Else
                sSQL += " ," & EnumField & " AS Numfield1 " & vbNewLine
            End If

            sSQL += " FROM " & TableName & vbNewLine

            ParamView = _typConnection.dbcConnector.GetDataView(sSQL)

            ' Only the Error result stops here, and it stops before Items.Clear, so the editor
            ' keeps its old items. An empty result still clears the list.
            TrueFalse = _typConnection.dbcConnector.DatasetIsEmpty(ParamView.Table.DataSet)

            'Error check on data retrieval
            If TrueFalse = DBConnector.TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, _typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                Exit Sub
            End If

            'OK, set up for population (dataview data)
            'First clear out all the items from the combobox
            cbComboEditor.Items.Clear()

            'Now, if the sEmptyEntryName (default name for value "") is not empty
            'add this name for an emptry selection as first item
            If sEmptyEntryName <> "" Then
                ' The empty entry goes first with ID 0 and Enum 0, so lookups for 0 find it before
                ' any table row with the same value. Code and Description both hold the name, so
                ' it shows whichever way ToString is set.
                GridObject = New clsGenericSimpleGridObject(_typConnection, bUseCodeForToString)
                GridObject.ID = 0
                GridObject.Code = sEmptyEntryName
                GridObject.Description = sEmptyEntryName
                GridObject.Enum = 0
                cbComboEditor.Items.Add(GridObject)
            End If
            'OK, now add the dataview items in the table and sort by enumvalue (Numfield1 from dataview
            ParamView.Sort = "Numfield1"
            For Each DataRow As DataRowView In ParamView
                GridObject = New clsGenericSimpleGridObject(_typConnection, bUseCodeForToString)
                GridObject.ID = DataRow("ID")
                GridObject.Code = DataRow("Code")
                GridObject.Description = DataRow("Description")
                ' Enum is an Integer, so the column value is converted with CInt.
                GridObject.Enum = CInt(DataRow("Numfield1"))
                cbComboEditor.Items.Add(GridObject)
            Next
            With cbComboEditor
                .LookAndFeel.UseWindowsXPTheme = True
                .LookAndFeel.UseDefaultLookAndFeel = True
                ' The user can only pick from the list; typing is disabled.
                .TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
            End With
        Catch Exc As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Sub

    '****************************************************************************************
    'InitParamObjectComboBox- Populates an xtragrid editor Repository.ComboBoxItem editor 
    'with parameter table data.  This uses pramater tables. Using paramters allows you the ability
    'to have an enumvalue for the stored value and an English text for the output.
    'When displayintg selctions the text is shown but the value is stored as the eunm value.
    'For more info on the structure of parameters, see the tParam table.
    '****************************************************************************************
    Public Sub InitParamObjectComboBox(ByVal ascParamName As String, ByVal cbComboEditor As DevExpress.XtraEditors.Repository.RepositoryItemComboBox, _
                                       Optional ByVal sEmptyEntryDescription As String = "", Optional ByVal bUseCodeForToString As Boolean = False, _
                                       Optional ByVal RowFilter As String = "", Optional ByVal ActiveOnly As Boolean = True)

        Dim ParamView As DataView
        Dim GridObject As clsGenericSimpleGridObject

        Try

            ParamView = _typConnection.prmParameters.GetParamDataView(ascParamName, ActiveOnly, False)

            'OK, set up for population (dataview data)
            'First clear out all items from the combobox
            cbComboEditor.Items.Clear()

            'Now if there is a default entry specified as desc, add it
            'to the list
            If sEmptyEntryDescription <> "" Then
                GridObject = New clsGenericSimpleGridObject(_typConnection, bUseCodeForToString)
                GridObject.ID = 0
                ' Code is blank here, so with bUseCodeForToString the empty entry shows as empty
                ' text.
                GridObject.Code = ""
                GridObject.Description = sEmptyEntryDescription
                GridObject.Enum = 0
                GridObject.Numfield1 = 0
                GridObject.Flagfield1 = DBConnector.YesNoType.No

                cbComboEditor.Items.Add(GridObject)
            End If

            'OK, add any other items to list
            ParamView.Sort = "Numfield1"
            ' An empty RowFilter means no filter. Enumerating the view returns only the filtered
            ' rows, in Numfield1 order.
            ParamView.RowFilter = RowFilter
            For Each DataRowView As DataRowView In ParamView
                GridObject = New clsGenericSimpleGridObject(_typConnection, bUseCodeForToString)
                GridObject.ID = DataRowView("ID")
                GridObject.Code = DataRowView("Code")
                GridObject.Description = DataRowView("Description")
                GridObject.Enum = CInt(DataRowView("Numfield1"))
                GridObject.Numfield1 = DataRowView("Numfield1")
                ' Converted with CInt to fit the YesNoType field.
                GridObject.Flagfield1 = CInt(DataRowView("Flagfield1"))
                cbComboEditor.Items.Add(GridObject)
            Next
            With cbComboEditor
                .LookAndFeel.UseWindowsXPTheme = True
                .LookAndFeel.UseDefaultLookAndFeel = True
                .TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
            End With
        Catch Exc As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns obj only if its exact type is clsGenericSimpleGridObject, so subclasses do not
    ''' match. Otherwise it returns a new blank object and never Nothing.
    ''' </summary>
    Public Function GetParamGridObject(ByVal obj As Object) As clsGenericSimpleGridObject
        Dim GridObject As New clsGenericSimpleGridObject(_typConnection)

        Try
            If Not obj Is Nothing Then
                If obj.GetType() Is GetType(clsGenericSimpleGridObject) Then
                    GridObject = DirectCast(obj, clsGenericSimpleGridObject)
                End If
            End If
        Catch Exc As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return GridObject
    End Function


    '****************************************************************************************
    'GetParamGridObjectFromID - Returns a parameter grid object from it's ID in a RepositoryItemcomboBox
    '    Gets a basic parameter from it's ID
    '****************************************************************************************
    Public Function GetParamGridObjectFromID(ByVal control As DevExpress.XtraEditors.Repository.RepositoryItemComboBox, ByVal ID As Long) As clsGenericSimpleGridObject
        ' Returns the first item whose ID matches, or a blank object, never Nothing. An item of
        ' another type ends the loop through the handler, and the blank object is returned.
        Dim GridObject As New clsGenericSimpleGridObject(_typConnection)
        Try
            For Each ItemObject As clsGenericSimpleGridObject In control.Items
                If ItemObject.ID = ID Then
                    GridObject = ItemObject
                    Exit For
                End If
            Next
        Catch Exc As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return GridObject
    End Function


    '****************************************************************************************
    'GetParamGridObjectFromEnum - Returns a parameter grid object from it's Enum in a RepostoryItemComboBox
    '    Gets a basic parameter from it's Enum
    '****************************************************************************************
    Public Function GetParamGridObjectFromEnum(ByVal control As DevExpress.XtraEditors.Repository.RepositoryItemComboBox, ByVal eEnum As eShortMonthDayAction) As clsGenericSimpleGridObject
        Dim GridObject As New clsGenericSimpleGridObject(_typConnection)
        Try
            For Each ItemObject As clsGenericSimpleGridObject In control.Items
                ' Compares the item's Integer Enum with the value passed in. The first match wins,
                ' and a blank object is returned when none match.
                If ItemObject.Enum = eEnum Then
                    GridObject = ItemObject
                    Exit For
                End If
            Next
        Catch Exc As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
        Return GridObject
    End Function


    '****************************************************************************************
    'New - Instantiates the class and it's properties.
    '****************************************************************************************
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            'Initialize
            _typConnection = typConnection

        Catch Exc As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Sub
End Class

''' <summary>
''' Item stored in the combo editors. The editor shows whatever ToString returns.
''' </summary>
Public Class clsGenericSimpleGridObject
    Public ID As Long
    Public Code As String
    Public Description As String
    Public [Enum] As Integer
    Public UseCodeToString As Boolean
    Public Numfield1 As Long
    Public Flagfield1 As DBConnector.YesNoType

    Private _typConnection As clsConnectionVars

    ''' <summary>
    ''' Chooses between Code and Description for display. Code is used only when UseCodeToString is
    ''' True.
    ''' </summary>
    Public Overrides Function ToString() As String
        If UseCodeToString Then
            Return Code
        Else
            Return Description
        End If
    End Function

    ''' <summary>
    ''' With this constructor the item displays its Description.
    ''' </summary>
    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection
            UseCodeToString = False
        Catch Exc As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Sub New(ByVal typConnection As clsConnectionVars, ByVal UseCodeInToString As Boolean)
        Try
            _typConnection = typConnection
            UseCodeToString = UseCodeInToString
        Catch Exc As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Exc, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
