Option Explicit On

''' <summary>
''' Category ids; Undefined is no category.
''' </summary>
Public Enum enumEcologicalCategoryId
    Undefined = 0
End Enum
