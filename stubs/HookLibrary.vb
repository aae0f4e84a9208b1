' Stand-in for the engine's keyboard-hook library: a keystroke, a key and its three modifiers.

Imports System.Windows.Forms

Namespace HookLibrary

  Public Class KeyStroke

    Public Alt As Boolean
    Public Ctrl As Boolean
    Public Shift As Boolean
    Public KeyCode As Keys

    Public Function IsMatch(ByVal other As KeyStroke) As Boolean
      Return other.KeyCode = KeyCode AndAlso other.Alt = Alt AndAlso other.Ctrl = Ctrl AndAlso other.Shift = Shift
    End Function

    ''' <summary>"Ctrl-Alt-Shift-" as held, then the key's name as KeysConverter reads it.</summary>
    Public Overrides Function ToString() As String
      Return If(Ctrl, "Ctrl-", "") & If(Alt, "Alt-", "") & If(Shift, "Shift-", "") & New KeysConverter().ConvertToString(KeyCode)
    End Function

  End Class

End Namespace
