' Stand-in for the event log of the ICS process-model library, written from what the data server
' calls: traces go to the given log, or to System.Diagnostics.Trace when there is none.
Namespace ICS.Libraries.EventLog

    Public Interface IEventLog
        Sub Write(ByVal astrText As String)
    End Interface

    Public Class CTraceLog

        Public Shared Sub Trace(ByVal astrText As String)
            System.Diagnostics.Trace.WriteLine(astrText)
        End Sub

        Public Shared Sub TraceCC(ByVal aLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Dim strText As String = String.Format(astrFormat, aArgs)
            If aLog Is Nothing Then
                Trace(strText)
            Else
                aLog.Write(strText)
            End If
        End Sub

        Public Shared Sub TraceErrorExceptionCC(ByVal aLog As IEventLog, ByVal aException As Exception)
            TraceCC(aLog, "{0}", aException)
        End Sub
    End Class

End Namespace
