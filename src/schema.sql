-- The tables that the entity reads and writes (SQLite). codditt (company) leads every key.
CREATE TABLE SETTINGS (se_prog VARCHAR(30), se_sezione VARCHAR(30), se_sottosez VARCHAR(30), se_chiave VARCHAR(60), se_valore VARCHAR(255),
  PRIMARY KEY (se_prog, se_sezione, se_sottosez, se_chiave));
CREATE TABLE TABNUMA (codditt VARCHAR(12), nm_tipo VARCHAR(3), nm_serie VARCHAR(3), nm_anno INT, nm_num INT,
  PRIMARY KEY (codditt, nm_tipo, nm_serie, nm_anno));
CREATE TABLE TABPEVE (codditt VARCHAR(12) PRIMARY KEY, tb_vscorpo VARCHAR(1) DEFAULT 'N', tb_vtipobf INT DEFAULT 0, tb_vcontro INT DEFAULT 0,
  tb_vmagazz INT DEFAULT 0, tb_vcautra INT DEFAULT 0, tb_conclpriv INT DEFAULT 0);
CREATE TABLE TABPEAC (codditt VARCHAR(12) PRIMARY KEY, tb_acontro INT DEFAULT 0);
CREATE TABLE TABPECA (codditt VARCHAR(12) PRIMARY KEY, tb_richcli VARCHAR(1) DEFAULT 'N', tb_richdivi VARCHAR(1) DEFAULT 'N');

-- ===== The call and its parts =====
-- Calls. op_status: D A E H I O S Q R B open states, C Z closed; op_orachia/op_orascad/op_orachiu are decimal hours.
CREATE TABLE NNCHIAM (codditt VARCHAR(12), op_codchia INT DEFAULT 0, op_datchia DATETIME, op_orachia DECIMAL DEFAULT 0,
  op_datscad DATETIME, op_orascad DECIMAL DEFAULT 0, op_datchiu DATETIME, op_orachiu DECIMAL DEFAULT 0, op_prior DECIMAL DEFAULT 1,
  op_status VARCHAR(1) DEFAULT 'A', op_oggetto VARCHAR(100) DEFAULT '', op_note VARCHAR(255) DEFAULT '', op_quant DECIMAL DEFAULT 0,
  op_codlead INT DEFAULT 0, op_conto INT DEFAULT 0, op_coddest INT DEFAULT 0, op_contofat INT DEFAULT 0, op_contofatf INT DEFAULT 0,
  op_opricc INT DEFAULT 0, op_respcl INT DEFAULT 0, op_opresp INT DEFAULT 0, op_opinc INT DEFAULT 0,
  op_codperv INT DEFAULT 0, op_codtchi INT DEFAULT 0, op_codprob INT DEFAULT 0, op_codmsos INT DEFAULT 0,
  op_commeca INT DEFAULT 0, op_codcena INT DEFAULT 0, op_codcfam VARCHAR(10) DEFAULT ' ',
  op_codart VARCHAR(50) DEFAULT '', op_matric1 VARCHAR(40) DEFAULT '', op_numcontr INT DEFAULT 0, op_idprepag INT DEFAULT 0,
  op_cup VARCHAR(15) DEFAULT '', op_cig VARCHAR(10) DEFAULT '', op_riferimpa VARCHAR(100) DEFAULT '',
  op_rma VARCHAR(1) DEFAULT 'N', op_arrmat VARCHAR(1) DEFAULT 'N', op_restmat VARCHAR(1) DEFAULT 'N',
  op_opnome VARCHAR(20) DEFAULT '', op_ultagg DATETIME,
  PRIMARY KEY (codditt, op_codchia));
-- Planned activities of a call (series C4). ap_flevas 'C' to do / 'S' done; ap_conferm 'S' = put in a quote.
CREATE TABLE ATTPREVC (codditt VARCHAR(12), ap_codattp INT DEFAULT 0, ap_codchia INT DEFAULT 0, ap_codlead INT DEFAULT 0,
  ap_codtchi INT DEFAULT 0, ap_codtaco INT DEFAULT 0, ap_dataprev DATETIME, ap_oraprev DECIMAL DEFAULT 0,
  ap_oggetto VARCHAR(100) DEFAULT '', ap_luogo VARCHAR(60) DEFAULT '', ap_persona VARCHAR(60) DEFAULT '', ap_note VARCHAR(255) DEFAULT '',
  ap_opinc INT DEFAULT 0, ap_opinc1 INT DEFAULT 0, ap_opinc2 INT DEFAULT 0, ap_opinc3 INT DEFAULT 0, ap_opinc4 INT DEFAULT 0,
  ap_opinc5 INT DEFAULT 0, ap_opinc6 INT DEFAULT 0, ap_opinc7 INT DEFAULT 0, ap_opinc8 INT DEFAULT 0, ap_idprepag INT DEFAULT 0,
  ap_flevas VARCHAR(1) DEFAULT 'C', ap_conferm VARCHAR(1) DEFAULT 'N', ap_confermato VARCHAR(1) DEFAULT 'N',
  ap_codart VARCHAR(50) DEFAULT '', ap_codcfam VARCHAR(10) DEFAULT ' ', ap_unmis VARCHAR(3) DEFAULT '', ap_unmisfa VARCHAR(3) DEFAULT '',
  ap_quant DECIMAL DEFAULT 0, ap_prezzo DECIMAL DEFAULT 0, ap_valore DECIMAL DEFAULT 0,
  ap_quantfa DECIMAL DEFAULT 0, ap_prezzofa DECIMAL DEFAULT 0, ap_valorefa DECIMAL DEFAULT 0,
  ap_commeca INT DEFAULT 0, ap_codcena INT DEFAULT 0, ap_contoca INT DEFAULT 0, ap_codcrac INT DEFAULT 0,
  ap_libint1 INT DEFAULT 0, ap_libstr1 VARCHAR(50) DEFAULT '', ap_opnome VARCHAR(20) DEFAULT '', ap_ultagg DATETIME,
  PRIMARY KEY (codditt, ap_codattp));
-- Completed activities (series C5). ac_codattp = the planned activity it completes (0 = none); ac_salcon 'S' from planned, 'C' otherwise.
CREATE TABLE ATTCONSC (codditt VARCHAR(12), ac_codattc INT DEFAULT 0, ac_codattp INT DEFAULT 0, ac_codchia INT DEFAULT 0,
  ac_codlead INT DEFAULT 0, ac_codtchi INT DEFAULT 0, ac_codtaco INT DEFAULT 0, ac_dataesec DATETIME, ac_oraesec DECIMAL DEFAULT 0,
  ac_oggetto VARCHAR(100) DEFAULT '', ac_luogo VARCHAR(60) DEFAULT '', ac_persona VARCHAR(60) DEFAULT '', ac_note VARCHAR(255) DEFAULT '',
  ac_opinc INT DEFAULT 0, ac_opinc1 INT DEFAULT 0, ac_opinc2 INT DEFAULT 0, ac_opinc3 INT DEFAULT 0, ac_opinc4 INT DEFAULT 0,
  ac_opinc5 INT DEFAULT 0, ac_opinc6 INT DEFAULT 0, ac_opinc7 INT DEFAULT 0, ac_opinc8 INT DEFAULT 0, ac_idprepag INT DEFAULT 0,
  ac_salcon VARCHAR(1) DEFAULT 'C', ac_fatturato VARCHAR(1) DEFAULT 'N',
  ac_codart VARCHAR(50) DEFAULT '', ac_codcfam VARCHAR(10) DEFAULT ' ', ac_unmis VARCHAR(3) DEFAULT '', ac_unmisfa VARCHAR(3) DEFAULT '',
  ac_quant DECIMAL DEFAULT 0, ac_prezzo DECIMAL DEFAULT 0, ac_valore DECIMAL DEFAULT 0,
  ac_quantfa DECIMAL DEFAULT 0, ac_prezzofa DECIMAL DEFAULT 0, ac_valorefa DECIMAL DEFAULT 0,
  ac_commeca INT DEFAULT 0, ac_codcena INT DEFAULT 0, ac_contoca INT DEFAULT 0, ac_codcrac INT DEFAULT 0, ac_codlavo INT DEFAULT 0,
  ac_paprogr INT DEFAULT 0, ac_libint1 INT DEFAULT 0, ac_libstr1 VARCHAR(50) DEFAULT '', ac_opnome VARCHAR(20) DEFAULT '', ac_ultagg DATETIME,
  PRIMARY KEY (codditt, ac_codattc));
