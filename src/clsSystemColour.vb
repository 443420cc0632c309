' Supplies the background colours used for browse (look-up) fields and for read-only fields.
' Errors are reported through the connection's handler.
Imports CommonLibrary

Public Class clsSystemColour

   Private Shared _clrBrowseField As System.Drawing.Color
   Private Shared _clrReadOnly As System.Drawing.Color

   Public Shared Function GetBrowseFieldColour(ByVal typConnection As clsConnectionVars) As System.Drawing.Color
      Try
         Dim sRGBCode As String = ""
         ' Order of precedence: the current user's colour preference, then the GRID_LOOK_UP_COLOUR
         ' system preference, then a fixed RGB string. GetColour turns whichever text is chosen
         ' into a Color.
         sRGBCode = clsUserPreferences.GetColourRGBCode(typConnection.chlHandler.UserID, typConnection)

         If sRGBCode.Length = 0 Then
            sRGBCode = typConnection.prmParameters.GetParamID("SYS_PREFERENCES", SearchParam_Types.Code, "GRID_LOOK_UP_COLOUR", SearchParam_SortByTypes.Description)
            If sRGBCode.Length = 0 Then sRGBCode = "RGB(248,248,255)"
         End If

         Return clsCommonFunctions.GetColour(sRGBCode, typConnection)

      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

   Public Shared Function GetReadonlyColour(ByVal typConnection As clsConnectionVars) As System.Drawing.Color
      Try
         ' Read-only fields always get this fixed colour; no preference is read.
         Return Drawing.Color.LightYellow
      Catch ex As Exception
         typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
      End Try
   End Function

End Class
