Imports ICS.Libraries.ProcessModel

Public Class CHistoryClient

    Inherits CProcessHistoryClient

    'Konstruktor für Klontyp benötigt
    Protected Sub New(ByVal aClient As CHistoryClient)
        MyBase.New(aClient)
    End Sub

    'Konstruktor für normale Verwendung

    ''' <summary>
    ''' Konstruktor ohne Nummerierung
    ''' </summary>
    ''' <param name="astrClient">ClientName</param>
    Public Sub New(ByVal astrClient As String)
        ' Only the text before the first dot is kept, so "A.B" becomes "A". A name without a
        ' dot is used whole.
        MyBase.New(astrClient.Split("."c)(0))
    End Sub

    Public Sub New(ByVal aClientId As Guid)
        ' The Guid becomes its default hyphenated 36-character text.
        MyBase.New(aClientId.ToString())
    End Sub

    Public Overrides Function Clone() As Object
        Return New CHistoryClient(Me)
    End Function


End Class
