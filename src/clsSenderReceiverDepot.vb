' Reads and writes the SenderReceiverDepot rows that link a sender/receiver to a depot and a
' pickup-delivery area, each with a distance and a default flag. The GetSQL_ functions assemble
' SQL text, and typConnection.dbcConnector runs it. The Get functions pass a WHERE clause into one
' SELECT builder and map either row 0 or every row into cls_SenderReceiverDepot objects through
' Populate_SenderReceiverDepot. SaveSenderReceiverDepot replaces a sender/receiver's whole set
' with one delete followed by one insert per item. Each method catches its exceptions, hands them
' to typConnection.chlHandler.Err_Handler and returns a fallback value: a default object, an empty
' list, False, Nothing or a LogCriticalError statement.
Imports DBConnector
Imports CentralHandlerLibrary
Public Class clsSenderReceiverDepot

#Region "Populate, Insert, Update, Delete SenderReceiverDepot"

    ''' <summary>
    ''' Maps one row of the first table of dtsDataset into a new cls_SenderReceiverDepot. lRow picks
    ''' the row, so the list builder calls it with 0, 1, 2 and so on over the same dataset. When the
    ''' dataset is empty or a step fails, the caller gets the freshly constructed object with ID 0
    ''' and IsDefault No, so ID = 0 is how callers see "not found".
    ''' </summary>
    Public Shared Function Populate_SenderReceiverDepot(ByVal dtsDataset As DataSet _
                                                      , ByVal typConnection As clsConnectionVars _
                                                      , Optional ByVal lRow As Long = 0) _
                                                      As cls_SenderReceiverDepot

        Dim dtrDatarow As DataRow

        Dim typSenderReceiverDepot As New cls_SenderReceiverDepot

        Try

            ' Only the False result (the dataset has rows) fills the object. True leaves the
            ' defaults untouched, and Error reports the connector's stored exception rather than a
            ' caught one.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)

                Case TrueFalseErrorType.False

                    ' If lRow is past the last row, Rows(lRow) throws; the Catch reports it and
                    ' the default object is still returned.
                    dtrDatarow = dtsDataset.Tables(0).Rows(lRow)

                    With typSenderReceiverDepot

                        ' Each Item is an Object converted implicitly to the field's type. A
                        ' DBNull in one of these columns throws at that assignment: earlier fields
                        ' stay filled and later ones keep their defaults. Only these six columns
                        ' are read, so the code and name columns added by
                        ' GetSQL_SenderReceiverDepot are ignored here.
                        .ID = dtrDatarow.Item("ID")
                        .SenderReceiverID = dtrDatarow.Item("SenderReceiverID")
                        .DepotID = dtrDatarow.Item("DepotID")
                        .AreaID = dtrDatarow.Item("AreaID")
                        .Distance = dtrDatarow.Item("Distance")
                        .IsDefault = dtrDatarow.Item("IsDefault")

                    End With

                    dtrDatarow = Nothing

                Case TrueFalseErrorType.True
                    ' No Rows found 

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                                       , typConnection.dbcConnector.GetErrorException _
                                                       , MsgBoxStyle.Critical)

            End Select

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        Finally
            dtrDatarow = Nothing

        End Try

        Return typSenderReceiverDepot

    End Function

    ''' <summary>
    ''' Builds the UPDATE for the object's ID and runs it, returning True only when ExecSQL reports
    ''' success. If the builder itself failed, the LogCriticalError statement it returns is what
    ''' gets executed.
    ''' </summary>
    Public Shared Function UpdateSenderReceiverDepot(ByVal typSenderReceiverDepot As cls_SenderReceiverDepot _
                                                   , ByVal typConnection As clsConnectionVars) _
                                                   As Boolean

        Dim bReturnValue As Boolean = False

        Try

            Dim ssql As String = ""

            ssql = GetSQL_Update_SenderReceiverDepot(typSenderReceiverDepot, typConnection)

            bReturnValue = typConnection.dbcConnector.ExecSQL(ssql)
            ' An ExecSQL failure is reported with the connector's stored exception, and False
            ' still reaches the caller.
            If bReturnValue = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                                   , typConnection.dbcConnector.GetErrorException _
                                                   , MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return bReturnValue

    End Function

    ''' <summary>
    ''' Same flow as UpdateSenderReceiverDepot but with the INSERT. Nothing is read back after the
    ''' insert, so the object's ID keeps whatever value it had before.
    ''' </summary>
    Public Shared Function InsertSenderReceiverDepot(ByVal typSenderReceiverDepot As cls_SenderReceiverDepot _
                                                   , ByVal typConnection As clsConnectionVars) _
                                                   As Boolean

        Dim bReturnValue As Boolean = False

        Try

            Dim ssql As String = ""

            ssql = GetSQL_Insert_SenderReceiverDepot(typSenderReceiverDepot, typConnection)

            bReturnValue = typConnection.dbcConnector.ExecSQL(ssql)
            If bReturnValue = False Then
                typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                                   , typConnection.dbcConnector.GetErrorException _
                                                   , MsgBoxStyle.Critical)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return bReturnValue

    End Function

#End Region


#Region "INSERT, UPDATE and DELETE SQL"


    ''' <summary>
    ''' ID is absent from the column list, so the new row's ID comes from the table rather than from
    ''' typSenderReceiverDepot.ID. Values are appended unquoted as numbers. For example,
    ''' SenderReceiverID 5, DepotID 2, AreaID 7 and Distance 12 give VALUES ( 5, 2, 7, 12, n ),
    ''' where n is the numeric value of IsDefault.
    ''' </summary>
    Public Shared Function GetSQL_Insert_SenderReceiverDepot(ByVal typSenderReceiverDepot As cls_SenderReceiverDepot _
                                                           , ByVal typConnection As clsConnectionVars) _
                                                           As String

        Dim ssql As String = ""

        Try

            With typSenderReceiverDepot
                ssql = " INSERT INTO [SenderReceiverDepot] "
                ssql = ssql & " ( "
                ssql = ssql & "  [SenderReceiverID] "
                ssql = ssql & ", [DepotID] "
                ssql = ssql & ", [AreaID] "
                ssql = ssql & ", [Distance] "
                ssql = ssql & ", [IsDefault] "

                ssql = ssql & " ) "
                ssql = ssql & " VALUES "
                ssql = ssql & " ( "
                ssql = ssql & "  " & .SenderReceiverID
                ssql = ssql & ", " & .DepotID
                ssql = ssql & ", " & .AreaID
                ssql = ssql & ", " & .Distance
                ssql = ssql & ", " & .IsDefault
                ssql = ssql & " ) "

            End With

        Catch ex As Exception
            ' On failure the returned text becomes a call to LogCriticalError carrying this
            ' method's name. Whoever executes the returned SQL then runs that call instead of an
            ' insert; the update and delete builders and the SELECT builder fall back the same
            ' way.
            ssql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return ssql

    End Function

    ''' <summary>
    ''' Rewrites all five data columns of the row whose ID equals .ID. For example, ID 14 and
    ''' DepotID 3 give "... [DepotID] = 3 ... WHERE [ID] = 14". An object with ID 0 matches only a
    ''' row whose ID is 0, if there is one.
    ''' </summary>
    Public Shared Function GetSQL_Update_SenderReceiverDepot(ByVal typSenderReceiverDepot As cls_SenderReceiverDepot _
                                                           , ByVal typConnection As clsConnectionVars) _
                                                           As String

        Dim ssql As String = ""

        Try

            With typSenderReceiverDepot

                ssql = " UPDATE [SenderReceiverDepot] "
                ssql = ssql & " SET "
                ssql = ssql & "  [SenderReceiverID] = " & .SenderReceiverID
                ssql = ssql & ", [DepotID] = " & .DepotID
                ssql = ssql & ", [AreaID] = " & .AreaID
                ssql = ssql & ", [Distance] = " & .Distance
                ssql = ssql & ", [IsDefault] = " & .IsDefault

                ssql = ssql & " WHERE "
                ssql = ssql & " [ID] "
                ssql = ssql & " = "
                ssql = ssql & .ID

            End With

        Catch ex As Exception
            ssql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return ssql

    End Function

    ''' <summary>
    ''' Removes the single link row identified by the object's ID; no other field of the object is
    ''' read.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SenderReceiverDepot(ByVal typSenderReceiverDepot As cls_SenderReceiverDepot _
                                                           , ByVal typConnection As clsConnectionVars) _
                                                           As String

        Dim ssql As String = ""

        Try

            ssql = " DELETE [SenderReceiverDepot] "
            ssql = ssql & " WHERE "
            ssql = ssql & " [ID] = " & typSenderReceiverDepot.ID

        Catch ex As Exception
            ssql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return ssql

    End Function

    ''' <summary>
    ''' This overload is keyed by SenderReceiverID and removes every link of that sender/receiver at
    ''' once. SaveSenderReceiverDepot relies on it to clear the old set before inserting the new
    ''' one.
    ''' </summary>
    Public Shared Function GetSQL_Delete_SenderReceiverDepot(ByVal lSenderReceiverID As Long _
                                                           , ByVal typConnection As clsConnectionVars) _
                                                           As String

        Dim ssql As String = ""

        Try

            ssql = " DELETE [SenderReceiverDepot] "
            ssql = ssql & " WHERE "
            ssql = ssql & " [SenderReceiverID] = " & lSenderReceiverID

        Catch ex As Exception
            ssql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return ssql

    End Function

