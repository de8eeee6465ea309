''' <summary>
''' Sealed, data-free marker attribute that can be applied only to methods.
''' </summary>
<AttributeUsage(AttributeTargets.Method)> _
Public NotInheritable Class SoftKillAttribute
    Inherits Attribute
End Class
