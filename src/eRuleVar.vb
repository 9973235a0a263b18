''' <summary>
''' Names for the indices of DataClass.RuleVar.
''' </summary>
Public Enum eRuleVar
    ''' <summary>RoadType your engineers can build.</summary>
    PermanentRoadType = 32
End Enum
