' Stand-in for the SDC part of the device model: transaction ids of the data server and the
' model's SDCParameter table (Block, Address, ServerKey, RefParams separated by ';').
Namespace MIDETRA.DTM.Model

    Public Class CSDCTransId
        Implements IProcessTransId

        Private ReadOnly m_TransId As IProcessTransId

        Public Sub New(ByVal aTransId As IProcessTransId)
            m_TransId = aTransId
        End Sub

        Public ReadOnly Property IsDefined As Boolean Implements IProcessTransId.IsDefined
            Get
                Return m_TransId.IsDefined
            End Get
        End Property

        Public Property ServerKey As String Implements IProcessTransId.ServerKey
            Get
                Return m_TransId.ServerKey
            End Get
            Set(ByVal Value As String)
                m_TransId.ServerKey = Value
            End Set
        End Property
    End Class

    Public Class CSDCParameterTable
        Inherits CZenvitecTable

        ''' <summary>
        ''' The server key of the block's address and its reference parameters; Nothing when the
        ''' table does not hold the address.
        ''' </summary>
        Public Function GetServerKey(ByVal astrBlockName As String, ByVal astrTagAdress As String, ByRef aRefParams As String()) As String
            For Each aRow As DataRow In Table.Rows
                If aRow("Block").ToString() = astrBlockName AndAlso aRow("Address").ToString() = astrTagAdress Then
                    aRefParams = aRow("RefParams").ToString().Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Return aRow("ServerKey").ToString()
                End If
            Next
            Return Nothing
        End Function
    End Class

End Namespace