-- Detail lines of planned activities. apd_riga 1..11 = TABTCHI slot; apd_tiporiga O K C V H P T F B A D ('O' = labour hours).
CREATE TABLE ATTPREVCD (codditt VARCHAR(12), apd_codattp INT DEFAULT 0, apd_riga INT DEFAULT 0,
  apd_tiporiga VARCHAR(1) DEFAULT '', apd_tipoadde VARCHAR(1) DEFAULT '', apd_codart VARCHAR(50) DEFAULT '', apd_codcfam VARCHAR(10) DEFAULT ' ',
  apd_contoca INT DEFAULT 0, apd_codlavo INT DEFAULT 0,
  apd_quant DECIMAL DEFAULT 0, apd_prezzo DECIMAL DEFAULT 0, apd_valore DECIMAL DEFAULT 0,
  apd_quantfa DECIMAL DEFAULT 0, apd_prezzofa DECIMAL DEFAULT 0, apd_valorefa DECIMAL DEFAULT 0,
  PRIMARY KEY (codditt, apd_codattp, apd_riga));
-- Detail lines of completed activities. acd_rigap = the planned line it comes from; acd_tipoadde 'R' = charged to the prepaid package.
CREATE TABLE ATTCONSCD (codditt VARCHAR(12), acd_codattc INT DEFAULT 0, acd_riga INT DEFAULT 0, acd_codattp INT DEFAULT 0,
  acd_rigap INT DEFAULT 0, acd_paprogr INT DEFAULT 0,
  acd_tiporiga VARCHAR(1) DEFAULT '', acd_tipoadde VARCHAR(1) DEFAULT '', acd_codart VARCHAR(50) DEFAULT '', acd_codcfam VARCHAR(10) DEFAULT ' ',
  acd_contoca INT DEFAULT 0, acd_codlavo INT DEFAULT 0,
  acd_quant DECIMAL DEFAULT 0, acd_prezzo DECIMAL DEFAULT 0, acd_valore DECIMAL DEFAULT 0,
  acd_quantfa DECIMAL DEFAULT 0, acd_prezzofa DECIMAL DEFAULT 0, acd_valorefa DECIMAL DEFAULT 0,
  PRIMARY KEY (codditt, acd_codattc, acd_riga));
-- Spare parts (series C2). ri_mo* = commitment order line ('#'), ri_mm* = discharging warehouse document line, ri_mm*f = charging document.
CREATE TABLE NNRICAMBI (codditt VARCHAR(12), ri_codrica INT DEFAULT 0, ri_codchia INT DEFAULT 0, ri_codattp INT DEFAULT 0,
  ri_codattc INT DEFAULT 0, ri_codlead INT DEFAULT 0,
  ri_codart VARCHAR(50) DEFAULT '', ri_descr VARCHAR(80) DEFAULT '', ri_desint VARCHAR(80) DEFAULT '', ri_note VARCHAR(255) DEFAULT '',
  ri_unmis VARCHAR(3) DEFAULT '', ri_unmisfa VARCHAR(3) DEFAULT '', ri_codcfam VARCHAR(10) DEFAULT ' ', ri_matric VARCHAR(40) DEFAULT '',
  ri_tipoadde VARCHAR(1) DEFAULT '',
  ri_quant DECIMAL DEFAULT 0, ri_prezzo DECIMAL DEFAULT 0, ri_valore DECIMAL DEFAULT 0,
  ri_quantfa DECIMAL DEFAULT 0, ri_prezzofa DECIMAL DEFAULT 0, ri_valorefa DECIMAL DEFAULT 0,
  ri_scontfa1 DECIMAL DEFAULT 0, ri_scontfa2 DECIMAL DEFAULT 0, ri_scontfa3 DECIMAL DEFAULT 0,
  ri_scontfa4 DECIMAL DEFAULT 0, ri_scontfa5 DECIMAL DEFAULT 0, ri_scontfa6 DECIMAL DEFAULT 0,
  ri_codiva INT DEFAULT 0, ri_controp INT DEFAULT 0, ri_causale INT DEFAULT 0, ri_codmaga INT DEFAULT 0, ri_contoca INT DEFAULT 0,
  ri_contropco INT DEFAULT 0, ri_commeca INT DEFAULT 0, ri_codcena INT DEFAULT 0,
  ri_genimp VARCHAR(1) DEFAULT 'N', ri_scamat VARCHAR(1) DEFAULT 'N', ri_fatturato VARCHAR(1) DEFAULT 'N', ri_conferm VARCHAR(1) DEFAULT 'N',
  ri_motipork VARCHAR(1) DEFAULT '#', ri_moanno INT DEFAULT 0, ri_moserie VARCHAR(3) DEFAULT ' ', ri_monumord INT DEFAULT 0, ri_moriga INT DEFAULT 0,
  ri_mmtipork VARCHAR(1) DEFAULT '', ri_mmanno INT DEFAULT 0, ri_mmserie VARCHAR(3) DEFAULT ' ', ri_mmnumdoc INT DEFAULT 0, ri_mmriga INT DEFAULT 0,
  ri_mmtiporkf VARCHAR(1) DEFAULT '', ri_mmannof INT DEFAULT 0, ri_mmserief VARCHAR(3) DEFAULT ' ', ri_mmnumdocf INT DEFAULT 0, ri_mmrigaf INT DEFAULT 0,
  PRIMARY KEY (codditt, ri_codrica));
-- Serial numbers of a call.
CREATE TABLE NNCHIMAT (codditt VARCHAR(12), cm_codchia INT DEFAULT 0, cm_codart VARCHAR(50) DEFAULT '', cm_matric VARCHAR(40) DEFAULT '',
  cm_note VARCHAR(255) DEFAULT '', cm_opnome VARCHAR(20) DEFAULT '', cm_ultagg DATETIME,
  PRIMARY KEY (codditt, cm_codchia, cm_codart, cm_matric));

-- ===== Postings built from the executed work =====
-- Analytic-accounting entries (series PX); pa2_rigarg 1 debit, 2 credit; pa2_origine 'O' labour, 'B' other.
CREATE TABLE PRIANA2 (codditt VARCHAR(12), pa2_progr INT DEFAULT 0, pa2_rigarg INT DEFAULT 0, pa2_origine VARCHAR(1) DEFAULT '',
  pa2_codcaca INT DEFAULT 0, pa2_escomp INT DEFAULT 0, pa2_codattc INT DEFAULT 0, pa2_acdriga INT DEFAULT 0,
  pa2_datreg DATETIME, pa2_datini DATETIME, pa2_datfin DATETIME, pa2_integr VARCHAR(1) DEFAULT 'N',
  pa2_coddivi INT DEFAULT 0, pa2_codstab INT DEFAULT 0, pa2_idrigacontrop INT DEFAULT 0, pa2_conto INT DEFAULT 0, pa2_mastro INT DEFAULT 0,
  pa2_darave VARCHAR(1) DEFAULT '', pa2_quant DECIMAL DEFAULT 0, pa2_importo DECIMAL DEFAULT 0,
  pa2_quantda DECIMAL DEFAULT 0, pa2_importoda DECIMAL DEFAULT 0,
  pa2_codcena INT DEFAULT 0, pa2_codcfam VARCHAR(10) DEFAULT ' ', pa2_commeca INT DEFAULT 0, pa2_codart VARCHAR(50) DEFAULT ' ',
  pa2_codcli INT DEFAULT 0, pa2_unmis VARCHAR(3) DEFAULT '', pa2_note VARCHAR(255) DEFAULT '', pa2_idlavmano INT DEFAULT 0,
  pa2_opnome VARCHAR(20) DEFAULT '', pa2_ultagg DATETIME,
  PRIMARY KEY (codditt, pa2_progr, pa2_rigarg));
