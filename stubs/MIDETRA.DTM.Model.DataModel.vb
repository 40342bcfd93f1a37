' Stand-in for the data model of the device model, written from what the data server calls: the
' model read from its XML file with DataSet.ReadXml, its tables and language tables, range rules,
' orders, and the mirror that holds the device image and builds and executes orders on its server.
Namespace MIDETRA.DTM.Model.DataModel

    Public Interface IDependParseProvider
        Function Create() As CZenvitecDependParser
        Sub Completed(ByVal aParser As CZenvitecDependParser)
    End Interface

    Public Interface IDatabaseProvider
        Function GetTable(ByVal aTableName As String) As CDatabaseTable
        Function GetDictionaryText(ByVal a_strKey As String) As String
        Function GetDictionaryText(ByVal a_strKey As String, ByVal aSpecificDictionary As CLanguageTable) As String
        Function GetSpecificDictionary(ByVal anLCID As Integer) As CLanguageTable
        Function GetKeyEntryTable(ByVal aTableName As String) As CKeyEntryTable
    End Interface

    Public Interface IMirrorGlobalData
        ReadOnly Property CallContext As CCallContext
    End Interface

    Public Class CCallContext
        Public Enum eAction
            a_none
            a_upload
            a_download
            a_validate
        End Enum

        Private ReadOnly m_Mirror As CMirror

        Friend Sub New(ByVal aMirror As CMirror)
            m_Mirror = aMirror
        End Sub

        ''' <summary>
        ''' Fires the triggers registered for the mirror's current context.
        ''' </summary>
        Public Sub EnterGlobalAction(ByVal anAction As eAction)
            m_Mirror.FireGlobalUpdate()
        End Sub
    End Class

    Public Class CParameter
        Public Enum eControlingContext
            ccOnline
            ccOffline
        End Enum
    End Class

    ''' <summary>
    ''' The texts of one language: those of the main dictionary, and those of every dictionary.
    ''' </summary>
    Public Class CLanguageTable
        Private ReadOnly m_MainTexts As New Dictionary(Of String, String)()
        Private ReadOnly m_AllTexts As New Dictionary(Of String, String)()

        Friend Sub New(ByVal astrLanguageId As String, ByVal aRows As IEnumerable(Of DataRow), ByVal astrMainDictionary As String)
            LanguageId = astrLanguageId
            For Each aRow As DataRow In aRows.OrderBy(Function(r) r("Dictionary").ToString() <> astrMainDictionary)
                Dim strKey As String = aRow("Key").ToString()
                If aRow("Dictionary").ToString() = astrMainDictionary Then
                    m_MainTexts(strKey) = aRow("Text").ToString()
                End If
                If Not m_AllTexts.ContainsKey(strKey) Then
                    m_AllTexts.Add(strKey, aRow("Text").ToString())
                End If
            Next
        End Sub

        Public ReadOnly Property LanguageId As String

        ''' <summary>
        ''' A missing text gives the key back.
        ''' </summary>
        Friend Function GetText(ByVal astrKey As String, ByVal abAllDictionaries As Boolean) As String
            Dim strText As String = Nothing
            If If(abAllDictionaries, m_AllTexts, m_MainTexts).TryGetValue(astrKey, strText) Then
                Return strText
            End If
            Return astrKey
        End Function
    End Class

    Public Class CDictionaryDesc
        Public Shared Function LCIDToThreeLetterISO(ByVal anLCID As Integer) As String
            Return New Globalization.CultureInfo(anLCID).ThreeLetterISOLanguageName
        End Function
    End Class

    Public Class CZenvitecModelDatabase
        Friend Sub New(ByVal aDataSet As DataSet)
            DataSet = aDataSet
        End Sub

        Public ReadOnly Property DataSet As DataSet

        ''' <summary>
        ''' The language's texts with astrDictionary as main dictionary (empty: the model's own);
        ''' Nothing when the model has no text in that language.
        ''' </summary>
        Public Function CreateSpecificDictionary(ByVal astrLanguageId As String, Optional ByVal astrDictionary As String = "") As CLanguageTable
            Dim aTable As DataTable = DataSet.Tables("Dictionary")
            If aTable Is Nothing Then
                Return Nothing
            End If
            Dim aRows As DataRow() = aTable.Rows.Cast(Of DataRow)().Where(Function(r) r("Language").ToString() = astrLanguageId).ToArray()
            If aRows.Length = 0 Then
                Return Nothing
            End If
            Return New CLanguageTable(astrLanguageId, aRows, astrDictionary)
        End Function
    End Class

    Public Class CZenvitecTable
        Inherits CDatabaseTable

        Public Function TryOpen(ByVal aDatabase As CZenvitecModelDatabase, ByVal astrTableName As String) As Boolean
            If aDatabase Is Nothing OrElse astrTableName Is Nothing OrElse Not aDatabase.DataSet.Tables.Contains(astrTableName) Then
                Return False
            End If
            Table = aDatabase.DataSet.Tables(astrTableName)
            Return True
        End Function
    End Class

    Public Class CKeyEntryTable
        Inherits CZenvitecTable
    End Class

    ''' <summary>
    ''' The range rules (Min, Max) of the model's parameters.
    ''' </summary>
    Public Class CZenvitecDependParser
        Private ReadOnly m_Parameters As DataTable
        Private ReadOnly m_Ranges As New Dictionary(Of String, Double())()

        Friend Sub New(ByVal aParameters As DataTable)
            m_Parameters = aParameters
        End Sub

        Public Sub Parse()
            For Each aRow As DataRow In m_Parameters.Rows
                If aRow("Min").ToString() <> "" AndAlso aRow("Max").ToString() <> "" Then
                    m_Ranges(aRow("ServerKey").ToString()) = {ToDouble(aRow("Min")), ToDouble(aRow("Max"))}
                End If
            Next
        End Sub

        ''' <summary>
        ''' A value without rule, or Nothing, is valid; a rule takes a number within its range.
        ''' </summary>
        Public Function IsValid(ByVal astrServerKey As String, ByVal aValue As CProcessValue) As Boolean
            Dim aRange As Double() = Nothing
            If aValue Is Nothing OrElse Not m_Ranges.TryGetValue(astrServerKey, aRange) Then
                Return True
            End If
            Dim dValue As Double
            Return Double.TryParse(aValue.Value.ToString(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValue) AndAlso dValue >= aRange(0) AndAlso dValue <= aRange(1)
        End Function

        Private Shared Function ToDouble(ByVal aValue As Object) As Double
            Return Double.Parse(aValue.ToString(), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' The model, read from its XML file on Open.
    ''' </summary>
    Public Class CModelBase
        Private ReadOnly m_strModelPath As String

        Public Sub New(ByVal astrModelPath As String)
            m_strModelPath = astrModelPath
        End Sub

        Public Property ModelDatabase As CZenvitecModelDatabase
        Public Property LanguageTable As CLanguageTable
        Public Property ComLanguageTable As CLanguageTable
        Public Property ChannelLanguageTable As CLanguageTable

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return ModelDatabase IsNot Nothing
            End Get
        End Property

        Public Function Open() As Boolean
            Try
                Dim aDataSet As New DataSet()
                aDataSet.ReadXml(m_strModelPath)
                ModelDatabase = New CZenvitecModelDatabase(aDataSet)
                Return True
            Catch exp As Exception When TypeOf exp Is IO.IOException OrElse TypeOf exp Is Xml.XmlException
                Return False
            End Try
        End Function

        Public Sub Close()
            ModelDatabase = Nothing
        End Sub

        ''' <summary>
        ''' Builds the language's tables: the model's own, and those of the Com and Channel modules.
        ''' False, with the tables as they were, when the model lacks the language.
        ''' </summary>
        Public Function OpenLanguage(ByVal anLCID As Integer) As Boolean
            Dim strLanguageId As String = CDictionaryDesc.LCIDToThreeLetterISO(anLCID)
            Dim aLanguageTable As CLanguageTable = ModelDatabase.CreateSpecificDictionary(strLanguageId)
            If aLanguageTable Is Nothing Then
                Return False
            End If
            LanguageTable = aLanguageTable
            ComLanguageTable = ModelDatabase.CreateSpecificDictionary(strLanguageId, "Com")
            ChannelLanguageTable = ModelDatabase.CreateSpecificDictionary(strLanguageId, "Channel")
            Return True
        End Function

        Public Function CreateCommunicationModule() As Object
            Return New CZenvitecCommunicationModule()
        End Function

        Public Function CreateChannelModule() As Object
            Return New CZenvitecChannelModule()
        End Function
    End Class

    Public Class COrder
        Inherits CProcessOrder

        Public Enum eValidateType
            vNone
            vRange
        End Enum

        Public Property ValidateType As eValidateType
        Public Property CurrentAction As CCallContext.eAction
        Public Property IsPrivateFunc As Boolean
        ''' <summary>The caller's progress of a private function, else Nothing.</summary>
        Public Property Progress As CCommunicationProgress
    End Class

    ''' <summary>
    ''' The device image of its server, with the model's parameters (from the communication base,
    ''' kept after the communication is cleared), language table, global-update triggers and
    ''' reference parameters. It builds orders for keys and groups and executes them on its server.
    ''' </summary>
    Public Class CMirror
        Inherits CProcessMirror
        Implements IMirrorGlobalData

        Private m_ComModule As CZenvitecCommunicationModule
        Private m_ComBase As CCommunicationBase
        Private m_Parser As CZenvitecDependParser
        Private m_LanguageTable As CLanguageTable
        Private ReadOnly m_RefParams As New Dictionary(Of IProcessTransId, String())()
        Private ReadOnly m_Triggers As New Dictionary(Of CParameter.eControlingContext, List(Of CProcessTrigger)) From {
            {CParameter.eControlingContext.ccOnline, New List(Of CProcessTrigger)()},
            {CParameter.eControlingContext.ccOffline, New List(Of CProcessTrigger)()}}

        Public Sub New(ByVal aOwner As CProcessTransServer)
            MyBase.New(aOwner)
            CallContext = New CCallContext(Me)
        End Sub

        Public ReadOnly Property CallContext As CCallContext Implements IMirrorGlobalData.CallContext

        Public ReadOnly Property LanguageTable As CLanguageTable
            Get
                Return m_LanguageTable
            End Get
        End Property

        Public ReadOnly Property LanguageId As String
            Get
                Return If(m_LanguageTable Is Nothing, Nothing, m_LanguageTable.LanguageId)
            End Get
        End Property

        ''' <summary>
        ''' Online while the communication is initialised, else offline.
        ''' </summary>
        Public ReadOnly Property Context As CParameter.eControlingContext
            Get
                Return If(m_ComModule Is Nothing, CParameter.eControlingContext.ccOffline, CParameter.eControlingContext.ccOnline)
            End Get
        End Property

        Public Sub SetLanguage(ByVal aLanguageTable As CLanguageTable, ByVal abSubserver As Boolean)
            m_LanguageTable = aLanguageTable
        End Sub

        Public Function GetDictonaryText(ByVal astrKey As String) As String
            Return GetDictonaryText(m_LanguageTable, astrKey)
        End Function

        Public Shared Function GetDictonaryText(ByVal aLanguageTable As CLanguageTable, ByVal astrKey As String) As String
            Return If(aLanguageTable Is Nothing, astrKey, aLanguageTable.GetText(astrKey, False))
        End Function

        Public Function GetAllDictonaryText(ByVal astrKey As String) As String
            Return GetAllDictonaryText(m_LanguageTable, astrKey)
        End Function

        Public Shared Function GetAllDictonaryText(ByVal aLanguageTable As CLanguageTable, ByVal astrKey As String) As String
            Return If(aLanguageTable Is Nothing, astrKey, aLanguageTable.GetText(astrKey, True))
        End Function

        ''' <summary>
        ''' Nothing when the model has no parameters.
        ''' </summary>
        Public Function CreateCommunicationBase(ByVal aModelBase As CModelBase) As CCommunicationBase
            Dim aParameters As DataTable = aModelBase.ModelDatabase.DataSet.Tables("Parameter")
            If aParameters Is Nothing OrElse aParameters.Rows.Count = 0 Then
                Return Nothing
            End If
            Return New CCommunicationBase(aParameters, TryCast(Owner, IDeviceProvider), m_RefParams)
        End Function

        ''' <summary>
        ''' Nothing when the model has no channels.
        ''' </summary>
        Public Function CreateChannelBase(ByVal aModelBase As CModelBase) As CChannelBase
            Dim aChannels As DataTable = aModelBase.ModelDatabase.DataSet.Tables("Channel")
            If aChannels Is Nothing Then
                Return Nothing
            End If
            Return New CChannelBase(aChannels)
        End Function

        Public Function InitCommunication(ByVal aModelBase As CModelBase, ByVal aComBase As CCommunicationBase, ByVal aComModule As CZenvitecCommunicationModule) As Boolean
            m_ComBase = aComBase
            m_ComModule = aComModule
            Return True
        End Function

        Public Sub ClearCommunication()
            m_ComModule = Nothing
        End Sub

        Public Sub CancelCommandOrder(ByVal aOrder As CProcessOrder, ByVal anCode As CCommandOrder.eResponseCode)
            CType(aOrder, CCommandOrder).Cancel(anCode)
        End Sub

        Public Function CreateParser(ByVal aModelBase As CModelBase, ByVal abParse As Boolean) As CZenvitecDependParser
            Dim aParser As New CZenvitecDependParser(aModelBase.ModelDatabase.DataSet.Tables("Parameter"))
            If abParse Then
                aParser.Parse()
            End If
            Return aParser
        End Function

        Public Sub ParseCompleted(ByVal aParser As CZenvitecDependParser)
            m_Parser = aParser
        End Sub

        ''' <summary>
        ''' The keys whose values break their range rule. The rules come through the owner's
        ''' IDependParseProvider the first time.
        ''' </summary>
        Public Function GetValidateFailedParams(ByVal aOrder As CProcessOrder) As CProcessTagList
            If m_Parser Is Nothing Then
                Dim aProvider As IDependParseProvider = CType(Owner, IDependParseProvider)
                aProvider.Completed(aProvider.Create())
            End If

            Dim aFailed As New CProcessTagList()
            For i As Integer = 0 To aOrder.TransIdList.Count - 1
                Dim strKey As String = aOrder.TransIdList(i).ServerKey
                If m_Parser IsNot Nothing AndAlso Not m_Parser.IsValid(strKey, aOrder.Values(i)) Then
                    aFailed.Add(strKey)
                End If
            Next
            Return aFailed
        End Function

        Public Sub AddComRefParams(ByVal aTransId As IProcessTransId, ByVal astrBlockName As String, ByVal aRefParams As String())
            m_RefParams(aTransId) = aRefParams
        End Sub

        Public Function RegisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
            If m_Triggers(anContext).Contains(aTrigger) Then
                Return False
            End If
            m_Triggers(anContext).Add(aTrigger)
            Return True
        End Function

        Public Function DeregisterGlobalUpdate(ByVal anContext As CParameter.eControlingContext, ByVal aTrigger As CProcessTrigger) As Boolean
            Return m_Triggers(anContext).Remove(aTrigger)
        End Function

        Friend Sub FireGlobalUpdate()
            For Each aTrigger As CProcessTrigger In m_Triggers(Context).ToArray()
                aTrigger.Fire()
            Next
        End Sub

        Public Sub DoGlobalValidate(ByVal anAction As CCallContext.eAction)
            CallContext.EnterGlobalAction(anAction)
        End Sub

        Public Function ReadCommandFlowClass(ByVal astrInvokeId As String, ByVal aFlowClass As CCommandFlowClass, ByVal abValidate As Boolean, ByVal apDispatch As CTransClient.DispatchDelegate) As CCommandOrder.eResponseCode
            Return ExecuteFlowClass(astrInvokeId, aFlowClass, True, abValidate, apDispatch)
        End Function

        Public Function WriteCommandFlowClass(ByVal astrInvokeId As String, ByVal aFlowClass As CCommandFlowClass, ByVal abValidate As Boolean, ByVal apDispatch As CTransClient.DispatchDelegate) As CCommandOrder.eResponseCode
            Return ExecuteFlowClass(astrInvokeId, aFlowClass, False, abValidate, apDispatch)
        End Function

        Public Function ReadGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abReadChilds As Boolean, ByVal aProgress As CCommunicationProgress, Optional ByVal apDispatch As CTransClient.DispatchDelegate = Nothing) As Boolean
            Return ExecuteGroup(astrInvokeId, astrGroupPath, abReadChilds, True, aProgress, apDispatch)
        End Function

        Public Function WriteGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean, ByVal aProgress As CCommunicationProgress, Optional ByVal apDispatch As CTransClient.DispatchDelegate = Nothing) As Boolean
            Return ExecuteGroup(astrInvokeId, astrGroupPath, abWriteChilds, False, aProgress, apDispatch)
        End Function

        ''' <summary>
        ''' A range-validated order of the group, or Nothing for a group without parameters.
        ''' </summary>
        Public Function GetReadGroupValidatedOrder(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abReadChilds As Boolean) As CProcessOrder
            Return CreateGroupOrder(astrInvokeId, astrGroupPath, abReadChilds, True, COrder.eValidateType.vRange)
        End Function

        Public Function GetWriteGroupValidatedOrder(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abWriteChilds As Boolean) As CProcessOrder
            Return CreateGroupOrder(astrInvokeId, astrGroupPath, abWriteChilds, False, COrder.eValidateType.vRange)
        End Function

        Private Function ExecuteFlowClass(ByVal astrInvokeId As String, ByVal aFlowClass As CCommandFlowClass, ByVal abRead As Boolean, ByVal abValidate As Boolean, ByVal apDispatch As CTransClient.DispatchDelegate) As CCommandOrder.eResponseCode
            Dim nCode As CCommandOrder.eResponseCode = CCommandOrder.eResponseCode.coSuccess
            Dim aOrder As CCommandOrder = CreateOrder(astrInvokeId, aFlowClass.ServerKeys, aFlowClass.Values, abRead, nCode)
            If aOrder IsNot Nothing AndAlso abValidate AndAlso GetValidateFailedParams(aOrder).Count > 0 Then
                Return CCommandOrder.eResponseCode.coValidateFailed
            End If
            If aOrder IsNot Nothing Then
                ExecuteOrder(aOrder, Nothing, apDispatch)
            End If
            Return nCode
        End Function

        ''' <summary>
        ''' A group's parameters, with those of its child groups (path/child) if asked; the empty
        ''' path with children is the complete device, which uploads or downloads.
        ''' </summary>
        Private Function CreateGroupOrder(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abChilds As Boolean, ByVal abRead As Boolean, ByVal anValidateType As COrder.eValidateType) As CCommandOrder
            Dim astrKeys As String() = {}
            If m_ComBase IsNot Nothing Then
                astrKeys = (From aRow As DataRow In m_ComBase.Parameters.Rows
                            Let strGroup As String = aRow("Group").ToString()
                            Where strGroup = astrGroupPath OrElse (abChilds AndAlso (astrGroupPath = "" OrElse strGroup.StartsWith(astrGroupPath & "/")))
                            Select strKey = aRow("ServerKey").ToString()).ToArray()
            End If
            Dim aValues As CProcessValue() = Nothing
            If Not abRead Then
                aValues = astrKeys.Select(Function(k) If(Values.ContainsKey(k), Values(k), Nothing)).ToArray()
            End If

            Dim aOrder As CCommandOrder = CreateOrder(astrInvokeId, astrKeys, aValues, abRead, CCommandOrder.eResponseCode.coSuccess)
            If aOrder IsNot Nothing Then
                aOrder.ValidateType = anValidateType
                If astrGroupPath = "" AndAlso abChilds Then
                    aOrder.CurrentAction = If(abRead, CCallContext.eAction.a_upload, CCallContext.eAction.a_download)
                End If
            End If
            Return aOrder
        End Function

        Private Function ExecuteGroup(ByVal astrInvokeId As String, ByVal astrGroupPath As String, ByVal abChilds As Boolean, ByVal abRead As Boolean, ByVal aProgress As CCommunicationProgress, ByVal apDispatch As CTransClient.DispatchDelegate) As Boolean
            Dim aOrder As CCommandOrder = CreateGroupOrder(astrInvokeId, astrGroupPath, abChilds, abRead, COrder.eValidateType.vNone)
            If aOrder Is Nothing Then
                Return False
            End If
            ExecuteOrder(aOrder, aProgress, apDispatch)
            Return True
        End Function

        ''' <summary>
        ''' An order of this mirror, or Nothing with coNoCommand when there are no keys or one is no
        ''' model parameter.
        ''' </summary>
        Private Function CreateOrder(ByVal astrInvokeId As String, ByVal astrKeys As String(), ByVal aValues As CProcessValue(), ByVal abRead As Boolean, ByRef anCode As CCommandOrder.eResponseCode) As CCommandOrder
            If astrKeys.Length = 0 OrElse m_ComBase Is Nothing OrElse astrKeys.Except(m_ComBase.ServerKeys).Any() Then
                anCode = CCommandOrder.eResponseCode.coNoCommand
                Return Nothing
            End If

            Dim aOrder As New CCommandOrder(MaxTransId.MirrorId)
            aOrder.InvokeId = astrInvokeId
            aOrder.IsRead = abRead
            For i As Integer = 0 To astrKeys.Length - 1
                aOrder.Add(NewTransId(astrKeys(i)), If(aValues Is Nothing, Nothing, aValues(i)))
            Next
            Return aOrder
        End Function

        ''' <summary>
        ''' Executes the order on the owner. On completion the image takes its values and the
        ''' dispatch delegate, if any, gets the order.
        ''' </summary>
        Private Sub ExecuteOrder(ByVal aOrder As CCommandOrder, ByVal aProgress As CCommunicationProgress, ByVal apDispatch As CTransClient.DispatchDelegate)
            aOrder.Progress = aProgress
            aOrder.IsPrivateFunc = aProgress IsNot Nothing OrElse apDispatch IsNot Nothing
            Owner.Execute(aOrder, Sub(aDoneOrder As CProcessOrder)
                                      If Not aDoneOrder.IsCanceled Then
                                          For i As Integer = 0 To aDoneOrder.TransIdList.Count - 1
                                              If aDoneOrder.Values(i) IsNot Nothing Then
                                                  Values(aDoneOrder.TransIdList(i).ServerKey) = aDoneOrder.Values(i)
                                              End If
                                          Next
                                      End If
                                      If apDispatch IsNot Nothing Then
                                          apDispatch(New CTransClient(aDoneOrder.InvokeId), aDoneOrder)
                                      End If
                                  End Sub)
        End Sub
    End Class

End Namespace
