' Maps rows of the FormsReportFormat table to and from cls_FormsReportFormat objects, building
' SELECT, INSERT, UPDATE and DELETE text and running it through the connector held in the shared
' connection vars. Reads flow from GetFormsReportFormat through GetSQL_FormsReportFormat and
' GetDataSet into the dataset overload of Populate_FormsReportFormat, which hands one DataRow to
' the row overload. Writes build text with the GetSQL_ builders and run it either one statement at
' a time with ExecSQL or as a single transaction in SaveReportLinks. Each public method catches
' its own exceptions, passes them to chlHandler.Err_Handler and returns a fallback value instead
' of rethrowing.
Imports DBConnector
Imports DBConnector.clsDBConnector
Imports CentralHandlerLibrary.Handler
Public Class clsFormsReportFormat

    ''' <summary>
    ''' Set once by the constructor and read by every method: dbcConnector runs the SQL and reports
    ''' failures, and chlHandler receives errors and supplies the current UserID stamped into
    ''' inserts and updates.
    ''' </summary>
    Private _typConnection As clsConnectionVars

#Region "Constructors"
    ''' <summary>
    ''' Must be called with usable connection vars, because the catch block also reads
    ''' typConnection.chlHandler.
    ''' </summary>
    Public Sub New(typConnection As clsConnectionVars)
        Try
            _typConnection = typConnection

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' Returns a new, unfilled object unless the dataset check gives False, in which case row lRow
    ''' of the first table is mapped. CInt(lRow) throws for values outside the Int32 range, and
    ''' Rows(...) throws for an index past the last row; both are caught, so the caller gets the
    ''' blank object.
    ''' </summary>
    Public Function Populate_FormsReportFormat(dtsDataset As DataSet, Optional lRow As Long = 0) As cls_FormsReportFormat
        Dim typFormsReportFormat As cls_FormsReportFormat = New cls_FormsReportFormat

        Try
            ' A failed query is reported; an empty one gives a blank object.
            Dim tfeIsEmpty As TrueFalseErrorType = _typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
            If tfeIsEmpty = TrueFalseErrorType.Error Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf tfeIsEmpty = TrueFalseErrorType.False Then
                typFormsReportFormat = Me.Populate_FormsReportFormat(dtsDataset.Tables(0).Rows(CInt(lRow)))
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return typFormsReportFormat
    End Function

    ''' <summary>
    ''' Columns are read by name, so the SELECT built by GetSQL_FormsReportFormat must return every
    ''' one of them. An exception part way through, such as a missing column or a null in a non-date
    ''' field, is caught, and the object comes back filled only up to that field.
    ''' </summary>
    Public Function Populate_FormsReportFormat(drRow As DataRow) As cls_FormsReportFormat
        Dim typFormsReportFormat As cls_FormsReportFormat = New cls_FormsReportFormat

        Try
            With drRow
                ' Primary Key
                typFormsReportFormat.ID = .Item("ID")
                typFormsReportFormat.SystemModuleID = .Item("SystemModuleID")
                typFormsReportFormat.ReportItemID = .Item("ReportItemID")
                typFormsReportFormat.UseReportFormatID = .Item("UseReportFormatID")
                typFormsReportFormat.DWZFormID = .Item("DWZFormID")
                typFormsReportFormat.DefaultOutputTypeID = .Item("DefaultOutputTypeID")
                typFormsReportFormat.FormOverrideID = .Item("FormOverrideID")
                typFormsReportFormat.CreatedByID = .Item("CreatedByID")
                typFormsReportFormat.UpdatedByID = .Item("UpdatedByID")
                ' Only the two date columns are checked for DBNull; when they are null, the object
                ' keeps whatever values a new instance holds.
                If Not IsDBNull(.Item("DateCreated")) Then
                    typFormsReportFormat.DateCreated = .Item("DateCreated")
                End If
                If Not IsDBNull(.Item("DateUpdated")) Then
                    typFormsReportFormat.DateUpdated = .Item("DateUpdated")
                End If
                ' The stored value is first converted to an integer, then cast to the YesNoType
                ' enum; for example, 1 becomes the enum member whose value is 1.
                typFormsReportFormat.Active = CType(CInt(.Item("Active")), YesNoType)

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return typFormsReportFormat
    End Function

    ''' <summary>
    ''' Returns True only when ExecSQL reports success; on a False result, the connector's last
    ''' exception is passed to the error handler.
    ''' </summary>
    Public Function UpdateFormsReportFormat(typFormsReportFormat As cls_FormsReportFormat) As Boolean
        Dim blnOK As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Update_FormsReportFormat(typFormsReportFormat)
            blnOK = _typConnection.dbcConnector.ExecSQL(sSQL)

            If Not blnOK Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return blnOK
    End Function

    ''' <summary>
    ''' Works like UpdateFormsReportFormat, but with INSERT text, so the object's ID is ignored.
    ''' </summary>
    Public Function InsertFormsReportFormat(typFormsReportFormat As cls_FormsReportFormat) As Boolean
        Dim blnOK As Boolean = False

        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_FormsReportFormat(typFormsReportFormat)
            blnOK = _typConnection.dbcConnector.ExecSQL(sSQL)

            If Not blnOK Then
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return blnOK
    End Function

#Region "SQL"

    ''' <summary>
    ''' ID is not in the column list, so the database supplies it; the values are written as
    ''' unquoted numbers in the same order as the columns.
    ''' </summary>
    Public Function GetSQL_Insert_FormsReportFormat(typFormsReportFormat As cls_FormsReportFormat) As String
        Dim sSQL As String = ""

        Try
            With typFormsReportFormat

                sSQL = " INSERT INTO [FormsReportFormat] "
                sSQL &= " ( "
                sSQL &= "  [SystemModuleID] "
                sSQL &= ", [ReportItemID] "
                sSQL &= ", [UseReportFormatID] "
                sSQL &= ", [DWZFormID] "
                sSQL &= ", [DefaultOutputTypeID] "
                sSQL &= ", [FormOverrideID] "
                sSQL &= ", [CreatedByID] "
                sSQL &= ", [UpdatedByID] "
                sSQL &= ", [DateCreated] "
                sSQL &= ", [DateUpdated] "
                sSQL &= ", [Active] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "  " & .SystemModuleID.ToString
                sSQL &= ", " & .ReportItemID.ToString
                sSQL &= ", " & .UseReportFormatID.ToString
                sSQL &= ", " & .DWZFormID.ToString
                sSQL &= ", " & .DefaultOutputTypeID.ToString
                sSQL &= ", " & .FormOverrideID.ToString
                ' CreatedByID comes from the handler's current user, not from the object, while
                ' UpdatedByID is taken from the object as it stands.
                sSQL &= ", " & _typConnection.chlHandler.UserID.ToString
                sSQL &= ", " & .UpdatedByID.ToString
                ' Both dates come from the server clock through GETDATE(), so any dates held on
                ' the object are not written.
                sSQL &= ", GETDATE() "
                sSQL &= ", GETDATE() "
                sSQL &= ", " & CType(.Active, Integer).ToString
                sSQL &= " ) "

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL

    End Function

    ''' <summary>
    ''' CreatedByID and DateCreated are left out of the SET list, so an update never changes who
    ''' created the row or when.
    ''' </summary>
    Public Function GetSQL_Update_FormsReportFormat(typFormsReportFormat As cls_FormsReportFormat) As String
        Dim sSQL As String = ""

        Try
            With typFormsReportFormat

                sSQL = " UPDATE [FormsReportFormat] "
                sSQL &= " SET "
                sSQL &= "  [SystemModuleID] = " & .SystemModuleID.ToString
                sSQL &= ", [ReportItemID] = " & .ReportItemID.ToString
                sSQL &= ", [UseReportFormatID] = " & .UseReportFormatID.ToString
                sSQL &= ", [DWZFormID] = " & .DWZFormID.ToString
                sSQL &= ", [DefaultOutputTypeID] = " & .DefaultOutputTypeID.ToString
                sSQL &= ", [FormOverrideID] = " & .FormOverrideID.ToString
                ' The updater is always the handler's current user and the time is the server's,
                ' regardless of the object's UpdatedByID and DateUpdated.
                sSQL &= ", [UpdatedByID] = " & _typConnection.chlHandler.UserID.ToString
                sSQL &= ", [DateUpdated] = GETDATE() "
                sSQL &= ", [Active] = " & CType(.Active, Integer).ToString
                sSQL &= " WHERE "
                sSQL &= " [ID] "
                sSQL &= " = "
                ' The row is matched on the object's ID alone; for example, an ID of 7 ends the
                ' text with "WHERE [ID] = 7".
                sSQL &= .ID.ToString

            End With

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function


    ''' <summary>
    ''' Only builds the DELETE text for the object's ID; running it is left to the caller.
    ''' </summary>
    Public Function GetSQL_Delete_FormsReportFormat(typFormsReportFormat As cls_FormsReportFormat) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [FormsReportFormat] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFormsReportFormat.ID

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended directly after the table name with no space added, so it must start
    ''' with a space and a keyword such as " WHERE ...". An empty condition selects every row.
    ''' </summary>
    Public Function GetSQL_FormsReportFormat(Optional sCondition As String = "") As String
        Dim sSQL As String = ""

        Try

            sSQL = " SELECT "
            sSQL &= "  [ID] "
            sSQL &= ", [SystemModuleID] "
            sSQL &= ", [ReportItemID] "
            sSQL &= ", [UseReportFormatID] "
            sSQL &= ", [DWZFormID] "
            sSQL &= ", [DefaultOutputTypeID] "
            sSQL &= ", [FormOverrideID] "
            sSQL &= ", [CreatedByID] "
            sSQL &= ", [UpdatedByID] "
            sSQL &= ", [DateCreated] "
            sSQL &= ", [DateUpdated] "
            sSQL &= ", [Active] "
            sSQL &= " FROM [FormsReportFormat] "
            sSQL &= sCondition

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return sSQL

    End Function
