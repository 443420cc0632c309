''' <summary>
''' Value of RMS_Transfers.Descendants: how a completed transfer carries the records below it.
''' A detached transfer writes -1 (AllDescendants); a child row is written as NoDescendant, and
''' SameLocAsParent moves only the children at the parent's old location.
''' </summary>
Public Enum eRMS_TransferComplete
    AllDescendants = -1
    NoDescendant = 0
    SameLocAsParent = 1
End Enum
