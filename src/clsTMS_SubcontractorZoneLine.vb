' Loads, saves and deletes rows of the TMS_SubcontractorZoneLine table by building SQL text and
' running it through the connector held in the clsConnectionVars argument. Reads run
' GetTMS_SubcontractorZoneLine or Populate_TMS_SubcontractorZoneLines, then
' GetSQL_TMS_SubcontractorZoneLine, then GetDataSet, then Populate_TMS_SubcontractorZoneLine,
' which maps one DataRow onto a cls_TMS_SubcontractorZoneLine. Writes run Insert or Update, then
' the matching GetSQL_ builder, then ExecSQL. Each method catches exceptions, passes them to the
' connection's Err_Handler and does not rethrow. Callers get a default object, False or a fallback
' SQL string back instead.
Option Strict Off
Option Explicit On
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsTMS_SubcontractorZoneLine

    ''' <summary>
    ''' Maps row lRow of the first table onto a new object, and the default of 0 takes the first
    ''' row. When the dataset is empty, or DatasetIsEmpty reports an error, the object keeps its
    ''' defaults (ID 0, empty DepotCode).
    ''' </summary>
    Public Shared Function Populate_TMS_SubcontractorZoneLine(ByVal dtsDataset As DataSet, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_SubcontractorZoneLine
        Dim newTrans As cls_TMS_SubcontractorZoneLine
        newTrans = New cls_TMS_SubcontractorZoneLine

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.True
                Case TrueFalseErrorType.False
                    ' lRow must be a valid row index; an out-of-range index throws, is caught
                    ' below, and the object comes back untouched.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Fields are assigned in order, so a value CLng cannot convert (such as
                        ' DBNull) stops mapping partway and leaves the earlier fields set.
                        newTrans.ID = CLng(.Item("ID"))
                        newTrans.SubcontractorZoneID = CLng(.Item("SubcontractorZoneID"))
                        newTrans.PostCodeID = CLng(.Item("PostCodeID"))
                        newTrans.DepotCode = .Item("DepotCode").ToString
                    End With
            End Select
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return newTrans
    End Function
    ''' <summary>
    ''' Reloads typSubZone.Lines for the zone's ID and returns the same object it was given. Lines
    ''' is cleared first, so repeated calls do not duplicate entries. An exception after clearing
    ''' leaves only the lines added before it.
    ''' </summary>
    Public Shared Function Populate_TMS_SubcontractorZoneLines(typSubZone As cls_TMS_SubcontractorZone, typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_TMS_SubcontractorZone

        Dim typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine
        typTMS_SubcontractorZoneLine = New cls_TMS_SubcontractorZoneLine

        Try
            Dim strSQL As String = ""
            ' For a zone with ID 5 this gives " WHERE SubcontractorZoneID = 5", including the
            ' WHERE keyword that the select builder expects in its condition.
            Dim strSearchClause As String = " WHERE SubcontractorZoneID = " & typSubZone.ID
            typSubZone.Lines.Clear()

            strSQL = GetSQL_TMS_SubcontractorZoneLine(strSearchClause, typConnection)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

            Dim iCounter As Integer = 0
            ' Each row is mapped by index rather than from dtrRow, so iCounter must advance in
            ' step with the loop.
            For Each dtrRow As DataRow In dtsDataset.Tables(0).Rows
                Dim cDetail As cls_TMS_SubcontractorZoneLine
                cDetail = Populate_TMS_SubcontractorZoneLine(dtsDataset, typConnection, iCounter)
                typSubZone.Lines.Add(cDetail)
                iCounter = iCounter + 1
            Next
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typSubZone

    End Function
    ''' <summary>
    ''' Overwrites the stored row whose ID matches the object's ID and returns ExecSQL's result. On
    ''' False it passes the connector's last error to Err_Handler.
    ''' </summary>
    Public Shared Function UpdateTMS_SubcontractorZoneLine(ByVal typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine, typConnection As clsConnectionVars) As Boolean
        Dim fOK As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Update_TMS_SubcontractorZoneLine(typTMS_SubcontractorZoneLine, typConnection)
            fOK = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not fOK Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return fOK
    End Function
    ''' <summary>
    ''' Adds a row from the object's fields; the object's ID is neither read nor changed here.
    ''' </summary>
    Public Shared Function InsertTMS_SubcontractorZoneLine(ByVal typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine, typConnection As clsConnectionVars) As Boolean
        Dim fOK As Boolean = False
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_Insert_TMS_SubcontractorZoneLine(typTMS_SubcontractorZoneLine, typConnection)
            fOK = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not fOK Then
                Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, Microsoft.VisualBasic.MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, Microsoft.VisualBasic.MsgBoxStyle.Critical)
        End Try
        Return fOK
    End Function
    ''' <summary>
    ''' ID is left out of the column list, so only the three data columns are written. With
    ''' SubcontractorZoneID 5, PostCodeID 12 and DepotCode "N1", the values part is " ( 5, 12, "
    ''' then Str2SQL("N1") then " ) ". Only the string field goes through Str2SQL; the numbers are
    ''' appended as text.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_SubcontractorZoneLine(typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_SubcontractorZoneLine
                strSQL = " INSERT INTO [TMS_SubcontractorZoneLine] "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  [SubcontractorZoneID] "
                strSQL = strSQL & ", [PostCodeID] "
                strSQL = strSQL & ", [DepotCode] "
                strSQL = strSQL & " ) "
                strSQL = strSQL & " VALUES "
                strSQL = strSQL & " ( "
                strSQL = strSQL & "  " & .SubcontractorZoneID
                strSQL = strSQL & ", " & .PostCodeID
                strSQL = strSQL & ", " & typConnection.dbcConnector.Str2SQL(.DepotCode)
                strSQL = strSQL & " ) "
            End With
        Catch ex As Exception
            ' On failure the caller gets a statement that runs LogCriticalError with this method's
            ' name instead of a partial INSERT.
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Sets every non-key column and picks the row by ID. An object with ID 0, as the populate
    ''' method returns when nothing was read, updates only a row whose ID is 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_SubcontractorZoneLine(typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            With typTMS_SubcontractorZoneLine
                strSQL = " UPDATE [TMS_SubcontractorZoneLine] "
                strSQL = strSQL & " SET "
                strSQL = strSQL & "  [SubcontractorZoneID] = " & .SubcontractorZoneID
                strSQL = strSQL & ", [PostCodeID] = " & .PostCodeID
                strSQL = strSQL & ", [DepotCode] = " & typConnection.dbcConnector.Str2SQL(.DepotCode)
                strSQL = strSQL & " WHERE "
                strSQL = strSQL & " [ID] "
                strSQL = strSQL & " = "
                strSQL = strSQL & .ID
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Only returns the text for deleting the single row with the object's ID; running it through
    ''' ExecSQL is up to the caller.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_SubcontractorZoneLine(typTMS_SubcontractorZoneLine As cls_TMS_SubcontractorZoneLine, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [TMS_SubcontractorZoneLine] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & " [ID] = " & typTMS_SubcontractorZoneLine.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' This overload writes WHERE itself, so sSearchClause must be a bare condition such as
    ''' "SubcontractorZoneID = 5". The select builder differs, since its condition carries its own
    ''' WHERE.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_SubcontractorZoneLine(sSearchClause As String, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [TMS_SubcontractorZoneLine] "
            strSQL = strSQL & " WHERE "
            strSQL = strSQL & sSearchClause
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' sCondition is appended verbatim after FROM, so it must start with WHERE, or be empty to
    ''' select every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_SubcontractorZoneLine(sCondition As String, typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL = strSQL & "  TMS_SubcontractorZoneLine.[ID] "
            strSQL = strSQL & ", TMS_SubcontractorZoneLine.[SubcontractorZoneID] "
            strSQL = strSQL & ", TMS_SubcontractorZoneLine.[PostCodeID] "
            strSQL = strSQL & ", TMS_SubcontractorZoneLine.[DepotCode] "
            strSQL = strSQL & " FROM [TMS_SubcontractorZoneLine] "
            strSQL = strSQL & sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Wraps the ID in a WHERE clause and delegates to the string overload.
    ''' </summary>
    Public Shared Function GetTMS_SubcontractorZoneLine(lTMS_SubcontractorZoneLineID As Long, typConnection As clsConnectionVars) As cls_TMS_SubcontractorZoneLine
        Dim newReturn As New cls_TMS_SubcontractorZoneLine
        Try
            newReturn = GetTMS_SubcontractorZoneLine(" WHERE [ID] = " & lTMS_SubcontractorZoneLineID, typConnection)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return newReturn
    End Function
    ''' <summary>
    ''' Only row 0 of the result is mapped. Extra matches are ignored, and no match yields the
    ''' default object.
    ''' </summary>
    Public Shared Function GetTMS_SubcontractorZoneLine(sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_SubcontractorZoneLine
        Dim newReturn As New cls_TMS_SubcontractorZoneLine
        Try
            Dim strSQL As String = ""
            strSQL = GetSQL_TMS_SubcontractorZoneLine(sSearchClause, typConnection)
            newReturn = Populate_TMS_SubcontractorZoneLine(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)
        Catch ex As Exception
            Call typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return newReturn
    End Function
End Class
