Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class FrmRinnovoTests
    ' Testi dei messaggi che il dialogo ha mostrato, nell'ordine.
    Private ReadOnly messaggi As New List(Of String)

    ' Mostra il dialogo come il programma chiamante e, quando è visibile, esegue i passi del test.
    ' Ogni messaggio aperto dal dialogo viene letto e chiuso da un timer, come farebbe l'utente.
    Private Function Mostra(ByVal giorni As Integer, ByVal passi As Action(Of frmRinnovo)) As frmRinnovo
        GiorniRinnovo = giorni
        LicenzaCorretta = False
        Uscita = False
        StoUscendo = False
        Dim dialogo As New frmRinnovo
        Dim errore As Exception = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub() ChiudiMessaggi()
        Dim esegui As MethodInvoker = Sub()
                                          Try
                                              passi(dialogo)
                                          Catch ex As Exception
                                              errore = ex
                                          End Try
                                          If Not dialogo.IsDisposed Then dialogo.Close()
                                      End Sub
        AddHandler dialogo.Shown, Sub() dialogo.BeginInvoke(esegui)
        timer.Start()
        dialogo.ShowDialog()
        timer.Dispose()
        If errore IsNot Nothing Then Throw New Exception(errore.Message, errore)
        Return dialogo
    End Function

    Private Sub ChiudiMessaggi()
        For Each aperto As Form In Application.OpenForms.Cast(Of Form)().ToList()
            Dim testo As FieldInfo = aperto.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If testo IsNot Nothing Then
                messaggi.Add(CStr(testo.GetValue(aperto)))
                aperto.Close()
            End If
        Next
    End Sub

    Private Shared Function Controllo(Of T As Control)(ByVal dialogo As Form, ByVal nome As String) As T
        Return CType(dialogo.Controls.Find(nome, True)(0), T)
    End Function

    Private Shared Sub Clic(ByVal dialogo As Form, ByVal nome As String)
        Controllo(Of Button)(dialogo, nome).PerformClick()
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
        Dim dialogo As frmRinnovo = Mostra(12, Sub(d) Clic(d, "cmdNext"))
        Assert.True(LicenzaCorretta)
        Assert.True(Uscita)
        Assert.True(dialogo.IsDisposed)
    End Sub

    <Theory>
    <InlineData(12, True)>
    <InlineData(-1, False)>
    Public Sub EsciLasciaLicenzaCorrettaSoloConGiorniRimasti(ByVal giorni As Integer, ByVal attesa As Boolean)
        Mostra(giorni, Sub(d) Clic(d, "cmdExit"))
        Assert.True(Uscita)
        Assert.True(StoUscendo)
        Assert.Equal(attesa, LicenzaCorretta)
    End Sub
End Class