#End Region

#Region "Get Data"

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and uses the string overload; an ID of 5 gives " WHERE [ID] =
    ''' 5".
    ''' </summary>
    Public Function GetFormsReportFormat(lFormsReportFormatID As Long) As cls_FormsReportFormat
        Dim typFormsReportFormat As cls_FormsReportFormat = New cls_FormsReportFormat

        Try
            typFormsReportFormat = GetFormsReportFormat(" WHERE [ID] = " & lFormsReportFormatID)

        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try


        Return typFormsReportFormat
    End Function

    ''' <summary>
    ''' No ORDER BY is added, so when several rows match, the one returned is whichever the database
    ''' puts first.
    ''' </summary>
    Public Function GetFormsReportFormat(sSearchClause As String) As cls_FormsReportFormat
        Dim typFormsReportFormat As New cls_FormsReportFormat

        Try
            Dim sSQL As String = ""
            Dim dtsDataset As DataSet

            sSQL = Me.GetSQL_FormsReportFormat(sSearchClause)
            dtsDataset = _typConnection.dbcConnector.GetDataSet(sSQL)

            ' Only row 0 is mapped. An empty result gives a new, unfilled object, so a caller can
            ' check for a zero ID to detect that nothing was found.
            typFormsReportFormat = Me.Populate_FormsReportFormat(dtsDataset, 0)


        Catch ex As Exception
            _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typFormsReportFormat
    End Function
