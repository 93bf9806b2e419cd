' Stand-in for the vendor's licence library SKeyRiclassificazioneBilancio40, which cannot be had here.
' No key scheme is written: VerificaNumeroLicenza refuses every code, so the licence check stays in force.
Namespace SKeyRiclassificazioneBilancio40
    Public Class LicenzaRiclassificazioneBilancio
        Public Property NLicenza As String

        ''' <summary>Codice ricavato da questo computer: nome, sistema operativo e numero di processori.</summary>
        Public Function CodiceMacchinaRilevato() As String
            Dim dati() As Byte = Text.Encoding.UTF8.GetBytes(Environment.MachineName & "|" & Environment.OSVersion.VersionString & "|" & Environment.ProcessorCount)
            Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                Return New Guid(md5.ComputeHash(dati)).ToString().ToUpper()
            End Using
        End Function

        Public Function VerificaNumeroLicenza() As Boolean
            Return False
        End Function

        Public Sub SalvaLicenza()
            SaveSetting("RiclBilaXLS", "Costanti", "Licenza", NLicenza)
        End Sub
    End Class
End Namespace
