''' <summary>
''' Builds the export file settings for one export type from the EXPORT_FILE_INFO parameter whose
''' code is that type's code: TextField1 gives the filename, Description the path, and FlagField1 =
''' 1 turns on the save-as dialog. When no parameter matches (ID below 1) the default object comes
''' back, with its dialog flag True; an exception is reported and the object is returned as filled
''' so far.
''' </summary>
Public Class clsExportFileInfo

#Region " Class Methods "
    Public Shared Function GetExportFileInfo(ByVal eType As EnumEmailAndExportType, ByVal typConnection As clsConnectionVars) As cls_ExportFileInfo
        Dim clsExportFileInfoInstance As New cls_ExportFileInfo

        Try
            'Try to Set the Template Data.
            Dim prmParam As ManageParameters.cls_Param = typConnection.prmParameters.GetParamClass("EXPORT_FILE_INFO", ManageParameters.SearchParam_SortByTypes.Code, clsEmailAndExportTypeVar.GetValue(eType, typConnection, ManageParameters.ReturnTypes.Code))
            If prmParam.ID < 1 Then
                Return clsExportFileInfoInstance
            End If

            clsExportFileInfoInstance.Export_Type = eType
            clsExportFileInfoInstance.Filename = prmParam.TextField1
            clsExportFileInfoInstance.Path = prmParam.Description
            clsExportFileInfoInstance.ShowSaveAsDialog = prmParam.FlagField1 = 1

        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try

        Return clsExportFileInfoInstance
    End Function
#End Region

End Class