#End Region


#Region "SELECT SQL"

    ''' <summary>
    ''' Every read goes through this SELECT. sCondition is appended straight after the last join, so
    ''' it must start with a space and carry its own WHERE; an empty string returns every link row.
    ''' </summary>
    Public Shared Function GetSQL_SenderReceiverDepot(ByVal sCondition As String _
                                                    , ByVal typConnection As clsConnectionVars) _
                                                    As String

        Dim ssql As String = ""

        Try

            ssql = " SELECT "
            ssql = ssql & "  SRD.[ID] "
            ssql = ssql & ", SRD.[SenderReceiverID] "
            ssql = ssql & ", SRD.[DepotID] "
            ssql = ssql & ", SRD.[AreaID] "
            ssql = ssql & ", SRD.[Distance] "
            ssql = ssql & ", SRD.[IsDefault] "
            ' The four extra columns come from clsCommonFunctions.GetSQL_MLField under the aliases
            ' DepotCode, DepotName, AreaCode and AreaDesc. Callers that use the dataset can read
            ' them, but Populate_SenderReceiverDepot does not.
            ssql = ssql & ", " & clsCommonFunctions.GetSQL_MLField(typConnection _
                                                                 , "Code" _
                                                                 , "Depot" _
                                                                 , "Depot_ML" _
                                                                 , "DepotCode")
            ssql = ssql & ", " & clsCommonFunctions.GetSQL_MLField(typConnection _
                                                                 , "Name" _
                                                                 , "Depot" _
                                                                 , "Depot_ML" _
                                                                 , "DepotName")
            ssql = ssql & ", " & clsCommonFunctions.GetSQL_MLField(typConnection _
                                                                 , "Code" _
                                                                 , "PD_Area" _
                                                                 , "PD_Area_ML" _
                                                                 , "AreaCode")
            ssql = ssql & ", " & clsCommonFunctions.GetSQL_MLField(typConnection _
                                                                 , "Description" _
                                                                 , "PD_Area" _
                                                                 , "PD_Area_ML" _
                                                                 , "AreaDesc")

            ssql = ssql & " FROM [SenderReceiverDepot] AS SRD "
            ' LEFT JOINs keep a link row even when its depot or area has no matching row in the
            ' joined tables.
            ssql = ssql & " LEFT JOIN TMS_Depot AS Depot ON Depot.ID = SRD.DepotID "
            ssql = ssql & " LEFT JOIN TMS_Depot_ML AS Depot_ML ON Depot_ML.DepotID = Depot.ID "
            ' The language filter sits in the ON clause rather than in a WHERE. A depot or area
            ' with no translation in the current language therefore still yields its link row
            ' instead of dropping it.
            ssql = ssql & "   AND Depot_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
            ssql = ssql & " LEFT JOIN PickupDeliveryArea AS PD_Area ON PD_Area.ID = SRD.AreaID "
            ssql = ssql & " LEFT JOIN PickupDeliveryArea_ML AS PD_Area_ML ON PD_Area_ML.PickupDeliveryAreaID = PD_Area.ID "
            ssql = ssql & "   AND PD_Area_ML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID

            ssql = ssql & sCondition

        Catch ex As Exception
            ssql = "EXEC LogCriticalError '" & Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return ssql

    End Function
