' Drives a three-step licence renewal wizard whose steps are the panels grp1, grp2 and grp3, with
' one shown at a time. cmdNext_Click reads which panel is visible and which option is checked. It
' then moves forward, opens the purchase page, activates online through a web service, or checks a
' code typed by an operator, while cmdPrev_Click steps back. Results reach the rest of the program
' through the shared flags LicenzaCorretta, Uscita and StoUscendo, and GiorniRinnovo decides on
' load and on exit whether the licence counts as expired.
Imports System.Web.Services
Imports ADODB

Public Class frmRinnovo

    ''' <summary>
    ''' A negative GiorniRinnovo means the licence has already expired, so the 30 option is disabled
    ''' and unchecked and purchase is preselected. Zero or more only reports the days left; for
    ''' example, 5 gives "scadrà tra 5 giorni".
    ''' </summary>
    Private Sub frmRinnovo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If GiorniRinnovo < 0 Then
            lblMess.Text = "Attenzione la licenza è scaduta"
            optTipoLicenza30.Enabled = False
            optTipoLicenza30.Checked = False
            optAcquista.Checked = True
        Else
            lblMess.Text = "Attenzione la licenza scadrà tra " & GiorniRinnovo & " giorni"
        End If
    End Sub

    ''' <summary>
    ''' Only the visible panel is acted on, and the ElseIf chain tests grp1 before grp2 before grp3,
    ''' so every branch that switches panels must leave exactly one of them visible.
    ''' </summary>
    Private Sub cmdNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNext.Click
        Dim licenza As New SKeyRiclassificazioneBilancio40.LicenzaRiclassificazioneBilancio
        'Creo la stringa di connessione per il database gestione con il percorso 
        'letto dal registro
        Dim cnMain As New Connection
        Dim rsRecord As New Recordset
        Dim DatabaseGestione As String
        ' The archive folder comes from the application's registry settings and Archivio.mdb is
        ' appended to it; the connection is opened only after a successful online activation.
        DatabaseGestione = GetSetting("RiclBilaXLS", "Costanti", "Connessione", "")
        DatabaseGestione = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & DatabaseGestione & "\Archivio.mdb;Mode=ReadWrite|Share Deny None;Persist Security Info=False;" & _
                      "Jet OLEDB:Database Password=<DATABASE_PASSWORD>;"

        Cursor.Current = Cursors.WaitCursor
        If grp1.Visible = True Then
            ' Choosing the 30 option accepts the current licence as correct and closes the wizard
            ' without contacting anything.
            If optTipoLicenza30.Checked = True Then
                LicenzaCorretta = True
                Uscita = True
                Cursor.Current = Cursors.Default
                Me.Close()
                Me.Dispose()
            ElseIf optAttivazione.Checked = True Then
                grp1.Visible = False
                cmdPrev.Visible = True
                grp2.Visible = True
            ElseIf optAcquista.Checked = True Then
                Cursor.Current = Cursors.WaitCursor
                ApriLink("http://www.software-vendor.example/prodotti/riclassificazionebilancio/vetrina.aspx")
                Cursor.Current = Cursors.Default
                ' After the purchase page is opened, the program is flagged as exiting with a
                ' licence that is not correct.
                StoUscendo = True
                Uscita = True
                LicenzaCorretta = False
                Me.Close()
                Me.Dispose()
            End If
        ElseIf grp2.Visible = True Then
            If optAttivazioneOnline.Checked = True Then
                Cursor.Current = Cursors.WaitCursor
                Dim CodiceMacchina As String
                Dim CodiceAttivazione As String
                Dim StatoLicenza As Integer
                Dim WSAttivazione As New ServizioAttivazioniRB.ServizioAttivazioniRiclassificazioneBilancio

                ' 999 is preset so that, when the calls below fail under On Error Resume Next, the
                ' status stays unmatched and lands in Case Else.
                StatoLicenza = 999
                On Error Resume Next
                CodiceMacchina = licenza.CodiceMacchinaRilevato()
                On Error Resume Next
                ' The activation code is requested for this machine code and the typed licence,
                ' then both are sent to AttivaLicenza together with the current time.
                CodiceAttivazione = WSAttivazione.CodiceAttivazione(CodiceMacchina, txtLicenza.Text)
                On Error Resume Next
                StatoLicenza = WSAttivazione.AttivaLicenza(CodiceMacchina, CodiceAttivazione, txtLicenza.Text, Now, True)
                Select Case StatoLicenza
                    Case 0
                        MsgBox("Licenza attivata correttamente.", MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Me.Text)
                        ' On status 0 the code returned by the service, not the typed licence, is
                        ' stored as the licence number.
                        licenza.NLicenza = CodiceAttivazione
                        licenza.SalvaLicenza()

                        'Salvo la data di attivazione
                        cnMain.ConnectionString = DatabaseGestione
                        cnMain.Open()

                        ' AttivazioneDB is handled as a single-row table: an existing first row is
                        ' overwritten with the activation time, and a new row is added only when
                        ' the table is empty.
                        rsRecord.Open("SELECT AttivazioneDB FROM AttivazioneDB", cnMain, CursorTypeEnum.adOpenKeyset, LockTypeEnum.adLockOptimistic)
                        If rsRecord.EOF Then
                            rsRecord.AddNew()
                        End If
                        rsRecord.Fields("AttivazioneDB").Value = Now
                        rsRecord.Update()
                        rsRecord.Close()

                        cnMain.Close()

                        cnMain = Nothing
                        rsRecord = Nothing

                        Uscita = True
                        Me.Close()
                        Me.Dispose()
                    Case 1
                        ' Statuses 1 to 3 and any other value keep the wizard on grp2 and switch
                        ' the choice to telephone activation, so the next Next opens grp3.
                        MsgBox("Impossibile attivare la licenza. Chiamare il numero 02.00.00.00.00.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text & " Stato 1")
                        optAttivazioneOnline.Checked = False
                        optAttivazioneTel.Checked = True
                    Case 2
                        MsgBox("La licenza già attivata su un altro computer. Chiamare il numero 02.00.00.00.00.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text & " Stato 2")
                        optAttivazioneOnline.Checked = False
                        optAttivazioneTel.Checked = True
                    Case 3
                        MsgBox("Licenza non valida. Chiamare il numero 02.00.00.00.00.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text & " Stato 3")
                        optAttivazioneOnline.Checked = False
                        optAttivazioneTel.Checked = True
                    Case Else
                        MsgBox("Si è verificato un errore sconosciuto durante l'attivazione. Chiamare il numero 02.00.00.00.00.", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text & " Stato sconoscito")
                        optAttivazioneOnline.Checked = False
                        optAttivazioneTel.Checked = True
                End Select
                ' Normal error handling is restored here, so failures after this point are raised
                ' again.
                On Error GoTo 0
                Cursor.Current = Cursors.Default
            ElseIf optAttivazioneTel.Checked = True Then
                cmdPrev.Visible = True
                grp2.Visible = False
                grp3.Visible = True
                ' grp3 shows the typed licence and the detected machine code so the operator can
                ' read them out; the code returned by the operator is then checked in the grp3
                ' branch.
                lblGUID.Text = txtLicenza.Text
                lblCM.Text = licenza.CodiceMacchinaRilevato()
            End If
        ElseIf grp3.Visible = True Then
            'Verifica della licenza
            Dim licSuccess As Boolean


            ' The operator's code is saved only when VerificaNumeroLicenza accepts it; on failure
            ' the wizard stays on grp3 for another attempt.
            licenza.NLicenza = txtCodiceLicenzaOperatore.Text
            licSuccess = licenza.VerificaNumeroLicenza

            'Se la licenza non è valida
            If licSuccess = False Then
                Cursor.Current = Cursors.Default
                MsgBox("Licenza NON valida.", MsgBoxStyle.Critical, Me.Text)
            Else

                licenza.NLicenza = txtCodiceLicenzaOperatore.Text
                licenza.SalvaLicenza()

                Cursor.Current = Cursors.Default
                MsgBox("Codice licenza attivato.", MsgBoxStyle.Exclamation, Me.Text)
                Uscita = True
                Me.Close()
                Me.Dispose()

            End If
        End If
        Cursor.Current = Cursors.Default

    End Sub

    ' The licence code is typed only by who already has it: the box and its label follow that choice.
    Private Sub optAttivazione_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optAttivazione.CheckedChanged
        txtLicenza.Enabled = optAttivazione.Checked
        lblAttivaLicenza.Enabled = optAttivazione.Checked
    End Sub

    ''' <summary>
    ''' From grp3 the wizard returns to grp2; from grp2 it returns to grp1 and hides Back, because
    ''' grp1 is the first step.
    ''' </summary>
    Private Sub cmdPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPrev.Click
        If grp3.Visible = True Then
            grp3.Visible = False
            grp1.Visible = False
            grp2.Visible = True
        ElseIf grp2.Visible = True Then
            grp3.Visible = False
            cmdPrev.Visible = False
            grp1.Visible = True
            grp2.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Leaving keeps the licence marked correct only while it has not expired: a GiorniRinnovo of 0
    ''' or more gives True, and a negative value gives False.
    ''' </summary>
    Private Sub cmdExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExit.Click
        StoUscendo = True
        Uscita = True
        If GiorniRinnovo < 0 Then
            LicenzaCorretta = False
        Else
            LicenzaCorretta = True
        End If
        Me.Close()
        Me.Dispose()
    End Sub
End Class
