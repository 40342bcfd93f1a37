''' <summary>
''' Drives the private functions of a connected server through its communication interface and
''' records the events it raises. Each accepted request first raises a stream event with its item
''' count, then one read or write event per item, with error events after them. Failing requests
''' raise only error events, with dictionary text when a language is set. Further cases cover
''' request parameters, raising events on the thread of an invoke control, validation set by
''' openConnection, complete-device transfers with progress, and abortAllAsync.
''' </summary>
Public Class PrivateFunctionTests

    <Fact>
    Public Sub WriteThenReadRaiseStreamDataThenErrorEvents()
        Dim aServer As CTestServer = CTestServer.Create()
        Dim aRemote As ICommunicationRemote = aServer.Environment.Communication
        Dim aEvents As New CEventRecorder(aRemote)

        aRemote.writeAsyncGroup({"Speed", "Torque"}, {"10", "20"})
        Assert.Equal({"stream 2", "write Speed", "write Torque"}, aEvents.Take(3))
        aRemote.writeAsync("Mode", "auto")
        Assert.Equal({"stream 1", "write Mode"}, aEvents.Take(2))
        Assert.Equal("auto", aServer.Device("Mode"))

        aRemote.readAsyncGroup({"Tag", "Speed", "Torque"})
        ' Tag was asked for first, yet its coCommError comes after the successful reads.
        Assert.Equal({"stream 3", "read Speed=10", "read Torque=20", "error Tag: coCommError"}, aEvents.Take(4))
        aRemote.readAsync("Mode")
        Assert.Equal({"stream 1", "read Mode=auto"}, aEvents.Take(2))
    End Sub

    <Fact>
    Public Sub RequestParametersAreMatchedToItemsOrReadThemselves()
        Dim aServer As CTestServer = CTestServer.Create()
        aServer.Device("Speed") = "10"
        aServer.Device("Torque") = "20"
        Dim aEvents As New CEventRecorder(aServer.Remote)

        ' Given a list of request parameters, only Torque is read; with Nothing, Speed is read
        ' itself.
        aServer.Remote.readAsyncGroup({"Speed", "Torque"}, {"1", "2"}, {"Torque"})
        Assert.Equal({"stream 1", "read Torque=20"}, aEvents.Take(2))
        aServer.Remote.readAsync({"Speed"}, {"1"}, Nothing)
        Assert.Equal({"stream 1", "read Speed=10"}, aEvents.Take(2))
    End Sub

    <Fact>
    Public Sub FailuresGiveErrorEventsWithDictionaryTextAndNoStream()
        Dim aServer As CTestServer = CTestServer.Create()
        Assert.True(aServer.SetLanguage(1033))
        Dim aEvents As New CEventRecorder(aServer.Remote)
        ' A handler that throws does not stop later error events from reaching the recorder.
        AddHandler aServer.Remote.ErrorAsyncEvent, Sub(e) Throw New InvalidOperationException()

        aServer.Remote.readAsync(Nothing)
        aServer.Remote.readAsyncGroup({"Speed", "Unknown"})
        aServer.Remote.writeAsyncGroup({"Speed"}, {"1", "2"})
        aServer.Remote.writeAsync("Speed", "500")
        ' These four calls produce exactly four error events with dictionary texts and no stream
        ' event, and the device reads nothing.
        Assert.Equal({"error Speed: No such parameter", "error Unknown: No such parameter",
                      "error Speed: Values do not match the items", "error Speed: Value out of range"}, aEvents.Take(4))
        Assert.Empty(aServer.DeviceKeys)
    End Sub

    <Fact>
    Public Sub EventsAreRaisedOnTheInvokeControlsThread()
        Dim aServer As CTestServer = CTestServer.Create()
        Dim aForm As New Windows.Forms.Form()
        Dim aShown As New ManualResetEvent(False)
        AddHandler aForm.Shown, Sub(s, e) aShown.Set()
        ' The form runs its message loop on its own thread; waiting for Shown ensures the form is
        ' up before events are sent to it.
        Dim aUiThread As New Thread(Sub() Windows.Forms.Application.Run(aForm))
        aUiThread.Start()
        Assert.True(aShown.WaitOne(10000))

        Dim anThreadIds As New List(Of Integer)()
        aServer.Device("Speed") = "1"
        AddHandler aServer.Remote.ReadAsyncEvent, Sub(e) anThreadIds.Add(Thread.CurrentThread.ManagedThreadId)
        ' With an invoke control set, the read event is raised on the form's thread.
        aServer.Remote.invokeControl = aForm
        aServer.Remote.readAsync("Speed")
        CTestServer.WaitFor(Function() anThreadIds.Count = 1)
        Assert.Equal(aUiThread.ManagedThreadId, anThreadIds(0))
        ' Closing on the form's own thread ends Application.Run there.
        aForm.Invoke(New Action(AddressOf aForm.Close))
    End Sub

    <Fact>
    Public Sub OpenConnectionSetsValidationUntilClosed()
        Dim aServer As CTestServer = CTestServer.Create(False)
        ' Before connecting, openConnection fails.
        Assert.False(aServer.Remote.openConnection(TValidateType.vtNone))
        Assert.True(aServer.CreateCommunicationModule())
        Dim aEvents As New CEventRecorder(aServer.Remote)

        Assert.True(aServer.Remote.openConnection(TValidateType.vtOnce))
        aServer.Remote.writeAsync("Speed", "500")
        aServer.Remote.writeAsync("Speed", "600")
        ' With vtOnce, 500 fails validation and 600 is written. After closeConnection, 700 fails
        ' again, so the device keeps 600.
        Assert.Equal({"error Speed: coValidateFailed", "stream 1", "write Speed"}, aEvents.Take(3))
        aServer.Remote.closeConnection()
        aServer.Remote.writeAsync("Speed", "700")
        Assert.Equal({"error Speed: coValidateFailed"}, aEvents.Take(1))
        Assert.Equal("600", aServer.Device("Speed"))
    End Sub

    <Fact>
    Public Sub CompleteDeviceIsReadAndWrittenWithProgress()
        Dim aServer As CTestServer = CTestServer.Create()
        Dim astrKeys As String() = {"Speed", "Torque", "Mode", "Tag"}
        For Each strKey As String In astrKeys
            aServer.Device(strKey) = strKey.ToLower()
        Next
        Dim anProgress As New List(Of Integer)()

        aServer.Remote.readCompleteDeviceAsync(Sub(n) anProgress.Add(n))
        aServer.Run(True, {"Speed"})
        ' Each complete-device transfer reports 0 and then 100, and the read fills the mirror with
        ' all four keys.
        Assert.Equal({0, 100}, anProgress)
        Assert.Equal(astrKeys, aServer.TheMirror.Values.Keys)

        ' The device is emptied, so the complete write must restore every value from the mirror.
        aServer.Device.Clear()
        aServer.Remote.writeCompleteDeviceAsync(Sub(n) anProgress.Add(n))
        aServer.Run(True, {"Speed"})
        Assert.Equal({0, 100, 0, 100}, anProgress)
        Assert.Equal(astrKeys.Select(Function(k) k.ToLower()).ToArray(), astrKeys.Select(Function(k) CStr(aServer.Device(k))).ToArray())
    End Sub

    <Fact>
    Public Sub AbortAllCancelsOnlyPrivateFunctionLists()
        Dim aServer As CTestServer = CTestServer.Create()
        Dim aEvents As New CEventRecorder(aServer.Remote)
        aServer.Hold = True
        aServer.Execute(Program.CreateOrder(aServer, True, {"Speed"}), Nothing)
        aServer.Remote.readAsync("Torque")
        CTestServer.WaitFor(Function() aServer.Held.Count = 2)

        aServer.Remote.abortAllAsync()
        ' abortAllAsync cancels only the readAsync list, not the order list held before it.
        Assert.Equal({aServer.Held(1)}, aServer.Cancelled)
        aServer.Remote.readAsync(Nothing)
        aServer.Hold = False
        aServer.Remote.readAsync("Mode")
        ' With Hold off, the Mode read reaches the device; the test expects it to end in
        ' coCommError.
        Assert.Equal({"stream 1", "error Mode: coCommError"}, aEvents.Take(2))
    End Sub

End Class
