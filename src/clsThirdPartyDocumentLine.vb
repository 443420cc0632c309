' Maps rows of the ThirdPartyDocumentLine table to and from cls_ThirdPartyDocumentLine objects by
' building SQL text and running it through the connector held in clsConnectionVars. The GetSQL_
' builders only produce statements; the Insert, Update and Save methods execute them. Reads go
' GetThirdPartyDocumentLine → GetSQL_ThirdPartyDocumentLine → GetDataSet →
' Populate_ThirdPartyDocumentLine, so the SELECT column list and the Populate field list must stay
' in step. Errors are reported through chlHandler.Err_Handler rather than thrown, so callers learn
' of failure only from a False result or a default object.
Imports DBConnector
Imports CentralHandlerLibrary
Imports ICS_Enums
Imports CommonLibrary
Imports DevExpress

Public Class clsThirdPartyDocumentLine


    ''' <summary>
    ''' Fills one object from row iRow of the first table; DatasetIsEmpty answers Error, False (rows
    ''' present) or True (empty), and on True nothing is copied, so a fresh object with ID 0 comes
    ''' back.
    ''' </summary>
    Public Shared Function Populate_ThirdPartyDocumentLine(ByVal dtsDataset As DataSet, _
                                                ByVal typConnection As clsConnectionVars, _
                                                Optional ByVal iRow As Integer = 0) As cls_ThirdPartyDocumentLine

        Dim typThirdPartyDocumentLine As New cls_ThirdPartyDocumentLine
        Try

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                Case TrueFalseErrorType.False
                    ' Text columns use ToString, so a DBNull becomes an empty string, but numeric
                    ' columns are assigned directly, so a DBNull there throws and the object is
                    ' returned only partly filled.
                    With dtsDataset.Tables(0).Rows(iRow)
                        typThirdPartyDocumentLine.ID = .Item("ID")
                        typThirdPartyDocumentLine.ThirdPartyDocumentID = .Item("ThirdPartyDocumentID")
                        typThirdPartyDocumentLine.ProductNumber = .Item("ProductNumber").ToString
                        typThirdPartyDocumentLine.ProductDescription = .Item("ProductDescription").ToString
                        typThirdPartyDocumentLine.ProductWarehouse = .Item("ProductWarehouse").ToString
                        typThirdPartyDocumentLine.Quantity = .Item("Quantity")
                        typThirdPartyDocumentLine.UnitOfMeasure = .Item("UnitOfMeasure").ToString
                        typThirdPartyDocumentLine.UnitPrice = .Item("UnitPrice")
                        typThirdPartyDocumentLine.PriceUOM = .Item("PriceUOM").ToString
                        typThirdPartyDocumentLine.DiscountPercent = .Item("DiscountPercent")
                        typThirdPartyDocumentLine.SubTotal = .Item("SubTotal")
                        typThirdPartyDocumentLine.TaxTotal = .Item("TaxTotal")
                        typThirdPartyDocumentLine.TotalAmount = .Item("TotalAmount")
                    End With
            End Select

        Catch ex As Exception
            ' The object is still returned after an exception, holding whatever fields were set
            ' before the failing column.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typThirdPartyDocumentLine

    End Function

    ''' <summary>
    ''' Runs a single UPDATE inside its own transaction, committing only when the statement
    ''' succeeded, so a failed commit is reported the same way as a failed statement.
    ''' </summary>
    Public Shared Function UpdateThirdPartyDocumentLine(ByVal typThirdPartyDocumentLine As cls_ThirdPartyDocumentLine, _
                                            ByVal typConnection As clsConnectionVars) As Boolean
        Dim bCompleted As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Update_ThirdPartyDocumentLine(typThirdPartyDocumentLine, typConnection)
            bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bCompleted Then
                bCompleted = typConnection.dbcConnector.CommitTransaction()
            End If

            ' Either a failed statement or a failed commit lands here; the error reported is the
            ' one the connector recorded, not a thrown exception.
            If Not bCompleted Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bCompleted

    End Function

    ''' <summary>
    ''' Same transaction pattern as UpdateThirdPartyDocumentLine, but the new row's ID is not read
    ''' back here, so the object's ID stays as passed in.
    ''' </summary>
    Public Shared Function InsertThirdPartyDocumentLine(ByVal typThirdPartyDocumentLine As cls_ThirdPartyDocumentLine, _
                                            ByVal typConnection As clsConnectionVars) As Boolean
        Dim bCompleted As Boolean = False
        Try
            Dim sSQL As String = ""

            typConnection.dbcConnector.BeginTransaction()

            sSQL = GetSQL_Insert_ThirdPartyDocumentLine(typThirdPartyDocumentLine, typConnection)
            bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bCompleted Then
                bCompleted = typConnection.dbcConnector.CommitTransaction()
            End If


            If Not bCompleted Then
                typConnection.dbcConnector.RollbackTransaction()
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                ' The connector's stored error is cleared after reporting, so a later failure is
                ' not mistaken for this one.
                typConnection.dbcConnector.ClearErrorException()
            End If

        Catch ex As Exception
            typConnection.dbcConnector.RollbackTransaction()
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bCompleted

    End Function

    ''' <summary>
    ''' ID is left out of the column list, so the database supplies it; SaveThirdPartyDocumentLines
    ''' reads it back through Identity.
    ''' </summary>
    Public Shared Function GetSQL_Insert_ThirdPartyDocumentLine(ByVal typThirdPartyDocumentLine As cls_ThirdPartyDocumentLine, _
                                              ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typThirdPartyDocumentLine

                sSQL = " INSERT INTO [ThirdPartyDocumentLine] "
                sSQL += " ( "
                sSQL += "  [ThirdPartyDocumentID] "
                sSQL += ", [ProductNumber] "
                sSQL += ", [ProductDescription] "
                sSQL += ", [ProductWarehouse] "
                sSQL += ", [Quantity] "
                sSQL += ", [UnitOfMeasure] "
                sSQL += ", [UnitPrice] "
                sSQL += ", [PriceUOM] "
                sSQL += ", [DiscountPercent] "
                sSQL += ", [SubTotal] "
                sSQL += ", [TaxTotal] "
                sSQL += ", [TotalAmount] "
                sSQL += " ) "
                sSQL += " VALUES "
                sSQL += " ( "
                ' Text values go through Str2SQL; numbers are appended in the invariant culture.
                sSQL += "  " & .ThirdPartyDocumentID
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ProductNumber)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ProductDescription)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.ProductWarehouse)
                ' Without the invariant culture a comma-decimal locale would turn 12.5 into 12,5,
                ' which SQL would read as two values and shift every later column.
                sSQL += ", " & Convert.ToString(.Quantity, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.UnitOfMeasure)
                sSQL += ", " & Convert.ToString(.UnitPrice, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & typConnection.dbcConnector.Str2SQL(.PriceUOM)
                sSQL += ", " & Convert.ToString(.DiscountPercent, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & Convert.ToString(.SubTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & Convert.ToString(.TaxTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", " & Convert.ToString(.TotalAmount, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += " ) "

            End With


        Catch ex As Exception
            ' On failure the caller gets a statement naming this method instead of a broken
            ' INSERT, so executing the result still records where it failed.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Overwrites every column except ID with the object's values, so fields left at their defaults
    ''' are written as those defaults.
    ''' </summary>
    Public Shared Function GetSQL_Update_ThirdPartyDocumentLine(ByVal typThirdPartyDocumentLine As cls_ThirdPartyDocumentLine, _
                                            ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""
        Try
            With typThirdPartyDocumentLine

                sSQL = " UPDATE [ThirdPartyDocumentLine] "
                sSQL += " SET "
                sSQL += "  [ThirdPartyDocumentID] = " & .ThirdPartyDocumentID
                sSQL += ", [ProductNumber] = " & typConnection.dbcConnector.Str2SQL(.ProductNumber)
                sSQL += ", [ProductDescription] = " & typConnection.dbcConnector.Str2SQL(.ProductDescription)
                sSQL += ", [ProductWarehouse] = " & typConnection.dbcConnector.Str2SQL(.ProductWarehouse)
                sSQL += ", [Quantity] = " & Convert.ToString(.Quantity, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [UnitOfMeasure] = " & typConnection.dbcConnector.Str2SQL(.UnitOfMeasure)
                sSQL += ", [UnitPrice] = " & Convert.ToString(.UnitPrice, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [PriceUOM] = " & typConnection.dbcConnector.Str2SQL(.PriceUOM)
                sSQL += ", [DiscountPercent] = " & Convert.ToString(.DiscountPercent, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [SubTotal] = " & Convert.ToString(.SubTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [TaxTotal] = " & Convert.ToString(.TaxTotal, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += ", [TotalAmount] = " & Convert.ToString(.TotalAmount, System.Globalization.CultureInfo.InvariantCulture)
                sSQL += " WHERE "
                sSQL += " [ID] "
                sSQL += " = "
                ' The WHERE matches on .ID alone; the object must carry the ID of an existing row
                ' for the update to touch anything.
                sSQL &= .ID

            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Only builds the DELETE text; it is not executed anywhere in this class.
    ''' </summary>
    Public Shared Function GetSQL_Delete_ThirdPartyDocumentLine(ByVal typThirdPartyDocumentLine As cls_ThirdPartyDocumentLine, _
                                            ByVal typConnection As clsConnectionVars) As String
        Dim sSQL As String = ""

        Try
            sSQL = " DELETE [ThirdPartyDocumentLine] "
            sSQL += " WHERE "
            sSQL += " [ID] = " & typThirdPartyDocumentLine.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' The column list here is what Populate_ThirdPartyDocumentLine reads by name, so adding a
    ''' column needs both places changed.
    ''' </summary>
    Public Shared Function GetSQL_ThirdPartyDocumentLine(ByVal typConnection As clsConnectionVars, _
                                         Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL += "  [ID] "
            sSQL += ", [ThirdPartyDocumentID] "
            sSQL += ", [ProductNumber] "
            sSQL += ", [ProductDescription] "
            sSQL += ", [ProductWarehouse] "
            sSQL += ", [Quantity] "
            sSQL += ", [UnitOfMeasure] "
            sSQL += ", [UnitPrice] "
            sSQL += ", [PriceUOM] "
            sSQL += ", [DiscountPercent] "
            sSQL += ", [SubTotal] "
            sSQL += ", [TaxTotal] "
            sSQL += ", [TotalAmount] "
            sSQL += " FROM [ThirdPartyDocumentLine] "
            ' sCondition is appended as is, so it must start with a space and its own WHERE or
            ' ORDER BY; the empty default selects every line.
            sSQL += sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return sSQL

    End Function


    ''' <summary>
    ''' A Long argument picks this overload, which turns the ID into a WHERE clause and passes it to
    ''' the String overload.
    ''' </summary>
    Public Shared Function GetThirdPartyDocumentLine(ByVal lThirdPartyDocumentLineID As Long, _
                                  ByVal typConnection As clsConnectionVars) As cls_ThirdPartyDocumentLine

        Dim typThirdPartyDocumentLine As New cls_ThirdPartyDocumentLine
        Try
            typThirdPartyDocumentLine = GetThirdPartyDocumentLine(" WHERE [ID] = " & lThirdPartyDocumentLineID, typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typThirdPartyDocumentLine

    End Function


    ''' <summary>
    ''' Only row 0 of the result is used, so a clause matching several lines yields the first; no
    ''' match yields a default object whose ID is 0.
    ''' </summary>
    Public Shared Function GetThirdPartyDocumentLine(ByVal sSearchClause As String, _
                                ByVal typConnection As clsConnectionVars) As cls_ThirdPartyDocumentLine

        Dim typThirdPartyDocumentLine As New cls_ThirdPartyDocumentLine
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_ThirdPartyDocumentLine(typConnection, sSearchClause)

            typThirdPartyDocumentLine = Populate_ThirdPartyDocumentLine(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return typThirdPartyDocumentLine

    End Function


    ''' <summary>
    ''' For sCode "A1" and lExceptID 5 this is True when any line other than ID 5 has ProductNumber
    ''' "A1"; the default 0 leaves out only a row with ID 0.
    ''' </summary>
    Public Shared Function IsExist_ThirdPartyDocumentLine(ByVal sCode As String, _
                              ByVal typConnection As clsConnectionVars, _
                              Optional ByVal lExceptID As Long = 0) As Boolean

        Dim bIsExist As Boolean = False
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_ThirdPartyDocumentLine( _
                                  typConnection, _
                                  " WHERE [ProductNumber] = " & typConnection.dbcConnector.Str2SQL(sCode) & _
                                  " AND [ID] <> " & lExceptID)

            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, vbCritical)
                    Return False
                ' DatasetIsEmpty answering False means rows were found, which is why False maps to
                ' True here.
                Case TrueFalseErrorType.False
                    Return True
                Case TrueFalseErrorType.True
                    Return False
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        ' Reached only after an exception, so that case reports False.
        Return bIsExist

    End Function


    ''' <summary>
    ''' Writes every line of the document with ExecTransaction but never begins, commits or rolls
    ''' back a transaction itself, so the caller owns those steps around the whole set.
    ''' </summary>
    Public Shared Function SaveThirdPartyDocumentLines(ByVal typThirdPartyDocument As cls_ThirdPartyDocument, _
                                                       ByVal typConnection As clsConnectionVars) As Boolean

        Dim bCompleted As Boolean

        Try
            Dim sSQL As String = ""

            bCompleted = True

            If Not bCompleted Then
                Return False
            End If

            ' A Nothing list gives False, while an empty list skips the loop and gives True.
            If typThirdPartyDocument.ThirdPartyDocumentLines Is Nothing Then Return False

            For iRowNo As Integer = 0 To (typThirdPartyDocument.ThirdPartyDocumentLines.Count - 1)
                With typThirdPartyDocument.ThirdPartyDocumentLines(iRowNo)

                    ' Each line is stamped with the parent's ID before its SQL is built, so newly
                    ' saved headers pass their ID down to their lines.
                    .ThirdPartyDocumentID = typThirdPartyDocument.ID

                    ' An ID above zero means the line already exists and is updated; zero or less
                    ' means it is inserted.
                    If .ID > 0 Then
                        sSQL = GetSQL_Update_ThirdPartyDocumentLine(typThirdPartyDocument.ThirdPartyDocumentLines(iRowNo), typConnection) & vbNewLine & vbNewLine
                        bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)
                    Else
                        sSQL = GetSQL_Insert_ThirdPartyDocumentLine(typThirdPartyDocument.ThirdPartyDocumentLines(iRowNo), typConnection) & vbNewLine & vbNewLine
                        bCompleted = typConnection.dbcConnector.ExecTransaction(sSQL)
                        ' Writing the new identity back means saving the same document again
                        ' updates these lines instead of inserting duplicates.
                        .ID = typConnection.dbcConnector.Identity
                    End If

                    ' Stops at the first failing line; earlier lines stay executed within the
                    ' caller's transaction, which the caller must roll back.
                    If Not bCompleted Then
                        Return False
                    End If

                End With
            Next

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

        Return bCompleted

    End Function

End Class
