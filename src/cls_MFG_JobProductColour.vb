' Holds plain data records for manufacturing job product colours and their product substitutions,
' with no behaviour of their own. A cls_MFG_JobProductColour record carries a job's current colour
' and material, the target values in its _ChangeTo fields, and the per-product substitutions in
' _lstJobProductSubstitutions. Each clsJobProductSubstitution pairs a current product with its
' ChangeTo product, and two flags mark a substitute that was not found or stock that is
' insufficient.
Imports DBConnector

Public Class cls_MFG_JobProductColour
	Public ID As Long
	Public JobID As Long
	Public ProductColourObjectID As Long
	Public ProductMaterialID As Long = 0
       ''' <summary>
       ''' IsAllMaterials and AutoSubstituteOnChangeOfColour are Int32 flags rather than Booleans,
       ''' and both start at 0, one by initialiser and one by default.
       ''' </summary>
       Public IsAllMaterials As Int32 = 0
	Public ProductColourID As Long = 0
	Public AutoSubstituteOnChangeOfColour As Int32
	Public LastUpdated As Date
	Public LastUserID As Long = 0
	Public Active As YesNoType = YesNoType.Yes

       ' *** Job Product Substitutions for Mfg Orders 
       Public _lstJobProductSubstitutions As List(Of clsJobProductSubstitution)

       ' *** Created 20241209: Changes
       Public _ChangeToProductColourID As Long = 0
       ''' <summary>
       ''' The substitution list above has no initialiser, so it stays Nothing until a caller
       ''' assigns a list.
       ''' </summary>
       Public _ChangeToProductMaterialID As Long = 0

   End Class

   ' *** Created 20241206: Class for Job Product Substitutions for Mfg Orders and Replenishments
   Public Class clsJobProductSubstitution
       Public JobID As Long = 0
       Public JobNumber As String = ""
       Public JobStatusID As Long = 0
       Public JobProcessID As Long = 0
       Public ProductID As Long = 0
       Public ProductCode As String = ""
       Public ProductDescription As String = ""
       Public ProductColourObjectID As Long = 0
       Public ProductMaterialID As Long = 0
       Public ProductColourID As Long = 0
       Public ChangeToProductID As Long = 0
       Public ChangeToProductCode As String = ""
       Public ChangeToProductDescription As String = ""
       Public ChangeToProductColourObjectID As Long = 0
       Public ChangeToProductMaterialID As Long = 0
       Public ChangeToProductColourID As Long = 0

       ' substitution control flags
       Public bSubstituteNotFound As Boolean = False
       Public bInsufficientStock As Boolean = False

   End Class
