''' <summary>
''' The files pane: the recent files (extd.addrecent's list) and the files of the current folder;
''' a double click opens a file in its tab.
''' </summary>
Public Class filesP
    Inherits DebItem
    Private WithEvents tv As New TreeView With {.Dock = DockStyle.Fill}
    Private folder As String = String.Empty
    Public Sub New()
        Controls.Add(tv)
    End Sub
    Public Sub newDir(ByVal dir As String)
        folder = dir
    End Sub
    ''' <summary>
    ''' Lists the files again; skipped while noupd is set (a compile has temporary files out).
    ''' </summary>
    Public Overrides Sub upd()
        If noupd Then Return
        tv.BeginUpdate()
        tv.Nodes.Clear()
        Dim r As TreeNode = tv.Nodes.Add("recent")
        ' The separator MExtData.addrecent joins the list with.
        For Each f As String In CStr(extd.getmy("recent")).Split(New String() {"<unreadable>"}, StringSplitOptions.RemoveEmptyEntries)
            r.Nodes.Add(f, IO.Path.GetFileName(f))
        Next
        Dim dir As String = If(folder > String.Empty, folder, extd.dir)
        If IO.Directory.Exists(dir) Then
            r = tv.Nodes.Add(dir)
            For Each f As String In IO.Directory.GetFiles(dir)
                r.Nodes.Add(f, IO.Path.GetFileName(f))
            Next
        End If
        tv.ExpandAll()
        tv.EndUpdate()
    End Sub
    Private Sub opennode(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles tv.NodeMouseDoubleClick
        If IO.File.Exists(e.Node.Name) Then mdbg.selectFile(e.Node.Name, String.Empty)
    End Sub
End Class
