' Stand-in for the engine's shared library: its fixed title, its message box, printed here, its
' log, written to standard error, and its licence lookup, which finds no volume licence.

Namespace ElnetoShared

  Public Class CYSUtil

    ''' <summary>The engine's title, under which all settings live.</summary>
    Public Shared Function YSUtil_GetAppTitle() As String
      Return "ElnetoEngine"
    End Function

    Public Shared Sub YSUtil_MsgBox(ByVal prompt As String, Optional ByVal buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal title As String = "")
      Console.WriteLine("message box [" & title & "] " & prompt)
    End Sub

    ''' <summary>No volume licence can be looked up here, so no licensed user name is ever found.</summary>
    Public Shared Function YSUtil_GetUserNameFromVolumeLicenses() As String
      Return ""
    End Function

  End Class

  Public Class CLog

    Public Sub SaveMessage(ByVal section As String, ByVal functionName As String, ByVal message As String, ByVal isError As Boolean)
      Console.Error.WriteLine(section & " " & functionName & ": " & If(isError, "error: ", "") & message)
    End Sub

  End Class

End Namespace
