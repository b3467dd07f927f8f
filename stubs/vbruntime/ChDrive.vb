' Stand-in for the VB runtime's ChDrive (Microsoft.VisualBasic.FileSystem.ChDrive), which throws
' "Argument 'Drive' is not a valid value" on Linux where there are no drive letters. Declared in a
' module of the root namespace so it binds before the runtime's one; it does nothing.
Module VbRuntimeStandIns
    Public Sub ChDrive(ByVal Drive As String)
    End Sub
End Module
