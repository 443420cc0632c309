' Looks up, once per instance, the parameter-row IDs of the Delivery and Pickup subcontractor
' working types from the SUBCONTRACTOR_WORKING_TYPE parameter list. The constructor stores the
' connection, loads that list into a DataView through prmParameters, then asks GetWorkingType for
' each type's ID and keeps the results in the two public fields. GetWorkingType filters the shared
' view by NumField1 and returns one column of the single matching row as text.
Imports ManageParameters
Imports CentralHandlerLibrary
Imports DBConnector
Public Class clsSubcontractorVar

    ''' <summary>
    ''' Filled by LoadData and refiltered by every GetWorkingType call, so after construction its
    ''' RowFilter still selects the Pickup type.
    ''' </summary>
    Private dtvDataview As DataView = Nothing

    Private _typConnection As clsConnectionVars

    ''' <summary>
    ''' Stays 0 when the type has no row, has more than one, or the lookup failed, because Val of an
    ''' empty string is 0.
    ''' </summary>
    Public lWorkingTypeID_Delivery As Long = 0
    Public lWorkingTypeID_Pickup As Long = 0

    Public Sub New(ByVal typConnection As clsConnectionVars)
        Try
            ' Assigned before LoadData because the Catch blocks of LoadData and GetWorkingType
            ' report through this field.
            _typConnection = typConnection

            ' If loading fails the view stays Nothing, so each GetWorkingType call throws into its
            ' own Catch and both IDs end as 0.
            LoadData(_typConnection)
            lWorkingTypeID_Delivery = Val(GetWorkingType(eSubcontractorWorkingType.Delivery, ReturnTypes.ID))
            lWorkingTypeID_Pickup = Val(GetWorkingType(eSubcontractorWorkingType.Pickup, ReturnTypes.ID))

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            dtvDataview = typConnection.prmParameters.GetParamDataView("SUBCONTRACTOR_WORKING_TYPE", True, False)
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Private Function GetWorkingType(ByVal eWorkingType As eSubcontractorWorkingType,
                                    ByVal eReturnField As ManageParameters.ReturnTypes) As String

        Dim sResult As String = ""

        Try
            With dtvDataview
                ' The working type is matched through the enum's numeric value stored in NumField1
                ' of the parameter row.
                .RowFilter = " [Numfield1] = " & Val(eWorkingType)

                ' Anything but exactly one match returns an empty string instead of picking a row.
                If .Count = 1 Then
                    Select Case CType(eReturnField, ManageParameters.ReturnTypes)
                        Case ReturnTypes.Description : sResult = .Item(0)("Description").ToString
                        Case ReturnTypes.ID : sResult = .Item(0)("ID").ToString
                        Case ReturnTypes.NumField1 : sResult = .Item(0)("NumField1").ToString
                        Case ReturnTypes.NumField2 : sResult = .Item(0)("NumField2").ToString
                        Case ReturnTypes.NumField3 : sResult = .Item(0)("NumField3").ToString
                        Case ReturnTypes.NumField4 : sResult = .Item(0)("NumField4").ToString
                        Case ReturnTypes.NumField5 : sResult = .Item(0)("NumField5").ToString
                        Case ReturnTypes.FlagField1 : sResult = .Item(0)("FlagField1").ToString
                        Case ReturnTypes.FlagField2 : sResult = .Item(0)("FlagField2").ToString
                        Case ReturnTypes.FlagField3 : sResult = .Item(0)("FlagField3").ToString
                        Case ReturnTypes.FlagField4 : sResult = .Item(0)("FlagField4").ToString
                        Case ReturnTypes.FlagField5 : sResult = .Item(0)("FlagField5").ToString
                        Case ReturnTypes.TextField1 : sResult = .Item(0)("TextField1").ToString
                        Case ReturnTypes.TextField2 : sResult = .Item(0)("TextField2").ToString
                        Case ReturnTypes.TextField3 : sResult = .Item(0)("TextField3").ToString
                        Case ReturnTypes.TextField4 : sResult = .Item(0)("TextField4").ToString
                        Case ReturnTypes.TextField5 : sResult = .Item(0)("TextField5").ToString
                    End Select
                End If
            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sResult

    End Function

End Class
