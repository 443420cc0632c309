' Reads and writes the per-language text of a warehouse in WMS_Warehouse_ML, one row per warehouse
' and language, matched on WMS_WarehouseID and LanguageID. The language is never taken from the
' warehouse object: every statement uses the handler's current language ID, so a save writes only
' the row for the language in use. Update_WMS_Warehouse_ML is the entry point; it asks
' IsExist_WMS_Warehouse_ML whether that row exists and then executes either the UPDATE or the
' INSERT text built here. All methods are Friend, so they are reachable only within this assembly.
Imports System.Data.SqlClient
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsWarehouse_ML

   ''' <summary>
   ''' Builds an INSERT from the warehouse's Code, Description, ContactPerson and UserDef1 to
   ''' UserDef4. Each string goes through the connector's Str2SQL, while the language ID and the
   ''' warehouse's own ID are concatenated as numbers. The ML table's own [ID] column is not
   ''' written. On failure the returned text is an EXEC of LogCriticalError with this method's name.
   ''' </summary>
   Friend Shared Function GetSQL_Insert_WMS_Warehouse_ML(ByVal typWMS_Warehouse As cls_WMS_Warehouse, ByVal typConnection As clsConnectionVars) As String
      GetSQL_Insert_WMS_Warehouse_ML = ""
      Try
         With typWMS_Warehouse
            GetSQL_Insert_WMS_Warehouse_ML = " INSERT INTO [WMS_Warehouse_ML] "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & " ( "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & "  [Code] "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", [Description] "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", [ContactPerson] "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", [UserDef1] "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", [UserDef2] "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", [UserDef3] "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", [UserDef4] "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", [LanguageID] "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", [WMS_WarehouseID] "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & " ) "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & " VALUES "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & " ( "
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & "  " & typConnection.dbcConnector.Str2SQL(.Code)
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", " & typConnection.dbcConnector.Str2SQL(.Description)
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", " & typConnection.dbcConnector.Str2SQL(.ContactPerson)
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", " & typConnection.dbcConnector.Str2SQL(.UserDef1)
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", " & typConnection.dbcConnector.Str2SQL(.UserDef2)
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", " & typConnection.dbcConnector.Str2SQL(.UserDef3)
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", " & typConnection.dbcConnector.Str2SQL(.UserDef4)
            ' LanguageID comes from the handler's current language, not from typWMS_Warehouse, and
            ' the warehouse's ID on the next line fills WMS_WarehouseID.
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", " & typConnection.chlHandler.Language.CurrentLanguageID
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & ", " & .ID
            GetSQL_Insert_WMS_Warehouse_ML = GetSQL_Insert_WMS_Warehouse_ML & " ) "
         End With
      Catch ex As Exception
         GetSQL_Insert_WMS_Warehouse_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   ''' <summary>
   ''' Builds an UPDATE of the same text fields for the row matching both the warehouse ID and the
   ''' current language, so rows held for other languages are left as they are. LanguageID and
   ''' WMS_WarehouseID are also set, but to the same values the WHERE clause matches, so the key of
   ''' the row never changes. For warehouse 12 in language 2 the statement ends with WHERE
   ''' [WMS_WarehouseID] = 12 AND [LanguageID] = 2.
   ''' </summary>
   Friend Shared Function GetSQL_Update_WMS_Warehouse_ML(ByVal typWMS_Warehouse As cls_WMS_Warehouse, ByVal typConnection As clsConnectionVars) As String
      GetSQL_Update_WMS_Warehouse_ML = ""
      Try
         With typWMS_Warehouse
            GetSQL_Update_WMS_Warehouse_ML = " UPDATE [WMS_Warehouse_ML] "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " SET "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " [Code] = " & typConnection.dbcConnector.Str2SQL(.Code) & ", "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " [Description] = " & typConnection.dbcConnector.Str2SQL(.Description) & ", "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " [ContactPerson] = " & typConnection.dbcConnector.Str2SQL(.ContactPerson) & ", "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " [UserDef1] = " & typConnection.dbcConnector.Str2SQL(.UserDef1) & ", "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " [UserDef2] = " & typConnection.dbcConnector.Str2SQL(.UserDef2) & ", "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " [UserDef3] = " & typConnection.dbcConnector.Str2SQL(.UserDef3) & ", "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " [UserDef4] = " & typConnection.dbcConnector.Str2SQL(.UserDef4) & ", "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID & ", "
            ' This is the last SET item and ends with a space instead of a comma; a column added
            ' after it needs a comma here.
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " [WMS_WarehouseID] = " & .ID & " "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " WHERE "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " [WMS_WarehouseID] "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " = "
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & .ID
            GetSQL_Update_WMS_Warehouse_ML = GetSQL_Update_WMS_Warehouse_ML & " AND [LanguageID] = " & typConnection.chlHandler.Language.CurrentLanguageID
         End With
      Catch ex As Exception
         GetSQL_Update_WMS_Warehouse_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   ''' <summary>
   ''' Selects every column of WMS_Warehouse_ML; sCondition is appended verbatim, so it needs a
   ''' leading space and its own WHERE.
   ''' </summary>
   Friend Shared Function GetSQL_WMS_Warehouse_ML(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
      GetSQL_WMS_Warehouse_ML = ""
      Try
         GetSQL_WMS_Warehouse_ML = " SELECT "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & "  [ID] "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & ", [Code] "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & ", [Description] "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & ", [ContactPerson] "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & ", [UserDef1] "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & ", [UserDef2] "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & ", [UserDef3] "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & ", [UserDef4] "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & ", [LanguageID] "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & ", [WMS_WarehouseID] "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & " FROM [WMS_Warehouse_ML] "
         GetSQL_WMS_Warehouse_ML = GetSQL_WMS_Warehouse_ML & sCondition
      Catch ex As Exception
         GetSQL_WMS_Warehouse_ML = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   ''' <summary>
   ''' Writes the current-language row, as an UPDATE when one exists and an INSERT otherwise.
   ''' ExecTransaction is called without begin or commit here, so the statement joins whatever
   ''' transaction the caller has opened. A False from ExecTransaction is reported with the
   ''' connector's stored error and returned as False.
   ''' </summary>
   Friend Shared Function Update_WMS_Warehouse_ML(ByVal typWMS_Warehouse As cls_WMS_Warehouse, ByVal typConnection As clsConnectionVars) As Boolean
      Update_WMS_Warehouse_ML = False
      Try
         Dim strSQL As String = ""
         ' When the existence check itself fails it returns False, so this path then attempts an
         ' INSERT.
         If IsExist_WMS_Warehouse_ML(typWMS_Warehouse.ID, typConnection.chlHandler.Language.CurrentLanguageID(), typConnection) = True Then
            strSQL = GetSQL_Update_WMS_Warehouse_ML(typWMS_Warehouse, typConnection)
         Else
            strSQL = GetSQL_Insert_WMS_Warehouse_ML(typWMS_Warehouse, typConnection)
         End If
         If typConnection.dbcConnector.ExecTransaction(strSQL) = True Then
            Update_WMS_Warehouse_ML = True
         Else
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
         End If
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   ''' <summary>
   ''' Checks for a row with this warehouse and language by selecting it and asking the connector
   ''' whether the DataSet is empty. DatasetIsEmpty answers with three states: False, meaning rows
   ''' were found, returns True; True, meaning no rows, returns False; Error is reported and falls
   ''' through to the initial False.
   ''' </summary>
   Friend Shared Function IsExist_WMS_Warehouse_ML(ByVal lWMS_WarehouseID As Long, ByVal iLanguageID As Integer, ByVal typConnection As clsConnectionVars) As Boolean
      IsExist_WMS_Warehouse_ML = False
      Try
         Dim strSQL As String = ""

         strSQL = clsWarehouse_ML.GetSQL_WMS_Warehouse_ML(typConnection, " WHERE [WMS_WarehouseID] = " & lWMS_WarehouseID & " AND [LanguageID] = " & iLanguageID)
         Dim datTEMP As DataSet = typConnection.dbcConnector.GetDataSet(strSQL)

         Select Case typConnection.dbcConnector.DatasetIsEmpty(datTEMP)
            Case TrueFalseErrorType.Error
               typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            Case TrueFalseErrorType.False
               Return True
            Case TrueFalseErrorType.True
               Return False
         End Select
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
         IsExist_WMS_Warehouse_ML = False
      End Try
   End Function

End Class
