''' <summary>
''' Which FlagField of a FREIGHT_TYPE parameter row (cls_Param.FlagField(n)) holds a setting; flag 1
''' is ArrivalCreated.
''' </summary>
Public Enum e_ParamFreightTypeParameterFlags
    RETURNNEEDED = 2
End Enum
