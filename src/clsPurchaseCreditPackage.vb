' Reads, writes and rebuilds the rows that link a purchase credit to warehouse packages in the
' PurchaseCreditPackage table. The GetSQL_ functions only build statement text, while the Insert,
' Update, Save and Get functions run that text through typConnection.dbcConnector and report
' failures through typConnection.chlHandler, returning False, an empty list or a default object
' instead of throwing. SavePurchaseCreditPackages is the main path: it first undoes the credit's
' existing links and package reservations, then inserts one link per PackageLines entry and marks
' each package reserved or despatched. GetPurchaseCreditPackage reads links back, turning each
' result row into an object through Populate_PurchaseCreditPackage.
Imports DBConnector

Public Class clsPurchaseCreditPackage

    ''' <summary>
    ''' Copies row lRow of the first table into a new object; an empty dataset leaves every field at
    ''' its default, so callers get an object with ID 0 rather than Nothing. An out-of-range lRow or
    ''' a missing or null column is caught and reported, and the partly filled object is returned.
    ''' </summary>
    Public Shared Function Populate_PurchaseCreditPackage(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_PurchaseCreditPackage

        Dim typPurchaseCreditPackage As New cls_PurchaseCreditPackage
        Try
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)
                        typPurchaseCreditPackage.ID = .Item("ID")
                        typPurchaseCreditPackage.PurchaseCreditID = .Item("PurchaseCreditID")
                        typPurchaseCreditPackage.PackageID = .Item("PackageID")
                        ' The column value is assigned straight to the YesNoType field, so it has
                        ' to hold one of that enum's numeric values.
                        typPurchaseCreditPackage.CreatedAfterDespatch = .Item("CreatedAfterDespatch")
                    End With
            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typPurchaseCreditPackage

    End Function

    ''' <summary>
    ''' Runs the UPDATE from GetSQL_Update_PurchaseCreditPackage, which matches on ID, so the object
    ''' must carry the ID of an existing row. Returns the connector's ExecSQL result; an exception
    ''' leaves the result at False.
    ''' </summary>
    Public Shared Function UpdatePurchaseCreditPackage(ByVal typPurchaseCreditPackage As cls_PurchaseCreditPackage, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bUpdated As Boolean = False
        Try

            Dim sSQL As String = ""

            'Do Update
            sSQL = clsPurchaseCreditPackage.GetSQL_Update_PurchaseCreditPackage(typPurchaseCreditPackage, typConnection)
            bUpdated = typConnection.dbcConnector.ExecSQL(sSQL)
            If bUpdated = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bUpdated

    End Function

    ''' <summary>
    ''' Inserts one link row; unlike SavePurchaseCreditPackages it does not read the new ID back, so
    ''' the object's ID is unchanged after the call.
    ''' </summary>
    Public Shared Function InsertPurchaseCreditPackage(ByVal typPurchaseCreditPackage As cls_PurchaseCreditPackage, ByVal typConnection As clsConnectionVars) As Boolean

        Dim bInsert As Boolean = False
        Try

            Dim sSQL As String = ""

            sSQL = clsPurchaseCreditPackage.GetSQL_Insert_PurchaseCreditPackage(typPurchaseCreditPackage, typConnection)
            bInsert = typConnection.dbcConnector.ExecSQL(sSQL)
            If bInsert = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return bInsert

    End Function

    ''' <summary>
    ''' Builds an INSERT that leaves out [ID], so the database assigns it. Values are written as
    ''' bare numbers, e.g. PurchaseCreditID 42 and PackageID 7 give VALUES ( 42 , 7 , n ), where n
    ''' is the numeric value of CreatedAfterDespatch.
    ''' </summary>
    Public Shared Function GetSQL_Insert_PurchaseCreditPackage(ByVal typPurchaseCreditPackage As cls_PurchaseCreditPackage, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            With typPurchaseCreditPackage
                sSQL &= " INSERT INTO [PurchaseCreditPackage] "
                sSQL &= " ( "
                sSQL &= "    [PurchaseCreditID] "
                sSQL &= "  , [PackageID] "
                sSQL &= "  , [CreatedAfterDespatch] "
                sSQL &= " ) "
                sSQL &= " VALUES "
                sSQL &= " ( "
                sSQL &= "    " & .PurchaseCreditID
                sSQL &= "  , " & .PackageID
                sSQL &= "  , " & CInt(.CreatedAfterDespatch)
                sSQL &= " ) "
            End With

        Catch ex As Exception
            ' On failure the text becomes a call to the LogCriticalError procedure naming this
            ' method, so a caller that executes the result runs that call instead of a half-built
            ' statement; the other builders below follow the same pattern.
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Rewrites every column except ID, matching on ID; an object still holding ID 0 affects only a
    ''' row whose ID is 0.
    ''' </summary>
    Public Shared Function GetSQL_Update_PurchaseCreditPackage(ByVal typPurchaseCreditPackage As cls_PurchaseCreditPackage, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            With typPurchaseCreditPackage
                sSQL &= " UPDATE [PurchaseCreditPackage] "
                sSQL &= "   SET "
                sSQL &= "      [PurchaseCreditID] = " & .PurchaseCreditID
                sSQL &= "    , [PackageID] = " & .PackageID
                sSQL &= "    , [CreatedAfterDespatch] = " & CInt(.CreatedAfterDespatch)
                sSQL &= " WHERE [ID] = " & .ID
            End With

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Deletes only the row whose ID matches; it leaves the reservation flags on WMS_Package
    ''' untouched, unlike GetSQL_RollbackPackages.
    ''' </summary>
    Public Shared Function GetSQL_Delete_PurchaseCreditPackage(ByVal typPurchaseCreditPackage As cls_PurchaseCreditPackage, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            sSQL &= " DELETE [PurchaseCreditPackage] "
            sSQL &= " WHERE "
            sSQL &= " [ID] = " & typPurchaseCreditPackage.ID

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must start with a space and its
    ''' own keyword, as in " WHERE PurchaseCreditID = 42" from GetPurchaseCreditPackage; the default
    ''' empty string selects every row.
    ''' </summary>
    Public Shared Function GetSQL_PurchaseCreditPackage(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSQL As String = ""
        Try

            sSQL &= " SELECT "
            sSQL &= "   [ID] "
            sSQL &= " , [PurchaseCreditID] "
            sSQL &= " , [PackageID] "
            sSQL &= " , [CreatedAfterDespatch] "
            sSQL &= " FROM [PurchaseCreditPackage] "
            sSQL &= sCondition

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Returns two statements in one batch for a single credit: first clear IsReserved on every
    ''' package linked to it, then delete those links. The order matters because the UPDATE finds
    ''' the packages through the PurchaseCreditPackage rows that the DELETE removes; reversed, no
    ''' package would be unreserved.
    ''' </summary>
    Public Shared Function GetSQL_RollbackPackages(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars) As String

        Dim sSQL As String = ""
        Try

            sSQL &= " UPDATE WMS_Package " & vbNewLine
            sSQL &= "   SET IsReserved = 0 " & vbNewLine
            sSQL &= " FROM WMS_Package " & vbNewLine
            sSQL &= " INNER JOIN PurchaseCreditPackage ON PurchaseCreditPackage.PackageID = WMS_Package.ID " & vbNewLine
            sSQL &= " WHERE PurchaseCreditPackage.PurchaseCreditID = " & lPurchaseCreditID & vbNewLine
            sSQL &= " DELETE FROM PurchaseCreditPackage WHERE PurchaseCreditID = " & lPurchaseCreditID & vbNewLine

        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return sSQL

    End Function

    ''' <summary>
    ''' Replaces the credit's package links with the current contents of PackageLines and flags each
    ''' package reserved, or despatched when bDespatch is True. It returns True on full success, and
    ''' False as soon as any statement fails, with later lines left unprocessed.
    ''' </summary>
    Public Shared Function SavePurchaseCreditPackages(ByVal typPurchaseCredit As cls_PurchaseCredit, ByVal typConnection As clsConnectionVars, Optional ByVal bDespatch As Boolean = False) As Boolean

        Dim bResult As Boolean

        Try
            ' A credit already in Despatched status is left alone unless this is the despatch call
            ' itself, and that case counts as success.
            If typPurchaseCredit.StatusID = clsPurchaseCreditStatusVar.GetStatusID(ePurchaseCreditStatus.Despatched, typConnection) AndAlso bDespatch = False Then Return True

            Dim sSQL As String = ""
            ' Clearing first keeps the table in step with PackageLines: packages dropped from the
            ' list lose their link and reservation, and those still present are re-inserted below.
            ' With an empty PackageLines the result is just this rollback.
            sSQL = clsPurchaseCreditPackage.GetSQL_RollbackPackages(typPurchaseCredit.ID, typConnection)
            bResult = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bResult = True Then
                For i = 0 To typPurchaseCredit.PackageLines.Count - 1
                    ' The credit's ID is written onto each line before its INSERT is built, so the
                    ' link always points at this credit whatever the line held; this changes the
                    ' caller's objects in place.
                    typPurchaseCredit.PackageLines(i).PurchaseCreditID = typPurchaseCredit.ID
                    sSQL = clsPurchaseCreditPackage.GetSQL_Insert_PurchaseCreditPackage(typPurchaseCredit.PackageLines(i), typConnection)
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bResult = False Then Exit For
                    ' The new row's ID is read from the connector's Identity right after the
                    ' INSERT and kept on the line.
                    typPurchaseCredit.PackageLines(i).ID = typConnection.dbcConnector.Identity()

                    ' The despatch branch records who and when from chlHandler.UserID and the
                    ' database clock; the other branch only sets IsReserved, which
                    ' GetSQL_RollbackPackages clears again on the next save.
                    If bDespatch Then
                        sSQL = " UPDATE WMS_Package "
                        sSQL &= "  SET IsDespatched = " & CInt(YesNoType.Yes)
                        sSQL &= "    , DateDespatched = GETDATE() "
                        sSQL &= "    , DespatchedByID = " & typConnection.chlHandler.UserID
                        sSQL &= " WHERE ID = " & typPurchaseCredit.PackageLines(i).PackageID
                    Else
                        sSQL = " UPDATE WMS_Package "
                        sSQL &= "   SET IsReserved = " & CInt(YesNoType.Yes)
                        sSQL &= " WHERE ID = " & typPurchaseCredit.PackageLines(i).PackageID
                    End If
                    bResult = typConnection.dbcConnector.ExecTransaction(sSQL)
                    If bResult = False Then Exit For

                Next
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
            bResult = False
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Loads all link rows for one credit, in the order the database returns them. Both an empty
    ''' result and an error give an empty list, never Nothing.
    ''' </summary>
    Public Shared Function GetPurchaseCreditPackage(ByVal lPurchaseCreditID As Long, ByVal typConnection As clsConnectionVars) As List(Of cls_PurchaseCreditPackage)

        Dim aList As New List(Of cls_PurchaseCreditPackage)

        Try

            Dim sSQL As String = ""
            Dim dtsTemp As DataSet
            Dim alTemp As New List(Of cls_PurchaseCreditPackage)

            sSQL = clsPurchaseCreditPackage.GetSQL_PurchaseCreditPackage(typConnection, " WHERE PurchaseCreditID = " & lPurchaseCreditID)

            dtsTemp = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsTemp)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                Case DBConnector.TrueFalseErrorType.False
                    For i = 0 To dtsTemp.Tables(0).Rows.Count - 1
                        ' Each call gets the row index i, so it copies a different row of the same
                        ' dataset.
                        alTemp.Add(Populate_PurchaseCreditPackage(dtsTemp, typConnection, i))
                    Next
            End Select
            aList = alTemp

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return aList

    End Function

End Class
