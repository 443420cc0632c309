' Prints or merges the stored invoice documents attached to consignments. Each document's path is
' built from the configured ConsignmentInvoiceDocument directory plus the record's FolderName and
' Filename. GetRemoteFile then pulls the file through the server interface into the TMP folder.
' From there it is either sent to clsFilePrinting or appended page by page to one PdfSharp
' document, and the local copy is removed afterwards. Files PdfSharp cannot open are rewritten as
' PDF 1.4 through iTextSharp and retried, and errors are reported through chlHandler.Err_Handler.
Imports System.Drawing.Printing
Imports PdfSharp
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports iTextSharp.text.pdf
Imports System.IO

Public Class clsTMS_ThirdPartyInvoice


    ''' <summary>
    ''' Lets the user pick a printer through the PrintPreview form's dialog. A cancelled dialog
    ''' returns False without printing.
    ''' </summary>
    Public Shared Function PrintInvoice(ByVal lConsignmentID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bError As Boolean = False

        Try
            Dim sDirectory As String = ""
            Dim pstSettings As New System.Drawing.Printing.PrinterSettings

            Dim frm As New Print_Preview.PrintPreview(False)

            sDirectory = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.ConsignmentInvoiceDocument, typConnection)

            If frm.ShowPrintDialog(pstSettings) = Windows.Forms.DialogResult.OK Then
                bError = PrintInvoice(lConsignmentID, sDirectory, pstSettings, typConnection)
            End If

        Catch myEx As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myEx, MsgBoxStyle.Critical)
        End Try

        Return bError
    End Function

    Public Shared Function PrintInvoice(ByVal lConsignmentID As Long, ByVal pstSettings As PrinterSettings, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bError As Boolean = False

        Try
            Dim sDirectory As String = ""

            sDirectory = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.ConsignmentInvoiceDocument, typConnection)

            bError = PrintInvoice(lConsignmentID, sDirectory, pstSettings, typConnection)

        Catch myEx As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myEx, MsgBoxStyle.Critical)
        End Try

        Return bError
    End Function

    ''' <summary>
    ''' Print Invoice Document
    ''' </summary>
    ''' <param name="lConsignmentID">The iD</param>
    ''' <param name="pstSettings">PrinterSettings - do this in calling function, because it requires a HANDLE and therefore a  form in ICS_Logic</param>
    ''' <param name="typConnection">Connection</param>
    ''' <returns>TRUE/FALSE</returns>
    ''' <remarks>The document is stored on a network drive and not in the DB. First, get the document's full path and filename. If the path is valid, then
    ''' make a copy in the TEMP folder. Then print this file. Once it has been printed, delete the copy of the Document in TEMP</remarks>
    Public Shared Function PrintInvoice(ByVal lConsignmentID As Long, ByVal sConInvDocDirectory As String, ByVal pstSettings As PrinterSettings, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bError As Boolean = False

        Try
            ' An empty configured directory shows the clsTMS_ThirdPartyInvoice_1 message and
            ' returns False.
            If Trim(sConInvDocDirectory) = "" Then
                typConnection.chlHandler.MLMsg_Handler("clsTMS_ThirdPartyInvoice_1", MsgBoxStyle.Critical)
                Exit Try
            End If

            ' Both the directory and FolderName get a trailing backslash so plain concatenation
            ' gives a full path. For example, D:\Inv + C100 + inv.pdf becomes D:\Inv\C100\inv.pdf.
            If Not sConInvDocDirectory.EndsWith("\") Then
                sConInvDocDirectory &= "\"
            End If

            'Ignore -1
            Dim lstConInvDoc As cls_ConsignmentInvoiceDocument = clsConsignmentInvoiceDocument.GetConsignmentInvoiceDocument(" WHERE ConsignmentID = " & lConsignmentID, typConnection)

            ' A consignment with no document record or no filename counts as done and returns
            ' True. The failure paths below return False instead.
            If lstConInvDoc.ID < 1 OrElse Trim(lstConInvDoc.Filename) = "" Then
                Return True
            End If

            If Not lstConInvDoc.FolderName.EndsWith("\") Then
                lstConInvDoc.FolderName &= "\"
            End If

            Dim sFilename As String = sConInvDocDirectory & lstConInvDoc.FolderName & lstConInvDoc.Filename

            Dim sTempFilename As String = ""

            sTempFilename = GetRemoteFile(sFilename, typConnection)

            ' An empty result means the fetch or save failed. GetRemoteFile has already reported
            ' any exception, so this just returns False.
            If sTempFilename.Trim = "" Then
                Exit Try
            End If

            ' The Finally deletes the local copy even when printing throws. That exception then
            ' reaches the outer Catch, and the result stays False.
            Try
                clsFilePrinting.PrintFile(sTempFilename, pstSettings, typConnection)
            Finally
                'Remove Temp file
                RemoveTemporaryFile(sTempFilename, typConnection)
            End Try

            bError = True

            lstConInvDoc = Nothing

        Catch myEx As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myEx, MsgBoxStyle.Critical)
        End Try

        Return bError
    End Function

    ''' <summary>
    ''' Get the file from the network drive specified. Return full path and Filename
    ''' </summary>
    ''' <param name="sRemoteFilePathAndName">Full path and Filename</param>
    ''' <param name="typConnection">Connection</param>
    ''' <returns>Full path and filename of the local copy</returns>
    Private Shared Function GetRemoteFile(ByVal sRemoteFilePathAndName As String, ByVal typConnection As clsConnectionVars) As String
        Dim sFilePathAndName As String = ""

        Try
            Dim fstRemote As SystemPublicInterface.cls_FileStructure
            Dim sTempFilePath As String = ""

            ' TMP must be set. If it is missing, EndsWith on Nothing throws, and the method
            ' reports the error and returns an empty string.
            sTempFilePath = System.Environment.GetEnvironmentVariable("TMP")
            If Not sTempFilePath.EndsWith("\") Then
                sTempFilePath &= "\"
            End If

            fstRemote = typConnection.chlHandler.ServerInterface.GetFile(sRemoteFilePathAndName)
            If fstRemote.Filename.Length < 1 Then
                Exit Try
            End If
            If fstRemote.FileContent.Length < 1 Then
                Exit Try
            End If

            ' The local name uses the server-reported filename, not the remote folder, so two
            ' documents with the same name land on the same temp path, such as C:\Temp\inv.pdf.
            ' The merge loop deletes each copy before it fetches the next.
            sTempFilePath &= fstRemote.Filename
            If Not clsFile.SaveToLocalDisk(fstRemote, sTempFilePath, typConnection) Then
                Exit Try
            End If

            sFilePathAndName = sTempFilePath

        Catch myEx As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myEx, MsgBoxStyle.Critical)
        End Try

        Return sFilePathAndName
    End Function

    ''' <summary>
    ''' Remove temporary file
    ''' </summary>
    ''' <param name="sFilePathAndName">File to remove</param>
    ''' <param name="typConnection">Connection</param>
    Private Shared Sub RemoveTemporaryFile(ByVal sFilePathAndName As String, ByVal typConnection As clsConnectionVars)
        Try
            ' Any failure to delete is ignored so cleanup never interrupts printing or merging.
            ' File.Delete does not throw for a file that is already gone.
            System.IO.File.Delete(sFilePathAndName)
        Catch myEx As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Merges the documents of all listed consignments into one PDF and opens it with the program
    ''' associated with .pdf files. Consignments without a document, or whose fetch fails, are
    ''' skipped without a message. Returns True once the file has been opened.
    ''' </summary>
    Public Shared Function PrintConsignmentInvoiceDocuments(ByVal lConsignmentIDs As List(Of Long), ByVal typConnection As clsConnectionVars) As Boolean

        Dim bError As Boolean = False

        Try
            Dim myPDFdoc As PdfSharp.Pdf.PdfDocument
            Dim sTempFilename As String = ""
            Dim sConInvDocDirectory As String = ""

            myPDFdoc = New PdfSharp.Pdf.PdfDocument
            sConInvDocDirectory = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.ConsignmentInvoiceDocument, typConnection)
            If Trim(sConInvDocDirectory) = "" Then
                typConnection.chlHandler.MLMsg_Handler("clsTMS_ThirdPartyInvoice_1", MsgBoxStyle.Critical)
                Exit Try
            End If
            If Not sConInvDocDirectory.EndsWith("\") Then
                sConInvDocDirectory &= "\"
            End If

            'Ignore -1
            Dim lstConInvDoc As cls_ConsignmentInvoiceDocument
            For Each lConsignmentID As Long In lConsignmentIDs
                lstConInvDoc = clsConsignmentInvoiceDocument.GetConsignmentInvoiceDocument(" WHERE ConsignmentID = " & lConsignmentID, typConnection)

                If lstConInvDoc.ID < 1 OrElse Trim(lstConInvDoc.Filename) = "" Then
                    Continue For
                End If

                If Not lstConInvDoc.FolderName.EndsWith("\") Then
                    lstConInvDoc.FolderName &= "\"
                End If

                Dim sFilename As String = sConInvDocDirectory & lstConInvDoc.FolderName & lstConInvDoc.Filename
                Dim sTempFileLocation As String = ""

                sTempFileLocation = GetRemoteFile(sFilename, typConnection)

                If sTempFileLocation.Trim = "" Then
                    Continue For
                End If

                AddDocToPDF(sTempFileLocation, myPDFdoc, typConnection)
                RemoveTemporaryFile(sTempFileLocation, typConnection)
            Next

            ' PdfSharp cannot save a document with no pages, so a blank page is added when every
            ' consignment was skipped or incompatible.
            If myPDFdoc.PageCount = 0 Then
                myPDFdoc.AddPage()
            End If

            ' The output name is fixed, so each run overwrites the previous ThirdPartyInvoice.pdf
            ' in TMP. If that file is still held open elsewhere, Save throws and the method
            ' returns False.
            sTempFilename = System.Environment.GetEnvironmentVariable("TMP").TrimEnd("\"c) & "\ThirdPartyInvoice" & ".pdf"
            myPDFdoc.Save(sTempFilename)
            Process.Start(sTempFilename)

            bError = True

        Catch myEx As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, myEx, MsgBoxStyle.Critical)
        End Try

        Return bError
    End Function

    ''' <summary>
    ''' Appends every page of one file to pdfDoc. Pages can only be copied out of a document opened
    ''' in Import mode, which both open attempts use. If PdfSharp's reader fails for any reason, the
    ''' iTextSharp rewrite is tried. A message is shown only when that also fails, once per such
    ''' file, and no pages are added in that case.
    ''' </summary>
    Private Shared Sub AddDocToPDF(ByVal sFilename As String, ByRef pdfDoc As PdfSharp.Pdf.PdfDocument, ByVal typConnection As clsConnectionVars)
        Try
            Dim inputPDFDoc As New PdfSharp.Pdf.PdfDocument
            Dim sjzDoc As MemoryStream

            Dim bIncompatible As Boolean
            Try

                inputPDFDoc = PdfSharp.Pdf.IO.PdfReader.Open(sFilename, PdfDocumentOpenMode.Import)

            Catch ex As Exception
                'Test if the PDF is of a version that it cant handle
                sjzDoc = ReturnCompatiblePdfFromInputStream(sFilename, typConnection)
                If sjzDoc IsNot Nothing Then
                    inputPDFDoc = PdfSharp.Pdf.IO.PdfReader.Open(sjzDoc, PdfDocumentOpenMode.Import)
                Else
                    bIncompatible = True
                End If

            End Try

            If Not bIncompatible Then
                For i As Integer = 0 To inputPDFDoc.PageCount - 1
                    Dim page As PdfSharp.Pdf.PdfPage = inputPDFDoc.Pages(i)
                    pdfDoc.AddPage(page)
                Next
            End If

            If bIncompatible Then
                MsgBox("One or more of the selected files is incompatible")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the file in memory with iTextSharp as a PDF 1.4 document, placing each original
    ''' page as an imported template on a page of the same rotated size. Returns Nothing on any
    ''' error, and the reader is closed in every case.
    ''' </summary>
    Public Shared Function ReturnCompatiblePdfFromInputStream(ByVal sFilename As String, ByVal typConnection As clsConnectionVars) As MemoryStream
        'This will take the PDF and turn it into an iTextSharp pdf, then write that to the memory stream
        Dim reader As iTextSharp.text.pdf.PdfReader = Nothing
        Try
            reader = New iTextSharp.text.pdf.PdfReader(sFilename)
            Dim sjz As New MemoryStream
            Dim n As Integer = reader.NumberOfPages
            ' The document starts at the size of page 1. Each page sets its size before NewPage,
            ' so the size applies to the new page.
            Dim document As New iTextSharp.text.Document(reader.GetPageSizeWithRotation(1))
            Dim copy As PdfWriter = PdfWriter.GetInstance(document, sjz)

            copy.SetPdfVersion(PdfWriter.PdfVersion14)
            document.Open()

            Dim cb As PdfContentByte = copy.DirectContent
            Dim p As Integer = 0
            While p < n
                p += 1
                document.SetPageSize(reader.GetPageSizeWithRotation(p))
                document.NewPage()
                Dim page As iTextSharp.text.pdf.PdfImportedPage = copy.GetImportedPage(reader, p)

                Dim rotation As Integer = reader.GetPageRotation(p)
                ' Pages turned 90 or 270 degrees are drawn through the matrix (0,-1,1,0,0,h),
                ' which maps a point (x,y) to (y,h-x). For an A4 page rotated 90 degrees, the
                ' target is 842 by 595. The unrotated 595 by 842 content then fills it, because x
                ' running from 0 to 595 becomes a y running from 595 down to 0.
                If rotation = 90 OrElse rotation = 270 Then
                    cb.AddTemplate(page, 0, -1, 1, 0, 0, reader.GetPageSizeWithRotation(p).Height)
                Else
                    cb.AddTemplate(page, 1, 0, 0, 1, 0, 0)
                End If
            End While

            ' Without this, closing the document would also close the MemoryStream, and the caller
            ' could not read it.
            copy.CloseStream = False

            document.Close()
            Return sjz

        Catch ex As Exception
            Return Nothing
        Finally
            If reader IsNot Nothing Then
                reader.Close()
            End If
        End Try


    End Function

End Class
