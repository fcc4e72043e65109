' Requires implementers to expose a readable and writable integer SortOrder property.
Namespace Support
Public Interface ISortable
    Property SortOrder As Integer
End Interface
End Namespace
