' Loads delimited text files into tables, pads small numbers, prints wrapped text to PDF, builds
' user and supervisor name strings, bundles or clones the shared connection objects, compares two
' objects field by field through reflection, adds day suffixes, flattens tree views and fills
' default warehouse and depot boxes. Most methods take a clsConnectionVars and send any exception
' to its handler's Err_Handler instead of throwing, so callers get a fallback value (empty, False,
' Nothing or a partial result). GetSupervisorSignDetail builds on GetUserNameText.
' EqualClassValues and the Equal*Values helpers call one another recursively and share one list of
' unequal member names. SetDefaultWarehouse falls through to SetWarehouseDefaultByUser.
Imports CentralHandlerLibrary
Imports ManageParameters.clsManageParameters
Imports Multilingual.Processor
Imports DBConnector
Imports AdvancedTextBox
Imports ICS_Enums
Imports ICS_Security
Imports ICS_Security.cls_User
Imports System.Linq.Expressions

Imports System.Xml.Serialization
Imports System.Text

Partial Public Class clsCommonFunctions

    ''' <summary>
    ''' The first record gives the column names and every later record becomes a row. Columns are
    ''' added by name only, so every value is kept as text. Any failure gives an empty table and
    ''' never a half-filled one. This covers an unreadable file, an empty file (ReadFields returns
    ''' Nothing), duplicate header names, or a row with more fields than headers. The handler is
    ''' only told when typConnection is given.
    ''' </summary>
    Public Shared Function LoadFileIntoDataTable(sPath As String, Optional sDelimiter As String = "", Optional typConnection As clsConnectionVars = Nothing) As DataTable
        Dim dtReturn As DataTable = New DataTable
        Try
            Dim defaultDelimiters As String()
            ' With no delimiter given, a comma and a tab both split fields, so comma and tab
            ' separated files load without the caller saying which.
            If sDelimiter = "" Then
                defaultDelimiters = {",", vbTab}
            Else
                defaultDelimiters = {sDelimiter}
            End If

            Using parser As Microsoft.VisualBasic.FileIO.TextFieldParser = New Microsoft.VisualBasic.FileIO.TextFieldParser(sPath) With {
                .HasFieldsEnclosedInQuotes = True,
                .Delimiters = defaultDelimiters,
                .TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
                .TrimWhiteSpace = True
            }
                ' The first row holds the column names
                parser.ReadFields().ToList().ForEach(Sub(s) dtReturn.Columns.Add(s))
                ' Columns accept DBNull, so a row with fewer fields than headers leaves its
                ' trailing columns as DBNull instead of failing.
                dtReturn.Columns.Cast(Of DataColumn)().ToList().ForEach(Sub(d) d.AllowDBNull = True)

                While Not parser.EndOfData
                    dtReturn.Rows.Add(parser.ReadFields().Select(Function(x) x.ToString).ToArray())
                End While
            End Using

        Catch ex As Exception
            If Not typConnection Is Nothing Then typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
            ' A new table is returned rather than dtReturn, so rows read before the error are
            ' dropped.
            Return New DataTable
        End Try

        Return dtReturn
    End Function

    ''' <summary>
    ''' Prefixes "0" and keeps the rightmost two characters: 7 becomes "07" → "07", and 12 becomes
    ''' "012" → "12".
    ''' </summary>
    Public Function AppendZeroToNumberIfUnderTen(iNumber As Integer, typConnection As clsConnectionVars) As String
        Dim strReturn As String = iNumber.ToString
        Try
            strReturn = "0" & strReturn
            strReturn = Right(strReturn, 2)

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
        Return strReturn
    End Function
    ''' <summary>
    ''' Looks up the TEXT_TO_PDF_PRINT_FORMAT parameter row whose VALUE is sTextToPDFParamFormat.
    ''' Its text template becomes the print format, and its two numbers become page height and
    ''' width. The contents are wrapped to that page size in the given font, each wrapped line is
    ''' put into the template at the token, and the resulting lines are printed to sFilePath as a
    ''' PDF.
    ''' </summary>
    Public Shared Sub PrintTextFileToPDF(sFilePath As String, sContents As String, typConnection As clsConnectionVars,
                                  Optional sTextToPDFParamFormat As String = "Default", Optional sTokenToReplaceInPrintFormat As String = "%Contents%",
                                  Optional fntFont As Font = Nothing, Optional bRemoveBadCharacters As Boolean = True)
        ' Loop around the wrapped lines of sContents and add the print format once for each line
        Try
            Dim lstEdit As List(Of String) = New List(Of String)
            Dim oPrintPreview As Print_Preview.PrintPreview = New Print_Preview.PrintPreview(False)
            If fntFont Is Nothing Then fntFont = New Font("Arial", 10, FontStyle.Regular, GraphicsUnit.Point)
            ' All three lookups use the same parameter row: TextField4 holds the template,
            ' NumField1 the height and NumField2 the width.
            Dim sPrintFormat As String = clsParamVar.GetValue(typConnection, "TEXT_TO_PDF_PRINT_FORMAT", eSearchField:=ManageParameters.ReturnTypes.VALUE, objSearchValue:=sTextToPDFParamFormat, eReturnField:=ManageParameters.ReturnTypes.TextField4)
            Dim sHeight As String = clsParamVar.GetValue(typConnection, "TEXT_TO_PDF_PRINT_FORMAT", eSearchField:=ManageParameters.ReturnTypes.VALUE, objSearchValue:=sTextToPDFParamFormat, eReturnField:=ManageParameters.ReturnTypes.NumField1)
            Dim sWidth As String = clsParamVar.GetValue(typConnection, "TEXT_TO_PDF_PRINT_FORMAT", eSearchField:=ManageParameters.ReturnTypes.VALUE, objSearchValue:=sTextToPDFParamFormat, eReturnField:=ManageParameters.ReturnTypes.NumField2)
            ' Only blank values fall back to the defaults. A value that is not a number fails in
            ' CDec below and ends up in the handler with no PDF written.
            If sHeight = "" Then sHeight = "297" ' Standard a4 height
            If sWidth = "" Then sWidth = "200" ' Standard a4 width  (we want to consider double sided printing, and the duplexer won't manage narrow columns of text. Standard a4 is 210 so just go slightly less for margins)
            Dim liWrappedText As List(Of String) = clsCommonFunctions.WrapText(sContents, CDec(sWidth), CDec(sHeight), fntFont, typConnection, 0, 1, -1, bRemoveBadCharacters, Decimal.Zero)
            For Each sLine As String In liWrappedText
                ' If the template lacks the token, Replace leaves it unchanged, so every entry is
                ' the bare template without the text.
                lstEdit.Add(sPrintFormat.Replace(sTokenToReplaceInPrintFormat, sLine))
            Next

            oPrintPreview.PrintToPDF(sFilePath, lstEdit.ToArray, typConnection.chlHandler.ApplicationObject, New Collections.Hashtable, Nothing)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' The ID is parsed to a Long before it goes into the SQL, so only digits reach the query. Text
    ''' that is not a number becomes ID 0. The result is the user's Name, or their Username when
    ''' Name is blank, and "" when the user is not found or the query fails.
    ''' </summary>
    Public Shared Function GetUserNameText(sUserID As String, typConnection As clsConnectionVars) As String
        GetUserNameText = String.Empty
        Try
            Dim strSQL As String = ""
            Dim ds As DataSet
            Dim lUserID As Long = 0

            Long.TryParse(sUserID, lUserID)
            strSQL = " SELECT ID, Username, Name FROM [USER] Where ID = " & lUserID.ToString
            ' Execute the SQL and get the results in a recordset
            ds = typConnection.dbcConnector.GetDataSet(strSQL)
            ' DatasetIsEmpty gives three outcomes: Error when the query failed, False when rows
            ' came back and True when there were none.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error ' Query Failed
                    typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException)
                Case DBConnector.TrueFalseErrorType.False '	- the data set contains some records
                    ' Only the first returned row is read.
                    If ds.Tables(0).Rows(0).Item("Name").ToString.Trim = "" Then
                        GetUserNameText = ds.Tables(0).Rows(0).Item("Username").ToString.Trim
                    Else
                        GetUserNameText = ds.Tables(0).Rows(0).Item("Name").ToString.Trim
                    End If
                Case DBConnector.TrueFalseErrorType.True ' - the data set is empty
                    GetUserNameText = ""
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Gives the supervisor's display name, followed by " on " and the date when the date's year is
    ''' after 1900. Placeholder dates such as Date.MinValue therefore show the name alone.
    ''' Supervisor ID 0 gives "" without querying, and a blank format falls back to the
    ''' "DATE_AndTime" format key.
    ''' </summary>
    Public Shared Function GetSupervisorSignDetail(lSupervisorID As Long, dtOnDate As Date, sDateFormat As String, typConnection As clsConnectionVars) As String

        GetSupervisorSignDetail = ""
        Try
            If lSupervisorID = 0 Then Exit Function

            If sDateFormat = "" Then sDateFormat = "DATE_AndTime"
            Dim sSupervisorName As String = GetUserNameText(CStr(lSupervisorID), typConnection)
            Dim sSignString As String = ""
            If dtOnDate.Year > 1900 Then
                sSignString = " on " & typConnection.mlpProcessor.FormatDate(dtOnDate, sDateFormat)
            End If

            GetSupervisorSignDetail = sSupervisorName & sSignString
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

    End Function

    ''' <summary>
    ''' This function initialises an internal variable for connections.
    ''' </summary>
    Public Shared Function InitialiseConnectionVar(chlHandler As CentralHandlerLibrary.Handler,
                                                   dbcConnector As iDatabaseInterface,
                                                   mlpProcessor As Multilingual.Processor,
                                                   prmParameters As ManageParameters.clsManageParameters) As clsConnectionVars
        ' Only groups the four given objects into one clsConnectionVars. Nothing is opened or
        ' created, so the result shares these instances with the caller.
        InitialiseConnectionVar = New clsConnectionVars
        Try
            ' Initialise our internal connection object
            InitialiseConnectionVar.dbcConnector = dbcConnector
            InitialiseConnectionVar.chlHandler = chlHandler
            InitialiseConnectionVar.mlpProcessor = mlpProcessor
            InitialiseConnectionVar.prmParameters = prmParameters
        Catch ex As Exception
            InitialiseConnectionVar.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' This function creates a new connection using the passed connection credentials.  
    ''' NB, If the original connection uses named credentials then this function will also use them.
    ''' </summary>
    Public Shared Function CloneConnection(typConnection As clsConnectionVars) As clsConnectionVars
        ' Gives a second connection bundle with its own cloned database connector and its own
        ' Handler wired to that connector. The language, application object, user and message
        ' suppression are copied from the source handler, while the Multilingual processor is
        ' shared. A connector that will not open is only logged to the Application event log, and
        ' the clone is still returned. Any exception returns Nothing.
        Try
            CloneConnection = New clsConnectionVars(True)

            ' Initialise our internal connection object
            CloneConnection.dbcConnector = typConnection.dbcConnector.Clone()
            If CloneConnection.dbcConnector.OpenConnection = False Then
                ' The implicit conversion needs the connector to be a DBConnector.SQLServer; any
                ' other connector type throws here, and the method then returns Nothing.
                Dim tempSQLServer As DBConnector.SQLServer = CloneConnection.dbcConnector
                Dim log As EventLog
                log = New EventLog("Application", ".", "ICS")
                log.WriteEntry("Unable to open connection to " & tempSQLServer.IPAddress & "," & tempSQLServer.PortNo & " " & tempSQLServer.DatabaseName & ", from CloneConnection in " & Application.ProductName, EventLogEntryType.Error)
                log.Dispose()
                tempSQLServer = Nothing
            End If
            ' A new Handler is made rather than reusing the source one, so errors on the clone are
            ' reported against the clone's own database object.
            CloneConnection.chlHandler = New CentralHandlerLibrary.Handler(Application.ProductName, False, 15000, False, "Log.dat", Application.ProductVersion)
            CloneConnection.chlHandler.DatabaseObject = CloneConnection.dbcConnector
            CloneConnection.chlHandler.Language = typConnection.chlHandler.Language
            CloneConnection.chlHandler.ApplicationObject = typConnection.chlHandler.ApplicationObject
            CloneConnection.chlHandler.UserID = typConnection.chlHandler.UserID
            CloneConnection.chlHandler.SuppressMessages = typConnection.chlHandler.SuppressMessages
            CloneConnection.mlpProcessor = typConnection.mlpProcessor
            ' A new parameter manager is created and pointed at the clone's handler, so parameter
            ' reads through the clone go through the cloned connection.
            CloneConnection.prmParameters = New ManageParameters.clsManageParameters
            CloneConnection.prmParameters.CentralHandler = CloneConnection.chlHandler

        Catch ex As Exception
            CloneConnection = Nothing
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' Gives True when both are Nothing, and False when only one is or their runtime types differ.
    ''' Otherwise it dispatches by type: arrays, SortedList and classes recurse, StringBuilder
    ''' compares text, and strings, primitives and other value types use Equals. For classes,
    ''' comparison carries on after a mismatch so every differing field name is collected. Example:
    ''' if field Address holds a class whose string field Street differs, the list gets "Street" and
    ''' then "Address".
    ''' </summary>
    Public Shared Function EqualClassValues(typConnection As clsConnectionVars, ByVal objA As Object, ByVal objB As Object, ByRef lstUnEqualFields As List(Of String), ParamArray asIgnoreFields() As String) As Boolean
        EqualClassValues = False
        Try
            If objA Is Nothing Then
                If objB Is Nothing Then
                    Return True
                Else
                    Exit Function
                End If
            ElseIf objB Is Nothing Then
                Exit Function
            End If

            ' Must be when they are both not null objects.

            Dim objTypeA As Type = CType(objA, Object).GetType
            Dim objTypeB As Type = CType(objB, Object).GetType
            ' Test Types are identical
            If objTypeA Is objTypeB Then
                EqualClassValues = True
            Else
                Exit Function
            End If

            ' PRIMITIVE / Array SECTION 
            If objTypeA.IsArray = True Then
                If EqualArrayValues(typConnection, objA, objB, lstUnEqualFields) = False Then
                    Return False
                End If
                Exit Function
            ElseIf objTypeA.IsPrimitive = True Then

                If objA.Equals(objB) = False Then
                    EqualBuildFailMessage(typConnection, lstUnEqualFields, objTypeA.Name & "(name unknown)")
                    Return False
                End If
                Exit Function
            ElseIf objTypeA Is GetType(String) Then
                If objA.Equals(objB) = False Then
                    EqualBuildFailMessage(typConnection, lstUnEqualFields, "String (name unknown)")
                    Return False
                End If
                Exit Function
            ElseIf objTypeA.IsValueType = True Then
                If objA.Equals(objB) = False Then
                    EqualBuildFailMessage(typConnection, lstUnEqualFields, objTypeA.Name & "(name unknown)")
                    Return False
                End If
                Exit Function
            ElseIf objTypeA Is GetType(SortedList) Then
                If EqualSortedListValues(typConnection, objA, objB, lstUnEqualFields, asIgnoreFields) = False Then
                    Return False
                End If
                Exit Function
            ElseIf objTypeA Is GetType(StringBuilder) Then
                If objA.ToString <> objB.ToString Then
                    EqualBuildFailMessage(typConnection, lstUnEqualFields, "Stringbuilder (name unknown)")
                    Return False
                End If
                Exit Function
            ElseIf objTypeA.IsClass = True Then
                ' DeclaredOnly limits the walk to members declared on this exact type, so
                ' inherited fields are not compared. Static and private fields are included.
                Dim oBFlags As Reflection.BindingFlags = Reflection.BindingFlags.DeclaredOnly Or
                                                           Reflection.BindingFlags.Instance Or
                                                           Reflection.BindingFlags.Static Or
                                                           Reflection.BindingFlags.Public Or
                                                           Reflection.BindingFlags.NonPublic
                Dim objMemberInfoA() As Reflection.MemberInfo = objTypeA.GetMembers(oBFlags)
                For Each Item As Reflection.MemberInfo In objMemberInfoA
                    ' Get the value of the fields defined in the TYPE of the main object ONLY, if the field is a property or derived from another class type then don't look at those VALUES here.
                    If clsAttributeResults.IsIgnore(Item, typConnection) = True Then
                        Continue For
                    End If
                    Dim objMemberInfoB() As Reflection.MemberInfo = objTypeB.GetMember(Item.Name, oBFlags)
                    ' Ignore names are matched against member names at this level, and they are
                    ' passed down into nested class comparisons too.
                    If asIgnoreFields IsNot Nothing AndAlso asIgnoreFields.Contains(Item.Name) Then Continue For
                    ' Only fields are compared. Properties, methods and events fall through the
                    ' Select Case, and nested types are skipped explicitly.
                    Select Case Item.MemberType
                        Case Reflection.MemberTypes.Field
                            Dim FldInfoA As System.Reflection.FieldInfo = CType(Item, System.Reflection.FieldInfo)
                            ' Both objects have the same runtime type, so the lookup on B finds
                            ' the same field and index 0 is always present.
                            Dim FldInfoB As System.Reflection.FieldInfo = objMemberInfoB(0)
                            Dim ObjectValueA As Object = FldInfoA.GetValue(CType(objA, Object))
                            Dim ObjectValueB As Object = FldInfoB.GetValue(CType(objB, Object))


                            ' Generic and array fields are routed before the null check, because
                            ' those helpers treat two Nothing values as equal and one Nothing as
                            ' unequal.
                            If FldInfoA.FieldType.IsGenericType Then
                                If EqualGenericValues(typConnection, ObjectValueA, ObjectValueB, lstUnEqualFields) = False Then
                                    EqualBuildFailMessage(typConnection, lstUnEqualFields, FldInfoB.Name)
                                    EqualClassValues = False
                                End If
                            ElseIf FldInfoA.FieldType.IsArray Then
                                If EqualArrayValues(typConnection, ObjectValueA, ObjectValueB, lstUnEqualFields) = False Then
                                    EqualBuildFailMessage(typConnection, lstUnEqualFields, FldInfoB.Name)
                                    EqualClassValues = False
                                End If
                            ElseIf ObjectValueA Is Nothing Or ObjectValueB Is Nothing Then
                                ' if one is nothing, then just make sure they are both nothing.
                                If ObjectValueA Is Nothing And ObjectValueB Is Nothing Then
                                    ' do nothing.
                                Else
                                    EqualBuildFailMessage(typConnection, lstUnEqualFields, FldInfoB.Name)
                                    EqualClassValues = False
                                End If
                            Else
                                If FldInfoA.FieldType.IsGenericType Then
                                    If EqualGenericValues(typConnection, ObjectValueA, ObjectValueB, lstUnEqualFields) = False Then
                                        EqualBuildFailMessage(typConnection, lstUnEqualFields, FldInfoB.Name)
                                        EqualClassValues = False
                                    End If
                                ElseIf FldInfoA.FieldType.IsArray Then
                                    If EqualArrayValues(typConnection, ObjectValueA, ObjectValueB, lstUnEqualFields) = False Then
                                        EqualBuildFailMessage(typConnection, lstUnEqualFields, FldInfoB.Name)
                                        EqualClassValues = False
                                    End If
                                ElseIf FldInfoA.FieldType.IsClass And (FldInfoA.FieldType IsNot GetType(String)) Then
                                    If EqualClassValues(typConnection, ObjectValueA, ObjectValueB, lstUnEqualFields, asIgnoreFields) = False Then
                                        ' To ensure this class is deemed to be not equal then we will need to add the name of the current class.
                                        EqualBuildFailMessage(typConnection, lstUnEqualFields, FldInfoB.Name)
                                        EqualClassValues = False
                                    End If
                                Else
                                    ' must be primitive if we get to here.
                                    If ObjectValueA.Equals(ObjectValueB) = False Then
                                        EqualBuildFailMessage(typConnection, lstUnEqualFields, FldInfoA.Name)
                                        EqualClassValues = False
                                    End If
                                End If
                            End If
                        Case Reflection.MemberTypes.NestedType
                            ' it is possible that a class will contain a structure where we don't need to test everthing i.e. a User Interface variable that we don't add to the database.
                    End Select
                Next Item
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' A Nothing list means names are not collected. Duplicates are skipped, so a field name
    ''' appears once even when several elements under it differ.
    ''' </summary>
    Private Shared Sub EqualBuildFailMessage(typConnection As clsConnectionVars, ByRef UnEqualFields As List(Of String), ascName As String)
        Try
            If UnEqualFields IsNot Nothing AndAlso UnEqualFields.Contains(ascName) = False Then UnEqualFields.Add(ascName)
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Nothing and type checks are the same as in EqualClassValues. Arrays of different length
    ''' return False without adding a name, leaving the calling field to add its own. Elements are
    ''' compared pairwise by index through EqualClassValues, and every pair is visited so all
    ''' mismatches are recorded.
    ''' </summary>
    Public Shared Function EqualArrayValues(typConnection As clsConnectionVars, ByRef objA As Object, ByRef objB As Object, ByRef glsUnEqualFields As List(Of String)) As Boolean
        ' This will work recursively and compare each item in
        ' the arrays. 
        EqualArrayValues = False
        Try
            If objA Is Nothing Then
                If objB Is Nothing Then
                    Return True
                Else
                    Exit Function
                End If
            ElseIf objB Is Nothing Then
                Exit Function
            End If
            Dim objTypeA As Type = CType(objA, Object).GetType
            Dim ObjTypeB As Type = CType(objB, Object).GetType
            ' DOES the actual VALUE of the PROPERTY in one class equal the property in the other?
            ' Test Types are identical
            If objTypeA Is ObjTypeB Then
                EqualArrayValues = True
            Else
                Exit Function
            End If
            If CType(objA, System.Array).Length <> CType(objB, System.Array).Length Then
                Return False
            End If
            For index As Long = 0 To CType(objA, System.Array).Length - 1
                If EqualClassValues(typConnection, CType(objA, System.Array)(index), CType(objB, System.Array)(index), glsUnEqualFields) = False Then
                    EqualArrayValues = False
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' Values are compared pairwise by position with GetByIndex, so they are paired in each list's
    ''' sorted key order. The keys themselves are never compared. The casts come before the null
    ''' checks, which is harmless because casting Nothing gives Nothing.
    ''' </summary>
    Public Shared Function EqualSortedListValues(typConnection As clsConnectionVars, ByRef objA As Object, ByRef objB As Object, ByRef glsUnEqualFields As List(Of String), ParamArray asIgnoreFields() As String) As Boolean
        ' This will work recursively and compare each item in
        ' the lists. 
        EqualSortedListValues = False
        Try
            Dim listA As SortedList = CType(objA, SortedList)
            Dim listB As SortedList = CType(objB, SortedList)
            If objA Is Nothing Then
                If objB Is Nothing Then
                    Return True
                Else
                    Exit Function
                End If
            ElseIf objB Is Nothing Then
                Exit Function
            End If
            Dim objTypeA As Type = CType(objA, Object).GetType
            Dim ObjTypeB As Type = CType(objB, Object).GetType
            ' DOES the actual VALUE of the PROPERTY in one class equal the property in the other?
            ' Test Types are identical
            If objTypeA Is ObjTypeB Then
                EqualSortedListValues = True
            Else
                Exit Function
            End If
            If listA.Count <> listB.Count Then
                Return False
            End If
            For index As Long = 0 To listA.Count - 1
                If EqualClassValues(typConnection, listA.GetByIndex(index), listB.GetByIndex(index), glsUnEqualFields, asIgnoreFields) = False Then
                    EqualSortedListValues = False
                End If
            Next
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function
    ''' <summary>
    ''' Types with no Count property are compared as plain classes instead. Otherwise counts must
    ''' match, and then both collections are enumerated in step, so the same items in a different
    ''' order count as unequal. Dictionary entries enumerate as KeyValuePair values, which are
    ''' compared with Equals.
    ''' </summary>
    Public Shared Function EqualGenericValues(typConnection As clsConnectionVars, ByRef objA As Object, ByRef objB As Object, ByRef glsUnEqualFields As List(Of String)) As Boolean
        ' This will work recursively and compare each item in
        ' the lists. 
        EqualGenericValues = False
        Try
            Const sCountProp As String = "Count"

            If objA Is Nothing Then
                If objB Is Nothing Then
                    Return True
                Else
                    Exit Function
                End If
            ElseIf objB Is Nothing Then
                Exit Function
            End If
            Dim objTypeA As Type = CType(objA, Object).GetType
            Dim ObjTypeB As Type = CType(objB, Object).GetType

            ' Test Types are identical
            If objTypeA Is ObjTypeB Then
                EqualGenericValues = True
            Else
                Exit Function
            End If
            'Determine number of objects contained in the generic list from the 'Count' property
            Dim propInfo As System.Reflection.PropertyInfo = objTypeA.GetProperty(sCountProp)
            If propInfo Is Nothing Then Return EqualClassValues(typConnection, objA, objB, glsUnEqualFields)
            Dim numObjA As Integer = CType(propInfo.GetValue(objA, Nothing), Integer)
            Dim numObjB As Integer = CType(propInfo.GetValue(objB, Nothing), Integer)
            'compare the number of objectst
            'if the number of objects is different then fail the compare
            If numObjA <> numObjB Then
                Return False
            End If
            'if the number of objects are the same then enumerate through them comparing the objects in the 'lists'
            Dim listEnumA As IEnumerator = CType(objA, IEnumerable).GetEnumerator()
            Dim listEnumB As IEnumerator = CType(objB, IEnumerable).GetEnumerator()
            Do While listEnumA.MoveNext()
                ' The counts are already equal, so B always has an element whenever A does and its
                ' MoveNext result need not be checked.
                listEnumB.MoveNext()
                Dim objValueA As Object = listEnumA.Current
                Dim objValueB As Object = listEnumB.Current
                If EqualClassValues(typConnection, objValueA, objValueB, glsUnEqualFields) = False Then
                    EqualGenericValues = False
                End If
            Loop
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' The last digit picks the suffix first: 1 gives "1st", 22 gives "22nd" and 23 gives "23rd".
    ''' The second Select then overrides 11, 12 and 13 to "th", so 12 gives "12th" rather than
    ''' "12nd".
    ''' </summary>
    Public Shared Function DayWithSuffix(iDayNumber As Integer, typConnection As clsConnectionVars) As String
        DayWithSuffix = ""

        Try
            Select Case iDayNumber Mod 10
                Case 1
                    DayWithSuffix = iDayNumber.ToString & "st"
                Case 2
                    DayWithSuffix = iDayNumber.ToString & "nd"
                Case 3
                    DayWithSuffix = iDayNumber.ToString & "rd"
                Case 0, 4 To 9
                    DayWithSuffix = iDayNumber.ToString & "th"
            End Select
            ' This override must run after the last-digit rule, because that rule alone would turn
            ' 11 into "11st".
            Select Case iDayNumber
                Case 11 To 13
                    DayWithSuffix = iDayNumber.ToString & "th"
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Breadth-first: all root nodes come first, then their children level by level. For example,
    ''' roots A and B, where A has child A1 and A1 has child A2, give A, B, A1, A2. On an error the
    ''' list holds the nodes collected so far.
    ''' </summary>
    Public Shared Function TreeViewNodesToList(typConnection As clsConnectionVars,
                                        TV As TreeView) As List(Of TreeNode)

        TreeViewNodesToList = New List(Of TreeNode)

        Try
            Dim myQueue As New Queue(Of TreeNode)
            For Each aMyNode As TreeNode In TV.Nodes
                myQueue.Enqueue(aMyNode)
            Next

            While myQueue.Count > 0
                Dim myNode As TreeNode = myQueue.Dequeue()
                ' Process the node however you like...
                TreeViewNodesToList.Add(myNode)
                ' Add all the child notes to the queue
                For Each aMyNode As TreeNode In myNode.Nodes
                    myQueue.Enqueue(aMyNode)
                Next
            End While
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try
    End Function

    ''' <summary>
    ''' Acts only when the box is empty (ID 0). It first applies the WH_DEF general default, then
    ''' the user's own default warehouse. The user's default is applied last, so it replaces the
    ''' general one whenever the user has one set.
    ''' </summary>
    Public Shared Sub SetDefaultWarehouse(ByRef txtWarehouse As AdvancedTextBox.AdvancedTextBox, typUser As cls_User, typConnection As clsConnectionVars)

        Try
            Dim ptyGenericDefaults As clsDefaultValueVar = New clsDefaultValueVar(typConnection, "WMS_GEN_DEFAULTS")
            ' Val turns a blank or non-numeric setting into 0, which the check below treats as "no
            ' default".
            Dim lPropWare As Long = CLng(Val(ptyGenericDefaults.GetValue("WH_DEF", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
            If txtWarehouse.ID = 0 Then
                If lPropWare > 0 Then
                    txtWarehouse.ID = lPropWare
                    txtWarehouse.PopulateDetails()
                End If
                'Don't overwrite a warehouse selection that has already been made by the user.
                SetWarehouseDefaultByUser(txtWarehouse, typUser, typConnection)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Unlike the depot version, this does not check whether the box is empty. Any call with a user
    ''' default above 0 replaces the current warehouse.
    ''' </summary>
    Public Shared Sub SetWarehouseDefaultByUser(ByRef txtWarehouse As AdvancedTextBox.AdvancedTextBox, typUser As cls_User, typConnection As clsConnectionVars)

        Try
            Dim lPropWare As Integer = CInt(typUser.DefaultWarehouseID)
            If lPropWare > 0 Then
                txtWarehouse.ID = lPropWare
                txtWarehouse.PopulateDetails()
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Fills the depot from the user's default only when the box is still empty and the default is
    ''' above 0, so an existing choice is kept.
    ''' </summary>
    Public Shared Sub SetDepotDefaultByUser(ByRef txtDepot As AdvancedTextBox.AdvancedTextBox, typUser As cls_User, typConnection As clsConnectionVars)

        Try
            Dim lPropDepot As Integer = CInt(typUser.DefaultDepotID)
            If txtDepot.ID = 0 Then
                If lPropDepot > 0 Then
                    txtDepot.ID = lPropDepot
                    txtDepot.PopulateDetails()
                End If
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod.Name, ex)
        End Try

    End Sub

End Class
