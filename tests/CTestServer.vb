''' <summary>
''' The example server with its protected members open to the tests. It records the keys that
''' its device reads and writes, and with Hold the device keeps lists running until cancelled.
''' </summary>
Public Class CTestServer
    Inherits CExampleServer

    ''' <summary>
    ''' The example model file beside the test binaries; the parameterless constructor falls back to
    ''' it, and WriteModel copies it before applying a change.
    ''' </summary>
    Public Shared ReadOnly ModelPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Model.xml")

    Public Property Hold As Boolean
    ''' <summary>
    ''' Holds lists kept back from the base device while Hold is set, in arrival order; a held list
    ''' stays running until it is cancelled.
    ''' </summary>
    Public ReadOnly Property Held As New List(Of CAsyncCommandList)()
    ''' <summary>
    ''' Records every list passed to CancelExecutingCommandList, whether it was held or not, so
    ''' tests can compare it with Held.
    ''' </summary>
    Public ReadOnly Property Cancelled As New List(Of CAsyncCommandList)()
    ''' <summary>
    ''' Accumulates the server key of every command of every list the device is asked to read, in
    ''' order and never cleared; tests compare it with exact key sequences.
    ''' </summary>
    Public ReadOnly Property DeviceKeys As New List(Of String)()

    Public Sub New(Optional ByVal astrModelPath As String = Nothing)
        ' A missing model path falls back to the example model; the environment gets no event log.
        MyBase.New(New CAppEnvironment(Nothing), If(astrModelPath, ModelPath))
    End Sub

    Public Sub New(ByVal aServer As CTestServer)
        ' A subserver of an existing server; the tests show that it shares that server's
        ' communication module and cached model base.
        MyBase.New(aServer)
    End Sub

    ''' <summary>A started server, connected if asked.</summary>
    Public Shared Function Create(Optional ByVal abConnect As Boolean = True) As CTestServer
        Dim aServer As New CTestServer()
        ' The server must start; OrElse skips CreateCommunicationModule entirely when no
        ' connection is asked for.
        Assert.True(aServer.Start())
        Assert.True(Not abConnect OrElse aServer.CreateCommunicationModule())
        Return aServer
    End Function

    ''' <summary>The example model changed by aChange, in a file of its own.</summary>
    Public Shared Function WriteModel(ByVal aChange As Action(Of DataSet)) As String
        Dim aModel As New DataSet()
        aModel.ReadXml(ModelPath)
        aChange(aModel)
        ' A fresh Guid file name keeps each changed model apart from the example model and from
        ' other tests' copies.
        Dim strPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Guid.NewGuid().ToString() & ".xml")
        aModel.WriteXml(strPath)
        Return strPath
    End Function

    ''' <summary>Waits up to 5 s for the condition.</summary>
    Public Shared Sub WaitFor(ByVal aCondition As Func(Of Boolean))
        ' SpinUntil returns False on timeout, so a condition that never holds fails the test
        ' instead of hanging it.
        Assert.True(SpinWait.SpinUntil(aCondition, 5000))
    End Sub

    Public Function Run(ByVal abRead As Boolean, ByVal astrKeys As String(), Optional ByVal aValues As Object() = Nothing) As CCommandOrder
        Dim aOrder As CCommandOrder = Program.CreateOrder(Me, abRead, astrKeys, aValues)
        ' A cancelled order still counts as run; callers get the order back to inspect IsCanceled,
        ' ResponseCode and Values.
        Assert.True(Program.RunOrder(Me, aOrder))
        Return aOrder
    End Function

    Public ReadOnly Property Remote As ICommunicationRemote
        Get
            ' The server itself serves as the private-function interface, so events hooked here
            ' and on Environment.Communication come from the same object.
            Return Me
        End Get
    End Property

    Public ReadOnly Property TheMirror As CMirror
        Get
            Return CType(Mirror, CMirror)
        End Get
    End Property

    Public ReadOnly Property ComModule As CZenvitecCommunicationModule
        Get
            Return m_ComModule
        End Get
    End Property

    Public Function CachedModelBase() As CModelBase
        Return GetCachedModelBase()
    End Function

    Public Function CancelById(ByVal astrInvokeId As String) As Boolean
        Return CancelTransaction(astrInvokeId)
    End Function

    Public Function Register(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
        Return RegisterGlobalUpdate(anContext, aTrigger)
    End Function

    Public Function Deregister(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
        Return DeregisterGlobalUpdate(anContext, aTrigger)
    End Function

    Public Sub TerminateGUI()
        OnTerminateGUI()
    End Sub

    Protected Overrides Function ReadCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        ' Keys are recorded before the Hold check, so held lists show up in DeviceKeys as well.
        DeviceKeys.AddRange(aCommandList.Select(Function(c) c.ServerKey))
        If Hold Then
            Held.Add(aCommandList)
            ' Reporting True without calling the base accepts the list but never completes it,
            ' which leaves it running for cancel tests.
            Return True
        End If
        Return MyBase.ReadCommandList(aCommandList)
    End Function

    Protected Overrides Function CancelExecutingCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        ' Recorded before the base call, so every cancel attempt is seen even if the base returns
        ' False.
        Cancelled.Add(aCommandList)
        Return MyBase.CancelExecutingCommandList(aCommandList)
    End Function
End Class

''' <summary>
''' Records the private-function events of a server as text, in the order raised.
''' </summary>
Public Class CEventRecorder
    ''' <summary>
    ''' Events may be raised on other threads, so every access takes a lock on this list.
    ''' </summary>
    Private ReadOnly m_Events As New List(Of String)()

    Public Sub New(ByVal aRemote As ICommunicationRemote)
        AddHandler aRemote.CreateEventStream, Sub(n) Add("stream " & n)
        ' Formats give texts such as "stream 2", "read Speed=10" and "error Tag: coCommError".
        AddHandler aRemote.ReadAsyncEvent, Sub(e) Add("read " & e.Item & "=" & e.Value)
        AddHandler aRemote.WriteAsyncEvent, Sub(e) Add("write " & e.Item)
        AddHandler aRemote.ErrorAsyncEvent, Sub(e) Add("error " & e.Item & ": " & e.ErrorCode.Text)
    End Sub

    Private Sub Add(ByVal astrEvent As String)
        SyncLock m_Events
            m_Events.Add(astrEvent)
        End SyncLock
    End Sub

    ''' <summary>The next anCount events, once they are all there.</summary>
    Public Function Take(ByVal anCount As Integer) As String()
        CTestServer.WaitFor(Function() m_Events.Count >= anCount)
        SyncLock m_Events
            Dim astrEvents As String() = m_Events.Take(anCount).ToArray()
            ' Removing what was taken makes the next Take start at the following event.
            m_Events.RemoveRange(0, anCount)
            Return astrEvents
        End SyncLock
    End Function
End Class
