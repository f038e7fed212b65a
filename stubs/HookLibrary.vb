' Stand-in for HookLibrary, the keyboard hook behind the suite's hotkeys: a key with its modifiers.
Namespace HookLibrary

    ''' <summary>
    ''' Splits one Keys value into key code and modifiers; equality, hash and text use both.
    ''' </summary>
    Public Class KeyStroke
        Public Sub New(ByVal keyData As Keys)
            KeyCode = keyData And Keys.KeyCode
            Modifiers = keyData And Keys.Modifiers
        End Sub

        Public ReadOnly Property KeyCode As Keys
        Public ReadOnly Property Modifiers As Keys

        Public Overrides Function Equals(ByVal other As Object) As Boolean
            Return TypeOf other Is KeyStroke AndAlso CType(other, KeyStroke).KeyCode = KeyCode AndAlso CType(other, KeyStroke).Modifiers = Modifiers
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return KeyCode Or Modifiers
        End Function

        Public Overrides Function ToString() As String
            Return (KeyCode Or Modifiers).ToString()
        End Function
    End Class
End Namespace
