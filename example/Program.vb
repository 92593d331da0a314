' Does SolidWorks's part and no more. "Example /u" unregisters the add-in as regasm /u does;
' "Example [revision]" registers it as regasm does, then loads it as SolidWorks does at
' start-up, into the SolidWorks stand-in of that revision (default 32.0.0).
Imports SolidWorks.Interop.sldworks
Imports ValdaTix

Module Program
    Sub Main(ByVal args() As String)
        If args.Contains("/u") Then
            SwAddin.UnregisterFunction(GetType(SwAddin))
            Return
        End If
        SwAddin.RegisterFunction(GetType(SwAddin))
        Dim swApp As New SldWorks(If(args.Length > 0, args(0), "32.0.0"))
        Dim addin As New SwAddin
        Dim loaded = addin.ConnectToSW(swApp, 1)
        Console.WriteLine("ConnectToSW: " & loaded)
        For Each m In swApp.Menus
            Console.WriteLine("menu item: " & m.Item & " (" & m.Callback & ")")
        Next
        If loaded Then addin.DisconnectFromSW()
    End Sub
End Module
