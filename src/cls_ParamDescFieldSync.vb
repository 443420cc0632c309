' Marks the inherited class as the sync mapping for the ParamDescField table, and adds no members.
Imports icsSync
<cls_Sync.Table("ParamDescField")>
Public Class cls_ParamDescFieldSync
    Inherits ManageParameters.clsParamDescField
End Class
