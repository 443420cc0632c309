''' <summary>
''' One row of the PARAM table: a configurable list entry, found by its list name (Param) and its
''' Code, ID or enum value (NumField1). Each list gives its own meaning to the numbered text, number,
''' flag and date fields, which can also be read and set by number (TextField(3) is TextField3).
''' The columns marked cls_Sync.Field are those a Param group's sync (cls_ParamSync) sends and writes.
''' </summary>
<Serializable>
Public Class cls_Param
    ''' <summary>
    ''' ID carries no sync mark, so a sync neither sends nor writes it. A row that was never read
    ''' from the table keeps ID 0, and the pricing readers treat an ID of 0 or less as "no such
    ''' row".
    ''' </summary>
    Public Property ID As Long
    <cls_Sync.Field(Sync:=True)>
    Public Property Param As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property Code As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property Description As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property Value As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property Active As Integer = 1
    <cls_Sync.Field(Sync:=True)>
    Public Property SortOrder As Integer
    <cls_Sync.Field(Sync:=True)>
    Public Property Password As String = ""
    ''' <summary>
    ''' RowBackColour, IsModified, LastUpdated and UserID carry no sync mark, so a sync leaves them
    ''' as each database has them.
    ''' </summary>
    Public Property RowBackColour As Integer
    Public Property IsModified As Integer
    Public Property LastUpdated As Date
    Public Property UserID As Long
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField1 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField2 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField3 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField4 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField5 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField6 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField7 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField8 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField9 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField10 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField11 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField12 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField13 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField14 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property TextField15 As String = ""
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField1 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField2 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField3 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField4 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField5 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField6 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField7 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField8 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField9 As Decimal
    ''' <summary>
    ''' On a PRICING_CODE row, a NumField10 above 0 is the ID of another PARAM row, whose NumField1
    ''' becomes the code's eInternalPricingEnum.
    ''' </summary>
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField10 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField11 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField12 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property NumField13 As Decimal
    <cls_Sync.Field(Sync:=True)>
    Public Property FlagField1 As Integer
    <cls_Sync.Field(Sync:=True)>
    Public Property FlagField2 As Integer
    <cls_Sync.Field(Sync:=True)>
    Public Property FlagField3 As Integer
    <cls_Sync.Field(Sync:=True)>
    Public Property FlagField4 As Integer
    <cls_Sync.Field(Sync:=True)>
    Public Property FlagField5 As Integer
    <cls_Sync.Field(Sync:=True)>
    Public Property DateField1 As Date
    <cls_Sync.Field(Sync:=True)>
    Public Property DateField2 As Date
    <cls_Sync.Field(Sync:=True)>
    Public Property DateField3 As Date
    <cls_Sync.Field(Sync:=True)>
    Public Property DateField4 As Date
    <cls_Sync.Field(Sync:=True)>
    Public Property DateField5 As Date

    ''' <summary>TextField1 to TextField15 by number; any other number raises an ArgumentOutOfRangeException.</summary>
    Public Property TextField(ByVal iField As Integer) As String
        Get
            ' This Select has no Case Else. A number outside 1 to 15 matches nothing and falls
            ' through to the Throw below, so, for example, TextField(0) and TextField(16) both
            ' raise.
            Select Case iField
                Case 1 : Return TextField1
                Case 2 : Return TextField2
                Case 3 : Return TextField3
                Case 4 : Return TextField4
                Case 5 : Return TextField5
                Case 6 : Return TextField6
                Case 7 : Return TextField7
                Case 8 : Return TextField8
                Case 9 : Return TextField9
                Case 10 : Return TextField10
                Case 11 : Return TextField11
                Case 12 : Return TextField12
                Case 13 : Return TextField13
                Case 14 : Return TextField14
                Case 15 : Return TextField15
            End Select
            Throw New ArgumentOutOfRangeException("iField")
        End Get
        Set(value As String)
            Select Case iField
                Case 1 : TextField1 = value
                Case 2 : TextField2 = value
                Case 3 : TextField3 = value
                Case 4 : TextField4 = value
                Case 5 : TextField5 = value
                Case 6 : TextField6 = value
                Case 7 : TextField7 = value
                Case 8 : TextField8 = value
                Case 9 : TextField9 = value
                Case 10 : TextField10 = value
                Case 11 : TextField11 = value
                Case 12 : TextField12 = value
                Case 13 : TextField13 = value
                Case 14 : TextField14 = value
                Case 15 : TextField15 = value
                ' The setter raises here before changing any field, so a bad number leaves the row
                ' as it was.
                Case Else : Throw New ArgumentOutOfRangeException("iField")
            End Select
        End Set
    End Property

    ''' <summary>NumField1 to NumField13 by number; any other number raises an ArgumentOutOfRangeException.</summary>
    Public Property Numfield(ByVal iField As Integer) As Decimal
        Get
            ' NumField1 to NumField13 are the only numbered number fields, so Numfield(14) falls
            ' through to the Throw, as does any number below 1.
            Select Case iField
                Case 1 : Return NumField1
                Case 2 : Return NumField2
                Case 3 : Return NumField3
                Case 4 : Return NumField4
                Case 5 : Return NumField5
                Case 6 : Return NumField6
                Case 7 : Return NumField7
                Case 8 : Return NumField8
                Case 9 : Return NumField9
                Case 10 : Return NumField10
                Case 11 : Return NumField11
                Case 12 : Return NumField12
                Case 13 : Return NumField13
            End Select
            Throw New ArgumentOutOfRangeException("iField")
        End Get
        Set(value As Decimal)
            Select Case iField
                Case 1 : NumField1 = value
                Case 2 : NumField2 = value
                Case 3 : NumField3 = value
                Case 4 : NumField4 = value
                Case 5 : NumField5 = value
                Case 6 : NumField6 = value
                Case 7 : NumField7 = value
                Case 8 : NumField8 = value
                Case 9 : NumField9 = value
                Case 10 : NumField10 = value
                Case 11 : NumField11 = value
                Case 12 : NumField12 = value
                Case 13 : NumField13 = value
                Case Else : Throw New ArgumentOutOfRangeException("iField")
            End Select
        End Set
    End Property

    ''' <summary>FlagField1 to FlagField5 by number; any other number raises an ArgumentOutOfRangeException.</summary>
    Public Property FlagField(ByVal iField As Integer) As Integer
        Get
            ' Only five flag fields exist, so FlagField(6) reaches the Throw below.
            Select Case iField
                Case 1 : Return FlagField1
                Case 2 : Return FlagField2
                Case 3 : Return FlagField3
                Case 4 : Return FlagField4
                Case 5 : Return FlagField5
            End Select
            Throw New ArgumentOutOfRangeException("iField")
        End Get
        Set(value As Integer)
            Select Case iField
                Case 1 : FlagField1 = value
                Case 2 : FlagField2 = value
                Case 3 : FlagField3 = value
                Case 4 : FlagField4 = value
                Case 5 : FlagField5 = value
                Case Else : Throw New ArgumentOutOfRangeException("iField")
            End Select
        End Set
    End Property

    ''' <summary>DateField1 to DateField5 by number; any other number raises an ArgumentOutOfRangeException.</summary>
    Public Property DateField(ByVal iField As Integer) As Date
        Get
            ' Only five date fields exist, so DateField(6) reaches the Throw below. An unset date
            ' reads as Date.MinValue, which DateOrNull writes as NULL.
            Select Case iField
                Case 1 : Return DateField1
                Case 2 : Return DateField2
                Case 3 : Return DateField3
                Case 4 : Return DateField4
                Case 5 : Return DateField5
            End Select
            Throw New ArgumentOutOfRangeException("iField")
        End Get
        Set(value As Date)
            Select Case iField
                Case 1 : DateField1 = value
                Case 2 : DateField2 = value
                Case 3 : DateField3 = value
                Case 4 : DateField4 = value
                Case 5 : DateField5 = value
                Case Else : Throw New ArgumentOutOfRangeException("iField")
            End Select
        End Set
    End Property

    ''' <summary>A copy of this row that can be changed without changing it.</summary>
    Public Function Clone() As Object
        ' Every property is a String, Long, Integer, Decimal or Date, and strings cannot be
        ' changed in place. The member-by-member copy therefore shares nothing that a change to
        ' either row could alter. The result is typed Object, so callers convert it back to
        ' cls_Param.
        Return MemberwiseClone()
    End Function
End Class
