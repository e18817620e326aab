''' <summary>
''' Example host and plug-in: loads each plug-in assembly named on the command line, or else its own
''' file, into the menu of a form.
''' </summary>
<PlugInEntry(Name:="Example", Icon:="Green")>
Public Class Example
    <STAThread>
    Public Shared Sub Main(Args As String())
        Dim Menu As New MenuStrip
        Dim HostForm As New Form With {.Text = "PlugIn Example"}
        HostForm.Controls.Add(Menu)
        HostForm.MainMenuStrip = Menu
        If Args.Length = 0 Then Args = {GetType(Example).Assembly.Location}
        For Each AssemblyPath In Args
            PlugInEntry.LoadPlugIn(Menu, AssemblyPath)
        Next
        Application.Run(HostForm)
    End Sub

    <PlugInCommand(Name:="Say Hello", Icon:="Orange")>
    Public Shared Sub SayHello(Target As Form)
        Target.Text = "Hello from the plug-in"
    End Sub

    <PlugInCommand(Name:="Blue", Path:="\Colour", Icon:="Blue")>
    Public Shared Sub Blue(Target As Form)
        Target.BackColor = Drawing.Color.LightBlue
    End Sub

    <PlugInCommand(Name:="Yellow", Path:="\Colour", Icon:="Yellow")>
    Public Shared Sub Yellow(Target As Form)
        Target.BackColor = Drawing.Color.LightYellow
    End Sub

    ''' <summary>
    ''' A 16 by 16 square of the colour that the icon name names.
    ''' </summary>
    <Icon>
    Public Shared Function LoadIcon(Name As String) As Drawing.Image
        If String.IsNullOrEmpty(Name) Then Return Nothing
        Dim Image As New Drawing.Bitmap(16, 16)
        Using Graphics = Drawing.Graphics.FromImage(Image)
            Graphics.Clear(Drawing.Color.FromName(Name))
        End Using
        Return Image
    End Function
End Class
