' Stand-ins for two VB runtime members (Microsoft.VisualBasic) that do not work under Mono on Linux:
' ChDrive throws "Argument 'Drive' is not a valid value" (there are no drive letters) and Beep is
' empty. Declared in a module of the root namespace, so they bind before the runtime's ones.
Module VbRuntimeStandIns
    ' Nothing to do: a Linux path has no drive.
    Public Sub ChDrive(ByVal Drive As String)
    End Sub

    ' Rings the console bell: BEL on standard output.
    Public Sub Beep()
        Console.Write(ChrW(7))
    End Sub
End Module
