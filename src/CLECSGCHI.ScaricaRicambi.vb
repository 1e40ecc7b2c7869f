' Builds a warehouse document from the spare-part rows selected in the shared RICAMBI table of a
' service call. With bCaAddebitaRicambi off it discharges rows not yet discharged; with it on it
' charges to the customer rows already discharged and not yet invoiced. ScaricaRicambi checks the
' selection, the linked activity and the call status, then asks the host through the NUOVONUOS
' remote event for document type, year and series. It then resolves account, causal and header
' defaults, writes the header and one body line per linked part, marks each part row, and saves
' through oCleBoll. If the save fails the part marks for the listed rows are reversed;
' bInAggiornamentoRicambi is raised around the mark and reverse calls and reset in Finally.
Partial Public Class CLECSGCHI
    Inherits CLE__BASE

    ''' <summary>
    ''' strTipork, nAnno, strSerie and lNumdoc are outputs: they are set from the NUOVONUOS reply
    ''' and from LegNuma once validation has passed. The function returns True only after a
    ''' successful save. A validation stop raises a message event and returns False. An exception is
    ''' passed to GestError.
    ''' </summary>
    Public Overridable Function ScaricaRicambi(ByRef strTipork As String, ByRef nAnno As Integer, ByRef strSerie As String, ByRef lNumdoc As Integer, ByVal bCaAddebitaRicambi As Boolean) As Boolean
        ' dttTmp is shared by several lookups (ARTICO, ANAGRA, TABPAGA, TABCAUM, TABMAGA). Each
        ' ValCodiceDb call replaces its content, so it is read only right after the call that
        ' filled it.
        Dim dttTmp As New DataTable
        Dim aRicambiToScarica() As DataRow = Nothing
        Dim aLegamiArticoli() As DataRow = Nothing
        ' dsDestDiv is handed to several oCldGchi reads in turn (DESTDIV, CLITIPB, TABSTAG). Each
        ' read is followed by access to the table name that read is expected to supply.
        Dim dsDestDiv As DataSet = Nothing
        ' Holds the VAT-code row during the exemption check, and is later refilled with the
        ' TABCAUM row inside the document-type block.
        Dim dtbTabeCiva As New DataTable
        Dim dtbTabtpbf As New DataTable
        Dim dtbArtico As New DataTable
        Dim dtbArticoR As New DataTable
        Dim dsArtVal As DataSet = Nothing
        Dim strDesArt As String = ""

        Dim strDesInt As String = ""
        Dim strNote As String = ""
        Dim lSedeCliven As Integer
        Dim lAgente As Integer
        Dim lAgente2 As Integer
        Dim lAgcontrop As Integer
        Dim lCausaleDaMagAMag As Integer
        Dim lVettore As Integer
        Dim lVettore2 As Integer
        Dim lVettoreDest As Integer
        Dim lListG As Integer
        Dim lConto As Integer
        Dim lCodntraAnagra As Integer
        Dim strPorto As String
        Dim lAbi As Integer
        Dim lCab As Integer
        Dim strBanc1 As String
        Dim strBanc2 As String
        Dim lCodBanc As Integer
        Dim lCoddestLead As Integer
        Dim lLingDoc As Integer
        Dim lClaDoc As Integer = 0
        Dim nCodpaga As Integer
        ' Quantity of the current line after conversion to the warehouse unit, passed to
        ' ScaricaRicambiInsertMovmag.
        Dim lQuant As Decimal
        Dim nMagazz As Integer
        Dim strUbicaz As String
        Dim lCommessa As Integer
        Dim lFaseCommessa As Integer
        Dim nScpagaDef As Decimal
        Dim bRiportaNote1CF As Boolean
        Dim bRiportaNote2CF As Boolean
        Dim bUsaMagStockArticolo As Boolean
        Dim bAbilPrezzoUM As Boolean

        Dim lNewCausale As Integer
        Dim dttRecent As New DataTable
        Dim strTrasf As String = ""
        Dim strMess As String = ""
        Dim bEseguiControlloRecent As Boolean
        Dim nAnnoTCO As Integer
        Dim lCodstagTCO As Integer

        Dim nTmagazz As Integer
        Dim nTcaumag As Integer
        ' Stays zero unless the document type has tb_new506 'S' and its warehouse causal has a
        ' non-zero secondary causal.
        Dim nTmagazz2 As Integer = 0
        Dim nTcautra As Integer
        Dim bNew506 As Boolean
        Dim nTcontro As Integer
        Dim strCodricamb As String = ""

        ' Comma-separated ri_codrica codes of the qualifying selected rows. It drives
        ' GetRicambiDaScaricare and every reversal call. For example, codes 5 and 9 build "5, 9,
        ' ", which is trimmed further down to "5, 9".
        Dim strListaRighe As String = ""
        Dim nCodese As Integer
        Dim bGestLotti As Boolean = False
        Dim bGestComm As Boolean = False

        Try

            ' With nStato zero nothing is attempted and False is returned without any message.
            If nStato = 0 Then
                Return False
            End If

            ' An empty RICAMBI table also returns False silently, before the selection is
            ' examined.
            If dsShared.Tables("RICAMBI").Rows.Count = 0 Then
                Return False
            End If

            ' Only rows whose xx_seleziona column equals 'S' are processed. The filter uses
            ' DataTable expression syntax.
            aRicambiToScarica = dsShared.Tables("RICAMBI").Select("xx_seleziona = 'S'")
            If aRicambiToScarica.Length = 0 Then
                strMess = "Attenzione!" & ControlChars.CrLf & "Non sono state selezionate righe dalle quali generare documenti di magazzino." & ControlChars.CrLf & "Operazione annullata."
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478711025619788, strMess)))
                Return False
            End If

            If bCaAddebitaRicambi = False Then
                ' Controllo che tra le righe da scaricare non vi siano articoli gestiti a matricola per i quali non e' stata specificata una matricola
                For i As Integer = 0 To aRicambiToScarica.Length - 1
                    With aRicambiToScarica(i)
                        ' On success dttTmp holds the article row, which the Rows(0) read
                        ' below relies on. The serial check runs only when discharging; rows being
                        ' charged were already discharged.
                        If oCldGchi.ValCodiceDb(CLN__STD.NTSCStr(.Item("RI_CODART")), strDittaCorrente, "ARTICO", "S", "", dttTmp, "", "", "") = False Then
                            ' This stops at the first missing article. No part row has been marked
                            ' yet, so nothing needs reversing.
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478710998287824, "Articolo inesistente.")))
                            Return False
                        End If
                        ' A serial-managed article (ar_gestmatr 'S') needs a non-blank ri_matric.
                        ' Because of Trim, a serial made only of spaces counts as missing.
                        If CLN__STD.NTSCStr(dttTmp.Rows(0).Item("ar_gestmatr")) = "S" Then
                            If CLN__STD.NTSCStr(.Item("ri_matric")).Trim = "" Then
                                strMess = "Attenzione!" & ControlChars.CrLf & "L'articolo indicato '|" & CLN__STD.NTSCStr(.Item("RI_CODART")) & "|' gestito a matricole deve essere specificata una matricola valida."
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478710966186524, strMess)))
                                Return False
                            End If
                        End If
                    End With
                Next

            End If

            strListaRighe = ""
            If bCaAddebitaRicambi Then
                ' Controllo che tra le righe da addebitare non vi siano righe NON scaricate o gia' addebitate (ri_fatturato = "N" and ri_scamat = "S")
                For i As Integer = 0 To aRicambiToScarica.Length - 1
                    With aRicambiToScarica(i)
                        ' Charging is all-or-nothing. Every selected row must have ri_fatturato
                        ' 'N' and ri_scamat 'S', and one row that fails either test aborts the
                        ' whole run. VB And evaluates both sides.
                        If CLN__STD.NTSCStr(.Item("ri_fatturato")) = "N" And CLN__STD.NTSCStr(.Item("ri_scamat")) = "S" Then
                            strListaRighe = strListaRighe & CStr(.Item("ri_codrica")) & ", "
                        Else
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129671456070029297, "ATTENZIONE: alcune righe selezionate risultano NON scaricate o già fatturate. Elaborazione interrotta")))
                            Return False
                        End If
                    End With
                Next

                If strListaRighe = "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129667072049394531, "Attenzione!" & ControlChars.CrLf & "Non esistono righe, tra quelle selezionate, scaricate e NON fatturate per la generazione degli addebiti al cliente." & ControlChars.CrLf & "Operazione annullata.")))
                    Return False
                End If
            Else
                For i As Integer = 0 To aRicambiToScarica.Length - 1
                    ' Only rows with ri_scamat exactly 'N' are discharged. Any other value, blank
                    ' included, goes to the else branch: a message from CostruisciStringa1 is
                    ' shown if it is non-empty, and the loop goes on with the next row.
                    If CLN__STD.NTSCStr(aRicambiToScarica(i).Item("ri_scamat")) = "N" Then
                        strListaRighe = strListaRighe & CStr(aRicambiToScarica(i).Item("ri_codrica")) & ", "
                    Else
                        strMess = CostruisciStringa1(aRicambiToScarica(i))
                        If strMess <> "" Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478712469261108, strMess)))
                        End If

                    End If
                Next

                ' Reached when every selected row was already discharged. With no codes collected
                ' there is nothing to put in a document.
                If strListaRighe = "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129667072062832031, "Attenzione!" & ControlChars.CrLf & "Non esistono righe, tra quelle selezionate, NON scaricate per la generazione degli scarichi." & ControlChars.CrLf & "Operazione annullata.")))
                    Return False
                End If

            End If

            If strListaRighe <> "" Then
                ' Mid removes the trailing ", " left by the last append. For "5, 9, " the length
                ' is 6, so Mid keeps the first 4 characters, "5, 9".
                strListaRighe = Mid(strListaRighe, 1, Len(strListaRighe) - 2)
            End If

            lFaseCommessa = 0
            ' A non-zero ac_codattc on the first ATTIVIT row links the document to an executed
            ' activity. If that activity is already invoiced the run is refused; otherwise its
            ' code becomes lFaseCommessa, which is passed to the header and to every part-row
            ' update.
            If CLN__STD.NTSCInt(dsShared.Tables("ATTIVIT").Rows(0).Item("ac_codattc")) <> 0 Then
                If CLN__STD.NTSCStr(dsShared.Tables("ATTIVIT").Rows(0).Item("ac_fatturato")) = "S" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130504302863082005, "L'attività eseguita alla quale lo scarico/addebito andrebbe collegato, risulta già fatturata.")))
                    Return False
                End If
                lFaseCommessa = CLN__STD.NTSCInt(dsShared.Tables("ATTIVIT").Rows(0).Item("ac_codattc"))
            End If

            ' Controllo dello status della chiamata (non valorizzazione della data di chiusura x status particolari)
            Select Case CLN__STD.NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_status"))
                ' For status C or Z an empty closing date blocks the run. DecodificaStatus turns
                ' the code into the label shown in the message; every other status passes
                ' unchecked.
                Case "C", "Z"
                    If CLN__STD.NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_datchiu")) = "" Then
                        strMess = "Attenzione!" & ControlChars.CrLf & "Se lo status della chiamata è '|" & DecodificaStatus(CLN__STD.NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_status"))) & "|'" & ControlChars.CrLf & "La data di chiusura è obbligatoria."
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478722381453094, strMess)))
                        Return False
                    End If
            End Select

            ' Fills aLegamiArticoli with the part rows for the listed codes, the call lCodchia and
            ' the activity ap_codattp. These rows, not the selection, drive the body loop below,
            ' and the flag tells the read which mode applies.
            oCldGchi.GetRicambiDaScaricare(strDittaCorrente, lCodchia, CLN__STD.NTSCStr(dsShared.Tables("ATTIVIT").Rows(0).Item("ap_codattp")), strListaRighe, bCaAddebitaRicambi, dsShared, aLegamiArticoli)
            ' The empty-result message depends on the mode: no discharged, uncharged rows when
            ' charging, or no undischarged rows when discharging.
            If aLegamiArticoli.Length = 0 Then
                If bCaAddebitaRicambi = True Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129667080659941406, "Attenzione!" & ControlChars.CrLf & "Non esistono righe scaricate e NON addebitate per la generazione del documento di magazzino." & ControlChars.CrLf & "Operazione annullata.")))
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129667080910986328, "Attenzione!" & ControlChars.CrLf & "Non esistono righe NON scaricate per la generazione del documento di magazzino." & ControlChars.CrLf & "Operazione annullata.")))
                End If
                Return False
            End If

            If aRicambiToScarica.Length = 0 Then
                strMess = "Attenzione!" & ControlChars.CrLf & "Non sono state selezionate righe per la generazione del documento di magazzino." & ControlChars.CrLf & "Operazione annullata."
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478725745956632, strMess)))
                Return False
            End If

            bGestLotti = False : bGestComm = False
            ' Options are read with a default of "0". Each one becomes a Boolean just below by
            ' testing its integer value against zero, so any non-zero number enables it.
            Dim strRiportaNote1CF As String = oCldGchi.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "RiportaNote1CF", "0", " ", "0").ToString
            Dim strRiportaNote2CF As String = oCldGchi.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "RiportaNote2CF", "0", " ", "0").ToString
            Dim strUsaMagStockArticolo As String = oCldGchi.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "UsaMagStockArticolo", "0", " ", "0").ToString
            Dim strAbilitaPrezzoUM As String = oCldGchi.GetSettingBus("OPZIONI", ".", ".", "AbilitaPrezzoUM", "0", " ", "0").ToString

            bRiportaNote1CF = CLN__STD.NTSCInt(strRiportaNote1CF) <> 0
            bRiportaNote2CF = CLN__STD.NTSCInt(strRiportaNote2CF) <> 0
            bUsaMagStockArticolo = CLN__STD.NTSCInt(strUsaMagStockArticolo) <> 0
            bAbilPrezzoUM = CLN__STD.NTSCInt(strAbilitaPrezzoUM) <> 0

            'NUOVONUOS,  per lo scarico dei nuovi ricambi interviene BEVEBOLL.
            'L'evento BEVEBOLL::NUOVONUOS ritorna:
            'strNuosTipork As String
            'nNuosAnno As Integer
            'strNuosSerie As String
            'bNuosAnnullato As Boolean

            ThrowRemoteEvent(New NTSEventArgs("NUOVONUOS:", IIf(bCaAddebitaRicambi = True, "*", "").ToString))
            ' From here on the fields filled in reply to NUOVONUOS are used: type, year, series
            ' and document date. When charging, the event argument is "*". A cancel ends the run
            ' before anything is written.
            If bNuosAnnullato Then Return False

            ' Types M and Z (received DDT and internal movement, per the labels below) need
            ' lContoScarico from the customer service settings. A zero value stops the run here.
            If (strNuosTipork = "Z" Or strNuosTipork = "M") And lContoScarico = 0 Then
                strMess = oApp.Tr(Me, 130897207287456263, "Attenzione!" & ControlChars.CrLf & _
                                                          "Non è stato indicato un conto valido per lo scarico" & ControlChars.CrLf & _
                                                          "in 'Personalizzazione Customer Service'." & ControlChars.CrLf & _
                                                          "Scarico ricambi non possibile.")
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478727425481904, strMess)))
                Return False
            End If

            Select Case strNuosTipork
                Case "M", "Z"
                    ' For M and Z the document is made out to the fixed discharge account, not to
                    ' a customer.
                    lConto = lContoScarico
                Case Else

                    ' Se il conto di scarico indicato dal Customer non e' un conto valido allora, per questi casi e per questi tipi documento (Bolle o Fatture al cliente),
                    ' viene intercettato il conto cliente del lead riportato in testata.
                    oCldGchi.GetContoCoddestCodvett(strDittaCorrente, CLN__STD.NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead")), dsDestDiv)
                    ' When the lead has no DESTDIV row, False is returned without a message.
                    ' Otherwise the lead's account, destination and carrier are taken, the carrier
                    ' only when dd_vett is non-empty.
                    If dsDestDiv.Tables("DESTDIV").Rows.Count > 0 Then
                        lConto = CLN__STD.NTSCInt(dsDestDiv.Tables("DESTDIV").Rows(0).Item("LE_CONTO"))
                        lCoddestLead = CLN__STD.NTSCInt(dsDestDiv.Tables("DESTDIV").Rows(0).Item("le_coddest"))
                        If CLN__STD.NTSCStr(dsDestDiv.Tables("DESTDIV").Rows(0).Item("dd_vett")) <> "" Then
                            lVettoreDest = CLN__STD.NTSCInt(dsDestDiv.Tables("DESTDIV").Rows(0).Item("dd_vett"))
                        End If
                        ' A lead row whose LE_CONTO is zero has no linked customer, so no document
                        ' can be made out.
                        If lConto = 0 Then
                            strMess = "Attenzione!" & ControlChars.CrLf & "Il Lead indicato in testata NON è associato ad un cliente valido." & ControlChars.CrLf & "Generazione documento di magazzino non possibile."
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478729625013626, strMess)))
                            Return False
                        End If
                    Else
                        Return False
                    End If
                    ' Clearing the dataset removes the lead rows so that the later reads into
                    ' dsDestDiv start empty.
                    dsDestDiv.Clear()
            End Select

            ' CONTROLLO ESISTENZA CONTO CLIENTE DA DOCUMENTARE
            If (lConto > 0 And oCldGchi.ValCodiceDb(CLN__STD.NTSCStr(lConto), strDittaCorrente, "ANAGRA", "N", "", dttTmp, "", "", "")) = False Then
                If strNuosTipork = "M" Or strNuosTipork = "Z" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129667121507636719, "ATTENZIONE: Il conto '|" & CLN__STD.NTSCStr(lConto) & "|' indicato in 'Personalizzazione Customer Service' è inesistente.")))
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129667121788027344, "ATTENZIONE: Il conto '|" & CLN__STD.NTSCStr(lConto) & "|' associato al Lead indicato in testata è inesistente.")))
                End If
                Return False
            End If

            ' dttTmp holds the account row only until the TABPAGA and TABCAUM lookups below
            ' reuse it, so every account value is copied out inside this block.
            With dttTmp.Rows(0)
                lAgcontrop = CLN__STD.NTSCInt(.Item("an_agcontrop"))

                lSedeCliven = CLN__STD.NTSCInt(.Item("an_destin"))
                ' Price list chosen from the account together with its own destination an_destin,
                ' through the CLELBMENU form of oCleComm.
                lListG = CType(oCleComm, CLELBMENU).RitornaListinoDaAnagraDestdiv(strDittaCorrente, CLN__STD.NTSCInt(.Item("an_conto")), lSedeCliven)
                nCodese = CLN__STD.NTSCInt(.Item("an_codese"))
                ' The exemption check runs only when the exemption code, declaration number and
                ' expiry are all filled. With a zero-rate TABCIVA code and an expiry earlier than
                ' the new document date, a warning is raised but the document is still created.
                If nCodese <> 0 And Trim(CLN__STD.NTSCStr(.Item("an_numdic"))) <> "" And CLN__STD.NTSCStr(.Item("an_scaddic")) <> "" Then
                    If nCodese > 0 And oCldGchi.ValCodiceDb(CLN__STD.NTSCStr(nCodese), strDittaCorrente, "TABCIVA", "N", "", dtbTabeCiva, "", "", "") Then
                        ' RECUPERO DEL CODICE ESENZIONE DALLA TABCIVA (file tecnico)
                        If CLN__STD.NTSCInt(dtbTabeCiva.Rows(0).Item("tb_aliq")) = 0 And CLN__STD.NTSCDate(dttTmp.Rows(0).Item("an_scaddic")) < CLN__STD.NTSCDate(strNuosData) Then
                            strMess = "Attenzione!" & _
                            "Nell'anagrafica cliente/fornitore è ancora presente un codice di esenzione (|" & CLN__STD.NTSCStr(nCodese) & "|)," & ControlChars.CrLf & _
                            "mentre la data scadenza della dichiarazione intenti (|" & CLN__STD.NTSCStr(dttTmp.Rows(0).Item("an_scaddic")) & "|)" & _
                            " è antecedente alla data del nuovo documento che si vuole creare."
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129478740753265306, strMess)))

                        End If
                    End If
                End If

                ' Payment code defaults to the account's own. It can be replaced below by the
                ' CLITIPB row for this account and causal.
                nCodpaga = CLN__STD.NTSCInt(.Item("an_codpag"))

                lAgente = CLN__STD.NTSCInt(.Item("an_agente"))
                lAgente2 = CLN__STD.NTSCInt(.Item("an_agente2"))
                lVettore = CLN__STD.NTSCInt(.Item("an_vett"))
                lVettore2 = CLN__STD.NTSCInt(.Item("an_vett2"))
                lCodntraAnagra = CLN__STD.NTSCInt(.Item("an_codntra"))
                strPorto = CLN__STD.NTSCStr(.Item("an_porto"))
                lAbi = CLN__STD.NTSCInt(.Item("an_abi"))
                lCab = CLN__STD.NTSCInt(.Item("an_cab"))
                strBanc1 = CLN__STD.NTSCStr(.Item("an_banc1"))
                strBanc2 = CLN__STD.NTSCStr(.Item("an_banc2"))
                lCodBanc = CLN__STD.NTSCInt(.Item("an_codbanc"))
                lLingDoc = CLN__STD.NTSCInt(.Item("an_codling"))
                lClaDoc = CLN__STD.NTSCInt(.Item("an_claprov"))

                ' When both note options are on and both notes are filled, an_note2 wins because
                ' it is assigned second. This value reaches only the header, since strNote is
                ' overwritten per body line later.
                If bRiportaNote1CF = True Then
                    If Trim(CLN__STD.NTSCStr(.Item("an_note"))) <> "" Then
                        strNote = CLN__STD.NTSCStr(.Item("an_note"))
                    End If
                End If

                If bRiportaNote2CF = True Then
                    If Trim(CLN__STD.NTSCStr(.Item("an_note2"))) <> "" Then
                        strNote = CLN__STD.NTSCStr(.Item("an_note2"))
                    End If
                End If

                If strNuosTipork = "M" Or strNuosTipork = "Z" Then
                    lNewCausale = CLN__STD.NTSCInt(.Item("an_codtpbf"))
                Else
                    ' Il tipo causale verra' definito in base al valore del secondo campo numerico della tabella Personalizzazione Customer Service - Listino
                    lNewCausale = nTipoBFFatturRicambiABC
                End If

                ' The Boolean result is ignored. Whether the document type exists is judged by the
                ' row count just below.
                oCldGchi.ValCodiceDb(CStr(lNewCausale), strDittaCorrente, "TABTPBF", "N", "", dtbTabtpbf, "", "", "")
                If dtbTabtpbf.Rows.Count = 0 Then
                    If strNuosTipork = "M" Or strNuosTipork = "Z" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129667122672578125, "Attenzione!" & ControlChars.CrLf & _
                                                                                               "Il tipo Bolla/Fattura per lo scarico dei materiali associato al conto '|" & CLN__STD.NTSCStr(lConto) & "|' è inesistente." & ControlChars.CrLf & _
                                                                                               "Scarico ricambi non possibile.")))
                    Else
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129667122779375000, "Attenzione!" & ControlChars.CrLf & _
                                                                                               "Il tipo Bolla/Fattura per lo scarico dei materiali indicato in 'Personalizzazione Customer Service' è inesistente." & ControlChars.CrLf & _
                                                                                               "Scarico ricambi non possibile.")))

                    End If

                    Return False
                End If


            End With

            ' Warehouse and warehouse causal come from the document type. Counterpart, transfer
            ' causal and secondary warehouse are loaded only when tb_new506 is 'S'; otherwise they
            ' stay zero.
            With dtbTabtpbf.Rows(0)
                nTmagazz = CLN__STD.NTSCInt(.Item("tb_tmagazz"))
                nTcaumag = CLN__STD.NTSCInt(.Item("tb_tcaumag"))
                bNew506 = CLN__STD.NTSCStr(.Item("tb_new506")) = "S"

                If bNew506 = True Then
                    nTcontro = CLN__STD.NTSCInt(.Item("tb_tcontro"))
                    ' dtbTabeCiva is reused here to hold the TABCAUM row of the document's causal.
                    ' Its tb_causec decides whether the secondary warehouse applies.
                    If nTcaumag > 0 And oCldGchi.ValCodiceDb(CLN__STD.NTSCStr(nTcaumag), strDittaCorrente, "TABCAUM", "N", "", dtbTabeCiva, "", "", "") Then
                        If CLN__STD.NTSCInt(dtbTabeCiva.Rows(0).Item("tb_causec")) > 0 Then
                            nTmagazz2 = CLN__STD.NTSCInt(.Item("tb_tmagazz2"))
                        End If
                    End If
                    nTcautra = CLN__STD.NTSCInt(.Item("tb_tcautra"))

                End If

            End With

            ' All needed values have been copied out, so the document-type row is no longer used.
            dtbTabtpbf.Clear()

            ' Inizializza i valori di default di Bolla e Fattura, in base all'opzione inserita all'interno di Personalizzazione Customer Service,
            ' questi valori sono x la testata e non x la singola riga
            oCldGchi.GetCodpagaFromClitpbf(strDittaCorrente, lConto, lNewCausale, True, dsDestDiv)
            ' A customer/type-specific payment code overrides the account default. The discount
            ' tb_scopaga of whichever code results becomes nScpagaDef.
            If dsDestDiv.Tables("CLITIPB").Rows.Count > 0 Then
                nCodpaga = CLN__STD.NTSCInt(dsDestDiv.Tables("CLITIPB").Rows(0).Item("ctp_codpaga"))
            End If

            If nCodpaga > 0 And oCldGchi.ValCodiceDb(CLN__STD.NTSCStr(nCodpaga), strDittaCorrente, "TABPAGA", "N", "", dttTmp, "", "", "") Then
                nScpagaDef = CLN__STD.NTSCDec(dttTmp.Rows(0).Item("tb_scopaga"))
            End If

            ' Agents and carriers from the account's destination replace the account values only
            ' when they are non-zero. A zero field keeps the account value.
            If lSedeCliven <> 0 Then
                oCldGchi.GetDestdiv(strDittaCorrente, lConto, lSedeCliven, dsDestDiv)
                If dsDestDiv.Tables("DESTDIV").Rows.Count > 0 Then
                    If CLN__STD.NTSCInt(dsDestDiv.Tables("DESTDIV").Rows(0).Item("dd_agente")) <> 0 Then
                        lAgente = CLN__STD.NTSCInt(dsDestDiv.Tables("DESTDIV").Rows(0).Item("dd_agente"))
                    End If
                    If CLN__STD.NTSCInt(dsDestDiv.Tables("DESTDIV").Rows(0).Item("dd_agente2")) <> 0 Then
                        lAgente2 = CLN__STD.NTSCInt(dsDestDiv.Tables("DESTDIV").Rows(0).Item("dd_agente2"))
                    End If
                    If CLN__STD.NTSCInt(dsDestDiv.Tables("DESTDIV").Rows(0).Item("dd_vett")) <> 0 Then
                        lVettore = CLN__STD.NTSCInt(dsDestDiv.Tables("DESTDIV").Rows(0).Item("dd_vett"))
                    End If
                    If CLN__STD.NTSCInt(dsDestDiv.Tables("DESTDIV").Rows(0).Item("dd_vett2")) <> 0 Then
                        lVettore2 = CLN__STD.NTSCInt(dsDestDiv.Tables("DESTDIV").Rows(0).Item("dd_vett2"))
                    End If

                End If
            End If

            ' The chosen type, year and series are copied into the ByRef outputs the caller reads.
            strTipork = strNuosTipork
            nAnno = nNuosAnno
            strSerie = strNuosSerie

            ' Creazione del testo x il messaggio finale
            Select Case strTipork
                ' Label per document type. For a type outside M, Z, A, B and C it stays empty.
                Case "M"
                    strTrasf = oApp.Tr(Me, 129667123520888672, "nuovo DDT ricevuto")
                Case "Z"
                    strTrasf = oApp.Tr(Me, 129667123735605469, "nuova Bolla di movimentazione interna")
                Case "A"
                    strTrasf = oApp.Tr(Me, 129667123747207031, "nuova Fattura immediata emessa")
                Case "B"
                    strTrasf = oApp.Tr(Me, 129667123758564453, "nuovo DDT emesso")
                Case "C"
                    strTrasf = oApp.Tr(Me, 129667123771123047, "nuovo Corrispettivo emesso")
            End Select
            ' Next document number for this type, series and year, returned through lNumdoc to the
            ' caller as well.
            lNumdoc = oCldGchi.LegNuma(strDittaCorrente, strTipork, strSerie, CLN__STD.NTSCInt(nAnno), True)

            ' The year and season fallbacks sit outside the inner If, so they also apply when the
            ' recent check setting is off. A zero year becomes the document date's year, and a
            ' zero season becomes the first TABSTAG code. Without bModTCO both stay zero.
            If bModTCO Then
                bEseguiControlloRecent = (CLN__STD.NTSCInt(oCldGchi.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "AttivaRecentTCO", "0", " ", "0")) <> 0)
                ' Vado a leggere i dati (anno e fase) per l'intercettazione delle commesse da inserire in 'TRECENT'
                If bEseguiControlloRecent = True Then
                    nAnnoTCO = CLN__STD.NTSCInt(oCldGchi.GetSettingBus("BSVEBOLL", "RECENT", ".", "AnnoTCO", "0", " ", "0"))
                    lCodstagTCO = CLN__STD.NTSCInt(oCldGchi.GetSettingBus("BSVEBOLL", "RECENT", ".", "CodstagTCO", "0", " ", "0"))
                End If
                If nAnnoTCO = 0 Then
                    nAnnoTCO = CLN__STD.NTSCDate(strNuosData).Year
                End If

                If lCodstagTCO = 0 Then
                    oCldGchi.GetFirstCodstag(strDittaCorrente, dsDestDiv)
                    If dsDestDiv.Tables("TABSTAG").Rows.Count > 0 Then
                        lCodstagTCO = CLN__STD.NTSCInt(dsDestDiv.Tables("TABSTAG").Rows(0).Item("tb_codstag"))
                    End If
                End If

            End If


            ' Aggiorna la sede (conto/sede) se diverso tra conto di scarico e conto cliente dell'ultimo accesso
            If lCoddestLead <> 0 Then
                ' The lead's destination replaces the account destination for the header. The
                ' agents and carriers read above still come from the account's own destination.
                lSedeCliven = lCoddestLead
            End If
            If lVettoreDest <> 0 Then
                lVettore = lVettoreDest
            End If

            ' A non-zero secondary causal marks a warehouse-to-warehouse movement. That turns off
            ' the stock-warehouse override in the body loop.
            If nTcaumag > 0 And oCldGchi.ValCodiceDb(CLN__STD.NTSCStr(nTcaumag), strDittaCorrente, "TABCAUM", "N", "", dttTmp, "", "", "") Then
                lCausaleDaMagAMag = CLN__STD.NTSCInt(dttTmp.Rows(0).Item("tb_causec"))
            End If
            ' The header is written first because the serial rows and part-row updates below read
            ' the header key and the last body line from oCleBoll. Line breaks in the lead text
            ' are turned into spaces, and bit 128 of the company module mask is passed as a flag.
            ScaricaRicambiInsertTestmag(strDittaCorrente, lConto, strTipork, nAnno, strSerie, lNumdoc, CLN__STD.NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("xx_codlead")).Replace(ControlChars.CrLf, " "), _
                                        lNewCausale, nCodpaga, lAgente, lCodntraAnagra, lListG, _
                                        nTcontro, nScpagaDef, nTmagazz, nTmagazz2, lVettore, nTcautra, strPorto, _
                                        nCodese, lSedeCliven, lAgente2, strNote, nTcaumag, _
                                        CLN__STD.NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcena")), _
                                        lAbi, lCab, _
                                        strBanc1, strBanc2, _
                                        lVettore2, lCodBanc, _
                                        nAnnoTCO, lCodstagTCO, _
                                        CLN__STD.NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_commeca")), _
                                        CLN__STD.NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcfam")), _
                                        lCodchia, lFaseCommessa, _
                                        dsShared.Tables("NNCHIAM").Rows(0), _
                                        (ModuliSupDittaDitt(strDittaCorrente) And 128) <> 0)

            ' One body line per linked part row. A part whose article is not found in ARTICO is
            ' skipped without a message.
            For i As Integer = 0 To aLegamiArticoli.Length - 1
                oCldGchi.ValCodiceDb(CLN__STD.NTSCStr(aLegamiArticoli(i).Item("ri_codart")), strDittaCorrente, "ARTICO", "S", "", dtbArtico, "", "", "")
                If dtbArtico.Rows.Count = 0 Then
                    Continue For
                End If

                ' When charging, the line is written under the article's ar_cartric code instead
                ' of the discharged code. When discharging, the part's own ri_codart is used.
                If bCaAddebitaRicambi = True Then
                    strCodricamb = CLN__STD.NTSCStr(dtbArtico.Rows(0).Item("ar_cartric"))
                    If strCodricamb.Trim = "" Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129667130818642578, "ATTENZIONE: non è possibile eseguire il documento di addebito ricambi al cliente perchè nell'anagrafica articolo '|" & CLN__STD.NTSCStr(aLegamiArticoli(i).Item("ri_codart")) & "|' non è stato specificato il cod articolo per 'Ricambio'")))
                        ' The parts already marked in this loop are taken back, as after a failed save.
                        bInAggiornamentoRicambi = True
                        oCldGchi.AggiornaStornaNnRicambiRirerimScarico(strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc, strListaRighe, bCaAddebitaRicambi, dsShared)
                        Return False
                    End If
                Else
                    strCodricamb = CLN__STD.NTSCStr(aLegamiArticoli(i).Item("ri_codart"))
                End If
                ' dtbArticoR holds the article actually written on the line. Its first row drives
                ' the lot, order, stock, location and note rules below and is passed to
                ' ScaricaRicambiInsertMovmag.
                oCldGchi.ValCodiceDb(CStr(strCodricamb), strDittaCorrente, "ARTICO", "S", "", dtbArticoR, "", "", "")

                If bCaAddebitaRicambi = True Then
                    ' Controlla che almeno i campi principali del ricambio, unita' misura principale (ar_unmis), unita' di misura secondaria (ar_unmis2),
                    ' unita' di misura confezione (ar_confez2), rapporto unita' misura secondaria (ar_qtacon2),
                    ' rapporto unita' misura confezione (ar_perqta) e moltiplicatore quantita / prezzo (ar_conver),
                    ' abbiano lo stesso valore dell'articolo principale associato
                    If CLN__STD.NTSCStr(dtbArticoR.Rows(0).Item("ar_unmis")).ToUpper <> CLN__STD.NTSCStr(dtbArtico.Rows(0).Item("ar_unmis")).ToUpper Or _
                       CLN__STD.NTSCStr(dtbArticoR.Rows(0).Item("ar_confez2")).ToUpper <> CLN__STD.NTSCStr(dtbArtico.Rows(0).Item("ar_confez2")).ToUpper Or _
                       CLN__STD.NTSCStr(dtbArticoR.Rows(0).Item("ar_unmis2")).ToUpper <> CLN__STD.NTSCStr(dtbArtico.Rows(0).Item("ar_unmis2")).ToUpper Or _
                       CLN__STD.NTSCDec(dtbArticoR.Rows(0).Item("ar_qtacon2")) <> CLN__STD.NTSCDec(dtbArtico.Rows(0).Item("ar_qtacon2")) Or _
                       CLN__STD.NTSCDec(dtbArticoR.Rows(0).Item("ar_conver")) <> CLN__STD.NTSCDec(dtbArtico.Rows(0).Item("ar_conver")) Or _
                       CLN__STD.NTSCDec(dtbArticoR.Rows(0).Item("ar_perqta")) <> CLN__STD.NTSCDec(dtbArtico.Rows(0).Item("ar_perqta")) Then

                        ' This stops on the first mismatch and reverses every part row already
                        ' marked in this run, as at the other charging stop.
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129667137761191406, "ATTENZIONE: il codice articolo ricambio '|" & strCodricamb & "|' possiede i seguenti campi con valore diverso rispetto all'articolo scaricato '|" & CLN__STD.NTSCStr(aLegamiArticoli(i).Item("ri_codart")) & "|':" & ControlChars.CrLf & _
                                                                         "Unità di misura principale" & ControlChars.CrLf & "Unità di misura secondaria" & ControlChars.CrLf & "Unità di misura confezione" & ControlChars.CrLf & "Quantità unità di misura secondaria" & ControlChars.CrLf & "Quantità unità di misura confezione" & ControlChars.CrLf & "Moltiplicatore quantità/prezzo." & ControlChars.CrLf & "Elaborazione interrotta")))
                        bInAggiornamentoRicambi = True
                        oCldGchi.AggiornaStornaNnRicambiRirerimScarico(strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc, strListaRighe, bCaAddebitaRicambi, dsShared)
                        Return False
                    End If
                End If
                ' Se anagrafica articoli indica che i ricambi da scaricare sono gestiti a lotti allora imposta la variabile bGestLotti a "TRUE"
                If CLN__STD.NTSCStr(dtbArticoR.Rows(0).Item("ar_geslotti")) = "S" Then
                    bGestLotti = True
                End If

                ' Se anagrafica articoli indica che i ricambi da scaricare sono gestiti a commesse allora imposta la variabile bGestComm a "TRUE"
                If CLN__STD.NTSCStr(dtbArticoR.Rows(0).Item("ar_gescomm")) = "S" And CLN__STD.NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_commeca")) = 0 Then
                    bGestComm = True
                End If
                ' Warehouse comes from the part row. It is replaced by the article's stock
                ' warehouse only when the option is on, there is no warehouse-to-warehouse causal,
                ' and ar_magstock is positive and found in TABMAGA.
                nMagazz = CLN__STD.NTSCInt(aLegamiArticoli(i).Item("RI_CODMAGA"))
                If bUsaMagStockArticolo = True And lCausaleDaMagAMag = 0 Then
                    If CLN__STD.NTSCInt(dtbArticoR.Rows(0).Item("ar_magstock")) > 0 Then
                        If oCldGchi.ValCodiceDb(CLN__STD.NTSCStr(dtbArticoR.Rows(0).Item("ar_magstock")), strDittaCorrente, "TABMAGA", "N", "", dttTmp, "", "", "") Then
                            nMagazz = CLN__STD.NTSCInt(dtbArticoR.Rows(0).Item("ar_magstock"))
                        End If
                    End If
                End If

                ' Description and notes come from the part row. When the document language is
                ' positive and an ARTVAL translation exists, all three are replaced together, and
                ' ar_pesoca 1 then blanks the notes.
                strDesArt = CLN__STD.NTSCStr(aLegamiArticoli(i).Item("RI_DESCR"))
                strDesInt = CLN__STD.NTSCStr(aLegamiArticoli(i).Item("RI_DESINT"))
                strNote = CLN__STD.NTSCStr(aLegamiArticoli(i).Item("RI_NOTE"))
                If lLingDoc > 0 Then
                    oCldGchi.GetDesartValuta(strDittaCorrente, strCodricamb, lLingDoc, dsArtVal)
                    If dsArtVal.Tables("ARTVAL").Rows.Count > 0 Then
                        strDesArt = CLN__STD.NTSCStr(dsArtVal.Tables("ARTVAL").Rows(0).Item("ax_descr"))
                        strDesInt = CLN__STD.NTSCStr(dsArtVal.Tables("ARTVAL").Rows(0).Item("ax_desint"))
                        strNote = CLN__STD.NTSCStr(dsArtVal.Tables("ARTVAL").Rows(0).Item("ax_note"))
                    End If
                    dsArtVal.Clear()
                End If
                ' Se l'anagrafica del ricambio indica che NON deve riportare le note associate al pezzo cataloga
                If CLN__STD.NTSCInt(dtbArticoR.Rows(0).Item("ar_pesoca")) = 1 Then
                    strNote = ""
                End If

                ' With module bit 128 set and discharging, the part's ri_contropco is used.
                ' Otherwise RitornaContropartitaCentro is given causal, article, agent
                ' counterpart, type and RI_CONTROP to set lCommessa.
                If ((ModuliSupDittaDitt(strDittaCorrente) And 128) <> 0) And bCaAddebitaRicambi = False Then
                    lCommessa = CLN__STD.NTSCInt(aLegamiArticoli(i).Item("ri_contropco"))
                Else
                    RitornaContropartitaCentro(lNewCausale, strCodricamb, lAgcontrop, strTipork, CLN__STD.NTSCInt(aLegamiArticoli(i).Item("RI_CONTROP")), lCommessa)
                End If

                ' Qui la quantita' deve essere espressa in unita' con rapporto di magazzino
                If strCodricamb <> "D" And strCodricamb <> "M" Then
                    ' Converts RI_QUANT from the line unit RI_UNMIS to the article's warehouse
                    ' unit into lQuant. For the codes "D" and "M" the raw quantity is kept.
                    CType(oCleComm, CLELBMENU).ConvQuantUMIntra2(strDittaCorrente, strCodricamb, CLN__STD.NTSCStr(aLegamiArticoli(i).Item("RI_UNMIS")), CLN__STD.NTSCDec(aLegamiArticoli(i).Item("RI_QUANT")), 0, 0, 0, lQuant, 3)
                Else
                    lQuant = CLN__STD.NTSCDec(aLegamiArticoli(i).Item("RI_QUANT"))
                End If

                ' Location falls back in order: the ARTMAGA location for the warehouse, then the
                ' article's ar_ubicaz, then a single space. Articles without ar_gesubic 'S' always
                ' get the single space.
                strUbicaz = " "
                If CLN__STD.NTSCStr(dtbArticoR.Rows(0).Item("ar_gesubic")) = "S" Then
                    oCldGchi.GetUbicazFromArtmaga(strDittaCorrente, strCodricamb, nMagazz, dsArtVal)
                    If dsArtVal.Tables("ARTMAGA").Rows.Count > 0 Then
                        If CLN__STD.NTSCStr(dsArtVal.Tables("ARTMAGA").Rows(0).Item("am_ubicaz")) <> "" Then
                            strUbicaz = CLN__STD.NTSCStr(dsArtVal.Tables("ARTMAGA").Rows(0).Item("am_ubicaz"))
                        End If
                    End If
                    If Trim(strUbicaz) = "" Then
                        If CLN__STD.NTSCStr(dtbArticoR.Rows(0).Item("ar_ubicaz")) <> "" Then
                            strUbicaz = CLN__STD.NTSCStr(dtbArticoR.Rows(0).Item("ar_ubicaz"))
                        End If
                    End If
                    If strUbicaz = "" Then strUbicaz = " "

                    dsArtVal.Clear()
                End If

                ' Cleared so that a part with no committed order does not inherit the previous
                ' line's row. A False from RicambioGetMovordImpegno ends the run.
                dttRecent.Clear()
                ' Perchè è stata inserita questa condizione:
                ' NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_commeca")) = 0
                ' la commessa non viene impostata se è stata impostata nella testata della chiamata, ossia, per quella chiamata verranno
                ' effettuati movimenti verso sempre la stessa commessa.

                If oCldGchi.RicambioGetMovordImpegno(strDittaCorrente, aLegamiArticoli(i), dttRecent) = False Then
                    Return False
                End If

                ' Se il ricambio associato all'attivita' eseguita e' stato scaricato in modo diverso rispetto alla sostituzione
                ' definita nell'anagrafica materiali e non si desidera generare un documento di addebito al cliente
                ' allora vengono recuperati i dati del materiale, la causale, dall'anagrafica 'Movordini con impegno',
                ' in base al tipo bolla di scarico dei materiali dell'attivita' eseguita.
                If CLN__STD.NTSCStr(aLegamiArticoli(i).Item("ri_motipork")).Trim <> "" And CLN__STD.NTSCStr(aLegamiArticoli(i).Item("ri_genimp")).Trim = "S" Then
                    ' For committed parts, discharge type Z takes mo_controp from the committed
                    ' order row when one exists, and the other types take RI_CONTROP. When
                    ' charging, the value set above is kept.
                    If bCaAddebitaRicambi = False Then
                        Select Case strTipork
                            Case "Z"
                                'Se il tipo documento che viene utilizzato e' una bolla di movimentazione interna allora il movimento di magazzino associato deve
                                'rispettare la commessa/fase dell'eventuale movordine con impegno.
                                If dttRecent.Rows.Count > 0 Then
                                    lCommessa = CLN__STD.NTSCInt(dttRecent.Rows(0).Item("mo_controp"))
                                End If
                            Case Else
                                lCommessa = CLN__STD.NTSCInt(aLegamiArticoli(i).Item("RI_CONTROP"))
                        End Select
                    End If
                Else
                    ' Uncommitted parts on M or Z need equal quantity and invoiced quantity. For
                    ' example, 3 against 2 shows the warning and jumps to passaAltraRiga, so that
                    ' part row is left unmarked while the loop continues.
                    If (strTipork = "M" Or strTipork = "Z") And CLN__STD.NTSCDec(aLegamiArticoli(i).Item("RI_QUANT")) <> CLN__STD.NTSCDec(aLegamiArticoli(i).Item("RI_QUANTFA")) Then
                        strMess = "Attenzione!" & ControlChars.CrLf & _
                            "Per scaricare i ricambi non impegnati con questo tipo di documento," & ControlChars.CrLf & _
                            "è necessario che i campi 'Quantità' e 'Quantità da fatturare' abbiano lo stesso valore." & ControlChars.CrLf & _
                            "La riga non sarà inserita nel documento."
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479307521146031, strMess)))
                        GoTo passaAltraRiga
                    End If
                End If
                ' Appends the body line to oCleBoll's document. The article row and dttRecent let
                ' it pick up committed order data.
                ScaricaRicambiInsertMovmag(strDittaCorrente, _
                                            strTipork, _
                                            nAnno, _
                                            strSerie, _
                                            lNumdoc, _
                                            nMagazz, _
                                            nTmagazz2, _
                                            aLegamiArticoli(i), _
                                            nTcaumag, _
                                            lCausaleDaMagAMag, _
                                            strDesArt, _
                                            lCommessa, _
                                            lQuant, _
                                            strDesInt, _
                                            strUbicaz, _
                                            strNote, _
                                            dtbArticoR.Rows(0), _
                                            ((ModuliSupDittaDitt(strDittaCorrente) And 128) <> 0), _
                                            bCaAddebitaRicambi, _
                                            lConto, _
                                            lClaDoc, _
                                            lAgente, _
                                            nScpagaDef, _
                                            dttRecent, _
                                            lSedeCliven _
                                            )


                ' Se l'articolo 'dtbArtico'  gestito a Matricole
                If CLN__STD.NTSCStr(dtbArtico.Rows(0).Item("ar_gestmatr")) = "S" And CLN__STD.NTSCStr(aLegamiArticoli(i).Item("ri_matric")) <> "" Then
                    ' The serial row is keyed on the header in dttET and on the last dttEC row,
                    ' which is the body line just added, with quantity 1. The test uses the
                    ' discharged article dtbArtico, not the billed one.
                    oCleBoll.dsShared.Tables("MOVMATR").Rows.Add(oCleBoll.dsShared.Tables("MOVMATR").NewRow)
                    With oCleBoll.dsShared.Tables("MOVMATR").Rows(oCleBoll.dsShared.Tables("MOVMATR").Rows.Count - 1)
                        .Item("codditt") = strDittaCorrente
                        .Item("mma_tipork") = CLN__STD.NTSCStr(oCleBoll.dttET.Rows(0).Item("et_tipork"))
                        .Item("mma_anno") = CLN__STD.NTSCInt(oCleBoll.dttET.Rows(0).Item("et_anno"))
                        .Item("mma_serie") = CLN__STD.NTSCStr(oCleBoll.dttET.Rows(0).Item("et_serie"))
                        .Item("mma_numdoc") = CLN__STD.NTSCInt(oCleBoll.dttET.Rows(0).Item("et_numdoc"))
                        .Item("mma_riga") = oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1).Item("ec_riga")        ' RIGA DI CORPO DEL DOCUMENTO
                        .Item("mma_rigaa") = 1              ' RIGA ARTICOLO SOSTITUITO
                        .Item("mma_quant") = 1                 ' QTA RIGA ARTICOLO SOSTITUITO
                        .Item("mma_matric") = CLN__STD.NTSCStr(aLegamiArticoli(i).Item("ri_matric"))                 ' MATRICOLA RICAMBIO SOSTIT.
                        .Item("mma_note") = DBNull.Value          ' NOTE RIGA MATRIC.
                    End With
                End If

                bInAggiornamentoRicambi = True
                ' Marks the part row with document key, body row number and activity code, so it
                ' counts as discharged or charged. The flag is raised only for the length of this
                ' call.
                oCldGchi.AggiornaNnRicambiRirerimScarico(strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc, CLN__STD.NTSCInt(oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1).Item("ec_riga")), lFaseCommessa, CLN__STD.NTSCInt(aLegamiArticoli(i).Item("ri_codrica")), bCaAddebitaRicambi, dsShared)
                bInAggiornamentoRicambi = False
