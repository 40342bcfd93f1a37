''' <summary>
''' Checks the model services of a connected server. These are language switching across the server,
''' its subserver and its modules; dictionary lookup; table access through the database provider;
''' the model lock held by a dependency parser; group reads and writes; and global triggers.
''' Dictionary texts are compared after SetLanguage, and group effects are read from the mirror's
''' Values and the device store.
''' </summary>
Public Class ModelServiceTests

    <Fact>
    Public Sub LanguageReachesServerModulesAndSubservers()
        Dim aServer As CTestServer = CTestServer.Create()
        Dim aSubserver As New CTestServer(aServer)
        Assert.True(aSubserver.Start())
        Assert.True(aServer.CreateChannelModule())

        ' 1031 changes texts in the server, the subserver and the language tables of both the
        ' communication and channel modules.
        Assert.True(aServer.SetLanguage(1031))
        Assert.Equal("Drehzahl", aServer.GetLanguageText("Speed"))
        Assert.Equal("Drehzahl", aSubserver.GetLanguageText("Speed"))
        Assert.Equal("Anschluss", CMirror.GetDictonaryText(aServer.ComModule.LanguageTable, "Port"))
        Assert.Equal("Feldbus", CMirror.GetDictonaryText(aServer.ChannelModule.LanguageTable, "Fieldbus"))
        ' GetLanguageText does not find the module text for Port, while GetAllDictonaryText does.
        Assert.Equal("Port", aServer.GetLanguageText("Port"))
        Assert.Equal("Anschluss", aServer.GetAllDictonaryText("Port"))
        ' With an empty prefix every dictionary is searched; with "Com" the text for Port stays
        ' untranslated.
        Assert.Equal({"Drehzahl", "Anschluss"}, aServer.GetDictionaryTexts("", {"Speed", "Port"}))
        Assert.Equal({"Port"}, aServer.GetDictionaryTexts("Com", {"Port"}))

        Assert.True(aServer.SetLanguage(1033))
        Assert.Equal("Speed", aServer.GetLanguageText("Speed"))
        ' 1036 is refused and the language id stays eng from the earlier 1033.
        Assert.False(aServer.SetLanguage(1036))
        Assert.Equal("eng", aServer.TheMirror.LanguageId)
    End Sub

    <Fact>
    Public Sub DatabaseProviderOpensTablesAndDictionaries()
        Dim aServer As CTestServer = CTestServer.Create(False)
        Dim aProvider As IDatabaseProvider = aServer.Environment.DatabaseProvider
        ' The Unit table has two rows; unknown names and a missing model file give Nothing instead
        ' of an exception.
        Assert.Equal(2, aProvider.GetTable("Unit").Table.Rows.Count)
        Assert.Null(aProvider.GetTable("Unknown"))
        Assert.Equal("Nm", aProvider.GetKeyEntryTable("Unit").Table.Rows(1)("Key"))
        Assert.Null(aProvider.GetKeyEntryTable("Unknown"))
        Assert.Null(New CTestServer("missing.xml").Environment.DatabaseProvider.GetTable("Unit"))

        Assert.True(aServer.SetLanguage(1031))
        Assert.Equal("Anschluss", aProvider.GetDictionaryText("Port"))
        ' The dictionary of the current language is the mirror's own table; other languages get a
        ' separate table.
        Assert.Same(aServer.TheMirror.LanguageTable, aProvider.GetSpecificDictionary(1031))
        Dim aEnglish As CLanguageTable = aProvider.GetSpecificDictionary(1033)
        Assert.Equal("eng", aEnglish.LanguageId)
        Assert.Equal("Speed", aProvider.GetDictionaryText("Speed", aEnglish))
        Assert.Null(aProvider.GetSpecificDictionary(1036))
    End Sub

    <Fact>
    Public Sub DependParserHoldsModelLockUntilCompleted()
        Dim aServer As CTestServer = CTestServer.Create()
        Dim aParseProvider As IDependParseProvider = aServer
        Dim aParser As CZenvitecDependParser = aParseProvider.Create()
        Assert.NotNull(aParser)
        Dim aGetTable As Task = Task.Run(Function() aServer.Environment.DatabaseProvider.GetTable("Unit"))
        ' While a parser exists, GetTable on another thread blocks; 300 ms without completion
        ' shows the model lock is held.
        Assert.False(aGetTable.Wait(300))

        aParseProvider.Completed(aParser)
        Assert.True(aGetTable.Wait(5000))
        Dim aOrder As CCommandOrder = Program.CreateOrder(aServer, False, {"Speed", "Torque", "Mode"}, {"101", "50", "x"})
        ' Only Speed with 101 fails validation; Torque 50 and Mode "x" pass.
        Assert.Equal({"Speed"}, aServer.TheMirror.GetValidateFailedParams(aOrder))
    End Sub

    <Fact>
    Public Sub GroupsReadAndWriteTheirParameters()
        Dim aServer As CTestServer = CTestServer.Create()
        aServer.Device("Speed") = "1"
        aServer.Device("Torque") = "2"

        ' With False the Drive group reads only Speed into the mirror; with True it reads Torque
        ' as well.
        Assert.True(aServer.ReadGroup("a", "Drive", False))
        aServer.Run(True, {"Mode"})
        Assert.Equal({"Speed"}, aServer.TheMirror.Values.Keys)
        Assert.True(aServer.ReadGroup("b", "Drive", True))
        aServer.Run(True, {"Mode"})
        Assert.Equal("2", aServer.TheMirror.Values("Torque").Value)
        ' An unknown group is refused.
        Assert.False(aServer.ReadGroup("c", "Unknown", True))

        aServer.TheMirror.Values("Speed") = New CProcessValue("3")
        ' The mirror value 3 reaches the device through the group write.
        Assert.True(aServer.WriteGroup("d", "Drive", False))
        aServer.Run(True, {"Mode"})
        Assert.Equal("3", aServer.Device("Speed"))

        ' The validated command lists follow the same flag: True gives Speed and Torque, False
        ' only Speed; an unknown group gives Nothing.
        Assert.Equal({"Speed", "Torque"}, aServer.GetReadValidatedCommandList("e", "Drive", True).Select(Function(c) c.ServerKey))
        Assert.Equal({"Speed"}, aServer.GetWriteValidatedCommandList("f", "Drive", False).Select(Function(c) c.ServerKey))
        Assert.Null(aServer.GetReadValidatedCommandList("g", "Unknown", True))
    End Sub

    <Fact>
    Public Sub TriggersFireOnGlobalActionsInTheirContext()
        Dim aServer As CTestServer = CTestServer.Create()
        Dim nOnline As Integer = 0, nOffline As Integer = 0
        Dim aOnline As New CProcessTrigger(), aOffline As New CProcessTrigger()
        AddHandler aOnline.Triggered, Sub(t) nOnline += 1
        AddHandler aOffline.Triggered, Sub(t) nOffline += 1
        Assert.True(aServer.Register(CParameter.eControlingContext.ccOnline, aOnline))
        Assert.True(aServer.Register(CParameter.eControlingContext.ccOffline, aOffline))

        ' The online trigger fires once for the global validate and once for the complete-device
        ' read.
        aServer.DoGlobalValidate(CCallContext.eAction.a_validate)
        aServer.Remote.readCompleteDeviceAsync(Sub(n) Return)
        aServer.Run(True, {"Speed"})
        Assert.Equal(2, nOnline)
        Assert.True(aServer.Deregister(CParameter.eControlingContext.ccOnline, aOnline))
        aServer.DoGlobalValidate(CCallContext.eAction.a_validate)
        ' After deregistering, a validate no longer counts.
        Assert.Equal(2, nOnline)

        aServer.StopCommunicationModule()
        ' Once the connection has stopped, the validate fires the offline trigger instead.
        aServer.DoGlobalValidate(CCallContext.eAction.a_validate)
        Assert.Equal(1, nOffline)
    End Sub

End Class