-- Labour timesheet (series TS).
CREATE TABLE LAVMANO (codditt VARCHAR(12), lcm_progr INT DEFAULT 0, lcm_escomp INT DEFAULT 0, lcm_codcaca INT DEFAULT 0,
  lcm_datreg DATETIME, lcm_integr VARCHAR(1) DEFAULT 'N', lcm_codcope INT DEFAULT 0, lcm_codlavo INT DEFAULT 0, lcm_codcli INT DEFAULT 0,
  lcm_codcena INT DEFAULT 0, lcm_codcfam VARCHAR(10) DEFAULT ' ', lcm_commeca INT DEFAULT 0, lcm_codart VARCHAR(50) DEFAULT '',
  lcm_unmis VARCHAR(3) DEFAULT 'HR', lcm_conto INT DEFAULT 0, lcm_quantda DECIMAL DEFAULT 0, lcm_importoda DECIMAL DEFAULT 0,
  lcm_quanthhmm DECIMAL DEFAULT 0, lcm_codattc INT DEFAULT 0, lcm_note VARCHAR(255) DEFAULT '',
  PRIMARY KEY (codditt, lcm_progr));

-- ===== Customer-service settings and lookups =====
-- Customer-service parameters, one row for each company. tb_codcaca1..11 = analytic reason of each TABTCHI slot.
CREATE TABLE TABPECS (codditt VARCHAR(12) PRIMARY KEY,
  tb_codcaca1 INT DEFAULT 0, tb_codcaca2 INT DEFAULT 0, tb_codcaca3 INT DEFAULT 0, tb_codcaca4 INT DEFAULT 0, tb_codcaca5 INT DEFAULT 0,
  tb_codcaca6 INT DEFAULT 0, tb_codcaca7 INT DEFAULT 0, tb_codcaca8 INT DEFAULT 0, tb_codcaca9 INT DEFAULT 0, tb_codcaca10 INT DEFAULT 0,
  tb_codcaca11 INT DEFAULT 0, tb_codtsladef INT DEFAULT 0, tb_conscaric INT DEFAULT 0, tb_codtpbfabc INT DEFAULT 0,
  tb_codtbpfarrm INT DEFAULT 0, tb_codtbpfresm INT DEFAULT 0, tb_codtacoscr INT DEFAULT 0, tb_oggettoscr VARCHAR(100) DEFAULT '',
  tb_constaddoff VARCHAR(30) DEFAULT 'P;Q', tb_constaddfic VARCHAR(30) DEFAULT '', tb_codartfric VARCHAR(50) DEFAULT 'D',
  tb_consdestcon VARCHAR(1) DEFAULT 'N', tb_consdestpre VARCHAR(1) DEFAULT 'N', tb_contrfidochi VARCHAR(1) DEFAULT 'N');
-- Call types: per detail slot x (o k c v h p t f b a d = labour, ...) an article tb_codartx and a charge type tb_tipoaddex ('.' = no line).
CREATE TABLE TABTCHI (codditt VARCHAR(12), tb_codtchi INT DEFAULT 0, tb_destchi VARCHAR(60) DEFAULT '',
  tb_apoggetto VARCHAR(100) DEFAULT '', tb_apcodtaco INT DEFAULT 0, tb_aggcont VARCHAR(1) DEFAULT 'N', tb_codtsla INT DEFAULT 0,
  tb_codarto VARCHAR(50) DEFAULT '', tb_codartk VARCHAR(50) DEFAULT '', tb_codartc VARCHAR(50) DEFAULT '', tb_codartv VARCHAR(50) DEFAULT '',
  tb_codarth VARCHAR(50) DEFAULT '', tb_codartp VARCHAR(50) DEFAULT '', tb_codartt VARCHAR(50) DEFAULT '', tb_codartf VARCHAR(50) DEFAULT '',
  tb_codartb VARCHAR(50) DEFAULT '', tb_codarta VARCHAR(50) DEFAULT '', tb_codartd VARCHAR(50) DEFAULT '', tb_codartri VARCHAR(50) DEFAULT '',
  tb_tipoaddeo VARCHAR(1) DEFAULT '.', tb_tipoaddek VARCHAR(1) DEFAULT '.', tb_tipoaddec VARCHAR(1) DEFAULT '.', tb_tipoaddev VARCHAR(1) DEFAULT '.',
  tb_tipoaddeh VARCHAR(1) DEFAULT '.', tb_tipoaddep VARCHAR(1) DEFAULT '.', tb_tipoaddet VARCHAR(1) DEFAULT '.', tb_tipoaddef VARCHAR(1) DEFAULT '.',
  tb_tipoaddeb VARCHAR(1) DEFAULT '.', tb_tipoaddea VARCHAR(1) DEFAULT '.', tb_tipoadded VARCHAR(1) DEFAULT '.', tb_tipoadderi VARCHAR(1) DEFAULT '',
  PRIMARY KEY (codditt, tb_codtchi));
-- Activity types; tb_prevcons 'N' = not a forecast type.
CREATE TABLE TABTACO (codditt VARCHAR(12), tb_codtaco INT DEFAULT 0, tb_destaco VARCHAR(60) DEFAULT '', tb_prevcons VARCHAR(1) DEFAULT 'S',
  PRIMARY KEY (codditt, tb_codtaco));
-- Service levels: tb_ggore 'G' days / 'O' hours; tb_contfest 'S' every day, 'N' no Sat-Sun, 'T' no Sunday; shifts in decimal hours.
CREATE TABLE TABTSLA (codditt VARCHAR(12), tb_codtsla INT DEFAULT 0, tb_destsla VARCHAR(60) DEFAULT '',
  tb_ngioorebas DECIMAL DEFAULT 0, tb_ngiooremed DECIMAL DEFAULT 0, tb_ngioorealt DECIMAL DEFAULT 0,
  tb_ggore VARCHAR(1) DEFAULT 'G', tb_contfest VARCHAR(1) DEFAULT 'N',
  tb_dal1 DECIMAL DEFAULT 0, tb_al1 DECIMAL DEFAULT 0, tb_dal2 DECIMAL DEFAULT 0, tb_al2 DECIMAL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codtsla));
