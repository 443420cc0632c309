' Maps rows of the Document_Support_Note table to cls_Document_Support_Note objects and moves the
' attached files between local disk and a server. The GetSQL builders make SQL text by string
' concatenation; the Insert, Update and Delete wrappers pass that text to dbcConnector.ExecSQL,
' and the lookups fetch a DataSet and read its first row through Populate_Document_Support_Note.
' Each method catches its own exceptions and reports them to chlHandler.Err_Handler without
' rethrowing, so callers see failure only as False, Nothing, an empty string or a default object.
' File transfers go through chlHandler.ServerInterface cast to iPublicInterface.
Option Strict On

Imports System.IO
Imports SystemPublicInterface

#Region "clsDocument_Support_Note"
Public Class clsDocument_Support_Note

#Region "Structure"

#Region "Populate"
	''' <summary>
	''' Copies one row of the first table into a new object. Only a DatasetIsEmpty result of 0 reads
	''' the row. An Error result is reported, and any other result (such as an empty set) returns
	''' the object with its defaults: ID 0 and empty path and name. CreateDate is the only column
	''' checked for DBNull. A null in ID, SupportNoteID or CreateByID makes CLng throw, and the
	''' catch still returns the partly filled object. lRow is cast with CInt, so it must be a valid
	''' row index within Integer range.
	''' </summary>
	Friend Shared Function Populate_Document_Support_Note(ByVal dtsDataset As DataSet, ByVal typConnection As clsConnectionVars, Optional ByVal lRow As Long = 0) As cls_Document_Support_Note

		Dim typDocument_Support_Note As New cls_Document_Support_Note
		Try
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
				Case 0
					With dtsDataset.Tables(0).Rows(CInt(lRow))
						typDocument_Support_Note.ID = CLng(.Item("ID"))
						typDocument_Support_Note.SupportNoteID = CLng(.Item("SupportNoteID"))
						typDocument_Support_Note.CreateByID = CLng(.Item("CreateByID"))
						If Not IsDBNull(.Item("CreateDate")) Then typDocument_Support_Note.CreateDate = CDate(.Item("CreateDate"))
						typDocument_Support_Note.DocumentPath = .Item("DocumentPath").ToString
						typDocument_Support_Note.DocumentName = .Item("DocumentName").ToString
					End With

				Case DBConnector.TrueFalseErrorType.Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

			End Select

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typDocument_Support_Note
	End Function
#End Region

#Region "Updating"
	Public Shared Function UpdateDocument_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bToReturn As Boolean = False
		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_Update_Document_Support_Note(typDocument_Support_Note, typConnection)
			' ExecSQL's Boolean is the method's result, and on False the connector's stored
			' exception is reported here.
			bToReturn = typConnection.dbcConnector.ExecSQL(sSQL)
			If bToReturn = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		' The result is returned by assigning to the function name, and it stays False if anything
		' above threw.
		UpdateDocument_Support_Note = bToReturn
	End Function
#End Region

#Region "Inserting"
	Public Shared Function InsertDocument_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bToReturn As Boolean = False
		Try
			Dim sSQL As String = ""

			' ID and CreateDate are not in the insert column list, so the object's values for
			' those two fields are ignored when inserting.
			sSQL = GetSQL_Insert_Document_Support_Note(typDocument_Support_Note, typConnection)
			bToReturn = typConnection.dbcConnector.ExecSQL(sSQL)
			If bToReturn = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)


		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		InsertDocument_Support_Note = bToReturn
	End Function
#End Region

#Region "Deleting"
	Public Shared Function DeleteDocument_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As clsConnectionVars) As Boolean
		Dim bToReturn As Boolean = False
		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_Delete_Document_Support_Note(typDocument_Support_Note, typConnection)
			bToReturn = typConnection.dbcConnector.ExecSQL(sSQL)
			If bToReturn = False Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
			' Unlike Insert and Update, this path returns at once from inside the catch. The
			' result is still False.
			Return False
		End Try
		Return bToReturn
	End Function
#End Region

#Region "GetSQL"

