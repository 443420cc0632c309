Option Explicit On

Imports DBConnector.DataSetup
Imports ManageParameters

''' <summary>
''' The default TAX parameter is cached in Shared fields, so one copy serves every connection in the
''' process.
''' </summary>
Public Class clsTax

    'Variable declarations
    '---------------------
    Const _sDefaultTaxCode As String = "BAS_GST"

    Const _sThaiTaxCode As String = "VAT"

    Private Shared _typParam As cls_Param

    ''' <summary>
    ''' Starts at -1 so the first call loads the cache, unless CurrentLanguageID is itself -1.
    ''' </summary>
    Private Shared _lLastLanguageID As Long = -1

#Region " Load Methods "

    ''' <summary>
    ''' Gets the tax code used to look up BAS_DEFAULT_TAX
    ''' </summary>
    ''' <param name="typConnection">A set of variables pertaining to the connection to the database.</param>
    Public Shared Function GetBASTaxCode(ByVal typConnection As clsConnectionVars) As String

        ' Also the result when the module check throws.
        GetBASTaxCode = _sDefaultTaxCode

        Try
            If clsModulesInstalled.IsModuleInst(ICS_Enums.enumICSModules.THAILAND, typConnection, False) = True Then

                GetBASTaxCode = _sThaiTaxCode
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Gets ID of TaxCode from BAS_DEFAULT_TAX
    ''' </summary>
    ''' <param name="typConnection">A set of variables pertaining to the connection to the database.</param>
    Public Shared Function GetDefaultTaxID(ByVal typConnection As clsConnectionVars) As Long

        GetDefaultTaxID = 0

        Try

            Dim sTaxCode As String

            sTaxCode = GetBASTaxCode(typConnection)

            Dim lTaxCodeID As Long

            ' Code to ID in BAS_DEFAULT_TAX; NumField1 of that entry then holds the TAX parameter
            ' ID.
            lTaxCodeID = typConnection.prmParameters.GetParamID("BAS_DEFAULT_TAX", ManageParameters.SearchParam_Types.CODE, sTaxCode)

            Dim tytParameter As cls_Param

            tytParameter = typConnection.prmParameters.GetParamClass("BAS_DEFAULT_TAX", lTaxCodeID)

            ' An inactive entry leaves the result at 0.
            If tytParameter.FlagField1 = CInt(enumParameterStatus.psACTIVE) Then

                GetDefaultTaxID = CLng(tytParameter.NumField1)

            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <param name="typConnection">A set of variables pertaining to the connection to the database.</param>
    Public Shared Sub GetDefaultTaxClass(ByVal typConnection As clsConnectionVars)

        Try

            Dim sTaxCodeID As String

            sTaxCodeID = GetBASTaxCode(typConnection)

            Dim lDefaultTaxID As Long

            lDefaultTaxID = clsTax.GetDefaultTaxID(typConnection)

            ' With no default this looks up ID 0, and the ID = 0 check below warns the user.
            _typParam = typConnection.prmParameters.GetParamClass("TAX", lDefaultTaxID)

            If _typParam.ID = 0 Then

                typConnection.chlHandler.MLMsg_Handler("clsTax_1", MsgBoxStyle.Exclamation, sTaxCodeID)

            End If

            ' Recorded even when no tax was found, so no reload happens until the language
            ' changes. An exception before this line leaves the old value, and the next call
            ' retries.
            _lLastLanguageID = typConnection.chlHandler.Language.CurrentLanguageID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <param name="typConnection">A set of variables pertaining to the connection to the database.</param>
    Public Shared Function GetDefaultTaxCode(ByVal typConnection As clsConnectionVars) As String

        Dim sTaxCode As String = ""

        Try

            ' The cache reloads only on a language change; edits to the tax parameters are not
            ' picked up otherwise.
            If _lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                GetDefaultTaxClass(typConnection)
            End If

            ' If the cache never loaded, _typParam is Nothing; the exception is caught and "" is
            ' returned.
            Return _typParam.Code
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        Return sTaxCode

    End Function

    ''' <param name="typConnection">A set of variables pertaining to the connection to the database.</param>
    Public Shared Function GetDefaultTaxRate(ByVal typConnection As clsConnectionVars) As Decimal

        GetDefaultTaxRate = New Decimal(0)

        Try

            If _lLastLanguageID <> typConnection.chlHandler.Language.CurrentLanguageID Then
                GetDefaultTaxClass(typConnection)
            End If

            Return New Decimal(_typParam.NumField1)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function

    ''' <summary>
    ''' Back calculates the tax amount to be included in the total amount given the tax rate.
    ''' </summary>
    Public Shared Function BackCalculateTaxfromTotal(ByVal decUnitPriceIncGST As Decimal, _
                                                     ByVal decTaxRate As Decimal, ByVal typConnection As clsConnectionVars, Optional ByVal iNumDigits As Integer = -1) As Decimal

        BackCalculateTaxfromTotal = New Decimal(0)

        Try

            ' A rate of -100 makes the divisor 1 + (-100 × 0.01) = 0.
            If decTaxRate = New Decimal(-100) Then
                Return New Decimal(0)
            End If

            'back calculate Tax Amount from the total - ex tax
            Return decUnitPriceIncGST - gcmlFunction.RoundNumber(CDbl(decUnitPriceIncGST) / (1 + (CDbl(decTaxRate) * 0.01)), iNumDigits)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function


#End Region


#Region " Save Methods "

#End Region


End Class
