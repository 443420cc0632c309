' Holds one column definition of a builder view together with its report settings, persisted
' through the cls_Sync table mapping. SetSqlDataType records a column's SQL type from a .NET type.
' GetSQLColumnContent turns the definition into a SELECT-list expression, using the alias of the
' view held in _ParentObject. ApplyDisplayFormat resolves the overall data type from SqlDataType
' and styles a DevExpress grid column to match. SqlDataType therefore drives both the CAST of
' virtual columns and the grid formatting.
Imports DBConnector
Imports icsSync

<cls_Sync.Table("DWZ_Builder_Field", IsSync:=True, SyncType:="icsSync.cls_Sync")>
Public Class cls_DWZ_Builder_Field
    Inherits cls_Sync
    Implements ICloneable

    <Field(Sync:=False)> Public ID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Builder", GUIDLookup:=True, GUIDLookupTable:="DWZ_Builder")> Public DWZBuilderID As Long
    <Field(Sync:=True, DependantClass:="DBStructure.cls_DWZ_Builder_View", GUIDLookup:=True, GUIDLookupTable:="DWZ_Builder_View")> Public DWZBuilderViewID As Long

    <Field(Sync:=True)> Public Name As String = ""
    <Field(Sync:=True)> Public FieldAlias As String = ""

    <Field(Sync:=True)> Public IncludeInSearch As YesNoType = YesNoType.No
    <Field(Sync:=True)> Public AdvancedSearchType As enumAdvancedSearchType = enumAdvancedSearchType.Auto
    <Field(Sync:=True)> Public TotalPerPage As YesNoType = YesNoType.No

    <Field(Sync:=True)> Public DefaultSearch As YesNoType = YesNoType.No
    <Field(Sync:=True)> Public FieldOrder As Integer
    <Field(Sync:=True)> Public SortBy As YesNoType = YesNoType.No
    <Field(Sync:=True)> Public SortAscending As YesNoType = YesNoType.Yes
    <Field(Sync:=True)> Public SupressInReport As YesNoType = YesNoType.No
    ''' <summary>
    ''' Stored as a plain Integer but holds enumTotalFunction values, with NONE (0) as the default.
    ''' </summary>
    <Field(Sync:=True)> Public TotalFunction As Integer = enumTotalFunction.NONE
    <Field(Sync:=True)> Public SortOrder As Integer
    <Field(Sync:=True)> Public Width As Integer
    <Field(Sync:=True)> Public SqlDataType As enumSQLDataType = enumSQLDataType.Unknown
    <Field(Sync:=True)> Public IsVirtual As YesNoType = YesNoType.No
    <Field(Sync:=True)> Public VirtualString As String = ""
    <Field(Sync:=True)> Public DisplayFormat As String = ""

    ''' <summary>
    ''' Not synced. GetSQLColumnContent dereferences it for every non-virtual column, so it must be
    ''' set before that property is read.
    ''' </summary>
    <Field(Sync:=False)> Public _ParentObject As cls_DWZ_Builder_View

    ''' <summary>
    ''' Matches on Type.Name only, so the namespace is ignored. Any type not listed, such as Int16,
    ''' Boolean or String, is recorded as nVarChar.
    ''' </summary>
    Public Sub SetSqlDataType(ByVal columnType As Type)
        Dim strType As String = columnType.Name

        Select Case strType
            Case "Int64"
                SqlDataType = enumSQLDataType.bigInt
            Case "Int32"
                SqlDataType = enumSQLDataType.int
            Case "DateTime"
                SqlDataType = enumSQLDataType.dateTime
            Case "Decimal"
                SqlDataType = enumSQLDataType.decimalNumber
            Case Else
                SqlDataType = enumSQLDataType.nVarChar
        End Select
    End Sub

#Region " Helper functions"
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' MemberwiseClone copies every field, so the copy would share the parent view reference;
        ' the parent is then replaced by the result of the parent's own Clone.
        Dim clone_field As cls_DWZ_Builder_Field = CType(MemberwiseClone(), cls_DWZ_Builder_Field)
        If Not _ParentObject Is Nothing Then
            clone_field._ParentObject = _ParentObject.Clone()
        End If
        Return clone_field
    End Function

    ''' <summary>
    ''' A virtual column yields a CAST of VirtualString to the SQL type text for SqlDataType, or an
    ''' empty string literal when VirtualString is blank; both are aliased. A real column is
    ''' qualified by the parent view alias, and the AS clause is dropped when Name and FieldAlias
    ''' differ only in case. For example, Name "Amount", alias "AMOUNT" and view "v" give
    ''' "[v].[Amount]", while alias "Total" gives "[v].[Amount] AS [Total] ".
    ''' </summary>
    ReadOnly Property GetSQLColumnContent() As String
        Get
            If IsVirtual = YesNoType.Yes Then
                If VirtualString.Trim = "" Then
                    Return "'' AS [" & FieldAlias & "] "
                Else
                    Return "CAST(" & VirtualString & " AS " & clsDWZ_Builder_Field.GetSQLTypeString(SqlDataType) & ")" & " AS [" & FieldAlias & "] "
                End If
            Else
                If Name.ToUpper = FieldAlias.ToUpper Then
                    Return "[" & _ParentObject.ViewAlias & "].[" & Name & "]"
                End If
                Return "[" & _ParentObject.ViewAlias & "].[" & Name & "]" & " AS [" & FieldAlias & "] "
            End If
        End Get
    End Property

    ''' <summary>
    ''' Delegates to the shared conversion in clsDWZ_Builder_Field, passing the connection along.
    ''' </summary>
    ReadOnly Property OverrallDataType(ByVal typConnection As clsConnectionVars) As enumOverallDataType
        Get
            Return clsDWZ_Builder_Field.GetOverallTypeFromSQLType(Me.SqlDataType, typConnection)
        End Get
    End Property

    Public Sub ApplyDisplayFormat(ByVal colApplyTo As DevExpress.XtraGrid.Columns.GridColumn, ByVal typConnection As clsConnectionVars)
        Try
            Select Case Me.OverrallDataType(typConnection)
                Case enumOverallDataType.Number
                    colApplyTo.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric
                    ' Numeric columns get a right-aligned header; other types keep the grid's
                    ' existing header alignment.
                    colApplyTo.AppearanceHeader.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Far

                Case enumOverallDataType.Date
                    colApplyTo.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime

                Case Else
                    colApplyTo.DisplayFormat.FormatType = DevExpress.Utils.FormatType.None
            End Select
            ' Applied for every type, even when DisplayFormat is empty, so any format string set
            ' earlier is overwritten.
            colApplyTo.DisplayFormat.FormatString = DisplayFormat
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
#End Region

    Public Enum enumOverallDataType
        Unknown = 0
        Text = 1
        Number
        [Date]
        Binary
    End Enum

    ''' <summary>
    ''' Members after Unknown are numbered implicitly in order, so inserting a member shifts the
    ''' numeric values of every member after it.
    ''' </summary>
    Public Enum enumSQLDataType
        Unknown = 0
        nVarChar
        nText
        bigInt
        decimalNumber
        int
        dateTime
        bit
        smallInt
        Binary
    End Enum

    Public Enum enumTotalFunction
        NONE = 0
        SUM
        AVG
        MIN
        MAX
        COUNT
    End Enum

    Public Enum enumAdvancedSearchType
        Auto = 0
        List = 1
    End Enum
End Class
