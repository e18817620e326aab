''' <summary>
''' The plug-in that the tests load: this test assembly itself.
''' </summary>
<PlugInEntry(Name:="Test Plug-In", Icon:="entry")>
Public Class TestPlugIn
    ''' <summary>
    ''' Root takes an extra parameter, so clicking it shows how a command's arguments are filled
    ''' beyond the form; the click test expects Extra to be Nothing.
    ''' </summary>
    <PlugInCommand(Name:="Root")>
    Public Shared Sub Root(Target As Form, Extra As Object)
        Target.Text = "Root " & (Extra Is Nothing)
    End Sub

    ''' <summary>
    ''' The leading, doubled and trailing backslashes here and the bare "Tools" in Find are expected
    ''' to lead to the same single Tools submenu, with Edit nested under an Edit submenu.
    ''' </summary>
    <PlugInCommand(Name:="Edit", Path:="\Tools\\Edit\", Icon:="edit")>
    Public Shared Sub Edit(Target As Form)
    End Sub

    <PlugInCommand(Name:="Find", Path:="Tools")>
    Public Shared Sub Find(Target As Form)
    End Sub

    ''' <summary>
    ''' Hidden is private and NotMarked has no attribute, so neither is counted among the three
    ''' loaded commands.
    ''' </summary>
    <PlugInCommand(Name:="Hidden")>
    Private Shared Sub Hidden(Target As Form)
    End Sub

    Public Shared Sub NotMarked(Target As Form)
    End Sub

    <Icon>
    Public Shared Function LoadIcon(Name As String) As Drawing.Image
        If Name = "" Then Return Nothing
        ' The bitmap's Tag keeps the requested name, so tests can check which icon reached which
        ' menu item.
        Return New Drawing.Bitmap(1, 1) With {.Tag = Name}
    End Function
End Class

Public Class PlugInTests
    Private Shared ReadOnly AssemblyPath As String = GetType(TestPlugIn).Assembly.Location

    Private Shared Function Host(Path As String, ByRef Count As Integer) As MenuStrip
        Dim Menu As New MenuStrip
        Dim HostForm As New Form
        ' Putting the menu on a form lets a clicked command find that form through FindForm.
        HostForm.Controls.Add(Menu)
        Count = PlugInEntry.LoadPlugIn(Menu, Path)
        Return Menu
    End Function

    Private Shared Function Items(Parent As ToolStripMenuItem, Text As String) As ToolStripMenuItem()
        ' All matches are returned, not just the first, so tests can assert that exactly one item
        ' exists.
        Return Parent.DropDownItems.Cast(Of ToolStripMenuItem).Where(Function(i) i.Text = Text).ToArray
    End Function

    Private Shared Function Top(Path As String) As ToolStripMenuItem
        ' The literal 0 goes to the ByRef count, which throws the loaded count away.
        Return DirectCast(Host(Path, 0).Items(0), ToolStripMenuItem)
    End Function

    ''' <summary>
    ''' Pair is public because GetMethod without binding flags finds only public methods.
    ''' </summary>
    Public Shared Function Pair(A As Object, B As Object) As String
        Return A & "|" & (B Is Nothing)
    End Function

    <Fact>
    Public Sub LoadPlugInBuildsTheMenu()
        Dim Count As Integer
        Dim Menu = Host(AssemblyPath, Count)
        Assert.Equal(3, Count)
        Assert.Equal(1, Menu.Items.Count)
        Dim Tools = Items(Menu.Items(0), "Tools").Single
        Assert.Equal("Test Plug-In", Menu.Items(0).Text)
        Assert.Single(Items(Items(Tools, "Edit").Single, "Edit"))
        Assert.Single(Items(Tools, "Find"))
    End Sub

    <Fact>
    Public Sub IconsComeFromTheIconMethod()
        Dim PlugIn = Top(AssemblyPath)
        Assert.Equal("entry", PlugIn.Image.Tag)
        Assert.Equal("edit", Items(Items(Items(PlugIn, "Tools")(0), "Edit")(0), "Edit")(0).Image.Tag)
        Assert.Null(Items(PlugIn, "Root")(0).Image)
    End Sub

    <Fact>
    Public Sub ClickRunsTheCommandWithTheForm()
        Dim Menu = Host(AssemblyPath, 0)
        Items(Menu.Items(0), "Root")(0).PerformClick()
        Assert.Equal("Root True", Menu.FindForm.Text)
    End Sub

    <Fact>
    Public Sub InvokeFitsTheArguments()
        Dim Method = GetType(PlugInTests).GetMethod("Pair")
        ' With one argument, Pair's missing B is expected to be Nothing; with three, the extra
        ' value is dropped and B is 2.
        Assert.Equal("1|True", PlugInEntry.Invoke(New Object() {1}, Method))
        Assert.Equal("1|False", PlugInEntry.Invoke(New Object() {1, 2, 3}, Method))
    End Sub

    <Fact>
    Public Sub ToStringDescribes()
        Assert.Equal("PlugInEntry: P", New PlugInEntry With {.Name = "P"}.ToString)
        Assert.Equal("Name:=C; Path:\\Root", New PlugInCommand With {.Name = "C"}.ToString)
        Assert.Equal("Name:=C; Path:\\Root", New PlugInCommand With {.Name = "C", .Path = ""}.ToString)
        Assert.Equal("Name:=C; Path:\\\Tools", New PlugInCommand With {.Name = "C", .Path = "\Tools"}.ToString)
    End Sub

    <Fact>
    Public Sub LoadRules()
        Dim Count As Integer
        ' A path that does not exist is expected to add no menu and count no commands.
        Assert.Equal(0, Host(AssemblyPath & ".missing", Count).Items.Count)
        Assert.Equal(0, Count)
        ' Setting the current directory lets the bare file name below resolve to the test
        ' assembly.
        Environment.CurrentDirectory = IO.Path.GetDirectoryName(AssemblyPath)
        Dim PlugIn = Top(IO.Path.GetFileName(AssemblyPath))
        Assert.Single(Items(PlugIn, "Tools"))
        Assert.Single(Items(PlugIn, "Root"))
        Assert.Empty(Items(PlugIn, "Hidden"))
        ' Only Tools and Root sit directly under the plug-in's menu item.
        Assert.Equal(2, PlugIn.DropDownItems.Count)
    End Sub
End Class
