''' <summary>
''' The host's part: starts the example server on Model.xml, connects, runs the jobs on the model
''' and prints what comes back, then shuts the server down.
''' </summary>
Public Module Program

    ''' <summary>
    ''' Writes each text it gets to the console behind a "log: " prefix, so traces given to this log
    ''' show up among the program's own output.
    ''' </summary>
    Private Class CConsoleEventLog
        Implements IEventLog

        Public Sub Write(ByVal astrText As String) Implements IEventLog.Write
            Console.WriteLine("log: " & astrText)
        End Sub
    End Class

    ''' <summary>
    ''' A host order of the server keys, with their values for a write.
    ''' </summary>
    Public Function CreateOrder(ByVal aServer As CExampleServer, ByVal abRead As Boolean, ByVal astrKeys As String(), Optional ByVal aValues As Object() = Nothing) As CCommandOrder
        ' The CType throws unless the server's order is a CCommandOrder; the read of "Unknown"
        ' below needs that type for its ResponseCode.
        Dim aOrder As CCommandOrder = CType(aServer.CreateProcessOrder(), CCommandOrder)
        aOrder.IsRead = abRead
        For i As Integer = 0 To astrKeys.Length - 1
            ' Key i pairs with aValues(i), so a given aValues needs at least as many entries as
            ' astrKeys. Without values each slot starts as Nothing, for a read to fill.
            aOrder.Add(aServer.GetTransId("", astrKeys(i), TypeCode.String, New CProcessTransId(), Nothing), If(aValues Is Nothing, Nothing, New CProcessValue(aValues(i))))
        Next
        Return aOrder
    End Function

    ''' <summary>
    ''' Executes the order and waits for its callback; False when none came within 5 s. As the
    ''' server works in order, what was asked of it before is done then too.
    ''' </summary>
    Public Function RunOrder(ByVal aServer As CExampleServer, ByVal aOrder As CProcessOrder) As Boolean
        ' The event stays set once the callback has set it, so WaitOne returns True even if the
        ' callback ran before the wait began.
        Dim aDone As New Threading.ManualResetEvent(False)
        aServer.Execute(aOrder, Sub(o) aDone.Set())
        ' After 5000 ms without a callback this returns False, but the order is not cancelled; it
        ' may still finish later.
        Return aDone.WaitOne(5000)
    End Function

    Function Main(ByVal astrArgs As String()) As Integer
        ' The model is looked for beside the executable, not in the working directory.
        Dim strModelPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Model.xml")
        Dim aServer As New CExampleServer(New CAppEnvironment(New CConsoleEventLog()), strModelPath)
        Console.WriteLine("history client: {0}", New CHistoryClient("Example.Host").Name)
        ' 1033 is the Windows language id for English (United States); 1031 below is German
        ' (Germany).
        Console.WriteLine("language English before start: {0}", aServer.SetLanguage(1033))
        ' On failure the program ends with exit code 1, and no later step runs.
        If Not aServer.Start() Then
            Console.WriteLine("The model check failed; the server does not start.")
            Return 1
        End If
        Console.WriteLine("connected: {0}, state {1}", aServer.CreateCommunicationModule(), aServer.ConnectState)
        Console.WriteLine("channel module: {0}, channels: {1}", aServer.CreateChannelModule(), String.Join(", ", aServer.ChannelModule.ChannelNames))
        Console.WriteLine("Speed in English: {0}", aServer.GetLanguageText("Speed"))

        RunOrder(aServer, CreateOrder(aServer, False, {"Speed", "Torque"}, {"42", "7"}))
        Console.WriteLine("written Speed = 42, Torque = 7; the device holds {0}, {1}", aServer.Device("Speed"), aServer.Device("Torque"))
        Dim aOrder As CCommandOrder = CreateOrder(aServer, True, {"Speed", "Torque"})
        ' This order has no values, so what comes back lands in aOrder.Values at the keys'
        ' indexes: 0 is Speed and 1 is Torque.
        RunOrder(aServer, aOrder)
        Console.WriteLine("read Speed = {0}, Torque = {1}", aOrder.Values(0).Value, aOrder.Values(1).Value)
        aOrder = CreateOrder(aServer, True, {"Unknown"})
        RunOrder(aServer, aOrder)
        Console.WriteLine("read Unknown: {0}", aOrder.ResponseCode)

        Dim aModelBase As New CModelBase(strModelPath)
        Dim aSdcTable As New CSDCParameterTable()
        ' If the model does not open, TryOpen is given Nothing in place of the model database.
        aSdcTable.TryOpen(If(aModelBase.Open(), aModelBase.ModelDatabase, Nothing), "SDCParameter")
        ' The inner GetTransId call, with an empty block and address, builds the id that is passed
        ' to the outer call for block Motor, address 1.
        Dim aTransId As IProcessTransId = aServer.GetTransId("Motor", "1", TypeCode.String, aServer.GetTransId("", "", TypeCode.String, New CProcessTransId(), Nothing), {True, aSdcTable})
        Console.WriteLine("block Motor, address 1 is {0}", aTransId.ServerKey)

        Dim aRemote As ICommunicationRemote = aServer.Environment.Communication
        ' The handlers are attached before the asynchronous calls below, so none of the events
        ' those calls raise is missed.
        AddHandler aRemote.CreateEventStream, Sub(n) Console.WriteLine("{0} events:", n)
        AddHandler aRemote.ReadAsyncEvent, Sub(e) Console.WriteLine("  read {0} = {1}", e.Item, e.Value)
        AddHandler aRemote.WriteAsyncEvent, Sub(e) Console.WriteLine("  written {0}", e.Item)
        AddHandler aRemote.ErrorAsyncEvent, Sub(e) Console.WriteLine("  error {0}: {1}", e.Item, e.ErrorCode.Text)
        AddHandler aRemote.OnDisconnect, Sub(b) Console.WriteLine("disconnected")
        aRemote.writeAsyncGroup({"Mode", "Tag"}, {"auto", "M1"})
        aRemote.readAsyncGroup({"Speed", "Mode"})
        aRemote.writeAsync("Speed", "500")
        aRemote.readCompleteDeviceAsync(Sub(n) Console.WriteLine("complete device read: {0}%", n))
        ' This waits on a final read, so the remote calls above are finished before the language
        ' changes.
        RunOrder(aServer, CreateOrder(aServer, True, {"Speed"}))

        Console.WriteLine("language German: {0}; Speed in German: {1}", aServer.SetLanguage(1031), aServer.GetLanguageText("Speed"))
        ' Setting the value directly in Device skips the order path; the group read below sees
        ' Torque as "9".
        aServer.Device("Torque") = "9"
        Console.WriteLine("read group Drive with children: {0}", aServer.ReadGroup("group", "Drive", True))
        aServer.DoGlobalValidate(CCallContext.eAction.a_validate)
        Console.WriteLine("commands to read group Drive: {0}", aServer.GetReadValidatedCommandList("list", "Drive", True).Count)
        Console.WriteLine("units in the model: {0}", aServer.Environment.DatabaseProvider.GetTable("Unit").Table.Rows.Count)

        aServer.Shutdown()
        ' The state is printed after Shutdown to show the state the server is left in.
        Console.WriteLine("shut down, state {0}", aServer.ConnectState)
        Return 0
    End Function

End Module
