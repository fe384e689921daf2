Namespace kVData
''' <summary>
''' Anode/filter materials of a coefficient set, with the same members and values as the meter
''' connector's kVCoefficientSet.AnodeFilterID. The member names are the text in licence files.
''' </summary>
Public Enum AnodeFilterID
    Unknown
    Mo
    Rh
    W
    Al
    Ag
    Pd
    Cu
End Enum
End Namespace
