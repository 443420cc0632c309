' Maps rows of the FML_Container table to cls_FML_Container objects and back, building SELECT,
' INSERT, UPDATE and DELETE text by string concatenation and running it through the connector
' carried in clsConnectionVars. Reads go from GetFML_Container to GetSQL_FML_Container, then
' GetDataSet, then Populate_FML_Container, and optionally clsContainerLine.PopulateLines. Writes
' build the statement first, open a transaction, execute it, save the container lines through
' clsContainerLine.SaveContainerLines while the transaction is still open, and then commit or roll
' back. Each method catches its own exceptions and reports them through the handler, returning a
' fallback value instead of throwing. The three existence checks return True on a query error as
' well as on a match.
Imports CentralHandlerLibrary
Imports DBConnector
Imports System.Reflection


''' <summary>
''' Every method here is Shared except GetDetails, which is an instance member because it implements
''' iGetDetails, so a lookup caller must hold an instance of this class.
''' </summary>
Public Class clsContainer
    Implements AdvancedTextBox.iGetDetails

#Region "Behaviours"

    'Behaviours are interfaces implemented for special functionality.

    'The iGetDetails behaviour, when implemented, requires the class to provide the 
    'GetDetails function. This allows the class to be used in an advanced search
    'as well as for fast string quering.
