''' <summary>
''' Loads a plug-in assembly from disk and builds a menu for it through reflection. LoadPlugIn takes
''' the first type marked with this attribute and collects that type's methods marked PlugInCommand,
''' plus the first method marked Icon if there is one. It adds one top-level item named after the
''' entry, and AddCommand nests each command under submenus built from its backslash-separated Path.
''' A command's Invoke and every icon lookup go through the shared Invoke helper, which calls
''' methods with no instance.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)> _
Public Class PlugInEntry
    Inherits Attribute

    ''' <summary>
    ''' Entry name
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' icon name
    ''' </summary>
    Public Property Icon As String = ""

    ''' <summary>
    ''' a string that presents this plugin information.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("PlugInEntry: {0}", Me.Name)
    End Function

    ''' <summary>
    ''' Load plugin into the given menu strip of the app, from given assembly file.
    ''' </summary>
    ''' <param name="Menu">The target menu strip of the APP</param>
    ''' <param name="AssemblyPath">The file system path to the assembly file.</param>
    Public Shared Function LoadPlugIn(Menu As MenuStrip, AssemblyPath As String) As Integer
        ' A missing file is not an error: it returns zero and leaves the menu unchanged.
        If Not FileIO.FileSystem.FileExists(AssemblyPath) Then
            Return 0
        End If
        ' Assembly.LoadFile needs an absolute path, so a relative one is resolved first.
        AssemblyPath = FileIO.FileSystem.GetFileInfo(AssemblyPath).FullName
        Dim Assembly = Reflection.Assembly.LoadFile(AssemblyPath)
        Dim Type_PlugInEntry = GetType(PlugInEntry)
        Dim Type_PlugInCommand = GetType(PlugInCommand)
        Dim Type_Icon = GetType(Icon)

        Dim TypeList = From [Module] As Reflection.TypeInfo In Assembly.DefinedTypes
                       Let attributes = [Module].GetCustomAttributes(Type_PlugInEntry, False)
                       Where attributes.Count = 1
                       Select New KeyValuePair(Of PlugInEntry, Reflection.TypeInfo)(attributes(0), [Module])
        ' First throws when no type carries PlugInEntry; if several types do, only the first is
        ' used.
        Dim PlugInModule = TypeList.First

        ' Initialize binds each attribute to its method so Invoke can call it later. The
        ' descending sort by Path sets the order in which submenus are created, e.g. "\Tools"
        ' before "\Edit".
        Dim CommandList = From Method As Reflection.MethodInfo In PlugInModule.Value.GetMethods
                          Let attributes = Method.GetCustomAttributes(Type_PlugInCommand, False)
                          Where attributes.Count = 1
                          Let Command = DirectCast(attributes(0), PlugInCommand).Initialize(Method)
                          Select Command Order By Command.Path Descending
        Dim IconMethods = From Method As Reflection.MethodInfo In PlugInModule.Value.GetMethods
                          Where 1 = Method.GetCustomAttributes(Type_Icon, False).Count
                          Select Method
        Dim IconMethod As Reflection.MethodInfo = Nothing
        If IconMethods.Count > 0 Then
            IconMethod = IconMethods.First
        End If

        Dim HostMenu As New ToolStripMenuItem
        HostMenu.Text = PlugInModule.Key.Name
        If Not IconMethod Is Nothing Then
            ' The icon method receives the entry's Icon string, and its result becomes the image;
            ' the same method serves every command.
            HostMenu.Image = Invoke(New Object() {PlugInModule.Key.Icon}, IconMethod)
        End If
        Menu.Items.Add(HostMenu)

        Dim Commands As PlugInCommand() = CommandList.ToArray
        Dim AppForm = Menu.FindForm
        For i As Integer = 0 To Commands.Length - 1
            Dim Command = Commands(i)
            ' Empty segments are dropped, so "\Tools\Export" gives {"Tools","Export"}, while the
            ' default "\" gives an empty path and places the command directly under the host item.
            Dim CommandMenu = AddCommand(HostMenu, Command.Path.Split("\".ToCharArray).Where(Function(s) Not String.IsNullOrEmpty(s)).ToArray, Command.Name, 0)
            If Not IconMethod Is Nothing Then
                CommandMenu.Image = Invoke(New Object() {Command.Icon}, IconMethod)
            End If
            ' The handler captures this iteration's Command and the form found once before the
            ' loop.
            AddHandler CommandMenu.Click, Sub()
                                              Command.Invoke(AppForm)
                                          End Sub
        Next

        Return Commands.Count
    End Function

    Private Shared Function AddCommand(MenuRoot As ToolStripMenuItem, Path As String(), Name As String, p As Integer) As ToolStripMenuItem
        Dim AddMenu = Function(sName As String) As ToolStripMenuItem
                          Dim Menu As New ToolStripMenuItem
                          Menu.Text = sName
                          MenuRoot.DropDownItems.Add(Menu)
                          Return Menu
                      End Function
        ' Once every path segment is consumed, the command's own item is added as the leaf.
        If p = Path.Count Then
            Return AddMenu(Name)
        End If
        ' An existing child whose text matches exactly is reused, so commands sharing a path
        ' prefix share submenus.
        Dim SubItems = (From menuItem As ToolStripMenuItem In (From menuItem As Object In MenuRoot.DropDownItems.Cast(Of Object)
                                                               Select DirectCast(menuItem, ToolStripMenuItem))
                        Where String.Equals(menuItem.Text, Path(p))
                        Select menuItem).ToArray
        Dim SubItem As ToolStripMenuItem
        If SubItems.Count = 0 Then
            SubItem = AddMenu(Path(p))
        Else
            SubItem = SubItems.First
        End If
        Return AddCommand(SubItem, Path, Name, p + 1)
    End Function

    ''' <summary>
    ''' Fits the arguments to the method's parameter count: missing trailing ones become Nothing and
    ''' extras are dropped. For example, {Form} passed to a two-parameter method becomes {Form,
    ''' Nothing}, and passed to a parameterless method becomes an empty array.
    ''' </summary>
    Public Shared Function Invoke(Parameters As Object(), Method As Reflection.MethodInfo) As Object
        Dim ParameterCount As Integer = Method.GetParameters.Length
        Dim Arguments As Object()
        If Parameters.Length < ParameterCount Then
            ReDim Arguments(ParameterCount - 1)
            Parameters.CopyTo(Arguments, 0)
        Else
            If Parameters.Length > ParameterCount Then
                ReDim Arguments(ParameterCount - 1)
                Array.ConstrainedCopy(Parameters, 0, Arguments, 0, ParameterCount)
            Else
                Arguments = Parameters
            End If
        End If
        ' Passing Nothing as the target means only Shared methods can be called.
        Return Method.Invoke(Nothing, Arguments)
    End Function
End Class
