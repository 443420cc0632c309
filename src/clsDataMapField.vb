''' <summary>
''' One field of a data map: the destination it fills, the source it reads and the mapping
''' instruction ("Dest.Field = @GetData(Src.Field)") that joins them. Names are "Table.Field".
''' </summary>
Public Class clsDataMapField
    Public Property MapInstruction As String = ""
    Public Property MapFormatCode As String = ""

    Public Property SourceTable As String = ""
    Public Property SourceField As String = ""
    Public Property SourceFieldName As String = ""
    Public Property SourceFieldValue As String = ""
    Public Property SourceRowIdentifier As String = ""
    Public Property SourceSegmentNumber As Integer

    Public Property DestinationTable As String = ""
    Public Property DestinationField As String = ""
    Public Property DestinationFieldName As String = ""
    Public Property DestinationFieldValue As String = ""
    Public Property DestinationRowIdentifier As String = ""
    Public Property DestinationSegmentNumber As Integer
    Public Property DestinationParentRow As String = ""
    Public Property DestinationError As String = ""

    ''' <summary>
    ''' Fills the destination and source names that are still empty from MapInstruction. The
    ''' destination is the text left of "="; the source is the first name inside the innermost
    ''' brackets on the right, ending at "," or ")": "Order.Ref = @Value(@GetData(Hdr.Ref))" gives
    ''' destination table "Order", field "Ref", and source table "Hdr", field "Ref".
    ''' </summary>
    Public Sub Populate()
        Dim sInstruction As String = If(MapInstruction, "").Trim
        If sInstruction = "" Then Exit Sub

        Dim sDestination As String = ""
        Dim sSource As String = sInstruction
        Dim iEquals As Integer = sInstruction.IndexOf("=")
        If iEquals >= 0 Then
            sDestination = sInstruction.Substring(0, iEquals).Trim
            sSource = sInstruction.Substring(iEquals + 1).Trim
        End If

        Dim iOpen As Integer = sSource.LastIndexOf("(")
        If iOpen >= 0 Then
            sSource = sSource.Substring(iOpen + 1)
            Dim iEnd As Integer = sSource.IndexOfAny(New Char() {","c, ")"c})
            If iEnd >= 0 Then sSource = sSource.Substring(0, iEnd)
        End If
        sSource = sSource.Trim

        Dim sSep As String = cls_DataMap._Sep
        If sDestination <> "" Then
            If DestinationFieldName = "" Then DestinationFieldName = sDestination
            Dim iSep As Integer = sDestination.IndexOf(sSep)
            If DestinationTable = "" AndAlso iSep >= 0 Then DestinationTable = sDestination.Substring(0, iSep).Trim
            If DestinationField = "" Then DestinationField = sDestination.Substring(sDestination.LastIndexOf(sSep) + 1).Trim
        End If
        If sSource <> "" Then
            If SourceFieldName = "" Then SourceFieldName = sSource
            Dim iSep As Integer = sSource.LastIndexOf(sSep)
            If SourceTable = "" AndAlso iSep >= 0 Then SourceTable = sSource.Substring(0, iSep).Trim
            If SourceField = "" Then SourceField = sSource.Substring(iSep + 1).Trim
        End If
    End Sub
End Class
