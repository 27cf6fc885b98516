''' <summary>
''' Does the update service's part: runs one tick in the folder it runs from (where configs.xml,
''' appstate, root_urls.dat and the Logs folder are), then exits. "--force" installs every new
''' version at once, as the service's "update now" does.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim tick As New Services.TimerTick()
        tick.Work(args.Contains("--force"))
        Console.WriteLine("Tick done.")
    End Sub
End Module