-- Contract types (the contract's call type and service level).
CREATE TABLE TABTCON (codditt VARCHAR(12), tb_codtcon INT DEFAULT 0, tb_destcon VARCHAR(60) DEFAULT '', tb_codtchi INT DEFAULT 0,
  tb_codtsla INT DEFAULT 0, PRIMARY KEY (codditt, tb_codtcon));
CREATE TABLE TABPERV (codditt VARCHAR(12), tb_codperv INT DEFAULT 0, tb_desperv VARCHAR(60) DEFAULT '', PRIMARY KEY (codditt, tb_codperv));
CREATE TABLE TABPROB (codditt VARCHAR(12), tb_codprob INT DEFAULT 0, tb_desprob VARCHAR(60) DEFAULT '', PRIMARY KEY (codditt, tb_codprob));
CREATE TABLE TABMSOS (codditt VARCHAR(12), tb_codmsos INT DEFAULT 0, tb_desmsos VARCHAR(60) DEFAULT '', PRIMARY KEY (codditt, tb_codmsos));
-- Job-order request models for an article and activity type.
CREATE TABLE NNMODRICH (codditt VARCHAR(12), mr_codart VARCHAR(50) DEFAULT '', mr_codtaco INT DEFAULT 0, mr_riga INT DEFAULT 0,
  mr_descr VARCHAR(255) DEFAULT '', PRIMARY KEY (codditt, mr_codart, mr_codtaco, mr_riga));

-- ===== Contracts, renewals, prepaid packages, serial register =====
-- Contracts. nnc_tipo 'A' active / 'P' passive; nnc_status 'C' in force (confirmed), 'D' cancelled, 'S' suspended; nnc_assbloc 'S' = blocked.
CREATE TABLE NNCONTRAS (codditt VARCHAR(12), nnc_numcontr INT DEFAULT 0, nnc_descr VARCHAR(80) DEFAULT '', nnc_tipo VARCHAR(1) DEFAULT 'A',
  nnc_conto INT DEFAULT 0, nnc_coddest INT DEFAULT 0, nnc_codtcon INT DEFAULT 0, nnc_status VARCHAR(1) DEFAULT '',
  nnc_datini DATETIME, nnc_datfin DATETIME, nnc_datdisd DATETIME, nnc_assbloc VARCHAR(1) DEFAULT 'N',
  nnc_cup VARCHAR(15) DEFAULT '', nnc_cig VARCHAR(10) DEFAULT '', nnc_riferimpa VARCHAR(100) DEFAULT '',
  PRIMARY KEY (codditt, nnc_numcontr));
-- Lines of a contract: the articles and serials it covers.
CREATE TABLE NNCONSTRAS (codditt VARCHAR(12), ncs_numcontr INT DEFAULT 0, ncs_riga INT DEFAULT 0, ncs_codart VARCHAR(50) DEFAULT '',
  ncs_matric VARCHAR(40) DEFAULT '', ncs_quant DECIMAL DEFAULT 0, ncs_note VARCHAR(255) DEFAULT '',
  PRIMARY KEY (codditt, ncs_numcontr, ncs_riga));
-- Renewals (periods) of a contract; nnr_statusp = status of the period, 'C' in force (confirmed).
CREATE TABLE NNRINNOVI (codditt VARCHAR(12), nnr_numcontr INT DEFAULT 0, nnr_progr INT DEFAULT 0, nnr_codart VARCHAR(50) DEFAULT '',
  nnr_matric VARCHAR(40) DEFAULT '', nnr_datadec DATETIME, nnr_datascad DATETIME, nnr_statusp VARCHAR(1) DEFAULT '',
  nnr_importo DECIMAL DEFAULT 0, PRIMARY KEY (codditt, nnr_numcontr, nnr_progr));
-- Prepaid packages. nnp_fattantic: '' none, 'S' invoiced in advance, 'T' tickets/value; nnp_qtaore hours, nnp_valtick value.
CREATE TABLE NNPREPAG (codditt VARCHAR(12), nnp_numprep INT DEFAULT 0, nnp_descr VARCHAR(80) DEFAULT '', nnp_conto INT DEFAULT 0,
  nnp_coddest INT DEFAULT 0, nnp_datini DATETIME, nnp_datfin DATETIME, nnp_fattantic VARCHAR(1) DEFAULT '',
  nnp_qtaore DECIMAL DEFAULT 0, nnp_valtick DECIMAL DEFAULT 0, nnp_assbloc VARCHAR(1) DEFAULT 'N',
  PRIMARY KEY (codditt, nnp_numprep));
-- Serial register: installed items (article + serial, manufacturer serial, customer, release date).
CREATE TABLE NNMATRICS (codditt VARCHAR(12), rl_codart VARCHAR(50) DEFAULT '', rl_matric VARCHAR(40) DEFAULT '',
  rl_matrprod VARCHAR(40) DEFAULT '', rl_conto INT DEFAULT 0, rl_coddest INT DEFAULT 0, rl_codlead INT DEFAULT 0,
  rl_datril DATETIME, rl_note VARCHAR(255) DEFAULT '', PRIMARY KEY (codditt, rl_codart, rl_matric));
-- Meter readings of a serial.
CREATE TABLE NNMATRCONT (codditt VARCHAR(12), mc_codart VARCHAR(50) DEFAULT '', mc_matric VARCHAR(40) DEFAULT '', mc_progr INT DEFAULT 0,
  mc_data DATETIME, mc_contatore DECIMAL DEFAULT 0, mc_note VARCHAR(255) DEFAULT '',
  PRIMARY KEY (codditt, mc_codart, mc_matric, mc_progr));
-- Extended data of a lead, and of an article + serial.
CREATE TABLE ANAEXT (codditt VARCHAR(12), ae_codlead INT DEFAULT 0, ae_note VARCHAR(255) DEFAULT '', PRIMARY KEY (codditt, ae_codlead));
CREATE TABLE ANAEXT2 (codditt VARCHAR(12), ae2_codart VARCHAR(50) DEFAULT '', ae2_matric VARCHAR(40) DEFAULT '',
  ae2_note VARCHAR(255) DEFAULT '', PRIMARY KEY (codditt, ae2_codart, ae2_matric));

-- ===== People, customers, accounts =====
-- Leads (customers of the service); le_conto/le_coddest = the customer account and destination.
CREATE TABLE LEADS (codditt VARCHAR(12), le_codlead INT DEFAULT 0, le_descr1 VARCHAR(60) DEFAULT '', le_descr2 VARCHAR(60) DEFAULT '',
  le_indir VARCHAR(60) DEFAULT '', le_citta VARCHAR(40) DEFAULT '', le_conto INT DEFAULT 0, le_coddest INT DEFAULT 0,
  le_listino INT DEFAULT 0, le_agente INT DEFAULT 0, le_agente2 INT DEFAULT 0, le_abi INT DEFAULT 0, le_cab INT DEFAULT 0,
  le_banc1 VARCHAR(50) DEFAULT '', le_banc2 VARCHAR(50) DEFAULT '', le_codiva INT DEFAULT 0, le_codzona INT DEFAULT 0,
  PRIMARY KEY (codditt, le_codlead));
-- Acceptance/creation records of a lead.
CREATE TABLE ACCLEAD (codditt VARCHAR(12), opcr_codlead INT DEFAULT 0, opcr_progr INT DEFAULT 0, opcr_data DATETIME,
  opcr_opnome VARCHAR(20) DEFAULT '', PRIMARY KEY (codditt, opcr_codlead, opcr_progr));
-- Organisation: operators; og_codcope = associated worker (TABCOPE), og_codcage = agent/supplier category (TABCAGE).
CREATE TABLE ORGANIG (codditt VARCHAR(12), og_progr INT DEFAULT 0, og_descont VARCHAR(60) DEFAULT '', og_descont2 VARCHAR(60) DEFAULT '',
  og_codlead INT DEFAULT 0, og_codcope INT DEFAULT 0, og_codcage INT DEFAULT 0, PRIMARY KEY (codditt, og_progr));
-- Workers: labour cost and price.
CREATE TABLE TABCOPE (codditt VARCHAR(12), tb_codcope INT DEFAULT 0, tb_descope VARCHAR(60) DEFAULT '', tb_cosmedio DECIMAL DEFAULT 0,
  tb_prezzo DECIMAL DEFAULT 0, PRIMARY KEY (codditt, tb_codcope));
CREATE TABLE TABCAGE (codditt VARCHAR(12), tb_codcage INT DEFAULT 0, tb_descage VARCHAR(60) DEFAULT '', tb_codforn INT DEFAULT 0,
  PRIMARY KEY (codditt, tb_codcage));
-- Operator calendars: which calendar an operator uses in a year, and the days of a calendar.
CREATE TABLE CALOPER (codditt VARCHAR(12), cop_opinc INT DEFAULT 0, cop_anno INT DEFAULT 0, cop_codcal INT DEFAULT 0,
  PRIMARY KEY (codditt, cop_opinc, cop_anno));
CREATE TABLE CALEND (codditt VARCHAR(12), cal_codcal INT DEFAULT 0, cal_anno INT DEFAULT 0, cal_data DATETIME,
  cal_festivo VARCHAR(1) DEFAULT 'N', cal_dal1 DECIMAL DEFAULT 0, cal_al1 DECIMAL DEFAULT 0, cal_dal2 DECIMAL DEFAULT 0,
  cal_al2 DECIMAL DEFAULT 0, PRIMARY KEY (codditt, cal_codcal, cal_anno, cal_data));
-- Customer and supplier accounts. an_blocco 'S' = fixed block; an_contofat = billing account; an_fido = credit limit.
CREATE TABLE ANAGRA (codditt VARCHAR(12), an_conto INT DEFAULT 0, an_descr1 VARCHAR(60) DEFAULT '', an_descr2 VARCHAR(60) DEFAULT '',
  an_tipo VARCHAR(1) DEFAULT 'C', an_indir VARCHAR(60) DEFAULT '', an_citta VARCHAR(40) DEFAULT '',
  an_blocco VARCHAR(1) DEFAULT 'N', an_contofat INT DEFAULT 0, an_fido DECIMAL DEFAULT 0,
  an_codtpbf INT DEFAULT 0, an_valuta INT DEFAULT 0, an_codese INT DEFAULT 0, an_codpag INT DEFAULT 0, an_destin INT DEFAULT 0,
  an_agente INT DEFAULT 0, an_agente2 INT DEFAULT 0, an_vett INT DEFAULT 0, an_vett2 INT DEFAULT 0, an_codntra INT DEFAULT 0,
  an_abi INT DEFAULT 0, an_cab INT DEFAULT 0, an_codbanc INT DEFAULT 0, an_codling INT DEFAULT 0, an_agcontrop INT DEFAULT 0,
  an_claprov INT DEFAULT 0, an_clascon INT DEFAULT 0, an_listino INT DEFAULT 0, an_codiva INT DEFAULT 0,
  an_spinc VARCHAR(1) DEFAULT 'N', an_bolli VARCHAR(1) DEFAULT 'N', an_numdic VARCHAR(20) DEFAULT '', an_scaddic DATETIME,
  an_porto VARCHAR(3) DEFAULT '', an_banc1 VARCHAR(50) DEFAULT '', an_banc2 VARCHAR(50) DEFAULT '',
  an_note VARCHAR(255) DEFAULT '', an_note2 VARCHAR(255) DEFAULT '',
  PRIMARY KEY (codditt, an_conto));
-- Open items of an account (for the unpaid check); sc_insoluto 'S' = unpaid.
CREATE TABLE SCADENZE (codditt VARCHAR(12), sc_conto INT DEFAULT 0, sc_progr INT DEFAULT 0, sc_datsca DATETIME,
  sc_importo DECIMAL DEFAULT 0, sc_pagato VARCHAR(1) DEFAULT 'N', sc_insoluto VARCHAR(1) DEFAULT 'N',
  PRIMARY KEY (codditt, sc_conto, sc_progr));
-- Destinations of an account.
CREATE TABLE DESTDIV (codditt VARCHAR(12), dd_conto INT DEFAULT 0, dd_coddest INT DEFAULT 0, dd_nomdest VARCHAR(60) DEFAULT '',
  dd_indir VARCHAR(60) DEFAULT '', dd_citta VARCHAR(40) DEFAULT '', dd_agente INT DEFAULT 0, dd_agente2 INT DEFAULT 0,
  dd_vett INT DEFAULT 0, dd_vett2 INT DEFAULT 0, dd_listino INT DEFAULT 0, PRIMARY KEY (codditt, dd_conto, dd_coddest));
-- Payment code of an account for a document type.
CREATE TABLE CLITIPB (codditt VARCHAR(12), ctp_conto INT DEFAULT 0, ctp_tipobf INT DEFAULT 0, ctp_codpaga INT DEFAULT 0,
  PRIMARY KEY (codditt, ctp_conto, ctp_tipobf));
-- Analytic (cost-accounting) accounts. The code reads them with the ac_ prefix.
CREATE TABLE ANAGCA (codditt VARCHAR(12), ac_conto INT DEFAULT 0, ac_descr1 VARCHAR(60) DEFAULT '', ac_codmaca INT DEFAULT 0,
  ac_unmis VARCHAR(3) DEFAULT '', ac_accperi VARCHAR(1) DEFAULT 'N', ac_iscontocoll VARCHAR(1) DEFAULT 'N',
  ac_richdivi VARCHAR(1) DEFAULT 'N', ac_richstab VARCHAR(1) DEFAULT 'N', ac_richcena VARCHAR(1) DEFAULT 'N',
  ac_richcfam VARCHAR(1) DEFAULT 'N', ac_richcomm VARCHAR(1) DEFAULT 'N', ac_richarti VARCHAR(1) DEFAULT 'N',
  ac_richcli VARCHAR(1) DEFAULT 'N', PRIMARY KEY (codditt, ac_conto));
-- Job orders.
CREATE TABLE COMMESS (codditt VARCHAR(12), co_comme INT DEFAULT 0, co_descr1 VARCHAR(60) DEFAULT '', co_codlead INT DEFAULT 0,
  co_conto INT DEFAULT 0, co_codchia INT DEFAULT 0, co_datini DATETIME, PRIMARY KEY (codditt, co_comme));

-- ===== Articles, prices, discounts =====
CREATE TABLE ARTICO (codditt VARCHAR(12), ar_codart VARCHAR(50) DEFAULT '', ar_descr VARCHAR(80) DEFAULT '', ar_desint VARCHAR(80) DEFAULT '',
  ar_note VARCHAR(255) DEFAULT '', ar_unmis VARCHAR(3) DEFAULT '', ar_unmis2 VARCHAR(3) DEFAULT '', ar_confez2 VARCHAR(3) DEFAULT '',
  ar_um4 VARCHAR(3) DEFAULT '', ar_umdapr VARCHAR(1) DEFAULT 'P', ar_conver DECIMAL DEFAULT 1, ar_qtacon2 DECIMAL DEFAULT 0,
  ar_perqta DECIMAL DEFAULT 1, ar_pesonet DECIMAL DEFAULT 0, ar_percvst DECIMAL DEFAULT 0,
  ar_tipokit VARCHAR(1) DEFAULT ' ', ar_tipoopz VARCHAR(1) DEFAULT ' ', ar_blocco VARCHAR(1) DEFAULT 'N',
  ar_gestmatr VARCHAR(1) DEFAULT 'N', ar_gescomm VARCHAR(1) DEFAULT 'N', ar_gesubic VARCHAR(1) DEFAULT 'N',
  ar_gesfasi VARCHAR(1) DEFAULT 'N', ar_geslotti VARCHAR(1) DEFAULT 'N',
  ar_codtagl INT DEFAULT 0, ar_codiva INT DEFAULT 0, ar_controp INT DEFAULT 0, ar_contros INT DEFAULT 0, ar_ultfase INT DEFAULT 0,
  ar_magstock INT DEFAULT 0, ar_pesoca INT DEFAULT 0, ar_claprov INT DEFAULT 0, ar_clascon INT DEFAULT 0,
  ar_famprod VARCHAR(10) DEFAULT '', ar_ubicaz VARCHAR(18) DEFAULT '', ar_cartric VARCHAR(50) DEFAULT '',
  ar_codnomc VARCHAR(20) DEFAULT '', ar_paeorig VARCHAR(3) DEFAULT '',
  PRIMARY KEY (codditt, ar_codart));
-- Article by warehouse: location and stock.
CREATE TABLE ARTMAGA (codditt VARCHAR(12), am_codart VARCHAR(50) DEFAULT '', am_magaz INT DEFAULT 0, am_ubicaz VARCHAR(18) DEFAULT '',
  am_esist DECIMAL DEFAULT 0, am_impeg DECIMAL DEFAULT 0, am_ordin DECIMAL DEFAULT 0, PRIMARY KEY (codditt, am_codart, am_magaz));
-- Article texts by language.
CREATE TABLE ARTVAL (codditt VARCHAR(12), ax_codart VARCHAR(50) DEFAULT '', ax_codling INT DEFAULT 0, ax_descr VARCHAR(80) DEFAULT '',
  ax_desint VARCHAR(80) DEFAULT '', ax_note VARCHAR(255) DEFAULT '', PRIMARY KEY (codditt, ax_codart, ax_codling));
-- Price lists: price of an article in list lc_listino (lc_conto 0 = for every customer).
CREATE TABLE LISTINI (codditt VARCHAR(12), lc_codart VARCHAR(50) DEFAULT '', lc_listino INT DEFAULT 0, lc_conto INT DEFAULT 0,
  lc_unmis VARCHAR(3) DEFAULT '', lc_prezzo DECIMAL DEFAULT 0, lc_datini DATETIME, lc_datfin DATETIME,
  PRIMARY KEY (codditt, lc_codart, lc_listino, lc_conto));
-- Discounts by customer (or customer class) and article (or article class); 0 / '' = any.
CREATE TABLE SCONTI (codditt VARCHAR(12), so_conto INT DEFAULT 0, so_codart VARCHAR(50) DEFAULT '', so_clscan INT DEFAULT 0,
  so_clscar INT DEFAULT 0, so_scont1 DECIMAL DEFAULT 0, so_scont2 DECIMAL DEFAULT 0, so_scont3 DECIMAL DEFAULT 0,
  so_scont4 DECIMAL DEFAULT 0, so_scont5 DECIMAL DEFAULT 0, so_scont6 DECIMAL DEFAULT 0, so_datini DATETIME, so_datfin DATETIME,
  PRIMARY KEY (codditt, so_conto, so_codart, so_clscan, so_clscar));
-- Agents' commissions by customer and article commission class (0 = any): a percentage (pv_provv) or an amount per unit (pv_vprovv).
CREATE TABLE PROVVIGIONI (codditt VARCHAR(12), pv_codage INT DEFAULT 0, pv_clpran INT DEFAULT 0, pv_clprar INT DEFAULT 0,
  pv_provv DECIMAL DEFAULT 0, pv_vprovv DECIMAL DEFAULT 0, PRIMARY KEY (codditt, pv_codage, pv_clpran, pv_clprar));

-- ===== General lookup tables =====
-- Company master data, one row for each company (tb_escomp = current fiscal year).
CREATE TABLE TABANAZ (codditt VARCHAR(12) PRIMARY KEY, tb_desanaz VARCHAR(60) DEFAULT '', tb_escomp INT DEFAULT 0);
CREATE TABLE TABESCO (codditt VARCHAR(12), tb_codesco INT DEFAULT 0, tb_desesco VARCHAR(60) DEFAULT '', tb_dtineser DATETIME,
  tb_dtfieser DATETIME, tb_gestcadp VARCHAR(1) DEFAULT 'N', PRIMARY KEY (codditt, tb_codesco));
-- Analytic reasons: tb_acontoca = credit account; tb_dqta/tb_aqta 'N' = no quantity on debit/credit.
CREATE TABLE TABCACA (codditt VARCHAR(12), tb_codcaca INT DEFAULT 0, tb_descaca VARCHAR(60) DEFAULT '', tb_acontoca INT DEFAULT 0,
  tb_dqta VARCHAR(1) DEFAULT 'S', tb_aqta VARCHAR(1) DEFAULT 'S', PRIMARY KEY (codditt, tb_codcaca));
CREATE TABLE TABCENA (codditt VARCHAR(12), tb_codcena INT DEFAULT 0, tb_descena VARCHAR(60) DEFAULT '', PRIMARY KEY (codditt, tb_codcena));
CREATE TABLE TABCFAM (codditt VARCHAR(12), tb_codcfam VARCHAR(10) DEFAULT '', tb_descfam VARCHAR(60) DEFAULT '', PRIMARY KEY (codditt, tb_codcfam));
-- Sales counter-accounts; tb_concova = linked analytic account.
CREATE TABLE TABCOVE (codditt VARCHAR(12), tb_codcove INT DEFAULT 0, tb_descove VARCHAR(60) DEFAULT '', tb_concova INT DEFAULT 0,
  PRIMARY KEY (codditt, tb_codcove));
CREATE TABLE TABCIVA (codditt VARCHAR(12), tb_codciva INT DEFAULT 0, tb_desciva VARCHAR(60) DEFAULT '', tb_aliq DECIMAL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codciva));
-- Warehouse movement reasons; tb_causec = reason for the second warehouse.
CREATE TABLE TABCAUM (codditt VARCHAR(12), tb_codcaum INT DEFAULT 0, tb_descaum VARCHAR(60) DEFAULT '', tb_causec INT DEFAULT 0,
  PRIMARY KEY (codditt, tb_codcaum));
