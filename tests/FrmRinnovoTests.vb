Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test drives the real dialog modally on the UI thread and checks its controls and the
''' module's shared globals, so tests run one at a time, as the assembly attribute requires.
''' </summary>
Public Class FrmRinnovoTests
    ' Testi dei messaggi che il dialogo ha mostrato, nell'ordine.
    Private ReadOnly messaggi As New List(Of String)

    ' Mostra il dialogo come il programma chiamante e, quando è visibile, esegue i passi del test.
    ' Ogni messaggio aperto dal dialogo viene letto e chiuso da un timer, come farebbe l'utente.
    Private Function Mostra(ByVal giorni As Integer, ByVal passi As Action(Of frmRinnovo)) As frmRinnovo
        ' The module fields keep their values between tests, so they are reset here, or an Uscita
        ' set by an earlier test would pass a later assertion.
        GiorniRinnovo = giorni
        LicenzaCorretta = False
        Uscita = False
        StoUscendo = False
        Dim dialogo As New frmRinnovo
        Dim errore As Exception = Nothing
        ' A Windows Forms timer ticks on the UI thread, also inside the modal loop of a message
        ' box opened by a step, which is what lets that step's click return.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub() ChiudiMessaggi()
        ' An exception escaping here would be raised inside the dialog's message loop, not in the
        ' test, so it is kept and rethrown after ShowDialog; the dialog is closed unless it
        ' already disposed of itself, so ShowDialog always returns.
        Dim esegui As MethodInvoker = Sub()
                                          Try
                                              passi(dialogo)
                                          Catch ex As Exception
                                              errore = ex
                                          End Try
                                          If Not dialogo.IsDisposed Then dialogo.Close()
                                      End Sub
        ' Posting the steps makes them run only once the dialog is shown and its message loop is
        ' pumping.
        AddHandler dialogo.Shown, Sub() dialogo.BeginInvoke(esegui)
        timer.Start()
        dialogo.ShowDialog()
        ' Without this the timer would keep ticking into the next test.
        timer.Dispose()
        ' The original exception is kept as inner exception so its stack trace is not lost.
        If errore IsNot Nothing Then Throw New Exception(errore.Message, errore)
        Return dialogo
    End Function

    Private Sub ChiudiMessaggi()
        ' The list is copied first because closing a form changes OpenForms during the loop.
        For Each aperto As Form In Application.OpenForms.Cast(Of Form)().ToList()
            ' Only forms whose type has a non-public instance field named msgbox_text are recorded
            ' and closed; the dialog has none, so it stays open.
            Dim testo As FieldInfo = aperto.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If testo IsNot Nothing Then
                messaggi.Add(CStr(testo.GetValue(aperto)))
                aperto.Close()
            End If
        Next
    End Sub

    Private Shared Function Controllo(Of T As Control)(ByVal dialogo As Form, ByVal nome As String) As T
        ' The search covers nested containers such as group boxes; a missing name fails on the (0)
        ' index and a wrong type on the cast.
        Return CType(dialogo.Controls.Find(nome, True)(0), T)
    End Function

    Private Shared Sub Clic(ByVal dialogo As Form, ByVal nome As String)
        Controllo(Of Button)(dialogo, nome).PerformClick()
    End Sub

    ' Sceglie "Sono già in possesso del codice licenza", scrive il codice e passa al metodo di attivazione.
    Private Shared Sub VaiAlMetodo(ByVal dialogo As Form, ByVal codice As String)
        ' The text is set after the choice, because the box is enabled only while optAttivazione
        ' is checked.
        Controllo(Of RadioButton)(dialogo, "optAttivazione").Checked = True
        Controllo(Of TextBox)(dialogo, "txtLicenza").Text = codice
        Clic(dialogo, "cmdNext")
    End Sub

    <Fact>
    Public Sub ConGiorniRimastiMostraIGiorniEProponeProsegui()
        Mostra(12, Sub(d)
                       Assert.Equal("Attenzione la licenza scadrà tra 12 giorni", Controllo(Of Label)(d, "lblMess").Text)
                       Dim prosegui As RadioButton = Controllo(Of RadioButton)(d, "optTipoLicenza30")
                       Assert.True(prosegui.Checked)
                       Assert.True(prosegui.Enabled)
                   End Sub)
    End Sub

    <Fact>
    Public Sub LicenzaScadutaDisabilitaProseguiEProponeAcquista()
        ' Any negative count, here -1, is the expired case: continuing is disabled and buying is
        ' preselected.
        Mostra(-1, Sub(d)
                       Assert.Equal("Attenzione la licenza è scaduta", Controllo(Of Label)(d, "lblMess").Text)
                       Dim prosegui As RadioButton = Controllo(Of RadioButton)(d, "optTipoLicenza30")
                       Assert.False(prosegui.Checked)
                       Assert.False(prosegui.Enabled)
                       Assert.True(Controllo(Of RadioButton)(d, "optAcquista").Checked)
                   End Sub)
    End Sub

    <Fact>
    Public Sub ProseguiChiudeConLicenzaCorretta()
        ' With 12 days "continue" is preselected, so one click ends the dialog; IsDisposed shows
        ' the dialog disposed of itself, as a form closed after ShowDialog is otherwise only
        ' hidden.
        Dim dialogo As frmRinnovo = Mostra(12, Sub(d) Clic(d, "cmdNext"))
        Assert.True(LicenzaCorretta)
        Assert.True(Uscita)
        Assert.True(dialogo.IsDisposed)
    End Sub

    <Theory>
    <InlineData(12, True)>
    <InlineData(-1, False)>
    Public Sub EsciLasciaLicenzaCorrettaSoloConGiorniRimasti(ByVal giorni As Integer, ByVal attesa As Boolean)
        ' Exit always sets Uscita and StoUscendo; LicenzaCorretta stays true only while days
        ' remain (12 gives True, -1 gives False).
        Mostra(giorni, Sub(d) Clic(d, "cmdExit"))
        Assert.True(Uscita)
        Assert.True(StoUscendo)
        Assert.Equal(attesa, LicenzaCorretta)
    End Sub

    <Fact>
    Public Sub AcquistaApreLaVetrinaEChiudeSenzaLicenza()
        ' Un xdg-open di prova, primo nel PATH, annota l'indirizzo che riceve.
        Dim cartella As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        ' A fake xdg-open in a fresh temporary folder stands in for the browser; like chmod, it
        ' needs a Unix system, where ApriLink calls xdg-open.
        IO.Directory.CreateDirectory(cartella)
        Dim annotato As String = IO.Path.Combine(cartella, "link")
        Dim script As String = IO.Path.Combine(cartella, "xdg-open")
        ' The script writes to a .tmp file and renames it, so the wait below never reads a
        ' half-written address.
        IO.File.WriteAllText(script, "#!/bin/sh" & vbLf & "echo ""$1"" > """ & annotato & ".tmp"" && mv """ & annotato & ".tmp"" """ & annotato & """" & vbLf)
        Process.Start("chmod", "+x " & script).WaitForExit()
        Dim percorso As String = Environment.GetEnvironmentVariable("PATH")
        ' Process.Start finds xdg-open through this process's PATH, so the folder is put first
        ' before the dialog opens.
        Environment.SetEnvironmentVariable("PATH", cartella & IO.Path.PathSeparator & percorso)
        Try
            Mostra(12, Sub(d)
                           Controllo(Of RadioButton)(d, "optAcquista").Checked = True
                           Clic(d, "cmdNext")
                       End Sub)
        Finally
            ' PATH is restored even when the steps fail, as tests share the process environment.
            Environment.SetEnvironmentVariable("PATH", percorso)
        End Try
        Assert.False(LicenzaCorretta)
        Assert.True(StoUscendo)
        Assert.True(Uscita)
        ' Process.Start does not wait for the script, so the file is polled for up to 10 seconds;
        ' if it never appears, ReadAllText throws and the test fails.
        Dim limite As Date = Now.AddSeconds(10)
        While Not IO.File.Exists(annotato) AndAlso Now < limite
            Threading.Thread.Sleep(100)
        End While
        ' Trim drops the newline that echo adds.
        Assert.Equal("http://www.software-vendor.example/prodotti/riclassificazionebilancio/vetrina.aspx", IO.File.ReadAllText(annotato).Trim())
    End Sub

    <Fact>
    Public Sub IlCodiceLicenzaSiScriveSoloSceltaLAttivazione()
        ' The licence box and its label follow the optAttivazione choice, on and off again when
        ' another option is picked.
        Mostra(12, Sub(d)
                       Dim casella As TextBox = Controllo(Of TextBox)(d, "txtLicenza")
                       Dim etichetta As Label = Controllo(Of Label)(d, "lblAttivaLicenza")
                       Assert.False(casella.Enabled)
                       Controllo(Of RadioButton)(d, "optAttivazione").Checked = True
                       Assert.True(casella.Enabled)
                       Assert.True(etichetta.Enabled)
                       Controllo(Of RadioButton)(d, "optAcquista").Checked = True
                       Assert.False(casella.Enabled)
                       Assert.False(etichetta.Enabled)
                   End Sub)
    End Sub

    <Fact>
    Public Sub AttivazioneMostraIlMetodoEIndietroTornaAllInizio()
        ' Even an empty code reaches the method page (grp2); cmdPrev is shown only there and going
        ' back hides it again.
        Mostra(12, Sub(d)
                       VaiAlMetodo(d, "")
                       Assert.True(Controllo(Of GroupBox)(d, "grp2").Visible)
                       Assert.False(Controllo(Of GroupBox)(d, "grp1").Visible)
                       Assert.True(Controllo(Of Button)(d, "cmdPrev").Visible)
                       Clic(d, "cmdPrev")
                       Assert.True(Controllo(Of GroupBox)(d, "grp1").Visible)
                       Assert.False(Controllo(Of GroupBox)(d, "grp2").Visible)
                       Assert.False(Controllo(Of Button)(d, "cmdPrev").Visible)
                   End Sub)
    End Sub

    <Fact>
    Public Sub AttivazioneInLineaRifiutataProponeQuellaTelefonica()
        ' With the activation service refusing, the online attempt must produce exactly one
        ' message, switch the choice to phone activation and stay on grp2.
        Mostra(12, Sub(d)
                       VaiAlMetodo(d, "ABCDEFG-1234-5678-9ABC-DEF012345678")
                       Clic(d, "cmdNext")
                       Assert.Equal({"Impossibile attivare la licenza. Chiamare il numero 02.00.00.00.00."}, messaggi)
                       Assert.True(Controllo(Of RadioButton)(d, "optAttivazioneTel").Checked)
                       Assert.False(Controllo(Of RadioButton)(d, "optAttivazioneOnline").Checked)
                       Assert.True(Controllo(Of GroupBox)(d, "grp2").Visible)
                   End Sub)
        ' Closing the form from outside, as Mostra does, must leave Uscita unset.
        Assert.False(Uscita)
    End Sub

    <Theory>
    <InlineData("1234-5678")>
    <InlineData("")>
    Public Sub AttivazioneTelefonicaRifiutaIlCodiceDellOperatore(ByVal codiceOperatore As String)
        ' The phone page (grp3) shows the typed licence in lblGUID and a non-empty machine code in
        ' lblCM; a Prev and Next round trip must return to it before the operator code is tried.
        Mostra(12, Sub(d)
                       VaiAlMetodo(d, "ABCDEFG-1234-5678-9ABC-DEF012345678")
                       Controllo(Of RadioButton)(d, "optAttivazioneTel").Checked = True
                       Clic(d, "cmdNext")
                       Assert.True(Controllo(Of GroupBox)(d, "grp3").Visible)
                       Assert.Equal("ABCDEFG-1234-5678-9ABC-DEF012345678", Controllo(Of Label)(d, "lblGUID").Text)
                       Assert.NotEmpty(Controllo(Of Label)(d, "lblCM").Text)
                       Clic(d, "cmdPrev")
                       Assert.True(Controllo(Of GroupBox)(d, "grp2").Visible)
                       Assert.False(Controllo(Of GroupBox)(d, "grp3").Visible)
                       Clic(d, "cmdNext")
                       Controllo(Of TextBox)(d, "txtCodiceLicenzaOperatore").Text = codiceOperatore
                       Clic(d, "cmdNext")
                       ' Both a typed and an empty operator code get a single refusal and keep the
                       ' dialog open on grp3.
                       Assert.Equal({"Licenza NON valida."}, messaggi)
                       Assert.True(Controllo(Of GroupBox)(d, "grp3").Visible)
                       Assert.False(d.IsDisposed)
                   End Sub)
        Assert.False(Uscita)
    End Sub
End Class
