Imports System.Globalization
Imports System.IO

''' <summary>
''' General helpers for numbers, dates, data sets and the DataGrid column styles of the screens.
''' A negative number of digits means "do not round".
''' </summary>
Public Class CommonFunctions

    ''' <summary>Rounds half away from zero: RoundNumber(2.345, 2) gives 2.35, -2.345 gives -2.35.</summary>
    Public Function RoundNumber(ByVal decValue As Decimal, Optional ByVal iDigits As Integer = 2) As Decimal
        If iDigits < 0 Then Return decValue
        Return Math.Round(decValue, Math.Min(iDigits, 28), MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>
    ''' The number in a text or value, rounded to iDigits: blanks, DBNull and text that is no
    ''' number give 0; currency symbols, group separators and spaces are ignored ("$1,234.50"
    ''' gives 1234.5).
    ''' </summary>
    Public Function GetValue(ByVal oValue As Object, Optional ByVal iDigits As Integer = -1) As Decimal
        Dim decValue As Decimal = 0
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        If TypeOf oValue Is Decimal OrElse TypeOf oValue Is Double OrElse TypeOf oValue Is Single OrElse
           TypeOf oValue Is Integer OrElse TypeOf oValue Is Long OrElse TypeOf oValue Is Short Then
            decValue = CDec(oValue)
        Else
            Dim nfi As NumberFormatInfo = CultureInfo.CurrentCulture.NumberFormat
            Dim sText As String = oValue.ToString.Replace(nfi.CurrencySymbol, "").Replace(nfi.NumberGroupSeparator, "").Replace(" ", "").Trim
            If Not Decimal.TryParse(sText, NumberStyles.Number, CultureInfo.CurrentCulture, decValue) Then Return 0
        End If
        Return RoundNumber(decValue, iDigits)
    End Function

    ''' <summary>The value with group separators and between iMinDecimals and iMaxDecimals decimals.</summary>
    Public Function FormatCurrency(ByVal decValue As Decimal, ByVal iMinDecimals As Integer, ByVal iMaxDecimals As Integer) As String
        Dim sFormat As String = "#,##0"
        If iMaxDecimals > 0 Then sFormat &= "." & New String("0"c, Math.Max(iMinDecimals, 0)) & New String("#"c, Math.Max(iMaxDecimals - Math.Max(iMinDecimals, 0), 0))
        Return RoundNumber(decValue, iMaxDecimals).ToString(sFormat)
    End Function

    ''' <summary>True for a date SQL Server's datetime can hold (1 January 1753 onwards); False for blanks and Date.MinValue.</summary>
    Public Function ValidDate(ByVal oDate As Object) As Boolean
        If oDate Is Nothing OrElse IsDBNull(oDate) OrElse Not IsDate(oDate) Then Return False
        Return CDate(oDate) >= New Date(1753, 1, 1)
    End Function

    ''' <summary>
    ''' Gives every column of the table (the first one when sTableName is "") a default by its type,
    ''' so new rows start with "" for text, 0 for numbers and False for flags. Auto-increment
    ''' columns and columns that already have a default are left alone.
    ''' </summary>
    Public Sub SetDefault(ByVal dtsDataset As DataSet, Optional ByVal sTableName As String = "")
        Dim dtbTable As DataTable = GetTable(dtsDataset, sTableName)
        If dtbTable Is Nothing Then Exit Sub
        For Each dcnColumn As DataColumn In dtbTable.Columns
            If dcnColumn.AutoIncrement OrElse Not IsDBNull(dcnColumn.DefaultValue) Then Continue For
            Dim oDefault As Object = TypeDefault(dcnColumn.DataType)
            If oDefault IsNot Nothing Then dcnColumn.DefaultValue = oDefault
        Next
    End Sub

    ''' <summary>Replaces DBNull in the rows of the table (the first one when sTableName is "") with the same defaults as SetDefault.</summary>
    Public Sub MakeDefault(ByVal dtsDataset As DataSet, Optional ByVal sTableName As String = "")
        Dim dtbTable As DataTable = GetTable(dtsDataset, sTableName)
        If dtbTable Is Nothing Then Exit Sub
        For Each dcnColumn As DataColumn In dtbTable.Columns
            Dim oDefault As Object = TypeDefault(dcnColumn.DataType)
            If oDefault Is Nothing OrElse dcnColumn.ReadOnly Then Continue For
            For Each drwRow As DataRow In dtbTable.Rows
                If drwRow.RowState <> DataRowState.Deleted AndAlso IsDBNull(drwRow(dcnColumn)) Then drwRow(dcnColumn) = oDefault
            Next
        Next
    End Sub

    Private Shared Function GetTable(ByVal dtsDataset As DataSet, ByVal sTableName As String) As DataTable
        If dtsDataset Is Nothing OrElse dtsDataset.Tables.Count = 0 Then Return Nothing
        If String.IsNullOrEmpty(sTableName) Then Return dtsDataset.Tables(0)
        If dtsDataset.Tables.Contains(sTableName) Then Return dtsDataset.Tables(sTableName)
        Return Nothing
    End Function

    Private Shared Function TypeDefault(ByVal typType As Type) As Object
        If typType Is GetType(String) Then Return ""
        If typType Is GetType(Boolean) Then Return False
        Select Case Type.GetTypeCode(typType)
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32,
                 TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return Convert.ChangeType(0, typType)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets up a grid column: mapping name, header, width (0 hides it), alignment and, for a text
    ''' column, its format. iEditType 1 is a text box column, the only kind the screens build.
    ''' </summary>
    Public Sub SetGridCol(ByVal gcsColumn As DataGridColumnStyle, ByVal sMappingName As String, ByVal sHeaderText As String,
                          ByVal iWidth As Integer, ByVal eAlignment As HorizontalAlignment, ByVal sFormat As String,
                          ByVal iEditType As Integer)
        With gcsColumn
            .MappingName = sMappingName
            .HeaderText = sHeaderText
            .Width = iWidth
            .Alignment = eAlignment
            .NullText = ""
        End With
        If TypeOf gcsColumn Is DataGridTextBoxColumn Then CType(gcsColumn, DataGridTextBoxColumn).Format = sFormat
    End Sub

    ''' <summary>As above, then adds the column to the grid's first table style.</summary>
    Public Sub SetGridCol(ByVal gcsColumn As DataGridColumnStyle, ByVal sMappingName As String, ByVal sHeaderText As String,
                          ByVal iWidth As Integer, ByVal grdGrid As DataGrid, ByVal eAlignment As HorizontalAlignment,
                          ByVal sFormat As String, ByVal iEditType As Integer)
        SetGridCol(gcsColumn, sMappingName, sHeaderText, iWidth, eAlignment, sFormat, iEditType)
        If grdGrid.TableStyles.Count = 0 Then grdGrid.TableStyles.Add(New DataGridTableStyle)
        grdGrid.TableStyles(0).GridColumnStyles.Add(gcsColumn)
    End Sub

    ''' <summary>
    ''' Widens column iColumn of the grid's first table style to take the space the other columns
    ''' leave, never below iMinWidth. A column index outside the style does nothing.
    ''' </summary>
    Public Sub ResizeGrid(ByVal grdGrid As DataGrid, ByVal iColumn As Integer, ByVal iMinWidth As Integer)
        If grdGrid.TableStyles.Count = 0 Then Exit Sub
        Dim gcsColumns As GridColumnStylesCollection = grdGrid.TableStyles(0).GridColumnStyles
        If iColumn < 0 OrElse iColumn >= gcsColumns.Count Then Exit Sub
        Dim iUsed As Integer = 0
        For i As Integer = 0 To gcsColumns.Count - 1
            If i <> iColumn Then iUsed += gcsColumns(i).Width
        Next
        If grdGrid.TableStyles(0).RowHeadersVisible Then iUsed += grdGrid.TableStyles(0).RowHeaderWidth
        Dim iFree As Integer = grdGrid.ClientSize.Width - iUsed - SystemInformation.VerticalScrollBarWidth - 4
        gcsColumns(iColumn).Width = Math.Max(iFree, iMinWidth)
    End Sub

    Public Function IsBrowseKeyPressed(ByVal e As KeyEventArgs) As Boolean
        Return e IsNot Nothing AndAlso e.KeyCode = Keys.F2 AndAlso Not e.Control AndAlso Not e.Alt
    End Function

    ''' <summary>
    ''' Asks for a file to save to, starting from sInitialFile. True, with sFileName set, when the
    ''' user chose one.
    ''' </summary>
    Public Function GetSaveAsFilename(ByVal sfdDialog As SaveFileDialog, ByVal sInitialFile As String, ByRef sFileName As String,
                                      ByVal sFilter As String) As Boolean
        sfdDialog.Filter = sFilter
        If Not String.IsNullOrEmpty(sInitialFile) Then
            Dim sDirectory As String = Path.GetDirectoryName(sInitialFile)
            If sDirectory <> "" Then sfdDialog.InitialDirectory = sDirectory
            sfdDialog.FileName = Path.GetFileName(sInitialFile)
        End If
        If sfdDialog.ShowDialog() <> DialogResult.OK Then Return False
        sFileName = sfdDialog.FileName
        Return True
    End Function

    ''' <summary>The name with each character a file name cannot hold replaced by "_".</summary>
    Public Function GetValidFileName(ByVal sFileName As String) As String
        Dim sReturn As String = If(sFileName, "")
        For Each c As Char In Path.GetInvalidFileNameChars()
            sReturn = sReturn.Replace(c, "_"c)
        Next
        Return sReturn
    End Function
End Class
