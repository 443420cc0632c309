' Loads the sub-licence options from the Param rows whose Param is 'ICS_SUB_LICENSING' and returns
' each as a cls_ICSSublicenseInfo holding a licence mode, code, description and user limit. Code
' and Description come from Param_ML in the handler's current language, falling back to Param when
' no translation row exists.
Imports CentralHandlerLibrary

Public Class clsSubLicensing

#Region "Class"

	Public Class cls_ICSSublicenseInfo
		Public LicenseMode As ICS_Enums.ICSLicensingMode
		Public Code As String
		Public Description As String
		Public MaxUsers As Long
	End Class

#End Region

#Region "Functions"

	''' <summary>
	''' Returns active rows with NumField1 above zero, ordered by NumField1. An empty or failed
	''' query gives an empty list, and an exception partway through keeps the items already added.
	''' </summary>
	Public Shared Function GetSubLicenseUserLimits(ByVal typConnection As clsConnectionVars) As List(Of cls_ICSSublicenseInfo)
		Dim lResults As New List(Of cls_ICSSublicenseInfo)

		Try
			Dim dtsParams As DataSet
			Dim sSQL As String = ""

			sSQL = " SELECT  "
			sSQL &= " P.[ID] "
			sSQL &= " ,ISNULL(PML.[Code],P.[Code]) AS [Code] "
			sSQL &= " ,ISNULL(PML.[Description],P.[Description]) AS [Description] "
			sSQL &= " ,P.[NumField1] "
			sSQL &= " ,P.[NumField2] "
			sSQL &= " ,P.[Active] "
			sSQL &= " FROM [Param] P "
			sSQL &= " LEFT JOIN [Param_ML] PML ON PML.ParamID = P.ID AND PML.LanguageID = " & typConnection.chlHandler.Language.CurrentLanguageID
			sSQL &= " WHERE P.[Param] = 'ICS_SUB_LICENSING' "
			sSQL &= "    AND P.[Active] = 1 AND P.[NumField1] > 0 "
			sSQL &= " ORDER BY P.[NumField1] "

			dtsParams = typConnection.dbcConnector.GetDataSet(sSQL)
			Select Case typConnection.dbcConnector.DatasetIsEmpty(dtsParams)
				Case DBConnector.TrueFalseErrorType.False
					For Each drwSubLicense As DataRowView In dtsParams.Tables(0).DefaultView
						Dim tmpSubLicence As New cls_ICSSublicenseInfo
						Dim iICSLicenseMode As ICS_Enums.ICSLicensingMode = Nothing
						Dim lMaxUsers As Long = Nothing

						' NumField1 becomes the licensing mode and NumField2 the user limit.
						iICSLicenseMode = drwSubLicense.Item("NumField1")
						lMaxUsers = drwSubLicense.Item("NumField2")

						' A negative limit is stored as 0, so NumField2 = -5 gives MaxUsers 0.
						If lMaxUsers < 0 Then
							lMaxUsers = 0
						End If

						tmpSubLicence.LicenseMode = iICSLicenseMode
						tmpSubLicence.Code = drwSubLicense.Item("Code")
						tmpSubLicence.Description = drwSubLicense.Item("Description")
						tmpSubLicence.MaxUsers = lMaxUsers

						lResults.Add(tmpSubLicence)
					Next

				Case DBConnector.TrueFalseErrorType.True
					' dataset empty - do nothing
				Case DBConnector.TrueFalseErrorType.Error
					' Manage Error
					typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, typConnection.dbcConnector.GetErrorException, MsgBoxStyle.Critical)
			End Select
			dtsParams = Nothing

		Catch ex As Exception
			typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod().Name, ex, MsgBoxStyle.Critical)
		End Try

		Return lResults
	End Function
#End Region

End Class
