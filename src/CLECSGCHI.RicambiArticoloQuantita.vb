' These handlers validate and derive values on a row of an article lines table while a column is
' changing, working on e.ProposedValue before it is committed. A rejected value is undone by
' setting ProposedValue back to the row's current value and raising a remote event with a
' translated message. Article data comes from oCldGchi.ValCodiceDb lookups. Header values come
' from the first row of dsShared table NNCHIAM, and defaults from the class fields nCausale,
' nCodmaga and nContropPeve. The code, quantity and price handlers recompute RI_VALORE, and the
' chargeable quantity and price handlers delegate to SettaValorefaRicambio.
Option Strict Off
Option Explicit On

Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports Microsoft.VisualBasic

Imports SytaVan.CLN__STD
Imports SytaVan.CLN_STRING43
Imports SytaVan.CLD_MAGAZ
Imports SytaVan.CLDCSGCHI
Imports SytaVan.CLE_DATEAZ
Imports SytaVan.CLD_DATEAZ

Partial Public Class CLECSGCHI
    Inherits CLE__BASE
#Region " Dichiarazioni "

    'Istanze delle classi DataLayer



#End Region

#Region " Gestione Eventi di Database "

    ''' <summary>
    ''' Handles a change of article code: it checks the article, then fills units, descriptions,
    ''' notes, VAT code, counterpart, defaults from the header and commercial conditions. Every
    ''' rejection restores the previous code.
    ''' </summary>
    Public Overridable Sub RicambiBeforeColUpdate_ri_codart(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim strDescr As String = ""
        Dim dTestArt As New DataTable
        Dim sMsg As String = ""
        Dim dttTabcove As New DataTable
        Try
            ' The code is upper-cased before the lookup, so the value checked is the same value
            ' stored.
            e.ProposedValue = UCase(e.ProposedValue.ToString)


            ' Clearing the code empties only the two descriptions and exits. Units, VAT code,
            ' counterpart and the other derived fields keep their previous values.
            If NTSCStr(e.ProposedValue) = "" Then ' Se codice articolo cancellato
                e.ProposedValue = ""
                e.Row.Item("ri_descr") = ""
                e.Row.Item("ri_desint") = ""
                Exit Sub
            End If


            ' On success ValCodiceDb fills strDescr with the description and dTestArt with the
            ' article row, and both are used below. On failure the proposed value is replaced by
            ' the current one, so the column stays unchanged.
            If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "ARTICO", "S", strDescr, dTestArt, "", "", "") Then
                e.ProposedValue = e.Row.Item(e.Column.ColumnName)
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479386431327772, "Articolo inesistente")))
                Exit Sub
            End If

            ' These checks run in order, and only the first one that fails is reported. A kit is
            ' any ar_tipokit other than a single space.
            If NTSCStr(dTestArt.Rows(0).Item("ar_tipokit")) <> " " Then
                sMsg = "Attenzione!" & vbCrLf & "L'articolo indicato non può essere di tipo KIT."
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479386399532536, sMsg)))
                e.ProposedValue = e.Row.Item(e.Column.ColumnName)
                Exit Sub
            ElseIf NTSCStr(dTestArt.Rows(0).Item("ar_blocco")) = "S" Then
                sMsg = "Attenzione!" & vbCrLf & "Non si possono indicare articoli bloccati."
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479386537311892, sMsg)))
                e.ProposedValue = e.Row.Item(e.Column.ColumnName)
                Exit Sub
            ElseIf NTSCStr(dTestArt.Rows(0).Item("ar_tipoopz")) <> " " And NTSCStr(dTestArt.Rows(0).Item("ar_tipoopz")) <> "O" Then
                sMsg = "Attenzione!" & vbCrLf & "Non si possono indicare articoli NON reali."
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479386734317668, sMsg)))
                e.ProposedValue = e.Row.Item(e.Column.ColumnName)
                Exit Sub
            ElseIf NTSCInt(dTestArt.Rows(0).Item("ar_codtagl")) <> 0 Then
                sMsg = "Attenzione!" & vbCrLf & "Non si possono indicare articoli gestiti per 'Taglie e colori'."
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479386708445074, sMsg)))
                e.ProposedValue = e.Row.Item(e.Column.ColumnName)
                Exit Sub
            ElseIf Trim(NTSCStr(dTestArt.Rows(0).Item("ar_unmis"))) = "" And (e.ProposedValue.ToString <> "D" And e.ProposedValue.ToString <> "M") Then
                sMsg = "Atenzione!" & vbCrLf & "L'articolo inserito non ha l'unità di misura principale." & vbCrLf & _
                       "Inserirla prima utilizzare l'articolo."
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479389966532981, sMsg)))
                e.ProposedValue = e.Row.Item(e.Column.ColumnName)
                Exit Sub
            End If


            '************  UMDAPR *****************************************
            '*** Affinche il valore di Ri_unmis presenti in ingresso
            '*** l'unità di misura del documento come da anagrafica
            Select Case UCase(NTSCStr(dTestArt.Rows(0).Item("ar_umdapr")))
                ' ar_umdapr picks the unit copied to both RI_UNMIS and RI_UNMISFA. S, C and Q fall
                ' back to ar_unmis when their own unit is blank, and any other value leaves both
                ' columns untouched.
                Case "P"
                    e.Row.Item("RI_UNMIS") = dTestArt.Rows(0).Item("ar_unmis")
                    e.Row.Item("RI_UNMISFA") = dTestArt.Rows(0).Item("ar_unmis")
                Case "S"
                    If Trim(NTSCStr(dTestArt.Rows(0).Item("ar_unmis2"))) = "" Then
                        e.Row.Item("RI_UNMIS") = dTestArt.Rows(0).Item("ar_unmis")
                        e.Row.Item("RI_UNMISFA") = dTestArt.Rows(0).Item("ar_unmis")
                    Else
                        e.Row.Item("RI_UNMIS") = dTestArt.Rows(0).Item("ar_unmis2")
                        e.Row.Item("RI_UNMISFA") = dTestArt.Rows(0).Item("ar_unmis2")
                    End If
                Case "C"
                    If Trim(NTSCStr(dTestArt.Rows(0).Item("ar_confez2"))) <> "" Then
                        e.Row.Item("RI_UNMIS") = dTestArt.Rows(0).Item("ar_confez2")
                        e.Row.Item("RI_UNMISFA") = dTestArt.Rows(0).Item("ar_confez2")
                    Else
                        e.Row.Item("RI_UNMIS") = dTestArt.Rows(0).Item("ar_unmis")
                        e.Row.Item("RI_UNMISFA") = dTestArt.Rows(0).Item("ar_unmis")
                    End If
                Case "Q"
                    If Trim(NTSCStr(dTestArt.Rows(0).Item("ar_um4"))) <> "" Then
                        e.Row.Item("RI_UNMIS") = dTestArt.Rows(0).Item("ar_um4")
                        e.Row.Item("RI_UNMISFA") = dTestArt.Rows(0).Item("ar_um4")
                    Else
                        e.Row.Item("RI_UNMIS") = dTestArt.Rows(0).Item("ar_unmis")
                        e.Row.Item("RI_UNMISFA") = dTestArt.Rows(0).Item("ar_unmis")
                    End If
            End Select

            e.Row.Item("ri_descr") = strDescr

            ' A blank internal description is stored as a single space, not as an empty string.
            If NTSCStr(dTestArt.Rows(0).Item("ar_desint")) = "" Then
                e.Row.Item("RI_DESINT") = " "
            Else
                e.Row.Item("RI_DESINT") = NTSCStr(dTestArt.Rows(0).Item("ar_desint"))
            End If

            ' The row's notes are overwritten only when the article has notes, so notes typed
            ' earlier survive.
            If NTSCStr(dTestArt.Rows(0).Item("ar_note")) <> "" Then e.Row.Item("ri_note") = NTSCStr(dTestArt.Rows(0).Item("ar_note"))
            e.Row.Item("RI_CODIVA") = NTSCStr(dTestArt.Rows(0).Item("ar_codiva"))


            'VALORIZZAZIONE DEL CONTROPARTITA
            Dim nAgcontrop As Integer
            ' The counterpart offset comes from the registry entry of the header's op_conto. It
            ' stays 0 when that account is not found.
            nAgcontrop = 0
            Dim dAnagra As New DataTable
            If oCldGchi.ValCodiceDb(NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_conto")), _
                                  strDittaCorrente, "ANAGRA", "N", "", dAnagra, "", "", "") Then
                If Not dAnagra Is Nothing AndAlso dAnagra.Rows.Count > 0 Then
                    nAgcontrop = NTSCInt(dAnagra.Rows(0).Item("an_agcontrop"))
                End If
            End If

            ' The counterpart is chosen in cascade: article plus customer offset, then the article
            ' value alone, then nContropPeve, else 0. Each candidate must exist in TABCOVE.
            ' Example: ar_controp 10 and an_agcontrop 5 try 15 first; if 15 is missing, 10 is
            ' tried.
            If NTSCInt(dTestArt.Rows(0).Item("ar_controp")) + nAgcontrop > 0 AndAlso _
               oCldGchi.ValCodiceDb(NTSCStr(NTSCInt(dTestArt.Rows(0).Item("ar_controp")) + nAgcontrop), _
                                  strDittaCorrente, "TABCOVE", "N", "", Nothing, "", "", "") Then
                e.Row.Item("RI_CONTROP") = NTSCInt(dTestArt.Rows(0).Item("ar_controp")) + nAgcontrop
            ElseIf NTSCInt(dTestArt.Rows(0).Item("ar_controp")) > 0 AndAlso _
                   oCldGchi.ValCodiceDb(NTSCStr(NTSCInt(dTestArt.Rows(0).Item("ar_controp"))), _
                                          strDittaCorrente, "TABCOVE", "N", "", Nothing, "", "", "") Then
                e.Row.Item("RI_CONTROP") = NTSCInt(dTestArt.Rows(0).Item("ar_controp"))
            ElseIf nContropPeve > 0 AndAlso _
                   oCldGchi.ValCodiceDb(NTSCStr(nContropPeve), _
                                          strDittaCorrente, "TABCOVE", "N", "", Nothing, "", "", "") Then
                e.Row.Item("RI_CONTROP") = nContropPeve
            Else
                e.Row.Item("RI_CONTROP") = 0
            End If

            ' Reason code and warehouse are always reset from class fields when a valid article is
            ' chosen.
            e.Row.Item("ri_causale") = nCausale
            e.Row.Item("ri_codmaga") = nCodmaga

            ' Job and cost centre are copied from the header only when non-zero, so otherwise the
            ' row keeps what it had.
            If NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_commeca")) <> 0 Then
                e.Row.Item("ri_commeca") = dsShared.Tables("NNCHIAM").Rows(0).Item("op_commeca")
            End If

            If NTSCInt(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcena")) <> 0 Then
                e.Row.Item("ri_codcena") = dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcena")
            End If

            ' The family code from the header wins. The article's product family is used only when
            ' the header has none.
            If NTSCStr(dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcfam")).Trim <> "" Then
                e.Row.Item("ri_codcfam") = dsShared.Tables("NNCHIAM").Rows(0).Item("op_codcfam")
            ElseIf NTSCStr(dTestArt.Rows(0).Item("ar_famprod")).Trim <> "" Then
                e.Row.Item("ri_codcfam") = dTestArt.Rows(0).Item("ar_famprod")
            End If


            ' The sales counterpart of the article is looked up in TABCOVE, and its tb_concova
            ' becomes the row's RI_CONTOCA.
            If NTSCInt(dTestArt.Rows(0).Item("ar_contros")) <> 0 And oCldGchi.ValCodiceDb(NTSCStr(dTestArt.Rows(0).Item("ar_contros")), _
                                  strDittaCorrente, "TABCOVE", "N", "", dttTabcove, "", "", "") Then
                e.Row.Item("RI_CONTOCA") = dttTabcove.Rows(0).Item("tb_concova")
            End If


            ' Called after the article fields are written, so the row it gets through e already
            ' holds the new unit, VAT code and counterpart.
            SettaCondCommerciali(True, True, e)

            ' Bit 128 of the company's supplementary module mask controls whether ar_contros is
            ' also copied into ri_contropco.
            If (ModuliSupDittaDitt(strDittaCorrente) And 128) <> 0 Then
                e.Row.Item("ri_contropco") = NTSCStr(dTestArt.Rows(0).Item("ar_contros"))
            End If

        Catch ex As Exception
            ' When GestErrorCallThrow is true the error is rethrown wrapped and the next line is
            ' not reached. Otherwise it is reported only as a remote event and the change goes
            ' ahead.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Handles a change of quantity. It checks serial-tracked articles, recomputes RI_VALORE and
    ''' may default the chargeable quantity. Nothing happens when the code is empty or the article
    ''' is not found.
    ''' </summary>
    Public Overridable Sub RicambiBeforeColUpdate_ri_quant(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim dttArtico As New DataTable
        Dim nPerQta As Decimal
        Dim sMsg As String = ""
        Try
            If NTSCStr(e.Row.Item("ri_codart")) <> "" AndAlso oCldGchi.ValCodiceDb(NTSCStr(e.Row.Item("ri_codart")), strDittaCorrente, "ARTICO", "S", "", dttArtico, "", "", "") Then
                ' Unlike the other rejections, this one forces the value to 1 instead of restoring
                ' the old quantity.
                If NTSCStr(dttArtico.Rows(0).Item("ar_gestmatr")) = "S" AndAlso _
                    NTSCInt(e.ProposedValue) <> 1 Then
                    sMsg = "Attenzione!" & vbCrLf & "L'articolo è gestito a matricole, " & _
                                          "pertanto la quantità deve essere 1."
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479520268577070, sMsg)))
                    e.ProposedValue = 1
                    Exit Sub
                End If
                ' A quantity per price unit of 0 is treated as 1, which avoids a division by zero.
                nPerQta = NTSCDec(dttArtico.Rows(0).Item("ar_perqta"))
                If nPerQta = 0 Then nPerQta = 1
                ' The proposed value is used because the row still holds the old quantity during
                ' the event. Example: quantity 4, price 250, ar_perqta 100 gives 10, rounded to
                ' the decimals from TrovaNdec(0).
                e.Row.Item("RI_VALORE") = ArrDbl((NTSCDec(e.ProposedValue) * NTSCDec(e.Row.Item("RI_PREZZO"))) / nPerQta, oCldGchi.TrovaNdec(0))

                ' The chargeable quantity follows the quantity only while it is still 0, the new
                ' quantity is non-zero, and RI_TIPOADDE is P or Q. Once set, it is no longer
                ' overwritten.
                If NTSCDec(e.ProposedValue) <> 0 And NTSCDec(e.Row.Item("RI_QUANTFA")) = 0 And _
                    (NTSCStr(e.Row.Item("RI_TIPOADDE")) = "P" Or NTSCStr(e.Row.Item("RI_TIPOADDE")) = "Q") Then
                    e.Row.Item("RI_QUANTFA") = e.ProposedValue
                End If

            End If

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub


    ''' <summary>
    ''' Mirror of the quantity handler: the price is the proposed value and the quantity is read
    ''' from the row, with the same rounding and ar_perqta rule.
    ''' </summary>
    Public Overridable Sub RicambiBeforeColUpdate_ri_prezzo(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim nPerQta As Decimal
        Dim dttArtico As New DataTable
        Try
            If NTSCStr(e.Row.Item("ri_codart")) <> "" And oCldGchi.ValCodiceDb(NTSCStr(e.Row.Item("ri_codart")), strDittaCorrente, "ARTICO", "S", "", dttArtico, "", "", "") Then
                nPerQta = NTSCDec(dttArtico.Rows(0).Item("ar_perqta"))
                If nPerQta = 0 Then nPerQta = 1
                e.Row.Item("RI_VALORE") = ArrDbl((NTSCDec(e.Row.Item("ri_quant")) * NTSCDec(e.ProposedValue)) / nPerQta, oCldGchi.TrovaNdec(0))

            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Handles a change of chargeable quantity. SettaValorefaRicambio runs even when there is no
    ''' article code or the lookup fails, because only the serial check depends on the article.
    ''' </summary>
    Public Overridable Sub RicambiBeforeColUpdate_ri_quantfa(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim dttArtico As New DataTable
        Dim sMsg As String = ""
        Try
            If NTSCStr(e.Row.Item("ri_codart")) <> "" And oCldGchi.ValCodiceDb(NTSCStr(e.Row.Item("ri_codart")), strDittaCorrente, "ARTICO", "S", "", dttArtico, "", "", "") Then
                ' Serial-tracked articles accept a chargeable quantity of 0 or 1. On a violation
                ' the old value is put back and the method exits before SettaValorefaRicambio.
                If NTSCStr(dttArtico.Rows(0).Item("ar_gestmatr")) = "S" AndAlso _
                    (NTSCInt(e.ProposedValue) <> 0 And NTSCInt(e.ProposedValue) <> 1) Then
                    sMsg = "Attenzione!" & vbCrLf & "L'articolo è gestito a matricole, " & _
                                          "pertanto la quantità da addebitare deve essere 1 o 0."
                    e.ProposedValue = e.Row.Item(e.Column.ColumnName)
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479533047694330, sMsg)))
                    Exit Sub
                End If
            End If

            ' This handler passes 0 and the chargeable price handler passes 7. What that argument
            ' means is decided inside SettaValorefaRicambio.
            SettaValorefaRicambio(e, 0)

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Changes of chargeable price are not validated here and go straight to SettaValorefaRicambio.
    ''' </summary>
    Public Overridable Sub RicambiBeforeColUpdate_ri_prezzofa(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Try
            SettaValorefaRicambio(e, 7)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

    ''' <summary>
    ''' Handles a change of VAT code. Zero is stored as "0" and clears the description in xx_codiva;
    ''' a non-zero code must exist in TABCIVA.
    ''' </summary>
    Public Overridable Sub RicambiBeforeColUpdate_ri_codiva(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Dim strDescr As String = ""
        Try
            If NTSCInt(e.ProposedValue) = 0 Then
                e.ProposedValue = "0"
                e.Row.Item("xx_codiva") = ""
                Exit Sub
            End If
            ' An unknown VAT code puts back the previous value. strDescr then holds the description
            ' copied to xx_codiva.
            If Not oCldGchi.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABCIVA", "N", strDescr, Nothing, "", "", "") Then
                e.ProposedValue = e.Row.Item(e.Column.ColumnName)
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129479535648062570, "Cod. iva inesistente")))
                Exit Sub
            End If
            e.Row.Item("xx_codiva") = strDescr

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub


#End Region

End Class
