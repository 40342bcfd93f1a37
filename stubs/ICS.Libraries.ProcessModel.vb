' Stand-in for the process model of the ICS process-model library, written from what the data
' server calls: history clients, transaction ids, orders and their values, the mirror's image and
' the transaction-server base through which the host executes and cancels orders.
Namespace ICS.Libraries.ProcessModel

    Public Class CProcessHistoryClient
        Implements ICloneable

        Protected Sub New(ByVal aClient As CProcessHistoryClient)
            Name = aClient.Name
        End Sub

        Public Sub New(ByVal astrName As String)
            Name = astrName
        End Sub

        Public ReadOnly Property Name As String

        Public Overridable Function Clone() As Object Implements ICloneable.Clone
            Return New CProcessHistoryClient(Me)
        End Function
    End Class

    Public Interface IProcessTransId
        ReadOnly Property IsDefined As Boolean
        Property ServerKey As String
    End Interface

    ''' <summary>
    ''' A transaction id of a mirror. Id 0 is undefined; the mirror hands out defined ids.
    ''' </summary>
    Public Class CProcessTransId
        Implements IProcessTransId

        Public Sub New()
        End Sub

        Public Sub New(ByVal anMirrorId As Integer, ByVal anId As Integer)
            MirrorId = anMirrorId
            Id = anId
        End Sub

        Public ReadOnly Property MirrorId As Integer
        Public ReadOnly Property Id As Integer

        Public ReadOnly Property IsDefined As Boolean Implements IProcessTransId.IsDefined
            Get
                Return Id > 0
            End Get
        End Property

        Public Property ServerKey As String Implements IProcessTransId.ServerKey
    End Class

    Public Class CProcessTransIdList
        Inherits List(Of IProcessTransId)
    End Class

    Public Class CProcessTagList
        Inherits List(Of String)
    End Class

    Public Class CProcessValue
        Public Sub New(ByVal aValue As Object)
            Value = aValue
        End Sub

        Public ReadOnly Property Value As Object
    End Class

    ''' <summary>
    ''' Fires when a global action is entered in the context it is registered for.
    ''' </summary>
    Public Class CProcessTrigger
        Public Event Triggered(ByVal aTrigger As CProcessTrigger)

        Friend Sub Fire()
            RaiseEvent Triggered(Me)
        End Sub
    End Class

    Public Class CProcessTagErrorCode
        Public Enum eTier
            ZenvitecCodeTier
        End Enum

        Public Sub New(ByVal anCode As Integer, ByVal anTier As eTier, ByVal astrText As String)
            Code = anCode
            Tier = anTier
            Text = astrText
        End Sub

        Public ReadOnly Property Code As Integer
        Public ReadOnly Property Tier As eTier
        Public ReadOnly Property Text As String
    End Class

    ''' <summary>
    ''' An order: transaction ids with one value each (Nothing until read).
    ''' </summary>
    Public Class CProcessOrder
        Public Enum eState
            asFinished
            asError
            asWaiting
            asProcessing
        End Enum

        Public Delegate Sub ProcessCallbackDelegate(ByVal aOrder As CProcessOrder)

        Public ReadOnly Property TransIdList As New CProcessTransIdList()
        Public ReadOnly Property Values As New List(Of CProcessValue)()
        Public Property InvokeId As String = Guid.NewGuid().ToString()
        Public Property IsRead As Boolean = True
        Public Property IsCanceled As Boolean
        Public Property IsSyncRegistered As Boolean
        Public Property State As eState = eState.asProcessing

        Public Sub Add(ByVal aTransId As IProcessTransId, ByVal aValue As CProcessValue)
            TransIdList.Add(aTransId)
            Values.Add(aValue)
        End Sub

        Public Sub SetWaitProcessed()
            State = eState.asWaiting
        End Sub
    End Class

    Public Class CTransClient
        Public Delegate Function DispatchDelegate(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean

        Public Sub New(ByVal astrInvokeId As String)
            InvokeId = astrInvokeId
        End Sub

        Public ReadOnly Property InvokeId As String
    End Class

    ''' <summary>
    ''' The device image of a server: values by server key, and the transaction ids it hands out.
    ''' </summary>
    Public Class CProcessMirror
        Private Shared s_nLastMirrorId As Integer

        Protected Sub New(ByVal aOwner As CProcessTransServer)
            Owner = aOwner
            MaxTransId = New CProcessTransId(Interlocked.Increment(s_nLastMirrorId), 0)
        End Sub

        Protected ReadOnly Property Owner As CProcessTransServer

        ''' <summary>The last transaction id handed out.</summary>
        Public Property MaxTransId As CProcessTransId

        Public ReadOnly Property Values As New Dictionary(Of String, CProcessValue)()

        Friend Function NewTransId(ByVal astrServerKey As String) As CProcessTransId
            SyncLock Me
                MaxTransId = New CProcessTransId(MaxTransId.MirrorId, MaxTransId.Id + 1)
                MaxTransId.ServerKey = astrServerKey
                Return MaxTransId
            End SyncLock
        End Function
    End Class

    Public MustInherit Class CProcessTransServer
        Inherits ICS.Libraries.IpcNet.CTransServer

        Private ReadOnly m_SubServers As New List(Of CProcessTransServer)()

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' A subserver of aServer; with abShareMirror it serves the main server's mirror.
        ''' </summary>
        Protected Sub New(ByVal aServer As CProcessTransServer, ByVal abShareMirror As Boolean)
            IsSubserver = True
            aServer.m_SubServers.Add(Me)
            If abShareMirror Then
                Mirror = aServer.Mirror
            End If
        End Sub

        Protected Property Mirror As CProcessMirror

        Protected ReadOnly Property IsSubserver As Boolean

        Protected Function GetSubServers() As CProcessTransServer()
            Return m_SubServers.ToArray()
        End Function

        Protected MustOverride Function ReadProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
        Protected MustOverride Function WriteProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
        Protected MustOverride Function CreateModelBase() As Object

        Protected Overridable Function CancelTransaction(ByVal astrInvokeId As String) As Boolean
            Return False
        End Function

        Public Overridable ReadOnly Property ConnectState As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overridable Function CreateProcessOrder() As CProcessOrder
            Return New CProcessOrder()
        End Function

        ''' <summary>
        ''' A new defined id of the mirror; the tag address is its server key.
        ''' </summary>
        Public Overridable Function GetTransId(ByVal astrBlockName As String, ByVal astrTagAdress As String, ByVal aType As System.TypeCode, ByVal aTransId As IProcessTransId, ByVal aServerArgs() As Object) As IProcessTransId
            Return Mirror.NewTransId(astrTagAdress)
        End Function

        ''' <summary>
        ''' Host entry: the order is read or written on the worker thread. Unless that leaves it
        ''' waiting for the device, the callback is called with the order at once.
        ''' </summary>
        Public Sub Execute(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate)
            Post(Sub()
                     Dim eRes As CProcessOrder.eState
                     If aOrder.IsRead Then
                         eRes = ReadProcessOrder(aOrder, apCallback)
                     Else
                         eRes = WriteProcessOrder(aOrder, apCallback)
                     End If
                     If eRes <> CProcessOrder.eState.asWaiting AndAlso apCallback IsNot Nothing Then
                         apCallback(aOrder)
                     End If
                 End Sub)
        End Sub

        Public Sub Cancel(ByVal astrInvokeId As String)
            Post(Sub() CancelTransaction(astrInvokeId))
        End Sub
    End Class

    ''' <summary>
    ''' A server without device: reads are served from the mirror's image, writes are stored in it.
    ''' </summary>
    Public MustInherit Class CVirtualTransServer
        Inherits CProcessTransServer

        Protected Sub New()
        End Sub

        Protected Sub New(ByVal aServer As CProcessTransServer, ByVal abShareMirror As Boolean)
            MyBase.New(aServer, abShareMirror)
        End Sub

        Protected Overrides Function ReadProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
            For i As Integer = 0 To aOrder.TransIdList.Count - 1
                Dim aValue As CProcessValue = Nothing
                Mirror.Values.TryGetValue(aOrder.TransIdList(i).ServerKey, aValue)
                aOrder.Values(i) = aValue
            Next
            Return CProcessOrder.eState.asFinished
        End Function

        Protected Overrides Function WriteProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
            For i As Integer = 0 To aOrder.TransIdList.Count - 1
                Mirror.Values(aOrder.TransIdList(i).ServerKey) = aOrder.Values(i)
            Next
            Return CProcessOrder.eState.asFinished
        End Function
    End Class

End Namespace
