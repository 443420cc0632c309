' Caches unit-of-measure parameter records in two shared hashtables, one keyed by lower-cased code
' and one by UOM type, so repeat lookups skip the parameter store. Each GetClass checks its table
' and, on a miss, fetches through typConnection.prmParameters and stores the result. A hit returns
' the stored object itself.
Imports ManageParameters
Public Class clsUnitOfMeasure_Cached

    ''' <summary>
    ''' Keys here are lower-cased unit codes.
    ''' </summary>
    Private Shared _hstID As New Hashtable 'key is parameter id
    Private Shared _hstID_Type As New Hashtable 'key is type id

    Public Overloads Shared Function GetClass(ByVal sCode As String, typConnection As clsConnectionVars) As ManageParameters.cls_Param

        GetClass = New ManageParameters.cls_Param
		Try
			Dim strKey As String = ""

            ' Lower-casing makes "KG" and "kg" share one entry, while the fetch below still passes
            ' sCode unchanged.
            strKey = sCode.ToLower
            If IsNothing(_hstID.Item(strKey)) Then
                GetClass = typConnection.prmParameters.GetParamClass("UNIT_OF_MEASURE", ManageParameters.SearchParam_SortByTypes.Code, sCode)
                ' Later calls with the same code return this same instance.
                _hstID.Item(strKey) = GetClass
            Else
                GetClass = CType(_hstID.Item(strKey), ManageParameters.cls_Param)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

	''' <summary>
	''' Gets parameter class for uom with specific type.
	''' </summary>
	''' <param name="eType"></param>
	''' <param name="typConnection"></param>
	''' <returns></returns>
	Public Overloads Shared Function GetClass(ByVal eType As eUOMType, typConnection As clsConnectionVars) As ManageParameters.cls_Param

		GetClass = New ManageParameters.cls_Param

		Try
			If IsNothing(_hstID_Type.Item(eType)) Then
				' Val makes a non-numeric result 0, which the check below treats as not found.
				Dim lTypeID As Long = CLng(Val(typConnection.prmParameters.GetParamID("UOM_TYPE", ManageParameters.SearchParam_Types.NumField1, eType, ManageParameters.SearchParam_SortByTypes.NumField1)))
                ' Returns the empty cls_Param without caching, so the next call queries again.
                If lTypeID < 1 Then
                    Exit Function
                End If
                ' The unit is the one whose NumField1 holds the type's ID.
                GetClass = typConnection.prmParameters.GetParamClass("UNIT_OF_MEASURE", ManageParameters.SearchParam_SortByTypes.NumField1, lTypeID)
                _hstID_Type.Item(eType) = GetClass
            Else
                GetClass = CType(_hstID_Type.Item(eType), ManageParameters.cls_Param)
            End If
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, vbCritical)
        End Try

    End Function

End Class
