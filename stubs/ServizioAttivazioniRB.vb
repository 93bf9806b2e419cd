' Stand-in for the vendor's activation web service, a licence server that cannot be had here.
' It always refuses: it issues no activation code and activates no licence.
Namespace ServizioAttivazioniRB
    Public Class ServizioAttivazioniRiclassificazioneBilancio
        Public Function CodiceAttivazione(ByVal CodiceMacchina As String, ByVal Licenza As String) As String
            Return ""
        End Function

        ''' <returns>1: impossibile attivare la licenza.</returns>
        Public Function AttivaLicenza(ByVal CodiceMacchina As String, ByVal CodiceAttivazione As String, ByVal Licenza As String, ByVal DataAttivazione As Date, ByVal Sovrascrivi As Boolean) As Integer
            Return 1
        End Function
    End Class
End Namespace
