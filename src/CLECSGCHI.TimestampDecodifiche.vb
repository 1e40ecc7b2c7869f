' Business logic for a call record held in dsShared: it checks timestamps before a save, turns
' one-letter codes into labels, fills in prices on detail rows, and passes lookups to oCldGchi.
' Nearly every lookup sends strDittaCorrente to oCldGchi along with the caller's arguments.
' SettaPrezzoDettaglio works out the account, price list and phase, then calls
' SettaPrezzoDettaglio_CalcolaPrezzo to write the prices. Most methods handle errors the same way.
' If GestErrorCallThrow() is true they rethrow as NTSException. Otherwise they raise a remote
' event with the message and return the type's default value.
Imports SytaVan.CLN__STD

Partial Public Class CLECSGCHI

  Inherits CLE__BASE
  '
  '
  ' *********************************************************************
  '   Controlla se la chiamata è stata modificata quando l'utente apre in modifica.
  ' *********************************************************************
  Public Overridable Function CheckTimeStamp(ByVal ds As DataSet, Optional ByVal strTimestamp As String = "", Optional ByVal strCodChia As String = "") As Boolean
    '
    Try
      '
      If strEditMode <> "I" Then
        '
        If strTimestamp = "" And NTSCInt(strCodChia) = 0 Then
          '
          If NTSCDate(ds.Tables("NNCHIAM").Rows(0)("op_ultagg")) = _
             oCldGchi.GetTimeStampNnchiam(strDittaCorrente, NTSCStr(ds.Tables("NNCHIAM").Rows(0)("op_codchia"))) Then
            '
          Else
            '
            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129965857741187580, _
                                "La chiamata che si cerca di salvare è stata modificata da un altro utente o sessione. E' possibile solo ripristinare.")))
            ' First branch (no timestamp and a code that converts to 0, including the default
            ' empty string): the first NNCHIAM row's op_ultagg is compared with the stored value.
            ' Exit Try skips the True assignment, so the caller gets False after the event. When
            ' strEditMode is "I", none of these branches run and the result is True.
            CheckTimeStamp = False
            Exit Try
          End If
          '
        ElseIf strTimestamp <> "" Then
          '
          If NTSCDate(strTimestamp) <> _
         oCldGchi.GetTimeStampNnchiam(strDittaCorrente, strCodChia) Then
            '
            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129966022818131178, _
                                "La chiamata che si cerca di salvare è stata modificata da un altro utente o sessione. E' possibile solo ripristinare.")))
            ' An explicit timestamp is compared directly with the stored value for strCodChia,
            ' without looking at the dataset.
            CheckTimeStamp = False
            Exit Try
          End If
        Else
          '
          If NTSCDate(ds.Tables("NNCHIAM").Select("op_codchia = " & strCodChia)(0)("op_ultagg")) <> _
            oCldGchi.GetTimeStampNnchiam(strDittaCorrente, strCodChia) Then
            '
            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129966023964871945, _
                                "La chiamata che si cerca di salvare è stata modificata da un altro utente o sessione. E' possibile solo ripristinare.")))
            ' With no timestamp but a nonzero code, the row is found by op_codchia. If no row
            ' matches, Select returns an empty array and index 0 throws, so control goes to the
            ' handler below.
            CheckTimeStamp = False
            Exit Try
          End If
        End If
        '
      End If
      '
      CheckTimeStamp = True
      '
    Catch ex As Exception
      ' The handler never assigns CheckTimeStamp, so on the event path the function returns False,
      ' the Boolean default.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
      End If
    End Try
    '
  End Function
  '
  ' *********************************************************************
  '   Decodifica riga (tipo riga)
  ' *********************************************************************
  Public Overridable Function DecodificaTipoRiga(ByVal strCod As String) As String
    '
    Try
      '
      If strCod = "O" Then
        ' Matches are exact and case-sensitive: "o", " O" or any unlisted code falls through to
        ' the empty string at the end.
        Return "Ore manodopera"
      End If
      '
      If strCod = "K" Then
        Return "Rimborso chilometri"
      End If
      '
      If strCod = "C" Then
        Return "Diritto di chiamata"
      End If
      '
      If strCod = "V" Then
        Return "Vitto"
      End If
      '
      If strCod = "H" Then
        Return "Alloggio-hotel"
      End If
      '
      If strCod = "P" Then
        Return "Pedaggio"
      End If
      '
      If strCod = "T" Then
        Return "Trasporti"
      End If
      '
      If strCod = "F" Then
        Return "Forfait spese"
      End If
      '
      If strCod = "B" Then
        Return "Carburante"
      End If
      '
      If strCod = "A" Then
        Return "Altro 1"
      End If
      '
      If strCod = "D" Then
        Return "Altro 2"
      End If
      '
      Return ""
      '
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        ' On the event path an empty string is returned, the same result as an unknown code.
        Return ""
      End If
    End Try
    '
  End Function
  '
  ' *********************************************************************
  '   Decodifica status richiamo
  ' *********************************************************************
  Public Overridable Function DecodificaStatus(ByVal strCod As String) As String
    '
    Try
      '
      If strCod = "D" Then
        ' The letters overlap with DecodificaTipoRiga but mean different things here: "D" gives
        ' this label, not "Altro 2". An unlisted code returns "".
        Return "Da verificare"
      End If
      '
      If strCod = "A" Then
        Return "Aperto/da trattare"
      End If
      '
      If strCod = "E" Then
        Return "In esecuzione"
      End If
      '
      If strCod = "H" Then
        Return "In attesa di ricevimento apparecchio"
      End If
      '
      If strCod = "I" Then
        Return "In attesa spedizione/riconsegna apparecchio"
      End If
      '
      If strCod = "O" Then
        Return "Sospeso in attesa di risposta"
      End If

      If strCod = "S" Then
        Return "Sospeso/da riprendere"
      End If
      '
      If strCod = "Q" Then
        Return "Ordinare ricambi"
      End If
      '
      If strCod = "R" Then
        Return "In attesa di ricambi"
      End If

      If strCod = "C" Then
        Return "Chiuso con successo"
      End If

      If strCod = "Z" Then
        Return "Chiuso/non riparato"
      End If

      If strCod = "B" Then
        Return "Altro"
      End If
      '
      Return ""
      '
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        ' The event path returns "", the same result as an unknown status code.
        Return ""
      End If
    End Try

  End Function
  '
  ' *********************************************************************
  '   Seleziona codart e matric da matrprod
  ' *********************************************************************
  Public Overridable Function SelezionaCodartMatricDaMatrprod(ByVal lCodlead As Integer, _
                                                              ByVal strMatrprod As String, _
                                                              ByRef strCodart As String, _
                                                              ByRef strMatric As String) As Boolean
    '
    Try
      '
      SelezionaCodartMatricDaMatrprod = _
      oCldGchi.SelezionaCodartMatricDaMatrprod(strDittaCorrente, _
                                               lCodlead, _
                                               strMatrprod, _
                                               strCodart, _
                                               strMatric)
    Catch ex As Exception
      ' strCodart and strMatric are ByRef and passed straight through, so they hold whatever
      ' oCldGchi.SelezionaCodartMatricDaMatrprod assigned before returning or failing.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        ' The result is forced to False so the caller treats the lookup as failed.
        SelezionaCodartMatricDaMatrprod = False
      End If
    End Try

  End Function
  '
  ' *********************************************************************
  '   Seleziona matrprod da codart e matric
  ' *********************************************************************
  Public Overridable Function SelezionaMatrprodDaCodartMatric(ByVal lCodlead As Integer, _
                                                              ByVal strCodart As String, _
                                                              ByVal strMatric As String, _
                                                              ByRef strMatrprod As String) As Boolean
    '
    Try
      '
      SelezionaMatrprodDaCodartMatric = oCldGchi.SelezionaMatrprodDaCodartMatric(strDittaCorrente, _
                                                                  lCodlead, _
                                                                  strCodart, _
                                                                  strMatric, _
                                                                  strMatrprod)
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        ' Same pattern as the lookup above, in the reverse direction: strMatrprod is the ByRef
        ' output.
        SelezionaMatrprodDaCodartMatric = False
      End If
    End Try
    '
  End Function
  '
  ' *********************************************************************
  '   Settaggio del prezzo quando cambia l'articolo in griglia dettaglio
  ' *********************************************************************
  Public Overridable Sub SettaPrezzoDettaglio(ByVal nTipoAttivita As Integer, ByVal e As DataColumnChangeEventArgs)
    '
    Dim lCodConto As Integer = 0
    ' Two account/destination pairs are kept. lCodConto/lCodDest stay the lead's values.
    ' lCodConto1/lCodDest1 start equal to them and are replaced by a supplier when the activity
    ' has a nonzero opinc value.
    Dim lCodConto1 As Integer = 0
    '
    Dim lCodDest As Integer = 0
    Dim lCodDest1 As Integer = 0
    '
    Dim nListinoLead As Integer = 0
    '
    Dim nTipoFase As Integer = 0
    Dim nFase As Integer = 0
    '
    Dim strCodartAtt As String = ""
    Dim strTipoVal As String = ""
    Dim strUnMis As String = ""
    '
    Dim drT() As DataRow
    '
    Dim dstLead As DataSet = Nothing
    Dim dttTemp As New DataTable
    '
    Dim strTipoArt As String = ""
    '
    Try
      '
      ' Di default l'applicazione di listino lavora sul conto base
      strTipoVal = "G"
      ' These defaults stay in force if the LEADS lookup fails: type "G", account 0, destination
      ' 0, list 0.
      lCodConto = 0
      lCodDest = 0
      nListinoLead = 0

      ' The lead code comes from the first NNCHIAM row. dttTemp is read only when ValCodiceDb
      ' reports success.
      If Me.oCldGchi.ValCodiceDb(NTSCStr(dsShared.Tables("NNCHIAM").Rows(0)("op_codlead")), _
                                 Me.strDittaCorrente, "LEADS", "N", , dttTemp) Then
        '
        lCodConto = NTSCInt(dttTemp.Rows(0)("LE_CONTO"))
        lCodConto1 = NTSCInt(dttTemp.Rows(0)("LE_CONTO"))
        '
        lCodDest = NTSCInt(dttTemp.Rows(0)("le_coddest"))
        lCodDest1 = NTSCInt(dttTemp.Rows(0)("le_coddest"))
        '
        nListinoLead = NTSCInt(dttTemp.Rows(0)("LE_LISTINO"))
        '
      End If
      '
      If nTipoAttivita = 1 Then
        ' Type 1 reads the activity being edited (ATTIVIT) with the apd_ prefix. Any other value reads ATTCONSC
        ' with acd_.
        drT = dsShared.Tables("ATTIVIT").Select("ap_codattp = " & NTSCStr(e.Row("apd_codattp")))
      Else
        ' The row that changed points to its header through apd_codattp or acd_codattc. If no
        ' header matches, drT is empty, nTipoFase stays 0, and pricing stays on the lead's
        ' account.
        drT = dsShared.Tables("ATTCONSC").Select("ac_codattc = " & NTSCStr(e.Row("acd_codattc")))
      End If
      '
      If drT.Length > 0 Then
        '
        If nTipoAttivita = 1 Then
          nTipoFase = NTSCInt(drT(0)("ap_opinc"))
        Else
          nTipoFase = NTSCInt(drT(0)("ac_opinc"))
        End If

      End If
      '
      If nTipoFase <> 0 Then
        '
        oCldGchi.GetFornOrganigAge(strDittaCorrente, NTSCStr(nTipoFase), dstLead)
        '
        If dstLead.Tables("TABCAGE").Rows.Count > 0 Then
          ' Example: lead account 1001, destination 3, opinc 5 with a TABCAGE row whose tb_codforn
          ' is 2002. The result is lCodConto1 = 2002, lCodDest1 = 0 and strTipoVal = "P", while
          ' lCodConto stays 1001.
          lCodConto1 = NTSCInt(dstLead.Tables("TABCAGE").Rows(0)("tb_codforn"))
          lCodDest1 = 0
          strTipoVal = "P"
        End If
        '
      End If

      ' These are reset before dttTemp is reused for the article lookup, so a failed lookup leaves
      ' no values from the LEADS row.
      strTipoArt = ""
      nFase = 0

      Select Case nTipoAttivita
        Case 1, 2
          ' e.ProposedValue is the value being written to the column, not yet stored in the row.
          ' For any other nTipoAttivita, strCodartAtt stays "" and the Select below sets no price.
          strCodartAtt = NTSCStr(e.ProposedValue)
      End Select

      If Me.oCldGchi.ValCodiceDb(strCodartAtt, _
                                 Me.strDittaCorrente, "ARTICO", "S", , dttTemp) Then

        ' dttTemp now holds the ARTICO row, replacing the LEADS row read earlier.
        strUnMis = NTSCStr(dttTemp.Rows(0)("ar_unmis"))
        strTipoArt = NTSCStr(dttTemp.Rows(0)("ar_tipokit"))
        ' If ar_gesfasi is "N", the phase is 0. Otherwise it is ar_ultfase: gesfasi "S" with
        ' ultfase 3 gives nFase 3.
        nFase = NTSCInt(IIf(NTSCStr(dttTemp.Rows(0)("ar_gesfasi")) = "N", 0, NTSCStr(dttTemp.Rows(0)("ar_ultfase"))))
        '
      End If
      '
      If strTipoArt <> "A" Then

        ' Articles whose ar_tipokit is "A" get no price. The prefix picks the column set, "apd_"
        ' for type 1 and "acd_" for type 2.
        Select Case nTipoAttivita
          Case 1
            Me.SettaPrezzoDettaglio_CalcolaPrezzo(strCodartAtt, lCodConto, lCodConto1, nListinoLead, strUnMis, nFase, strTipoVal, "apd_", e, lCodDest, lCodDest1)
          Case 2
            Me.SettaPrezzoDettaglio_CalcolaPrezzo(strCodartAtt, lCodConto, lCodConto1, nListinoLead, strUnMis, nFase, strTipoVal, "acd_", e, lCodDest, lCodDest1)
        End Select
        '
      End If
      '
    Catch er As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(er, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(er, Me, , oApp.InfoError)))
      End If
    End Try
    '
  End Sub
  '
  Public Overridable Sub SettaPrezzoDettaglio_CalcolaPrezzo(ByVal strCodartAtt As String, _
                                                            ByVal lConto As Integer, _
                                                            ByVal lConto1 As Integer, _
                                                            ByVal nListinoLead As Integer, _
                                                            ByVal strUnMis As String, _
                                                            ByVal nFase As Integer, _
                                                            ByVal strTipoVal As String, _
                                                            ByVal strPrefisso As String, _
                                                            ByVal e As DataColumnChangeEventArgs, _
                                                            ByVal lCoddest As Integer, _
                                                            ByVal lCoddest1 As Integer)
    '
    Dim dTemp As Decimal
    Dim strTipoAddeBase As String
    '
    Dim oCondcoV As NTSCondCommerciali
    Dim oCondcoF As NTSCondCommerciali
    '
    Try
      '
      If NTSCDec(e.Row(strPrefisso & "prezzo")) = 0 Then
        '
        If Trim(strCodartAtt) = "" Then
          ' Reached only when the row's prezzo is still zero, so a nonzero price already in the
          ' row is never overwritten. A blank article writes 0.
          dTemp = 0
        Else
          '
          oCondcoV = Me.IstanziaNTSCondCommerciali
          oCondcoV.bCalcolaPrezzo = True
          '
          With oCondcoV
            .Input.strDitta = strDittaCorrente
            .Input.strCodart = strCodartAtt
            ' The first price uses the second account/destination pair and the caller's
            ' strTipoVal, with no price list set.
            .Input.lConto = lConto1
            .Input.lDestdiv = lCoddest1
            .Input.strUnmis = strUnMis
            .Input.nFase = nFase
            .Input.strTipoval = strTipoVal
            .Input.bConspromo = True
            ' The date is Now, so the price found depends on the day of the edit.
            .Input.dtDatdoc = Now
          End With
          '
          oCleComm.CercaCondCommerciali(oCondcoV)
          ' CercaCondCommerciali fills OutputPrezzo on the same object, so the price is read after
          ' the call.
          dTemp = oCondcoV.OutputPrezzo.dPrezzo
          '
        End If
        '
        e.Row(strPrefisso & "prezzo") = dTemp
        '
      End If
      '
      strTipoAddeBase = NTSCStr(e.Row(strPrefisso & "tipoadde"))
      '
      If strTipoAddeBase = "P" OrElse strTipoAddeBase = "Q" Then
        '
        If NTSCDec(e.Row(strPrefisso & "prezzofa")) = 0 Then
          '
          If Trim(strCodartAtt) = "" Then
            ' prezzofa is filled only when tipoadde is "P" or "Q" and the current value is zero. A
            ' blank article writes 0.
            dTemp = 0
          Else
            '
            oCondcoF = Me.IstanziaNTSCondCommerciali
            oCondcoF.bCalcolaPrezzo = True
            '
            With oCondcoF
              .Input.strDitta = strDittaCorrente
              .Input.strCodart = strCodartAtt
              ' The second price always uses the lead's own account, destination and list, with
              ' type "P" whatever strTipoVal holds.
              .Input.lConto = lConto
              .Input.lDestdiv = lCoddest
              .Input.nListino = nListinoLead
              .Input.strUnmis = strUnMis
              .Input.nFase = nFase
              .Input.strTipoval = "P"
              .Input.bConspromo = True
              .Input.dtDatdoc = Now
            End With
            '
            oCleComm.CercaCondCommerciali(oCondcoF)
            dTemp = oCondcoF.OutputPrezzo.dPrezzo
            '
          End If
          ' Written only inside the zero check, so an existing prezzofa is kept.
          e.Row(strPrefisso & "prezzofa") = dTemp
          '
        End If
        '
      End If
      '
    Catch er As Exception
      ' An exception in either price lookup stops the method. A prezzo already written to the row
      ' stays in place.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(er, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(er, Me, , oApp.InfoError)))
      End If
    End Try
    '
  End Sub
  '
  ' *********************************************************************
  '   Seleziona records da NNMATRICS
  ' *********************************************************************
  Public Overridable Function RitornaNNMATRICSDaMatricola(ByVal nOrigine As Integer, _
                                                                ByVal strIn As String, _
                                                                ByVal strCodart As String, _
                                                                ByRef dttOut As DataTable) As Boolean
    '
    Try
      '
      RitornaNNMATRICSDaMatricola = oCldGchi.RitornaNNMATRICSDaMatricola(strDittaCorrente, nOrigine, strIn, strCodart, dttOut)
      '
    Catch ex As Exception
      ' Any exception is dropped without an event, and the function returns False, the Boolean
      ' default. dttOut keeps whatever oCldGchi set.
      Exit Try
    End Try
    '
  End Function
  '
  ' *********************************************************************
  '   Seleziona records da LEADS
  ' *********************************************************************
  Public Overridable Function RitornaLeads(ByVal dtrT As DataRow, ByRef dttOut As DataTable) As Boolean

    '
    Try
      '
      RitornaLeads = oCldGchi.RitornaLeads(strDittaCorrente, dtrT, dttOut)
      '
    Catch ex As Exception
      ' As above, an error is dropped without an event and the result is False.
      Exit Try
    End Try

  End Function

  ' *********************************************************************
  '   Valida ora
  ' *********************************************************************
  Public Overridable Function ValOra(ByVal dTemp As Decimal) As Boolean

    ' The decimal is read as hours.minutes: the integer part is the hour and the first two decimal
    ' digits are the minutes. For example, 9.45 gives 9 and 45, and 9.75 gives 75 minutes, which
    ' is rejected.
    Dim nOre As Decimal, nMinuti As Decimal

    ' These conversions run before Try, so anything they throw reaches the caller instead of the
    ' handler below.
    nOre = NTSCInt(System.Math.Truncate(dTemp))
    nMinuti = NTSCInt((dTemp - NTSCInt(System.Math.Truncate(dTemp))) * 100)

    Try

      Select Case nOre
        Case Is < 0, Is > 23
          Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130439203326102093, _
                              "Attenzione!" & vbCrLf & "L'ora indicata deve essere compresa fra 0 e 23.")))
          ' Hours are checked first, so 25.70 raises only the hours message.
          Return False
        Case Else
      End Select

      Select Case nMinuti
        Case Is < 0, Is > 59
          Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130439203836222490, _
                              "Attenzione!" & vbCrLf & "I minuti indicati devono essere compresi fra 0 e 59.")))
          Return False
        Case Else
      End Select

      Return True

    Catch ex As Exception
      ' An error here returns False without an event.
      Exit Try
    End Try

  End Function

  ' *********************************************************************
  '   Controllo preliminare delle offerte ancora aperte, per impedire il salvataggio della chiamata
  ' *********************************************************************
  Public Overridable Function CheckOfferteAperte(ByVal lCodlead As Integer, ByRef dttOut As DataTable) As Boolean
    '
    Try
      '
      Return Me.oCldGchi.CheckOfferteAperte(Me.strDittaCorrente, lCodlead, dttOut)
      '
    Catch ex As Exception
      ' The result and dttOut come straight from oCldGchi. On the event path the function returns
      ' False, the Boolean default.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
      End If
    End Try
    '
  End Function
  '
  ' *********************************************************************
  ' Torna la query da lanciare come tbselect per le matricole valide
  ' *********************************************************************
  Public Overridable Function GetQuerySelezMatricole(ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal strCodart As String) As String
    '
    GetQuerySelezMatricole = ""
    '
    Try
      '
      GetQuerySelezMatricole = Me.oCldGchi.GetQuerySelezMatricole(Me.strDittaCorrente, lConto, lCoddest, strCodart, Me.dsShared.Tables("NNCHIMAT"))
      '
    Catch ex As Exception
      ' The result is set to "" first, so the event path returns an empty query. The NNCHIMAT
      ' table from dsShared is passed along with the filters.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
      End If
    End Try
    '
  End Function
  ' *********************************************************************
  '   Torna la query da lanciare per la stampa del pdf della chiamata
  ' *********************************************************************
  Public Overridable Function GetQueryStampaPDF(nTipoStampa As Integer, lAttprevc As Integer, lAttconsc As Integer) As String
    '
    GetQueryStampaPDF = ""
    '
    Try
      '
      GetQueryStampaPDF = Me.oCldGchi.GetQueryStampaPDF(Me.strDittaCorrente, nTipoStampa, Me.lCodchia, lAttprevc, lAttconsc)
      '
    Catch ex As Exception
      ' The call code comes from the lCodchia field, not from a parameter, so it must be set
      ' before this is called.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
      End If
    End Try
    '
  End Function

  ''' <summary>
  ''' Esegue tutto il necessario post salvataggio della chiamata.
  ''' </summary>
  Public Overridable Function DchiSalva(ByVal bDelete As Boolean) As Boolean

    Try

      ' For a delete, DchiTestPreSalva is skipped. For a save, a failed test returns False before
      ' NNCHIMAT is touched.
      If Not bDelete Then
        If Not DchiTestPreSalva() Then
          Return False
        End If
        '
      End If
      '
      Me.dsShared.Tables("NNCHIMAT").AcceptChanges()

      ' The AcceptChanges call above runs for saves and deletes alike. It marks every NNCHIMAT row
      ' Unchanged and removes rows marked Deleted, so a later save no longer sees them as pending.
      Return True

    Catch er As Exception
      ' On the event path the function returns False, the Boolean default.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(er, Me, , Me.oApp.InfoError))
      Else
        Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(er, Me, , Me.oApp.InfoError)))
      End If
    End Try

  End Function
  '
End Class