CREATE TABLE TABMAGA (codditt VARCHAR(12), tb_codmaga INT DEFAULT 0, tb_desmaga VARCHAR(60) DEFAULT '', PRIMARY KEY (codditt, tb_codmaga));
CREATE TABLE TABPAGA (codditt VARCHAR(12), tb_codpaga INT DEFAULT 0, tb_despaga VARCHAR(60) DEFAULT '', tb_scopaga DECIMAL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codpaga));
CREATE TABLE TABLAVO (codditt VARCHAR(12), tb_codlavo INT DEFAULT 0, tb_deslavo VARCHAR(60) DEFAULT '', PRIMARY KEY (codditt, tb_codlavo));
-- Document types: warehouses, stock reason, transport reason, counter-account, cost centre.
CREATE TABLE TABTPBF (codditt VARCHAR(12), tb_codtpbf INT DEFAULT 0, tb_destpbf VARCHAR(60) DEFAULT '', tb_tmagazz INT DEFAULT 0,
  tb_tmagazz2 INT DEFAULT 0, tb_tcaumag INT DEFAULT 0, tb_tcautra INT DEFAULT 0, tb_tcontro INT DEFAULT 0, tb_vcodcen INT DEFAULT 0,
  tb_coddivi INT DEFAULT 0, tb_new506 VARCHAR(1) DEFAULT 'N', tb_tscorpo VARCHAR(1) DEFAULT 'N', PRIMARY KEY (codditt, tb_codtpbf));
