' Marks the inherited class as the sync mapping for the ParamDescHeader table, and adds no
' members.
Imports icsSync
<cls_Sync.Table("ParamDescHeader")>
Public Class cls_ParamDescHeaderSync
    Inherits ManageParameters.clsParamDescHeader
End Class
