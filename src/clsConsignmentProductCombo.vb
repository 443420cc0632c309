''' <summary>
''' Supplies product or commodity choices for a DevExpress combo box editor. LoadProductDetails
''' picks one of two queries: active Product rows, or COMMODITY Param rows filtered for a debtor. It
''' fills a list of ProductItem objects owned by the caller, and PopulateProductCombo then copies
''' that list into the editor's items. ProductItem carries an ID, code and description, displays and
''' sorts by its code, and keeps the connection only to report errors through chlHandler.
''' </summary>
Public Class clsConsignmentProductCombo

    Public Class ProductItem
        Implements IComparable
        Implements IEquatable(Of ProductItem)

        ''' <summary>
        ''' Used only to reach chlHandler when a setter, constructor or CompareTo fails.
        ''' </summary>
        Private _typConnection As clsConnectionVars
        Private _lProductID As Long
        Private _sProductCode As String
        Private _sProductDesc As String

        Public Property ProductID() As Long
            Get
                Return _lProductID
            End Get
            Set(ByVal value As Long)
                Try
                    _lProductID = value
                Catch Ex As Exception
                    _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
                End Try
            End Set
        End Property

        Public Property ProductCode() As String
            Get
                Return _sProductCode
            End Get
            Set(ByVal value As String)
                _sProductCode = value
            End Set
        End Property

        Public Property ProductDesc() As String
            Get
                Return _sProductDesc
            End Get
            Set(ByVal value As String)
                _sProductDesc = value
            End Set
        End Property

        ''' <summary>
        ''' Produces an empty item: ID 0 with empty code and description.
        ''' </summary>
        Public Sub New(typConnection As clsConnectionVars)
            Try
                _lProductID = 0
                _sProductCode = ""
                _sProductDesc = ""
                _typConnection = typConnection
            Catch Ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            End Try
        End Sub

        Public Sub New(InProductID As Long, InProductCode As String, InProductDesc As String, typConnection As clsConnectionVars)
            Try
                _lProductID = InProductID
                _sProductCode = InProductCode
                _sProductDesc = InProductDesc
                _typConnection = typConnection
            Catch Ex As Exception
                typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            End Try

        End Sub

        Public Overrides Function ToString() As String
            ' The code is what a combo listing this item displays, since the editor shows items
            ' through ToString.
            Return _sProductCode.ToString
        End Function

        ''' <summary>
        ''' Orders by code with String.Compare's culture-sensitive, case-sensitive rules, and
        ''' Nothing sorts first. An object that is not a ProductItem throws in CType and is
        ''' reported, and that case also yields 1.
        ''' </summary>
        Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
            Try
                If obj Is Nothing Then
                    Return 1
                End If
                Return String.Compare(_sProductCode, CType(obj, ProductItem).ProductCode)
            Catch Ex As Exception
                _typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
            End Try
            Return 1
        End Function

        ''' <summary>
        ''' Object.Equals(Me, other) falls back to Object's Equals(Object), which this class does
        ''' not override. Two items are therefore equal only when they are the same instance, even
        ''' if their ID and code match.
        ''' </summary>
        Public Overloads Function Equals(other As ProductItem) As Boolean Implements System.IEquatable(Of ProductItem).Equals
            ' Default to false.
            Dim bReturn As Boolean = False
            If other Is Nothing Then
                Return False
            End If
            bReturn = Object.Equals(Me, other)
            Return bReturn
        End Function

    End Class

    ''' <summary>
    ''' Refills glStaff and returns True on success. On an empty result it also returns True but
    ''' leaves glStaff unchanged rather than cleared. Returns False after reporting a query error or
    ''' exception. lDebtorID affects only the commodity query.
    ''' </summary>
    Public Shared Function LoadProductDetails(ByRef glStaff As List(Of ProductItem), bUseCommodityParam As Boolean, typConnection As clsConnectionVars, Optional lDebtorID As Long = 0) As Boolean

        Dim dsData As DataSet
        Try

            Dim sSQL As String = ""
            If bUseCommodityParam Then
                sSQL = " SELECT  "
                sSQL &= " P.ID "
                sSQL &= " ,P.Code "
                sSQL &= " ,P.Description "
                sSQL &= " FROM [Param] P"
                ' The LEFT JOIN keeps every commodity and attaches this debtor's active, allowed
                ' link when one exists, so CD.ID > 0 marks a commodity explicitly allowed for the
                ' debtor.
                sSQL &= " LEFT JOIN TMS_CommodityDebtor AS CD ON CD.CommodityID = P.ID AND CD.DebtorID =  " & lDebtorID & " AND CD.Active = 1 AND CD.AllowUse = 1"
                sSQL &= " WHERE P.Param = 'COMMODITY' AND P.Active = 1 "
                ' A commodity is offered when it is linked to this debtor or assigned to it
                ' through Numfield2, or when it is general (Numfield2 = 0) and allowed for no
                ' debtor at all. For debtor 5, a general commodity allowed only for debtor 7 fails
                ' both branches and is hidden. With the default lDebtorID 0, every commodity whose
                ' Numfield2 is 0 passes the first branch.
                sSQL &= " AND ( (CD.ID > 0 OR P.Numfield2 = " & lDebtorID & ")"
                sSQL &= " OR ( P.Numfield2 = 0 AND Not EXISTS(Select ID FROM TMS_CommodityDebtor Where TMS_CommodityDebtor.CommodityID = P.ID  AND TMS_CommodityDebtor.Active = 1 AND TMS_CommodityDebtor.AllowUse = 1)))"
                ' An active BlockUse link for this debtor removes the commodity even when the
                ' rules above admitted it.
                sSQL &= " AND Not EXISTS(Select ID FROM TMS_CommodityDebtor Where TMS_CommodityDebtor.CommodityID = P.ID AND TMS_CommodityDebtor.DebtorID = " & lDebtorID & " AND TMS_CommodityDebtor.Active = 1 AND TMS_CommodityDebtor.BlockUse = 1)"
                sSQL &= " ORDER BY [Code] "

            Else
                sSQL = " SELECT  "
                sSQL &= " ID "
                sSQL &= " ,Code "
                ' The alias gives both queries the same ID, Code and Description columns for the
                ' loop below.
                sSQL &= " ,LongDescription AS Description "
                sSQL &= " FROM [Product] "
                sSQL &= " WHERE Active = 1 "
                sSQL &= " ORDER BY [Code] "
            End If
            dsData = typConnection.dbcConnector.GetDataSet(sSQL)
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dsData)
                Case DBConnector.TrueFalseErrorType.Error
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
                    Return False
                Case DBConnector.TrueFalseErrorType.False
                    glStaff.Clear()
                    For i As Integer = 0 To dsData.Tables(0).Rows.Count - 1
                        ' Rows with ID 0 are skipped.
                        If dsData.Tables(0).Rows(i).Item("ID") <> 0 Then
                            Dim typNewStaffCombo As New ProductItem(CLng(dsData.Tables(0).Rows(i).Item("ID")), CStr(dsData.Tables(0).Rows(i).Item("Code")), CStr(dsData.Tables(0).Rows(i).Item("Description")), typConnection)
                            glStaff.Add(typNewStaffCombo)
                        End If
                    Next
                Case DBConnector.TrueFalseErrorType.True
            End Select
            Return True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Replaces the editor's items with freshly loaded products. If loading fails the existing
    ''' items are kept; if it succeeds with no rows the items are emptied.
    ''' </summary>
    Public Shared Sub PopulateProductCombo(ByRef cbComboProduct As DevExpress.XtraEditors.Repository.RepositoryItemComboBox, bUseCommodityParam As Boolean, typConnection As clsConnectionVars, Optional lDebtorID As Long = 0)
        Try
            Dim Products As New List(Of ProductItem)
            Dim cbo As DevExpress.XtraEditors.Controls.ComboBoxItemCollection = cbComboProduct.Items

            If LoadProductDetails(Products, bUseCommodityParam, typConnection, lDebtorID) Then
                If Products.Count > 0 Then
                    ' BeginUpdate and EndUpdate batch the clear and the adds into one change for
                    ' the editor.
                    cbo.BeginUpdate()
                    cbo.Clear()
                    For i = 0 To Products.Count - 1
                        cbo.Add(Products(i))
                    Next
                    cbo.EndUpdate()
                Else
                    cbo.Clear()
                End If
            End If
        Catch Ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodInfo.GetCurrentMethod.Name, Ex, MsgBoxStyle.Critical)
        End Try
    End Sub

End Class
