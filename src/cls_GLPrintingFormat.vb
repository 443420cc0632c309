' Describes a GL printing format and its report lines, with no sync attributes on either class.
' The format's Clone copies its fields and gives it a new FormatLines array, but that array still
' holds the original line objects. Each line has its own memberwise Clone, which the format's
' Clone does not call.
Imports DBConnector

Public Class cls_FMS_GL_PrintingFormat
    Public ID As Long
    Public Name As String = ""
    Public BalanceFormat As YesNoType = YesNoType.No
    Public Active As YesNoType = YesNoType.Yes
    Public LastUpdated As Date
Public ProfitLossFormatID As Long
''' <summary>
''' The format reports by location unless this is set otherwise.
''' </summary>
Public ReportByEnum As EnumGLPrintingFormatReportBy = EnumGLPrintingFormatReportBy.ReportByLocation
    Public CashFlowFlag As YesNoType = YesNoType.No
    Public FormatLines() As cls_FMS_GL_PrintingFormatLine

    Function Clone(ByVal typConnection As clsConnectionVars) As cls_FMS_GL_PrintingFormat
        Clone = Nothing
        Dim typNewInfo As New cls_FMS_GL_PrintingFormat
        Try
            typNewInfo = DirectCast(Me.MemberwiseClone, cls_FMS_GL_PrintingFormat)
            With typNewInfo
                ' Array.Clone copies only the references, so changing a line through the copy also
                ' changes it in the original. Only adding or replacing array slots stays separate.
                If Not IsNothing(Me.FormatLines) Then .FormatLines = DirectCast(Me.FormatLines.Clone, cls_FMS_GL_PrintingFormatLine())

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        Finally
            Clone = typNewInfo
        End Try
    End Function
End Class

''' <summary>
''' Each line holds its account, cost-centre and location ranges as From/To strings, plus group IDs,
''' layout flags, and its parent, level and position.
''' </summary>
Public Class cls_FMS_GL_PrintingFormatLine
    Public ID As Long
    Public Name As String = ""
    Public HeadingFlag As YesNoType = YesNoType.No
    Public IncludeInTotal As YesNoType = YesNoType.No
    Public TotalHeading As String = ""
    Public FromAccountNo As String = ""
    Public ToAccountNo As String = ""
    Public ConsolAccount As YesNoType = YesNoType.No
    Public FromCostCentreNo As String = ""
    Public ToCostCentreNo As String = ""
    Public FromLocationNo As String = ""
    Public ToLocationNo As String = ""
    Public CostCentreGroupID As Long = 0
    Public LocationGroupID As Long = 0
    Public ConsolCostCentre As YesNoType = YesNoType.No
    Public NewPage As YesNoType = YesNoType.No
    Public ParentID As Long
    Public Level As Int32
    Public Position As Int32
    Public PrintingFormatID As Long
    Public ShowHeading As YesNoType = YesNoType.No
    Public SalesTotalFlag As YesNoType = YesNoType.No
    Public TotalIncomeFlag As YesNoType = YesNoType.No
    Public ShowPercentOfIncome As YesNoType = YesNoType.No
    Public ShowPercentOfSales As YesNoType = YesNoType.No
    Public IsSubtractFromTotal As YesNoType = YesNoType.No
    Public IsOpeningBalance As YesNoType = YesNoType.No
    Public IsClosingBalance As YesNoType = YesNoType.No
    Public IsTotalMovement As YesNoType = YesNoType.No
    ''' <summary>
    ''' _IsNew and _IsDeleted have no initialisers, so both start False.
    ''' </summary>
    Public _IsNew As Boolean
    Public _IsDeleted As Boolean
    Function Clone() As cls_FMS_GL_PrintingFormatLine
        Clone = Nothing
        Dim typNewInfo As cls_FMS_GL_PrintingFormatLine
        ' There is no Try block here, unlike the format's Clone, so any exception goes to the
        ' caller.
        typNewInfo = DirectCast(Me.MemberwiseClone, cls_FMS_GL_PrintingFormatLine)
        Clone = typNewInfo
    End Function
End Class
