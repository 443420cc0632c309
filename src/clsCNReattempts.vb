''' <summary>
''' Maps rows of TMS_CNReattempts to cls_TMS_CNReattempts objects and builds the SQL that writes
''' them back, along the same path as the barcode scan log. A read by ID becomes a clause, the
''' select builder runs through the connector, and Populate copies the first row. Insert and update
''' wrap one statement in a connector transaction. Here the builders check no fields and return an
''' empty string on an exception. The insert stamps ReattemptDate with the server's getdate()
''' instead of the object's value. ReattemptDate travels as text between Populate and the update
''' builder.
''' </summary>
Public Class clsCNReattempts
    ''' <summary>
    ''' The empty, filled and error outcomes of DatasetIsEmpty follow the same rules as the barcode
    ''' scan log's Populate. A new object with default fields is returned when nothing matches or on
    ''' error. A NULL in any column other than ReattemptDate makes its conversion throw, leaving the
    ''' later fields at their defaults.
    ''' </summary>
    Public Shared Function Populate_TMS_CNReattempts(dtsDataset As DataSet, typConnection As clsConnectionVars, Optional iRow As Integer = 0) As cls_TMS_CNReattempts
        Dim typTemp As New cls_TMS_CNReattempts
        Dim dtrRow As DataRow
        Dim tfeError As DBConnector.TrueFalseErrorType

        Try
            tfeError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tfeError = DBConnector.TrueFalseErrorType.True Then
                'Bad ID Generates No Results...
            ElseIf tfeError = DBConnector.TrueFalseErrorType.False Then
                dtrRow = dtsDataset.Tables(0).Rows(iRow)
                With dtrRow
                    typTemp.ID = CLng(.Item("ID"))
                    typTemp.ConsignmentID = CLng(.Item("ConsignmentID"))
                    ' CType to the enum does not check that the stored number is a defined
                    ' eCNReattemptOption member; any value is kept.
                    typTemp.ReattemptOption = CType(.Item("ReattemptOption"), eCNReattemptOption)
                    ' ToString turns a NULL date into an empty string instead of throwing, and a
                    ' date value into text in the client's format. The update reads this text back
                    ' as a date.
                    typTemp.ReattemptDate = .Item("ReattemptDate").ToString
                    typTemp.ReasonID = CLng(.Item("ReasonID"))
                    typTemp.ChargeAmount = CDbl(.Item("ChargeAmount"))
                    typTemp.UserID = CLng(.Item("UserID"))


                End With
            Else
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try

        Return typTemp
    End Function
    ''' <summary>
    ''' The update is committed only if the statement succeeds. The result is True only when both
    ''' the execute and the commit succeed; otherwise it rolls back and reports the connector's
    ''' stored error.
    ''' </summary>
    Public Shared Function UpdateTMS_CNReattempts(typTMS_CNReattempts As cls_TMS_CNReattempts, typConnection As clsConnectionVars) As Boolean
        UpdateTMS_CNReattempts = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Update_TMS_CNReattempts(typTMS_CNReattempts, typConnection)
            UpdateTMS_CNReattempts = typConnection.dbcConnector.ExecTransaction(sSQL)
            ' A failed commit sets the result to False and so reaches the rollback below.
            If UpdateTMS_CNReattempts Then UpdateTMS_CNReattempts = typConnection.dbcConnector.CommitTransaction()

            ' Handle errors...
            If UpdateTMS_CNReattempts = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Follows the same flow as the update, and also clears the connector's stored error after
    ''' reporting a failure.
    ''' </summary>
    Public Shared Function InsertTMS_CNReattempts(typTMS_CNReattempts As cls_TMS_CNReattempts, typConnection As clsConnectionVars) As Boolean
        InsertTMS_CNReattempts = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()
            sSQL = GetSQL_Insert_TMS_CNReattempts(typTMS_CNReattempts, typConnection)
            InsertTMS_CNReattempts = typConnection.dbcConnector.ExecTransaction(sSQL)
            If InsertTMS_CNReattempts Then InsertTMS_CNReattempts = typConnection.dbcConnector.CommitTransaction()

            ' Handle errors...
            If InsertTMS_CNReattempts = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clears the connector's stored error once the handler has received it.
                typConnection.dbcConnector.ClearErrorException()
            End If
        Catch excError As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Builds the insert from the object's fields, leaving out ID. A failure inside is reported and
    ''' returns an empty string rather than an EXEC statement.
    ''' </summary>
    Public Shared Function GetSQL_Insert_TMS_CNReattempts(typTMS_CNReattempts As cls_TMS_CNReattempts, typConnection As clsConnectionVars) As String
        GetSQL_Insert_TMS_CNReattempts = ""
        Try
            With typTMS_CNReattempts
                GetSQL_Insert_TMS_CNReattempts = " INSERT INTO [TMS_CNReattempts] "
                GetSQL_Insert_TMS_CNReattempts &= " ( "
                GetSQL_Insert_TMS_CNReattempts &= "  [ConsignmentID] "
                GetSQL_Insert_TMS_CNReattempts &= ", [ReattemptOption] "
                GetSQL_Insert_TMS_CNReattempts &= ", [ReattemptDate] "
                GetSQL_Insert_TMS_CNReattempts &= ", [ReasonID] "
                GetSQL_Insert_TMS_CNReattempts &= ", [ChargeAmount] "
                GetSQL_Insert_TMS_CNReattempts &= ", [UserID] "
                GetSQL_Insert_TMS_CNReattempts &= " ) "
                GetSQL_Insert_TMS_CNReattempts &= " VALUES "
                GetSQL_Insert_TMS_CNReattempts &= " ( "
                GetSQL_Insert_TMS_CNReattempts &= "  " & .ConsignmentID
                ' VB's & operator writes an enum as its numeric value, which matches the number
                ' Populate casts back from this column.
                GetSQL_Insert_TMS_CNReattempts &= ", " & .ReattemptOption
                ' The server's current date and time is written whatever the object's
                ' ReattemptDate holds, so that field has no effect on insert.
                GetSQL_Insert_TMS_CNReattempts &= ", getdate() "
                GetSQL_Insert_TMS_CNReattempts &= ", " & .ReasonID
                GetSQL_Insert_TMS_CNReattempts &= ", " & .ChargeAmount
                GetSQL_Insert_TMS_CNReattempts &= ", " & .UserID
                GetSQL_Insert_TMS_CNReattempts &= " ) "

            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            ' Any partly built text is discarded, so the caller receives an empty string rather
            ' than a fragment.
            GetSQL_Insert_TMS_CNReattempts = ""
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every column except ID for the row whose ID matches the object's ID. Unlike the
    ''' insert, ReattemptDate comes from the object.
    ''' </summary>
    Public Shared Function GetSQL_Update_TMS_CNReattempts(typTMS_CNReattempts As cls_TMS_CNReattempts, typConnection As clsConnectionVars) As String
        GetSQL_Update_TMS_CNReattempts = ""
        Try
            With typTMS_CNReattempts
                GetSQL_Update_TMS_CNReattempts = " UPDATE [TMS_CNReattempts] "
                GetSQL_Update_TMS_CNReattempts &= " SET "
                GetSQL_Update_TMS_CNReattempts &= "  [ConsignmentID] = " & .ConsignmentID
                GetSQL_Update_TMS_CNReattempts &= ", [ReattemptOption] = " & .ReattemptOption
                ' ReattemptDate holds text in the client's date format, so it is read as a date
                ' here and sent in a form the server reads the same whatever its language.
                GetSQL_Update_TMS_CNReattempts &= ", [ReattemptDate] = " & typConnection.dbcConnector.Date2SQL(.ReattemptDate)
                GetSQL_Update_TMS_CNReattempts &= ", [ReasonID] = " & .ReasonID
                GetSQL_Update_TMS_CNReattempts &= ", [ChargeAmount] = " & .ChargeAmount
                GetSQL_Update_TMS_CNReattempts &= ", [UserID] = " & .UserID
                GetSQL_Update_TMS_CNReattempts &= " WHERE "
                GetSQL_Update_TMS_CNReattempts &= " [ID] "
                GetSQL_Update_TMS_CNReattempts &= " = " & .ID

            End With

        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            GetSQL_Update_TMS_CNReattempts = ""
        End Try
    End Function
    ''' <summary>
    ''' Builds the delete by ID alone. The caller executes the returned text.
    ''' </summary>
    Public Shared Function GetSQL_Delete_TMS_CNReattempts(typTMS_CNReattempts As cls_TMS_CNReattempts, typConnection As clsConnectionVars) As String
        GetSQL_Delete_TMS_CNReattempts = ""
        Try
            GetSQL_Delete_TMS_CNReattempts = " DELETE [TMS_CNReattempts] "
            GetSQL_Delete_TMS_CNReattempts &= " WHERE "
            GetSQL_Delete_TMS_CNReattempts &= " [ID] = " & typTMS_CNReattempts.ID
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            GetSQL_Delete_TMS_CNReattempts = ""
        End Try
    End Function
    ''' <summary>
    ''' sCondition follows FROM with no added space, so it must begin with one, as in " WHERE
    ''' [ConsignmentID] = 10". An empty condition returns every row.
    ''' </summary>
    Public Shared Function GetSQL_TMS_CNReattempts(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        GetSQL_TMS_CNReattempts = ""
        Try
            GetSQL_TMS_CNReattempts = " SELECT "
            GetSQL_TMS_CNReattempts &= "  [ID] "
            GetSQL_TMS_CNReattempts &= ", [ConsignmentID] "
            GetSQL_TMS_CNReattempts &= ", [ReattemptOption] "
            GetSQL_TMS_CNReattempts &= ", [ReattemptDate] "
            GetSQL_TMS_CNReattempts &= ", [ReasonID] "
            GetSQL_TMS_CNReattempts &= ", [ChargeAmount] "
            GetSQL_TMS_CNReattempts &= ", [UserID] "
            GetSQL_TMS_CNReattempts &= " FROM [TMS_CNReattempts] "
            GetSQL_TMS_CNReattempts &= sCondition
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
            GetSQL_TMS_CNReattempts = ""
        End Try
    End Function
    ''' <summary>
    ''' Turns the ID into a WHERE clause and passes it to the String overload. The object is created
    ''' first so that an exception still returns a default instance.
    ''' </summary>
    Public Shared Function GetTMS_CNReattempts(lTMS_CNReattemptsID As Long, typConnection As clsConnectionVars) As cls_TMS_CNReattempts
        GetTMS_CNReattempts = New cls_TMS_CNReattempts
        Try
            GetTMS_CNReattempts = GetTMS_CNReattempts(" WHERE [ID] = " & lTMS_CNReattemptsID, typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function
    ''' <summary>
    ''' Only the first row of the result is mapped. A clause that matches nothing returns an object
    ''' whose ID is 0.
    ''' </summary>
    Public Shared Function GetTMS_CNReattempts(sSearchClause As String, typConnection As clsConnectionVars) As cls_TMS_CNReattempts
        GetTMS_CNReattempts = New cls_TMS_CNReattempts
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_TMS_CNReattempts(typConnection, sSearchClause)
            GetTMS_CNReattempts = Populate_TMS_CNReattempts(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch excError As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, excError, MsgBoxStyle.Critical)
        End Try
    End Function


End Class