#End Region

    ''' <summary>
    ''' Collects one INSERT or UPDATE per modified link and runs them all as one transaction.
    ''' Returns False for a Nothing list, and True without touching the database when nothing is
    ''' modified.
    ''' </summary>
    Public Function SaveReportLinks(lstReportLinks As List(Of cls_FormsReportFormat)) As Boolean
        Dim blnOK As Boolean = False

        Try
            Dim sSQL As String = String.Empty
            ' A separate instance sharing this connection generates each statement's text.
            Dim clsReportLinks As New DBStructure.clsFormsReportFormat(Me._typConnection)

            If lstReportLinks IsNot Nothing Then

                For Each rptLink As cls_FormsReportFormat In lstReportLinks
                    If rptLink._IsModified Then
                        ' An ID of 0 marks a link that has not yet been stored, so it is inserted;
                        ' any other ID updates the existing row. The statements are joined with
                        ' newlines into one batch.
                        If rptLink.ID = 0 Then
                            sSQL &= clsReportLinks.GetSQL_Insert_FormsReportFormat(rptLink) & vbNewLine
                        Else
                            sSQL &= clsReportLinks.GetSQL_Update_FormsReportFormat(rptLink) & vbNewLine
                        End If
                    End If
                Next

                ' An empty batch counts as success, so no transaction is opened.
                If sSQL.Trim.Length = 0 Then
                    blnOK = True
                    Exit Try
                End If

                ' The transaction must be opened before ExecTransaction. If it cannot be opened,
                ' the method returns False, and nothing is reported from here.
                blnOK = Me._typConnection.dbcConnector.BeginTransaction
                If Not blnOK Then Exit Try

                blnOK = _typConnection.dbcConnector.ExecTransaction(sSQL)
                If Not blnOK Then
                    Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, _typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    ' On a failed batch, the error is reported first and the transaction is then
                    ' rolled back, so none of the links are saved.
                    Me._typConnection.dbcConnector.RollbackTransaction()
                Else
                    blnOK = _typConnection.dbcConnector.CommitTransaction
                End If

            End If
        Catch ex As Exception
            Me._typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Forces False, because an exception may come after blnOK was already set True by
            ' BeginTransaction.
            blnOK = False
        End Try
        Return blnOK
    End Function

End Class
