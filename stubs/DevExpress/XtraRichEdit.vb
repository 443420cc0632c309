' Stands in for the DevExpress WinForms suite (XtraRichEdit): a rich text editor with mail merge, only the
' members DBStructure calls.
Namespace XtraRichEdit
    Public Enum DocumentFormat
        Undefined
        Rtf
    End Enum

    Public Class FieldOptions
        ''' <summary>When set, merged dates and numbers are written in the current culture's format.</summary>
        Public Property UseCurrentCultureDateTimeFormat As Boolean
    End Class

    Public Class MailMergeOptions
        Friend Owner As RichEditControl
        Private _dataSource As Object
        Private _viewMergedData As Boolean
        ''' <summary>The records (a DataView or DataTable); the first one fills the merge fields.</summary>
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(value As Object)
                _dataSource = value
                Owner.ShowDocument()
            End Set
        End Property
        ''' <summary>When set, the merge fields show the first record's values instead of their names.</summary>
        Public Property ViewMergedData As Boolean
            Get
                Return _viewMergedData
            End Get
            Set(value As Boolean)
                _viewMergedData = value
                Owner.ShowDocument()
            End Set
        End Property
    End Class

    Public Class RichEditControlOptions
        Public ReadOnly Property Fields As New FieldOptions
        Public ReadOnly Property MailMerge As New MailMergeOptions
    End Class

    ''' <summary>A rich text editor over the WinForms rich text box. MERGEFIELD fields of the loaded RTF are filled from Options.MailMerge.</summary>
    Public Class RichEditControl
        Inherits RichTextBox
        Private _documentRtf As String
        Public ReadOnly Property Options As New RichEditControlOptions

        Public Sub New()
            Options.MailMerge.Owner = Me
        End Sub

        Public Property RtfText As String
            Get
                Return Rtf
            End Get
            Set(value As String)
                _documentRtf = value
                ShowDocument()
            End Set
        End Property

        ''' <summary>The text as HTML: each line a paragraph's line, HTML-encoded.</summary>
        Public ReadOnly Property HtmlText As String
            Get
                ' Only the plain text is exported, one line per <br>, so fonts, colours and other
                ' formatting are lost; DevExpress's HtmlText carries the document's formatting.
                Dim lines = Text.Replace(vbCrLf, vbLf).Split(CChar(vbLf))
                Return "<html><body>" & String.Join("<br>" & vbCrLf, lines.Select(Function(l) Net.WebUtility.HtmlEncode(l))) & "</body></html>"
            End Get
        End Property

        ''' <summary>
        ''' The format argument is ignored here, and the stream is read as text in the system
        ''' default encoding; DevExpress reads the stream in the format it is given.
        ''' </summary>
        Public Sub LoadDocument(stream As IO.Stream, format As DocumentFormat)
            Using rdr As New IO.StreamReader(stream, System.Text.Encoding.Default, True, 4096, True)
                RtfText = rdr.ReadToEnd()
            End Using
        End Sub

        ''' <summary>
        ''' The format argument is ignored here, so the RichTextBox's RTF is always written, in the
        ''' default encoding; DevExpress writes the format that is asked for.
        ''' </summary>
        Public Sub SaveDocument(stream As IO.Stream, format As DocumentFormat)
            Dim b = System.Text.Encoding.Default.GetBytes(Rtf)
            stream.Write(b, 0, b.Length)
        End Sub

        ''' <summary>Shows the loaded document, with merged values when ViewMergedData is set.</summary>
        Friend Sub ShowDocument()
            If _documentRtf Is Nothing Then Return
            Dim sRtf = _documentRtf
            If Options.MailMerge.ViewMergedData Then sRtf = MergeFields(sRtf, FirstRecord())
            If String.IsNullOrEmpty(sRtf) Then
                Clear()
            ElseIf sRtf.TrimStart().StartsWith("{\rtf") Then
                Rtf = sRtf
            Else
                Text = sRtf
            End If
        End Sub

        ''' <summary>
        ''' Only the first row of a DataTable or DataView is ever merged here, and any other kind of
        ''' data source leaves every field empty; DevExpress can show any record and binds other
        ''' list sources too.
        ''' </summary>
        Private Function FirstRecord() As DataRowView
            Dim src = Options.MailMerge.DataSource
            If TypeOf src Is DataTable Then src = CType(src, DataTable).DefaultView
            Dim dv = TryCast(src, DataView)
            If dv Is Nothing OrElse dv.Count = 0 Then Return Nothing
            Return dv(0)
        End Function

        ''' <summary>Replaces each {\field ... MERGEFIELD Name ...} group with the record's value of Name.</summary>
        Private Function MergeFields(sRtf As String, row As DataRowView) As String
            Dim sb As New System.Text.StringBuilder
            Dim i As Integer = 0
            Do
                Dim iStart = sRtf.IndexOf("{\field", i, StringComparison.Ordinal)
                If iStart < 0 Then Exit Do
                Dim iEnd = MatchingBrace(sRtf, iStart)
                If iEnd < 0 Then Exit Do
                Dim sGroup = sRtf.Substring(iStart, iEnd - iStart + 1)
                Dim m = System.Text.RegularExpressions.Regex.Match(sGroup, "MERGEFIELD\s+""?([^\s""\\{}]+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                sb.Append(sRtf, i, iStart - i)
                If m.Success Then
                    sb.Append(RtfEscape(FieldText(row, m.Groups(1).Value)))
                Else
                    sb.Append(sGroup)
                End If
                i = iEnd + 1
            Loop
            sb.Append(sRtf.Substring(i))
            Return sb.ToString
        End Function

        Private Function FieldText(row As DataRowView, sField As String) As String
            If row Is Nothing OrElse Not row.DataView.Table.Columns.Contains(sField) Then Return ""
            Dim v = row(sField)
            If IsDBNull(v) Then Return ""
            If Options.Fields.UseCurrentCultureDateTimeFormat Then Return Convert.ToString(v, Globalization.CultureInfo.CurrentCulture)
            Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Function MatchingBrace(s As String, iOpen As Integer) As Integer
            Dim iDepth = 0
            For j = iOpen To s.Length - 1
                Select Case s(j)
                    Case "\"c
                        j += 1
                    Case "{"c
                        iDepth += 1
                    Case "}"c
                        iDepth -= 1
                        If iDepth = 0 Then Return j
                End Select
            Next
            Return -1
        End Function

        Private Shared Function RtfEscape(s As String) As String
            Dim sb As New System.Text.StringBuilder
            For Each c In s
                Select Case c
                    Case "\"c, "{"c, "}"c : sb.Append("\"c).Append(c)
                    Case vbLf(0) : sb.Append("\line ")
                    Case vbCr(0)
                    Case Else
                        If AscW(c) > 127 Then sb.Append("\u" & AscW(c) & "?") Else sb.Append(c)
                End Select
            Next
            Return sb.ToString
        End Function
    End Class
End Namespace
