' Decides whether a date falls in a general ledger period that is closed for one chosen area,
' showing a message whenever it answers True. clsGL_CalendarFunction.GetGLPeriodID finds the
' period for the date. The chosen status column of that calendar record is then compared with the
' closed status ID read from the GL_PERIOD_STATUS parameters.
Imports CentralHandlerLibrary
Imports ICS_Enums

Public Class clsGL_ValidatePeriod

    Public Shared Function IsClosePeriod(ByVal dteDate As Date, ByVal eStatusField As eGLPeriodStatusField, ByVal sStatusField As String, ByVal typConnection As clsConnectionVars, Optional ByVal bIsFromReversal As Boolean = False) As Boolean
        Dim lCloseStatus As Long
        Dim typFMSCalendar As New cls_FMS_GL_Calendar
        Dim bCloseStatus As Boolean = False
        IsClosePeriod = False
        Try
            ' The closed status is the parameter whose NumField1 is "2"; every case below compares
            ' against this one ID.
            lCloseStatus = CLng(typConnection.prmParameters.GetParamID("GL_PERIOD_STATUS", ManageParameters.SearchParam_Types.NumField1,
            "2", ManageParameters.SearchParam_SortByTypes.ID))
            ' A date with no matching period is reported as closed, returning True after the
            ' message.
            If clsGL_CalendarFunction.GetGLPeriodID(dteDate, typFMSCalendar, False, typConnection, eStatusField) = False Then
                typConnection.chlHandler.MLMsg_Handler("clsGLValidatePeriod_1", MsgBoxStyle.Exclamation, {sStatusField, dteDate})
                Return True
            End If
            ' eStatusField only selects which status column is tested, while sStatusField is only
            ' text for the messages. A value not listed here leaves bCloseStatus False.
            Select Case eStatusField
                Case eGLPeriodStatusField.PeriodStatus

                    If typFMSCalendar.PeriodStatusID = lCloseStatus Then
                        bCloseStatus = True
                    End If
                Case eGLPeriodStatusField.DebtorsReceiptsStatus

                    If typFMSCalendar.DebtorsReceiptsStatusID = lCloseStatus Then
                        bCloseStatus = True
                    End If
                Case eGLPeriodStatusField.DebtorsInvoicingStatus

                    If typFMSCalendar.DebtorsInvoicingStatusID = lCloseStatus Then
                        bCloseStatus = True
                    End If
                Case eGLPeriodStatusField.CreditorsPaymentsStatus

                    If typFMSCalendar.CreditorsPaymentsStatusID = lCloseStatus Then
                        bCloseStatus = True
                    End If
                Case eGLPeriodStatusField.CreditorsInvoicesStatus

                    If typFMSCalendar.CreditorsInvoicesStatusID = lCloseStatus Then
                        bCloseStatus = True
                    End If
                Case eGLPeriodStatusField.CreditorStatus

                    If typFMSCalendar.CreditorStatusID = lCloseStatus Then
                        bCloseStatus = True
                    End If
                Case eGLPeriodStatusField.DebtorStatus

                    If typFMSCalendar.DebtorStatusID = lCloseStatus Then
                        bCloseStatus = True
                    End If
            End Select
            If bCloseStatus = True Then
                ' The reversal flag only switches the message key; both paths return True.
                If bIsFromReversal Then
                    typConnection.chlHandler.MLMsg_Handler("clsGLValidatePeriod_3", MsgBoxStyle.Exclamation, {dteDate, sStatusField})

                Else
                    typConnection.chlHandler.MLMsg_Handler("clsGLValidatePeriod_2", MsgBoxStyle.Exclamation, {dteDate, sStatusField})
                End If
                Return True
            End If
        Catch ex As Exception
            ' IsClosePeriod was preset to False, so an exception reports the period as open.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
End Class
