Imports System.Globalization
Imports System.IO

Namespace Global.vpwidget
    ''' <summary>
    ''' Shared state and helpers of the widget framework, used unqualified by the program.
    ''' </summary>
    Public Module globals
        Public extd As ExtData
        Public d As compilerC
        Public widgetl As New Dictionary(Of String, Type)
        ''' <summary>
        ''' Trace level: messages at or above it also go to the console.
        ''' </summary>
        Public traceit As Integer
        ''' <summary>
        ''' traceStr is a ring of 101 entries; traceIdx is the next slot written and traceWrap tells
        ''' that the ring has gone round once.
        ''' </summary>
        Public traceStr(100) As String
        Public traceIdx As Integer
        Public traceWrap As Boolean
        Public mcolors() As Color = {Color.Blue, Color.Red, Color.Green, Color.DarkOrange, Color.Magenta, Color.DarkCyan, Color.Brown, Color.Olive, Color.Black}
        ''' <summary>
        ''' Unit prefixes by power of 1000, index 3 being none: 1e-9 to 1e12.
        ''' </summary>
        Public sciStr() As String = {"n", "u", "m", "", "k", "M", "G", "T"}

        ''' <summary>
        ''' An error told to the user, with the help topic it links to.
        ''' </summary>
        Public Class vpex
            Inherits Exception
            Public link As String = String.Empty
            Public Sub New(ByVal msg As String, ByVal l As String)
                MyBase.New(msg)
                link = l
            End Sub
            Public Sub New(ByVal msg As String, ByVal inner As Exception, ByVal l As String)
                MyBase.New(msg, inner)
                link = l
            End Sub
        End Class

        ' Names of the Properties grid: its columns, value types and separators.
        Public Const colname As String = "name"
        Public Const value As String = "value"
        Public Const [ctype] As String = "type"
        Public Const ctypeboolean As String = "boolean"
        Public Const ctypebtrue As String = "true"
        Public Const ctypebfalse As String = "false"
        Public Const ctypefont As String = "font"
        Public Const ctypecolor As String = "color"
        Public Const ctypetypew As String = "widget"
        Public Const ctypefile As String = "file"
        Public Const filt As String = "View files (*.ed)|*.ed|All files (*.*)|*.*"
        Public Const err_cannotsavecfg As String = "The settings could not be saved."
        Public Const keyvalsep As Char = "="c
        Public Const cfgsep As Char = ","c

        ''' <summary>
        ''' A new widget of the type an element names, as a child of p. An unknown type is an error
        ''' of the view file.
        ''' </summary>
        Public Function newvisc(ByVal p As wc, ByVal type As String) As wc
            Dim t As String = Xml.XmlConvert.DecodeName(type)
            If Not widgetl.ContainsKey(t) Then Throw New vpcfgex("unknown widget type " & t)
            Dim w As wc = CType(Activator.CreateInstance(widgetl(t)), wc)
            w.parent = p
            If p IsNot Nothing Then
                p.gChild.Add(w)
                w.mygraph = p.mygraph
            End If
            Return w
        End Function

        ''' <summary>
        ''' The view file being shown, for error reports.
        ''' </summary>
        Public viewfile As String = String.Empty

        ''' <summary>
        ''' The file name of the program itself, which is never loaded as a plugin.
        ''' </summary>
        Public Function loader1Name() As String
            Return IO.Path.GetFileName(Reflection.Assembly.GetExecutingAssembly.Location).ToLower
        End Function
        ''' <summary>
        ''' The lines of the view file around line (1-based) for an error report: st moves to where
        ''' that line starts in the report and errline is its length.
        ''' </summary>
        Public Function getxmlfromline(ByVal line As Integer, ByRef st As Integer, ByRef errline As Integer) As String
            If Not IO.File.Exists(viewfile) Then Return String.Empty
            Dim l() As String = IO.File.ReadAllLines(viewfile)
            Dim sb As New Text.StringBuilder
            For i As Integer = Math.Max(1, line - 2) To Math.Min(l.Length, line + 2)
                If i = line Then st += sb.Length : errline = l(i - 1).Length
                sb.AppendLine(l(i - 1))
            Next
            Return sb.ToString
        End Function

        Public Sub Tracer(ByVal s As String, ByVal level As Integer)
            SyncLock traceStr
                traceStr(traceIdx) = s
                traceIdx += 1
                If traceIdx > 100 Then traceIdx = 0 : traceWrap = True
            End SyncLock
            If level >= traceit Then Console.WriteLine(s)
        End Sub
        Public Sub trace(ByVal s As String)
            Tracer(s, 0)
        End Sub

        ''' <summary>
        ''' The program's settings, under the name the framework's callers use.
        ''' </summary>
        Friend Function cb() As vplib.My.MySettings
            Return vplib.My.Settings
        End Function
        Friend Function activeControl() As vplib.My.MySettings
            Return vplib.My.Settings
        End Function

        ''' <summary>
        ''' Leading number of s, read with the invariant culture; text that has none gives 0.
        ''' </summary>
        Public Function val(ByVal s As String) As Double
            If s Is Nothing Then Return 0
            Return Conversion.Val(s.Trim)
        End Function
        Public Function vali(ByVal s As String) As Integer
            Return CInt(Math.Round(val(s)))
        End Function
        Public Function vali(ByVal o As Object) As Integer
            If o Is Nothing OrElse TypeOf o Is DBNull Then Return 0
            If TypeOf o Is String Then Return vali(CStr(o))
            Return CInt(o)
        End Function
        ''' <summary>
        ''' Leading number of a text such as "4.7k" or "2:5"; Nothing or empty gives 0.
        ''' </summary>
        Public Function pval(ByVal s As String) As Double
            If String.IsNullOrEmpty(s) Then Return 0
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(s.Trim, "^[-+]?(\d+\.?\d*|\.\d+)([eE][-+]?\d+)?")
            If Not m.Success Then Return 0
            Return Double.Parse(m.Value, CultureInfo.InvariantCulture)
        End Function
        Public Function pvali(ByVal s As String) As Integer
            Return CInt(Math.Truncate(pval(s)))
        End Function
        Public Function inrange(ByVal v As Double, ByVal lo As Double, ByVal hi As Double) As Double
            If v < lo Then Return lo
            If v > hi Then Return hi
            Return v
        End Function

        Public Function joinc(ByVal l As IEnumerable(Of String), ByVal sep As String) As String
            Return String.Join(sep, l)
        End Function
        ''' <summary>
        ''' Splits at every whole sep; an empty or missing text gives no parts.
        ''' </summary>
        Public Function split(ByVal s As String, ByVal sep As String) As String()
            If String.IsNullOrEmpty(s) Then Return New String() {}
            Return s.Split(New String() {sep}, StringSplitOptions.None)
        End Function
        Public Function chr(ByVal c As Integer) As String
            Return ChrW(c).ToString
        End Function
        Public Function asc(ByVal c As String) As Integer
            Return AscW(c)
        End Function
        Public Function pcmb2(ByVal a As String, ByVal b As String, ByVal c As String) As String
            Return Path.Combine(a, b, c)
        End Function

        Public Function font2str(ByVal f As Font) As String
            Return String.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", f.Name, f.Size, CInt(f.Style))
        End Function
        ''' <summary>
        ''' Reads "name,size,style"; a missing part keeps the default font's.
        ''' </summary>
        Public Function str2font(ByVal s As String) As Font
            Dim p() As String = If(s, String.Empty).Split(","c)
            Dim df As Font = SystemFonts.DefaultFont
            Dim name As String = If(p(0).Trim > String.Empty, p(0).Trim, df.Name)
            Dim size As Single = If(p.Length > 1, CSng(val(p(1))), df.Size)
            If size <= 0 Then size = df.Size
            Dim st As FontStyle = If(p.Length > 2, CType(vali(p(2)), FontStyle), FontStyle.Regular)
            Return New Font(name, size, st)
        End Function

        ''' <summary>
        ''' Lookup of a string the program keeps hidden: gives its own key as text.
        ''' </summary>
        Public Function co(ByVal n As Integer) As String
            Return n.ToString(CultureInfo.InvariantCulture)
        End Function
        Public ReadOnly Property s01 As String
            Get
                Return "s01"
            End Get
        End Property
        Public ReadOnly Property s02 As String
            Get
                Return "s02"
            End Get
        End Property
        Public ReadOnly Property s04 As String
            Get
                Return "s04"
            End Get
        End Property
        Public ReadOnly Property s24 As String
            Get
                Return "s24"
            End Get
        End Property
        Public ReadOnly Property s25 As String
            Get
                Return "s25"
            End Get
        End Property
        Public ReadOnly Property s28 As String
            Get
                Return "s28"
            End Get
        End Property
        ''' <summary>
        ''' The program's folder (extd.appdir).
        ''' </summary>
        Public ReadOnly Property appdir As String
            Get
                Return extd.appdir
            End Get
        End Property
    End Module

    ''' <summary>
    ''' Colours as text for the Properties grid.
    ''' </summary>
    Public NotInheritable Class conv
        Public Shared Function color2str(ByVal c As Color) As String
            Return ColorTranslator.ToHtml(c)
        End Function
        Public Shared Function str2color(ByVal s As String) As Color
            If String.IsNullOrEmpty(s) Then Return Color.Black
            Return ColorTranslator.FromHtml(s)
        End Function
    End Class

    ''' <summary>
    ''' The hidden-string table under the names other callers use.
    ''' </summary>
    Public NotInheritable Class ag
        Public Shared Function co(ByVal n As Integer) As String
            Return globals.co(n)
        End Function
    End Class
    Public NotInheritable Class strtab
        Public Shared Function getstr(ByVal n As Integer) As String
            Return globals.co(n)
        End Function
    End Class
    ''' <summary>
    ''' The settings, under the other names callers use.
    ''' </summary>
    Public NotInheritable Class ae
        Friend Shared Function cb() As vplib.My.MySettings
            Return vplib.My.Settings
        End Function
    End Class
    Public NotInheritable Class sing
        Friend Shared Function ca() As vplib.My.MySettings
            Return vplib.My.Settings
        End Function
    End Class
End Namespace
