' Stands in for System.Data.SqlClient.SqlParameter and SqlParameterCollection: a command's @name values,
' handed to SQLite, which takes @name parameters as T-SQL writes them.

Public Class StandInParameter
    Inherits DbParameter

    Private _sParameterName As String = ""
    Private _sSourceColumn As String = ""
    Private _eDbType As DbType = DbType.String
    Private _bDbTypeSet As Boolean = False

    Public Overrides Property DbType As DbType
        Get
            ' DbType stays String until it is set here, whatever Value holds; SqlParameter instead
            ' infers it from Value (Int32 for an Integer) until it is set.
            Return _eDbType
        End Get
        Set(value As DbType)
            _eDbType = value
            _bDbTypeSet = True
        End Set
    End Property

    ''' <summary>True once DbType was set; else SQLite takes the type from the value.</summary>
    Friend ReadOnly Property DbTypeSet As Boolean
        Get
            Return _bDbTypeSet
        End Get
    End Property

    Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
    Public Overrides Property IsNullable As Boolean

    Public Overrides Property ParameterName As String
        Get
            Return _sParameterName
        End Get
        Set(value As String)
            _sParameterName = If(value, "")
        End Set
    End Property

    Public Overrides Property SourceColumn As String
        Get
            Return _sSourceColumn
        End Get
        Set(value As String)
            _sSourceColumn = If(value, "")
        End Set
    End Property

    Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
    Public Overrides Property Value As Object
    Public Overrides Property SourceColumnNullMapping As Boolean
    Public Overrides Property Size As Integer

    Public Overrides Sub ResetDbType()
        _eDbType = DbType.String
        _bDbTypeSet = False
    End Sub

    ''' <summary>The name as SQLite binds it: with its @.</summary>
    Friend ReadOnly Property SqliteName As String
        Get
            If _sParameterName.StartsWith("@") OrElse _sParameterName.StartsWith(":") OrElse _sParameterName.StartsWith("$") Then Return _sParameterName
            Return "@" & _sParameterName
        End Get
    End Property
End Class

Public Class StandInParameterCollection
    Inherits DbParameterCollection

    Private ReadOnly _lstItems As New List(Of StandInParameter)

    Public Overrides ReadOnly Property Count As Integer
        Get
            Return _lstItems.Count
        End Get
    End Property

    Public Overrides ReadOnly Property SyncRoot As Object
        Get
            Return _lstItems
        End Get
    End Property

    Public Overrides Function Add(value As Object) As Integer
        ' Nothing and a parameter already in another collection are added here;
        ' SqlParameterCollection throws ArgumentNullException or ArgumentException for them.
        _lstItems.Add(CType(value, StandInParameter))
        Return _lstItems.Count - 1
    End Function

    Public Overrides Sub AddRange(values As Array)
        For Each o In values
            Add(o)
        Next
    End Sub

    Public Overrides Sub Clear()
        _lstItems.Clear()
    End Sub

    Public Overrides Function Contains(value As Object) As Boolean
        Return _lstItems.Contains(TryCast(value, StandInParameter))
    End Function

    Public Overrides Function Contains(value As String) As Boolean
        Return IndexOf(value) >= 0
    End Function

    Public Overrides Sub CopyTo(array As Array, index As Integer)
        CType(_lstItems, ICollection).CopyTo(array, index)
    End Sub

    Public Overrides Function GetEnumerator() As IEnumerator
        Return _lstItems.GetEnumerator()
    End Function

    Public Overrides Function IndexOf(value As Object) As Integer
        Return _lstItems.IndexOf(TryCast(value, StandInParameter))
    End Function

    Public Overrides Function IndexOf(parameterName As String) As Integer
        ' Names match here with or without a leading @, ignoring case ("x" finds "@x");
        ' SqlParameterCollection compares the names as given, so there "x" would not find "@x".
        Dim sName As String = If(parameterName, "").TrimStart("@"c)
        Return _lstItems.FindIndex(Function(p) String.Equals(p.ParameterName.TrimStart("@"c), sName, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Overrides Sub Insert(index As Integer, value As Object)
        _lstItems.Insert(index, CType(value, StandInParameter))
    End Sub

    Public Overrides Sub Remove(value As Object)
        _lstItems.Remove(CType(value, StandInParameter))
    End Sub

    Public Overrides Sub RemoveAt(index As Integer)
        _lstItems.RemoveAt(index)
    End Sub

    Public Overrides Sub RemoveAt(parameterName As String)
        RemoveAt(IndexOf(parameterName))
    End Sub

    Protected Overrides Function GetParameter(index As Integer) As DbParameter
        Return _lstItems(index)
    End Function

    Protected Overrides Function GetParameter(parameterName As String) As DbParameter
        Dim i As Integer = IndexOf(parameterName)
        If i < 0 Then Throw New IndexOutOfRangeException("No parameter " & parameterName)
        Return _lstItems(i)
    End Function

    Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
        _lstItems(index) = CType(value, StandInParameter)
    End Sub

    Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
        SetParameter(IndexOf(parameterName), value)
    End Sub
End Class
