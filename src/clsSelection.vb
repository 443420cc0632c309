' Converts between rows of the SelectionHeader table and header objects, builds the SELECT,
' INSERT, UPDATE and DELETE text as plain strings, and runs that text through the connector held
' in the connection object. A read by ID goes to the search-clause overload of GetSelectionHeader,
' then to GetSQL_SelectionHeader, GetDataSet and Populate_SelectionHeader, and can then add the
' detail rows. A write goes to InsertSelectionHeader or UpdateSelectionHeader, which take their
' text from the GetSQL builders, execute it and can then pass the detail lines to
' AddUpdateSelectionDetails. Each method catches exceptions and passes them to the connection's
' error handler, then returns a Boolean, a string or an object.
Option Explicit On
Option Strict Off

Public Class clsSelectionHeader
  ''' <summary>
  ''' Reads row lRow of the first table into a new header object, and only when the connector
  ''' reports the dataset as not empty.
  ''' </summary>
  Public Shared Function Populate_SelectionHeader(ByVal dtsDataset As DataSet, _
                                                  ByVal typConnection As DBStructure.clsConnectionVars, _
                                                  Optional ByVal lRow As Long = 0) As DBStructure.cls_SelectionHeader
    Dim typSelectionHeader As New cls_SelectionHeader
    Try
      ' An empty dataset matches no case, so the caller gets a blank header with ID 0 and empty
      ' strings, and that object is hard to tell apart from a real row.
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case DBConnector.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
        Case DBConnector.TrueFalseErrorType.False
          ' lRow must be a valid row index, or the exception goes to the handler below.
          With dtsDataset.Tables(0).Rows(lRow)
            typSelectionHeader.ID = .Item("ID")
            typSelectionHeader.ProgramsReference = .Item("ProgramsReference").ToString
            typSelectionHeader.Code = .Item("Code").ToString
            typSelectionHeader.Description = .Item("Description").ToString
            typSelectionHeader.UserID = .Item("UserID")
            ' A null LastUpdated leaves the field at its default Date value.
            If Not IsDBNull(.Item("LastUpdated")) Then typSelectionHeader.LastUpdated = .Item("LastUpdated")
          End With
      End Select
    Catch ex As Exception
      ' Fields assigned before the exception stay set, so the returned object may be only partly
      ' filled.
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            ex, MsgBoxStyle.Critical)
    End Try

    Return typSelectionHeader
  End Function

  ''' <summary>
  ''' Updates the header row by ID and then, by default, saves its detail lines. It returns False if
  ''' either step fails.
  ''' </summary>
  Public Shared Function UpdateSelectionHeader(ByVal typSelectionHeader As DBStructure.cls_SelectionHeader, _
                                                    ByVal typConnection As DBStructure.clsConnectionVars, _
                                                    Optional ByVal bAndDetailLines As Boolean = True) As Boolean
    Dim bRet As Boolean = False

    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_Update_SelectionHeader(typSelectionHeader, typConnection)
      bRet = typConnection.dbcConnector.ExecSQL(sSQL)
      If Not bRet Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

      ' Detail lines are saved only after the header statement succeeds, so a failed header leaves
      ' the details untouched.
      If bRet And bAndDetailLines Then
        bRet = AddUpdateSelectionDetails(typSelectionHeader, typConnection, True)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            ex, MsgBoxStyle.Critical)
    End Try
    Return bRet
  End Function
  ''' <summary>
  ''' Inserts a new header row, takes the new ID from the connector and, by default, saves the
  ''' detail lines under that ID.
  ''' </summary>
  Public Shared Function InsertSelectionHeader(ByVal typSelectionHeader As DBStructure.cls_SelectionHeader, _
                                                    ByVal typConnection As DBStructure.clsConnectionVars, _
                                                    Optional ByVal bAndDetailLines As Boolean = True) As Boolean
    Dim bRet As Boolean = False

    Try
      Dim sSQL As String = ""
      sSQL = GetSQL_Insert_SelectionHeader(typSelectionHeader, typConnection)
      bRet = typConnection.dbcConnector.ExecSQL(sSQL)
      ' Identity is read right after the insert and before the details are saved, so the details
      ' below are stamped with the new header ID and not with 0.
      If bRet Then typSelectionHeader.ID = typConnection.dbcConnector.Identity
      If Not bRet Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)

      If bRet And bAndDetailLines Then
        bRet = AddUpdateSelectionDetails(typSelectionHeader, typConnection, True)
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            ex, MsgBoxStyle.Critical)
    End Try
    Return bRet
  End Function

  ''' <summary>
  ''' Saves every detail line through clsSelectionDetail.UpdateOrAddSelectionDetail. The result is
  ''' True only if no line failed, and an empty list gives True.
  ''' </summary>
  Public Shared Function AddUpdateSelectionDetails(ByVal typSelectionHeader As DBStructure.cls_SelectionHeader, _
                                                   ByVal typConnection As DBStructure.clsConnectionVars, _
                                                   Optional ByVal bAndDetailLines As Boolean = True) As Boolean
    Dim bRet As Boolean = True

    Dim typSelectionDetail As New DBStructure.cls_SelectionDetail
    Try
      For i As Integer = 0 To typSelectionHeader.SelectionDetails.Count - 1
        typSelectionDetail = typSelectionHeader.SelectionDetails(i)
        ' Sets the parent key on each line, so a line built before the header was inserted gets
        ' the correct header ID.
        typSelectionDetail.SelectionHeaderID = typSelectionHeader.ID

        ' A failed line clears the result but does not stop the loop, so the remaining lines are
        ' still attempted.
        If Not clsSelectionDetail.UpdateOrAddSelectionDetail(typSelectionDetail, typConnection) Then bRet = False
      Next

    Catch ex As Exception
      ' An exception stops the loop, so lines after the failing one are not saved.
      bRet = False
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            ex, MsgBoxStyle.Critical)
    End Try

    Return bRet
  End Function

  ''' <summary>
  ''' Builds the INSERT text. If ProgramsReference, Code or Description is empty, the first empty
  ''' one is reported and an empty string is returned.
  ''' </summary>
  Public Shared Function GetSQL_Insert_SelectionHeader(ByVal typSelectionHeader As DBStructure.cls_SelectionHeader, _
                                                        ByVal typConnection As DBStructure.clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typSelectionHeader
        If .ProgramsReference = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                "[ProgramsReference] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If

        If .Code = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                "[Code] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If

        If .Description = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                "[Description] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If

        ' ID is not in the column list, so the database assigns it. The insert method reads it
        ' back through the connector's Identity.
        sSQL = " INSERT INTO [SelectionHeader] "
        sSQL &= " ( "
        sSQL &= "  [ProgramsReference] "
        sSQL &= ", [Code] "
        sSQL &= ", [Description] "
        sSQL &= ", [UserID] "
        sSQL &= ", [LastUpdated] "
        sSQL &= " ) "
        sSQL &= " VALUES "
        sSQL &= " ( "
        ' String values go through Str2SQL before they are concatenated. UserID below is a number
        ' and is appended without quotes.
        sSQL &= "  " & typConnection.dbcConnector.Str2SQL(.ProgramsReference)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Code)
        sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.Description)
        sSQL &= ", " & .UserID
        ' LastUpdated is set by the server's getdate(), so the object's own LastUpdated value is
        ' never written.
        sSQL &= ", getdate() "
        sSQL &= " ) "
      End With
    Catch ex As Exception
      ' On an exception the caller gets a call to the LogCriticalError procedure with this
      ' method's name instead of a partial statement, so executing the returned text logs the
      ' failure.
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"

      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            ex, MsgBoxStyle.Critical)
    End Try

    Return sSQL
  End Function

  ''' <summary>
  ''' Builds the UPDATE text, using the same three required-field checks as the insert builder.
  ''' </summary>
  Public Shared Function GetSQL_Update_SelectionHeader(ByVal typSelectionHeader As DBStructure.cls_SelectionHeader, _
                                                        ByVal typConnection As DBStructure.clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      With typSelectionHeader
        If .ProgramsReference = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                "[ProgramsReference] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If

        If .Code = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                "[Code] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If

        If .Description = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                "[Description] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If

        sSQL = " UPDATE [SelectionHeader] "
        sSQL &= " SET "
        sSQL &= "  [ProgramsReference] = " & typConnection.dbcConnector.Str2SQL(.ProgramsReference)
        sSQL &= ", [Code] = " & typConnection.dbcConnector.Str2SQL(.Code)
        sSQL &= ", [Description] = " & typConnection.dbcConnector.Str2SQL(.Description)
        sSQL &= ", [UserID] = " & .UserID
        sSQL &= ", [LastUpdated] = getdate() "
        sSQL &= " WHERE "
        sSQL &= " [ID] "
        sSQL &= " = "
        ' For ID 42 the statement ends in " WHERE  [ID]  =  42". Every column except ID is
        ' overwritten, and LastUpdated is again set by the server.
        sSQL &= .ID
      End With
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' There is no field validation here. A header with ID 0 gives " WHERE  [ID] = 0".
  ''' </summary>
  Public Shared Function GetSQL_Delete_SelectionHeader(ByVal typSelectionHeader As DBStructure.cls_SelectionHeader, _
                                                        ByVal typConnection As DBStructure.clsConnectionVars) As String
    Dim sSQL As String = ""
    Try
      sSQL = " DELETE [SelectionHeader] "
      sSQL &= " WHERE "
      sSQL &= " [ID] = " & typSelectionHeader.ID
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function

  ''' <summary>
  ''' Builds the SELECT text for the header columns that Populate_SelectionHeader reads by name.
  ''' </summary>
  Public Shared Function GetSQL_SelectionHeader(ByVal typConnection As DBStructure.clsConnectionVars, _
                                                 Optional ByVal sCondition As String = "") As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      sSQL &= "  [ID] "
      sSQL &= ", [ProgramsReference] "
      sSQL &= ", [Code] "
      sSQL &= ", [Description] "
      sSQL &= ", [UserID] "
      sSQL &= ", [LastUpdated] "
      sSQL &= " FROM [SelectionHeader] "
      ' sCondition is appended as given, so it must start with a space and its own WHERE or ORDER
      ' BY. An empty condition selects every row.
      sSQL &= sCondition
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod.Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                                ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function
  ''' <summary>
  ''' Loads one header by ID and, if bDetailLines is set, all of its detail rows.
  ''' </summary>
  Public Shared Function GetSelectionHeader(ByVal lSelectionHeaderID As Long, _
                                            ByVal typConnection As DBStructure.clsConnectionVars, _
                                            Optional ByVal bDetailLines As Boolean = False) As DBStructure.cls_SelectionHeader
    Dim ret As New DBStructure.cls_SelectionHeader
    ret.SelectionDetails = New List(Of DBStructure.cls_SelectionDetail)

    Try
      ' Passing a String selects the search-clause overload. Its result replaces the object
      ' created above.
      ret = clsSelectionHeader.GetSelectionHeader(" WHERE [ID] = " & lSelectionHeaderID, typConnection)
      If bDetailLines Then
        Dim sSQL As String = ""
        ' The detail query uses the requested ID, not ret.ID, so it runs even when no header row
        ' matched.
        sSQL = clsSelectionDetail.GetSQL_SelectionDetail(typConnection, " WHERE SelectionHeaderID = " & lSelectionHeaderID)

        Dim dtsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
        ' Each row index is passed to Populate_SelectionDetail, which reads that row of the same
        ' dataset.
        For i As Integer = 0 To dtsData.Tables(0).Rows.Count - 1
          Dim typLine As New cls_SelectionDetail
          typLine = clsSelectionDetail.Populate_SelectionDetail(dtsData, typConnection, i)
          ret.SelectionDetails.Add(typLine)
        Next
      End If
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            ex, MsgBoxStyle.Critical)
    End Try

    Return ret
  End Function

  ''' <summary>
  ''' Runs the SELECT with the given clause and fills the header from the first row only. If several
  ''' rows match, the others are ignored. If none match, a blank header is returned.
  ''' </summary>
  Public Shared Function GetSelectionHeader(ByVal sSearchClause As String, _
                                            ByVal typConnection As DBStructure.clsConnectionVars, _
                                            Optional ByVal bDetailLines As Boolean = False) As DBStructure.cls_SelectionHeader
    Dim ret As New DBStructure.cls_SelectionHeader
    Try
      Dim sSQL As String = ""
      sSQL = clsSelectionHeader.GetSQL_SelectionHeader(typConnection, sSearchClause)
      ret = clsSelectionHeader.Populate_SelectionHeader(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, _
                                            ex, MsgBoxStyle.Critical)
    End Try


    Return ret
  End Function

