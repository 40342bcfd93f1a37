''' <summary>
''' The host's part: starts the example server on Model.xml, connects, runs the jobs on the model
''' and prints what comes back, then shuts the server down.
''' </summary>
Module Program

    Private Class CConsoleEventLog
        Implements IEventLog

        Public Sub Write(ByVal astrText As String) Implements IEventLog.Write
            Console.WriteLine("log: " & astrText)
        End Sub
    End Class

    ''' <summary>
    ''' Executes a host order of the server keys and waits for its callback.
    ''' </summary>
    Public Function RunOrder(ByVal aServer As CExampleServer, ByVal abRead As Boolean, ByVal astrKeys As String(), Optional ByVal aValues As Object() = Nothing) As CCommandOrder
        Dim aOrder As CCommandOrder = CType(aServer.CreateProcessOrder(), CCommandOrder)
        aOrder.IsRead = abRead
        For i As Integer = 0 To astrKeys.Length - 1
            aOrder.Add(aServer.GetTransId("", astrKeys(i), TypeCode.String, New CProcessTransId(), Nothing), If(aValues Is Nothing, Nothing, New CProcessValue(aValues(i))))
        Next
        Dim aDone As New Threading.ManualResetEvent(False)
        aServer.Execute(aOrder, Sub(o) aDone.Set())
        aDone.WaitOne(5000)
        Return aOrder
    End Function

    Function Main(ByVal astrArgs As String()) As Integer
        Dim aServer As New CExampleServer(New CAppEnvironment(New CConsoleEventLog()), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Model.xml"))
        If Not aServer.Start() Then
            Console.WriteLine("The model check failed; the server does not start.")
            Return 1
        End If
        Console.WriteLine("connected: {0}, state {1}", aServer.CreateCommunicationModule(), aServer.ConnectState)

        RunOrder(aServer, False, {"Speed"}, {"42"})
        Console.WriteLine("written Speed = 42, device holds {0}", aServer.Device("Speed"))
        Dim aOrder As CCommandOrder = RunOrder(aServer, True, {"Speed"})
        Console.WriteLine("read Speed = {0}", aOrder.Values(0).Value)

        aServer.Shutdown()
        Console.WriteLine("shut down, state {0}", aServer.ConnectState)
        Return 0
    End Function

End Module
