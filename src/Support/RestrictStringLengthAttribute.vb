Namespace Support
''' <summary>
''' Marks a string property with the column length it is stored in. Nothing reads it back.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public NotInheritable Class RestrictStringLengthAttribute
    Inherits Attribute

    Public Sub New(length As Integer)
    End Sub
End Class
End Namespace
