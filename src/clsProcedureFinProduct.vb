' Maps rows of the FML_ProcedureFinProduct table to cls_FML_ProcedureFinProduct objects through
' shared helpers that build SQL text and pass it to the connector held in typConnection. The
' GetSQL_ functions only assemble strings by concatenating field values. The Insert, Update, Save
' and Get functions send those strings to ExecSQL, ExecTransaction or GetDataSet, and reads come
' back through Populate_FML_ProcedureFinProduct. Failures are reported through
' typConnection.chlHandler.Err_Handler rather than thrown, so callers get a default object, False,
' or a logging command string instead of an exception.
Imports CentralHandlerLibrary.Handler
Imports DBConnector
Imports Pricing

''' <summary>
''' The class holds no state of its own; every member is Shared and takes the connection as a
''' parameter, so the functions can be called in any order.
''' </summary>
Public Class clsProcedureFinProduct

    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function Populate_FML_ProcedureFinProduct(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As DBStructure.cls_FML_ProcedureFinProduct
        '----------------------------------------------------------------------------------------------------------------------------------------
        ' Purpose : This function Populate cls_FML_ProcedureFinProduct class with dtsDataset
        '----------------------------------------------------------------------------------------------------------------------------------------
        Dim typFML_ProcedureFinProduct As New DBStructure.cls_FML_ProcedureFinProduct

        Try

            ' DatasetIsEmpty gives a three-way answer, and True (no rows) matches no Case, so an
            ' empty result returns the new object with every field still 0.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.False

                    ' lRow picks the row and defaults to 0, the first row; an lRow past the last
                    ' row throws, and the Catch below still returns the default object.
                    With dtsDataset.Tables(0).Rows(lRow)
                        ' Each Item value is converted to the field's type on assignment; a DBNull
                        ' in any column throws, leaving the fields already set filled and the rest
                        ' at 0.
                        typFML_ProcedureFinProduct.ID = .Item("ID")
                        typFML_ProcedureFinProduct.ProcedureID = .Item("ProcedureID")
                        typFML_ProcedureFinProduct.ProductID = .Item("ProductID")
                        typFML_ProcedureFinProduct.LabourHours = .Item("LabourHours")
                        typFML_ProcedureFinProduct.OverheadHours = .Item("OverheadHours")
                        typFML_ProcedureFinProduct.NumberOfPersons = .Item("NumberOfPersons")
                        typFML_ProcedureFinProduct.UnitsPerHour = .Item("UnitsPerHour")
                        typFML_ProcedureFinProduct.UnitsPerShift = .Item("UnitsPerShift")

                    End With

                ' The connector keeps its own exception for this case, so that stored exception is
                ' reported and the object comes back unfilled.
                Case DBConnector.TrueFalseErrorType.Error

                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End Select

        Catch exc As Exception
            ' Handle the exception 
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)

        End Try

        ' The result is never Nothing; callers can tell a missing row by its ID still being 0.
        Return typFML_ProcedureFinProduct
    End Function

    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function UpdateFML_ProcedureFinProduct(ByVal typFML_ProcedureFinProduct As DBStructure.cls_FML_ProcedureFinProduct, ByVal typConnection As clsConnectionVars) As Boolean
        '----------------------------------------------------------------------------------------------------------------------------------------
        ' Purpose : This function update the FML_ProcedureFinProduct table, using the object typFML_ProcedureFinProduct
        '----------------------------------------------------------------------------------------------------------------------------------------
        Dim bolReturnValue As Boolean = False

        Try
            Dim sSQL As String = ""
            ' The UPDATE targets the row whose ID equals the object's ID, so the object must carry
            ' the key of an existing row.
            sSQL = clsProcedureFinProduct.GetSQL_Update_FML_ProcedureFinProduct(typFML_ProcedureFinProduct, typConnection)
            bolReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
            ' A False from ExecSQL is reported with the connector's last error and returned as is;
            ' an exception leaves bolReturnValue at False.
            If Not bolReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If


        Catch exc As Exception
            ' Handle the exception 
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)

        End Try

        Return bolReturnValue
    End Function


    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function InsertFML_ProcedureFinProduct(ByVal typFML_ProcedureFinProduct As DBStructure.cls_FML_ProcedureFinProduct, ByVal typConnection As clsConnectionVars) As Boolean
        '----------------------------------------------------------------------------------------------------------------------------------------
        ' Purpose : This function insert the FML_ProcedureFinProduct table, using the object typFML_ProcedureFinProduct
        '----------------------------------------------------------------------------------------------------------------------------------------
        Dim bolReturnValue As Boolean = False

        Try
            Dim sSQL As String = ""

            ' The INSERT text does not include ID, so the object's ID is neither written nor set
            ' after the insert.
            sSQL = clsProcedureFinProduct.GetSQL_Insert_FML_ProcedureFinProduct(typFML_ProcedureFinProduct, typConnection)

            bolReturnValue = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not bolReturnValue Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch exc As Exception
            ' Handle the exception 
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)

        End Try

        Return bolReturnValue
    End Function


    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function SaveProcedureFinProducts(ByVal typProcedure As cls_FML_Procedure, ByVal typConnection As clsConnectionVars) As Boolean
        '----------------------------------------------------------------------------------------------------------------------------------------

        Try
            Dim sSQL As String = ""

            ' The batch starts by deleting every existing row of the procedure, so rows dropped
            ' from ProcedureFinProducts disappear from the table when the inserts below recreate
            ' the rest.
            sSQL = clsProcedureFinProduct.GetSQL_Delete_FML_ProcedureFinProduct(typProcedure, typConnection)

            ' With an empty collection the loop does nothing, and the batch only clears the
            ' procedure's rows.
            For lCount = 0 To typProcedure.ProcedureFinProducts.Count - 1
                ' The child objects are changed in place, so even ones created with ProcedureID 0
                ' end up pointing at this procedure before their INSERT is built.
                typProcedure.ProcedureFinProducts(lCount).ProcedureID = typProcedure.ID
                ' Statements are joined with no separator and rely on each INSERT text starting
                ' and ending with a space; for procedure 7 with two products this gives " DELETE
                ' [FML_ProcedureFinProduct]  WHERE  [ProcedureID] = 7 INSERT INTO ... ) INSERT
                ' INTO ... ) ".
                sSQL += clsProcedureFinProduct.GetSQL_Insert_FML_ProcedureFinProduct(typProcedure.ProcedureFinProducts(lCount), typConnection)
            Next

            ' The whole batch goes through ExecTransaction in one call, and its result is returned
            ' directly without the Err_Handler call that Insert and Update make on False.
            Return typConnection.dbcConnector.ExecTransaction(sSQL)

        Catch exc As Exception
            ' Handle the exception 
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
            ' Nothing returned from a Boolean function converts to False.
            Return Nothing
        End Try


    End Function

    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Insert_FML_ProcedureFinProduct(ByVal typFML_ProcedureFinProduct As DBStructure.cls_FML_ProcedureFinProduct, ByVal typConnection As clsConnectionVars) As String
        '----------------------------------------------------------------------------------------------------------------------------------------
        ' Purpose : This function will generate the SQL commands to insert information to the FML_ProcedureFinProduct table, 
        '           using the obejct : typFML_ProcedureFinProduct.
        '----------------------------------------------------------------------------------------------------------------------------------------
        Dim sSQL As String = ""

        Try



            ' Values are appended with & in their default string form and without quotes, since
            ' every field is numeric; a LabourHours of 2.5 adds ", 2.5" to the VALUES list.
            With typFML_ProcedureFinProduct

                sSQL = " INSERT INTO [FML_ProcedureFinProduct] "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  [ProcedureID] "
                sSQL = sSQL & ", [ProductID] "
                sSQL = sSQL & ", [LabourHours] "
                sSQL = sSQL & ", [OverheadHours] "
                sSQL = sSQL & ", [NumberOfPersons] "
                sSQL = sSQL & ", [UnitsPerHour] "
                sSQL = sSQL & ", [UnitsPerShift] "
                sSQL = sSQL & " ) "
                sSQL = sSQL & " VALUES "
                sSQL = sSQL & " ( "
                sSQL = sSQL & "  " & .ProcedureID
                sSQL = sSQL & ", " & .ProductID
                sSQL = sSQL & ", " & .LabourHours
                sSQL = sSQL & ", " & .OverheadHours
                sSQL = sSQL & ", " & .NumberOfPersons
                sSQL = sSQL & ", " & .UnitsPerHour
                sSQL = sSQL & ", " & .UnitsPerShift
                sSQL = sSQL & " ) "

            End With

        Catch exc As Exception
            ' Handle the exception 
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            ' sSQL now holds an EXEC LogCriticalError call naming this method, so whichever caller
            ' runs the result, including the Save batch, executes that procedure in place of the
            ' insert.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Update_FML_ProcedureFinProduct(ByVal typFML_ProcedureFinProduct As DBStructure.cls_FML_ProcedureFinProduct, ByVal typConnection As clsConnectionVars) As String
        '----------------------------------------------------------------------------------------------------------------------------------------
        ' Purpose : This function will generate the SQL commands to update information in the FML_ProcedureFinProduct table, 
        '           using the obejct : typFML_ProcedureFinProduct.
        '----------------------------------------------------------------------------------------------------------------------------------------

        Dim sSQL As String = ""

        Try

            ' Every column is rewritten, ProcedureID included, so an update can also move the row
            ' to another procedure.
            With typFML_ProcedureFinProduct

                sSQL = " UPDATE [FML_ProcedureFinProduct] "
                sSQL = sSQL & " SET "
                sSQL = sSQL & "  [ProcedureID] = " & .ProcedureID
                sSQL = sSQL & ", [ProductID] = " & .ProductID
                sSQL = sSQL & ", [LabourHours] = " & .LabourHours
                sSQL = sSQL & ", [OverheadHours] = " & .OverheadHours
                sSQL = sSQL & ", [NumberOfPersons] = " & .NumberOfPersons
                sSQL = sSQL & ", [UnitsPerHour] = " & .UnitsPerHour
                sSQL = sSQL & ", [UnitsPerShift] = " & .UnitsPerShift
                ' The key comes last; an object with ID 12 ends the statement with " WHERE  [ID]
                ' = 12".
                sSQL = sSQL & " WHERE "
                sSQL = sSQL & " [ID] "
                sSQL = sSQL & " = "
                sSQL = sSQL & .ID

            End With

        Catch exc As Exception
            ' Handle the exception 
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_Delete_FML_ProcedureFinProduct(ByVal typProcedure As cls_FML_Procedure, ByVal typConnection As clsConnectionVars) As String
        '----------------------------------------------------------------------------------------------------------------------------------------
        Dim sSQL As String = ""

        Try
            ' DELETE without FROM is accepted by SQL Server and removes every row of the
            ' procedure, whatever its product.
            sSQL = " DELETE [FML_ProcedureFinProduct] "
            sSQL = sSQL & " WHERE "
            sSQL = sSQL & " [ProcedureID] = " & typProcedure.ID

        Catch exc As Exception
            ' Handle the exception 
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)

        End Try

        Return sSQL

    End Function

    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_FML_ProcedureFinProduct(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        '----------------------------------------------------------------------------------------------------------------------------------------
        Dim sSQL As String = ""

        Try
            sSQL = " SELECT "
            ' The selected column names match the Item names that Populate_FML_ProcedureFinProduct
            ' reads, so a change here must be made there too.
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ProcedureID] "
            sSQL = sSQL & ", [ProductID] "
            sSQL = sSQL & ", [LabourHours] "
            sSQL = sSQL & ", [OverheadHours] "
            sSQL = sSQL & ", [NumberOfPersons] "
            sSQL = sSQL & ", [UnitsPerHour] "
            sSQL = sSQL & ", [UnitsPerShift] "
            sSQL = sSQL & " FROM [FML_ProcedureFinProduct] "
            ' sCondition is appended right after the table name as is, so it must start with a
            ' space, e.g. " WHERE [ProcedureID] = 7"; the empty default selects the whole table.
            sSQL = sSQL & sCondition

        Catch exc As Exception
            ' Handle the exception 
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)

        End Try

        Return sSQL
    End Function

    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetSQL_CopyProcedureFinProduct(ByVal lProcedureID As Long, ByVal typConnection As clsConnectionVars) As String
        '----------------------------------------------------------------------------------------------------------------------------------------
        ' Purpose : Copies all the rows from FML_ProcedureFinProduct associated to lProcedureID 
        '               and associates it with the parameter @ProcedureID
        '----------------------------------------------------------------------------------------------------------------------------------------

        Dim sSQL As String = ""

        Try
            ' Builds one INSERT ... SELECT that copies every row of lProcedureID, taking the new
            ' ProcedureID from @ProcedureID, which the caller must supply as a parameter or
            ' declared variable before running the text.
            sSQL &= "INSERT INTO FML_ProcedureFinProduct(  "
            sSQL &= "  [ProcedureID] "
            sSQL &= ", [ProductID] "
            sSQL &= ", [LabourHours] "
            sSQL &= ", [OverheadHours] "
            sSQL &= ", [NumberOfPersons] "
            sSQL &= ", [UnitsPerHour] "
            sSQL &= ", [UnitsPerShift] "
            ' The line break only separates the INSERT column list from the SELECT in the
            ' generated text.
            sSQL &= " )" & vbCrLf
            sSQL &= " SELECT "
            sSQL &= "  @ProcedureID "
            sSQL &= ", [ProductID] "
            sSQL &= ", [LabourHours] "
            sSQL &= ", [OverheadHours] "
            sSQL &= ", [NumberOfPersons] "
            sSQL &= ", [UnitsPerHour] "
            sSQL &= ", [UnitsPerShift] "
            ' With lProcedureID 5 and @ProcedureID 9, each row of procedure 5 is inserted again
            ' under procedure 9; ID is not copied.
            sSQL &= " FROM FML_ProcedureFinProduct WHERE ProcedureID = " & lProcedureID

        Catch exc As Exception
            ' On failure the text becomes the same LogCriticalError call used by the other
            ' builders.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    'Functions to populate a record
    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetFML_ProcedureFinProduct(ByVal lFML_ProcedureFinProductID As Long, ByVal typConnection As clsConnectionVars) As DBStructure.cls_FML_ProcedureFinProduct
        '----------------------------------------------------------------------------------------------------------------------------------------
        ' Purpose : This function returns the object, of type : cls_FML_ProcedureFinProduct
        '           with the data populated from the FML_ProcedureFinProduct table.
        '           This function populates the object using the record in the FML_ProcedureFinProduct table with the primary key: lFML_ProcedureFinProductID.
        '----------------------------------------------------------------------------------------------------------------------------------------

        Dim typFML_ProcedureFinProduct As New DBStructure.cls_FML_ProcedureFinProduct

        Try
            ' Delegates to the String overload with a clause such as " WHERE [ID] = 42"; when no
            ' row matches, the default object with ID 0 comes back.
            typFML_ProcedureFinProduct = clsProcedureFinProduct.GetFML_ProcedureFinProduct(" WHERE [ID] = " & lFML_ProcedureFinProductID, typConnection)

        Catch exc As Exception
            ' Handle the exception 
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)

        End Try

        Return typFML_ProcedureFinProduct
    End Function


    '----------------------------------------------------------------------------------------------------------------------------------------
    Public Shared Function GetFML_ProcedureFinProduct(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As DBStructure.cls_FML_ProcedureFinProduct
        '----------------------------------------------------------------------------------------------------------------------------------------
        ' Purpose : This function returns the object typFML_ProcedureFinProduct of, type : cls_FML_ProcedureFinProduct
        '           with the data populated from the FML_ProcedureFinProduct table.
        '           This function populates the object using the record in the FML_ProcedureFinProduct table 
        '           using the search clause: sSearchClause
        '----------------------------------------------------------------------------------------------------------------------------------------
        Dim typFML_ProcedureFinProduct As New DBStructure.cls_FML_ProcedureFinProduct

        Try
            Dim sSQL As String = ""

            ' sSearchClause goes into the SQL unchanged, so it needs its own leading space and
            ' WHERE keyword.
            sSQL = clsProcedureFinProduct.GetSQL_FML_ProcedureFinProduct(typConnection, sSearchClause)

            ' Populate is called with its default row 0, so when the clause matches several rows
            ' only the first one returned is used.
            typFML_ProcedureFinProduct = clsProcedureFinProduct.Populate_FML_ProcedureFinProduct(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch exc As Exception
            ' Handle the exception 
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, exc, MsgBoxStyle.Critical)

        End Try

        Return typFML_ProcedureFinProduct

    End Function

End Class
