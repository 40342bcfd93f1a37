' Tracks running communication transactions by invoke id: StartTransaction registers a progress
' and TransactionFinished removes it, each returning False for null or unmanaged progresses.
Imports MIDETRA.DTM.Model.CommunicationModel

Public Class CProgressManager

    ''' <summary>
    ''' Keyed by invoke id; holds the phase captured at start.
    ''' </summary>
    Dim m_Progresses As New Dictionary(Of String, CCommunicationProgress.ePhase)


    Public Function StartTransaction(ByVal aProgress As CCommunicationProgress) As Boolean
        If aProgress Is Nothing OrElse aProgress.IsUnManaged Then
            Return False
        End If

        Dim strId As String = aProgress.InvokeId

        ' A duplicate id returns False and keeps the first entry.
        If m_Progresses.ContainsKey(strId) Then
            Return False
        End If

        m_Progresses.Add(strId, aProgress.Phase)
        Return True
    End Function


    Public Function TransactionFinished(ByVal aProgress As CCommunicationProgress) As Boolean

        If aProgress Is Nothing OrElse aProgress.IsUnManaged Then
            Return False
        End If

        Dim strId As String = aProgress.InvokeId

        ' Returns False for unknown ids, such as a second finish.
        If Not m_Progresses.ContainsKey(strId) Then
            Return False
        End If

        m_Progresses.Remove(strId)

        Return True
    End Function

    Public ReadOnly Property RunningTransactionsCount() As Integer
        Get
            Return m_Progresses.Count
        End Get
    End Property

End Class
