' Fa la parte del programma chiamante: imposta i giorni rimasti (primo argomento), mostra il
' dialogo di rinnovo e stampa ciò che il dialogo ha riportato.
Module Esempio
    Sub Main(ByVal args() As String)
        GiorniRinnovo = CInt(args(0))
        Dim dialogo As New frmRinnovo
        dialogo.ShowDialog()
        Console.WriteLine("LicenzaCorretta: " & LicenzaCorretta)
        Console.WriteLine("Uscita: " & Uscita)
        Console.WriteLine("StoUscendo: " & StoUscendo)
    End Sub
End Module
