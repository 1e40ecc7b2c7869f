-- A small company to start the example on.
INSERT INTO TABPEVE (codditt, tb_vscorpo, tb_vtipobf, tb_vcontro, tb_vmagazz, tb_vcautra, tb_conclpriv) VALUES ('PROVA', 'N', 1, 4010, 1, 1, 0);
INSERT INTO TABPEAC (codditt, tb_acontro) VALUES ('PROVA', 3010);
INSERT INTO TABPECA (codditt, tb_richcli, tb_richdivi) VALUES ('PROVA', 'N', 'N');
INSERT INTO TABPECS (codditt, tb_codtsladef, tb_conscaric) VALUES ('PROVA', 1, 0);
INSERT INTO SETTINGS (se_prog, se_sezione, se_sottosez, se_chiave, se_valore) VALUES ('BSCSGCHI', 'OPZIONI', '.', 'CodPagaPredefinitoOfferte', '1');
INSERT INTO TABVALU (codditt, tb_codvalu, tb_desvalu, tb_ndec) VALUES ('PROVA', 0, 'Euro', 2);
INSERT INTO TABCIVA (codditt, tb_codciva, tb_desciva, tb_aliq) VALUES ('PROVA', 22, 'Aliquota 22%', 22);
INSERT INTO TABTSLA (codditt, tb_codtsla, tb_destsla, tb_ngioorebas, tb_ngiooremed, tb_ngioorealt, tb_ggore, tb_contfest, tb_dal1, tb_al1, tb_dal2, tb_al2)
  VALUES ('PROVA', 1, 'Standard', 5, 3, 1, 'G', 'N', 8.5, 12.5, 14, 18);
INSERT INTO TABTSLA (codditt, tb_codtsla, tb_destsla, tb_ngioorebas, tb_ngiooremed, tb_ngioorealt, tb_ggore, tb_contfest, tb_dal1, tb_al1, tb_dal2, tb_al2)
  VALUES ('PROVA', 2, 'A ore', 16, 8, 4, 'O', 'N', 8.5, 12.5, 14, 18);
INSERT INTO TABTACO (codditt, tb_codtaco, tb_destaco, tb_prevcons) VALUES ('PROVA', 1, 'Intervento', 'S');
INSERT INTO TABTCHI (codditt, tb_codtchi, tb_destchi, tb_apoggetto, tb_apcodtaco, tb_codarto, tb_tipoaddeo, tb_codartv, tb_tipoaddev)
  VALUES ('PROVA', 1, 'Assistenza', 'Intervento tecnico', 1, 'MANOD', 'P', 'VIAGGIO', 'P');
INSERT INTO TABPERV (codditt, tb_codperv, tb_desperv) VALUES ('PROVA', 1, 'Telefono');
INSERT INTO TABPROB (codditt, tb_codprob, tb_desprob) VALUES ('PROVA', 1, 'Guasto');
INSERT INTO ANAGRA (codditt, an_conto, an_descr1, an_tipo, an_citta, an_indir, an_codiva, an_listino, an_codpag) VALUES ('PROVA', 10001, 'Rossi Impianti srl', 'C', 'Verona', 'Via Roma 1', 22, 1, 1);
INSERT INTO ANAGRA (codditt, an_conto, an_descr1, an_tipo, an_blocco) VALUES ('PROVA', 10002, 'Bianchi spa', 'C', 'S');
INSERT INTO LEADS (codditt, le_codlead, le_descr1, le_citta, le_indir, le_conto, le_coddest, le_listino) VALUES ('PROVA', 1, 'Rossi Impianti srl', 'Verona', 'Via Roma 1', 10001, 0, 1);
INSERT INTO LEADS (codditt, le_codlead, le_descr1, le_conto) VALUES ('PROVA', 2, 'Bianchi spa', 10002);
INSERT INTO TABCOPE (codditt, tb_codcope, tb_descope, tb_cosmedio, tb_prezzo) VALUES ('PROVA', 1, 'Tecnico', 25, 40);
INSERT INTO ORGANIG (codditt, og_progr, og_descont, og_descont2, og_codlead, og_codcope) VALUES ('PROVA', 1, 'Mario', 'Verdi', 0, 1);
INSERT INTO ORGANIG (codditt, og_progr, og_descont, og_descont2, og_codlead) VALUES ('PROVA', 2, 'Anna', 'Neri', 1);
INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES ('PROVA', 'MANOD', 'Manodopera', 'h', 22);
INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES ('PROVA', 'VIAGGIO', 'Diritto di chiamata', 'nr', 22);
INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES ('PROVA', 'CALD01', 'Caldaia murale', 'nr', 22);
INSERT INTO LISTINI (codditt, lc_codart, lc_listino, lc_conto, lc_prezzo) VALUES ('PROVA', 'MANOD', 1, 0, 40);
INSERT INTO LISTINI (codditt, lc_codart, lc_listino, lc_conto, lc_prezzo) VALUES ('PROVA', 'VIAGGIO', 1, 0, 30);
