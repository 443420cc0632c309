' Reads, writes and edits payment adjustment rows, each tied to a reference by a reference type
' and a reference ID. Shared methods build SQL text for the FMS_PaymentAdjustments table, run it
' through the connection's connector, and map result rows into cls_PaymentAdjustments objects.
' Saving a reference's adjustments deletes all of its rows and reinserts the given list in one
' transaction. A second path serves an editable grid: LoadAdjustmentsToGrid binds a DataView,
' SetTableStyle_Adjustments lays out the columns and wires handlers that look up adjustment types
' and write amounts into the bound rows, and the grid overload of GetPaymentAdjustments turns the
' edited rows back into objects for saving. Errors go to the connection's handler rather than
' being thrown, so callers get default objects, False or empty results instead.
Option Strict Off
Option Explicit On
Imports CommonLibrary
Imports System.Reflection
''' <summary>
''' Most members are Shared and take the connection as a parameter. Only the grid-editing handlers
''' need an instance, because they read the grid and connection that SetTableStyle_Adjustments
''' stored on that instance.
''' </summary>
Public Class clsPaymentAdjustments
    ''' <summary>
    ''' Set by SetTableStyle_Adjustments. No handler in this class reads it; they take the grid from
    ''' the sender instead.
    ''' </summary>
    Private _grdGrid As System.Windows.Forms.DataGrid
    ''' <summary>
    ''' Set by SetTableStyle_Adjustments and used by every instance event handler to report errors
    ''' and to reach parameters. A handler that fires before the style has been set up on this
    ''' instance would find it Nothing.
    ''' </summary>
    Private _typConnection As clsConnectionVars

#Region "PopulateFunctions"
    ''' <summary>
    ''' Maps one row of a dataset into a new cls_PaymentAdjustments. lRow picks the row and defaults
    ''' to the first, which lets GetPaymentAdjustments loop over every row with the same method.
    ''' </summary>
    Public Shared Function Populate_PaymentAdjustments(dtsDataset As DataSet, typConnection As clsConnectionVars,
                                                optional lRow As Long = 0) As cls_PaymentAdjustments

        Dim typPaymentAdjustments As New cls_PaymentAdjustments
        Try
            Dim rdrReader As DataRow
            ' An empty dataset falls through the True case and returns a blank object with default
            ' values. The Error case also returns a blank object after reporting, so callers
            ' cannot tell "no row" from "failed" by the result alone.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False
                    rdrReader = dtsDataset.Tables(0).Rows(lRow)
                    typPaymentAdjustments.ID = rdrReader.Item("ID")
                    typPaymentAdjustments.ReferenceType = rdrReader.Item("ReferenceType")
                    typPaymentAdjustments.ReferenceID = rdrReader.Item("ReferenceID")
                    typPaymentAdjustments.AdjustmentTypeID = rdrReader.Item("AdjustmentTypeID")
                    typPaymentAdjustments.Amount = rdrReader.Item("Amount")
                    ' Additional is cast to DBConnector.YesNoType, so the stored integer must be a
                    ' value that enum accepts.
                    typPaymentAdjustments.Additional = CType(rdrReader.Item("Additional"), DBConnector.YesNoType)
                    ' Code and Description only exist when the query joined the Param table, as
                    ' GetSQL_PaymentAdjustments does. Both are read under the single check on
                    ' Code, so a result that has Code must also have Description.
                    If dtsDataset.Tables(0).Columns.Contains("Code") Then
                        typPaymentAdjustments._AdjustmentTypeCode = rdrReader.Item("Code").ToString
                        typPaymentAdjustments._AdjustmentTypeDesc = rdrReader.Item("Description").ToString
                    End If
                    rdrReader = Nothing
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPaymentAdjustments
    End Function
#End Region

