' Stand-in for the virtual database of the ICS process-model library: a table of the model.
Namespace ICS.Libraries.VirtDatabase

    Public Class CDatabaseTable
        Public Property Table As DataTable
    End Class

End Namespace
