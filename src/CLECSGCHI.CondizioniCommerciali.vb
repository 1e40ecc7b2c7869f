' Fills the commercial conditions of a detail row while one of its columns is changing: the
' central price, the phase price, six discounts and the row value. There are two paths.
' SettaPrezzo and SettaSconti each run their own CercaPrezzo or CercaSconti call. The other path
' is one NTSCondCommerciali lookup: SettaCondCommerciali_PreparaDati fills it,
' CercaCondCommerciali runs it, and the Scrivi methods copy its output into the row.
' SettaCondCommerciali chooses between the paths using flags. Both paths read the lead code from
' row 0 of dsShared's NNCHIAM table, so that row must exist. Each method either rethrows errors
' through GestError or raises them as a remote event.
Imports System
Imports System.Data
Imports System.Math
Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD

Partial Public Class CLECSGCHI
	Inherits CLE__BASE
	
    ''' <summary>
    ''' Finds the lead's account and price list, then the item's kit type and phase. Unless the kit
    ''' type is "A", it makes two CercaPrezzo calls: one with type "G" and list 0 that fills
    ''' RI_PREZZO, and one with type "P" and the lead's list that fills RI_PREZZOFA.
    ''' </summary>
    Public Overridable Function SettaPrezzo(ByVal e As DataColumnChangeEventArgs) As Boolean
        '--------------------------------------------------------------------------------
        ' Routine richiamata dall'esterno: non è mai composta nella riga di comando e
        ' pertanto il parametro strFasi è sempre uguale a ""
        '--------------------------------------------------------------------------------
        Dim mdPrezzoFase As Decimal
        ' Takes the price from both CercaPrezzo calls in turn, and is set to 0 when a call returns
        ' False, so a failed lookup writes zero rather than the earlier price.
        Dim mdPrezzocentrale As Decimal
        Dim LanciaCercaPrezzo As Integer
        Dim lPrzFase As Integer
        Dim mIdxFase As Integer
        Dim strFasi As String = ""

        ' Used by both ValCodiceDb lookups in turn: first the lead, then the item. After each
        ' successful call only Rows(0) is read.
        Dim dtb As New DataTable

        Try
            ' If the lead is not found, the account and list stay 0 and the price lookups still
            ' run with those values.
            Dim lContoVendita As Integer = 0
            Dim lListino As Integer = 0

            '*****************************************
            'Partita Doppia - Passaggio Ditta Conto lavoro e Listino
            With oCldGchi
                ' Rows(0) of NNCHIAM throws IndexOutOfRangeException when that table is empty, and
                ' the Catch block below handles it.
                If oCldGchi.ValCodiceDb(NTSCStr(dsShared.Tables!NNCHIAM.Rows(0)("op_codlead")), strDittaCorrente, _
                                         "LEADS", "N", "", dtb, "", "", "") Then
                    lContoVendita = NTSCInt(dtb.Rows(0)("LE_CONTO"))
                    lListino = NTSCInt(dtb.Rows(0)("LE_LISTINO"))
                End If
            End With
            '****************************************

            Dim strTipoKit As String

            strTipoKit = ""
            ' Phase stays 0 when the item code from the proposed value is not found.
            mIdxFase = 0

            ' Centralizzo la lettura dell'articolo per evitare ripetuti calcoli in vendite
            ' nonchè la ripetizione dello stesso codice più volte sparso nei thread
            If oCldGchi.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "ARTICO", "S", "", dtb, "", "", "") Then
                strTipoKit = NTSCStr(dtb.Rows(0)("ar_tipokit"))

                ' IIf returns an Object, which NTSCInt converts. When ar_gesfasi is "N" the phase
                ' is 0; otherwise ar_ultfase is used, so "3" becomes 3.
                mIdxFase = NTSCInt( _
                            IIf(NTSCStr(dtb.Rows(0)("ar_gesfasi")) = "N", _
                            0, NTSCStr(dtb.Rows(0)("ar_ultfase"))))
            End If


            ' For kit type "A" both prices are skipped, and RI_PREZZO and RI_PREZZOFA keep their
            ' current values.
            If strTipoKit <> "A" Then
                ''******************************************************************
                '' questi parametri inviati a zero è NORMALE.
                '' Serve a forzare le ricerche verso le tabelle ARPREZZI TIPOPREZZI
                ''******************************************************************
                'Prezzo Centrale
                With CType(oCleComm, CLELBMENU)
                    ' The item code comes from e.ProposedValue, because the row still holds the
                    ' old code while the change is being handled. The unit of measure, however,
                    ' comes from the stored row.
                    If Not .CercaPrezzo(strDittaCorrente, NTSCStr(e.ProposedValue), _
                                    0, lContoVendita, 0, NTSCStr(e.Row!RI_UNMIS), mIdxFase, "G", True, _
                                    0, 0, Now, 0, 0D, _
                                    mdPrezzocentrale, mdPrezzoFase, LanciaCercaPrezzo, strFasi, lPrzFase, _
                                    0D, 9999999999D, 1D, "", "", " ", Nothing, Date.MinValue) Then mdPrezzocentrale = 0
                    e.Row!RI_PREZZO = mdPrezzocentrale
                End With

                'Prezzo a Fase
                With CType(oCleComm, CLELBMENU)
                    ' This call passes the lead's list and type "P". The price is read back from
                    ' the same output variable as the first call, which this call overwrites.
                    If Not .CercaPrezzo(strDittaCorrente, NTSCStr(e.ProposedValue), _
                                    0, lContoVendita, lListino, NTSCStr(e.Row!RI_UNMIS), mIdxFase, "P", True, _
                                    0, 0, Now, 0, 0D, _
                                    mdPrezzocentrale, mdPrezzoFase, LanciaCercaPrezzo, strFasi, lPrzFase, _
                                    0D, 9999999999D, 1D, "", "", " ", Nothing, Date.MinValue) Then mdPrezzocentrale = 0
                    e.Row!RI_PREZZOFA = mdPrezzocentrale
                End With
            End If

            ' Reached only when no exception occurs. The error path leaves the function returning
            ' False.
            SettaPrezzo = True
        Catch ex As Exception
            ' When the error is not rethrown, it is raised as a remote event and the function
            ' returns its default value, False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Loads the item's discount class and the lead's account, class and list, then calls
    ''' CercaSconti with type "P". The six RI_SCONTFA columns are written only when CercaSconti
    ''' returns True; otherwise the row keeps its current discounts.
    ''' </summary>
    Public Overridable Function SettaSconti(ByVal e As DataColumnChangeEventArgs) As Boolean
        '-------------------------------------------------------------------------------
        'Determina gli sconti proposti per il rigo
        '-------------------------------------------------------------------------------

        Dim decSconto1 As Decimal
        Dim decSconto2 As Decimal
        Dim decSconto3 As Decimal
        Dim decSconto4 As Decimal
        Dim decSconto5 As Decimal
        Dim decSconto6 As Decimal
        Dim nAppoOut As Integer
        Dim strAzione As String = ""
        ' Starts as Nothing. The code reads the ARTICO table after oCldGchi.SettaSconti and the
        ' LEADS table after SettaSconti2 from this same dataset, so both calls must leave those
        ' tables in it.
        Dim dsSconti As DataSet = Nothing

        Try
            '------------------------------
            ' Sconti per vendite
            '------------------------------

            oCldGchi.SettaSconti(strDittaCorrente, NTSCStr(e.ProposedValue), dsSconti)

            Dim lClaseArticolo As Integer
            ' When the item is not found, the article class stays at the Integer default of 0.
            If dsSconti.Tables!ARTICO.Rows.Count > 0 Then
                lClaseArticolo = NTSCInt(dsSconti.Tables!ARTICO.Rows(0)("ar_clascon"))
            End If

            Dim lClienteLead As Integer = 0
            Dim lClasseCliente As Integer = 0
            Dim lListino As Integer

            '************************************************************************
            'Partita Doppia
            'Passaggio Ditta - Conto Vendita - Classe c/Vendita
            oCldGchi.SettaSconti2(strDittaCorrente, NTSCStr(dsShared.Tables!NNCHIAM.Rows(0)("op_codlead")), dsSconti)

            ' When the lead is not found, the account, class and list all stay 0.
            If dsSconti.Tables!LEADS.Rows.Count > 0 Then
                lClienteLead = NTSCInt(dsSconti.Tables!LEADS.Rows(0)("LE_CONTO"))
                lClasseCliente = NTSCInt(dsSconti.Tables!LEADS.Rows(0)("an_clascon"))
                ' Here the list comes from an_listino, while SettaPrezzo and
                ' SettaCondCommerciali_PreparaDati read le_listino.
                lListino = NTSCInt(dsSconti.Tables!LEADS.Rows(0)("an_listino"))
            End If
            '**********************************************************************


            With CType(oCleComm, CLELBMENU)
                ' The quantity comes from the stored RI_QUANTFA and the item from the proposed
                ' value. The date is the current time, not a document date.
                If .CercaSconti(strDittaCorrente, NTSCStr(e.ProposedValue), _
                                lClienteLead, lClaseArticolo, lClasseCliente, _
                                "P", _
                                True, _
                                0, _
                                Now, _
                                NTSCDec(e.Row!RI_QUANTFA), _
                                decSconto1, decSconto2, decSconto3, _
                                decSconto4, decSconto5, decSconto6, _
                                nAppoOut, _
                                strAzione, _
                                Date.MinValue, _
                                Date.MinValue, _
                                1, _
                                0D, _
                                9999999999D, _
                                "", _
                                " ", _
                                lListino) _
                                Then
                    ' These writes happen only when the lookup succeeds.
                    e.Row!RI_SCONTFA1 = decSconto1
                    e.Row!RI_SCONTFA2 = decSconto2
                    e.Row!RI_SCONTFA3 = decSconto3
                    e.Row!RI_SCONTFA4 = decSconto4
                    e.Row!RI_SCONTFA5 = decSconto5
                    e.Row!RI_SCONTFA6 = decSconto6
                End If
            End With

            SettaSconti = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Works out RI_VALOREFA while a column changes. nVal says which input the proposed value
    ''' replaces, because the row still holds the old value of the changing column. For example,
    ''' nVal 0 takes the new quantity, nVal 7 the new price, and 1 to 6 one of the discounts. Any
    ''' other nVal uses only the stored values.
    ''' </summary>
    Public Overridable Function SettaValorefaRicambio(ByVal e As DataColumnChangeEventArgs, ByVal nVal As Integer) As Boolean
        Const MI_QUANT As Integer = 0
        Const MI_SCONT1 As Integer = 1
        Const MI_SCONT2 As Integer = 2
        Const MI_SCONT3 As Integer = 3
        Const MI_SCONT4 As Integer = 4
        Const MI_SCONT5 As Integer = 5
        Const MI_SCONT6 As Integer = 6
        Const MI_PREZZO As Integer = 7

        ' Starts at 1 so the division leaves the value unchanged when the item is not found. If
        ' ar_perqta is 0, the Decimal division throws DivideByZeroException, which the Catch block
        ' handles.
        Dim mdQfattM As Decimal = 1
        Dim mdPrez_M As Decimal
        Dim mdQuantM As Decimal
        Dim mdScont1M As Decimal
        Dim mdScont2M As Decimal
        Dim mdScont3M As Decimal
        Dim mdScont4M As Decimal
        Dim mdScont5M As Decimal
        Dim mdScont6M As Decimal
        Dim dtbM As New DataTable

        Try
            '******************
            ' calcoli
            '******************

            mdQuantM = NTSCDec(e.Row!RI_QUANTFA)
            mdScont1M = NTSCDec(e.Row!RI_SCONTFA1)
            mdScont2M = NTSCDec(e.Row!RI_SCONTFA2)
            mdScont3M = NTSCDec(e.Row!RI_SCONTFA3)
            mdScont4M = NTSCDec(e.Row!RI_SCONTFA4)
            mdScont5M = NTSCDec(e.Row!RI_SCONTFA5)
            mdScont6M = NTSCDec(e.Row!RI_SCONTFA6)
            mdPrez_M = NTSCDec(e.Row!RI_PREZZOFA)

            Select Case nVal
                Case MI_QUANT
                    mdQuantM = NTSCDec(e.ProposedValue)
                Case MI_SCONT1
                    mdScont1M = NTSCDec(e.ProposedValue)
                Case MI_SCONT2
                    mdScont2M = NTSCDec(e.ProposedValue)
                Case MI_SCONT3
                    mdScont3M = NTSCDec(e.ProposedValue)
                Case MI_SCONT4
                    mdScont4M = NTSCDec(e.ProposedValue)
                Case MI_SCONT5
                    mdScont5M = NTSCDec(e.ProposedValue)
                Case MI_SCONT6
                    mdScont6M = NTSCDec(e.ProposedValue)
                Case MI_PREZZO
                    mdPrez_M = NTSCDec(e.ProposedValue)
            End Select

            ' The item is read from the row's ri_codart, because in this method the proposed value
            ' is a quantity, discount or price, not the item code.
            oCldGchi.ValCodiceDb(NTSCStr(e.Row("ri_codart")), strDittaCorrente, _
                            "ARTICO", "S", "", dtbM, "", "", "")
            If dtbM.Rows.Count > 0 Then
                mdQfattM = NTSCDec(dtbM.Rows(0)("ar_perqta"))
            End If
            dtbM.Clear()

            ' Computes quantity × price ÷ ar_perqta, multiplied by (100 − discount)/100 for each
            ' of the six discounts, then rounded by ArrDbl to TrovaNdec(0) decimals. For example,
            ' quantity 2, price 50, ar_perqta 1, discounts 10 and 5 and the rest 0: 100 becomes
            ' 90, then 85.5, and the four zero discounts leave it at 85.5.
            e.Row!RI_VALOREFA = _
                 ArrDbl( _
                 mdQuantM * mdPrez_M / mdQfattM / 100 * (100 - mdScont1M) / 100 * (100 - mdScont2M) / 100 * _
                 (100 - mdScont3M) / 100 * (100 - mdScont4M) / 100 * (100 - mdScont5M) / 100 * _
                 (100 - mdScont6M) _
                 , oCldGchi.TrovaNdec(0))

            SettaValorefaRicambio = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Runs again here so the table is also emptied when the lookup or the calculation
            ' throws.
            dtbM.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Computes the price before the discounts, because the price can affect them. True once the
    ''' conditions are written.
    ''' </summary>
    Public Overridable Function SettaCondCommerciali(ByVal bSettaPrezzo As Boolean, ByVal bSettaSconti As Boolean, ByVal e As DataColumnChangeEventArgs) As Boolean
        ' Usa le condizioni commerciali con la nuova gestione:
        ' calcola prima il Prezzo e poi gli sconti

        Dim oCondCommerciali As NTSCondCommerciali

        ' The parameters are flags, so clearing one locally stops the combined lookup from both
        ' computing and writing that part.
        Try
            ' Se si deve settare prezzo e sconti del dettaglio, prima setta il prezzo perchè
            ' il prezzo potrebbe influire sugli sconti (nella quantità e nel prezzo medio)

            ' Nella vecchia gestione faceva 2 query, 1 per calcolare il prezzo e una per gli sconti.
            ' con la nuova gestione ne fa una sola.

            If (bSettaPrezzo AndAlso (bUsaVecchiaSettaPrezzo OrElse CType(oCleComm, CLELBMENU).bUsaVecchiaCercaPrezzo)) Then
                ' The separate price routine runs when either this class's flag or the CLELBMENU
                ' flag asks for it. Clearing bSettaPrezzo then hands only the discounts to the
                ' combined lookup.
                SettaPrezzo(e)
                bSettaPrezzo = False
            End If

            ' Same rule for discounts. When both flags end up False, the combined lookup still
            ' runs, but with nothing to calculate.
            If (bSettaSconti AndAlso (bUsaVecchiaSettaSconti OrElse CType(oCleComm, CLELBMENU).bUsaVecchiaCercaSconti)) Then
                SettaSconti(e)
                bSettaSconti = False
            End If

            oCondCommerciali = IstanziaNTSCondCommerciali()

            SettaCondCommerciali_PreparaDati(bSettaPrezzo, bSettaSconti, e, oCondCommerciali)

            ' One call fills both OutputPrezzo and OutputSconti.
            CType(oCleComm, CLELBMENU).CercaCondCommerciali(oCondCommerciali)

            ' Discounts are copied first because ScriviPrezzo calls SvuotaDati and runs the lookup
            ' again on the same object, replacing this output.
            If bSettaSconti Then SettaCondCommerciali_ScriviSconto(e, oCondCommerciali)
            If bSettaPrezzo Then SettaCondCommerciali_ScriviPrezzo(e, oCondCommerciali)
            ' On the non-rethrowing error path, execution leaves the Catch block and the function
            ' returns its default, False.
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Builds the input of the combined lookup. It takes the account, destination, list and
    ''' customer class from the LEADS row, and the phase, item class and kit type from the item row.
    ''' The calculation flags are set only after the kit check, which can clear bSettaPrezzo for the
    ''' caller.
    ''' </summary>
    Public Overridable Sub SettaCondCommerciali_PreparaDati(ByRef bSettaPrezzo As Boolean, ByRef bSettaSconti As Boolean, ByVal e As DataColumnChangeEventArgs, ByVal oCondCommerciali As NTSCondCommerciali)
        Dim ds As DataSet = Nothing
        Dim dtb As New DataTable
        ' All of these stay at 0 or "" when the lead or the item is not found, and the lookup is
        ' then made with those defaults.
        Dim lListino As Integer = 0
        Dim nClaconPr As Integer = 0
        Dim nClscar As Integer = 0
        Dim lConto As Integer = 0
        Dim nCoddest As Integer = 0
        Dim strTipoKit As String = ""
        Dim lPrzFase As Integer = 0 ' Fase da prendere in considerazione per il prezzo nel KIT

        Try
            ' ds starts as Nothing and must come back holding a LEADS table; otherwise the next
            ' line throws and the Catch block handles it.
            oCldGchi.SettaSconti2(strDittaCorrente, NTSCStr(dsShared.Tables!NNCHIAM.Rows(0)("op_codlead")), ds)

            If ds.Tables!LEADS.Rows.Count > 0 Then
                '''''''''NUOVO PARTITA DOPPIA GIUGNO 2000 1013
                lConto = NTSCInt(ds.Tables!LEADS.Rows(0)("le_conto"))
                nCoddest = NTSCInt(ds.Tables!LEADS.Rows(0)("le_coddest"))

                lListino = NTSCInt(ds.Tables!LEADS.Rows(0)("le_listino"))
                nClaconPr = NTSCInt(ds.Tables!LEADS.Rows(0)("an_clascon"))
            End If

            If oCldGchi.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "ARTICO", "S", "", dtb, "", "", "") Then
                strTipoKit = NTSCStr(dtb.Rows(0)("ar_tipokit"))
                ' Same phase rule as SettaPrezzo: 0 when ar_gesfasi is "N", otherwise ar_ultfase.
                lPrzFase = NTSCInt(IIf(NTSCStr(dtb.Rows(0)("ar_gesfasi")) = "N", 0, NTSCStr(dtb.Rows(0)("ar_ultfase"))))
                ' For kit type "A", clearing the ByRef flag turns off both the price calculation
                ' and the caller's price write. nClscar stays 0 for such items.
                If strTipoKit = "A" Then
                    ''''''''''''''''''' ATTENZIONE!
                    'è un parametro del NTSCondCommerciali
                    bSettaPrezzo = False
                Else
                    nClscar = NTSCInt(dtb.Rows(0)("ar_clascon"))
                End If
            End If


            ' *PARTITA DOPPIA
            'Red.=nClaconPr,Deb.=nClscar
            oCondCommerciali.bCalcolaPrezzo = bSettaPrezzo
            oCondCommerciali.bCalcolaSconti = bSettaSconti
            With oCondCommerciali
                .Input.strDitta = strDittaCorrente
                .Input.strCodart = NTSCStr(e.ProposedValue)
                .Input.lConto = lConto
                .Input.lDestdiv = nCoddest
                .Input.nClscar = nClscar
                .Input.nClscan = nClaconPr
                ' Type "P" together with the lead's list. ScriviPrezzo sets "G" and list 0 after
                ' calling this method again.
                .Input.strTipoval = "P"
                .Input.bConspromo = True
                .Input.dtDatdoc = Now
                ' The quantity is the stored row value, because the proposed value is the item
                ' code.
                .Input.dQuant = NTSCDec(e.Row!RI_QUANTFA)
                .Input.nListino = lListino
                .Input.strUnmis = NTSCStr(e.Row!RI_UNMIS)
                .Input.nFase = lPrzFase
            End With
                '''''''FINE NUOVO PARTITA DOPPIA GIUGNO 2000 1013
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the first lookup's price to RI_PREZZOFA, then empties the object and prepares it
    ''' again for price only. Because literals are passed to the ByRef flags, VB uses temporaries
    ''' here, and any change PreparaDati makes to them is lost.
    ''' </summary>
    Public Overridable Sub SettaCondCommerciali_ScriviPrezzo(ByVal e As DataColumnChangeEventArgs, ByVal oCondCommerciali As NTSCondCommerciali)
        Try
            e.Row!RI_PREZZOFA = oCondCommerciali.OutputPrezzo.dPrezzo
            oCondCommerciali.SvuotaDati()
            SettaCondCommerciali_PreparaDati(True, False, e, oCondCommerciali)


            ' *PARTITA DOPPIA
            'PREZZO FA
            '=====================================================================================
            ' NOTA IMPORTANTE  nListino in questa situazione DEVE ESSERE UGUALE A ZERO, perchè
            ' "devo riportare sulla PRIMA NOTA il prezzo della tabella prezzi centrali(ar_prezzi)"
            ' ER 0121
            '=====================================================================================
            oCondCommerciali.Input.strTipoval = "G"
            ' This override must come after PreparaDati, which would otherwise reset the type to
            ' "P" and the list to the lead's list.
            oCondCommerciali.Input.nListino = 0
            CType(oCleComm, CLELBMENU).CercaCondCommerciali(oCondCommerciali)
            ' After the second lookup, RI_PREZZO holds the price for type "G" with list 0, and
            ' RI_PREZZOFA keeps the price for type "P" with the lead's list. These are the same
            ' two columns SettaPrezzo fills.
            e.Row!RI_PREZZO = oCondCommerciali.OutputPrezzo.dPrezzo
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Copies all six discount outputs every time. Unlike SettaSconti, it does not depend on
    ''' whether the lookup succeeded.
    ''' </summary>
    Public Overridable Sub SettaCondCommerciali_ScriviSconto(ByVal e As DataColumnChangeEventArgs, ByVal oCondCommerciali As NTSCondCommerciali)
        Try
            With oCondCommerciali
                e.Row!RI_SCONTFA1 = .OutputSconti.dSconto1
                e.Row!RI_SCONTFA2 = .OutputSconti.dSconto2
                e.Row!RI_SCONTFA3 = .OutputSconti.dSconto3
                e.Row!RI_SCONTFA4 = .OutputSconti.dSconto4
                e.Row!RI_SCONTFA5 = .OutputSconti.dSconto5
                e.Row!RI_SCONTFA6 = .OutputSconti.dSconto6
            End With
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Passes the current company, item and warehouse to the data layer, which fills ds. Returns
    ''' True only when no exception occurs.
    ''' </summary>
    Public Overridable Function LeggiDisponibilitaArticolo(ByVal strRI_CODART As String, ByVal strRI_CODMAGA As String, ByRef ds As DataSet) As Boolean
        Try
            oCldGchi.LeggiDisponibilitaArticolo(strDittaCorrente, strRI_CODART, strRI_CODMAGA, ds)
            LeggiDisponibilitaArticolo = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns the number produced by GeneraNumCommeca for lCodchia and the given date string, with
    ''' the code "C3". On the non-rethrowing error path the result is the Integer default, 0.
    ''' </summary>
    Public Overridable Function GetNumCommeca(ByVal stredOp_datchia As String) As Integer
        Try
            GetNumCommeca = CType(oCleComm, CLELBMENU).GeneraNumCommeca( _
                    strDittaCorrente, "", 0, " ", _
                    lCodchia, 0, 0, 0, "", "", "", "", _
                    stredOp_datchia, "", _
                    "C3", _
                    "", "")
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes dsShared to the data layer together with the lead and the job code. Returns True only
    ''' when no exception occurs.
    ''' </summary>
    Public Overridable Function GeneraCommessa(ByVal stredCodlead As String, ByVal stredCommeca As String) As Boolean
        Try
            oCldGchi.GeneraCommessa(strDittaCorrente, stredCodlead, stredCommeca, dsShared)
            GeneraCommessa = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Passes the contract number to the data layer, which fills ds. Returns True only when no
    ''' exception occurs.
    ''' </summary>
    Public Overridable Function GetNnconstras(ByVal stredNumcontr As String, ByRef ds As DataSet) As Boolean
        Try
            oCldGchi.GetNnconstras(strDittaCorrente, stredNumcontr, ds)
            GetNnconstras = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


End Class
