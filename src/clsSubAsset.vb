''' <summary>
''' Moves sub-asset records between the AMS_SubAsset table and cls_AMS_SubAsset objects by building
''' SQL text and running it through typConnection.dbcConnector. The write methods (Update, both
''' Insert overloads and Remove) share one pattern. Each opens a transaction unless bWithinTxn says
''' the caller already holds one, runs the SQL from the matching GetSQL_ builder, then commits or
''' rolls back. Reads pass a WHERE clause to GetSQL_SubAsset and turn the result into an object with
''' Populate_SubAsset. Removal only stamps RemovedDate and sets Active to No, and exceptions are
''' caught and passed to chlHandler.Err_Handler while a default value is returned.
''' </summary>
Public Class clsSubAsset

	''' <summary>
	''' Fills a new cls_AMS_SubAsset from row iRow of the first table. If DatasetIsEmpty reports
	''' anything but False, the caller gets the blank object with ID 0, an empty SubAssetNo and
	''' Active Yes. iRow is not range-checked, so an out-of-range index throws and ends in the
	''' Catch, again returning the blank object.
	''' </summary>
	Public Shared Function Populate_SubAsset(ByVal dtsDataset As System.Data.DataSet, typConnection As clsConnectionVars, Optional ByVal iRow As Integer = 0) As cls_AMS_SubAsset
		Dim aSubAsset As New cls_AMS_SubAsset
		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case DBConnector.TrueFalseErrorType.False
					With dtsDataset.Tables(0).Rows(iRow)
						aSubAsset.ID = .Item("ID")
						aSubAsset.ParentID = .Item("ParentID")
						aSubAsset.AssetID = .Item("AssetID")
						aSubAsset.SubAssetNo = .Item("SubAssetNo").ToString()
						' The two dates may be NULL in the table, and a NULL leaves the field at
						' Date's default instead of failing the assignment. ID, ParentID, AssetID
						' and Active are assigned without this check, so a NULL in any of them
						' throws and is handled by the Catch below.
						If IsDBNull(.Item("AddedDate")) = False Then aSubAsset.AddedDate = .Item("AddedDate")
						If IsDBNull(.Item("RemovedDate")) = False Then aSubAsset.RemovedDate = .Item("RemovedDate")
						aSubAsset.Active = .Item("Active")
					End With
				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
			End Select
		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return aSubAsset
	End Function

	''' <summary>
	''' Overwrites every data column of the row whose ID equals typSubAsset.ID. With bWithinTxn True
	''' the caller owns the transaction: the success path begins, commits and rolls back nothing, so
	''' the caller must act on a False return. The Catch rolls back whatever the value of
	''' bWithinTxn.
	''' </summary>
	Public Shared Function UpdateSubAsset(ByVal typSubAsset As cls_AMS_SubAsset, typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
		Dim bReturn As Boolean = False
		Try
			Dim sSQL As String = ""
			If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Update_SubAsset(typSubAsset, typConnection)
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bWithinTxn = False Then
				' Commits only after the statement succeeded. A failed commit also leaves bReturn
				' False, so the rollback branch below handles both an exec failure and a commit
				' failure.
				If bReturn = True Then bReturn = typConnection.dbcConnector.CommitTransaction()
				If bReturn = False Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
				End If
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bReturn
	End Function

	''' <summary>
	''' Inserts the object as given, with its own SubAssetNo. Passing "" tells
	''' GetSQL_Insert_SubAsset to quote .SubAssetNo as a literal. After reporting a failure it also
	''' calls ClearErrorException on the connector, which UpdateSubAsset and RemoveSubAsset do not
	''' do.
	''' </summary>
	Public Shared Function InsertSubAsset(ByVal typSubAsset As cls_AMS_SubAsset, typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
		Dim bReturn As Boolean = False
		Try
			Dim sSQL As String = ""
			If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Insert_SubAsset(typSubAsset, "", typConnection)
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bWithinTxn = False Then
				If bReturn = True Then bReturn = typConnection.dbcConnector.CommitTransaction()
				If bReturn = False Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
					typConnection.dbcConnector.ClearErrorException()
				End If
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bReturn
	End Function

	''' <summary>
	''' Creates a new active link for typAsset under typAsset.ParentID, with AddedDate set to the
	''' client's current time and RemovedDate left at Date's default. The sub-asset number is
	''' produced by the database in the same batch.
	''' </summary>
	Public Shared Function InsertSubAsset(ByVal typAsset As cls_AMS_Asset, typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
		Dim bReturn As Boolean = False
		Try
			Dim sSQL As String = ""
			Dim aSubAsset As New cls_AMS_SubAsset
			If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()

			aSubAsset.AssetID = typAsset.ID
			aSubAsset.ParentID = typAsset.ParentID
			aSubAsset.AddedDate = Now()
			aSubAsset.Active = DBConnector.YesNoType.Yes

			' Whatever SQL GenerateNumber returns for the "SUBASSET" series, narrowed by ParentID,
			' is wrapped in parentheses as a scalar subquery. Its result is assigned to the T-SQL
			' variable, and the INSERT uses that variable. For ParentID 12 the batch reads
			' "DECLARE @SubAssetNo AS Nvarchar(20) SET @SubAssetNo = ( ... AND ParentID = 12 )
			' INSERT INTO [AMS_SubAsset] ...".
			sSQL = "DECLARE @SubAssetNo AS Nvarchar(20)"
			sSQL = sSQL & " SET @SubAssetNo = ("
			sSQL = sSQL & clsCommonFunctions.GenerateNumber(typConnection, "SUBASSET", "", "", False, " AND ParentID = " & typAsset.ParentID, 0, False)
			sSQL = sSQL & " ) "
			sSQL = sSQL & GetSQL_Insert_SubAsset(aSubAsset, "@SubAssetNo", typConnection)

			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bWithinTxn = False Then
				If bReturn = True Then bReturn = typConnection.dbcConnector.CommitTransaction()
				If bReturn = False Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
					typConnection.dbcConnector.ClearErrorException()
				End If
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bReturn
	End Function

	''' <summary>
	''' Marks the link between lParentID and lAssetID as removed. Only rows still active are
	''' matched, so a repeat call keeps the RemovedDate of the first removal.
	''' </summary>
	Public Shared Function RemoveSubAsset(ByVal lParentID As Long, ByVal lAssetID As Long, typConnection As clsConnectionVars, Optional ByVal bWithinTxn As Boolean = False) As Boolean
		Dim bReturn As Boolean = False
		Try
			Dim sSQL As String = ""
			If bWithinTxn = False Then typConnection.dbcConnector.BeginTransaction()
			sSQL = GetSQL_Remove_SubAsset(lParentID, lAssetID, typConnection)
			bReturn = typConnection.dbcConnector.ExecTransaction(sSQL)
			If bWithinTxn = False Then
				If bReturn = True Then bReturn = typConnection.dbcConnector.CommitTransaction()
				If bReturn = False Then
					typConnection.dbcConnector.RollbackTransaction()
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
				End If
			End If
		Catch ex As Exception
			typConnection.dbcConnector.RollbackTransaction()
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return bReturn
	End Function

	Public Shared Function GetSQL_Insert_SubAsset(ByVal typSubAsset As cls_AMS_SubAsset, ByVal sSubAssetNoSQL As String, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typSubAsset
				sSQL = " INSERT INTO [AMS_SubAsset] "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  [ParentID] "
				sSQL = sSQL & ", [AssetID] "
				sSQL = sSQL & ", [SubAssetNo] "
				sSQL = sSQL & ", [AddedDate] "
				sSQL = sSQL & ", [RemovedDate] "
				sSQL = sSQL & ", [Active] "
				sSQL = sSQL & " ) "
				sSQL = sSQL & " VALUES "
				sSQL = sSQL & " ( "
				sSQL = sSQL & "  " & .ParentID
				sSQL = sSQL & ", " & .AssetID
				If sSubAssetNoSQL = "" Then
					sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.SubAssetNo)
				Else
					sSQL = sSQL & ", " & sSubAssetNoSQL
				End If
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.AddedDate)
				sSQL = sSQL & ", " & typConnection.dbcConnector.Date2SQL(.RemovedDate)
				sSQL = sSQL & ", " & .Active
				sSQL = sSQL & " ) "
			End With
		Catch ex As Exception
			' On failure the returned text becomes an EXEC LogCriticalError call naming this
			' method. The caller's ExecTransaction then runs that procedure in place of a
			' half-built statement; every builder below does the same.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Sets all six data columns from the object and matches on .ID alone. The object should
	''' therefore carry the ID read back by GetSubAsset or Populate_SubAsset.
	''' </summary>
	Public Shared Function GetSQL_Update_SubAsset(ByVal typSubAsset As cls_AMS_SubAsset, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typSubAsset
				sSQL = " UPDATE [AMS_SubAsset] "
				sSQL = sSQL & " SET "
				sSQL = sSQL & "  [ParentID] = " & .ParentID
				sSQL = sSQL & ", [AssetID] = " & .AssetID
				sSQL = sSQL & ", [SubAssetNo] = " & typConnection.dbcConnector.Str2SQL(.SubAssetNo)
				sSQL = sSQL & ", [AddedDate] = " & typConnection.dbcConnector.Date2SQL(.AddedDate)
				sSQL = sSQL & ", [RemovedDate] = " & typConnection.dbcConnector.Date2SQL(.RemovedDate)
				sSQL = sSQL & ", [Active] = " & .Active
				sSQL = sSQL & " WHERE "
				sSQL = sSQL & " [ID] "
				sSQL = sSQL & " = " & .ID
			End With
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Stamps RemovedDate with the client clock's Now(), not the database time. It sets Active to
	''' No only on rows of this parent and asset pair that are still active.
	''' </summary>
	Public Shared Function GetSQL_Remove_SubAsset(ByVal lParentID As Long, ByVal lAssetID As Long, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " UPDATE [AMS_SubAsset] "
			sSQL = sSQL & " SET "
			sSQL = sSQL & "  [RemovedDate] = " & typConnection.dbcConnector.Date2SQL(Now())
			sSQL = sSQL & ", [Active] = " & DBConnector.YesNoType.No
			sSQL = sSQL & " WHERE ParentID = " & lParentID
			sSQL = sSQL & " AND   AssetID = " & lAssetID
			sSQL = sSQL & " AND   Active = " & DBConnector.YesNoType.Yes
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

	''' <summary>
	''' Physically deletes the single row whose ID matches, unlike the soft removal built by
	''' GetSQL_Remove_SubAsset.
	''' </summary>
	Public Shared Function GetSQL_Delete_SubAsset(ByVal typSubAsset As cls_AMS_SubAsset, typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			sSQL = " DELETE [AMS_SubAsset] "
			sSQL = sSQL & " WHERE "
			sSQL = sSQL & " [ID] = " & typSubAsset.ID
		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
		End Try
		Return sSQL
	End Function

    ''' <summary>
    ''' sCondition is appended verbatim after the FROM clause, so it must begin with a space, and an
    ''' empty string selects every row. For example, " WHERE [ID] = 5" gives "... FROM
    ''' [AMS_SubAsset]  WHERE [ID] = 5".
    ''' </summary>
    Public Shared Function GetSQL_SubAsset(typConnection As clsConnectionVars, Optional sCondition As String = "") As String
        Dim sSQL As String = ""
        Try
            sSQL = " SELECT "
            sSQL = sSQL & "  [ID] "
            sSQL = sSQL & ", [ParentID] "
            sSQL = sSQL & ", [AssetID] "
            sSQL = sSQL & ", [SubAssetNo] "
            sSQL = sSQL & ", [AddedDate] "
            sSQL = sSQL & ", [RemovedDate] "
            sSQL = sSQL & ", [Active] "
            sSQL = sSQL & " FROM [AMS_SubAsset] "
            sSQL = sSQL & sCondition
        Catch ex As Exception
            sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return sSQL
    End Function

    ''' <summary>
    ''' Has no Active filter, so it can return a removed link. When several rows match,
    ''' Populate_SubAsset takes row 0, and without an ORDER BY that row is not fixed.
    ''' </summary>
    Public Shared Function GetSubAsset(ByVal lParentID As Long, ByVal lAssetID As Long, typConnection As clsConnectionVars) As cls_AMS_SubAsset
        Dim aSubAsset As New cls_AMS_SubAsset
        Try
            aSubAsset = GetSubAsset(" WHERE [ParentID] = " & lParentID & " AND [AssetID] = " & lAssetID, typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return aSubAsset
    End Function

    Public Shared Function GetSubAsset(ByVal lSubAssetID As Long, typConnection As clsConnectionVars) As cls_AMS_SubAsset
        Dim aSubAsset As New cls_AMS_SubAsset
        Try
            aSubAsset = GetSubAsset(" WHERE [ID] = " & lSubAssetID.ToString(), typConnection)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return aSubAsset
    End Function

    ''' <summary>
    ''' Common lookup behind the other two overloads. Only the first row is used, and no match or a
    ''' database error yields the blank object with ID 0.
    ''' </summary>
    Public Shared Function GetSubAsset(ByVal sSearchClause As String, typConnection As clsConnectionVars) As cls_AMS_SubAsset
        Dim aSubAsset As New cls_AMS_SubAsset
        Try
            Dim sSQL As String = ""

            sSQL = GetSQL_SubAsset(typConnection, sSearchClause)
            aSubAsset = Populate_SubAsset(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return aSubAsset
    End Function

    ''' <summary>
    ''' Returns the AssetID values, not the sub-asset IDs, of the active children of lParentID. The
    ''' list is empty when no rows match or an error occurs.
    ''' </summary>
    Public Shared Function GetSubAssets(lParentID As Long, typConnection As clsConnectionVars) As List(Of Long)
        Dim lSubAssets As New List(Of Long)
        Try
            'function to return only active subassets
            Dim sSQL As String = ""
            Dim dsData As System.Data.DataSet

            Dim sCondition As String = ""
            sCondition = sCondition & " WHERE ParentID = " & lParentID
            sCondition = sCondition & " AND   Active = " & DBConnector.YesNoType.Yes
            sSQL = GetSQL_SubAsset(typConnection, sCondition)
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.False
                    For iRow As Integer = 0 To dsData.Tables(0).Rows.Count - 1 Step 1
                        With dsData.Tables(0).Rows(iRow)
                            ' Val parses the text form of the value, so "42" becomes 42. A NULL
                            ' becomes "" and then 0.
                            lSubAssets.Add(Val(.Item("AssetID").ToString()))
                        End With
                    Next

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return lSubAssets
    End Function

    ''' <summary>
    ''' Returns True when at least one active child exists. A database error reported by
    ''' DatasetIsEmpty also returns True, while a thrown exception falls through to False.
    ''' </summary>
    Public Shared Function HasSubAssets(lParentID As Long, typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""
            Dim dsData As System.Data.DataSet

            Dim sCondition As String = ""
            sCondition = sCondition & " WHERE ParentID = " & lParentID
            sCondition = sCondition & " AND   Active = " & DBConnector.YesNoType.Yes
            sSQL = GetSQL_SubAsset(typConnection, sCondition)
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.False
                    Return True
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), vbCritical)
                    Return True
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try
        Return False
    End Function

End Class

''' <summary>
''' Holds one AMS_SubAsset row as public fields. The dates stay at Date's default until they are set
''' or read from non-NULL columns.
''' </summary>
Public Class cls_AMS_SubAsset

	Public ID As Long
	Public ParentID As Long
	Public AssetID As Long
	Public SubAssetNo As String = ""
	Public AddedDate As Date
	Public RemovedDate As Date
	Public Active As DBConnector.YesNoType = DBConnector.YesNoType.Yes

End Class