CREATE TABLE TABSTAG (codditt VARCHAR(12), tb_codstag INT DEFAULT 0, tb_desstag VARCHAR(60) DEFAULT '', PRIMARY KEY (codditt, tb_codstag));
-- Currencies (tb_ndec = decimals of amounts; code 0 = base currency) and exchange rates by date.
CREATE TABLE TABVALU (codditt VARCHAR(12), tb_codvalu INT DEFAULT 0, tb_desvalu VARCHAR(60) DEFAULT '', tb_ndec INT DEFAULT 2,
  PRIMARY KEY (codditt, tb_codvalu));
CREATE TABLE CAMBI (codditt VARCHAR(12), ca_codvalu INT DEFAULT 0, ca_data DATETIME, ca_cambio DECIMAL DEFAULT 0,
  PRIMARY KEY (codditt, ca_codvalu, ca_data));
CREATE TABLE TABUMIS (codditt VARCHAR(12), tb_codumis VARCHAR(3) DEFAULT '', tb_desumis VARCHAR(60) DEFAULT '', PRIMARY KEY (codditt, tb_codumis));

-- ===== Documents of the other modules (written by their engines, read back by the data layer) =====
-- Warehouse documents and delivery notes (header; the engine's dttET et_xxx is stored as tm_xxx).
CREATE TABLE TESTMAG (codditt VARCHAR(12), tm_tipork VARCHAR(1) DEFAULT '', tm_anno INT DEFAULT 0, tm_serie VARCHAR(3) DEFAULT ' ',
  tm_numdoc INT DEFAULT 0, tm_conto INT DEFAULT 0, tm_coddest INT DEFAULT 0, tm_codlead INT DEFAULT 0, tm_opinc INT DEFAULT 0,
  tm_tipobf INT DEFAULT 0, tm_codese INT DEFAULT 0, tm_codpaga INT DEFAULT 0, tm_codagen INT DEFAULT 0, tm_codagen2 INT DEFAULT 0,
  tm_listino INT DEFAULT 0, tm_valuta INT DEFAULT 0, tm_abi INT DEFAULT 0, tm_cab INT DEFAULT 0, tm_codbanc INT DEFAULT 0,
  tm_vettor INT DEFAULT 0, tm_vettor2 INT DEFAULT 0, tm_codntra INT DEFAULT 0, tm_controp INT DEFAULT 0, tm_caustra INT DEFAULT 0,
  tm_causale INT DEFAULT 0, tm_magaz INT DEFAULT 0, tm_magaz2 INT DEFAULT 0, tm_codcena INT DEFAULT 0, tm_commeca INT DEFAULT 0,
  tm_codcli INT DEFAULT 0, tm_coddivi INT DEFAULT 0, tm_annotco INT DEFAULT 0, tm_codstag INT DEFAULT 0, tm_codchia INT DEFAULT 0,
  tm_codattp INT DEFAULT 0, tm_codattc INT DEFAULT 0, tm_cambio DECIMAL DEFAULT 0, tm_scopag DECIMAL DEFAULT 0, tm_datdoc DATETIME,
  tm_datcons DATETIME, tm_datrila DATETIME, tm_datapag DATETIME, tm_dtcomiva DATETIME, tm_ultagg DATETIME,
  tm_riferim VARCHAR(50) DEFAULT '', tm_porto VARCHAR(3) DEFAULT '', tm_oggetto VARCHAR(100) DEFAULT '',
  tm_note VARCHAR(255) DEFAULT '', tm_banc1 VARCHAR(50) DEFAULT '', tm_banc2 VARCHAR(50) DEFAULT '',
  tm_scorpo VARCHAR(1) DEFAULT 'N', tm_flboll VARCHAR(1) DEFAULT 'N', tm_flspinc VARCHAR(1) DEFAULT 'N',
  tm_rilasciato VARCHAR(1) DEFAULT 'N', tm_oprila VARCHAR(20) DEFAULT '', tm_opnome VARCHAR(20) DEFAULT '',
  tm_opnomeinc VARCHAR(20) DEFAULT '', tm_codcfam VARCHAR(10) DEFAULT ' ', tm_flevas VARCHAR(1) DEFAULT 'N', PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc));
