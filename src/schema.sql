-- The tables that the entity reads and writes (SQLite). codditt (company) leads every key.
CREATE TABLE SETTINGS (se_prog VARCHAR(30), se_sezione VARCHAR(30), se_sottosez VARCHAR(30), se_chiave VARCHAR(60), se_valore VARCHAR(255),
  PRIMARY KEY (se_prog, se_sezione, se_sottosez, se_chiave));
CREATE TABLE TABNUMA (codditt VARCHAR(12), nm_tipo VARCHAR(3), nm_serie VARCHAR(3), nm_anno INT, nm_num INT,
  PRIMARY KEY (codditt, nm_tipo, nm_serie, nm_anno));
CREATE TABLE TABPEVE (codditt VARCHAR(12) PRIMARY KEY, tb_vscorpo VARCHAR(1) DEFAULT 'N', tb_vtipobf INT DEFAULT 0, tb_vcontro INT DEFAULT 0,
  tb_vmagazz INT DEFAULT 0, tb_vcautra INT DEFAULT 0);
CREATE TABLE TABPEAC (codditt VARCHAR(12) PRIMARY KEY, tb_acontro INT DEFAULT 0);
CREATE TABLE TABPECA (codditt VARCHAR(12) PRIMARY KEY, tb_richcli VARCHAR(1) DEFAULT 'N', tb_richdivi VARCHAR(1) DEFAULT 'N');
