Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLU_STD
Imports System.Data.SqlClient
Imports SytaVan.CLE__APP
Imports SytaVan.CLU_REP_STD
Imports SytaVan.CLU_Storage_Utils

Partial Public Class CLECSGCHI
	Inherits CLE__BASE
	'*****************************************
	'Variabili Gestite dalla Classe
	'*****************************************

	'********************
	'Variabili Ereditate
	'********************

    ' Ereditato da altro archivio



#Region "Metodi rgs"

    ''' <summary>
    ''' Fills row 0 of oCleBoll.dttET for a new document and returns True; nothing here saves it.
    ''' strNuosData must be set before the call, and dttPeca too when bCa2 is True. The nCausale and
    ''' lCodchia parameters hide the class fields of the same name.
    ''' </summary>
    Public Overridable Function ScaricaRicambiInsertTestmag(ByVal strDitta As String, ByVal lContoTmp As Integer, _
                                                            ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                                            ByVal strlbDescodlead As String, ByVal nTipobf As Integer, _
                                                            ByVal nCodpaga As Integer, ByVal nAgent1 As Integer, ByVal nCodntra As Integer, _
                                                            ByVal nListino As Integer, ByVal nControp As Integer, _
                                                            ByVal dScopaga As Decimal, ByVal nMagaz As Integer, ByVal nMagaz2 As Integer, _
                                                            ByVal nVettor1 As Integer, ByVal nCaustra As Integer, ByVal strPorto As String, ByVal nCodese As Integer, _
                                                            ByVal lCoddest As Integer, ByVal nAgent2 As Integer, ByVal strNote As String, ByVal nCausale As Integer, _
                                                            ByVal nCodcena As Integer, _
                                                            ByVal lAbi As Integer, ByVal lCab As Integer, ByVal strBanc1 As String, ByVal strBanc2 As String, ByVal nVettor2 As Integer, _
                                                            ByVal nCodbanc As Integer, ByVal nAnnoTCO As Integer, ByVal nCodstagTCO As Integer, ByVal lCommeca As Integer, _
                                                            ByVal strFamprod As String, ByVal lCodchia As Integer, ByVal lCodattc As Integer, _
                                                            ByVal dtrTmp As DataRow, ByVal bCa2 As Boolean) As Boolean

        ' Storico:
        ' Descrizione: Funzione che tramite invoke dell'mgdocid, inserisce un testata chiamata VEMAGMI 
        '              in modo tale da contenere i dati che verranno inseriti con il successivo invoke
        '              della funzione GdocId_InsertM_Temp
        ' Modifiche:
        ' Attenzione: La funzione è diversa per il campo dell'emessa fatture, Il campo è et_datdoc e è
        '             coinvolto nel join delle testate magazzino poichè da quello si ricava l'ordinamento!!

        Dim bDisabilitaCheckAnnoDataPrec As Boolean

        Dim dttTmp As New DataTable


        Try

            If oCleBoll Is Nothing Then
                ' Se non è stata aperta una connessione tale che sia istanziato un riferimento a documento di vendita
                ' (il che si verifica nel caso di più movimentazioni di magazzino con l'uso dell'SQL serializzabile)
                ' si procede con l'inizializzazione della classe secondo un tipo di apertura in lettura ed un filtro su disattivato

                If Me.InitVeBoll = False Then Return False

            End If

            ' Saved before being changed so that the Finally block can restore the caller's value
            ' rather than a fixed one.
            bDisabilitaCheckAnnoDataPrec = oCleBoll.bDisabilitaCheckAnnoData

            oCleBoll.bDisabilitaCheckAnnoData = True


            ' Creates the header row that every write below sets through Rows(0), so it must come
            ' first.
            oCleBoll.NuovoDocumento(strDittaCorrente, strTipork, nAnno, strSerie, lNumdoc)

            oCleBoll.bInNuovoDocSilent = True

            oCleBoll.dttET.Rows(0)("et_conto") = lContoTmp
            oCleBoll.dttET.Rows(0)("et_tipobf") = nTipobf
            oCleBoll.dttET.Rows(0)("et_magaz") = nMagaz
            oCleBoll.dttET.Rows(0)("et_magaz2") = nMagaz2
            oCleBoll.dttET.Rows(0)("et_codese") = nCodese

            oCleBoll.dttET.Rows(0)("et_anno") = nAnno

            ' NTSCDate must be able to read strNuosData. The same date also fills et_datapag,
            ' et_ultagg and et_dtcomiva.
            oCleBoll.dttET.Rows(0)("et_datdoc") = NTSCDate(Me.strNuosData)

            ' Riferimento, applicato solo nella registrazione della merce verso il cliente
            ' cioè quando tipork = TI e CLi (Richiesta mail 13/01/2016)
            If NTSCStr(IIf(lContoTmp = lContoScarico, strlbDescodlead, "")).Length > 50 Then
                oCleBoll.dttET.Rows(0)("et_riferim") = NTSCStr(IIf(lContoTmp = lContoScarico, strlbDescodlead, "")).Substring(0, 50)
            Else
                oCleBoll.dttET.Rows(0)("et_riferim") = NTSCStr(IIf(lContoTmp = lContoScarico, strlbDescodlead, ""))
            End If

            oCleBoll.dttET.Rows(0)("et_codpaga") = nCodpaga

            oCleBoll.dttET.Rows(0)("et_datapag") = NTSCDate(Me.strNuosData)

            oCleBoll.dttET.Rows(0)("et_codagen") = nAgent1

            oCleBoll.dttET.Rows(0)("et_codntra") = nCodntra
            oCleBoll.dttET.Rows(0)("et_listino") = nListino
            oCleBoll.dttET.Rows(0)("et_controp") = nControp
            oCleBoll.dttET.Rows(0)("et_scopag") = dScopaga

            oCleBoll.dttET.Rows(0)("et_vettor") = nVettor1
            oCleBoll.dttET.Rows(0)("et_caustra") = nCaustra

            oCleBoll.dttET.Rows(0)("et_porto") = strPorto

            oCleBoll.dttET.Rows(0)("et_coddest") = lCoddest

            oCleBoll.dttET.Rows(0)("et_codagen2") = nAgent2

            oCleBoll.dttET.Rows(0)("et_note") = strNote

            oCleBoll.dttET.Rows(0)("et_causale") = (nCausale)
            oCleBoll.dttET.Rows(0)("et_codcena") = (nCodcena)
            oCleBoll.dttET.Rows(0)("et_commeca") = (lCommeca)

            oCleBoll.dttET.Rows(0)("et_codcfam") = strFamprod

            oCleBoll.dttET.Rows(0)("et_abi") = lAbi
            oCleBoll.dttET.Rows(0)("et_cab") = lCab
            oCleBoll.dttET.Rows(0)("et_banc1") = strBanc1
            oCleBoll.dttET.Rows(0)("et_banc2") = strBanc2

            oCleBoll.dttET.Rows(0)("et_ultagg") = NTSCDate(Me.strNuosData)
            oCleBoll.dttET.Rows(0)("et_vettor2") = nVettor2

            oCleBoll.dttET.Rows(0)("et_dtcomiva") = NTSCDate(Me.strNuosData)

            oCleBoll.dttET.Rows(0)("et_codbanc") = nCodbanc

            oCleBoll.dttET.Rows(0)("et_opnome") = oApp.User.Nome

            oCleBoll.dttET.Rows(0)("et_annotco") = nAnnoTCO

            oCleBoll.dttET.Rows(0)("et_codstag") = nCodstagTCO

            oCleBoll.dttET.Rows(0)("et_codchia") = lCodchia


            oCleBoll.dttET.Rows(0)("et_codattc") = lCodattc


            ' Customer and division are reset to 0 and filled only when the first row of dttPeca
            ' has the matching flag set to "S". An empty dttPeca leaves both at 0.
            If bCa2 Then

                oCleBoll.dttET.Rows(0)("et_codcli") = 0

                If dttPeca.Rows.Count > 0 AndAlso NTSCStr(dttPeca.Rows(0)("tb_richcli")) = "S" Then

                    ' The customer defaults to the account just set. A non-zero op_conto in the
                    ' first NNCHIAM row takes its place, so NNCHIAM needs at least one row here.
                    oCleBoll.dttET.Rows(0)("et_codcli") = oCleBoll.dttET.Rows(0)("et_conto")

                    If NTSCInt(dsShared.Tables!NNCHIAM.Rows(0)("op_conto")) <> 0 Then
                        oCleBoll.dttET.Rows(0)("et_codcli") = NTSCInt(dsShared.Tables!NNCHIAM.Rows(0)("op_conto"))

                    End If

                End If

                oCleBoll.dttET.Rows(0)("et_coddivi") = 0

                If dttPeca.Rows.Count > 0 AndAlso NTSCStr(dttPeca.Rows(0)("tb_richdivi")) = "S" Then

                    If NTSCInt(oCleBoll.dttET.Rows(0)("et_tipobf")) <> 0 _
                    And oCldGchi.ValCodiceDb(NTSCStr(oCleBoll.dttET.Rows(0)("et_tipobf")), strDittaCorrente, "TABTPBF", "N", "", dttTmp, "", "", "") Then
                        ' The division comes from the first row that ValCodiceDb puts into dttTmp
                        ' for the document type in TABTPBF.
                        oCleBoll.dttET.Rows(0)("et_coddivi") = dttTmp.Rows(0)("tb_coddivi")

                    End If

                End If

            End If


            Return True


        Catch exc As Exception

            ' When the error is not rethrown, the function ends without a Return and so gives
            ' False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(exc, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(exc, Me, , oApp.InfoError)))
            End If

        Finally
            ' Runs on every exit, including errors, so the caller's year/date check setting is put
            ' back and stays off only while this header is built. There is nothing to put back when
            ' the engine could not be created.
            If oCleBoll IsNot Nothing Then oCleBoll.bDisabilitaCheckAnnoData = bDisabilitaCheckAnnoDataPrec

        End Try


    End Function

#End Region

End Class
