Namespace Global.Std

    ''' <summary>
    ''' One result of a finder: the text it found and a value that goes with it.
    ''' </summary>
    Public Class SearchParameter

        Public ReadOnly Property Text As String
        Public ReadOnly Property Value As String

        Public Sub New(text As String, value As String)
            Me.Text = text
            Me.Value = value
        End Sub

    End Class

End Namespace
