' Stand-in for the communication model of the device model, written from what the data server
' calls: the communication module that turns transaction ids into device commands, the command
' lists that the derived server hands to its device, and the orders of the private functions.
Namespace MIDETRA.DTM.Model.CommunicationModel

    Public Interface IDeviceProvider
        Function Connect(ByVal astrProtocol As String) As Boolean
        Function Disconnect() As Boolean
        Function OnDoTransaction(ByVal aProgress As CCommunicationProgress) As Boolean
        Function OnTransactionDone(ByVal aProgress As CCommunicationProgress) As Boolean
        Sub OnOrderDone(ByVal aOrder As COrder)
    End Interface

    Public Class CCommunicationProgress
        Public Enum ePhase
            phStarted
            phDone
        End Enum

        Public Sub New(ByVal astrInvokeId As String)
            InvokeId = astrInvokeId
        End Sub

        Public ReadOnly Property InvokeId As String
        Public Overridable Property Phase As ePhase
        Public Property IsUnManaged As Boolean
    End Class

    ''' <summary>
    ''' What the module works on: the model's parameters, the server as device provider and the
    ''' mirror's reference parameters.
    ''' </summary>
    Public Class CCommunicationBase
        Friend Sub New(ByVal aParameters As DataTable, ByVal aDeviceProvider As IDeviceProvider, ByVal aRefParams As Dictionary(Of IProcessTransId, String()))
            Parameters = aParameters
            ServerKeys = (From aRow As DataRow In aParameters.Rows Select strKey = aRow("ServerKey").ToString()).ToList()
            DeviceProvider = aDeviceProvider
            RefParams = aRefParams
        End Sub

        Public ReadOnly Property Parameters As DataTable
        Public ReadOnly Property ServerKeys As List(Of String)
        Public ReadOnly Property DeviceProvider As IDeviceProvider
        Public ReadOnly Property RefParams As Dictionary(Of IProcessTransId, String())
    End Class

    ''' <summary>
    ''' One device access: the device sets the value of a read, and takes that of a write.
    ''' </summary>
    Public Class CCommand
        Public Enum eType
            ctRead
            ctWrite
        End Enum

        Public Sub New(ByVal anType As eType, ByVal astrServerKey As String, ByVal anIndex As Integer)
            Type = anType
            ServerKey = astrServerKey
            Index = anIndex
        End Sub

        Public ReadOnly Property Type As eType
        Public ReadOnly Property ServerKey As String
        ''' <summary>The index of the order's transaction id; -1 for a reference parameter.</summary>
        Public ReadOnly Property Index As Integer
        Public Property Value As Object
    End Class

    Public Class CCommandList
        Inherits List(Of CCommand)

        Public Enum eTransResult
            trSuccess
            trCanceled
        End Enum
    End Class

    Public Class CZenvitecCommunicationModule
        Private m_ComBase As CCommunicationBase

        Public ReadOnly Property LanguageTable As CLanguageTable

        ''' <summary>
        ''' False when two of the base's parameters share a server key.
        ''' </summary>
        Public Function Create(ByVal aComBase As CCommunicationBase) As Boolean
            m_ComBase = aComBase
            Return aComBase.ServerKeys.Distinct().Count() = aComBase.ServerKeys.Count
        End Function

        ''' <summary>
        ''' One command for each transaction id whose server key is a model parameter, and a read
        ''' of each of its reference parameters.
        ''' </summary>
        Public Function GetMultiCommands(ByVal aTransIdList As CProcessTransIdList, ByVal anType As CCommand.eType) As CCommandList
            Dim aKeys As List(Of String) = m_ComBase.ServerKeys
            Dim aCommands As New CCommandList()
            For i As Integer = 0 To aTransIdList.Count - 1
                If aKeys.Contains(aTransIdList(i).ServerKey) Then
                    aCommands.Add(New CCommand(anType, aTransIdList(i).ServerKey, i))

                    Dim astrRefParams As String() = Nothing
                    If m_ComBase.RefParams.TryGetValue(aTransIdList(i), astrRefParams) Then
                        aCommands.AddRange(From strKey In astrRefParams Where aKeys.Contains(strKey) Select New CCommand(CCommand.eType.ctRead, strKey, -1))
                    End If
                End If
            Next
            Return aCommands
        End Function

        ''' <summary>
        ''' Tells the server that the list's transaction runs.
        ''' </summary>
        Public Function StartCommunicate(ByVal aCommandList As CAsyncCommandList) As Boolean
            If m_ComBase Is Nothing Then
                Return False
            End If
            aCommandList.Progress.Phase = CCommunicationProgress.ePhase.phStarted
            m_ComBase.DeviceProvider.OnDoTransaction(aCommandList.Progress)
            Return True
        End Function

        Public Function StopCommunicate(ByVal aCommandList As CAsyncCommandList) As Boolean
            aCommandList.Progress.Phase = CCommunicationProgress.ePhase.phDone
            m_ComBase.DeviceProvider.OnTransactionDone(aCommandList.Progress)
            Return True
        End Function

        Public Sub SetLanguage(ByVal aLanguageTable As CLanguageTable)
            _LanguageTable = aLanguageTable
        End Sub
    End Class

    ''' <summary>
    ''' The commands of an order on their way through the device.
    ''' </summary>
    Public Class CAsyncCommandList
        Inherits CCommandList

        ''' <summary>
        ''' The commands take the order's values; Nothing when the order is no COrder.
        ''' </summary>
        Public Shared Function CreateFrom(ByVal aCommands As CCommandList, ByVal aOrder As CProcessOrder, ByVal apCallback As CProcessOrder.ProcessCallbackDelegate) As CAsyncCommandList
            Dim aDtmOrder As COrder = TryCast(aOrder, COrder)
            If aDtmOrder Is Nothing Then
                Return Nothing
            End If

            Dim aList As New CAsyncCommandList()
            aList.Order = aDtmOrder
            aList.Callback = apCallback
            aList.Progress = If(aDtmOrder.Progress, New CCommunicationProgress(aOrder.InvokeId))
            For Each aCommand As CCommand In aCommands
                If aCommand.Index >= 0 AndAlso aOrder.Values(aCommand.Index) IsNot Nothing Then
                    aCommand.Value = aOrder.Values(aCommand.Index).Value
                End If
                aList.Add(aCommand)
            Next
            Return aList
        End Function

        Public Property Order As COrder
        Public Property Callback As CProcessOrder.ProcessCallbackDelegate
        Public Property Progress As CCommunicationProgress

        Public ReadOnly Property ServerInvokeId As String
            Get
                Return Order.InvokeId
            End Get
        End Property

        Public ReadOnly Property IsPrivateFunc As Boolean
            Get
                Return Order.IsPrivateFunc
            End Get
        End Property

        ''' <summary>
        ''' A success copies the commands' values into the order, anything else cancels it; then
        ''' the order's callback gets it.
        ''' </summary>
        Public Function Invoke(ByVal anResult As CCommandList.eTransResult) As Boolean
            If anResult = eTransResult.trSuccess Then
                For Each aCommand As CCommand In Where(Function(c) c.Index >= 0)
                    Order.Values(aCommand.Index) = If(aCommand.Value Is Nothing, Nothing, New CProcessValue(aCommand.Value))
                Next
            Else
                CType(Order, CCommandOrder).Cancel(CCommandOrder.eResponseCode.coCanceled)
            End If

            If Callback IsNot Nothing Then
                Callback.Invoke(Order)
            End If
            Return True
        End Function
    End Class

    Public Class CCommandOrder
        Inherits COrder

        Public Enum eResponseCode
            coSuccess
            coNoCommand
            coValidateFailed
            coCommError
            coInvNumOfValues
            coCanceled
        End Enum

        Public Sub New(ByVal anMirrorId As Integer)
            MirrorId = anMirrorId
        End Sub

        Public ReadOnly Property MirrorId As Integer
        Public Property ResponseCode As eResponseCode

        Friend Sub Cancel(ByVal anCode As eResponseCode)
            IsCanceled = True
            ResponseCode = anCode
        End Sub

        ''' <summary>
        ''' The dictionary key of the code's text.
        ''' </summary>
        Public Shared Function GetResponseCodeKey(ByVal anCode As eResponseCode) As String
            Return anCode.ToString()
        End Function

        Public Shared Function Convert(ByVal astrValues As String()) As CProcessValue()
            If astrValues Is Nothing Then
                Return Nothing
            End If
            Return astrValues.Select(Function(s) If(s Is Nothing, Nothing, New CProcessValue(s))).ToArray()
        End Function

        Public Sub GetReadItems(ByRef aReadItems As IReadItemEventArgs(), ByRef aErrorItems As ICommunicationItemEventArgs())
            Dim aItems As CCommunicationItem() = GetItems()
            aReadItems = aItems.Where(Function(a) a.ErrorCode Is Nothing).ToArray()
            aErrorItems = aItems.Where(Function(a) a.ErrorCode IsNot Nothing).ToArray()
        End Sub

        Public Sub GetWriteItems(ByRef aWriteItems As ICommunicationItemEventArgs(), ByRef aErrorItems As ICommunicationItemEventArgs())
            Dim aReadItems As IReadItemEventArgs() = Nothing
            GetReadItems(aReadItems, aErrorItems)
            aWriteItems = aReadItems
        End Sub

        ''' <summary>
        ''' An item for each key; one that the device left without value carries coCommError.
        ''' </summary>
        Private Function GetItems() As CCommunicationItem()
            Dim aError As New CProcessTagErrorCode(eResponseCode.coCommError, CProcessTagErrorCode.eTier.ZenvitecCodeTier, GetResponseCodeKey(eResponseCode.coCommError))
            Return Enumerable.Range(0, TransIdList.Count).Select(Function(i) If(Values(i) Is Nothing,
                New CCommunicationItem(TransIdList(i).ServerKey, Nothing, aError),
                New CCommunicationItem(TransIdList(i).ServerKey, Values(i).Value.ToString(), Nothing))).ToArray()
        End Function
    End Class

    Public Class CCommandStatement
        Public Sub New(ByVal astrServerKeys As String(), ByVal aValues As CProcessValue())
            ServerKeys = astrServerKeys
            Values = aValues
        End Sub

        Public ReadOnly Property ServerKeys As String()
        Public ReadOnly Property Values As CProcessValue()
    End Class

    ''' <summary>
    ''' A statement on items with request parameters; the items and their values are those of
    ''' the inner statement.
    ''' </summary>
    Public Class CMultiEnumeratedStatement
        Inherits CCommandStatement

        Public Sub New(ByVal astrRequestParameters As String(), ByVal aRequestValues As CProcessValue(), ByVal aStatement As CCommandStatement)
            MyBase.New(aStatement.ServerKeys, aStatement.Values)
        End Sub
    End Class

    Public Class CCommandFlowClass
        Public Property ServerKeys As String()
        Public Property Values As CProcessValue()

        ''' <summary>
        ''' False without keys, or when the values are not one for each key; a read may have none.
        ''' </summary>
        Public Function Create(ByVal anType As CCommand.eType, ByVal aStatement As CCommandStatement) As Boolean
            If aStatement.ServerKeys Is Nothing OrElse aStatement.ServerKeys.Length = 0 Then
                Return False
            End If
            If aStatement.Values Is Nothing Then
                If anType = CCommand.eType.ctWrite Then
                    Return False
                End If
            ElseIf aStatement.Values.Length <> aStatement.ServerKeys.Length Then
                Return False
            End If

            ServerKeys = aStatement.ServerKeys
            Values = aStatement.Values
            Return True
        End Function
    End Class

    Public Class CCommunicationItem
        Implements IReadItemEventArgs

        Public Sub New(ByVal astrItem As String, ByVal astrValue As String, ByVal aErrorCode As CProcessTagErrorCode)
            Item = astrItem
            Value = astrValue
            ErrorCode = aErrorCode
        End Sub

        Public ReadOnly Property Item As String Implements ICommunicationItemEventArgs.Item
        Public ReadOnly Property Value As String Implements IReadItemEventArgs.Value
        Public ReadOnly Property ErrorCode As CProcessTagErrorCode Implements ICommunicationItemEventArgs.ErrorCode

        ''' <summary>
        ''' An error item for each key; Nothing for no keys.
        ''' </summary>
        Public Shared Function CreateFrom(ByVal astrKeys As String(), ByVal aErrorCode As CProcessTagErrorCode) As ICommunicationItemEventArgs()
            If astrKeys Is Nothing Then
                Return Nothing
            End If
            Return astrKeys.Select(Function(k) New CCommunicationItem(k, Nothing, aErrorCode)).ToArray()
        End Function
    End Class

End Namespace
