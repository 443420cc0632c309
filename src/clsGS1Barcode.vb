' Splits a scanned barcode into prefixed data fields and gathers them in a cls_GS1Barcode.
' GetGS1BarcodeParts matches a two- or three-character prefix against the GS1_PREFIX parameters,
' which give each field's data type, length, fixed-length flag and target member. It then cuts
' that field off the front and loops on what remains. GetBarcodeParts calls it and falls back to
' the whole text as the product barcode and code when nothing useful was recognised.
Imports System.Globalization
Imports CentralHandlerLibrary
Imports ManageParameters
Imports DBConnector
Public Class clsGS1Barcode
    Shared Function GetGS1BarcodeParts(sBarcode As String, typConnection As clsConnectionVars) As cls_GS1Barcode
        Dim retBarcode = New cls_GS1Barcode
        Try
            ' This variable is declared outside the loop, so a non-String field still sees the
            ' text of the last String field read.
            Dim SerialBatch = ""
            While sBarcode <> ""
                Dim lGS1Prefix As Int64
                Dim GS1Prefix As String
                ' The two-character prefix is tried first and three characters only if that fails.
                ' If neither matches, the loop stops and the remaining text is left unparsed.
                GS1Prefix = Left(sBarcode, 2)
                lGS1Prefix = Val(clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.NumField1, GS1Prefix, ReturnTypes.Code))
                If lGS1Prefix = 0 Then
                    GS1Prefix = Left(sBarcode, 3)
                    lGS1Prefix = Val(clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.NumField1, GS1Prefix, ReturnTypes.Code))
                End If
                If lGS1Prefix = 0 Then Exit While

                ' The number found above is used as the Code of the GS1_PREFIX entry for the
                ' lookups of type, length and flag.
                Dim DataType As Int64 = Val(clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.Code, lGS1Prefix, ReturnTypes.Description))
                Dim DataLength As Integer = clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.Code, lGS1Prefix, ReturnTypes.NumField2)
                Dim FixedLength As YesNoType = Val(clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.Code, lGS1Prefix, ReturnTypes.FlagField1))

                Dim dDateValue As Date
                Dim nNumericValue As Decimal
                Select Case clsParamVar.GetEnum(typConnection, "DATA_TYPE", DataType)
                    Case enumDataType.Date
                        ' Six digits are parsed as yyMMdd and any other length as yyyyMMdd. A date
                        ' that does not parse throws, which ends the parse with the fields found
                        ' so far.
                        If DataLength = 6 Then
                            dDateValue = Date.ParseExact(Mid(sBarcode, GS1Prefix.Length + 1, DataLength), "yyMMdd", CultureInfo.CurrentCulture)
                        Else
                            dDateValue = Date.ParseExact(Mid(sBarcode, GS1Prefix.Length + 1, DataLength), "yyyyMMdd", CultureInfo.CurrentCulture)
                        End If
                        ' With a two-character prefix and length 6, the date is read from
                        ' characters 3 to 8, and Substring(8) leaves the rest.
                        sBarcode = sBarcode.Substring(GS1Prefix.Length + DataLength)
                    Case enumDataType.Number
                        If FixedLength = YesNoType.Yes Then
                            ' Mid clips at the end of the text instead of throwing, so a short
                            ' fixed-length number just yields fewer digits.
                            nNumericValue = Val(Mid(sBarcode, GS1Prefix.Length + 1, DataLength))
                            sBarcode = Mid(sBarcode, GS1Prefix.Length + DataLength + 1)
                        Else
                            ' Variable-length numbers run up to the first Chr(27), or to the end
                            ' when there is none.
                            Dim sNumFields() As String = sBarcode.Substring(GS1Prefix.Length).Split(Chr(27))
                            nNumericValue = Val(sNumFields(0))
                            sBarcode = Mid(sBarcode, GS1Prefix.Length + sNumFields(0).Length + 2)
                        End If
                    Case enumDataType.String
                        If FixedLength = YesNoType.Yes Then
                            ' Substring throws when fewer than DataLength characters remain, which
                            ' ends the parse through the Catch block.
                            SerialBatch = sBarcode.Substring(GS1Prefix.Length, DataLength)
                            sBarcode = sBarcode.Substring(GS1Prefix.Length + DataLength)
                        Else
                            Dim sFields() As String = sBarcode.Substring(GS1Prefix.Length).Split(Chr(27))
                            SerialBatch = ""
                            If sFields.Length > 0 Then
                                SerialBatch = sFields(0)
                                ' For "10ABC" & Chr(27) & "21X" with prefix "10", the field is
                                ' "ABC", and Mid from 2 + 3 + 2 = 7 leaves "21X". With no
                                ' separator, the start lies past the end, Mid returns an empty
                                ' string and the loop ends.
                                sBarcode = Mid(sBarcode, GS1Prefix.Length + sFields(0).Length + 2)
                            Else
                                sBarcode = ""
                            End If
                        End If
                End Select

                ' NumField1 of the entry picks the result member. Date targets take dDateValue and
                ' text targets take SerialBatch, while the Has flags record that a product code or
                ' serial/batch data was seen.
                Dim ICSField As Int64 = Val(clsParamVar.GetValue(typConnection, "GS1_PREFIX", ReturnTypes.Code, lGS1Prefix, ReturnTypes.NumField1))
                Select Case clsParamVar.GetEnum(typConnection, "ICS_FIELD", ICSField)
                    Case eICSField.ProductCode
                        retBarcode.ProductCode = SerialBatch
                        retBarcode.HasProductCode = True
                    Case eICSField.SerialBatch
                        retBarcode.SerialBatch = SerialBatch
                        retBarcode.HasAnySerialBatchInfo = True
                    Case eICSField.UseByDate
                        retBarcode.UseByDate = dDateValue
                        retBarcode.HasAnySerialBatchInfo = True
                    Case eICSField.PalletBarcode
                        retBarcode.PalletBarcode = SerialBatch
                    Case eICSField.ProductBarcode
                        retBarcode.ProductBarcode = SerialBatch
                    Case eICSField.MfgDate
                        retBarcode.MfgDate = dDateValue
                        retBarcode.HasAnySerialBatchInfo = True

                End Select
            End While


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return retBarcode
    End Function

    Shared Function GetBarcodeParts(sBarcode As String, typConnection As clsConnectionVars) As cls_GS1Barcode
        Dim retBarcode = New cls_GS1Barcode
        Try
            retBarcode = GetGS1BarcodeParts(sBarcode, typConnection)
            ' When parsing found neither a product code nor serial/batch data, a non-empty barcode
            ' is taken whole as both ProductBarcode and ProductCode.
            If Not retBarcode.HasProductCode And Not retBarcode.HasAnySerialBatchInfo Then
                If (sBarcode <> String.Empty) Then
                    retBarcode.ProductBarcode = sBarcode
                    retBarcode.ProductCode = sBarcode
                    retBarcode.HasProductCode = True
                End If
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return retBarcode
    End Function
End Class

Public Class cls_GS1Barcode
    Implements ICloneable
    Public ProductCode As String = String.Empty
    Public HasProductCode As Boolean = False
    Public ProductID As Int64
    Public SerialBatch As String = String.Empty
    Public UseByDate As Date?
    Public MfgDate As Date?
    Public HasAnySerialBatchInfo As Boolean = False
    Public PalletBarcode As String = String.Empty
    Public ProductBarcode As String = String.Empty
    Public BatchBarcode As String = String.Empty
    Public Qty As Integer

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy, but every field is a string or a value type, so
    ''' changing a field of the copy does not affect the original.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Return Me.MemberwiseClone()
    End Function

End Class
