Imports DBConnector.DBConnector
Imports CentralHandlerLibrary.CentralHandlerLibrary
Imports ICS_Enums.ICS_Enums

''' <summary>
''' Shared cache of the FATIGUE_REASON parameter rows. It is loaded on the first lookup and then
''' kept for the life of the process.
''' </summary>
Public Class clsFatigueReasonVar

    ''' <summary>
    ''' Holds all data in a dataview for faster 'FieldValue' lookups.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared _dtvView As DataView

    ''' <summary>
    ''' Loads data into dataview.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            _dtvView = typConnection.prmParameters.GetParamDataView("FATIGUE_REASON", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the named field from the fatigue reason parameters.
    ''' </summary>
    ''' <param name="eBreakType"></param>
    ''' <param name="typConnection"></param>
    ''' <param name="eField"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetValue(ByVal eBreakType As eFatigueReason,
                                    ByVal typConnection As clsConnectionVars,
                                    Optional ByVal eField As ManageParameters.ReturnTypes = ManageParameters.ReturnTypes.Description) As String
        Dim strReturn As String = ""

        Try
            ' LoadData reports its own errors and leaves the view Nothing. The second check below
            ' then returns, and the next call tries the load again.
            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            If _dtvView Is Nothing Then
                Return ""
            End If

            ' The filter stays set on the shared view after this returns, so every lookup sets its
            ' own filter before reading. The enum is written as its number, e.g. "NumField1 = 3".
            _dtvView.RowFilter = "NumField1 = " & eBreakType

            If _dtvView.Count > 0 Then
                ' The enum member name is the column read, so ReturnTypes.Description reads column
                ' "Description".
                strReturn = _dtvView.Item(0)(eField.ToString)

            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strReturn

    End Function

    ''' <summary>
    ''' Returns the enum value from the ID
    ''' </summary>
    ''' <param name="lBreakTypeID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    Public Shared Function GetEnumValue(ByVal lBreakTypeID As Long,
                                        ByVal typConnection As clsConnectionVars) As eFatigueReason
        Dim enumReturn As eFatigueReason

        Try

            If _dtvView Is Nothing Then
                LoadData(typConnection)
            End If

            ' If the rows could not be loaded, LessThanMinRest is returned.
            If _dtvView Is Nothing Then
                Return eFatigueReason.LessThanMinRest
            End If

            _dtvView.RowFilter = "ID = " & lBreakTypeID

            If _dtvView.Count > 0 Then
                enumReturn = CType(_dtvView.Item(0)("NumField1"), eFatigueReason)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' If no row has this ID, the enum's zero value is returned.
        Return enumReturn
    End Function

End Class
