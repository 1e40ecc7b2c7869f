-- A small company to start the example on.
INSERT INTO TABPEVE (codditt, tb_vscorpo, tb_vtipobf, tb_vcontro, tb_vmagazz, tb_vcautra) VALUES ('PROVA', 'N', 1, 4010, 1, 1);
INSERT INTO TABPEAC (codditt, tb_acontro) VALUES ('PROVA', 3010);
INSERT INTO TABPECA (codditt, tb_richcli, tb_richdivi) VALUES ('PROVA', 'N', 'N');
INSERT INTO SETTINGS (se_prog, se_sezione, se_sottosez, se_chiave, se_valore) VALUES ('BSCSGCHI', 'OPZIONI', '.', 'CodPagaPredefinitoOfferte', '1');