#Region "UpdateFunctions"
    ''' <summary>
    ''' Runs the UPDATE built from the object and returns whether ExecSQL succeeded. On a False
    ''' result, the connector's last error is reported before returning.
    ''' </summary>
    Public Shared Function UpdatePaymentAdjustments(typPaymentAdjustments As cls_PaymentAdjustments,
                                       typConnection As clsConnectionVars) As Boolean
        Dim bUpdated As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_PaymentAdjustments(typPaymentAdjustments, typConnection)
            bUpdated = typConnection.dbcConnector.ExecSQL(sSQL)
            If bUpdated = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bUpdated
    End Function
    ''' <summary>
    ''' Runs a single INSERT built from the object. The object's ID is not used, since the insert
    ''' column list leaves ID out.
    ''' </summary>
    Public Shared Function InsertPaymentAdjustments(typPaymentAdjustments As cls_PaymentAdjustments,
                                        typConnection As clsConnectionVars) As Boolean
        Dim bInserted As Boolean = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Insert_PaymentAdjustments(typPaymentAdjustments, typConnection)
            bInserted = typConnection.dbcConnector.ExecSQL(sSQL)
            If bInserted = False Then
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bInserted
    End Function
    ''' <summary>
    ''' Replaces every adjustment stored for one reference with the given list. The delete and all
    ''' inserts run as one script through ExecTransaction, so either the whole replacement happens
    ''' or none of it does. For example, a list of two items becomes one DELETE and two INSERTs. An
    ''' empty list leaves only the DELETE, which clears the reference.
    ''' </summary>
    Public Shared Function SaveAdjustments(lReferenceID As Long, eReferenceType As ePaymentAdjustmentRefType,
                                    typAdjustments As List(Of cls_PaymentAdjustments),
                                    typConnection As clsConnectionVars, Optional sSQL_ReferenceID As String = "") As Boolean
        Dim bOK As Boolean
        Dim sSQL As String = ""
        Try

            ' If building the script fails, GetSQL_SaveAdjustments returns an empty string, and
            ' that string is still handed to ExecTransaction.
            sSQL &= GetSQL_SaveAdjustments(lReferenceID, eReferenceType, typAdjustments, typConnection, sSQL_ReferenceID)
            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bOK = False
        End Try
        Return bOK
    End Function
#End Region

