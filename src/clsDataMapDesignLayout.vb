''' <summary>
''' Maps rows of the DataMapDesignLayout table to cls_DataMapDesignLayout objects and back, by
''' building SQL text and running it through the connector held in the clsConnectionVars argument.
''' Reads pass the search clause to GetSQL_DataMapDesignLayout for the SELECT text, run it with
''' GetDataSet, and hand the result to one of the two Populate functions, which copy columns onto
''' objects. Writes go through SaveDataMapDesignLayout, which picks Insert or Update for each
''' object, and each of those wraps its generated statement in its own transaction on the shared
''' connector. Each method catches its own exceptions and reports them to chlHandler.Err_Handler
''' instead of rethrowing, so callers get a default value: an unfilled object, an empty list, False
''' or an empty string.
''' </summary>
Public Class clsDataMapDesignLayout

    ''' <summary>
    ''' Fills one object from row iRow of the first table; with the default of 0 only the first row
    ''' is read, so a query matching several rows yields just the first. DatasetIsEmpty decides the
    ''' path: 0 copies the row, -1 reports the connector's stored error, and any other result
    ''' returns the new unfilled object. An iRow past the last row throws inside the Try, is
    ''' reported, and the unfilled object is still returned.
    ''' </summary>
    Public Shared Function Populate_DataMapDesignLayout(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_DataMapDesignLayout

        Dim typDataMapDesignLayout As New cls_DataMapDesignLayout

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case 0
                    Dim ds1 As DataRow = dtsDataset.Tables(0).Rows(iRow)
                    ' The first three columns are assigned without ToString, so if converting one
                    ' fails, the exception is caught below and the remaining fields keep their
                    ' defaults; ToString on the three text columns turns a DBNull into an empty
                    ' string.
                    typDataMapDesignLayout.ID = ds1("ID")
                    typDataMapDesignLayout.DataMapSelectID = ds1("DataMapSelectID")
                    typDataMapDesignLayout.TableTypeEnum = ds1("TableTypeEnum")
                    typDataMapDesignLayout.TableName = ds1("TableName").ToString
                    typDataMapDesignLayout.Attribute = ds1("Attribute").ToString
                    typDataMapDesignLayout.Value = ds1("Value").ToString
                    ds1 = Nothing

                Case -1
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typDataMapDesignLayout

    End Function

    ''' <summary>
    ''' Uses the same column mapping as Populate_DataMapDesignLayout, but makes one new object per
    ''' row of the first table, added in row order. An exception part way through is reported and
    ''' the rows read so far are returned; any non-zero result from DatasetIsEmpty gives an empty
    ''' list.
    ''' </summary>
    Public Shared Function Populate_DataMapDesignLayouts(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars) As List(Of cls_DataMapDesignLayout)

        Dim returnList As New List(Of cls_DataMapDesignLayout)

        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case 0
                    For Each ds1 As DataRow In dtsDataset.Tables(0).Rows
                        Dim typDataMapDesignLayout As New cls_DataMapDesignLayout
                        With ds1
                            typDataMapDesignLayout.ID = .Item("ID")
                            typDataMapDesignLayout.DataMapSelectID = .Item("DataMapSelectID")
                            typDataMapDesignLayout.TableTypeEnum = .Item("TableTypeEnum")
                            typDataMapDesignLayout.TableName = .Item("TableName").ToString
                            typDataMapDesignLayout.Attribute = .Item("Attribute").ToString
                            typDataMapDesignLayout.Value = .Item("Value").ToString
                            returnList.Add(typDataMapDesignLayout)
                        End With
                    Next ds1

                Case -1
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return returnList

    End Function

    ''' <summary>
    ''' Writes the object's fields over the row with the matching ID inside a transaction opened
    ''' here. The result is True only when both ExecTransaction and CommitTransaction succeed. On
    ''' either failure the transaction is rolled back and the connector's stored error is reported;
    ''' an exception also triggers the rollback before the exception itself is reported.
    ''' </summary>
    Public Shared Function UpdateDataMapDesignLayout(ByVal typDataMapDesignLayout As cls_DataMapDesignLayout, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_DataMapDesignLayout(typDataMapDesignLayout, typConnection)

            ' If the SQL builder hit its own error, the empty string it returned is still passed
            ' to ExecTransaction as is.
            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturnValue Then
                ' Commit runs only after a successful execute, and its result replaces the execute
                ' result, so a failed commit also leads to the rollback below.
                bReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bReturnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Adds the object as a new row using the same begin, execute, commit or rollback sequence as
    ''' UpdateDataMapDesignLayout.
    ''' </summary>
    Public Shared Function InsertDataMapDesignLayout(ByVal typDataMapDesignLayout As cls_DataMapDesignLayout, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bReturnValue As Boolean = False

        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_DataMapDesignLayout(typDataMapDesignLayout, typConnection)

            bReturnValue = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bReturnValue Then
                bReturnValue = typConnection.dbcConnector.CommitTransaction()
            End If

            If Not bReturnValue Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Clearing comes after Err_Handler has read GetErrorException, so the report still
                ' receives the error.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Builds the INSERT text from the object. ID is left out of the column list and the object's
    ''' ID is not changed afterwards, so it stays 0 and saving the same object again takes the
    ''' insert path again. Text fields pass through Str2SQL, while the two numeric fields are
    ''' concatenated directly; for DataMapSelectID 5 and TableTypeEnum 2 the values part starts ' (
    ''' 5, 2, ' followed by the three Str2SQL results.
    ''' </summary>
    Public Shared Function GetSQL_Insert_DataMapDesignLayout(ByVal typDataMapDesignLayout As cls_DataMapDesignLayout, ByVal typConnection As clsConnectionVars) As String

        Dim sReturnValue As String = ""

        Try
            With typDataMapDesignLayout

                sReturnValue = " INSERT INTO [DataMapDesignLayout] "
                sReturnValue = sReturnValue & " ( "
                sReturnValue = sReturnValue & "  [DataMapSelectID] "
                sReturnValue = sReturnValue & ", [TableTypeEnum] "
                sReturnValue = sReturnValue & ", [TableName] "
                sReturnValue = sReturnValue & ", [Attribute] "
                sReturnValue = sReturnValue & ", [Value] "
                sReturnValue = sReturnValue & " ) "
                sReturnValue = sReturnValue & " VALUES "
                sReturnValue = sReturnValue & " ( "
                sReturnValue = sReturnValue & "  " & .DataMapSelectID
                sReturnValue = sReturnValue & ", " & .TableTypeEnum
                sReturnValue = sReturnValue & ", " & typConnection.dbcConnector.Str2SQL(.TableName)
                sReturnValue = sReturnValue & ", " & typConnection.dbcConnector.Str2SQL(.Attribute)
                sReturnValue = sReturnValue & ", " & typConnection.dbcConnector.Str2SQL(.Value)
                sReturnValue = sReturnValue & " ) "
            End With
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sReturnValue = ""
        End Try

        Return sReturnValue

    End Function

    ''' <summary>
    ''' Builds the UPDATE text that sets every column except ID and selects the row by the object's
    ''' ID; with ID 7 the text ends ' WHERE  [ID]  = 7'.
    ''' </summary>
    Public Shared Function GetSQL_Update_DataMapDesignLayout(ByVal typDataMapDesignLayout As cls_DataMapDesignLayout, ByVal typConnection As clsConnectionVars) As String

        Dim sReturnValue As String = ""

        Try
            With typDataMapDesignLayout

                sReturnValue = " UPDATE [DataMapDesignLayout] "
                sReturnValue = sReturnValue & " SET "
                sReturnValue = sReturnValue & "  [DataMapSelectID] = " & .DataMapSelectID
                sReturnValue = sReturnValue & ", [TableTypeEnum] = " & .TableTypeEnum
                sReturnValue = sReturnValue & ", [TableName] = " & typConnection.dbcConnector.Str2SQL(.TableName)
                sReturnValue = sReturnValue & ", [Attribute] = " & typConnection.dbcConnector.Str2SQL(.Attribute)
                sReturnValue = sReturnValue & ", [Value] = " & typConnection.dbcConnector.Str2SQL(.Value)
                sReturnValue = sReturnValue & " WHERE "
                sReturnValue = sReturnValue & " [ID] "
                sReturnValue = sReturnValue & " = "
                sReturnValue = sReturnValue & .ID
            End With

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sReturnValue = ""
        End Try

        Return sReturnValue

    End Function

    ''' <summary>
    ''' Saves each object in list order, inserting when ID is 0 and updating otherwise. Each object
    ''' gets its own transaction, so one failure does not undo the others, and the Boolean results
    ''' are not checked. Insert and Update catch and report their own failures, so the loop moves on
    ''' to the next object; only an exception raised in the loop itself, such as from a Nothing
    ''' entry, stops the remaining objects.
    ''' </summary>
    Public Shared Sub SaveDataMapDesignLayout(ByVal dataMapDesignLayouts As List(Of cls_DataMapDesignLayout), ByVal typConnection As clsConnectionVars)

        Try
            For Each cL As cls_DataMapDesignLayout In dataMapDesignLayouts
                If cL.ID = 0 Then
                    InsertDataMapDesignLayout(cL, typConnection)
                Else
                    UpdateDataMapDesignLayout(cL, typConnection)
                End If
            Next
        Catch ex As Exception

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Builds a DELETE for the row with the object's ID, for example ' DELETE [DataMapDesignLayout]
    ''' WHERE  [ID] = 7' for ID 7; only the text is returned, and nothing here runs it.
    ''' </summary>
    Public Shared Function GetSQL_Delete_DataMapDesignLayout(ByVal typDataMapDesignLayout As cls_DataMapDesignLayout, ByVal typConnection As clsConnectionVars) As String

        Dim sReturnValue As String = ""

        Try
            sReturnValue = " DELETE [DataMapDesignLayout] "
            sReturnValue = sReturnValue & " WHERE "
            sReturnValue = sReturnValue & " [ID] = " & typDataMapDesignLayout.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sReturnValue = ""
        End Try

        Return sReturnValue

    End Function

    ''' <summary>
    ''' Builds the SELECT of all six columns that the Populate functions read. sCondition is
    ''' appended right after the FROM clause, so it must carry its own keyword, as in ' WHERE [ID] =
    ''' 3'; the default empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_DataMapDesignLayout(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sReturnValue As String = ""
        Try
            sReturnValue = " SELECT "
            sReturnValue = sReturnValue & "  [ID] "
            sReturnValue = sReturnValue & ", [DataMapSelectID] "
            sReturnValue = sReturnValue & ", [TableTypeEnum] "
            sReturnValue = sReturnValue & ", [TableName] "
            sReturnValue = sReturnValue & ", [Attribute] "
            sReturnValue = sReturnValue & ", [Value] "
            sReturnValue = sReturnValue & " FROM [DataMapDesignLayout] "
            sReturnValue = sReturnValue & sCondition
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            sReturnValue = ""
        End Try

        Return sReturnValue

    End Function

    ''' <summary>
    ''' Looks up one object by ID by turning the ID into a WHERE clause for the string overload; ID
    ''' 42 becomes ' WHERE [ID] = 42'. Because every path here and in the overload returns an object
    ''' created with New, the result is never Nothing, even when no row matches.
    ''' </summary>
    Public Shared Function GetDataMapDesignLayout(ByVal lDataMapDesignLayoutID As Long, ByVal typConnection As clsConnectionVars) As cls_DataMapDesignLayout

        Dim typReturnValue As New cls_DataMapDesignLayout
        Try
            typReturnValue = GetDataMapDesignLayout(" WHERE [ID] = " & lDataMapDesignLayoutID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnValue

    End Function
    ''' <summary>
    ''' Runs the SELECT with the given clause and maps only the first row of the result. If
    ''' GetDataSet or the mapping throws, the new unfilled object created here is returned.
    ''' </summary>
    Public Shared Function GetDataMapDesignLayout(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_DataMapDesignLayout

        Dim typReturnValue As New cls_DataMapDesignLayout
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_DataMapDesignLayout(typConnection, sSearchClause)

            typReturnValue = Populate_DataMapDesignLayout(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnValue

    End Function
    ''' <summary>
    ''' Runs the same SELECT as the single-object lookup but maps every returned row in order; an
    ''' empty or failed result gives an empty list rather than Nothing.
    ''' </summary>
    Public Shared Function GetDataMapDesignLayouts(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As List(Of cls_DataMapDesignLayout)

        Dim typReturnValue As New List(Of cls_DataMapDesignLayout)
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_DataMapDesignLayout(typConnection, sSearchClause)

            typReturnValue = Populate_DataMapDesignLayouts(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typReturnValue

    End Function

End Class
