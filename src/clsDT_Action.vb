' Maps rows of the DT_Action table to cls_DT_Action objects and back by building SQL text and
' running it through the connector held in clsConnectionVars. Reads go from GetDT_Action or
' GetDT_Action_ByJobID to GetSQL_DT_Action, then GetDataSet, then Populate_DT_Action. Writes go
' from InsertDT_Action or UpdateDT_Action to the matching GetSQL builder, then ExecSQL. Each
' method catches exceptions and passes them to chlHandler.Err_Handler with its own name. It then
' returns whatever value it holds at that point: an unfilled object, an empty list or table,
' partial SQL text, or False.
Option Strict Off
Option Explicit On

Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsDT_Action

    ''' <summary>
    ''' Copies one row of the first table in dtsDataset, chosen by the zero-based lRow, into a new
    ''' cls_DT_Action. Columns are read by name, so the column order in GetSQL_DT_Action does not
    ''' matter. The Action_Description and TransferType_Desc columns are not read.
    ''' </summary>
    Friend Shared Function Populate_DT_Action(ByVal typConnection As clsConnectionVars, ByVal dtsDataset As DataSet, Optional ByVal lRow As Long = 0) As cls_DT_Action

        Dim typDT_Action As New cls_DT_Action
        Try
            ' This check runs on every call, so GetDT_Action_ByJobID repeats it for each row it
            ' fills. False means rows exist, Error means the connector failed, and any other value
            ' is treated as no records.
            Dim dbError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If dbError <> TrueFalseErrorType.Error Then
                If dbError = TrueFalseErrorType.False Then
                    ' An lRow at or past the row count throws here before any field is set, and
                    ' the Catch then reports it and returns the object unfilled.
                    With dtsDataset.Tables.Item(0).Rows(lRow)
                        ' CLng and CInt throw on a DBNull column, so the numeric columns must hold
                        ' values. Fields assigned before a failing column keep what they were
                        ' given, and the rest keep what the constructor set.
                        typDT_Action.ID = CLng(.Item("ID"))
                        typDT_Action.Action = CInt(.Item("Action"))
                        ' ToString turns a DBNull text column into an empty string instead of
                        ' throwing.
                        typDT_Action.SourceDirectory = .Item("SourceDirectory").ToString
                        typDT_Action.SourceFile = .Item("SourceFile").ToString
                        typDT_Action.TargetDirectory = .Item("TargetDirectory").ToString
                        typDT_Action.TargetFile = .Item("TargetFile").ToString
                        typDT_Action.SequenceNo = CInt(.Item("SequenceNo"))
                        typDT_Action.IPAddress = .Item("IPAddress").ToString
                        typDT_Action.PortNo = CInt(.Item("PortNo"))
                        typDT_Action.UseSSLEncryption = CInt(.Item("UseSSLEncryption"))
                        typDT_Action.Username = .Item("Username").ToString
                        typDT_Action.Password = .Item("Password").ToString
                        typDT_Action.TransferType = CInt(.Item("TransferType"))
                        typDT_Action.JobID = CLng(.Item("JobID"))
                    End With
                Else
                    ' No records found
                End If
            Else
                ' The connector's own stored exception is reported here, and the object is
                ' returned unfilled.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDT_Action
    End Function

    Friend Shared Function UpdateDT_Action(ByVal typConnection As clsConnectionVars, ByVal typDT_Action As DBStructure.cls_DT_Action) As Boolean
        ' Starting at False means an exception before ExecSQL returns leaves the result False.
        UpdateDT_Action = False
        Try
            Dim sSQL As String = ""
            ' The builder catches and reports its own exceptions, so any failure inside it does
            ' not reach the Catch below.
            sSQL = GetSQL_Update_DT_Action(typConnection, typDT_Action)
            UpdateDT_Action = typConnection.dbcConnector.ExecSQL(sSQL)
            If UpdateDT_Action = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return UpdateDT_Action
    End Function

    ''' <summary>
    ''' Same flow as UpdateDT_Action but with the INSERT text. The new row's ID is not read back, so
    ''' typDT_Action.ID is left as it was.
    ''' </summary>
    Friend Shared Function InsertDT_Action(ByVal typConnection As clsConnectionVars, ByVal typDT_Action As DBStructure.cls_DT_Action) As Boolean
        InsertDT_Action = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_DT_Action(typConnection, typDT_Action)
            InsertDT_Action = typConnection.dbcConnector.ExecSQL(sSQL)
            If InsertDT_Action = False Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return InsertDT_Action
    End Function

    ''' <summary>
    ''' The column list and the VALUES list must stay in the same order, and [ID] is not supplied.
    ''' Text fields go through Str2SQL, while numeric fields are concatenated as they are.
    ''' </summary>
    Friend Shared Function GetSQL_Insert_DT_Action(ByVal typConnection As clsConnectionVars, ByVal typDT_Action As DBStructure.cls_DT_Action) As String
        Dim sSQL As String = ""
        Try
            With typDT_Action
                sSQL = " INSERT INTO [DT_Action] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [Action] "
                sSQL = sSQL & ", [SourceDirectory] "
                sSQL = sSQL & ", [SourceFile] "
                sSQL = sSQL & ", [TargetDirectory] "
                sSQL = sSQL & ", [TargetFile] "
                sSQL = sSQL & ", [SequenceNo] "
                sSQL = sSQL & ", [IPAddress] "
                sSQL = sSQL & ", [PortNo] "
                sSQL = sSQL & ", [UseSSLEncryption] "
                sSQL = sSQL & ", [Username] "
                sSQL = sSQL & ", [Password] "
                sSQL = sSQL & ", [TransferType] "
                sSQL = sSQL & ", [JobID] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                ' No comma before the first value, matching the first column name above.
                sSQL = sSQL & "  " & .Action
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SourceDirectory)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SourceFile)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TargetDirectory)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.TargetFile)
                sSQL = sSQL & ", " & .SequenceNo
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.IPAddress)
                sSQL = sSQL & ", " & .PortNo
                sSQL = sSQL & ", " & .UseSSLEncryption
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Username)
                sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Password)
                sSQL = sSQL & ", " & .TransferType
                sSQL = sSQL & ", " & .JobID
                sSQL = sSQL & " ) "

            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Every field except [ID] is overwritten. [ID] only selects the row, so an ID that matches no
    ''' row changes nothing.
    ''' </summary>
    Friend Shared Function GetSQL_Update_DT_Action(ByVal typConnection As clsConnectionVars, ByVal typDT_Action As DBStructure.cls_DT_Action) As String
        Dim sSQL As String = ""
        Try
            With typDT_Action
                sSQL = " UPDATE [DT_Action] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [Action] = " & .Action
                sSQL = sSQL & ", [SourceDirectory] = " & typConnection.dbcConnector.Str2SQL(.SourceDirectory)
                sSQL = sSQL & ", [SourceFile] = " & typConnection.dbcConnector.Str2SQL(.SourceFile)
                sSQL = sSQL & ", [TargetDirectory] = " & typConnection.dbcConnector.Str2SQL(.TargetDirectory)
                sSQL = sSQL & ", [TargetFile] = " & typConnection.dbcConnector.Str2SQL(.TargetFile)
                sSQL = sSQL & ", [SequenceNo] = " & .SequenceNo
                sSQL = sSQL & ", [IPAddress] = " & typConnection.dbcConnector.Str2SQL(.IPAddress)
                sSQL = sSQL & ", [PortNo] = " & .PortNo
                sSQL = sSQL & ", [UseSSLEncryption] = " & .UseSSLEncryption
                sSQL = sSQL & ", [Username] = " & typConnection.dbcConnector.Str2SQL(.Username)
                sSQL = sSQL & ", [Password] = " & typConnection.dbcConnector.Str2SQL(.Password)
                sSQL = sSQL & ", [TransferType] = " & .TransferType
                sSQL = sSQL & ", [JobID] = " & .JobID
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                ' With ID 15 the statement ends in " WHERE  [ID]  = 15".
                sSQL = sSQL & .ID
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only builds the text and does not run it. For lJobID 42 the result is " DELETE [DT_Action]
    ''' WHERE [JobID] = 42", which covers every action of that job.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_DT_Action_ByJobID(ByVal typConnection As clsConnectionVars, ByVal lJobID As Long) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [DT_Action] "
            sSQL = sSQL & " WHERE [JobID] = " & lJobID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Only the ID of typDT_Action is used, and its other fields are ignored.
    ''' </summary>
    Friend Shared Function GetSQL_Delete_DT_Action(ByVal typConnection As clsConnectionVars, ByVal typDT_Action As cls_DT_Action) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [DT_Action] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ID] = " & typDT_Action.ID
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' The joined query is wrapped as the derived table DT_Action, and sCondition is appended after
    ''' it. This lets callers filter or sort on the aliases Action_Description and TransferType_Desc
    ''' as well as the base columns. sCondition must bring its own keyword and leading space, as in
    ''' " WHERE JobID = 3". The empty default returns every action.
    ''' </summary>
    Friend Shared Function GetSQL_DT_Action(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & " * "
            sSQL = sSQL & " FROM "
            sSQL = sSQL & " ( "
            sSQL = sSQL & " SELECT "
            sSQL = sSQL & "  Act.[ID] "
            sSQL = sSQL & ", Act.[Action] "
            sSQL = sSQL & ", Act.[SourceDirectory] "
            sSQL = sSQL & ", Act.[SourceFile] "
            sSQL = sSQL & ", Act.[TargetDirectory] "
            sSQL = sSQL & ", Act.[TargetFile] "
            sSQL = sSQL & ", Act.[SequenceNo] "
            sSQL = sSQL & ", Act.[IPAddress] "
            sSQL = sSQL & ", Act.[PortNo] "
            sSQL = sSQL & ", Act.[Username] "
            sSQL = sSQL & ", Act.[Password] "
            sSQL = sSQL & ", Act.[TransferType] "
            sSQL = sSQL & ", Act.[JobID] "
            sSQL = sSQL & ", Act.[UseSSLEncryption] "
            sSQL = sSQL & ", ActType.[Code] As Action_Description"
            sSQL = sSQL & ", TransferType.[Code] As TransferType_Desc"
            sSQL = sSQL & " FROM [DT_Action] Act "
            ' LEFT JOINs keep actions whose Action or TransferType has no matching Enum row, and
            ' their description columns come back null.
            sSQL = sSQL & " LEFT JOIN [DT_ActionType] ActType ON Act.Action = ActType.Enum "
            sSQL = sSQL & " LEFT JOIN [DT_TransferType] TransferType ON Act.TransferType = TransferType.Enum "
            sSQL = sSQL & " ) AS DT_Action "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Looks up one action by key by passing " WHERE [ID] = " plus the ID to the string overload.
    ''' For example, 7 gives " WHERE [ID] = 7".
    ''' </summary>
    Friend Shared Function GetDT_Action(ByVal typConnection As clsConnectionVars, ByVal lDT_ActionID As Long) As DBStructure.cls_DT_Action

        Dim typDT_Action As New cls_DT_Action
        Try
            typDT_Action = GetDT_Action(typConnection, " WHERE [ID] = " & lDT_ActionID)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDT_Action
    End Function

    ''' <summary>
    ''' Only row 0 of the result is used, so a clause matching several rows yields the first row the
    ''' database returns. No match yields the unfilled object from Populate_DT_Action.
    ''' </summary>
    Friend Shared Function GetDT_Action(ByVal typConnection As clsConnectionVars, ByVal sSearchClause As String) As DBStructure.cls_DT_Action

        Dim typDT_Action As New cls_DT_Action
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DT_Action(typConnection, sSearchClause)
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            typDT_Action = Populate_DT_Action(typConnection, dtsDataset, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typDT_Action
    End Function

    ''' <summary>
    ''' Returns a job's joined rows, description columns included, as a DataTable. The query has no
    ''' ORDER BY, and after an exception the empty table created first is returned.
    ''' </summary>
    Public Shared Function GetDTAction_Grid(ByVal typConnection As clsConnectionVars, ByVal lJobID As Long) As DataTable
        GetDTAction_Grid = New DataTable
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DT_Action(typConnection, " WHERE JobID = " & lJobID)
            GetDTAction_Grid = typConnection.dbcConnector.GetDataTable(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Returns a job's actions ordered by SequenceNo, one cls_DT_Action per row. The list is empty
    ''' when the job has no actions or the query fails.
    ''' </summary>
    Friend Shared Function GetDT_Action_ByJobID(ByVal typConnection As clsConnectionVars, ByVal lJobID As Long) As Generic.List(Of cls_DT_Action)

        Dim lstDT_ActionList As New Generic.List(Of cls_DT_Action)
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_DT_Action(typConnection, " WHERE JobID = " & lJobID & " ORDER BY SequenceNo")
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim dbError As TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If dbError <> TrueFalseErrorType.Error Then
                If dbError = TrueFalseErrorType.False Then
                    ' Each row index is handed to Populate_DT_Action, which reads that row from
                    ' the same dataset.
                    For iRowCounter As Integer = 0 To dtsDataset.Tables(0).Rows.Count - 1
                        lstDT_ActionList.Add(Populate_DT_Action(typConnection, dtsDataset, iRowCounter))
                    Next
                Else
                    ' No more records
                End If
            Else
                ' The list stays empty when the connector reports an error.
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return lstDT_ActionList
    End Function

End Class
