''' <summary>
''' Progress window; ShowProgress in the module writes both labels.
''' </summary>
Public Class Form1

    Private _sXY As String

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

End Class
