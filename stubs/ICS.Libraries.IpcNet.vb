' Stand-in for the IPC transaction-server base of the ICS process-model library. There is no
' remoting here: the server is always in the virtual state and runs posted work on one worker
' thread, started only when InitASR passes.
Namespace ICS.Libraries.IpcNet

    Public MustInherit Class CTransServer

        Public Enum eState
            stVirtual
        End Enum

        Private ReadOnly m_Work As New BlockingCollection(Of Action)()

        Public ReadOnly Property ASRState As eState = eState.stVirtual

        Protected Function StartThread() As Boolean
            If Not InitASR() Then
                Return False
            End If

            Dim aThread As New Thread(AddressOf RunWork)
            aThread.IsBackground = True
            aThread.Start()
            Return True
        End Function

        Private Sub RunWork()
            For Each aWork As Action In m_Work.GetConsumingEnumerable()
                Try
                    aWork()
                Catch exp As Exception
                    CTraceLog.TraceErrorExceptionCC(EventLog, exp)
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Queues work for the worker thread. Work posted after Stop is dropped.
        ''' </summary>
        Protected Sub Post(ByVal aWork As Action)
            If Not m_Work.IsAddingCompleted Then
                m_Work.Add(aWork)
            End If
        End Sub

        ''' <summary>
        ''' The worker thread ends once the work already posted is done.
        ''' </summary>
        Protected Sub [Stop]()
            m_Work.CompleteAdding()
        End Sub

        Protected Overridable Function InitASR() As Boolean
            Return True
        End Function

        Protected Overridable ReadOnly Property EventLog As IEventLog
            Get
                Return Nothing
            End Get
        End Property
    End Class

End Namespace
