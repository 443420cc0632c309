' Holds one cost record linking a consignment to a manifest, plus derived revenue, weight and
' apportionment values, and flattens dictionaries of these records into a DataView. ToDataView
' builds its columns from the class's public fields by reflection, so each field added here
' becomes a column automatically.
Imports DBConnector
Imports Pricing

Public Class cls_TMS_ManifestConsignmentCost
    Public ID As Long
    Public ManifestID As Long
    Public ConsignmentID As Long
    Public Cost As Double
    Public [Override] As Integer
    Public DateUpdated As Date

    Public ManifestRevenue As Decimal
    Public _SubcontractorCost As Double
    Public _ConsignmentRevenue As Double
    Public _ConsignmentChargeWeight As Double
    Public _ConsignmentTotalCosts As Double
    Public _Valid As Long
    Public _Status As String
    Public _AllItemsManifested As YesNoType = YesNoType.No
    Public _ItemsChargeWeight As Decimal
    Public _ConsignmentWeight As Decimal
    Public _ManifestNumber As String = ""
    ' WT-I-54 start
    Public _ApportionPercent As Decimal
    Public _ConsignmentLegCost As Decimal
    Public _ManifestTotalConsignmentRevenue As Decimal
    Public _ManifestApportionPercent As Decimal
    ' WT-I-54 end

    ' WT-734
    Public Shared Function ToDataView(dicManifestCost As Dictionary(Of Long, List(Of cls_TMS_ManifestConsignmentCost))) As DataView
        Try
            Dim dvResult As DataView
            Dim dt As New DataTable("Table")
            Dim dr As DataRow
            Dim fldArray() As System.Reflection.FieldInfo = Nothing

            ' GetFields with no arguments returns the public fields, so every field above,
            ' including the underscore-prefixed ones, becomes a column typed as its field.
            fldArray = GetType(cls_TMS_ManifestConsignmentCost).GetFields()
            For Each fld As System.Reflection.FieldInfo In fldArray
                dt.Columns.Add(fld.Name, fld.FieldType)
            Next

            ' Dictionary keys are not written out; rows follow key enumeration order, then list
            ' order, so an empty dictionary yields an empty view that still has all columns.
            For Each key In dicManifestCost.Keys

                For Each item In dicManifestCost(key)
                    dr = dt.NewRow

                    For Each fld As System.Reflection.FieldInfo In fldArray
                        dr(fld.Name) = fld.GetValue(item)
                    Next
                    dt.Rows.Add(dr)
                Next
            Next

            ' The default view is unsorted and unfiltered.
            dvResult = dt.DefaultView

            Return dvResult
        Catch ex As Exception
            Throw
        End Try
        ' Any exception, including a Nothing dictionary, is passed on to the caller.
        Return Nothing
    End Function
End Class
