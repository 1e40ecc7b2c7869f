' The entity's own data layer: created by CLE__BASE.Init from the name "BDCSGCHI".
Public Class CLDCSGCHI
    Inherits CLD__BASE

    Public Overridable Function GetTabpeca(ByVal strDitta As String, ByRef dttPeca As DataTable) As Boolean
        dttPeca = OpenRecordset("SELECT * FROM TABPECA WHERE codditt = @p0", strDitta)
        Return True
    End Function

    Private Const CHIA_SQL_CONTRATTO As String = "SELECT c.*, r.nnr_progr, r.nnr_codart, r.nnr_matric, r.nnr_datadec, r.nnr_datascad, r.nnr_statusp, r.nnr_importo " &
        "FROM NNCONTRAS c INNER JOIN NNRINNOVI r ON r.codditt = c.codditt AND r.nnr_numcontr = c.nnc_numcontr " &
        "WHERE c.codditt = @p0 AND c.nnc_numcontr = @p1 AND c.nnc_conto = @p2 AND c.nnc_tipo = @p3"

    ''' <summary>True when the customer account of the lead has a fixed block (ANAGRA an_blocco = 'S').</summary>
    Public Overridable Function ContoLeadBloccato(ByVal strDitta As String, ByVal lCodlead As Integer) As Boolean
        Dim dtt As DataTable = OpenRecordset("SELECT a.an_blocco FROM LEADS l INNER JOIN ANAGRA a ON a.codditt = l.codditt AND a.an_conto = l.le_conto " &
                                             "WHERE l.codditt = @p0 AND l.le_codlead = @p1", strDitta, lCodlead)
        Return dtt.Rows.Count > 0 AndAlso NTSCStr(dtt.Rows(0)("an_blocco")) = "S"
    End Function

    ''' <summary>The active contract with its renewal that covers the date (culture short date) for the account.</summary>
    Public Overridable Function GetContratto(ByVal strDitta As String, ByVal lNumcontr As Integer, ByVal lConto As Integer, ByVal strData As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset(CHIA_SQL_CONTRATTO & " AND date(r.nnr_datadec) <= date(@p4) AND date(r.nnr_datascad) >= date(@p4) ORDER BY r.nnr_datadec DESC",
                            strDitta, lNumcontr, lConto, "A", NTSCDate(strData))
        Return True
    End Function

    ''' <summary>The active contract of the account not renewed up to the date: its renewals ended before it, latest first.</summary>
    Public Overridable Function GetRinnovoContratto(ByVal strDitta As String, ByVal lNumcontr As Integer, ByVal lConto As Integer, ByVal strData As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset(CHIA_SQL_CONTRATTO & " AND date(r.nnr_datascad) < date(@p4) ORDER BY r.nnr_datascad DESC",
                            strDitta, lNumcontr, lConto, "A", NTSCDate(strData))
        Return True
    End Function

    ''' <summary>The renewals of the active contract that start after the date, earliest first.</summary>
    Public Overridable Function GetRinnovoSuccessivo(ByVal strDitta As String, ByVal lNumcontr As Integer, ByVal lConto As Integer, ByVal strData As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset(CHIA_SQL_CONTRATTO & " AND date(r.nnr_datadec) > date(@p4) ORDER BY r.nnr_datadec",
                            strDitta, lNumcontr, lConto, "A", NTSCDate(strData))
        Return True
    End Function

    ''' <summary>Table NNCONTRAS: the contract with the call type (tb_codtchi) of its contract type.</summary>
    Public Overridable Function GetNumContr(ByVal strDitta As String, ByVal strNumcontr As String, ByRef ds As DataSet) As Boolean
        ds = New DataSet
        ds.Tables.Add(ChiaTabella("NNCONTRAS", "SELECT c.*, IFNULL(t.tb_codtchi, 0) AS tb_codtchi FROM NNCONTRAS c " &
                                  "LEFT JOIN TABTCON t ON t.codditt = c.codditt AND t.tb_codtcon = c.nnc_codtcon " &
                                  "WHERE c.codditt = @p0 AND c.nnc_numcontr = @p1", strDitta, NTSCInt(strNumcontr)))
        Return ds.Tables("NNCONTRAS").Rows.Count > 0
    End Function

    ''' <summary>Table NNPREPAG: the prepaid package with that number.</summary>
    Public Overridable Function GetPrepag(ByVal strDitta As String, ByVal strIdprepag As String, ByRef ds As DataSet) As Boolean
        ds = New DataSet
        ds.Tables.Add(ChiaTabella("NNPREPAG", "SELECT * FROM NNPREPAG WHERE codditt = @p0 AND nnp_numprep = @p1", strDitta, NTSCInt(strIdprepag)))
        Return ds.Tables("NNPREPAG").Rows.Count > 0
    End Function

    ''' <summary>Table NNPREPAG: the prepaid package (bought hours nnp_qtaore or value nnp_valtick).</summary>
    Public Overridable Function GetPrepagato(ByVal strDitta As String, ByVal strIdprepag As String, ByRef ds As DataSet) As Boolean
        Return GetPrepag(strDitta, strIdprepag, ds)
    End Function

    ''' <summary>Table NNCHIAM, column Somma: value ('T') or hours of the package charged ('R') by the other calls.</summary>
    Public Overridable Function GetPrepagatoUsato(ByVal strDitta As String, ByVal strFattantic As String, ByVal lCodchia As Integer, ByVal strIdprepag As String, ByRef ds As DataSet) As Boolean
        Dim strColonna As String = If(strFattantic = "T", "acd_valorefa", "acd_quantfa")
        ds = New DataSet
        ds.Tables.Add(ChiaTabella("NNCHIAM", "SELECT SUM(d." & strColonna & ") AS Somma FROM ATTCONSCD d " &
                                  "INNER JOIN ATTCONSC a ON a.codditt = d.codditt AND a.ac_codattc = d.acd_codattc " &
                                  "WHERE d.codditt = @p0 AND a.ac_idprepag = @p1 AND a.ac_codchia <> @p2 AND d.acd_tipoadde = @p3",
                                  strDitta, NTSCInt(strIdprepag), lCodchia, "R"))
        Return True
    End Function

    ''' <summary>Table Contofat/Descontofat: the billing account (an_contofat) of the lead's customer.</summary>
    Public Overridable Function RitornaContoFatturazione(ByVal strDitta As String, ByVal lCodlead As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT f.an_conto AS Contofat, f.an_descr1 AS Descontofat FROM LEADS l " &
                            "INNER JOIN ANAGRA a ON a.codditt = l.codditt AND a.an_conto = l.le_conto " &
                            "INNER JOIN ANAGRA f ON f.codditt = a.codditt AND f.an_conto = a.an_contofat " &
                            "WHERE l.codditt = @p0 AND l.le_codlead = @p1", strDitta, lCodlead)
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>Table TABTCHI: the default charge type of spare parts (tb_tipoadderi) of the call type.</summary>
    Public Overridable Function GetDefaultValueTipoAddebRicambi(ByVal strDitta As String, ByVal strCodtchi As String, ByRef ds As DataSet) As Boolean
        ds = New DataSet
        ds.Tables.Add(ChiaTabella("TABTCHI", "SELECT tb_tipoadderi FROM TABTCHI WHERE codditt = @p0 AND tb_codtchi = @p1", strDitta, NTSCInt(strCodtchi)))
        Return ds.Tables("TABTCHI").Rows.Count > 0
    End Function

    ''' <summary>Unit cost and price of the worker (TABCOPE) associated with the operator; False when there is none.</summary>
    Public Overridable Function RitornaPrezziOperaioAssociato(ByVal strDitta As String, ByVal lOpinc As Integer, ByRef dCosto As Decimal, ByRef dPrezzo As Decimal) As Boolean
        Dim dtt As DataTable = OpenRecordset("SELECT c.tb_cosmedio, c.tb_prezzo FROM ORGANIG o INNER JOIN TABCOPE c ON c.codditt = o.codditt AND c.tb_codcope = o.og_codcope " &
                                             "WHERE o.codditt = @p0 AND o.og_progr = @p1", strDitta, lOpinc)
        If dtt.Rows.Count = 0 Then Return False
        dPrezzo = NTSCDec(dtt.Rows(0)("tb_prezzo"))
        ' setting 2 = cost equal to the price, otherwise the average cost
        If GetSettingBus("BSCSGCHI", "OPZIONI", ".", "CostoManDaTabcope", "0", " ", "0").Trim = "2" Then
            dCosto = dPrezzo
        Else
            dCosto = NTSCDec(dtt.Rows(0)("tb_cosmedio"))
        End If
        Return True
    End Function

    ''' <summary>Decimals of the amounts in the currency (TABVALU tb_ndec) of the current company.</summary>
    Public Overridable Function TrovaNdec(ByVal nValuta As Integer) As Integer
        Dim dtt As DataTable = OpenRecordset("SELECT tb_ndec FROM TABVALU WHERE codditt = @p0 AND tb_codvalu = @p1", oApp.Ditta, nValuta)
        If dtt.Rows.Count = 0 Then Return 2
        Return NTSCInt(dtt.Rows(0)("tb_ndec"))
    End Function

    ''' <summary>A new DataSet with the call (none when new) and its activities, details, spare parts and serials, with the xx_ columns of the screen.</summary>
    Public Overridable Function ApriChiamata(ByVal strDitta As String, ByVal lCodchia As Integer, ByVal bNuovo As Boolean, ByRef ds As DataSet) As Boolean
        ds = New DataSet
        Dim aTab() As DataTable = {
            ChiaTabella("NNCHIAM", "SELECT * FROM NNCHIAM WHERE codditt = @p0 AND op_codchia = @p1", strDitta, lCodchia),
            ChiaTabella("ATTPREVC", "SELECT * FROM ATTPREVC WHERE codditt = @p0 AND ap_codchia = @p1 ORDER BY ap_codattp", strDitta, lCodchia),
            ChiaTabella("ATTPREVCD", "SELECT * FROM ATTPREVCD WHERE codditt = @p0 AND apd_codattp IN " &
                        "(SELECT ap_codattp FROM ATTPREVC WHERE codditt = @p0 AND ap_codchia = @p1) ORDER BY apd_codattp, apd_riga", strDitta, lCodchia),
            ChiaTabella("ATTCONSC", "SELECT * FROM ATTCONSC WHERE codditt = @p0 AND ac_codchia = @p1 ORDER BY ac_codattc", strDitta, lCodchia),
            ChiaTabella("ATTCONSCD", "SELECT * FROM ATTCONSCD WHERE codditt = @p0 AND acd_codattc IN " &
                        "(SELECT ac_codattc FROM ATTCONSC WHERE codditt = @p0 AND ac_codchia = @p1) ORDER BY acd_codattc, acd_riga", strDitta, lCodchia),
            ChiaTabella("NNRICAMBI", "SELECT * FROM NNRICAMBI WHERE codditt = @p0 AND ri_codchia = @p1 ORDER BY ri_codrica", strDitta, lCodchia),
            ChiaTabella("NNCHIMAT", "SELECT * FROM NNCHIMAT WHERE codditt = @p0 AND cm_codchia = @p1 ORDER BY cm_codart, cm_matric", strDitta, lCodchia)}
        For Each dtt As DataTable In aTab
            If bNuovo Then dtt.Rows.Clear()
            ds.Tables.Add(dtt)
        Next

        ChiaColonne(ds.Tables("NNCHIAM"), GetType(String), "xx_codlead", "xx_opricc", "xx_respcl", "xx_opresp", "xx_opinc", "xx_codperv", "xx_codart",
                    "xx_codtchi", "xx_codprob", "xx_codmsos", "xx_commeca", "xx_contofat", "xx_contofatf", "xx_codcena", "xx_codcfam", "nnp_fattantic")
        ChiaColonne(ds.Tables("NNCHIAM"), GetType(Decimal), "xx_orachia", "xx_orascad", "xx_orachiu")
        ChiaColonne(ds.Tables("ATTPREVC"), GetType(String), "xx_codtchi", "xx_codtaco", "xx_prevcons", "xx_apopinc")
        ChiaColonne(ds.Tables("ATTPREVC"), GetType(Decimal), "xx_oraprev")
        ChiaColonne(ds.Tables("ATTCONSC"), GetType(String), "xx_acopinc", "xx_accodattp")
        ChiaColonne(ds.Tables("ATTCONSC"), GetType(Decimal), "xx_oraesec")
        ChiaColonne(ds.Tables("ATTPREVCD"), GetType(String), "xx_apdcontoca", "xx_apdcodlavo", "xx_apdcodart")
        ChiaColonne(ds.Tables("ATTPREVCD"), GetType(Decimal), "xx_quant", "xx_quantfa")
        ChiaColonne(ds.Tables("ATTCONSCD"), GetType(String), "xx_acdcontoca", "xx_acdcodlavo", "xx_acdcodart")
        ChiaColonne(ds.Tables("ATTCONSCD"), GetType(Decimal), "xxx_quant", "xxx_quantfa")
        ChiaColonne(ds.Tables("NNRICAMBI"), GetType(String), "xx_codiva", "xx_controp", "xx_causale", "xx_codmaga", "xx_contoca", "xx_codcena",
                    "xx_codcfam", "xx_commeca", "xx_contropco", "xx_mmtiporkf", "xx_seleziona")
        ChiaColonne(ds.Tables("NNCHIMAT"), GetType(String), "xx_codart")

        For Each r As DataRow In ds.Tables("NNCHIAM").Rows
            Dim strLead As String = ""
            Dim dttLead As DataTable = Nothing
            If ValCodiceDb(NTSCStr(r("op_codlead")), strDitta, "LEADS", "N", "", dttLead) Then
                For Each strCol As String In {"le_descr1", "le_citta", "le_indir"}
                    Dim strParte As String = NTSCStr(dttLead.Rows(0)(strCol)).Trim
                    If strParte <> "" Then strLead &= If(strLead = "", "", vbCrLf) & strParte
                Next
            End If
            r("xx_codlead") = strLead
            r("xx_opricc") = ChiaOrganig(strDitta, r("op_opricc"))
            r("xx_respcl") = ChiaOrganig(strDitta, r("op_respcl"))
            r("xx_opresp") = ChiaOrganig(strDitta, r("op_opresp"))
            r("xx_opinc") = ChiaOrganig(strDitta, r("op_opinc"))
            r("xx_codperv") = ChiaDescr(strDitta, "TABPERV", r("op_codperv"))
            r("xx_codart") = ChiaDescr(strDitta, "ARTICO", r("op_codart"), "S")
            r("xx_codtchi") = ChiaDescr(strDitta, "TABTCHI", r("op_codtchi"))
            r("xx_codprob") = ChiaDescr(strDitta, "TABPROB", r("op_codprob"))
            r("xx_codmsos") = ChiaDescr(strDitta, "TABMSOS", r("op_codmsos"))
            r("xx_commeca") = ChiaDescr(strDitta, "COMMESS", r("op_commeca"))
            r("xx_contofat") = ChiaDescr(strDitta, "ANAGRA", r("op_contofat"))
            r("xx_contofatf") = ChiaDescr(strDitta, "ANAGRA", r("op_contofatf"))
            r("xx_codcena") = ChiaDescr(strDitta, "TABCENA", r("op_codcena"))
            r("xx_codcfam") = ChiaDescr(strDitta, "TABCFAM", r("op_codcfam"), "S")
            r("xx_orachia") = ConvOra100Ora60(NTSCDec(r("op_orachia")))
            r("xx_orascad") = ConvOra100Ora60(NTSCDec(r("op_orascad")))
            r("xx_orachiu") = ConvOra100Ora60(NTSCDec(r("op_orachiu")))
            r("nnp_fattantic") = NTSCStr(ChiaValore("SELECT nnp_fattantic FROM NNPREPAG WHERE codditt = @p0 AND nnp_numprep = @p1", strDitta, NTSCInt(r("op_idprepag"))))
        Next

        For Each r As DataRow In ds.Tables("ATTPREVC").Rows
            Dim strDes As String = ""
            Dim dttTaco As DataTable = Nothing
            r("xx_oraprev") = ConvOra100Ora60(NTSCDec(r("ap_oraprev")))
            r("xx_codtchi") = ChiaDescr(strDitta, "TABTCHI", r("ap_codtchi"))
            If ValCodiceDb(NTSCStr(r("ap_codtaco")), strDitta, "TABTACO", "N", strDes, dttTaco) Then r("xx_prevcons") = NTSCStr(dttTaco.Rows(0)("tb_prevcons"))
            r("xx_codtaco") = strDes
            r("xx_apopinc") = ChiaOrganig(strDitta, r("ap_opinc"))
        Next

        For Each r As DataRow In ds.Tables("ATTCONSC").Rows
            r("xx_oraesec") = ConvOra100Ora60(NTSCDec(r("ac_oraesec")))
            r("xx_acopinc") = ChiaOrganig(strDitta, r("ac_opinc"))
            r("xx_accodattp") = NTSCStr(ChiaValore("SELECT ap_oggetto FROM ATTPREVC WHERE codditt = @p0 AND ap_codattp = @p1", strDitta, NTSCInt(r("ac_codattp"))))
        Next

        For Each r As DataRow In ds.Tables("ATTPREVCD").Rows
            r("xx_quant") = ChiaQuantita(r, "apd_quant", "apd_tiporiga")
            r("xx_quantfa") = ChiaQuantita(r, "apd_quantfa", "apd_tiporiga")
            r("xx_apdcontoca") = ChiaDescr(strDitta, "ANAGCA", r("apd_contoca"))
            r("xx_apdcodlavo") = ChiaDescr(strDitta, "TABLAVO", r("apd_codlavo"))
            r("xx_apdcodart") = ChiaDescr(strDitta, "ARTICO", r("apd_codart"), "S")
        Next

        For Each r As DataRow In ds.Tables("ATTCONSCD").Rows
            r("xxx_quant") = ChiaQuantita(r, "acd_quant", "acd_tiporiga")
            r("xxx_quantfa") = ChiaQuantita(r, "acd_quantfa", "acd_tiporiga")
            r("xx_acdcontoca") = ChiaDescr(strDitta, "ANAGCA", r("acd_contoca"))
            r("xx_acdcodlavo") = ChiaDescr(strDitta, "TABLAVO", r("acd_codlavo"))
            r("xx_acdcodart") = ChiaDescr(strDitta, "ARTICO", r("acd_codart"), "S")
        Next

        For Each r As DataRow In ds.Tables("NNRICAMBI").Rows
            r("xx_codiva") = ChiaDescr(strDitta, "TABCIVA", r("ri_codiva"))
            r("xx_controp") = ChiaDescr(strDitta, "TABCOVE", r("ri_controp"))
            r("xx_causale") = ChiaDescr(strDitta, "TABCAUM", r("ri_causale"))
            r("xx_codmaga") = ChiaDescr(strDitta, "TABMAGA", r("ri_codmaga"))
            r("xx_contoca") = ChiaDescr(strDitta, "ANAGCA", r("ri_contoca"))
            r("xx_codcena") = ChiaDescr(strDitta, "TABCENA", r("ri_codcena"))
            r("xx_codcfam") = ChiaDescr(strDitta, "TABCFAM", r("ri_codcfam"), "S")
            r("xx_commeca") = ChiaDescr(strDitta, "COMMESS", r("ri_commeca"))
            r("xx_contropco") = ChiaDescr(strDitta, "TABCOVE", r("ri_contropco"))
            r("xx_mmtiporkf") = If(NTSCInt(r("ri_mmnumdocf")) <> 0, NTSCStr(r("ri_mmtiporkf")), "")
        Next

        For Each r As DataRow In ds.Tables("NNCHIMAT").Rows
            r("xx_codart") = ChiaDescr(strDitta, "ARTICO", r("cm_codart"), "S")
        Next

        ds.AcceptChanges()
        Return True
    End Function

    ''' <summary>Rewrites the call in one transaction: deletes its rows and inserts those of ds, stamping op_ultagg/op_opnome.</summary>
    Public Overridable Function SalvaChiamata(ByVal strEditMode As String, ByRef ds As DataSet, ByVal nModuli As Integer, ByVal nModuliSup As Integer, ByRef strMsg As String) As Boolean
        Try
            Dim dttChia As DataTable = ds.Tables("NNCHIAM").Copy
            Dim strDitta As String = NTSCStr(dttChia.Rows(0)("codditt"))
            If strDitta = "" Then strDitta = oApp.Ditta
            Dim lCodchia As Integer = NTSCInt(dttChia.Rows(0)("op_codchia"))
            Dim dtUltagg As Date = OraAlSecondo()
            For Each r As DataRow In dttChia.Rows
                r("op_ultagg") = dtUltagg
                r("op_opnome") = oApp.User.Nome
            Next
            ' analytic postings and timesheet go with module bit 128, and are rebuilt on each save
            Dim bRegistrazioni As Boolean = (nModuliSup And 128) <> 0 AndAlso (ds.Tables.Contains("PRIANA2") OrElse ds.Tables.Contains("LAVMANO"))

            BeginTrans()
            ChiaCancella(strDitta, lCodchia, bRegistrazioni)
            InsertRighe("NNCHIAM", dttChia)
            For Each strTab As String In {"ATTPREVC", "ATTPREVCD", "ATTCONSC", "ATTCONSCD", "NNRICAMBI", "NNCHIMAT"}
                InsertRighe(strTab, ds.Tables(strTab))
            Next
            If bRegistrazioni Then
                For Each strTab As String In {"PRIANA2", "LAVMANO"}
                    If ds.Tables.Contains(strTab) Then InsertRighe(strTab, ds.Tables(strTab))
                Next
            End If
            CommitTrans()

            ds.Tables("NNCHIAM").Rows(0)("op_ultagg") = dtUltagg
            ds.Tables("NNCHIAM").Rows(0)("op_opnome") = oApp.User.Nome
            Return True
        Catch ex As Exception
            RollbackTrans()
            strMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Deletes the call of ds with its activities, details, spare parts, serials and analytic postings and timesheet.</summary>
    Public Overridable Function DeleteChiamata(ByVal strMode As String, ByRef ds As DataSet, ByVal oPar As Object) As Boolean
        Dim dtr As DataRow = ds.Tables("NNCHIAM").Rows(0)
        Dim strDitta As String = NTSCStr(dtr("codditt"))
        If strDitta = "" Then strDitta = oApp.Ditta
        Try
            BeginTrans()
            ChiaCancella(strDitta, NTSCInt(dtr("op_codchia")), True)
            CommitTrans()
        Catch
            RollbackTrans()
            Throw
        End Try
        Return True
    End Function

    ''' <summary>Table ANAEXT: the extended data of the lead.</summary>
    Public Overridable Function GetAnaext(ByVal strDitta As String, ByVal strCodlead As String, ByRef ds As DataSet) As Boolean
        ds = New DataSet
        ds.Tables.Add(ChiaTabella("ANAEXT", "SELECT * FROM ANAEXT WHERE codditt = @p0 AND ae_codlead = @p1", strDitta, NTSCInt(strCodlead)))
        Return ds.Tables("ANAEXT").Rows.Count > 0
    End Function

    ''' <summary>The meter readings (NNMATRCONT) of article and serial on the date (culture short date); False only on error.</summary>
    Public Overridable Function GetNnmatrcont(ByVal strDitta As String, ByVal strCodart As String, ByVal strMatric As String, ByVal strData As String, ByRef dtt As DataTable) As Boolean
        dtt = ChiaTabella("NNMATRCONT", "SELECT * FROM NNMATRCONT WHERE codditt = @p0 AND mc_codart = @p1 AND mc_matric = @p2 AND date(mc_data) = date(@p3) ORDER BY mc_progr",
                          strDitta, strCodart, strMatric, NTSCDate(strData))
        Return True
    End Function

    ''' <summary>The last-save time (op_ultagg) of the call, as NTSCDate gives it.</summary>
    Public Overridable Function GetTimeStampNnchiam(ByVal strDitta As String, ByVal strCodchia As String) As Date
        Return NTSCDate(ChiaValore("SELECT op_ultagg FROM NNCHIAM WHERE codditt = @p0 AND op_codchia = @p1", strDitta, NTSCInt(strCodchia)))
    End Function

    ''' <summary>Reason (tb_tcaumag, tb_descaum) and warehouse (tb_tmagazz, tb_desmaga) of the document type of the unloading account.</summary>
    Public Overridable Function LeggiContoScarico(ByVal strDitta As String, ByVal lConto As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT t.tb_tcaumag, c.tb_descaum, t.tb_tmagazz, m.tb_desmaga FROM ANAGRA a " &
                            "INNER JOIN TABTPBF t ON t.codditt = a.codditt AND t.tb_codtpbf = a.an_codtpbf " &
                            "LEFT JOIN TABCAUM c ON c.codditt = t.codditt AND c.tb_codcaum = t.tb_tcaumag " &
                            "LEFT JOIN TABMAGA m ON m.codditt = t.codditt AND m.tb_codmaga = t.tb_tmagazz " &
                            "WHERE a.codditt = @p0 AND a.an_conto = @p1", strDitta, lConto)
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>The name of the ORGANIG person (og_descont og_descont2).</summary>
    Public Overridable Function LeggiOrganig(ByVal strDitta As String, ByVal lProgr As Integer, ByVal strTipork As String, ByRef strOut As String) As Boolean
        Dim dtt As DataTable = Nothing
        strOut = ""
        If Not ValCodiceDb(NTSCStr(lProgr), strDitta, "ORGANIG", "N", "", dtt) Then Return False
        strOut = (NTSCStr(dtt.Rows(0)("og_descont")) & " " & NTSCStr(dtt.Rows(0)("og_descont2"))).Trim
        Return True
    End Function

    ''' <summary>A DataSet with the company's rows of the named table.</summary>
    Public Overridable Function LeggiTabellaSemplice(ByVal strDitta As String, ByVal strTabella As String, ByRef ds As DataSet) As Boolean
        ds = New DataSet
        Dim strNome As String = NTSCStr(ChiaValore("SELECT name FROM sqlite_master WHERE type = @p0 AND name = @p1 COLLATE NOCASE", "table", strTabella))
        If strNome = "" Then Return False
        ds.Tables.Add(ChiaTabella(strTabella, "SELECT * FROM " & strNome & " WHERE codditt = @p0", strDitta))
        Return True
    End Function

    ''' <summary>The customer-service parameter row (TABPECS) of the company.</summary>
    Public Overridable Function LeggiTabpecs(ByVal strDitta As String, ByRef dtt As DataTable) As Boolean
        dtt = ChiaTabella("TABPECS", "SELECT * FROM TABPECS WHERE codditt = @p0", strDitta)
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>The private-customers account (TABPEVE tb_conclpriv) of the current company.</summary>
    Public Overridable Function LeggiTabpeve(ByRef lConclpriv As Integer) As Boolean
        Dim dtt As DataTable = OpenRecordset("SELECT tb_conclpriv FROM TABPEVE WHERE codditt = @p0", oApp.Ditta)
        lConclpriv = If(dtt.Rows.Count > 0, NTSCInt(dtt.Rows(0)("tb_conclpriv")), 0)
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>The SLA code of the contract's type (TABTCON tb_codtsla), else the default given.</summary>
    Public Overridable Function LeggiTabtsla(ByVal strDitta As String, ByVal lNumcontr As Integer, ByVal nSLADefault As Integer, ByRef nCodSLA As Integer) As Boolean
        nCodSLA = NTSCInt(ChiaValore("SELECT t.tb_codtsla FROM NNCONTRAS c INNER JOIN TABTCON t ON t.codditt = c.codditt AND t.tb_codtcon = c.nnc_codtcon " &
                                     "WHERE c.codditt = @p0 AND c.nnc_numcontr = @p1", strDitta, lNumcontr))
        If nCodSLA = 0 Then nCodSLA = nSLADefault
        Return True
    End Function

    ''' <summary>The release date (NNMATRICS rl_datril) of article and serial, as a short date; False when unknown.</summary>
    Public Overridable Function RitornaDataRilascio(ByVal strDitta As String, ByVal strCodart As String, ByVal strMatric As String, ByRef strData As String) As Boolean
        Dim oData As Object = ChiaValore("SELECT rl_datril FROM NNMATRICS WHERE codditt = @p0 AND rl_codart = @p1 AND rl_matric = @p2", strDitta, strCodart, strMatric)
        strData = ""
        If oData Is Nothing OrElse IsDBNull(oData) Then Return False
        strData = NTSCDate(oData).ToShortDateString
        Return True
    End Function

    ''' <summary>Deletes the call's rows in every table of the call (inside the open transaction).</summary>
    Private Sub ChiaCancella(ByVal strDitta As String, ByVal lCodchia As Integer, ByVal bRegistrazioni As Boolean)
        Const ATTC As String = "(SELECT ac_codattc FROM ATTCONSC WHERE codditt = @p0 AND ac_codchia = @p1)"
        If bRegistrazioni Then
            Execute("DELETE FROM PRIANA2 WHERE codditt = @p0 AND pa2_codattc <> 0 AND pa2_codattc IN " & ATTC, strDitta, lCodchia)
            Execute("DELETE FROM LAVMANO WHERE codditt = @p0 AND lcm_codattc <> 0 AND lcm_codattc IN " & ATTC, strDitta, lCodchia)
        End If
        Execute("DELETE FROM ATTPREVCD WHERE codditt = @p0 AND apd_codattp IN (SELECT ap_codattp FROM ATTPREVC WHERE codditt = @p0 AND ap_codchia = @p1)", strDitta, lCodchia)
        Execute("DELETE FROM ATTCONSCD WHERE codditt = @p0 AND acd_codattc IN " & ATTC, strDitta, lCodchia)
        Execute("DELETE FROM ATTPREVC WHERE codditt = @p0 AND ap_codchia = @p1", strDitta, lCodchia)
        Execute("DELETE FROM ATTCONSC WHERE codditt = @p0 AND ac_codchia = @p1", strDitta, lCodchia)
        Execute("DELETE FROM NNRICAMBI WHERE codditt = @p0 AND ri_codchia = @p1", strDitta, lCodchia)
        Execute("DELETE FROM NNCHIMAT WHERE codditt = @p0 AND cm_codchia = @p1", strDitta, lCodchia)
        Execute("DELETE FROM NNCHIAM WHERE codditt = @p0 AND op_codchia = @p1", strDitta, lCodchia)
    End Sub

    ''' <summary>The result of a SELECT as a table with the given name.</summary>
    Private Function ChiaTabella(ByVal strNome As String, ByVal strSQL As String, ByVal ParamArray aParam() As Object) As DataTable
        Dim dtt As DataTable = OpenRecordset(strSQL, aParam)
        dtt.TableName = strNome
        Return dtt
    End Function

    ''' <summary>The first value of a SELECT, Nothing when there is no row.</summary>
    Private Function ChiaValore(ByVal strSQL As String, ByVal ParamArray aParam() As Object) As Object
        Dim dtt As DataTable = OpenRecordset(strSQL, aParam)
        If dtt.Rows.Count = 0 Then Return Nothing
        Return dtt.Rows(0)(0)
    End Function

    ''' <summary>Adds display columns of one type, default "" or 0.</summary>
    Private Sub ChiaColonne(ByVal dtt As DataTable, ByVal oTipo As Type, ByVal ParamArray aNomi() As String)
        For Each strNome As String In aNomi
            dtt.Columns.Add(strNome, oTipo).DefaultValue = If(oTipo Is GetType(String), CObj(""), CObj(0D))
        Next
    End Sub

    ''' <summary>The description of a code through ValCodiceDb, "" when unknown.</summary>
    Private Function ChiaDescr(ByVal strDitta As String, ByVal strTabella As String, ByVal oCodice As Object, Optional ByVal strTipo As String = "N") As String
        Dim strDes As String = ""
        If Not ValCodiceDb(NTSCStr(oCodice), strDitta, strTabella, strTipo, strDes) Then Return ""
        Return strDes
    End Function

    ''' <summary>An ORGANIG person as the screen shows it: og_descont og_descont2.</summary>
    Private Function ChiaOrganig(ByVal strDitta As String, ByVal oProgr As Object) As String
        Dim strOut As String = ""
        If NTSCInt(oProgr) = 0 Then Return ""
        LeggiOrganig(strDitta, NTSCInt(oProgr), "", strOut)
        Return strOut
    End Function

    ''' <summary>A detail quantity as typed: hh.mm for labour-hour lines ('O'), else as stored.</summary>
    Private Function ChiaQuantita(ByVal r As DataRow, ByVal strQuant As String, ByVal strTiporiga As String) As Decimal
        If NTSCStr(r(strTiporiga)) = "O" Then Return ConvOra100Ora60(NTSCDec(r(strQuant)))
        Return NTSCDec(r(strQuant))
    End Function

    ''' <summary>A new DataSet holding dtt under the name strNome.</summary>
    Private Function NuovoDataSet(ByVal strNome As String, ByVal dtt As DataTable) As DataSet
        Dim ds As New DataSet
        dtt.TableName = strNome
        ds.Tables.Add(dtt)
        Return ds
    End Function

    ''' <summary>Quote lines (MOVOFF) that carry planned activity strCodattp; True when there is any.</summary>
    Public Overridable Function TestMovoff(ByVal strDitta As String, ByVal strCodattp As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("MOVOFF", OpenRecordset("SELECT mo_tipork, mo_anno, mo_serie, mo_numord, mo_vers, mo_riga FROM MOVOFF" &
            " WHERE codditt = @p0 AND mo_codattp = @p1 ORDER BY mo_anno, mo_serie, mo_numord, mo_vers, mo_riga", strDitta, NTSCInt(strCodattp)))
        Return ds.Tables("MOVOFF").Rows.Count > 0
    End Function

    ''' <summary>Supplier (tb_codforn) of the operator's TABCAGE category, in table ORGANIG; True when the operator has one.</summary>
    Public Overridable Function GetCodFornFromTabcage(ByVal strDitta As String, ByVal lOpinc As Integer, ByRef ds As DataSet) As Boolean
        GetFornOrganigAge(strDitta, NTSCStr(lOpinc), ds)
        ds.Tables(0).TableName = "ORGANIG"
        Return ds.Tables("ORGANIG").Rows.Count > 0
    End Function

    ''' <summary>The article with the analytic account (tb_concova, NULL when none) of its counter-account ar_contros, in table ARTICO.</summary>
    Public Overridable Function GetArticoFaseConcova(ByVal strDitta As String, ByVal strCodart As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("ARTICO", OpenRecordset("SELECT ARTICO.*, TABCOVE.tb_concova FROM ARTICO LEFT JOIN TABCOVE ON TABCOVE.codditt = ARTICO.codditt" &
            " AND TABCOVE.tb_codcove = ARTICO.ar_contros AND ARTICO.ar_contros <> 0 WHERE ARTICO.codditt = @p0 AND ARTICO.ar_codart = @p1", strDitta, strCodart))
        Return ds.Tables("ARTICO").Rows.Count > 0
    End Function

    ''' <summary>The prepaid package lIdprepag, in table NNPREPAG; True when it exists.</summary>
    Public Overridable Function GetNnprepag(ByVal strDitta As String, ByVal lIdprepag As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNPREPAG", OpenRecordset("SELECT * FROM NNPREPAG WHERE codditt = @p0 AND nnp_numprep = @p1", strDitta, lIdprepag))
        Return ds.Tables("NNPREPAG").Rows.Count > 0
    End Function

    ''' <summary>Quote headers (TESTOFF) of call lCodchia for planned activity lCodattp (0 = the whole call, -1 = any); True once read.</summary>
    Public Overridable Function GetOfferta(ByVal strDitta As String, ByVal lCodchia As Integer, ByVal lCodattp As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TESTOFF", OpenRecordset("SELECT * FROM TESTOFF WHERE codditt = @p0 AND td_codchia = @p1 AND (@p2 = -1 OR td_codattp = @p2)" &
            " ORDER BY td_anno, td_serie, td_numord, td_vers", strDitta, lCodchia, lCodattp))
        Return True
    End Function

    ''' <summary>Fulfilled quotes (td_flevas 'S') whose header carries call lCodchia and planned activity lCodattp, in table TESTOFF.</summary>
    Public Overridable Function GetTestOff(ByVal strDitta As String, ByVal lCodchia As Integer, ByVal lCodattp As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TESTOFF", OpenRecordset("SELECT * FROM TESTOFF WHERE codditt = @p0 AND td_tipork = '!' AND td_codchia = @p1 AND td_codattp = @p2" &
            " AND td_flevas = 'S' ORDER BY td_anno DESC, td_numord DESC, td_vers DESC", strDitta, lCodchia, lCodattp))
        Return ds.Tables("TESTOFF").Rows.Count > 0
    End Function

    ''' <summary>The lead with the quote defaults of its customer account (an_ columns NULL when it has none), in table LEADS.</summary>
    Public Overridable Function OffertaGetLeadsAnagra(ByVal strDitta As String, ByVal strCodlead As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("LEADS", OpenRecordset("SELECT LEADS.*, ANAGRA.an_codtpbf, ANAGRA.an_valuta, ANAGRA.an_codese, ANAGRA.an_spinc, ANAGRA.an_bolli" &
            " FROM LEADS LEFT JOIN ANAGRA ON ANAGRA.codditt = LEADS.codditt AND ANAGRA.an_conto = LEADS.le_conto" &
            " WHERE LEADS.codditt = @p0 AND LEADS.le_codlead = @p1", strDitta, NTSCInt(strCodlead)))
        Return ds.Tables("LEADS").Rows.Count > 0
    End Function

    ''' <summary>The latest exchange rate of currency nCodvalu (current company) dated on or before strData (today when not a date); 0 when there is none.</summary>
    Public Overridable Function CercaCambioDiOggi(ByVal nCodvalu As Integer, ByVal strData As String) As Decimal
        Dim dtData As Date = If(IsDate(strData), CDate(strData).Date, Date.Today)
        Dim dtt As DataTable = OpenRecordset("SELECT ca_cambio FROM CAMBI WHERE codditt = @p0 AND ca_codvalu = @p1 AND ca_data < @p2" &
            " ORDER BY ca_data DESC LIMIT 1", oApp.Ditta, nCodvalu, dtData.AddDays(1))
        If dtt.Rows.Count = 0 Then Return 0
        Return NTSCDec(dtt.Rows(0)("ca_cambio"))
    End Function

    ''' <summary>The payment code (ctp_codpaga, not 0) set on account lConto for document type nTipobf, in table CLITIPB.</summary>
    Public Overridable Function GetCodpagaFromClitpbf(ByVal strDitta As String, ByVal lConto As Integer, ByVal nTipobf As Integer, ByVal bDocMagazzino As Boolean, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("CLITIPB", OpenRecordset("SELECT * FROM CLITIPB WHERE codditt = @p0 AND ctp_conto = @p1 AND ctp_tipobf = @p2 AND ctp_codpaga <> 0",
            strDitta, lConto, nTipobf))
        Return ds.Tables("CLITIPB").Rows.Count > 0
    End Function

    ''' <summary>Open quotes (td_flevas not 'S') whose header carries call lCodchia and planned activity lCodattp, latest first, in table TESTOFF.</summary>
    Public Overridable Function OffertaOggertaCollegata(ByVal strDitta As String, ByVal lCodchia As Integer, ByVal lCodattp As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TESTOFF", OpenRecordset("SELECT * FROM TESTOFF WHERE codditt = @p0 AND td_tipork = '!' AND td_codchia = @p1 AND td_codattp = @p2" &
            " AND td_flevas <> 'S' ORDER BY td_anno DESC, td_numord DESC, td_vers DESC", strDitta, lCodchia, lCodattp))
        Return ds.Tables("TESTOFF").Rows.Count > 0
    End Function

    ''' <summary>The highest revision (column Revisione, 0 when none) of quote nAnno/strSerie/lNumord, in a one-row table TESTOFF.</summary>
    Public Overridable Function OffertaGetMaxVers(ByVal strDitta As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TESTOFF", OpenRecordset("SELECT IFNULL(MAX(td_vers), 0) AS Revisione FROM TESTOFF WHERE codditt = @p0 AND td_tipork = '!'" &
            " AND td_anno = @p1 AND td_serie = @p2 AND td_numord = @p3", strDitta, nAnno, strSerie, lNumord))
        Return True
    End Function

    ''' <summary>The lead's acceptance records, first one first, in table ACCLEAD.</summary>
    Public Overridable Function OffertaGetFirstAcclead(ByVal strDitta As String, ByVal strCodlead As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("ACCLEAD", OpenRecordset("SELECT * FROM ACCLEAD WHERE codditt = @p0 AND opcr_codlead = @p1 ORDER BY opcr_progr",
            strDitta, NTSCInt(strCodlead)))
        Return ds.Tables("ACCLEAD").Rows.Count > 0
    End Function

    ''' <summary>The spare-part billing article (tb_codartri) of call type strCodtchi, in table TABTCHI.</summary>
    Public Overridable Function OffertaGetArticoloRicambio(ByVal strDitta As String, ByVal strCodtchi As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TABTCHI", OpenRecordset("SELECT tb_codtchi, tb_codartri FROM TABTCHI WHERE codditt = @p0 AND tb_codtchi = @p1",
            strDitta, NTSCInt(strCodtchi)))
        Return ds.Tables("TABTCHI").Rows.Count > 0
    End Function

    ''' <summary>The goods-received and goods-returned flags of stored call lCodchia, in table NNCHIAM.</summary>
    Public Overridable Function GetFlagArrRestMat(ByVal strDitta As String, ByVal lCodchia As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNCHIAM", OpenRecordset("SELECT op_codchia, op_arrmat, op_restmat FROM NNCHIAM WHERE codditt = @p0 AND op_codchia = @p1",
            strDitta, lCodchia))
        Return ds.Tables("NNCHIAM").Rows.Count > 0
    End Function

    ''' <summary>Document type nTipobf with the secondary causal (tb_causec) of its stock causal, only when its warehouse and stock causal exist, in table TABTPBF.</summary>
    Public Overridable Function GetTabTpbfCarScarMateriale(ByVal strDitta As String, ByVal nTipobf As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TABTPBF", OpenRecordset("SELECT TABTPBF.*, TABCAUM.tb_causec FROM TABTPBF" &
            " INNER JOIN TABMAGA ON TABMAGA.codditt = TABTPBF.codditt AND TABMAGA.tb_codmaga = TABTPBF.tb_tmagazz" &
            " INNER JOIN TABCAUM ON TABCAUM.codditt = TABTPBF.codditt AND TABCAUM.tb_codcaum = TABTPBF.tb_tcaumag" &
            " WHERE TABTPBF.codditt = @p0 AND TABTPBF.tb_codtpbf = @p1", strDitta, nTipobf))
        Return ds.Tables("TABTPBF").Rows.Count > 0
    End Function

    ''' <summary>The stock causal (tb_tcaumag) of document type row dtrTpbf when it has a secondary-warehouse causal, in table TABCAUM.</summary>
    Public Overridable Function GetTabcaumCausec(ByVal strDitta As String, ByVal dtrTpbf As DataRow, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TABCAUM", OpenRecordset("SELECT * FROM TABCAUM WHERE codditt = @p0 AND tb_codcaum = @p1 AND tb_causec > 0",
            strDitta, NTSCInt(dtrTpbf("tb_tcaumag"))))
        Return ds.Tables("TABCAUM").Rows.Count > 0
    End Function

    ''' <summary>The lead's account and destination with that destination's carrier (dd_vett NULL when none), in table DESTDIV.</summary>
    Public Overridable Function GetContoCoddestCodvett(ByVal strDitta As String, ByVal strCodlead As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("DESTDIV", OpenRecordset("SELECT LEADS.le_conto, LEADS.le_coddest, DESTDIV.dd_vett FROM LEADS" &
            " LEFT JOIN DESTDIV ON DESTDIV.codditt = LEADS.codditt AND DESTDIV.dd_conto = LEADS.le_conto AND DESTDIV.dd_coddest = LEADS.le_coddest" &
            " WHERE LEADS.codditt = @p0 AND LEADS.le_codlead = @p1", strDitta, NTSCInt(strCodlead)))
        Return ds.Tables("DESTDIV").Rows.Count > 0
    End Function

    ''' <summary>The customer account (ANAGRA) linked to the lead, in table ANAGRA; empty when the lead has none.</summary>
    Public Overridable Function GetAnagraFormLead(ByVal strDitta As String, ByVal strCodlead As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("ANAGRA", OpenRecordset("SELECT ANAGRA.* FROM LEADS INNER JOIN ANAGRA ON ANAGRA.codditt = LEADS.codditt AND ANAGRA.an_conto = LEADS.le_conto" &
            " WHERE LEADS.codditt = @p0 AND LEADS.le_codlead = @p1", strDitta, NTSCInt(strCodlead)))
        Return ds.Tables("ANAGRA").Rows.Count > 0
    End Function

    ''' <summary>Destination lCoddest of account lConto, in table DESTDIV.</summary>
    Public Overridable Function GetDestdiv(ByVal strDitta As String, ByVal lConto As Integer, ByVal lCoddest As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("DESTDIV", OpenRecordset("SELECT * FROM DESTDIV WHERE codditt = @p0 AND dd_conto = @p1 AND dd_coddest = @p2", strDitta, lConto, lCoddest))
        Return ds.Tables("DESTDIV").Rows.Count > 0
    End Function

    ''' <summary>The first season (lowest tb_codstag), in table TABSTAG.</summary>
    Public Overridable Function GetFirstCodstag(ByVal strDitta As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TABSTAG", OpenRecordset("SELECT * FROM TABSTAG WHERE codditt = @p0 ORDER BY tb_codstag LIMIT 1", strDitta))
        Return ds.Tables("TABSTAG").Rows.Count > 0
    End Function

    ''' <summary>The article's location in warehouse nMagaz, in table ARTMAGA.</summary>
    Public Overridable Function GetUbicazFromArtmaga(ByVal strDitta As String, ByVal strCodart As String, ByVal nMagaz As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("ARTMAGA", OpenRecordset("SELECT * FROM ARTMAGA WHERE codditt = @p0 AND am_codart = @p1 AND am_magaz = @p2", strDitta, strCodart, nMagaz))
        Return ds.Tables("ARTMAGA").Rows.Count > 0
    End Function

    ''' <summary>Links the spare part to line lRiga of commitment order '#' nAnno/strSerie/lNumord, in NNRICAMBI and in ds.</summary>
    Public Overridable Function AggiornaNnRicambiRirerimImpegno(ByVal strDitta As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal dtrRic As DataRow, ByVal ds As DataSet) As Boolean
        ScriviRicambi(strDitta, CStr(dtrRic("ri_codrica")), {}, {},
                      {"ri_motipork", "ri_moanno", "ri_moserie", "ri_monumord", "ri_moriga", "ri_genimp"},
                      {"#", nAnno, strSerie, lNumord, lRiga, "S"}, ds, dtrRic)
        Return True
    End Function

    ''' <summary>Unlinks the spare parts of the list that are linked to commitment order '#' nAnno/strSerie/lNumord.</summary>
    Public Overridable Function AggiornaStornaNnRicambiRirerimImpegno(ByVal strDitta As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal strListaRicambi As String, ByVal ds As DataSet) As Boolean
        ScriviRicambi(strDitta, strListaRicambi,
                      {"ri_genimp", "ri_motipork", "ri_moanno", "ri_moserie", "ri_monumord"}, {"S", "#", nAnno, strSerie, lNumord},
                      {"ri_monumord", "ri_moriga", "ri_moanno", "ri_moserie", "ri_genimp"}, {0, 0, 0, " ", "N"}, ds, Nothing)
        Return True
    End Function

    ''' <summary>Marks the spare part as discharged (or, with bCaAddebita, charged) by line lRiga of warehouse document strTipork nAnno/strSerie/lNumdoc.</summary>
    Public Overridable Function AggiornaNnRicambiRirerimScarico(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByVal lCodattc As Integer, ByVal lCodrica As Integer, ByVal bCaAddebita As Boolean, ByVal ds As DataSet) As Boolean
        If bCaAddebita Then
            ScriviRicambi(strDitta, CStr(lCodrica), {}, {},
                          {"ri_mmtiporkf", "ri_mmannof", "ri_mmserief", "ri_mmnumdocf", "ri_mmrigaf", "ri_fatturato"},
                          {strTipork, nAnno, strSerie, lNumdoc, lRiga, "S"}, ds, Nothing)
        ElseIf lCodattc <> 0 Then
            ScriviRicambi(strDitta, CStr(lCodrica), {}, {},
                          {"ri_mmtipork", "ri_mmanno", "ri_mmserie", "ri_mmnumdoc", "ri_mmriga", "ri_codattc", "ri_scamat"},
                          {strTipork, nAnno, strSerie, lNumdoc, lRiga, lCodattc, "S"}, ds, Nothing)
        Else
            ScriviRicambi(strDitta, CStr(lCodrica), {}, {},
                          {"ri_mmtipork", "ri_mmanno", "ri_mmserie", "ri_mmnumdoc", "ri_mmriga", "ri_scamat"},
                          {strTipork, nAnno, strSerie, lNumdoc, lRiga, "S"}, ds, Nothing)
        End If
        Return True
    End Function

    ''' <summary>Takes back the discharge (or, with bCaAddebita, the charge) of the spare parts of the list that carry warehouse document strTipork nAnno/strSerie/lNumdoc.</summary>
    Public Overridable Function AggiornaStornaNnRicambiRirerimScarico(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strListaRicambi As String, ByVal bCaAddebita As Boolean, ByVal ds As DataSet) As Boolean
        If bCaAddebita Then
            ScriviRicambi(strDitta, strListaRicambi,
                          {"ri_fatturato", "ri_mmtiporkf", "ri_mmannof", "ri_mmserief", "ri_mmnumdocf"}, {"S", strTipork, nAnno, strSerie, lNumdoc},
                          {"ri_mmnumdocf", "ri_mmrigaf", "ri_mmannof", "ri_mmserief", "ri_mmtiporkf", "ri_fatturato"}, {0, 0, 0, " ", "", "N"}, ds, Nothing)
        Else
            ScriviRicambi(strDitta, strListaRicambi,
                          {"ri_scamat", "ri_mmtipork", "ri_mmanno", "ri_mmserie", "ri_mmnumdoc"}, {"S", strTipork, nAnno, strSerie, lNumdoc},
                          {"ri_mmnumdoc", "ri_mmriga", "ri_mmanno", "ri_mmserie", "ri_mmtipork", "ri_scamat"}, {0, 0, 0, " ", "", "N"}, ds, Nothing)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Sets strColonne to oValori on the spare parts of strListaRicambi ("12, 15") whose strChiave columns hold oChiave:
    ''' in NNRICAMBI, in the RICAMBI and NNRICAMBI rows of ds and in dtrRic, in the order given.
    ''' </summary>
    Private Sub ScriviRicambi(ByVal strDitta As String, ByVal strListaRicambi As String, ByVal strChiave() As String, ByVal oChiave() As Object, ByVal strColonne() As String, ByVal oValori() As Object, ByVal ds As DataSet, ByVal dtrRic As DataRow)
        Dim lCodici As List(Of Integer) = CodiciRicambi(strListaRicambi)
        If lCodici.Count = 0 Then Return
        Dim oParam As New List(Of Object) From {strDitta}
        Dim strSet As New List(Of String)
        For i As Integer = 0 To strColonne.Length - 1
            strSet.Add(strColonne(i) & " = @p" & oParam.Count)
            oParam.Add(oValori(i))
        Next
        Dim strWhere As String = "codditt = @p0"
        For i As Integer = 0 To strChiave.Length - 1
            strWhere &= " AND " & strChiave(i) & " = @p" & oParam.Count
            oParam.Add(oChiave(i))
        Next
        Dim strIn As New List(Of String)
        For Each lCod As Integer In lCodici
            strIn.Add("@p" & oParam.Count)
            oParam.Add(lCod)
        Next
        Execute("UPDATE NNRICAMBI SET " & String.Join(", ", strSet) & " WHERE " & strWhere & " AND ri_codrica IN (" & String.Join(", ", strIn) & ")", oParam.ToArray)

        Dim aRighe As New List(Of DataRow)
        If dtrRic IsNot Nothing Then aRighe.Add(dtrRic)
        For Each strTab As String In {"RICAMBI", "NNRICAMBI"}
            If ds Is Nothing OrElse Not ds.Tables.Contains(strTab) Then Continue For
            For Each dtr As DataRow In ds.Tables(strTab).Select()
                If lCodici.Contains(NTSCInt(dtr("ri_codrica"))) AndAlso Not aRighe.Contains(dtr) Then aRighe.Add(dtr)
            Next
        Next
        For Each dtr As DataRow In aRighe
            Dim bChiave As Boolean = True
            For i As Integer = 0 To strChiave.Length - 1
                If NTSCStr(dtr(strChiave(i))) <> NTSCStr(oChiave(i)) Then bChiave = False
            Next
            If Not bChiave Then Continue For
            For i As Integer = 0 To strColonne.Length - 1
                If dtr.Table.Columns.Contains(strColonne(i)) Then dtr(strColonne(i)) = oValori(i)
            Next
        Next
    End Sub

    ''' <summary>The spare-part codes of a list such as "12, 15".</summary>
    Private Function CodiciRicambi(ByVal strListaRicambi As String) As List(Of Integer)
        Dim lCodici As New List(Of Integer)
        For Each strCod As String In NTSCStr(strListaRicambi).Split(","c)
            If NTSCInt(strCod.Trim) <> 0 Then lCodici.Add(NTSCInt(strCod.Trim))
        Next
        Return lCodici
    End Function

    ''' <summary>The article's texts in language lLingua: a new DataSet with table ARTVAL (no row when there are none).</summary>
    Public Overridable Function GetDesartValuta(ByVal strDitta As String, ByVal strCodart As String, ByVal lLingua As Integer, ByRef ds As DataSet) As Boolean
        ds = New DataSet
        Dim dtt As DataTable = OpenRecordset("SELECT ax_codart, ax_codling, ax_descr, ax_desint, ax_note FROM ARTVAL WHERE codditt = @p0 AND ax_codart = @p1 AND ax_codling = @p2", strDitta, strCodart, lLingua)
        dtt.TableName = "ARTVAL"
        ds.Tables.Add(dtt)
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>
    ''' The RICAMBI rows of ds for call lCodchia and activity strCodattp whose code is in strListaRicambi, by code:
    ''' not yet discharged, or with bCaAddebita discharged and not yet charged.
    ''' </summary>
    Public Overridable Function GetRicambiDaScaricare(ByVal strDitta As String, ByVal lCodchia As Integer, ByVal strCodattp As String, ByVal strListaRicambi As String, ByVal bCaAddebita As Boolean, ByVal ds As DataSet, ByRef aRighe() As DataRow) As Boolean
        aRighe = New DataRow() {}
        Dim lCodici As List(Of Integer) = CodiciRicambi(strListaRicambi)
        If lCodici.Count = 0 OrElse ds Is Nothing OrElse Not ds.Tables.Contains("RICAMBI") Then Return False
        Dim strFiltro As String = "ri_codchia = " & lCodchia & " AND ri_codattp = " & NTSCInt(strCodattp) &
                                  " AND ri_codrica IN (" & String.Join(", ", lCodici) & ") AND " &
                                  If(bCaAddebita, "ri_scamat = 'S' AND ri_fatturato = 'N'", "ri_scamat = 'N'")
        aRighe = ds.Tables("RICAMBI").Select(strFiltro, "ri_codrica")
        Return aRighe.Length > 0
    End Function

    ''' <summary>The commitment-order line (MOVORD) that the spare part is linked to: a new table, empty when the part is not committed.</summary>
    Public Overridable Function RicambioGetMovordImpegno(ByVal strDitta As String, ByVal dtrRic As DataRow, ByRef dttMovord As DataTable) As Boolean
        If NTSCStr(dtrRic("ri_genimp")) <> "S" OrElse NTSCInt(dtrRic("ri_monumord")) = 0 Then
            dttMovord = OpenRecordset("SELECT * FROM MOVORD WHERE 1 = 0")
        Else
            dttMovord = OpenRecordset("SELECT * FROM MOVORD WHERE codditt = @p0 AND mo_tipork = @p1 AND mo_anno = @p2 AND mo_serie = @p3 AND mo_numord = @p4 AND mo_riga = @p5",
                                      strDitta, NTSCStr(dtrRic("ri_motipork")), NTSCInt(dtrRic("ri_moanno")), NTSCStr(dtrRic("ri_moserie")), NTSCInt(dtrRic("ri_monumord")), NTSCInt(dtrRic("ri_moriga")))
        End If
        dttMovord.TableName = "MOVORD"
        Return True
    End Function

    ''' <summary>The day of a date held as text (today when blank).</summary>
    Private Function Giorno(ByVal strData As String) As Date
        If NTSCStr(strData).Trim = "" Then Return Date.Today
        Return NTSCDate(strData).Date
    End Function

    ''' <summary>Discount class of the article, in table ARTICO; True when the article exists.</summary>
    Public Overridable Function SettaSconti(ByVal strDitta As String, ByVal strCodart As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("ARTICO", OpenRecordset("SELECT ar_codart, ar_clascon FROM ARTICO WHERE codditt = @p0 AND ar_codart = @p1", strDitta, strCodart))
        Return ds.Tables("ARTICO").Rows.Count > 0
    End Function

    ''' <summary>The lead with its account's discount class and price list, in table LEADS; True when the lead exists.</summary>
    Public Overridable Function SettaSconti2(ByVal strDitta As String, ByVal strCodlead As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("LEADS", OpenRecordset("SELECT le_codlead, le_conto, le_coddest, le_listino, an_clascon, an_listino FROM LEADS" &
            " LEFT JOIN ANAGRA ON ANAGRA.codditt = LEADS.codditt AND an_conto = le_conto" &
            " WHERE LEADS.codditt = @p0 AND le_codlead = @p1", strDitta, NTSCInt(strCodlead)))
        Return ds.Tables("LEADS").Rows.Count > 0
    End Function

    ''' <summary>Stock, committed, ordered and available quantity of the article by warehouse (all when strCodmaga is 0), in table ARTMAGA.</summary>
    Public Overridable Function LeggiDisponibilitaArticolo(ByVal strDitta As String, ByVal strCodart As String, ByVal strCodmaga As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("ARTMAGA", OpenRecordset("SELECT am_codart, am_magaz, tb_desmaga, am_ubicaz, am_esist, am_impeg, am_ordin," &
            " am_esist - am_impeg AS xx_dispon, am_esist - am_impeg + am_ordin AS xx_disponord FROM ARTMAGA" &
            " LEFT JOIN TABMAGA ON TABMAGA.codditt = ARTMAGA.codditt AND tb_codmaga = am_magaz" &
            " WHERE ARTMAGA.codditt = @p0 AND am_codart = @p1 AND (@p2 = 0 OR am_magaz = @p2) ORDER BY am_magaz",
            strDitta, strCodart, NTSCInt(strCodmaga)))
        Return ds.Tables("ARTMAGA").Rows.Count > 0
    End Function

    ''' <summary>Creates job order strCommeca for the lead and the call in ds (NNCHIAM row 0) unless it exists; True when it exists afterwards.</summary>
    Public Overridable Function GeneraCommessa(ByVal strDitta As String, ByVal strCodlead As String, ByVal strCommeca As String, ByVal ds As DataSet) As Boolean
        Dim lCommeca As Integer = NTSCInt(strCommeca)
        If lCommeca = 0 Then Return False
        Dim lCodchia As Integer = 0
        Dim strDescr As String = ""
        Dim dtData As Date = Date.Today
        If ds IsNot Nothing AndAlso ds.Tables.Contains("NNCHIAM") AndAlso ds.Tables("NNCHIAM").Rows.Count > 0 Then
            Dim dtr As DataRow = ds.Tables("NNCHIAM").Rows(0)
            lCodchia = NTSCInt(dtr("op_codchia"))
            strDescr = NTSCStr(dtr("op_oggetto")).Trim
            If Not IsDBNull(dtr("op_datchia")) Then dtData = NTSCDate(dtr("op_datchia")).Date
        End If
        If strDescr = "" Then strDescr = "Chiamata n. " & lCodchia
        If strDescr.Length > 60 Then strDescr = strDescr.Substring(0, 60)
        Execute("INSERT INTO COMMESS (codditt, co_comme, co_descr1, co_codlead, co_conto, co_codchia, co_datini)" &
            " SELECT @p0, @p1, @p2, @p3, COALESCE((SELECT le_conto FROM LEADS WHERE codditt = @p0 AND le_codlead = @p3), 0), @p4, @p5" &
            " WHERE NOT EXISTS (SELECT 1 FROM COMMESS WHERE codditt = @p0 AND co_comme = @p1)",
            strDitta, lCommeca, strDescr, NTSCInt(strCodlead), lCodchia, dtData)
        Return True
    End Function

    ''' <summary>Lines (articles and serials) of contract strNumcontr, in table NNCONSTRAS.</summary>
    Public Overridable Function GetNnconstras(ByVal strDitta As String, ByVal strNumcontr As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNCONSTRAS", OpenRecordset("SELECT * FROM NNCONSTRAS WHERE codditt = @p0 AND ncs_numcontr = @p1 ORDER BY ncs_riga",
            strDitta, NTSCInt(strNumcontr)))
        Return ds.Tables("NNCONSTRAS").Rows.Count > 0
    End Function

    ''' <summary>The account of the lead (the private-customers account lConclpriv when the lead has none), in table ANAGRA.</summary>
    Public Overridable Function GetConto(ByVal strDitta As String, ByVal strCodlead As String, ByVal lConclpriv As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("ANAGRA", OpenRecordset("SELECT ANAGRA.* FROM LEADS INNER JOIN ANAGRA ON ANAGRA.codditt = LEADS.codditt" &
            " AND an_conto = CASE WHEN le_conto <> 0 THEN le_conto ELSE @p2 END" &
            " WHERE LEADS.codditt = @p0 AND le_codlead = @p1", strDitta, NTSCInt(strCodlead), lConclpriv))
        Return ds.Tables("ANAGRA").Rows.Count > 0
    End Function

    ''' <summary>The company's master data, in table TABANAZ.</summary>
    Public Overridable Function GetTabanaz(ByVal strDitta As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TABANAZ", OpenRecordset("SELECT * FROM TABANAZ WHERE codditt = @p0", strDitta))
        Return ds.Tables("TABANAZ").Rows.Count > 0
    End Function

    ''' <summary>Serial-register rows whose serial or manufacturer serial is strMatric (all when blank), in table NNMATRICS.</summary>
    Public Overridable Function GetMatricole(ByVal strDitta As String, ByVal strMatric As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNMATRICS", OpenRecordset("SELECT * FROM NNMATRICS WHERE codditt = @p0" &
            " AND (@p1 = '' OR rl_matric = @p1 OR rl_matrprod = @p1) ORDER BY rl_codart, rl_matric", strDitta, NTSCStr(strMatric).Trim))
        Return ds.Tables("NNMATRICS").Rows.Count > 0
    End Function

    ''' <summary>The lead of account lConto and destination lCoddest (a lead of the account without destination otherwise), filtered on the account type strTipo when given; 0 when none.</summary>
    Public Overridable Function CercaLeadDaConto(ByVal strDitta As String, ByVal strTipo As String, ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal nModDitt As Integer, ByVal nModDittExt As Integer) As Integer
        If lConto = 0 Then Return 0
        Dim dtt As DataTable = OpenRecordset("SELECT le_codlead FROM LEADS WHERE codditt = @p0 AND le_conto = @p1" &
            " AND (le_coddest = @p2 OR le_coddest = 0)" &
            " AND (@p3 = '' OR EXISTS (SELECT 1 FROM ANAGRA WHERE ANAGRA.codditt = LEADS.codditt AND an_conto = le_conto AND an_tipo = @p3))" &
            " ORDER BY CASE WHEN le_coddest = @p2 THEN 0 ELSE 1 END, le_codlead",
            strDitta, lConto, lCoddest, NTSCStr(strTipo).Trim)
        If dtt.Rows.Count = 0 Then Return 0
        Return NTSCInt(dtt.Rows(0)("le_codlead"))
    End Function

    ''' <summary>The company's quotes, newest first, in table TESTOFF.</summary>
    Public Overridable Function GetOfferte(ByVal strDitta As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TESTOFF", OpenRecordset("SELECT * FROM TESTOFF WHERE codditt = @p0" &
            " ORDER BY td_anno DESC, td_serie, td_numord DESC, td_vers DESC", strDitta))
        Return ds.Tables("TESTOFF").Rows.Count > 0
    End Function

    ''' <summary>SQL text (for the host to run) listing the lead's open quotes of the current company not yet linked to a call, with their total.</summary>
    Public Overridable Function GetQueryOfferteDaAgganciare(ByVal lCodlead As Integer) As String
        Return "SELECT td_tipork, td_anno, td_serie, td_numord, td_vers, td_datdoc, td_oggetto, td_conto, td_codlead," &
            " (SELECT SUM(mo_valore) FROM MOVOFF WHERE MOVOFF.codditt = TESTOFF.codditt AND mo_tipork = td_tipork AND mo_anno = td_anno" &
            " AND mo_serie = td_serie AND mo_numord = td_numord AND mo_vers = td_vers) AS xx_totale" &
            " FROM TESTOFF WHERE codditt = " & CStrSQL(oApp.Ditta) & " AND td_tipork = '!' AND td_codlead = " & NTSCInt(lCodlead).ToString &
            " AND td_flevas <> 'S' AND td_codchia = 0" &
            " ORDER BY td_anno DESC, td_serie, td_numord DESC, td_vers DESC"
    End Function

    ''' <summary>Links quote anno/serie/numord/vers to call lCodchia and planned activity lCodattp; the activity is marked as quoted (ap_conferm) in the database and in ds. True when the quote exists.</summary>
    Public Overridable Function UpdateOfferta(ByVal strDitta As String, ByVal lCodattp As Integer, ByVal lCodchia As Integer, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lVers As Integer, ByVal ds As DataSet) As Boolean
        Dim nRighe As Integer
        BeginTrans()
        Try
            nRighe = Execute("UPDATE TESTOFF SET td_codchia = @p1, td_codattp = @p2 WHERE codditt = @p0 AND td_tipork = '!'" &
                " AND td_anno = @p3 AND td_serie = @p4 AND td_numord = @p5 AND td_vers = @p6",
                strDitta, lCodchia, lCodattp, nAnno, strSerie, lNumord, lVers)
            If nRighe > 0 AndAlso lCodattp <> 0 Then
                Execute("UPDATE ATTPREVC SET ap_conferm = 'S' WHERE codditt = @p0 AND ap_codattp = @p1", strDitta, lCodattp)
            End If
            CommitTrans()
        Catch
            RollbackTrans()
            Throw
        End Try
        If nRighe > 0 AndAlso lCodattp <> 0 AndAlso ds IsNot Nothing AndAlso ds.Tables.Contains("ATTPREVC") Then
            For Each dtr As DataRow In ds.Tables("ATTPREVC").Select()
                If NTSCInt(dtr("ap_codattp")) <> lCodattp Then Continue For
                Dim bInvariata As Boolean = dtr.RowState = DataRowState.Unchanged
                dtr("ap_conferm") = "S"
                If bInvariata Then dtr.AcceptChanges()
            Next
        End If
        Return nRighe > 0
    End Function

    ''' <summary>The lead's row, in table LEADS.</summary>
    Public Overridable Function GetLeads(ByVal strDitta As String, ByVal strCodlead As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("LEADS", OpenRecordset("SELECT * FROM LEADS WHERE codditt = @p0 AND le_codlead = @p1", strDitta, NTSCInt(strCodlead)))
        Return ds.Tables("LEADS").Rows.Count > 0
    End Function

    ''' <summary>Passive contracts in force on the call date whose lines cover article and serial, in table NNCONTRAS.</summary>
    Public Overridable Function PropostaIDContratto(ByVal strDitta As String, ByVal strDatchia As String, ByVal strCodart As String, ByVal strMatric As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNCONTRAS", OpenRecordset("SELECT * FROM NNCONTRAS WHERE codditt = @p0 AND nnc_tipo = 'P'" &
            " AND (nnc_datini IS NULL OR date(nnc_datini) <= date(@p3)) AND (nnc_datfin IS NULL OR date(nnc_datfin) >= date(@p3))" &
            " AND EXISTS (SELECT 1 FROM NNCONSTRAS WHERE NNCONSTRAS.codditt = NNCONTRAS.codditt AND ncs_numcontr = nnc_numcontr" &
            " AND ncs_codart = @p1 AND ncs_matric = @p2) ORDER BY nnc_numcontr DESC",
            strDitta, strCodart, strMatric.Trim, Giorno(strDatchia)))
        Return ds.Tables("NNCONTRAS").Rows.Count > 0
    End Function

    ''' <summary>Active contracts of account lConto with a renewal covering the serial on the call date (same article, then in force, then latest first), with the renewal's nnr_ columns, in table NNCONTRAS.</summary>
    Public Overridable Function PropostaIDContratto2(ByVal strDitta As String, ByVal strDatchia As String, ByVal strCodart As String, ByVal strMatric As String, ByVal lConto As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNCONTRAS", OpenRecordset("SELECT NNCONTRAS.*, nnr_progr, nnr_codart, nnr_matric, nnr_datadec, nnr_datascad, nnr_statusp" &
            " FROM NNCONTRAS INNER JOIN NNRINNOVI ON NNRINNOVI.codditt = NNCONTRAS.codditt AND nnr_numcontr = nnc_numcontr" &
            " WHERE NNCONTRAS.codditt = @p0 AND nnc_conto = @p1 AND nnc_tipo = 'A' AND nnr_matric = @p2" &
            " AND (nnr_datadec IS NULL OR date(nnr_datadec) <= date(@p3)) AND (nnr_datascad IS NULL OR date(nnr_datascad) >= date(@p3))" &
            " ORDER BY CASE WHEN nnr_codart = @p4 THEN 0 ELSE 1 END, CASE WHEN nnc_status IN ('D', 'S') THEN 1 ELSE 0 END," &
            " nnr_datascad DESC, nnc_numcontr DESC",
            strDitta, lConto, strMatric.Trim, Giorno(strDatchia), strCodart))
        Return ds.Tables("NNCONTRAS").Rows.Count > 0
    End Function

    ''' <summary>Active contracts of account lConto (and destination lCoddest when bConsideraCoddest) in force today, neither suspended, blocked nor past their cancellation date, newest first, in table NNCONTRAS.</summary>
    Public Overridable Function PropostaIDContratto3(ByVal strDitta As String, ByVal lConto As Integer, ByVal bConsideraCoddest As Boolean, ByVal lCoddest As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNCONTRAS", OpenRecordset("SELECT * FROM NNCONTRAS WHERE codditt = @p0 AND nnc_conto = @p1 AND nnc_tipo = 'A'" &
            " AND (@p2 = 0 OR nnc_coddest = @p3)" &
            " AND (nnc_datini IS NULL OR date(nnc_datini) <= date(@p4)) AND (nnc_datfin IS NULL OR date(nnc_datfin) >= date(@p4))" &
            " AND nnc_status <> 'S' AND NOT (nnc_status = 'D' AND nnc_datdisd IS NOT NULL AND date(nnc_datdisd) <= date(@p4))" &
            " AND nnc_assbloc <> 'S' ORDER BY nnc_datini DESC, nnc_numcontr DESC",
            strDitta, lConto, If(bConsideraCoddest, 1, 0), lCoddest, Date.Today))
        Return ds.Tables("NNCONTRAS").Rows.Count > 0
    End Function

    ''' <summary>The contract with the call type (tb_codtchi, when set) and service level of its contract type, in table NNCONTRAS.</summary>
    Public Overridable Function PropostaIDContratto4(ByVal strDitta As String, ByVal strNumcontr As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNCONTRAS", OpenRecordset("SELECT NNCONTRAS.*, tb_codtchi, tb_codtsla FROM NNCONTRAS" &
            " INNER JOIN TABTCON ON TABTCON.codditt = NNCONTRAS.codditt AND tb_codtcon = nnc_codtcon" &
            " WHERE NNCONTRAS.codditt = @p0 AND nnc_numcontr = @p1 AND tb_codtchi <> 0", strDitta, NTSCInt(strNumcontr)))
        Return ds.Tables("NNCONTRAS").Rows.Count > 0
    End Function

    ''' <summary>Prepaid packages of the account (and destination when bConsideraCoddest) valid on the call date, those expiring first first, in table NNPREPAG.</summary>
    Public Overridable Function PropostaPrepagato(ByVal strDitta As String, ByVal lConto As Integer, ByVal strDatchia As String, ByVal bConsideraCoddest As Boolean, ByVal lCoddest As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNPREPAG", OpenRecordset("SELECT * FROM NNPREPAG WHERE codditt = @p0 AND nnp_conto = @p1 AND (@p2 = 0 OR nnp_coddest = @p3)" &
            " AND (nnp_datini IS NULL OR date(nnp_datini) <= date(@p4)) AND (nnp_datfin IS NULL OR date(nnp_datfin) >= date(@p4))" &
            " ORDER BY CASE WHEN nnp_datfin IS NULL THEN 1 ELSE 0 END, nnp_datfin, nnp_numprep",
            strDitta, lConto, If(bConsideraCoddest, 1, 0), lCoddest, Giorno(strDatchia)))
        Return ds.Tables("NNPREPAG").Rows.Count > 0
    End Function

    ''' <summary>Billed value (SommaValore) and labour hours (SommaOre) already charged to the prepaid package by saved completed activities, one row in table ATTCONSCD (NULL when none).</summary>
    Public Overridable Function PropostaPrepagato2(ByVal strDitta As String, ByVal strNumprep As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("ATTCONSCD", OpenRecordset("SELECT SUM(acd_valorefa) AS SommaValore," &
            " SUM(CASE WHEN acd_tiporiga = 'O' THEN acd_quantfa END) AS SommaOre" &
            " FROM ATTCONSCD INNER JOIN ATTCONSC ON ATTCONSC.codditt = ATTCONSCD.codditt AND ac_codattc = acd_codattc" &
            " WHERE ATTCONSCD.codditt = @p0 AND ac_idprepag = @p1 AND acd_tipoadde = 'R'", strDitta, NTSCInt(strNumprep)))
        Return Not IsDBNull(ds.Tables("ATTCONSCD").Rows(0)("SommaValore"))
    End Function

    ''' <summary>The service level of the contract's type (NULL when unset), in table TABTSLA.</summary>
    Public Overridable Function CalcolaGiorniOre(ByVal strDitta As String, ByVal strNumcontr As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TABTSLA", OpenRecordset("SELECT NULLIF(tb_codtsla, 0) AS tb_codtsla FROM NNCONTRAS" &
            " INNER JOIN TABTCON ON TABTCON.codditt = NNCONTRAS.codditt AND tb_codtcon = nnc_codtcon" &
            " WHERE NNCONTRAS.codditt = @p0 AND nnc_numcontr = @p1", strDitta, NTSCInt(strNumcontr)))
        Return ds.Tables("TABTSLA").Rows.Count > 0
    End Function

    ''' <summary>The service level nCodtsla if it exists, in table TABTSLA.</summary>
    Public Overridable Function CalcolaGiorniOre2(ByVal strDitta As String, ByVal nCodtsla As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TABTSLA", OpenRecordset("SELECT tb_codtsla FROM TABTSLA WHERE codditt = @p0 AND tb_codtsla = @p1", strDitta, nCodtsla))
        Return ds.Tables("TABTSLA").Rows.Count > 0
    End Function

    ''' <summary>The whole service-level row nCodtsla (counts, days/hours, shifts), in table TABTSLA.</summary>
    Public Overridable Function CalcolaGiorniOre3(ByVal strDitta As String, ByVal nCodtsla As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TABTSLA", OpenRecordset("SELECT * FROM TABTSLA WHERE codditt = @p0 AND tb_codtsla = @p1", strDitta, nCodtsla))
        Return ds.Tables("TABTSLA").Rows.Count > 0
    End Function

    ''' <summary>The account of lead lCodlead unless it is the private-customers account lConclpriv, as a new table ANAGRA.</summary>
    Public Overridable Function GetAnagra(ByVal strDitta As String, ByVal lCodlead As Integer, ByVal lConclpriv As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT ANAGRA.* FROM LEADS INNER JOIN ANAGRA ON ANAGRA.codditt = LEADS.codditt AND an_conto = le_conto" &
            " WHERE LEADS.codditt = @p0 AND le_codlead = @p1 AND le_conto <> 0 AND le_conto <> @p2", strDitta, lCodlead, lConclpriv)
        dtt.TableName = "ANAGRA"
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>The company's current fiscal year (tb_escomp), as a new table TABANAZ.</summary>
    Public Overridable Function GetEscomp(ByVal strDitta As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT tb_escomp FROM TABANAZ WHERE codditt = @p0", strDitta)
        dtt.TableName = "TABANAZ"
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>What the call is already tied to: 1 planned activities, 2 completed activities, 3 spare parts (the rows in ds), 4 a quote, 5 a document (its keys in the ByRef outputs); 0 nothing.</summary>
    Public Overridable Function ChiamataConRiferimenti(ByVal strDitta As String, ByVal lCodchia As Integer, ByVal ds As DataSet, ByRef strTipoDoc As String, ByRef nAnno As Integer, ByRef strSerie As String, ByRef nNum As Integer, ByRef nRif As Integer) As Integer
        Dim aTab() As String = {"ATTPREVC", "ATTCONSC", "NNRICAMBI"}
        Dim aCol() As String = {"ap_codchia", "ac_codchia", "ri_codchia"}
        strTipoDoc = "" : nAnno = 0 : strSerie = "" : nNum = 0 : nRif = 0
        For i As Integer = 0 To aTab.Length - 1
            Dim nRighe As Integer
            If ds IsNot Nothing AndAlso ds.Tables.Contains(aTab(i)) Then
                nRighe = ds.Tables(aTab(i)).Select().Length
            Else
                nRighe = NTSCInt(OpenRecordset("SELECT COUNT(*) FROM " & aTab(i) & " WHERE codditt = @p0 AND " & aCol(i) & " = @p1", strDitta, lCodchia).Rows(0)(0))
            End If
            If nRighe > 0 Then Return i + 1
        Next
        Dim dtt As DataTable = OpenRecordset("SELECT td_tipork, td_anno, td_serie, td_numord, td_vers FROM TESTOFF" &
            " WHERE codditt = @p0 AND td_codchia = @p1 ORDER BY td_anno, td_serie, td_numord, td_vers LIMIT 1", strDitta, lCodchia)
        If dtt.Rows.Count > 0 Then
            With dtt.Rows(0)
                strTipoDoc = NTSCStr(!td_tipork) : nAnno = NTSCInt(!td_anno) : strSerie = NTSCStr(!td_serie)
                nNum = NTSCInt(!td_numord) : nRif = NTSCInt(!td_vers)
            End With
            Return 4
        End If
        dtt = OpenRecordset("SELECT tm_tipork, tm_anno, tm_serie, tm_numdoc FROM TESTMAG" &
            " WHERE codditt = @p0 AND tm_codchia = @p1 ORDER BY tm_anno, tm_serie, tm_numdoc LIMIT 1", strDitta, lCodchia)
        If dtt.Rows.Count > 0 Then
            With dtt.Rows(0)
                strTipoDoc = NTSCStr(!tm_tipork) : nAnno = NTSCInt(!tm_anno) : strSerie = NTSCStr(!tm_serie)
                nNum = NTSCInt(!tm_numdoc)
            End With
            Return 5
        End If
        Return 0
    End Function

    ''' <summary>Now, to the whole second, so that the value survives its round trip through text.</summary>
    Private Function OraAlSecondo() As Date
        Dim dt As Date = Now
        Return New Date(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second)
    End Function

    ''' <summary>Writes to the DB the quote flags (ap_conferm, ri_conferm) of the call's planned activities and spare parts held in ds (only lCodattp's when it is not 0).</summary>
    Public Overridable Function AggiornaAttivitaLegataOfferta(ByVal strDitta As String, ByVal lCodchia As Integer, ByVal lCodattp As Integer, ByVal ds As DataSet) As Boolean
        Dim nRighe As Integer = 0
        BeginTrans()
        Try
            For Each dtr As DataRow In ds.Tables("ATTPREVC").Rows
                If dtr.RowState = DataRowState.Deleted Then Continue For
                If NTSCInt(dtr("ap_codchia")) <> lCodchia Then Continue For
                If lCodattp <> 0 AndAlso NTSCInt(dtr("ap_codattp")) <> lCodattp Then Continue For
                nRighe += Execute("UPDATE ATTPREVC SET ap_conferm = @p0 WHERE codditt = @p1 AND ap_codattp = @p2", NTSCStr(dtr("ap_conferm")), strDitta, NTSCInt(dtr("ap_codattp")))
            Next
            For Each dtr As DataRow In ds.Tables("NNRICAMBI").Rows
                If dtr.RowState = DataRowState.Deleted Then Continue For
                If NTSCInt(dtr("ri_codchia")) <> lCodchia Then Continue For
                If lCodattp <> 0 AndAlso NTSCInt(dtr("ri_codattp")) <> lCodattp Then Continue For
                nRighe += Execute("UPDATE NNRICAMBI SET ri_conferm = @p0 WHERE codditt = @p1 AND ri_codrica = @p2", NTSCStr(dtr("ri_conferm")), strDitta, NTSCInt(dtr("ri_codrica")))
            Next
            CommitTrans()
        Catch
            RollbackTrans()
            Throw
        End Try
        Return nRighe > 0
    End Function

    ''' <summary>Writes a call's status and stamps op_ultagg; True when the call exists.</summary>
    Public Overridable Function AggiornaStatusChiamata(ByVal strDitta As String, ByVal lCodchia As Integer, ByVal strStatus As String) As Boolean
        Return Execute("UPDATE NNCHIAM SET op_status = @p0, op_ultagg = @p1 WHERE codditt = @p2 AND op_codchia = @p3", strStatus, OraAlSecondo(), strDitta, lCodchia) > 0
    End Function

    ''' <summary>The planned activities of a call, as table ATTPREVC.</summary>
    Public Overridable Function ApriElencoAttprevc(ByVal strDitta As String, ByVal lCodchia As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("ATTPREVC", OpenRecordset("SELECT * FROM ATTPREVC WHERE codditt = @p0 AND ap_codchia = @p1 ORDER BY ap_codattp", strDitta, lCodchia))
        Return True
    End Function

    ''' <summary>The company's calls with the lead's name (xx_codlead), as table NNCHIAM.</summary>
    Public Overridable Function ApriElencoChiamate(ByVal strDitta As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNCHIAM", OpenRecordset("SELECT NNCHIAM.*, LEADS.le_descr1 AS xx_codlead FROM NNCHIAM LEFT JOIN LEADS ON LEADS.codditt = NNCHIAM.codditt AND LEADS.le_codlead = NNCHIAM.op_codlead " &
                                                  "WHERE NNCHIAM.codditt = @p0 ORDER BY NNCHIAM.op_codchia DESC", strDitta))
        Return True
    End Function

    ''' <summary>How many of the call's planned activities are not done yet (ap_flevas not 'S').</summary>
    Public Overridable Function AttivitaDaSvolgere(ByVal strDitta As String, ByVal lCodchia As Integer) As Integer
        Return NTSCInt(OpenRecordset("SELECT COUNT(*) FROM ATTPREVC WHERE codditt = @p0 AND ap_codchia = @p1 AND ap_flevas <> 'S'", strDitta, lCodchia).Rows(0)(0))
    End Function

    ''' <summary>The company's units of measure (TABUMIS).</summary>
    Public Overridable Function CaricaUmMis(ByVal strDitta As String, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM TABUMIS WHERE codditt = @p0 ORDER BY tb_codumis", strDitta)
        dtt.TableName = "TABUMIS"
        Return True
    End Function

    ''' <summary>The calls still open (status not C or Z) for the same lead, article, serial and call type; True when there is one.</summary>
    Public Overridable Function CheckEsistenzaChiamataAperta(ByVal strDitta As String, ByVal lCodlead As Integer, ByVal strCodart As String, ByVal strMatric1 As String, ByVal nCodtchi As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM NNCHIAM WHERE codditt = @p0 AND op_codlead = @p1 AND op_codart = @p2 AND op_matric1 = @p3 AND op_codtchi = @p4 AND op_status NOT IN ('C', 'Z') ORDER BY op_codchia",
                            strDitta, lCodlead, strCodart, strMatric1, nCodtchi)
        dtt.TableName = "NNCHIAM"
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>The lead's quotes not yet fulfilled (TESTOFF, td_flevas not 'S'); True when there is one.</summary>
    Public Overridable Function CheckOfferteAperte(ByVal strDitta As String, ByVal lCodlead As Integer, ByRef dtt As DataTable) As Boolean
        dtt = OpenRecordset("SELECT * FROM TESTOFF WHERE codditt = @p0 AND td_codlead = @p1 AND td_flevas <> 'S' ORDER BY td_anno, td_serie, td_numord, td_vers", strDitta, lCodlead)
        dtt.TableName = "TESTOFF"
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>The lines (NNCONSTRAS) of a contract.</summary>
    Public Overridable Function DacoGetNnconstras(ByVal strDitta As String, ByVal lNumcontr As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNCONSTRAS", OpenRecordset("SELECT * FROM NNCONSTRAS WHERE codditt = @p0 AND ncs_numcontr = @p1 ORDER BY ncs_riga", strDitta, lNumcontr))
        Return ds.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>The renewals (NNRINNOVI) of a contract.</summary>
    Public Overridable Function DacoGetNnrinnovi(ByVal strDitta As String, ByVal lNumcontr As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNRINNOVI", OpenRecordset("SELECT * FROM NNRINNOVI WHERE codditt = @p0 AND nnr_numcontr = @p1 ORDER BY nnr_progr", strDitta, lNumcontr))
        Return ds.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>The VAT rate of the article's VAT code, 0 when it has none.</summary>
    Public Overridable Function GetAliquotaArticolo(ByVal strDitta As String, ByVal strCodart As String, ByRef dAliquota As Decimal) As Boolean
        Dim dtt As DataTable = OpenRecordset("SELECT TABCIVA.tb_aliq FROM ARTICO INNER JOIN TABCIVA ON TABCIVA.codditt = ARTICO.codditt AND TABCIVA.tb_codciva = ARTICO.ar_codiva " &
                                             "WHERE ARTICO.codditt = @p0 AND ARTICO.ar_codart = @p1", strDitta, strCodart)
        dAliquota = 0
        If dtt.Rows.Count = 0 Then Return False
        dAliquota = NTSCDec(dtt.Rows(0)(0))
        Return True
    End Function

    ''' <summary>The VAT rate of the VAT code held on the lead; dAliquota is left as it is when the lead has none.</summary>
    Public Overridable Function GetAliquotaLead(ByVal strDitta As String, ByVal lCodlead As Integer, ByRef dAliquota As Decimal) As Boolean
        Dim dtt As DataTable = OpenRecordset("SELECT TABCIVA.tb_aliq FROM LEADS INNER JOIN TABCIVA ON TABCIVA.codditt = LEADS.codditt AND TABCIVA.tb_codciva = LEADS.le_codiva " &
                                             "WHERE LEADS.codditt = @p0 AND LEADS.le_codlead = @p1 AND LEADS.le_codiva <> 0", strDitta, lCodlead)
        If dtt.Rows.Count = 0 Then Return False
        dAliquota = NTSCDec(dtt.Rows(0)(0))
        Return True
    End Function

    ''' <summary>The extended data (ANAEXT2) of an article and serial.</summary>
    Public Overridable Function GetAnaext2(ByVal strDitta As String, ByVal strCodart As String, ByVal strMatric As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("ANAEXT2", OpenRecordset("SELECT * FROM ANAEXT2 WHERE codditt = @p0 AND ae2_codart = @p1 AND ae2_matric = @p2", strDitta, strCodart, strMatric))
        Return ds.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>Planned activities with their call, lead and operator, filtered by planned date range, activity type, call type, lead, call status, zone and operator (each 0 or "" = any).</summary>
    Public Overridable Function GetDataGriFilt(ByVal strDitta As String, ByVal strFiltDataDa As String, ByVal strFiltDataA As String, ByVal nFiltTipoatt As Integer, ByVal nFiltTipochia As Integer,
                                               ByVal lFiltLead As Integer, ByVal strFiltStatus As String, ByVal nFiltZona As Integer, ByVal lFiltOperat As Integer, ByRef ds As DataSet) As Boolean
        Dim aPar As New List(Of Object) From {strDitta}
        Dim strSQL As String = "SELECT ATTPREVC.*, NNCHIAM.op_datchia, NNCHIAM.op_status, NNCHIAM.op_codtchi, NNCHIAM.op_codlead, NNCHIAM.op_oggetto, NNCHIAM.op_codart, NNCHIAM.op_matric1, " &
                               "LEADS.le_descr1 AS xx_codlead, LEADS.le_codzona, ORGANIG.og_descont AS xx_opinc " &
                               "FROM ATTPREVC INNER JOIN NNCHIAM ON NNCHIAM.codditt = ATTPREVC.codditt AND NNCHIAM.op_codchia = ATTPREVC.ap_codchia " &
                               "LEFT JOIN LEADS ON LEADS.codditt = NNCHIAM.codditt AND LEADS.le_codlead = NNCHIAM.op_codlead " &
                               "LEFT JOIN ORGANIG ON ORGANIG.codditt = ATTPREVC.codditt AND ORGANIG.og_progr = ATTPREVC.ap_opinc " &
                               "WHERE ATTPREVC.codditt = @p0"
        If NTSCStr(strFiltDataDa).Trim <> "" Then
            aPar.Add(NTSCDate(strFiltDataDa).Date)
            strSQL &= " AND ATTPREVC.ap_dataprev >= @p" & (aPar.Count - 1)
        End If
        If NTSCStr(strFiltDataA).Trim <> "" Then
            aPar.Add(NTSCDate(strFiltDataA).Date.AddDays(1))
            strSQL &= " AND ATTPREVC.ap_dataprev < @p" & (aPar.Count - 1)
        End If
        If nFiltTipoatt <> 0 Then
            aPar.Add(nFiltTipoatt)
            strSQL &= " AND ATTPREVC.ap_codtaco = @p" & (aPar.Count - 1)
        End If
        If nFiltTipochia <> 0 Then
            aPar.Add(nFiltTipochia)
            strSQL &= " AND NNCHIAM.op_codtchi = @p" & (aPar.Count - 1)
        End If
        If lFiltLead <> 0 Then
            aPar.Add(lFiltLead)
            strSQL &= " AND NNCHIAM.op_codlead = @p" & (aPar.Count - 1)
        End If
        If NTSCStr(strFiltStatus).Trim <> "" Then
            aPar.Add(NTSCStr(strFiltStatus).Trim)
            strSQL &= " AND NNCHIAM.op_status = @p" & (aPar.Count - 1)
        End If
        If nFiltZona <> 0 Then
            aPar.Add(nFiltZona)
            strSQL &= " AND LEADS.le_codzona = @p" & (aPar.Count - 1)
        End If
        If lFiltOperat <> 0 Then
            aPar.Add(lFiltOperat)
            strSQL &= " AND @p" & (aPar.Count - 1) & " IN (ATTPREVC.ap_opinc, ATTPREVC.ap_opinc1, ATTPREVC.ap_opinc2, ATTPREVC.ap_opinc3, ATTPREVC.ap_opinc4, " &
                      "ATTPREVC.ap_opinc5, ATTPREVC.ap_opinc6, ATTPREVC.ap_opinc7, ATTPREVC.ap_opinc8)"
        End If
        strSQL &= " ORDER BY ATTPREVC.ap_dataprev, ATTPREVC.ap_oraprev, ATTPREVC.ap_codattp"
        ds = NuovoDataSet("ATTPREVC", OpenRecordset(strSQL, aPar.ToArray))
        Return True
    End Function

    ''' <summary>The serial-number screen of an article and serial: NNMATRICS (the register row) and NNMATRCONT (its meter readings); True when the serial is registered.</summary>
    Public Overridable Function GetDataVdmg(ByVal strDitta As String, ByVal strCodart As String, ByVal strMatric As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNMATRICS", OpenRecordset("SELECT * FROM NNMATRICS WHERE codditt = @p0 AND rl_codart = @p1 AND rl_matric = @p2", strDitta, strCodart, strMatric))
        Dim dttCont As DataTable = OpenRecordset("SELECT * FROM NNMATRCONT WHERE codditt = @p0 AND mc_codart = @p1 AND mc_matric = @p2 ORDER BY mc_progr", strDitta, strCodart, strMatric)
        dttCont.TableName = "NNMATRCONT"
        ds.Tables.Add(dttCont)
        Return ds.Tables("NNMATRICS").Rows.Count > 0
    End Function

    ''' <summary>The supplier (TABCAGE.tb_codforn) of the agent category of the operator strOpinc (ORGANIG), as table TABCAGE; True when there is one.</summary>
    Public Overridable Function GetFornOrganigAge(ByVal strDitta As String, ByVal strOpinc As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("TABCAGE", OpenRecordset("SELECT TABCAGE.* FROM ORGANIG INNER JOIN TABCAGE ON TABCAGE.codditt = ORGANIG.codditt AND TABCAGE.tb_codcage = ORGANIG.og_codcage " &
                                                  "WHERE ORGANIG.codditt = @p0 AND ORGANIG.og_progr = @p1 AND TABCAGE.tb_codforn <> 0", strDitta, NTSCInt(strOpinc)))
        Return ds.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>The request models (NNMODRICH) of an article and activity type.</summary>
    Public Overridable Function GetModRich(ByVal strDitta As String, ByVal strCodart As String, ByVal nCodtaco As Integer, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNMODRICH", OpenRecordset("SELECT * FROM NNMODRICH WHERE codditt = @p0 AND mr_codart = @p1 AND mr_codtaco = @p2 ORDER BY mr_riga", strDitta, strCodart, nCodtaco))
        Return ds.Tables(0).Rows.Count > 0
    End Function

    ''' <summary>SQL text (values embedded) listing the registered serials of an account (and destination, article when given), without the pairs listed in dttEscludi.</summary>
    Private Function QueryMatricole(ByVal strDitta As String, ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal strCodart As String, ByVal dttEscludi As DataTable) As String
        Dim strSQL As String = "SELECT NNMATRICS.rl_matric, NNMATRICS.rl_codart, ARTICO.ar_descr, NNMATRICS.rl_matrprod, NNMATRICS.rl_conto, NNMATRICS.rl_coddest, NNMATRICS.rl_datril, NNMATRICS.rl_note " &
                               "FROM NNMATRICS LEFT JOIN ARTICO ON ARTICO.codditt = NNMATRICS.codditt AND ARTICO.ar_codart = NNMATRICS.rl_codart " &
                               "WHERE NNMATRICS.codditt = " & CStrSQL(strDitta) & " AND NNMATRICS.rl_conto = " & lConto.ToString
        If lCoddest <> 0 Then strSQL &= " AND NNMATRICS.rl_coddest = " & lCoddest.ToString
        If NTSCStr(strCodart).Trim <> "" Then strSQL &= " AND NNMATRICS.rl_codart = " & CStrSQL(strCodart)
        If dttEscludi IsNot Nothing Then
            For Each dtr As DataRow In dttEscludi.Rows
                If dtr.RowState = DataRowState.Deleted OrElse NTSCStr(dtr("cm_matric")).Trim = "" Then Continue For
                strSQL &= " AND NOT (NNMATRICS.rl_codart = " & CStrSQL(dtr("cm_codart")) & " AND NNMATRICS.rl_matric = " & CStrSQL(dtr("cm_matric")) & ")"
            Next
        End If
        Return strSQL & " ORDER BY NNMATRICS.rl_codart, NNMATRICS.rl_matric"
    End Function

    ''' <summary>SQL text listing the registered serials of an account, destination and article, for the company of oApp.</summary>
    Public Overridable Function GetQueryMatricoleFromContoCoddestcodart(ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal strCodart As String) As String
        Return QueryMatricole(oApp.Ditta, lConto, lCoddest, strCodart, Nothing)
    End Function

    ''' <summary>SQL text listing the registered serials of an account, destination and article that are not yet in the call's NNCHIMAT table.</summary>
    Public Overridable Function GetQuerySelezMatricole(ByVal strDitta As String, ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal strCodart As String, ByVal dttNnchimat As DataTable) As String
        Return QueryMatricole(strDitta, lConto, lCoddest, strCodart, dttNnchimat)
    End Function

    ''' <summary>SQL text for printing a call with its lead: nTipoStampa 1 adds its planned activities and their lines (only lAttprevc when not 0), 2 its completed ones (only lAttconsc when not 0), any other value prints the call alone.</summary>
    Public Overridable Function GetQueryStampaPDF(ByVal strDitta As String, ByVal nTipoStampa As Integer, ByVal lCodchia As Integer, ByVal lAttprevc As Integer, ByVal lAttconsc As Integer) As String
        Dim strSQL As String = "SELECT NNCHIAM.op_codchia, NNCHIAM.op_datchia, NNCHIAM.op_orachia, NNCHIAM.op_datscad, NNCHIAM.op_status, NNCHIAM.op_oggetto, NNCHIAM.op_note, " &
                               "NNCHIAM.op_codart, NNCHIAM.op_matric1, NNCHIAM.op_codlead, LEADS.le_descr1, LEADS.le_indir, LEADS.le_citta"
        Dim strFrom As String = " FROM NNCHIAM LEFT JOIN LEADS ON LEADS.codditt = NNCHIAM.codditt AND LEADS.le_codlead = NNCHIAM.op_codlead"
        Dim strWhere As String = " WHERE NNCHIAM.codditt = " & CStrSQL(strDitta) & " AND NNCHIAM.op_codchia = " & lCodchia.ToString
        If nTipoStampa <> 1 AndAlso nTipoStampa <> 2 Then Return strSQL & strFrom & strWhere
        Dim p As String = If(nTipoStampa = 1, "ap", "ac")
        Dim k As String = If(nTipoStampa = 1, "attp", "attc")
        Dim strQuando As String = If(nTipoStampa = 1, "prev", "esec")
        Dim strTab As String = If(nTipoStampa = 1, "ATTPREVC", "ATTCONSC")
        Dim lAtt As Integer = If(nTipoStampa = 1, lAttprevc, lAttconsc)
        strSQL &= ", A." & p & "_cod" & k & ", A." & p & "_data" & strQuando & ", A." & p & "_ora" & strQuando & ", A." & p & "_oggetto, A." & p & "_note, A." & p & "_opinc, ORGANIG.og_descont, " &
                  "D." & p & "d_riga, D." & p & "d_tiporiga, D." & p & "d_codart, ARTICO.ar_descr, D." & p & "d_quant, D." & p & "d_quantfa, D." & p & "d_prezzofa, D." & p & "d_valorefa"
        strFrom &= " INNER JOIN " & strTab & " A ON A.codditt = NNCHIAM.codditt AND A." & p & "_codchia = NNCHIAM.op_codchia" &
                   " LEFT JOIN ORGANIG ON ORGANIG.codditt = A.codditt AND ORGANIG.og_progr = A." & p & "_opinc" &
                   " LEFT JOIN " & strTab & "D D ON D.codditt = A.codditt AND D." & p & "d_cod" & k & " = A." & p & "_cod" & k &
                   " LEFT JOIN ARTICO ON ARTICO.codditt = D.codditt AND ARTICO.ar_codart = D." & p & "d_codart"
        If lAtt <> 0 Then strWhere &= " AND A." & p & "_cod" & k & " = " & lAtt.ToString
        Return strSQL & strFrom & strWhere & " ORDER BY A." & p & "_cod" & k & ", D." & p & "d_riga"
    End Function

    ''' <summary>The first planned activity (ap_codattp) of a call, 0 when it has none.</summary>
    Public Overridable Function RitornaAttprevcDaChiamata(ByVal strDitta As String, ByVal lCodchia As Integer) As Integer
        Dim dtt As DataTable = OpenRecordset("SELECT ap_codattp FROM ATTPREVC WHERE codditt = @p0 AND ap_codchia = @p1 ORDER BY ap_codattp LIMIT 1", strDitta, lCodchia)
        If dtt.Rows.Count = 0 Then Return 0
        Return NTSCInt(dtt.Rows(0)(0))
    End Function

    ''' <summary>Calendar nCodcal of year nAnno: the operators using it (CALOPER) and its days (CALEND); True when it has days.</summary>
    Public Overridable Function RitornaCalendario(ByVal strDitta As String, ByVal nCodcal As Integer, ByVal nAnno As Integer, ByRef dttCalop As DataTable, ByRef dttCalend As DataTable) As Boolean
        dttCalop = OpenRecordset("SELECT * FROM CALOPER WHERE codditt = @p0 AND cop_codcal = @p1 AND cop_anno = @p2 ORDER BY cop_opinc", strDitta, nCodcal, nAnno)
        dttCalop.TableName = "CALOPER"
        dttCalend = OpenRecordset("SELECT * FROM CALEND WHERE codditt = @p0 AND cal_codcal = @p1 AND cal_anno = @p2 ORDER BY cal_data", strDitta, nCodcal, nAnno)
        dttCalend.TableName = "CALEND"
        Return dttCalend.Rows.Count > 0
    End Function

    ''' <summary>The calendar (CALOPER.cop_codcal) of operator lOpinc in year nAnno into nCodcal (0 when none); True when found.</summary>
    Public Overridable Function RitornaCalendarioDaIncaricato(ByVal strDitta As String, ByVal lOpinc As Integer, ByRef nCodcal As Integer, ByVal nAnno As Integer) As Boolean
        Dim dtt As DataTable = OpenRecordset("SELECT cop_codcal FROM CALOPER WHERE codditt = @p0 AND cop_opinc = @p1 AND cop_anno = @p2", strDitta, lOpinc, nAnno)
        nCodcal = 0
        If dtt.Rows.Count = 0 Then Return False
        nCodcal = NTSCInt(dtt.Rows(0)(0))
        Return True
    End Function

    ''' <summary>The leads matching dtrT by example: each LEADS column of dtrT that holds a text (contained) or a non-zero number (equal); True when any is found.</summary>
    Public Overridable Function RitornaLeads(ByVal strDitta As String, ByVal dtrT As DataRow, ByRef dtt As DataTable) As Boolean
        Dim aPar As New List(Of Object) From {strDitta}
        Dim strSQL As String = "SELECT * FROM LEADS WHERE codditt = @p0"
        If dtrT IsNot Nothing Then
            For Each dtrCol As DataRow In OpenRecordset("PRAGMA table_info(LEADS)").Rows
                Dim strCol As String = NTSCStr(dtrCol("name"))
                If strCol = "codditt" OrElse Not dtrT.Table.Columns.Contains(strCol) Then Continue For
                Dim oVal As Object = dtrT(strCol)
                If TypeOf oVal Is String Then
                    If NTSCStr(oVal).Trim = "" Then Continue For
                    aPar.Add("%" & NTSCStr(oVal).Trim & "%")
                    strSQL &= " AND " & strCol & " LIKE @p" & (aPar.Count - 1)
                ElseIf Not IsDBNull(oVal) AndAlso IsNumeric(oVal) AndAlso NTSCDec(oVal) <> 0 Then
                    aPar.Add(oVal)
                    strSQL &= " AND " & strCol & " = @p" & (aPar.Count - 1)
                End If
            Next
        End If
        dtt = OpenRecordset(strSQL & " ORDER BY le_codlead", aPar.ToArray)
        dtt.TableName = "LEADS"
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>The register rows (NNMATRICS) whose serial is strIn (nOrigine 1: the manufacturer's serial rl_matrprod, otherwise the serial rl_matric), of article strCodart when given; True when any is found.</summary>
    Public Overridable Function RitornaNNMATRICSDaMatricola(ByVal strDitta As String, ByVal nOrigine As Integer, ByVal strIn As String, ByVal strCodart As String, ByRef dtt As DataTable) As Boolean
        Dim strSQL As String = "SELECT * FROM NNMATRICS WHERE codditt = @p0 AND " & If(nOrigine = 1, "rl_matrprod", "rl_matric") & " = @p1"
        If NTSCStr(strCodart).Trim <> "" Then strSQL &= " AND rl_codart = @p2"
        dtt = OpenRecordset(strSQL & " ORDER BY rl_codart, rl_matric", strDitta, strIn, strCodart)
        dtt.TableName = "NNMATRICS"
        Return dtt.Rows.Count > 0
    End Function

    ''' <summary>Condition on NNMATRICS for the serials of lead @p1: registered on the lead or on its customer account.</summary>
    Private Const strMatricoleLead As String = "(rl_codlead = @p1 OR (rl_conto <> 0 AND rl_conto = (SELECT le_conto FROM LEADS WHERE LEADS.codditt = @p0 AND LEADS.le_codlead = @p1)))"

    ''' <summary>The article and serial of the lead's register row with manufacturer serial strMatrprod ("" when none); True when found.</summary>
    Public Overridable Function SelezionaCodartMatricDaMatrprod(ByVal strDitta As String, ByVal lCodlead As Integer, ByVal strMatrprod As String, ByRef strCodart As String, ByRef strMatric As String) As Boolean
        Dim dtt As DataTable = OpenRecordset("SELECT rl_codart, rl_matric FROM NNMATRICS WHERE codditt = @p0 AND " & strMatricoleLead & " AND rl_matrprod = @p2 ORDER BY rl_codart, rl_matric LIMIT 1",
                                             strDitta, lCodlead, strMatrprod)
        strCodart = "" : strMatric = ""
        If dtt.Rows.Count = 0 Then Return False
        strCodart = NTSCStr(dtt.Rows(0)("rl_codart"))
        strMatric = NTSCStr(dtt.Rows(0)("rl_matric"))
        Return True
    End Function

    ''' <summary>The manufacturer serial of the lead's register row for article and serial ("" when none); True when found.</summary>
    Public Overridable Function SelezionaMatrprodDaCodartMatric(ByVal strDitta As String, ByVal lCodlead As Integer, ByVal strCodart As String, ByVal strMatric As String, ByRef strMatrprod As String) As Boolean
        Dim dtt As DataTable = OpenRecordset("SELECT rl_matrprod FROM NNMATRICS WHERE codditt = @p0 AND " & strMatricoleLead & " AND rl_codart = @p2 AND rl_matric = @p3",
                                             strDitta, lCodlead, strCodart, strMatric)
        strMatrprod = ""
        If dtt.Rows.Count = 0 Then Return False
        strMatrprod = NTSCStr(dtt.Rows(0)("rl_matrprod"))
        Return True
    End Function

    ''' <summary>The register row (NNMATRICS) of an article and serial.</summary>
    Public Overridable Function VdmgGetNnmatrics(ByVal strDitta As String, ByVal strCodart As String, ByVal strMatric As String, ByRef ds As DataSet) As Boolean
        ds = NuovoDataSet("NNMATRICS", OpenRecordset("SELECT * FROM NNMATRICS WHERE codditt = @p0 AND rl_codart = @p1 AND rl_matric = @p2", strDitta, strCodart, strMatric))
        Return ds.Tables(0).Rows.Count > 0
    End Function
End Class
