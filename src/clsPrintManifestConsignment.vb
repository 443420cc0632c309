' Prints the consignment documents and third-party invoices for every consignment on a manifest.
' PrintManifestConsignment gets the distinct consignment IDs from GetManifestConsignmentsID and
' looks up the invoice directory only when invoices are requested. It then loops over the IDs,
' calling clsConsignment.PrintConsignment and clsTMS_ThirdPartyInvoice.PrintInvoice as the two
' flags select. The same printer settings go to every print call.
Imports System.Drawing.Printing
Imports DBConnector

Public Class clsPrintManifestConsignment

    ''' <summary>
    ''' Returns True when the manifest has no consignments, when both flags are False, or when every
    ''' requested invoice printed. It returns False on an exception, or at the first invoice that
    ''' fails; that failure stops the loop and leaves earlier documents already printed.
    ''' PrintConsignment results are not checked, so a failed consignment print does not change the
    ''' result.
    ''' </summary>
    Public Shared Function PrintManifestConsignment(ByVal lManifestID As Long, ByVal sManifestNo As String, ByVal pstSettings As PrinterSettings, ByVal typConnection As clsConnectionVars, Optional ByVal bPrintConsignment As Boolean = True, Optional ByVal bPrintThirdPartyInvoice As Boolean = True) As Boolean
        Dim bStatus As Boolean = False

        Try

            Dim lstConsignmentID As New List(Of Long)
            Dim sThirdPartyInvoiceDir As String = ""

            lstConsignmentID = GetManifestConsignmentsID(lManifestID, typConnection)

            If lstConsignmentID.Count < 1 Then
                bStatus = True
                Exit Try
            End If

            If bPrintThirdPartyInvoice = True Then
                sThirdPartyInvoiceDir = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.ConsignmentInvoiceDocument, typConnection)
            End If

            If bPrintConsignment = True Then
                If bPrintThirdPartyInvoice = True Then
                    ' With both flags set the output is interleaved per consignment, its
                    ' consignment document then its invoice, in the order
                    ' GetManifestConsignmentsID returns.
                    For Each lConsignmentID As Long In lstConsignmentID
                        clsConsignment.PrintConsignment(lConsignmentID, Nothing, pstSettings, typConnection)
                        If clsTMS_ThirdPartyInvoice.PrintInvoice(lConsignmentID, sThirdPartyInvoiceDir, pstSettings, typConnection) = False Then
                            Exit Try
                        End If
                    Next
                Else
                    For Each lConsignmentID As Long In lstConsignmentID
                        clsConsignment.PrintConsignment(lConsignmentID, Nothing, pstSettings, typConnection)
                    Next
                End If
            Else
                If bPrintThirdPartyInvoice = True Then
                    For Each lConsignmentID As Long In lstConsignmentID
                        If clsTMS_ThirdPartyInvoice.PrintInvoice(lConsignmentID, sThirdPartyInvoiceDir, pstSettings, typConnection) = False Then
                            Exit Try
                        End If
                    Next
                End If
            End If

            bStatus = True

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

        Return bStatus

    End Function

    ''' <summary>
    ''' GROUP BY returns each consignment once even when it has several manifest lines. Sorting by
    ''' its smallest OrderPosition descending puts the consignment with the highest first position
    ''' first. Example: consignment 7 on positions 1 and 4 and consignment 9 on position 2 give MIN
    ''' values 1 and 2, so the list is 9 then 7.
    ''' </summary>
    Friend Shared Function GetManifestConsignmentsID(ByVal lManifestID As Long, ByVal typConnection As clsConnectionVars) As List(Of Long)
        Dim lstID As New List(Of Long)

        Try

            Dim lstConsignmentID As New List(Of Long)
            Dim strQuery As String = ""
            clsParamVar.GetID(typConnection, "TRACKING_LOCATION", ManageParameters.lType.NumField2, ManageParameters.ReturnTypes.NumField2, False)

            strQuery += " SELECT "
            strQuery += "     TRK.ConsignmentID AS ID "
            strQuery += " FROM "
            strQuery += " 	[TMS_ManifestLine] TRK "
            strQuery += " WHERE "
            strQuery += " 	TRK.ManifestID = " & lManifestID
            strQuery += " GROUP BY  TRK.ConsignmentID "
            strQuery += " ORDER BY MIN(TRK.OrderPosition) DESC "

            Dim dstTemp As DataSet
            Dim dbcConnector As DBConnector.iDatabaseInterface = typConnection.dbcConnector

            dstTemp = dbcConnector.GetDataSet(strQuery)
            Select Case dbcConnector.DatasetIsEmpty(dstTemp)
                Case TrueFalseErrorType.True
                    'Continue
                Case TrueFalseErrorType.False
                    Dim dtbTable As DataTable = dstTemp.Tables(0)
                    For Ndx As Integer = 0 To dtbTable.Rows.Count - 1
                        lstConsignmentID.Add(CLng(dtbTable.Rows(Ndx)("ID")))
                    Next
                    dtbTable = Nothing
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select

            dbcConnector = Nothing

            ' lstID is replaced only after every row has converted, so an exception in the loop,
            ' such as CLng failing on a null ID, returns an empty list rather than a partial one.
            ' A database error also leaves it empty.
            lstID = lstConsignmentID

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, excep, MsgBoxStyle.Critical)
        End Try

        Return lstID

    End Function

End Class
