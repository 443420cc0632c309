' Holds one package: its database columns, its list of package lines, and underscore-prefixed
' codes and descriptions filled from joined queries. The package sheet printer reads PalletNo,
' Barcode, IncludeSlipSheet and PackageLines from it. Clone shallow-copies every field, then swaps
' in a new list of cloned lines, so changing lines on the copy leaves the original's lines
' untouched.
Imports DBConnector

Public Class cls_WMS_Package
    ' Database columns
    Public ID As Long
    Public PalletNo As String = ""
    Public Barcode As String = ""
    Public PalletTypeID As Long
    Public PackageTypeID As Long
    Public PrincipalID As Long
    Public BinLocationID As Long
    Public PackageNumberID As Long
    Public DateEntered As Date
    Public EnteredByID As Long
    Public WarehouseID As Long
    Public IsDespatched As YesNoType = YesNoType.No
    Public IsReserved As YesNoType = YesNoType.No
    Public ProductID As Long
    Public InStocktake As YesNoType = YesNoType.No
    Public IsPrinted As YesNoType = YesNoType.No
    Public StoreReceiverID As Long
    Public IsChildPackage As Integer
    ''' <summary>
    ''' A package that never sets this keeps the default value 0, which is Undefined.
    ''' </summary>
    Public PackageTypeEnum As enumPackageType
    Public IncludeSlipSheet As YesNoType = YesNoType.No
    Public NotForStorageFlag As YesNoType = YesNoType.No

    ' Header table
    Public PackageLines As New List(Of cls_WMS_PackageLine)

    ' Internal/external fields.....prepared from database query joins
    Public _BinLocationCode As String = ""
    Public _BinLocationDesc As String = ""
    Public _PalletTypeCode As String = ""
    Public _PalletTypeDesc As String = ""
    Public _PackageTypeCode As String = ""
    Public _PackageTypeDesc As String = ""
    Public _PackageTypeUOMID As Long

    Public Function Clone(typConnection As Object) As cls_WMS_Package

        ' If MemberwiseClone succeeds, this blank instance is replaced. If the copy throws, the
        ' error is reported and this empty package is returned instead.
        Dim clonePackage As New cls_WMS_Package

        Try
            ' Copy all of the non-object fields
            clonePackage = MemberwiseClone()

            ' Copy each object record 
            clonePackage.PackageLines = New List(Of cls_WMS_PackageLine)()
            For pl As Integer = 0 To PackageLines.Count - 1
                clonePackage.PackageLines.Add(PackageLines.Item(pl).Clone())
            Next

        Catch ex As Exception
            ' typConnection is typed Object, so chlHandler is resolved late-bound at run time.
            typConnection.chlHandler.Err_Handler(Reflection.MethodInfo.GetCurrentMethod().Name, ex)

        End Try

        Return clonePackage

    End Function

    Public Enum enumPackageType
        Undefined = 0
        Carton = 1
        MixedCarton = 2
        StoreReadyPallet = 3
        FloorReadyPallet = 4
    End Enum
End Class
