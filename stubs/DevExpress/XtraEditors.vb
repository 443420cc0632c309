' Stands in for the DevExpress WinForms suite (XtraEditors): editors and repository items, only the members DBStructure calls.

Namespace XtraEditors.Repository
    ''' <summary>An editor's settings, shared by a grid column's cells.</summary>
    Public Class RepositoryItem
        Public ReadOnly Property DisplayFormat As New Utils.FormatInfo
        Public ReadOnly Property EditFormat As New Utils.FormatInfo
        Public Property Name As String = ""
        ''' <summary>When set, the editor shows its value but takes no input.</summary>
        Public Property [ReadOnly] As Boolean
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel
    End Class

    Public Class RepositoryItemTextEdit
        Inherits RepositoryItem
        Public ReadOnly Property Mask As New Mask.MaskProperties
    End Class

    Public Class RepositoryItemDateEdit
        Inherits RepositoryItemTextEdit
    End Class

    Public Class RepositoryItemCheckEdit
        Inherits RepositoryItem
    End Class

    Public Class RepositoryItemComboBox
        Inherits RepositoryItemTextEdit
        Public ReadOnly Property Items As New Controls.ComboBoxItemCollection
        Public Property TextEditStyle As Controls.TextEditStyles
    End Class

    Public Class RepositoryItemCheckedComboBoxEdit
        Inherits RepositoryItemTextEdit
        Public ReadOnly Property Items As New Controls.CheckedListBoxItemCollection
    End Class

    Public Class RepositoryItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of RepositoryItem)
    End Class

End Namespace

Namespace XtraEditors.Controls
    Public Class ComboBoxItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of Object)
        ' How many BeginUpdate calls are still open; the list holds no painted control, so nothing waits on it.
        Private _iUpdateLevel As Integer
        Public Sub BeginUpdate()
            _iUpdateLevel += 1
        End Sub
        Public Sub EndUpdate()
            If _iUpdateLevel > 0 Then _iUpdateLevel -= 1
        End Sub
        Public Sub AddRange(items As IEnumerable)
            For Each o In items
                Add(o)
            Next
        End Sub
    End Class
    ''' <summary>A checked list item: its value, whether it is ticked, and whether it can be changed.</summary>
    Public Class CheckedListBoxItem
        Public Property Value As Object
        Public Property CheckState As CheckState
        Public Property Enabled As Boolean = True
        Public Overrides Function ToString() As String
            Return If(Value Is Nothing, "", Value.ToString())
        End Function
    End Class

    Public Class CheckedListBoxItemCollection
        Inherits System.Collections.ObjectModel.Collection(Of CheckedListBoxItem)
        Public Overloads Function Add(value As Object, checkState As CheckState, enabled As Boolean) As CheckedListBoxItem
            Dim item As New CheckedListBoxItem With {.Value = value, .CheckState = checkState, .Enabled = enabled}
            Add(item)
            Return item
        End Function
    End Class

    Public Enum TextEditStyles
        Standard
        DisableTextEditor
        HideTextEditor
    End Enum
End Namespace

Namespace XtraEditors.Mask
    Public Enum MaskType
        None
        DateTime
        Numeric
        RegEx
        Simple
    End Enum

    Public Class MaskProperties
        Public Property EditMask As String = ""
        Public Property MaskType As MaskType
        Public Property UseMaskAsDisplayFormat As Boolean
    End Class
End Namespace

Namespace XtraEditors
    ''' <summary>A date editor.</summary>
    Public Class DateEdit
        Inherits DateTimePicker
        Public ReadOnly Property Properties As New Repository.RepositoryItemDateEdit
        ''' <summary>
        ''' Backed by the picker's Value, so a date outside MinDate to MaxDate throws and the editor
        ''' is never empty, whereas a DevExpress DateEdit can hold no date.
        ''' </summary>
        Public Property DateTime As Date
            Get
                Return Value
            End Get
            Set(v As Date)
                Value = v
            End Set
        End Property
    End Class

    ''' <summary>A time editor.</summary>
    Public Class TimeEdit
        Inherits DateTimePicker
        Public ReadOnly Property Properties As New Repository.RepositoryItemTimeEdit
        Public Sub New()
            Format = DateTimePickerFormat.Time
            ShowUpDown = True
        End Sub
    End Class

    ''' <summary>A text editor.</summary>
    Public Class TextEdit
        Inherits TextBox
        ''' <summary>
        ''' Nothing reads these settings: a Mask, DisplayFormat or ReadOnly set here leaves the
        ''' TextBox unchanged, unlike DevExpress.
        ''' </summary>
        Public ReadOnly Property Properties As New Repository.RepositoryItemTextEdit
    End Class

    ''' <summary>A check box editor.</summary>
    Public Class CheckEdit
        Inherits CheckBox
        Public ReadOnly Property Properties As New Repository.RepositoryItemCheckEdit
    End Class

    ''' <summary>A push button.</summary>
    Public Class SimpleButton
        Inherits Button
    End Class

    ''' <summary>A drop-down list editor.</summary>
    Public Class ComboBoxEdit
        Inherits ComboBox
        ''' <summary>
        ''' Items and TextEditStyle set here don't reach the ComboBox's own list or DropDownStyle,
        ''' unlike DevExpress, where the editor lists Properties.Items.
        ''' </summary>
        Public ReadOnly Property Properties As New Repository.RepositoryItemComboBox
    End Class
End Namespace
