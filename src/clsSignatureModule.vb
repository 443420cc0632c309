''' <summary>
''' Caches, once per process, whether the signature module is installed, plus a switch saying
''' whether to use it. The first read of SignatureModuleInstalled runs InitialiseSignatureModule.
''' That loads the SIGNATURE_MODULE default values and compares USE_SIGNATURE_MODULE with the Yes
''' value; later reads return the cached flag and ignore the connection passed in.
''' UseSignatureModule returns the stored switch only while the module counts as installed.
''' </summary>
Public Class clsSignatureModule

    Private Shared _typSignatureModule As clsDefaultValueVar
    Private Shared _bSignatureModuleInitialised As Boolean = False
    Private Shared _bUseSignatureModule As Boolean = False
    Private Shared _bSignatureModuleInstalled As Boolean = False

    Private Shared Sub InitialiseSignatureModule(ByVal typConnection As DBStructure.clsConnectionVars)
        Try
            ' Once initialisation has succeeded, it is skipped. If it throws, the flag stays False
            ' and the next read tries again.
            If _bSignatureModuleInitialised Then Exit Sub

            _typSignatureModule = New clsDefaultValueVar(typConnection, "SIGNATURE_MODULE")

            ' Both sides go through Val, so the setting and the Yes value are compared as numbers
            ' rather than as text.
            _bSignatureModuleInstalled = Val(_typSignatureModule.GetValue("USE_SIGNATURE_MODULE", clsDefaultValueVar.EnumReturnValue.DefaultValue)) = Val(clsYesNoVar.GetValue(typConnection, DBConnector.YesNoType.Yes, CType(6, ManageParameters.ReturnTypes)))

            _bSignatureModuleInitialised = True
        Catch ex As Exception
            typConnection.chlHandler.Err_Handler(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)
        End Try
    End Sub

    Public Shared Property UseSignatureModule(ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Get
            If SignatureModuleInstalled(typConnection) Then
                Return _bUseSignatureModule
            Else
                Return False
            End If
        End Get
        Set(ByVal bValue As Boolean)
            ' The setter stores the value without checking installation. Only the getter applies
            ' that check.
            _bUseSignatureModule = bValue
        End Set
    End Property

    Public Shared ReadOnly Property SignatureModuleInstalled(ByVal typConnection As DBStructure.clsConnectionVars) As Boolean
        Get
            If Not _bSignatureModuleInitialised Then
                InitialiseSignatureModule(typConnection)
            End If

            Return _bSignatureModuleInstalled
        End Get
    End Property

End Class

Public Class cls_SignatureImage

    Public ID As Long
    Public ImageContent As Image = Nothing
    Public ReferenceID As Long
    Public ReferenceTypeEnum As EnumSignatureImageReferenceType
    Public InvoiceID As Long

    Public Function Clone() As cls_SignatureImage
        Return DirectCast(Me.MemberwiseClone, cls_SignatureImage)
    End Function

End Class