#Region "Insert"
	Friend Shared Function GetSQL_Insert_Document_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typDocument_Support_Note
        ' Both text fields are required. If either is empty, the error is reported and an empty
        ' string is returned instead of SQL.
        If .DocumentPath = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[DocumentPath] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If
        If .DocumentName = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[DocumentName] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If


        sSQL = " INSERT INTO [Document_Support_Note] "
         sSQL &= " ( "
              sSQL &= "  [SupportNoteID] "
              sSQL &= ", [CreateByID] "
              sSQL &= ", [DocumentPath] "
              sSQL &= ", [DocumentName] "
         sSQL &= " ) "
         sSQL &= " VALUES "
         sSQL &= " ( "
              ' Numeric fields are concatenated directly. Only the two text fields go through
              ' Str2SQL.
              sSQL &= "  " & .SupportNoteID
              sSQL &= ", " & .CreateByID
              sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DocumentPath)
              sSQL &= ", " & typConnection.dbcConnector.Str2SQL(.DocumentName)
         sSQL &= " ) "
			End With

		Catch ex As Exception
			' When an exception occurs, the caller gets a call to the LogCriticalError procedure
			' naming this method instead of the insert. ExecSQL then runs that call, and the
			' intended change is not made.
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
#End Region

#Region "Update"
	Friend Shared Function GetSQL_Update_Document_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			With typDocument_Support_Note
        If .DocumentPath = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[DocumentPath] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If
        If .DocumentName = "" Then
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, "[DocumentName] cannot be empty.", MsgBoxStyle.Critical)
          Return sSQL
        End If


        sSQL = " UPDATE [Document_Support_Note] "
				sSQL &= " SET "
              ' Every column except ID and CreateDate is overwritten. The row is chosen by ID: ID
              ' 42 ends the text with " WHERE  [ID]  =  42".
              sSQL &= "  [SupportNoteID] = " & .SupportNoteID
              sSQL &= ", [CreateByID] = " & .CreateByID
              sSQL &= ", [DocumentPath] = " & typConnection.dbcConnector.Str2SQL(.DocumentPath)
              sSQL &= ", [DocumentName] = " & typConnection.dbcConnector.Str2SQL(.DocumentName)
        sSQL &= " WHERE "
				sSQL &= " [ID] "
				sSQL &= " = "
				sSQL &= .ID
			End With

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
#End Region

#Region "Delete"
	Friend Shared Function GetSQL_Delete_Document_Support_Note(ByVal typDocument_Support_Note As cls_Document_Support_Note, ByVal typConnection As clsConnectionVars) As String
		Dim sSQL As String = ""
		Try
			' No field validation here, only the ID matters: ID 42 gives " DELETE
			' [Document_Support_Note]  WHERE  [ID] = 42".
			sSQL = " DELETE [Document_Support_Note] "
			sSQL &= " WHERE "
			sSQL &= " [ID] = " & typDocument_Support_Note.ID

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
#End Region

