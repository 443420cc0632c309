' Counts, lists and prints the stored documents attached to one referenced record. Both queries
' join each DocumentStorage row to three Param lookup rows: its category, its reference type, and
' a document type reached through the category's NumField2. They keep only active documents whose
' ReferenceID matches and whose reference-type row has NumField1 equal to the enum value.
' PrintDocumentStorage takes its rows from GetDocumentStorageDTS, copies each stored file to the
' temp folder under its recorded file name, prints the copy and then deletes it. The printer
' settings and the prompt flag are ByRef, so a caller that passes the same variables again reuses
' the chosen printer without another dialog.
Option Explicit On

Imports CentralHandlerLibrary
Imports DBConnector.DBError
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports CommonLibrary
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.Utils.Frames
Imports ClientSpecificInterface
Public Class clsDocumentStorage

#Region "Instatiate"

#End Region

#Region "Update"

#End Region

#Region "Insert"

#End Region

#Region "GetSQL - Insert"

#End Region

#Region "GetSQL - Update"

#End Region

#Region "GetSQL - Delete"

#End Region

#Region "GetSQL - Select"

#End Region

    ''' <summary>
    ''' Returns 0 when the query fails, finds nothing or throws. Only a thrown exception is passed
    ''' to the error handler.
    ''' </summary>
    Public Shared Function CountDocumentStorageDocs(typConnection As clsConnectionVars, lRefID As Long, eDocumentstorage_RefType As e_DocumentStorage_RefType, Optional eDocumentStorage_DocType As e_DocumentStorage_DocType = 0) As Integer
        Dim dts_Ans As DataSet, iCount As Integer = 0
        Try
            Dim sSQL As String = ""

            sSQL = "SELECT Count(DOC.ID) as CountID "
            sSQL &= " From DocumentStorage DOC "

            sSQL &= " LEFT Join Param DCAT on DCAT.Param = 'DOCUMENT_STORAGE_CATEGORY' AND DCAT.ID = DOC.CategoryID"

            ' Although this is a LEFT join, the WHERE test on RTYP.NumField1 drops any document
            ' whose reference type has no matching Param row, so such documents are never counted.
            sSQL &= " LEFT Join Param RTYP on RTYP.Param = 'DOC_STORAGE_REF_TYPE' AND RTYP.ID = DOC.ReferenceTypeID"

            ' The document type comes from the category row's NumField2, not from a column on the
            ' document itself.
            sSQL &= " LEFT Join Param DTYP on DTYP.Param = 'DOC_STORAGE_DOC_TYPE' AND DTYP.ID = DCAT.NumField2"

            sSQL &= " WHERE DOC.ReferenceID = " & lRefID
            sSQL &= " AND RTYP.NumField1 = " & CInt(eDocumentstorage_RefType)
            sSQL &= " AND DOC.Active = 1 "

            ' The default of 0 adds no document-type filter. For example, passing type 3 adds "AND
            ' DTYP.NumField1 = 3", while omitting it counts every type for the reference.
            If CInt(eDocumentStorage_DocType) > 0 Then
                sSQL &= " AND DTYP.NumField1 = " & CInt(eDocumentStorage_DocType)
            End If

            dts_Ans = typConnection.dbcConnector.GetDataSet(sSQL)

            If typConnection.dbcConnector.DatasetIsEmpty(dts_Ans) = 0 Then
                iCount = dts_Ans.Tables(0).Rows(0).Item("CountID")
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return iCount

    End Function
    ''' <summary>
    ''' Uses the same filters as CountDocumentStorageDocs and returns ID and Filename. A positive
    ''' lDocumentID narrows the result to that single document. On an exception it returns an empty
    ''' DataSet, which callers see as an empty result.
    ''' </summary>
    Public Shared Function GetDocumentStorageDTS(typConnection As clsConnectionVars, lRefID As Long, eDocumentstorage_RefType As e_DocumentStorage_RefType, Optional eDocumentStorage_DocType As e_DocumentStorage_DocType = 0, Optional lDocumentID As Long = 0) As DataSet
        GetDocumentStorageDTS = New DataSet
        Try
            Dim sSQL As String = ""

            sSQL = "SELECT DOC.ID, DOC.Filename "
            sSQL &= " From DocumentStorage DOC "

            sSQL &= " LEFT Join Param DCAT on DCAT.Param = 'DOCUMENT_STORAGE_CATEGORY' AND DCAT.ID = DOC.CategoryID"

            sSQL &= " LEFT Join Param RTYP on RTYP.Param = 'DOC_STORAGE_REF_TYPE' AND RTYP.ID = DOC.ReferenceTypeID"

            sSQL &= " LEFT Join Param DTYP on DTYP.Param = 'DOC_STORAGE_DOC_TYPE' AND DTYP.ID = DCAT.NumField2"

            sSQL &= " WHERE DOC.ReferenceID = " & lRefID
            sSQL &= " AND RTYP.NumField1 = " & CInt(eDocumentstorage_RefType)
            sSQL &= " AND DOC.Active = 1 "

            If CInt(eDocumentStorage_DocType) > 0 Then
                sSQL &= " AND DTYP.NumField1 = " & CInt(eDocumentStorage_DocType)
            End If

            If lDocumentID > 0 Then
                sSQL &= " AND DOC.ID = " & lDocumentID
            End If

            GetDocumentStorageDTS = typConnection.dbcConnector.GetDataSet(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
        End Try
    End Function
    ''' <summary>
    ''' Returns False if the dialog is cancelled, the query fails or finds nothing, a row has ID 0,
    ''' or any exception occurs. Otherwise it returns True, even when a copy was not found and so
    ''' was not printed.
    ''' </summary>
    Public Shared Function PrintDocumentStorage(typConnection As clsConnectionVars, lReferenceID As Long, eDocStorage_RefType As e_DocumentStorage_RefType, eDocStorage_DocType As e_DocumentStorage_DocType, lDocumentID As Long, ByRef pstPrinterSetting As Drawing.Printing.PrinterSettings, ByRef bPromptPrintsettings As Boolean) As Boolean
        Try
            Dim lDocID As Long = 0
            Dim dts As New DataSet
            Dim sFilename As String = ""
            Dim sDocument_Path As String = ""
            Dim sFullTempPath As String = ""

            Dim pssSettings As Print_Preview.PrintPreview = New Print_Preview.PrintPreview(False)

            ' A settings object created here is handed back through the ByRef parameter for later
            ' calls.
            If IsNothing(pstPrinterSetting) Then
                pstPrinterSetting = New Drawing.Printing.PrinterSettings
            End If

            If bPromptPrintsettings Then
                ' Cancelling returns False without printing, and the flag stays set.
                If (pssSettings.ShowPrintDialog(pstPrinterSetting) = DialogResult.OK) = False Then
                    Return False
                End If
                ' The flag is cleared only after OK, so a loop that passes the same variable
                ' prompts only once.
                bPromptPrintsettings = False
            End If

            sDocument_Path = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.DocumentStorage, typConnection)

            dts = GetDocumentStorageDTS(typConnection, lReferenceID, eDocStorage_RefType, eDocStorage_DocType, lDocumentID)

            ' The code treats -1 as a query error and reports the connector's stored exception, 1
            ' as no rows, and 0 as rows present.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case -1
                    typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                Case 1
                    Return False
                Case Else
            End Select

            ' Makes sure a separator comes before the document ID is appended.
            If sDocument_Path.EndsWith("\") = False Then
                sDocument_Path &= "\"
            End If

            For Each row As DataRow In dts.Tables(0).Rows
                lDocID = row.Item("ID")
                sFilename = row.Item("Filename")

                ' A zero ID ends the whole run with False, even if earlier rows were already
                ' printed.
                If lDocID = 0 Then
                    Return False
                End If

                ' The stored file is named only by its document ID. The temp copy takes the
                ' recorded Filename, including whatever extension it carries.
                Dim sFullDocPath As String = sDocument_Path & CStr(lDocID)
                sFullTempPath = System.IO.Path.GetTempPath() & sFilename
                ' The overwrite flag replaces any temp file with the same name. A missing source
                ' file throws, which lands in the Catch and returns False.
                System.IO.File.Copy(sFullDocPath, sFullTempPath, True)

                If System.IO.File.Exists(sFullTempPath) Then

                    clsFilePrinting.PrintFile(sFullTempPath, pstPrinterSetting, typConnection)

                    System.IO.File.Delete(sFullTempPath)
                End If

            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodInfo.GetCurrentMethod.Name, ex, vbCritical)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Deletes the given file and returns False instead of raising when Delete throws.
    ''' </summary>
    Private Shared Function RemoveTemporaryFile(sFilePathAndName As String, typConnection As clsConnectionVars) As Boolean
        Dim bSuccessful As Boolean = True
        Try
            System.IO.File.Delete(sFilePathAndName)
        Catch
            bSuccessful = False
        End Try
        Return bSuccessful
    End Function

End Class
