''' <summary>
''' Attribute with no members, applied only as a marker.
''' </summary>
Public Class UserDisplayInvisibleAttribute
    Inherits Attribute

End Class
