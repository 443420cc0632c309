''' <summary>
''' Moves records between the FML_TSTimeCardUpdateDetail table and cls_FML_TSTimeCardUpdateDetail
''' objects through the connector and error handler carried by clsConnectionVars. Reads go from an
''' ID or search clause to a SELECT built by GetSQL_FML_TSTimeCardUpdateDetail, then to GetDataSet,
''' then to Populate_FML_TSTimeCardUpdateDetail. Insert, update and delete each get their statement
''' from the matching GetSQL_ builder and run it with ExecSQL. Failures go to Err_Handler rather
''' than being thrown, so callers learn of them only through the False return or an object left at
''' its defaults. A successful insert writes the new identity back into the object that was passed
''' in.
''' </summary>
Public Class clsTSTimeCardUpdateDetail

    ''' <summary>
    ''' Copies row lRow of the dataset's first table into a new object; lRow defaults to 0, the
    ''' first row. If the dataset is empty or the check fails, the object keeps its defaults, so ID
    ''' stays 0.
    ''' </summary>
    Public Shared Function Populate_FML_TSTimeCardUpdateDetail(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_TSTimeCardUpdateDetail
        Dim typObject As New cls_FML_TSTimeCardUpdateDetail

        Try
            ' DatasetIsEmpty returns a three-way result; only the Error case is reported, while an
            ' empty result is silently treated as "not found".
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case (DBConnector.TrueFalseErrorType.Error)
                    'Error occured
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case (DBConnector.TrueFalseErrorType.True)
                    'No rows to process
                Case Else
                    'Rows located, populate
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Each field is converted implicitly from the Object cell; a DBNull cell
                        ' throws at that field, leaving the fields before it filled and the rest
                        ' at their defaults.
                        typObject.ID = .Item("ID")
                        typObject.FML_TSTimeCardUpdateID = .Item("FML_TSTimeCardUpdateID")
                        typObject.MFG_TimeCardID = .Item("MFG_TimeCardID")
                        typObject.HoursAdded = .Item("HoursAdded")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        ' Never returns Nothing, so callers must check for ID = 0 to detect a missing row.
        Return typObject
    End Function
    ''' <summary>
    ''' Runs the UPDATE built from every field and returns ExecSQL's result; a False result also
    ''' reports the connector's last exception.
    ''' </summary>
    Public Shared Function UpdateFML_TSTimeCardUpdateDetail(ByVal typFML_TSTimeCardUpdateDetail As cls_FML_TSTimeCardUpdateDetail, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnCode As Boolean = False

        Try
            Dim sSQL As String = ""
            '     Create the Sql
            sSQL = GetSQL_Update_FML_TSTimeCardUpdateDetail(typFML_TSTimeCardUpdateDetail, typConnection)
            '     Execute
            bReturnCode = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturnCode Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bReturnCode
    End Function
    ''' <summary>
    ''' Deletes by ID only, so the other fields of the object do not matter here.
    ''' </summary>
    Public Shared Function DeleteFML_TSTimeCardUpdateDetail(ByVal typFML_TSTimeCardUpdateDetail As cls_FML_TSTimeCardUpdateDetail, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnCode As Boolean = False

        Try
            Dim sSQL As String = ""
            '     Create the Sql
            sSQL = GetSQL_Delete_FML_TSTimeCardUpdateDetail(typFML_TSTimeCardUpdateDetail, typConnection)
            '     Execute
            bReturnCode = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturnCode Then typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bReturnCode
    End Function
    ''' <summary>
    ''' Inserts the record and, on success, stores the database-assigned key in the passed object's
    ''' ID.
    ''' </summary>
    Public Shared Function InsertFML_TSTimeCardUpdateDetail(ByVal typFML_TSTimeCardUpdateDetail As cls_FML_TSTimeCardUpdateDetail, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bReturnCode As Boolean = False

        Try
            Dim sSQL As String = ""
            '     Create the Sql
            sSQL = GetSQL_Insert_FML_TSTimeCardUpdateDetail(typFML_TSTimeCardUpdateDetail, typConnection)
            '     Execute
            bReturnCode = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bReturnCode Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            Else
                ' Because the object is a class instance, this assignment is visible to the
                ' caller; on failure ID keeps whatever value it had.
                typFML_TSTimeCardUpdateDetail.ID = typConnection.dbcConnector.Identity
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return bReturnCode
    End Function

    ''' <summary>
    ''' ID is left out of the column list because the database assigns it. Values are concatenated
    ''' as bare numbers without quotes.
    ''' </summary>
    Public Shared Function GetSQL_Insert_FML_TSTimeCardUpdateDetail(ByVal typFML_TSTimeCardUpdateDetail As cls_FML_TSTimeCardUpdateDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_TSTimeCardUpdateDetail
                sSQL = " INSERT INTO [FML_TSTimeCardUpdateDetail] "
                sSQL &= " ( "
                sSQL &= "  [FML_TSTimeCardUpdateID] "
                sSQL &= ", [MFG_TimeCardID] "
                sSQL &= ", [HoursAdded] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .FML_TSTimeCardUpdateID
                sSQL &= ", " & .MFG_TimeCardID
                ' InvariantCulture forces a '.' decimal point. For example, 1.5 becomes "1.5"
                ' rather than "1,5", which would otherwise read as an extra value in the VALUES
                ' list.
                sSQL &= ", " & .HoursAdded.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " ) "
            End With
        Catch ex As Exception
            ' If building the statement fails, the caller receives this logging call instead of a
            ' partial statement, so ExecSQL runs the log call rather than broken SQL.
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Overwrites all three non-key columns of the row whose ID matches. For example, ID 7 ends the
    ''' statement with " WHERE [ID] = 7".
    ''' </summary>
    Public Shared Function GetSQL_Update_FML_TSTimeCardUpdateDetail(ByVal typFML_TSTimeCardUpdateDetail As cls_FML_TSTimeCardUpdateDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typFML_TSTimeCardUpdateDetail
                sSQL = " UPDATE [FML_TSTimeCardUpdateDetail] "
                sSQL &= " SET "
                sSQL &= "  [FML_TSTimeCardUpdateID] = " & .FML_TSTimeCardUpdateID
                sSQL &= ", [MFG_TimeCardID] = " & .MFG_TimeCardID
                sSQL &= ", [HoursAdded] = " & .HoursAdded.ToString(System.Globalization.CultureInfo.InvariantCulture)
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' An object with ID 0, such as one returned after a failed read, produces a WHERE
                ' clause on ID 0.
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' Builds "DELETE [FML_TSTimeCardUpdateDetail] WHERE [ID] = n" from the object's ID.
    ''' </summary>
    Public Shared Function GetSQL_Delete_FML_TSTimeCardUpdateDetail(ByVal typFML_TSTimeCardUpdateDetail As cls_FML_TSTimeCardUpdateDetail, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [FML_TSTimeCardUpdateDetail] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFML_TSTimeCardUpdateDetail.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL

    End Function
    ''' <summary>
    ''' sCondition is appended verbatim, so it must start with a space and its own keyword, such as
    ''' " WHERE ...". The default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_FML_TSTimeCardUpdateDetail(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            '     Setup Sql
            sSQL = " SELECT "
            ' The column names must match the names Populate reads with .Item.
            sSQL &= "  [ID] "
            sSQL &= ", [FML_TSTimeCardUpdateID] "
            sSQL &= ", [MFG_TimeCardID] "
            sSQL &= ", [HoursAdded] "
            sSQL &= " FROM [FML_TSTimeCardUpdateDetail] "
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Turns an ID such as 42 into the clause " WHERE [ID] = 42" and delegates to the clause
    ''' overload.
    ''' </summary>
    Public Shared Function GetFML_TSTimeCardUpdateDetail(ByVal lFML_TSTimeCardUpdateDetailID As Long, ByVal typConnection As clsConnectionVars) As cls_FML_TSTimeCardUpdateDetail
        Dim typObject As New cls_FML_TSTimeCardUpdateDetail
        Try
            typObject = GetFML_TSTimeCardUpdateDetail(" WHERE [ID] = " & lFML_TSTimeCardUpdateDetailID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typObject
    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause. Only the first returned row is used, so a clause that
    ''' matches several rows silently drops the others.
    ''' </summary>
    Public Shared Function GetFML_TSTimeCardUpdateDetail(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_FML_TSTimeCardUpdateDetail
        Dim typObject As New cls_FML_TSTimeCardUpdateDetail
        Try
            Dim sSQL As String = ""
            '     Get sql statement
            sSQL = GetSQL_FML_TSTimeCardUpdateDetail(typConnection, sSearchClause)
            '     Execute sql and return populated project object
            typObject = Populate_FML_TSTimeCardUpdateDetail(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return typObject
    End Function
End Class

''' <summary>
''' Plain field holder for one batch log record; the Date fields default to Date.MinValue until set.
''' </summary>
Public Class cls_FML_TSBatchLog
    Public ID As Long
    Public WarehouseID As Long
    Public WorkCentreID As Long
    Public ShiftID As Long
    Public ShiftStartDate As Date
    Public BatchCardID As Long
    Public CurrentUserID As Long
    Public StartDateTime As Date
    Public EndDateTime As Date
End Class
''' <summary>
''' Plain field holder for a time card update header.
''' </summary>
Public Class cls_FML_TSTimeCardUpdate
    Public ID As Long
    Public WorkCentreID As Long
    Public ShiftID As Long
    Public ShiftStartDate As Date
    Public TimeCardsUpdatedFlag As Integer
End Class
''' <summary>
''' Field holder mapped column-for-column by the methods above. ID is 0 until an insert or a read
''' fills it in.
''' </summary>
Public Class cls_FML_TSTimeCardUpdateDetail
    Public ID As Long
    Public FML_TSTimeCardUpdateID As Long
    Public MFG_TimeCardID As Long
    ''' <summary>
    ''' Stored as Double and written to SQL in invariant-culture format.
    ''' </summary>
    Public HoursAdded As Double
End Class
