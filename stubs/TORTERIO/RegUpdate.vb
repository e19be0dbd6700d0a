' Stand-in for the maker's licence check (RegUpdate): no licence can be checked here, so it never registers.

Namespace RegUpdate.Registration

    Public NotInheritable Class Registration

        Private Sub New()
        End Sub

        ''' <summary>Always False: the stand-in has no licence data, and no key, setting, date or switch changes that.</summary>
        Public Shared Function TORTERIO_isregistered(productName As String, productNumber As String, majorVersion As String, fileDate As String, showDialog As Boolean, silent As Boolean, licenceKey As String) As Boolean
            Return False
        End Function
    End Class

End Namespace