End Class

''' <summary>
''' One line of a selection. Value1 to Value6 each have a matching Value1ID to Value6ID field.
''' SelectionHeaderID links the line to its cls_SelectionHeader.
''' </summary>
Public Class cls_SelectionDetail
  Public ID As Long
  Public SelectionHeaderID As Long
  Public ProgramsFieldName As String = ""
  Public FieldDescription As String = ""
  Public Value1 As String = ""
  Public Value2 As String = ""
  Public Value3 As String = ""
  Public Value4 As String = ""
  Public Value5 As String = ""
  Public Value6 As String = ""
  Public SelectionType As String = ""
  Public Value1ID As Long
  Public Value2ID As Long
  Public Value3ID As Long
  Public Value4ID As Long
  Public Value5ID As Long
  Public Value6ID As Long
  Public LastUpdated As Date
  Public UserID As Long
  Public Active As Integer
End Class

''' <summary>
''' Header of a selection, holding its identifying fields and its detail lines.
''' </summary>
Public Class cls_SelectionHeader
  Public ID As Long
  Public ProgramsReference As String = ""
  Public Code As String = ""
  Public Description As String = ""
  Public UserID As Long
  Public LastUpdated As Date
  ''' <summary>
  ''' The list starts empty, so a new header can be passed to AddUpdateSelectionDetails and the loop
  ''' simply runs zero times.
  ''' </summary>
  Public SelectionDetails As New List(Of cls_SelectionDetail)
End Class
