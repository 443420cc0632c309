' Resolves print format strings and builds file names from a mask. FormatNumericValue and
' FormatDateValue look up a PRINTING_FORMATS parameter ID by code, and GetValue maps that ID to a
' Name from the FormatType table, falling back to a caller-supplied default. The FormatType rows
' are loaded into the shared _hstData on the first GetValue call, and no code here clears them
' afterwards. FormatFileName has PopulateMaskFields split a mask such as
' "Inv_<InvoiceNo,00000>.pdf" into placeholders, then fills each from a DataRow and replaces it
' with the formatted value.
Imports CentralHandlerLibrary
Imports System.Reflection

Public Class clsFormat

#Region "Class Variables"
    ''' <summary>
    ''' Caches the FormatType table as ID to Name. Nothing means not loaded yet, and once set the
    ''' cache is never reloaded.
    ''' </summary>
    Private Shared _hstData As Hashtable
#End Region

#Region "Inner Types"
    ''' <summary>
    ''' Describes one placeholder. Mask is its exact text, brackets included, and is what Replace
    ''' searches for. Field names the DataRow column, Format is the text after the first comma, and
    ''' FormatFileName fills in Value later.
    ''' </summary>
    Private Class cls_Mask
        Public Mask As String
        Public Field As String
        Public Value As Object
        Public Format As String
    End Class
    ''' <summary>
    ''' Holds the parser state: None before the first '&lt;', Field while reading a column name, and
    ''' Format after the comma.
    ''' </summary>
    Private Enum eMaskMode
        None
        Field
        Format
    End Enum
#End Region

#Region "Public Methods"
    Public Shared Function GetValue(ByVal lID As Long, ByVal typConnection As clsConnectionVars) As String
        Dim sValue As String = ""
        Try
            ' The first call pays for the database query, and later calls read only the cache.
            If _hstData Is Nothing Then
                LoadData(typConnection)
            End If
            sValue = _hstData(lID)
            ' A missing ID comes back from the Hashtable as Nothing and is returned as an empty
            ' string, so callers test for "" rather than Nothing.
            If sValue Is Nothing Then
                sValue = ""
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' For a given parameter COMPANY_CODE, check if the details have been set. If yes returns NumericFormat as is,
    ''' else return sDefFormat
    ''' </summary>
    ''' <param name="sParamCode">FormatType Parameter Code</param>
    ''' <param name="typConnection">DB Structure Connection</param>
    ''' <returns>Returns the numeric Format</returns>
    Public Shared Function FormatNumericValue(ByVal sParamCode As String, ByVal typConnection As clsConnectionVars, Optional sDefFormat As String = "Currency") As String
        Dim sFormat As String = ""
        Try
            ' Val gives 0 for a blank or non-numeric parameter ID, so an unknown code skips the
            ' lookup. An ID of "" therefore returns sDefFormat, which is "Currency" unless the
            ' caller passes another.
            Dim lID As Long = CLng(Val(typConnection.prmParameters.GetParamID("PRINTING_FORMATS", ManageParameters.SearchParam_Types.Code, sParamCode, ManageParameters.SearchParam_SortByTypes.ID)))
            If lID > 0 Then
                sFormat = GetValue(lID, typConnection)
            End If

            ' An ID with no FormatType row, or one whose Name is blank, also falls back to
            ' sDefFormat.
            If sFormat.Trim = "" Then
                sFormat = sDefFormat
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sFormat
    End Function

    ''' <summary>
    ''' For a given parameter COMPANY_CODE, check if the details have been set. If yes returns DateFormat as is,
    ''' else return sDefFormat
    ''' </summary>
    ''' <param name="sParamCode">FormatType Parameter Code</param>
    ''' <param name="typConnection">DB Structure Connection</param>
    ''' <returns>Returns the date Format</returns>
    Public Shared Function FormatDateValue(ByVal sParamCode As String, ByVal typConnection As clsConnectionVars, Optional sDefFormat As String = "DATE_Short") As String
        ' Uses the same lookup as FormatNumericValue, but the fallback defaults to "DATE_Short".
        Dim sFormat As String = ""
        Try
            Dim lID As Long = CLng(Val(typConnection.prmParameters.GetParamID("PRINTING_FORMATS", ManageParameters.SearchParam_Types.Code, sParamCode, ManageParameters.SearchParam_SortByTypes.ID)))
            If lID > 0 Then
                sFormat = GetValue(lID, typConnection)
            End If

            If sFormat.Trim = "" Then
                sFormat = sDefFormat
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return sFormat
    End Function

    ''' <summary>
    ''' This function will format any given filename mask based on the arguments supplied.
    ''' </summary>
    Public Shared Function FormatFileName(ByVal typConnection As clsConnectionVars, ByVal sFormatMask As String, ByVal rowFormatData As DataRow) As String
        Try
            Dim sResult As String = sFormatMask

            'Find out the mask fields
            Dim lstMask As List(Of cls_Mask) = PopulateMaskFields(typConnection, sFormatMask)

            'Evaluate all variables needed to format the filename
            For Each varMask As cls_Mask In lstMask
                Try
                    ' A column missing from the row throws, and the inner Catch turns that into an
                    ' empty value so one bad field does not stop the rest.
                    varMask.Value = rowFormatData(varMask.Field)
                Catch ex As Exception
                    varMask.Value = ""
                End Try
            Next

            'Format
            For Each varMask As cls_Mask In lstMask
                ' Replace swaps every occurrence of the mask text. With InvoiceNo 42 and mask
                ' "Inv_<InvoiceNo,00000>.pdf" the result is "Inv_00042.pdf", and text outside the
                ' brackets is kept as written.
                sResult = sResult.Replace(varMask.Mask, Format(varMask.Value, varMask.Format))
            Next
            Return sResult
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        ' Nothing is returned only when parsing or formatting throws outside the per-field Catch.
        Return Nothing
    End Function

