''' <summary>
''' Stato condiviso con il programma chiamante: GiorniRinnovo è letto da frmRinnovo, gli altri
''' valori sono impostati dal dialogo e letti dal chiamante alla chiusura.
''' </summary>
Public Module modGlobali
    Public GiorniRinnovo As Integer
    Public LicenzaCorretta As Boolean
    Public Uscita As Boolean
    Public StoUscendo As Boolean

    ''' <summary>Apre il collegamento nel browser dell'utente (su Unix tramite xdg-open).</summary>
    Public Sub ApriLink(ByVal link As String)
        If Environment.OSVersion.Platform = PlatformID.Unix Then
            Process.Start("xdg-open", link)
        Else
            Process.Start(link)
        End If
    End Sub
End Module
