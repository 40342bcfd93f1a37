''' <summary>
''' Runs command orders on a test server and checks what reaches the device. Orders are built and
''' run through the Program helpers, then inspected for IsCanceled, ResponseCode and Values, while
''' the server's Device store and DeviceKeys show the device side. The cases cover plain reads and
''' writes, a parameter absent from the model, range validation, working without communication where
''' the mirror answers, cancelling a list the device holds, and how GetTransId resolves server keys
''' from the SDCParameter table.
''' </summary>
Public Class HostOrderTests

    <Fact>
    Public Sub WriteAndReadOrdersGoThroughTheDevice()
        Dim aServer As CTestServer = CTestServer.Create()
        Dim aOrder As CCommandOrder = CType(aServer.CreateProcessOrder(), CCommandOrder)
        ' A new process order carries the mirror id of the mirror's MaxTransId.
        Assert.Equal(aServer.TheMirror.MaxTransId.MirrorId, aOrder.MirrorId)

        aServer.Run(False, {"Speed", "Torque"}, {"10", "20"})
        Assert.Equal({"10", "20"}, {aServer.Device("Speed"), aServer.Device("Torque")})
        ' The device value is changed behind the server, so reading 21 rather than the written 20
        ' proves the read reaches the device.
        aServer.Device("Torque") = "21"
        aOrder = aServer.Run(True, {"Speed", "Torque"})
        Assert.False(aOrder.IsCanceled)
        Assert.Equal({"10", "21"}, aOrder.Values.Select(Function(v) v.Value))
    End Sub

    <Fact>
    Public Sub OrderWithoutModelParameterIsCancelledWithNoCommand()
        Dim aOrder As CCommandOrder = CTestServer.Create().Run(True, {"Unknown"})
        Assert.True(aOrder.IsCanceled)
        Assert.Equal(CCommandOrder.eResponseCode.coNoCommand, aOrder.ResponseCode)
    End Sub

    <Fact>
    Public Sub ValidatedOrderFailsOutOfRangeAndIsReadBackWithin()
        Dim aServer As CTestServer = CTestServer.Create()
        aServer.Device("Speed") = "7"
        ' With range validation, "500" is refused as coValidateFailed and nothing is written. "50"
        ' passes, yet the value read back is still the device's 7, and the device itself stays at
        ' 7.
        For Each strValue As String In {"500", "50"}
            Dim aOrder As CCommandOrder = Program.CreateOrder(aServer, False, {"Speed"}, {strValue})
            aOrder.ValidateType = COrder.eValidateType.vRange
            Assert.True(Program.RunOrder(aServer, aOrder))
            Assert.Equal(strValue = "500", aOrder.IsCanceled)
            If aOrder.IsCanceled Then
                Assert.Equal(CCommandOrder.eResponseCode.coValidateFailed, aOrder.ResponseCode)
            Else
                Assert.Equal("7", aOrder.Values(0).Value)
            End If
        Next
        Assert.Equal("7", aServer.Device("Speed"))
    End Sub

    <Fact>
    Public Sub WithoutCommunicationOrdersUseTheMirror()
        Dim aServer As CTestServer = CTestServer.Create(False)
        aServer.Run(False, {"Speed"}, {"5"})
        Assert.Equal("5", aServer.Run(True, {"Speed"}).Values(0).Value)
        ' An empty DeviceKeys shows the device was never asked for anything.
        Assert.Empty(aServer.DeviceKeys)
    End Sub

    <Fact>
    Public Sub CancelReachesListHeldByDeviceAndIgnoresUnknownId()
        Dim aServer As CTestServer = CTestServer.Create()
        aServer.Hold = True
        Dim aOrder As CCommandOrder = Program.CreateOrder(aServer, True, {"Speed"})
        Dim aDone As New ManualResetEvent(False)
        aServer.Execute(aOrder, Sub(o) aDone.Set())
        CTestServer.WaitFor(Function() aServer.Held.Count = 1)
        ' While the list is held the callback must not run; 100 ms is long enough to notice a
        ' premature completion.
        Assert.False(aDone.WaitOne(100))

        aServer.Cancel(aOrder.InvokeId)
        Assert.True(aDone.WaitOne(5000))
        ' The cancel reaches exactly the held list and ends the order as coCanceled.
        Assert.Equal(aServer.Held, aServer.Cancelled)
        Assert.Equal(CCommandOrder.eResponseCode.coCanceled, aOrder.ResponseCode)
        ' An unknown id still returns True, but no further list reaches
        ' CancelExecutingCommandList.
        Assert.True(aServer.CancelById("unknown"))
        Assert.Single(aServer.Cancelled)
    End Sub

    <Fact>
    Public Sub TransIdIsNewForUndefinedAndFromSdcTableForDefined()
        Dim aServer As CTestServer = CTestServer.Create()
        ' An undefined id yields a new CSDCTransId whose server key is the address, here Speed.
        Dim aTransId As IProcessTransId = aServer.GetTransId("Motor", "Speed", TypeCode.String, New CProcessTransId(), Nothing)
        Assert.IsType(Of CSDCTransId)(aTransId)
        Assert.True(aTransId.IsDefined)
        Assert.Equal("Speed", aTransId.ServerKey)

        ' With a defined id, the same object comes back. A second argument that is not a table
        ' leaves the key at Speed; with the table, address 2 maps to Torque and address 1 maps
        ' back to Speed.
        Assert.Same(aTransId, aServer.GetTransId("Motor", "1", TypeCode.String, aTransId, {True, "no table"}))
        Assert.Equal("Speed", aTransId.ServerKey)

        Dim aTable As New CSDCParameterTable()
        Assert.True(aTable.TryOpen(aServer.CachedModelBase().ModelDatabase, "SDCParameter"))
        Assert.Same(aTransId, aServer.GetTransId("Motor", "2", TypeCode.String, aTransId, {True, aTable}))
        Assert.Equal("Torque", aTransId.ServerKey)
        aServer.GetTransId("Motor", "1", TypeCode.String, aTransId, {True, aTable})
        Assert.Equal("Speed", aTransId.ServerKey)

        Dim aOrder As CCommandOrder = CType(aServer.CreateProcessOrder(), CCommandOrder)
        aOrder.Add(aTransId, Nothing)
        Assert.True(Program.RunOrder(aServer, aOrder))
        ' One trans id makes the device read three keys: Speed followed by Mode and Tag.
        Assert.Equal({"Speed", "Mode", "Tag"}, aServer.DeviceKeys)
    End Sub

End Class