#End Region

#Region "Private Methods"

    Private Shared Sub LoadData(ByVal typConnection As clsConnectionVars)
        Try
            ' The table is created before the query, so a failed or empty read still leaves a
            ' non-Nothing cache that GetValue will not retry.
            _hstData = New Hashtable()
            Dim sSQL As String = "Select * from FormatType "
            Dim dstTemp As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Dim typResult As DBConnector.TrueFalseErrorType = typConnection.dbcConnector.DatasetIsEmpty(dstTemp)
            If typResult <> DBConnector.TrueFalseErrorType.Error Then
                If typResult = DBConnector.TrueFalseErrorType.False Then
                    With dstTemp.Tables(0)
                        For lLoop As Integer = 0 To .Rows.Count - 1
                            ' Keys are the ID values exactly as the dataset returns them, and the
                            ' values are Name converted to text.
                            _hstData(.Rows(lLoop).Item("ID")) = .Rows(lLoop).Item("Name").ToString
                        Next
                    End With
                End If
            Else
                typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' This function identifies each mask section, a field and a format, any other characters go in the filename EXACTLY as they are.
    ''' </summary>
    ''' <returns>A list of Objects, each containing a field/format combination and its complete mask.</returns>
    Private Shared Function PopulateMaskFields(ByVal typConnection As clsConnectionVars, ByVal FilenameMask As String) As List(Of cls_Mask)
        Try
            Dim sFieldName As String = ""
            Dim sFieldFormat As String = ""
            Dim sFieldMask As String = ""
            Dim eMode As eMaskMode = eMaskMode.None
            Dim lstMask As New List(Of cls_Mask)

            ' Trace for "<No,000>": '<' starts a field and resets mask, name and format, and 'N'
            ' and 'o' build Field "No" and mask "<No". The first ',' switches to Format mode, the
            ' three '0's build Format "000", and '>' closes mask "<No,000>" and adds it.
            For Each chItem As Char In FilenameMask
                Select Case chItem
                    Case "<"c
                        eMode = eMaskMode.Field
                        sFieldMask = "<"
                        sFieldFormat = ""
                        sFieldName = ""
                    Case ">"c
                        sFieldMask = sFieldMask & chItem
                        lstMask.Add(New cls_Mask With {.Field = sFieldName, .Format = sFieldFormat, .Mask = sFieldMask})
                        sFieldMask = ""
                    Case ","c
                        sFieldMask = sFieldMask & chItem
                        ' Only the first comma inside a placeholder switches mode; later commas
                        ' belong to the format, so "#,##0" survives intact.
                        If eMode = eMaskMode.Format Then sFieldFormat = sFieldFormat & chItem
                        eMode = eMaskMode.Format
                    Case Else
                        ' Characters before the first '<' fall into the None state and are not
                        ' collected. They stay in the file name because FormatFileName replaces
                        ' only mask texts.
                        Select Case eMode
                            Case eMaskMode.Field
                                sFieldMask = sFieldMask & chItem
                                sFieldName = sFieldName & chItem
                            Case eMaskMode.Format
                                sFieldFormat = sFieldFormat & chItem
                                sFieldMask = sFieldMask & chItem
                        End Select
                End Select
            Next

            Return lstMask

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return Nothing
    End Function

#End Region

End Class
