''' <summary>
''' The example device server. Its device is a dictionary of values by server key: each command of
''' a list is read from it or written to it, by the command's own type, and the list is done.
''' </summary>
Public Class CExampleServer
    Inherits CTransServer

    Private ReadOnly m_strModelPath As String

    Public ReadOnly Property Device As New Dictionary(Of String, Object)()

    Public Sub New(ByVal aEnvironment As CAppEnvironment, ByVal astrModelPath As String)
        MyBase.New(aEnvironment)
        m_strModelPath = astrModelPath
    End Sub

    ''' <summary>
    ''' A subserver of a started main server, on the same model.
    ''' </summary>
    Public Sub New(ByVal aServer As CExampleServer)
        MyBase.New(aServer)
        m_strModelPath = aServer.m_strModelPath
        Device = aServer.Device
    End Sub

    ''' <summary>
    ''' Starts the server; global updates online are logged from then on.
    ''' </summary>
    Public Function Start() As Boolean
        If Not Startup() Then
            Return False
        End If
        Dim aTrigger As New CProcessTrigger()
        AddHandler aTrigger.Triggered, Sub(t) CTraceLog.TraceCC(EventLog, "global update")
        Return RegisterGlobalUpdate(CParameter.eControlingContext.ccOnline, aTrigger)
    End Function

    ''' <summary>
    ''' The mirror is made when the server starts.
    ''' </summary>
    Protected Overrides Function InitASR() As Boolean
        Mirror = New CMirror(Me)
        Return MyBase.InitASR()
    End Function

    Protected Overrides Function VerifyModel() As Boolean
        Return VerifyModel(GetType(CExampleServer), AppDomain.CurrentDomain.BaseDirectory, m_strModelPath)
    End Function

    Protected Overrides Function CreateModelBase() As Object
        Return New CModelBase(m_strModelPath)
    End Function

    Protected Overrides Function OpenConnection() As Boolean
        Return True
    End Function

    Protected Overrides Sub CloseConnection()
    End Sub

    Protected Overrides Function ReadCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        For Each aCommand As CCommand In aCommandList
            If aCommand.Type = CCommand.eType.ctRead Then
                Dim aValue As Object = Nothing
                Device.TryGetValue(aCommand.ServerKey, aValue)
                aCommand.Value = aValue
            Else
                Device(aCommand.ServerKey) = aCommand.Value
            End If
        Next
        Return ExecuteCompleted(aCommandList, CCommandList.eTransResult.trSuccess)
    End Function

    Protected Overrides Function WriteCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        Return ReadCommandList(aCommandList)
    End Function

    Protected Overrides Function CancelExecutingCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        Return ExecuteCompleted(aCommandList, CCommandList.eTransResult.trCanceled)
    End Function
End Class
