' Validates code columns of a row while they change: each BeforeColUpdate handler takes
' e.ProposedValue, looks it up with oCldGchi.ValCodiceDb in a table of the current company
' (strDittaCorrente), then either fills the matching xx_ description column or rejects the value.
' To reject, a handler puts the row's current value back into e.ProposedValue and raises a
' translated message through ThrowRemoteEvent. A zero code, or an empty string for articles, skips
' the lookup and clears the description. The lead handler does more: it copies account fields from
' the lead, builds a multi-line description, and in insert mode also runs the credit check and
' sets the billing account.
Imports Microsoft.VisualBasic.CompilerServices
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports System.Data.SqlClient
Imports System.Math
Imports System.Security.Cryptography

Partial Public Class CLECSGCHI
    Inherits CLE__BASE

    ''' <summary>
    ''' Steps run in a fixed order: existence check, reference check, blocked-account check, then
    ''' copying fields. Each rejection returns before any dependent column is written. Assigning the
    ''' old value back to e.ProposedValue during column change keeps the row's previous value.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_codlead(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim strErr As String
        ' dttTemp first receives the lead record from ValCodiceDb and is later refilled by
        ' RitornaContoFatturazione; the Finally block clears and disposes it on every exit path.
        Dim dttTemp As New DataTable
        Dim strRagSoc As String = ""

        Try
            ' A proposed value that converts to 0 means no lead: only the description is cleared,
            ' while op_conto, op_coddest and op_contofat keep their values.
            If NTSCInt(e.ProposedValue) = 0 Then
                e.Row("xx_codlead") = ""
                Exit Sub
            Else
                ' The "LEADS" lookup fills dttTemp, and the Rows(0) reads further down rely on it
                ' holding at least one row whenever this call returns True.
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "LEADS", "N", "", dttTemp) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129433620460672823, "Attenzione!" & vbCrLf & "Il codice Lead indicato è inesistente.")))
                    Exit Sub
                End If
            End If

            ' ChiamataConRiferimenti(True) is asked only when the code really changes, so
            ' re-entering the stored lead skips it. A False result restores the old value and
            ' shows no message here.
            If NTSCInt(e.ProposedValue) <> NTSCInt(e.Row(e.Column.ColumnName)) Then
                If Not ChiamataConRiferimenti(True) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    Exit Sub
                End If
            End If

            ' The blocked-account test uses the new lead code, so an existing lead whose account
            ' has a fixed block is still refused.
            If oCldGchi.ContoLeadBloccato(strDittaCorrente, NTSCInt(e.ProposedValue)) Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129454392837956365, "Attenzione!" & vbCrLf & "Il conto associato al Lead risulta con blocco fisso.")))
                Exit Sub
            End If

            ' Account and destination are taken from the lead record before the description is
            ' built, so they are set even if all the text fields below are blank.
            e.Row("op_conto") = NTSCInt(dttTemp.Rows(0)("le_conto"))
            e.Row("op_coddest") = NTSCInt(dttTemp.Rows(0)("le_coddest"))

            ' The description joins le_descr1, le_citta and le_indir in that order, each trimmed,
            ' with vbCrLf only between non-blank parts. For example, name "ABC", empty city and
            ' address "X 1" give "ABC" & vbCrLf & "X 1".
            If NTSCStr(dttTemp.Rows(0)("le_descr1")).Trim <> "" Then
                strRagSoc = NTSCStr(dttTemp.Rows(0)("le_descr1")).Trim
            End If

            If NTSCStr(dttTemp.Rows(0)("le_citta")).Trim <> "" Then
                If strRagSoc.Trim <> "" Then
                    strRagSoc = strRagSoc & vbCrLf
                End If
                strRagSoc = strRagSoc & NTSCStr(dttTemp.Rows(0)("le_citta")).Trim
            End If

            If NTSCStr(dttTemp.Rows(0)("le_indir")).Trim <> "" Then
                If strRagSoc.Trim <> "" Then
                    strRagSoc = strRagSoc & vbCrLf
                End If
                strRagSoc = strRagSoc & NTSCStr(dttTemp.Rows(0)("le_indir")).Trim
            End If

            ' If all three parts are blank, xx_codlead keeps its previous text instead of being
            ' cleared.
            If strRagSoc <> "" Then
                e.Row("xx_codlead") = strRagSoc
            End If

            ' The table is emptied here so that the billing-account lookup below starts from a
            ' clean table.
            dttTemp.Clear()
            dttTemp.Dispose()

            'Parte relativa al controllo di FIDO/INSOLUTO
            If strEditMode = "I" And NTSCInt(e.ProposedValue) <> 0 And bContrFidoInsolChiam Then
                'check immediato
                CheckFidoInsol(True, False, e)
            End If

            ' The billing account is set only while inserting ("I"). If no billing account is
            ' found, both columns are reset to 0 and "" so that a value from a previously chosen
            ' lead does not remain.
            If strEditMode = "I" Then
                'Parte relativa al Conto di Fatturazione
                If Me.oCldGchi.RitornaContoFatturazione(Me.strDittaCorrente, NTSCInt(e.ProposedValue), dttTemp) = True Then
                    e.Row("op_contofat") = NTSCInt(dttTemp.Rows(0)("Contofat"))
                    e.Row("xx_contofat") = NTSCStr(dttTemp.Rows(0)("Descontofat"))
                Else
                    e.Row("op_contofat") = 0
                    e.Row("xx_contofat") = ""
                End If
            End If

        Catch ex As Exception
            ' This handler only logs through GestError with the error log file; it neither
            ' rethrows nor raises a remote event. Columns already written before the failure stay
            ' as they are.
            strErr = GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        Finally
            ' This block runs on every Exit Sub as well as after an exception.
            dttTemp.Clear()
            dttTemp.Dispose()
        End Try

    End Sub

    'Controllo lookup della decode organizzazione sul primo form
    Public Overridable Sub BeforeColUpdate_op_opricc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Follows the same zero, lookup and reject pattern as the other organization handlers, but
        ' adds a filter on og_codlead.
        Dim dttTemp As New DataTable
        Try

            ' The proposed value is normalized to 0, so a blank or non-numeric entry is stored as
            ' 0 rather than as the raw input.
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_opricc") = ""
                Exit Sub
            Else
                ' On success, the "ORGANIG" lookup leaves the organization record in dttTemp; it
                ' is read below at Rows(0).
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ORGANIG", "N", "", dttTemp) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129465492051796161, "Codice organizzazione inesistente")))
                    Exit Sub
                End If
            End If

            ' op_opricc accepts only organization entries whose og_codlead is 0. An entry linked
            ' to a lead is refused with the same "nonexistent" message, exactly as an unknown code
            ' would be.
            If NTSCInt(dttTemp.Rows(0)("og_codlead")) <> 0 Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129658263775505544, "Codice organizzazione inesistente")))
                Exit Sub
            End If

            ' The description is og_descont, a space, then og_descont2, so it ends with a space
            ' when the second part is empty.
            e.Row("xx_opricc") = NTSCStr(dttTemp.Rows(0)("og_descont")) & " " & NTSCStr(dttTemp.Rows(0)("og_descont2"))

        Catch ex As Exception
            ' GestErrorCallThrow chooses the error path: either an NTSException carrying the
            ' GestError text is thrown to the caller, or the same text is sent as a remote event
            ' and the handler returns normally.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    'Controllo lookup della decode organizzazione sul primo form
    Public Overridable Sub BeforeColUpdate_op_respcl(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Mirrors op_opricc, with the og_codlead filter reversed.
        Dim dttTemp As New DataTable
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_respcl") = ""
                Exit Sub
            Else
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ORGANIG", "N", "", dttTemp) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129465524265177640, "Codice organizzazione inesistente")))
                    Exit Sub
                End If
            End If

            ' op_respcl accepts only organization entries linked to a lead (og_codlead not 0).
            ' Entries without a lead are refused as nonexistent.
            If NTSCInt(dttTemp.Rows(0)("og_codlead")) = 0 Then
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129658262279689108, "Codice organizzazione inesistente")))
                Exit Sub
            End If

            e.Row("xx_respcl") = NTSCStr(dttTemp.Rows(0)("og_descont")) & " " & NTSCStr(dttTemp.Rows(0)("og_descont2"))

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    'Controllo lookup della decode organizzazione sul primo form
    Public Overridable Sub BeforeColUpdate_op_opresp(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Same flow as op_opricc, but with no og_codlead filter: any existing organization entry
        ' is accepted.
        Dim dttTemp As New DataTable
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_opresp") = ""
                Exit Sub
            Else
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ORGANIG", "N", "", dttTemp) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129465494317402068, "Codice organizzazione inesistente")))
                    Exit Sub
                End If
            End If

            ' The description is built from og_descont and og_descont2, separated by a space.
            e.Row("xx_opresp") = NTSCStr(dttTemp.Rows(0)("og_descont")) & " " & NTSCStr(dttTemp.Rows(0)("og_descont2"))

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    'Controllo lookup della decode organizzazione sul primo form
    Public Overridable Sub BeforeColUpdate_op_opinc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Identical flow to op_opresp, writing to xx_opinc. Any existing organization entry is
        ' accepted.
        Dim dttTemp As New DataTable
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_opinc") = ""
                Exit Sub
            Else
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ORGANIG", "N", "", dttTemp) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129465517068522365, "Codice organizzazione inesistente")))
                    Exit Sub
                End If
            End If

            e.Row("xx_opinc") = NTSCStr(dttTemp.Rows(0)("og_descont")) & " " & NTSCStr(dttTemp.Rows(0)("og_descont2"))

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    'Controllo lookup della decode Modalità acquisizione sul primo form
    Public Overridable Sub BeforeColUpdate_op_codperv(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' strTemp collects the description text for this code-only lookup, which needs no
        ' DataTable.
        Dim strTemp As String = ""
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_codperv") = ""
                Exit Sub
            Else
                ' This overload of ValCodiceDb takes no DataTable; whatever text it leaves in
                ' strTemp is copied into xx_codperv below.
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABPERV", "N", strTemp) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129465524365812944, "Modalità acquisizione inesistente")))
                    Exit Sub
                End If
            End If

            e.Row("xx_codperv") = strTemp
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    'Controllo lookup della decode Articoli sul primo form
    Public Overridable Sub BeforeColUpdate_op_codart(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Article codes are strings, so the empty test uses NTSCStr instead of NTSCInt, and
        ' ProposedValue is not normalized.
        Dim dttTemp As New DataTable
        Dim strTemp As String = ""

        Try
            If NTSCStr(e.ProposedValue) = "" Then
                e.Row("xx_codart") = ""
                Exit Sub
            End If

            ' The "S" lookup counts as success only if it returns True and dttTemp also holds a
            ' row. Either failure restores the old value and shows the same "Articolo inesistente"
            ' message.
            If oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ARTICO", "S", strTemp, dttTemp) Then
                If Not dttTemp Is Nothing AndAlso dttTemp.Rows.Count > 0 Then
                    ' ar_descr is assigned as it comes from the table, without the NTSCStr
                    ' conversion the other handlers apply.
                    e.Row("xx_codart") = dttTemp.Rows(0)("ar_descr")
                Else
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129465498165395702, "Articolo inesistente")))
                End If
            Else
                e.ProposedValue = e.Row(e.Column.ColumnName)
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129465498165395702, "Articolo inesistente")))
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Validates op_codtchi against "TABTCHI" with the code-only lookup. Zero clears xx_codtchi and
    ''' stores 0.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_codtchi(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strTemp As String = ""
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_codtchi") = ""
                Exit Sub
            Else
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABTCHI", "N", strTemp) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129465499369125878, "Tipo chiamata inesistente")))
                    Exit Sub
                End If
            End If

            ' The text returned in strTemp becomes the description shown in xx_codtchi.
            e.Row("xx_codtchi") = strTemp
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Validates op_codprob against "TABPROB". Zero clears xx_codprob and stores 0; an unknown code
    ''' keeps the previous value.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_codprob(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strTemp As String = ""

        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_codprob") = ""
                Exit Sub
            Else
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABPROB", "N", strTemp) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129465500720030680, "Problema inesistente")))
                    Exit Sub
                End If
            End If

            e.Row("xx_codprob") = strTemp
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Validates op_codmsos against "TABMSOS" using the same code-only lookup and the same
    ''' reject-by-restore pattern.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_codmsos(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strTemp As String = ""

        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_codmsos") = ""
                Exit Sub
            Else
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABMSOS", "N", strTemp) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129465523133968066, "Chiusura/sospensione inesistente")))
                    Exit Sub
                End If
            End If

            ' The description for op_codmsos comes from strTemp, as filled by the lookup.
            e.Row("xx_codmsos") = strTemp
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Validates op_commeca against "COMMESS". A zero code clears xx_commeca, and an unknown code
    ''' is refused with a message.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_op_commeca(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strTemp As String = ""

        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = 0
                e.Row("xx_commeca") = ""
                Exit Sub
            Else
                If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "COMMESS", "N", strTemp) Then
                    e.ProposedValue = e.Row(e.Column.ColumnName)
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479598433697000, "Commessa inesistente")))
                    Exit Sub
                End If
            End If

            ' Only a successful lookup reaches this line, so xx_commeca receives the text returned
            ' in strTemp.
            e.Row("xx_commeca") = strTemp
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Sub

End Class
