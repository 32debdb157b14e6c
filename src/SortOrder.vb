''' <summary>
''' Names the two sort directions, Ascending as 0 and Descending as 1.
''' </summary>
Public Enum SortOrder As Integer
    Ascending = 0
    Descending = 1
End Enum
