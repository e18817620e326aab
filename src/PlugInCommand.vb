''' <summary>
''' Menu Commands
''' </summary>
<AttributeUsage(AttributeTargets.Method, AllowMultiple:=False, Inherited:=True)> _
Public Class PlugInCommand
    Inherits Attribute

    ''' <summary>
    ''' Command Name
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' Command path
    ''' </summary>
    Public Property Path As String = "\"

    ''' <summary>
    ''' Command icon
    ''' </summary>
    Public Property Icon As String = ""

    ''' <summary>
    ''' Set only by Initialize. Invoke has no method to call until the loader sets it.
    ''' </summary>
    Private Method As Reflection.MethodInfo

    ''' <summary>
    ''' Help get what the instance is
    ''' </summary>
    Public Overrides Function ToString() As String
        ' An empty path or "\" means the command sits directly under the plug-in menu.
        If Not String.IsNullOrEmpty(Me.Path) AndAlso Not String.Equals("\", Me.Path) Then
            Return String.Format("Name:={0}; Path:\\{1}", Me.Name, Me.Path)
        End If
        Return String.Format("Name:={0}; Path:\\Root", Me.Name)
    End Function

    ''' <summary>
    ''' Invoke the command.
    ''' </summary>
    ''' <param name="Target">The target of command, typically a form.</param>
    Public Function Invoke(Target As Form) As Object
        ' The form goes in as the first argument, and any further parameters receive Nothing.
        Return PlugInEntry.Invoke(New Object() {Target}, Me.Method)
    End Function

    ''' <summary>
    ''' Initialize the method of the command.  Used by plugin loader.
    ''' </summary>
    Friend Function Initialize(Method As Reflection.MethodInfo) As PlugInCommand
        Me.Method = Method
        Return Me
    End Function
End Class
