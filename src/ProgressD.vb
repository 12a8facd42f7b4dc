Imports System.Threading
Imports vpwidget

''' <summary>
''' Runs a long job (connect, scan ports, upload) on a worker thread while a dialog shows its
''' progress. Cancel sets extd.stresult to 1, which the jobs check to stop. When the job ends,
''' st.ongoodui (set by the job itself) and then the caller's finish get the result: 1 for
''' success, 0 for failure; ongoodui may change it.
''' </summary>
Public Class ProgressD
    Inherits Form
    Public Delegate Sub resD(ByRef res As Integer)
    ''' <summary>
    ''' What the running job leaves for the end of the run.
    ''' </summary>
    Public Class state
        Public ongoodui As resD
    End Class
    Public Shared st As New state
    Private Shared cur As ProgressD
    Private lab As New Label With {.Dock = DockStyle.Top, .Height = 40}
    Private bar As New ProgressBar With {.Dock = DockStyle.Top, .Maximum = 100}
    Private WithEvents cancelb As New Button With {.Text = "Cancel", .Dock = DockStyle.Bottom}
    Private WithEvents tim As New System.Windows.Forms.Timer With {.Interval = 100}
    Private started As Integer
    Private span As Integer
    Private explicit As Boolean
    Private result As Integer = -1

    ''' <summary>
    ''' Shows the dialog over owner and runs work; span (ms) paces the bar while the job gives no
    ''' progress of its own. Returns the result.
    ''' </summary>
    Public Shared Function run(ByVal owner As Control, ByVal title As String, ByVal span As Integer, ByVal work As Func(Of Boolean), ByVal text As String, ByVal finish As resD) As Integer
        st.ongoodui = Nothing
        extd.stresult = 0
        Dim p As New ProgressD
        p.Text = title
        p.lab.Text = If(text, String.Empty)
        p.span = Math.Max(span, 1)
        cur = p
        Dim th As New Thread(Sub()
                                 Dim ok As Boolean
                                 Try
                                     ok = work()
                                 Catch ex As Exception
                                     Tracer(title & ": " & ex.Message, 1)
                                 End Try
                                 p.result = If(ok, 1, 0)
                             End Sub) With {.IsBackground = True, .Name = title}
        p.started = Environment.TickCount
        th.Start()
        If owner Is Nothing OrElse Not owner.Visible Then
            th.Join()
        Else
            p.ShowDialog(owner)
        End If
        th.Join()
        cur = Nothing
        Dim res As Integer = p.result
        p.Dispose()
        Try
            If st.ongoodui IsNot Nothing Then st.ongoodui(res)
            If finish IsNot Nothing Then finish(res)
        Catch ex As Exception
            ' An end handler that fails is traced; the job's result stands.
            Tracer(title & " end: " & ex.Message, 1)
        End Try
        Return res
    End Function

    ''' <summary>
    ''' From the job: shows text (Nothing keeps it) and moves the bar; a negative stepv sets the
    ''' bar to -stepv percent, a positive one adds to it.
    ''' </summary>
    Public Shared Sub upd(ByVal text As String, ByVal stepv As Integer)
        Dim p As ProgressD = cur
        If p Is Nothing OrElse Not p.IsHandleCreated Then Return
        p.BeginInvoke(Sub()
                          p.explicit = True
                          If text IsNot Nothing Then p.lab.Text = text
                          p.bar.Value = If(stepv < 0, Math.Min(100, -stepv), (p.bar.Value + stepv) Mod 101)
                      End Sub)
    End Sub

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(360, 100)
        ControlBox = False
        Controls.Add(cancelb)
        Controls.Add(bar)
        Controls.Add(lab)
    End Sub
    Private Sub tick(ByVal sender As Object, ByVal e As EventArgs) Handles tim.Tick
        If result >= 0 Then tim.Stop() : Close() : Return
        If Not explicit Then bar.Value = Math.Min(100, (Environment.TickCount - started) * 100 \ span)
    End Sub
    Private Sub onshown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        tim.Start()
    End Sub
    Private Sub cancel(ByVal sender As Object, ByVal e As EventArgs) Handles cancelb.Click
        extd.stresult = 1
        lab.Text = "Cancelling..."
    End Sub
End Class
