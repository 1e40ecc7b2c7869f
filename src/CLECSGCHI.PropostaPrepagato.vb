' Proposes a prepaid ID for a call row when one of its columns changes, and writes the accepted ID
' into the row's op_idprepag field. It reads the account and destination from the first NNCHIAM
' row in dsShared and asks oCldGchi for that account's prepaid records. For each record it asks
' again for the amount already consumed. The first record with a positive residual is proposed,
' and the user confirms it through MSG_YESNO remote events. The shared flag bGiaChiestoIDPrepag
' stops the proposal from being offered more than once.
Imports SytaVan.CLN__STD
Imports SytaVan.CLN__APP
Imports SytaVan.CLDTABEL

Partial Public Class CLECSGCHI
    Inherits CLE__BASE

    ''' <summary>
    ''' Returns True when the proposal step runs to its end, and False when it stops early.
    ''' </summary>
    Public Overridable Function PropostaPrepagato(ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim nOreRichieste As Decimal
        Dim lConto As Integer
        Dim bTrovatoAltriPrepagati As Boolean
        Dim nNuovoPrep As Integer
        Dim dsLeggiP As DataSet = Nothing
        Dim dsA As DataSet = Nothing
        Dim NewEvent As NTSEventArgs = Nothing
        Dim i As Integer
        Dim lCoddest As Integer
        Dim cApp As String = ""

        Try
            If bGiaChiestoIDPrepag Then
                Return False
            End If
            ' No proposal is made for rows without a lead, rows that already carry a prepaid ID,
            ' or rows with status C or Z.
            If NTSCInt(e.Row.Item("op_codlead")) = 0 Or NTSCInt(e.Row.Item("op_idprepag")) <> 0 Or NTSCStr(e.Row.Item("op_status")) = "C" Or NTSCStr(e.Row.Item("op_status")) = "Z" Then
                Return False
            End If
            lConto = 0
            lCoddest = 0

            lConto = NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_conto"))
            lCoddest = NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_coddest"))

            ' Without an account, no prepaid records can be looked up.
            If lConto = 0 Then
                Return False
            End If
            nNuovoPrep = 0
            bTrovatoAltriPrepagati = False
            oCldGchi.PropostaPrepagato(strDittaCorrente, lConto, NTSCStr(e.Row.Item("op_datchia")), bConsideraCoddestPerPrepag, lCoddest, dsLeggiP)

            For i = 0 To dsLeggiP.Tables("NNPREPAG").Rows.Count - 1
                nOreRichieste = 0

                Dim nValoreRichiesto As Decimal = 0

                oCldGchi.PropostaPrepagato2(strDittaCorrente, NTSCStr(dsLeggiP.Tables("NNPREPAG").Rows(i).Item("nnp_numprep")), dsA)

                ' Records with nnp_fattantic "T" are measured in value, comparing SommaValore with
                ' nnp_valtick. All other records are measured in hours, comparing SommaOre with
                ' nnp_qtaore. An empty sum leaves the consumed amount at zero.
                If NTSCStr(dsLeggiP.Tables("NNPREPAG").Rows(i).Item("nnp_fattantic")) = "T" Then
                    If Not NTSCStr(dsA.Tables("ATTCONSCD").Rows(0).Item("SommaValore")) = "" Then
                        nValoreRichiesto = NTSCDec(dsA.Tables("ATTCONSCD").Rows(0).Item("SommaValore"))
                    End If
                Else
                    If Not NTSCStr(dsA.Tables("ATTCONSCD").Rows(0).Item("SommaOre")) = "" Then
                        nOreRichieste = NTSCDec(dsA.Tables("ATTCONSCD").Rows(0).Item("SommaOre"))
                    End If
                End If

                ' Only records with something left qualify. For example, nnp_qtaore 10 with
                ' SommaOre 7 leaves 3 and qualifies, while SommaOre 10 leaves 0 and is skipped.
                If (NTSCStr(dsLeggiP.Tables("NNPREPAG").Rows(i).Item("nnp_fattantic")) <> "T" And NTSCDec(dsLeggiP.Tables("NNPREPAG").Rows(i).Item("nnp_qtaore")) - nOreRichieste > 0) _
                    Or (NTSCStr(dsLeggiP.Tables("NNPREPAG").Rows(i).Item("nnp_fattantic")) = "T" And NTSCDec(dsLeggiP.Tables("NNPREPAG").Rows(i).Item("nnp_valtick")) - nValoreRichiesto > 0) Then

                    ' For a suspended record, any answer other than YES ends the whole method
                    ' without a proposal, even if later records would qualify.
                    If NTSCStr(dsLeggiP.Tables("NNPREPAG").Rows(i).Item("nnp_assbloc")) = "S" Then
                        cApp = "Attenzione!" & vbCrLf & "L'ID prepagato '|" & NTSCStr(dsLeggiP.Tables("NNPREPAG").Rows(i).Item("nnp_numprep")) & "|' è stato sospeso." & vbCrLf & _
                                    "Confermare ugualmente l'inserimento dell'ID prepagato?"
                        NewEvent = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129503819476172255, cApp))
                        Me.ThrowRemoteEvent(NewEvent)
                        If NewEvent.RetValue <> "YES" Then
                            Return False
                        End If
                    End If

                    ' The first qualifying record is the one proposed. Any later qualifying record
                    ' only sets the flag that selects the warning text.
                    If nNuovoPrep = 0 Then
                        nNuovoPrep = NTSCInt(dsLeggiP.Tables("NNPREPAG").Rows(i).Item("nnp_numprep"))
                    Else
                        bTrovatoAltriPrepagati = True
                    End If
                End If
            Next

            If nNuovoPrep <> 0 Then
                ' The flag is set before the events are raised, so a nested call made while they
                ' run returns at the first check.
                bGiaChiestoIDPrepag = True
                NewEvent = New NTSEventArgs("NUOVOPREP:" & nNuovoPrep, "")
                Me.ThrowRemoteEvent(NewEvent)
                If Not bTrovatoAltriPrepagati Then
                    cApp = "Confermare l'ID prepagato proposto?"
                Else
                    cApp = "Attenzione!" & vbCrLf & "Esistono più prepagati relativi al conto associato al Lead corrente." & vbCrLf & _
                        "Confermare il primo ID prepagato ('|" & nNuovoPrep & "|') trovato?"
                End If
                NewEvent = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129503819435585735, cApp))
                Me.ThrowRemoteEvent(NewEvent)
                ' Only an explicit NO clears the ID. Any other answer assigns the proposed number.
                If NewEvent.RetValue = "NO" Then
                    e.Row.Item("op_idprepag") = 0
                Else
                    e.Row.Item("op_idprepag") = nNuovoPrep
                End If
                bGiaChiestoIDPrepag = True
            End If

            Return True
        Catch ex As Exception
            ' imposto il tipo di gestione errore----------------------------'
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ' When the error is not thrown, it is reported as a remote event and the function
                ' ends without an explicit return, so it yields False.
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

End Class
