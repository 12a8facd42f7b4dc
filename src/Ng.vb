' Dialog form that shows the text from Register.daysleft in Label4. OK closes it with
' DialogResult.OK, while Button1 closes it and then opens an order page through getURL.
Imports vpwidget
Imports System.Windows.Forms


Public Class Ng : Implements vpwidget.hform
    Event hclose() Implements hform.hclose

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Label4.Text = Register.daysleft()
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.close()

    End Sub

    ''' <summary>
    ''' Closes the form before raising hclose, so listeners react to a form that is already closed.
    ''' </summary>
    Public Sub close() Implements hform.close
        MyBase.Close()
        RaiseEvent hclose()
    End Sub

    Public Sub load() Implements hform.load

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.close()
        getURL("http://www.shop.example/index.php/order")

    End Sub

    Public Sub focus() Implements hform.focus

    End Sub
End Class
