' Handles column-change events for an activity header row (ATTIVIT row 0) and its detail rows
' (ATTIVITD), all held in the shared data set dsShared. When ap_flevas goes from "C" to "S", a
' number is taken through oCldGchi and the ap_ values are copied into the matching ac_ and acd_
' columns, with RICAMBI rows stamped with the same number. Going back from "S" to "C" asks the
' user first, then deletes the matching ATTCONSC and ATTCONSCD rows and zeroes those copies.
' Detail edits pass through AttivitdBeforeColUpdate and then AttivitdAfterColUpdate, which share
' strPrevCelValue so an unchanged value skips the after-update work. Both handlers dispatch by
' reflection to per-column methods such as the apd_ validators further down.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Collections.Generic
imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD


Partial Public Class CLECSGCHI
	Inherits CLE__BASE
	
    ''' <summary>
    ''' Reacts only to the two value pairs tested below; any other change of ap_flevas passes
    ''' through untouched.
    ''' </summary>
    Public Overridable Sub AttivitBeforeColUpdate_ap_flevas(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow
        Dim dtrCons As DataRow
        Dim k As Integer = 0
        Dim iAttcons As Integer = 0
        Dim MyEvent As NTSEventArgs = Nothing
        Try
            ' Only the C-to-S transition copies and links the spare parts.
            If NTSCStr(e.ProposedValue) = "S" And NTSCStr(e.Row("ap_flevas")) = "C" Then
                ' The number is read with LegNuma and then handed to AggNuma, and AggNuma's return
                ' value becomes iAttcons. That value is written to the header row, every detail
                ' row and every RICAMBI row.
                iAttcons = oCldGchi.LegNuma(strDittaCorrente, "C5", " ", 0, True)
                iAttcons = oCldGchi.AggNuma(strDittaCorrente, "C5", " ", 0, iAttcons, True, True, "", Nothing)
                ' Only row 0 is used, both here and in NNCHIAM, so one header row and one call row
                ' must already be loaded.
                With dsShared.Tables("ATTIVIT").Rows(0)
                    .Item("ac_codlead") = NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codlead"))
                    .Item("ac_codchia") = NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codchia"))
                    .Item("ac_codattc") = iAttcons
                    .Item("ac_dataesec") = Now().ToShortDateString
                    ' Builds "hh,mm" by zero-padding and keeping two characters, so 9:05 gives
                    ' Right("009",2) & "," & Right("005",2) = "09,05". This matches the "00,00"
                    ' written when the completion is undone.
                    .Item("xx_oraesec") = Right("00" & NTSCStr(Hour(Now())), 2) & "," & Right("00" & NTSCStr(Minute(Now())), 2)
                    .Item("ac_codattp") = .Item("ap_codattp")
                    .Item("xx_accodattp") = NTSCStr(.Item("ap_oggetto"))
                    .Item("ac_codtchi") = NTSCStr(.Item("ap_codtchi"))
                    .Item("ac_oggetto") = NTSCStr(.Item("ap_oggetto"))
                    .Item("ac_codtaco") = NTSCStr(.Item("ap_codtaco"))
                    .Item("ac_salcon") = "S"
                    .Item("ac_commeca") = .Item("ap_commeca")
                    .Item("ac_paprogr") = 0
                    .Item("ac_codcrac") = .Item("ap_codcrac")
                    .Item("ac_codlavo") = 0
                    .Item("ac_opinc") = .Item("ap_opinc")
                    .Item("ac_opinc1") = .Item("ap_opinc1")
                    .Item("ac_opinc2") = .Item("ap_opinc2")
                    .Item("ac_opinc3") = .Item("ap_opinc3")
                    .Item("ac_opinc4") = .Item("ap_opinc4")
                    .Item("ac_opinc5") = .Item("ap_opinc5")
                    .Item("ac_opinc6") = .Item("ap_opinc6")
                    .Item("ac_opinc7") = .Item("ap_opinc7")
                    .Item("ac_opinc8") = .Item("ap_opinc8")
                    .Item("ac_codcena") = .Item("ap_codcena")
                    .Item("ac_contoca") = .Item("ap_contoca")
                    .Item("ac_quant") = .Item("ap_quant")
                    .Item("ac_prezzo") = .Item("ap_prezzo")
                    .Item("ac_valore") = .Item("ap_valore")
                    .Item("ac_quantfa") = .Item("ap_quantfa")
                    .Item("ac_prezzofa") = .Item("ap_prezzofa")
                    .Item("ac_valorefa") = .Item("ap_valorefa")
                    .Item("ac_ultagg") = DateTime.Now
                    .Item("ac_opnome") = oApp.User.Nome
                    .Item("ac_libint1") = .Item("ap_libint1")
                    .Item("ac_libstr1") = .Item("ap_libstr1")
                    .Item("ac_idprepag") = .Item("ap_idprepag")
                    .Item("ac_codart") = .Item("ap_codart")
                    .Item("ac_codcfam") = .Item("ap_codcfam")
                    .Item("ac_unmis") = .Item("ap_unmis")

                    .Item("ac_unmisfa") = .Item("ap_unmisfa")
                    .Item("ac_luogo") = .Item("ap_luogo")
                End With
                dsShared.Tables("ATTCONSC").AcceptChanges()
                ' Each detail row receives its acd_ copy. Both acd_riga and acd_rigap take
                ' apd_riga, and acd_codattp comes from the header row.
                For Each r In dsShared.Tables("ATTIVITD").Rows
                    r.Item("acd_codattc") = iAttcons
                    r.Item("acd_riga") = r.Item("apd_riga")
                    r.Item("acd_codattp") = dsShared.Tables("ATTIVIT").Rows(0).Item("ap_codattp")

                    r.Item("acd_rigap") = r.Item("apd_riga")

                    r.Item("acd_paprogr") = 0
                    r.Item("acd_tiporiga") = r.Item("apd_tiporiga")
                    r.Item("acd_quant") = r.Item("apd_quant")
                    r.Item("acd_prezzo") = r.Item("apd_prezzo")
                    r.Item("acd_valore") = r.Item("apd_valore")
                    r.Item("acd_tipoadde") = r.Item("apd_tipoadde")
                    r.Item("acd_quantfa") = r.Item("apd_quantfa")
                    r.Item("acd_prezzofa") = r.Item("apd_prezzofa")
                    r.Item("acd_valorefa") = r.Item("apd_valorefa")
                    r.Item("xxx_quant") = r.Item("xx_quant")
                    r.Item("xxx_quantfa") = r.Item("xx_quantfa")
                    r.Item("acd_codcfam") = r.Item("apd_codcfam")
                    r.Item("acd_codart") = r.Item("apd_codart")
                    r.Item("acd_contoca") = r.Item("apd_contoca")
                    ' AcceptChanges sets the row's state to Unchanged, so these copied values are
                    ' not reported as pending edits of the row.
                    r.AcceptChanges()
                Next
                ' The spare parts are linked to the completed activity.
                For k = 0 To dsShared.Tables("RICAMBI").Rows.Count - 1
                    ' Walks by index and overwrites ri_codattc on every row, including rows that
                    ' were linked before.
                    dsShared.Tables("RICAMBI").Rows(k).Item("ri_codattc") = iAttcons
                Next
                dsShared.Tables("RICAMBI").AcceptChanges()
            End If

            ' Reverse transition, from "S" back to "C".
            If NTSCStr(e.ProposedValue) = "C" And NTSCStr(e.Row("ap_flevas")) = "S" Then
                MyEvent = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 130504255711642146, "Annullare l'evasione dell'attività?"))
                ' The event is raised and RetValue is read right after, so the answer must be set
                ' by the handler before ThrowRemoteEvent returns.
                ThrowRemoteEvent(MyEvent)
                If MyEvent.RetValue = "NO" Then
                    ' Answering "NO" puts the current value back as the proposed value, so
                    ' ap_flevas keeps "S". Any other answer goes on with the undo.
                    e.ProposedValue = e.Row(e.Column)
                    Exit Sub
                End If
                ' The filter is built by joining the number as text, for example "ac_codattc =
                ' 42". Every row with that number is marked Deleted.
                For Each dtrCons In dsShared.Tables("ATTCONSC").Select("ac_codattc = " & dsShared.Tables("ATTIVIT").Rows(0).Item("ac_codattc").ToString)
                    dtrCons.Delete()
                Next
                For Each dtrCons In dsShared.Tables("ATTCONSCD").Select("acd_codattc = " & dsShared.Tables("ATTIVIT").Rows(0).Item("ac_codattc").ToString)
                    dtrCons.Delete()
                Next
                ' Only the link, execution date/time and the ac_opinc counters are reset. The
                ' other ac_ copies keep their values, and ac_salcon is "S" in both branches.
                With dsShared.Tables("ATTIVIT").Rows(0)
                    .Item("ac_codattc") = 0
                    .Item("ac_dataesec") = DBNull.Value
                    .Item("xx_oraesec") = "00,00"
                    .Item("ac_salcon") = "S"
                    .Item("ac_opinc") = 0
                    .Item("ac_opinc1") = 0
                    .Item("ac_opinc2") = 0
                    .Item("ac_opinc3") = 0
                    .Item("ac_opinc4") = 0
                    .Item("ac_opinc5") = 0
                    .Item("ac_opinc6") = 0
                    .Item("ac_opinc7") = 0
                    .Item("ac_opinc8") = 0
                End With
                ' AcceptChanges on ATTCONSC removes the rows just marked Deleted from that table.
                ' The ATTCONSCD deletions stay pending.
                dsShared.Tables("ATTCONSC").AcceptChanges()
                ' Zeroes the link and the acd_ quantities, prices and values. acd_codart, acd_riga
                ' and the other copied codes are left as they are.
                For Each r In dsShared.Tables("ATTIVITD").Rows
                    r.Item("acd_codattc") = 0
                    r.Item("acd_paprogr") = 0
                    r.Item("acd_quant") = 0
                    r.Item("acd_prezzo") = 0
                    r.Item("acd_valore") = 0
                    r.Item("acd_quantfa") = 0
                    r.Item("acd_prezzofa") = 0
                    r.Item("acd_valorefa") = 0
                    r.Item("xxx_quant") = 0
                    r.Item("xxx_quantfa") = 0
                    r.AcceptChanges()
                Next
                For k = 0 To dsShared.Tables("RICAMBI").Rows.Count - 1
                    dsShared.Tables("RICAMBI").Rows(k).Item("ri_codattc") = 0
                Next
                dsShared.Tables("RICAMBI").AcceptChanges()
            End If


        Catch ex As Exception
            ' Same error pattern in every handler: when GestErrorCallThrow is true the formatted
            ' error is rethrown as NTSException, otherwise it is sent as a remote event and the
            ' change goes on.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Runs after a detail cell changes. It works together with AttivitdBeforeColUpdate through the
    ''' "COLUMN;" markers in strPrevCelValue.
    ''' </summary>
    Public Overridable Sub AttivitdAfterColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim sPrgTmp As String
        Dim mTmpMeth As System.Reflection.MethodInfo
        Try
            ' A marker left by the before-handler means the value did not change. With
            ' strPrevCelValue = "APD_QUANT;" and column apd_quant, the marker is found at 0, its
            ' 10 characters are removed, and the method exits without flagging changes.
            If strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";") > -1 Then
                strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";"), e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If
            bAttivitHasChanges = True
            bHasChanges = True
            ' Tells the UI which cell changed, as "table§column".
            ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName & "§" & e.Column.ColumnName))
            e.Row.EndEdit()
            e.Row.EndEdit()
            ' GetMethod looks up public methods by exact, case-sensitive name. For column
            ' APD_CODART it looks for "AttivitdAfterColUpdate_apd_codart", and if no such method
            ' exists nothing more runs.
            sPrgTmp = "AttivitdAfterColUpdate_" & e.Column.ColumnName.ToLower
            mTmpMeth = Me.GetType().GetMethod(sPrgTmp)
            If Not mTmpMeth Is Nothing Then
                mTmpMeth.Invoke(Me, New Object() {sender, e})
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Public Overridable Sub AttivitdBeforeColUpdate(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim sPrgTmp As String
        Dim mTmpMeth As System.Reflection.MethodInfo
        Dim sErrore As String = ""
        Try
            ' When the value does not change, the column name is appended as a marker so the
            ' after-update handler that follows for the same column can consume it and skip.
            If ValoriUguali(e.ProposedValue.ToString, e.Row.Item(e.Column.ColumnName).ToString) Then
                strPrevCelValue = strPrevCelValue + e.Column.ColumnName.ToUpper + ";"
                Exit Sub
            End If
            ' CheckCellaShort fills sErrore when the cell fails its check. The throw goes to the
            ' Catch below, so no per-column validator runs.
            If Not CheckCellaShort(e, sErrore) Then Throw New NTSException(sErrore)
            ' For example, a change to apd_contoca calls AttivitdBeforeColUpdate_apd_contoca,
            ' defined below.
            sPrgTmp = "AttivitdBeforeColUpdate_" & e.Column.ColumnName.ToLower
            mTmpMeth = Me.GetType().GetMethod(sPrgTmp)
            If Not mTmpMeth Is Nothing Then
                mTmpMeth.Invoke(Me, New Object() {sender, e})
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Validates the analytic account on a detail row and mirrors it into the acd_ columns, along
    ''' with descriptions for both sides.
    ''' </summary>
    Public Overridable Sub AttivitdBeforeColUpdate_apd_contoca(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim sDesConto As String = ""
        Dim TmpDs As DataTable
        Try
            ' A zero value clears the code, both descriptions and the acd_ mirror together.
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_apdcontoca") = ""
                e.Row("acd_contoca") = 0
                e.Row("xx_acdcontoca") = ""
                Exit Sub
            End If
            ' ValCodiceDb checks the code against ANAGCA and returns its description in sDesConto.
            ' On failure the old value is put back and a message is sent, without raising an
            ' exception.
            If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ANAGCA", "N", sDesConto, TmpDs, "", "", "") Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129471739874926737, "Conto CA inesistente")))
                Exit Sub
            End If
            e.Row("xx_apdcontoca") = sDesConto
            e.Row("acd_contoca") = e.ProposedValue
            e.Row("xx_acdcontoca") = sDesConto


        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as apd_contoca, checked against TABLAVO and mirrored into acd_codlavo.
    ''' </summary>
    Public Overridable Sub AttivitdBeforeColUpdate_apd_codlavo(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim sDesLavo As String = ""
        Dim TmpDs As DataTable
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_apdcodlavo") = ""
                e.Row("acd_codlavo") = 0
                e.Row("xx_acdcodlavo") = ""
                Exit Sub
            End If
            If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABLAVO", "N", sDesLavo, TmpDs, "", "", "") Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129471739917420209, "Lavorazione inesistente")))
                Exit Sub
            End If
            e.Row("xx_apdcodlavo") = sDesLavo
            e.Row("acd_codlavo") = e.ProposedValue
            e.Row("xx_acdcodlavo") = sDesLavo


        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub


    ''' <summary>
    ''' Validates the article code, mirrors it into acd_codart, can set acd_contoca from the
    ''' article's ar_contros, and then recomputes the price.
    ''' </summary>
    Public Overridable Sub AttivitdBeforeColUpdate_apd_codart(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim sDesArt As String = ""
        Dim rTmp As DataTable
        rTmp = New DataTable
        Try
            ' A blank or all-space code clears the article on both sides and skips the price
            ' update.
            If NTSCStr(e.ProposedValue).Trim = "" Then
                e.ProposedValue = ""

                e.Row("xx_apdcodart") = ""
                e.Row("acd_codart") = ""
                e.Row("xx_acdcodart") = ""
                Exit Sub
            End If
            ' Upper-cased before the lookup, so "ab1" is checked and stored as "AB1".
            e.ProposedValue = UCase(NTSCStr(e.ProposedValue))
            If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString(), strDittaCorrente, "ARTICO", "S", sDesArt, rTmp, "", "", "") Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129473349502135790, "Articolo inesistente")))
                Exit Sub
            End If
            e.Row("xx_apdcodart") = sDesArt
            e.Row("acd_codart") = e.ProposedValue
            e.Row("xx_acdcodart") = sDesArt
            ' Reads row 0 of the table filled by the successful article lookup.
            If NTSCInt(rTmp.Rows(0)("ar_contros")) <> 0 Then
                ' rTmp is reused here and overwritten with the TABCOVE result. The return value is
                ' ignored, and the row count below decides what happens.
                oCldGchi.ValCodiceDb(NTSCInt(rTmp.Rows(0)("ar_contros")).ToString(), strDittaCorrente, "TABCOVE", "N", "", rTmp, "", "", "")
                If rTmp.Rows.Count > 0 Then
                    ' Only acd_contoca is set. apd_contoca and its descriptions keep their earlier
                    ' values.
                    e.Row("acd_contoca") = NTSCInt(rTmp.Rows(0)("tb_concova"))
                End If
            End If
            ' Runs only after a valid article has been accepted, with e still carrying the new
            ' upper-cased code as ProposedValue.
            SettaPrezzoDettaglio(1, e)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    Public Overridable Sub AttivitdBeforeColUpdate_apd_tipoadde(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Try
            ' Passes the proposed value because the row still holds the old apd_tipoadde while
            ' this before-update handler runs.
            AttivitdCalcolaPrezzoValore(NTSCStr(e.ProposedValue), e.Row, "apd_")
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

End Class
