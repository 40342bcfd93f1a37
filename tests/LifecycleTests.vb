''' <summary>
''' Follows a test server through its life: language chosen before Start, refusal of a model with
''' another version, connecting and disconnecting together with subservers, and connect failures
''' from missing or faulty model data. It also covers the channel module, counting of running
''' transactions, shutdown with a list still running, TerminateGUI on server and subserver, and the
''' timed closing of the cached model base. ConnectState is observed as 0 after a failed connect, 2
''' while connected and 1 after the connection is stopped.
''' </summary>
Public Class LifecycleTests

    <Fact>
    Public Sub StartServesOrdersAndAppliesLanguageChosenBefore()
        Dim aServer As New CTestServer()
        ' The language is accepted before Start and only appears in the mirror once the server has
        ' started.
        Assert.True(aServer.SetLanguage(1031))
        Assert.True(aServer.Start())
        Assert.Equal("deu", aServer.TheMirror.LanguageId)
        Assert.Equal("Drehzahl", aServer.GetLanguageText("Speed"))
        aServer.Run(False, {"Speed"}, {"5"})
    End Sub

    <Fact>
    Public Sub StartRefusesModelOfOtherVersionAndServesNothing()
        ' Only the Version field of the first Model row differs; Start fails and the server then
        ' refuses even an empty order.
        Dim aServer As New CTestServer(CTestServer.WriteModel(Sub(m) m.Tables("Model").Rows(0)("Version") = "9.9"))
        Assert.False(aServer.Start())
        Assert.False(Program.RunOrder(aServer, New CCommandOrder(0)))
    End Sub

    <Fact>
    Public Sub ConnectStartsSubserversAndDisconnectClearsCommunication()
        Dim aServer As CTestServer = CTestServer.Create(False)
        Dim aSubserver As New CTestServer(aServer)
        ' The subserver is started before its parent connects, so connecting must reach it too.
        Assert.True(aSubserver.Start())
        Dim nDisconnects As Integer = 0
        AddHandler aServer.Remote.OnDisconnect, Sub(b) nDisconnects += 1

        Assert.True(aServer.CreateCommunicationModule())
        Assert.Equal(2, aServer.ConnectState)
        Assert.Equal(2, aSubserver.ConnectState)
        ' Each connected server becomes the communication of its own environment.
        Assert.Same(aServer, aServer.Environment.Communication)
        Assert.Same(aSubserver, aSubserver.Environment.Communication)

        Dim aLateSubserver As New CTestServer(aServer)
        ' A subserver created after the connection is connected at once and shares the module and
        ' the model base.
        Assert.Equal(2, aLateSubserver.ConnectState)
        Assert.Same(aServer.ComModule, aLateSubserver.ComModule)
        Assert.Same(aServer.CachedModelBase(), aLateSubserver.CachedModelBase())

        Assert.True(aServer.StopCommunicationModule())
        Assert.Equal(1, aServer.ConnectState)
        Assert.Equal(1, aSubserver.ConnectState)
        ' A single OnDisconnect is expected, and the environment's communication is cleared.
        Assert.Equal(1, nDisconnects)
        Assert.Null(aServer.Environment.Communication)
    End Sub

    <Fact>
    Public Sub ConnectFailsWithoutModelOrParametersOrWhenModuleCreateFails()
        ' A missing model file makes connecting fail.
        Assert.False(New CTestServer("missing.xml").CreateCommunicationModule())

        ' A duplicated first Parameter row still lets the server start, but connecting is refused
        ' and ConnectState stays 0.
        Dim aRefused As New CTestServer(CTestServer.WriteModel(Sub(m) m.Tables("Parameter").Rows.Add(m.Tables("Parameter").Rows(0).ItemArray)))
        Assert.True(aRefused.Start())
        Assert.False(aRefused.CreateCommunicationModule())
        Assert.Equal(0, aRefused.ConnectState)

        ' An empty Parameter table is refused the same way.
        Dim aServer As New CTestServer(CTestServer.WriteModel(Sub(m) m.Tables("Parameter").Rows.Clear()))
        Assert.True(aServer.Start())
        Assert.False(aServer.CreateCommunicationModule())
        Assert.Equal(0, aServer.ConnectState)
    End Sub

    <Fact>
    Public Sub ChannelModuleHoldsModelChannelsAndFailsWithoutThem()
        Dim aServer As CTestServer = CTestServer.Create(False)
        Assert.True(aServer.CreateChannelModule())
        ' The channel names come from the model's Channel table; without that table the module
        ' cannot be created.
        Assert.Equal({"Fieldbus"}, aServer.ChannelModule.ChannelNames)

        aServer = New CTestServer(CTestServer.WriteModel(Sub(m) m.Tables.Remove("Channel")))
        Assert.True(aServer.Start())
        Assert.False(aServer.CreateChannelModule())
    End Sub

    <Fact>
    Public Sub RunningTransactionsAreCountedOncePerManagedIdWhileConnected()
        Dim aServer As CTestServer = CTestServer.Create()
        Dim aProvider As IDeviceProvider = aServer
        aServer.Hold = True
        Dim aOrder As CCommandOrder = Program.CreateOrder(aServer, True, {"Speed"})
        aServer.Execute(aOrder, Nothing)
        CTestServer.WaitFor(Function() aServer.Held.Count = 1)

        ' The running list is counted already; a duplicate id is not.
        Assert.False(aProvider.OnDoTransaction(New CCommunicationProgress(aOrder.InvokeId)))
        ' An unmanaged progress with a new id is not counted either, and a done report for an id
        ' never counted returns False.
        Assert.False(aProvider.OnDoTransaction(New CCommunicationProgress("other") With {.IsUnManaged = True}))
        Assert.False(aProvider.OnTransactionDone(New CCommunicationProgress("other")))
        Assert.True(aServer.CancelById(aOrder.InvokeId))
        ' Once cancelled, the list's id is no longer counted: the done report returns False and a
        ' new do report for it returns True.
        Assert.False(aProvider.OnTransactionDone(New CCommunicationProgress(aOrder.InvokeId)))
        Assert.True(aProvider.OnDoTransaction(New CCommunicationProgress(aOrder.InvokeId)))

        aServer.StopCommunicationModule()
        ' After the connection stops, neither kind of report is accepted.
        Assert.False(aProvider.OnDoTransaction(New CCommunicationProgress("late")))
        Assert.False(aProvider.OnTransactionDone(New CCommunicationProgress(aOrder.InvokeId)))
    End Sub

    <Fact>
    Public Sub ShutdownCancelsRunningListThenStopsEverything()
        Dim aServer As CTestServer = CTestServer.Create()
        Dim aModelBase As CModelBase = aServer.CachedModelBase()
        aServer.Hold = True
        Dim aOrder As CCommandOrder = Program.CreateOrder(aServer, True, {"Speed"})
        Dim bCalledBack As Boolean = False
        aServer.Execute(aOrder, Sub(o) bCalledBack = True)
        CTestServer.WaitFor(Function() aServer.Held.Count = 1)

        Dim aWatch As Stopwatch = Stopwatch.StartNew()
        aServer.Shutdown()
        ' Shutdown has to finish within 5 s although the device holds a list, so it cancels the
        ' list rather than waiting for it.
        Assert.True(aWatch.ElapsedMilliseconds < 5000)
        Assert.Equal(aServer.Held, aServer.Cancelled)
        Assert.True(bCalledBack AndAlso aOrder.IsCanceled)
        Assert.Equal(1, aServer.ConnectState)
        ' Shutdown closes the model base, drops the environment and makes later orders fail.
        Assert.False(aModelBase.IsOpen)
        Assert.Null(aServer.Environment)
        Assert.False(Program.RunOrder(aServer, New CCommandOrder(0)))
    End Sub

    <Fact>
    Public Sub TerminateGuiShutsDownOnlySubservers()
        Dim aServer As CTestServer = CTestServer.Create()
        Dim aSubserver As New CTestServer(aServer)
        Dim nDisconnects As Integer = 0
        AddHandler aServer.Remote.OnDisconnect, Sub(b) nDisconnects += 1
        AddHandler aSubserver.Remote.OnDisconnect, Sub(b) nDisconnects += 1

        ' On the main server TerminateGUI keeps the environment; on the subserver it clears it.
        aServer.TerminateGUI()
        Assert.NotNull(aServer.Environment)
        aSubserver.TerminateGUI()
        Assert.Null(aSubserver.Environment)
        ' Three OnDisconnect events in total are expected across both remotes.
        Assert.Equal(3, nDisconnects)
    End Sub

    <Fact>
    Public Sub ModelBaseCacheClosesSixSecondsAfterLastUse()
        Dim aServer As New CTestServer()
        Dim aModelBase As CModelBase = aServer.CachedModelBase()
        Thread.Sleep(4000)
        Assert.Same(aModelBase, aServer.CachedModelBase())
        Thread.Sleep(4000)
        Assert.True(aModelBase.IsOpen)
        Thread.Sleep(3000)
        Assert.False(aModelBase.IsOpen)
        Dim aReopened As CModelBase = aServer.CachedModelBase()
        Assert.NotSame(aModelBase, aReopened)
        Assert.True(aReopened.IsOpen)
    End Sub

End Class
