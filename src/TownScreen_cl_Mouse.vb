' Imports the Win32 mouse_event function, which ResetToTown calls with Disp's screen position.
Imports System.Runtime.InteropServices
Partial Public Class TownScreen
    <DllImport("USER32.DLL", EntryPoint:="mouse_event")>
    Private Shared Sub mouse_event(p0 As Integer, p1 As Integer, p2 As Integer, p3 As Integer, p4 As Integer)
    End Sub
End Class
