''' <summary>
''' Icon Image Loader
''' </summary>
<AttributeUsage(AttributeTargets.Method, AllowMultiple:=False, Inherited:=True)> _
Public Class Icon
    Inherits Attribute
End Class
