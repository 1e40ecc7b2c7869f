' Builds a delivery note (DDT) for the service call held in the first NNCHIAM row of dsShared,
' moving the call's main article either into stock (arrival, bReso False) or out again (return,
' bReso True). The call, its lead and its serial-number detail are validated first, and
' ThrowRemoteEvent shows messages or asks the user to choose. The configured document type, the
' customer account, the destination and the payment overrides are then read through oCldGchi into
' the shared dsArrResoMat dataset. The NUOVAOFFE event supplies year, series and date, and
' oCleBoll builds and saves the header, the single body row and the serial rows. State is shared
' through dsShared, the class-level document-type codes, the nNuof* fields filled by the event
' handler, lCodchia, and oCleBoll, whose year/date check flag is overridden and then restored in
' Finally.
Imports SytaVan.CLN__STD

Partial Public Class CLECSGCHI
    Inherits CLE__BASE

    ''' <summary>
    ''' Returns True only after the document has been saved and the call flagged. Each failed check
    ''' shows a message and returns False. nAnno, strSerie and lNumdoc are ByRef outputs that
    ''' receive the chosen year, series and the number obtained for the new document. bReso picks
    ''' the direction, which sets the document kind ("B" or "M"), the type code 4 or 3, the
    ''' configured document type and the done-flag that is checked and set.
    ''' </summary>
    Public Overridable Function CreaDDTPerArrivoResoMat(ByRef nAnno As Integer, ByRef strSerie As String, ByRef lNumdoc As Integer, bReso As Boolean) As Boolean

        Dim nCodcon As Integer
        Dim nCodlist As Integer
        Dim nCodage As Integer
        Dim nCodage2 As Integer
        Dim nCodntra As Integer
        Dim strPorto As String
        Dim nDestin As Integer
        Dim nCodDest As Integer
        Dim nAbi As Integer
        Dim nCab As Integer
        Dim strBanc1 As String
        Dim strBanc2 As String
        Dim nCodbanc As Integer
        Dim strTmp As String
        Dim strTestoTipoDoc As String = ""
        Dim strNote As String = ""
        Dim nCodpaga As Integer
        Dim dsArrResoMat As DataSet = Nothing
        Dim dttTmp As New DataTable
        Dim dstTmp As DataSet = Nothing
        Dim drwData As DataRow
        Dim bFlagNoteConto1 As Boolean
        Dim bFlagNoteConto2 As Boolean
        Dim bUsaMagStockArticolo As Boolean
        Dim bVisualizzaPrUm As Boolean
        Dim bAttivatoTCO As Boolean
        Dim bFlagLotto As Boolean
        Dim bFlagComm As Boolean
        Dim strUbicaz As String
        Dim nAnnoTCO As Integer
        Dim nCodstag As Integer
        Dim nCodmag As Integer
        Dim nCaumag As Integer
        Dim nCautra As Integer
        Dim nCausec As Integer
        Dim nCodcena As Integer
        Dim nMagsec As Integer
        Dim nTipoControp As Integer
        Dim nCodvettor As Integer
        Dim nCodvettor2 As Integer
        Dim nCodvettDest As Integer
        Dim nCodse1_CIVA As Integer
        Dim bDisabAnnoData As Boolean = False
        Dim drwRec As DataRow
        Dim strFlagRet As String
        ' One event object is reused for every prompt. The code reads RetValue immediately after
        ' ThrowRemoteEvent, so it relies on the handler having set the answer by the time that
        ' call returns.
        Dim oEvArgs As NTSEventArgs = Nothing

        CreaDDTPerArrivoResoMat = False
        Try
            ' strTestoTipoDoc is only the direction word inserted into the user messages.
            If bReso Then
                strTestoTipoDoc = oApp.Tr(Me, 129661063053701172, " scarico ")
            Else
                strTestoTipoDoc = oApp.Tr(Me, 129661063194980469, " carico ")
            End If

            ' A call whose status is C or Z is refused before any data is read. DecodificaStatus
            ' turns the code into readable text for the message.
            If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_status")) = "C" Or NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_status")) = "Z" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129469853951496711, "Attenzione!" & vbCrLf & "Lo status della Chiamata corrente è '|" & _
                                                                                       DecodificaStatus(NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_status"))) & _
                                                                                       "|'." & vbCrLf & _
                                                                                       "Generazione documento di |" & strTestoTipoDoc & "| non possibile.")))
                Return False
            End If

            ' A lead code of 0 means no lead. Generation needs the lead, because the customer
            ' account, destination and carrier are all found from it further down.
            If NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead")) = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129469853971652703, "Attenzione!" & vbCrLf & _
                                              "Non è stato indicato un Lead valido." & vbCrLf & _
                                              "Generazione documento di |" & strTestoTipoDoc & "| non possibile.")))
                Return False
            End If

            ' When op_rma is "N", the user can set it now. A yes writes "S" into the in-memory
            ' call row in dsShared; any other answer aborts.
            If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_rma")) = "N" Then
                oEvArgs = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129470710912992235, "Attenzione!" & vbCrLf & _
                                                    "Non è stato selezionato 'Reso merce autorizzato'." & vbCrLf & _
                                                    "Selezionarlo ora?"))
                ThrowRemoteEvent(oEvArgs)
                If oEvArgs.RetValue <> "YES" Then
                    Return False
                Else
                    dsShared.Tables("NNCHIAM").Rows(0).Item("op_rma") = "S"
                End If
            End If

            ' Counts the serial rows whose article equals the call's main article. If any row
            ' holds a different article, the total differs from this count and generation stops.
            ' For example, 3 rows with 2 matching gives 3 <> 2, so the document is refused. The
            ' count later becomes the body-row quantity.
            nCountTTNNCHIMAT = dsShared.Tables("NNCHIMAT").Select("cm_codart = " & CStrSQL(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codart"))).Length
            If dsShared.Tables("NNCHIMAT").Rows.Count <> nCountTTNNCHIMAT Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130966286358975170, "Non è possibile procedere con la generazione del DDT in quanto nel dettaglio matricole sono stati indicati articoli diversi dal principale.")))
                Return False
            End If

            ' With no serial rows the check above passes as 0 = 0, and the quantity is forced to 1
            ' so that one unit is still moved.
            If nCountTTNNCHIMAT = 0 Then
                nCountTTNNCHIMAT = 1
            End If

            If Trim(NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codart"))) = "" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129469865898531287, "Attenzione!" & vbCrLf &
                                                      "Non è stato indicato un modello valido." & vbCrLf &
                                                      "Generazione documento di |" & strTestoTipoDoc & "| non possibile.")))
                Return False
            End If

            Dim bSelMaterialMatric As Boolean = False
            ' The article lookup fills dttTmp. For a serial-managed article (ar_gestmatr "S"), at
            ' least one serial row is required, and bSelMaterialMatric later causes one MOVMATR
            ' row to be added per serial. If the lookup fails, neither the requirement nor the
            ' serial rows apply.
            If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codart")) <> "" And _
               oCldGchi.ValCodiceDb(NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codart")), strDittaCorrente, "ARTICO", "S", "", dttTmp) Then
                If NTSCStr(dttTmp.Rows(0).Item("ar_gestmatr")) = "S" Then
                    If dsShared.Tables("NNCHIMAT").Rows.Count > 0 Then
                        bSelMaterialMatric = True
                    Else
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129469872846567351, "Attenzione!" & vbCrLf & _
                                                        "Il modello indicato è gestito a matricole" & vbCrLf & _
                                                        "mentre non è stata indicata nessuna matricola nel dettaglio." & vbCrLf & _
                                                        "Generazione documento di |" & strTestoTipoDoc & "| non possibile.")))
                        Return False
                    End If
                End If
            End If

            'Controllo se la data di chiusura è obbligatoria
            If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_status")) = "C" Or NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_status")) = "Z" Then
                If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_datchiu")) = "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129469873748899551, "Attenzione!" & vbCrLf & _
                                                    "Se lo status della chiamata è '|" & _
                                                    DecodificaStatus(NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_status"))) & "|'" & vbCrLf & _
                                                    "La data di chiusura è obbligatoria.")))
                    Return False
                End If
            End If

            ' Loads the call's done-flags into the NNCHIAM table of dsArrResoMat, separate from
            ' the dsShared row. dsArrResoMat then collects every table read by the later oCldGchi
            ' calls.
            Call oCldGchi.GetFlagArrRestMat(strDittaCorrente, lCodchia, dsArrResoMat)

            strTmp = "Attenzione!" & vbCrLf & _
                     "E' già stato generato un documento di |" & strTestoTipoDoc & "| relativo a questa chiamata." & vbCrLf & _
                     "Procedere con una nuova generazione documento?"

            ' Arrival checks op_arrmat and return checks op_restmat. These are the flags this
            ' function sets after a successful save, so a second document for the same direction
            ' needs an explicit yes.
            If Not bReso Then
                If NTSCStr(dsArrResoMat.Tables("NNCHIAM").Rows(0).Item("op_arrmat")) = "S" Then
                    oEvArgs = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129469877932283503, strTmp))
                    ThrowRemoteEvent(oEvArgs)
                    If oEvArgs.RetValue <> "YES" Then
                        Return False
                    End If
                End If
            Else
                If NTSCStr(dsArrResoMat.Tables("NNCHIAM").Rows(0).Item("op_restmat")) = "S" Then
                    oEvArgs = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129470724571408117, strTmp))
                    ThrowRemoteEvent(oEvArgs)
                    If oEvArgs.RetValue <> "YES" Then
                        Return False
                    End If
                End If
            End If

            strTmp = "Attenzione!" & vbCrLf & _
                     "Non è stato indicato un tipo bolla/fattura valido in 'Personalizzazione Customer Service'" & vbCrLf & _
                     "per la generzaione di documenti di carico." & vbCrLf & _
                     "Generazione documento di |" & strTestoTipoDoc & "| non possibile."
            ' A document-type code of 0 means none is configured for this direction. Otherwise the
            ' TABTPBF row for that type is loaded into dsArrResoMat.
            If Not bReso Then
                If nTipoBFArrivoMat = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129469878443058215, strTmp)))
                    Return False
                End If
                Call oCldGchi.GetTabTpbfCarScarMateriale(strDittaCorrente, nTipoBFArrivoMat, dsArrResoMat)
            Else
                If nTipoBFResoMat = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129470725033246087, strTmp)))
                    Return False
                End If
                Call oCldGchi.GetTabTpbfCarScarMateriale(strDittaCorrente, nTipoBFResoMat, dsArrResoMat)
            End If

            ' An empty TABTPBF result stops generation. The message covers both a missing type and
            ' one whose warehouse 1 or stock causal is not valid.
            If dsArrResoMat.Tables("TABTPBF").Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129469878797584927, "Attenzione!" & vbCrLf & _
                                                "Il tipo bolla/fattura indicato in 'Personalizzazione Customer Service'" & vbCrLf & _
                                                "per la generazione di documenti di |" & strTestoTipoDoc & "|" & vbCrLf & _
                                                "è inesistente o possiede il 'Magazzino 1' e/o la 'Causale di magazzino' non validi." & vbCrLf & _
                                                "Generazione documento di |" & strTestoTipoDoc & "| non possibile.")))
                Return False
            End If

            ' When no secondary warehouse is set, GetTabcaumCausec looks for a secondary causal on
            ' the type's row. Finding one means an inconsistent setup, and generation stops.
            If NTSCInt(dsArrResoMat.Tables("TABTPBF").Rows(0).Item("tb_tmagazz2")) = 0 Then
                Call oCldGchi.GetTabcaumCausec(strDittaCorrente, dsArrResoMat.Tables("TABTPBF").Rows(0), dstTmp)
                If dstTmp.Tables("TABCAUM").Rows.Count > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129469894134293555, "Attenzione!" & vbCrLf & _
                                                    "Nel tipo bolla/fattura indicato in 'Personalizzazione Customer Service'" & vbCrLf & _
                                                    "è indicata la causale di magazzino secondario ma NON il magazzino secondario." & vbCrLf & _
                                                    "Generazione documento di |" & strTestoTipoDoc & "| non possibile.")))
                    Return False
                End If
            End If

            ' Warehouse, causals and cost centre from the document type feed the header and the
            ' body row.
            With dsArrResoMat.Tables("TABTPBF").Rows(0)
                nCodmag = NTSCInt(.Item("tb_tmagazz"))
                nCaumag = NTSCInt(.Item("tb_tcaumag"))
                nCautra = NTSCInt(.Item("tb_tcautra"))
                nCausec = NTSCInt(.Item("tb_causec"))
                nCodcena = NTSCInt(.Item("tb_vcodcen"))

                ' The counterpart and the secondary warehouse are read only when tb_new506 is "S",
                ' and the secondary warehouse also needs tb_causec > 0. Otherwise both stay 0.
                If NTSCStr(.Item("tb_new506")) = "S" Then
                    nTipoControp = NTSCInt(.Item("tb_tcontro"))
                    If NTSCInt(.Item("tb_causec")) > 0 Then nMagsec = NTSCInt(.Item("tb_tmagazz2"))
                End If
            End With

            ' The lead's own destination and carrier go into nCodDest and nCodvettDest. They are
            ' applied only after the document number has been obtained, so they override the
            ' values taken from the account and its destination.
            Call oCldGchi.GetContoCoddestCodvett(strDittaCorrente, NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead")), dsArrResoMat)

            If dsArrResoMat.Tables("DESTDIV").Rows.Count > 0 Then
                nCodDest = NTSCInt(dsArrResoMat.Tables("DESTDIV").Rows(0).Item("le_coddest")) 'non voglio passarlo al prossimo giro
                If NTSCStr(dsArrResoMat.Tables("DESTDIV").Rows(0).Item("dd_vett")) <> "" Then
                    nCodvettDest = NTSCInt(dsArrResoMat.Tables("DESTDIV").Rows(0).Item("dd_vett")) 'Non voglio passarlo al prossimo giro
                End If
            End If

            ' Fetches the customer account linked to the lead. Without an ANAGRA row there is no
            ' account for the header, so generation stops.
            Call oCldGchi.GetAnagraFormLead(strDittaCorrente, NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead")), dsArrResoMat)

            If dsArrResoMat.Tables("ANAGRA").Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129469899336625035, "Attenzione!" & vbCrLf & _
                                                    "Il Lead indicato in testata NON è associato ad un Cliente valido." & vbCrLf & _
                                                    "Generazione documento di |" & strTestoTipoDoc & "| non possibile.")))
                Return False
            End If

            ' The settings are read as text and passed through Val, so any non-zero value switches
            ' the option on.
            bFlagNoteConto1 = (Val(oCldGchi.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "RiportaNote1CF", "0", " ", "0")) <> 0)
            bFlagNoteConto2 = (Val(oCldGchi.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "RiportaNote2CF", "0", " ", "0")) <> 0)
            drwData = dsArrResoMat.Tables("ANAGRA").Rows(0)
            With drwData
                nCodcon = NTSCInt(.Item("an_conto"))
                nDestin = NTSCInt(.Item("an_destin"))
                ' The price list depends on both the account and its destination. It comes from
                ' oCleComm cast to CLELBMENU.
                nCodlist = CType(oCleComm, CLELBMENU).RitornaListinoDaAnagraDestdiv(strDittaCorrente, NTSCInt(.Item("an_conto")), nDestin)
                nCodse1_CIVA = NTSCInt(.Item("an_codese"))

                ' The exemption warning needs an exemption code, a declaration number and an
                ' expiry date on the account. dttTmp is reused for the TABCIVA lookup, which
                ' replaces the article row it held.
                If nCodse1_CIVA <> 0 And Trim(NTSCStr(.Item("an_numdic"))) <> "" And NTSCStr(.Item("an_scaddic")) <> "" Then
                    Call oCldGchi.ValCodiceDb(nCodse1_CIVA.ToString(), strDittaCorrente, "TABCIVA", "N", "", dttTmp)
                    If dttTmp.Rows.Count > 0 Then
                        ' A zero-rate code with an expiry before Now only shows a warning.
                        ' Generation continues, and the code is still written to et_codese.
                        If NTSCInt(dttTmp.Rows(0).Item("tb_aliq")) = 0 And _
                           NTSCDate(.Item("an_scaddic")) < Now Then

                            strTmp = "Attenzione!" & _
                                     "Sul conto associato al Lead è ancora presente un codice di esenzione |(" & nCodse1_CIVA & "|)," & vbCrLf & _
                                     "mentre la data scadenza della dichiarazione intenti (|" & NTSCStr(.Item("an_scaddic")) & "|) è antecedente" & _
                                     " alla data del nuovo documento che si vuole creare."

                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129470671743262014, strTmp)))
                        End If
                    End If
                End If

                ' These account values are defaults. Agents and carriers can be replaced below by
                ' the destination, and the carrier also by the lead's destination.
                nCodpaga = NTSCInt(.Item("an_codpag"))
                nCodage = NTSCInt(.Item("an_agente"))
                nCodage2 = NTSCInt(.Item("an_agente2"))
                nCodvettor = NTSCInt(.Item("an_vett"))
                nCodvettor2 = NTSCInt(.Item("an_vett2"))
                nCodntra = NTSCInt(.Item("an_codntra"))
                strPorto = NTSCStr(.Item("an_porto"))
                nAbi = NTSCInt(.Item("an_abi"))
                nCab = NTSCInt(.Item("an_cab"))
                strBanc1 = NTSCStr(.Item("an_banc1"))
                strBanc2 = NTSCStr(.Item("an_banc2"))
                nCodbanc = NTSCInt(.Item("an_codbanc"))

                ' With both note options on and both notes filled, an_note2 wins because it is
                ' assigned last.
                If bFlagNoteConto1 Then
                    If Trim(NTSCStr(.Item("an_note"))) <> "" Then
                        strNote = NTSCStr(.Item("an_note"))
                    End If
                End If

                If bFlagNoteConto2 Then
                    If Trim(NTSCStr(.Item("an_note2"))) <> "" Then
                        strNote = NTSCStr(.Item("an_note2"))
                    End If
                End If
            End With 'drwData
            bFlagLotto = False
            bFlagComm = False

            bUsaMagStockArticolo = (Val(oCldGchi.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "UsaMagStockArticolo", "0", " ", "0")) <> 0)
            bVisualizzaPrUm = (Val(oCldGchi.GetSettingBus("OPZIONI", ".", ".", "AbilitaPrezzoUM", "0", " ", "0")) <> 0)

            'Se presente raccupero il codice pagamento dalla tabella pagamenti del cliente.
            Call oCldGchi.GetCodpagaFromClitpbf(strDittaCorrente, nCodcon, If(bReso, nTipoBFResoMat, nTipoBFArrivoMat), True, dsArrResoMat)
            If dsArrResoMat.Tables("CLITIPB").Rows.Count > 0 Then
                nCodpaga = NTSCInt(dsArrResoMat.Tables("CLITIPB").Rows(0).Item("ctp_codpaga"))
            End If

            ' A destination value replaces the account value only when it is non-zero. For
            ' example, dd_agente 0 keeps an_agente, while dd_vett 5 replaces an_vett.
            If nDestin <> 0 Then
                Call oCldGchi.GetDestdiv(strDittaCorrente, nCodcon, nDestin, dsArrResoMat)

                If dsArrResoMat.Tables("DESTDIV").Rows.Count > 0 Then
                    If NTSCInt(dsArrResoMat.Tables("DESTDIV").Rows(0).Item("dd_agente")) <> 0 Then
                        nCodage = NTSCInt(dsArrResoMat.Tables("DESTDIV").Rows(0).Item("dd_agente"))
                    End If
                    If NTSCInt(dsArrResoMat.Tables("DESTDIV").Rows(0).Item("dd_agente2")) <> 0 Then
                        nCodage2 = NTSCInt(dsArrResoMat.Tables("DESTDIV").Rows(0).Item("dd_agente2"))
                    End If
                    If NTSCInt(dsArrResoMat.Tables("DESTDIV").Rows(0).Item("dd_vett")) <> 0 Then
                        nCodvettor = NTSCInt(dsArrResoMat.Tables("DESTDIV").Rows(0).Item("dd_vett"))
                    End If
                    If NTSCInt(dsArrResoMat.Tables("DESTDIV").Rows(0).Item("dd_vett2")) <> 0 Then
                        nCodvettor2 = NTSCInt(dsArrResoMat.Tables("DESTDIV").Rows(0).Item("dd_vett2"))
                    End If
                End If
            End If

            'Creo un nuovo documento
            Do
                ' nNuofTipo is set before the NUOVAOFFE event so the handler knows which kind of
                ' document is being requested. The handler answers through bNuofAnnullato,
                ' nNuofAnno, strNuofSerie and strNuofData.
                If bReso Then
                    nNuofTipo = 4
                Else
                    nNuofTipo = 3
                End If

                oEvArgs = New NTSEventArgs("NUOVAOFFE:", "")
                ThrowRemoteEvent(oEvArgs)

                If bNuofAnnullato Then Return False

                nAnno = nNuofAnno
                strSerie = strNuofSerie

                ' A year different from the current one needs confirmation. "NO" repeats the
                ' prompt, "CANCEL" aborts, and "YES" or any other value continues with the chosen
                ' year.
                If nAnno <> Year(Now) Then
                    oEvArgs = New NTSEventArgs("MSG_YESNOCANC", oApp.Tr(Me, 129470634788765192, _
                                                    "Attenzione!" & vbCrLf & _
                                                    "L'anno indicato non rientra nella data corrente con la quale si vuole creare un nuovo documento di |" & strTestoTipoDoc & "|." & vbCrLf & _
                                                    "  se si preme 'Sì' sarà creato un documento con data diversa da data impegno" & vbCrLf & _
                                                    "  se si preme 'No' saranno richiesti nuovamente i dati per il nuovo documento" & vbCrLf & _
                                                    "  se si preme 'Annulla' si annullerà la creazione del nuovo documento."))
                    ThrowRemoteEvent(oEvArgs)
                    strFlagRet = oEvArgs.RetValue
                    If strFlagRet = "NO" Then
                        Continue Do
                    ElseIf strFlagRet = "CANCEL" Then
                        Return False
                    End If
                End If
                ' The loop runs again only through the Continue Do above, so every other path
                ' leaves after one pass.
                Exit Do
            Loop

            ' Obtains the document number for the kind ("B" return, "M" arrival), series and year.
            ' It is returned to the caller through lNumdoc and passed to NuovoDocumento.
            lNumdoc = oCldGchi.LegNuma(strDittaCorrente, If(bReso, "B", "M"), strSerie, NTSCInt(nAnno), True)

            ' The year and code written to et_annotco and et_codstag come from settings only when
            ' bModTCO is set. Otherwise both stay 0.
            If bModTCO Then
                bAttivatoTCO = (Val(oCldGchi.GetSettingBus("BSVEBOLL", "OPZIONI", ".", "AttivaRecentTCO", "0", " ", "0")) <> 0)
                If bAttivatoTCO Then
                    nAnnoTCO = CInt(oCldGchi.GetSettingBus("BSVEBOLL", "RECENT", ".", "AnnoTCO", "0", " ", "0"))
                    nCodstag = CInt(oCldGchi.GetSettingBus("BSVEBOLL", "RECENT", ".", "CodstagTCO", "0", " ", "0"))
                End If

                ' A zero year falls back to the current year. A zero code falls back to the first
                ' TABSTAG row, if there is one.
                If nAnnoTCO = 0 Then nAnnoTCO = Year(Now)

                If nCodstag = 0 Then
                    Call oCldGchi.GetFirstCodstag(strDittaCorrente, dsArrResoMat)
                    If dsArrResoMat.Tables("TABSTAG").Rows.Count > 0 Then
                        nCodstag = NTSCInt(dsArrResoMat.Tables("TABSTAG").Rows(0).Item("tb_codstag"))
                    End If
                End If
            End If

            ' The lead's destination and carrier saved earlier take precedence over the account
            ' and account-destination values, but only when non-zero.
            If nCodDest <> 0 Then
                nDestin = nCodDest
            End If

            If nCodvettDest <> 0 Then
                nCodvettor = nCodvettDest
            End If

            ' strUbicaz starts as a single space, and the code below never leaves it as an empty
            ' string.
            strUbicaz = " "

            ' The article is looked up again because dttTmp may have been overwritten by the
            ' exemption-code lookup. Rows(0) is then read without checking the row count.
            Call oCldGchi.ValCodiceDb(NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codart")), strDittaCorrente, "ARTICO", "S", "", dttTmp)

            ' For location-managed articles, the warehouse-specific location from ARTMAGA is tried
            ' first, then the article's default location.
            If NTSCStr(dttTmp.Rows(0).Item("ar_gesubic")) = "S" Then
                Call oCldGchi.GetUbicazFromArtmaga(strDittaCorrente, NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codart")), nCodmag, dstTmp)
                If dstTmp.Tables("ARTMAGA").Rows.Count > 0 Then
                    If NTSCStr(dstTmp.Tables("ARTMAGA").Rows(0).Item("am_ubicaz")) <> "" Then
                        strUbicaz = NTSCStr(dstTmp.Tables("ARTMAGA").Rows(0).Item("am_ubicaz"))
                    End If
                End If
                If Trim(strUbicaz) = "" Then
                    If NTSCStr(dttTmp.Rows(0).Item("ar_ubicaz")) <> "" Then
                        strUbicaz = NTSCStr(dttTmp.Rows(0).Item("ar_ubicaz"))
                    End If
                End If
                If strUbicaz = "" Then strUbicaz = " "
            End If
            ' dttTmp is cleared once the article data is no longer needed.
            dttTmp.Clear()

            ' oCleBoll is created on first use by InitVeBoll. If it cannot be created, the
            ' function returns False.
            If oCleBoll Is Nothing Then
                If InitVeBoll() = False Then
                    Return False
                End If
            End If

            ' The current year/date check flag is saved and then turned off, so the document date
            ' may differ from the year. The Finally block puts the saved value back on every exit
            ' path.
            bDisabAnnoData = CType(oCleBoll, CLEMGDOCU).bDisabilitaCheckAnnoData
            CType(oCleBoll, CLEMGDOCU).bDisabilitaCheckAnnoData = True

            If Not oCleBoll.NuovoDocumento(strDittaCorrente, If(bReso, "B", "M"), nAnno, strSerie, lNumdoc) Then
                Return False
            End If

            ' Set after NuovoDocumento succeeds and never reset in this function.
            CType(oCleBoll, CLEMGDOCU).bInNuovoDocSilent = True

            ' Header fields come from the call, the account, the destination and the document
            ' type. et_flspinc and et_scopag are set only for arrivals.
            With CType(oCleBoll, CLEMGDOCU).dttET.Rows(0)
                .Item("codditt") = strDittaCorrente
                .Item("et_anno") = nAnno
                .Item("et_datdoc") = NTSCDate(strNuofData)
                .Item("et_conto") = nCodcon
                .Item("et_tipobf") = If(bReso, nTipoBFResoMat, nTipoBFArrivoMat)
                .Item("et_codese") = nCodse1_CIVA
                If Not bReso Then
                    .Item("et_flspinc") = "N"
                End If
                .Item("et_codpaga") = nCodpaga
                ' The lead description is written to et_riferim with line breaks turned into
                ' spaces and cut to 50 characters. For example, 60 characters become the first 50.
                If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("xx_codlead")).Replace(vbCrLf, " ").Length > 50 Then
                    .Item("et_riferim") = NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("xx_codlead")).Replace(vbCrLf, " ").Substring(0, 50)
                Else
                    .Item("et_riferim") = NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("xx_codlead")).Replace(vbCrLf, " ")
                End If
                .Item("et_codagen") = nCodage
                .Item("et_listino") = nCodlist
                If Not bReso Then
                    .Item("et_scopag") = 0
                End If
                .Item("et_porto") = strPorto
                .Item("et_coddest") = nDestin
                .Item("et_codagen2") = nCodage2
                .Item("et_vettor") = nCodvettor
                .Item("et_abi") = nAbi
                .Item("et_cab") = nCab
                .Item("et_banc1") = strBanc1
                .Item("et_banc2") = strBanc2
                .Item("et_codntra") = nCodntra
                .Item("et_controp") = nTipoControp
                .Item("et_valuta") = 0
                .Item("et_scorpo") = "N"
                .Item("et_caustra") = nCautra
                .Item("et_flboll") = "N"
                .Item("et_note") = strNote
                .Item("et_codcena") = nCodcena
                .Item("et_ultagg") = Now
                .Item("et_vettor2") = nCodvettor2
                .Item("et_codbanc") = nCodbanc
                .Item("et_opnome") = oApp.User.Nome
                .Item("et_annotco") = nAnnoTCO
                .Item("et_codstag") = nCodstag
                .Item("et_codchia") = lCodchia
            End With 'dttET.rows(0)

            ' Adds the main article as the only body row, using the type's causal and warehouse.
            ' The next block assumes this row is dttEC.Rows(0).
            Call CType(oCleBoll, CLEMGDOCU).AggiungiRigaCorpo(False, NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codart")), 0, 1, nCaumag, nCodmag)

            With CType(oCleBoll, CLEMGDOCU).dttEC.Rows(0)
                ' The quantity is the serial count computed earlier. For example, 3 serials give
                ' ec_quant 3, while each MOVMATR row below carries quantity 1.
                .Item("ec_quant") = nCountTTNNCHIMAT
                .Item("ec_magaz2") = nMagsec

                ' The secondary causal, counterpart and cost centre are written only when
                ' non-zero, so that any values filled in when the row was added are kept.
                If nCausec <> 0 Then
                    .Item("ec_causale2") = nCausec
                End If

                If nTipoControp <> 0 Then
                    .Item("ec_controp") = nTipoControp
                End If

                If nCodcena <> 0 Then
                    .Item("ec_codcena") = nCodcena
                End If

                .Item("ec_ubicaz") = strUbicaz

                ' For lot- or job-managed articles, an empty lot or job is filled with 1. The
                ' flags raised here produce the warning shown after saving.
                If NTSCStr(.Item("xxo_geslotti")) = "S" Then
                    bFlagLotto = True
                    If NTSCInt(.Item("ec_lotto")) = 0 Then
                        .Item("ec_lotto") = 1
                    End If
                End If

                If NTSCStr(.Item("xxo_gescomm")) = "S" Then
                    bFlagComm = True
                    If NTSCInt(.Item("ec_commeca")) = 0 Then
                        .Item("ec_commeca") = 1
                    End If
                End If
            End With 'dttEC.rows(0)

            ' The body row is committed with RecordSalva before any serial rows are attached to
            ' it.
            If Not CType(oCleBoll, CLEMGDOCU).RecordSalva(0, False, Nothing) Then
                Return False
            End If

            If bSelMaterialMatric Then
                Dim nNumMovFit As Integer = 0

                ' Serials are taken in cm_matric order. Only rows for the main article are
                ' selected, which the earlier count check makes equal to all rows.
                Dim drwMatric() As DataRow = dsShared.Tables("NNCHIMAT").Select("cm_codart = " & CStrSQL(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codart")), "cm_matric")

                For k As Integer = 0 To drwMatric.Length - 1
                    drwRec = drwMatric(k)
                    ' Blank serials are skipped and do not use up a sub-row number. For example,
                    ' serials "", A and B give mma_rigaa 1 for A and 2 for B.
                    If NTSCStr(drwRec.Item("cm_matric")).Trim <> "" Then
                        With CType(oCleBoll, CLEMGDOCU)
                            'Adesso aggiungo le righe di matricole
                            .dsShared.Tables("MOVMATR").Rows.Add(.dsShared.Tables("MOVMATR").NewRow)
                            Dim drwCurr As DataRow = .dsShared.Tables("MOVMATR").Rows(.dsShared.Tables("MOVMATR").Rows.Count - 1)

                            nNumMovFit = nNumMovFit + 1
                            drwCurr.Item("codditt") = strDittaCorrente
                            ' Key fields are copied from the header, so each serial row points to
                            ' this document. mma_riga 1 links every serial to the single body row.
                            drwCurr.Item("mma_tipork") = NTSCStr(.dttET.Rows(0).Item("et_tipork"))
                            drwCurr.Item("mma_anno") = NTSCInt(.dttET.Rows(0).Item("et_anno"))
                            drwCurr.Item("mma_serie") = NTSCStr(.dttET.Rows(0).Item("et_serie"))
                            drwCurr.Item("mma_numdoc") = NTSCInt(.dttET.Rows(0).Item("et_numdoc"))
                            drwCurr.Item("mma_riga") = 1
                            drwCurr.Item("mma_rigaa") = nNumMovFit
                            drwCurr.Item("mma_quant") = 1
                            drwCurr.Item("mma_matric") = NTSCStr(drwRec.Item("cm_matric"))
                            drwCurr.Item("mma_note") = NTSCStr(drwRec.Item("cm_note"))
                        End With 'CType(oCleBoll, CLEMGDOCU)
                    End If
                Next
            End If 'bSelMaterialMatric

            ' SalvaDocumento writes the whole document, including the MOVMATR rows added to
            ' oCleBoll's dsShared.
            If Not oCleBoll.SalvaDocumento("N") Then
                Return False
            End If

            ' The call is flagged once the document is saved, so a later run for the same
            ' direction asks for confirmation.
            If bReso Then
                dsShared.Tables("NNCHIAM").Rows(0).Item("op_restmat") = "S"
            Else
                dsShared.Tables("NNCHIAM").Rows(0).Item("op_arrmat") = "S"
            End If

            ' Called only after the document has been saved and the call flagged.
            Call SalvaRecent()

            ' The warning reports the saved document's number, series and year and which
            ' placeholders were used. The function still returns True.
            If bFlagLotto Or bFlagComm Then
                strTmp = "Creazione DDT |" & _
                         IIf(bReso, oApp.Tr(Me, 129661075428691407, "emesso"), oApp.Tr(Me, 129661075446533204, "ricevuto")).ToString() & _
                         "| N° '|" & lNumdoc & If(Trim(strSerie) <> "", "/" & strSerie, "") & _
                         "'| del '|" & nAnno & _
                         "|' terminata." & vbCrLf & _
                         "Attenzione!" & vbCrLf & _
                         "Esistono articoli nel documento che:"

                If bFlagLotto Then
                    strTmp = strTmp & vbCrLf & " . sono gestiti a lotti ma non posseggono un numero di lotto valido"
                End If

                If bFlagComm Then
                    strTmp = strTmp & vbCrLf & " . sono gestiti a commessa ma non posseggono un numero di commessa valida"
                End If

                strTmp += "."

                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129470689289523545, strTmp)))
            End If

            Return True

        Catch ex As System.Exception

            ' Depending on GestErrorCallThrow, the error is either rethrown as an NTSException or
            ' shown as an event. In the latter case the function returns its initial False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        Finally
            ' Restoring the flag is wrapped in its own Try, so a failure here cannot replace the
            ' result or the original exception.
            Try
                CType(oCleBoll, CLEMGDOCU).bDisabilitaCheckAnnoData = bDisabAnnoData
            Catch ex As Exception
            End Try
        End Try

    End Function 'CreaDDTPerArrivoResoMat
End Class 'CLECSGCHI
