' Reads, builds and saves financial year records kept in FMS_GL_Year, with per-language names in
' FMS_GL_Year_ML. The GetSQL_ functions only return statement text. InsertFMS_GL_Year and
' UpdateFMS_GL_Year pass that text to the connector's ExecSQL. GetFMS_GL_Year runs the select from
' GetSQL_FMS_GL_Year and maps the first row through Populate_FMS_GL_Year. GetDetails serves the
' AdvancedTextBox lookup interface, resolving a year by ID or by exact name. The read queries join
' the language table on the handler's CurrentLanguageID.
Option Explicit On
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports CommonLibrary
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports YesNoType = DBConnector.YesNoType
Imports TrueFalseErrorType = DBConnector.TrueFalseErrorType
Imports DBConnector

Public Class clsGL_Year
    Implements AdvancedTextBox.iGetDetails

#Region "Populate"
    ''' <summary>
    ''' Maps one row of the first table into a new year object; lRow picks the row and defaults to
    ''' the first. DatasetIsEmpty decides the path: on -1 the connector's error is reported and on 1
    ''' nothing is read. In both of those cases a fresh, unfilled object is returned rather than
    ''' Nothing.
    ''' </summary>
    Public Shared Function Populate_FMS_GL_Year(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FMS_GL_Year
        Dim rowRows As DataRow
        Dim typFMS_GL_Year As New cls_FMS_GL_Year
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    ' ErrorType = -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case 0
                    rowRows = dtsDataset.Tables(0).Rows(lRow)
                    With rowRows
                        typFMS_GL_Year.ID = .Item("ID")
                        ' ToString turns a DBNull name into an empty string instead of raising an
                        ' error.
                        typFMS_GL_Year.Name = .Item("Name").ToString
                        ' StartDate and EndDate are copied only when not DBNull, so a null column
                        ' leaves the object's default date. The other columns are converted
                        ' without a null check, and a null there raises an exception that the
                        ' Catch reports, leaving the object filled only up to that field.
                        If Not IsDBNull(.Item("StartDate")) Then typFMS_GL_Year.StartDate = CDate(.Item("StartDate"))
                        If Not IsDBNull(.Item("EndDate")) Then typFMS_GL_Year.EndDate = CDate(.Item("EndDate"))
                        typFMS_GL_Year.NoOfPeriods = CInt(.Item("NoOfPeriods"))
                        typFMS_GL_Year.LastUpdated = CDate(.Item("LastUpdated"))
                        typFMS_GL_Year.StatusID = .Item("StatusID")
                        ' The stored number is cast to the YesNoType enum; the builders write it
                        ' back with CInt, so the column holds the enum's integer value.
                        typFMS_GL_Year.UseThaiYear = CType(.Item("UseThaiYear"), YesNoType)
                    End With
                Case 1
                    ' User aborted
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_GL_Year
    End Function
#End Region

#Region "UpdateFMS_GL_Year"
    ''' <summary>
    ''' Runs the statement from GetSQL_Update_FMS_GL_Year. The result stays False from the first
    ''' line unless ExecSQL reports success; on failure the connector's error is passed to the
    ''' handler, and a caught exception also leaves False.
    ''' </summary>
    Public Shared Function UpdateFMS_GL_Year(ByVal typFMS_GL_Year As cls_FMS_GL_Year, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sCommand As String
        UpdateFMS_GL_Year = False
        Try
            sCommand = ""
            sCommand = clsGL_Year.GetSQL_Update_FMS_GL_Year(typFMS_GL_Year, typConnection)
            If typConnection.dbcConnector.ExecSQL(sCommand) Then
                UpdateFMS_GL_Year = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "InsertFMS_GL_Year"
    ''' <summary>
    ''' Follows the same pattern with GetSQL_Insert_FMS_GL_Year. The insert lists no [ID] column,
    ''' and this function reads no ID back into the object.
    ''' </summary>
    Public Shared Function InsertFMS_GL_Year(ByVal typFMS_GL_Year As cls_FMS_GL_Year, ByVal typConnection As clsConnectionVars) As Boolean
        Dim sCommand As String
        InsertFMS_GL_Year = False
        Try
            sCommand = ""
            sCommand = clsGL_Year.GetSQL_Insert_FMS_GL_Year(typFMS_GL_Year, typConnection)
            If typConnection.dbcConnector.ExecSQL(sCommand) Then
                InsertFMS_GL_Year = True
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Exit Function
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function
#End Region

#Region "GetSQL_Insert_FMS_GL_Year"
    Public Shared Function GetSQL_Insert_FMS_GL_Year(ByVal typFMS_GL_Year As cls_FMS_GL_Year, ByVal typConnection As clsConnectionVars) As String
        Dim sCommand As String = ""
        Try
            ' Pre-assigning "" makes the Exit Function below return an empty command when Name is
            ' blank.
            GetSQL_Insert_FMS_GL_Year = sCommand

            With typFMS_GL_Year
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                sCommand = " INSERT INTO [FMS_GL_Year] "
                sCommand = sCommand & " ( "
                sCommand = sCommand & "  [Name] "
                sCommand = sCommand & ", [StartDate] "
                sCommand = sCommand & ", [EndDate] "
                sCommand = sCommand & ", [NoOfPeriods] "
                sCommand = sCommand & ", [StatusID] "
                sCommand = sCommand & ", [UseThaiYear] "
                sCommand = sCommand & ", [LastUpdated] "

                sCommand = sCommand & " ) "
                sCommand = sCommand & " VALUES "
                sCommand = sCommand & " ( "
                sCommand = sCommand & "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sCommand = sCommand & ", " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sCommand = sCommand & ", " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sCommand = sCommand & ", " & .NoOfPeriods
                sCommand = sCommand & ", " & .StatusID
                ' CInt writes the YesNoType enum's underlying integer, matching the CType read in
                ' Populate_FMS_GL_Year.
                sCommand = sCommand & ", " & CInt(.UseThaiYear)
                ' LastUpdated is stamped with the server's getdate(), so the object's own
                ' LastUpdated value is not used on writes.
                sCommand = sCommand & ", getdate() "
                sCommand = sCommand & " ) "

            End With
        Catch ex As Exception
            ' On an exception the return becomes a call to LogCriticalError with this method's
            ' name, so a caller that executes the result runs that procedure instead of a
            ' half-built insert.
            sCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Insert_FMS_GL_Year = sCommand
    End Function
#End Region

#Region "GetSQL_Update_FMS_GL_Year"
    ''' <summary>
    ''' Rewrites every column of the year row matched by [ID], including the base-table [Name], and
    ''' refreshes LastUpdated from the server clock. An empty Name aborts with "" returned.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_GL_Year(ByVal typFMS_GL_Year As cls_FMS_GL_Year, ByVal typConnection As clsConnectionVars) As String
        Dim sCommand As String = ""
        Try
            GetSQL_Update_FMS_GL_Year = sCommand
            With typFMS_GL_Year
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                sCommand = " UPDATE [FMS_GL_Year] "
                sCommand = sCommand & " SET "
                sCommand = sCommand & "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sCommand = sCommand & ", [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sCommand = sCommand & ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sCommand = sCommand & ", [NoOfPeriods] = " & .NoOfPeriods
                sCommand = sCommand & ", [StatusID] = " & .StatusID
                sCommand = sCommand & ", [UseThaiYear] = " & CInt(.UseThaiYear)
                sCommand = sCommand & ", [LastUpdated] = getdate() "


                sCommand = sCommand & " WHERE "
                sCommand = sCommand & " [ID] "
                sCommand = sCommand & " = "
                sCommand = sCommand & .ID
            End With
        Catch ex As Exception
            sCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_FMS_GL_Year = sCommand
    End Function
#End Region

#Region "GetSQL_Update_FMS_GL_Year_NonML"
    ''' <summary>
    ''' Works like GetSQL_Update_FMS_GL_Year but leaves [Name] untouched. The Name check still runs,
    ''' so the object must carry a non-empty name even though it is not written.
    ''' </summary>
    Public Shared Function GetSQL_Update_FMS_GL_Year_NonML(ByVal typFMS_GL_Year As cls_FMS_GL_Year, ByVal typConnection As clsConnectionVars) As String
        Dim sCommand As String = ""
        Try
            GetSQL_Update_FMS_GL_Year_NonML = sCommand
            With typFMS_GL_Year
                If .Name = "" Then
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, "[Name] cannot be empty.", MsgBoxStyle.Critical)
                    Exit Function
                End If
                sCommand = " UPDATE [FMS_GL_Year] "
                sCommand = sCommand & " SET "
                sCommand = sCommand & "  [StartDate] = " & typConnection.dbcConnector.Date2SQL(.StartDate)
                sCommand = sCommand & ", [EndDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate)
                sCommand = sCommand & ", [NoOfPeriods] = " & .NoOfPeriods
                sCommand = sCommand & ", [StatusID] = " & .StatusID
                sCommand = sCommand & ", [UseThaiYear] = " & CInt(.UseThaiYear)
                sCommand = sCommand & ", [LastUpdated] = getdate() "

                sCommand = sCommand & " WHERE "
                sCommand = sCommand & " [ID] "
                sCommand = sCommand & " = "
                sCommand = sCommand & .ID
            End With
        Catch ex As Exception
            sCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_FMS_GL_Year_NonML = sCommand
    End Function
#End Region

#Region "GetSQL_Delete_FMS_GL_Year"
    ''' <summary>
    ''' Removes only the base row with this ID; the statement does not touch rows in FMS_GL_Year_ML
    ''' for that year.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FMS_GL_Year(ByVal typFMS_GL_Year As cls_FMS_GL_Year, ByVal typConnection As clsConnectionVars) As String
        Dim sCommand As String = ""
        Try
            GetSQL_Delete_FMS_GL_Year = sCommand

            sCommand = " DELETE [FMS_GL_Year] "
            sCommand = sCommand & " WHERE "
            sCommand = sCommand & " [ID] = " & typFMS_GL_Year.ID
        Catch ex As Exception
            sCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Delete_FMS_GL_Year = sCommand
    End Function
#End Region

#Region "GetSQL_Update_YearStatus"
    ''' <summary>
    ''' Changes only StatusID for one year. Both values are numeric and concatenated directly, and
    ''' no other column is altered, including LastUpdated.
    ''' </summary>
    Public Shared Function GetSQL_Update_YearStatus(ByVal lYearID As Long, ByVal lStatusID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sCommand As String = ""
        Try
            GetSQL_Update_YearStatus = sCommand
            sCommand = " UPDATE [FMS_GL_Year] SET StatusID = " & lStatusID
            sCommand = sCommand & " WHERE ID = " & lYearID
        Catch ex As Exception
            sCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_Update_YearStatus = sCommand
    End Function
#End Region

#Region "GetSQL_FMS_GL_Year"
    ''' <summary>
    ''' The inner select resolves the name for the current language. The outer SELECT * FROM (...)
    ''' AS [TB] lets sCondition filter or sort on the resolved [Name] like any other column.
    ''' sCondition is appended as it is, so it must begin with a space and its own WHERE or ORDER
    ''' BY; the default "" returns every year.
    ''' </summary>
    Public Shared Function GetSQL_FMS_GL_Year(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sCommand As String = ""
        Try
            GetSQL_FMS_GL_Year = sCommand
            sCommand = " SELECT "
            sCommand = sCommand & " * "
            sCommand = sCommand & " FROM "
            sCommand = sCommand & " ( "

            sCommand = sCommand & "   SELECT "
            sCommand = sCommand & "       Y.[ID] "
            sCommand = sCommand & "       , " & clsCommonFunctions.GetSQL_MLField(typConnection, "Name", "Y", "Y_ML", "Name")
            sCommand = sCommand & "       , Y.[StartDate] "
            sCommand = sCommand & "       , Y.[EndDate] "
            sCommand = sCommand & "       , Y.[NoOfPeriods] "
            sCommand = sCommand & "       , Y.[StatusID] "
            sCommand = sCommand & "       , Y.[UseThaiYear] "
            sCommand = sCommand & "       , Y.[LastUpdated] "

            sCommand = sCommand & "   FROM [FMS_GL_Year] [Y] "
            ' LEFT JOIN keeps years that have no row for the current language; GetSQL_MLField
            ' decides what [Name] holds for them.
            sCommand = sCommand & "   LEFT JOIN [FMS_GL_Year_ML] [Y_ML] "
            sCommand = sCommand & "       ON ( Y.ID = Y_ML.FMS_GL_YearID AND Y_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID & " ) "
            sCommand = sCommand & " ) AS [TB] "

            sCommand = sCommand & sCondition
        Catch ex As Exception
            sCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_FMS_GL_Year = sCommand
    End Function
#End Region

#Region "GetSQL_UpdateNextFinancialYearsStartDate"
    ''' <summary>
    ''' Keeps the following year contiguous when this year's end date moves. The row whose StartDate
    ''' is the day after _EndDate_PreviousValue gets a StartDate of the day after the new EndDate.
    ''' For example, if the end moves back 10 days, the next year's start moves back 10 days too.
    ''' _EndDate_PreviousValue must hold the end date from before the edit, and every row with that
    ''' start date is updated.
    ''' </summary>
    Public Shared Function GetSQL_UpdateNextFinancialYearsStartDate(ByVal typFMS_GL_Year As cls_FMS_GL_Year, ByVal typConnection As clsConnectionVars) As String
        Dim sCommand As String = ""
        Try
            ' Unlike the other builders, the return value is not pre-assigned, because there is no
            ' validation exit; it is set only at the end.
            With typFMS_GL_Year
                sCommand = " UPDATE [FMS_GL_Year] "
                sCommand = sCommand & " SET "
                sCommand = sCommand & " [StartDate] = " & typConnection.dbcConnector.Date2SQL(.EndDate.AddDays(1)) & " "
                sCommand = sCommand & " WHERE "
                sCommand = sCommand & " [StartDate] = " & typConnection.dbcConnector.Date2SQL(._EndDate_PreviousValue.AddDays(1)) & " "
            End With
        Catch ex As Exception
            sCommand = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        GetSQL_UpdateNextFinancialYearsStartDate = sCommand
    End Function
#End Region

#Region "GetFMS_GL_Year"
    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the string overload, so a lookup by ID goes
    ''' through the same derived-table query and row mapping.
    ''' </summary>
    Public Shared Function GetFMS_GL_Year(ByVal lFMS_GL_YearID As Long, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Year
        Dim typFMS_GL_Year As New cls_FMS_GL_Year
        Try
            typFMS_GL_Year = GetFMS_GL_Year(" WHERE [ID] = " & lFMS_GL_YearID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_GL_Year
    End Function
#End Region

#Region "GetFMS_GL_Year"
    ''' <summary>
    ''' sSearchClause goes straight into the outer query of GetSQL_FMS_GL_Year. However many rows
    ''' match, only row 0 is mapped, so a clause matching several years returns whichever comes
    ''' first from the server.
    ''' </summary>
    Public Shared Function GetFMS_GL_Year(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FMS_GL_Year
        Dim typFMS_GL_Year As New cls_FMS_GL_Year
        Try
            Dim sCommand As String = ""
            sCommand = clsGL_Year.GetSQL_FMS_GL_Year(typConnection, sSearchClause)
            typFMS_GL_Year = clsGL_Year.Populate_FMS_GL_Year(typConnection.dbcConnector.GetDataSet(sCommand), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typFMS_GL_Year
    End Function
#End Region

#Region "iGetDetails.GetDetails"
    ''' <summary>
    ''' Resolves a year for the AdvancedTextBox control by ID or by exact name. On success it sets
    ''' lID and sCode to the year's ID and resolved name, clears sDescription and returns True. It
    ''' uses the handler's DatabaseObject rather than a clsConnectionVars, since the interface
    ''' passes only the handler.
    ''' </summary>
    Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, ByVal sSearch1 As String, ByVal sSearch2 As String, ByVal eSearch As AdvancedTextBox.eSearchField, ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails
        Dim sCommand As String
        Dim dsDataset As DataSet

        Try
            sCommand = ""


            'Select Fields to Return
            '************************************************************************
            If eSearch <> AdvancedTextBox.eSearchField.ID Then
                ' For name searches the query is wrapped so the WHERE can test the resolved
                ' [Name]. TOP 2 is enough to tell a single match from an ambiguous one without
                ' fetching every match.
                sCommand = sCommand & " SELECT TOP 2 * FROM ("
            End If

            sCommand = sCommand & " SELECT "
            sCommand = sCommand & "  [FMS_GL_Year].[ID], "
            sCommand = sCommand & clsCommonFunctions.GetSQL_MLField(chlHandler, "Name", "FMS_GL_Year", "FMS_GL_Year_ML", "Name")
            sCommand = sCommand & ", [FMS_GL_Year].[StatusID] "

            'Select Source Tables and Joins
            '************************************************************************
            sCommand = sCommand & " FROM "
            sCommand = sCommand & "   [FMS_GL_Year] "
            sCommand = sCommand & "   LEFT JOIN "
            sCommand = sCommand & "   [FMS_GL_Year_ML] "
            sCommand = sCommand & "   ON "
            sCommand = sCommand & "   ( "
            sCommand = sCommand & "      [FMS_GL_Year_ML].[FMS_GL_YearID] = [FMS_GL_Year].[ID] "
            sCommand = sCommand & "      AND [FMS_GL_Year_ML].[LanguageID] = " & chlHandler.Language.CurrentLanguageID
            sCommand = sCommand & "   ) "

            'Select Search Criteria
            '************************************************************************
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                ' An ID search queries the base table directly, with no wrapper and no status
                ' filter.
                sCommand = sCommand & " WHERE [FMS_GL_Year].[ID] = " & lID
            Else
                sCommand = sCommand & " ) As [GL_Year] "
                sCommand = sCommand & " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sCommand = sCommand & " [Name] = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        ' Description searches are made to match nothing, since no description
                        ' column is selected for years.
                        sCommand = sCommand & " 1 = 0 "
                End Select
                If sSearch1 <> "" Then
                    ' sSearch1, when not empty, restricts name matches to that StatusID; the ID
                    ' branch ignores it.
                    sCommand = sCommand & " AND [StatusID] = " & chlHandler.DatabaseObject.Str2SQL(sSearch1)
                End If
            End If

            dsDataset = chlHandler.DatabaseObject.GetDataSet(sCommand)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dsDataset)
                Case -1
                    ' ErrorType = -1
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                ' Exit Function here returns the Boolean default, False, the same result as the
                ' error case.
                Case 1
                    ' User aborted
                    Exit Function
                Case 0
                    With dsDataset.Tables(0)
                        ' Two rows mean the name matches more than one year in the current
                        ' language, so the lookup fails rather than pick one.
                        If .Rows.Count > 1 Then
                            'More than one record found
                            Return False
                        Else
                            ' sCode is set to the resolved name, the same column the Code search
                            ' matched against.
                            sCode = .Rows(0).Item("Name")
                            sDescription = ""
                            lID = .Rows(0).Item("ID")
                            Return True
                        End If
                    End With

                ' Any other DatasetIsEmpty result falls through to the final Return False.
                Case Else
                    ' Internal system error.

            End Select

        Catch ex As Exception
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Exclamation)
        End Try

        Return False
    End Function
#End Region
End Class
