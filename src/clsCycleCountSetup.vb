' Reads and saves the single set of cycle count settings held in the WMS_CycleCountSetup table.
' GetWMS_CycleCountSetup builds an unfiltered SELECT with GetSQL_WMS_CycleCountSetup, fetches it
' through dbcConnector and hands the dataset to Populate_WMS_CycleCountSetup, which maps one row
' onto a cls_WMS_CycleCountSetup. SaveCycleCountSetup opens a transaction, picks the update or
' insert builder by the object's ID, copies the new identity back on insert, and then saves the
' cycle count days through clsCycleCountDays before committing. Failures are passed to
' chlHandler.Err_Handler instead of being thrown, so callers get a default object, an empty string
' or False.
Option Strict On
Imports DBConnector

Public Class clsCycleCountSetup

    ''' <summary>
    ''' Only the False result of DatasetIsEmpty fills the object; an empty dataset or an error
    ''' returns a new default object. A row index past the last row, or a DBNull in any column other
    ''' than the two dates, makes the read throw, and the catch returns the object with whatever
    ''' fields were set before the failure.
    ''' </summary>
    Public Shared Function Populate_WMS_CycleCountSetup(dtsDataset As DataSet, typConnection As clsConnectionVars, _
                               Optional iRow As Integer = 0) As cls_WMS_CycleCountSetup
        Dim typWMS_CycleCountSetup As New cls_WMS_CycleCountSetup
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                        typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case TrueFalseErrorType.[False]
                    With dtsDataset.Tables(0).Rows(iRow)
                        typWMS_CycleCountSetup.ID = CLng(.Item("ID"))
                        typWMS_CycleCountSetup.CycleLength = CInt(.Item("CycleLength"))
                        typWMS_CycleCountSetup.DefaultCategoryID = CLng(.Item("DefaultCategoryID"))
                        typWMS_CycleCountSetup.NumMonthsAnalysis = CInt(.Item("NumMonthsAnalysis"))
                        ' A null date leaves the field at its default value rather than failing
                        ' the conversion.
                        If IsDBNull(.Item("LastUpdated")) = False Then typWMS_CycleCountSetup.LastUpdated = CDate(.Item("LastUpdated"))
                        typWMS_CycleCountSetup.LastUserID = CLng(.Item("LastUserID"))
                        If IsDBNull(.Item("DateEntered")) = False Then typWMS_CycleCountSetup.DateEntered = CDate(.Item("DateEntered"))
                        typWMS_CycleCountSetup.EnteredByID = CLng(.Item("EnteredByID"))
                        ' The stored number is cast straight to the YesNoType enumeration.
                        typWMS_CycleCountSetup.UngradedOnlyFlag = CType(.Item("UngradedOnlyFlag"), YesNoType)
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typWMS_CycleCountSetup
    End Function

    ''' <summary>
    ''' An ID above zero is taken to mean the row already exists; zero or a negative ID causes an
    ''' insert. The header, the insert or update, and the cycle count days all run in one
    ''' transaction, so they are committed or rolled back together.
    ''' </summary>
    Public Shared Function SaveCycleCountSetup(typCycleCountSetup As cls_WMS_CycleCountSetup, _
    typConnection As clsConnectionVars) As Boolean
        Dim boSuccess As Boolean = False
        ' Tracks whether a transaction is open, so the catch rolls back only when BeginTransaction
        ' has returned.
        Dim boInTransaction As Boolean = False
        Try
            Dim sSQL As String = ""
            typConnection.dbcConnector.BeginTransaction()
            boInTransaction = True
            ' If we get a DbId, it's a simple update.
            If typCycleCountSetup.ID > 0 Then
                sSQL = GetSQL_Update_WMS_CycleCountSetup(typCycleCountSetup, typConnection)
                boSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
            Else    ' On insert, we need to populate the "New" id.
                sSQL = GetSQL_Insert_WMS_CycleCountSetup(typCycleCountSetup, typConnection)
                boSuccess = typConnection.dbcConnector.ExecTransaction(sSQL)
                ' Identity is read straight after the insert, before any other statement runs on
                ' the connection. The caller's object is updated in place, so the days saved next
                ' can use the new ID.
                If boSuccess Then typCycleCountSetup.ID = typConnection.dbcConnector.Identity
            End If
            If boSuccess = True Then
                ' Runs only after the header row succeeds, so an inserted setup already has its
                ' database ID here.
                boSuccess = clsCycleCountDays.SaveCycleCountDays(typCycleCountSetup, typConnection)
            End If
            If boSuccess = True Then
                ' A failed commit also counts as failure and leads to the rollback below.
                boSuccess = typConnection.dbcConnector.CommitTransaction
            End If
            If boSuccess = False Then
                ' Cleared before the rollback so that, if anything in this block throws, the catch
                ' does not roll back a second time.
                boInTransaction = False
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                    typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the stored error after it has been reported, so a later failure check
                ' does not report it again.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch ex As Exception
            If boInTransaction Then typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return boSuccess
    End Function


    ''' <summary>
    ''' Both dates come from the server's getdate() rather than from the object. EnteredbyID is
    ''' taken from the handler's current UserID, not from the object's EnteredByID. Values are
    ''' concatenated into the text as numbers. On an exception the method returns an empty string.
    ''' </summary>
    Public Shared Function GetSQL_Insert_WMS_CycleCountSetup(typWMS_CycleCountSetup As cls_WMS_CycleCountSetup, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_CycleCountSetup

                sSQL = " INSERT INTO [WMS_CycleCountSetup] "
                sSQL &= " ( "
                sSQL &= "  [CycleLength] "
                sSQL &= ", [DefaultCategoryID] "
                sSQL &= ", [NumMonthsAnalysis] "
                sSQL &= ", [LastUpdated] "
                sSQL &= ", [LastUserID] "
                sSQL &= ", [DateEntered] "
                sSQL &= ", [EnteredbyID] "
                sSQL &= ", [UngradedOnlyFlag] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .CycleLength
                sSQL &= ", " & .DefaultCategoryID
                sSQL &= ", " & .NumMonthsAnalysis
                sSQL &= ", " & "getdate() "
                sSQL &= ", " & .LastUserID
                sSQL &= ", " & "getdate() "
                sSQL &= ", " & typConnection.chlHandler.UserID
                sSQL &= ", " & .UngradedOnlyFlag
                sSQL &= " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Only the editable columns and LastUpdated are rewritten. DateEntered and EnteredbyID keep
    ''' their original values, and the object's ID selects the row.
    ''' </summary>
    Public Shared Function GetSQL_Update_WMS_CycleCountSetup(typWMS_CycleCountSetup As cls_WMS_CycleCountSetup, typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typWMS_CycleCountSetup

                sSQL = " UPDATE [WMS_CycleCountSetup] "
                sSQL &= " SET "
                sSQL &= "  [CycleLength] = " & .CycleLength
                sSQL &= ", [DefaultCategoryID] = " & .DefaultCategoryID
                sSQL &= ", [NumMonthsAnalysis] = " & .NumMonthsAnalysis
                sSQL &= ", [LastUpdated] = " & "getdate() "
                sSQL &= ", [LastUserID] = " & .LastUserID
                sSQL &= ", [UngradedOnlyFlag] = " & .UngradedOnlyFlag
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                sSQL &= .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must carry its own leading
    ''' space and WHERE keyword; the default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_WMS_CycleCountSetup(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [CycleLength] "
            sSQL &= ", [DefaultCategoryID] "
            sSQL &= ", [NumMonthsAnalysis] "
            sSQL &= ", [LastUpdated] "
            sSQL &= ", [LastUserID] "
            sSQL &= ", [DateEntered] "
            sSQL &= ", [EnteredbyID] "
            sSQL &= ", [UngradedOnlyFlag] "
            sSQL &= " FROM [WMS_CycleCountSetup] "
            sSQL &= sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sSQL = ""
        End Try
        Return sSQL
    End Function

    Public Shared Function GetWMS_CycleCountSetup(typConnection As clsConnectionVars) As cls_WMS_CycleCountSetup
        Dim typWMS_CycleCountSetup As New cls_WMS_CycleCountSetup
        Try
            Dim sSQL As String = ""
            ' No condition is given, so every row is fetched and Populate keeps only row 0; the
            ' table is read as one row of settings.
            sSQL = GetSQL_WMS_CycleCountSetup(typConnection)
            typWMS_CycleCountSetup = clsCycleCountSetup.Populate_WMS_CycleCountSetup(typConnection.dbcConnector.GetDataSet(sSQL), _
                                                    typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typWMS_CycleCountSetup
    End Function

End Class
