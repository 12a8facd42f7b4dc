Imports System.Text.RegularExpressions
Partial Public Class arduinoC
    Partial Private NotInheritable Class SymbolTable
        ''' <summary>
        ''' Reads the symbol table of the linked program (avr-objdump -t obj.out in the sketch's
        ''' folder) into symbols, by name. The ".a" symbols are numbered 1, 2, 3... in address order.
        ''' </summary>
        Public Shared Sub mapsymbols(ByVal owner As arduinoC)
            Dim dir As String = IO.Path.GetDirectoryName(owner.fn)
            Dim t As New SizeListCmd With {.doerr = False}
            t.run("avr-objdump -t", owner.errl, pcmb(dir, "objdump.dbg"), "-t obj.out", dir, Nothing)
            Dim ms As New List(Of Match)
            For Each l As String In t.lines
                Dim m As Match = Regex.Match(l, "^([0-9a-fA-F]+)\s.{7}\s(\S+)\s+[0-9a-fA-F]+\s+(\S+)$")
                If m.Success Then ms.Add(m)
            Next
            ms.Sort(Function(x, y) Convert.ToInt64(x.Groups(1).Value, 16).CompareTo(Convert.ToInt64(y.Groups(1).Value, 16)))
            symbols.Clear()
            Dim n As Integer
            For Each m As Match In ms
                If m.Groups(2).Value = ".a" Then n += 1
                symbols(m.Groups(3).Value) = New Symbol(m.Groups(1).Value, If(m.Groups(2).Value = ".a", n, 0).ToString, m.Groups(3).Value, m.Groups(2).Value)
            Next
        End Sub
    End Class
End Class
