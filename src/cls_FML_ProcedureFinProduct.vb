' Holds one FML_ProcedureFinProduct row as public fields that the table helpers read and fill
' directly, and Clone copies such a row object.
Imports DBConnector
Imports Pricing

'**************************************************************************************************************************************
' Class : cls_FML_ProcedureFinProduct 
'**************************************************************************************************************************************
' Description : This class provides the structure for the FML_ProcedureFinProduct  table.
'**************************************************************************************************************************************
Public Class cls_FML_ProcedureFinProduct
    ''' <summary>
    ''' Primary key; the UPDATE builder matches on it and the INSERT builders leave it out, so it
    ''' stays 0 unless set or loaded.
    ''' </summary>
    Public ID As Long
    ''' <summary>
    ''' SaveProcedureFinProducts overwrites this with the parent procedure's ID before inserting.
    ''' </summary>
    Public ProcedureID As Long
    Public ProductID As Long
    Public LabourHours As Double
    Public OverheadHours As Double
    Public NumberOfPersons As Double
    Public UnitsPerHour As Double
    Public UnitsPerShift As Double

#Region " Clone Function "
    '-------------------------------------------------------------------------------------------------
    Public Function Clone(ByVal typConnection As clsConnectionVars) As cls_FML_ProcedureFinProduct
        '-------------------------------------------------------------------------------------------------
        ' Purpose : This Function creates a new cls_FML_ProcedureFinProduct object as a copy of the existing one.
        '
        ' History:  Date       By          Reason
        '           19/02/07               Original
        '-------------------------------------------------------------------------------------------------
        Dim returnValue As New cls_FML_ProcedureFinProduct

        Try
            ' MemberwiseClone copies the fields one by one; they are all value types, so the copy
            ' shares nothing with this object.
            returnValue = Me.MemberwiseClone

        Catch exc As Exception
            ' On failure the new, all-zero object created above is returned.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
        End Try

        Return returnValue

    End Function
#End Region
End Class
