' Resolves payment-type parameters (the "PAYMENT_TYPE" rows from prmParameters) between their enum
' values, database IDs and other columns. clsPayment.PaymentTypeVar hands out one shared
' clsPaymentTypeVar, whose constructor loads the rows and caches each type's ID in a public field.
' The shared methods GetPaymentType and GetEnumValue work from the same shared DataView and load
' it themselves if no load has happened yet. Each call overwrites the view's RowFilter, so the
' view is left filtered by whichever call ran last. Failures go to chlHandler.Err_Handler and come
' back as empty strings, zero IDs or Unspecified rather than as exceptions.
Imports ManageParameters

Public Class clsPayment
    ''' <summary>
    ''' Created on first access and kept from then on, since nothing shown here resets it.
    ''' </summary>
    Private Shared _typPaymentType As clsPaymentTypeVar
    Public Shared ReadOnly Property PaymentTypeVar(ByVal typConnection As clsConnectionVars) As clsPaymentTypeVar
        Get
            ' Only the first caller's typConnection is used to build the instance; later calls get
            ' the same object whatever connection they pass.
            If _typPaymentType Is Nothing Then
                _typPaymentType = New clsPaymentTypeVar(typConnection)
            End If

            Return _typPaymentType
        End Get
    End Property
End Class

Public Class clsPaymentTypeVar

    ''' <summary>
    ''' Each ID stays 0 when its type has no single matching row, because GetPaymentType then
    ''' returns "" and Val("") is 0.
    ''' </summary>
    Public lPaymentTypeID_Afterpay As Long = 0
    Public lPaymentTypeID_Cash As Long = 0
    Public lPaymentTypeID_ChequeAuto As Long = 0
    Public lPaymentTypeID_Cheque_Manual As Long = 0
    Public lPaymentTypeID_CreditCard As Long = 0
    Public lPaymentTypeID_EFT_Manual As Long = 0
    Public lPaymentTypeID_EFT_Auto As Long = 0
    Public lPaymentTypeID_Voucher As Long = 0
    Public lPaymentTypeID_Unspecified As Long = 0

    ''' <summary>
    ''' Shared by every instance and by both shared lookup methods, so one load serves all of them.
    ''' </summary>
    Private Shared _dtvDataview As DataView = Nothing

    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            LoadData(typConnection)
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            ' Reloads the view unconditionally, replacing any copy a shared method loaded earlier.
            _dtvDataview = typConnection.prmParameters.GetParamDataView("PAYMENT_TYPE", False, False)

            ' Val turns the returned ID string into a number: "17" becomes 17, and an empty result
            ' becomes 0.
            lPaymentTypeID_Cash = Val(GetPaymentType(ePaymentType.Cash, ReturnTypes.ID, typConnection))
            lPaymentTypeID_Cheque_Manual = Val(GetPaymentType(ePaymentType.Cheque_Manual, ReturnTypes.ID, typConnection))
            lPaymentTypeID_ChequeAuto = Val(GetPaymentType(ePaymentType.Cheque_Auto, ReturnTypes.ID, typConnection))
            lPaymentTypeID_CreditCard = Val(GetPaymentType(ePaymentType.CreditCard, ReturnTypes.ID, typConnection))
            lPaymentTypeID_EFT_Manual = Val(GetPaymentType(ePaymentType.EFT_Manual, ReturnTypes.ID, typConnection))
            lPaymentTypeID_EFT_Auto = Val(GetPaymentType(ePaymentType.EFT_Auto, ReturnTypes.ID, typConnection))
            lPaymentTypeID_Voucher = Val(GetPaymentType(ePaymentType.Voucher, ReturnTypes.ID, typConnection))
            lPaymentTypeID_Afterpay = Val(GetPaymentType(ePaymentType.Afterpay, ReturnTypes.ID, typConnection))
            lPaymentTypeID_Unspecified = Val(GetPaymentType(ePaymentType.Unspecified, ReturnTypes.ID, typConnection))
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Finds the one row whose Numfield1 holds the enum's value and returns the requested column as
    ''' text.
    ''' </summary>
    Public Shared Function GetPaymentType(ByVal eType As ePaymentType, ByVal eReturnField As ReturnTypes, ByVal typConnection As clsConnectionVars) As String
        Dim strField As String = ""

        Try

            ' Lets this method run before any clsPaymentTypeVar has been built.
            If _dtvDataview Is Nothing Then
                _dtvDataview = typConnection.prmParameters.GetParamDataView("PAYMENT_TYPE", False, False)
            End If

            With _dtvDataview
                ' For a member whose value is 3, the filter reads " [Numfield1] = 3".
                .RowFilter = " [Numfield1] = " & Val(eType)
                ' Zero matches and duplicate matches both leave the result as "", as does any
                ' ReturnTypes value not listed below.
                If .Count = 1 Then
                    Select Case eReturnField
                        Case ReturnTypes.Code : strField = .Item(0)("Code").ToString()
                        Case ReturnTypes.Description : strField = .Item(0)("Description").ToString()
                        Case ReturnTypes.ID : strField = .Item(0)("ID").ToString()
                        Case ReturnTypes.NumField1 : strField = .Item(0)("NumField1").ToString()
                        Case ReturnTypes.NumField2 : strField = .Item(0)("NumField2").ToString()
                        Case ReturnTypes.NumField3 : strField = .Item(0)("NumField3").ToString()
                        Case ReturnTypes.NumField4 : strField = .Item(0)("NumField4").ToString()
                        Case ReturnTypes.NumField5 : strField = .Item(0)("NumField5").ToString()
                        Case ReturnTypes.FlagField1 : strField = .Item(0)("FlagField1").ToString()
                        Case ReturnTypes.FlagField2 : strField = .Item(0)("FlagField2").ToString()
                        Case ReturnTypes.FlagField3 : strField = .Item(0)("FlagField3").ToString()
                        Case ReturnTypes.FlagField4 : strField = .Item(0)("FlagField4").ToString()
                        Case ReturnTypes.FlagField5 : strField = .Item(0)("FlagField5").ToString()
                        Case ReturnTypes.TextField1 : strField = .Item(0)("TextField1").ToString()
                        Case ReturnTypes.TextField2 : strField = .Item(0)("TextField2").ToString()
                        Case ReturnTypes.TextField3 : strField = .Item(0)("TextField3").ToString()
                        Case ReturnTypes.TextField4 : strField = .Item(0)("TextField4").ToString()
                        Case ReturnTypes.TextField5 : strField = .Item(0)("TextField5").ToString()
                    End Select
                End If
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strField

    End Function

    ''' <summary>
    ''' Reverse lookup that maps a stored payment-type ID back to the enum through the row's
    ''' NumField1, and falls back to Unspecified when no row matches or the lookup throws.
    ''' </summary>
    Public Shared Function GetEnumValue(ByVal lPaymentTypeID As Long, ByVal typConnection As clsConnectionVars) As ePaymentType
        Dim eReturn As ePaymentType = ePaymentType.Unspecified
        Try

            If _dtvDataview Is Nothing Then
                _dtvDataview = typConnection.prmParameters.GetParamDataView("PAYMENT_TYPE", False, False)
            End If

            With _dtvDataview
                .RowFilter = "ID = " & lPaymentTypeID
                ' Unlike GetPaymentType, this accepts several matches and takes the first.
                If .Count > 0 Then
                    ' A DBNull NumField1 makes CInt throw; the exception is caught below and the
                    ' result stays Unspecified.
                    eReturn = CInt(.Item(0).Item("NumField1"))
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return eReturn
    End Function
End Class
