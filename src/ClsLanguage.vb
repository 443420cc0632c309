' Loads the system languages and, for each one, its table of named number formats.
' LoadSystemlanguages fetches the language rows through GetLanguages and Search_Language. It then
' runs one GetSQL_Formats query per language and stores the results in that language's Formats
' hashtable. All database access and error reporting go through the connector and handler carried
' by the clsConnectionVars argument.
Imports DBConnector
Imports CentralHandlerLibrary

Public Class clsLanguage

    ''' <summary>
    ''' One language entry; Formats maps an upper-cased format type name to its format string.
    ''' </summary>
    Public Structure TB_Language
        Public Code As String
        Public CultureInfoName As String
        Public Description As String
        Public ID As Long
        Public Formats As Hashtable 'stores the various customer numeric formats for this culture
        Public RTL As Boolean ' right to left language
    End Structure


    ''' <summary>
    ''' Lists every FormatType row, left-joined to its Format row for the requested language and to
    ''' the one for the default language. Both aliases are passed to GenerateMLFieldStatement. Its
    ''' output is concatenated straight before [FormatType].[Name], so the select list relies on
    ''' that output ending with its own separator. Language IDs are written into the SQL as numbers.
    ''' </summary>
    Public Shared Function GetSQL_Formats(ByVal lLangageID As Long, typConnection As clsConnectionVars) As String
        Return "SELECT " & typConnection.chlHandler.GenerateMLFieldStatement("FormatString", "Format", "DefaultFormat", "") & "[FormatType].[Name] " & _
                "FROM FormatType " & vbNewLine & _
                "LEFT JOIN [Format] ON [Format].[FormatTypeID] = [FormatType].[ID] " & _
                "AND Format.LanguageID = " & lLangageID & vbNewLine & _
                "LEFT JOIN [Format] AS [DefaultFormat] ON [DefaultFormat].[FormatTypeID] = [FormatType].[ID] " & _
                "AND DefaultFormat.LanguageID = " & typConnection.chlHandler.Language.DefaultLanguageID
    End Function

    Public Shared Function LoadSystemlanguages(ByRef lLang() As TB_Language, ByVal typConnection As clsConnectionVars) As TrueFalseErrorType
        Try

            Dim lngLanguage As Integer
            Dim strSQL As String = ""
            Dim dstTempLanguage As DataSet = GetLanguages(typConnection)
            Dim dstTemp As DataSet

            ' Slot 0 is never filled; languages occupy indexes 1 to the row count, so an empty
            ' result leaves a one-element array and still returns True.
            ReDim lLang(0)
            If typConnection.dbcConnector.DatasetIsEmpty(dstTempLanguage) = TrueFalseErrorType.False Then

                For lngLanguage = 1 To dstTempLanguage.Tables(0).Rows.Count
                    Dim myRow As DataRow
                    ReDim Preserve lLang(lngLanguage)
                    myRow = dstTempLanguage.Tables(0).Rows(lngLanguage - 1)
                    lLang(lngLanguage).ID = myRow.Item("ID")
                    lLang(lngLanguage).Code = myRow.Item("Code")
                    lLang(lngLanguage).Description = myRow.Item("Description")
                    lLang(lngLanguage).CultureInfoName = myRow.Item("CultureInfoName")
                    ' Val turns "1" into 1, giving True; "0", an empty value or any other number
                    ' gives False.
                    lLang(lngLanguage).RTL = (Val(myRow.Item("RTL").ToString) = 1)
                    lLang(lngLanguage).Formats = New Hashtable
                    'build the formatting data
                    strSQL = GetSQL_Formats(myRow.Item("ID"), typConnection)

                    dstTemp = typConnection.dbcConnector.GetDataSet(strSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dstTemp)
                        Case TrueFalseErrorType.True
                            'exit
                        Case TrueFalseErrorType.False
                            Dim lngCount As Integer
                            For lngCount = 0 To dstTemp.Tables(0).Rows.Count - 1
                                Dim myRow2 As DataRow = dstTemp.Tables(0).Rows(lngCount)
                                'enforce upcase names for formats so we can call them ignoring the case
                                lLang(lngLanguage).Formats(myRow2.Item("Name").ToString.ToUpper) = myRow2.Item("FormatString")
                            Next
                        ' A failed format query is reported, but the loop moves on to the next
                        ' language and the function still returns True.
                        Case TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    End Select
                Next
            End If
            Return TrueFalseErrorType.True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            ' Any exception, such as a DBNull in a language column, stops the loop and leaves
            ' lLang partly filled.
            Return TrueFalseErrorType.Error
        End Try
    End Function

    ''' <summary>
    ''' sCondition is appended as-is after the table name, so it must be a complete clause with its
    ''' own leading space, for example " ORDER BY [Description] ".
    ''' </summary>
    Public Shared Function Search_Language(typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As DataSet
        Try
            Dim strSql As String = ""
            strSql = " SELECT * FROM [Language] "

            strSql = strSql & sCondition
            Search_Language = typConnection.dbcConnector.GetDataSet(strSql)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Search_Language = Nothing
        End Try
    End Function

    Public Shared Function GetLanguages(typConnection As clsConnectionVars) As DataSet
        Try
            ' Rows are returned only when the current language is the default one; in every other
            ' case, and after an error, the result is Nothing.
            If typConnection.chlHandler.Language.CurrentLanguageID = typConnection.chlHandler.Language.DefaultLanguageID Then
                Return Search_Language(typConnection, " ORDER BY [Description] ")
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
        Return Nothing
    End Function

End Class
