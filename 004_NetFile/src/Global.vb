' Shared codes of the NSFile parts.
Module [Global]
    ' ADO's edit-mode values: EditMode hands them out as an Integer.
    Public Enum MEditMode
        adEditNone = 0
        adEditInProgress = 1
        adEditAdd = 2
    End Enum
End Module

' Field type codes, as stored in the table definition (see the widths in file()).
Enum Tipus
    tgShort = 1
    tgSingle = 2
    tgDouble = 3
    tgInteger = 4
    tgCurrency = 6
    tgDoubleAS = 7
    tgIntegerH = 80
    tgIntegerHR = 85
End Enum

' Condition codes of FilterGetCondition.
Enum SignoFiltre
    tgMajorIgual = 1
    tgMenorIgual = 2
    tgIgual = 3
    tgMajor = 4
    tgMenor = 5
    tgLike = 6
    tgNoCoincide = 7
End Enum

Enum vDescription
    iMemo = 62
End Enum
