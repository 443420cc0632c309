' Moves RMS_Contents rows between the database and cls_RMS_Contents objects, and builds the SQL
' text that reads and writes those rows. Reads go through GetRMS_Contents, which builds a SELECT
' with GetSQL_RMS_Contents, fetches it with dbcConnector.GetDataSet and maps one row with
' Populate_RMS_Contents. Writes build INSERT, UPDATE or DELETE strings with the GetSQL_ methods
' and run them through dbcConnector.ExecSQL or ExecTransaction. The two save methods replace every
' line of a parent record: they delete by RecordID, then insert each element of its Contents
' array. PopulateContents is the method here that fills that array, from a grid's dataset. Errors
' are reported through typConnection.chlHandler rather than thrown, so callers get a blank object,
' False, Nothing or a logging statement instead of an exception.
Imports CommonLibrary

''' <summary>
''' All members are Shared and the class keeps no state of its own. Each call gets the database
''' connector and the error and message handler from the clsConnectionVars passed in.
''' </summary>
Public Class clsRMS_Contents
    ' Populate data from database to class record
    Public Shared Function Populate_RMS_Contents(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_RMS_Contents
        ' The object is created before the Try so that every path returns an object. When the
        ' dataset is empty or an error is reported, the caller gets an object holding whatever
        ' defaults cls_RMS_Contents gives.
        Dim typRMS_Contents As cls_RMS_Contents = New cls_RMS_Contents

        Try
            Dim rowRMS_Contents As DataRow
            Dim dbError As DBConnector.TrueFalseErrorType
            ' DatasetIsEmpty gives a three-way result. Error is reported, False means there are
            ' rows to read, and any other result skips both branches and leaves the object
            ' unfilled.
            dbError = typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

            If dbError = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            ElseIf dbError = DBConnector.TrueFalseErrorType.False Then
                ' lRow is narrowed to Integer. An index past the last row, such as 3 on a two-row
                ' table, throws and is reported by the Catch below.
                rowRMS_Contents = dtsDataset.Tables(0).Rows(CInt(lRow))
                With rowRMS_Contents
                    If Not (IsDBNull(.Item("ID"))) Then typRMS_Contents.ID = CLng(.Item("ID"))
                    If Not (IsDBNull(.Item("RecordID"))) Then typRMS_Contents.RecordID = CLng(.Item("RecordID"))
                    typRMS_Contents.ContentTypeID = CLng(.Item("ContentTypeID"))
                    typRMS_Contents.ProductID = CLng(.Item("ProductID"))
                    ' Description goes through ToString, so a DBNull here becomes an empty string
                    ' instead of throwing like the CLng and CDec columns around it.
                    typRMS_Contents.Description = .Item("Description").ToString
                    typRMS_Contents.Quantity = CDec(.Item("Quantity"))
                    ' ID, RecordID and the two dates tolerate DBNull. A null in any other column
                    ' throws, is reported, and leaves the object partly filled.
                    If Not (IsDBNull(.Item("CreatedDate"))) Then typRMS_Contents.CreatedDate = CDate(.Item("CreatedDate"))
                    If Not (IsDBNull(.Item("LastUpdated"))) Then typRMS_Contents.LastUpdated = CDate(.Item("LastUpdated"))
                    typRMS_Contents.UserID = CLng(.Item("UserID"))
                    typRMS_Contents.Active = CInt(.Item("Active"))
                End With
            End If
        Catch ex As Exception
            ' An exception stops filling at the failing column. Fields assigned before that column
            ' keep their values in the returned object.
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typRMS_Contents
    End Function

    ' Update data in class to the database
    Public Shared Function UpdateRMS_Contents(ByVal typRMS_Contents As cls_RMS_Contents, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bln_Updated As Boolean = False
        Try
            Dim strSQL As String
            strSQL = "" ' initialise strSQL variable

            ' Get the SQL to update the record
            strSQL = GetSQL_Update_RMS_Contents(typRMS_Contents, typConnection)

            ' The Boolean from ExecSQL is both the return value and the trigger for reporting the
            ' connector's stored exception. If building the SQL failed, strSQL holds the
            ' LogCriticalError call instead of an UPDATE, and that call is what runs here.
            bln_Updated = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not bln_Updated Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' This stays False unless ExecSQL itself returned True.
        Return bln_Updated
    End Function

    ' Insert data already in class to database
    Public Shared Function InsertRMS_Contents(ByVal typRMS_Contents As cls_RMS_Contents, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bln_Inserted As Boolean = False
        Try
            Dim strSQL As String
            strSQL = "" 'initialise strSQL variable

            ' Get the SQL to insert the record
            strSQL = GetSQL_Insert_RMS_Contents(typRMS_Contents, typConnection)

            ' The INSERT lists no ID column, and nothing here reads a new ID back into
            ' typRMS_Contents.
            bln_Inserted = typConnection.dbcConnector.ExecSQL(strSQL)

            If Not bln_Inserted Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bln_Inserted
    End Function

    ' Delete existing Content lines and insert data into RMS_Contents
    Public Shared Function SaveRMS_Contents(ByVal typRecord As cls_RMS_Records, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim bln_Result As Boolean
            Dim i As Integer
            Dim strSQL As String
            strSQL = "" 'initialise strSQL variable

            ' Remove existing content lines
            strSQL = GetSQL_Delete_RMS_Contents(typRecord.ID, typConnection)
            ' The old lines of the parent are deleted before any inserts. If that delete fails,
            ' this returns False at once without calling Err_Handler itself.
            bln_Result = typConnection.dbcConnector.ExecTransaction(strSQL)

            If Not bln_Result Then
                Return False
            End If

            ' A Nothing or zero-length Contents array counts as success: the parent is left with
            ' no lines at all.
            If typRecord.Contents Is Nothing Then Return True
            If Not typRecord.Contents.Length > 0 Then Return True

            ' Each line is inserted with its own ExecTransaction call. When one fails the loop
            ' stops, and neither the lines already inserted nor the earlier delete is undone here.
            For i = 0 To typRecord.Contents.Length - 1

                ' Populate the foreign key
                typRecord.Contents(i).RecordID = typRecord.ID

                ' Get the SQL to insert the record
                strSQL = GetSQL_Insert_RMS_Contents(typRecord.Contents(i), typConnection)
                bln_Result = typConnection.dbcConnector.ExecTransaction(strSQL)

                If Not bln_Result Then
                    Exit For
                End If
            Next

            ' This is the result of the last insert tried. With at least one line, it is True only
            ' when every insert returned True.
            Return bln_Result

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' This returns False on any exception, unlike the methods above, which return their
            ' running result.
            Return False
        End Try

    End Function

    ' Get the SQL to insert the record
    Public Shared Function GetSQL_Insert_RMS_Contents(ByVal typRMS_Contents As cls_RMS_Contents, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typRMS_Contents
                ' Get the SQL to insert the record
                strSQL = " INSERT INTO [RMS_Contents] "
                strSQL += " ( "
                strSQL += "  [RecordID] " ' Foreign Key
                strSQL += ", [ContentTypeID] "
                strSQL += ", [ProductID] "
                strSQL += ", [Description] "
                strSQL += ", [Quantity] "
                strSQL += ", [CreatedDate] "
                strSQL += ", [LastUpdated] "
                strSQL += ", [UserID] "
                strSQL += ", [Active] "
                strSQL += " ) "
                strSQL += " VALUES "
                strSQL += " ( "
                ' Numeric fields use CStr, and Long values have no group separators, so they go
                ' into the SQL as plain digits.
                strSQL += "  " & CStr(.RecordID) ' Foreign Key
                strSQL += ", " & CStr(.ContentTypeID)
                strSQL += ", " & CStr(.ProductID)
                ' Text and dates are formatted by the connector's Str2SQL and Date2SQL, not
                ' concatenated raw as the numbers are.
                strSQL += ", " & typConnection.dbcConnector.Str2SQL(.Description)
                ' InvariantCulture keeps '.' as the decimal point in every locale. A quantity of
                ' two and a half is written 2.5 even where the user's culture would show 2,5.
                strSQL += ", " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", " & typConnection.dbcConnector.Date2SQL(.CreatedDate)
                ' LastUpdated comes from the server clock through getdate(). The LastUpdated value
                ' on the object is not used.
                strSQL += ", getdate() " ' automatically update with the latest date
                strSQL += ", " & CStr(.UserID)
                strSQL += ", " & CStr(.Active)
                strSQL += " ) "
            End With
        Catch ex As Exception
            ' On any exception the caller gets back an EXEC of LogCriticalError with this method's
            ' name instead of an INSERT. Callers that execute the result therefore run that
            ' statement.
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ' Get the SQL to Update the record
    Public Shared Function GetSQL_Update_RMS_Contents(ByVal typRMS_Contents As cls_RMS_Contents, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""

        Try
            With typRMS_Contents
                strSQL = " UPDATE [RMS_Contents] "
                strSQL += " SET "
                ' RecordID is written too, so an update can move a line to another parent record.
                strSQL += "  [RecordID] = " & CStr(.RecordID)
                strSQL += ", [ContentTypeID] = " & CStr(.ContentTypeID)
                strSQL += ", [ProductID] = " & CStr(.ProductID)
                strSQL += ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
                strSQL += ", [Quantity] = " & .Quantity.ToString(System.Globalization.CultureInfo.InvariantCulture)
                strSQL += ", [CreatedDate] = " & typConnection.dbcConnector.Date2SQL(.CreatedDate)
                strSQL += ", [LastUpdated] = getdate() " 'automatically update with the latest date
                strSQL += ", [UserID] = " & CStr(.UserID)
                strSQL += ", [Active] = " & CStr(.Active)
                ' Rows are chosen by ID alone. If no row has the object's ID, the statement
                ' changes nothing and still runs without error.
                strSQL += " WHERE "
                strSQL += " [ID] "
                strSQL += " = "
                strSQL += CStr(.ID)
            End With
        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ' Delete the record from the database
    Public Shared Function GetSQL_Delete_RMS_Contents(ByVal typRMS_Contents As cls_RMS_Contents, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            ' delete the record
            strSQL = " DELETE [RMS_Contents] "
            strSQL += " WHERE "
            ' This overload takes a content object and deletes by its own ID. The Long overload
            ' below deletes every line of one parent record.
            strSQL += " [ID] = " & typRMS_Contents.ID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ' Delete the record's contents from the database
    Public Shared Function GetSQL_Delete_RMS_Contents(ByVal lRecordID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim strSQL As String = ""
        Try
            ' delete the record
            strSQL = " DELETE [RMS_Contents] "
            strSQL += " WHERE "
            ' This deletes all lines whose RecordID matches. Both save methods run it before they
            ' re-insert.
            strSQL += " [RecordID] = " & lRecordID

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ' Get the SQL select string
    Public Shared Function GetSQL_RMS_Contents(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        ' sCondition is appended word for word after the joins, so it has to start with WHERE or
        ' ORDER BY. Its column names have to be qualified with the table name, as in
        ' GetRMS_Contents_Lines.
        Dim strSQL As String = ""

        Try
            ' Get the SQL for the selection of data
            strSQL = " SELECT "
            strSQL += "  [RMS_Contents].[ID] "
            strSQL += ", [RMS_Contents].[RecordID] "
            strSQL += ", [RMS_Contents].[ContentTypeID] "
            ' GetSQL_MLField builds each translated column from the base table and its _ML alias.
            ' The names TypeCode and ProductCode match the columns PopulateContents reads from the
            ' grid's data.
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "P_Content", "P_Content_ML", "TypeCode")
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Description", "P_Content", "P_Content_ML", "TypeDesc")
            strSQL += ", [RMS_Contents].[ProductID] "
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "Code", "Product", "Product_ML", "ProductCode")
            strSQL += ", " & clsCommonFunctions.GetSQL_MLField(typConnection, "ShortDescription", "Product", "Product_ML", "ProductDesc")
            strSQL += ", [RMS_Contents].[Description] "
            strSQL += ", [RMS_Contents].[Quantity] "
            strSQL += ", [RMS_Contents].[CreatedDate] "
            strSQL += ", [RMS_Contents].[LastUpdated] "
            strSQL += ", [RMS_Contents].[UserID] "
            strSQL += ", [RMS_Contents].[Active] "
            strSQL += " FROM [RMS_Contents] "
            ' LEFT JOINs keep a content line even when its type, its product or a translation is
            ' missing. Those columns simply come back null.
            strSQL += " LEFT JOIN [Param] AS [P_Content] ON [P_Content].[ID] = [RMS_Contents].[ContentTypeID] "
            strSQL += " LEFT JOIN [Param_ML] AS [P_Content_ML] ON [P_Content_ML].[ParamID] = [P_Content].[ID] "
            ' The language filter sits in the ON clause rather than in WHERE. A line with no
            ' translation in the current language is therefore kept, with null text, instead of
            ' being dropped.
            strSQL += " AND [P_Content_ML].[LanguageID] = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID) & " "
            strSQL += " LEFT JOIN [Product] ON [Product].[ID] = [RMS_Contents].[ProductID] "
            strSQL += " LEFT JOIN [Product_ML] ON [Product_ML].[ProductID] = [Product].[ID] "
            strSQL += " AND [Product_ML].[LanguageID] = " & CStr(typConnection.chlHandler.Language.CurrentLanguageID) & " "
            strSQL += sCondition

        Catch ex As Exception
            strSQL = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return strSQL
    End Function

    ' Get record from database
    Public Shared Function GetRMS_Contents(ByVal lRMS_ContentsID As Long, ByVal typConnection As clsConnectionVars) As cls_RMS_Contents
        Dim typRMS_Contents As cls_RMS_Contents = New cls_RMS_Contents
        Dim strSearchClause As String

        Try
            ' The numeric ID becomes a WHERE clause, and the work is passed to the string
            ' overload.
            strSearchClause = " WHERE [RMS_Contents].[ID] = " & CStr(lRMS_ContentsID)
            typRMS_Contents = GetRMS_Contents(strSearchClause, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRMS_Contents
    End Function

    ' Get record from database
    Public Shared Function GetRMS_Contents(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_RMS_Contents
        Dim typRMS_Contents As cls_RMS_Contents = New cls_RMS_Contents
        Dim strSQL As String

        Try
            strSQL = "" ' initialise strSQL variable

            ' build SQL to select data
            strSQL = GetSQL_RMS_Contents(typConnection, sSearchClause)

            ' Only row 0 is mapped. If the clause matches several rows the rest are ignored, and
            ' if it matches none the result is a blank object.
            typRMS_Contents = Populate_RMS_Contents(typConnection.dbcConnector.GetDataSet(strSQL), typConnection, 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typRMS_Contents
    End Function

    ' Get all records from the database
    Public Shared Function GetRMS_Contents_Lines(ByVal lRecordID As Long, ByVal typConnection As clsConnectionVars) As DataView

        Try
            Dim strSQL As String
            strSQL = "" ' initialise strSQL variable
            Dim dtsDataset As DataSet
            Dim dtvDataview As DataView = Nothing

            ' build SQL to select data
            strSQL = GetSQL_RMS_Contents(typConnection, "WHERE [RMS_Contents].[RecordID] = " & CStr(lRecordID) & " ORDER BY [RMS_Contents].[ID]")

            dtsDataset = typConnection.dbcConnector.GetDataSet(strSQL)

            ' Unlike Populate_RMS_Contents, an empty result is not treated as a failure here. It
            ' still yields a DataView, over an empty table.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.Error Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Else
                ' PopulateContents later calls MakeDefault on the same grid dataset before reading
                ' it back.
                gcmlFunction.SetDefault(dtsDataset, "") ' Reset to Default Language
                dtvDataview = New DataView(dtsDataset.Tables(0))
            End If

            Return dtvDataview

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        ' Nothing is returned when the dataset is in error, and also after an exception.
        Return Nothing
    End Function

    ' Delete all content lines for the record, and insert the new lines
    Public Shared Function SaveRMS_Contents_Lines(ByVal typRecords As cls_RMS_Records, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bln_Result As Boolean
        Try
            Dim strSQL As String

            strSQL = "" ' initialise strSQL variable

            ' Remove existing content lines
            strSQL = GetSQL_Delete_RMS_Contents(typRecords.ID, typConnection)
            ' This follows the same delete-then-insert order as SaveRMS_Contents: the old lines go
            ' first, then each array element is inserted with the parent ID. An early return of
            ' False happens only when the delete fails.
            bln_Result = typConnection.dbcConnector.ExecTransaction(strSQL)

            If Not bln_Result Then
                Return False
            End If

            If typRecords.Contents Is Nothing Then Return True
            If Not typRecords.Contents.Length > 0 Then Return True

            Dim intLoop As Integer
            For intLoop = 0 To typRecords.Contents.Length - 1

                ' Populate the foreign key
                typRecords.Contents(intLoop).RecordID = typRecords.ID

                ' Get the SQL to insert the record
                strSQL = GetSQL_Insert_RMS_Contents(typRecords.Contents(intLoop), typConnection)
                ' This stops at the first failed insert, and bln_Result keeps that False for the
                ' return below.
                bln_Result = typConnection.dbcConnector.ExecTransaction(strSQL)

                If Not bln_Result Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            ' After an exception this returns False, as SaveRMS_Contents does.
            bln_Result = False
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return bln_Result
    End Function

    ''' <summary>
    ''' Rebuilds typRecord.Contents from the rows behind grdContents, checking each row first. At
    ''' the first invalid row it shows a message naming that column's header, focuses the grid and
    ''' returns False. Contents then holds only the lines built from the rows before it.
    ''' </summary>
    Public Shared Function PopulateContents(ByVal grdContents As ICSGrid.StdGrid, ByVal typRecord As cls_RMS_Records, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            'Assign content data from grid to cls_Record
            Dim intRow As Integer, intNextElement As Integer
            Dim drwAttachmentRow As DataRow
            Dim dtsDataset As DataSet
            Dim strHeaderText As String = ""

            'Empty the array from previous entries
            ReDim typRecord.Contents(-1)
            ' The grid's DataSource has to be a DataView, or CType throws and the Catch returns
            ' False. Contents has already been emptied by that point.
            dtsDataset = CType(CType(grdContents.DataSource, DataView).Table.DataSet, DataSet)
            ' ReDim to -1 above leaves a zero-length array, not Nothing, so Contents.Length is
            ' safe to read below.
            gcmlFunction.MakeDefault(dtsDataset, "")

            ' Only an Error result aborts. An empty grid runs the loop zero times and returns True
            ' with an empty array, which the save methods treat as removing every line.
            If typConnection.dbcConnector.DatasetIsEmpty(dtsDataset) = DBConnector.TrueFalseErrorType.Error Then
                Return False
            End If

            For intRow = 0 To dtsDataset.Tables(0).Rows.Count() - 1
                drwAttachmentRow = dtsDataset.Tables(0).Rows(intRow)

                ' A typed code whose ID is still 0 means the code did not resolve. Since this uses
                ' And rather than AndAlso, both columns are read on every row. A row with a blank
                ' code and ID 0 passes this check.
                If drwAttachmentRow("TypeCode").ToString <> "" And drwAttachmentRow("ContentTypeID") = 0 Then
                    'Raise error message
                    strHeaderText = grdContents.TableStyles(0).GridColumnStyles(grdContents.ColIndex("TypeCode")).HeaderText
                    typConnection.chlHandler.MLMsg_Handler("stdInvalid", MsgBoxStyle.Exclamation, strHeaderText)
                    grdContents.Focus()
                    Return False
                End If

                ' This is the same rule for products: a ProductCode that was typed but left
                ' ProductID at 0 is rejected.
                If drwAttachmentRow("ProductCode").ToString <> "" And drwAttachmentRow("ProductID") = 0 Then
                    'Raise error message
                    strHeaderText = grdContents.TableStyles(0).GridColumnStyles(grdContents.ColIndex("ProductCode")).HeaderText
                    typConnection.chlHandler.MLMsg_Handler("stdInvalid", MsgBoxStyle.Exclamation, strHeaderText)
                    grdContents.Focus()
                    Return False
                End If

                ' Val reads only the leading number in the text. "3 boxes" gives 3 and passes,
                ' "abc" gives 0 and fails, and "0.5" passes. Every row is checked here, even one
                ' that is later skipped for having no type.
                If Val(drwAttachmentRow("Quantity").ToString) <= 0 Then
                    'Raise error message
                    strHeaderText = grdContents.TableStyles(0).GridColumnStyles(grdContents.ColIndex("Quantity")).HeaderText
                    typConnection.chlHandler.MLMsg_Handler("stdInvalid", MsgBoxStyle.Exclamation, strHeaderText)
                    grdContents.Focus()
                    Return False
                End If

                'Assign content data from grid to cls_Record
                If drwAttachmentRow("ContentTypeID") > 0 Then
                    'Increase array size by 1
                    intNextElement = typRecord.Contents.Length
                    ' Each ReDim Preserve grows the array by one and copies it. intNextElement,
                    ' the old length, is the index of the new last slot.
                    ReDim Preserve typRecord.Contents(intNextElement)
                    ' Populate_RMS_Contents catches its own errors. A grid row with a null
                    ' ProductID, UserID or Active is reported there but still gives a
                    ' partly filled line here, and this loop carries on and can still return True.
                    typRecord.Contents(intNextElement) = clsRMS_Contents.Populate_RMS_Contents(dtsDataset, typConnection, intRow)
                End If

            Next

            ' Reaching this point means no row failed a check. Contents now holds one line for
            ' each row with a positive type.
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
