' Maps rows of the BarCodeInfo table to cls_BarCodeInfo objects and back, and draws barcode images
' from such records. Reads go through GetBarCodeInfo, which builds SQL with GetSQL_BarCodeInfo,
' fetches a dataset and copies one row with Populate_BarCodeInfo. Writes go through
' InsertBarCodeInfo or UpdateBarCodeInfo, which run the statement from the matching GetSQL_
' builder with ExecSQL. Each method catches exceptions, passes them to a handler and returns a
' fallback: an unfilled object, False, Nothing or a LogCriticalError statement. GetBarCodeImage
' loads a record by its Code, places an XRBarCode on a one-band report sized from that record, and
' exports the report as an image.
Imports DBConnector
Imports LanguageDB
Imports AdvancedTextBox
Imports CentralHandlerLibrary
Imports DevExpress.XtraReports.UI
Imports System.IO
Imports DevExpress.XtraPrinting.BarCode

Public Class clsBarCodeInfo
    Implements iGetDetails

    ''' <summary>
    ''' Copies row lRow of the first table into a new cls_BarCodeInfo. If the dataset is empty, or
    ''' DatasetIsEmpty reports an error, the new object comes back unfilled; GetBarCodeImage treats
    ''' a result with ID 0 as not found. Text columns go through ToString and a null LastUpdated is
    ''' skipped. A null in any other column, or an lRow past the last row, throws and is reported,
    ''' and the object keeps only the fields assigned before that point.
    ''' </summary>
    Public Shared Function Populate_BarCodeInfo(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_BarCodeInfo
        Dim typBarCodeInfo As New cls_BarCodeInfo
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typBarCodeInfo.ID = .Item("ID")
                        typBarCodeInfo.Code = .Item("Code").ToString
                        typBarCodeInfo.Name = .Item("Name").ToString
                        typBarCodeInfo.Symbology = .Item("Symbology")
                        typBarCodeInfo.CharSet = .Item("CharSet")
                        typBarCodeInfo.AutoModule = .Item("AutoModule")
                        typBarCodeInfo.ModuleWidth = .Item("ModuleWidth")
                        typBarCodeInfo.Width = .Item("Width")
                        typBarCodeInfo.Height = .Item("Height")
                        typBarCodeInfo.Orientation = .Item("Orientation")
                        typBarCodeInfo.Alignment = .Item("Alignment")
                        typBarCodeInfo.ShowText = .Item("ShowText")
                        typBarCodeInfo.ShowParentheses = .Item("ShowParentheses")
                        typBarCodeInfo.Font = .Item("Font").ToString
                        typBarCodeInfo.FontSize = .Item("FontSize")
                        typBarCodeInfo.FontStyle = .Item("FontStyle")
                        typBarCodeInfo.TextAlignment = .Item("TextAlignment")
                        If Not IsDBNull(.Item("LastUpdated")) Then typBarCodeInfo.LastUpdated = .Item("LastUpdated")
                        typBarCodeInfo.UserID = .Item("UserID")
                        typBarCodeInfo.Active = .Item("Active")
                        typBarCodeInfo.IsModified = .Item("IsModified")
                    End With
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBarCodeInfo
    End Function

    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_BarCodeInfo. If the builder failed, the statement that
    ''' runs is its LogCriticalError call instead. A False result from ExecSQL is reported with the
    ''' connector's last error, and both that case and an exception return False.
    ''' </summary>
    Public Shared Function UpdateBarCodeInfo(ByVal typBarCodeInfo As cls_BarCodeInfo, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bvalue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_BarCodeInfo(typBarCodeInfo, typConnection)
            bvalue = typConnection.dbcConnector.ExecSQL(sSQL)
            If bvalue = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bvalue
    End Function

    ''' <summary>
    ''' Same flow as UpdateBarCodeInfo, using the INSERT builder.
    ''' </summary>
    Public Shared Function InsertBarCodeInfo(ByVal typBarCodeInfo As cls_BarCodeInfo, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bvalue As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_BarCodeInfo(typBarCodeInfo, typConnection)
            bvalue = typConnection.dbcConnector.ExecSQL(sSQL)
            If bvalue = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bvalue
    End Function

    ''' <summary>
    ''' Builds the INSERT for one record, so the column list and the VALUES list must stay in the
    ''' same order. ID is not written, and LastUpdated takes the server's getdate() rather than the
    ''' object's field. Only Code, Name and Font are quoted through Str2SQL; every other field is
    ''' concatenated in its string form. On an exception the result becomes, for example, EXEC
    ''' LogCriticalError 'GetSQL_Insert_BarCodeInfo', so a caller that executes it logs the failure
    ''' instead of running a partial statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_BarCodeInfo(ByVal typBarCodeInfo As cls_BarCodeInfo, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typBarCodeInfo
                sSQL = " INSERT INTO [BarCodeInfo] "
                sSQL &= " ( "
                sSQL &= "  [Code] "
                sSQL &= ", [Name] "
                sSQL &= ", [Symbology] "
                sSQL &= ", [CharSet] "
                sSQL &= ", [AutoModule] "
                sSQL &= ", [ModuleWidth] "
                sSQL &= ", [Width] "
                sSQL &= ", [Height] "
                sSQL &= ", [Orientation] "
                sSQL &= ", [Alignment] "
                sSQL &= ", [ShowText] "
                sSQL &= ", [ShowParentheses] "
                sSQL &= ", [Font] "
                sSQL &= ", [FontSize] "
                sSQL &= ", [FontStyle] "
                sSQL &= ", [TextAlignment] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [UserID] "
                sSQL &= ", [Active] "
                sSQL &= ", [IsModified] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", " & .Symbology
                sSQL &= ", " & .CharSet
                sSQL &= ", " & .AutoModule
                sSQL &= ", " & .ModuleWidth
                sSQL &= ", " & .Width
                sSQL &= ", " & .Height
                sSQL &= ", " & .Orientation
                sSQL &= ", " & .Alignment
                sSQL &= ", " & .ShowText
                sSQL &= ", " & .ShowParentheses
                sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Font)
                sSQL &= ", " & .FontSize
                sSQL &= ", " & .FontStyle
                sSQL &= ", " & .TextAlignment
                sSQL &= ", getdate() "
                sSQL &= ", " & .UserID
                sSQL &= ", " & .Active
                sSQL &= ", " & .IsModified
                sSQL &= " ) "
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds an UPDATE that rewrites every column except ID, for the row whose ID equals the
    ''' object's ID. The object must therefore carry the stored ID, as one from Populate_BarCodeInfo
    ''' does. Values are formatted as in the INSERT builder.
    ''' </summary>
    Public Shared Function GetSQL_Update_BarCodeInfo(ByVal typBarCodeInfo As cls_BarCodeInfo, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typBarCodeInfo
                ' Updating exist data ...
                sSQL = " UPDATE [BarCodeInfo] "
                sSQL &= " SET "
                sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
                sSQL &= ", [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSQL &= ", [Symbology] = " & .Symbology
                sSQL &= ", [CharSet] = " & .CharSet
                sSQL &= ", [AutoModule] = " & .AutoModule
                sSQL &= ", [ModuleWidth] = " & .ModuleWidth
                sSQL &= ", [Width] = " & .Width
                sSQL &= ", [Height] = " & .Height
                sSQL &= ", [Orientation] = " & .Orientation
                sSQL &= ", [Alignment] = " & .Alignment
                sSQL &= ", [ShowText] = " & .ShowText
                sSQL &= ", [ShowParentheses] = " & .ShowParentheses
                sSQL &= ", [Font] = " & typConnection.dbcConnector.Str2SQL(.Font)
                sSQL &= ", [FontSize] = " & .FontSize
                sSQL &= ", [FontStyle] = " & .FontStyle
                sSQL &= ", [TextAlignment] = " & .TextAlignment
                sSQL &= ", [LastUpdated] = getdate() "
                sSQL &= ", [UserID] = " & .UserID
                sSQL &= ", [Active] = " & .Active
                sSQL &= ", [IsModified] = " & .IsModified
                ' Search condition
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Builds a DELETE keyed only on the record's ID; no other field is read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_BarCodeInfo(ByVal typBarCodeInfo As cls_BarCodeInfo, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [BarCodeInfo] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typBarCodeInfo.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Selects every column that Populate_BarCodeInfo reads by name, and appends sCondition
    ''' verbatim after FROM, so the caller supplies the whole clause including WHERE. An empty
    ''' condition selects all rows. For example, " WHERE [ID] = 7" yields ...FROM [BarCodeInfo]
    ''' WHERE [ID] = 7.
    ''' </summary>
    Public Shared Function GetSQL_BarCodeInfo(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [Code] "
            sSQL &= ", [Name] "
            sSQL &= ", [Symbology] "
            sSQL &= ", [CharSet] "
            sSQL &= ", [AutoModule] "
            sSQL &= ", [ModuleWidth] "
            sSQL &= ", [Width] "
            sSQL &= ", [Height] "
            sSQL &= ", [Orientation] "
            sSQL &= ", [Alignment] "
            sSQL &= ", [ShowText] "
            sSQL &= ", [ShowParentheses] "
            sSQL &= ", [Font] "
            sSQL &= ", [FontSize] "
            sSQL &= ", [FontStyle] "
            sSQL &= ", [TextAlignment] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [UserID] "
            sSQL &= ", [Active] "
            sSQL &= ", [IsModified] "
            sSQL &= " FROM [BarCodeInfo] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError " & "'" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Delegates to the string overload; an ID of 7 becomes the clause " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetBarCodeInfo(ByVal lBarCodeInfoID As Long, ByVal typConnection As clsConnectionVars) As cls_BarCodeInfo
        Dim typBarCodeInfo As New cls_BarCodeInfo
        Try
            typBarCodeInfo = GetBarCodeInfo(" WHERE [ID] = " & lBarCodeInfoID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBarCodeInfo
    End Function

    ''' <summary>
    ''' Populates from row 0 only. When the clause matches several rows, the first one returned is
    ''' used; when it matches none, the unfilled object comes back.
    ''' </summary>
    Public Shared Function GetBarCodeInfo(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_BarCodeInfo
        Dim typBarCodeInfo As New cls_BarCodeInfo
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_BarCodeInfo(typConnection, sSearchClause)
            typBarCodeInfo = Populate_BarCodeInfo(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typBarCodeInfo
    End Function

    ''' <summary>
    ''' Tells whether another row already uses sBarCodeInfoCode, leaving out the row whose ID is
    ''' lExceptID so that a record being edited does not count against itself. Rows found give True
    ''' and no rows give False. A connector error or an exception falls through to the final Return
    ''' True, so any failure reads as a duplicate.
    ''' </summary>
    Public Shared Function IsExist_BarCodeInfo(ByVal sBarCodeInfoCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bIsExistFlag As Boolean
        Try
            Dim sSQL As String = ""
            Dim sCondition As String = ""
            sCondition = "WHERE Code = " & typConnection.dbcConnector.Str2SQL(sBarCodeInfoCode) & "  AND ID <> " & lExceptID
            sSQL = GetSQL_BarCodeInfo(typConnection, sCondition)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Looks up one BarCodeInfo row by ID, Code or Name through the handler's own DatabaseObject.
    ''' On a single match it writes ID, Code and Name back into the ByRef arguments and returns
    ''' True. An empty result, an error or more than one row returns False and leaves those
    ''' arguments unchanged.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements iGetDetails.GetDetails
        Dim bvalue As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The TOP 2 wrapper is opened only for Code or Name searches and is closed in the Else
            ' branch below. For example, a Code search gives SELECT TOP 2 * FROM ( SELECT ... FROM
            ' [BarCodeInfo] ) As [BarCodeInfo] WHERE Code = 'X'. Two rows are enough to tell a
            ' unique match from an ambiguous one.
            If eSearch <> eSearchField.ID Then sSQL &= " SELECT TOP 2 * FROM ("
            sSQL &= " SELECT "
            sSQL &= "  [BarCodeInfo].[ID] "
            sSQL &= ", [BarCodeInfo].[Code] "
            sSQL &= ", [BarCodeInfo].[Name] "
            sSQL &= " FROM [BarCodeInfo] "
            If eSearch = eSearchField.ID Then
                sSQL &= " WHERE [BarCodeInfo].[ID] = " & lID
            Else
                sSQL &= " ) As [BarCodeInfo] "
                sSQL &= " WHERE "
                Select Case eSearch
                    Case eSearchField.Code
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case eSearchField.Description
                        sSQL &= " Name = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If
            Dim dtsDataset As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case TrueFalseErrorType.True
                    Return False
                Case TrueFalseErrorType.False
                    ' A second row means the code or name is ambiguous, so no single record is
                    ' returned.
                    If dtsDataset.Tables(0).Rows.Count > 1 Then Return False
                    sCode = dtsDataset.Tables(0).Rows(0).Item("Code").ToString
                    sDescription = dtsDataset.Tables(0).Rows(0).Item("Name").ToString
                    lID = dtsDataset.Tables(0).Rows(0).Item("ID")
                    Return True
            End Select
        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

#Region "Get Image"

    ''' <summary>
    ''' Finds the layout whose Code equals sBarCodeInfoCode and renders sBarCode with it. A lookup
    ''' result with ID 0 is taken as no match and returns Nothing without drawing.
    ''' </summary>
    Public Shared Function GetBarCodeImage(ByVal sBarCodeInfoCode As String, ByVal sBarCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal bGS1_Type As Boolean = False) As System.Drawing.Image
        Dim imgValue As System.Drawing.Image = Nothing
        Try
            Dim typBarcodeInfo As cls_BarCodeInfo = clsBarCodeInfo.GetBarCodeInfo(" WHERE [CODE] = " & typConnection.dbcConnector.Str2SQL(sBarCodeInfoCode), typConnection)
            If typBarcodeInfo.ID = 0 Then
                imgValue = Nothing
            Else
                imgValue = GetBarCodeImage(typBarcodeInfo, sBarCode, typConnection, bGS1_Type)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return imgValue
    End Function

    ''' http://www.devexpress.com/Support/Center/Question/Details/Q302290
    Public Shared Function GetBarCodeImage(ByVal typBarCodeInfo As cls_BarCodeInfo, ByVal sBarCode As String, ByVal typConnection As clsConnectionVars, Optional ByVal bGS1_Type As Boolean = False) As System.Drawing.Image

        ' Renders sBarCode with the layout in typBarCodeInfo by placing one XRBarCode on a report
        ' whose page equals the label size. The report is then exported as an EMF at 300 dpi, and
        ' the bytes are turned into an Image by clsImages.BytesToImage. Width, Height and
        ' ModuleWidth are in millimetres and are multiplied by 10 for the report unit. Returns
        ' Nothing on any exception.
        Dim imgValue As System.Drawing.Image = Nothing
        Try

            Using rptReport As New DevExpress.XtraReports.UI.XtraReport
            Dim bndBand As New DevExpress.XtraReports.UI.DetailBand
            Dim lblLabel As New XRBarCode

            ' All sizes below are in tenths of a millimetre; Width 50 and Height 20 give a 500 x
            ' 200 page.
            rptReport.ReportUnit = DevExpress.XtraReports.UI.ReportUnit.TenthsOfAMillimeter
            rptReport.PageHeight = typBarCodeInfo.Height * 10
            rptReport.PageWidth = typBarCodeInfo.Width * 10

            ' The margins must be set before the barcode size, because the barcode is the page
            ' minus these 0.5 mm margins on each side.
            rptReport.Margins.Left = 5
            rptReport.Margins.Right = 5
            rptReport.Margins.Top = 5
            rptReport.Margins.Bottom = 5

            bndBand.Name = "Detail"
            rptReport.Bands.Add(bndBand)
            rptReport.BackColor = System.Drawing.Color.White

            With typBarCodeInfo
                '   -   Text
                lblLabel.Text = sBarCode
                '   -   Size
                '       It is in mm, So we need to convert to TenthsOfAMillimeter
                lblLabel.Width = .Width * 10 - rptReport.Margins.Left - rptReport.Margins.Right
                ' With Width 50 and Height 20, the barcode is 500 - 10 = 490 by 200 - 10 = 190
                ' tenths, that is 49 x 19 mm, filling the page inside the margins.
                lblLabel.Height = .Height * 10 - rptReport.Margins.Top - rptReport.Margins.Bottom
                '   -   ShowText and font
                lblLabel.ShowText = IIf(.ShowText = DBConnector.YesNoType.Yes, True, False)
                ' Text alignment and font are applied only when text is shown, with the font built
                ' from the stored name, size and style.
                If lblLabel.ShowText Then
                    lblLabel.TextAlignment = .TextAlignment
                    lblLabel.Font = New System.Drawing.Font(.Font, .FontSize, .FontStyle)
                End If
                '   -   Module width
                lblLabel.AutoModule = IIf(.AutoModule = DBConnector.YesNoType.Yes, True, False)
                '   -   Orientation
                lblLabel.BarCodeOrientation = .Orientation    ' Default 0 - Normal
                '   -   Alignment
                lblLabel.Alignment = .Alignment

                ' Symbology 3 is used only when the caller asks for GS1; otherwise it becomes 2.
                ' The assignment is made on the passed object, so the caller's typBarCodeInfo
                ' holds 2 afterwards.
                If bGS1_Type = False And typBarCodeInfo.Symbology = 3 Then typBarCodeInfo.Symbology = 2

                '   -   Symbology
                Select Case typBarCodeInfo.Symbology
                    ' Code39 gets no checksum and a wide-to-narrow ratio of 2.2, and unlike the
                    ' other cases it does not set Module from ModuleWidth. A value outside 1 to 5
                    ' matches no case and leaves the symbology that the new XRBarCode started
                    ' with.
                    Case 1
                        'Code39
                        lblLabel.Symbology = New Code39ExtendedGenerator
                        Dim BarcodeGen_Code39 As Code39ExtendedGenerator = lblLabel.Symbology
                        BarcodeGen_Code39.CalcCheckSum = False
                        BarcodeGen_Code39.WideNarrowRatio = 2.2
                    Case 2
                        'Code128
                        lblLabel.Symbology = New Code128Generator
                        ' ModuleWidth is in millimetres, so 0.3 becomes a module of 3 tenths.
                        lblLabel.Module = .ModuleWidth * 10
                        Dim BarcodeGen_Code128 As Code128Generator = lblLabel.Symbology
                        BarcodeGen_Code128.CharacterSet = .CharSet
                    Case 3
                        'EAN128
                        lblLabel.Symbology = New EAN128Generator
                        lblLabel.Module = .ModuleWidth * 10
                        Dim BarcodeGen_EAN128 As EAN128Generator = lblLabel.Symbology
                        BarcodeGen_EAN128.CharacterSet = .CharSet
                        ' The generator encodes occurrences of this character in sBarCode as FNC1
                        ' separators.
                        BarcodeGen_EAN128.FNC1Substitute = Chr(29)   ' Ascii(29)
                        ' ShowParentheses maps onto HumanReadableText, which sets how the
                        ' application identifiers appear in the printed text.
                        If .ShowParentheses = DBConnector.YesNoType.No Then
                            BarcodeGen_EAN128.HumanReadableText = False
                        Else
                            BarcodeGen_EAN128.HumanReadableText = True
                        End If
                    Case 4
                        'EAN8
                        lblLabel.Symbology = New EAN8Generator
                        lblLabel.Module = .ModuleWidth * 10
                        Dim BarcodeGen_EAN8 As EAN8Generator = lblLabel.Symbology
                    Case 5
                        'EAN13
                        lblLabel.Symbology = New EAN13Generator
                        lblLabel.Module = .ModuleWidth * 10
                        Dim BarcodeGen_EAN13 As EAN13Generator = lblLabel.Symbology
                End Select

            End With

            ' Bands(0) is the detail band added above, which is the only band in the report.
            rptReport.Bands(0).Controls.Add(lblLabel)

            ' The export covers the whole page, margins included. ToArray copies the bytes out
            ' before both Using blocks dispose the stream and the report.
            Using ms As New MemoryStream()
                Dim iopt As DevExpress.XtraPrinting.ImageExportOptions = New DevExpress.XtraPrinting.ImageExportOptions()
                iopt.Resolution = 300
                iopt.Format = System.Drawing.Imaging.ImageFormat.Emf
                rptReport.ExportToImage(ms, iopt)
                imgValue = clsImages.BytesToImage(ms.ToArray(), typConnection)
            End Using
            End Using


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return imgValue
    End Function

#End Region
End Class