#Region "GetSQL"
#Region "Insert"
    ''' <summary>
    ''' This function gets the Sql code to Insert a row in the FMS_PaymentAdjustments table
    ''' </summary>
    ''' <param name="typPaymentAdjustments">Object of type cls_PaymentAdjustments class</param>
    ''' <remarks>Values are extracted from the object typPaymentAdjustments</remarks>
    Public Shared Function GetSQL_Insert_PaymentAdjustments(typPaymentAdjustments As cls_PaymentAdjustments,
                                        typConnection As clsConnectionVars, Optional sSQL_ReferenceID As String = "") As String
        ' Values are concatenated straight into the SQL, so each one must already be a number in
        ' SQL form.
        Dim strSQL As String = ""
        Try
            Dim typItem As cls_PaymentAdjustments
            typItem = typPaymentAdjustments
            strSQL = " INSERT INTO [FMS_PaymentAdjustments] "
            strSQL &= " ( "
            strSQL &= "  [ReferenceType] "
            strSQL &= ", [ReferenceID] "
            strSQL &= ", [AdjustmentTypeID] "
            strSQL &= ", [Amount] "
            strSQL &= ", [Additional] "
            strSQL &= " ) "
            strSQL &= " VALUES "
            strSQL &= " ( "
            ' CInt writes the enum as its number rather than its name.
            strSQL &= "  " & CInt(typItem.ReferenceType)
            ' sSQL_ReferenceID lets the caller put arbitrary SQL text in place of the literal ID.
            ' When it is empty, the object's own ReferenceID is used.
            If sSQL_ReferenceID = "" Then
                strSQL &= ", " & typItem.ReferenceID
            Else
                strSQL &= ", " & sSQL_ReferenceID
            End If
            strSQL &= ", " & typItem.AdjustmentTypeID
            ' InvariantCulture always writes a dot as the decimal separator. For example, 12.5
            ' becomes "12.5" even under a culture that would give "12,5", which SQL would misread
            ' as two values.
            strSQL &= ", " & Convert.ToString(typItem.Amount, System.Globalization.CultureInfo.InvariantCulture)
            strSQL &= ", " & typItem.Additional
            strSQL &= " ) "
            typItem = Nothing
        Catch ex As Exception
            ' On failure, the caller gets a harmless EXEC of LogCriticalError naming this method
            ' instead of partial SQL. A batch that includes this text still runs without a syntax
            ' error.
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
#End Region

#Region "Update"
    ''' <summary>
    ''' This function Get the Sql code to Update a row in the FMS_PaymentAdjustments table
    ''' </summary>
    ''' <param name="typPaymentAdjustments">Object of type cls_PaymentAdjustments class</param>
    ''' <remarks>Values are extracted from the object typPaymentAdjustments</remarks>
    Public Shared Function GetSQL_Update_PaymentAdjustments(typPaymentAdjustments As cls_PaymentAdjustments,
                                        typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            Dim typItem As cls_PaymentAdjustments
            typItem = typPaymentAdjustments
            ' Updates every column except ID, matching on the object's ID. An ID of 0 matches no
            ' row, and the statement still succeeds.
            strSQL = " UPDATE [FMS_PaymentAdjustments] "
            strSQL &= " SET "
            strSQL &= "  [ReferenceType] = " & CInt(typItem.ReferenceType)
            strSQL &= ", [ReferenceID] = " & typItem.ReferenceID
            strSQL &= ", [AdjustmentTypeID] = " & typItem.AdjustmentTypeID
            strSQL &= ", [Amount] = " & Convert.ToString(typItem.Amount, System.Globalization.CultureInfo.InvariantCulture)
            strSQL &= ", [Additional] = " & typItem.Additional
            strSQL &= " WHERE "
            strSQL &= " [ID] "
            strSQL &= " = "
            strSQL &= typItem.ID
            typItem = Nothing
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
#End Region

#Region "Delete"
    ''' <summary>
    ''' This function Get the Sql code to Detete a row in the FMS_PaymentAdjustments table
    ''' </summary>
    ''' <param name="typPaymentAdjustments">Object of type cls_PaymentAdjustments class</param>
    ''' <remarks>Values are extracted from the object typPaymentAdjustments</remarks>
    Public Shared Function GetSQL_Delete_PaymentAdjustments(typPaymentAdjustments As cls_PaymentAdjustments,
                                        typConnection As clsConnectionVars) As String
        ' Deletes a single adjustment by its own ID.
        Dim strSQL As String = ""
        Try
            strSQL = " DELETE [FMS_PaymentAdjustments] "
            strSQL &= " WHERE "
            strSQL &= " [ID] = " & typPaymentAdjustments.ID
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function

    ''' <summary>
    ''' Deletes every adjustment for one reference, optionally using the caller's SQL text for the
    ''' reference ID. The trailing vbNewLine separates this statement from whatever is appended
    ''' after it, as in GetSQL_SaveAdjustments.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PaymentAdjustments(lReferenceID As Long, eRefType As ePaymentAdjustmentRefType, typConnection As clsConnectionVars, Optional sSQL_ReferenceID As String = "") As String
        Dim strSQL As String = ""
        Try
            strSQL = "DELETE FROM [FMS_PaymentAdjustments] WHERE ReferenceID = "
            If sSQL_ReferenceID = "" Then
                strSQL &= lReferenceID
            Else
                strSQL &= sSQL_ReferenceID
            End If
            ' Val turns the enum into its number. For example, reference 15 with a type value of 2
            ' gives "DELETE FROM [FMS_PaymentAdjustments] WHERE ReferenceID = 15 AND ReferenceType
            ' = 2".
            strSQL &= " AND ReferenceType = " & Val(eRefType) & vbNewLine
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
#End Region

    ''' <summary>
    ''' This function returns the Sql select code for all records
    ''' </summary>
    ''' <param name="sCondition">sql condition to append to SELECT </param>
    Public Shared Function GetSQL_PaymentAdjustments(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        ' sCondition is appended as-is after the join, so it must begin with WHERE or another
        ' clause keyword. Its columns need the PA. prefix because ID exists in both tables.
        Dim strSQL As String = ""
        Try
            strSQL = " SELECT "
            strSQL &= "  PA.[ID] "
            strSQL &= ", PA.[ReferenceType] "
            strSQL &= ", PA.[ReferenceID] "
            strSQL &= ", PA.[AdjustmentTypeID] "
            strSQL &= ", PA.[Amount] "
            strSQL &= ", PA.[Additional] "
            strSQL &= ", AdjType.[Code] "
            strSQL &= ", AdjType.[Description] "
            ' The type's numeric fields are renamed GLLocationID and GLAccountID so they bind to
            ' the hidden grid columns of the same names.
            strSQL &= ", AdjType.[Numfield1] AS GLLocationID "
            strSQL &= ", AdjType.[Numfield2] AS GLAccountID "
            strSQL &= " FROM [FMS_PaymentAdjustments] AS PA "
            ' A LEFT JOIN keeps adjustments whose type has no Param row; those come back with Code
            ' and Description as NULL.
            strSQL &= " LEFT JOIN [Param] AS AdjType ON AdjType.ID = PA.AdjustmentTypeID "
            strSQL &= sCondition
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return strSQL
    End Function
    ''' <summary>
    ''' Returns the grand total plus the split between additional and normal amounts in one row. For
    ''' example, rows of 10 with Additional = 1 and 5 with Additional = 0 give Amount 15,
    ''' AdditionalAdj 10 and NormalAdj 5. With no matching rows, every Sum is NULL.
    ''' </summary>
    Friend Shared Function GetSQL_Total_Adjustments(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL &= "   Sum(Amount) AS Amount "
            sSQL &= " , Sum(CASE WHEN Additional = 1 THEN "
            sSQL &= "       Amount "
            sSQL &= "   ELSE "
            sSQL &= "       0 "
            sSQL &= "   END) AS AdditionalAdj "
            sSQL &= " , Sum(CASE WHEN Additional = 1 THEN "
            sSQL &= "       0 "
            sSQL &= "   ELSE "
            sSQL &= "       Amount "
            sSQL &= "   END) AS NormalAdj "
            sSQL &= " FROM [FMS_PaymentAdjustments] "
            ' No table alias is used here, so the condition must use bare column names.
            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "GetAllData"
    ''' <summary>
    ''' Builds the delete-then-insert script that SaveAdjustments runs. Each item's ReferenceID is
    ''' overwritten with the target reference before its INSERT is built, so items read from the
    ''' grid (which have no ReferenceID) are attached to lReferenceID.
    ''' </summary>
    Public Shared Function GetSQL_SaveAdjustments(lReferenceID As Long, eReferenceType As ePaymentAdjustmentRefType,
                                typAdjustments As List(Of cls_PaymentAdjustments),
                                typConnection As clsConnectionVars, Optional sSQL_ReferenceID As String = "") As String
        Dim sSQL As String = ""
        Try
            Dim sAllSQL As String
            Dim typAdj As cls_PaymentAdjustments

            sAllSQL = ""
            sAllSQL = GetSQL_Delete_PaymentAdjustments(lReferenceID, eReferenceType, typConnection, sSQL_ReferenceID) & vbNewLine & vbNewLine
            For Each typAdj In typAdjustments
                typAdj.ReferenceID = CStr(lReferenceID & vbNewLine)
                ' The same sSQL_ReferenceID is passed to each INSERT, so when it is given, it
                ' overrides the ReferenceID set just above.
                sAllSQL &= GetSQL_Insert_PaymentAdjustments(typAdj, typConnection, sSQL_ReferenceID) & vbNewLine & vbNewLine
            Next
            sSQL = sAllSQL
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function
#End Region

#Region "GetData"
    ''' <summary>
    ''' Looks up one adjustment by ID. A missing ID gives a blank object, since
    ''' Populate_PaymentAdjustments returns one for an empty dataset.
    ''' </summary>
    Public Shared Function GetPaymentAdjustments(lPaymentAdjustmentsID As Long, typConnection As clsConnectionVars) As cls_PaymentAdjustments
        Dim typPaymentAdjustments As New cls_PaymentAdjustments
        Try
            typPaymentAdjustments = GetPaymentAdjustments(" WHERE PA.[ID] = " & lPaymentAdjustmentsID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPaymentAdjustments
    End Function
    ''' <summary>
    ''' Runs the joined select with the caller's clause and maps only the first row. Any further
    ''' matches are ignored.
    ''' </summary>
    Public Shared Function GetPaymentAdjustments(sSearchClause As String,
                                      typConnection As clsConnectionVars) As cls_PaymentAdjustments
        Dim typPaymentAdjustments As New cls_PaymentAdjustments
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_PaymentAdjustments(typConnection, sSearchClause)
            typPaymentAdjustments = Populate_PaymentAdjustments(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typPaymentAdjustments
    End Function
    ''' <summary>
    ''' Returns every adjustment for one reference as a list. The list is empty when nothing matches
    ''' or when the query fails, because the result is only replaced after the Select completes.
    ''' </summary>
    Public Shared Function GetPaymentAdjustments(lReferenceID As Long, eRefType As ePaymentAdjustmentRefType, typConnection As clsConnectionVars) As List(Of cls_PaymentAdjustments)
        Dim typAdjustment As New List(Of cls_PaymentAdjustments)
        Dim typPaymentAdjustments As List(Of cls_PaymentAdjustments)
        Dim typPaymentAdjustment As cls_PaymentAdjustments
        Dim dtsData As DataSet
        Dim lCount As Long
        Dim sSQL As String = ""
        Dim sWhere As String

        Try
            typPaymentAdjustments = New List(Of cls_PaymentAdjustments)
            ' PA. prefixes are needed because the joined Param table also has columns such as ID.
            sWhere = " WHERE PA.ReferenceID = " & lReferenceID & " AND PA.ReferenceType = " & Val(eRefType)
            sSQL = GetSQL_PaymentAdjustments(typConnection, sWhere)
            dtsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsData)
                Case DBConnector.TrueFalseErrorType.True

                Case DBConnector.TrueFalseErrorType.False
                    For lCount = 0 To dtsData.Tables(0).Rows.Count - 1
                        ' Populate_PaymentAdjustments re-checks the dataset for emptiness on each
                        ' call, then reads row lCount.
                        typPaymentAdjustment = Populate_PaymentAdjustments(dtsData, typConnection, lCount)
                        typPaymentAdjustments.Add(typPaymentAdjustment)
                    Next
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
            End Select
            typAdjustment = typPaymentAdjustments
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAdjustment
    End Function

    ''' <summary>
    ''' Converts the rows of the grid's bound DataView back into objects for saving. ID and
    ''' ReferenceID are left unset, since SaveAdjustments deletes the old rows and sets the
    ''' reference itself.
    ''' </summary>
    Public Shared Function GetPaymentAdjustments(grdGrid As ICSGrid.StdGrid, eReferenceType As ePaymentAdjustmentRefType, typConnection As clsConnectionVars) As List(Of cls_PaymentAdjustments)
        Dim typAdjustments As New List(Of cls_PaymentAdjustments)
        Try

            Dim dtvSource As DataView = CType(grdGrid.DataSource, DataView)
            ' A grid with no DataView bound gives an empty list rather than an error.
            If IsNothing(dtvSource) Then Return typAdjustments
            Dim typNewAdjustments As New List(Of cls_PaymentAdjustments)
            With grdGrid
                Dim typPaymentAdjustment As cls_PaymentAdjustments
                For lCount = 0 To dtvSource.Count - 1
                    ' Rows with no chosen type are skipped. Val of a blank or DBNull text is 0, so
                    ' rows where the user never picked a type, or where the code was cleared, are
                    ' not saved.
                    If Val(dtvSource(lCount)("AdjustmentTypeID").ToString) > 0 Then
                        typPaymentAdjustment = New cls_PaymentAdjustments()
                        typPaymentAdjustment.ReferenceType = eReferenceType
                        typPaymentAdjustment.AdjustmentTypeID = Val(dtvSource(lCount)("AdjustmentTypeID").ToString)
                        ' Val parses with a dot as the decimal separator and stops at the first
                        ' character it cannot read. "12.50" gives 12.5.
                        typPaymentAdjustment.Amount = Val(dtvSource(lCount)("Amount").ToString)
                        ' The cast throws on DBNull, which sends the whole call to the Catch and
                        ' returns an empty list, so every kept row needs a value in Additional.
                        typPaymentAdjustment.Additional = CType(dtvSource(lCount)("Additional"), DBConnector.YesNoType)
                        typNewAdjustments.Add(typPaymentAdjustment)
                    End If
                Next
            End With
            typAdjustments = typNewAdjustments
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typAdjustments
    End Function
    ''' <summary>
    ''' Returns the stored totals for one reference through the three ByRef arguments. They are only
    ''' assigned when at least one matching row exists, so callers must set them before calling.
    ''' </summary>
    Public Shared Sub GetTotalPaymentAdjustments(lReferenceID As Long, eReferenceType As ePaymentAdjustmentRefType, ByRef decTotalAdjustments As Decimal, ByRef decAdditionalAdj As Decimal,
                                            ByRef decNormalAdj As Decimal, typConnection As clsConnectionVars)
        Try
            Dim sSQL As String = ""
            Dim sWhere As String = ""
            ' No alias here, because GetSQL_Total_Adjustments selects from the table without one.
            sWhere &= " WHERE [ReferenceType] = " & CInt(eReferenceType)
            sWhere &= " AND [ReferenceID] = " & lReferenceID
            sSQL = GetSQL_Total_Adjustments(typConnection, sWhere)
            With typConnection.dbcConnector
                Dim dtsData As DataSet = .GetDataSet(sSQL)
                Select Case .DatasetIsEmpty(dtsData)
                    Case DBConnector.TrueFalseErrorType.False
                        Dim dtbTotals As DataTable = dtsData.Tables(0)
                        ' Sum over no rows comes back as one row of NULLs rather than an empty
                        ' set. This check keeps those NULLs from being converted into the Decimal
                        ' arguments.
                        If Not IsDBNull(dtbTotals.Rows(0)("Amount")) Then
                            decTotalAdjustments = dtbTotals.Rows(0)("Amount")
                            decAdditionalAdj = dtbTotals.Rows(0)("AdditionalAdj")
                            decNormalAdj = dtbTotals.Rows(0)("NormalAdj")
                        End If
                        dtbTotals = Nothing
                    Case DBConnector.TrueFalseErrorType.True

                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, .GetErrorException(), MsgBoxStyle.Critical)
                        Exit Sub
                End Select
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Exit Sub
        End Try
    End Sub
#End Region

#Region "Other Functions"
    ''' <summary>
    ''' Builds the grid's column layout once and hooks the editing handlers to it. It returns False
    ''' without changes when the grid already has a table style, which keeps columns and handlers
    ''' from being added twice. The grid and connection are kept in this instance's fields for the
    ''' handlers.
    ''' </summary>
    Public Function SetTableStyle_Adjustments(grdGrid As ICSGrid.StdGrid, ValueChangedHandler As EventHandler,
    AdditionalChangedHandler As ICSGrid.DataGridBoolColEventHandler, bUseAdditional As Boolean, typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            If grdGrid.TableStyles.Count > 0 Then Return False
            _grdGrid = grdGrid
            _typConnection = typConnection
            Dim tblList As DataGridTableStyle = New DataGridTableStyle
            ' The style applies only to a bound table named "Table", which is the name
            ' GetInitialisedDataview gives its table.
            tblList.MappingName = "Table"
            tblList.RowHeadersVisible = False
            'ID 
            Dim ADJUSTMENTID As New DataGridTextBoxColumn
            Dim ADJUSTMENTTYPEID As New DataGridTextBoxColumn
            'Code and Description
            Dim ADJUSTMENTTYPECODE As New ICSGrid.DataGridTextColumn
            Dim ADJUSTMENTTYPEDESC As New ICSGrid.DataGridSelectFullRow
            'Amount
            Dim AMOUNT As New ICSGrid.DataGridTextColumn
            'Location and Account ID
            Dim GLLOCATIONID As New DataGridTextBoxColumn
            Dim GLACCOUNTID As New DataGridTextBoxColumn
            'Additional
            Dim ADDITIONAL_ADJ As New ICSGrid.DataGridBoolCol
            Dim ADDITIONAL_ADJ_Null As New DataGridTextBoxColumn

            ' Columns given a width of 0 and no header stay bound but are hidden from the user.
            gcmlFunction.SetGridCol(ADJUSTMENTID, "ID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(ADJUSTMENTTYPEID, "AdjustmentTypeID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(ADJUSTMENTTYPECODE, "Code", "Code", 60, HorizontalAlignment.Left, "", 1)
            ' Gives the code column the colour used for fields that open a browse lookup.
            ADJUSTMENTTYPECODE.TextBox.BackColor = clsSystemColour.GetBrowseFieldColour(typConnection)
            gcmlFunction.SetGridCol(ADJUSTMENTTYPEDESC, "Description", "Description", 120, HorizontalAlignment.Left, "", 1)
            ADJUSTMENTTYPEDESC.ReadOnly = True
            gcmlFunction.SetGridCol(AMOUNT, "Amount", "Amount", 75, HorizontalAlignment.Right, "", 1)
            AMOUNT.Format = typConnection.chlHandler.Language.Formats("Currency")
            ' When additional adjustments are not used, Additional is still bound through a hidden
            ' text column. This keeps a column for that name in the style even though it cannot be
            ' edited.
            If bUseAdditional Then
                gcmlFunction.SetGridCol(ADDITIONAL_ADJ, "Additional", "Add'nl", 45, HorizontalAlignment.Left, "", 1)
            Else
                gcmlFunction.SetGridCol(ADDITIONAL_ADJ_Null, "Additional", "", 0, HorizontalAlignment.Left, "", 1)
            End If
            gcmlFunction.SetGridCol(GLLOCATIONID, "GLLocationID", "", 0, HorizontalAlignment.Left, "", 1)
            gcmlFunction.SetGridCol(GLACCOUNTID, "GLAccountID", "", 0, HorizontalAlignment.Left, "", 1)

            ' The code column takes a lookup key press through AdjustmentType_Keydown and
            ' validates typed codes through AdjustmentType_ValueChanged.
            AddHandler ADJUSTMENTTYPECODE.TextBox.KeyDown, AddressOf AdjustmentType_Keydown
            AddHandler ADJUSTMENTTYPECODE.ValueChanged, AddressOf AdjustmentType_ValueChanged
            ' Every keystroke in the amount box is written back to the row, while the caller's
            ' handler only runs when the box loses focus.
            AddHandler AMOUNT.TextBox.TextChanged, AddressOf AdjustmentAmount_Changed
            AddHandler AMOUNT.TextBox.LostFocus, ValueChangedHandler
            If bUseAdditional Then AddHandler ADDITIONAL_ADJ.ValueChanged, AdditionalChangedHandler

            ' The order in which columns are added is their order in the grid.
            With tblList.GridColumnStyles
                .Add(ADJUSTMENTID)
                .Add(ADJUSTMENTTYPEID)
                .Add(ADJUSTMENTTYPECODE)
                .Add(ADJUSTMENTTYPEDESC)
                .Add(AMOUNT)
                If bUseAdditional Then
                    .Add(ADDITIONAL_ADJ)
                Else
                    .Add(ADDITIONAL_ADJ_Null)
                End If
                .Add(GLLOCATIONID)
                .Add(GLACCOUNTID)
            End With
            grdGrid.TableStyles.Add(tblList)
            bSuccess = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function
    ''' <summary>
    ''' Writes the amount being typed straight into the current row's Amount cell, creating the row
    ''' first if it does not yet exist in the table.
    ''' </summary>
    Private Sub AdjustmentAmount_Changed(sender As Object, e As EventArgs)
        Try
            Dim txtAmount As TextBox = CType(sender, TextBox)
            Dim grdGrid As ICSGrid.StdGrid = CType(txtAmount.Parent, ICSGrid.StdGrid)

            Dim dtvSource As DataView = CType(grdGrid.DataSource, DataView)
            ' With no rows at all, a blank row is added so the typed amount has somewhere to land.
            If dtvSource.Count = 0 Then
                dtvSource.Table.Rows.Add(dtvSource.Table.NewRow)
            ElseIf dtvSource.Item(grdGrid.CurrentRowIndex).Row.RowState = DataRowState.Detached Then
                dtvSource.Table.Rows.Add(dtvSource.Item(grdGrid.CurrentRowIndex).Row)
            End If
            With grdGrid
                If .CurrentRowIndex < 0 Then Exit Sub
                Dim iRow As Integer = .CurrentRowIndex
                ' The typed text goes through gcmlFunction.GetValue with -1 before being stored as
                ' a Decimal.
                Dim decAmount As Decimal = gcmlFunction.GetValue(txtAmount.Text, -1)
                .Item(iRow, .ColIndex("Amount")) = decAmount
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Sums the amounts currently in the grid into a total and a split between additional and
    ''' normal. All three outputs are reset to zero first. For example, a row of 10 with Additional
    ''' -1 and a row of 5 with Additional 0 give 15, 10 and 5.
    ''' </summary>
    Public Shared Function GetTotalAdjustmentsAmount(grdGrid As ICSGrid.StdGrid,
            ByRef decAdjTotal As Decimal, ByRef decAdjAdditional As Decimal, ByRef decAdjNormal As Decimal, typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            decAdjTotal = 0
            decAdjAdditional = 0
            decAdjNormal = 0
            With grdGrid
                For lRow As Integer = 0 To .Rows_Count - 1
                    decAdjTotal += gcmlFunction.RoundNumber(Val(.Item(lRow, .ColIndex("Amount")).ToString), -1)
                    ' Only rows whose Additional cell evaluates to -1 count as additional; any
                    ' other value counts as normal. Each amount is rounded by
                    ' gcmlFunction.RoundNumber with -1 before it is added, the same way in both
                    ' branches.
                    If Val(.Item(lRow, .ColIndex("Additional"))) = -1 Then
                        decAdjAdditional += gcmlFunction.RoundNumber(Val(.Item(lRow, .ColIndex("Amount")).ToString), -1)
                    Else
                        decAdjNormal += gcmlFunction.RoundNumber(Val(.Item(lRow, .ColIndex("Amount")).ToString), -1)
                    End If
                Next
            End With
            bSuccess = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            bSuccess = False
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' When the browse key is pressed in the code box, opens a lookup on the ADJUSTMENTTYPE
    ''' parameter list, seeded with the text typed so far. The chosen type is then written into the
    ''' current row.
    ''' </summary>
    Private Sub AdjustmentType_Keydown(txtTaxCode As TextBox, e As KeyEventArgs)
        Try
            Dim grdGrid As ICSGrid.StdGrid = CType(txtTaxCode.Parent, ICSGrid.StdGrid)
            ' A read-only grid ignores the key, so no lookup is opened.
            If grdGrid.ReadOnly Then Exit Sub
            Dim brwBrowse As AdvancedTextBox.AdvancedTextBox = New AdvancedTextBox.AdvancedTextBox
            Dim cltColumn As ICSGrid.DataGridTextColumn = CType(grdGrid.TableStyles(0).GridColumnStyles.Item("Code"), ICSGrid.DataGridTextColumn)
            If clsCommonFunctions.IsBrowseKeyPressed(e, _typConnection) Then
                With brwBrowse
                    .CentralHandler = _typConnection.chlHandler
                    .MenuName = ""
                    .ParamName = "ADJUSTMENTTYPE"
                    .Code = ""
                    .Text = txtTaxCode.Text
                    .LookupCode(True)
                    ' An ID above 0 means a type was picked. The code replaces the typed text, the
                    ' caret moves to the end, and the column's LastValue records the code.
                    If .ID > 0 Then
                        txtTaxCode.Text = brwBrowse.Code
                        txtTaxCode.SelectionStart = txtTaxCode.Text.Length
                        cltColumn.LastValue = .Code
                    Else
                        cltColumn.LastValue = ""
                    End If
                    ' This runs whether or not a type was picked, so the row is always refilled
                    ' from the lookup's ID.
                    SetAdjustmentToGrid(.ID, grdGrid)
                End With
            End If
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Validates a code typed into the code column by an exact lookup. It clears the row's code and
    ''' description first, so an unmatched or blank code leaves them empty.
    ''' </summary>
    Private Sub AdjustmentType_ValueChanged(sender As ICSGrid.DataGridTextColumn, e As EventArgs)
        Try
            Dim grdGrid As ICSGrid.StdGrid = CType(sender.DataGridTableStyle.DataGrid, ICSGrid.StdGrid)
            If grdGrid.ReadOnly Then Exit Sub
            Dim txtMyText As TextBox = CType(sender, DataGridTextBoxColumn).TextBox
            Dim brwBrowse As AdvancedTextBox.AdvancedTextBox = New AdvancedTextBox.AdvancedTextBox
            ClearInformationOnGrid(grdGrid, grdGrid.CurrentRowIndex)
            ' Blank text stops after the clear, so no lookup is made for an empty code.
            If txtMyText.Text.ToString.Trim = "" Then
                Exit Sub
            End If
            With brwBrowse
                .CentralHandler = _typConnection.chlHandler
                .MenuName = ""
                .ParamName = "ADJUSTMENTTYPE"
                .Text = txtMyText.Text.ToString
                .AlwaysExactMatch = True
                .LookupCode(False)
                If .ID > 0 Then
                    txtMyText.Text = brwBrowse.Code
                    txtMyText.SelectionStart = txtMyText.Text.Length
                Else
                    ClearInformationOnGrid(grdGrid, grdGrid.CurrentRowIndex)
                End If
                ' As in the key handler, the row is refilled from the lookup's ID whether or not a
                ' match was found.
                SetAdjustmentToGrid(.ID, grdGrid)
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Blanks Code and Description in the grid's current row. AdjustmentTypeID is left as it was.
    ''' </summary>
    Private Sub ClearInformationOnGrid(ByRef grdGrid As ICSGrid.StdGrid, iRow As Integer)
        Try
            With grdGrid
                .Item(.CurrentRowIndex, .ColIndex("Code")) = ""
                .Item(.CurrentRowIndex, .ColIndex("Description")) = ""
            End With
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Fetches the ADJUSTMENTTYPE parameter with the given ID and copies its ID, code and
    ''' description into the current row. The stored AdjustmentTypeID is what decides whether a row
    ''' is saved later.
    ''' </summary>
    Private Sub SetAdjustmentToGrid(lAdjustmentTypeID As Long, ByRef grdGrid As ICSGrid.StdGrid)
        Try
            Dim typParam As ManageParameters.cls_Param = _typConnection.prmParameters.GetParamClass("ADJUSTMENTTYPE", lAdjustmentTypeID)
            grdGrid.Item(grdGrid.CurrentRowIndex, grdGrid.ColIndex("AdjustmentTypeID")) = typParam.ID
            grdGrid.Item(grdGrid.CurrentRowIndex, grdGrid.ColIndex("Code")) = typParam.Code
            grdGrid.Item(grdGrid.CurrentRowIndex, grdGrid.ColIndex("Description")) = typParam.Description
        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub
    ''' <summary>
    ''' Binds the adjustments of one reference to the grid. A reference ID below 1 gets an empty
    ''' view with the expected columns, so a new, unsaved reference can still take input.
    ''' </summary>
    Public Shared Function LoadAdjustmentsToGrid(ByRef grdGrid As ICSGrid.StdGrid, lRefID As Long, eType As ePaymentAdjustmentRefType, typConnection As clsConnectionVars) As Boolean
        Dim bSuccess As Boolean = False
        Try
            If lRefID < 1 Then
                grdGrid.DataSource = GetInitialisedDataview(typConnection)
                Return True
            End If

            Dim sSQL As String = ""
            Dim dtsAdjustments As DataSet
            Dim sWhereClause As String = ""
            sWhereClause = " WHERE PA.ReferenceID = " & lRefID & " AND PA.ReferenceType = " & Val(eType)
            sSQL = GetSQL_PaymentAdjustments(typConnection, sWhereClause)
            dtsAdjustments = typConnection.dbcConnector.GetDataSet(sSQL)
            ' Only a failed query falls back to the empty view. An empty result still binds the
            ' query's own dataset, which carries the selected columns.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsAdjustments) = DBConnector.TrueFalseErrorType.Error Then
                grdGrid.DataSource = GetInitialisedDataview(typConnection)
            Else
                ' gcmlFunction.SetDefault is applied to the loaded dataset before it is bound.
                gcmlFunction.SetDefault(dtsAdjustments, "")
                grdGrid.DataSource = New DataView(dtsAdjustments.Tables(0))
            End If
            bSuccess = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds an empty DataView whose table is named "Table" and has the columns the grid style and
    ''' the save path read, so an empty grid behaves like one loaded from the database.
    ''' </summary>
    Public Shared Function GetInitialisedDataview(typConnection As clsConnectionVars) As DataView
        Dim dtsAdjustment As New DataSet
        Try
            If dtsAdjustment.Tables("Table") Is Nothing Then dtsAdjustment.Tables.Add("Table")
            With dtsAdjustment.Tables("Table").Columns
                .Add("ID", GetType(Long))
                .Add("AdjustmentTypeID", GetType(Long))
                .Add("Code", GetType(String))
                .Add("Description", GetType(String))
                .Add("Amount", GetType(Decimal))
                ' Additional is an Integer here so it can hold the same values the loaded data
                ' does.
                .Add("Additional", GetType(Integer))
            End With
            gcmlFunction.SetDefault(dtsAdjustment, "Table")
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try


        ' The view wraps the first table of the new dataset, the one named "Table" above.
        Return New DataView(dtsAdjustment.Tables(0))
    End Function
#End Region

End Class
