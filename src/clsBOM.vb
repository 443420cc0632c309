Imports AdvancedTextBox
Imports AdvancedTextBox.AdvancedTextBox
Imports ICS_Security.ICS_Security
Imports System.Runtime.InteropServices
Imports ManageParameters.ManageParameters
Imports Pricing

''' <summary>
''' BOM data access. Shared helpers read and write BOMs; instance methods replace components across
''' linked versions and raise ReportProgress. Implements name lookup for the advanced text box.
''' </summary>
Public Class clsBOM
    Implements AdvancedTextBox.iGetDetails

    ''' <summary>
    ''' Builds a BOM from the given row of the first table. When the dataset is empty or fails, it
    ''' returns a new, unfilled BOM.
    ''' </summary>
    Public Shared Function Populate_MFG_BOM(ByVal typConnection As clsConnectionVars, _
                                    ByVal dtsDataset As DataSet, _
                                    Optional ByVal lRow As Long = 0) As cls_MFG_BOM

        Dim typStruct As New cls_MFG_BOM

        Dim idb As DBConnector.iDatabaseInterface
        Dim chl As CentralHandlerLibrary.Handler

        Try
            idb = typConnection.dbcConnector
            chl = typConnection.chlHandler

            Select Case idb.DatasetIsEmpty(dtsDataset)

                Case DBConnector.TrueFalseErrorType.Error
                    chl.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, idb.GetErrorException(), MsgBoxStyle.Critical)

                Case DBConnector.TrueFalseErrorType.False
                    With dtsDataset.Tables(0).Rows(lRow)

                        typStruct.ID = .Item("ID")
                        typStruct.Name = .Item("Name").ToString
                        typStruct.TypeID = .Item("TypeID")
                        typStruct.ProductID = .Item("ProductID")
                        typStruct.Version = .Item("Version")
                        typStruct.DefaultEntry = .Item("DefaultEntry")
                        typStruct.Drawing = .Item("Drawing").ToString
                        typStruct.DrawingReference = .Item("DrawingReference").ToString
                        typStruct.Notes = .Item("Notes").ToString
                        typStruct.YearText = .Item("YearText").ToString
                        ' A null LastUpdated leaves the property at its default value.
                        If IsDBNull(.Item("LastUpdated")) = False Then typStruct.LastUpdated = .Item("LastUpdated")
                        typStruct.Active = .Item("Active")
                    End With

                Case Else
                    'No data found

            End Select

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return typStruct

    End Function

    ''' <summary>
    ''' Saves a BOM header and its process rows, then optionally copies routing and deactivates the
    ''' source version. When bWithinTxn is True the caller owns begin, commit and rollback, and a
    ''' failure here only returns False.
    ''' </summary>
    Public Shared Function UpdateMFG_BOM(ByVal typMFG_BOM As cls_MFG_BOM, _
                                        ByVal bWithinTxn As Boolean, _
                                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Dim excep As Exception
        Dim sSql As String = ""

        Try
            ' A default BOM being set inactive is refused if another active BOM exists for the
            ' product, so a default can only be deactivated when it is the last active one.
            If typMFG_BOM.DefaultEntry = 1 And typMFG_BOM.Active = 0 Then
                sSql = "SELECT TOP 1 ID FROM MFG_BOM WHERE ProductID = " & typMFG_BOM.ProductID
                sSql &= " AND Active = " & 1
                sSql &= " AND ID <> " & typMFG_BOM.ID

                Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
                Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                    Case DBConnector.TrueFalseErrorType.Error
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                        Return False
                    Case DBConnector.TrueFalseErrorType.False
                        'Another active BOM exists for this product
                        typConnection.chlHandler.MLMsg_Handler("clsBOM_2", MsgBoxStyle.Exclamation)
                        Return False
                    Case DBConnector.TrueFalseErrorType.True
                        'no other active bom
                End Select
            End If

            ' Assigned rather than appended, so the SELECT text from the check above is dropped.
            ' Clearing every default for the product first leaves this BOM as the only default
            ' once its own update runs.
            If typMFG_BOM.DefaultEntry = 1 Then
                sSql = "UPDATE MFG_BOM SET DefaultEntry = 0 WHERE ProductID = " & typMFG_BOM.ProductID & vbNewLine
            End If

            sSql &= GetSQL_Update_MFG_BOM(typMFG_BOM, typConnection)

            If bWithinTxn = False Then
                If typConnection.dbcConnector.BeginTransaction() = False Then
                    Return False
                End If
            End If

            ' Header and process rows are written in this order because SaveBOMData stamps each
            ' process row with the header ID.
            bOK = typConnection.dbcConnector.ExecTransaction(sSql)

            If bOK Then
                bOK = SaveBOMData(typMFG_BOM, typConnection)
            End If

            If bOK Then
                If typMFG_BOM._CopyRouting Then
                    bOK = clsRoutingDetail.CopyRoutingDetails(typMFG_BOM, typConnection)
                End If
            End If

            If bOK Then
                If typMFG_BOM._MakeOldInactive Then
                    bOK = MakeOldInactive(typMFG_BOM, typConnection)
                End If
            End If

            If bWithinTxn = False Then
                If bOK = True Then
                    bOK = typConnection.dbcConnector.CommitTransaction()
                End If

                If bOK = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Writes the header only, with no default handling, no process rows and no transaction.
    ''' </summary>
    Public Shared Function UpdateMFG_BOM_Only(ByVal typMFG_BOM As cls_MFG_BOM, _
                                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Dim excep As Exception
        Dim sSql As String = ""

        Try
            sSql = GetSQL_Update_MFG_BOM(typMFG_BOM, typConnection)

            bOK = typConnection.dbcConnector.ExecSQL(sSql)

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Renames every BOM row carrying the old name, across all versions and products.
    ''' </summary>
    Public Shared Function UpdateMFG_BOMName(ByVal sBOMOldName As String, _
                                            ByVal sBOMNewName As String, _
                                            ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = False
        Dim excep As Exception
        Dim sSQL As String = ""

        Try
            sSQL = "UPDATE MFG_BOM SET " & _
                    "Name = " & typConnection.dbcConnector.Str2SQL(sBOMNewName) & ", " & _
                    "LastUpdated = " & typConnection.dbcConnector.Date2SQL(Now()) & _
                     " WHERE Name = " & typConnection.dbcConnector.Str2SQL(sBOMOldName)

            bOK = typConnection.dbcConnector.ExecSQL(sSQL)

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Inserts a new BOM header and its process rows in one batch. The version is computed in SQL
    ''' as the product's highest version plus 1, so the Version on the object is ignored.
    ''' </summary>
    Public Shared Function InsertMFG_BOM(ByVal typMFG_BOM As cls_MFG_BOM, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal bWithinTxn As Boolean = False) As Boolean
        Dim bOK As Boolean = False
        Dim excep As Exception
        Dim sSQL As String = ""
        Dim lKey As Long

        Try
            sSQL = "DECLARE @VersionNo AS Int " & vbNewLine

            If typMFG_BOM.DefaultEntry = 1 Then
                sSQL &= "UPDATE MFG_BOM SET DefaultEntry = 0 WHERE ProductID = " & typMFG_BOM.ProductID & vbNewLine
            End If

            ' With versions 1, 2 and 5 on the product, the new version is 6. With none, it is 1.
            sSQL &= "SET @VersionNo = (" & GetSQL_LargestVersion(typMFG_BOM, typConnection) & ")"

            sSQL &= GetSQL_Insert_MFG_BOM(typMFG_BOM, "@VersionNo", typConnection)

            If bWithinTxn = False Then
                typConnection.dbcConnector.BeginTransaction()
            End If

            bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

            If bOK Then
                ' Identity is read straight after the batch so it is the header's key. The
                ' processes saved next need it as their BOMID.
                lKey = typConnection.dbcConnector.Identity
                typMFG_BOM.ID = lKey
            End If

            If bOK Then
                bOK = SaveBOMData(typMFG_BOM, typConnection)
            End If

            If bOK Then
                If typMFG_BOM._CopyRouting Then
                    bOK = clsRoutingDetail.CopyRoutingDetails(typMFG_BOM, typConnection)
                End If
            End If

            If bOK Then
                If typMFG_BOM._MakeOldInactive Then
                    bOK = MakeOldInactive(typMFG_BOM, typConnection)
                End If
            End If

            If bWithinTxn = False Then
                If bOK = True Then
                    bOK = typConnection.dbcConnector.CommitTransaction()
                End If

                If bOK = False Then
                    typConnection.dbcConnector.RollbackTransaction()
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                End If
            End If

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Saves the process rows of a BOM in array order, inside the caller's transaction. The rows
    ''' must be ordered so that a parent comes before its children, because a child's ParentID is
    ''' looked up in the keys of rows already saved in this pass.
    ''' </summary>
    Private Shared Function SaveBOMData(ByVal typMFG_BOM As cls_MFG_BOM, ByVal typConnection As clsConnectionVars) As Boolean
        Dim bOK As Boolean = True
        Dim excep As Exception
        Dim lID As Long
        Dim sSQL As String = ""

        Try

            ' Maps each row's in-memory ID to its database ID. New rows get their key from
            ' Identity right after their own insert, and existing rows map to themselves.
            Dim htbLocalKeys As New Hashtable
            Dim i As Integer
            Dim lBOMID As Long
            Dim typBOMProcess As cls_MFG_BOMProcess
            Dim lFirstTopProcessID As Long = 0

            lBOMID = typMFG_BOM.ID

            If typMFG_BOM.Processes Is Nothing Then
                ' A BOM with no process array is treated as empty, so only the header is saved.
                ReDim typMFG_BOM.Processes(-1)
            End If

            For i = 0 To typMFG_BOM.Processes.Length - 1

                typBOMProcess = typMFG_BOM.Processes(i)

                ' Rows flagged as added come from expanding linked sub-BOMs in GetBOMData. They
                ' belong to the other BOM and are never written here.
                If typBOMProcess._IsAddedBOM = DBConnector.YesNoType.No Then

                    typBOMProcess.BOMID = lBOMID

                    ' A positive ParentID is an in-memory ID that is swapped for the saved row's
                    ' database ID. A parent not yet saved in this pass looks up as Nothing, which
                    ' is zero for a numeric ParentID, so the row is saved without a parent.
                    If typBOMProcess.ParentID > 0 Then
                        typBOMProcess.ParentID = htbLocalKeys.Item(typBOMProcess.ParentID)
                    End If

                    ' -1 means "hang under the first row saved in this pass". CopyBOM sets every
                    ' child row to -1, so a copied tree is flattened to two levels: with A at the
                    ' top, B under A and C under B, both B and C are saved under A.
                    If typBOMProcess.ParentID = -1 Then
                        typBOMProcess.ParentID = lFirstTopProcessID
                    End If

                    If typBOMProcess._IsNew = True Then
                        sSQL = clsBOMProcess.GetSQL_Insert_MFG_BOMProcess(typBOMProcess, typConnection)
                    ElseIf typBOMProcess._IsDeleted Then
                        sSQL = clsBOMProcess.GetSQL_Delete_MFG_BOMProcess(typBOMProcess, typConnection)
                    Else
                        sSQL = clsBOMProcess.GetSQL_Update_MFG_BOMProcess(typBOMProcess, typConnection)
                    End If

                    bOK = typConnection.dbcConnector.ExecTransaction(sSQL)

                    If bOK = False Then
                        SaveBOMData = False
                        Exit Function
                    End If

                    If typBOMProcess._IsNew Then
                        lID = typConnection.dbcConnector.Identity
                    Else
                        lID = typBOMProcess.ID
                    End If

                    ' Deleted rows are recorded too, so rows after them that point to them still
                    ' resolve to an ID.
                    htbLocalKeys.Item(typBOMProcess.ID) = lID

                    typBOMProcess.ID = lID

                    ' The first row saved is taken as the top row, whatever its state, and is the
                    ' target for every later ParentID of -1.
                    If lFirstTopProcessID = 0 Then
                        lFirstTopProcessID = lID
                    End If

                End If 'If typBOMProcess._IsAddedBOM = DBConnector.YesNoType.No Then
            Next

        Catch excep

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
            Return False

        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Despite the name, this returns the next version, that is the highest plus 1. For example,
    ''' versions 1 to 4 give 5. Returns 0 on error.
    ''' </summary>
    Public Shared Function GetLargestVersion(ByVal typBOM As cls_MFG_BOM, _
                                            ByVal typConnection As clsConnectionVars) As Integer

        'Get the next version number of a BOM

        Dim excep As Exception
        Dim ds As DataSet
        Dim sSQL As String = ""

        Try
            sSQL = ""
            sSQL = GetSQL_LargestVersion(typBOM, typConnection)

            ds = typConnection.dbcConnector.GetDataSet(sSQL)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return 0
                Case DBConnector.TrueFalseErrorType.False
                    Return ds.Tables(0).Rows(0).Item("Version")
            End Select

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Clears Default and Active on the source version and deactivates its routing details. When
    ''' there is no source version it does nothing and returns True.
    ''' </summary>
    Public Shared Function MakeOldInactive(ByVal typBOM As cls_MFG_BOM, _
                                            ByVal typConnection As clsConnectionVars) As Boolean

        Dim excep As Exception
        Dim bOK As Boolean
        Dim sSQL As String = ""

        Try
            sSQL = ""

            'BOM may be task with pfjob of same name so the ORIGINAL BOM ID is stored in the _originalID of the BOM object
            'This is it copied from a BOM which have pf.jobs attached to it
            If typBOM._OriginalID = 0 Then
                Return True
            Else
                sSQL = " UPDATE MFG_BOM SET DefaultEntry = 0, Active = 0 WHERE ID = " & typBOM._OriginalID

                'deactivate all matching RoutingDetail
                sSQL &= " UPDATE MFG_RoutingDetail SET Active = 0 WHERE BOMID = " & typBOM._OriginalID

                bOK = typConnection.dbcConnector.ExecTransaction(sSQL)
            End If

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Returns SQL giving the next version number for the product. It is keyed by ProductID, not by
    ''' name.
    ''' </summary>
    Private Shared Function GetSQL_LargestVersion(ByVal typMFG_BOM As cls_MFG_BOM, _
                                ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try

            sSql = " SELECT CASE WHEN MAX(Version) IS NULL THEN " & vbNewLine
            sSql &= "   1 " & vbNewLine
            sSql &= " ELSE " & vbNewLine
            sSql &= "   MAX(Version) + 1 " & vbNewLine
            sSql &= " END AS Version " & vbNewLine
            sSql &= " FROM " & vbNewLine
            sSql &= " MFG_BOM " & vbNewLine
            sSql &= " WHERE ProductID = " & typMFG_BOM.ProductID & vbNewLine

        Catch excep As Exception

            ' On failure the caller gets a call to LogCriticalError with this method's name
            ' instead of the statement.
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)

        End Try

        Return sSql

    End Function

    Public Shared Function GetSQL_Insert_MFG_BOM(ByVal typMFG_BOM As cls_MFG_BOM, _
                                        ByVal sSQLVersionVar As String, _
                                        ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try

            With typMFG_BOM

                sSql = " INSERT INTO [MFG_BOM] "
                sSql &= " ( "
                sSql &= "  [Name] "
                sSql &= ", [TypeID] "
                sSql &= ", [ProductID] "
                sSql &= ", [Version] "
                sSql &= ", [DefaultEntry] "
                sSql &= ", [Drawing] "
                sSql &= ", [DrawingReference] "
                sSql &= ", [Notes] "
                sSql &= ", [YearText] "
                sSql &= ", [LastUpdated] "
                sSql &= ", [Active] "
                sSql &= " ) "
                sSql &= " VALUES "
                sSql &= " ( "
                sSql &= "  " & typConnection.dbcConnector.Str2SQL(.Name)
                sSql &= ", " & .TypeID
                sSql &= ", " & .ProductID
                sSql &= ", " & sSQLVersionVar 'SET to MAX VERSION + 1 (not modified version #)
                sSql &= ", " & .DefaultEntry
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Drawing)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.DrawingReference)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSql &= ", " & typConnection.dbcConnector.Str2SQL(.YearText)
                sSql &= ", getdate() "
                sSql &= ", " & .Active
                sSql &= " ) "
            End With

        Catch excep As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    Public Shared Function GetSQL_Update_MFG_BOM(ByVal typMFG_BOM As cls_MFG_BOM, _
                                ByVal typConnection As clsConnectionVars) As String
        Dim sSql As String = ""

        Try

            With typMFG_BOM

                sSql = " UPDATE [MFG_BOM] "
                sSql &= " SET "
                sSql &= "  [Name] = " & typConnection.dbcConnector.Str2SQL(.Name)
                sSql &= ", [TypeID] = " & .TypeID
                sSql &= ", [ProductID] = " & .ProductID
                sSql &= ", [Version] = " & .Version
                sSql &= ", [DefaultEntry] = " & .DefaultEntry
                sSql &= ", [Drawing] = " & typConnection.dbcConnector.Str2SQL(.Drawing)
                sSql &= ", [DrawingReference] = " & typConnection.dbcConnector.Str2SQL(.DrawingReference)
                sSql &= ", [Notes] = " & typConnection.dbcConnector.Str2SQL(.Notes)
                sSql &= ", [YearText] = " & typConnection.dbcConnector.Str2SQL(.YearText)
                sSql &= ", [LastUpdated] = getdate() "
                sSql &= ", [Active] = " & .Active
                sSql &= " WHERE "
                sSql &= " [ID] "
                sSql &= " = "
                sSql &= .ID

            End With

        Catch excep As Exception

            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)

        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' sCondition is appended as it stands, so it must begin with WHERE or be empty.
    ''' </summary>
    Public Shared Function GetSQL_MFG_BOM(ByVal typConnection As clsConnectionVars, Optional ByVal sCondition As String = "") As String

        Dim sSql As String = ""

        Try

            sSql = " SELECT "

            sSql &= "  [ID] "
            sSql &= ", [Name] "
            sSql &= ", [TypeID] "
            sSql &= ", [ProductID] "
            sSql &= ", [Version] "
            sSql &= ", [DefaultEntry] "
            sSql &= ", [Drawing] "
            sSql &= ", [DrawingReference] "
            sSql &= ", [Notes] "
            sSql &= ", [YearText] "
            sSql &= ", [LastUpdated] "
            sSql &= ", [Active] "

            sSql &= " FROM [MFG_BOM] "

            sSql &= sCondition


        Catch excep As Exception
            sSql = "EXEC LogCriticalError '" & System.Reflection.MethodInfo.GetCurrentMethod.Name & "'"
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return sSql

    End Function

    ''' <summary>
    ''' Reads the header only; Processes is not loaded. Returns an unfilled BOM when the ID is not
    ''' found.
    ''' </summary>
    Public Shared Function GetBOMHeader(ByVal lBOMID As Long, _
                                        ByVal typConnection As clsConnectionVars) As cls_MFG_BOM

        'Get the BOM header only withOUT the BOM DATA
        'By default if you view the BOM (NOT ADD A BOM) the Drawing PDF shows with the details of the BOM
        'When Viewing a BOM, this function will always be used as opposed to GetMFG_BOM
        Dim typMFG_BOM As New cls_MFG_BOM
        Dim excep As Exception
        Dim idb As DBConnector.iDatabaseInterface
        Dim chl As CentralHandlerLibrary.Handler
        Dim ds As DataSet
        Dim sSQL As String = ""

        Try
            idb = typConnection.dbcConnector
            chl = typConnection.chlHandler

            sSQL = ""
            sSQL = GetSQL_MFG_BOM(typConnection, "WHERE ID = " & lBOMID)
            ds = idb.GetDataSet(sSQL)
            typMFG_BOM = Populate_MFG_BOM(typConnection, ds)

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return typMFG_BOM

    End Function

    ''' <summary>
    ''' Returns the product's default BOM, preferring an active one and then the highest ID. Returns
    ''' 0 when there is none or on error.
    ''' </summary>
    Public Shared Function GetDefaultBOMID(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As Long
        'Retrieve the Defalt BOM ID for a given product
        'Used in Products Form to show the 'Default BOM'

        Dim lBOMID As Long = 0
        Dim excep As Exception
        Dim sSQL As String = ""
        Dim ds As DataSet

        Try

            '1. SQL sttatement to retireve latest BOM version for a product
            sSQL = "SELECT TOP 1 ID FROM MFG_BOM WHERE ProductID = " & lProductID
            sSQL &= " AND DefaultEntry = 1  "

            'order by version desc first so activie boms are top 1
            'Then order by ID desc so the latest version is shown ... otherwise if another job is linked to the BOM the version will jump in the middle of the siries
            'ie. if ver 10, ver 11 and ver 12 are pf.jobs then create another version it will be ver 13
            sSQL &= " ORDER BY DefaultEntry DESC, Active DESC , ID DESC "

            '2. retrieve the BOM ID
            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.False
                    'RecordSet has values
                    lBOMID = ds.Tables(0).Rows(0).Item("ID")
            End Select

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return lBOMID
    End Function

    ''' <summary>
    ''' Same as the product overload, but matched by BOM name.
    ''' </summary>
    Public Shared Function GetDefaultBOMID(ByVal sBOMName As String, ByVal typConnection As clsConnectionVars) As Long
        'Retrieve the Defalt BOM ID for a given Specific BOM

        Dim lBOMID As Long = 0
        Dim excep As Exception
        Dim sSQL As String = ""
        Dim ds As DataSet


        Try

            '1. SQL sttatement to retireve latest BOM version for a product
            sSQL = "SELECT TOP 1 ID FROM MFG_BOM "
            sSQL &= " WHERE Name = " & typConnection.dbcConnector.Str2SQL(sBOMName)
            sSQL &= " AND DefaultEntry = 1  "

            'order by version desc first so activie boms are top 1
            'Then order by ID desc so the latest version is shown ... otherwise if another job is linked to the BOM the version will jump in the middle of the siries
            'ie. if ver 10, ver 11 and ver 12 are pf.jobs then create another version it will be ver 13
            sSQL &= " ORDER BY DefaultEntry DESC, Active DESC , ID DESC "

            '2. retrieve the BOM ID
            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.False
                    'RecordSet has values
                    lBOMID = ds.Tables(0).Rows(0).Item("ID")
            End Select

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return lBOMID

    End Function

    ''' <summary>
    ''' Highest version first, then highest ID. Returns 0 when nothing matches.
    ''' </summary>
    Public Shared Function GetLatestBOMID(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars, Optional ByVal bActiveOnly As Boolean = True) As Long

        Dim lBOMID As Long = 0
        Dim excep As Exception
        Dim sSQL As String = ""
        Dim ds As DataSet

        Try

            '1. SQL sttatement to retireve latest BOM version for a product
            sSQL = "SELECT TOP 1 ID FROM MFG_BOM WHERE ProductID = " & lProductID
            If bActiveOnly Then sSQL &= " AND Active = 1  "
            sSQL &= " ORDER BY Version DESC , ID DESC "

            '2. retrieve the BOM ID
            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.False
                    'RecordSet has values
                    lBOMID = ds.Tables(0).Rows(0).Item("ID")
            End Select

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return lBOMID

    End Function

    ''' <summary>
    ''' Picks the BOM to load when a product is chosen. The old BOM is kept if it is active and
    ''' belongs to the product; for another product, that product's default is used. Otherwise the
    ''' first later active version by YearText, Version and ID is returned, or 0.
    ''' </summary>
    Public Shared Function GetActiveBOMID_Version(ByVal lOldBOMID As Long, _
                                                  ByVal lProductID As Long, _
                                                  ByVal typConnection As clsConnectionVars) As Long

        'When a product is selected, auto load a BOM.
        'Try lOldBOMID first; if it belongs to this product and is active, load it.
        'Otherwise, for a different product, load its 'Default Version'.
        'Otherwise look for a later active version of the BOM.
        'Return 0 if nothing is found.

        Dim lBOMID As Long = 0
        Dim ds As DataSet
        Dim sSql As String = ""
        Dim excep As Exception

        Try

            Dim typMyBOM As New cls_MFG_BOM
            typMyBOM.ProductID = 0

            If lOldBOMID > 0 Then

                typMyBOM = GetBOMHeader(lOldBOMID, typConnection)

                ' With no product given, the old BOM's product is used, so only the active check
                ' applies.
                If lProductID = 0 Then
                    lProductID = typMyBOM.ProductID
                End If

                If lProductID = typMyBOM.ProductID And typMyBOM.Active = 1 Then Return typMyBOM.ID

            End If

            ' With no old BOM loaded, the product is 0 here, so any positive product goes straight
            ' to its default.
            If lProductID > 0 And Not (typMyBOM.ProductID = lProductID) Then

                lBOMID = GetDefaultBOMID(lProductID, typConnection)
                Return lBOMID

            End If

            '2. look for later version of this bom for this product.
            lBOMID = 0
            sSql = "SELECT ID FROM MFG_BOM WHERE Active = 1 AND ProductID = " & typMyBOM.ProductID
            sSql &= " AND Version > " & typMyBOM.Version
            sSql &= " ORDER BY YearText, Version, ID  "
            ds = typConnection.dbcConnector.GetDataSet(sSql)
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = DBConnector.TrueFalseErrorType.False Then
                lBOMID = ds.Tables(0).Rows(0).Item("ID")
            End If


        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return lBOMID

    End Function

    ''' <summary>
    ''' Loads a BOM header and its fully expanded process rows. Returns an empty BOM when the
    ''' routing check fails.
    ''' </summary>
    Public Shared Function GetMFG_BOM(ByVal sWhere As String, _
                                        ByVal bIsAddedBOM As Boolean, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal bCheckExistRouting As Boolean = False, _
                                        Optional ByVal sOrderProcessesBy As String = " ", _
                                        Optional ByVal bApplyWastage As Boolean = False) As cls_MFG_BOM

        Dim typMFG_BOM As New cls_MFG_BOM
        Dim excep As Exception
        Dim ds As DataSet
        Dim sSql As String = ""
        Dim lTicksToEnsureUniqueSort As Long
        Dim typBOMProcess As cls_MFG_BOMProcess
        Dim strErrInfo As String = ""

        Try

            sSql = GetSQL_MFG_BOM(typConnection, sWhere)

            ds = typConnection.dbcConnector.GetDataSet(sSql)

            typMFG_BOM = Populate_MFG_BOM(typConnection, ds)

            'Get the existing Routing Details with the same BOMID.
            'If a record is found the BOM is included in a routing (typMFG_BOM._IncludedInRouting = true)
            'This will prevent any editing of the BOM
            If bCheckExistRouting Then
                ' An active default routing detail on this BOM marks it as in a routing and
                ' records the routing. It also sets the BOM as its own original, so saving a copy
                ' deactivates it.
                sSql = "SELECT ID, IssueNo FROM MFG_RoutingDetail WHERE BOMID = " & typMFG_BOM.ID
                sSql &= " AND MFG_RoutingDetail.Active = " & 1
                sSql &= " AND DefaultEntry = " & 1

                ds = typConnection.dbcConnector.GetDataSet(sSql)

                Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                    Case DBConnector.TrueFalseErrorType.Error
                        typMFG_BOM = New cls_MFG_BOM
                        typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                        Return typMFG_BOM

                    Case DBConnector.TrueFalseErrorType.False
                        typMFG_BOM._IncludedInRouting = True
                        typMFG_BOM._ExistRoutingID = ds.Tables(0).Rows(0).Item("ID")
                        typMFG_BOM._ExistRoutingIssueNo = ds.Tables(0).Rows(0).Item("IssueNo").ToString

                        typMFG_BOM._OriginalID = typMFG_BOM.ID
                        typMFG_BOM._OriginalVersion = typMFG_BOM.Version

                    Case DBConnector.TrueFalseErrorType.True
                        'No existing Routing Header
                        ' 1. Check if the Bom is used by other Bom, if used make the boolean variable = true
                        sSql = " SELECT TOP 1 MFG_BOMProcess.ID "
                        ' With no routing of its own, the BOM still counts as in a routing when an
                        ' active routing's BOM links it as a sub-assembly.
                        sSql &= " FROM MFG_BOMProcess "
                        sSql &= " INNER JOIN MFG_RoutingDetail ON MFG_RoutingDetail.BOMID = MFG_BOMProcess.BOMID "
                        sSql &= " WHERE MFG_BOMProcess.OtherBOMID = " & typMFG_BOM.ID
                        sSql &= " AND MFG_RoutingDetail.Active = " & 1

                        ds = typConnection.dbcConnector.GetDataSet(sSql)

                        Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                            Case DBConnector.TrueFalseErrorType.Error
                                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                                typMFG_BOM = New cls_MFG_BOM
                                Return typMFG_BOM

                            Case DBConnector.TrueFalseErrorType.False
                                typMFG_BOM._IncludedInRouting = True

                            Case Else
                                'ok.
                        End Select

                End Select
            End If

            ' The tick count seeds the running sort position, which is passed by reference so
            ' every nested GetBOMData call shares one running value.
            lTicksToEnsureUniqueSort = Now.Ticks

            Dim typBOMProcesses() As cls_MFG_BOMProcess = GetBOMData(typMFG_BOM.ID, 0, 0, typConnection, lTicksToEnsureUniqueSort, bIsAddedBOM, , sOrderProcessesBy, bApplyWastage)
            typMFG_BOM.Processes = typBOMProcesses

            'This is to represent the Original BOM. (Hidden Row)
            If typBOMProcesses.Length > 0 Then
                ' Row 0 is the hidden top row standing for the BOM itself, so it shows the BOM
                ' name.
                typBOMProcesses(0)._Description = typMFG_BOM.Name
            End If

            If typMFG_BOM.ProductID > 0 Then
                typMFG_BOM._ProductImage = clsProduct.GetProductImage(typMFG_BOM.ProductID, typConnection)
                Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, typMFG_BOM.ProductID, False, True)
                typMFG_BOM._ProductCustomerID = typProduct.CustomerID
                ' A product with no customer is marked -1, not 0.
                If typMFG_BOM._ProductCustomerID = 0 Then
                    typMFG_BOM._ProductCustomerID = -1
                End If
                typMFG_BOM._ProductCustomerParentID = 0
                If typProduct.CustomerID > 0 Then
                    typMFG_BOM._ProductCustomerParentID = clsDebtor.GetDebtor(typProduct.CustomerID, typConnection, True, False).ParentID
                End If
            End If

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return typMFG_BOM


    End Function

    ''' <summary>
    ''' Expands a BOM into a flat array of process rows. Each row with OtherBOMID &gt; 0 is followed
    ''' by the rows of the linked BOM, expanded recursively, and their quantities are scaled by the
    ''' parent multiplier. Returns an empty array for ID 0, on a database error, or when the depth
    ''' or multiplier limits are hit.
    ''' </summary>
    Public Shared Function GetBOMData(ByVal lBOMID As Long, _
                                        ByRef iLoopCntr As Integer, _
                                        ByVal iLevel As Integer, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByRef lMaxPosition As Long = 0, _
                                        Optional ByVal bIsAddedBOM As Boolean = False, _
                                        Optional ByVal iParentMultiplier As Integer = 0, _
                                        Optional ByVal sOrderProcessesBy As String = " ", _
                                        Optional ByVal bApplyWastage As Boolean = False) As cls_MFG_BOMProcess()

        Dim excep As Exception
        Dim i As Integer
        Dim ds As DataSet
        Dim typBOMProcess As cls_MFG_BOMProcess
        Dim arrProcesses() As cls_MFG_BOMProcess


        Dim j As Integer
        Dim typSubProcess As cls_MFG_BOMProcess
        Dim typTopLevelSubProcess As cls_MFG_BOMProcess
        Dim arrSubProcesses() As cls_MFG_BOMProcess
        Dim iSubProduct_Multiplier As Integer = 0
        Dim iProductMultiplier As Integer = 0
        Dim sCondition As String

        ReDim arrProcesses(-1)
        Dim typProduct As New cls_Product
        Dim dQty As Decimal = 0

        Try

            '1. Reset the array
            ReDim arrProcesses(-1)

            'To avoid infinite looping ...
            If iLoopCntr = 50 Or iParentMultiplier > 100000000 Then
                ' Stops runaway expansion: 50 nested levels, or a multiplier over 100,000,000,
                ' ends this branch with a warning and no rows.
                typConnection.chlHandler.MLMsg_Handler("frmBOM_9", MsgBoxStyle.Exclamation)
                Return arrProcesses
            End If

            If lBOMID = 0 Then Exit Try

            '2. Retrieve all subprocesses from the current BOM
            ds = clsBOMProcess.GetBOMProcesses(lBOMID, lMaxPosition, bIsAddedBOM, typConnection, sOrderProcessesBy)

            '3. Loop thru all subprocesses
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = DBConnector.TrueFalseErrorType.Error Then Exit Try

            For i = 0 To ds.Tables(0).Rows.Count - 1

                '3.1 Add subprocess on the array
                ReDim Preserve arrProcesses((arrProcesses.Length))

                'Populate the process object
                typBOMProcess = clsBOMProcess.Populate_MFG_BOMProcess(ds, typConnection, i)
                arrProcesses(arrProcesses.Length - 1) = typBOMProcess

                'Get the multiplier from the BOM process
                typBOMProcess._ParentMultiplier = iParentMultiplier

                ' Wastage is applied before the stock quantity and the child multiplier are
                ' derived, so both include it. For example, 2 at 5% gives 2 * 1.05 = 2.1.
                If bApplyWastage And typBOMProcess._ProductWastagePercent > 0 Then
                    ' The 3-decimal rounding must match the rounding used when processes are built
                    ' from BOM processes, or the adjustment amounts will not agree.
                    typBOMProcess.Quantity = typBOMProcess.Quantity * (1 + typBOMProcess._ProductWastagePercent * 0.01)
                    'roundoff the quantity to 3 decimals. MUST be same here, in the Processes Form GetProcessFromBOMProcess() for the adjustment amounts to work!
                    typBOMProcess.Quantity = Math.Round(typBOMProcess.Quantity, 3)
                    typBOMProcess.WastagePercentApplied = typBOMProcess._ProductWastagePercent
                End If

                'Calculate the SOH Qty
                If iParentMultiplier > 0 Then
                    ' Stock quantity is the row quantity times the multiplier. For example, 2.5
                    ' under a multiplier of 4 gives 10. A multiplier of 0 means top of the tree,
                    ' so the quantity stays as is.
                    typBOMProcess.SOHQuantity = typBOMProcess.Quantity * iParentMultiplier
                Else
                    typBOMProcess.SOHQuantity = typBOMProcess.Quantity
                End If

                'Update the typBOMProcess.Level of the top level
                'Get the typBOMProcess.Level of the bom processes if top-level = no
                If typBOMProcess.TopLevel = 1 Then
                    ' Rows flagged TopLevel stay at the caller's level, and all other rows sit one
                    ' level below it.
                    typBOMProcess.Level = iLevel

                Else
                    typBOMProcess.Level = iLevel + 1

                End If

                'Check subprocesses linked to its own bom (infinite looping - quantity too long)
                If typBOMProcess.OtherBOMID = typBOMProcess.BOMID Or lBOMID = typBOMProcess.OtherBOMID Then
                    ' A row that links back to its own BOM, or to the BOM being read, would
                    ' recurse forever. The link is cut after the warning.
                    typConnection.chlHandler.MLMsg_Handler("frmBOM_9", MsgBoxStyle.Exclamation)
                    typBOMProcess.OtherBOMID = 0
                End If

                ' Bought products are never expanded, even if a BOM is linked to them.
                If typBOMProcess._ProductMakeItem = 0 Then
                    typBOMProcess.OtherBOMID = 0  'Remove the bom linked to bought product
                End If

                'get all subprocesses from the boms
                If typBOMProcess.OtherBOMID > 0 Then

                    ' The multiplier for the linked BOM is this row's quantity times the incoming
                    ' multiplier, rounded to a whole number. Convert.ToInt32 rounds half to even,
                    ' so 2.5 gives 2 and 3.5 gives 4. With an incoming 3 and a quantity of 2, the
                    ' linked rows get 6.
                    If iParentMultiplier > 0 Then
                        iProductMultiplier = Convert.ToInt32(iParentMultiplier * typBOMProcess.Quantity)
                    Else
                        iProductMultiplier = Convert.ToInt32(typBOMProcess.Quantity)
                    End If

                    'Call the function again to retrieve next level of subprocesses
                    iLoopCntr = iLoopCntr + 1
                    arrSubProcesses = _
                            GetBOMData(typBOMProcess.OtherBOMID, _
                                        iLoopCntr, _
                                        iLevel + 1, _
                                        typConnection, _
                                        lMaxPosition, True, _
                                        iProductMultiplier, _
                                        sOrderProcessesBy, bApplyWastage)

                    ' iLoopCntr is shared by reference down the recursion. It is only stepped back
                    ' when the nested call returns below 49. Past that point the nested rows are
                    ' dropped and the counter stays high, so the remaining siblings stop expanding
                    ' as well.
                    If iLoopCntr < 49 Then
                        iLoopCntr = iLoopCntr - 1

                        'no records
                        If arrSubProcesses.Length > 0 Then
                            'set the TOP LEVEL ID of this BOMPROCESS = to the returned ID (its ID if this is the source BOM)
                            typTopLevelSubProcess = arrSubProcesses(0)
                            ' Element 0 of the nested result is the linked BOM's top row. It is
                            ' not appended; instead its ID becomes this row's node link, and only
                            ' elements 1 onward are added under this row.
                            typBOMProcess._OtherBOMNodeID = typTopLevelSubProcess.ID
                            typBOMProcess.OtherBOMName = typBOMProcess._Description

                            ' A debit-assembly-only flag on the linking row passes to the nested
                            ' top row. Every nested row under it then gets a stock quantity of 0,
                            ' which marks it as not to be recalculated higher up.
                            typTopLevelSubProcess.DebitAssemblyOnly = typBOMProcess.DebitAssemblyOnly

                            For j = 1 To arrSubProcesses.Length - 1
                                ReDim Preserve arrProcesses((arrProcesses.Length))
                                typSubProcess = arrSubProcesses(j)
                                If typTopLevelSubProcess.DebitAssemblyOnly = DBConnector.YesNoType.Yes Then
                                    typSubProcess._ParentDebitAssemblyOnly = True
                                    typSubProcess.SOHQuantity = 0 '0 means do not re-calc this on a higher level bom if this level has debit-assembly-only
                                End If
                                typSubProcess._IsAddedBOM = DBConnector.YesNoType.Yes
                                arrProcesses(arrProcesses.Length - 1) = typSubProcess
                            Next
                        End If 'If arrSubProcesses.Length > 0 Then
                    End If 'If iLoopCntr < 49 Then
                End If 'If typBOMProcess.OtherBOMID > 0 Then

            Next

            ' Rows of an added BOM get SortingPosition as their ID, so IDs stay unique when the
            ' same BOM is linked more than once in one tree.
            If bIsAddedBOM Then
                For i = 0 To arrProcesses.Length - 1
                    typBOMProcess = arrProcesses(i)
                    typBOMProcess.ID = typBOMProcess.SortingPosition
                Next
            End If

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return arrProcesses

    End Function

    ''' <summary>
    ''' True when another BOM, on a different product, already uses the name, so versions of one
    ''' product can share a name. Returns True on error so a failed lookup blocks the save.
    ''' </summary>
    Public Shared Function IsExistMFG_BOM(ByVal sCode As String, _
                                        ByVal lProductID As Long, _
                                        ByVal lExceptID As Long, _
                                        ByVal typConnection As clsConnectionVars) As Boolean
        Dim excep As Exception
        Dim sSql As String = ""
        Dim sCondition As String = ""
        Dim ds As DataSet

        Try

            sCondition = " WHERE [Name] = " & typConnection.dbcConnector.Str2SQL(sCode)
            sCondition &= " AND [ID] <> " & lExceptID
            sCondition &= " AND [ProductID] <> " & lProductID

            sSql = GetSQL_MFG_BOM(typConnection, sCondition)

            ds = typConnection.dbcConnector.GetDataSet(sSql)

            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)

                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return True

                Case DBConnector.TrueFalseErrorType.False
                    'There are other records with the Code.
                    Return True

                Case DBConnector.TrueFalseErrorType.True
                    Return False

            End Select

        Catch excep
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
            Return True

        End Try
    End Function

    Public Shared Sub RefreshChildNodes(ByVal trv As TreeView, _
                                                ByVal hstProcessNodes As Hashtable, _
                                                ByVal eDisplay As DisplayMode, _
                                                ByVal typConnection As clsConnectionVars)
        'Refresh the child nodes' info after a table update based on the _UpdatedChildNodes/_ParentNodeID parameters
        'Call the UpdateProduct Table row function directly, don't up use the update parent function
        'Always start with nodes(0) as thats the base (finished good) level.

        Try

            ' An empty tree has no base node to start from.
            If trv.Nodes.Count = 0 Then Exit Sub

            trv.BeginUpdate()

            RefreshChildNodes(trv.Nodes(0), Nothing, hstProcessNodes, eDisplay, typConnection)

            trv.EndUpdate()

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes each direct child of the node, passing the multiplier down.
    ''' </summary>
    Public Shared Sub RefreshChildNodes(ByVal ndeNode As TreeNode, _
                                        ByVal iParentMultiplier As Integer?, _
                                        ByVal hstProcessNodes As Hashtable, _
                                        ByVal eDisplay As DisplayMode, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal bUpdateSOHQuantity As Boolean = False)

        'Called by RefreshChildNodes - for use with Adding

        'Refresh the child nodes' info on a tree after adding detail works

        'Call the UpdateProduct Table row function directly, don't use the update parent function

        Dim c As Integer
        Dim nd As TreeNode
        Dim typProcess As cls_MFG_BOMProcess

        For Each nd In ndeNode.Nodes
            RefreshAllNodes(nd, iParentMultiplier, hstProcessNodes, eDisplay, typConnection, bUpdateSOHQuantity)
        Next

    End Sub

    ''' <summary>
    ''' Updates one node's text and, optionally, its stock quantity, then does the same for its
    ''' children. The node's Tag is the key of its process in hstProcessNodes. With no multiplier,
    ''' only the text is refreshed and the children also get none.
    ''' </summary>
    Public Shared Sub RefreshAllNodes(ByVal ndeNode As TreeNode, _
                                        ByVal iParentMultiplier As Integer?, _
                                        ByVal hstProcessNodes As Hashtable, _
                                        ByVal eDisplay As DisplayMode, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal bUpdateSOHQuantity As Boolean = False)
        'Refresh the child nodes' info after a table update based on the _UpdatedChildNodes/_ParentNodeID parameters.
        'Called by RefreshChildNodes - for use with Adding

        'Used for recalculating the qty or updating the soh qty of a work bom after add/edit of a bom

        Dim typProcess As cls_MFG_BOMProcess
        Dim iNewMultiplier As Integer?

        Try

            typProcess = CType(hstProcessNodes(ndeNode.Tag), cls_MFG_BOMProcess)


            If iParentMultiplier.HasValue Then
                typProcess._ParentMultiplier = iParentMultiplier

                If bUpdateSOHQuantity Then
                    If iParentMultiplier > 0 Then
                        typProcess.SOHQuantity = typProcess.Quantity * iParentMultiplier
                    Else
                        typProcess.SOHQuantity = typProcess.Quantity
                    End If
                End If

                ' Only a row linking another BOM changes the multiplier for its children. For
                ' example, an incoming 3 and a quantity of 2 give 6. CInt rounds half to even,
                ' like Convert.ToInt32.
                If typProcess.OtherBOMID > 0 Then
                    If iParentMultiplier > 0 Then
                        iNewMultiplier = CInt(typProcess.Quantity * iParentMultiplier)
                    Else
                        iNewMultiplier = Convert.ToInt32(typProcess.Quantity)
                    End If
                Else
                    ' Rows without a linked BOM pass the incoming multiplier through unchanged.
                    iNewMultiplier = iParentMultiplier
                End If

            End If

            UpdateNodeText(typProcess, ndeNode, eDisplay, typConnection)

            RefreshChildNodes(ndeNode, iNewMultiplier, hstProcessNodes, eDisplay, typConnection, bUpdateSOHQuantity)

        Catch excep As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)

        End Try

    End Sub


    Public Shared Sub UpdateNodeText(ByVal typProcess As cls_MFG_BOMProcess, _
                                    ByVal ndeNode As TreeNode, _
                                    ByVal eDisplay As DisplayMode, _
                                    ByVal typConnection As clsConnectionVars)

        Try

            Dim sNodeText As String = ""
            Select Case eDisplay

                Case DisplayMode.CodeOnly
                    sNodeText = typProcess._ProductCode

                Case DisplayMode.DescriptionOnly
                    sNodeText = typProcess._ProductDesc

                Case DisplayMode.CodeAndDescription
                    sNodeText = "[" & typProcess._ProductCode & "] " & typProcess._ProductDesc

            End Select


            'Quantity
            sNodeText &= "  (" & typConnection.mlpProcessor.FormatNumber(typProcess.Quantity, "Decimal")

            ' Product rows and linking rows show their quantity. UOM is shown only for non-top
            ' rows, and a multiplier is shown only above 1, as in "[code] desc  (2 EA) x 3". Other
            ' top rows show their description, which for row 0 is the BOM name.
            If typProcess.OtherBOMID > 0 Or typProcess.TopLevel = 0 Then

                If typProcess.TopLevel = 0 Then
                    sNodeText &= " " & typProcess._UOMCode
                End If

                sNodeText &= ")"
                If typProcess._ParentMultiplier > 1 Then sNodeText &= " x " & typConnection.mlpProcessor.FormatNumber(typProcess._ParentMultiplier, "Decimal")

            Else
                'VIEW ACTUAL ITEMS
                'Set the description from the product code to other bom name
                sNodeText = typProcess._Description

            End If

            ndeNode.Text = sNodeText

        Catch excep As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Returns Undefined when no button is checked.
    ''' </summary>
    Public Shared Function GetDisplayMode(ByVal rdoCode As RadioButton, _
                                        ByVal rdoDesc As RadioButton, _
                                        ByVal rdoBoth As RadioButton, _
                                        ByVal typConnection As clsConnectionVars) As DisplayMode

        Try

            If rdoCode.Checked Then
                Return DisplayMode.CodeOnly
            ElseIf rdoDesc.Checked Then
                Return DisplayMode.DescriptionOnly
            ElseIf rdoBoth.Checked Then
                Return DisplayMode.CodeAndDescription
            End If

        Catch excep As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)

        End Try

        Return DisplayMode.Undefined

    End Function

    ''' <summary>
    ''' An unrecognised preference leaves the radio buttons as they are.
    ''' </summary>
    Public Shared Sub SetTreeDisplayRadioButtons(ByVal rdoCode As RadioButton, _
                                                ByVal rdoDesc As RadioButton, _
                                                ByVal rdoBoth As RadioButton, _
                                                ByVal typConnection As clsConnectionVars, _
                                                ByVal typPreference As clsDefaultValueVar)
        Dim lValue As Long
        Dim enumPreference As ManageParameters.ReturnTypes


        Try

            If typPreference Is Nothing Then Exit Sub

            lValue = Val(typPreference.GetValue("DESCRIPTION_IN_TREE_MANUFACTURING", clsDefaultValueVar.EnumReturnValue.DefaultValue))

            enumPreference = clsParamVar.GetEnum(typConnection, "DEF_DISPLAY_IN_TREE", lValue, ManageParameters.ReturnTypes.NumField1, False)
            Select Case CType(enumPreference, clsParamVar.Products)

                Case clsParamVar.Products.Code
                    rdoCode.Checked = True
                Case clsParamVar.Products.Description
                    rdoDesc.Checked = True
                Case clsParamVar.Products.CodeAndDescription
                    rdoBoth.Checked = True
                Case Else
                    'Do nothing.
            End Select

        Catch excep As Exception

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)

        End Try


    End Sub

    ''' <summary>
    ''' Makes one BOM the only default for its product. An inactive BOM is refused; a BOM whose row
    ''' is not found is still set.
    ''' </summary>
    Public Shared Function MakeBOMDefault(ByVal lBOMID As Long, _
                                            ByVal lProductID As Long, _
                                            ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean
        Dim excep As Exception
        Dim sSQL As String = ""


        Try

            sSQL = " SELECT Active FROM MFG_BOM WHERE ID = " & lBOMID
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    If ds.Tables(0).Rows(0).Item("Active") = DBConnector.YesNoType.No Then
                        typConnection.chlHandler.MLMsg_Handler("clsBOM_3", MsgBoxStyle.Exclamation)
                        Return False
                    End If
            End Select

            sSQL = "UPDATE MFG_BOM SET DefaultEntry = 0 WHERE ProductID = " & lProductID & vbNewLine
            sSQL &= " UPDATE MFG_BOM SET DefaultEntry = 1 WHERE ID = " & lBOMID
            bOK = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch excep

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)

        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Sets or clears a BOM's Active flag. Deactivation also deactivates its routing details. A
    ''' default BOM is only deactivated when no other active BOM exists for the product.
    ''' </summary>
    Public Shared Function SetBOMActiveFlag(ByVal lBOMID As Long, _
                                            ByVal lProductID As Long, _
                                            ByVal iDefaultEntry As Integer, _
                                            ByVal bActive As Boolean, _
                                            ByVal typConnection As clsConnectionVars) As Boolean

        Dim bOK As Boolean
        Dim excep As Exception
        Dim sSQL As String = ""
        Dim eYesNo As DBConnector.YesNoType


        Try

            If bActive = True Then
                eYesNo = DBConnector.YesNoType.Yes
            Else
                eYesNo = DBConnector.YesNoType.No
                ' The default check only runs when deactivating.
                If iDefaultEntry = 1 Then
                    sSQL = "SELECT TOP 1 ID FROM MFG_BOM WHERE ProductID = " & lProductID
                    sSQL &= " AND Active = " & 1
                    sSQL &= " AND ID <> " & lBOMID

                    Dim dsData As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
                    Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                        Case DBConnector.TrueFalseErrorType.Error
                            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                            Return False
                        Case DBConnector.TrueFalseErrorType.False
                            'Another active BOM exists for this product
                            typConnection.chlHandler.MLMsg_Handler("clsBOM_2", MsgBoxStyle.Exclamation)
                            Return False
                        Case DBConnector.TrueFalseErrorType.True
                            'no other active bom
                    End Select
                End If
            End If

            sSQL &= " UPDATE MFG_BOM SET Active = " & eYesNo & " WHERE ID = " & lBOMID
            If eYesNo = DBConnector.YesNoType.No Then
                sSQL &= " UPDATE MFG_RoutingDetail SET Active = 0 WHERE BOMID = " & lBOMID
            End If

            bOK = clsCommonFunctions.CompleteTransaction(typConnection, sSQL)

        Catch excep

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)

        End Try

        Return bOK

    End Function

    ''' <summary>
    ''' Name lookup for the advanced text box. Searches by ID include inactive BOMs. Searches by
    ''' code need a non-empty name and match active BOMs only. A search by description never
    ''' matches.
    ''' </summary>
    Public Function GetDetails(ByRef lID As Long, _
                                ByRef sCode As String, _
                                ByRef sDescription As String, _
                                ByVal sSearch1 As String, _
                                ByVal sSearch2 As String, _
                                ByVal eSearch As eSearchField, _
                                ByVal chlHandler As CentralHandlerLibrary.Handler) As Boolean Implements AdvancedTextBox.iGetDetails.GetDetails

        Dim excep As Exception   'every function should have an exception object
        Dim sSql As String = ""

        Try

            sSql = "" 'clean string for good measure

            If eSearch = eSearchField.Code And sCode = "" Then
                GetDetails = False 'no code to search
                Exit Function
            End If

            sSql &= " SELECT "
            sSql &= "    MFG_BOM.[ID] "
            sSql &= "  , MFG_BOM.Name "
            sSql &= " FROM "
            sSql &= "   [MFG_BOM]"

            If eSearch = eSearchField.ID Then
                sSql &= " WHERE [ID] = " & lID

            Else

                sSql &= " WHERE "

                Select Case eSearch

                    Case eSearchField.Code
                        sSql &= " [Name] = " & chlHandler.DatabaseObject.Str2SQL(sCode)

                    Case eSearchField.Description
                        sSql &= " [ID] = 0 " 'no description

                End Select

                sSql &= " AND Active = " & 1

            End If
            Dim ds As DataSet
            ds = chlHandler.DatabaseObject.GetDataSet(sSql)

            Select Case chlHandler.DatabaseObject.DatasetIsEmpty(ds)

                Case DBConnector.TrueFalseErrorType.Error
                    chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, chlHandler.DatabaseObject.GetErrorException(), MsgBoxStyle.Critical)
                    Return False

                Case DBConnector.TrueFalseErrorType.True
                    Return False

                Case DBConnector.TrueFalseErrorType.False
                    ' More than one active BOM with the same name is ambiguous, so no match is
                    ' returned.
                    If ds.Tables(0).Rows.Count > 1 Then Return False

                    'Add info for advanced text box component
                    sCode = ds.Tables(0).Rows(0).Item("Name")
                    sDescription = ""
                    lID = ds.Tables(0).Rows(0).Item("ID")

                    Return True

            End Select
        Catch excep 'exception handler acts on the exception object returned and also passes the name of current subroutine
            chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Exclamation)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Loaded once and kept for the life of the process, so later changes to the preference are not
    ''' picked up.
    ''' </summary>
    Private Shared _typBOMClientPref As clsDefaultValueVar

    Public Shared Sub ShowOrHideBOMDrawingPanel(ByRef pnlDrawing As Panel, _
                                                ByVal pnlDocumentStorage As Panel, _
                                                ByVal typConnection As clsConnectionVars)

        Try

            If _typBOMClientPref Is Nothing Then
                _typBOMClientPref = New clsDefaultValueVar(typConnection, "BOM")
            End If

            ' A value of 1 shows document storage in place of the drawing panel.
            If CLng(Val(_typBOMClientPref.GetValue("HIDE_BOM_DRAWING", clsDefaultValueVar.EnumReturnValue.Hide))) = 1 Then
                pnlDrawing.Visible = False
                pnlDocumentStorage.Visible = True
            Else
                pnlDocumentStorage.Visible = False
                pnlDrawing.Visible = True
            End If

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

    End Sub


    ''' <summary>
    ''' Replaces, removes or requantifies a product in a BOM, optionally on a new version. It then
    ''' repeats the change up through every active BOM linking the old version. Returns the ID of
    ''' the BOM that was changed. Every failure returns Nothing, which is 0 for a Long.
    ''' </summary>
    Public Function ReplaceBOMProducts(ByVal lBOMID As Long, _
                                        ByVal lOldProductID As Long, _
                                        ByVal lOldBomVersionBOMID As Long, _
                                        ByVal lNewProductID As Long, _
                                        ByVal lNewBomVersionBOMID As Long, _
                                        ByVal bCreateNewVer As Boolean, _
                                        ByVal bMakeDefault As Boolean, _
                                        ByVal bMakeOldInactive As Boolean, _
                                        ByVal iLevel As Integer, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional ByVal bIsRemoveProduct As Boolean = False, _
                                        Optional ByVal decNewQty As Decimal = -1) As Long

        'Notes: It is called first when called from the GUI
        'notes - new process followrs the scheme, a) if old product, delete old product, b) if new product add it or copy new BOM

        iLevel += 1

        Try

            Dim sSql As String = ""
            Dim typNewRoutingDetail As New cls_MFG_RoutingDetail
            Dim lNewRoutingDetailID As Long = 0
            Dim lNewOpID As Long = 0
            Dim typNewProduct As New cls_Product
            Dim sReplacedProductDesc As String = ""
            Dim lBOMIDForProductsToBeDeleted As Long = lBOMID
            Dim lBOMIDForProcessesToBeDeleted As Long = lBOMID
            Dim typDeleteBomProcess As New cls_MFG_BOMProcess
            Dim lBOMIDForProductsToInsert As Long

            'find if the BOM has version and remember old id (it also ensure the BOM is defaulted if flags are set)
            'NOTE - in the lite version, if chosen, then BOMS and all sub-boms will be defaulted
            'This may also cause an update on the flags in the QUOTE, LINK tables inc pf.job if chosen by the user

            'FLAGS Make Current Version Default and Make Current Version Inactive

            'NOTES
            'IF the BOM in question is to be replaced with a lNewProductID or a lNewBOMVersionBOMID
            'This should not happen ... the actual BOMID passed should be the one replacing.

            'If no new BOM exists and no new Product is to be entered as parameter replacement then
            'the else condition will take place an no new BOM or Product will be entered

            'GET THE BOM DETAILS INCLUDING ROUTING

            If bIsRemoveProduct = False And decNewQty <= 0 Then

                If lNewProductID > 0 Then
                    typNewProduct = clsProduct.GetProduct(typConnection, lNewProductID, False, False)
                End If

                'ONLY not YET an optional VERSION exists, get the MFG_RoutingDetail active latest
                If lNewBomVersionBOMID <= 0 Then
                    If lNewProductID <= 0 Then
                        ' With no target version and no new product there is nothing to link, so
                        ' the result is 0.
                        Return Nothing
                    Else
                        lNewBomVersionBOMID = GetDefaultBOMID(lNewProductID, typConnection)
                        typNewRoutingDetail = clsRoutingDetail.GetMFG_RoutingDetail(" WHERE BOMID = " & lNewBomVersionBOMID, typConnection, False)
                    End If
                End If

            End If

            'needs a copy of the OLD BOMID to replace ... this will then be processed like the NEW BOMID.
            lBOMIDForProductsToInsert = lBOMIDForProductsToBeDeleted

            ' When a new version is asked for, an inactive BOM is not copied; the product's
            ' default BOM is copied instead, if one exists. CopyBOM may return the same ID when
            ' versioning is optional and the BOM was never used by a job.
            If bCreateNewVer Then

                Dim sBOMCondition As String = " WHERE ID = " & lBOMIDForProductsToBeDeleted

                Dim typThisBOM As cls_MFG_BOM = GetBOMHeader(lBOMIDForProductsToBeDeleted, typConnection)
                Dim typParentBom As cls_MFG_BOM

                If typThisBOM.Active = 0 Then
                    Dim lDefaultBOMID As Long = GetDefaultBOMID(typThisBOM.ProductID, typConnection)
                    If lDefaultBOMID > 0 Then
                        lBOMIDForProductsToBeDeleted = lDefaultBOMID
                    End If
                End If

                'routing detail, routing operation, require an active BOM for this product.

                lBOMIDForProductsToInsert = Me.CopyBOM(lBOMIDForProductsToBeDeleted, bMakeDefault, True, bMakeOldInactive, typConnection)

                If lBOMIDForProductsToInsert = 0 Then
                    Return Nothing
                End If

            End If

            'get the active routing detail on its BOM. if none, Ouch, cannot link sub-bom
            lNewRoutingDetailID = clsRoutingDetail.GetMFG_RoutingDetailDefault(typConnection, lBOMIDForProductsToInsert, True, True).ID

            'INSERT AN 'EMPTY' SUBPROCESS CONNECTED TO A LINKED OR EMPTY ASSEMBLY 
            'Use one process row, without a product, and connect the assembly to it.
            If lNewProductID > 0 And lOldProductID = 0 Then

                'get best matching BOM process.
                Dim typBOMProcess = clsBOMProcess.GetMFG_BOMProcess("WHERE BOMID = " & lBOMIDForProductsToInsert & " AND TopLevel = " & 0 & " ORDER BY SortingPosition DESC", typConnection)

                'Use one process row, with new product with no other bom attached
                With typBOMProcess
                    ' The non-top row with the highest SortingPosition is reused as a template. ID
                    ' 0 makes it an insert, and the higher position sorts it after that row.
                    .ID = 0 'so new record
                    .Quantity = 1 'important for below!
                    .UOMID = typNewProduct.SOH_UOMID
                    .DebitAssemblyOnly = DBConnector.YesNoType.Yes 'not to be used for debits
                    .SortingPosition += 1 'add the new product after the first product in the bom.
                    .ProductID = lNewProductID
                    .TopLevel = 0
                    .Level = 1
                    .OtherBOMID = lNewBomVersionBOMID
                    If typNewRoutingDetail.WorkCentreID > 0 Then
                        .WorkCentreID = typNewRoutingDetail.WorkCentreID
                    End If
                End With

                sSql = clsBOMProcess.GetSQL_Insert_MFG_BOMProcess(typBOMProcess, typConnection)
                If clsCommonFunctions.CompleteTransaction(typConnection, sSql) = False Then
                    Return Nothing
                End If

            End If

            If bIsRemoveProduct Then
                If Me.RemoveProductFromBOM(lBOMIDForProductsToInsert, lOldProductID, lOldBomVersionBOMID, lNewRoutingDetailID, typConnection) = False Then
                    Return Nothing
                End If

            ElseIf decNewQty > 0 Then

                If Me.ChangeBOMQuantity(lBOMIDForProductsToInsert, _
                                        lOldProductID, _
                                        lOldBomVersionBOMID, _
                                        lNewRoutingDetailID, _
                                        decNewQty, typConnection) = False Then
                    Return Nothing
                End If

            Else

                'Replacement only portion
                If lNewProductID > 0 And lOldProductID > 0 Then

                    ' The first update takes rows with no linked BOM or linked to the old version.
                    ' The second takes linked rows, limited to the old version only when one is
                    ' given. A row matching both is changed twice to the same values.
                    sSql = " UPDATE MFG_BOMProcess "
                    sSql &= " SET OtherBOMID = " & lNewBomVersionBOMID
                    sSql &= ", ProductID = " & lNewProductID
                    ' SQL Server evaluates SET expressions against the row's values before the
                    ' update, so this CASE sees the old OtherBOMID. A row that had no linked BOM
                    ' becomes debit-assembly-only.
                    sSql &= ", DebitAssemblyOnly = CASE WHEN OtherBOMID = 0 THEN 1 ELSE DebitAssemblyOnly END "
                    ' typNewRoutingDetail is only loaded when a new product is given without a
                    ' target version. Otherwise WorkCentreID is 0 and the work centre is left as
                    ' is.
                    If typNewRoutingDetail.WorkCentreID > 0 Then
                        sSql &= ", WorkCentreID = " & typNewRoutingDetail.WorkCentreID
                    End If
                    sSql &= " WHERE BOMID = " & lBOMIDForProductsToInsert
                    sSql &= " AND ProductID = " & lOldProductID
                    sSql &= " AND TopLevel <> 1" ' not level 1 of the assembly
                    sSql &= " AND ( OtherBomID <= 0 OR OtherBomID = " & lOldBomVersionBOMID & " )"

                    If clsCommonFunctions.CompleteTransaction(typConnection, sSql) = False Then Return Nothing

                    sSql = " UPDATE MFG_BOMProcess "
                    sSql &= " SET OtherBOMID = " & lNewBomVersionBOMID
                    sSql &= ", ProductID = " & lNewProductID
                    sSql &= " WHERE BOMID = " & lBOMIDForProductsToInsert
                    sSql &= " AND ProductID = " & lOldProductID
                    sSql &= " AND TopLevel <> 1" ' not level 1 of the assembly linked to
                    sSql &= " AND OtherBomID > 0"
                    If lOldBomVersionBOMID > 0 Then sSql &= " AND OtherBomID = " & lOldBomVersionBOMID

                    If clsCommonFunctions.CompleteTransaction(typConnection, sSql) = False Then Return Nothing

                    sReplacedProductDesc = typNewProduct.ShortDescription

                    'Need to update Routing Operation.
                    sSql = " UPDATE MFG_RoutingOperation "
                    sSql &= " SET ProductID = " & lNewProductID
                    sSql &= ", ProductDesc = " & typConnection.dbcConnector.Str2SQL(sReplacedProductDesc)
                    sSql &= " WHERE RoutingDetailID = " & lNewRoutingDetailID
                    sSql &= " AND ProductID = " & lOldProductID
                    ' The outcome of the routing operation update is not checked, so it does not
                    ' stop the replacement.
                    typConnection.dbcConnector.ExecSQL(sSql)

                End If

                'remove bom from previous version in proc b if no new default version
                If lNewProductID = 0 And lOldBomVersionBOMID > 0 Then

                    ' With no new product, rows linked to the old version are relinked to the new
                    ' version. Updating zero rows is not a failure.
                    sSql = " UPDATE MFG_BOMProcess "
                    sSql &= " SET OtherBOMID = " & lNewBomVersionBOMID
                    sSql &= " WHERE BOMID = " & lBOMIDForProductsToInsert
                    sSql &= " AND OtherBomID = " & lOldBomVersionBOMID

                    'Do not exit function because no problem if 0 records updated
                    clsCommonFunctions.CompleteTransaction(typConnection, sSql)
                End If

            End If

            'Replace Bom Versions - if a product is quoted on a BOM, and bom versions exist
            'one or more bom versions exist and a product quoted on a version which has a higher parent assembly
            'bom id versions which also have the product quoted on them
            'this code ensures the product on the actual BOM if allocated to a version will change its status here too
            'SO basically if sub-assembly is quoted (needs to be created) in assembly, then the same assembly must be created
            'for the product in the version of a sub-assembly

            If lBOMIDForProductsToBeDeleted <> lBOMIDForProductsToInsert Then
                ' Only runs when a copy was made. Active BOMs that link the old version are then
                ' processed the same way, level by level.
                ReplaceBOMVersions(lBOMIDForProductsToBeDeleted, lBOMIDForProductsToInsert, bCreateNewVer, bMakeDefault, bMakeOldInactive, iLevel, typConnection)
            End If

            Return lBOMIDForProductsToInsert

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
            Return Nothing
        End Try

    End Function

    Private Function RemoveProductFromBOM(ByVal lBOMID As Long, _
                                        ByVal lProductID As Long, _
                                        ByVal lBOMVersionID As Long, _
                                        ByVal lRoutingID As Long, _
                                        ByVal typConnection As clsConnectionVars) As Boolean

        'Product must be removed from BOMPROCESS otherwise the MFG_JOBProcess Table record will try linked to
        'to a BOMProcess of the same product

        Try
            Dim sSql As String = ""

            sSql = "DELETE FROM MFG_BOMProcess "
            sSql &= " WHERE BOMID = " & lBOMID
            sSql &= " AND ProductID = " & lProductID
            If lBOMVersionID > 0 Then
                sSql &= " AND OtherBOMID = " & lBOMVersionID
            End If
            sSql &= vbNewLine & vbNewLine

            sSql &= " UPDATE MFG_RoutingOperation "
            sSql &= " SET ProductID = 0"
            sSql &= ", ProductDesc = ''"
            sSql &= " WHERE RoutingDetailID = " & lRoutingID
            sSql &= " AND ProductID = " & lProductID

            Return clsCommonFunctions.CompleteTransaction(typConnection, sSql)

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

    End Function

    Private Function ChangeBOMQuantity(ByVal lBOMID As Long, _
                                    ByVal lProductID As Long, _
                                    ByVal lBOMVersionID As Long, _
                                    ByVal lRoutingID As Long, _
                                    ByVal decNewQty As Decimal, _
                                    ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSql As String = ""

            sSql &= " UPDATE MFG_BOMProcess "
            sSql &= " SET Quantity = " & decNewQty.ToString(System.Globalization.CultureInfo.InvariantCulture)
            sSql &= " WHERE BOMID = " & lBOMID
            sSql &= " AND ProductID = " & lProductID
            If lBOMVersionID > 0 Then
                sSql &= " AND OtherBOMID = " & lBOMVersionID
            End If

            Return clsCommonFunctions.CompleteTransaction(typConnection, sSql)

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

    End Function

    ''' <summary>
    ''' Finds every active BOM whose processes link the old version, and runs ReplaceBOMProducts on
    ''' each to relink it to the new version. Always returns True, even after an error.
    ''' </summary>
    Public Function ReplaceBOMVersions(ByVal lOldBOMVersionBOMID As Long,
                                       ByVal lNewBOMVersionBOMID As Long,
                                       ByVal bCreateNewVer As Boolean,
                                       ByVal bMakeDefault As Boolean,
                                       ByVal bMakeOldInactive As Boolean,
                                       ByVal iLevel As Integer,
                                       ByVal typConnection As clsConnectionVars) As Boolean

        Dim sSql As String = ""
        Dim ds As DataSet
        Dim lBOMTOCHECK As Long
        Dim i As Integer = 0

        ' The counters are shared across instances and reset on every call, including nested ones.
        ' Progress is only raised for calls made at level 0.
        _iTotalBoms = 0
        _iProcessedBoms = 0

        ' Each ReplaceBOMProducts call adds one to iLevel, so more than 50 nested links stop here.
        If iLevel > 50 Then
            'too many levels of linked BOMs
            Return False
        End If

        Try

            ' Grouping by BomID gives one row per distinct linking BOM, and MAX just returns that
            ' ID.
            sSql = "SELECT MAX(BPR.BomID) From MFG_BOMProcess BPR"
            sSql &= " Left Join MFG_BOM BOM on BOM.ID = BPR.BomID   "
            sSql &= " WHERE BOM.Active = 1 AND OtherBomID = " & lOldBOMVersionBOMID
            sSql &= " GROUP BY BPR.BomID  "
            sSql &= " ORDER BY BPR.BomID  "

            ds = typConnection.dbcConnector.GetDataSet(sSql)
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = DBConnector.TrueFalseErrorType.False Then
                If iLevel = 0 Then
                    _iTotalBoms = ds.Tables(0).Rows.Count
                End If

                For i = 0 To ds.Tables(0).Rows.Count - 1
                    lBOMTOCHECK = CLng(ds.Tables(0).Rows(i).Item(0))
                    'The BOMID of the BOM linked to another BOM may be different from the default Version
                    'So it loops through and recursivbly checks for bomversions and other bom links
                    ReplaceBOMProducts(lBOMTOCHECK, 0, lOldBOMVersionBOMID, 0, lNewBOMVersionBOMID, bCreateNewVer, bMakeDefault, bMakeOldInactive, iLevel, typConnection, False, -1)

                    If iLevel = 0 Then
                        _iProcessedBoms = _iProcessedBoms + 1
                        RaiseEvent ReportProgress(_iProcessedBoms, _iTotalBoms)
                    End If
                Next

            End If

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return True


    End Function

    ''' <summary>
    ''' Copies a BOM and its routing into a new active version and returns its ID. Returns 0 on
    ''' failure, or the source ID when versioning is optional and the source was never used by a
    ''' job.
    ''' </summary>
    Public Function CopyBOM(ByVal lFromBOMID As Long, _
                                    ByVal bNewAsDefault As Boolean, _
                                    ByVal bNewVerIsOptional As Boolean, _
                                    ByVal bMakeOldInactive As Boolean, _
                                    ByVal typConnection As clsConnectionVars) As Long

        'Add details from one BOM to a new BOM
        'NOTES - vital to use the RUN STOCK EXISTING BOM menu to produce a LATEST BOM version with updated price

        Dim typBOMProcess As New cls_MFG_BOMProcess
        Dim typRoutingDetail As New cls_MFG_RoutingDetail
        Dim typRoutingOperation As New cls_MFG_RoutingOperation
        Dim bCopyRoutingDetail As Boolean
        Dim bOK As Boolean = False
        Dim lNewBOMID As Long
        Dim typBOM As New cls_MFG_BOM
        Dim iVersion As Integer = 0
        Dim lRoutingDetailID As Long = 0
        Dim lRoutingIssueNo As Long = 0
        Dim lProductID As Long = 0
        Dim lNewVersionForBOMID As Long = 0

        '1. Get the details of the BOM to copy from
        'The end user option in frmrunstock FRM BOM menu, gives the option to create a newversion
        '      1.a optional to create new ver
        '          1.a.1 if new version created and bom not previously used (not attached to a pf-job), no new version used.
        '          1.a.2 if used (attached to pf.job) create a new version

        '      1.b not optional to create new ver
        '          1.b.1 if not previously used, no versioning applied
        '          1.b.2 if used create a new version every time

        'used vars
        'bNewAsDefault - passed in to ensure if the new bom is active, that the bom will be set as default
        '                 otherwise can accidentally default an new verison of a non-default bom

        'bNewVerIsOption - runstock FRM-BOM menu. this is in general optional, unless used. () see logic in creating a BOm

        'bUsed - determines if this BOM has unver been detached to a PF Job
        '       examples of its usage is that when pf job is made inactive, this option is given
        'Special case of usage  ClsProduct.ReplaceBOMProdct - sub functions can create a newver of a previously undeleted BOM
        '                                 BUt only for manual sub-assembly replacement version.

        'Checkk status of BOM - How used this bom? Attached to pf.job ever?

        If bNewVerIsOptional = True Then

            ' A BOM never used by a job is changed in place rather than versioned.
            If hasBOMBeenUsed(lFromBOMID, typConnection) = False Then
                Return lFromBOMID
            End If

        End If

        'We require to copy the Original BOM and Routing attached to the original pf.job and also those unattached (which do not have a pf.job)
        'So previous code updated only records whose BOM was not attched to a pf.job. Because it was found there was no remaining pf.job after an update.
        'Now if 4 unattached processs and 1 attched to a pf.job the 4 are updated and causes an infinite loop as it was tried to update the 4 again
        'plus the 1 unattached will be ADDED.
        'Now we only need to be concerned with the ORIGINAL QT FROM REVERSE CHRONOLOGICAL ORDER as there can be no pf.job using a higher version
        'of a low level assembly than the PARENT assembly ... thus giving the lowest BOM ID to ensure adding and creating bom.
        'This applied to an update of a NEW BOM or a newly added BOM.

        '2. Insert new a new version of the copied BOM into TABLE MFG_BOM

        typBOM = GetMFG_BOM(" WHERE ID = " & lFromBOMID, bOK, typConnection, True)

        ' This load runs with the routing check on, so _ExistRoutingID is set when an active
        ' default routing detail exists. Expanded sub-BOM rows come back flagged as added and are
        ' skipped when saved.
        iVersion = typBOM.Version
        lRoutingDetailID = typBOM._ExistRoutingID
        lRoutingIssueNo = clsRoutingDetail.GetMFG_RoutingDetail(lRoutingDetailID, typConnection, False, False).IssueNo
        lProductID = typBOM.ProductID

        ' Every row is reset to a new insert. Any row with a parent is set to -1, so it is saved
        ' under the first row.
        For Each typBOMProcess In typBOM.Processes
            typBOMProcess.BOMID = 0
            If typBOMProcess.ParentID > 0 Then
                typBOMProcess.ParentID = -1
            End If
            typBOMProcess.ID = 0
            typBOMProcess._IsNew = True
        Next

        typBOM.ID = 0
        ' This value is not used on insert; InsertMFG_BOM always writes the product's highest
        ' version plus 1.
        typBOM.Version = 1
        typBOM.DefaultEntry = 1
        If bNewAsDefault = False Then typBOM.DefaultEntry = 0
        typBOM.Active = 1
        typBOM._ExistRoutingID = lRoutingDetailID
        typBOM._ExistRoutingIssueNo = lRoutingIssueNo
        typBOM._CopyRouting = True
        ' Setting _OriginalID lets MakeOldInactive switch off the source version and its routing
        ' details when _MakeOldInactive is set.
        typBOM._OriginalID = lFromBOMID
        typBOM._OriginalVersion = iVersion
        typBOM._MakeOldInactive = True

        If bMakeOldInactive = False Then typBOM._MakeOldInactive = False

        If InsertMFG_BOM(typBOM, typConnection) = False Then
            Return 0
        End If

        '3. Get the latest version of the MFG_BOM Header Record

        lNewVersionForBOMID = GetLatestBOMID(lProductID, typConnection, True)
        ' The copy has the highest version for the product and is active, so the latest active BOM
        ' is the one just inserted.
        If lNewVersionForBOMID = 0 Then
            Return 0
        End If

        Return lNewVersionForBOMID

    End Function

    ''' <summary>
    ''' Returns "" when not found or on error.
    ''' </summary>
    Public Shared Function GetBOMName(ByVal lBOMID As Long, _
                                    ByVal typConnection As clsConnectionVars) As String

        'get the BOM name and Bill of Material number

        Dim excep As Exception
        Dim ds As DataSet
        Dim sSQL As String = ""

        Try

            sSQL = ""
            sSQL = "SELECT TOP 1 Name FROM MFG_BOM WHERE ID = " & lBOMID

            ds = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(ds)
                Case DBConnector.TrueFalseErrorType.Error
                    ' Error

                Case DBConnector.TrueFalseErrorType.True
                    ' No records

                Case DBConnector.TrueFalseErrorType.False
                    ' Records found ... read the first into a DataSet
                    Return ds.Tables(0).Rows(0).Item(0)

            End Select

        Catch excep

            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)

        End Try

        Return ""

    End Function


    ''' <summary>
    ''' Counts as used when a job was made from the BOM, or a job process links it as a
    ''' sub-assembly.
    ''' </summary>
    Public Shared Function hasBOMBeenUsed(ByVal lBOMID As Long, _
                                        ByVal typConnection As clsConnectionVars) As Boolean

        Dim bUsed As Boolean = False

        Try
            Dim sSql As String = ""

            'it if was part of a pf.job
            sSql = "SELECT TOP 1 ID FROM MFG_Job WHERE BOMID = " & lBOMID
            Dim ds As DataSet = typConnection.dbcConnector.GetDataSet(sSql)
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = DBConnector.TrueFalseErrorType.False Then
                Dim lJobID = CLng(ds.Tables(0).Rows(0).Item(0))
                Return True 'it (this bom was used as parent BOM)
            End If

            'pf.jobs (bom/products) are never replaced, these flags are for V2005 reference
            'Thus if used directly through pf.requirements this is highly unlikely.
            sSql = "SELECT TOP 1 ID FROM MFG_JobProcess WHERE OtherBOMID = " & lBOMID
            ds = typConnection.dbcConnector.GetDataSet(sSql)
            If typConnection.dbcConnector.DatasetIsEmpty(ds) = DBConnector.TrueFalseErrorType.False Then
                Dim lJobID = CLng(ds.Tables(0).Rows(0).Item(0))
                Return True 'it (this bom was used as a sub-assembly BOM)
            End If

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return bUsed

    End Function

    ''' <summary>
    ''' Compares BOMs by product and by process rows in order, so reordering rows counts as a
    ''' change. Old rows are filtered to level 1 or less unless component BOMs are compared, but the
    ''' new count uses every row. Any error is reported and treated as unchanged.
    ''' </summary>
    Public Shared Function isBOMChanged(ByVal typBOM_NEW As cls_MFG_BOM, _
                                        ByVal typBOM_OLD As cls_MFG_BOM, _
                                        ByVal typConnection As clsConnectionVars, _
                                        Optional bCompareComponentBoms As Boolean = False) As Boolean

        Dim typOLDProcess As cls_MFG_BOMProcess
        Dim iOldIdx As Integer = -1

        Try

            Dim arrOLDProcesses() As cls_MFG_BOMProcess = {}

            'new product
            If typBOM_NEW.ProductID <> typBOM_OLD.ProductID Then Return True

            ' An old BOM with no processes always counts as changed.
            If IsNothing(typBOM_OLD.Processes) Then Return True
            'new has more rows
            If typBOM_NEW.Processes.Length > typBOM_OLD.Processes.Length Then Return True

            'Compare only top level BOMPROCESSES (level 0 or 1), not other subassemblies (level > 1)
            'unless the component BOMS are to be compared as well

            iOldIdx = -1

            'get a list of compoent orders. skip all non-top-level bomprocesses.
            For Each typOLDProcess In typBOM_OLD.Processes
                If bCompareComponentBoms OrElse typOLDProcess.Level <= 1 Then
                    iOldIdx += 1
                    ReDim Preserve arrOLDProcesses(iOldIdx)
                    arrOLDProcesses(iOldIdx) = typOLDProcess.Clone()
                End If
            Next

            'Need to action case where assembly where reduced to one item
            If typBOM_NEW.Processes.Length <> arrOLDProcesses.Length Then Return True

            'ok, reset count and match new vs old.
            iOldIdx = -1

            For Each typNewProcess As cls_MFG_BOMProcess In typBOM_NEW.Processes
                If bCompareComponentBoms OrElse typNewProcess.Level <= 1 Then

                    iOldIdx += 1
                    typOLDProcess = arrOLDProcesses(iOldIdx).Clone()

                    With typNewProcess
                        If .ProductID = typOLDProcess.ProductID And _
                            .Quantity = typOLDProcess.Quantity And _
                            .WorkCentreID = typOLDProcess.WorkCentreID And _
                            .DrawingReference = typOLDProcess.DrawingReference And _
                            .UnitLength = typOLDProcess.UnitLength And _
                            .UnitWidth = typOLDProcess.UnitWidth And _
                            .UnitCount = typOLDProcess.UnitCount Then

                            Dim g2 = typOLDProcess.ApplyProductGrainOrientation

                            If .ApplyProductGrainOrientation <> typOLDProcess.ApplyProductGrainOrientation Then
                                Return True
                            End If

                        Else
                            Return True
                        End If
                    End With

                End If

            Next

            Return False

        Catch excep As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, excep, MsgBoxStyle.Critical)
        End Try

        Return False

    End Function

    Private Shared _lParentProductID As Long = 0

    ''' <summary>
    ''' These are shared by every instance, so concurrent replacements report mixed progress.
    ''' </summary>
    Private Shared _iTotalBoms As Object = 0
    Private Shared _iProcessedBoms As Object = 0
    Public Event ReportProgress(ByVal iProcessedBoms As Integer, ByVal iTotalBoms As Integer)

End Class