#End Region

#Region "Get SenderReceiverDepot"

    ''' <summary>
    ''' Looks up one link by its own ID. Concatenating the clause into a String makes the call
    ''' resolve to the String overload below, which runs the query.
    ''' </summary>
    Public Shared Function GetSenderReceiverDepot(ByVal lSenderReceiverDepotID As Long _
                                                  , ByVal typConnection As clsConnectionVars) _
                                                  As cls_SenderReceiverDepot

        Dim typSenderReceiverDepot As New cls_SenderReceiverDepot

        Try

            typSenderReceiverDepot = GetSenderReceiverDepot(" WHERE SRD.[ID] = " & lSenderReceiverDepotID, typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return typSenderReceiverDepot

    End Function

    ''' <summary>
    ''' Matches on both SenderReceiverID and AreaID. If several links share that pair, only the
    ''' first row returned is mapped, and there is no ORDER BY to decide which one that is.
    ''' </summary>
    Public Shared Function GetSenderReceiverDepot(ByVal lSenderReceiverID As Long _
                                                  , ByVal lPickupDeliveryAreaID As Long _
                                                  , ByVal typConnection As clsConnectionVars) _
                                                  As cls_SenderReceiverDepot

        Dim typSenderReceiverDepot As New cls_SenderReceiverDepot

        Try

            typSenderReceiverDepot = GetSenderReceiverDepot("" _
                                                          & " WHERE SRD.SenderReceiverID = " & lSenderReceiverID _
                                                          & " AND   SRD.AreaID = " & lPickupDeliveryAreaID _
                                                          , typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return typSenderReceiverDepot

    End Function

    ''' <summary>
    ''' Works like the area lookup above but is keyed by DepotID, so it returns this
    ''' sender/receiver's link to that depot.
    ''' </summary>
    Public Shared Function GetSenderReceiverDepot_byDepot(ByVal lSenderReceiverID As Long _
                                                        , ByVal lDepotID As Long _
                                                        , ByVal typConnection As clsConnectionVars) _
                                                        As cls_SenderReceiverDepot

        Dim typSenderReceiverDepot As New cls_SenderReceiverDepot

        Try

            typSenderReceiverDepot = GetSenderReceiverDepot("" _
                                                          & " WHERE SRD.SenderReceiverID = " & lSenderReceiverID _
                                                          & " AND   SRD.DepotID =  " & lDepotID _
                                                          , typConnection)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return typSenderReceiverDepot

    End Function

    ''' <summary>
    ''' Unlike the two-ID overload, this ignores SRD.AreaID and matches the depot that the given
    ''' area belongs to, found by the subquery on PickupDeliveryArea. For example, area 9 with
    ''' DepotID 4 returns the link to depot 4 whatever its AreaID is. An unknown area makes the
    ''' subquery yield NULL, nothing matches, and the default object with ID 0 comes back.
    ''' </summary>
    Public Shared Function GetSenderReceiverDepot_byArea(ByVal lSenderReceiverID As Long _
                                                       , ByVal lPickupDeliveryAreaID As Long _
                                                       , ByVal typConnection As clsConnectionVars) _
                                                       As cls_SenderReceiverDepot

        Dim typSenderReceiverDepot As New cls_SenderReceiverDepot

        Try

            typSenderReceiverDepot = GetSenderReceiverDepot("" _
                                                          & " WHERE SRD.SenderReceiverID = " & lSenderReceiverID _
                                                          & " AND   SRD.DepotID = " _
                                                          & "   ( SELECT TOP 1 DepotID" _
                                                          & "     FROM   PickupDeliveryArea " _
                                                          & "     WHERE  ID = " & lPickupDeliveryAreaID _
                                                          & " ) " _
                                                          , typConnection)


        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return typSenderReceiverDepot

    End Function

    ''' <summary>
    ''' This is the single-record lookup shared by the overloads above. It builds the SELECT with
    ''' sSearchClause and maps only row 0, so extra matches are ignored and no match gives the
    ''' default object.
    ''' </summary>
    Public Shared Function GetSenderReceiverDepot(ByVal sSearchClause As String _
                                                  , ByVal typConnection As clsConnectionVars) _
                                                  As cls_SenderReceiverDepot


        Dim typSenderReceiverDepot As New cls_SenderReceiverDepot

        Try

            Dim ssql As String = ""

            ssql = GetSQL_SenderReceiverDepot(sSearchClause, typConnection)

            typSenderReceiverDepot = Populate_SenderReceiverDepot(typConnection.dbcConnector.GetDataSet(ssql) _
                                                                , typConnection _
                                                                , 0)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return typSenderReceiverDepot

    End Function

#End Region

#Region "Get SenderReceiverDepots"

    ''' <summary>
    ''' Returns the raw dataset, including the translated code and name columns, for every link of
    ''' one sender/receiver. The result is assigned to the function name only after the query and
    ''' the check, so an exception before that returns Nothing. A connector error is reported, but
    ''' the dataset is still returned.
    ''' </summary>
    Public Shared Function GetSenderReceiverDepots(ByVal lSenderReceiverID As Long _
                                                  , ByVal typConnection As clsConnectionVars) _
                                                  As DataSet

        'create a dataset
        Dim dtsSenderReceiverDepot As DataSet
        Dim ssql As String = ""

        Try

            ssql = GetSQL_SenderReceiverDepot(" WHERE SenderReceiverID = " & lSenderReceiverID, typConnection)

            dtsSenderReceiverDepot = typConnection.dbcConnector.GetDataSet(ssql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSenderReceiverDepot)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                                       , typConnection.dbcConnector.GetErrorException _
                                                       , MsgBoxStyle.Critical)

                Case Else
                    ' Every non-error result, empty or not, goes through gcmlFunction.SetDefault
                    ' before it is handed back.
                    gcmlFunction.SetDefault(dtsSenderReceiverDepot, "")

            End Select

            GetSenderReceiverDepots = dtsSenderReceiverDepot

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

    End Function

#End Region


#Region "Retrieve Information - by lists"


    ''' <summary>
    ''' Builds one object per row through Populate_SenderReceiverDepot, passing each row's position
    ''' in the dataset.
    ''' </summary>
    Public Shared Function GetSenderReceiverDepotList(ByVal lSenderReceiverID As Long _
                                                    , ByVal typConnection As clsConnectionVars) _
                                                    As List(Of cls_SenderReceiverDepot)

        Dim lstSenderReceiverDepot As New List(Of cls_SenderReceiverDepot)

        Try

            Dim dtsSenderReceiverDepots As DataSet
            ' Rows are collected in this local list and copied to the return value only after the
            ' loop ends. An exception part-way through therefore returns an empty list rather than
            ' a partial one. A row that fails inside Populate_SenderReceiverDepot is still added,
            ' as a default object.
            Dim lstLocSenderReceiverDepot As New List(Of cls_SenderReceiverDepot)

            dtsSenderReceiverDepots = GetSenderReceiverDepots(lSenderReceiverID, typConnection)


            ' The dataset was already checked and passed through SetDefault in
            ' GetSenderReceiverDepots, and both steps run again here. An empty result falls to
            ' Case Else, where a table with zero rows runs the loop zero times.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsSenderReceiverDepots)

                Case TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                                       , typConnection.dbcConnector.GetErrorException _
                                                       , MsgBoxStyle.Critical)

                Case Else
                    gcmlFunction.SetDefault(dtsSenderReceiverDepots, "")

                    For i As Integer = 0 To dtsSenderReceiverDepots.Tables(0).Rows.Count - 1
                        lstLocSenderReceiverDepot.Add(Populate_SenderReceiverDepot(dtsSenderReceiverDepots _
                                                                                 , typConnection _
                                                                                 , i))
                    Next

            End Select

            lstSenderReceiverDepot = lstLocSenderReceiverDepot

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)

        End Try

        Return lstSenderReceiverDepot

    End Function


    ''' <summary>
    ''' Replaces the whole stored set for typSenderReceiver.ID: one DELETE of all its links, then
    ''' one INSERT per item, joined by line breaks and passed to ExecTransaction in a single call.
    ''' For example, ID 5 with two items gives the DELETE for SenderReceiverID 5 plus two INSERT
    ''' lines. An empty collection leaves only the DELETE, which removes every link.
    ''' </summary>
    Public Shared Function SaveSenderReceiverDepot(ByVal typSenderReceiver As cls_SenderReceiver _
                                                 , ByVal typConnection As clsConnectionVars) _
                                                 As Boolean

        Try

            Dim ssql As String = ""

            ssql = GetSQL_Delete_SenderReceiverDepot(typSenderReceiver.ID, typConnection) _
                 & vbNewLine

            For i As Integer = 0 To typSenderReceiver.SenderReceiverDepot.Count - 1

                ' Each item is stamped with the parent's ID before its INSERT is built. This also
                ' changes the caller's objects, and it means items do not need their own
                ' SenderReceiverID set beforehand.
                typSenderReceiver.SenderReceiverDepot(i).SenderReceiverID = typSenderReceiver.ID

                ssql = ssql _
                     & GetSQL_Insert_SenderReceiverDepot(typSenderReceiver.SenderReceiverDepot(i), typConnection) _
                     & vbNewLine
            Next

            ' The result is whatever ExecTransaction reports. A False from it is not passed to
            ' Err_Handler here, unlike ExecSQL failures in the insert and update methods.
            Return typConnection.dbcConnector.ExecTransaction(ssql)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name _
                                               , ex _
                                               , MsgBoxStyle.Critical)
            ' An exception while building the SQL means nothing is sent to the database and False
            ' is returned.
            Return False

        End Try

    End Function


#End Region

End Class
