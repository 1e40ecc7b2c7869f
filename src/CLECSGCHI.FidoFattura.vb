' Runs checks on the current service call and on an account before other steps go ahead. It starts
' a credit-limit and unpaid-items check through an entity created at run time, and relays that
' entity's events. It checks whether the call can be invoiced and whether prepaid hours have a
' prepaid ID. It also finds records that reference the call before its lead or contract ID is
' changed. The methods share the dsShared tables, the data object oCldGchi and the call key
' Me.lCodchia, and they report to the caller through ThrowRemoteEvent. Every method ends in the
' same handler, where GestErrorCallThrow decides between rethrowing an NTSException and raising a
' remote error event.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLDCSGCHI
Imports System.Math

Partial Public Class CLECSGCHI
    Inherits CLE__BASE

    'Dichiarazione Variabili Entity Public (Seguire l'ordine di pag)

	''' <summary>
	''' Runs the credit limit and unpaid items check for the account whose code is being set in
	''' e.ProposedValue. Returns False when no code or account is found, when the check cannot
	''' start or itself returns False, or on a handled error.
	''' </summary>
	Public Overridable Function CheckFidoInsol(ByVal bAvvisa As Boolean, ByVal bShowForm As Boolean, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        ' Holds the check entity created below with NTSIstanziaDll; it stays Nothing until that
        ' call succeeds.
        Dim oCleGcst As CLECGDCST
        ' Carries the parameters set in the With block; the entity gets it through oCleGcst.oDcst
        ' just before Esegui.
        Dim oDcst As New CLE__DCST
        Dim intConsc As Integer
        Dim dtAnc As DataTable
        Dim intEscomp As Integer
        Dim bBloccaFido As Boolean

        ' Fixed to False here and copied into .bBlocca, so the check always runs with that option
        ' off.
        bBloccaFido = False

        oCleGcst = Nothing

        ' One table serves both lookups: the account record first, then the GetEscomp row.
        dtAnc = New DataTable

        Try
            'Load dell'entità conto
            If CLN__STD.NTSCInt(e.ProposedValue) = 0 Then
                CheckFidoInsol = False
                Exit Function
            End If

            intConsc = 0
            ' Loads the record for the proposed code, passing lConclpriv; the an_conto of its
            ' first row is the account the check runs on.
            oCldGchi.GetAnagra(strDittaCorrente, NTSCInt(e.ProposedValue), Me.lConclpriv, dtAnc)
            If dtAnc.Rows.Count > 0 Then
                intConsc = NTSCInt(dtAnc.Rows(0).Item("an_conto"))
            End If

            ' Either no row came back or an_conto was 0, so there is no account to check.
            If intConsc = 0 Then
                CheckFidoInsol = False
                Exit Function
            End If

            ' If this lookup returns no rows, intEscomp keeps its default of 0 and is still passed
            ' on.
            oCldGchi.GetEscomp(strDittaCorrente, dtAnc)
            If dtAnc.Rows.Count > 0 Then
                intEscomp = NTSCInt(dtAnc.Rows(0).Item("tb_escomp"))
            End If

            With oDcst
                .lConto = intConsc
                .nEscomp = intEscomp
                ' Today's date as a short date string, formatted by the current culture.
                .strData = NTSCDate(Now).ToShortDateString
                ' Credit limit, unpaid items and payment statistics are all checked. No document
                ' is opened and no form is shown; only messages are enabled.
                .bControllaFido = True
                .bControllaInsoluti = True
                .bStatPagamenti = True
                .bOpendoc = False
                .bBlocca = bBloccaFido
                .bVisForm = False
                .bVismess = True

            End With

            Dim oEntity As Object
            Dim sRes As String = ""

            oEntity = Nothing
            ' Creates the check entity from component names at run time; on failure sRes holds the
            ' reason, which goes between pipes in the exception that the Catch below handles.
            If Not NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BECSGCHI", "BECGDCST", _
                                oEntity, sRes, False, "", "") Then
                Throw New NTSException(oApp.Tr(Me, 130559538916273285, _
                "ERRORE in fase di creazione Entity:" & vbCrLf & "|" & sRes & "|"))
            End If

            oCleGcst = CType(oEntity, CLECGDCST)

            ' Attached before Init and Esegui so that messages the check raises while running
            ' reach this entity's listeners through GestisciEventiEntityDcst.
            AddHandler oCleGcst.RemoteEvent, AddressOf GestisciEventiEntityDcst

            ' An Init failure returns False with no message from this method.
            If oCleGcst.Init(oApp, oScript, oCleComm, "", False, "", "") = False Then
                Return False
            End If

            ' The parameter object must be in place before Esegui, which runs the check for the
            ' current company.
            oCleGcst.oDcst = oDcst
            If oCleGcst.Esegui(strDittaCorrente) = False Then
                Return False
            End If

            ' Reached only when Esegui returned True.
            CheckFidoInsol = True

        Catch ex As Exception
            ' When the error is not rethrown, the function exits with its default result of False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Exit Function
        End Try

	End Function

    ''' <summary>
    ''' Passes each event from the credit-check entity on to this entity's own subscribers; errors
    ''' while doing so go to the usual handler.
    ''' </summary>
    Public Overridable Sub GestisciEventiEntityDcst(ByVal sender As Object, ByRef e As NTSEventArgs)
        Try
            ThrowRemoteEvent(e)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Maps a document type code to an Italian description, ignoring case through ToUpper. Unknown
    ''' codes come back unchanged: "b" gives "DDT emesso", while "K" is not listed and gives "K". A
    ''' Nothing input fails at ToUpper and goes to the error handler.
    ''' </summary>
    Public Overridable Function DesTipork(ByVal strTiporkIn As String) As String
        Dim strDescr As String = strTiporkIn
        ' Preset so that the result is the raw code if the error handler exits before the Select
        ' runs.
        DesTipork = strTiporkIn

        Try
            Select Case strTiporkIn.ToUpper
                Case "A" : strDescr = "Fattura Imm. emessa"
                Case "B" : strDescr = "DDT emesso"
                Case "C" : strDescr = "Corrispettivo emesso"
                Case "E" : strDescr = "Nota di Addeb. emessa"
                Case "F" : strDescr = "Ric.Fiscale Emessa"
                Case "I" : strDescr = "Riemissione Ric.Fiscali"
                Case "J" : strDescr = "Nota Accr. ricevuta"
                Case "L" : strDescr = "Fattura Imm. ricevuta"
                Case "M" : strDescr = "DDT ricevuto"
                Case "N" : strDescr = "Nota Accr. emessa"
                Case "S" : strDescr = "Fatt.Ric.Fisc. Emessa"
                Case "T" : strDescr = "Carico da produzione"
                Case "W" : strDescr = "Nota di prelievo"
                Case "Z" : strDescr = "Bolla di mov. interna"
                Case "R" : strDescr = "Impegno cliente"
                Case "O" : strDescr = "Ordine fornitore"
                Case "H" : strDescr = "Ordine di produzione"
                Case "X" : strDescr = "Impegno Trasferimento"
                Case "Q" : strDescr = "Preventivo"
                Case "#" : strDescr = "Impegno di commessa"
                Case "V" : strDescr = "Impegno cliente aperto"
                Case "$" : strDescr = "Ordine fornitore aperto"
            End Select
            DesTipork = strDescr
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the call can be invoiced. A linked offer or any spare part that is neither
    ''' invoiced nor unloaded stops the process. After that it sets the three ByRef flags and
    ''' returns True only if at least one is True.
    ''' </summary>
    Public Overridable Function TestPreGeneraFattura(ByRef bReso As Boolean, ByRef bAttivit As Boolean, ByRef bRicambi As Boolean) As Boolean
        Dim dsOff As New DataSet
        Dim strTipiAdde() As String
        Dim strSelect As String = ""
        Dim dtTabPecs As New DataTable
        Dim strCosAdFat As String

        Try
            ' GetOfferta fills dsOff; any row in TESTOFF means the call is linked to an offer.
            If oCldGchi.GetOfferta(strDittaCorrente, Me.lCodchia, -1, dsOff) = False Then
                Return False
            End If

            If dsOff.Tables("TESTOFF").Rows.Count > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129675777619775391, "ATTENZIONE: la chiamata (oppure una o più attività previste) sono collegate ad una offerta. Elaborazione interrotta")))
                Return False
            End If

            ' Parts with ri_fatturato 'N' and ri_scamat 'N' block invoicing outright.
            If dsShared.Tables("NNRICAMBI").Select("ri_fatturato = 'N' AND ri_scamat = 'N'").Length > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129675785342656250, "ATTENZIONE: la chiamata contiene dei ricambi NON fatturati e NON scaricati. Elaborazione interrotta")))
                Return False
            End If

            ' The flags are reset only after the two blocking checks, so after an early return
            ' they keep the caller's values.
            bReso = False : bAttivit = False : bRicambi = False

            'bReso - se nella chiamata c'è un articolo reso da parte del cliente
            If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codart")).Trim <> "" And _
                NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_arrmat")) = "S" And _
                NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_restmat")) = "N" Then
                ' Reads only the first NNCHIAM row and needs all three: an article code, op_arrmat
                ' 'S' and op_restmat 'N'.
                bReso = True
            End If

            'bAttivit - se nella chiamata ci sono attività
            If dsShared.Tables("ATTCONSC").Select("ac_fatturato = 'N'").Length > 0 Then
                ' Any activity with ac_fatturato 'N' counts.
                bAttivit = True
            End If

            'bRicambi - se nella chiamata c'è almeno un ricambio con addebito previsto
            If oCldGchi.ValCodiceDb("1", strDittaCorrente, "TABPECS", "N", "", dtTabPecs, "", "", "") = False Then
                ' The TABPECS row is loaded into dtTabPecs, and only its first row is read below.
                Return False
            End If

            ' Base filter: parts not invoiced but unloaded.
            strSelect = "ri_fatturato = 'N' AND ri_scamat = 'S'"

            'Se in tabpecs è invalorizzato il di un addebito standard allora lo devo escludere dalla select
            'in modo da visualizzare all'utente un messaggio, ricambio non addebitato in quanto gratuito.
            If NTSCStr(dtTabPecs.Rows(0).Item("tb_constaddfic")).Replace(";", "").Trim <> "" Then
                ' Restricts the filter to the listed charge types. For tb_constaddfic "A;;B",
                ' blank items are skipped and the filter becomes "... AND ri_tipoadde IN
                ' (CStrSQL(A), CStrSQL(B)) ". The outer test guarantees at least one non-blank
                ' item, so the Substring always removes a real trailing ", ".
                strSelect = strSelect & " AND ri_tipoadde IN ("
                'Trasformo l'eventuale stringa in vettore di stringhe
                strCosAdFat = NTSCStr(dtTabPecs.Rows(0).Item("tb_constaddfic"))
                strTipiAdde = strCosAdFat.Split(";"c)
                For Each strTipoAdde As String In strTipiAdde
                    If strTipoAdde.Trim = "" Then Continue For

                    strSelect = strSelect & CStrSQL(strTipoAdde) & ", "
                Next

                strSelect = strSelect.Substring(0, strSelect.Length - 2) & ") "
            End If
            ' dtTabPecs is emptied once the filter is built; only strSelect is needed from here
            ' on.
            dtTabPecs.Clear()

            ' bRicambi is set when at least one part passes the filter above.
            If dsShared.Tables("NNRICAMBI").Select(strSelect).Length > 0 Then
                bRicambi = True
            End If

            ' Nothing to return, invoice or charge; the message is sent with type MSG_INFO.
            If (bReso = False) And (bAttivit = False) And (bRicambi = False) Then
                ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 129675792020585938, "ATTENZIONE: nella chiamata non risultano ricambi da addebitare, attività da fatturare o articoli da restituire. Elaborazione interrotta")))
                Return False
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Exit Function
        Finally
            ' The Finally clears dsOff on every exit, including the early Returns.
            dsOff.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Looks at each detail row with acd_tiporiga 'O', acd_tipoadde 'R' and a nonzero acd_quantfa;
    ''' its activity in ATTCONSC must have a nonzero ac_idprepag. The first row that breaks this
    ''' raises a message and returns False. If no activity row matches the code at all, the row
    ''' passes.
    ''' </summary>
    Public Overridable Function ControllaAttivitaEPrepagato() As Boolean
        Dim strErr As String = ""

        Dim rowRiga As DataRow
        Try

            For Each rowRiga In dsShared.Tables("ATTCONSCD").Select("acd_tiporiga = 'O' AND acd_tipoadde = 'R' AND acd_quantfa <> 0")
                ' acd_codattc is put into the filter without quotes, as a number: code 12 gives
                ' "ac_codattc = 12 AND ac_idprepag = 0".
                If dsShared.Tables("ATTCONSC").Select("ac_codattc = " & NTSCStr(rowRiga("acd_codattc")) & " AND ac_idprepag = 0").Length > 0 Then
                    strErr = "Attenzione!" & vbCrLf & "L'attività eseguita nr. " & NTSCStr(rowRiga("acd_codattc")) & " ha ore di manodopera a scalare dal prepagato, ma non è stato indicato l'ID del prepagato da cui scalare le ore."
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129781791415234761, strErr)))
                    Return False
                End If
            Next

            ControllaAttivitaEPrepagato = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Exit Function
        End Try
    End Function

    Public Overridable Function ChiamataConRiferimenti(ByVal bDaLead As Boolean) As Boolean
        Dim strTipoDoc As String = "", strInfoCcT As String = ""
        Dim nAnno As Integer = 0, strSerie As String = "", nNum As Integer = 0, nRif As Integer = 0
        Dim strError As String = "", strErrCambiaLead As String = "", strErrCambiaIdCont As String = ""

        Try

            ' The data layer returns a code for the kind of reference found; codes 4 and 5 also
            ' fill the document type, year, series, number and version. Any other value builds no
            ' message.
            Select Case oCldGchi.ChiamataConRiferimenti(strDittaCorrente, Me.lCodchia, dsShared, strTipoDoc, nAnno, strSerie, nNum, nRif)
                Case 1
                    strError = oApp.Tr(Me, 129905327346768551, "Esistono delle attività da svolgere relative alla Chiamata corrente.")
                Case 2
                    strError = oApp.Tr(Me, 129905331915359066, "Esistono delle attività eseguite relative alla Chiamata corrente.")
                Case 3
                    strError = oApp.Tr(Me, 129905332060052122, "Esistono dei ricambi relativi alla Chiamata corrente.")
                Case 4
                    ' Only the text up to the series goes through Tr; the year and version tail is
                    ' added afterwards. For number 15, series "B" and version 2, it gives
                    ' "L'Offerta n°|15|/|B|" followed by " del |…| versione |2|"; a blank series
                    ' drops the "/|B|" part.
                    strError = oApp.Tr(Me, 129905333495087694, "L'Offerta n°|" & nNum.ToString & "|" & IIf(strSerie.Trim <> "", "/|" & strSerie & "|", "").ToString) & _
                                 " del |" & nAnno.ToString & "| versione |" & nRif.ToString & "|" & vbCrLf & "è legata alla Chiamata Corrente."
                Case 5
                    ' A code not listed leaves strInfoCcT empty, so the message shows an empty
                    ' type between the pipes.
                    Select Case strTipoDoc
                        Case "("
                            strInfoCcT = oApp.Tr(Me, 129905348288756754, "Nota di Accerdito Differita Ricevuta")
                        Case "£"
                            strInfoCcT = oApp.Tr(Me, 129905348303990154, "Nota di Accerdito Differita Emessa")
                        Case "A"
                            strInfoCcT = oApp.Tr(Me, 129905348332289124, "Fattura Immediata Emessa")
                        Case "B"
                            strInfoCcT = oApp.Tr(Me, 129905348371144059, "D.D.T. Emesso")
                        Case "C"
                            strInfoCcT = oApp.Tr(Me, 129905348397450969, "Corrispettivo Emesso")
                        Case "D"
                            strInfoCcT = oApp.Tr(Me, 129905348411082909, "Fattura Differita Emessa")
                        Case "E"
                            strInfoCcT = oApp.Tr(Me, 129905348433415464, "Nota di Addebito Emessa")
                        Case "F"
                            strInfoCcT = oApp.Tr(Me, 129905348448512154, "Ricevuta Fiscale Emessa")
                        Case "I"
                            strInfoCcT = oApp.Tr(Me, 129905348481635034, "Riemissione Ricevuta Fiscale")
                        Case "J"
                            strInfoCcT = oApp.Tr(Me, 129905348496214179, "Nota di Accerdito Ricevuta")
                        Case "K"
                            strInfoCcT = oApp.Tr(Me, 129905348510764029, "Fattura Differita Ricevuta")
                        Case "L"
                            strInfoCcT = oApp.Tr(Me, 129905348525450589, "Fattura Immediata Ricevuta")
                        Case "M"
                            strInfoCcT = oApp.Tr(Me, 129905348540361744, "D.D.T. Ricevuto")
                        Case "N"
                            strInfoCcT = oApp.Tr(Me, 129905348556034569, "Nota di Accerdito Emessa")
                        Case "P"
                            strInfoCcT = oApp.Tr(Me, 129905348572840134, "Fattura/Ricevuta Fiscale Differita")
                        Case "S"
                            strInfoCcT = oApp.Tr(Me, 129905348587448574, "Fattura/Ricevuta Fiscale Emessa")
                        Case "T"
                            strInfoCcT = oApp.Tr(Me, 129905348602398789, "Carico da Produzione")
                        Case "U"
                            strInfoCcT = oApp.Tr(Me, 129905348628236979, "Scarico a Produzione")
                        Case "W"
                            strInfoCcT = oApp.Tr(Me, 129905348645247609, "Nota di Prelievo")
                        Case "Z"
                            strInfoCcT = oApp.Tr(Me, 129905348661652809, "Bolla di Movimentazione Interna")

                    End Select
                    strError = oApp.Tr(Me, 129905348783715309, "Il documento di tipo |" & strInfoCcT & "|" & vbCrLf & _
                                 "n°|" & nNum.ToString & "|" & IIf(strSerie.Trim <> "", "/|" & strSerie & "|", "").ToString) & _
                                 " del |" & nAnno.ToString & "|" & vbCrLf & "è legato alla Chiamata Corrente."

            End Select

            ' An empty strError means no reference was found, and the method returns True without
            ' an event.
            If strError.Trim <> "" Then
                ' Coming from a lead change, any reference blocks the change and returns False.
                If bDaLead Then
                    strErrCambiaLead = oApp.Tr(Me, 129905332789787174, "Cambio del codice Lead non possibile.")
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130596596167825364, "Attenzione!" & vbCrLf & strError & vbCrLf & strErrCambiaLead)))
                    Return False
                Else
                    ' Here the reference is only a warning; execution falls through to Return
                    ' True.
                    strErrCambiaIdCont = oApp.Tr(Me, 129905332937449094, "Cambio dell'ID Contratto non si riperquoterà sulle attività/offerte/ordini/documenti già in essere")
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129905324971197941, "Attenzione!" & vbCrLf & strError & vbCrLf & strErrCambiaIdCont)))
                End If
            End If

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
            Exit Function
        End Try
    End Function
End Class
