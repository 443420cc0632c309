' Stores and reads QA_ProductLabTest rows, each linking a product to a lab test. The GetSQL_
' functions only build SQL text. The Insert, Update and Delete functions run that text with
' dbcConnector.ExecSQL, and the Get functions run a select and pass the dataset to
' Populate_QA_ProductLabTest, which reads a single row. Each public method catches its own
' exceptions and reports them, and any connector error, through chlHandler.Err_Handler. Failure
' therefore shows up as a False return or an object with ID 0, not as an exception.
Imports ICS
Imports DBConnector
Imports ICS_Enums
Imports ICS_Security
Imports CentralHandlerLibrary
Imports CommonLibrary

Public Class clsQA_ProductLabTest

#Region "Populate Functions"
    ''' <summary>
    ''' Reads row lRow, the first by default, into a new object; an empty dataset leaves the
    ''' defaults, so ID stays 0.
    ''' </summary>
    Public Shared Function Populate_QA_ProductLabTest(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional lRow As Long = 0) As cls_QA_ProductLabTest
        Dim typQA_ProductLabTest As New cls_QA_ProductLabTest
        Try
            With typQA_ProductLabTest
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                    Case TrueFalseErrorType.False
                        With dtsDataset.Tables(0).Rows(lRow)
                            typQA_ProductLabTest.ID = .Item("ID")
                            typQA_ProductLabTest.ProductID = .Item("ProductID")
                            typQA_ProductLabTest.LabTestID = .Item("LabTestID")

                        End With
                    Case TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End Select
            End With
        Catch ex As Exception
            ' The object is not reset here, so fields assigned before the failing column still
            ' reach the caller.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typQA_ProductLabTest
    End Function

#End Region

