' Resolves the pixel size, image format and compression ratio to use for a given document type,
' reading them from the parameters table and keeping them in shared state for later calls.
' GetDocumentImageSize first checks its per-type cache, then follows the parameter chain from
' document type to an IMAGE_SIZES row. If no row is found it falls back to a shared default size,
' then to fixed values. ConvertToImageSize turns an IMAGE_SIZES parameter into a cls_ImageSize,
' mapping its format reference through the IMAGE_FORMAT parameters.
Imports System.Drawing
Imports CentralHandlerLibrary
Imports ManageParameters

Public Class clsImageSize

    ''' <summary>
    ''' Loaded lazily from the IMAGE DEFAULT_SIZE value and then shared by every document type
    ''' without its own size; while no valid default ID exists it stays Nothing, so the lookup is
    ''' repeated on each such call.
    ''' </summary>
    Private Shared _typDefaultSize As cls_ImageSize 'holds the default size
    ''' <summary>
    ''' Keyed by the integer value of the document type; only types that have their own IMAGE_SIZES
    ''' row are stored here.
    ''' </summary>
    Private Shared _dicImageSize As New Dictionary(Of Integer, cls_ImageSize)

    Public Shared Function GetDocumentImageSize(ByVal eDocumentType As eImageDocType, ByVal typConnection As clsConnectionVars) As cls_ImageSize

        Dim typImageSize As New cls_ImageSize

        Try
            If _dicImageSize.ContainsKey(eDocumentType) Then Return _dicImageSize(eDocumentType)

            'get the size from the parameters table
            Dim lngImageType As Long = typConnection.prmParameters.GetParamID("IMAGE_DOCUMENT_TYPE", SearchParam_Types.NumField5, eDocumentType, SearchParam_SortByTypes.NumField6)
            ' The IMAGE_DOCUMENT_TYPE row whose NumField5 equals the document type gives an ID,
            ' and the IMAGE_SIZES row whose NumField4 holds that ID is the size; an ID of 0 means
            ' no such row.
            Dim typParamVar As cls_Param = typConnection.prmParameters.GetParamClass("IMAGE_SIZES", SearchParam_SortByTypes.NumField4, lngImageType)
            'get the default size
            If typParamVar.ID > 0 Then
                typImageSize = ConvertToImageSize(typParamVar, typConnection)
                _dicImageSize.Add(eDocumentType, typImageSize)
            Else
                If _typDefaultSize Is Nothing Then
                    'we need to import this variable inside functions because of the circular reference 
                    Dim typDefaultVar As New clsDefaultValueVar(typConnection, "IMAGE")
                    Dim lngDefID As Long = Val(typDefaultVar.GetValue("DEFAULT_SIZE", clsDefaultValueVar.EnumReturnValue.DefaultValue))
                    If lngDefID > 0 Then
                        _typDefaultSize = ConvertToImageSize(typConnection.prmParameters.GetParamClass("IMAGE_SIZES", lngDefID), typConnection)
                    End If
                End If

                If _typDefaultSize IsNot Nothing Then Return _typDefaultSize

                ' Fixed fallback, not cached: a type with no size row and no usable default always
                ' gets 1280 wide by 1024 high, JPEG, ratio 100.
                typImageSize.ImageHeight = 1024
                typImageSize.ImageWidth = 1280
                typImageSize.Format = Imaging.ImageFormat.Jpeg
                typImageSize.CompressionRatio = 100
            End If
        Catch ex As Exception
            ' After an error the caller still gets typImageSize as far as it was filled, which may
            ' be blank.
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typImageSize
    End Function

    Private Shared Function ConvertToImageSize(ByVal typParam As cls_Param, ByVal typConnection As clsConnectionVars) As cls_ImageSize
        Dim typImageSize As New cls_ImageSize
        Try
            typImageSize.ImageHeight = typParam.NumField2
            typImageSize.ImageWidth = typParam.NumField3
            ' The IMAGE_FORMAT row whose NumField1 equals this size's NumField4 supplies the ID,
            ' and that ID is matched against eImageFormat values; an ID with no matching case
            ' leaves Format as Nothing.
            Select Case CInt(typConnection.prmParameters.GetParamID("IMAGE_FORMAT", SearchParam_Types.NumField1, CStr(typParam.NumField4), SearchParam_SortByTypes.NumField4))
                Case eImageFormat.bmp
                    typImageSize.Format = Imaging.ImageFormat.Bmp
                Case eImageFormat.gif
                    typImageSize.Format = Imaging.ImageFormat.Gif
                Case eImageFormat.jpeg
                    typImageSize.Format = Imaging.ImageFormat.Jpeg
                Case eImageFormat.png
                    typImageSize.Format = Imaging.ImageFormat.Png
                Case eImageFormat.tiff
                    typImageSize.Format = Imaging.ImageFormat.Tiff
            End Select
            ' NumField2 to NumField5 of an IMAGE_SIZES row hold height, width, format reference
            ' and compression ratio, in that order.
            typImageSize.CompressionRatio = typParam.NumField5
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
        End Try
        Return typImageSize
    End Function
End Class

''' <summary>
''' Plain holder for one resolved image size, shared between the cache, the default and callers.
''' </summary>
Public Class cls_ImageSize
    Public ImageHeight As Integer 'holds the image height
    Public ImageWidth As Integer 'holds the image width
    Public Format As Imaging.ImageFormat 'holds the image format
    Public CompressionRatio As Integer 'holds the compression ratio
End Class