#Region "Select"
	Public Shared Function GetSQL_Document_Support_Note(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
		Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
			sSQL &= "  [ID] "
      sSQL &= ", [SupportNoteID] "
      sSQL &= ", [CreateByID] "
      sSQL &= ", [CreateDate] "
      sSQL &= ", [DocumentPath] "
      sSQL &= ", [DocumentName] "
      sSQL &= " FROM [Document_Support_Note] "
			' sCondition is appended unchanged right after the table name, so it must start with a
			' space and a full clause, e.g. " WHERE [ID] = 7". The default empty string selects
			' every row.
			sSQL &= sCondition

		Catch ex As Exception
			sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return sSQL
	End Function
  ''' <summary>
  ''' Builds a display list of documents with the creator's user name. Because of the INNER JOIN, a
  ''' document whose CreateByID has no matching User row is left out. Style 103 in CONVERT formats
  ''' CreateDate as dd/mm/yyyy text under the alias DateCreate.
  ''' </summary>
  Public Shared Function GetSQL_Document_Support_Note_SupportNoteID(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String
    Dim sSQL As String = ""
    Try
      sSQL = " SELECT "
      sSQL &= " D.ID "
      sSQL &= ",D.CreateByID as [CreateByID]"
      sSQL &= ",D.documentname as [DocumentName] "
      sSQL &= ",U.Username As [Username]"
      sSQL &= ",convert(char(10),D.CreateDate,103) As [DateCreate] "
      sSQL &= " FROM [Document_Support_Note] D"
      sSQL &= " INNER JOIN [User] U ON D.CreateByID = U.ID"
      sSQL &= sCondition
    Catch ex As Exception
      sSQL = "EXEC LogCriticalError '" & System.Reflection.MethodBase.GetCurrentMethod().Name & "'"
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return sSQL
  End Function
  ''' <summary>
  ''' Returns every document of one support note as a DataSet. The set is returned even when it has
  ''' no rows. Nothing is returned only on a connector error or an exception.
  ''' </summary>
  Public Shared Function GetDocument_Support_Note_SupportNoteID(ByVal lDocument_Support_Note_SupportNoteID As Long, ByVal typConnection As clsConnectionVars) As DataSet
    Try
      Dim dtsDataset As DataSet
      Dim sSQL As String = ""

      ' For SupportNoteID 15, the condition " WHERE [SupportNoteID] = 15" is appended after the
      ' join.
      sSQL = GetSQL_Document_Support_Note_SupportNoteID(typConnection, " WHERE [SupportNoteID] = " & lDocument_Support_Note_SupportNoteID)
      dtsDataset = typConnection.dbcConnector.GetDataSet(sSQL)
      Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
        Case DBConnector.TrueFalseErrorType.Error
          typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
          Return Nothing
      End Select

      gcmlFunction.SetDefault(dtsDataset, "")
      Return dtsDataset

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return Nothing
  End Function

#End Region

#End Region

#Region "IndexAccess"

	''' <summary>
	''' Wraps the ID in a WHERE clause and delegates to the String overload. The two overloads
	''' differ only by parameter type, so passing a Long picks this one.
	''' </summary>
	Public Shared Function GetDocument_Support_Note(ByVal lDocument_Support_NoteID As Long, ByVal typConnection As clsConnectionVars) As cls_Document_Support_Note
		Dim typDocument_Support_Note As New cls_Document_Support_Note
		Try

			typDocument_Support_Note = GetDocument_Support_Note(" WHERE [ID] = " & lDocument_Support_NoteID, typConnection)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return typDocument_Support_Note
	End Function

	Friend Shared Function GetDocument_Support_Note(ByVal sSearchClause As String, ByVal typConnection As clsConnectionVars) As cls_Document_Support_Note
		Dim typDocument_Support_Note As New cls_Document_Support_Note
		Try
			Dim sSQL As String = ""

			sSQL = GetSQL_Document_Support_Note(typConnection, sSearchClause)
			' Only row 0 is read. If several rows match, the rest are ignored, and if none match
			' the caller gets a default object with ID 0.
			typDocument_Support_Note = Populate_Document_Support_Note(typConnection.dbcConnector.GetDataSet(sSQL), typConnection, 0)

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try
		Return typDocument_Support_Note
	End Function
#End Region

#Region "File Functions"
  ''' <summary>
  ''' Uploads a local file under a new name into the IssueDocument directory. When that directory
  ''' setting is empty, a message is shown and False is returned before the local file is read.
  ''' Otherwise the result is whatever SaveFile reports.
  ''' </summary>
  Public Shared Function SaveRTFToServer(ByVal sFileName As String, _
                                         ByVal sPath As String, _
                                         ByVal sNewFileName As String, _
                                         ByVal typConnection As clsConnectionVars) As Boolean
    Dim bToReturn As Boolean = False

    Try
      Dim typFile As New cls_FileStructure
      With typFile
        .DirectoryFullPath = clsDirectoryConfig.GetDirectoryPath(eDirectoryType.IssueDocument, typConnection)
        If .DirectoryFullPath = "" Then
          typConnection.chlHandler.MLMsg_Handler("clsDocument_Support_Note_1", MsgBoxStyle.Exclamation)
          Return False
        End If
        ' The local path is sPath and sFileName joined with no separator, so sPath must already
        ' end with one. If reading fails, GetFileContent reports the error itself and returns
        ' Nothing, which is then placed in FileContent.
        .FileContent = clsDocument_Support_Note.GetFileContent(sPath & sFileName, typConnection)
        .Filename = sNewFileName
      End With

      bToReturn = CType(typConnection.chlHandler.ServerInterface, iPublicInterface).SaveFile(typFile)

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bToReturn
  End Function

  Public Shared Function DeleteDocFromServer(ByVal sFileName As String, _
                                             ByVal sServerFullPath As String, _
                                             ByVal typConnection As clsConnectionVars) As Boolean
    Try
      ' The single path passed to DeleteFile is sFileName followed directly by sServerFullPath, in
      ' that order.
      Return CType(typConnection.chlHandler.ServerInterface, iPublicInterface).DeleteFile(sFileName & sServerFullPath)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Reads a whole local file into memory. FileMode.Open throws when the file does not exist, and
  ''' CInt(fs.Length) throws for files longer than Integer.MaxValue bytes. In both cases the error
  ''' is reported and Nothing is returned.
  ''' </summary>
  Public Shared Function GetFileContent(ByVal sFileName As String, ByVal typConnection As clsConnectionVars) As Byte()
    Try
      Dim fs As New System.IO.FileStream(sFileName, FileMode.Open)
      Dim binR As New System.IO.BinaryReader(fs)
      Dim bytes As Byte() = binR.ReadBytes(CInt(fs.Length))
      binR.Close()
      fs.Close()
      Return bytes
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return Nothing
  End Function

  Public Shared Function LoadDocumentListRTF(ByVal sPathName As String, ByVal typConnection As clsConnectionVars) As System.IO.MemoryStream
    Dim mss As New System.IO.MemoryStream
    Try
      ' The server path is the TextField1 of the SUPPORT_LOCATION parameter with code
      ' DocumentSupportNotePathway, followed by sPathName. For example, "Docs\" and "a.rtf" give
      ' "Docs\a.rtf".
      sPathName = typConnection.prmParameters.GetParamClass("SUPPORT_LOCATION", ManageParameters.SearchParam_SortByTypes.Code, "DocumentSupportNotePathway").TextField1 & sPathName
      Dim typFileStructure As cls_FileStructure = CType(typConnection.chlHandler.ServerInterface, iPublicInterface).GetFile(sPathName)
      mss = New System.IO.MemoryStream(typFileStructure.FileContent)
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try

    ' On failure the caller gets the empty MemoryStream created at the start, not Nothing.
    Return mss
  End Function

  Public Shared Function SaveRTFToLocalDisk(ByVal sPath As String, _
                                            ByVal sFileName As String, _
                                            ByVal sServerFullPath As String, _
                                            ByVal typConnection As clsConnectionVars) As Boolean
    Dim bToReturn As Boolean = False
    Try
      ' 1/ Get file from server
      ' 2/ Save it on local disk
      Dim fs As New System.IO.FileStream(sFileName, FileMode.Create)
      ' The local file is created before the server is contacted. If the fetch then throws, a file
      ' of zero length is left on disk and the method returns False.
      Dim binW As New System.IO.BinaryWriter(fs)
      ' Here the parameter code is sServerFullPath itself, and its TextField1 is put in front of
      ' sPath to form the server path.
      sPath = typConnection.prmParameters.GetParamClass("SUPPORT_LOCATION", ManageParameters.SearchParam_SortByTypes.Code, sServerFullPath).TextField1 & sPath
      Dim typFileStructure As cls_FileStructure = CType(typConnection.chlHandler.ServerInterface, iPublicInterface).GetFile(sPath)
      ' Content is written only when the returned structure has a file name. Otherwise an empty
      ' local file remains and the method still returns True.
      If typFileStructure.Filename.Length > 0 Then binW.Write(typFileStructure.FileContent)

      binW.Close()
      fs.Close()
      bToReturn = True
    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
    End Try
    Return bToReturn
  End Function


#End Region

#End Region

End Class
#End Region
