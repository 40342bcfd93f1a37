' Turns process orders and remote read and write requests into asynchronous command lists, sends
' them through a communication module and reports the results back as events. Derived servers
' supply the transport hooks, and ExecuteCompleted is where a finished command list is
' unregistered and its callback invoked. A main server shares its cached model base with
' subservers made by the copy constructor, and shares its communication module too when already
' connected; CreateCommunicationModule, StopCommunicationModule and SetLanguage fan out to those
' subservers. All model base access is serialized on one lock object, which also guards an idle
' timer that closes the model base. Until CreateCommunicationModule has connected the server,
' orders fall back to the base class.
Imports System.Threading

Imports ICS.Libraries
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.VirtDatabase
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.Core
Imports ICS.Libraries.Signature
Imports MIDETRA.DTM
Imports MIDETRA.DTM.Model
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.ChannelModel
Imports MIDETRA.DTM.Model.PrivateFunctions
Imports MIDETRA.DTM.PrivateFunctions

''' <summary>
''' Concrete servers derive from this class and implement the abstract transport hooks. An instance
''' registers itself with its environment as database provider on construction, and as the
''' communication object once connected.
''' </summary>
Public MustInherit Class CTransServer
    Inherits CVirtualTransServer
    Implements MIDETRA.DTM.Model.DataModel.IDependParseProvider
    Implements IDeviceProvider
    Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote
    Implements MIDETRA.DTM.Model.DataModel.IDatabaseProvider

    ''' <summary>
    ''' The state is csNotConnected until communication first starts and csConnected after
    ''' StartCommunication succeeds. It becomes csVirtual after StopCommunication, which never
    ''' returns it to csNotConnected.
    ''' </summary>
    Public Enum eConnectState As Integer
        csNotConnected = 0
        csVirtual = 1
        csConnected = 2
    End Enum

    Private m_ConnectState As eConnectState = eConnectState.csNotConnected
    Private m_ProgressManager As CProgressManager = Nothing
    ''' <summary>
    ''' Command lists currently being executed, keyed by their ServerInvokeId. Entries are added in
    ''' ExecuteCommandList and removed in ExecuteCompleted. Shutdown, CancelTransaction and
    ''' abortAllAsync look them up here.
    ''' </summary>
    Private m_CurrentExecuted As New Hashtable()
    ''' <summary>
    ''' Holds a language table that could not be applied because no mirror existed when SetLanguage
    ''' ran. Startup hands it to the mirror and clears it. While it is set, the dictionary lookups
    ''' prefer it over the mirror.
    ''' </summary>
    Private m_LanguageTable As CLanguageTable = Nothing

    Private m_Environment As CAppEnvironment = Nothing

    ''' <summary>
    ''' Control used to marshal result events onto its thread, set through the invokeControl
    ''' property. When it is Nothing, events are raised on the calling thread.
    ''' </summary>
    Private m_ICSyncControl As System.Windows.Forms.Control = Nothing
    ''' <summary>
    ''' Validation mode for asynchronous group requests. openConnection sets it and closeConnection
    ''' restores afterWrite. vtOnce is downgraded to vtNone after the first request that uses it.
    ''' </summary>
    Private m_nValidateType As TValidateType = TValidateType.afterWrite

    Protected m_ComModule As CZenvitecCommunicationModule = Nothing
    Protected m_ChannelModule As CZenvitecChannelModule = Nothing

    ''' <summary>
    ''' Shared between a main server and every subserver made with the copy constructor, so all of
    ''' them see one model base and one lock.
    ''' </summary>
    Private m_CachedModelBase As CCachedModelBase = Nothing

    ''' <summary>
    ''' Transport hooks for derived servers. ReadCommandList and WriteCommandList are called only
    ''' after the command list has been registered and the module has started communicating; a False
    ''' result makes ExecuteCommandList report asError.
    ''' </summary>
    Protected MustOverride Function OpenConnection() As Boolean
    Protected MustOverride Sub CloseConnection()
    Protected MustOverride Function ReadCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
    Protected MustOverride Function WriteCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
    Protected MustOverride Function CancelExecutingCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean

    ''' <summary>
    ''' Called from InitASR once base initialization has succeeded; a False result fails
    ''' initialization.
    ''' </summary>
    Protected MustOverride Function VerifyModel() As Boolean

    ''' <summary>
    ''' Main-server constructor. The environment is told to use this server as database provider
    ''' before the model base cache is created. The cache keeps a reference back to this server so
    ''' it can create model bases.
    ''' </summary>
    Protected Sub New(ByVal aEnvironment As CAppEnvironment)
        m_Environment = aEnvironment
        m_Environment.SetDatabaseProvider(Me)

        m_CachedModelBase = New CCachedModelBase(Me)
    End Sub

    ''' <summary>
    ''' Subserver constructor. It clones the environment bound to the new instance and shares the
    ''' parent's model base cache. When the parent is already connected, it also takes over the
    ''' parent's communication module and connected state with a fresh progress manager, so it can
    ''' execute orders without calling StartCommunication.
    ''' </summary>
    Protected Sub New(ByVal aServer As CTransServer)
        MyBase.New(aServer, False)
        m_Environment = aServer.m_Environment.Clone(Me, Me)
        m_CachedModelBase = aServer.m_CachedModelBase

        If aServer.m_ConnectState = eConnectState.csConnected Then
            m_ConnectState = eConnectState.csConnected
            m_ComModule = aServer.m_ComModule
            m_ProgressManager = New CProgressManager()
        End If
    End Sub

    ''' <summary>
    ''' Raises one error event per item. An exception thrown by a handler is traced and the loop
    ''' moves on, so one failing subscriber does not suppress the remaining items. A Nothing array
    ''' raises no events.
    ''' </summary>
    Private Sub RaiseErrorEvents(ByVal aItems As ICommunicationItemEventArgs())

        If aItems Is Nothing Then
            Exit Sub
        End If

        For i As Integer = 0 To aItems.Length - 1
            Try
                RaiseEvent ICommunication_ErrorAsyncEvent(aItems(i))
            Catch exp As Exception
                CTraceLog.TraceErrorExceptionCC(EventLog, exp)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Same per-item isolation as RaiseErrorEvents, applied to write results.
    ''' </summary>
    Private Sub RaiseWriteEvents(ByVal aItems As ICommunicationItemEventArgs())
        If aItems Is Nothing Then
            Exit Sub
        End If

        For i As Integer = 0 To aItems.Length - 1
            Try
                RaiseEvent ICommunication_WriteAsyncEvent(aItems(i))
            Catch exp As Exception
                CTraceLog.TraceErrorExceptionCC(EventLog, exp)
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Same per-item isolation, applied to read results that carry values.
    ''' </summary>
    Private Sub RaiseReadEvents(ByVal aItems As IReadItemEventArgs())
        If aItems Is Nothing Then
            Exit Sub
        End If

        For i As Integer = 0 To aItems.Length - 1
            Try
                RaiseEvent ICommunication_ReadAsyncEvent(aItems(i))
            Catch exp As Exception
                CTraceLog.TraceErrorExceptionCC(EventLog, exp)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Runs on the invoke control's thread when one is set, and raises nothing for a canceled
    ''' order. Otherwise it fetches the order's read and error items, and CreateEventStream
    ''' announces their total before any item event. For example, 3 read items and 1 error item give
    ''' CreateEventStream(4), then the three read events, then the error event. An order with no
    ''' items raises no events at all.
    ''' </summary>
    Private Function SyncPrivateFunctionReadCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        If aOrder.IsCanceled Then
            Return True
        End If

        Dim aErrorItems As ICommunicationItemEventArgs() = Nothing
        Dim aReadItems As IReadItemEventArgs() = Nothing
        CType(aOrder, CCommandOrder).GetReadItems(aReadItems, aErrorItems)
        Dim nEventCount As Integer = aReadItems.Length + aErrorItems.Length
        If nEventCount = 0 Then
            Return True
        End If

        RaiseEvent ICommunication_CreateEventStream(nEventCount)

        RaiseReadEvents(aReadItems)
        RaiseErrorEvents(aErrorItems)
        Return True
    End Function

    ''' <summary>
    ''' Read callback handed to the mirror. When called off the invoke control's thread, it blocks
    ''' in Control.Invoke until the synchronous handler has run there. The delegate sits in a Static
    ''' local, so it is created once per server instance. An InvalidOperationException on this path,
    ''' such as Invoke throws when the control has no window handle, is traced with the client's
    ''' invoke id and reported as False instead of propagating.
    ''' </summary>
    Private Function PrivateFunctionReadCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        Try
            If m_ICSyncControl IsNot Nothing AndAlso m_ICSyncControl.InvokeRequired Then
                Static _callDelegate As CTransClient.DispatchDelegate = AddressOf SyncPrivateFunctionReadCallback
                m_ICSyncControl.Invoke(_callDelegate, New Object() {aTransClient, aOrder})
            Else
                SyncPrivateFunctionReadCallback(aTransClient, aOrder)
            End If
            Return True
        Catch exp As InvalidOperationException
            CTraceLog.TraceCC(EventLog, "PrivateFunctionReadCallback to {0} dismissed: {1}", aTransClient.InvokeId, exp.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Write counterpart of SyncPrivateFunctionReadCallback. Write items and error items are
    ''' counted and announced with CreateEventStream, then the write events are raised, then the
    ''' error events.
    ''' </summary>
    Private Function SyncPrivateFunctionWriteCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        If aOrder.IsCanceled Then
            Return True
        End If

        Dim aErrorItems As ICommunicationItemEventArgs() = Nothing
        Dim aWriteItems As ICommunicationItemEventArgs() = Nothing
        CType(aOrder, CCommandOrder).GetWriteItems(aWriteItems, aErrorItems)

        Dim nEventCount As Integer = aWriteItems.Length + aErrorItems.Length
        If nEventCount = 0 Then
            Return True
        End If

        RaiseEvent ICommunication_CreateEventStream(nEventCount)

        RaiseWriteEvents(aWriteItems)
        RaiseErrorEvents(aErrorItems)
        Return True
    End Function

    ''' <summary>
    ''' Write counterpart of PrivateFunctionReadCallback, with the same marshalling and the same
    ''' handling of InvalidOperationException.
    ''' </summary>
    Private Function PrivateFunctionWriteCallback(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        Try
            If m_ICSyncControl IsNot Nothing AndAlso m_ICSyncControl.InvokeRequired Then
                Static _callDelegate As CTransClient.DispatchDelegate = AddressOf SyncPrivateFunctionWriteCallback
                m_ICSyncControl.Invoke(_callDelegate, New Object() {aTransClient, aOrder})
            Else
                SyncPrivateFunctionWriteCallback(aTransClient, aOrder)
            End If
            Return True
        Catch exp As InvalidOperationException
            CTraceLog.TraceCC(EventLog, "PrivateFunctionWriteCallback to {0} dismissed: {1}", aTransClient.InvokeId, exp.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds the command list for an order's trans ids from the communication module. anRes is
    ''' assigned only on failure. With no module, no commands, or a command list that cannot be
    ''' wrapped, the order is canceled with coNoCommand, anRes becomes asFinished and Nothing is
    ''' returned. On success the caller's value of anRes is left unchanged.
    ''' </summary>
    Private Function CreateAsyncCommandList(ByVal aCmdType As CCommand.eType, ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate, ByRef anRes As CProcessOrder.eState) As CAsyncCommandList
        Dim aTransIdList As CProcessTransIdList = aOrder.TransIdList
        Dim aCommandList As CCommandList = Nothing

        If m_ComModule IsNot Nothing Then
            aCommandList = m_ComModule.GetMultiCommands(aTransIdList, aCmdType)
        End If

        If aCommandList Is Nothing OrElse aCommandList.Count = 0 Then
            anRes = CancelCommandOrder(aOrder, apCallback, CCommandOrder.eResponseCode.coNoCommand)
            Return Nothing
        End If

        ' Wrapping binds the commands to the order and its callback, which ExecuteCompleted
        ' invokes later.
        Dim aAsyncCommandList As CAsyncCommandList = CAsyncCommandList.CreateFrom(aCommandList, aOrder, apCallback)
        If aAsyncCommandList Is Nothing Then
            anRes = CancelCommandOrder(aOrder, apCallback, CCommandOrder.eResponseCode.coNoCommand)
            Return Nothing

        End If

        Return aAsyncCommandList
    End Function

    ''' <summary>
    ''' Validation path: the mirror reports which parameters of the order fail validation. If even
    ''' one fails, the whole order is canceled with coValidateFailed and nothing is sent. Otherwise
    ''' read commands are built for the order, whether the order itself is a read or a write.
    ''' </summary>
    Private Function CreateValidateCommandList(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate, ByRef anRes As CProcessOrder.eState) As CAsyncCommandList
        'Validate
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        Dim aFailedList As CProcessTagList = aMirror.GetValidateFailedParams(aOrder)
        If aFailedList.Count > 0 Then
            anRes = CancelCommandOrder(aOrder, apCallback, CCommandOrder.eResponseCode.coValidateFailed)
            Return Nothing
        End If

        Return CreateAsyncCommandList(CCommand.eType.ctRead, aOrder, apCallback, anRes)
    End Function

    ''' <summary>
    ''' Aligns request values to a list of server keys by name, and unmatched keys stay Nothing. For
    ''' example, request keys A, B, C with values 1, 2, 3 and server keys C, X give 3 at index 0 and
    ''' Nothing at index 1. Nothing server keys give Nothing. A duplicated request key resolves to
    ''' its first occurrence because Array.IndexOf is used.
    ''' </summary>
    Private Shared Function SyncRequestServerKeys(ByVal astrRequestKeys As String(), ByVal aRequestValues As CProcessValue(), ByVal astrServerKeys As String()) As CProcessValue()
        If Not astrServerKeys Is Nothing Then
            Dim aTargetValues As CProcessValue() = New CProcessValue(astrServerKeys.Length - 1) {}
            For i As Integer = 0 To astrServerKeys.Length - 1
                Dim nIndex As Integer = Array.IndexOf(astrRequestKeys, astrServerKeys(i))
                If nIndex <> -1 Then
                    aTargetValues(i) = aRequestValues(nIndex)
                End If
            Next

            Return aTargetValues
        End If

        Return Nothing
    End Function

#Region "ModelBase caching methods"

    ''' <summary>
    ''' Lock object of the model base cache. Every method that uses the cached model base holds it,
    ''' and the idle timer's close takes it too. The model base therefore cannot be closed while one
    ''' of those blocks is running.
    ''' </summary>
    Protected ReadOnly Property ModelBaseCacheSyncObject() As Object
        Get
            Return m_CachedModelBase.SyncObject
        End Get
    End Property

    ''' <summary>
    ''' Opens the model base on first use and restarts the idle timer. Returns Nothing if opening
    ''' fails.
    ''' </summary>
    Protected Function GetCachedModelBase() As CModelBase
        Return m_CachedModelBase.GetOpenedModelBase
    End Function

    ''' <summary>
    ''' Closes the model base immediately and stops the idle timer; the next GetCachedModelBase
    ''' opens it again.
    ''' </summary>
    Protected Sub ResetModelBaseCache()
        m_CachedModelBase.CloseModelBase()
    End Sub
#End Region

    ''' <summary>
    ''' Starts the server thread, then applies any language table parked by SetLanguage before the
    ''' mirror existed. The field is cleared before the mirror receives the table, so the dictionary
    ''' lookups switch from the parked table to the mirror. A failed thread start is only traced;
    ''' the language is still applied and the start result is returned.
    ''' </summary>
    Protected Function Startup() As Boolean
        CTraceLog.Trace("Starting transactionserver")
        Dim bOK As Boolean = StartThread()
        If Not bOK Then
            CTraceLog.Trace("Error starting transactionserver")
        End If

        Dim aMirror As CMirror = CType(Mirror, CMirror)
        If Not aMirror Is Nothing AndAlso Not m_LanguageTable Is Nothing Then
            Dim aLanguageTable As CLanguageTable = m_LanguageTable
            m_LanguageTable = Nothing
            aMirror.SetLanguage(aLanguageTable, IsSubserver)
        End If

        Return bOK

    End Function

    ''' <summary>
    ''' Has the mirror cancel the order with the given response code and always reports asFinished.
    ''' The order paths return this value when nothing was sent.
    ''' </summary>
    Protected Function CancelCommandOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate, ByVal anErrorCode As CCommandOrder.eResponseCode) As CProcessOrder.eState
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        aMirror.CancelCommandOrder(aOrder, anErrorCode)
        Return CProcessOrder.eState.asFinished
    End Function

    Protected Function CancelCommandList(ByVal aAsyncCommandList As CAsyncCommandList, ByVal anErrorCode As CCommandOrder.eResponseCode) As CProcessOrder.eState
        Return CancelCommandOrder(aAsyncCommandList.Order, aAsyncCommandList.Callback, anErrorCode)
    End Function

    ''' <summary>
    ''' Sends a command list. When the module accepts it, the order is marked as waiting and the
    ''' list is registered under its ServerInvokeId. The read or write hook is then called according
    ''' to the order, and a hook failure returns asError. When the module is missing or refuses to
    ''' start, the order is canceled with coCommError and asFinished is returned. Otherwise
    ''' asWaiting tells the caller that the result arrives later through ExecuteCompleted.
    ''' </summary>
    Protected Function ExecuteCommandList(ByVal aAsyncCommandList As CAsyncCommandList) As CProcessOrder.eState
        Dim bOK As Boolean = m_ComModule IsNot Nothing AndAlso m_ComModule.StartCommunicate(aAsyncCommandList)
        If bOK Then
            Dim aOrder As CProcessOrder = aAsyncCommandList.Order
            aOrder.SetWaitProcessed()

            ' Registration happens before the hook runs, so a completion raised from within the
            ' hook already finds the entry. Hashtable.Add throws on a ServerInvokeId that is
            ' already registered.
            m_CurrentExecuted.Add(aAsyncCommandList.ServerInvokeId, aAsyncCommandList)

            If aOrder.IsRead Then
                bOK = ReadCommandList(aAsyncCommandList)
            Else
                bOK = WriteCommandList(aAsyncCommandList)
            End If

            If Not bOK Then
                Return CProcessOrder.eState.asError
            End If
        End If

        If Not bOK Then
            Return CancelCommandList(aAsyncCommandList, CCommandOrder.eResponseCode.coCommError)
        End If

        Return CProcessOrder.eState.asWaiting
    End Function

    ''' <summary>
    ''' Shared by ReadProcessOrder and WriteProcessOrder. Orders with ValidateType vNone get
    ''' commands of aCmdType, and any other validate type goes through CreateValidateCommandList.
    ''' When a builder returns Nothing, the cancellation state it wrote into eRes is returned.
    ''' </summary>
    Protected Function ExecuteProcessOrder(ByVal aCmdType As CCommand.eType, ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState

        Dim aDtmOrder As COrder = CType(aOrder, COrder)
        Dim eRes As CProcessOrder.eState = CProcessOrder.eState.asFinished

        'Create the commands for this order
        Dim aAsyncCommandList As CAsyncCommandList = Nothing

        Select Case aDtmOrder.ValidateType
            Case COrder.eValidateType.vNone
                aAsyncCommandList = CreateAsyncCommandList(aCmdType, aOrder, apCallback, eRes)
            Case Else
                aAsyncCommandList = CreateValidateCommandList(aOrder, apCallback, eRes)
        End Select
        If aAsyncCommandList Is Nothing Then
            Return eRes
        End If

        Return ExecuteCommandList(aAsyncCommandList)
    End Function

    ''' <summary>
    ''' Handles remote group requests. The statement is turned into a command flow class; if that
    ''' fails, the response is coInvNumOfValues. Otherwise the mirror reads or writes it under a
    ''' fresh GUID invoke id, and the private-function callbacks deliver the results as events. Any
    ''' response other than coSuccess produces one error event per server key of the statement,
    ''' carrying the dictionary text for that response code.
    ''' </summary>
    Protected Sub ExecuteAsyncGroup(ByVal aCmdType As CCommand.eType, ByVal aStatement As CCommandStatement)
        Dim aCommandFlowClass As New CCommandFlowClass()
        Dim aResponseCode As CCommandOrder.eResponseCode = CCommandOrder.eResponseCode.coSuccess
        Dim aMirror As CMirror = CType(Mirror, CMirror)

        If aCommandFlowClass.Create(aCmdType, aStatement) Then
            'Process
            Dim strInvokeId As String = Guid.NewGuid().ToString()
            ' Validation is on for every mode except vtNone. vtOnce validates this request only,
            ' then switches the server to vtNone for later requests.
            Dim bValidate As Boolean = m_nValidateType <> TValidateType.vtNone
            If m_nValidateType = TValidateType.vtOnce Then
                m_nValidateType = TValidateType.vtNone
            End If

            If aCmdType = CCommand.eType.ctRead Then
                aResponseCode = aMirror.ReadCommandFlowClass(strInvokeId, aCommandFlowClass, bValidate, AddressOf PrivateFunctionReadCallback)
            Else
                aResponseCode = aMirror.WriteCommandFlowClass(strInvokeId, aCommandFlowClass, bValidate, AddressOf PrivateFunctionWriteCallback)
            End If
        Else
            'CommandFlowClass can't be created
            aResponseCode = CCommandOrder.eResponseCode.coInvNumOfValues
        End If

        If aResponseCode <> CCommandOrder.eResponseCode.coSuccess Then

            Dim strDictionaryText As String = aMirror.GetDictonaryText(CCommandOrder.GetResponseCodeKey(aResponseCode))
            Dim aTagErrorCode As New CProcessTagErrorCode(aResponseCode, CProcessTagErrorCode.eTier.ZenvitecCodeTier, strDictionaryText)
            RaiseErrorEvents(CCommunicationItem.CreateFrom(aStatement.ServerKeys, aTagErrorCode))
        End If
    End Sub

    ''' <summary>
    ''' Forwards to the mirror. A Nothing trigger returns False without touching the mirror.
    ''' </summary>
    Protected Function RegisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
        If aTrigger Is Nothing Then
            Return False
        End If
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        Return aMirror.RegisterGlobalUpdate(anContext, aTrigger)
    End Function

    ''' <summary>
    ''' Same guard as RegisterGlobalUpdate, for removal.
    ''' </summary>
    Protected Function DeregisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
        If aTrigger Is Nothing Then
            Return False
        End If
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        Return aMirror.DeregisterGlobalUpdate(anContext, aTrigger)
    End Function

    ''' <summary>
    ''' Tells remote listeners that the connection is gone. A subserver also shuts itself down; the
    ''' main server only raises the event.
    ''' </summary>
    Protected Sub OnTerminateGUI()
        RaiseEvent ICommunication_OnDisconnect(True)
        If IsSubserver Then
            ' subserver is terminating The main server explicitely
            Shutdown()
        End If
    End Sub

    ''' <summary>
    ''' Verifies a signed data model against files at the given paths, using the version of the
    ''' assembly that defines aDtmType.
    ''' </summary>
    Protected Function VerifyModel(ByVal aDtmType As Type, ByVal astrAppPath As String, ByVal astrXmlPath As String) As Boolean
        Dim _signedDataModelProvider As New CSignedDataModelProvider
        Return _signedDataModelProvider.Verify(aDtmType, astrAppPath, astrXmlPath, CSignedDataModelProvider.eSignSource.Files, aDtmType.Assembly.GetName.Version.ToString)
    End Function

#Region "Derivable methodes"

    ''' <summary>
    ''' Called when a command list finishes. The module stops communicating for the list, and the
    ''' list is removed from the registry before its callback runs. If the order carries a current
    ''' action, the mirror's call context enters it as a global action first. And is used rather
    ''' than AndAlso, so the callback is invoked even when StopCommunicate failed. The result is
    ''' True only when stopping and the callback succeed and the transfer result is trSuccess.
    ''' </summary>
    Protected Overridable Function ExecuteCompleted(ByVal aAsyncCommandList As CAsyncCommandList, ByVal aResult As CCommandList.eTransResult) As Boolean
        Dim bOK As Boolean = m_ComModule IsNot Nothing AndAlso m_ComModule.StopCommunicate(aAsyncCommandList)
        m_CurrentExecuted.Remove(aAsyncCommandList.ServerInvokeId)

        Dim eAction As CCallContext.eAction = aAsyncCommandList.Order.CurrentAction
        If eAction <> CCallContext.eAction.a_none Then
            Dim aMirror As IMirrorGlobalData = CType(Mirror, CMirror)
            aMirror.CallContext.EnterGlobalAction(eAction)
        End If

        bOK = bOK And aAsyncCommandList.Invoke(aResult)

        If bOK Then
            If aResult = CCommandList.eTransResult.trSuccess Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Base initialization must succeed before the derived model check runs.
    ''' </summary>
    Protected Overrides Function InitASR() As Boolean
        If Not MyBase.InitASR() Then
            Return False
        End If

        Return VerifyModel()
    End Function

#End Region

    ''' <summary>
    ''' Returns Nothing once Shutdown has disposed the environment, so tracing after that point gets
    ''' no event log.
    ''' </summary>
    Protected Overrides ReadOnly Property EventLog() As ICS.Libraries.EventLog.IEventLog
        Get
            If m_Environment Is Nothing Then
                Return Nothing
            End If

            Return m_Environment.EventLog
        End Get
    End Property

    ''' <summary>
    ''' Orders registered for synchronous handling, and all orders while no communication module is
    ''' set, go to the base class. All other orders are sent to the module.
    ''' </summary>
    Protected Overrides Function ReadProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
        If aOrder.IsSyncRegistered OrElse (m_ComModule Is Nothing) Then
            Return MyBase.ReadProcessOrder(aOrder, apCallback)
        End If

        'Read process order  (read ==> WaitProcess)
        Return ExecuteProcessOrder(CCommand.eType.ctRead, aOrder, apCallback)
    End Function


    ''' <summary>
    ''' Same routing as ReadProcessOrder, using write commands.
    ''' </summary>
    Protected Overrides Function WriteProcessOrder(ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CProcessOrder.eState
        If aOrder.IsSyncRegistered OrElse (m_ComModule Is Nothing) Then
            Return MyBase.WriteProcessOrder(aOrder, apCallback)
        End If

        'Write process order
        Return ExecuteProcessOrder(CCommand.eType.ctWrite, aOrder, apCallback)
    End Function

    ''' <summary>
    ''' Invoke ids that are unknown or already finished are skipped; the result is True in every
    ''' case.
    ''' </summary>
    Protected Overrides Function CancelTransaction(ByVal astrInvokeId As String) As Boolean
        'Cancel a async transaction by invoking this function with the associated invokeid
        Dim aCommandList As CAsyncCommandList = CType(m_CurrentExecuted(astrInvokeId), CAsyncCommandList)
        If Not aCommandList Is Nothing Then
            CancelExecutingCommandList(aCommandList)
        End If
        Return True 'otherwise ErrorCode in Callbackstream 
    End Function

    ''' <summary>
    ''' Applies a model base's language table to the mirror. When no mirror exists yet, the table is
    ''' parked in m_LanguageTable for Startup instead. Always returns True.
    ''' </summary>
    Friend Function SetLanguage(ByVal aModelBase As CModelBase) As Boolean
        Dim aLanguageTable As CLanguageTable = aModelBase.LanguageTable

        Dim aMirror As CMirror = TryCast(Mirror, CMirror)
        If aMirror Is Nothing Then
            m_LanguageTable = aLanguageTable
        Else
            m_LanguageTable = Nothing
            aMirror.SetLanguage(aLanguageTable, IsSubserver)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Connects this server to a shared communication module, returning True at once if already
    ''' connected. The mirror must accept the model base, communication base and module first. Only
    ''' then is the module stored, the state set to csConnected, a new progress manager created and
    ''' the server registered with its environment as communication object.
    ''' </summary>
    Friend Function StartCommunication(ByVal aModelBase As CModelBase, ByVal aComBase As CCommunicationBase, ByVal aComModule As CZenvitecCommunicationModule) As Boolean
        If m_ConnectState = eConnectState.csConnected Then
            Return True
        End If

        Dim aMirror As CMirror = CType(Mirror, CMirror)

        If Not aMirror.InitCommunication(aModelBase, aComBase, aComModule) Then
            Return False
        End If

        m_ComModule = aComModule

        m_ConnectState = eConnectState.csConnected
        m_ProgressManager = New CProgressManager()

        m_Environment.SetCommunication(Me)
        Return True
    End Function

    ''' <summary>
    ''' Disconnects unconditionally. The module reference is dropped first, so new orders fall back
    ''' to the base class, and then the mirror's communication is cleared. Errors there and while
    ''' notifying the environment and listeners are traced, not thrown. The state ends as csVirtual
    ''' and the progress manager is dropped, so the device transaction callbacks return False
    ''' afterwards.
    ''' </summary>
    Friend Function StopCommunication() As Boolean
        m_ComModule = Nothing
        Try
            Dim aMirror As CMirror = CType(Mirror, CMirror)
            If Not (aMirror Is Nothing) Then
                aMirror.ClearCommunication()
            End If
        Catch exp As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, exp)
        End Try

        m_ConnectState = eConnectState.csVirtual
        m_ProgressManager = Nothing

        Try
            m_Environment.SetCommunication(Nothing)
            RaiseEvent ICommunication_OnDisconnect(True)
        Catch exp As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, exp)
        End Try
        Return True
    End Function

    ReadOnly Property Environment() As CAppEnvironment
        Get
            Return m_Environment
        End Get
    End Property

    ''' <summary>
    ''' When connected, cancels every registered command list and polls every 100 ms until the
    ''' progress manager reports no running transactions. The wait lasts at most 5000 ms, or 50
    ''' rounds. Then communication stops for all subservers and this server, and the model base
    ''' cache is closed. The base server is stopped and the environment disposed only when the base
    ''' is in the stVirtual state.
    ''' </summary>
    Sub Shutdown()
        If m_ConnectState = eConnectState.csConnected Then
            Dim nTimeOut As Integer = 5000
            Dim aProgressItem As CProgressManager = m_ProgressManager
            While Not aProgressItem Is Nothing AndAlso aProgressItem.RunningTransactionsCount > 0 AndAlso nTimeOut > 0
                'Cancel a async transaction by invoking this function with the associated invokeid
                Dim aInvokeIdList As New ArrayList()
                ' The keys are copied first because completions remove entries from
                ' m_CurrentExecuted, and enumerating a Hashtable while it changes throws.
                aInvokeIdList.AddRange(m_CurrentExecuted.Keys)
                For Each strInvokeId As String In aInvokeIdList
                    CancelTransaction(strInvokeId)
                Next

                Thread.Sleep(100)
                nTimeOut = nTimeOut - 100
            End While
        End If

        StopCommunicationModule()

        ResetModelBaseCache()

        If ASRState = ICS.Libraries.IpcNet.CTransServer.eState.stVirtual Then
            CTraceLog.TraceCC(EventLog, "Start terminating Server ...")

            'trigger the "finished" event, on which the dataserver terminates
            MyBase.Stop()

            ' dispose environment
            If Not m_Environment Is Nothing Then
                m_Environment.Dispose()
                m_Environment = Nothing
            End If

            CTraceLog.TraceCC(EventLog, "Server terminated ...")
        End If
    End Sub

    ''' <summary>
    ''' While a table is parked, or when no mirror exists, the static lookup uses m_LanguageTable,
    ''' which may be Nothing in the no-mirror case. Otherwise the mirror's current dictionary
    ''' answers.
    ''' </summary>
    Function GetLanguageText(ByVal astrKey As String) As String
        Dim aMirror As CMirror = TryCast(Mirror, CMirror)
        If Not m_LanguageTable Is Nothing OrElse aMirror Is Nothing Then
            Return CMirror.GetDictonaryText(m_LanguageTable, astrKey)
        End If
        Return aMirror.GetDictonaryText(astrKey)
    End Function

    ''' <summary>
    ''' Chooses its source the same way as GetLanguageText, but uses the all-dictionary lookup.
    ''' </summary>
    Function GetAllDictonaryText(ByVal astrKey As String) As String
        Dim aMirror As CMirror = TryCast(Mirror, CMirror)

        If Not m_LanguageTable Is Nothing OrElse aMirror Is Nothing Then
            Return CMirror.GetAllDictonaryText(m_LanguageTable, astrKey)
        End If

        Return aMirror.GetAllDictonaryText(astrKey)
    End Function

    ''' <summary>
    ''' Looks up every key in order and returns an array of the same length. An empty aDictionary
    ''' selects GetAllDictonaryText and any other value selects GetLanguageText; its content is not
    ''' used otherwise.
    ''' </summary>
    Function GetDictionaryTexts(ByVal aDictionary As String, ByVal aKeys As String()) As String()
        Dim aValues As String() = New String(aKeys.Length - 1) {}
        For i As Integer = 0 To aKeys.Length - 1
            If aDictionary = String.Empty Then
                aValues(i) = GetAllDictonaryText(aKeys(i))
            Else
                aValues(i) = GetLanguageText(aKeys(i))
            End If
        Next
        Return aValues
    End Function

    ''' <summary>
    ''' Builds the communication stack from the cached model base while holding its lock: first a
    ''' communication base from the mirror, then a module from the model base. If either piece is
    ''' missing, False is returned with nothing started. Then the module is created over the base
    ''' and, if that works, started for every subserver and for this server.
    ''' </summary>
    Function CreateCommunicationModule() As Boolean
        SyncLock ModelBaseCacheSyncObject
            Dim aModelBase As CModelBase = GetCachedModelBase()
            If aModelBase Is Nothing OrElse Not aModelBase.IsOpen Then
                Return False
            End If

            'Create ComBase
            Dim aMirror As CMirror = CType(Mirror, CMirror)
            Dim aComBase As CCommunicationBase = aMirror.CreateCommunicationBase(aModelBase)
            If aComBase Is Nothing Then
                Return False
            End If

            'Create ComModule
            Dim aComModule As CZenvitecCommunicationModule = CType(aModelBase.CreateCommunicationModule(), CZenvitecCommunicationModule)
            If aComModule Is Nothing Then
                Return False
            End If

            ' bResult holds the combined success: the module's Create result ANDed with each start
            ' result. And does not short-circuit, so every subserver is started even after one
            ' fails. Subservers start before this server.
            Dim bResult As Boolean = aComModule.Create(aComBase)
            If bResult Then
                Dim aSubserverList As CProcessTransServer() = GetSubServers()
                For i As Integer = 0 To aSubserverList.Length - 1
                    Dim aServer As CTransServer = CType(aSubserverList(i), CTransServer)
                    bResult = bResult And aServer.StartCommunication(aModelBase, aComBase, aComModule)
                Next

                bResult = bResult And StartCommunication(aModelBase, aComBase, aComModule)
            End If

            Return bResult
        End SyncLock
    End Function

    Function StopCommunicationModule() As Boolean
        Dim aSubserverList As CProcessTransServer() = GetSubServers()
        For i As Integer = 0 To aSubserverList.Length - 1
            Dim aServer As CTransServer = CType(aSubserverList(i), CTransServer)
            aServer.StopCommunication()
        Next

        StopCommunication()

        Return True
    End Function

    ''' <summary>
    ''' Builds the channel stack under the model base lock. Init runs only after Create succeeds,
    ''' and the result is True only when both succeed. The module is stored in m_ChannelModule as
    ''' soon as the model base returns it, whatever Create and Init report afterwards.
    ''' </summary>
    Function CreateChannelModule() As Boolean
        SyncLock ModelBaseCacheSyncObject
            Dim aModelBase As CModelBase = GetCachedModelBase()
            If aModelBase Is Nothing OrElse Not aModelBase.IsOpen Then
                Return False
            End If

            'Create ChannelBase
            Dim aMirror As CMirror = CType(Mirror, CMirror)
            Dim aChannelBase As CChannelBase = aMirror.CreateChannelBase(aModelBase)
            If aChannelBase Is Nothing Then
                Return False
            End If

            'Create ChannelModule
            m_ChannelModule = CType(aModelBase.CreateChannelModule(), CZenvitecChannelModule)
            If m_ChannelModule Is Nothing Then
                Return False
            End If

            Dim bInitChannelModule As Boolean = False

            'InitAndCreate Channelmodule
            If m_ChannelModule.Create(aChannelBase) Then
                If m_ChannelModule.Init(aChannelBase) Then
                    bInitChannelModule = True
                End If
            End If

            Return bInitChannelModule
        End SyncLock
    End Function

    ''' <summary>
    ''' Opens a key entry table on the model database while the cache lock is held.
    ''' </summary>
    Function GetKeyEntryTable(ByVal aTableName As String) As CKeyEntryTable
        SyncLock ModelBaseCacheSyncObject
            Dim aModelBase As CModelBase = GetCachedModelBase()

            If aModelBase Is Nothing OrElse Not aModelBase.IsOpen Then
                Return Nothing
            End If

            Dim aKeyEntryTable As New CKeyEntryTable()
            ' Nothing is returned when the model base is closed or the table cannot be opened.
            If aKeyEntryTable.TryOpen(aModelBase.ModelDatabase, aTableName) Then
                Return aKeyEntryTable
            End If

            Return Nothing
        End SyncLock
    End Function

#Region "Property functions for intern raisement of events"

    ''' <summary>
    ''' Builds the command list for a validated group read without sending it. The mirror supplies
    ''' the order and no callback is attached. On failure, Nothing is returned and eRes, which
    ''' starts as asProcessing, is discarded.
    ''' </summary>
    Function GetReadValidatedCommandList(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abReadChilds As Boolean) As CAsyncCommandList
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        Dim aOrder As COrder = CType(aMirror.GetReadGroupValidatedOrder(astrInvokeId, astrGroupPath, abReadChilds), COrder)
        If aOrder Is Nothing Then
            Return Nothing
        End If

        Dim eRes As CProcessOrder.eState = CProcessOrder.eState.asProcessing
        Select Case aOrder.ValidateType
            Case COrder.eValidateType.vNone
                Return CreateAsyncCommandList(CCommand.eType.ctRead, aOrder, Nothing, eRes)
            Case Else
                Return CreateValidateCommandList(aOrder, Nothing, eRes)

        End Select


    End Function

    ''' <summary>
    ''' Write counterpart of GetReadValidatedCommandList. A validate type other than vNone still
    ''' yields read commands, through CreateValidateCommandList.
    ''' </summary>
    Function GetWriteValidatedCommandList(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean) As CAsyncCommandList
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        Dim aOrder As COrder = CType(aMirror.GetWriteGroupValidatedOrder(astrInvokeId, astrGroupPath, abWriteChilds), COrder)
        If aOrder Is Nothing Then
            Return Nothing
        End If

        Dim eRes As CProcessOrder.eState = CProcessOrder.eState.asProcessing
        Select Case aOrder.ValidateType
            Case COrder.eValidateType.vNone
                Return CreateAsyncCommandList(CCommand.eType.ctWrite, aOrder, Nothing, eRes)
            Case Else
                Return CreateValidateCommandList(aOrder, Nothing, eRes)
        End Select
    End Function

    ''' <summary>
    ''' Group read through the mirror with Nothing as the final argument; the mirror's result is
    ''' returned.
    ''' </summary>
    Function ReadGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abReadChilds As Boolean) As Boolean
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        Return aMirror.ReadGroup(astrInvokeId, astrGroupPath, abReadChilds, Nothing)
    End Function

    ''' <summary>
    ''' Group write through the mirror, passed on the same way as ReadGroup.
    ''' </summary>
    Function WriteGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean) As Boolean
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        Return aMirror.WriteGroup(astrInvokeId, astrGroupPath, abWriteChilds, Nothing)
    End Function

    Sub DoGlobalValidate(ByVal aAction As CCallContext.eAction)
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        aMirror.DoGlobalValidate(aAction)
    End Sub

    ReadOnly Property ChannelModule() As CChannelModule
        Get
            Return m_ChannelModule
        End Get
    End Property

    ''' <summary>
    ''' Switches language under the model base lock. First it checks that a communication base and a
    ''' channel base can still be created for whichever modules exist, returning False if not; the
    ''' created bases are not kept. Then the model base opens the language for the LCID, and each
    ''' module receives its own table. Finally the main table goes to this server and every
    ''' subserver. The result is False if opening fails or any SetLanguage call returns False.
    ''' </summary>
    Overridable Function SetLanguage(ByVal anLCID As Integer) As Boolean
        SyncLock ModelBaseCacheSyncObject
            Dim aModelBase As CModelBase = GetCachedModelBase()
            If aModelBase Is Nothing OrElse Not aModelBase.IsOpen Then
                Return False
            End If

            Dim aMirror As CMirror = CType(Mirror, CMirror)
            If Not m_ComModule Is Nothing AndAlso Not aMirror Is Nothing Then
                Dim aComBase As CCommunicationBase = aMirror.CreateCommunicationBase(aModelBase)
                If aComBase Is Nothing Then
                    Return False
                End If
            End If

            If Not m_ChannelModule Is Nothing AndAlso Not aMirror Is Nothing Then
                Dim aChannelBase As CChannelBase = aMirror.CreateChannelBase(aModelBase)
                If aChannelBase Is Nothing Then
                    Return False
                End If
            End If

            Dim bResult As Boolean = aModelBase.OpenLanguage(anLCID)
            If bResult Then
                Dim aLanguageTable As CLanguageTable = Nothing
                If Not m_ComModule Is Nothing Then
                    aLanguageTable = aModelBase.ComLanguageTable
                    m_ComModule.SetLanguage(aLanguageTable)
                End If
                If Not m_ChannelModule Is Nothing Then
                    aLanguageTable = aModelBase.ChannelLanguageTable
                    m_ChannelModule.SetLanguage(aLanguageTable)
                End If

                bResult = SetLanguage(aModelBase)

                Dim aSubserverList As CProcessTransServer() = GetSubServers()
                For i As Integer = 0 To aSubserverList.Length - 1
                    Dim aServer As CTransServer = CType(aSubserverList(i), CTransServer)
                    bResult = bResult And aServer.SetLanguage(aModelBase)
                Next
            End If

            Return bResult
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the eConnectState value as an Integer: 0, 1 or 2.
    ''' </summary>
    Public Overrides ReadOnly Property ConnectState() As Integer
        Get
            Return m_ConnectState
        End Get
    End Property

    ''' <summary>
    ''' Each new order carries the mirror id taken from the mirror's MaxTransId.
    ''' </summary>
    Public Overrides Function CreateProcessOrder() As CProcessOrder
        Return New CCommandOrder(Mirror.MaxTransId.MirrorId)
    End Function

    ''' <summary>
    ''' An undefined trans id is created by the base class and wrapped in a CSDCTransId. A defined
    ''' one is returned unchanged unless the server arguments hold a CSDCParameterTable at index 1.
    ''' In that case the table resolves the server key for the block and tag, any referenced
    ''' parameters are registered with the mirror, and the key is stored in the trans id.
    ''' </summary>
    Public Overrides Function GetTransId(ByVal astrBlockName As String, ByVal astrTagAdress As String, ByVal aType As System.TypeCode, ByVal aTransId As ICS.Libraries.ProcessModel.IProcessTransId, ByVal aServerArgs() As Object) As ICS.Libraries.ProcessModel.IProcessTransId
        'Called by DataServer Parameterobject to create a TransId object
        'The parameter aTransId is defined and can be used for transactions, and the return value of this function
        'is windows message based and can be use from the core parameters 

        'TransId wird auch bei der serverseitigen  Initialisierung und vom ApplicationConnector aufgerufen
        'bei der serverseitigen Initialisierung wird wird als ServerAdress die ServerKey weitergegeben
        'in diesem Fall braucht bzw. soll wird keine eigene TransaktionsId erzeugt werden

        If aTransId.IsDefined = False Then
            Dim aSDCTransId As IProcessTransId = MyBase.GetTransId(astrBlockName, astrTagAdress, aType, aTransId, aServerArgs)
            Return New CSDCTransId(aSDCTransId)
        End If

        If aServerArgs Is Nothing OrElse aServerArgs(0) Is Nothing Then
            Return aTransId
        End If

        If aServerArgs(1).GetType.Equals(GetType(CSDCParameterTable)) = False Then
            Return aTransId
        End If

        Dim aSDCParameterTable As CSDCParameterTable = CType(aServerArgs(1), CSDCParameterTable)

        Dim aRefParamList As String() = Nothing
        ' GetServerKey also fills aRefParamList through its ByRef parameter.
        Dim strServerKey As String = aSDCParameterTable.GetServerKey(astrBlockName, astrTagAdress, aRefParamList)

        If aRefParamList IsNot Nothing AndAlso aRefParamList.Length > 0 Then
            Dim aMirror As CMirror = CType(Mirror, CMirror)

            aMirror.AddComRefParams(aTransId, astrBlockName, aRefParamList)
        End If

        aTransId.ServerKey = strServerKey

        Return aTransId
    End Function

#End Region

#Region "IDevice interface implementation"

    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Protected Overridable Function IDeviceProvider_Connect(ByVal astrProtcol As String) As Boolean Implements IDeviceProvider.Connect
        'deprecated
        Return False
    End Function

    ''' <summary>
    ''' Always returns False.
    ''' </summary>
    Protected Overridable Function IDeviceProvider_Disconnect() As Boolean Implements IDeviceProvider.Disconnect
        'deprecated
        Return False
    End Function

    Protected Overridable Function IDeviceProvider_OnDoTransaction(ByVal aProgress As CCommunicationProgress) As Boolean Implements IDeviceProvider.OnDoTransaction
        ' m_ProgressManager is set whenever the state is csConnected, in StartCommunication
        ' and in the subserver constructor, so the check below guards the dereference.
        If m_ConnectState <> eConnectState.csConnected Then
            Return False
        End If

        'Signal ICSTransactionHandler
        Return m_ProgressManager.StartTransaction(aProgress)
    End Function

    ''' <summary>
    ''' Same guard as OnDoTransaction: unless the state is csConnected, no progress manager is
    ''' asked.
    ''' </summary>
    Protected Overridable Function IDeviceProvider_OnTransactionDone(ByVal aProgress As CCommunicationProgress) As Boolean Implements IDeviceProvider.OnTransactionDone
        If m_ConnectState <> eConnectState.csConnected Then
            Return False
        End If
        'Signal ICSInitHandler
        Return m_ProgressManager.TransactionFinished(aProgress)
    End Function

    Protected Overridable Sub IDeviceProvider_OnOrderDone(ByVal aOrder As COrder) Implements IDeviceProvider.OnOrderDone
        'nothing propagated
    End Sub

#End Region

#Region "IDependParseProvider interface implementation"

    ''' <summary>
    ''' Returns a dependency parser while the model base lock is still held. The lock is entered
    ''' first and released in Finally only when no parser was created, either because the model base
    ''' was not open or because creation threw. A returned parser must be passed to
    ''' IDependParseProvider_Completed on the same thread, because Monitor.Exit requires the owning
    ''' thread. Until then the idle timer cannot close the model base.
    ''' </summary>
    Private Function IDependParseProvider_Create() As CZenvitecDependParser Implements IDependParseProvider.Create
        Dim aParser As CZenvitecDependParser = Nothing
        System.Threading.Monitor.Enter(ModelBaseCacheSyncObject)
        Try
            Dim aDbModelBase As CModelBase = GetCachedModelBase()
            If Not (aDbModelBase Is Nothing) AndAlso aDbModelBase.IsOpen Then
                Dim aMirror As CMirror = CType(Mirror, CMirror)
                aParser = aMirror.CreateParser(aDbModelBase, True)
            End If
        Finally
            If aParser Is Nothing Then
                System.Threading.Monitor.Exit(ModelBaseCacheSyncObject)
            End If
        End Try
        Return aParser

    End Function

    ''' <summary>
    ''' Ends a parse started by IDependParseProvider_Create. The mirror finishes the parser, and the
    ''' lock taken by Create is released even if that call throws. A Nothing parser releases
    ''' nothing, matching Create, which already released the lock when it returned Nothing.
    ''' </summary>
    Private Sub IDependParseProvider_Completed(ByVal aParser As CZenvitecDependParser) Implements IDependParseProvider.Completed

        If Not aParser Is Nothing Then
            Try
                Dim aMirror As CMirror = CType(Mirror, CMirror)
                aMirror.ParseCompleted(aParser)
            Finally
                System.Threading.Monitor.Exit(ModelBaseCacheSyncObject)
            End Try
        End If

    End Sub

#End Region

#Region "Implementation of ICommunicationRemote interface"

    ''' <summary>
    ''' Cancels only command lists started for private functions; lists executing for process orders
    ''' keep running. Keys are copied so the loop never enumerates the Hashtable while completions
    ''' remove entries.
    ''' </summary>
    Private Sub abortAllAsync() Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.abortAllAsync
        Dim aKeyList As New ArrayList()
        aKeyList.AddRange(m_CurrentExecuted.Keys)

        For i As Integer = 0 To aKeyList.Count - 1
            Dim strInvokeId As String = CStr(aKeyList.Item(i))
            Dim aCommandList As CAsyncCommandList = CType(m_CurrentExecuted(strInvokeId), CAsyncCommandList)
            If Not aCommandList Is Nothing Then
                If aCommandList.IsPrivateFunc Then
                    CancelExecutingCommandList(aCommandList)
                End If
            End If
        Next
    End Sub

#Region "ICommunicationRemote Events"

    Private Event ICommunication_ErrorAsyncEvent(ByVal a_ErrorAsyncEvent As ICommunicationItemEventArgs) Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.ErrorAsyncEvent

    ''' <summary>
    ''' The control onto which PrivateFunctionReadCallback and PrivateFunctionWriteCallback marshal
    ''' their events.
    ''' </summary>
    Private Property invokeControl() As System.Windows.Forms.Control Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.invokeControl
        Get
            Return m_ICSyncControl
        End Get
        Set(ByVal Value As System.Windows.Forms.Control)
            m_ICSyncControl = Value
        End Set
    End Property

    ''' <summary>
    ''' A single item becomes a one-element list, and a Nothing item is passed on as a Nothing list.
    ''' </summary>
    Private Sub readAsync(ByVal a_strItem As String) Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.readAsync
        Dim aList As String() = Nothing

        If Not a_strItem Is Nothing Then
            aList = New String() {a_strItem}
        End If

        ICommunication_readAsyncGroup(aList)
    End Sub

    ''' <summary>
    ''' Plain group read without request parameters. Results come back through the read and error
    ''' events.
    ''' </summary>
    Private Sub ICommunication_readAsyncGroup(ByVal a_strItems As System.String()) Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.readAsyncGroup
        ExecuteAsyncGroup(CCommand.eType.ctRead, New CCommandStatement(a_strItems, Nothing))
    End Sub

    Private Sub readAsync(ByVal a_strRequestParameters As System.String(), ByVal a_strRequestParameterValues As System.String(), ByVal a_strItem As System.String) Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.readAsync

        Dim aList As String() = Nothing

        If Not a_strItem Is Nothing Then
            aList = New String() {a_strItem}
        End If

        ICommunication_readAsyncGroup(a_strRequestParameters, a_strRequestParameterValues, aList)
    End Sub

    ''' <summary>
    ''' Read with request parameters; when both parameter arrays are Nothing, it becomes a plain
    ''' group read. With no items, the request parameters themselves are read with their own values.
    ''' Otherwise each item gets the value of the request parameter with the same name, or Nothing,
    ''' through SyncRequestServerKeys. The parameters and values then wrap the item statement in a
    ''' multi-enumerated statement.
    ''' </summary>
    Private Sub ICommunication_readAsyncGroup(ByVal a_strRequestParameters As System.String(), ByVal a_strRequestParameterValues As System.String(), ByVal a_strItems As System.String()) Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.readAsyncGroup
        If a_strRequestParameters Is Nothing AndAlso a_strRequestParameterValues Is Nothing Then
            ICommunication_readAsyncGroup(a_strItems)
            Exit Sub
        End If

        Dim aRequestParameterValues As CProcessValue() = CCommandOrder.Convert(a_strRequestParameterValues)
        Dim aServerValues As CProcessValue() = Nothing
        If a_strItems Is Nothing Then
            a_strItems = a_strRequestParameters
            aServerValues = aRequestParameterValues
        Else
            aServerValues = SyncRequestServerKeys(a_strRequestParameters, aRequestParameterValues, a_strItems)
        End If

        Dim aStatement As New CMultiEnumeratedStatement(a_strRequestParameters, aRequestParameterValues, New CCommandStatement(a_strItems, aServerValues))
        ExecuteAsyncGroup(CCommand.eType.ctRead, aStatement)

    End Sub

    ''' <summary>
    ''' Reads with String.Empty as group path and children included, under a fresh GUID invoke id.
    ''' Progress is reported through the given delegate, wrapped together with that id.
    ''' </summary>
    Private Sub readCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.readCompleteDeviceAsync
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        Dim strInvokeId As String = Guid.NewGuid.ToString()
        aMirror.ReadGroup(strInvokeId, String.Empty, True, New CPrivateFunctionsProgress(strInvokeId, a_ProgressDelegate), Nothing)

    End Sub

    Private Event ICommunication_ReadAsyncEvent(ByVal a_ReadAsyncEvent As IReadItemEventArgs) Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.ReadAsyncEvent

    ''' <summary>
    ''' Wraps the single item and value in one-element arrays.
    ''' </summary>
    Public Overloads Sub writeAsync(ByVal a_strItem As String, ByVal a_strValue As String) Implements ICommunication.writeAsync
        ICommunication_writeAsyncGroup(New String() {a_strItem}, New String() {a_strValue})
    End Sub

    ''' <summary>
    ''' Converts the string values to process values before the write; items and values pair up by
    ''' position.
    ''' </summary>
    Private Sub ICommunication_writeAsyncGroup(ByVal a_strItems As System.String(), ByVal a_strValues As System.String()) Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.writeAsyncGroup
        Dim aValues As CProcessValue() = CCommandOrder.Convert(a_strValues)
        ExecuteAsyncGroup(CCommand.eType.ctWrite, New CCommandStatement(a_strItems, aValues))
    End Sub

    Private Event ICommunication_WriteAsyncEvent(ByVal a_WriteAsyncEvent As ICommunicationItemEventArgs) Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.WriteAsyncEvent

    ''' <summary>
    ''' Write counterpart of readCompleteDeviceAsync, with the same empty group path, child flag and
    ''' fresh GUID.
    ''' </summary>
    Private Sub writeCompleteDeviceAsync(ByVal a_ProgressDelegate As ProgressDelegate) Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.writeCompleteDeviceAsync
        Dim aMirror As CMirror = CType(Mirror, CMirror)
        Dim strInvokeId As String = Guid.NewGuid.ToString()
        aMirror.WriteGroup(strInvokeId, String.Empty, True, New CPrivateFunctionsProgress(strInvokeId, a_ProgressDelegate), Nothing)
    End Sub

#End Region

    ''' <summary>
    ''' Returns False unless the state is csConnected. The validate mode is stored before the
    ''' derived OpenConnection runs, so it is in place even when that call returns False.
    ''' </summary>
    Private Function ICommunication_openConnection(ByVal anValidate As TValidateType) As Boolean Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.openConnection
        If m_ConnectState <> eConnectState.csConnected Then
            Return False
        End If

        m_nValidateType = anValidate

        Return OpenConnection()
    End Function

    ''' <summary>
    ''' The validate mode returns to afterWrite even when not connected; the derived CloseConnection
    ''' runs only when connected.
    ''' </summary>
    Private Sub ICommunication_closeConnection() Implements MIDETRA.DTM.Model.PrivateFunctions.ICommunicationRemote.closeConnection
        m_nValidateType = TValidateType.afterWrite

        If m_ConnectState = eConnectState.csConnected Then
            CloseConnection()
        End If
    End Sub

#End Region

#Region "Implementation of Remoting methods"

    ''' <summary>
    ''' Announces how many item events follow for one completed order. The synchronous callbacks
    ''' raise it before the item events.
    ''' </summary>
    Private Event ICommunication_CreateEventStream(ByVal anEventCount As Integer) Implements ICommunicationRemote.CreateEventStream
    ''' <summary>
    ''' Raised with True by StopCommunication and OnTerminateGUI.
    ''' </summary>
    Private Event ICommunication_OnDisconnect(ByVal abDisconnect As Boolean) Implements ICommunicationRemote.OnDisconnect

#End Region


    ''' <summary>
    ''' Follows the same pattern as GetKeyEntryTable, with a different table class, for the database
    ''' provider interface.
    ''' </summary>
    Private Function IDatabaseProvider_GetTable(ByVal aTableName As String) As ICS.Libraries.VirtDatabase.CDatabaseTable Implements IDatabaseProvider.GetTable
        SyncLock ModelBaseCacheSyncObject
            Dim aModelBase As CModelBase = GetCachedModelBase()

            If aModelBase Is Nothing OrElse Not aModelBase.IsOpen Then
                Return Nothing
            End If

            Dim aKeyEntryTable As New CZenvitecTable()
            If aKeyEntryTable.TryOpen(aModelBase.ModelDatabase, aTableName) Then
                Return aKeyEntryTable
            End If

            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Answers from the same source GetAllDictonaryText chooses.
    ''' </summary>
    Private Function IDatabaseProvider_GetDictionaryText(ByVal a_strKey As String) As String Implements IDatabaseProvider.GetDictionaryText
        Return GetAllDictonaryText(a_strKey)
    End Function

    ''' <summary>
    ''' Looks the key up in the given table through the static mirror helper, not in the server's
    ''' current language.
    ''' </summary>
    Private Function IDatabaseProvider_GetDictionaryText(ByVal a_strKey As String, ByVal aSpecificDictionary As CLanguageTable) As String Implements IDatabaseProvider.GetDictionaryText
        Return CMirror.GetAllDictonaryText(aSpecificDictionary, a_strKey)
    End Function

    ''' <summary>
    ''' Resolves a dictionary for an LCID after converting it to a three-letter ISO language id. A
    ''' parked table or the mirror's table with the same id is reused. Otherwise a new dictionary is
    ''' created from the model database, or Nothing is returned if the model base is not open. The
    ''' cache lock is held throughout.
    ''' </summary>
    Private Function IDatabaseProvider_GetSpecificDictionary(ByVal anLCID As Integer) As CLanguageTable Implements IDatabaseProvider.GetSpecificDictionary
        SyncLock ModelBaseCacheSyncObject
            Dim strLanguageId As String = CDictionaryDesc.LCIDToThreeLetterISO(anLCID)
            If Not (m_LanguageTable Is Nothing) AndAlso (m_LanguageTable.LanguageId = strLanguageId) Then
                Return m_LanguageTable
            End If
            If TypeOf (Mirror) Is CMirror Then
                Dim aMirror As CMirror = DirectCast(Mirror, CMirror)
                If aMirror.LanguageId = strLanguageId Then
                    Return aMirror.LanguageTable
                End If
            End If

            Dim aModelBase As CModelBase = GetCachedModelBase()

            If aModelBase Is Nothing OrElse Not aModelBase.IsOpen Then
                Return Nothing
            End If
            Dim aModelDatabase As CZenvitecModelDatabase = DirectCast(aModelBase.ModelDatabase, CZenvitecModelDatabase)

            Return aModelDatabase.CreateSpecificDictionary(strLanguageId)
        End SyncLock
    End Function

    Private Function IDatabaseProvider_GetKeyEntryTable(ByVal aTableName As String) As CKeyEntryTable Implements IDatabaseProvider.GetKeyEntryTable
        Return GetKeyEntryTable(aTableName)
    End Function

#Region "Deprecated"

    ' Nur um angepasste DeviceControls schreiben zu können kann diese Implementierung globoal zur Verfügung gestellt und von jedem Programmierer ganz einfach durchgeführt werden
    Protected Class CCachedModelBase
        ''' <summary>
        ''' Idle time in milliseconds after the last GetOpenedModelBase before the model base is
        ''' closed.
        ''' </summary>
        Private Const CleanupTime As Integer = 6000

        ''' <summary>
        ''' Server that creates model bases; subservers share this cache, so it remains the main
        ''' server.
        ''' </summary>
        Private m_MainServer As CTransServer = Nothing
        Private m_ModelBase As CModelBase = Nothing
        Private m_SyncObject As New Object()
        ''' <summary>
        ''' One-shot timer; Nothing when no close is pending.
        ''' </summary>
        Private m_Timer As Threading.Timer = Nothing

        Public Sub New(ByVal aMainServer As CTransServer)
            m_MainServer = aMainServer
            m_ModelBase = Nothing
        End Sub

        ''' <summary>
        ''' Runs on a thread pool thread and takes the same lock, so it waits until every block
        ''' holding SyncObject has finished.
        ''' </summary>
        Private Sub TimerCallback(ByVal state As Object)
            CloseModelBase()
        End Sub

        Private Sub StartTimer()
            If m_Timer Is Nothing Then
                ' The infinite period makes this a one-shot timer. Each Change pushes the
                ' single close further out instead of adding a repeat.
                m_Timer = New Threading.Timer(AddressOf TimerCallback, Nothing, CleanupTime, Timeout.Infinite)
            Else
                m_Timer.Change(CleanupTime, Timeout.Infinite)
            End If
        End Sub

        ''' <summary>
        ''' Disposing the timer rather than changing it means the next StartTimer creates a new one.
        ''' </summary>
        Private Sub StopTimer()
            If Not m_Timer Is Nothing Then
                m_Timer.Dispose()
                m_Timer = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Opens the model base lazily. A failed Open leaves the field Nothing, so the next call
        ''' tries again and no timer starts. Each successful call restarts the 6000 ms countdown, so
        ''' the model base closes only after that long without use. Callers already holding
        ''' SyncObject re-enter the lock here, which Monitor allows.
        ''' </summary>
        Public Function GetOpenedModelBase() As CModelBase
            SyncLock SyncObject
                ' Open the modelbase when not alrady done
                If m_ModelBase Is Nothing Then
                    Dim aModelBase As CModelBase = CType(m_MainServer.CreateModelBase(), CModelBase)
                    If aModelBase.Open() Then
                        m_ModelBase = aModelBase
                    End If
                End If
                ' Start/Restart timer when modelbase is opened
                If Not m_ModelBase Is Nothing Then
                    StartTimer()
                End If

                Return m_ModelBase
            End SyncLock
        End Function

        ''' <summary>
        ''' Closes and forgets the model base and cancels any pending timer. When nothing is open,
        ''' it only stops the timer.
        ''' </summary>
        Public Sub CloseModelBase()
            SyncLock SyncObject
                If Not m_ModelBase Is Nothing Then
                    m_ModelBase.Close()
                    m_ModelBase = Nothing
                End If
                StopTimer()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Exposed so that the server can hold this lock across several calls.
        ''' </summary>
        Public ReadOnly Property SyncObject() As Object
            Get
                Return m_SyncObject
            End Get
        End Property
    End Class


#End Region

End Class
