''' <summary>
''' Creates and records unique barcode numbers, optionally as SSCC codes with a check digit.
''' GenerateBarcodeNumber reads the BARCODE_NUMBER auto-number parameter, opens a transaction, and
''' has the database evaluate the number expression built by clsCommonFunctions.GenerateNumber. When
''' the parameter's FlagField1 is 1, it appends the digit from GetSSCCCheckDigit. It then inserts
''' the result into BarcodeNumber and commits. If any step fails, the transaction is rolled back and
''' "" is returned.
''' </summary>
Public Class clsBarCodeNumber

    ''' <summary>
    ''' Returns the new barcode, or "" when the transaction cannot start, the number query gives
    ''' no row, or the row is not stored.
    ''' </summary>
    Public Shared Function GenerateBarcodeNumber(ByVal typConnection As clsConnectionVars) As String
        Dim ssql, snextid As String
        Dim dsresult As DataSet
        Dim result As Boolean
        Dim bUseSSCC As Boolean

        ' Set first so that every early Exit Function returns "".
        GenerateBarcodeNumber = ""

        Try
            snextid = ""
            ' SSCC mode is on only when FlagField1 is exactly 1; any other value gives a plain
            ' number with no check digit.
            bUseSSCC = ManageParameters.clsParam.GetParam(" WHERE Param = " & typConnection.dbcConnector.Str2SQL("AUTO_NUMBER") & " AND Code = " & typConnection.dbcConnector.Str2SQL("BARCODE_NUMBER"), typConnection.chlHandler).FlagField1 = 1

            ' If the transaction cannot start, rollback is still called before leaving, and the
            ' function returns "".
            If Not typConnection.dbcConnector.BeginTransaction() Then
                typConnection.dbcConnector.RollbackTransaction()
                Exit Function
            End If

            ' GenerateNumber returns SQL expression text, so it is wrapped in a SELECT. The
            ' database then evaluates it on the open transaction, and the value comes back in the
            ' AutoNum column.
            ssql = "SELECT (" & clsCommonFunctions.GenerateNumber(typConnection, "BARCODE_NUMBER", "", "", True, "", 0, bUseSSCC) & ") AS AutoNum "
            dsresult = typConnection.dbcConnector.GetDataSet(ssql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsresult)
                Case DBConnector.TrueFalseErrorType.True
                    Exit Select
                Case DBConnector.TrueFalseErrorType.False
                    snextid = dsresult.Tables(0).Rows(0)("AutoNum").ToString
                    If bUseSSCC Then
                        ' The check digit is computed over the digits already generated and
                        ' appended as one more character. It is part of the value that gets
                        ' stored.
                        snextid = snextid & GetSSCCCheckDigit(snextid, typConnection)
                    End If

                    ssql = "INSERT INTO BarcodeNumber(Barcode, WhenGenerated) VALUES(" & typConnection.dbcConnector.Str2SQL(snextid) & ", GetDate())"
                    result = typConnection.dbcConnector.ExecTransaction(ssql)
                ' An error here leaves result False, so the rollback block below also runs.
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

            ' Commit is attempted only after a successful insert. The empty and error branches
            ' never set result, so they reach the rollback with False.
            If result Then result = typConnection.dbcConnector.CommitTransaction()

            If Not result Then
                ' Cleared so a number that was not stored is never returned.
                snextid = ""
                typConnection.dbcConnector.RollbackTransaction()
                If typConnection.dbcConnector.GetErrorException() IsNot Nothing Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GenerateBarcodeNumber = snextid
    End Function

    Public Shared Function GetSSCCCheckDigit(ByVal sBarCode As String, ByVal typConnection As clsConnectionVars) As Integer
        Dim lTotalOfCharacters As Long
        Dim iWeightHigh As Integer
        Dim iDoubleDigitSSCC As Integer

        Dim iCurrentBarcodeLetterPosition As Integer
        Dim s As String

        GetSSCCCheckDigit = 0
        Try

            iWeightHigh = 3
            lTotalOfCharacters = 0
            s = ""

            ' Digits are taken from right to left. The weight starts at 3 and flips to 1 and back
            ' via 4 - weight. A non-digit character counts as 0 through Val, and an empty string
            ' skips the loop and gives 0.
            For iCurrentBarcodeLetterPosition = sBarCode.Length To 1 Step -1

                s = Mid(sBarCode, iCurrentBarcodeLetterPosition, 1)
                lTotalOfCharacters = lTotalOfCharacters + (Val(s) * iWeightHigh)
                iWeightHigh = CInt(4 - iWeightHigh)
            Next

            iDoubleDigitSSCC = CInt(lTotalOfCharacters Mod 10)
            If iDoubleDigitSSCC <> 0 Then
                ' For a nonzero remainder r from 1 to 9, the result is 10 - r. For "12": 2*3 + 1*1
                ' = 7, remainder 7, check digit 3. A remainder of 0 keeps the digit at 0.
                GetSSCCCheckDigit = CInt(System.Math.Round(System.Math.Abs(CDbl(iDoubleDigitSSCC - 10))))
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

End Class
