' Stand-in for the desktop suite that starts Fetcher and Updater: it hands them their input in the
' registry under HKCU software\briveria, runs the program in its own process (Mono's registry shows
' a process no value that another one writes later), shows its state and asks it to stop.
' Usage: Suite.exe <program.exe> <status key> [<key>\<name>=<value> ...]
' It writes each value, runs the program's entry point, prints dlstat, dlprogress and dlmsg of the
' status key whenever they change, writes dlstat 4 there when a line is entered, and ends when the
' program's entry point returns.
Module Suite

    Sub Main(ByVal args As String())
        For i As Integer = 2 To args.Length - 1
            Dim equals As Integer = args(i).IndexOf("="c)
            Dim slash As Integer = args(i).LastIndexOf("\"c, equals)
            Registry.CurrentUser.CreateSubKey("software\briveria\" & args(i).Substring(0, slash)).SetValue(args(i).Substring(slash + 1, equals - slash - 1), args(i).Substring(equals + 1))
        Next
        Dim status As RegistryKey = Registry.CurrentUser.CreateSubKey("software\briveria\" & args(1))

        Dim entry As MethodInfo = Assembly.LoadFrom(args(0)).EntryPoint
        Dim program As New Thread(Sub() entry.Invoke(Nothing, New Object() {New String() {}}))
        program.SetApartmentState(ApartmentState.STA)
        program.Start()

        Dim stopper As New Thread(Sub()
                                      If Console.ReadLine() IsNot Nothing Then
                                          status.SetValue("dlstat", "4")
                                      End If
                                  End Sub)
        stopper.IsBackground = True
        stopper.Start()

        Dim shown As String = ""
        Dim ended As Boolean = False
        Do Until ended
            ended = program.Join(100)
            Dim state As String = "dlstat=" & status.GetValue("dlstat", "").ToString() &
                                  " dlprogress=" & status.GetValue("dlprogress", "").ToString() &
                                  " dlmsg=" & status.GetValue("dlmsg", "").ToString()
            If state <> shown OrElse ended Then
                Console.WriteLine(If(ended, "ended: ", "") & state)
                shown = state
            End If
        Loop
    End Sub

End Module
