' Exports the data of one invoice to a quoted, comma-separated text file. CreateAttachment reads a
' stored SQL statement by name, fills in the language and invoice placeholders and runs it. It
' then drops or renames the SKU_ByDebtor column according to the debtor's setting and passes the
' result to CreateFileFromDataSet. That function cleans the path, recreates the file and writes a
' header line followed by one line per row. Errors go to the shared error handler and make the
' call return False.
Imports CentralHandlerLibrary
Imports DBConnector

Public Class clsInvoiceAttachment

    ''' <summary>
    ''' Returns True only when the file was written. A query error returns False after reporting,
    ''' and an empty result returns False with no message.
    ''' </summary>
    Public Shared Function CreateAttachment(ByVal lInvoiceID As Long, ByVal sFilePathAndName As String, _
                                            ByVal sSQLLocation As String, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try
            Dim sSQL As String = ""
            Dim dtsData As DataSet
            Dim blnShowSKUInInvoiceAttachment As Boolean

            ' The debtor's SKU setting is read before the query so that the column can be adjusted
            ' afterwards.
            blnShowSKUInInvoiceAttachment = ShowSKUInInvoiceAttachment(lInvoiceID, typConnection)

            ' The stored statement is found by Name, with the value passed through Str2SQL. The
            ' language ID falls back to 1 when no language is loaded.
            sSQL = clsGridInfo.GetSQLStatement(" WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sSQLLocation), typConnection).SQL_Statement
            sSQL = sSQL.Replace("%LangID%", If(typConnection.chlHandler.Language Is Nothing, _
                                                    1, typConnection.chlHandler.Language.CurrentLanguageID))
            sSQL = sSQL.Replace("%InvoiceID%", lInvoiceID)

            With typConnection.dbcConnector
                dtsData = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dtsData)
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                             .GetErrorException, MsgBoxStyle.Critical)

                    Case TrueFalseErrorType.False
                        ' Without the setting the column is dropped. With it, the column is
                        ' renamed to SKU only when no SKU column already exists, because DataTable
                        ' rejects duplicate column names.
                        If blnShowSKUInInvoiceAttachment = False Then
                            'need to remove the sku
                            If dtsData.Tables(0).Columns.Contains("SKU_ByDebtor") = True Then
                                dtsData.Tables(0).Columns.Remove("SKU_ByDebtor")
                            End If
                        Else
                            If dtsData.Tables(0).Columns.Contains("SKU_ByDebtor") = True _
                               AndAlso dtsData.Tables(0).Columns.Contains("SKU") = False Then
                                dtsData.Tables(0).Columns("SKU_ByDebtor").ColumnName = "SKU"
                            End If
                        End If
                        blnResult = CreateFileFromDataSet(sFilePathAndName, dtsData, typConnection)
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Returns True only when the debtor of the invoice has a flag value equal to "1". A missing
    ''' invoice or debtor, or a query error, gives False.
    ''' </summary>
    Private Shared Function ShowSKUInInvoiceAttachment(ByVal lInvoiceID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Try

            Dim sSQL As String = ""
            sSQL = "SELECT DTR.ShowSKUInInvoiceAttachment  FROM FMS_InvoiceHeader IVH "
            sSQL &= " JOIN Debtor DTR on DTR.ID = IVH.CustID "
            sSQL &= " WHERE IVH.ID = " & lInvoiceID

            Dim dtsDebtorData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDebtorData) = TrueFalseErrorType.False Then
                If dtsDebtorData.Tables(0).Rows(0)(0) = "1" Then
                    blnResult = True
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, MsgBoxStyle.Critical)
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Every field is wrapped in double quotes and separated by commas. Text is written with
    ''' ASCIIEncoding, which replaces non-ASCII characters with "?". An empty dataset or a blank
    ''' cleaned path writes nothing and returns False.
    ''' </summary>
    Private Shared Function CreateFileFromDataSet(ByVal sFilePathAndName As String, _
                                                  ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As Boolean
        Dim blnResult As Boolean = False
        Dim objStreamWriter As IO.StreamWriter = Nothing
        Dim objFileStream As IO.FileStream

        Try
            sFilePathAndName = GetValidFilePathAndName(sFilePathAndName, typConnection)
            If sFilePathAndName <> "" Then
                If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = TrueFalseErrorType.False Then
                    objFileStream = CreateFile(sFilePathAndName, typConnection)
                    If objFileStream IsNot Nothing Then
                        objStreamWriter = New IO.StreamWriter(objFileStream, New System.Text.ASCIIEncoding())

                        Dim dtlTable As DataTable = dtsDataset.Tables(0)

                        Dim line As New Text.StringBuilder()
                        For Each objCol As DataColumn In dtlTable.Columns
                            ' Each column name is prefixed with a comma and the first comma is cut
                            ' by Substring(1). For example, columns A and B give "A","B".
                            line.Append(",""" & objCol.ColumnName & """")
                        Next
                        objStreamWriter.WriteLine(line.ToString.Substring(1))

                        For Each dtrRow As DataRow In dtlTable.Rows
                            line = New Text.StringBuilder()
                            For lCounter As Integer = 0 To dtlTable.Columns.Count - 1
                                ' Embedded double quotes are doubled, so the value He said "hi" is
                                ' written as "He said ""hi""".
                                line.Append(",""" & dtrRow(lCounter).ToString.Replace("""", """""") & """")
                            Next
                            objStreamWriter.WriteLine(line.ToString.Substring(1))
                        Next
                        dtlTable = Nothing
                        ' Closing the writer also closes the file stream it wraps.
                        objStreamWriter.Close()

                        blnResult = True
                    End If

                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, MsgBoxStyle.Critical)
            If objStreamWriter IsNot Nothing Then
                objStreamWriter.Close()
            End If
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Removes "(n)" and "(nn)" markers with one or two digits, then removes the characters ? * |
    ''' &gt; &lt; and double quotes. For example, Inv(2).csv becomes Inv.csv. Colons and backslashes
    ''' are kept, so full paths survive. A blank or whitespace-only input returns "".
    ''' </summary>
    Private Shared Function GetValidFilePathAndName(ByVal sFilePathAndName As String, _
                                         ByVal typConnection As clsConnectionVars) As String
        Dim sResult As String = ""
        Try
            sFilePathAndName = sFilePathAndName.Trim
            If sFilePathAndName <> "" Then

                Dim rgxBrackets As New System.Text.RegularExpressions.Regex("(\(\d\))", Text.RegularExpressions.RegexOptions.ExplicitCapture)
                Dim rgxBrackets_2_digits As New System.Text.RegularExpressions.Regex("(\(\d\d\))", Text.RegularExpressions.RegexOptions.ExplicitCapture)
                sFilePathAndName = rgxBrackets.Replace(sFilePathAndName, "")
                sFilePathAndName = rgxBrackets_2_digits.Replace(sFilePathAndName, "")

                'remove all "Not permitted" characters
                sFilePathAndName = Replace(sFilePathAndName, "?", "")
                sFilePathAndName = Replace(sFilePathAndName, "*", "")
                sFilePathAndName = Replace(sFilePathAndName, "|", "")
                sFilePathAndName = Replace(sFilePathAndName, ">", "")
                sFilePathAndName = Replace(sFilePathAndName, "<", "")
                sFilePathAndName = Replace(sFilePathAndName, """", "")

                sResult = sFilePathAndName
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, MsgBoxStyle.Critical)
        End Try
        Return sResult
    End Function

    ''' <summary>
    ''' An existing file is deleted first. If the delete fails, a warning is shown and Create is
    ''' still tried; if Create throws, the error is reported and Nothing is returned, so no file is
    ''' written.
    ''' </summary>
    Private Shared Function CreateFile(ByVal sFilePathAndName As String, _
                                       ByVal typConnection As clsConnectionVars) As IO.FileStream
        Dim objStream As IO.FileStream = Nothing
        Try
            If IO.File.Exists(sFilePathAndName) = True Then
                Try
                    IO.File.Delete(sFilePathAndName)
                Catch ex As Exception
                    typConnection.chlHandler.MLMsg_Handler("clsExportClass_1", MsgBoxStyle.Exclamation, _
                                                           New String() {sFilePathAndName})
                End Try
            End If
            objStream = IO.File.Create(sFilePathAndName)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                 ex, MsgBoxStyle.Critical)
        End Try
        Return objStream
    End Function

End Class
