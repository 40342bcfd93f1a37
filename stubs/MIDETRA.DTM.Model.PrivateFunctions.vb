' Stand-in for the private-function interfaces of the device model, through which the GUI reads
' and writes the device asynchronously and gets the results as events.
Namespace MIDETRA.DTM.Model.PrivateFunctions

    Public Delegate Sub ProgressDelegate(ByVal anPercent As Integer)

    Public Enum TValidateType
        afterWrite
        vtNone
        vtOnce
    End Enum

    Public Interface ICommunicationItemEventArgs
        ReadOnly Property Item As String
        ''' <summary>Nothing for a data event.</summary>
        ReadOnly Property ErrorCode As CProcessTagErrorCode
    End Interface

    Public Interface IReadItemEventArgs
        Inherits ICommunicationItemEventArgs
        ReadOnly Property Value As String
    End Interface

    ''' <summary>
    ''' Reports 0 percent to the caller's delegate when the transaction starts, 100 when done.
    ''' </summary>
    Public Class CPrivateFunctionsProgress
        Inherits CCommunicationProgress

        Private ReadOnly m_ProgressDelegate As ProgressDelegate

        Public Sub New(ByVal astrInvokeId As String, ByVal aProgressDelegate As ProgressDelegate)
            MyBase.New(astrInvokeId)
            m_ProgressDelegate = aProgressDelegate
        End Sub

        Public Overrides Property Phase As ePhase
            Get
                Return MyBase.Phase
            End Get
            Set(ByVal Value As ePhase)
                MyBase.Phase = Value
                m_ProgressDelegate(If(Value = ePhase.phDone, 100, 0))
            End Set
        End Property
    End Class

    Public Interface ICommunication
        Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String)
    End Interface

    Public Interface ICommunicationRemote
        Inherits ICommunication
        Sub abortAllAsync()
        Event ErrorAsyncEvent(ByVal a_ErrorAsyncEvent As ICommunicationItemEventArgs)
        Property invokeControl As System.Windows.Forms.Control
        Sub readAsync(ByVal a_strItem As String)
        Sub readAsyncGroup(ByVal a_strItems As String())
        Sub readAsync(ByVal a_strRequestParameters As String(), ByVal a_strRequestParameterValues As String(), ByVal a_strItem As String)
        Sub readAsyncGroup(ByVal a_strRequestParameters As String(), ByVal a_strRequestParameterValues As String(), ByVal a_strItems As String())
        Sub readCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate)
        Event ReadAsyncEvent(ByVal a_ReadAsyncEvent As IReadItemEventArgs)
        Sub writeAsyncGroup(ByVal a_strItems As String(), ByVal a_strValues As String())
        Event WriteAsyncEvent(ByVal a_WriteAsyncEvent As ICommunicationItemEventArgs)
        Sub writeCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate)
        Function openConnection(ByVal anValidate As TValidateType) As Boolean
        Sub closeConnection()
        Event CreateEventStream(ByVal anEventCount As Integer)
        Event OnDisconnect(ByVal abDisconnect As Boolean)
    End Interface

End Namespace
