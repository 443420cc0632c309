''' <summary>
''' Works out how many days in advance a batch must be planned for each product group, and the label
''' that explains which rule set that figure. The constructor reads four day counts from the
''' PRODUCTION_PLANNING defaults and seven labels from TRANSLATIONS, and the Get and Describe
''' methods then only read that stored state. The overloads that take a group code map the code to
''' one figure. The overloads that take a batch inspect its category flags and let the QA test
''' interval win when it is longer. DescribeAdvanceDays for a batch calls GetAdvanceDays to choose
''' its suffix, so both must keep the same flag precedence.
''' </summary>
Public Class clsBatchPlanAdvanceDays
  ''' <summary>
  ''' Shared by all instances and created only by the first constructor call, so later instances
  ''' reuse it even when they are given a different connection.
  ''' </summary>
  Private Shared _typProdPlanDefaults As clsDefaultValueVar
  'BSS-2417 - replaced all references to days ahead with advance days
  Private _iNumPWAdvanceDays As Integer 'BSS-517
  Private _iNumBLAdvanceDays As Integer 'BSS-517
  Private _iNumWIPAdvanceDays As Integer 'BSS-517
  Private _iNumFPAdvanceDays As Integer
  Private _sFinishedGoods As String
  Private _sRawMaterials As String
  Private _sPackaging As String
  Private _sPrePacks As String
  Private _sBlend As String
  Private _sPreWeigh As String
  Private _sQATestInterval As String
  ''' <summary>
  ''' Shared fallback used when a configured count is zero and for unmatched groups. Setting
  ''' DefaultAdvanceDays before construction changes what later constructors store, but it does not
  ''' change counts that are already stored.
  ''' </summary>
  Private Shared _iDefaultAdvanceDays As Integer = 0

  Public Sub New(ByVal typConnection As clsConnectionVars)
    Try
      If _typProdPlanDefaults Is Nothing Then
        _typProdPlanDefaults = New clsDefaultValueVar(typConnection, "PRODUCTION_PLANNING")
      End If

      ' Val turns blank or non-numeric text into 0, which the next line replaces with the shared
      ' default. For example, "3" gives 3, while "" gives the default, which is 0 unless it was
      ' set earlier.
      PWAdvanceDays = Val(_typProdPlanDefaults.GetValue("PW_ADVANCE_DAYS", clsDefaultValueVar.EnumReturnValue.DefaultValue))
      If PWAdvanceDays = 0 Then PWAdvanceDays = _iDefaultAdvanceDays

      BLAdvanceDays = Val(_typProdPlanDefaults.GetValue("BL_ADVANCE_DAYS", clsDefaultValueVar.EnumReturnValue.DefaultValue))
      If BLAdvanceDays = 0 Then BLAdvanceDays = _iDefaultAdvanceDays

      FPAdvanceDays = CInt(Val(_typProdPlanDefaults.GetValue("FP_ADVANCE_DAYS", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
      If FPAdvanceDays = 0 Then FPAdvanceDays = _iDefaultAdvanceDays

      WIPAdvanceDays = CInt(Val(_typProdPlanDefaults.GetValue("WIP_ADVANCE_DAYS", clsDefaultValueVar.EnumReturnValue.DefaultValue)))
      If WIPAdvanceDays = 0 Then WIPAdvanceDays = _iDefaultAdvanceDays

      ' Each label is looked up in TRANSLATIONS by its English text, and an empty result keeps the
      ' English text.
      _sFinishedGoods = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Finished Goods")
      If _sFinishedGoods = "" Then _sFinishedGoods = "Finished Goods"

      _sRawMaterials = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Raw Materials")
      If _sRawMaterials = "" Then _sRawMaterials = "Raw Materials"

      _sPackaging = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Packaging materials")
      If _sPackaging = "" Then _sPackaging = "Packaging materials"

      _sPrePacks = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Pre Packaged items")
      If _sPrePacks = "" Then _sPrePacks = "Pre Packaged items"

      _sBlend = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Blends")
      If _sBlend = "" Then _sBlend = "Blends"

      _sPreWeigh = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Pre-Weighs")
      If _sPreWeigh = "" Then _sPreWeigh = "Pre-Weighs"

      _sQATestInterval = typConnection.prmParameters.GetParamID("TRANSLATIONS", ManageParameters.SearchParam_Types.Code, "Quality Assurance test interval")
      If _sQATestInterval = "" Then _sQATestInterval = "Quality Assurance test interval"

    Catch ex As Exception
      ' A failure is reported and construction ends here, leaving any counts and labels not yet
      ' read at 0 or Nothing.
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try
  End Sub

  Public Property PWAdvanceDays() As Integer
    Get
      Return _iNumPWAdvanceDays
    End Get
    Private Set(ByVal Value As Integer)
      _iNumPWAdvanceDays = Value
    End Set
  End Property

  Public Property BLAdvanceDays() As Integer
    Get
      Return _iNumBLAdvanceDays
    End Get
    Private Set(ByVal Value As Integer)
      _iNumBLAdvanceDays = Value
    End Set
  End Property

  ''' <summary>
  ''' Unlike the other three counts, this one has a public setter, so callers can change it after
  ''' construction.
  ''' </summary>
  Public Property WIPAdvanceDays() As Integer
    Get
      Return _iNumWIPAdvanceDays
    End Get
    Set(ByVal Value As Integer)
      _iNumWIPAdvanceDays = Value
    End Set
  End Property

  Public Property FPAdvanceDays() As Integer
    Get
      Return _iNumFPAdvanceDays
    End Get
    Private Set(ByVal Value As Integer)
      _iNumFPAdvanceDays = Value
    End Set
  End Property

  ' BREF-6948, BREF-7330 ‘Default Days Ahead’ now changed to Default Advance Days
  Public Property DefaultAdvanceDays() As Integer
    Get
      Return _iDefaultAdvanceDays
    End Get
    Set(ByVal Value As Integer)
      ' The backing field is shared, so setting this through any instance changes the fallback for
      ' every instance.
      _iDefaultAdvanceDays = Value
    End Set
  End Property

  ' BREF-6948, BREF-7330 ‘Default Days Ahead’ now changed to Default Advance Days
  Public Function GetAdvanceDays(ByVal sProductGroupCode As String, ByVal typConnection As clsConnectionVars) As Integer

    ' Codes that match no case keep this default. Codes are trimmed and upper-cased first, so " fg
    ' " matches FG.
    Dim iAdvanceDays As Integer = DefaultAdvanceDays
    Try
      Select Case sProductGroupCode.Trim.ToUpper
        Case "PW"
          iAdvanceDays = PWAdvanceDays
        Case "BL"
          iAdvanceDays = BLAdvanceDays
        Case "FG"
          iAdvanceDays = FPAdvanceDays
        Case "WIP"
          iAdvanceDays = WIPAdvanceDays
      End Select

    Catch ex As Exception
      ' A Nothing code throws on Trim and is handled here, so the default is returned.
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try
    Return iAdvanceDays
  End Function

  Public Function DescribeAdvanceDays(ByVal sProductGroupCode As String, ByVal typConnection As clsConnectionVars) As String

    Dim sAdvanceDesc As String = ""
    Try
      ' Uses the same code mapping as GetAdvanceDays, except that an unmatched code returns an
      ' empty string. WIP reports the pre-pack label.
      Select Case sProductGroupCode.Trim.ToUpper
        Case "PW"
          sAdvanceDesc = _sPreWeigh
        Case "BL"
          sAdvanceDesc = _sBlend
        Case "FG"
          sAdvanceDesc = _sFinishedGoods
        Case "WIP"
          sAdvanceDesc = _sPrePacks
      End Select

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try

    Return sAdvanceDesc

  End Function

  Public Function GetAdvanceDays(ByRef typBatchPlanAdvDays As clsMasterBatchPlanning.clsBatchesToPlan, ByVal typConnection As clsConnectionVars) As Integer

    ' A batch with none of the category flags set gets this default.
    Dim iBatchAdvanceDays As Integer = DefaultAdvanceDays

    Try
      If typBatchPlanAdvDays.bIsFinishedGoods Then
        ' Math.Max lets the QA test interval win when it is longer: FP 2 with QA 5 gives 5, and FP
        ' 4 with QA 1 gives 4.
        iBatchAdvanceDays = Math.Max(FPAdvanceDays, typBatchPlanAdvDays.iQATestInterval)
      ElseIf typBatchPlanAdvDays.bIsRawMaterial Then
        ' Raw materials and packaging have no configured count, so their result is the QA interval
        ' clamped at 0.
        iBatchAdvanceDays = Math.Max(0, typBatchPlanAdvDays.iQATestInterval)
      ElseIf typBatchPlanAdvDays.bIsPackaging Then
        iBatchAdvanceDays = Math.Max(0, typBatchPlanAdvDays.iQATestInterval)
      ElseIf typBatchPlanAdvDays.bIsPrePack Then
        'BSS-5199 - Quality Assurance test interval overrides Advance Days
        iBatchAdvanceDays = Math.Max(WIPAdvanceDays, typBatchPlanAdvDays.iQATestInterval)
      End If

      ' This check runs independently of the chain above, so a blend or pre-weigh flag overrides
      ' any category chosen there.
      If typBatchPlanAdvDays.bIsBlend Then
        'BSS-5199 - Quality Assurance test interval overrides Advance Days
        iBatchAdvanceDays = Math.Max(BLAdvanceDays, typBatchPlanAdvDays.iQATestInterval)
      ElseIf typBatchPlanAdvDays.bIsPreWeigh Then
        'BSS-5199 - Quality Assurance test interval overrides Advance Days
        iBatchAdvanceDays = Math.Max(PWAdvanceDays, typBatchPlanAdvDays.iQATestInterval)
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try

    Return iBatchAdvanceDays
  End Function

  Public Function DescribeAdvanceDays(ByRef typBatchPlanAdvDays As clsMasterBatchPlanning.clsBatchesToPlan, ByVal typConnection As clsConnectionVars) As String

    Dim sAdvanceDesc As String = ""

    Try
      ' Follows the same precedence as the batch GetAdvanceDays, so the label matches the rule
      ' that chose the day count.
      If typBatchPlanAdvDays.bIsFinishedGoods Then
        sAdvanceDesc = _sFinishedGoods
      ElseIf typBatchPlanAdvDays.bIsRawMaterial Then
        sAdvanceDesc = _sRawMaterials
      ElseIf typBatchPlanAdvDays.bIsPackaging Then
        sAdvanceDesc = _sPackaging
      ElseIf typBatchPlanAdvDays.bIsPrePack Then
        sAdvanceDesc = _sPrePacks
      End If

      If typBatchPlanAdvDays.bIsBlend Then
        sAdvanceDesc = _sBlend
      ElseIf typBatchPlanAdvDays.bIsPreWeigh Then
        sAdvanceDesc = _sPreWeigh
      End If

      ' Appends the QA label when the QA interval equals the computed days, meaning the interval
      ' decided the result. For FG with FP 2 and QA 5, the result is 5 and equals QA, so the QA
      ' label is added. With QA 1 the result is 2, which does not equal 1, so "Despatch
      ' preparation" is added instead. A raw material with QA 0 also matches, because Max(0,0) is
      ' 0.
      If typBatchPlanAdvDays.iQATestInterval = GetAdvanceDays(typBatchPlanAdvDays, typConnection) Then
        sAdvanceDesc = sAdvanceDesc & " " & _sQATestInterval
      Else
        If typBatchPlanAdvDays.bIsFinishedGoods Then sAdvanceDesc = sAdvanceDesc & " Despatch preparation"
      End If

    Catch ex As Exception
      typConnection.chlHandler.Err_Handler(Reflection.MethodBase.GetCurrentMethod.Name, ex, MsgBoxStyle.Critical)

    End Try

    Return sAdvanceDesc
  End Function

End Class
