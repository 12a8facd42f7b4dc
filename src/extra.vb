' Rebuilds the overview list of indices into d.dat when dothis is called with 3. Every other code
' does nothing, and the result is always Nothing, which is 0 as an Integer.
Imports vpwidget

Public Class extra
	Implements vpwidget.ExtData.doer
	Public overview As New List(Of Integer)
	Public Function dothis(ByVal x As Integer, Optional ByVal y As Object = Nothing) As Integer Implements ExtData.doer.dothis
		Select Case x
			Case 0
			Case 1
			Case 2
			Case 3
				overview.Clear()
				' Names come from the configured entry and are looked up one by one; names not
				' found (-1) are skipped. Without the entry, or outside the mode condition, every
				' index from 0 to numCh-1 is listed.
				If (d.cfg.hasEntry(ag.co(-1827588015))) And (extd.mode > 0 Or extd.mode2 = 1) Then
					Dim s As String = d.cfg.cfgstring(ag.co(-1827588015))
					Dim ms As String = String.Empty
					Dim mss As Dictionary(Of String, String) = d.cfg.parsenamedetail(s, ms)
					For Each a As String In d.cfg.splitparens(mss(ag.co(-1827541592)))
						Dim b As Integer = d.dat.lookupInt(a)
						If b > -1 Then overview.Add(b)
					Next
				Else
					For b As Integer = 0 To d.dat.numCh - 1
						overview.Add(b)
					Next
				End If
			Case Else
		End Select
		Return Nothing
	End Function
End Class
