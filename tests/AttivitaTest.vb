' Activities of a call: new, open, edit, mark done and undo, save and delete.
Public Class AttivitaTest
    ' Call 50: activity 60 done (completed 70), 61 planned with a spare part, 62 planned only.
    Private Const CHIAMATA As String =
        "INSERT INTO NNCHIAM (codditt, op_codchia, op_datchia, op_codlead, op_conto, op_oggetto, op_codtchi) VALUES ('PROVA', 50, '2024-03-01 00:00:00', 1, 10001, 'Perdita', 1);" &
        "INSERT INTO ATTPREVC (codditt, ap_codattp, ap_codchia, ap_codlead, ap_codtchi, ap_codtaco, ap_dataprev, ap_oraprev, ap_oggetto, ap_opinc, ap_flevas) VALUES" &
        " ('PROVA', 60, 50, 1, 1, 1, '2024-03-02 00:00:00', 9.5, 'Sostituzione valvola', 1, 'S'), ('PROVA', 61, 50, 1, 1, 1, '2024-03-04 00:00:00', 0, 'Verifica fumi', 2, 'C')," &
        " ('PROVA', 62, 50, 1, 1, 1, '2024-03-05 00:00:00', 0, 'Pulizia', 2, 'C');" &
        "INSERT INTO ATTCONSC (codditt, ac_codattc, ac_codattp, ac_codchia, ac_codlead, ac_codtchi, ac_codtaco, ac_dataesec, ac_oraesec, ac_oggetto, ac_opinc, ac_salcon)" &
        " VALUES ('PROVA', 70, 60, 50, 1, 1, 1, '2024-03-03 00:00:00', 11.25, 'Sostituzione valvola', 1, 'S');" &
        "INSERT INTO NNRICAMBI (codditt, ri_codrica, ri_codchia, ri_codattp, ri_codart, ri_quant) VALUES ('PROVA', 1, 50, 61, 'CALD01', 1);" &
        "INSERT INTO TABNUMA (codditt, nm_tipo, nm_serie, nm_anno, nm_num) VALUES ('PROVA', 'C3', ' ', 0, 50), ('PROVA', 'C4', ' ', 0, 62), ('PROVA', 'C5', ' ', 0, 70);"
    ' Call type 2 with other articles, whose activity type 2 is not a forecast type.
    Private Const TIPI As String =
        "INSERT INTO TABTACO (codditt, tb_codtaco, tb_destaco, tb_prevcons) VALUES ('PROVA', 2, 'Controllo', 'N');" &
        "INSERT INTO TABTCHI (codditt, tb_codtchi, tb_destchi, tb_apoggetto, tb_apcodtaco, tb_codarto, tb_tipoaddeo, tb_codartk, tb_tipoaddek)" &
        " VALUES ('PROVA', 2, 'Manutenzione', 'Manutenzione annuale', 2, 'MANOD', 'P', 'CALD01', 'P');"
    ' Labour cost and price follow the operator's worker; prepaid package 7.
    Private Const OPZIONI As String =
        "INSERT INTO SETTINGS (se_prog, se_sezione, se_sottosez, se_chiave, se_valore) VALUES ('BSCSGCHI', 'OPZIONI', '.', 'CostoManDaTabcope', '1')," &
        " ('BSCSGCHI', 'OPZIONI', '.', 'PrezzoManDaTabcope', '1'); INSERT INTO NNPREPAG (codditt, nnp_numprep, nnp_descr) VALUES ('PROVA', 7, 'Pacchetto');"

    ' A new call filled as the example does, with a new activity open.
    Private Shared Function NuovaChiamata(ByVal a As Avvio, Optional ByVal bAttivita As Boolean = True) As DataSet
        ' Builds a call as a new document: ApriChiamata gets call code -1 after strEditMode "I",
        ' while Apri below uses "N" and a saved code. The header row edited next must exist
        ' afterwards, so the assertion stops the test if opening fails.
        Dim ds As New DataSet
        a.oCle.strEditMode = "I"
        Assert.True(a.oCle.ApriChiamata(-1, ds))
        ' Lead 1, subject, call type 1 and priority are the fields every new call gets here. Call
        ' type 1 is why later tests expect ap_codtchi 1 and xx_codtchi "Assistenza" on new
        ' activities.
        With ds.Tables("NNCHIAM").Rows(0)
            .Item("op_codlead") = 1
            .Item("op_oggetto") = "La caldaia non si accende"
            .Item("op_codtchi") = 1
            .Item("op_prior") = 1
        End With
        ' Passing bAttivita False lets a test set header fields such as operator and prepaid
        ' package before AttivitNuovo, so the new activity can be checked for taking them from the
        ' call.
        If bAttivita Then a.oCle.AttivitNuovo(ds)
        Return ds
    End Function

    ' Opens a saved call and its activity lCodattp.
    Private Shared Function Apri(ByVal a As Avvio, ByVal lCodchia As Integer, ByVal lCodattp As Integer) As DataSet
        Dim ds As New DataSet
        a.oCle.strEditMode = "N"
        ' The edit mode is set before ApriChiamata, as in NuovaChiamata, so the call is opened as
        ' a saved one.
        Assert.True(a.oCle.ApriChiamata(lCodchia, ds))
        ' AttivitApri receives the ATTPREVC row with that ap_codattp. Select(...)(0) throws if the
        ' call has no such activity, so lCodattp must belong to lCodchia.
        Assert.True(a.oCle.AttivitApri(ds, ds.Tables("ATTPREVC").Select("ap_codattp = " & lCodattp)(0)))
        Return ds
    End Function

    ' An event of type strTipo ("|" = a message) holding strTesto.
    Private Shared Sub Evento(ByVal a As Avvio, ByVal strTipo As String, ByVal strTesto As String)
        ' Each entry of a.Eventi starts with its type: "MSG_YESNO|" or "MSG_NOYES|" for a
        ' question, "|" for a plain message. Contains matches a fragment, so long messages are
        ' checked by a distinctive part.
        Assert.Contains(a.Eventi, Function(s) s.StartsWith(strTipo) AndAlso s.Contains(strTesto))
    End Sub

    <Fact>
    Public Sub NuovaAttivitaNumerataEPresaDallaChiamata()
        ' In CHIAMATA the TABNUMA counters are C3 = 50 and C4 = 62. The expected call 51 and
        ' activity 63 below are one above them.
        Dim a As New Avvio(CHIAMATA & OPZIONI)
        Dim ds As DataSet = NuovaChiamata(a, False)
        ds.Tables("NNCHIAM").Rows(0)("op_opinc") = 2
        ds.Tables("NNCHIAM").Rows(0)("op_idprepag") = 7
        ' dPrima is the current time cut to whole minutes, in decimal hours. At 09:30:40,
        ' TotalMinutes 570.67 is cut to 570, giving 9.5. ap_oraprev must fall between this and the
        ' time at the assertion.
        Dim dPrima As Decimal = Fix(CDec(Date.Now.TimeOfDay.TotalMinutes)) / 60D
        a.oCle.AttivitNuovo(ds)
        Dim r As DataRow = ds.Tables("ATTIVIT").Rows(0)
        Assert.Equal(DataRowState.Added, r.RowState)
        Assert.Equal({63, 51, 1, 1}, {r("ap_codattp"), r("ap_codchia"), r("ap_codlead"), r("ap_codtchi")})
        Assert.Equal({"Assistenza", "Intervento", "Intervento tecnico", "Anna Neri"}, {r("xx_codtchi"), r("xx_codtaco"), r("ap_oggetto"), r("xx_apopinc")})
        ' The operator 2 and package 7 set on the header before AttivitNuovo appear on the new
        ' activity. The package appears on both its ap_ and ac_ fields.
        Assert.Equal({1, 2, 7, 7}, {r("ap_codtaco"), r("ap_opinc"), r("ap_idprepag"), r("ac_idprepag")})
        Assert.Equal(Date.Today, r("ap_dataprev"))
        Assert.InRange(CDec(r("ap_oraprev")), dPrima, CDec(Date.Now.TimeOfDay.TotalHours))
    End Sub

    <Fact>
    Public Sub ApreUnaAttivitaEAnnullaLeModifiche()
        Dim a As New Avvio(CHIAMATA & OPZIONI)
        ' Activity 60 is done ('S') and has completion 70. No message event is expected on opening
        ' it.
        Dim ds As DataSet = Apri(a, 50, 60)
        Dim r As DataRow = ds.Tables("ATTIVIT").Rows(0)
        Assert.DoesNotContain(a.Eventi, Function(s) s.StartsWith("MSG_"))
        ' The seeded decimal hours show in hh,mm form. 9.5 becomes 9.3 (0.5 h = 30 min), and 11.25
        ' becomes 11.15 (0.25 h = 15 min).
        Assert.Equal({"Sostituzione valvola", "Mario Verdi", 9.3D, 11.15D, 70, #3/3/2024#},
                     {r("ap_oggetto"), r("xx_acopinc"), r("xx_oraprev"), r("xx_oraesec"), r("ac_codattc"), r("ac_dataesec")})
        ' NNRICAMBI holds a spare part only for activity 61, so activity 60 shows none.
        Assert.Empty(ds.Tables("RICAMBI").Rows)
        Assert.False(a.oCle.bAttivitHasChanges)

        ' Opening another activity in the same DataSet replaces ATTIVIT row 0, so r is read again.
        Assert.True(a.oCle.AttivitApri(ds, ds.Tables("ATTPREVC").Select("ap_codattp = 61")(0)))
        r = ds.Tables("ATTIVIT").Rows(0)
        ' Activity 61 is planned ('C') with no completion, so ac_codattc is 0 and ac_oggetto stays
        ' empty.
        Assert.Equal(0, r("ac_codattc"))
        Assert.Equal("CALD01", ds.Tables("RICAMBI").Rows(0)("ri_codart"))
        r("ap_oggetto") = "Verifica fumi e tiraggio"
        ' AttivitRipristina restores the stored subject and clears the change flag.
        Assert.True(a.oCle.AttivitRipristina(0, ""))
        Assert.Equal({"Verifica fumi", ""}, {r("ap_oggetto"), r("ac_oggetto")})
        Assert.False(a.oCle.bAttivitHasChanges)
    End Sub

    <Fact>
    Public Sub ModificaOperatorePrepagatoOreETesti()
        ' OPZIONI takes labour cost and price from the operator's worker: ORGANIG 3 points to
        ' TABCOPE 2, cost 30 and price 55.
        Dim a As New Avvio(OPZIONI & "INSERT INTO TABCOPE (codditt, tb_codcope, tb_descope, tb_cosmedio, tb_prezzo) VALUES ('PROVA', 2, 'Specialista', 30, 55);" &
                           "INSERT INTO ORGANIG (codditt, og_progr, og_descont, og_descont2, og_codcope) VALUES ('PROVA', 3, 'Luca', 'Bruni', 2);")
        Dim ds As DataSet = NuovaChiamata(a)
        a.oCle.AttivitdInserisci(1)
        ' The first activity is saved with its detail line, so the second one starts from a clean
        ' open activity.
        Assert.True(a.oCle.AttivitSalva(False))
        a.oCle.AttivitNuovo(ds)
        a.oCle.AttivitdInserisci(1)
        Dim r As DataRow = ds.Tables("ATTIVIT").Rows(0)
        ' Setting operator 3 resolves the name from ORGANIG and asks about updating the unit cost
        ' and price.
        r("ap_opinc") = 3
        Assert.Equal("Luca Bruni", r("xx_apopinc"))
        Evento(a, "MSG_YESNO|", "Aggiornare il 'Costo\Prezzo unitario' relativo?")
        Dim o As DataRow = ds.Tables("ATTIVITD").Select("apd_tiporiga = 'O'")(0)
        ' The open activity's labour line ('O') now carries cost 30 and price 55 from TABCOPE.
        Assert.Equal({30D, 55D}, {o("apd_prezzo"), o("apd_prezzofa")})
        ' the labour line of the activity saved before keeps its prices
        o = ds.Tables("ATTPREVCD").Select("apd_tiporiga = 'O'")(0)
        Assert.Equal({0D, 40D}, {o("apd_prezzo"), o("apd_prezzofa")})

        r("ap_idprepag") = 7
        ' 14.45 in hh,mm is 14 h 45 min, stored as 14.75 decimal hours (45 / 60 = 0.75).
        r("xx_oraprev") = 14.45D
        r("ap_oggetto") = "Sostituzione scambiatore"
        r("ap_luogo") = "Centrale termica"
        r("ap_persona") = "Sig. Rossi"
        r("ap_note") = "Portare la scala"
        ' Package and texts set on the planned fields are copied to the matching ac_ fields.
        Assert.Equal({7, 14.75D}, {r("ac_idprepag"), r("ap_oraprev")})
        Assert.Equal({"Sostituzione scambiatore", "Centrale termica", "Sig. Rossi", "Portare la scala"}, {r("ac_oggetto"), r("ac_luogo"), r("ac_persona"), r("ac_note")})
    End Sub

    <Fact>
    Public Sub TipoChiamataDellAttivitaRicostruisceIlDettaglioDopoLaDomanda()
        Dim a As New Avvio(TIPI)
        Dim ds As DataSet = NuovaChiamata(a)
        a.oCle.AttivitdInserisci(1)
        Dim r As DataRow = ds.Tables("ATTIVIT").Rows(0)
        ds.Tables("ATTIVITD").Select("apd_riga = 1")(0)("apd_quant") = 2D
        ' With the answer "NO" the change of call type is undone and the edited quantity 2
        ' survives.
        a.strRisposta = "NO"
        r("ap_codtchi") = 2
        Assert.Equal(1, r("ap_codtchi"))
        Assert.Equal(2D, ds.Tables("ATTIVITD").Select("apd_riga = 1")(0)("apd_quant"))

        a.strRisposta = "YES"
        r("ap_codtchi") = 2
        ' With "YES" the activity is rebuilt from call type 2. Activity type 2 ('Controllo',
        ' prevcons 'N') and subject "Manutenzione annuale" come from TABTCHI and TABTACO.
        Evento(a, "MSG_NOYES|", "il cambio del tipo chiamata comporterà la perdita di TUTTI i dati")
        Assert.Equal({2, 2, 2}, {r("ap_codtchi"), r("ac_codtchi"), r("ap_codtaco")})
        Assert.Equal({"Manutenzione", "Manutenzione annuale", "Controllo", "N"}, {r("xx_codtchi"), r("ap_oggetto"), r("xx_codtaco"), r("xx_prevcons")})
        Assert.Equal("CALD01", ds.Tables("ATTIVITD").Select("apd_riga = 2")(0)("apd_codart"))
        Assert.Empty(ds.Tables("ATTIVITD").Select("apd_quant <> 0"))
    End Sub

    <Fact>
    Public Sub DueAttivitaUnaEseguitaSalvateRiaperteEAnnullata()
        ' No TABNUMA rows are seeded here, so the call, activity and completion counters start
        ' from the table's empty state.
        Dim a As New Avvio
        Dim ds As DataSet = NuovaChiamata(a)
        a.oCle.AttivitdInserisci(1)
        Dim r As DataRow = ds.Tables("ATTIVIT").Rows(0)
        r("ap_oggetto") = "Sopralluogo"
        ' 8.3 in hh,mm is 8 h 30 min, saved as 8.5, as checked after reopening.
        r("xx_oraprev") = 8.3D
        Assert.True(a.oCle.AttivitSalva(False))
        a.oCle.AttivitNuovo(ds)
        a.oCle.AttivitdInserisci(1)
        r = ds.Tables("ATTIVIT").Rows(0)
        r("ap_opinc") = 1
        With ds.Tables("ATTIVITD").Select("apd_riga = 1")(0)
            .Item("apd_quant") = 2D
            .Item("apd_valore") = 50D
        End With
        ' Marking the activity done creates completion 1. It copies operator 1 and the activity
        ' code, with ac_salcon 'S'.
        r("ap_flevas") = "S"
        Dim lCodattp As Integer = CInt(r("ap_codattp"))
        Assert.Equal({1, 1, lCodattp, "S"}, {r("ac_codattc"), r("ac_opinc"), r("ac_codattp"), r("ac_salcon")})
        ' The activity is saved into the call's tables first; SalvaChiamata then writes the whole
        ' call. Reopening shows both activities.
        Assert.True(a.oCle.AttivitSalva(False))
        Assert.True(a.oCle.SalvaChiamata(ds))
        Dim lCodchia As Integer = CInt(ds.Tables("NNCHIAM").Rows(0)("op_codchia"))

        ds = Apri(a, lCodchia, lCodattp)
        Assert.Equal(2, ds.Tables("ATTPREVC").Rows.Count)
        r = ds.Tables("ATTIVIT").Rows(0)
        Assert.Equal({"S", "Intervento tecnico", "Mario Verdi", 1, 1, Date.Today}, {r("ap_flevas"), r("ac_oggetto"), r("xx_acopinc"), r("ac_codattc"), r("ac_opinc"), r("ac_dataesec")})
        ' AttivitdApriGriglia loads the detail of activity lCodattp, pairing planned (apd_) and
        ' completed (acd_) values for each line.
        a.oCle.AttivitdApriGriglia(ds, lCodattp)
        Dim o As DataRow = ds.Tables("ATTIVITD").Select("apd_riga = 1")(0)
        Assert.Equal({2D, 50D, 2D, 50D, 1}, {o("apd_quant"), o("apd_valore"), o("acd_quant"), o("acd_valore"), o("acd_codattc")})
        ' The other activity is picked with <> because its code is not kept. It stays planned,
        ' with no completion.
        Assert.True(a.oCle.AttivitApri(ds, ds.Tables("ATTPREVC").Select("ap_codattp <> " & lCodattp)(0)))
        r = ds.Tables("ATTIVIT").Rows(0)
        Assert.Equal({"Sopralluogo", "C", 8.5D, 0}, {r("ap_oggetto"), r("ap_flevas"), r("ap_oraprev"), r("ac_codattc")})

        ds = Apri(a, lCodchia, lCodattp)
        a.oCle.AttivitdApriGriglia(ds, lCodattp)
        ' Setting 'C' on a done activity asks whether to undo the completion.
        ds.Tables("ATTIVIT").Rows(0)("ap_flevas") = "C"
        Evento(a, "MSG_NOYES|", "Annullare l'evasione dell'attività?")
        Assert.True(a.oCle.AttivitSalva(False))
        Assert.True(a.oCle.SalvaChiamata(ds))
        ds = Apri(a, lCodchia, lCodattp)
        ' After the save both completion tables are empty. The planned detail keeps its value 50.
        Assert.Empty(ds.Tables("ATTCONSC").Rows)
        Assert.Empty(ds.Tables("ATTCONSCD").Rows)
        r = ds.Tables("ATTIVIT").Rows(0)
        Assert.Equal({"C", "Intervento tecnico", 0}, {r("ap_flevas"), r("ap_oggetto"), r("ac_codattc")})
        Assert.Equal(50D, ds.Tables("ATTPREVCD").Select("apd_codattp = " & lCodattp & " AND apd_riga = 1")(0)("apd_valore"))
    End Sub

    <Fact>
    Public Sub EvasioneLegaIRicambiEResistaAlNo()
        ' Counter C5 is 70, so completing activity 61 takes 71, and its spare part is linked to 71
        ' too.
        Dim a As New Avvio(CHIAMATA)
        Dim ds As DataSet = Apri(a, 50, 61)
        Dim r As DataRow = ds.Tables("ATTIVIT").Rows(0)
        r("ap_flevas") = "S"
        Assert.Equal({71, 71}, {r("ac_codattc"), ds.Tables("RICAMBI").Rows(0)("ri_codattc")})
        a.strRisposta = "NO"
        ' With "NO" to undoing, the state stays 'S' and both links to completion 71 remain.
        r("ap_flevas") = "C"
        Assert.Equal({"S", 71, 71}, {r("ap_flevas"), r("ac_codattc"), ds.Tables("RICAMBI").Rows(0)("ri_codattc")})
    End Sub

    <Fact>
    Public Sub InizializzaUnaRigaEseguitaAggiunta()
        Dim a As New Avvio(CHIAMATA)
        Dim ds As DataSet = Apri(a, 50, 61)
        ' A blank ATTCONSC row is filled by InizializzaAttconsc from the open activity 61 and call
        ' 50. It takes the next completion 71, operator 2, state 'S' and today's date.
        ds.Tables("ATTCONSC").Rows.Add(ds.Tables("ATTCONSC").NewRow)
        a.oCle.InizializzaAttconsc(ds)
        Dim c As DataRow = ds.Tables("ATTCONSC").Rows(ds.Tables("ATTCONSC").Rows.Count - 1)
        Assert.Equal({71, 61, 50, 1, 2, "S", "Verifica fumi", "Verifica fumi", Date.Today},
                     {c("ac_codattc"), c("ac_codattp"), c("ac_codchia"), c("ac_codlead"), c("ac_opinc"), c("ac_salcon"), c("ac_oggetto"), c("xx_accodattp"), c("ac_dataesec")})
    End Sub

    <Fact>
    Public Sub SalvataggioRifiutatoDaiControlli()
        Dim a As New Avvio(TIPI)
        Dim ds As DataSet = NuovaChiamata(a)
        Dim r As DataRow = ds.Tables("ATTIVIT").Rows(0)
        ' A subject of only a space is refused like an empty one.
        r("ap_oggetto") = " "
        Assert.False(a.oCle.AttivitSalva(False))
        Evento(a, "|", "Oggetto attività obbligatorio.")
        r("ap_oggetto") = "Controllo"
        ' A confirmed activity also needs an operator.
        r("ap_confermato") = "S"
        Assert.False(a.oCle.AttivitSalva(False))
        Evento(a, "|", "Se l'attività è confermata è obbligatorio indicare anche l'operatore")
        r("ap_opinc") = 1
        ' Activity type 2 has tb_prevcons 'N', so the activity can be saved only when done.
        r("ap_codtaco") = 2
        Assert.False(a.oCle.AttivitSalva(False))
        Evento(a, "|", "deve essere dichiarata come 'Eseguita'")
        ' Each refused save leaves ATTPREVC empty. The accepted one writes one planned and one
        ' completed row.
        Assert.Empty(ds.Tables("ATTPREVC").Rows)
        r("ap_flevas") = "S"
        Assert.True(a.oCle.AttivitSalva(False))
        Assert.Equal({1, 1}, {ds.Tables("ATTPREVC").Rows.Count, ds.Tables("ATTCONSC").Rows.Count})
    End Sub

    <Fact>
    Public Sub CancellaUnaAttivitaEPoiLaChiamataSalvata()
        Dim a As New Avvio(CHIAMATA)
        ' Activity 62 is planned and has no spare parts, so deleting it passes the pre-delete
        ' test.
        Dim ds As DataSet = Apri(a, 50, 62)
        Assert.True(a.oCle.AttivitTestPreCancella())
        Assert.True(a.oCle.AttivitCancella())
        Assert.Empty(ds.Tables("ATTPREVC").Select("ap_codattp = 62"))
        Assert.True(a.oCle.SalvaChiamata(ds))
        ds = Apri(a, 50, 61)
        ' After saving, call 50 keeps activities 60 and 61, completion 70 and the spare part of
        ' 61.
        Assert.Equal({2, 1, 1}, {ds.Tables("ATTPREVC").Rows.Count, ds.Tables("ATTCONSC").Rows.Count, ds.Tables("NNRICAMBI").Rows.Count})
    End Sub

    <Fact>
    Public Sub CancellazioneRifiutataSeEseguitaConRicambiOInOfferta()
        ' The MOVOFF row places activity 62 in offer 5, revision 1, of 2024.
        Dim a As New Avvio(CHIAMATA & "INSERT INTO MOVOFF (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_vers, mo_riga, mo_codattp) VALUES ('PROVA', '!', 2024, ' ', 5, 1, 1, 62);")
        Dim ds As DataSet = Apri(a, 50, 60)
        ' Each activity is refused for a different reason: 60 is done, 61 has a spare part, 62 is
        ' in an offer.
        Assert.False(a.oCle.AttivitTestPreCancella())
        Evento(a, "|", "L'attività che si vuole cancellare risulta essere EVASA.")
        Assert.True(a.oCle.AttivitApri(ds, ds.Tables("ATTPREVC").Select("ap_codattp = 61")(0)))
        Assert.False(a.oCle.AttivitTestPreCancella())
        Evento(a, "|", "L'attività possiede dei ricambi.")
        Assert.True(a.oCle.AttivitApri(ds, ds.Tables("ATTPREVC").Select("ap_codattp = 62")(0)))
        Assert.False(a.oCle.AttivitTestPreCancella())
        Evento(a, "|", "è presente nell'Offerta N° 5 Revisione N° 1 del 2024.")
    End Sub

    <Fact>
    Public Sub OperatoreInesistenteRimesso()
        Dim a As New Avvio
        Dim ds As DataSet = NuovaChiamata(a)
        Dim r As DataRow = ds.Tables("ATTIVIT").Rows(0)
        r("ap_opinc") = 1
        ' The unknown operator 99 is put back to the previous 1 on ap_opinc, but to 0 on ac_opinc.
        ' Each field raises its own message.
        r("ap_opinc") = 99
        r("ac_opinc") = 99
        Assert.Equal({1, 0, "Mario Verdi"}, {r("ap_opinc"), r("ac_opinc"), r("xx_apopinc")})
        Evento(a, "|", "Operatore incaricato inesistente.")
        Evento(a, "|", "Codice organizzazione inesistente")
    End Sub

    <Fact>
    Public Sub TipoChiamataDiUnaAttivitaEseguitaRifiutato()
        Dim a As New Avvio(TIPI)
        Dim ds As DataSet = NuovaChiamata(a)
        Dim r As DataRow = ds.Tables("ATTIVIT").Rows(0)
        ' Once the activity is done, call type 1 can be neither cleared nor changed to type 2,
        ' whose items differ. Both ap_ and ac_ keep 1.
        r("ap_flevas") = "S"
        r("ap_codtchi") = 0
        Evento(a, "|", "Non è possibile azzerare il tipo di chiamata quando l'attività risulta essere evasa")
        r("ap_codtchi") = 2
        Evento(a, "|", "Non è possibile cambiare il tipo di chiamata con una che non ha le stesse voci")
        Assert.Equal({1, 1}, {r("ap_codtchi"), r("ac_codtchi")})
    End Sub
End Class
