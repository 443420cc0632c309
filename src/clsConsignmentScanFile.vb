' Maps rows of the ConsignmentScanFile table to and from cls_ConsignmentScanFile objects by
' building SQL text and running it through the connector in clsConnectionVars. A lookup by ID
' becomes a WHERE clause for the search-clause overload, which wraps it with
' GetSQL_ConsignmentScanFile, fetches a DataSet and fills an object with
' Populate_ConsignmentScanFile. Insert and update call their GetSQL_ builder and then ExecSQL, and
' both set LastUpdated from the server's getdate() rather than from the object. Errors go to
' chlHandler.Err_Handler and are not thrown, so callers get a default object, False, or an empty
' or logging SQL string.
Imports CentralHandlerLibrary.Handler
Imports DBConnector

Public Class clsConsignmentScanFile

 ''' <summary>
 ''' Fills a new object from row lRow (first by default) of the first table; an empty dataset or a
 ''' connector error leaves ID 0, Filename "" and LastUpdated at the Date default.
 ''' </summary>
 Public Shared Function Populate_ConsignmentScanFile(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_ConsignmentScanFile

  Dim typConsignmentScanFile As New cls_ConsignmentScanFile

  Try

   ' check the dataset has info
   Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
    Case TrueFalseErrorType.False
     ' dataset has data
     With dtsDataset.Tables(0).Rows(lRow)

      typConsignmentScanFile.ID = CLng(.Item("ID"))
      typConsignmentScanFile.ManifestID = CLng(.Item("ManifestID"))
      ' ToString turns a DBNull Filename into "", while the two CLng calls above throw on DBNull.
      typConsignmentScanFile.Filename = .Item("Filename").ToString
      ' A NULL LastUpdated is skipped instead of converted, because CDate on DBNull would throw.
      If Not IsDBNull(.Item("LastUpdated")) Then
       typConsignmentScanFile.LastUpdated = CDate(.Item("LastUpdated"))
      End If

     End With
    Case TrueFalseErrorType.Error
     typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
    Case Else
     ' do nothing, dataset is empty
   End Select

  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typConsignmentScanFile

 End Function

 ''' <summary>
 ''' Returns False when ExecSQL fails and reports the connector's last exception; an exception
 ''' inside the call also leaves False.
 ''' </summary>
 Public Shared Function UpdateConsignmentScanFile(ByVal typConsignmentScanFile As cls_ConsignmentScanFile, ByVal typConnection As clsConnectionVars) As Boolean

  UpdateConsignmentScanFile = False

  Try

   Dim strSQL As String = ""

   strSQL = GetSQL_Update_ConsignmentScanFile(typConsignmentScanFile, typConnection)

   UpdateConsignmentScanFile = typConnection.dbcConnector.ExecSQL(strSQL)

   If UpdateConsignmentScanFile = False Then
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
   End If
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

 End Function

 ''' <summary>
 ''' Returns only success or failure: the object's ID is not set, so a caller that needs the new ID
 ''' must read the row back.
 ''' </summary>
 Public Shared Function InsertConsignmentScanFile(ByVal typConsignmentScanFile As cls_ConsignmentScanFile, ByVal typConnection As clsConnectionVars) As Boolean

  InsertConsignmentScanFile = False

  Try
   Dim strSQL As String = ""

   strSQL = GetSQL_Insert_ConsignmentScanFile(typConsignmentScanFile, typConnection)

   InsertConsignmentScanFile = typConnection.dbcConnector.ExecSQL(strSQL)

   If InsertConsignmentScanFile = False Then
    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
   End If
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

 End Function

 ''' <summary>
 ''' Requires a non-empty Filename, otherwise it reports the problem and returns "". The object's
 ''' own LastUpdated is ignored and getdate() is written, so the stored time is the database
 ''' server's clock.
 ''' </summary>
 Public Shared Function GetSQL_Insert_ConsignmentScanFile(ByVal typConsignmentScanFile As cls_ConsignmentScanFile, ByVal typConnection As clsConnectionVars) As String

  Dim sSQL As String = ""

  Try

   With typConsignmentScanFile

    If .Filename = "" Then
     typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Filename] cannot be empty.", MsgBoxStyle.Critical)
     Return sSQL
    End If

    sSQL = " INSERT INTO [ConsignmentScanFile] "
    sSQL = sSQL & " ( "
    sSQL = sSQL & "  [ManifestID] "
    sSQL = sSQL & ", [Filename] "
    sSQL = sSQL & ", [LastUpdated] "
    sSQL = sSQL & " ) "
    sSQL = sSQL & " VALUES "
    sSQL = sSQL & " ( "
    sSQL = sSQL & "  " & .ManifestID
    ' Filename is the only text value, so only it goes through Str2SQL; ManifestID is concatenated
    ' as a number.
    sSQL = sSQL & ", " & typConnection.dbcConnector.Str2SQL(.Filename)
    sSQL = sSQL & ", getdate() "
    sSQL = sSQL & " ) "
   End With
  Catch ex As Exception
   ' On an exception the caller receives a LogCriticalError call naming this method in place of
   ' the insert.
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL

 End Function

 ''' <summary>
 ''' Rewrites ManifestID and Filename for the row matching ID and refreshes LastUpdated to getdate()
 ''' on every call, even when nothing else changed.
 ''' </summary>
 Public Shared Function GetSQL_Update_ConsignmentScanFile(ByVal typConsignmentScanFile As cls_ConsignmentScanFile, ByVal typConnection As clsConnectionVars) As String

  Dim sSQL As String = ""

  Try
   With typConsignmentScanFile

    If .Filename = "" Then
     typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, "[Filename] cannot be empty.", MsgBoxStyle.Critical)
     Return sSQL
    End If

    sSQL = " UPDATE [ConsignmentScanFile] "
    sSQL = sSQL & " SET "
    sSQL = sSQL & "  [ManifestID] = " & .ManifestID
    sSQL = sSQL & ", [Filename] = " & typConnection.dbcConnector.Str2SQL(.Filename)
    sSQL = sSQL & ", [LastUpdated] = getdate() "
    sSQL = sSQL & " WHERE "
    sSQL = sSQL & " [ID] "
    sSQL = sSQL & " = "
    sSQL = sSQL & .ID
   End With
  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL

 End Function

 ''' <summary>
 ''' Deletes by ID alone, so no Filename check is made here.
 ''' </summary>
 Public Shared Function GetSQL_Delete_ConsignmentScanFile(ByVal typConsignmentScanFile As cls_ConsignmentScanFile, ByVal typConnection As clsConnectionVars) As String

  Dim sSQL As String = ""

  Try
   sSQL = " DELETE [ConsignmentScanFile] "
   sSQL = sSQL & " WHERE "
   sSQL = sSQL & " [ID] = " & typConsignmentScanFile.ID

  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL
 End Function

 ''' <summary>
 ''' sCondition is appended after FROM unchanged, so it must begin with a space and a WHERE or ORDER
 ''' BY; "" returns all rows.
 ''' </summary>
 Public Shared Function GetSQL_ConsignmentScanFile(ByVal sCondition As String, ByVal typConnection As clsConnectionVars) As String
  Dim sSQL As String = ""

  Try
   sSQL = " SELECT "
   sSQL = sSQL & "  [ID] "
   sSQL = sSQL & ", [ManifestID] "
   sSQL = sSQL & ", [Filename] "
   sSQL = sSQL & ", [LastUpdated] "
   sSQL = sSQL & " FROM [ConsignmentScanFile] "
   sSQL = sSQL & sCondition
  Catch ex As Exception
   sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return sSQL

 End Function

 ''' <summary>
 ''' Builds the WHERE clause from the numeric ID and delegates to the search-clause overload; if no
 ''' row matches, the result is a default object with ID 0.
 ''' </summary>
 Public Shared Function GetConsignmentScanFile(ByVal lConsignmentScanFileID As Long, ByVal typConnection As clsConnectionVars) As cls_ConsignmentScanFile

  Dim typConsignmentScanFile As New cls_ConsignmentScanFile

  Try

   typConsignmentScanFile = GetConsignmentScanFile(" WHERE [ID] = " & lConsignmentScanFileID, typConnection)
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typConsignmentScanFile

 End Function

 ''' <summary>
 ''' When several rows match the clause, only the first is returned, because Populate is called with
 ''' its default row index 0.
 ''' </summary>
 Public Shared Function GetConsignmentScanFile(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_ConsignmentScanFile

  Dim typConsignmentScanFile As New cls_ConsignmentScanFile

  Try
   Dim sSQL As String = ""
   sSQL = GetSQL_ConsignmentScanFile(sSearchClause, typConnection)
   typConsignmentScanFile = Populate_ConsignmentScanFile(typConnection.dbcConnector.GetDataSet(sSQL), typConnection)
  Catch ex As Exception
   typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
  End Try

  Return typConsignmentScanFile

 End Function

End Class

''' <summary>
''' Plain data holder; LastUpdated keeps the Date default unless it is filled from a read with a
''' non-NULL value.
''' </summary>
Public Class cls_ConsignmentScanFile
 Public ID As Long
 Public ManifestID As Long
 Public Filename As String = ""
 Public LastUpdated As Date
End Class