passaAltraRiga:
            Next

            ' SalvaDocumento is called with "N". A failed save reverses every listed part mark and
            ' reports that no valid lines were inserted.
            If oCleBoll.SalvaDocumento("N") = False Then
                bInAggiornamentoRicambi = True
                oCldGchi.AggiornaStornaNnRicambiRirerimScarico(strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc, strListaRighe, bCaAddebitaRicambi, dsShared)
                bInAggiornamentoRicambi = False
                strMess = "Attenzione!" & ControlChars.CrLf & "Non sono state inserite righe valide." & ControlChars.CrLf & "Creazione documento annullata."
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479331620187047, strMess)))
                Return False
            End If

            ' Salva recent x lo scarico dei materiali al cliente
            SalvaRecent()

            ' The closing message shows number and series. For example, number 15 with series B
            ' gives "15/B", and a blank series gives just "15". It warns which lot or order
            ' fallbacks the message text describes.
            If bGestLotti = True Or bGestComm = True Then
                Select Case strTipork
                    Case "M"
                        strTrasf = "D.D.T. ricevuto"
                    Case "Z"
                        strTrasf = "Bolla di movimentazione interna"
                    Case "A"
                        strTrasf = "Fattura immediata emessa"
                    Case "B"
                        strTrasf = "D.D.T. emesso"
                    Case "C"
                        strTrasf = "Corrispettivo emesso"
                End Select
                strMess = "Creazione " & strTrasf & " N° '|" & lNumdoc & CLN__STD.NTSCStr(IIf(Trim(strSerie) <> "", "/" & strSerie, "")) & "'| del '|" & nAnno & "|'" & _
                    " terminata." & ControlChars.CrLf & "Attenzione!" & ControlChars.CrLf & "Esistono articoli nel documento che:"

                If bGestLotti = True Then
                    strMess = strMess & ControlChars.CrLf & " . sono gestiti a lotti ma non posseggono un numero di lotto valido. E' stato impostato come numero di lotto '1'"
                End If

                If bGestComm = True Then
                    strMess = strMess & ControlChars.CrLf & " . sono gestiti a commessa ma non posseggono un numero di commessa valida. E' stato impostata come numero di commessa '1'"
                End If

                strMess = strMess & "."
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479331712767887, strMess)))
            End If
            Return True

        Catch ex As Exception
            ' After an exception, marks are reversed only when oCleBoll exists, codes were
            ' collected and at least one body line was built. Errors from the reversal are
            ' swallowed so that the original exception is the one reported.
            If Not oCleBoll Is Nothing And Trim(strListaRighe) <> "" Then
                If oCleBoll.dttEC.Rows.Count > 0 Then
                    Try
                        oCldGchi.AggiornaStornaNnRicambiRirerimScarico(strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc, strListaRighe, bCaAddebitaRicambi, dsShared)
                    Catch
                    End Try
                End If
            End If

            ' GestErrorCallThrow decides between rethrowing as NTSException and raising a message
            ' event. In the event case the function falls through and returns False.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        Finally
            ' Runs on every exit, early validation returns included: the article table is emptied,
            ' bHasChanges is set to True and the update flag is lowered.
            dtbArticoR.Clear()
            bHasChanges = True
            bInAggiornamentoRicambi = False
        End Try


    End Function

End Class
