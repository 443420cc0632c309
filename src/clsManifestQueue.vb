' Checks whether the PDA_ManifestQueue table already holds a queued row for a manifest, with an
' update type chosen by the status the manifest is about to move to.
Imports ICS.Core.CentralHandlerLibrary
Imports ICS.Core.DBCommon
Imports ICS.Core.Constants

Public Class clsManifestQueue


    Public Shared Function DoesPartialSaveRecordsExist(ByVal lManifestID As Long, ByVal eIntendedManifestStatus As e_ManifestStatus, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dtsResult As DataSet
            Dim eResult As DBConnector.TrueFalseErrorType

            ' TOP 1 is enough because only existence matters. The manifest ID is a Long, so the
            ' concatenated text holds only digits.
            sSQL = "SELECT TOP 1 ID FROM PDA_ManifestQueue WHERE ManifestID = " & lManifestID
            ' InTransit selects update type 5; every other intended status falls to type 4.
            If eIntendedManifestStatus = e_ManifestStatus.InTransit Then
                sSQL = sSQL & " AND UpdateType = " & 5
            Else
                sSQL = sSQL & " AND UpdateType = " & 4
            End If

            dtsResult = typConnection.dbcConnector.GetDataSet(sSQL)
            eResult = typConnection.dbcConnector.DatasetIsEmpty(dtsResult)

            ' DatasetIsEmpty returning False means a row was found, so the answer is True. On a
            ' connector error, and on any exception below, the error is reported and the function
            ' also returns True, so callers treat a failed lookup as records existing.
            Select Case eResult
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.True
                    Return False
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True
            End Select


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return True
        End Try
    End Function

End Class
