''' <summary>
''' Plugin components: files that add widget types, loaded from the plugins folder.
''' </summary>
Public Class Plugins
    Private Shared menu As ToolStripDropDownButton
    ''' <summary>
    ''' Adds a component given to the program: it is copied into the plugins folder, where the
    ''' views load it.
    ''' </summary>
    Public Shared Sub addNewComp(ByVal path As String)
        IO.Directory.CreateDirectory(extd.plugindir)
        IO.File.Copy(path, IO.Path.Combine(extd.plugindir, IO.Path.GetFileName(path)), True)
    End Sub
    ''' <summary>
    ''' Lists the loaded components and the widget types each adds on the main window's tool strip.
    ''' </summary>
    Public Shared Sub addmenu()
        If Globals.mfvp Is Nothing Then Return
        If menu IsNot Nothing Then menu.Dispose() : menu = Nothing
        Dim own As Reflection.Assembly = GetType(Plugins).Assembly
        Dim comps As New Dictionary(Of String, List(Of String))
        For Each kv In widgetl
            If kv.Value.Assembly Is own Then Continue For
            Dim n As String = kv.Value.Assembly.GetName.Name
            If Not comps.ContainsKey(n) Then comps(n) = New List(Of String)
            comps(n).Add(kv.Key)
        Next
        If comps.Count = 0 Then Return
        menu = New ToolStripDropDownButton("Plugins")
        For Each kv In comps
            menu.DropDownItems.Add(kv.Key & ": " & joinc(kv.Value, ", "))
        Next
        Globals.mfvp.tools.Items.Add(menu)
    End Sub
End Class
