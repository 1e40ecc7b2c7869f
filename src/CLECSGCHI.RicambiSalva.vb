' Validates and commits the in-memory spare-part rows held in the shared dataset's RICAMBI table.
' RicambiTestPreSalva checks each added or modified row for required codes and for a valid
' quantity. On edited rows that already feed cost or revenue documents, it also asks the user,
' through a remote event, to confirm. RicambiSalva runs that check unless it is deleting, then
' accepts the table's pending changes. RicambiRipristina undoes one row, and GetOfferta hands the
' loading of an offer to oCldGchi.
Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_OMNIS
Imports System.Data.SqlClient

Partial Public Class CLECSGCHI
	Inherits CLE__BASE

#Region " Dichiarazione Variabili "

#End Region

#Region " Metodi per la programmazione dei tab Comunicazioni "

	''' <summary>
	''' Returns True only when every pending row passes. It stops at the first failing row,
	''' reporting the reason as a remote event, or when the user answers NO to a confirmation.
	''' </summary>
	Public Overridable Function RicambiTestPreSalva() As Boolean

        Dim Arrdrwrt() As DataRow
        Dim Arrdrwat() As DataRow

        Dim Tblrt As DataTable

        Dim e As NTSEventArgs
        Dim i As Integer = 0

        Tblrt = New DataTable

        Arrdrwat = Nothing
        e = Nothing
        Try
            ' Only added rows and the current version of modified rows are taken, so deleted and
            ' unchanged rows are never validated.
            Arrdrwrt = dsShared.Tables("RICAMBI").Select(Nothing, Nothing, DataViewRowState.Added Or DataViewRowState.ModifiedCurrent)
            For i = 0 To Arrdrwrt.Length - 1
                ' Trimming makes a code of only spaces count as missing, the same as an empty one.
                If NTSCStr(Arrdrwrt(i).Item("ri_codart")).Trim = "" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129665319789560547, "Articolo ricambio obbligatorio.")))
                    Return False
                End If
                ' NTSCInt turns an empty or null value into 0, which is treated as missing here
                ' and in the next two checks.
                If NTSCInt(Arrdrwrt(i).Item("ri_codiva")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129665320316201172, "Codice IVA sulla riga del ricambio obbligatorio.")))
                    Return False
                End If
                If NTSCInt(Arrdrwrt(i).Item("ri_controp")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129665320856035156, "Codice Contropartita sulla riga del ricambio obbligatorio.")))
                    Return False
                End If
                If NTSCInt(Arrdrwrt(i).Item("ri_codmaga")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129665320845000000, "Codice Magazzino sulla riga del ricambio obbligatorio.")))
                    Return False
                End If

                ' Looks up the article in ARTICO for the current company, filling Tblrt. Its first
                ' row is then read for the serial-number flag.
                oCldGchi.ValCodiceDb(NTSCStr(Arrdrwrt(i).Item("ri_codart")), strDittaCorrente, "ARTICO",
                                    "S", "", Tblrt, "", "", "")

                ' For an article with ar_gestmatr "S", a quantity of 0 or 1 passes, while 2 or 0.5
                ' is rejected.
                If NTSCStr(Tblrt.Rows(0).Item("ar_gestmatr")) = "S" And
                    NTSCDec(Arrdrwrt(i).Item("ri_quant")) <> 1 And
                    NTSCDec(Arrdrwrt(i).Item("ri_quant")) <> 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129665322292099609, "Attenzione!" & vbNewLine & "L'articolo è gestito a matricole, pertanto la quantità da addebitare deve essere 1 o 0.")))
                    Return False
                End If

                Arrdrwat = dsShared.Tables("ATTPREVC").Select("ap_codattp = " & Arrdrwrt(i).Item("ri_codattp").ToString)

                ' Only modified rows have an Original version to compare against, so added rows
                ' skip both confirmation checks.
                If Arrdrwrt(i).RowState = DataRowState.Modified Then

                    ' Cost-side fields are compared with their original values. The prompt appears
                    ' only if the row has already produced a commitment (ri_genimp "S" with a
                    ' nonzero ri_monumord) or a warehouse unload (ri_scamat "S" with a nonzero
                    ' ri_mmnumdoc). For example, changing ri_quant from 3 to 4 on such a row asks
                    ' for confirmation.
                    If ((NTSCDec(Arrdrwrt(i).Item("ri_quant")) <> NTSCDec(Arrdrwrt(i).Item("ri_quant", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_prezzo")) <> NTSCDec(Arrdrwrt(i).Item("ri_prezzo", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_valore")) <> NTSCDec(Arrdrwrt(i).Item("ri_valore", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_contoca")) <> NTSCDec(Arrdrwrt(i).Item("ri_contoca", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_contropco")) <> NTSCDec(Arrdrwrt(i).Item("ri_contropco", DataRowVersion.Original)))) And
                        ((NTSCStr(Arrdrwrt(i).Item("ri_genimp")) = "S" And NTSCInt(Arrdrwrt(i).Item("ri_monumord")) <> 0) Or
                         (NTSCStr(Arrdrwrt(i).Item("ri_scamat")) = "S" And NTSCInt(Arrdrwrt(i).Item("ri_mmnumdoc")) <> 0)) Then

                        ' With MSG_NOYES, the receiver of the event writes the answer into
                        ' RetValue. Only "NO" aborts, so any other reply lets the save continue.
                        e = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 129665329718994141, "Attenzione!" & vbNewLine & _
                                       "Sono stati modificati uno o più campi" & vbNewLine & _
                                       "('Quantità'/'Prezzo'/'Valore'/'Conto CA'/Contropartita scarico CA DC)" & vbNewLine & _
                                       "che interessano la gestione dei costi per Impegni/Scarichi di magazzino." & vbNewLine & _
                                       "Occorre, per coerenza, intervenire manualmente, in modifica, di suddetti Impegni/Scarichi di magazzino." & vbNewLine & _
                                       "Confermare l'operazione di modifica?"))
                        ThrowRemoteEvent(e)
                        If e.RetValue = "NO" Then
                            Return False
                        End If
                    End If

                    ' Revenue-side fields, including the six invoice discounts, trigger a prompt
                    ' only when the row is already invoiced or confirmed.
                    If ((NTSCDec(Arrdrwrt(i).Item("ri_quantfa")) <> NTSCDec(Arrdrwrt(i).Item("ri_quantfa", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_prezzofa")) <> NTSCDec(Arrdrwrt(i).Item("ri_prezzofa", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_valorefa")) <> NTSCDec(Arrdrwrt(i).Item("ri_valorefa", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_controp")) <> NTSCDec(Arrdrwrt(i).Item("ri_controp", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_scontfa1")) <> NTSCDec(Arrdrwrt(i).Item("ri_scontfa1", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_scontfa2")) <> NTSCDec(Arrdrwrt(i).Item("ri_scontfa2", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_scontfa3")) <> NTSCDec(Arrdrwrt(i).Item("ri_scontfa3", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_scontfa4")) <> NTSCDec(Arrdrwrt(i).Item("ri_scontfa4", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_scontfa5")) <> NTSCDec(Arrdrwrt(i).Item("ri_scontfa5", DataRowVersion.Original))) Or
                        (NTSCDec(Arrdrwrt(i).Item("ri_scontfa6")) <> NTSCDec(Arrdrwrt(i).Item("ri_scontfa6", DataRowVersion.Original)))) And
                        (NTSCStr(Arrdrwrt(i).Item("ri_fatturato")) = "S" Or NTSCStr(Arrdrwrt(i).Item("ri_conferm")) = "S") Then

                        e = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 129665334014707031, "Attenzione!" & vbNewLine & _
                                       "Sono stati modificati uno o più campi" & vbNewLine & _
                                       "('Quantità fatturazione'/'Prezzo fatturazione'/'Valore fatturazione'/'Sconti fatturazione'/'Contropartita')" & vbNewLine & _
                                       "che interessano la gestione dei ricavi per Emessa Offerta/Fatturazione Chiamata eseguita." & vbNewLine & _
                                       "Occorre, per coerenza, intervenire manualmente, in modifica, di suddetti Documenti." & vbNewLine & _
                                       "Confermare l'operazione di modifica?"))
                        ThrowRemoteEvent(e)
                        If e.RetValue = "NO" Then
                            Return False
                        End If
                    End If

                    ' The first ATTIVIT row gets the current user and time once for each modified
                    ' row that passes the prompts. The values are the same each time, so the
                    ' effect is one stamp.
                    With dsShared.Tables("ATTIVIT").Rows(0)
                        .Item("ap_opnome") = oApp.User.Nome
                        .Item("ap_ultagg") = Now
                    End With

                End If
            Next

            ' This point is reached only after every pending row has passed without an early
            ' Return False.
            RicambiTestPreSalva = True

        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error goes to the caller as an NTSException
            ' or is reported as an event with a False result.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me,, oApp.InfoError, , False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me,, oApp.InfoError, , False)))
                RicambiTestPreSalva = False
            End If
        Finally
            ' Clears the lookup table's rows whether validation succeeded, failed or threw.
            Tblrt.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Saves the spare-part changes. bDelete True skips validation, so a deletion is accepted even
    ''' if other pending rows would fail the checks.
    ''' </summary>
    Public Overridable Function RicambiSalva(bDelete As Boolean) As Boolean


        Try

            If Not bDelete Then
                If Not RicambiTestPreSalva() Then
                    Return False
                End If
            End If

            ' AcceptChanges marks added and modified rows unchanged and removes deleted ones.
            ' After this, a further RicambiTestPreSalva finds nothing pending, and
            ' RicambiRipristina can no longer restore earlier values.
            dsShared.Tables("RICAMBI").AcceptChanges()

            ' If an error is reported as an event instead of thrown, this line is skipped and the
            ' function returns its default False.
            RicambiSalva = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me,, oApp.InfoError, , False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me,, oApp.InfoError, , False)))
            End If
        End Try

    End Function

    ''' <summary>
    ''' nRow is a position within the rows that match strFilter, not within the whole table.
    ''' RejectChanges restores that row's original values. Any error, such as an index out of range,
    ''' is swallowed and the function returns False.
    ''' </summary>
    Public Overridable Function RicambiRipristina(nRow As Integer, strFilter As String) As Boolean
        Try
            dsShared.Tables("RICAMBI").Select(strFilter)(nRow).RejectChanges()
            Return True
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Passes the current company, the call code held in lCodchia and the given lCodattp to the
    ''' data layer, which fills ds. It returns True if no exception occurs.
    ''' </summary>
    Public Overridable Function GetOfferta(lCodattp As Integer, ByRef ds As DataSet) As Boolean
        Try
            oCldGchi.GetOfferta(strDittaCorrente, lCodchia, lCodattp, ds)
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me,, oApp.InfoError, , False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me,, oApp.InfoError, , False)))
            End If
        End Try
    End Function

#End Region

End Class
