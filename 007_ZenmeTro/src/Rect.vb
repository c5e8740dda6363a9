''' <summary>
''' Rectangle given by its four integer edges, in declaration order.
''' </summary>
Public Structure Rect
    Public left As Integer
    Public top As Integer
    Public right As Integer
    Public bottom As Integer
End Structure