-- Warehouse document lines (dttEC ec_xxx stored as mm_xxx).
CREATE TABLE MOVMAG (codditt VARCHAR(12), mm_tipork VARCHAR(1) DEFAULT '', mm_anno INT DEFAULT 0, mm_serie VARCHAR(3) DEFAULT ' ',
  mm_numdoc INT DEFAULT 0, mm_riga INT DEFAULT 0, mm_codiva INT DEFAULT 0, mm_codattp INT DEFAULT 0, mm_codrica INT DEFAULT 0,
  mm_apriga INT DEFAULT 0, mm_fase INT DEFAULT 0, mm_magaz INT DEFAULT 0, mm_magaz2 INT DEFAULT 0, mm_causale INT DEFAULT 0,
  mm_causale2 INT DEFAULT 0, mm_controp INT DEFAULT 0, mm_contocontr INT DEFAULT 0, mm_codcena INT DEFAULT 0,
  mm_commeca INT DEFAULT 0, mm_lotto INT DEFAULT 0, mm_codvuo INT DEFAULT 0, mm_ktriga INT DEFAULT 0, mm_coddivi INT DEFAULT 0,
  mm_oranno INT DEFAULT 0, mm_ornum INT DEFAULT 0, mm_orriga INT DEFAULT 0, mm_quant DECIMAL DEFAULT 0, mm_colli DECIMAL DEFAULT 0,
  mm_prezzo DECIMAL DEFAULT 0, mm_prelist DECIMAL DEFAULT 0, mm_valore DECIMAL DEFAULT 0, mm_scont1 DECIMAL DEFAULT 0,
  mm_scont2 DECIMAL DEFAULT 0, mm_scont3 DECIMAL DEFAULT 0, mm_scont4 DECIMAL DEFAULT 0, mm_scont5 DECIMAL DEFAULT 0,
  mm_scont6 DECIMAL DEFAULT 0, mm_massakg DECIMAL DEFAULT 0, mm_massaum2 DECIMAL DEFAULT 0, mm_percvst DECIMAL DEFAULT 0,
  mm_perqta DECIMAL DEFAULT 1, mm_provv DECIMAL DEFAULT 0, mm_vprovv DECIMAL DEFAULT 0, mm_datcons DATETIME, mm_ultagg DATETIME,
  mm_datini DATETIME, mm_datfin DATETIME, mm_codart VARCHAR(50) DEFAULT '', mm_descr VARCHAR(80) DEFAULT '',
  mm_desint VARCHAR(80) DEFAULT '', mm_unmis VARCHAR(3) DEFAULT '', mm_note VARCHAR(255) DEFAULT '',
  mm_codcfam VARCHAR(10) DEFAULT ' ', mm_flkit VARCHAR(1) DEFAULT ' ', mm_ubicaz VARCHAR(18) DEFAULT ' ',
  mm_matric VARCHAR(40) DEFAULT ' ', mm_ortipo VARCHAR(1) DEFAULT '', mm_orserie VARCHAR(3) DEFAULT ' ',
  mm_codnomc VARCHAR(20) DEFAULT '', mm_proorig VARCHAR(3) DEFAULT '', mm_ricimp VARCHAR(1) DEFAULT 'N',
  mm_flevas VARCHAR(1) DEFAULT 'N', PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga));
-- Serial numbers of warehouse document lines (mma_riga = the document line, mma_rigaa = 1..n).
CREATE TABLE MOVMATR (codditt VARCHAR(12), mma_tipork VARCHAR(1) DEFAULT '', mma_anno INT DEFAULT 0, mma_serie VARCHAR(3) DEFAULT ' ',
  mma_numdoc INT DEFAULT 0, mma_riga INT DEFAULT 0, mma_rigaa INT DEFAULT 0, mma_matric VARCHAR(40) DEFAULT '',
  mma_quant DECIMAL DEFAULT 0, mma_note VARCHAR(255) DEFAULT '',
  PRIMARY KEY (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_rigaa));
-- Orders (header; et_numdoc is stored as td_numord), e.g. the job commitment '#'.
CREATE TABLE TESTORD (codditt VARCHAR(12), td_tipork VARCHAR(1) DEFAULT '', td_anno INT DEFAULT 0, td_serie VARCHAR(3) DEFAULT ' ',
  td_numord INT DEFAULT 0, td_conto INT DEFAULT 0, td_coddest INT DEFAULT 0, td_codlead INT DEFAULT 0, td_opinc INT DEFAULT 0,
  td_tipobf INT DEFAULT 0, td_codese INT DEFAULT 0, td_codpaga INT DEFAULT 0, td_codagen INT DEFAULT 0, td_codagen2 INT DEFAULT 0,
  td_listino INT DEFAULT 0, td_valuta INT DEFAULT 0, td_abi INT DEFAULT 0, td_cab INT DEFAULT 0, td_codbanc INT DEFAULT 0,
  td_vettor INT DEFAULT 0, td_vettor2 INT DEFAULT 0, td_codntra INT DEFAULT 0, td_controp INT DEFAULT 0, td_caustra INT DEFAULT 0,
  td_causale INT DEFAULT 0, td_magaz INT DEFAULT 0, td_magaz2 INT DEFAULT 0, td_codcena INT DEFAULT 0, td_commeca INT DEFAULT 0,
  td_codcli INT DEFAULT 0, td_coddivi INT DEFAULT 0, td_annotco INT DEFAULT 0, td_codstag INT DEFAULT 0, td_codchia INT DEFAULT 0,
  td_codattp INT DEFAULT 0, td_codattc INT DEFAULT 0, td_cambio DECIMAL DEFAULT 0, td_scopag DECIMAL DEFAULT 0, td_datdoc DATETIME,
  td_datcons DATETIME, td_datrila DATETIME, td_datapag DATETIME, td_dtcomiva DATETIME, td_ultagg DATETIME,
  td_riferim VARCHAR(50) DEFAULT '', td_porto VARCHAR(3) DEFAULT '', td_oggetto VARCHAR(100) DEFAULT '',
  td_note VARCHAR(255) DEFAULT '', td_banc1 VARCHAR(50) DEFAULT '', td_banc2 VARCHAR(50) DEFAULT '',
  td_scorpo VARCHAR(1) DEFAULT 'N', td_flboll VARCHAR(1) DEFAULT 'N', td_flspinc VARCHAR(1) DEFAULT 'N',
  td_rilasciato VARCHAR(1) DEFAULT 'N', td_oprila VARCHAR(20) DEFAULT '', td_opnome VARCHAR(20) DEFAULT '',
  td_opnomeinc VARCHAR(20) DEFAULT '', td_codcfam VARCHAR(10) DEFAULT ' ', td_flevas VARCHAR(1) DEFAULT 'N', PRIMARY KEY (codditt, td_tipork, td_anno, td_serie, td_numord));
