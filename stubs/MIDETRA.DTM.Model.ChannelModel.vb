' Stand-in for the channel model of the device model: the channels named in the model's Channel
' table.
Namespace MIDETRA.DTM.Model.ChannelModel

    Public Class CChannelBase
        Friend Sub New(ByVal aChannels As DataTable)
            Channels = aChannels
        End Sub

        Public ReadOnly Property Channels As DataTable
    End Class

    Public Class CChannelModule
        Public ReadOnly Property ChannelNames As New List(Of String)()
        Public ReadOnly Property LanguageTable As CLanguageTable

        ''' <summary>
        ''' False when the base's table names no channel.
        ''' </summary>
        Public Function Create(ByVal aChannelBase As CChannelBase) As Boolean
            Return aChannelBase.Channels.Columns.Contains("Name")
        End Function

        Public Function Init(ByVal aChannelBase As CChannelBase) As Boolean
            ChannelNames.Clear()
            ChannelNames.AddRange(From aRow As DataRow In aChannelBase.Channels.Rows Select strName = aRow("Name").ToString())
            Return ChannelNames.Count > 0
        End Function

        Public Sub SetLanguage(ByVal aLanguageTable As CLanguageTable)
            _LanguageTable = aLanguageTable
        End Sub
    End Class

    Public Class CZenvitecChannelModule
        Inherits CChannelModule
    End Class

End Namespace
