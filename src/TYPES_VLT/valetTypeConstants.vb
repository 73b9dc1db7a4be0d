' Declares two enumerations whose members take implicit values counting up from zero.
Namespace TYPES_VLT
Public Enum ColTypeEnum
    IsNull
    IsDate
    IsCode
    IsDesc
    IsCube
End Enum
Public Enum ColTypeTimeEnum
    ''' <summary>
    ''' None is zero, so an unassigned ColTypeTimeEnum reads as None.
    ''' </summary>
    None
    Month
    Year
    Day
End Enum
End Namespace
