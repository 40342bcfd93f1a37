' Stand-in for the signature check of the ICS process-model library. The maker's signatures cannot
' be checked here; it checks what it can: the application folder exists and the model file names
' the version that the DTM asks for.
Namespace ICS.Libraries.Signature

    Public Class CSignedDataModelProvider

        Public Enum eSignSource
            Files
        End Enum

        Public Function Verify(ByVal aDtmType As Type, ByVal astrAppPath As String, ByVal astrXmlPath As String, ByVal anSource As eSignSource, ByVal astrVersion As String) As Boolean
            If Not IO.Directory.Exists(astrAppPath) OrElse Not IO.File.Exists(astrXmlPath) Then
                Return False
            End If

            Dim aModel As New DataSet()
            aModel.ReadXml(astrXmlPath)
            Dim aTable As DataTable = aModel.Tables("Model")
            Return aTable IsNot Nothing AndAlso aTable.Rows.Count > 0 AndAlso aTable.Rows(0)("Version").ToString() = astrVersion
        End Function
    End Class

End Namespace