#Region "Update Functions"

    ''' <summary>
    ''' Rewrites ProductID and LabTestID of the row whose ID matches the object's ID, so the object
    ''' must carry an ID from an earlier insert or read.
    ''' </summary>
    Public Shared Function UpdateQA_ProductLabTest(ByVal typQA_ProductLabTest As cls_QA_ProductLabTest, ByVal typConnection As clsConnectionVars) As Boolean
        UpdateQA_ProductLabTest = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Update_QA_ProductLabTest(typQA_ProductLabTest, typConnection)
            UpdateQA_ProductLabTest = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not UpdateQA_ProductLabTest Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Insert Functions"
    Public Shared Function InsertQA_ProductLabTest(ByVal typQA_ProductLabTest As cls_QA_ProductLabTest, ByVal typConnection As clsConnectionVars) As Boolean
        InsertQA_ProductLabTest = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_Insert_QA_ProductLabTest(typQA_ProductLabTest, typConnection)
            InsertQA_ProductLabTest = typConnection.dbcConnector.ExecSQL(sSQL)
            ' Reads the connector's identity right after a successful insert and stores it in the
            ' passed object, which is the same instance the caller holds; later Update and Delete
            ' calls key on this ID.
            If InsertQA_ProductLabTest Then typQA_ProductLabTest.ID = typConnection.dbcConnector.Identity
            If Not InsertQA_ProductLabTest Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "Delete Functions"
    ''' <summary>
    ''' Removes only the row whose ID matches the object's ID.
    ''' </summary>
    Public Shared Function DeleteQA_ProductLabTest(ByVal typQA_ProductLabTest As cls_QA_ProductLabTest, ByVal typConnection As clsConnectionVars) As Boolean
        DeleteQA_ProductLabTest = False
        Try
            Dim sSQL As String = ""
            sSQL = GetSQL_Delete_QA_ProductLabTest(typQA_ProductLabTest, typConnection)
            DeleteQA_ProductLabTest = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not DeleteQA_ProductLabTest Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

    ''' <summary>
    ''' Removes every lab test link for the product in one statement; for example, product 42 loses
    ''' all its links.
    ''' </summary>
    Public Shared Function DeleteQA_ProductLabTest(lProductID As Long, typConnection As clsConnectionVars) As Boolean

        DeleteQA_ProductLabTest = False
        Try
            Dim sSQL As String = ""
            ' The predicate is passed without WHERE because the String overload of
            ' GetSQL_Delete_QA_ProductLabTest adds the keyword itself, unlike
            ' GetSQL_QA_ProductLabTest.
            sSQL = GetSQL_Delete_QA_ProductLabTest("ProductID = " & lProductID, typConnection)
            DeleteQA_ProductLabTest = typConnection.dbcConnector.ExecSQL(sSQL)
            If Not DeleteQA_ProductLabTest Then
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Function

#End Region

#Region "SQL Functions"
    ''' <summary>
    ''' Only ProductID and LabTestID are written; InsertQA_ProductLabTest reads the new ID back as
    ''' the connector's identity.
    ''' </summary>
    Public Shared Function GetSQL_Insert_QA_ProductLabTest(ByVal typQA_ProductLabTest As cls_QA_ProductLabTest, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typQA_ProductLabTest

                sSQL = " INSERT INTO [QA_ProductLabTest] "
                sSQL += " ( "
                sSQL += "  [ProductID] "
                sSQL += ", [LabTestID] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                sSQL += "  " & .ProductID
                sSQL += ", " & .LabTestID
                sSQL += " ) "
            End With
        Catch ex As Exception
            ' On failure the builder returns an EXEC LogCriticalError call naming this method, so
            ' the executor runs that call instead of the insert.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Update_QA_ProductLabTest(ByVal typQA_ProductLabTest As cls_QA_ProductLabTest, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typQA_ProductLabTest

                sSQL = " UPDATE [QA_ProductLabTest] "
                sSQL += " SET "
                sSQL += "  [ProductID] = " & .ProductID
                sSQL += ", [LabTestID] = " & .LabTestID
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                sSQL &= .ID
            End With
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    Public Shared Function GetSQL_Delete_QA_ProductLabTest(ByVal typQA_ProductLabTest As cls_QA_ProductLabTest, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [QA_ProductLabTest] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typQA_ProductLabTest.ID
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition follows WHERE directly, so it must be a non-empty bare predicate such as
    ''' ProductID = 5.
    ''' </summary>
    Public Shared Function GetSQL_Delete_QA_ProductLabTest(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            sSQL = " DELETE [QA_ProductLabTest] "
            sSQL += " WHERE "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' sCondition is appended as is, so it must start with its own WHERE; when it is omitted, the
    ''' select returns every row.
    ''' </summary>
    Public Shared Function GetSQL_QA_ProductLabTest(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ProductID] "
            sSQL += ", [LabTestID] "
            sSQL += " FROM [QA_ProductLabTest] "
            sSQL += sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL
    End Function

    ''' <summary>
    ''' Wraps the ID in a WHERE clause and defers to the search overload; an ID with no row yields
    ''' an object with ID 0.
    ''' </summary>
    Public Shared Function GetQA_ProductLabTest(ByVal lQA_ProductLabTestID As Long, ByVal typConnection As clsConnectionVars) As cls_QA_ProductLabTest
        Dim typQA_ProductLabTest As New cls_QA_ProductLabTest
        Try
            typQA_ProductLabTest = GetQA_ProductLabTest(" WHERE [ID] = " & lQA_ProductLabTestID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typQA_ProductLabTest
    End Function

    ''' <summary>
    ''' Populates only the first row, so a clause matching several rows returns just the first row
    ''' the database gives back.
    ''' </summary>
    Public Shared Function GetQA_ProductLabTest(sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_QA_ProductLabTest
        Dim typQA_ProductLabTest As New cls_QA_ProductLabTest
        Try
            Dim dtsQA_ProductLabTest As DataSet
            Dim sSQL As String = ""
            sSQL = GetSQL_QA_ProductLabTest(typConnection, sSearchClause)
            dtsQA_ProductLabTest = typConnection.dbcConnector.GetDataSet(sSQL)
            typQA_ProductLabTest = Populate_QA_ProductLabTest(dtsQA_ProductLabTest, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typQA_ProductLabTest
    End Function

    ''' <summary>
    ''' Returns the full Param rows of the lab tests linked to the product rather than the link
    ''' rows, one row per link. The product filter sits in the INNER JOIN condition, which limits
    ''' rows just as a WHERE would. If the query throws, the empty DataSet created here is returned
    ''' rather than Nothing.
    ''' </summary>
    Public Shared Function GetProductLabTestDetail(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As DataSet

        Dim dtsProductLabTest As New DataSet

        Try
            Dim sSQL As String = ""

            sSQL += " SELECT"
            sSQL += " " & vbTab & "Test.*"
            sSQL += " FROM"
            sSQL += " " & vbTab & "QA_ProductLabTest "
            sSQL += " " & vbTab & "INNER JOIN [Param] As Test ON (QA_ProductLabTest.LabTestID = Test.ID AND QA_ProductLabTest.ProductID = " & lProductID & ")"

            dtsProductLabTest = typConnection.dbcConnector.GetDataSet(sSQL)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return dtsProductLabTest

    End Function

#End Region

End Class
