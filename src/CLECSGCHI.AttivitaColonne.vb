' Column-change handlers for a planned activity row ("ap_" columns) and an executed activity row
' ("ac_" columns), each run before the proposed value is stored. They check the entered code
' against the database through oCldGchi. On failure they put back the current value or clear the
' field, and send the user a message through ThrowRemoteEvent. Several planned-side handlers copy
' the value to the matching executed column, so both rows stay in step. The operator handlers can
' also rewrite cost or price on the detail rows in dsShared. They do this only when the
' bCostoManDaTabcope/bPrezzoManDaTabcope flags are set and bInSalvataggioAttività is false.
Imports System
Imports System.Data
Imports Microsoft.VisualBasic
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLDUTIL
Imports SytaVan.CLU__STR

Partial Public Class CLECSGCHI
  Inherits CLE__BASE
#Region " Dichiarazioni "
#End Region
#Region " Funzioni specifiche classe "

#End Region

#Region " Codice Aggiunto "
  ''' <summary>
  ''' Runs before ap_opinc changes, while e.Row still holds the old operator, so comparing it with
  ''' e.ProposedValue tells whether the operator really changed.
  ''' </summary>
  Public Overridable Sub AttivitBeforeColUpdate_ap_opinc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)

    Dim strMsg As String
    Dim i As Integer
    Dim j As Integer
    Dim mPrezzo As Decimal = 0
    Dim mCosto As Decimal = 0
    ' Filled by ValCodiceDb with the matching organisation row and disposed in Finally, so its
    ' description must be read before the handler leaves.
    Dim dtRit As New DataTable
    Dim evnt As NTSEventArgs = Nothing


    Dim rowBody As DataRow
    Try
      ' An empty or non-numeric entry converts to 0, which stores 0 and blanks the displayed
      ' description instead of validating the code.
      If NTSCInt(e.ProposedValue) = 0 Then
        e.ProposedValue = 0
        e.Row.Item("xx_apopinc") = ""
        Exit Sub
      End If
      If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ORGANIG", "N", "", dtRit, "", "", "") Then
        ' Setting ProposedValue back to the column's current value cancels the edit, so an unknown
        ' operator code never reaches the row.
        e.ProposedValue = e.Row.Item(e.Column.ColumnName)
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129467246622419374, "Operatore incaricato inesistente.")))
        Exit Sub
      End If
      ' The display field joins both description columns with a space, so a missing second part
      ' leaves a trailing blank.
      e.Row.Item("xx_apopinc") = CLN__STD.NTSCStr(dtRit.Rows(0).Item("og_descont")) & " " & CLN__STD.NTSCStr(dtRit.Rows(0).Item("og_descont2"))
      ' Prices are left alone while saving, when neither manual-cost flag is set, or when the code
      ' is unchanged (for example re-entering 15 over 15).
      If bInSalvataggioAttività OrElse Not (bCostoManDaTabcope OrElse bPrezzoManDaTabcope) OrElse
       CLN__STD.NTSCInt(e.ProposedValue) = 0 OrElse CLN__STD.NTSCInt(e.ProposedValue) = CLN__STD.NTSCInt(e.Row.Item("ap_opinc")) Then
        'Tutto ok, esco
        Exit Sub
      End If
      'Verifico se l'operaio incaricato ha un operai associato
      If Not (oCldGchi.RitornaPrezziOperaioAssociato(strDittaCorrente, CLN__STD.NTSCInt(e.ProposedValue), mCosto, mPrezzo)) _
      Then Exit Sub
      ' At least one flag is true here because of the earlier exit, so one of the cases below
      ' always sets the label.
      strMsg = ""
      ' Select Case True takes the first true case, so when both flags are set the combined label
      ' wins over the single ones.
      Select Case True
        Case bCostoManDaTabcope AndAlso bPrezzoManDaTabcope
          strMsg = oApp.Tr(Me, 130778157497940871, "'Costo\Prezzo unitario'")
        Case bCostoManDaTabcope
          strMsg = oApp.Tr(Me, 130778157497940872, "'Costo unitario'")
        Case bPrezzoManDaTabcope
          strMsg = oApp.Tr(Me, 130778157497940873, "'Prezzo unitario'")
      End Select
      evnt = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130480684817664733, _
       "Attenzione!" & vbCrLf & "L'operaio associato all'operatore incaricato è cambiato." & vbCrLf & _
                              "Aggiornare il |" & strMsg & "| relativo?"))
      ' ThrowRemoteEvent returns only after the handler has set RetValue, so the answer can be
      ' read straight after.
      ThrowRemoteEvent(evnt)

      If evnt.RetValue = "YES" Then
        ' Only the first row with tipo riga "O" of the open activity in the planned table gets the new cost or price,
        ' because of Exit For; the executed table is then handled the same way.
        For i = 0 To dsShared.Tables("ATTPREVCD").Rows.Count - 1
          rowBody = dsShared.Tables("ATTPREVCD").Rows(i)
          If CLN__STD.NTSCStr(rowBody.Item("apd_tiporiga")).ToUpper = "O" AndAlso CLN__STD.NTSCInt(rowBody.Item("apd_codattp")) = CLN__STD.NTSCInt(e.Row.Item("ap_codattp")) Then
            If bCostoManDaTabcope Then
              rowBody.Item("apd_prezzo") = mCosto
              ' Value is recomputed from the stored quantity and the new unit cost, e.g. quantity
              ' 2.5 at cost 40 gives 100.
              rowBody.Item("apd_valore") = CLN__STD.NTSCDec(rowBody.Item("apd_quant")) * CLN__STD.NTSCDec(rowBody.Item("apd_prezzo"))
            End If
            If bPrezzoManDaTabcope Then
              rowBody.Item("apd_prezzofa") = mPrezzo
              rowBody.Item("apd_valorefa") = CLN__STD.NTSCDec(rowBody.Item("apd_quantfa")) * CLN__STD.NTSCDec(rowBody.Item("apd_prezzofa"))
            End If
            Exit For
          End If
        Next
        ' Unlike the planned loop, this one does not filter by activity code, so the first "O" row
        ' of ATTIVITD is updated whatever activity it holds.
        For j = 0 To dsShared.Tables("ATTIVITD").Rows.Count - 1
          rowBody = dsShared.Tables("ATTIVITD").Rows(j)
          If CLN__STD.NTSCStr(rowBody.Item("apd_tiporiga")).ToUpper = "O" Then
            If bCostoManDaTabcope Then
              rowBody.Item("apd_prezzo") = mCosto
              rowBody.Item("apd_valore") = CLN__STD.NTSCDec(rowBody.Item("apd_quant")) * CLN__STD.NTSCDec(rowBody.Item("apd_prezzo"))
            End If
            If bPrezzoManDaTabcope Then
              rowBody.Item("apd_prezzofa") = mPrezzo
              rowBody.Item("apd_valorefa") = CLN__STD.NTSCDec(rowBody.Item("apd_quantfa")) * CLN__STD.NTSCDec(rowBody.Item("apd_prezzofa"))
            End If
            Exit For
          End If
        Next
      End If
    Catch ex As Exception
      ' GestErrorCallThrow decides whether the formatted error is raised to the caller or only
      ' shown as a message.
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    Finally
      dtRit.Clear()
      dtRit.Dispose()
    End Try


  End Sub
  ''' <summary>
  ''' Mirrors the prepaid choice into ac_idprepag so the executed activity follows the planned one.
  ''' </summary>
  Public Overridable Sub AttivitBeforeColUpdate_ap_idprepag(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Dim strMsg As String = ""
    Dim dsPrepag As DataSet = Nothing
    Try
      ' Zero clears the executed-side prepaid link but leaves the proposed 0 in place.
      If NTSCInt(e.ProposedValue) = 0 Then
        e.Row.Item("ac_idprepag") = 0
        Exit Sub
      End If
      If NTSCInt(e.ProposedValue) <> 0 Then
        oCldGchi.GetPrepag(strDittaCorrente, NTSCStr(e.ProposedValue), dsPrepag)
        If dsPrepag.Tables("NNPREPAG").Rows.Count > 0 Then
          ' A blocked prepaid ("S") only produces a warning. The value is still accepted and
          ' copied before leaving.
          If NTSCStr(dsPrepag.Tables("NNPREPAG").Rows(0).Item("nnp_assbloc")) = "S" Then
            strMsg = "Attenzione!" & vbCrLf & "Il prepagato selezionato risulta essere bloccato"
            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130080990957925472, strMsg)))
            e.Row.Item("ac_idprepag") = e.ProposedValue
            Exit Sub
          End If
        Else
          ' When no NNPREPAG row exists, both the proposed value and the executed copy are reset
          ' to 0.
          strMsg = "Attenzione!" & vbCrLf & "Il prepagato indicato risulta essere inesistente"
          e.ProposedValue = 0
          e.Row.Item("ac_idprepag") = 0
          ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130080990996675720, strMsg)))
          Exit Sub
        End If
      End If
      e.Row.Item("ac_idprepag") = e.ProposedValue
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
  End Sub
  Public Overridable Sub AttivitBeforeColUpdate_xx_oraprev(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Try
      ' An invalid time cancels the edit by restoring the current value. Otherwise the time is
      ' stored in ap_oraprev after conversion by ConvOra60Ora100.
      If Not ValOra(CLN__STD.NTSCDec(e.ProposedValue)) Then
        e.ProposedValue = e.Row.Item(e.Column.ColumnName)
        Exit Sub
      End If
      e.Row.Item("ap_oraprev") = CLN__STD.ConvOra60Ora100(CLN__STD.NTSCDec(e.ProposedValue), 0)

    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
  End Sub
  ''' <summary>
  ''' Handles the operator on the executed row (ac_opinc) and follows the same check, description
  ''' and price-update steps as the planned handler, but on the acd_ columns only.
  ''' </summary>
  Public Overridable Sub AttivitBeforeColUpdate_ac_opinc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Dim i As Integer
    Dim mPrezzo As Decimal = 0
    Dim mCosto As Decimal = 0
    Dim dtRit As New DataTable
    Dim evnt As NTSEventArgs = Nothing

    Dim rowBody As DataRow
    Try
      If NTSCInt(e.ProposedValue) = 0 Then
        e.ProposedValue = 0
        e.Row.Item("xx_acopinc") = ""
        Exit Sub
      End If
      If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ORGANIG", "N", "", dtRit, "", "", "") Then
        e.ProposedValue = e.Row.Item(e.Column.ColumnName)
        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129473341526949705, "Codice organizzazione inesistente")))
        Exit Sub
      End If
      e.Row.Item("xx_acopinc") = CLN__STD.NTSCStr(dtRit.Rows(0).Item("og_descont")) & " " & CLN__STD.NTSCStr(dtRit.Rows(0).Item("og_descont2"))
      ' Same test as the planned handler, written as a positive condition. Prices are considered
      ' only when not saving, when a manual flag is set, and when the code is new and non-zero.
      If Not bInSalvataggioAttività And (bCostoManDaTabcope Or bPrezzoManDaTabcope) _
      And Not CLN__STD.NTSCInt(e.ProposedValue) = 0 And Not CLN__STD.NTSCInt(e.ProposedValue) = CLN__STD.NTSCInt(e.Row.Item("ac_opinc")) Then
        'Verifico se l'operaio incaricato ha un operai associato
        If Not (oCldGchi.RitornaPrezziOperaioAssociato(strDittaCorrente, CLN__STD.NTSCInt(e.ProposedValue), mCosto, mPrezzo)) _
        Then Exit Sub
        evnt = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 130480705110394654, _
        "Attenzione!" & vbCrLf & "L'operaio associato all'operatore incaricato è cambiato." & vbCrLf & _
        "Aggiornare i prezzi relativi?"))
        ThrowRemoteEvent(evnt)
        If evnt.RetValue = "YES" Then
          ' Only the first detail row with type "O" gets the new cost or price, because of Exit
          ' For.
          For i = 0 To dsShared.Tables("ATTIVITD").Rows.Count - 1
            rowBody = dsShared.Tables("ATTIVITD").Rows(i)
            If CLN__STD.NTSCStr(rowBody.Item("acd_tiporiga")).ToUpper = "O" Then
              If bCostoManDaTabcope Then
                rowBody.Item("acd_prezzo") = mCosto
                rowBody.Item("acd_valore") = CLN__STD.NTSCDec(rowBody.Item("acd_quant")) * CLN__STD.NTSCDec(rowBody.Item("acd_prezzo"))
              End If
              If bPrezzoManDaTabcope Then
                rowBody.Item("acd_prezzofa") = mPrezzo
                ' Billed value is billed quantity times the new price, e.g. 3 × 25 gives 75.
                rowBody.Item("acd_valorefa") = CLN__STD.NTSCDec(rowBody.Item("acd_quantfa")) * CLN__STD.NTSCDec(rowBody.Item("acd_prezzofa"))
              End If
              Exit For
            End If
          Next
        End If
      End If
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    Finally
      dtRit.Clear()
      dtRit.Dispose()
    End Try

  End Sub
  Public Overridable Sub AttivitBeforeColUpdate_xx_oraesec(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Try
      If Not ValOra(CLN__STD.NTSCDec(e.ProposedValue)) Then
        e.ProposedValue = e.Row.Item(e.Column.ColumnName)
        Exit Sub
      End If
      ' The converted time goes into ac_oraesec. The displayed xx_oraesec keeps what the user
      ' typed.
      e.Row.Item("ac_oraesec") = CLN__STD.ConvOra60Ora100(CLN__STD.NTSCDec(e.ProposedValue), 0)
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
  End Sub
  Public Overridable Sub AttivitBeforeColUpdate_ap_oggetto(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Try
      ' Planned subject, place and person are copied one-to-one into the executed row, with no
      ' checks.
      e.Row.Item("ac_oggetto") = e.ProposedValue
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
  End Sub
  Public Overridable Sub AttivitBeforeColUpdate_ap_luogo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Try
      e.Row.Item("ac_luogo") = e.ProposedValue
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
  End Sub
  Public Overridable Sub AttivitBeforeColUpdate_ap_persona(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Try
      e.Row.Item("ac_persona") = e.ProposedValue
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
  End Sub
  Public Overridable Sub AttivitBeforeColUpdate_ap_note(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Try
      ' Notes are copied only while ac_codattc is 0. Once the executed activity has a code, its
      ' own notes are not overwritten.
      If CLN__STD.NTSCInt(e.Row.Item("ac_codattc")) = 0 Then
        e.Row.Item("ac_note") = e.ProposedValue
      End If
    Catch ex As Exception
      If GestErrorCallThrow() Then
        Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
      Else
        ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
      End If
    End Try
  End Sub
#End Region

End Class
