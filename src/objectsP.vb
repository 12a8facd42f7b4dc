''' <summary>
''' The objects pane: the objects of the last compile (extd.spinObject, under the file they belong
''' to) and the compiler's report. A double click on an object opens its file.
''' </summary>
Public Class objectsP
    Inherits DebItem
    Private WithEvents tv As New TreeView With {.Dock = DockStyle.Fill}
    Private ReadOnly tb As New TextBox With {.Dock = DockStyle.Bottom, .Height = 60, .Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical}
    Public Sub New()
        Controls.Add(tv)
        Controls.Add(tb)
    End Sub
    ''' <summary>
    ''' Clears the report; like updt it may be called from a compile thread.
    ''' </summary>
    Public Sub clr()
        ui(Sub() tb.Clear())
    End Sub
    ''' <summary>
    ''' Adds s to the report.
    ''' </summary>
    Public Sub updt(ByVal s As String)
        ui(Sub() tb.AppendText(s))
    End Sub
    ''' <summary>
    ''' Shows extd.spinObject's nodes (Name = file) under the current file.
    ''' </summary>
    Public Overrides Sub upd()
        ui(Sub()
               tv.Nodes.Clear()
               If extd.spinObject Is Nothing Then Return
               Dim r As TreeNode = tv.Nodes.Add(side(), IO.Path.GetFileName(side()))
               For Each n As TreeNode In extd.spinObject.Nodes
                   r.Nodes.Add(CType(n.Clone, TreeNode))
               Next
               tv.ExpandAll()
           End Sub)
    End Sub
    ''' <summary>
    ''' The file the objects belong to: the current tab's project or parent file, else its own.
    ''' </summary>
    Public Function side() As String
        Return If(mEditor.mdata.prj > String.Empty, mEditor.mdata.prj, mEditor.mdata.fn)
    End Function
    Private Sub ui(ByVal a As MethodInvoker)
        If InvokeRequired Then BeginInvoke(a) Else a()
    End Sub
    Private Sub opennode(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles tv.NodeMouseDoubleClick
        If IO.File.Exists(e.Node.Name) Then mdbg.selectFile(e.Node.Name, side())
    End Sub
End Class