#End Region


    'This is where you would write a function which populates a business object using the 
    'relevant datarow from a dataset
    Public Shared Function Populate_FML_Container(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_FML_Container
        'Initialise result
        Dim typFML_Container As New cls_FML_Container
        ' The DatasetIsEmpty result chooses the path. Error reports the connector's stored
        ' exception. False copies row lRow into the object. True, meaning no rows, copies nothing.
        ' In both the Error and True cases the caller gets the freshly constructed object rather
        ' than Nothing.
        Try

            'Investigating on the whether the structure is empty or not.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    'Handle error on checking if structure if empty or not
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                ' Each column is converted directly with CLng, CDec, CInt or CDate. A DBNull in
                ' any column except LastUpdated therefore throws into the Catch, and the
                ' properties already assigned keep their values.
                Case TrueFalseErrorType.False
                    'Variable declaration
                    Dim drData As DataRow

                    'Extract record
                    drData = dtsDataset.Tables(0).Rows(CInt(lRow))

                    'ID
                    typFML_Container.ID = CLng(drData("ID"))

                    'Code
                    typFML_Container.Code = drData("Code").ToString

                    'Description
                    typFML_Container.Description = drData("Description").ToString

                    'Capacity
                    typFML_Container.Capacity = CDec(drData("Capacity"))

                    'Type
                    typFML_Container.Type = drData("Type").ToString

                    'ProductID
                    typFML_Container.ProductID = CLng(drData("ProductID"))

                    'LastUpdated
                    If IsDBNull(drData("LastUpdated")) = False Then
                        ' LastUpdated is the only column guarded against DBNull. When it is null,
                        ' the property keeps whatever value the new cls_FML_Container started
                        ' with.
                        typFML_Container.LastUpdated = CDate(drData("LastUpdated"))
                    End If

                    'Active
                    typFML_Container.Active = CInt(drData("Active"))

                    'KiloCapacityFlag
                    typFML_Container.KiloCapacityFlag = CType(CInt(drData("KiloCapacityFlag")), YesNoType)

                ' No matching row: the object is returned unchanged.
                Case TrueFalseErrorType.True

                Case Else
                    'unknown results
            End Select
        Catch ex As Exception
            ' Out-of-range lRow values (including ones too large for CInt) and failed conversions
            ' land here. The partly filled object is still returned below.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        'Return result
        Return typFML_Container

    End Function
    'Update
    Public Shared Function UpdateFML_Container(ByVal typFML_Container As cls_FML_Container, ByVal typConnection As clsConnectionVars) As Boolean
        ' bResult carries the outcome through the execute, lines and commit steps. Any False stops
        ' the later steps and leads to rollback.
        Dim bResult As Boolean = False
        Dim sSQL As String = ""

        Try

            ' The statement is built before the transaction opens. If building fails, the returned
            ' LogCriticalError call is what gets executed in place of the update.
            sSQL = GetSQL_Update_FML_Container(typFML_Container, typConnection)

            ' If the transaction cannot start, the method returns False at once. Nothing has been
            ' written, and no error is reported here.
            If typConnection.dbcConnector.BeginTransaction = False Then
                Return False
            End If

            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bResult = True Then
                ' Container lines are saved only after the header UPDATE succeeded, and before
                ' commit. A failure while saving lines therefore rolls back the header change too.
                bResult = clsContainerLine.SaveContainerLines(typFML_Container, typConnection)
            End If

            If bResult = True Then
                bResult = typConnection.dbcConnector.CommitTransaction()
            End If

            ' A False from the execute, the line save or the commit all end here: the transaction
            ' is rolled back and the connector's last error is reported.
            If bResult = False Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            ' On an exception the handler reports first and the rollback follows. bResult keeps
            ' whatever value it held when the exception occurred.
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            typConnection.dbcConnector.RollbackTransaction()
        End Try

        Return bResult
    End Function
    'Insert
    Public Shared Function InsertFML_Container(ByVal typFML_Container As cls_FML_Container, ByVal typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
        ' bWithinTxn = True means the caller owns the transaction. This method then never begins,
        ' commits or rolls back, and does not reset the ID. Only exceptions are reported, so the
        ' caller must act on a False result itself.
        Dim bResult As Boolean = False
        Dim sSQL As String = ""

        Try

            sSQL = GetSQL_Insert_FML_Container(typFML_Container, typConnection)

            If bWithinTxn = False Then
                'start transaction
                If typConnection.dbcConnector.BeginTransaction = False Then
                    Return False
                End If
            End If

            'Execute insert statement
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            'Obtain identity value
            If bResult = True Then
                ' The new ID is copied onto the object before SaveContainerLines receives that
                ' same object, so the lines can be saved against the inserted container.
                typFML_Container.ID = typConnection.dbcConnector.Identity
            End If

            If bResult = True Then
                bResult = clsContainerLine.SaveContainerLines(typFML_Container, typConnection)
            End If

            If bWithinTxn = False Then
                If bResult = True Then
                    'commit transaction
                    bResult = typConnection.dbcConnector.CommitTransaction
                End If

                If bResult = False Then
                    ' On failure the ID is set back to 0, so the object does not keep the identity
                    ' of a row that was rolled back.
                    typFML_Container.ID = 0
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            ' Rolls back only when this method opened the transaction itself. Inside a caller's
            ' transaction, the rollback is left to the caller.
            If bWithinTxn = False Then
                typConnection.dbcConnector.RollbackTransaction()
            End If
        End Try

        Return bResult
    End Function

    ''' <summary>
    ''' Returns True when any batch card whose status is Entered or InProgress lists this container.
    ''' The status IDs are fetched through clsBatchCardStatusVar each time the method is called.
    ''' Only whether a row comes back is used, so TOP 2 keeps the fetch small.
    ''' </summary>
    Public Shared Function ContainerUsedInBatch(ByVal lContainerID As Long, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 2 FML_BatchCard.ID "
            sSQL &= " FROM  FML_BatchCardContainer "
            sSQL &= " INNER JOIN FML_BatchCard ON FML_BatchCard.ID = FML_BatchCardContainer.BatchCardID "
            sSQL &= " WHERE FML_BatchCard.StatusID IN( " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.Entered, typConnection, ManageParameters.ReturnTypes.ID)
            sSQL &= ", " & clsBatchCardStatusVar.GetValue(eBatchCardStatus.InProgress, typConnection, ManageParameters.ReturnTypes.ID)
            sSQL &= " ) AND FML_BatchCardContainer.ContainerID = " & lContainerID

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            ' DatasetIsEmpty True (no batch uses the container) gives False. False (rows found)
            ' gives True. Error is reported and also gives True.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                   ex, _
                                                   MsgBoxStyle.Critical)
        End Try
        ' Reached after an exception or an unlisted DatasetIsEmpty value, and answers True, the
        ' same as a found batch.
        Return True
    End Function


    'Get SQL Insert
    Public Shared Function GetSQL_Insert_FML_Container(ByVal typFML_Container As cls_FML_Container, ByVal typConnection As clsConnectionVars) As String
        'Initialise result
        Dim sSQL As String = ""

        Try

            Dim typNewFML_Container As cls_FML_Container = typFML_Container


            'Build insert statement
            sSQL = " INSERT INTO [FML_Container] "
            ' The column list and the VALUES list below must stay in the same order, so any new
            ' column goes at the same position in both. ID is left out and read back through
            ' Identity after execution.
            sSQL &= " ( "

            'Code
            sSQL &= "  [Code] "

            'Description
            sSQL &= ", [Description] "

            'Capacity
            sSQL &= ", [Capacity] "

            'Type
            sSQL &= ", [Type] "

            'ProductID
            sSQL &= ", [ProductID] "

            'LastUpdated
            sSQL &= ", [LastUpdated] "

            'Active
            sSQL &= ", [Active] "

            'KiloCapacityFlag
            sSQL &= ", [KiloCapacityFlag] "


            sSQL &= " ) "
            sSQL &= " VALUES "
            ' Capacity uses InvariantCulture, so 12.5 is written as 12.5 even under a culture
            ' whose decimal separator is a comma. The comma form would split into two values.
            ' LastUpdated uses the server's getdate(), not the object's value.
            sSQL &= " ( "

            'Code
            sSQL &= "  " & typConnection.dbcConnector.Str2SQL(typNewFML_Container.Code)

            'Description
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typNewFML_Container.Description)

            'Capacity
            sSQL &= ", " & typNewFML_Container.Capacity.ToString(System.Globalization.CultureInfo.InvariantCulture)

            'Type
            sSQL &= ", " & typConnection.dbcConnector.Str2SQL(typNewFML_Container.Type)

            'ProductID
            sSQL &= ", " & typNewFML_Container.ProductID
            'LastUpdated
            sSQL &= ", getdate() "

            'Active
            sSQL &= ", " & typNewFML_Container.Active

            'KiloCapacityFlag
            sSQL &= ", " & CInt(typNewFML_Container.KiloCapacityFlag)


            sSQL &= " ) "

        Catch ex As Exception
            ' On failure the method returns EXEC LogCriticalError with the method name instead of
            ' an INSERT, so the caller still gets a statement to execute. The error is also
            ' reported.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        'Return SQL statement
        Return sSQL

    End Function
    'Get SQL Update
    Public Shared Function GetSQL_Update_FML_Container(ByVal typFML_Container As cls_FML_Container, ByVal typConnection As clsConnectionVars) As String
        'Initialise result
        Dim sSQL As String = ""

        Try

            'Build UPDATE statement
            Dim typNewFML_Container As cls_FML_Container = typFML_Container

            ' Sets the same columns as the insert. LastUpdated is again taken from getdate(), so
            ' any LastUpdated value on the object is ignored.
            sSQL = " UPDATE [FML_Container] "
            sSQL &= " SET "

            'Code
            sSQL &= "  [Code] = " & typConnection.dbcConnector.Str2SQL(typNewFML_Container.Code)

            'Description
            sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(typNewFML_Container.Description)

            'Capacity
            sSQL &= ", [Capacity] = " & typNewFML_Container.Capacity.ToString(System.Globalization.CultureInfo.InvariantCulture)

            'Type
            sSQL &= ", [Type] = " & typConnection.dbcConnector.Str2SQL(typNewFML_Container.Type)

            'ProductID
            sSQL &= ", [ProductID] = " & typNewFML_Container.ProductID

            'LastUpdated
            sSQL &= ", [LastUpdated] = getdate() "

            'Active
            sSQL &= ", [Active] = " & typNewFML_Container.Active

            'KiloCapacityFlag
            sSQL &= ", [KiloCapacityFlag] = " & CInt(typNewFML_Container.KiloCapacityFlag)


            ' Only the row whose ID matches the object is updated. For ID 42 the tail reads WHERE
            ' [ID] = 42.
            sSQL &= " WHERE "
            sSQL &= " [ID] "
            sSQL &= " = "
            sSQL &= typNewFML_Container.ID

        Catch ex As Exception
            ' Same fallback as the insert builder: the LogCriticalError call is returned in place
            ' of the UPDATE.
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

        End Try

        'Return SQL statement
        Return sSQL
    End Function
    'Get SQL Delete
    Public Shared Function GetSQL_Delete_FML_Container(ByVal typFML_Container As cls_FML_Container, ByVal typConnection As clsConnectionVars) As String
        'Initialise result
        Dim sSQL As String = ""

        Try
            ' Only builds the text and does not execute it. No container lines are touched here.
            sSQL = " DELETE [FML_Container] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typFML_Container.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        'Return SQL statement
        Return sSQL

    End Function
    'Get SQL Select
    Public Shared Function GetSQL_FML_Container(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        'Initialise result
        Dim sSQL As String = ""

        ' sCondition is appended verbatim after FROM, so it must supply its own WHERE or ORDER BY.
        ' An empty string selects every row. For example, " WHERE [ID] = 7" gives "... FROM
        ' [FML_Container]  WHERE [ID] = 7".
        Try
            'Build SQL Statement
            sSQL = " SELECT "

            'ID
            sSQL &= "  [ID] "

            'Code
            sSQL &= ", [Code] "

            'Description
            sSQL &= ", [Description] "

            'Capacity
            sSQL &= ", [Capacity] "

            'Type
            sSQL &= ", [Type] "

            'ProductID
            sSQL &= ", [ProductID] "

            'LastUpdated
            sSQL &= ", [LastUpdated] "

            'Active
            sSQL &= ", [Active] "

            'KiloCapacityFlag
            sSQL &= ", [KiloCapacityFlag] "
            ' These column names must match the ones Populate_FML_Container reads. Dropping one
            ' here makes its drData lookup throw.
            sSQL &= " FROM [FML_Container] "

            sSQL &= sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        'Return SQL statement
        Return sSQL
    End Function

    'This is where you would add functions which, usually, retrieve and populate from the database

    'Get SQL Business Object
    Public Shared Function GetFML_Container(ByVal lFML_ContainerID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bPopulateLines As Boolean = False) As cls_FML_Container
        'Initialise result
        Dim typFML_Container As New cls_FML_Container

        Try
            ' Turns the ID into a clause and delegates to the string overload. For example, ID 15
            ' becomes " WHERE [ID] = 15".
            typFML_Container = GetFML_Container(" WHERE [ID] = " & lFML_ContainerID, typConnection, bPopulateLines)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        'Return result
        Return typFML_Container
    End Function

    ''' <summary>
    ''' Only the first row is mapped, even when the clause matches several. When nothing matches,
    ''' the default object from Populate_FML_Container comes back.
    ''' </summary>
    Public Shared Function GetFML_Container(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars, Optional ByVal bPopulateLines As Boolean = False) As cls_FML_Container
        'Initialise result
        Dim typFML_Container As New cls_FML_Container
        Try

            'Initialising dataset
            Dim dtsDataset As DataSet
            'Initialising SQL statement
            Dim sSQL As String = ""

            'Create select statement
            sSQL = GetSQL_FML_Container(typConnection, sSearchClause)

            'Run select statement and populate dataset
            dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)

            'populate business object
            typFML_Container = Populate_FML_Container(dtsDataset, typConnection)

            If bPopulateLines Then
                ' Runs whenever bPopulateLines is True, even if no row matched and the object is
                ' still the default one.
                clsContainerLine.PopulateLines(typFML_Container, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        'Return result
        Return typFML_Container
    End Function


    ''' <summary>
    ''' lExceptID excludes the record being edited, so the record does not count as a duplicate of
    ''' its own code. Errors and exceptions return True, the same as a duplicate.
    ''' </summary>
    Public Shared Function IsExist_FML_ContainerCode(ByVal sCode As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            sSQL = "SELECT ID FROM FML_Container WHERE Code = " & typConnection.dbcConnector.Str2SQL(sCode)
            sSQL &= " AND ID <> " & lExceptID

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True

                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                   ex, _
                                                   MsgBoxStyle.Critical)
        End Try
        Return True


    End Function

    ''' <summary>
    ''' Only active containers count: YesNoType.Yes is concatenated as its numeric value. The
    ''' product ID arrives as a String and is quoted through Str2SQL. Errors return True.
    ''' </summary>
    Public Shared Function IsExist_FML_ContainerProduct(ByVal lProductID As String, ByVal lExceptID As Long, ByVal typConnection As clsConnectionVars) As Boolean

        Try
            Dim sSQL As String = ""
            sSQL = "SELECT ID FROM FML_Container WHERE ProductID = " & typConnection.dbcConnector.Str2SQL(lProductID)
            sSQL &= " AND ID <> " & lExceptID
            sSQL &= " AND Active = " & YesNoType.Yes

            Dim dts As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dts)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                         typConnection.dbcConnector.GetErrorException, _
                                                         MsgBoxStyle.Critical)
                    Return True
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, _
                                                   ex, _
                                                   MsgBoxStyle.Critical)
        End Try
        ' Fallback after an exception, and answers True.
        Return True


    End Function


#Region "Behaviour functions"

    'This the the function of the iGetDetails behaviour

    ' Usage Post Completion
    ' If eSearch is the ID field, pass the ID; the code and the description will be populated.

    ' Else, pass the code or the description to search by, as chosen by
    ' ByVal eSearch as eSearchField - The field you are searching on

    Public Function GetDetails(ByRef lID As Long, ByRef sCode As String, ByRef sDescription As String, _
                                 ByVal sSearch1 As String, ByVal sSearch2 As String, _
                                 ByVal eSearch As AdvancedTextBox.eSearchField, _
                                 ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        'Only return true under known circumstances
        Try
            ' Selects ID, Code and Description. eSearch decides which of the ByRef inputs forms
            ' the WHERE clause.
            Dim sSQL As String = ""
            sSQL &= " SELECT "
            sSQL &= "  [FML_Container].[ID] "
            sSQL &= ", Code"
            sSQL &= ", Description"
            sSQL &= " FROM [FML_Container] "

            ' An ID search uses lID exactly as passed in. The Code and Description searches read
            ' the incoming sCode or sDescription.
            If eSearch = AdvancedTextBox.eSearchField.ID Then
                sSQL &= " WHERE [FML_Container].[ID] = " & lID
            Else
                sSQL &= " WHERE "
                Select Case eSearch
                    Case AdvancedTextBox.eSearchField.Code
                        sSQL &= " Code = " & chlHandler.DatabaseObject.Str2SQL(sCode)
                    Case AdvancedTextBox.eSearchField.Description
                        sSQL &= " Description = " & chlHandler.DatabaseObject.Str2SQL(sDescription)
                End Select
            End If

            ' Queries through chlHandler.DatabaseObject rather than a clsConnectionVars, so the
            ' caller's handler decides which connection is used.
            Dim dts As DataSet = chlHandler.DatabaseObject.GetDataSet(sSQL)
            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(dts)

                Case TrueFalseErrorType.Error
                    chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException, MsgBoxStyle.Critical)
                    Return False

                Case TrueFalseErrorType.True
                    'Record has been deleted from another terminal or error occuring
                    Return False
                ' More than one match returns False and leaves every ByRef value unchanged.
                ' Exactly one row overwrites all three, so a Code search also fills lID and
                ' sDescription.
                Case TrueFalseErrorType.False
                    'Returned 1 or more records

                    If dts.Tables(0).Rows.Count > 1 Then
                        Return False
                    End If

                    'Populate result
                    sCode = CStr(dts.Tables(0).Rows(0).Item("Code"))
                    ' If Description is DBNull, CStr throws into the Catch. sCode has already been
                    ' overwritten by then, yet the method returns False.
                    sDescription = CStr(dts.Tables(0).Rows(0).Item("Description"))
                    lID = CLng(dts.Tables(0).Rows(0).Item("ID"))

                    Return True

                ' Unlisted DatasetIsEmpty results fall through to the closing Return False.
                Case Else
            End Select

        Catch ex As Exception
            ' Any exception is reported here, and the method then returns False below.
            chlHandler.Err_Handler(MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        'Function failure occured. 
        'Handle any failure caused by the program and update GetDetails = False
        Return False
    End Function

#End Region

End Class