-- Order lines (ec_xxx stored as mo_xxx).
CREATE TABLE MOVORD (codditt VARCHAR(12), mo_tipork VARCHAR(1) DEFAULT '', mo_anno INT DEFAULT 0, mo_serie VARCHAR(3) DEFAULT ' ',
  mo_numord INT DEFAULT 0, mo_riga INT DEFAULT 0, mo_codiva INT DEFAULT 0, mo_codattp INT DEFAULT 0, mo_codrica INT DEFAULT 0,
  mo_apriga INT DEFAULT 0, mo_fase INT DEFAULT 0, mo_magaz INT DEFAULT 0, mo_magaz2 INT DEFAULT 0, mo_causale INT DEFAULT 0,
  mo_causale2 INT DEFAULT 0, mo_controp INT DEFAULT 0, mo_contocontr INT DEFAULT 0, mo_codcena INT DEFAULT 0,
  mo_commeca INT DEFAULT 0, mo_lotto INT DEFAULT 0, mo_codvuo INT DEFAULT 0, mo_ktriga INT DEFAULT 0, mo_coddivi INT DEFAULT 0,
  mo_oranno INT DEFAULT 0, mo_ornum INT DEFAULT 0, mo_orriga INT DEFAULT 0, mo_quant DECIMAL DEFAULT 0, mo_colli DECIMAL DEFAULT 0,
  mo_prezzo DECIMAL DEFAULT 0, mo_prelist DECIMAL DEFAULT 0, mo_valore DECIMAL DEFAULT 0, mo_scont1 DECIMAL DEFAULT 0,
  mo_scont2 DECIMAL DEFAULT 0, mo_scont3 DECIMAL DEFAULT 0, mo_scont4 DECIMAL DEFAULT 0, mo_scont5 DECIMAL DEFAULT 0,
  mo_scont6 DECIMAL DEFAULT 0, mo_massakg DECIMAL DEFAULT 0, mo_massaum2 DECIMAL DEFAULT 0, mo_percvst DECIMAL DEFAULT 0,
  mo_perqta DECIMAL DEFAULT 1, mo_provv DECIMAL DEFAULT 0, mo_vprovv DECIMAL DEFAULT 0, mo_datcons DATETIME, mo_ultagg DATETIME,
  mo_datini DATETIME, mo_datfin DATETIME, mo_codart VARCHAR(50) DEFAULT '', mo_descr VARCHAR(80) DEFAULT '',
  mo_desint VARCHAR(80) DEFAULT '', mo_unmis VARCHAR(3) DEFAULT '', mo_note VARCHAR(255) DEFAULT '',
  mo_codcfam VARCHAR(10) DEFAULT ' ', mo_flkit VARCHAR(1) DEFAULT ' ', mo_ubicaz VARCHAR(18) DEFAULT ' ',
  mo_matric VARCHAR(40) DEFAULT ' ', mo_ortipo VARCHAR(1) DEFAULT '', mo_orserie VARCHAR(3) DEFAULT ' ',
  mo_codnomc VARCHAR(20) DEFAULT '', mo_proorig VARCHAR(3) DEFAULT '', mo_ricimp VARCHAR(1) DEFAULT 'N',
  mo_flevas VARCHAR(1) DEFAULT 'N', PRIMARY KEY (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga));
-- Quotes (header; type '!'; td_flevas 'S' = fulfilled).
CREATE TABLE TESTOFF (codditt VARCHAR(12), td_tipork VARCHAR(1) DEFAULT '', td_anno INT DEFAULT 0, td_serie VARCHAR(3) DEFAULT ' ',
  td_numord INT DEFAULT 0, td_vers INT DEFAULT 0, td_conto INT DEFAULT 0, td_coddest INT DEFAULT 0, td_codlead INT DEFAULT 0,
  td_opinc INT DEFAULT 0, td_tipobf INT DEFAULT 0, td_codese INT DEFAULT 0, td_codpaga INT DEFAULT 0, td_codagen INT DEFAULT 0,
  td_codagen2 INT DEFAULT 0, td_listino INT DEFAULT 0, td_valuta INT DEFAULT 0, td_abi INT DEFAULT 0, td_cab INT DEFAULT 0,
  td_codbanc INT DEFAULT 0, td_vettor INT DEFAULT 0, td_vettor2 INT DEFAULT 0, td_codntra INT DEFAULT 0, td_controp INT DEFAULT 0,
  td_caustra INT DEFAULT 0, td_causale INT DEFAULT 0, td_magaz INT DEFAULT 0, td_magaz2 INT DEFAULT 0, td_codcena INT DEFAULT 0,
  td_commeca INT DEFAULT 0, td_codcli INT DEFAULT 0, td_coddivi INT DEFAULT 0, td_annotco INT DEFAULT 0, td_codstag INT DEFAULT 0,
  td_codchia INT DEFAULT 0, td_codattp INT DEFAULT 0, td_codattc INT DEFAULT 0, td_cambio DECIMAL DEFAULT 0,
  td_scopag DECIMAL DEFAULT 0, td_datdoc DATETIME, td_datcons DATETIME, td_datrila DATETIME, td_datapag DATETIME,
  td_dtcomiva DATETIME, td_ultagg DATETIME, td_riferim VARCHAR(50) DEFAULT '', td_porto VARCHAR(3) DEFAULT '',
  td_oggetto VARCHAR(100) DEFAULT '', td_note VARCHAR(255) DEFAULT '', td_banc1 VARCHAR(50) DEFAULT '',
  td_banc2 VARCHAR(50) DEFAULT '', td_scorpo VARCHAR(1) DEFAULT 'N', td_flboll VARCHAR(1) DEFAULT 'N',
  td_flspinc VARCHAR(1) DEFAULT 'N', td_rilasciato VARCHAR(1) DEFAULT 'N', td_oprila VARCHAR(20) DEFAULT '',
  td_opnome VARCHAR(20) DEFAULT '', td_opnomeinc VARCHAR(20) DEFAULT '', td_codcfam VARCHAR(10) DEFAULT ' ',
  td_flevas VARCHAR(1) DEFAULT 'N', PRIMARY KEY (codditt, td_tipork, td_anno, td_serie, td_numord, td_vers));
-- Quote lines (mo_codattp links a planned activity, mo_codrica a spare part, mo_apriga a detail line).
CREATE TABLE MOVOFF (codditt VARCHAR(12), mo_tipork VARCHAR(1) DEFAULT '', mo_anno INT DEFAULT 0, mo_serie VARCHAR(3) DEFAULT ' ',
  mo_numord INT DEFAULT 0, mo_vers INT DEFAULT 0, mo_riga INT DEFAULT 0, mo_codiva INT DEFAULT 0, mo_codattp INT DEFAULT 0,
  mo_codrica INT DEFAULT 0, mo_apriga INT DEFAULT 0, mo_fase INT DEFAULT 0, mo_magaz INT DEFAULT 0, mo_magaz2 INT DEFAULT 0,
  mo_causale INT DEFAULT 0, mo_causale2 INT DEFAULT 0, mo_controp INT DEFAULT 0, mo_contocontr INT DEFAULT 0,
  mo_codcena INT DEFAULT 0, mo_commeca INT DEFAULT 0, mo_lotto INT DEFAULT 0, mo_codvuo INT DEFAULT 0, mo_ktriga INT DEFAULT 0,
  mo_coddivi INT DEFAULT 0, mo_oranno INT DEFAULT 0, mo_ornum INT DEFAULT 0, mo_orriga INT DEFAULT 0, mo_quant DECIMAL DEFAULT 0,
  mo_colli DECIMAL DEFAULT 0, mo_prezzo DECIMAL DEFAULT 0, mo_prelist DECIMAL DEFAULT 0, mo_valore DECIMAL DEFAULT 0,
  mo_scont1 DECIMAL DEFAULT 0, mo_scont2 DECIMAL DEFAULT 0, mo_scont3 DECIMAL DEFAULT 0, mo_scont4 DECIMAL DEFAULT 0,
  mo_scont5 DECIMAL DEFAULT 0, mo_scont6 DECIMAL DEFAULT 0, mo_massakg DECIMAL DEFAULT 0, mo_massaum2 DECIMAL DEFAULT 0,
  mo_percvst DECIMAL DEFAULT 0, mo_perqta DECIMAL DEFAULT 1, mo_provv DECIMAL DEFAULT 0, mo_vprovv DECIMAL DEFAULT 0,
  mo_datcons DATETIME, mo_ultagg DATETIME, mo_datini DATETIME, mo_datfin DATETIME, mo_codart VARCHAR(50) DEFAULT '',
  mo_descr VARCHAR(80) DEFAULT '', mo_desint VARCHAR(80) DEFAULT '', mo_unmis VARCHAR(3) DEFAULT '',
  mo_note VARCHAR(255) DEFAULT '', mo_codcfam VARCHAR(10) DEFAULT ' ', mo_flkit VARCHAR(1) DEFAULT ' ',
  mo_ubicaz VARCHAR(18) DEFAULT ' ', mo_matric VARCHAR(40) DEFAULT ' ', mo_ortipo VARCHAR(1) DEFAULT '',
  mo_orserie VARCHAR(3) DEFAULT ' ', mo_codnomc VARCHAR(20) DEFAULT '', mo_proorig VARCHAR(3) DEFAULT '',
  mo_ricimp VARCHAR(1) DEFAULT 'N', mo_flevas VARCHAR(1) DEFAULT 'N', PRIMARY KEY (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_vers, mo_riga));
