' Three classes live here: a grid-backed name/value editor, a console-output handler and a
' fixed-size image buffer. Properties keeps rows of name, value and type in table l. Callers fill
' it through cfg or addnv, then call done to bind it to grid dg. Editing a typed row swaps in a
' dialog result, and both that path and plain cell edits raise save; the cfg getter turns the rows
' back into lines. propImage pins a 240x200 RGB byte buffer, describes it in a pinned IplImage
' header whose address intptr returns, and free releases both.
Imports System.Runtime.InteropServices
Imports vpwidget.globals
Partial Public Class Properties
    Inherits UserControl

    ''' <summary>
    ''' Columns are read by position: 0 is the name, 1 the value, 2 the type.
    ''' </summary>
    Public l As New DataTable
    Public Event save(ByVal p As Properties)
    Public nam, types As String
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        l.Columns.Add(colname)
        l.Columns.Add(value)
        l.Columns.Add([ctype])
    End Sub
    Public Sub clear()
        dg.DataSource = Nothing
        l.Clear()
    End Sub
    ''' <summary>
    ''' A name already present only has its value replaced and its type kept; otherwise a new row is
    ''' appended.
    ''' </summary>
    Public Sub addnv(ByVal n As String, ByVal v As String, Optional ByVal t As String = Nothing)
        For i As Integer = 0 To l.Rows.Count - 1
            If l.Rows(i)(0).ToString = n Then
                l.Rows(i)(1) = v
                Return
            End If
        Next
        l.Rows.Add(n, v, t)
    End Sub
    ''' <summary>
    ''' Run after filling l. Columns 0 and 2 are read-only, so only the value can be typed into.
    ''' </summary>
    Public Sub done()
        Tracer("row : " & l.Rows.Count, 0)
        dg.DataSource = l
        Tracer("column : " & dg.ColumnCount, 0)
        dg.Columns(0).ReadOnly = True
        dg.Columns(2).ReadOnly = True
        Dim h As DataGridViewColumnHeaderCell() = New DataGridViewColumnHeaderCell(1) {New DataGridViewColumnHeaderCell(), New DataGridViewColumnHeaderCell()}

        h(0).Value = colname
        h(1).Value = value
        dg.Columns(0).HeaderCell = h(0)
        dg.Columns(1).HeaderCell = h(1)


    End Sub
    ''' <summary>
    ''' For rows of a known type the new value comes from a toggle or chooser dialog and is written
    ''' straight into the row, then save is raised. Other types return here and are edited as plain
    ''' text. Any other exception is swallowed by the outer Try.
    ''' </summary>
    Private Sub cellchange(ByVal s As Object, ByVal e As DataGridViewCellCancelEventArgs) Handles dg.CellBeginEdit
        Try
            Dim curcell As DataGridViewCell = dg.CurrentCell
            Dim currow As Integer = curcell.RowIndex
            Dim r As DataRow = CType(dg.Rows(currow).DataBoundItem, DataRowView).Row
            Dim v As String = r.Item(1).ToString
            Select Case r.Item(2).ToString
                Case ctypeboolean
                    ' Empty counts as true, so an unset boolean becomes ctypebfalse on its first
                    ' click; any value other than ctypebtrue or empty becomes ctypebtrue.
                    If v = ctypebtrue Or v = String.Empty Then
                        v = ctypebfalse
                    Else
                        v = ctypebtrue
                    End If
                Case ctypefont
                    v = font2str(getfont(str2font(v)))
                Case ctypecolor
                    v = conv.color2str(getcolor(conv.str2color(v)))
                Case ctypetypew
                    v = gettypew(dg.Item(1, currow).Value.ToString())
                Case ctypefile
                    v = getFile(extd.visdir, v, filt, True)
                Case Else
                    Return
            End Select
            r.Item(1) = v

            Try
                RaiseEvent save(Me)

            Catch ex As Exception
                extd.errmsg(ex, err_cannotsavecfg, String.Empty)
            End Try
        Catch

        End Try
    End Sub
    Private Sub test(ByVal s As Object, ByVal e As DataGridViewCellEventArgs) Handles dg.CellValueChanged
        Try
            RaiseEvent save(Me)
        Catch ex As Exception
            extd.errmsg(ex, err_cannotsavecfg, String.Empty)
        End Try
    End Sub
    Public Property cfg As List(Of String)
        Get
            Dim l As New List(Of String)
            For i As Integer = 0 To Me.l.Rows.Count - 1
                ' Any non-empty string compares greater than String.Empty, so rows with an empty
                ' value are left out of the output.
                If Me.l.Rows(i).Item(1).ToString > String.Empty Then
                    l.Add(Me.l.Rows(i).Item(0).ToString & keyvalsep & Me.l.Rows(i).Item(1).ToString)
                End If
            Next
            Return l
        End Get
        Set(ByVal value As List(Of String))
            Dim a() As String
            Dim s, ss, n As String
            ' types lists entries split by cfgsep, each a name optionally followed by keyvalsep
            ' and a type. For each entry the last matching line in value wins, and an unmatched
            ' name gets an empty value. An entry "size" with no separator gives a.Length = 1 and
            ' an empty type.
            For Each key As String In types.Split(cfgsep)
                a = key.Split(keyvalsep)
                n = String.Empty
                For Each ig As String In value
                    s = Nothing
                    ss = d.cfg.parsenamevalue(ig, s)
                    If ss = a(0) Then n = s
                Next
                addnv(a(0), n, If(a.Length = 1, String.Empty, a(1)))
            Next
        End Set
    End Property

    Private Sub dg_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dg.DataError

    End Sub
End Class

Public Class propgccHandler
    Inherits dosHandler
    Public Sub New(ByVal o As Object)
        MyBase.New(o)
    End Sub
    ''' <summary>
    ''' Resolves s against the working directory of obj, cast to cPropGCC.
    ''' </summary>
    Protected Function getf(ByVal s As String) As String
        Return pcmb(CType(obj, cPropGCC).workingdir, s)
    End Function
    ''' <summary>
    ''' Lines from the process's error stream go to upd exactly as console text does.
    ''' </summary>
    Public Overrides Sub err(ByVal sender As Object, ByVal e As System.Diagnostics.DataReceivedEventArgs)
        upd(e.Data)
    End Sub
    Public Overrides Sub console(ByVal s As String)
        upd(s)
    End Sub

End Class

Public Class propImage
    Dim ti As IplImage
    Public Structure rowdata
        Structure coldata
            Public ci, cq, i, q, l, s, pd As Integer
            Public r, g, b As Byte
        End Structure
        Public bi, bq As Integer
        Public cold() As coldata
    End Structure
    Public ihandle, dhandle As GCHandle
    Public width, height As Integer
    ''' <summary>
    ''' 240*200*3 = 144000 bytes, the size the header declares.
    ''' </summary>
    Public id As Byte() = New Byte(240 * 200 * 3) {}
    Public rowd(200) As rowdata
    Public hascol, hashsv As Boolean

    Public bm_bytes As BitmapBytesRGB24
    Public bm As Drawing.Bitmap
    Public Sub New()
        bm = New Drawing.Bitmap(240, 200)

        For i As Integer = 0 To 199
            ReDim rowd(i).cold(240)
        Next

        bm_bytes = New BitmapBytesRGB24(bm)

        ' Pinning keeps the buffer's address fixed, so the pointer stored in ti stays valid while
        ' native code uses it.
        dhandle = GCHandle.Alloc(id, GCHandleType.Pinned)

        ti.align = 4
        ti.channelSeq = 1
        ti.colorModel = 1
        ti.depth = 8
        ti.height = 200
        ti.imagedata = dhandle.AddrOfPinnedObject()
        ti.imageDataOrigin = dhandle.AddrOfPinnedObject()
        ti.imageSize = 144000
        ti.nChannels = 3
        ti.nSize = 112
        ti.width = 240
        ' 240 pixels * 3 bytes = 720 bytes per row, and 720 * 200 rows gives the 144000 in
        ' imageSize.
        ti.widthStep = 720

        ' ti is set field by field without New, so it is a value type; Alloc pins a boxed copy,
        ' and later changes to ti do not reach the address intptr returns.
        ihandle = GCHandle.Alloc(ti, GCHandleType.Pinned)
    End Sub
    Public Function getval(ByVal X As Integer, ByVal y As Integer) As String
        ' Without colour data only the r byte is reported, as Y.
        If Not hascol Then Return String.Format("Y : {0}", rowd(y).cold(X).r)
        Return String.Format("RGB : {0} {1} {2}", rowd(y).cold(X).r, rowd(y).cold(X).g, rowd(y).cold(X).b)
    End Function
    Public Function intptr() As IntPtr
        Return ihandle.AddrOfPinnedObject
    End Function
    ''' <summary>
    ''' After this the address from intptr is no longer valid.
    ''' </summary>
    Public Sub free()
        ihandle.Free()
        dhandle.Free()
    End Sub
End Class
