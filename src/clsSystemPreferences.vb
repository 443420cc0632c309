' Reads system preference values from a preference table that is loaded once into a shared
' DataView and filtered by code on each lookup. GetSystemPreferences and
' GetSystemPreferences_ReturnString find the matching row and return one of its columns as text.
' The decimal, long and yes/no readers all call GetSystemPreferences_ReturnString and convert its
' text with Val. clsSystemPreferencesCode holds code strings that callers can pass in.
Imports DBConnector
Imports ManageParameters
Imports CentralHandlerLibrary

Public Class clsSystemPreferences

    ''' <summary>
    ''' Cached preference view shared by every caller in the process. It is filled only while still
    ''' Nothing, so once loaded this class does not reload it. Each lookup overwrites its RowFilter.
    ''' </summary>
    Private Shared dtvSysPref As DataView

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            ' If this call fails, the field stays Nothing. The caller's next use of the view then
            ' throws, and the caller catches it and returns an empty string.
            dtvSysPref = typConnection.prmParameters.GetParamDataView("SYS_PREFERENCES", True, False)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Function GetSystemPreferences(ByVal sCode As String, ByVal eReturnField As ReturnTypes, ByVal typConnection As clsConnectionVars) As String
        'Purpose    : Returns the value of a system preference
        'Accepts    : Preference code and the field to return
        'Returns    : Value as string
        'Revisions  : None
        Dim sReturnString As String = ""

        Try
            sReturnString = ""

            'If dataview isn't available, get it
            If IsNothing(dtvSysPref) Then
                Call LoadData(typConnection)
            End If

            With dtvSysPref
                ' Single quotes in the code are doubled for the filter expression, so O'Neill
                ' becomes [Code] = 'O''Neill'.
                .RowFilter = " [Code] = '" & sCode.Replace("'", "''") & "'"
                ' Only a single exact match is used; no matching rows, or duplicate codes, leave
                ' the empty string.
                If .Count = 1 Then
                    ' The enum member's name is used as the column name, so the ReturnTypes member
                    ' passed in must match a column of the view.
                    sReturnString = .Item(0).Item(eReturnField.ToString).ToString
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnString

    End Function

    Public Shared Function GetSystemPreferences_ReturnString(ByVal sCode As String, ByVal eReturnField As ReturnTypes, ByVal typConnection As clsConnectionVars) As String
        'Revisions  : Developed     14-Apr-2020
        Dim sReturnString As String = ""

        Try
            sReturnString = ""

            'If dataview isn't available, get it
            If IsNothing(dtvSysPref) Then
                Call LoadData(typConnection)
            End If

            With dtvSysPref
                .RowFilter = " [Code] = '" & sCode.Replace("'", "''") & "'"
                If .Count = 1 Then
                    sReturnString = .Item(0).Item(eReturnField.ToString).ToString
                End If
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sReturnString

    End Function

    Public Shared Function GetSystemPreferences_ReturnDecimal(ByVal sCode As String, ByVal eReturnField As ReturnTypes, ByVal typConnection As clsConnectionVars) As Decimal
        'Revisions  : Developed     14-Apr-2020
        Dim sSysPref As String
        Dim dReturnVal As Decimal

        Try
            sSysPref = GetSystemPreferences_ReturnString(sCode, eReturnField, typConnection)
            ' Val reads the leading number and ignores the rest, so "12.5kg" gives 12.5 and an
            ' empty or non-numeric string gives 0.
            dReturnVal = Val(sSysPref)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dReturnVal
    End Function

    Public Shared Function GetSystemPreferences_ReturnLong(ByVal sCode As String, ByVal eReturnField As ReturnTypes, ByVal typConnection As clsConnectionVars) As Long
        'Revisions  : Developed     30-Jun-2021
        Dim sSysPref As String
        Dim lReturnVal As Long

        Try
            sSysPref = GetSystemPreferences_ReturnString(sCode, eReturnField, typConnection)
            ' Val returns a Double, which is rounded when converted to Long, so "7.6" gives 8.
            lReturnVal = Val(sSysPref)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lReturnVal
    End Function

    Public Shared Function GetSystemPreferences_ReturnYesNo(ByVal sCode As String, ByVal eReturnField As ReturnTypes, ByVal typConnection As clsConnectionVars) As YesNoType
        'Revisions  : Developed     14-Apr-2020
        Dim sSysPref As String
        Dim eReturnVal As YesNoType

        Try
            sSysPref = GetSystemPreferences_ReturnString(sCode, eReturnField, typConnection)
            ' Any text whose Val is zero gives No, including an empty result from a missing
            ' preference; "1" or "-1" gives Yes.
            eReturnVal = IIf(Val(sSysPref) = 0, YesNoType.No, YesNoType.Yes)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return eReturnVal
    End Function

End Class

''' <summary>
''' Preference codes for the lookups above. These are Shared fields rather than constants, and a
''' field's name need not match its code, as Consignment_Debtor_Notes shows.
''' </summary>
Public Class clsSystemPreferencesCode

    Public Shared VALIDATE_DIMENSION As String = "VALIDATE_DIMENSION"
    Public Shared CLIENT As String = "CLIENT"
    Public Shared LATEST_UPDATE_URL As String = "LATEST_UPDATE_URL"

    Public Shared Consignment_Debtor_Notes As String = "CN_Debtor_Notes"


End Class
