' Stand-in for the COM library Scripting (Microsoft Scripting Runtime), which is not to be had here.
' The service creates a FileSystemObject and calls nothing on it.
Namespace Scripting
    Public Class FileSystemObject
    End Class
End Namespace
