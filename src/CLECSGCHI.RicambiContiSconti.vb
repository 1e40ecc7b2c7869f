' Validates edits to the ricambi rows of CLECSGCHI while a column change is still pending, before
' the new value is stored. Code columns (contropartita, causale, magazzino, CA conto, centro and
' commessa, linea/famiglia) are checked with oCldGchi.ValCodiceDb against their table for the
' current company. A valid code copies the returned description into the matching xx_ column; an
' unknown code restores the old value and reports a translated message. The flags ri_genimp,
' ri_scamat and ri_fatturato ask a yes/no question before they are cleared, unless
' bInAggiornamentoRicambi is set. The six ri_scontfaN columns hand their work to
' SettaValorefaRicambio.
Option Strict Off
Option Explicit On

Imports System
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Partial Public Class CLECSGCHI
    Inherits CLE__BASE

#Region "Gestione Ricambi: before column update - Inizio"

    '--- Ricambi - inizio area before column update ---------------------------------------------------------------------------------------------------------------

    Overridable Public Sub RicambiBeforeColUpdate_ri_controp(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_controp changed
        ' Receives the description that ValCodiceDb finds; it is copied into xx_controp only when
        ' the lookup succeeds.
        Dim sValDescriz As String = ""
        Try
            ' A proposed code that converts to 0 counts as no contropartita, so there is nothing
            ' to look up. The description is cleared and the value is accepted unchanged.
            If NTSCInt(e.ProposedValue) = 0 Then
                e.Row("xx_controp") = ""
            Else
                ' Looks up the code in TABCOVE for strDittaCorrente. A False result means the code
                ' does not exist for this company.
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABCOVE", "N", sValDescriz, Nothing, "", "", "") Then
                    ' Inside a before-update handler the row still holds the old value. Copying it
                    ' back into ProposedValue cancels the edit, so the column keeps what it had.
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ' Sends a translated error to the caller as a remote event with an empty type.
                    ' The text id is passed with the default Italian text.
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479537395253170, "Contropartita inesistente")))
                Else
                    e.Row("xx_controp") = sValDescriz
                End If
            End If
        Catch ex As Exception
            ' GestErrorCallThrow decides how failures are reported. When it returns True the error
            ' is rethrown as an NTSException; otherwise the formatted error is raised as a remote
            ' event.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Works like the contropartita check, except that a zero causale is stored as the string "0"
    ''' rather than left as proposed.
    ''' </summary>
    Overridable Public Sub RicambiBeforeColUpdate_ri_causale(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_causale changed
        Dim sValDescriz As String = ""
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                ' Normalizes every value that converts to 0 (for example "00") to "0", so the
                ' column holds one canonical empty causale.
                e.ProposedValue = "0"
                e.Row("xx_causale") = ""
            Else
                ' Looks up the causale in TABCAUM. On failure the old value is restored and the
                ' handler exits without touching xx_causale.
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABCAUM", "N", sValDescriz, Nothing, "", "", "") Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479538075582070, "Causale inesistente")))
                    Exit Sub
                Else
                    e.Row("xx_causale") = sValDescriz
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Validates the warehouse code against TABMAGA and keeps xx_codmaga in step with it.
    ''' </summary>
    Overridable Public Sub RicambiBeforeColUpdate_ri_codmaga(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_codmaga changed
        Dim sValDescriz As String = ""
        Try
            ' A zero warehouse clears the description and leaves the proposed value as typed.
            If NTSCInt(e.ProposedValue) = 0 Then
                e.Row("xx_codmaga") = ""
            Else
                ' An unknown warehouse restores the previous value, so xx_codmaga keeps the
                ' description that matches that value.
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABMAGA", "N", sValDescriz, Nothing, "", "", "") Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479538789265010, "Magazzino inesistente")))
                Else
                    e.Row("xx_codmaga") = sValDescriz
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Validates the CA account against ANAGCA. Like the causale, a zero account is normalized to
    ''' the string "0".
    ''' </summary>
    Overridable Public Sub RicambiBeforeColUpdate_ri_contoca(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on conto CA changed
        Dim sValDescriz As String = ""
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = "0"
                e.Row("xx_contoca") = ""
            Else
                ' On a failed lookup the old account is restored and xx_contoca is left as it was.
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ANAGCA", "N", sValDescriz, Nothing, "", "", "") Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479540381063191, "Conto CA inesistente")))
                    Exit Sub
                Else
                    e.Row("xx_contoca") = sValDescriz
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Validates the CA centre against TABCENA. A zero centre is accepted as proposed, with no "0"
    ''' normalization.
    ''' </summary>
    Overridable Public Sub RicambiBeforeColUpdate_ri_codcena(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on centro CA changed
        Dim sValDescriz As String = ""
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.Row("xx_codcena") = ""
            Else
                ' On a failed lookup the previous centre is restored and the description is left
                ' untouched.
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABCENA", "N", sValDescriz, Nothing, "", "", "") Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479540381063192, "Centro CA inesistente")))
                    Exit Sub
                Else
                    e.Row("xx_codcena") = sValDescriz
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Linea/famiglia is the only string-coded field here. Emptiness is tested with NTSCStr instead
    ''' of NTSCInt, and ValCodiceDb gets "S" as its fourth argument where the numeric codes pass
    ''' "N".
    ''' </summary>
    Overridable Public Sub RicambiBeforeColUpdate_ri_codcfam(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_codcfam changed
        Dim sValDescriz As String = ""
        Try
            ' An empty string clears xx_codcfam. A code such as "0" is not treated as empty here
            ' and goes on to the TABCFAM lookup.
            If NTSCStr(e.ProposedValue) = "" Then
                e.Row("xx_codcfam") = ""
            Else
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABCFAM", "S", sValDescriz, Nothing, "", "", "") Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479540381063193, "Linea/famiglia inesistente")))
                Else
                    e.Row("xx_codcfam") = sValDescriz
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Validates the CA commessa against COMMESS and fills xx_commeca with its description.
    ''' </summary>
    Overridable Public Sub RicambiBeforeColUpdate_ri_commeca(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on commessa CA changed
        Dim sValDescriz As String = ""
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.Row("xx_commeca") = ""
            Else
                ' An unknown commessa restores the old value. A valid one replaces the
                ' description.
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "COMMESS", "N", sValDescriz, Nothing, "", "", "") Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479540381063190, "Commessa inesistente")))
                Else
                    e.Row("xx_commeca") = sValDescriz
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation before a ricambio is detached from its linked commitment by setting
    ''' ri_genimp to N.
    ''' </summary>
    Overridable Public Sub RicambiBeforeColUpdate_ri_genimp(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_genimp changed
        Dim sMsg As String = ""
        Dim MsgEventArgs As NTSEventArgs = Nothing
        Try
            ' Only a change to "N" is checked; setting the flag to any other value passes through
            ' without a question.
            If e.ProposedValue.ToString = "N" Then
                ' The warning appears only when three conditions hold: the flag is currently "S",
                ' a commitment number ri_monumord is present, and the change does not come from
                ' the bulk update marked by bInAggiornamentoRicambi.
                If NTSCStr(e.Row("ri_genimp")) = "S" AndAlso NTSCInt(e.Row("ri_monumord")) <> 0 AndAlso Not bInAggiornamentoRicambi Then
                    ' Builds the message from the linked commitment's keys. A serie is appended
                    ' after a slash only when it is not blank: number 15 with serie "A" shows
                    ' "15/A", and a blank serie shows just "15".
                    sMsg = "Attenzione!" & vbNewLine & "Il ricambio è stato scollegato dall'Impegno relativo" & vbNewLine & _
                            "(Impegno di Commessa N°|" & NTSCStr(e.Row("RI_MONUMORD")) & NTSCStr(IIf(Trim(NTSCStr(e.Row("RI_MOSERIE"))) = "", "", "/" & NTSCStr(e.Row("RI_MOSERIE")))) & _
                            "| del |" & NTSCStr(e.Row("RI_MOANNO")) & "| riga |" & NTSCStr(e.Row("RI_MORIGA")) & _
                            "|)." & vbNewLine & "Occorre, per coerenza, intervenire manualmente in modifica di suddetto Impegno." & vbNewLine & "Confermare l'operazione di scollegamento?"
                    ' A MSG_YESNO event lets the caller answer. The answer is read back from
                    ' RetValue on the same object after ThrowRemoteEvent returns.
                    MsgEventArgs = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129479550647561390, sMsg))
                    ThrowRemoteEvent(MsgEventArgs)
                    ' Only an explicit "NO" cancels by restoring the current value. Any other
                    ' answer lets ri_genimp become "N".
                    If MsgEventArgs.RetValue = "NO" Then
                        e.ProposedValue = e.Row(e.Column.ColumnName)
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Asks for confirmation before a ricambio is detached from its unloading document by setting
    ''' ri_scamat to N.
    ''' </summary>
    Overridable Public Sub RicambiBeforeColUpdate_ri_scamat(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_scamat changed
        Dim sMsg As String = ""
        Dim MsgEventArgs As NTSEventArgs = Nothing
        Try
            ' Here the document-number and bulk-update tests sit in the outer condition. The
            ' current-flag test is nested inside, which is the reverse of the ri_genimp handler.
            If e.ProposedValue.ToString = "N" And NTSCInt(e.Row("ri_mmnumdoc")) <> 0 AndAlso Not bInAggiornamentoRicambi Then
                ' The question is asked only when the flag really changes from "S"; an "N" to "N"
                ' assignment does nothing.
                If NTSCStr(e.Row("ri_scamat")) = "S" Then
                    ' DesTipork turns ri_mmtipork into the document type text shown before the
                    ' number. The number gets "/serie" only when ri_mmserie is not blank.
                    sMsg = "Attenzione!" & vbNewLine & "Il ricambio è stato scollegato dal documento di scarico relativo" & vbNewLine & "(|" & _
                            DesTipork(NTSCStr(e.Row("ri_mmtipork"))) & "| N°|" & NTSCStr(e.Row("ri_mmnumdoc")) & NTSCStr(IIf(Trim(NTSCStr(e.Row("ri_mmserie"))) = "", "", "/" & NTSCStr(e.Row("ri_mmserie")))) & _
                            "| del |" & NTSCStr(e.Row("ri_mmanno")) & "| riga |" & NTSCStr(e.Row("ri_mmriga")) & _
                            "|)." & vbNewLine & "Occorre, per coerenza, intervenire manualmente in modifica di suddetto documento." & vbNewLine & "Confermare l'operazione di scollegamento?"
                    MsgEventArgs = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129479557682302490, sMsg))
                    ThrowRemoteEvent(MsgEventArgs)
                    ' A "NO" answer restores the old flag, so the link to the document stays
                    ' recorded on the row.
                    If MsgEventArgs.RetValue = "NO" Then
                        e.ProposedValue = e.Row(e.Column.ColumnName)
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Warns before the invoiced flag is cleared. Unlike the two link flags, no document number is
    ''' required; only the S to N change and bInAggiornamentoRicambi matter.
    ''' </summary>
    Overridable Public Sub RicambiBeforeColUpdate_ri_fatturato(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_fatturato changed
        Dim sMsg As String = ""
        Dim MsgEventArgs As NTSEventArgs = Nothing
        Try
            If e.ProposedValue.ToString = "N" Then
                ' Warns only when the stored value is "S" and no bulk update is running. Clearing
                ' an already-"N" flag asks nothing.
                If NTSCStr(e.Row("ri_fatturato")) = "S" AndAlso Not bInAggiornamentoRicambi Then
                    sMsg = "Attenzione!" & vbNewLine & "E' stato modificato il flag 'Fatturato'." & vbNewLine & _
                            "Questo intervento potrebbe dare origine ad una doppia fatturazione della riga di ricambio oppure a nessuna fatturazione." & vbNewLine & _
                            "Confermare l'operazione di modifica?"
                    MsgEventArgs = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129479562461281810, sMsg))
                    ThrowRemoteEvent(MsgEventArgs)
                    ' A "NO" answer keeps the flag at "S". Any other answer accepts the change to
                    ' "N".
                    If MsgEventArgs.RetValue = "NO" Then
                        e.ProposedValue = e.Row(e.Column.ColumnName)
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' All six discount handlers share the same body and differ only in the index they pass. The
    ''' trailing comment names the related ri_scontNe column.
    ''' </summary>
    Overridable Public Sub RicambiBeforeColUpdate_ri_scontfa1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_scontfa1 changed
        Try                                                                                                                      '         (ri_scont1e)
            ' Passes the event so the shared routine can read or change the proposed value. Index
            ' 1 tells it which of the six discounts changed.
            SettaValorefaRicambio(e, 1)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Overridable Public Sub RicambiBeforeColUpdate_ri_scontfa2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_scontfa2 changed
        Try                                                                                                                      '        (ri_scont2e)
            ' Index 2 selects the second discount for the shared value calculation.
            SettaValorefaRicambio(e, 2)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Overridable Public Sub RicambiBeforeColUpdate_ri_scontfa3(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_scontfa3 changed
        Try                                                                                                                      '        (ri_scont3e)
            ' Index 3 selects the third discount. Errors raised inside the shared routine are
            ' caught here and reported like those of the other handlers.
            SettaValorefaRicambio(e, 3)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Overridable Public Sub RicambiBeforeColUpdate_ri_scontfa4(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_scontfa4 changed
        Try                                                                                                                      '        (ri_scont4e)
            ' Index 4 selects the fourth discount.
            SettaValorefaRicambio(e, 4)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Overridable Public Sub RicambiBeforeColUpdate_ri_scontfa5(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_scontfa5 changed
        Try                                                                                                                      '        (ri_scont5e)
            ' Index 5 selects the fifth discount.
            SettaValorefaRicambio(e, 5)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Overridable Public Sub RicambiBeforeColUpdate_ri_scontfa6(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) '*** Test on ri_scontfa6 changed
        Try                                                                                                                      '        (ri_scont6e)
            ' Index 6 selects the sixth and last discount; the indices handled here run from 1 to
            ' 6.
            SettaValorefaRicambio(e, 6)
        Catch ex As Exception
            ' As in every handler, reporting depends on GestErrorCallThrow: the error is either
            ' rethrown as an NTSException or sent as a remote event, never both.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    '--- Ricambi - fine area before column update -----------------------------------------------------------------------------------------------------------------

#End Region

End Class
