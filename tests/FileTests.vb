Imports System.IO

''' <summary>
''' Data files, pictures, configurations and the command line, as the main window runs them.
''' </summary>
Public Class FileTests
    ''' <summary>
    ''' One folder per test process, shared by this class's tests and created by the constructor.
    ''' </summary>
    Private dir As String = Path.Combine(Path.GetTempPath, "vpfiles" & Process.GetCurrentProcess.Id)

    Public Sub New()
        Program.show()
        Directory.CreateDirectory(dir)
    End Sub
    ''' <summary>
    ''' Channel data as a board would give it, shown on the Main view.
    ''' </summary>
    Private Sub withdata()
        ' Disconnecting first keeps a board from streaming over the rows written below.
        extd.disconnectProp()
        gtabs.SelectedIndex = 0
        d.cfg.varlen = 0
        d.cfg.clear(d)
        ' Two channels: count, and volts with unit V and scale 1000, so a raw 1990 shows as 1.99.
        d.cfg.process(d, {"vars:count,volts(unit=V,scale=1000)"})
        d.dat.initData()
        For k As Integer = 0 To 99
            d.dat.nextrow()
            d.dat.vals(d.dat.nowintidx) = k
            ' Row k holds count k and raw volts 1000 + 10k, so the last row holds 99 and 1990.
            d.dat.vals(d.dat.nowintidx + 1) = 1000 + 10 * k
        Next
        gtabs.SelectedTab = gtabs.TabPages.Cast(Of TabPage).First(Function(t) t.Text = "Main")
        ' Lets the selection of the Main tab take effect before anything is saved.
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub SavedCsvAndMatOpenBackToTheSameValues()
        For Each f As String In {"data.csv", "data.mat"}
            withdata()
            Dim fn As String = Path.Combine(dir, f)
            File.Delete(fn)
            fileio.doSave(fn, 0, True)
            Assert.True(File.Exists(fn), f)
            ' A device's debug slot left from its link must not widen the file's rows.
            d.dat.array(3).init(0, 24, 4, 0)
            If f.EndsWith(".csv") Then
                Dim lines() As String = File.ReadAllLines(fn)
                Assert.Contains("vars:count,volts(unit=V,scale=1000)", lines)
                ' The file carries the configuration line, and its last row shows volts scaled:
                ' 1990 / 1000 = 1.99.
                Assert.EndsWith(",99,1.99", lines.Last)
                fileio.opencsv(fn, ","c)
            Else
                ' As in a fresh start: data that no configuration has sized.
                d.dat = New datac(d)
                Dim err As String = Nothing
                Program.ondialog(Of vpwidget.ErrMsg)(Sub() fileio.openmat(fn), Sub(e) err = Program.alltext(e))
                ' err stays Nothing unless an error dialog appears while opening.
                Assert.Null(err)
            End If
            Assert.Equal(99, d.dat.ch(0).getint)
            Assert.Equal(1990, d.dat.ch(1).getint)
            ' nowintidx is count's slot in the last row. Going intspacket back and one along gives
            ' volts in the row before: 1000 + 10 * 98 = 1980.
            Assert.Equal(1000 + 10 * 98, d.dat.vals(d.dat.nowintidx - d.dat.intspacket + 1))
        Next
        ' All the data, with rows that hold a debugger's slot after the channels, saves and opens back.
        withdata()
        ' The slot is sized before initData, so every row is laid out with it.
        d.dat.array(3).init(0, 24, 4, 0) : d.dat.initData()
        For k As Integer = 0 To 99
            d.dat.nextrow() : d.dat.vals(d.dat.nowintidx) = k : d.dat.vals(d.dat.nowintidx + 1) = 1000 + 10 * k
        Next
        Dim all As String = Path.Combine(dir, "data.mat")
        fileio.doSave(all, 1, True)
        fileio.openmat(all)
        Assert.Equal(1990, d.dat.ch(1).getint)
        Assert.Equal(1000 + 10 * 98, d.dat.vals(d.dat.nowintidx - d.dat.intspacket + 1))
        ' The general reader takes one column of the data rows and leaves the file free to write.
        Dim gen As String = Path.Combine(dir, "gen.csv")
        File.WriteAllLines(gen, {"vars:a", "--- data", "0,5", "1,7"})
        Dim l As New List(Of Double)
        fileio.opencsvgen(gen, ","c, 1, l)
        Assert.Equal({5.0, 7.0}, l)
        ' Writing succeeds only if opencsvgen has let go of the file.
        File.WriteAllText(gen, String.Empty)
    End Sub

    <Fact>
    Public Sub PictureShowsTheViewAndConfigurationLoadsBack()
        withdata()
        Dim png As String = Path.Combine(dir, "view.png")
        fileio.doSave(png, 0, True)
        Using b As New Bitmap(png)
            ' The picture is the selected tab's client width plus 6 pixels.
            Assert.Equal(gtabs.SelectedTab.ClientSize.Width + 6, b.Width)
        End Using
        Dim cfgf As String = Path.Combine(dir, "board.cfg")
        fileio.savecfg(cfgf)
        d.cfg.clear(d)
        Assert.Equal(0, d.dat.numCh)
        fileio.readcfg(cfgf)
        ' Saving again from a loaded file and reading that back checks that a written
        ' configuration reads back whole.
        fileio.savecfg(cfgf)
        d.cfg.clear(d)
        fileio.readcfg(cfgf)
        Assert.Equal("volts", d.dat.ch(1).name)
        Assert.Equal("V", d.dat.ch(1).unit)
        File.WriteAllText(cfgf, "no key here")
        Dim shown As String = Nothing
        ' The title and all nested text are joined, so both the heading and the rejected line can
        ' be checked.
        Program.ondialog(Of UserErrMsg)(Sub() fileio.readcfg(cfgf), Sub(f) shown = f.Text & Program.alltext(f))
        Assert.Contains("Configuration error", shown)
        Assert.Contains("configuration line without key: no key here", shown)
    End Sub

    <Fact>
    Public Sub CommandLineSetsFileRateAndEndTimeAndUnknownFormatsAreTold()
        Dim f As String = Path.Combine(dir, "Prog.spin")
        File.WriteAllText(f, "PUB main" & vbCrLf)
        Dim t0 As Date = Date.Now
        ' The first argument is the program's name. The rest set a rate, an end time 10 s from
        ' now, and the file to edit.
        fileio.parseCommandLine({"vplib.exe", "-r:50", "-t:10", f})
        Assert.Equal(50, startupopt.rate)
        Assert.InRange(startupopt.endsec, t0.AddSeconds(9), t0.AddSeconds(11))
        Assert.True(startupopt.edit)
        Assert.Equal(f, startupopt.fn)
        ' endsec is cleared before each startoptions call, so it acts with no end time.
        startupopt.endsec = Date.MinValue
        Program.main.startoptions()
        Assert.Equal(f, mEditor.mdata.fn)
        Assert.Contains("PUB main", mEditor.code)
        startupopt.edit = False
        startupopt.endsec = Date.MinValue
        Program.main.startoptions()
        Assert.Equal(f, mEditor.mdata.fn)
        Assert.Contains("PUB main", mEditor.code)
        ' startupopt is shared, so the edit flag is cleared for later tests.
        startupopt.edit = False
        fileio.doSave(Path.Combine(dir, "x.xyz"), 0, True)
        ' The unknown extension is reported through the trace.
        Assert.Contains("unknown file format", getTrace())
    End Sub
End Class
