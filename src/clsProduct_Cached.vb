' Memoizes product, alternate-UOM and product-type lookups in hashtables so that repeated requests
' skip the database. Product-by-code and alternate-UOM entries live in per-instance tables created
' by the constructor, so each clsProduct_Cached object has its own cache. The product-type tables
' are Shared and outlive any instance. Each method checks its table by a string key, loads and
' stores the result on a miss, and returns the cached object on a hit. Entries are never removed
' or refreshed here, and errors go to the connection's error handler.
Imports DBStructure.clsProduct
Imports icsSync

''' <summary>
''' Product Class with Cached Data
''' </summary>
Public Class clsProduct_Cached
#Region "Variables"
    Private _hstClass As Hashtable
    Private _hstUOM As Hashtable

    ''' <summary>
    ''' These tables are shared by all instances and by every connection passed in, so a type loaded
    ''' through one connection is returned to each later caller.
    ''' </summary>
    Private Shared _hstProductType As Hashtable = New Hashtable
    Private Shared _hstProductType_byProduct As Hashtable = New Hashtable

#End Region

#Region "Constructor & Destructors"
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        Me._hstClass = New Hashtable
        Me._hstUOM = New Hashtable
    End Sub
#End Region

#Region "GetClass"
    Public Function GetClass_NoPrincipal(ByVal sCode As String _
                                       , ByVal typConnection As clsConnectionVars) As cls_Product

        Dim typProduct As New cls_Product

        Try
            Dim sHash As String = ""
            ' Lowercasing the key makes codes that differ only in case share one entry; for
            ' example, "ABC" and "abc" both map to "abc".
            sHash = sCode.ToLower
            ' A missing key and a stored Nothing look the same here, so a lookup that yielded
            ' Nothing is queried again on the next call.
            If IsNothing(Me._hstClass(sHash)) Then
                ' Only products with PrincipalID -1 are searched.
                typProduct = GetProduct(typConnection, " WHERE PrincipalID = -1 AND [Code] = " & typConnection.dbcConnector.Str2SQL(sCode), False, False)
                Me._hstClass(sHash) = typProduct
            Else
                typProduct = CType(Me._hstClass(sHash), cls_Product)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try

        Return typProduct
    End Function

#End Region 'GetClass

#Region "ProductAlternateUOM"

    ''' <summary>
    ''' Get ProdAltUOMID based on Product and UOM.
    ''' </summary>
    ''' <param name="lProductID"></param>
    ''' <param name="lUOMID"></param>
    ''' <param name="typConnection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetProdAltUOMID_NoPrincipal(ByVal lProductID As Long _
        , ByVal lUOMID As Long _
        , ByVal typConnection As clsConnectionVars) As Long

        Try
            Dim sHash As String = ""
            ' The key joins both IDs with a dot; for example, product 12 and UOM 3 give "12.3".
            sHash = lProductID & "." & lUOMID
            Dim typProdUOM As cls_ProdAltUOM
            If IsNothing(Me._hstUOM(sHash)) Then
                typProdUOM = clsProdAltUOM.GetProdAltUOM(typConnection, -1, lProductID, lUOMID)
                Me._hstUOM(sHash) = typProdUOM

            Else
                typProdUOM = CType(Me._hstUOM(sHash), cls_ProdAltUOM)
            End If

            ' If an exception is caught, the function ends without a Return and yields 0, the
            ' default Long.
            Return typProdUOM.ID

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)

        End Try

    End Function
#End Region 'ProductAlternateUOM

#Region "GetProductType"
    Public Shared Function GetProductType(ByVal lProductTypeID As Long _
                                        , ByVal typConnection As clsConnectionVars) As ManageParameters.cls_Param
        Dim typProductType As New ManageParameters.cls_Param
        Try
            Dim sHash As String = ""
            ' The Long converts implicitly to its decimal text, so type 5 is stored under "5".
            sHash = lProductTypeID
            If IsNothing(_hstProductType(sHash)) Then
                typProductType = typConnection.prmParameters.GetParamClass("PRODUCT_TYPE", lProductTypeID)
                _hstProductType(sHash) = typProductType
            Else
                typProductType = CType(_hstProductType(sHash), ManageParameters.cls_Param)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProductType
    End Function
#End Region

#Region "GetProductType_FromProduct"
    Public Shared Function GetProductType_FromProduct(ByVal lProductID As Long _
                                                    , ByVal typConnection As clsConnectionVars) As ManageParameters.cls_Param
        Dim typProductType As New ManageParameters.cls_Param
        Try
            Dim sHash As String = ""
            sHash = lProductID
            If IsNothing(_hstProductType_byProduct(sHash)) Then
                ' Loads the product to read its ProductTypeID, then resolves that ID as a
                ' PRODUCT_TYPE parameter. The result is cached per product ID, apart from the
                ' per-type cache.
                Dim typProduct As cls_Product = clsProduct.GetProduct(typConnection, lProductID, False, True)
                typProductType = typConnection.prmParameters.GetParamClass("PRODUCT_TYPE", typProduct.ProductTypeID)
                _hstProductType_byProduct(sHash) = typProductType
            Else
                typProductType = CType(_hstProductType_byProduct(sHash), ManageParameters.cls_Param)
            End If

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typProductType
    End Function
#End Region

End Class
