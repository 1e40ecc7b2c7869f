' Adds one line to the document body held by oCleBoll, built from a spare-parts row (dtrRic) and
' an article row (dtrArti), and stores an agent commission on it. Except for type "Z", the
' commission is first looked up through commercial conditions; then AggiungiRigaCorpo appends the
' row, and the new last row of dttEC is filled field by field. Where bRicAGeni holds and dttMovord
' has rows, most values come from the first dttMovord row; otherwise they come from the
' spare-parts row, the parameters or the first NNCHIAM row. The oCleBoll.bInImportRigheOrd flag is
' raised only around the serial-number assignment and is reset again in Finally.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__CLN
Imports SytaVan.CLDCSGCHI

Partial Public Class CLECSGCHI
    Inherits CLE__BASE

    ''' <summary>
    ''' Returns False when AggiungiRigaCorpo refuses the row, and True once the row is filled; if an
    ''' exception is reported through a remote event instead of rethrown, the function ends without
    ''' a Return and so yields False.
    ''' </summary>
    Public Overridable Function ScaricaRicambiInsertMovmag(ByVal strDitta As String, ByVal strTipork As String, _
                ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nMagaz As Integer, _
                    ByVal nMagaz2 As Integer, ByVal dtrRic As DataRow, ByVal nCausale As Integer, _
                        ByVal nCausec As Integer, ByVal strDescr As String, ByVal lContropRiga As Integer, _
                            ByVal dQtaIntra2 As Decimal, ByVal strDesint As String, ByVal strUbicaz As String, _
                               ByVal strNote As String, ByRef dtrArti As DataRow, ByVal bCa2 As Boolean, _
                                    ByVal bCaAddebitaRicambi As Boolean, ByVal lConto As Integer, ByVal nClpran As Integer, _
                                        ByVal nAgente1 As Integer, ByVal dScopaga As Decimal, ByVal dttMovord As DataTable, Optional ByVal lCoddest As Integer = 0) As Boolean
        ' Filled by ValCodiceDb only in the bCa2 branch and read only there.
        Dim dttTipoBF As New DataTable
        ' When True, most fields of the new row are taken from the first row of dttMovord instead
        ' of from dtrRic.
        Dim bRicAGeni As Boolean = False
        Dim dProvv As Decimal = 0
        Dim dVProvv As Decimal = 0
        ' "S" when the conditions return a fixed commission amount per unit; "N" when dProvv is a
        ' percentage.
        Dim strRicimp As String = "N"

        Try

            ' For type "Z" no commission is looked up, so dProvv stays 0, strRicimp stays "N" and
            ' ec_provv is written as 0.
            If strTipork <> "Z" Then
                Dim oCondco As NTSCondCommerciali
                oCondco = IstanziaNTSCondCommerciali()
                oCondco.bCalcolaProvvigioni = True
                With oCondco
                    .Input.strDitta = strDittaCorrente
                    .Input.strCodart = NTSCStr(dtrArti("ar_codart"))
                    .Input.lConto = lConto
                    .Input.lDestdiv = lCoddest
                    .Input.nClprar = NTSCInt(dtrArti("ar_claprov"))
                    .Input.nClpran = nClpran
                    .Input.strTipoval = "P"
                    .Input.bConspromo = True
                    .Input.dtDatdoc = NTSCDate(strNuosData)
                    .Input.nCodage1 = nAgente1
                    ' Type "M" reads ri_prezzo and ri_quant; every other type that gets here reads
                    ' the *fa columns.
                    .Input.dPrezzo = NTSCDec(IIf(strTipork = "M", dtrRic("ri_prezzo"), dtrRic("ri_prezzofa")))
                    .Input.dQuant = NTSCDec(IIf(strTipork = "M", dtrRic("ri_quant"), dtrRic("ri_quantfa")))
                End With

                ' Fills OutputProvvAgente1, which is read right after.
                oCleComm.CercaCondCommerciali(oCondco)

                With oCondco
                    dProvv = .OutputProvvAgente1.dProvv
                    dVProvv = .OutputProvvAgente1.dVprovv
                End With

                ' A nonzero unit amount wins and is multiplied by the quantity: with dVprovv 1.5
                ' and quantity 4, dProvv becomes 1.5 and dVProvv becomes 6, rounded to
                ' TrovaNdec(0) decimals.
                If dVProvv <> 0 Then
                    strRicimp = "S"
                    dProvv = dVProvv
                    dVProvv = ArrDbl(NTSCDec(IIf(strTipork = "M", dtrRic("ri_quant"), dtrRic("ri_quantfa"))) * dProvv, oCldGchi.TrovaNdec(0))
                Else
                    strRicimp = "N"
                    dVProvv = ArrDbl(((NTSCDec(IIf(strTipork = "M", dtrRic("ri_valore"), dtrRic("ri_valorefa"))) * 100 / (100 - dScopaga)) * dProvv) / 100, oCldGchi.TrovaNdec(0))
                End If
            End If

            If NTSCStr(dtrRic("ri_motipork")).Trim <> "" And NTSCStr(dtrRic("RI_GENIMP")) = "S" Then bRicAGeni = True
            If bCaAddebitaRicambi Then bRicAGeni = False

            ' The phase is 0 when the article has ar_gesfasi "N", otherwise ar_ultfase; the causal
            ' comes from RI_CAUSALE for types "M" and "Z" and from nCausale for the rest. On
            ' refusal nothing in dttEC is touched.
            If Not oCleBoll.AggiungiRigaCorpo(False, NTSCStr(dtrArti("ar_codart")), _
                                     NTSCInt(IIf(NTSCStr(dtrArti("ar_gesfasi")) = "N", 0, NTSCInt(dtrArti("ar_ultfase")))), _
                                      0, NTSCInt(IIf((strTipork = "M" Or strTipork = "Z"), dtrRic("RI_CAUSALE"), nCausale)), _
                                      nMagaz) Then
                Return False
            End If
            ' Every write below targets the last row of dttEC, the one AggiungiRigaCorpo has just
            ' appended.
            With oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)

                If dttMovord.Rows.Count > 0 And bRicAGeni Then
                    .Item("ec_magaz2") = dttMovord.Rows(0)("mo_magaz2")
                    .Item("ec_descr") = dttMovord.Rows(0)("mo_descr")
                    .Item("ec_desint") = dttMovord.Rows(0)("mo_desint")
                Else
                    .Item("ec_magaz2") = nMagaz2
                    .Item("ec_descr") = strDescr
                    .Item("ec_desint") = strDesint
                End If
                .Item("ec_causale2") = nCausec
                .Item("ec_controp") = lContropRiga

                If bRicAGeni And dttMovord.Rows.Count > 0 Then
                    .Item("ec_contocontr") = dttMovord.Rows(0)("mo_contocontr")
                Else
                    ' For other types with no order row, ec_contocontr keeps whatever
                    ' AggiungiRigaCorpo put there.
                    If strTipork = "M" Or strTipork = "Z" Then
                        .Item("ec_contocontr") = dtrRic("RI_CONTOCA")
                    End If
                End If

                If bRicAGeni And dttMovord.Rows.Count > 0 Then
                    .Item("ec_unmis") = dttMovord.Rows(0)("mo_unmis")
                    .Item("ec_quant") = NTSCDec(dttMovord.Rows(0)("mo_quant"))
                    .Item("ec_prezzo") = NTSCDec(dttMovord.Rows(0)("mo_prezzo"))
                    .Item("ec_ortipo") = dttMovord.Rows(0)("mo_tipork")
                    .Item("ec_oranno") = dttMovord.Rows(0)("mo_anno")
                    .Item("ec_orserie") = dttMovord.Rows(0)("mo_serie")
                    .Item("ec_ornum") = dttMovord.Rows(0)("mo_numord")
                    .Item("ec_orriga") = dttMovord.Rows(0)("mo_riga")
                    .Item("ec_codiva") = dttMovord.Rows(0)("mo_codiva")
                    ' The flag is set only while ec_matric is written and is lowered immediately
                    ' after, so the other assignments run with it off.
                    oCleBoll.bInImportRigheOrd = True
                    .Item("ec_matric") = dttMovord.Rows(0)("mo_matric")
                    oCleBoll.bInImportRigheOrd = False
                    ' Weight is quantity times net weight, for example 3 times 0.25 gives 0.75.
                    .Item("ec_massakg") = NTSCDec(dttMovord.Rows(0)("mo_quant")) * NTSCDec(dtrArti("ar_pesonet"))
                Else
                    .Item("ec_unmis") = dtrRic("RI_UNMIS")
                    .Item("ec_quant") = NTSCDec(IIf((strTipork = "M" Or strTipork = "Z"), NTSCDec(dtrRic("RI_QUANT")), NTSCDec(dtrRic("RI_QUANTFA"))))
                    .Item("ec_prezzo") = NTSCDec(IIf((strTipork = "M" Or strTipork = "Z"), NTSCDec(dtrRic("RI_PREZZO")), NTSCDec(dtrRic("RI_PREZZOFA"))))
                    ' The spare part's VAT code is used only when the new row has none yet.
                    If NTSCInt(.Item("ec_codiva")) = 0 Then .Item("ec_codiva") = dtrRic("RI_CODIVA")
                    oCleBoll.bInImportRigheOrd = True
                    .Item("ec_matric") = dtrRic("RI_MATRIC")
                    oCleBoll.bInImportRigheOrd = False
                    .Item("ec_massakg") = NTSCDec(IIf((strTipork = "M" Or strTipork = "Z"), NTSCDec(dtrRic("RI_QUANT")), NTSCDec(dtrRic("RI_QUANTFA")))) * NTSCDec(dtrArti("ar_pesonet"))
                End If
                .Item("ec_codnomc") = dtrArti("ar_codnomc")

                .Item("ec_massaum2") = dQtaIntra2
                .Item("ec_proorig") = dtrArti("ar_paeorig")
                .Item("ec_percvst") = dtrArti("ar_percvst")
                ' A cost family is looked for first on the order row, then on the spare part, then
                ' on the first NNCHIAM row; if all are blank the field is left as it was.
                If bRicAGeni AndAlso dttMovord.Rows.Count > 0 AndAlso NTSCStr(dttMovord.Rows(0)("mo_codcfam")).Trim <> "" Then
                    .Item("ec_codcfam") = dttMovord.Rows(0)("mo_codcfam")
                Else
                    If NTSCStr(dtrRic("ri_codcfam")).Trim <> "" Then
                        .Item("ec_codcfam") = dtrRic("ri_codcfam")
                    ElseIf NTSCStr(dsShared.Tables("NNCHIAM").Rows(0)("op_codcfam")).Trim <> "" Then
                        .Item("ec_codcfam") = dsShared.Tables("NNCHIAM").Rows(0)("op_codcfam")
                    End If
                End If
                If bRicAGeni AndAlso dttMovord.Rows.Count > 0 AndAlso NTSCInt(dttMovord.Rows(0)("mo_commeca")) <> 0 Then
                    .Item("ec_commeca") = NTSCInt(dttMovord.Rows(0)("mo_commeca"))
                Else
                    ' Unlike the other fallbacks, op_commeca is copied even when it is 0.
                    .Item("ec_commeca") = NTSCInt(dsShared.Tables("NNCHIAM").Rows(0)("op_commeca"))
                End If
                If bRicAGeni AndAlso dttMovord.Rows.Count > 0 Then
                    .Item("ec_valore") = dttMovord.Rows(0)("mo_valore")
                    ' Lot and empties code are set only from the order row; otherwise they keep
                    ' their values from AggiungiRigaCorpo.
                    .Item("ec_lotto") = dttMovord.Rows(0)("mo_lotto")
                    .Item("ec_codvuo") = dttMovord.Rows(0)("mo_codvuo")
                Else
                    .Item("ec_valore") = NTSCDec(IIf((strTipork = "M" Or strTipork = "Z"), NTSCDec(dtrRic("RI_VALORE")), NTSCDec(dtrRic("RI_VALOREFA"))))
                End If
                ' Same three-level fallback as the cost family, testing for nonzero codes instead
                ' of blank strings.
                If bRicAGeni AndAlso dttMovord.Rows.Count > 0 AndAlso NTSCInt(dttMovord.Rows(0)("mo_codcena")) <> 0 Then
                    .Item("ec_codcena") = dttMovord.Rows(0)("mo_codcena")
                ElseIf NTSCInt(dtrRic("ri_codcena")) <> 0 Then
                    .Item("ec_codcena") = dtrRic("ri_codcena")
                ElseIf NTSCInt(dsShared.Tables("NNCHIAM").Rows(0)("op_codcena")) <> 0 Then
                    .Item("ec_codcena") = dsShared.Tables("NNCHIAM").Rows(0)("op_codcena")
                End If
                If bRicAGeni AndAlso dttMovord.Rows.Count > 0 Then
                    .Item("ec_note") = dttMovord.Rows(0)("mo_note")
                    .Item("ec_flkit") = dttMovord.Rows(0)("mo_flkit")
                    .Item("ec_ktriga") = dttMovord.Rows(0)("mo_ktriga")
                Else
                    .Item("ec_note") = strNote
                    .Item("ec_flkit") = dtrArti("ar_tipokit")
                End If
                ' Last update, start and end dates all take the same date, strNuosData.
                .Item("ec_ultagg") = NTSCDate(strNuosData)
                .Item("ec_perqta") = dtrArti("ar_perqta")
                .Item("ec_datini") = NTSCDate(strNuosData)
                .Item("ec_datfin") = NTSCDate(strNuosData)

                'ubicazione
                .Item("ec_ubicaz") = strUbicaz

                ' When the row manages lots or job orders and the value is still 0, it defaults to
                ' 1.
                If NTSCStr(.Item("xxo_geslotti")) = "S" And NTSCInt(.Item("ec_lotto")) = 0 Then .Item("ec_lotto") = 1
                If NTSCStr(.Item("xxo_gescomm")) = "S" And NTSCInt(.Item("ec_commeca")) = 0 Then .Item("ec_commeca") = 1

                ' Types "M" and "Z" always get all six discounts set to 0.
                If strTipork = "M" Or strTipork = "Z" Then
                    .Item("ec_scont1") = 0
                    .Item("ec_scont2") = 0
                    .Item("ec_scont3") = 0
                    .Item("ec_scont4") = 0
                    .Item("ec_scont5") = 0
                    .Item("ec_scont6") = 0
                Else
                    If bRicAGeni AndAlso dttMovord.Rows.Count > 0 Then
                        .Item("ec_scont1") = NTSCDec(dttMovord.Rows(0)("mo_scont1"))
                        .Item("ec_scont2") = NTSCDec(dttMovord.Rows(0)("mo_scont2"))
                        .Item("ec_scont3") = NTSCDec(dttMovord.Rows(0)("mo_scont3"))
                        .Item("ec_scont4") = NTSCDec(dttMovord.Rows(0)("mo_scont4"))
                        .Item("ec_scont5") = NTSCDec(dttMovord.Rows(0)("mo_scont5"))
                        .Item("ec_scont6") = NTSCDec(dttMovord.Rows(0)("mo_scont6"))
                    Else
                        .Item("ec_scont1") = NTSCDec(dtrRic("ri_scontfa1"))
                        .Item("ec_scont2") = NTSCDec(dtrRic("ri_scontfa2"))
                        .Item("ec_scont3") = NTSCDec(dtrRic("ri_scontfa3"))
                        .Item("ec_scont4") = NTSCDec(dtrRic("ri_scontfa4"))
                        .Item("ec_scont5") = NTSCDec(dtrRic("ri_scontfa5"))
                        .Item("ec_scont6") = NTSCDec(dtrRic("ri_scontfa6"))
                    End If
                End If


                'Valorizzo le provvigioni sulla riga di estrazione movimenti
                .Item("ec_ricimp") = strRicimp
                .Item("ec_provv") = dProvv
                ' ec_vprovv is written only for a per-unit commission; in the percentage case the
                ' computed dVProvv is not stored and ec_vprovv keeps its earlier value.
                If strRicimp = "S" Then
                    .Item("ec_vprovv") = dVProvv
                End If

            End With
            ' ec_coddivi is cleared first and then set from the TABTPBF entry of the document's
            ' et_tipobf, but only when dttPeca has a first row with tb_richdivi "S" and et_tipobf
            ' is nonzero and found.
            If bCa2 Then
                oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1).Item("ec_coddivi") = 0
                If dttPeca.Rows.Count > 0 Then
                    If NTSCStr(dttPeca.Rows(0)("tb_richdivi")) = "S" Then
                        If NTSCInt(oCleBoll.dttET.Rows(0)("et_tipobf")) <> 0 And oCldGchi.ValCodiceDb(NTSCStr(oCleBoll.dttET.Rows(0)("et_tipobf")), strDittaCorrente, "TABTPBF", "N", "", dttTipoBF, "", "", "") Then
                            oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1).Item("ec_coddivi") = dttTipoBF.Rows(0)("tb_coddivi")
                        End If
                    End If
                End If
            End If

            Return True
        Catch ex As Exception
            ' Depending on GestErrorCallThrow, the error is either rethrown as NTSException or
            ' sent as a remote event and swallowed.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Guarantees the flag is off even when an exception occurs between the two assignments
            ' around ec_matric.
            oCleBoll.bInImportRigheOrd = False
        End Try
    End Function

End Class
