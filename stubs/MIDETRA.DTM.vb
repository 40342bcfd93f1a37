' Stand-in for the environment of the device type manager: the event log, the database provider
' that the data model reads the model through, and the server as communication for the private
' functions once it is connected.
Namespace MIDETRA.DTM

    Public Class CAppEnvironment
        Implements IDisposable

        Public Sub New(ByVal aEventLog As IEventLog)
            EventLog = aEventLog
        End Sub

        Public ReadOnly Property EventLog As IEventLog
        Public ReadOnly Property DatabaseProvider As IDatabaseProvider
        Public ReadOnly Property Communication As ICommunicationRemote

        Public Sub SetDatabaseProvider(ByVal aProvider As IDatabaseProvider)
            _DatabaseProvider = aProvider
        End Sub

        Public Sub SetCommunication(ByVal aCommunication As ICommunicationRemote)
            _Communication = aCommunication
        End Sub

        ''' <summary>
        ''' The environment of a subserver: the same event log, its own provider and communication.
        ''' </summary>
        Public Function Clone(ByVal aProvider As IDatabaseProvider, ByVal aCommunication As ICommunicationRemote) As CAppEnvironment
            Dim aEnvironment As New CAppEnvironment(EventLog)
            aEnvironment.SetDatabaseProvider(aProvider)
            aEnvironment.SetCommunication(aCommunication)
            Return aEnvironment
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _DatabaseProvider = Nothing
            _Communication = Nothing
        End Sub
    End Class

End Namespace
