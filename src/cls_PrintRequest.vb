' Reads, writes and prints print requests stored in the PrintRequest table, built by string
' concatenation and run through the DBConnector held on a clsConnectionVars. The GetSQL_ functions
' only build statements, and the Insert, Update and Delete wrappers run them with ExecSQL.
' GetPrintRequest runs a SELECT and hands the resulting DataSet to Populate_PrintRequest, which
' maps one row onto a cls_PrintRequest. Print routes a loaded request to a document-specific
' printing routine, using a PrinterSettings built from the printer name and copy count. Every
' method reports errors through the same chlHandler.Err_Handler and returns a default value rather
' than rethrowing.
Option Explicit On

Imports DBConnector

Public Class clsPrintRequest

    ''' <summary>
    ''' Maps row lRow of the first table onto a new cls_PrintRequest. The caller always gets an
    ''' object back: if the DataSet is empty or reading fails, it keeps its default field values,
    ''' with ID 0 and dates at Date.MinValue.
    ''' </summary>
    Public Shared Function Populate_PrintRequest(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_PrintRequest
        Dim typPrintRequest As New cls_PrintRequest
        Dim drwRecord As DataRow
        Try
            ' DatasetIsEmpty answers with three states. Error goes to the handler, False means
            ' there are rows to read, and True (empty) falls through and returns the blank object.
            If Not (typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.Error) Then
                If (typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False) Then
                    ' lRow is narrowed to Integer for indexing. An index at or past the row count
                    ' throws, and the Catch below reports it.
                    drwRecord = dtsDataset.Tables(0).Rows(CInt(lRow))
                    With drwRecord
                        typPrintRequest.ID = CLng(.Item("ID"))
                        typPrintRequest.DocumentID = CLng(.Item("DocumentID"))
                        typPrintRequest.DocumentType = CType(CInt(.Item("DocumentType")), EnumPrintRequestDocumentType)
                        ' Only the two date columns are checked for DBNull. A null in any other
                        ' column makes its conversion throw, and the object comes back filled only
                        ' up to that column.
                        If Not IsDBNull(.Item("RequestDate")) Then typPrintRequest.RequestDate = CDate(.Item("RequestDate"))
                        typPrintRequest.UserID = CLng(.Item("UserID"))
                        typPrintRequest.PrinterAreaID = CLng(.Item("PrinterAreaID"))
                        typPrintRequest.PrinterID = CLng(.Item("PrinterID"))
                        typPrintRequest.Copies = CInt(.Item("Copies"))
                        If Not IsDBNull(.Item("LastUpdated")) Then typPrintRequest.LastUpdated = CDate(.Item("LastUpdated"))
                        typPrintRequest.LastUpdatedBy = CLng(.Item("LastUpdatedBy"))
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (typPrintRequest)
    End Function

    ''' <summary>
    ''' Returns ExecSQL's result. On False the connector's stored exception is reported. On an
    ''' exception the result stays False.
    ''' </summary>
    Public Shared Function UpdatePrintRequest(ByVal typPrintRequest As cls_PrintRequest, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_PrintRequest(typPrintRequest, typConnection)
            blReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not (blReturn) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (blReturn)
    End Function

    Public Shared Function DeletePrintRequest(ByVal lPrintRequestID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            ' The ID is numeric, so no quoting is needed. This builds the same statement as
            ' GetSQL_Delete_PrintRequest, but from a bare ID.
            sSQL = " DELETE [PrintRequest] " & _
                    " WHERE [ID] = " & CStr(lPrintRequestID)
            blReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not (blReturn) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (blReturn)
    End Function

    ''' <summary>
    ''' Returns ExecSQL's result. The new row's ID is not read back, so typPrintRequest.ID is left
    ''' unchanged.
    ''' </summary>
    Public Shared Function InsertPrintRequest(ByVal typPrintRequest As cls_PrintRequest, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blReturn As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_PrintRequest(typPrintRequest, typConnection)
            blReturn = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not (blReturn) Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (blReturn)
    End Function

    ''' <summary>
    ''' ID, LastUpdated and LastUpdatedBy are not listed, so the database supplies or defaults them.
    ''' .RequestDate is ignored because the server clock stamps the request.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PrintRequest(ByVal typPrintRequest As cls_PrintRequest, ByVal typConnection As clsConnectionVars) As String
        ' This function should return a SQL string that will INSERT a new record in the database when executed.
        Dim strSQL As String = ""
        Try
            With typPrintRequest
                strSQL = " INSERT INTO [PrintRequest] "
                strSQL += " ( "
                strSQL += "  [DocumentID] "
                strSQL += ", [DocumentType] "
                strSQL += ", [RequestDate] "
                strSQL += ", [UserID] "
                strSQL += ", [PrinterID] "
                strSQL += ", [PrinterAreaID] "
                strSQL += ", [Copies] "
                strSQL += " ) "

                strSQL += " VALUES "
                strSQL += " ( "
                ' The value order must match the column list above. PrinterID comes before
                ' PrinterAreaID in both lists.
                strSQL += "  " & CStr(.DocumentID)
                strSQL += ", " & CStr(.DocumentType)
                strSQL += ", GetDate() "
                strSQL += ", " & CStr(.UserID)
                strSQL += ", " & CStr(.PrinterID)
                strSQL += ", " & CStr(.PrinterAreaID)
                strSQL += ", " & CStr(.Copies)
                strSQL += " ) "
            End With
        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (strSQL)
    End Function

    ''' <summary>
    ''' Overwrites every editable column of the row whose ID matches .ID. LastUpdated comes from the
    ''' server clock rather than the object. If .ID is 0 the WHERE clause is unlikely to match a
    ''' row.
    ''' </summary>
    Public Shared Function GetSQL_Update_PrintRequest(ByVal typPrintRequest As cls_PrintRequest, ByVal typConnection As clsConnectionVars) As String
        ' This function should return a SQL string that will UPDATE this record in the database when executed.
        Dim strSQL As String = ""
        Try
            With typPrintRequest
                strSQL = " UPDATE [PrintRequest] "
                strSQL += " SET "
                strSQL += "  [DocumentID] = " & CStr(.DocumentID)
                strSQL += ", [DocumentType] = " & CStr(.DocumentType)
                ' RequestDate is formatted by the connector's Date2SQL rather than CStr, so the
                ' date reaches the SQL text in a form the connector chooses.
                strSQL += ", [RequestDate] = " & typConnection.dbcConnector.Date2SQL(.RequestDate)
                strSQL += ", [UserID] = " & CStr(.UserID)
                strSQL += ", [PrinterID] = " & CStr(.PrinterID)
                strSQL += ", [PrinterAreaID] = " & CStr(.PrinterAreaID)
                strSQL += ", [Copies] = " & CStr(.Copies)
                strSQL += ", [LastUpdatedBy] = " & CStr(.LastUpdatedBy)
                strSQL += ", [LastUpdated] = getdate() "

                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL += CStr(.ID)
            End With
        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (strSQL)
    End Function

    ''' <summary>
    ''' Only .ID is used from the object. For ID 7 the text is " DELETE [PrintRequest]  WHERE  [ID]
    ''' = 7".
    ''' </summary>
    Public Shared Function GetSQL_Delete_PrintRequest(ByVal typPrintRequest As cls_PrintRequest, ByVal typConnection As clsConnectionVars) As String
        ' This function should return a SQL string that will DELETE this reocrd from the database
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [PrintRequest] "
            strSQL += " WHERE "
            strSQL += " [ID] = " & CStr(typPrintRequest.ID)
        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (strSQL)
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so the caller must include the WHERE
    ''' keyword itself, e.g. " WHERE [ID] = 5". An empty condition selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PrintRequest(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL += "  * "
            strSQL += " FROM [PrintRequest] "
            strSQL += sCondition

        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (strSQL)
    End Function

    ''' <summary>
    ''' Overload resolution on the Long argument picks this version. It builds a WHERE clause on ID
    ''' and delegates to the string overload.
    ''' </summary>
    Public Shared Function GetPrintRequest(ByVal lPrintRequestID As Long, ByVal typConnection As clsConnectionVars) As cls_PrintRequest
        Dim typPrintRequest As New cls_PrintRequest
        Try
            typPrintRequest = GetPrintRequest(" WHERE [ID] = " & CStr(lPrintRequestID), typConnection)
        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (typPrintRequest)
    End Function

    ''' <summary>
    ''' Populate_PrintRequest is called with the default row index 0, so when the clause matches
    ''' several rows only the first is returned.
    ''' </summary>
    Public Shared Function GetPrintRequest(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_PrintRequest
        Dim typNewPrintRequest As New cls_PrintRequest
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_PrintRequest(typConnection, sSearchClause)
            typNewPrintRequest = Populate_PrintRequest(typConnection.dbcConnector.GetDataSet(strSQL), typConnection)
        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (typNewPrintRequest)
    End Function

    ''' <summary>
    ''' Changes only the printer area, stamping the current handler user and the server time. Unlike
    ''' the other writers, a False from ExecSQL is returned without being reported. Only exceptions
    ''' reach the handler.
    ''' </summary>
    Public Shared Function ChangePrintingRequest_PrinterArea(ByVal lPrintRequestID As Long, ByVal lNewPrinterAreaID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Dim blnResult As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = "UPDATE PrintRequest "
            sSQL += " SET PrinterAreaID = " & lNewPrinterAreaID
            sSQL += " , LastUpdatedBy = " & typConnection.chlHandler.UserID
            sSQL += " , LastUpdated = getdate() "
            sSQL += " WHERE ID = " & lPrintRequestID

            blnResult = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Returns True once the branch for the request's DocumentType completes without an exception.
    ''' A DocumentType matched by no Case leaves the result False and prints nothing.
    ''' </summary>
    Public Shared Function Print(ByVal typPrintRequest As cls_PrintRequest, ByVal sPrinterName As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blOK As Boolean = False
        Try
            Dim oPrinterSettings As New System.Drawing.Printing.PrinterSettings

            oPrinterSettings.PrinterName = sPrinterName
            ' A copy count of zero or less keeps PrinterSettings' own default. A count above
            ' Short's range makes CType throw, and Print returns False.
            If typPrintRequest.Copies > 0 Then
                oPrinterSettings.Copies = CType(typPrintRequest.Copies, Short)
            End If

            With typPrintRequest
                ' Each branch receives the same oPrinterSettings, so the printer name and copies
                ' chosen above apply whatever routine does the printing.
                Select Case .DocumentType
                    Case EnumPrintRequestDocumentType.Consignment

                        clsConsignment.PrintConsignment(.DocumentID, Nothing, oPrinterSettings, typConnection)
                        blOK = True

                    Case EnumPrintRequestDocumentType.PalletLoad

                        clsPalletLoadPrint.PrintPalletLoad(.DocumentID, typConnection, Nothing, oPrinterSettings)
                        blOK = True

                    Case EnumPrintRequestDocumentType.SalesOrderDespatch

                        ' Using disposes the form object after Print, even when Print throws.
                        Using typForms As New clsICSForms(typConnection, enumICSFormsReportItem.SalesOrderDespatchDocket)
                            typForms.Criteria("SalesOrderID") = CLng(.DocumentID)
                            typForms.PrinterSettings = oPrinterSettings ' This will allow us to specify a printer name in advance.
                            ' The arguments passed to SetLegacyArguments differ in count and order
                            ' between branches. Each branch must keep the order its report item
                            ' expects.
                            typForms.SetLegacyArguments(.DocumentID, Nothing, Nothing, CObj(oPrinterSettings))
                            typForms.Print()
                        End Using

                        blOK = True

                    Case EnumPrintRequestDocumentType.PalletLabel

                        Using tForm As New clsICSForms(typConnection, enumICSFormsReportItem.PackageLabel)
                            tForm.Criteria("ID") = CLng(.DocumentID)
                            tForm.PrinterSettings = oPrinterSettings ' This will allow us to specify a printer name in advance.
                            ' This branch passes the printer name string as well as
                            ' oPrinterSettings.
                            tForm.SetLegacyArguments(.DocumentID, False, True, sPrinterName, True)
                            tForm.Print()
                        End Using
                        blOK = True

                    Case EnumPrintRequestDocumentType.ConsignmentLabel

                        Using tForm As New clsICSForms(typConnection, enumICSFormsReportItem.Consignment_Label, enumICSFormsOutputDestination.DirectToPrinter)
                            tForm.Criteria("ID") = CLng(.DocumentID)
                            tForm.PrinterSettings = oPrinterSettings ' This will allow us to specify a printer name in advance.
                            tForm.SetLegacyArguments(.DocumentID, oPrinterSettings)
                            tForm.Print()
                        End Using
                        blOK = True

                    Case EnumPrintRequestDocumentType.SalesPickingSlip

                        Using typForms As New clsICSForms(typConnection, enumICSFormsReportItem.SalesOrderPickingSlip)
                            typForms.Criteria("SalesOrderID") = CLng(.DocumentID)
                            typForms.PrinterSettings = oPrinterSettings ' This will allow us to specify a printer name in advance.
                            typForms.SetLegacyArguments(.DocumentID, False, Nothing, CObj(oPrinterSettings))
                            typForms.Print()
                        End Using

                        blOK = True

                    Case EnumPrintRequestDocumentType.CustomerOrderDespatch

                        ' Unlike the other clsICSForms branches, this one goes through
                        ' GenericPrintICSForm with the criterion name "CustomerOrderID" and
                        ' direct-to-printer output.
                        clsCommonFunctions.GenericPrintICSForm(typConnection, enumICSFormsReportItem.WMS_DespatchDocket,
                                                               "CustomerOrderID", .DocumentID,
                                                               oPrinterSettings,
                                                               enumICSFormsOutputDestination.DirectToPrinter,
                                                               1, 0, Nothing)

                        blOK = True

                    Case EnumPrintRequestDocumentType.CustOrdBulkPickConsignLabels

                        clsCustomerOrderBulkSlip.PrintConsignmentLabels(.DocumentID, typConnection, oPrinterSettings)
                        blOK = True

                    Case EnumPrintRequestDocumentType.CustOrdDocumentStorageThirdPartyInvoice

                        ' This is the only branch whose result comes from the call itself. It is
                        ' False when no stored document is found.
                        blOK = PrintCustOrdDocumentStorageThirdPartyInvoice(.DocumentID, typConnection, oPrinterSettings)

                    Case EnumPrintRequestDocumentType.Manifest

                        clsPrintManifest.PrintManifest(.DocumentID, typConnection, oPrinterSettings)
                        blOK = True
                End Select

            End With
        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (blOK)
    End Function

    ''' <summary>
    ''' Finds the stored document for a customer order, copies it to the temp folder under its
    ''' original filename, prints that copy and deletes it. Returns False when there is no stored
    ''' document or any step throws.
    ''' </summary>
    Public Shared Function PrintCustOrdDocumentStorageThirdPartyInvoice(ByVal lCustOrderID As Long, ByVal typConnection As clsConnectionVars, ByVal pstPrinterSetting As System.Drawing.Printing.PrinterSettings) As Boolean

        Try
            Dim lDocStorageID As Long = 0

            Dim dtsDocumentStorage As New DataSet
            Dim strFilename As String = ""
            Dim strFileLocation As String = ""

            dtsDocumentStorage = GetDocumentStorageDTS(typConnection, lCustOrderID)

            If (typConnection.dbcConnector.DatasetIsEmpty(dtsDocumentStorage) = TrueFalseErrorType.False) Then
                ' Only the first matching row is used when several documents match.
                lDocStorageID = CLng(dtsDocumentStorage.Tables(0).Rows(0).Item("ID"))
                strFilename = CStr(dtsDocumentStorage.Tables(0).Rows(0).Item("Filename"))
            End If

            ' lDocStorageID is still 0 here when the DataSet was empty or reported an error.
            If lDocStorageID = 0 Then
                Return False
            End If

            strFileLocation = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.DocumentStorage, typConnection)
            ' Ensures a separator before the ID, so "Store" and "Store\" both become "Store\42"
            ' for ID 42.
            If Not strFileLocation.EndsWith("\") Then
                strFileLocation &= "\"
            End If

            ' The stored file is named by its DocumentStorage ID alone, not by its filename.
            strFileLocation &= CStr(lDocStorageID)

            Dim strTempFile = System.IO.Path.GetTempPath & strFilename
            ' The copy carries the original filename, so the printing routine sees its real name
            ' and extension. The True argument overwrites a leftover temp copy with the same name.
            System.IO.File.Copy(strFileLocation, strTempFile, True)

            clsFilePrinting.PrintPDFFromServer(strTempFile, pstPrinterSetting, typConnection)

            ' The temp copy is removed only after PrintPDFFromServer returns.
            System.IO.File.Delete(strTempFile)

        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Returns the ID and Filename of DocumentStorage rows for one reference ID, filtered by
    ''' reference type and category codes looked up in Param. On an exception an empty DataSet comes
    ''' back.
    ''' </summary>
    Public Shared Function GetDocumentStorageDTS(ByVal typConnection As clsConnectionVars,
                                                    ByVal lRefID As Long,
                                                    Optional ByVal sReferenceType As String = "CUSTOMER_ORDER",
                                                    Optional ByVal sDocumentCategory As String = "CO_TPI") As DataSet
        Dim dtsReturn As DataSet = New DataSet
        Try

            Dim sSQL As String = ""

            sSQL = "SELECT DOC.ID, DOC.Filename "
            sSQL = sSQL & " From DocumentStorage DOC "
            ' The joins are LEFT, but the WHERE conditions on RTYP.Code and DTYP.Code drop rows
            ' that have no matching Param, so only fully matched documents are returned.
            sSQL = sSQL & " LEFT Join Param RTYP on RTYP.Param = 'DOC_STORAGE_REF_TYPE' AND RTYP.ID = DOC.ReferenceTypeID"
            sSQL = sSQL & " LEFT Join Param DTYP on DTYP.Param = 'DOCUMENT_STORAGE_CATEGORY' AND DTYP.ID = DOC.CategoryID"
            sSQL = sSQL & " WHERE DOC.ReferenceID = " & lRefID
            ' Single quotes are doubled so the code strings stay inside their SQL literals.
            sSQL = sSQL & " AND RTYP.Code = '" & Replace(sReferenceType, "'", "''") & "'"

            sSQL = sSQL & " AND DTYP.Code = '" & Replace(sDocumentCategory, "'", "''") & "'"

            dtsReturn = typConnection.dbcConnector.GetDataSet(sSQL)

        Catch exError As System.Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, exError, MsgBoxStyle.Critical)
        End Try
        Return (dtsReturn)
    End Function


End Class

''' <summary>
''' Holds one PrintRequest row. The fields mirror the table columns read by Populate_PrintRequest.
''' </summary>
Public Class cls_PrintRequest
    Implements ICloneable

    Public ID As Long
    Public DocumentID As Long
    Public DocumentType As EnumPrintRequestDocumentType

    ''' <summary>
    ''' Left at Date.MinValue when the column was DBNull or the record was not found.
    ''' </summary>
    Public RequestDate As Date
    Public UserID As Long
    Public PrinterAreaID As Long
    Public PrinterID As Long
    Public Copies As Integer

    Public LastUpdatedBy As Long
    Public LastUpdated As Date

    ''' <summary>
    ''' MemberwiseClone copies every field. All fields are value types, so the clone shares nothing
    ''' with the original. An exception is swallowed, and the caller then receives Nothing.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim newObj As Object = Nothing
        Try
            newObj = MyBase.MemberwiseClone()
        Catch exError As System.Exception
        End Try
        Return newObj
    End Function

End Class
