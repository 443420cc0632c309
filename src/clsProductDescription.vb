''' <summary>
''' Loads and saves the single ProductDescription record of a product, holding the description type,
''' file type, file contents and SEO title and description. GetProductDescription builds a SELECT by
''' ProductID and fills a cls_ProductDescription from the first row. SaveProductDescription inserts
''' or updates that record depending on its ID and then saves the product's website links through
''' clsProductWebsite. Errors are reported through typConnection.chlHandler.Err_Handler.
''' </summary>
Public Class clsProductDescription
    ''' <summary>
    ''' Returns Nothing on a connector error or an exception. When no row matches, it returns the
    ''' new object unfilled, so callers must tell "no description" apart from "error".
    ''' </summary>
    Public Shared Function GetProductDescription(ByVal lProductID As Long, ByVal typConnection As clsConnectionVars) As cls_ProductDescription
        Dim typProductDescription As New cls_ProductDescription
        Try
            Dim sSQL As String = ""

            sSQL = " SELECT [ID] "
            sSQL &= " , [ProductDescriptionTypeID] "
            sSQL &= " , [FileTypeEnum] "
            sSQL &= " , [FileContents] "
            sSQL &= " , [SEOTitle] "
            sSQL &= " , [SEODescription] "
            sSQL &= " FROM [ProductDescription] "
            sSQL &= " WHERE [ProductID] = " & lProductID
            Dim dtsDataset As DataSet = typConnection.dbcConnector.GetDataSet(sSQL)
            ' DatasetIsEmpty gives -1 for a connector failure, 0 when rows exist and 1 when there
            ' are none.
            Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsDataset)
                Case -1
                    typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException(), MsgBoxStyle.Critical)
                    Return Nothing
                Case 0
                    ' Only the first row is read. If a product has several description rows, the
                    ' rest are ignored.
                    Dim drow As DataRow = dtsDataset.Tables(0).Rows(0)
                    typProductDescription.ID = CType(drow("ID"), Long)
                    ' ProductID is not selected by the query, so it is taken from the argument,
                    ' which the WHERE clause already guarantees matches.
                    typProductDescription.ProductID = lProductID
                    typProductDescription.ProductDescriptionTypeID = CType(drow("ProductDescriptionTypeID"), Long)
                    typProductDescription.FileTypeEnum = CType(drow("FileTypeEnum"), Long)
                    ' ToString maps DBNull to an empty string, so NULL text columns load as "".
                    typProductDescription.FileContents = drow("FileContents").ToString
                    typProductDescription.SEOTitle = drow("SEOTitle").ToString
                    typProductDescription.SEODescription = drow("SEODescription").ToString
                    drow = Nothing
                Case 1
                    'nothing
            End Select
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return Nothing
        End Try
        Return typProductDescription
    End Function
    ''' <summary>
    ''' Chooses INSERT when ID is 0 and UPDATE by ID otherwise. The text fields are passed through
    ''' Str2SQL, and the numeric fields are appended directly.
    ''' </summary>
    Public Shared Function SaveProductDescription(ByVal typProductDescription As cls_ProductDescription, ByVal typConnection As clsConnectionVars) As Boolean
        Try
            Dim sSQL As String = ""

            If typProductDescription.ID = 0 Then
                sSQL = " INSERT INTO [ProductDescription] "
                sSQL &= " ([ProductID] "
                sSQL &= " , [ProductDescriptionTypeID] "
                sSQL &= " , [FileTypeEnum] "
                sSQL &= " , [FileContents] "
                sSQL &= " , [SEOTitle] "
                sSQL &= " , [SEODescription]) "
                sSQL &= " VALUES ( "
                sSQL &= typProductDescription.ProductID & ", "
                sSQL &= typProductDescription.ProductDescriptionTypeID & ", "
                sSQL &= typProductDescription.FileTypeEnum & ", "
                sSQL &= typConnection.dbcConnector.Str2SQL(typProductDescription.FileContents) & ", "
                sSQL &= typConnection.dbcConnector.Str2SQL(typProductDescription.SEOTitle) & ", "
                sSQL &= typConnection.dbcConnector.Str2SQL(typProductDescription.SEODescription) & " )"
            Else
                ' ProductID is rewritten as well, so an update can move the description to another
                ' product.
                sSQL = "UPDATE [ProductDescription] "
                sSQL &= "SET [ProductID] = " & typProductDescription.ProductID
                sSQL &= " , [ProductDescriptionTypeID] = " & typProductDescription.ProductDescriptionTypeID
                sSQL &= " , [FileTypeEnum] = " & typProductDescription.FileTypeEnum
                sSQL &= " , [FileContents] = " & typConnection.dbcConnector.Str2SQL(typProductDescription.FileContents)
                sSQL &= " , [SEOTitle] = " & typConnection.dbcConnector.Str2SQL(typProductDescription.SEOTitle)
                sSQL &= " , [SEODEscription] = " & typConnection.dbcConnector.Str2SQL(typProductDescription.SEODescription)
                sSQL &= " WHERE ID = " & typProductDescription.ID
            End If

            ' Runs the statement through ExecTransaction rather than ExecSQL. Its result is the
            ' value returned below.
            Dim blnSaveProductDescriptionSuccessful As Boolean = typConnection.dbcConnector.ExecTransaction(sSQL)

            ' Website links are saved even when the description save failed, and their outcome
            ' does not change the returned value.
            clsProductWebsite.SaveProductWebsitesForProduct(typProductDescription.ProductID, typProductDescription.ProductWebsites, typConnection)
            Return blnSaveProductDescriptionSuccessful
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
            Return False
        End Try
    End Function

End Class
