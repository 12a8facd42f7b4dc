Namespace Global.vpwidget
    ''' <summary>
    ''' The device's data: its channels, the eight packet slots and a ring of sample rows. A row
    ''' holds the longs of the variable block, then one long for each other slot in use.
    ''' </summary>
    Public Class datac
        Public myd As compilerC
        Public ch As chlist
        Public array(7) As ExtData.extArray
        ''' <summary>
        ''' The ring of samples: maxInts longs, a row of intspacket longs per sample, the newest
        ''' starting at nowintidx.
        ''' </summary>
        Public vals() As Integer = New Integer(0) {}
        Public nowintidx As Integer
        Public intspacket As Integer = 1
        Public maxInts As Integer = 1
        Public Const rows As Integer = 20000
        Private _numCh As Integer

        Public Sub New(ByVal c As compilerC)
            myd = c
            ch = New chlist(Me)
            For i As Integer = 0 To 7
                array(i) = New ExtData.extArray(c)
            Next
        End Sub

        ''' <summary>
        ''' The channels. Reading one past the end adds an unnamed channel there, so a data
        ''' file's channels can be named in turn.
        ''' </summary>
        Public Class chlist
            Inherits List(Of extch)
            Private dat As datac
            Public Sub New(ByVal owner As datac)
                dat = owner
            End Sub
            Default Public Shadows Property Item(ByVal i As Integer) As extch
                Get
                    While Count <= i
                        Add(New extch(dat, "ch" & Count) With {.boffset = Count})
                    End While
                    Return MyBase.Item(i)
                End Get
                Set(ByVal value As extch)
                    MyBase.Item(i) = value
                End Set
            End Property
        End Class
        ''' <summary>
        ''' Channels in use. More channels than a row holds, as a data file read without a
        ''' configuration gives, widen the rows to one long each and empty the ring.
        ''' </summary>
        Public Property numCh As Integer
            Get
                Return Math.Min(_numCh, ch.Count)
            End Get
            Set(ByVal value As Integer)
                _numCh = value
                If value > intspacket Then sizerows(value)
            End Set
        End Property

        ''' <summary>
        ''' Sizes the rows from the slots and the variable block and gives each slot after the
        ''' variables its long in the row. Called once a configuration is in.
        ''' </summary>
        Public Sub initData()
            Dim n As Integer = Math.Max(myd.cfg.varlen \ 4, numCh)
            Dim k As Integer = 0
            For Each a As ExtData.extArray In array
                If a.len > 0 AndAlso a.type <> 1 Then a.boffset = k : k += 1
            Next
            sizerows(Math.Max(1, n + k))
            nowintidx = 0
            numCh = ch.Count
        End Sub
        ''' <summary>
        ''' Makes the rows n longs wide and the ring empty.
        ''' </summary>
        Private Sub sizerows(ByVal n As Integer)
            intspacket = n
            maxInts = n * rows
            ReDim vals(maxInts + intspacket)
        End Sub
        ''' <summary>
        ''' Moves to the next row of the ring and starts it as a copy of the last one.
        ''' </summary>
        Public Sub nextrow()
            Dim n As Integer = nowintidx + intspacket
            If n + intspacket > maxInts Then n = 0
            System.Array.Copy(vals, nowintidx, vals, n, intspacket)
            nowintidx = n
        End Sub
        ''' <summary>
        ''' The channel named n (case ignored, an index such as name[2] allowed). When it is not
        ''' there, throws a vpex if asked, else gives Nothing.
        ''' </summary>
        Public Function lookup(ByVal n As String, ByVal throwit As Boolean) As extch
            Dim i As Integer = lookupInt(n)
            If i > -1 Then Return ch(i)
            If throwit Then Throw New vpex("no variable named " & n, "lookup")
            Return Nothing
        End Function
        Public Function lookupInt(ByVal n As String) As Integer
            If n Is Nothing Then Return -1
            n = n.Trim
            For i As Integer = 0 To ch.Count - 1
                If String.Compare(ch(i).name, n, True) = 0 Then Return i
            Next
            Return -1
        End Function
    End Class
End Namespace
