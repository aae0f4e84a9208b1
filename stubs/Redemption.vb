' Stand-in for Redemption's MAPI utilities, which the module creates by their ProgId. There is no
' MAPI session here, so Cleanup has nothing to release and only says that it ran.

Imports System.Runtime.InteropServices

Namespace Redemption

  <ProgId("SSOutlook.SSMAPIUtils")> Public Class MAPIUtils

    Public Sub Cleanup()
      Console.Error.WriteLine("MAPI cleanup")
    End Sub

  End Class

End Namespace
