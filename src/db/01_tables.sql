-- The tables of the stock documents and of what they touch (MariaDB, the stand-in for SQL Server;
-- lower_case_table_names=1). Non-key columns have defaults, so a row may be written with some columns only.
-- testmag: stock document header; TESTA (et_*) is inserted here
CREATE TABLE testmag (
  codditt varchar(12) NOT NULL DEFAULT '',
  tm_tipork varchar(1) NOT NULL DEFAULT ' ',
  tm_anno smallint NOT NULL DEFAULT 0,
  tm_serie varchar(3) NOT NULL DEFAULT ' ',
  tm_numdoc int NOT NULL DEFAULT 0,
  tm_datdoc datetime DEFAULT NULL,
  tm_conto int DEFAULT 0,
  tm_codcli int DEFAULT 0,
  tm_contfatt int DEFAULT 0,
  tm_controp int DEFAULT 0,
  tm_coddest int DEFAULT 0,
  tm_coddest2 int DEFAULT 0,
  tm_coderog int DEFAULT 0,
  tm_codmodi int DEFAULT 0,
  tm_tipobf int DEFAULT 0,
  tm_causale int DEFAULT 0,
  tm_magimp int DEFAULT 0,
  tm_commeca int DEFAULT 0,
  tm_codagen int DEFAULT 0,
  tm_codagen2 int DEFAULT 0,
  tm_valuta int DEFAULT 0,
  tm_scorpo varchar(1) DEFAULT ' ',
  tm_proforma varchar(1) DEFAULT ' ',
  tm_scont1 decimal(18,6) DEFAULT 0,
  tm_scont2 decimal(18,6) DEFAULT 0,
  tm_scopag decimal(18,6) DEFAULT 0,
  tm_salacceva varchar(1) DEFAULT ' ',
  tm_totmerce decimal(18,6) DEFAULT 0,
  tm_totacceva decimal(18,6) DEFAULT 0,
  tm_totmercev decimal(18,6) DEFAULT 0,
  tm_totaccevav decimal(18,6) DEFAULT 0,
  tm_salriemrf varchar(1) DEFAULT ' ',
  tm_totdoc decimal(18,6) DEFAULT 0,
  tm_totomag decimal(18,6) DEFAULT 0,
  tm_totriemrf decimal(18,6) DEFAULT 0,
  tm_pagato decimal(18,6) DEFAULT 0,
  tm_pagato2 decimal(18,6) DEFAULT 0,
  tm_abbuono decimal(18,6) DEFAULT 0,
  tm_resto decimal(18,6) DEFAULT 0,
  tm_imponib_1 decimal(18,6) DEFAULT 0,
  tm_imponib_2 decimal(18,6) DEFAULT 0,
  tm_imponib_3 decimal(18,6) DEFAULT 0,
  tm_imponib_4 decimal(18,6) DEFAULT 0,
  tm_imponib_5 decimal(18,6) DEFAULT 0,
  tm_imponib_6 decimal(18,6) DEFAULT 0,
  tm_imponib_7 decimal(18,6) DEFAULT 0,
  tm_imponib_8 decimal(18,6) DEFAULT 0,
  tm_flagiva_1 varchar(1) DEFAULT NULL,
  tm_flfatt varchar(1) DEFAULT ' ',
  tm_tiporkfat varchar(1) DEFAULT ' ',
  tm_annfat smallint DEFAULT 0,
  tm_alffat varchar(3) DEFAULT ' ',
  tm_numfat int DEFAULT 0,
  tm_datfat datetime DEFAULT NULL,
  tm_flcont varchar(1) DEFAULT ' ',
  tm_alfpro varchar(3) DEFAULT '',
  tm_nregiva int DEFAULT 0,
  tm_numprot int DEFAULT 0,
  tm_annpar smallint DEFAULT 0,
  tm_alfpar varchar(3) DEFAULT '',
  tm_numpar int DEFAULT 0,
  tm_numcontr int DEFAULT 0,
  tm_rinnid int DEFAULT 0,
  tm_codchia int DEFAULT 0,
  tm_idpick int DEFAULT 0,
  tm_vistato varchar(1) DEFAULT ' ',
  tm_flbolli varchar(1) DEFAULT ' ',
  tm_ultagg datetime DEFAULT NULL,
  PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);

-- testprb: header of type-W documents (picking notes); same layout as testmag
CREATE TABLE testprb LIKE testmag;

-- testmagc: header complement (carriers, intent declaration, receipt); TESTAC inserted here. Must NOT share tm_dianno/tm_dinumero with testmag
CREATE TABLE testmagc (
  codditt varchar(12) NOT NULL DEFAULT '',
  tm_tipork varchar(1) NOT NULL DEFAULT ' ',
  tm_anno smallint NOT NULL DEFAULT 0,
  tm_serie varchar(3) NOT NULL DEFAULT ' ',
  tm_numdoc int NOT NULL DEFAULT 0,
  tm_codtes int DEFAULT 0,
  tm_codtes2 int DEFAULT 0,
  tm_codtes3 int DEFAULT 0,
  tm_codtes4 int DEFAULT 0,
  tm_codtes5 int DEFAULT 0,
  tm_codtes6 int DEFAULT 0,
  tm_dianno smallint DEFAULT 0,
  tm_dinumero int DEFAULT 0,
  tm_numsco int DEFAULT 0,
  tm_datsco datetime DEFAULT NULL,
  PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc)
);

-- testprbc: complement of testprb (strTabpar & "c")
CREATE TABLE testprbc LIKE testmagc;

-- movmag: stock document lines; CORPO/CORPOIMP (ec_*) inserted here
CREATE TABLE movmag (
  codditt varchar(12) NOT NULL DEFAULT '',
  mm_tipork varchar(1) NOT NULL DEFAULT ' ',
  mm_anno smallint NOT NULL DEFAULT 0,
  mm_serie varchar(3) NOT NULL DEFAULT ' ',
  mm_numdoc int NOT NULL DEFAULT 0,
  mm_riga int NOT NULL DEFAULT 0,
  mm_codart varchar(50) DEFAULT '',
  mm_descr varchar(100) DEFAULT '',
  mm_desint varchar(255) DEFAULT '',
  mm_note text DEFAULT '',
  mm_ump varchar(3) DEFAULT '',
  mm_magaz int DEFAULT 0,
  mm_magaz2 int DEFAULT 0,
  mm_causale int DEFAULT 0,
  mm_causale2 int DEFAULT 0,
  mm_fase int DEFAULT 0,
  mm_commeca int DEFAULT 0,
  mm_subcommeca int DEFAULT 0,
  mm_commen int DEFAULT 0,
  mm_lotto int DEFAULT 0,
  mm_codiva int DEFAULT 0,
  mm_quant decimal(18,6) DEFAULT 0,
  mm_colli decimal(18,6) DEFAULT 0,
  mm_perqta decimal(18,6) DEFAULT 0,
  mm_prezzo decimal(18,6) DEFAULT 0,
  mm_preziva decimal(18,6) DEFAULT 0,
  mm_scont1 decimal(18,6) DEFAULT 0,
  mm_scont2 decimal(18,6) DEFAULT 0,
  mm_scont3 decimal(18,6) DEFAULT 0,
  mm_scont4 decimal(18,6) DEFAULT 0,
  mm_scont5 decimal(18,6) DEFAULT 0,
  mm_scont6 decimal(18,6) DEFAULT 0,
  mm_scontp decimal(18,6) DEFAULT 0,
  mm_scontv decimal(18,6) DEFAULT 0,
  mm_valore decimal(18,6) DEFAULT 0,
  mm_valorev decimal(18,6) DEFAULT 0,
  mm_qtadisimp decimal(18,6) DEFAULT 0,
  mm_coldisimp decimal(18,6) DEFAULT 0,
  mm_valdisimp decimal(18,6) DEFAULT 0,
  mm_salcon varchar(1) DEFAULT ' ',
  mm_flstat varchar(1) DEFAULT ' ',
  mm_flcom varchar(1) DEFAULT ' ',
  mm_tcindtagl smallint DEFAULT 0,
  mm_pmtaskid int DEFAULT 0,
  mm_pmsalcon varchar(1) DEFAULT ' ',
  mm_pmqtadis decimal(18,6) DEFAULT 0,
  mm_pmvaldis decimal(18,6) DEFAULT 0,
  mm_ortipo varchar(1) DEFAULT ' ',
  mm_oranno smallint DEFAULT 0,
  mm_orserie varchar(3) DEFAULT ' ',
  mm_ornum int DEFAULT 0,
  mm_orriga int DEFAULT 0,
  mm_tiporkor varchar(1) DEFAULT ' ',
  mm_annoor smallint DEFAULT 0,
  mm_serieor varchar(3) DEFAULT ' ',
  mm_numdocor int DEFAULT 0,
  mm_rigaor int DEFAULT 0,
  mm_nptipo varchar(1) DEFAULT ' ',
  mm_npanno smallint DEFAULT 0,
  mm_npserie varchar(3) DEFAULT ' ',
  mm_npnum int DEFAULT 0,
  mm_npriga int DEFAULT 0,
  mm_npqtadis decimal(18,6) DEFAULT 0,
  mm_npcoldis decimal(18,6) DEFAULT 0,
  mm_npvaldis decimal(18,6) DEFAULT 0,
  mm_npsalcon varchar(1) DEFAULT ' ',
  mm_nprflevas varchar(1) DEFAULT ' ',
  mm_nprquaeva decimal(18,6) DEFAULT 0,
  mm_nprcoleva decimal(18,6) DEFAULT 0,
  mm_nprvalore decimal(18,6) DEFAULT 0,
  mm_prtipo varchar(1) DEFAULT ' ',
  mm_pranno smallint DEFAULT 0,
  mm_prserie varchar(3) DEFAULT ' ',
  mm_prnum int DEFAULT 0,
  mm_prriga int DEFAULT 0,
  mm_cltipo varchar(1) DEFAULT ' ',
  mm_clanno smallint DEFAULT 0,
  mm_clserie varchar(3) DEFAULT ' ',
  mm_clnum int DEFAULT 0,
  mm_clriga int DEFAULT 0,
  mm_cctipo varchar(1) DEFAULT ' ',
  mm_ccanno smallint DEFAULT 0,
  mm_ccserie varchar(3) DEFAULT ' ',
  mm_ccnum int DEFAULT 0,
  mm_ccriga int DEFAULT 0,
  mm_cvtipo varchar(1) DEFAULT ' ',
  mm_cvanno smallint DEFAULT 0,
  mm_cvserie varchar(3) DEFAULT ' ',
  mm_cvnum int DEFAULT 0,
  mm_cvriga int DEFAULT 0,
  mm_actipo varchar(1) DEFAULT ' ',
  mm_acanno smallint DEFAULT 0,
  mm_acserie varchar(3) DEFAULT ' ',
  mm_acnum int DEFAULT 0,
  mm_ultagg datetime DEFAULT NULL,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);

-- movprb: lines of type-W documents; same layout as movmag
CREATE TABLE movprb LIKE movmag;

-- motrans: transit copy of CORPO rows (ScriviMotransPerCreaNota): movmag's columns, no key, + mm_qtadaass, mm_flevasass, instid
CREATE TABLE motrans LIKE movmag;
ALTER TABLE motrans DROP PRIMARY KEY, MODIFY codditt varchar(12) DEFAULT '', MODIFY mm_tipork varchar(1) DEFAULT ' ',
  MODIFY mm_anno smallint DEFAULT 0, MODIFY mm_serie varchar(3) DEFAULT ' ', MODIFY mm_numdoc int DEFAULT 0,
  MODIFY mm_riga int DEFAULT 0, ADD mm_qtadaass decimal(18,6) DEFAULT 0, ADD mm_flevasass varchar(1) DEFAULT ' ',
  ADD instid int DEFAULT 0;

-- movmagtc: size (taglie) quantities of a line; must NOT carry any other mm_ column of movmag/movprb (unqualified in joins)
CREATE TABLE movmagtc (
  codditt varchar(12) NOT NULL DEFAULT '',
  mm_tipork varchar(1) NOT NULL DEFAULT ' ',
  mm_anno smallint NOT NULL DEFAULT 0,
  mm_serie varchar(3) NOT NULL DEFAULT ' ',
  mm_numdoc int NOT NULL DEFAULT 0,
  mm_riga int NOT NULL DEFAULT 0,
  mm_quant01 decimal(18,6) DEFAULT 0,
  mm_quant02 decimal(18,6) DEFAULT 0,
  mm_quant03 decimal(18,6) DEFAULT 0,
  mm_quant04 decimal(18,6) DEFAULT 0,
  mm_quant05 decimal(18,6) DEFAULT 0,
  mm_quant06 decimal(18,6) DEFAULT 0,
  mm_quant07 decimal(18,6) DEFAULT 0,
  mm_quant08 decimal(18,6) DEFAULT 0,
  mm_quant09 decimal(18,6) DEFAULT 0,
  mm_quant10 decimal(18,6) DEFAULT 0,
  mm_quant11 decimal(18,6) DEFAULT 0,
  mm_quant12 decimal(18,6) DEFAULT 0,
  mm_quant13 decimal(18,6) DEFAULT 0,
  mm_quant14 decimal(18,6) DEFAULT 0,
  mm_quant15 decimal(18,6) DEFAULT 0,
  mm_quant16 decimal(18,6) DEFAULT 0,
  mm_quant17 decimal(18,6) DEFAULT 0,
  mm_quant18 decimal(18,6) DEFAULT 0,
  mm_quant19 decimal(18,6) DEFAULT 0,
  mm_quant20 decimal(18,6) DEFAULT 0,
  mm_quant21 decimal(18,6) DEFAULT 0,
  mm_quant22 decimal(18,6) DEFAULT 0,
  mm_quant23 decimal(18,6) DEFAULT 0,
  mm_quant24 decimal(18,6) DEFAULT 0,
  mm_qtadis01 decimal(18,6) DEFAULT 0,
  mm_qtadis02 decimal(18,6) DEFAULT 0,
  mm_qtadis03 decimal(18,6) DEFAULT 0,
  mm_qtadis04 decimal(18,6) DEFAULT 0,
  mm_qtadis05 decimal(18,6) DEFAULT 0,
  mm_qtadis06 decimal(18,6) DEFAULT 0,
  mm_qtadis07 decimal(18,6) DEFAULT 0,
  mm_qtadis08 decimal(18,6) DEFAULT 0,
  mm_qtadis09 decimal(18,6) DEFAULT 0,
  mm_qtadis10 decimal(18,6) DEFAULT 0,
  mm_qtadis11 decimal(18,6) DEFAULT 0,
  mm_qtadis12 decimal(18,6) DEFAULT 0,
  mm_qtadis13 decimal(18,6) DEFAULT 0,
  mm_qtadis14 decimal(18,6) DEFAULT 0,
  mm_qtadis15 decimal(18,6) DEFAULT 0,
  mm_qtadis16 decimal(18,6) DEFAULT 0,
  mm_qtadis17 decimal(18,6) DEFAULT 0,
  mm_qtadis18 decimal(18,6) DEFAULT 0,
  mm_qtadis19 decimal(18,6) DEFAULT 0,
  mm_qtadis20 decimal(18,6) DEFAULT 0,
  mm_qtadis21 decimal(18,6) DEFAULT 0,
  mm_qtadis22 decimal(18,6) DEFAULT 0,
  mm_qtadis23 decimal(18,6) DEFAULT 0,
  mm_qtadis24 decimal(18,6) DEFAULT 0,
  mm_nprquae01 decimal(18,6) DEFAULT 0,
  mm_nprquae02 decimal(18,6) DEFAULT 0,
  mm_nprquae03 decimal(18,6) DEFAULT 0,
  mm_nprquae04 decimal(18,6) DEFAULT 0,
  mm_nprquae05 decimal(18,6) DEFAULT 0,
  mm_nprquae06 decimal(18,6) DEFAULT 0,
  mm_nprquae07 decimal(18,6) DEFAULT 0,
  mm_nprquae08 decimal(18,6) DEFAULT 0,
  mm_nprquae09 decimal(18,6) DEFAULT 0,
  mm_nprquae10 decimal(18,6) DEFAULT 0,
  mm_nprquae11 decimal(18,6) DEFAULT 0,
  mm_nprquae12 decimal(18,6) DEFAULT 0,
  mm_nprquae13 decimal(18,6) DEFAULT 0,
  mm_nprquae14 decimal(18,6) DEFAULT 0,
  mm_nprquae15 decimal(18,6) DEFAULT 0,
  mm_nprquae16 decimal(18,6) DEFAULT 0,
  mm_nprquae17 decimal(18,6) DEFAULT 0,
  mm_nprquae18 decimal(18,6) DEFAULT 0,
  mm_nprquae19 decimal(18,6) DEFAULT 0,
  mm_nprquae20 decimal(18,6) DEFAULT 0,
  mm_nprquae21 decimal(18,6) DEFAULT 0,
  mm_nprquae22 decimal(18,6) DEFAULT 0,
  mm_nprquae23 decimal(18,6) DEFAULT 0,
  mm_nprquae24 decimal(18,6) DEFAULT 0,
  PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga)
);

CREATE TABLE testord (
  codditt varchar(12) NOT NULL DEFAULT '',
  td_tipork varchar(1) NOT NULL DEFAULT ' ',
  td_anno smallint NOT NULL DEFAULT 0,
  td_serie varchar(3) NOT NULL DEFAULT ' ',
  td_numord int NOT NULL DEFAULT 0,
  td_conto int DEFAULT 0,
  td_datord datetime DEFAULT NULL,
  td_sospeso varchar(1) DEFAULT ' ',
  td_valuta int DEFAULT 0,
  td_scorpo varchar(1) DEFAULT ' ',
  td_codagen int DEFAULT 0,
  td_annpar smallint DEFAULT 0,
  td_alfpar varchar(3) DEFAULT '',
  td_numpar int DEFAULT 0,
  td_riferim varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, td_tipork, td_anno, td_serie, td_numord)
);

-- movord: order lines; must NOT have the 24 size columns (unqualified in join with movordtc)
CREATE TABLE movord (
  codditt varchar(12) NOT NULL DEFAULT '',
  mo_tipork varchar(1) NOT NULL DEFAULT ' ',
  mo_anno smallint NOT NULL DEFAULT 0,
  mo_serie varchar(3) NOT NULL DEFAULT ' ',
  mo_numord int NOT NULL DEFAULT 0,
  mo_riga int NOT NULL DEFAULT 0,
  mo_codart varchar(50) DEFAULT '',
  mo_descr varchar(100) DEFAULT '',
  mo_unmis varchar(3) DEFAULT '',
  mo_magaz int DEFAULT 0,
  mo_fase int DEFAULT 0,
  mo_commeca int DEFAULT 0,
  mo_datcons datetime DEFAULT NULL,
  mo_quant decimal(18,6) DEFAULT 0,
  mo_quaeva decimal(18,6) DEFAULT 0,
  mo_quapre decimal(18,6) DEFAULT 0,
  mo_colli decimal(18,6) DEFAULT 0,
  mo_coleva decimal(18,6) DEFAULT 0,
  mo_colpre decimal(18,6) DEFAULT 0,
  mo_prezzo decimal(18,6) DEFAULT 0,
  mo_scont1 decimal(18,6) DEFAULT 0,
  mo_scont2 decimal(18,6) DEFAULT 0,
  mo_scont3 decimal(18,6) DEFAULT 0,
  mo_scont4 decimal(18,6) DEFAULT 0,
  mo_scont5 decimal(18,6) DEFAULT 0,
  mo_scont6 decimal(18,6) DEFAULT 0,
  mo_scontp decimal(18,6) DEFAULT 0,
  mo_valore decimal(18,6) DEFAULT 0,
  mo_valoremm decimal(18,6) DEFAULT 0,
  mo_flevas varchar(1) DEFAULT ' ',
  mo_flevapre varchar(1) DEFAULT ' ',
  mo_tctaglia varchar(20) DEFAULT '',
  mo_tcindtagl smallint DEFAULT 0,
  mo_tiporkor varchar(1) DEFAULT ' ',
  mo_annoor smallint DEFAULT 0,
  mo_serieor varchar(3) DEFAULT ' ',
  mo_numordor int DEFAULT 0,
  mo_rigaor int DEFAULT 0,
  mo_ultagg datetime DEFAULT NULL,
  PRIMARY KEY (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga)
);

-- movordtc: size quantities of order lines; must NOT have mo_flevas/mo_flevapre
CREATE TABLE movordtc (
  codditt varchar(12) NOT NULL DEFAULT '',
  mo_tipork varchar(1) NOT NULL DEFAULT ' ',
  mo_anno smallint NOT NULL DEFAULT 0,
  mo_serie varchar(3) NOT NULL DEFAULT ' ',
  mo_numord int NOT NULL DEFAULT 0,
  mo_riga int NOT NULL DEFAULT 0,
  mo_quant01 decimal(18,6) DEFAULT 0,
  mo_quant02 decimal(18,6) DEFAULT 0,
  mo_quant03 decimal(18,6) DEFAULT 0,
  mo_quant04 decimal(18,6) DEFAULT 0,
  mo_quant05 decimal(18,6) DEFAULT 0,
  mo_quant06 decimal(18,6) DEFAULT 0,
  mo_quant07 decimal(18,6) DEFAULT 0,
  mo_quant08 decimal(18,6) DEFAULT 0,
  mo_quant09 decimal(18,6) DEFAULT 0,
  mo_quant10 decimal(18,6) DEFAULT 0,
  mo_quant11 decimal(18,6) DEFAULT 0,
  mo_quant12 decimal(18,6) DEFAULT 0,
  mo_quant13 decimal(18,6) DEFAULT 0,
  mo_quant14 decimal(18,6) DEFAULT 0,
  mo_quant15 decimal(18,6) DEFAULT 0,
  mo_quant16 decimal(18,6) DEFAULT 0,
  mo_quant17 decimal(18,6) DEFAULT 0,
  mo_quant18 decimal(18,6) DEFAULT 0,
  mo_quant19 decimal(18,6) DEFAULT 0,
  mo_quant20 decimal(18,6) DEFAULT 0,
  mo_quant21 decimal(18,6) DEFAULT 0,
  mo_quant22 decimal(18,6) DEFAULT 0,
  mo_quant23 decimal(18,6) DEFAULT 0,
  mo_quant24 decimal(18,6) DEFAULT 0,
  mo_quapre01 decimal(18,6) DEFAULT 0,
  mo_quapre02 decimal(18,6) DEFAULT 0,
  mo_quapre03 decimal(18,6) DEFAULT 0,
  mo_quapre04 decimal(18,6) DEFAULT 0,
  mo_quapre05 decimal(18,6) DEFAULT 0,
  mo_quapre06 decimal(18,6) DEFAULT 0,
  mo_quapre07 decimal(18,6) DEFAULT 0,
  mo_quapre08 decimal(18,6) DEFAULT 0,
  mo_quapre09 decimal(18,6) DEFAULT 0,
  mo_quapre10 decimal(18,6) DEFAULT 0,
  mo_quapre11 decimal(18,6) DEFAULT 0,
  mo_quapre12 decimal(18,6) DEFAULT 0,
  mo_quapre13 decimal(18,6) DEFAULT 0,
  mo_quapre14 decimal(18,6) DEFAULT 0,
  mo_quapre15 decimal(18,6) DEFAULT 0,
  mo_quapre16 decimal(18,6) DEFAULT 0,
  mo_quapre17 decimal(18,6) DEFAULT 0,
  mo_quapre18 decimal(18,6) DEFAULT 0,
  mo_quapre19 decimal(18,6) DEFAULT 0,
  mo_quapre20 decimal(18,6) DEFAULT 0,
  mo_quapre21 decimal(18,6) DEFAULT 0,
  mo_quapre22 decimal(18,6) DEFAULT 0,
  mo_quapre23 decimal(18,6) DEFAULT 0,
  mo_quapre24 decimal(18,6) DEFAULT 0,
  mo_quaeva01 decimal(18,6) DEFAULT 0,
  mo_quaeva02 decimal(18,6) DEFAULT 0,
  mo_quaeva03 decimal(18,6) DEFAULT 0,
  mo_quaeva04 decimal(18,6) DEFAULT 0,
  mo_quaeva05 decimal(18,6) DEFAULT 0,
  mo_quaeva06 decimal(18,6) DEFAULT 0,
  mo_quaeva07 decimal(18,6) DEFAULT 0,
  mo_quaeva08 decimal(18,6) DEFAULT 0,
  mo_quaeva09 decimal(18,6) DEFAULT 0,
  mo_quaeva10 decimal(18,6) DEFAULT 0,
  mo_quaeva11 decimal(18,6) DEFAULT 0,
  mo_quaeva12 decimal(18,6) DEFAULT 0,
  mo_quaeva13 decimal(18,6) DEFAULT 0,
  mo_quaeva14 decimal(18,6) DEFAULT 0,
  mo_quaeva15 decimal(18,6) DEFAULT 0,
  mo_quaeva16 decimal(18,6) DEFAULT 0,
  mo_quaeva17 decimal(18,6) DEFAULT 0,
  mo_quaeva18 decimal(18,6) DEFAULT 0,
  mo_quaeva19 decimal(18,6) DEFAULT 0,
  mo_quaeva20 decimal(18,6) DEFAULT 0,
  mo_quaeva21 decimal(18,6) DEFAULT 0,
  mo_quaeva22 decimal(18,6) DEFAULT 0,
  mo_quaeva23 decimal(18,6) DEFAULT 0,
  mo_quaeva24 decimal(18,6) DEFAULT 0,
  PRIMARY KEY (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga)
);

-- keymag: movement keys (strKeymag)
CREATE TABLE keymag (
  codditt varchar(12) NOT NULL DEFAULT '',
  km_tipork varchar(1) NOT NULL DEFAULT ' ',
  km_anno smallint NOT NULL DEFAULT 0,
  km_serie varchar(3) NOT NULL DEFAULT ' ',
  km_numdoc int NOT NULL DEFAULT 0,
  km_riga int NOT NULL DEFAULT 0,
  km_codart varchar(50) DEFAULT '',
  km_fase int DEFAULT 0,
  km_magaz int DEFAULT 0,
  km_causale int DEFAULT 0,
  km_conto int DEFAULT 0,
  km_aammgg datetime DEFAULT NULL,
  km_carscar smallint DEFAULT 0,
  PRIMARY KEY (codditt, km_tipork, km_anno, km_serie, km_numdoc, km_riga)
);

-- keyprb: movement keys of type W (strKeymag = "keyprb")
CREATE TABLE keyprb LIKE keymag;

-- movcla: conto-lavoro load/unload links; MOVCLA inserted here; no PK
CREATE TABLE movcla (
  codditt varchar(12) DEFAULT '',
  mc_intipo varchar(1) DEFAULT ' ',
  mc_inanno smallint DEFAULT 0,
  mc_inserie varchar(3) DEFAULT ' ',
  mc_innum int DEFAULT 0,
  mc_inriga int DEFAULT 0,
  mc_incodart varchar(50) DEFAULT '',
  mc_inquant decimal(18,6) DEFAULT 0,
  mc_outipo varchar(1) DEFAULT ' ',
  mc_ouanno smallint DEFAULT 0,
  mc_ouserie varchar(3) DEFAULT ' ',
  mc_ounum int DEFAULT 0,
  mc_ouriga int DEFAULT 0,
  mc_carscar smallint DEFAULT 0
);

-- movmatr: serial numbers per line; MOVMATR inserted here
CREATE TABLE movmatr (
  codditt varchar(12) NOT NULL DEFAULT '',
  mma_tipork varchar(1) NOT NULL DEFAULT ' ',
  mma_anno smallint NOT NULL DEFAULT 0,
  mma_serie varchar(3) NOT NULL DEFAULT ' ',
  mma_numdoc int NOT NULL DEFAULT 0,
  mma_riga int NOT NULL DEFAULT 0,
  mma_rigaa int NOT NULL DEFAULT 0,
  mma_matric varchar(50) DEFAULT '',
  mma_quant decimal(18,6) DEFAULT 0,
  PRIMARY KEY (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_rigaa)
);

-- movcona: CONAI packaging lines; MOVCONA inserted here (same mma_ prefix as movmatr)
CREATE TABLE movcona (
  codditt varchar(12) NOT NULL DEFAULT '',
  mma_tipork varchar(1) NOT NULL DEFAULT ' ',
  mma_anno smallint NOT NULL DEFAULT 0,
  mma_serie varchar(3) NOT NULL DEFAULT ' ',
  mma_numdoc int NOT NULL DEFAULT 0,
  mma_riga int NOT NULL DEFAULT 0,
  mma_rigaa int NOT NULL DEFAULT 0,
  mma_codart varchar(50) DEFAULT '',
  PRIMARY KEY (codditt, mma_tipork, mma_anno, mma_serie, mma_numdoc, mma_riga, mma_rigaa)
);

-- allole: links from a document to the documents its allocations and reversals generated (DeleteDocAllole)
CREATE TABLE allole (
  codditt varchar(12) NOT NULL DEFAULT '',
  ale_tipork varchar(1) NOT NULL DEFAULT ' ',
  ale_anno smallint NOT NULL DEFAULT 0,
  ale_serie varchar(3) NOT NULL DEFAULT ' ',
  ale_numdoc int NOT NULL DEFAULT 0,
  ale_tiporkl varchar(1) NOT NULL DEFAULT ' ',
  ale_annol smallint NOT NULL DEFAULT 0,
  ale_seriel varchar(3) NOT NULL DEFAULT ' ',
  ale_numdocl int NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ale_tipork, ale_anno, ale_serie, ale_numdoc, ale_tiporkl, ale_annol, ale_seriel, ale_numdocl)
);

-- lavcent: work-centre lines of type T/G documents; LAVCENT inserted here
CREATE TABLE lavcent (
  codditt varchar(12) NOT NULL DEFAULT '',
  lce_tipork varchar(1) NOT NULL DEFAULT ' ',
  lce_anno smallint NOT NULL DEFAULT 0,
  lce_serie varchar(3) NOT NULL DEFAULT ' ',
  lce_numdoc int NOT NULL DEFAULT 0,
  lce_riga int NOT NULL DEFAULT 0,
  lce_rigaa int NOT NULL DEFAULT 0,
  lce_codlavo int DEFAULT 0,
  lce_codcent int DEFAULT 0,
  lce_controp int DEFAULT 0,
  lce_codcena int DEFAULT 0,
  lce_codcfam varchar(10) DEFAULT '',
  lce_codart varchar(50) DEFAULT '',
  lce_codcope int DEFAULT 0,
  lce_commeca int DEFAULT 0,
  lce_flevas varchar(1) DEFAULT ' ',
  lce_qtaes decimal(18,6) DEFAULT 0,
  lce_qtascart decimal(18,6) DEFAULT 0,
  lce_qtadisimp decimal(18,6) DEFAULT 0,
  lce_tempatte decimal(18,6) DEFAULT 0,
  lce_tempese decimal(18,6) DEFAULT 0,
  lce_ortipo varchar(1) DEFAULT ' ',
  lce_oranno smallint DEFAULT 0,
  lce_orserie varchar(3) DEFAULT ' ',
  lce_ornum int DEFAULT 0,
  lce_orriga int DEFAULT 0,
  lce_orfase int DEFAULT 0,
  lce_gtipork varchar(1) DEFAULT ' ',
  lce_ganno smallint DEFAULT 0,
  lce_gserie varchar(3) DEFAULT ' ',
  lce_gnumdoc int DEFAULT 0,
  lce_griga int DEFAULT 0,
  lce_grigaa int DEFAULT 0,
  lce_grqtaeva decimal(18,6) DEFAULT 0,
  lce_grqtaevasca decimal(18,6) DEFAULT 0,
  lce_grtatteva decimal(18,6) DEFAULT 0,
  lce_grteseeva decimal(18,6) DEFAULT 0,
  lce_grflevas varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, lce_tipork, lce_anno, lce_serie, lce_numdoc, lce_riga, lce_rigaa)
);

-- avlavp: production progress; uses lavcent's lce_ prefix; key columns are zeroed by UPDATE so no PK
CREATE TABLE avlavp (
  codditt varchar(12) DEFAULT '',
  lce_tipork varchar(1) DEFAULT ' ',
  lce_anno smallint DEFAULT 0,
  lce_serie varchar(3) DEFAULT ' ',
  lce_numdoc int DEFAULT 0,
  lce_riga int DEFAULT 0,
  lce_rigaa int DEFAULT 0,
  lce_flevas varchar(1) DEFAULT ' ',
  lce_qtaes decimal(18,6) DEFAULT 0,
  lce_stato varchar(1) DEFAULT ' '
);

CREATE TABLE attivit (
  codditt varchar(12) NOT NULL DEFAULT '',
  at_tipork varchar(1) NOT NULL DEFAULT ' ',
  at_anno smallint NOT NULL DEFAULT 0,
  at_serie varchar(3) NOT NULL DEFAULT ' ',
  at_numord int NOT NULL DEFAULT 0,
  at_riga int NOT NULL DEFAULT 0,
  at_fase int NOT NULL DEFAULT 0,
  at_flevas varchar(1) DEFAULT ' ',
  at_qtapr decimal(18,6) DEFAULT 0,
  at_qtaes decimal(18,6) DEFAULT 0,
  PRIMARY KEY (codditt, at_tipork, at_anno, at_serie, at_numord, at_riga, at_fase)
);

-- assris: resources assigned to activities; only key columns referenced (SELECT assris.*)
CREATE TABLE assris (
  codditt varchar(12) DEFAULT '',
  as_tipork varchar(1) DEFAULT ' ',
  as_anno smallint DEFAULT 0,
  as_serie varchar(3) DEFAULT ' ',
  as_numord int DEFAULT 0,
  as_riga int DEFAULT 0,
  as_fase int DEFAULT 0
);

-- proesec: only SELECT * ... pes_commeca = -1
CREATE TABLE proesec (
  codditt varchar(12) DEFAULT '',
  pes_commeca int DEFAULT 0
);

-- proeseb: project progress, one row per document line booked on a task (mm_pmtaskid), with the line's
-- job, date and the seven project fields AggProesebMovmag compares (AggProesebDaMovmagDao)
CREATE TABLE proeseb (
  codditt varchar(12) NOT NULL DEFAULT '',
  peb_tipork varchar(1) NOT NULL DEFAULT ' ',
  peb_anno smallint NOT NULL DEFAULT 0,
  peb_serie varchar(3) NOT NULL DEFAULT ' ',
  peb_numdoc int NOT NULL DEFAULT 0,
  peb_riga int NOT NULL DEFAULT 0,
  peb_taskid int DEFAULT 0,
  peb_commeca int DEFAULT 0,
  peb_data datetime DEFAULT NULL,
  peb_quant decimal(18,6) DEFAULT 0,
  peb_valore decimal(18,6) DEFAULT 0,
  peb_qtadis decimal(18,6) DEFAULT 0,
  peb_valdis decimal(18,6) DEFAULT 0,
  peb_salcon varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, peb_tipork, peb_anno, peb_serie, peb_numdoc, peb_riga)
);

CREATE TABLE artico (
  codditt varchar(12) NOT NULL DEFAULT '',
  ar_codart varchar(50) NOT NULL DEFAULT '',
  ar_descr varchar(100) DEFAULT '',
  ar_unmis varchar(3) DEFAULT '',
  ar_perqta decimal(18,6) DEFAULT 0,
  ar_codtagl int DEFAULT 0,
  ar_gesfasi varchar(1) DEFAULT ' ',
  ar_codiva int DEFAULT 0,
  ar_codnomc varchar(20) DEFAULT '',
  ar_percvst decimal(18,6) DEFAULT 0,
  ar_prorig varchar(10) DEFAULT '',
  ar_pesolor decimal(18,6) DEFAULT 0,
  ar_pesonet decimal(18,6) DEFAULT 0,
  ar_codappr int DEFAULT 0,
  ar_coddb varchar(50) DEFAULT '',
  ar_makebuy varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, ar_codart)
);

CREATE TABLE artpro (
  codditt varchar(12) NOT NULL DEFAULT '',
  ap_codart varchar(50) NOT NULL DEFAULT '',
  ap_magaz int NOT NULL DEFAULT 0,
  ap_fase int NOT NULL DEFAULT 0,
  ap_esist decimal(18,6) DEFAULT 0,
  PRIMARY KEY (codditt, ap_codart, ap_magaz, ap_fase)
);

-- artcona: only key columns referenced (SELECT artcona.*)
CREATE TABLE artcona (
  codditt varchar(12) NOT NULL DEFAULT '',
  ak_codart varchar(50) NOT NULL DEFAULT '',
  ak_riga int NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, ak_codart, ak_riga)
);

CREATE TABLE artfasi (
  codditt varchar(12) NOT NULL DEFAULT '',
  af_codart varchar(50) NOT NULL DEFAULT '',
  af_fase int NOT NULL DEFAULT 0,
  af_descr varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, af_codart, af_fase)
);

CREATE TABLE analotti (
  codditt varchar(12) NOT NULL DEFAULT '',
  alo_codart varchar(50) NOT NULL DEFAULT '',
  alo_lotto int NOT NULL DEFAULT 0,
  alo_lottox varchar(50) DEFAULT '',
  PRIMARY KEY (codditt, alo_codart, alo_lotto)
);

CREATE TABLE lotcpro (
  codditt varchar(12) DEFAULT '',
  lp_codart varchar(50) DEFAULT '',
  lp_magaz int DEFAULT 0,
  lp_commeca int DEFAULT 0,
  lp_lotto int DEFAULT 0,
  lp_fase int DEFAULT 0,
  lp_ubicaz varchar(20) DEFAULT '',
  lp_esist decimal(18,6) DEFAULT 0
);

-- lotcprotc: apt_esist (no suffix) is only a SELECT alias; the size progressives AggArtproTC keeps
CREATE TABLE lotcprotc (
  codditt varchar(12) NOT NULL DEFAULT '',
  apt_codart varchar(50) NOT NULL DEFAULT '',
  apt_magaz int NOT NULL DEFAULT 0,
  apt_commeca int NOT NULL DEFAULT 0,
  apt_lotto int NOT NULL DEFAULT 0,
  apt_fase int NOT NULL DEFAULT 0,
  apt_ubicaz varchar(20) NOT NULL DEFAULT '',
  apt_esist01 decimal(18,6) DEFAULT 0,
  apt_esist02 decimal(18,6) DEFAULT 0,
  apt_esist03 decimal(18,6) DEFAULT 0,
  apt_esist04 decimal(18,6) DEFAULT 0,
  apt_esist05 decimal(18,6) DEFAULT 0,
  apt_esist06 decimal(18,6) DEFAULT 0,
  apt_esist07 decimal(18,6) DEFAULT 0,
  apt_esist08 decimal(18,6) DEFAULT 0,
  apt_esist09 decimal(18,6) DEFAULT 0,
  apt_esist10 decimal(18,6) DEFAULT 0,
  apt_esist11 decimal(18,6) DEFAULT 0,
  apt_esist12 decimal(18,6) DEFAULT 0,
  apt_esist13 decimal(18,6) DEFAULT 0,
  apt_esist14 decimal(18,6) DEFAULT 0,
  apt_esist15 decimal(18,6) DEFAULT 0,
  apt_esist16 decimal(18,6) DEFAULT 0,
  apt_esist17 decimal(18,6) DEFAULT 0,
  apt_esist18 decimal(18,6) DEFAULT 0,
  apt_esist19 decimal(18,6) DEFAULT 0,
  apt_esist20 decimal(18,6) DEFAULT 0,
  apt_esist21 decimal(18,6) DEFAULT 0,
  apt_esist22 decimal(18,6) DEFAULT 0,
  apt_esist23 decimal(18,6) DEFAULT 0,
  apt_esist24 decimal(18,6) DEFAULT 0,
  PRIMARY KEY (codditt, apt_codart, apt_magaz, apt_fase, apt_commeca, apt_lotto, apt_ubicaz)
);

-- codarfo: several rows per article possible (code takes the first): no PK
CREATE TABLE codarfo (
  codditt varchar(12) DEFAULT '',
  caf_conto int DEFAULT 0,
  caf_codart varchar(50) DEFAULT '',
  caf_codarfo varchar(50) DEFAULT ''
);

CREATE TABLE anagra (
  codditt varchar(12) NOT NULL DEFAULT '',
  an_conto int NOT NULL DEFAULT 0,
  an_descr1 varchar(100) DEFAULT '',
  an_tipo varchar(1) DEFAULT ' ',
  an_accperi varchar(1) DEFAULT ' ',
  an_codpag int DEFAULT 0,
  an_codpaga2 int DEFAULT 0,
  an_codpaga3 int DEFAULT 0,
  an_codpagadet int DEFAULT 0,
  an_codpagadet2 int DEFAULT 0,
  an_codpagadet3 int DEFAULT 0,
  an_codpagscagl1 decimal(18,6) DEFAULT 0,
  an_codpagscagl2 decimal(18,6) DEFAULT 0,
  PRIMARY KEY (codditt, an_conto)
);

CREATE TABLE anagca (
  codditt varchar(12) NOT NULL DEFAULT '',
  ac_conto int NOT NULL DEFAULT 0,
  ac_accperi varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, ac_conto)
);

CREATE TABLE anacona (
  codditt varchar(12) NOT NULL DEFAULT '',
  acn_conto int NOT NULL DEFAULT 0,
  acn_sotgru int NOT NULL DEFAULT 0,
  acn_perescon decimal(18,6) DEFAULT 0,
  PRIMARY KEY (codditt, acn_conto, acn_sotgru)
);

CREATE TABLE destdiv (
  codditt varchar(12) NOT NULL DEFAULT '',
  dd_conto int NOT NULL DEFAULT 0,
  dd_coddest int NOT NULL DEFAULT 0,
  dd_nomdest varchar(100) DEFAULT '',
  dd_inddest varchar(100) DEFAULT '',
  dd_locdest varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, dd_conto, dd_coddest)
);

CREATE TABLE commess (
  codditt varchar(12) NOT NULL DEFAULT '',
  co_comme int NOT NULL DEFAULT 0,
  co_descr1 varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, co_comme)
);

-- refites: carriers (tm_codtes..6); ret_codtes compared unquoted
CREATE TABLE refites (
  codditt varchar(12) NOT NULL DEFAULT '',
  ret_codtes int NOT NULL DEFAULT 0,
  ret_destes varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, ret_codtes)
);

-- schetrasp: transport sheet; SCHETRASP row 0 inserted here
CREATE TABLE schetrasp (
  codditt varchar(12) NOT NULL DEFAULT '',
  sct_tipork varchar(1) NOT NULL DEFAULT ' ',
  sct_anno smallint NOT NULL DEFAULT 0,
  sct_serie varchar(3) NOT NULL DEFAULT ' ',
  sct_numdoc int NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, sct_tipork, sct_anno, sct_serie, sct_numdoc)
);

CREATE TABLE sconti (
  codditt varchar(12) DEFAULT '',
  so_conto int DEFAULT 0,
  so_coddest int DEFAULT 0,
  so_clscar int DEFAULT 0,
  so_clscan int DEFAULT 0,
  so_datagg datetime DEFAULT NULL,
  so_datscad datetime DEFAULT NULL,
  so_daquant decimal(18,6) DEFAULT 0,
  so_aquant decimal(18,6) DEFAULT 0,
  so_scont1 decimal(18,6) DEFAULT 0,
  so_scont2 decimal(18,6) DEFAULT 0
);

CREATE TABLE scaden (
  codditt varchar(12) NOT NULL DEFAULT '',
  sc_conto int NOT NULL DEFAULT 0,
  sc_annpar smallint NOT NULL DEFAULT 0,
  sc_alfpar varchar(3) NOT NULL DEFAULT '',
  sc_numpar int NOT NULL DEFAULT 0,
  sc_numrata int NOT NULL DEFAULT 0,
  sc_datreg datetime DEFAULT NULL,
  sc_numreg int DEFAULT 0,
  sc_flsaldato varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_numrata)
);

CREATE TABLE dichint (
  codditt varchar(12) NOT NULL DEFAULT '',
  di_tipo varchar(1) NOT NULL DEFAULT ' ',
  di_anno smallint NOT NULL DEFAULT 0,
  di_numero int NOT NULL DEFAULT 0,
  di_tipodich varchar(1) DEFAULT ' ',
  di_chiusa varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, di_tipo, di_anno, di_numero)
);

CREATE TABLE prinot (
  codditt varchar(12) DEFAULT '',
  pn_conto int DEFAULT 0,
  pn_dianno smallint DEFAULT 0,
  pn_dinumero int DEFAULT 0
);

CREATE TABLE moviva (
  codditt varchar(12) DEFAULT '',
  mi_tregiva varchar(1) DEFAULT ' ',
  mi_nregiva int DEFAULT 0,
  mi_datreg datetime DEFAULT NULL,
  mi_numreg int DEFAULT 0
);

CREATE TABLE intrac (
  codditt varchar(12) DEFAULT '',
  ik_tmtipork varchar(1) DEFAULT ' ',
  ik_tmanno smallint DEFAULT 0,
  ik_tmserie varchar(3) DEFAULT ' ',
  ik_tmnumdoc int DEFAULT 0
);

CREATE TABLE repers (
  codditt varchar(12) DEFAULT '',
  re_tipo varchar(50) DEFAULT '',
  re_valnum decimal(18,6) DEFAULT 0
);

CREATE TABLE movgift (
  codditt varchar(12) DEFAULT '',
  mg_tipork varchar(1) DEFAULT ' ',
  mg_anno smallint DEFAULT 0,
  mg_serie varchar(3) DEFAULT ' ',
  mg_numdoc int DEFAULT 0
);

-- movpunti: mp_ prefix also used by mpallet and movpic
CREATE TABLE movpunti (
  codditt varchar(12) DEFAULT '',
  mp_tipork varchar(1) DEFAULT ' ',
  mp_anno smallint DEFAULT 0,
  mp_serie varchar(3) DEFAULT ' ',
  mp_numdoc int DEFAULT 0
);

CREATE TABLE nnmatrics (
  codditt varchar(12) NOT NULL DEFAULT '',
  rl_codart varchar(50) NOT NULL DEFAULT '',
  rl_matric varchar(50) NOT NULL DEFAULT '',
  rl_quant decimal(18,6) DEFAULT 0,
  rl_conto int DEFAULT 0,
  rl_coddest int DEFAULT 0,
  rl_dtrilascio datetime DEFAULT NULL,
  rl_datman1 datetime DEFAULT NULL,
  rl_datman2 datetime DEFAULT NULL,
  rl_codtipa int DEFAULT 0,
  rl_incarass smallint DEFAULT 0,
  rl_note text DEFAULT NULL,
  rl_ultagg datetime DEFAULT NULL,
  rl_opnome varchar(50) DEFAULT '',
  rl_matrprod varchar(50) DEFAULT NULL,
  rl_numcont int DEFAULT 0,
  rl_dtacqf datetime DEFAULT NULL,
  PRIMARY KEY (codditt, rl_codart, rl_matric)
);

-- tabaext: extension-field definitions; INSERT lists 92 columns with explicit NULLs
CREATE TABLE tabaext (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_tipork varchar(1) NOT NULL DEFAULT ' ',
  tb_tipo1 varchar(20) DEFAULT '',
  tb_tipo2 varchar(20) DEFAULT '',
  tb_tipo3 varchar(20) DEFAULT '',
  tb_descr1 varchar(100) DEFAULT '',
  tb_descr2 varchar(100) DEFAULT '',
  tb_descr3 varchar(100) DEFAULT '',
  tb_descr4 varchar(100) DEFAULT '',
  tb_descr5 varchar(100) DEFAULT '',
  tb_descr6 varchar(100) DEFAULT '',
  tb_descr7 varchar(100) DEFAULT '',
  tb_descr8 varchar(100) DEFAULT '',
  tb_descr9 varchar(100) DEFAULT '',
  tb_descr10 varchar(100) DEFAULT '',
  tb_desext1 varchar(100) DEFAULT '',
  tb_desext2 varchar(100) DEFAULT '',
  tb_desext3 varchar(100) DEFAULT '',
  tb_memo1 text DEFAULT NULL,
  tb_memo2 text DEFAULT NULL,
  tb_data1 datetime DEFAULT NULL,
  tb_data2 datetime DEFAULT NULL,
  tb_data3 datetime DEFAULT NULL,
  tb_data4 datetime DEFAULT NULL,
  tb_data5 datetime DEFAULT NULL,
  tb_num1 decimal(18,6) DEFAULT 0,
  tb_num2 decimal(18,6) DEFAULT 0,
  tb_num3 decimal(18,6) DEFAULT 0,
  tb_num4 decimal(18,6) DEFAULT 0,
  tb_num5 decimal(18,6) DEFAULT 0,
  tb_num6 decimal(18,6) DEFAULT 0,
  tb_num7 decimal(18,6) DEFAULT 0,
  tb_num8 decimal(18,6) DEFAULT 0,
  tb_num9 decimal(18,6) DEFAULT 0,
  tb_num10 decimal(18,6) DEFAULT 0,
  tb_check1 varchar(1) DEFAULT ' ',
  tb_check2 varchar(1) DEFAULT ' ',
  tb_check3 varchar(1) DEFAULT ' ',
  tb_check4 varchar(1) DEFAULT ' ',
  tb_check5 varchar(1) DEFAULT ' ',
  tb_check6 varchar(1) DEFAULT ' ',
  tb_check7 varchar(1) DEFAULT ' ',
  tb_check8 varchar(1) DEFAULT ' ',
  tb_check9 varchar(1) DEFAULT ' ',
  tb_check10 varchar(1) DEFAULT ' ',
  tb_combo1 varchar(20) DEFAULT '',
  tb_combo2 varchar(20) DEFAULT '',
  tb_combo3 varchar(20) DEFAULT '',
  tb_helptipo1 varchar(20) DEFAULT '',
  tb_helptipo2 varchar(20) DEFAULT '',
  tb_helptipo3 varchar(20) DEFAULT '',
  tb_helpcom1_A varchar(100) DEFAULT '',
  tb_helpcom1_B varchar(100) DEFAULT '',
  tb_helpcom1_C varchar(100) DEFAULT '',
  tb_helpcom1_D varchar(100) DEFAULT '',
  tb_helpcom1_E varchar(100) DEFAULT '',
  tb_helpcom1_F varchar(100) DEFAULT '',
  tb_helpcom1_G varchar(100) DEFAULT '',
  tb_helpcom1_H varchar(100) DEFAULT '',
  tb_helpcom1_I varchar(100) DEFAULT '',
  tb_helpcom1_L varchar(100) DEFAULT '',
  tb_helpcom2_A varchar(100) DEFAULT '',
  tb_helpcom2_B varchar(100) DEFAULT '',
  tb_helpcom2_C varchar(100) DEFAULT '',
  tb_helpcom2_D varchar(100) DEFAULT '',
  tb_helpcom2_E varchar(100) DEFAULT '',
  tb_helpcom3_A varchar(100) DEFAULT '',
  tb_helpcom3_B varchar(100) DEFAULT '',
  tb_helpcom3_C varchar(100) DEFAULT '',
  tb_helpcom3_D varchar(100) DEFAULT '',
  tb_helpcom3_E varchar(100) DEFAULT '',
  tb_helpcom3_F varchar(100) DEFAULT '',
  tb_helpcom3_G varchar(100) DEFAULT '',
  tb_helpcom3_H varchar(100) DEFAULT '',
  tb_helpcom3_I varchar(100) DEFAULT '',
  tb_helpcom3_L varchar(100) DEFAULT '',
  tb_helpcom3_M varchar(100) DEFAULT '',
  tb_helpcom3_N varchar(100) DEFAULT '',
  tb_helpcom3_O varchar(100) DEFAULT '',
  tb_helpcom3_P varchar(100) DEFAULT '',
  tb_helpcom3_Q varchar(100) DEFAULT '',
  tb_helpcom3_R varchar(100) DEFAULT '',
  tb_helpcom3_S varchar(100) DEFAULT '',
  tb_helpcom3_T varchar(100) DEFAULT '',
  tb_helpcom3_U varchar(100) DEFAULT '',
  tb_helpcom3_V varchar(100) DEFAULT '',
  tb_destab1 varchar(100) DEFAULT '',
  tb_destab2 varchar(100) DEFAULT '',
  tb_destab3 varchar(100) DEFAULT '',
  tb_destab4 varchar(100) DEFAULT '',
  tb_destab5 varchar(100) DEFAULT '',
  tb_destab6 varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, tb_tipork)
);

-- anaext: extension values; INSERT lists 55 columns
CREATE TABLE anaext (
  codditt varchar(12) DEFAULT '',
  ax_conto int DEFAULT 0,
  ax_coddest int DEFAULT 0,
  ax_codlead int DEFAULT 0,
  ax_tipork varchar(1) DEFAULT ' ',
  ax_tipo1 varchar(50) DEFAULT '',
  ax_tipo2 varchar(50) DEFAULT '',
  ax_tipo3 varchar(50) DEFAULT '',
  ax_descr1 varchar(100) DEFAULT '',
  ax_descr2 varchar(100) DEFAULT '',
  ax_descr3 varchar(100) DEFAULT '',
  ax_descr4 varchar(100) DEFAULT '',
  ax_descr5 varchar(100) DEFAULT '',
  ax_descr6 varchar(100) DEFAULT '',
  ax_descr7 varchar(100) DEFAULT '',
  ax_descr8 varchar(100) DEFAULT '',
  ax_descr9 varchar(100) DEFAULT '',
  ax_descr10 varchar(100) DEFAULT '',
  ax_desext1 varchar(100) DEFAULT '',
  ax_desext2 varchar(100) DEFAULT '',
  ax_desext3 varchar(100) DEFAULT '',
  ax_memo1 text DEFAULT NULL,
  ax_memo2 text DEFAULT NULL,
  ax_data1 datetime DEFAULT NULL,
  ax_data2 datetime DEFAULT NULL,
  ax_data3 datetime DEFAULT NULL,
  ax_data4 datetime DEFAULT NULL,
  ax_data5 datetime DEFAULT NULL,
  ax_num1 decimal(18,6) DEFAULT 0,
  ax_num2 decimal(18,6) DEFAULT 0,
  ax_num3 decimal(18,6) DEFAULT 0,
  ax_num4 decimal(18,6) DEFAULT 0,
  ax_num5 decimal(18,6) DEFAULT 0,
  ax_num6 decimal(18,6) DEFAULT 0,
  ax_num7 decimal(18,6) DEFAULT 0,
  ax_num8 decimal(18,6) DEFAULT 0,
  ax_num9 decimal(18,6) DEFAULT 0,
  ax_num10 decimal(18,6) DEFAULT 0,
  ax_check1 varchar(1) DEFAULT ' ',
  ax_check2 varchar(1) DEFAULT ' ',
  ax_check3 varchar(1) DEFAULT ' ',
  ax_check4 varchar(1) DEFAULT ' ',
  ax_check5 varchar(1) DEFAULT ' ',
  ax_check6 varchar(1) DEFAULT ' ',
  ax_check7 varchar(1) DEFAULT ' ',
  ax_check8 varchar(1) DEFAULT ' ',
  ax_check9 varchar(1) DEFAULT ' ',
  ax_check10 varchar(1) DEFAULT ' ',
  ax_combo1 varchar(50) DEFAULT '',
  ax_combo2 varchar(50) DEFAULT '',
  ax_combo3 varchar(50) DEFAULT '',
  ax_ultagg datetime DEFAULT NULL,
  ax_opnome varchar(50) DEFAULT '',
  ax_codart varchar(50) DEFAULT '',
  ax_matric varchar(50) DEFAULT ''
);

-- tpallet: tp_ prefix also used by testpic
CREATE TABLE tpallet (
  codditt varchar(12) NOT NULL DEFAULT '',
  tp_idpall int NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tp_idpall)
);

CREATE TABLE mpallet (
  codditt varchar(12) DEFAULT '',
  mp_idpall int DEFAULT 0,
  mp_mxtipork varchar(1) DEFAULT ' ',
  mp_mxanno smallint DEFAULT 0,
  mp_mxserie varchar(3) DEFAULT ' ',
  mp_mxnumdoc int DEFAULT 0
);

-- testpic: tp_totcoll may be set to NULL by SUM() of no rows
CREATE TABLE testpic (
  codditt varchar(12) DEFAULT '',
  tp_idpick int DEFAULT 0,
  tp_rigapick int DEFAULT 0,
  tp_mxtipork varchar(1) DEFAULT ' ',
  tp_mxanno smallint DEFAULT 0,
  tp_mxserie varchar(3) DEFAULT ' ',
  tp_mxnumdoc int DEFAULT 0,
  tp_vistato varchar(1) DEFAULT ' ',
  tp_totcoll decimal(18,6) DEFAULT 0
);

CREATE TABLE movpic (
  codditt varchar(12) DEFAULT '',
  mp_idpick int DEFAULT 0,
  mp_rigapick int DEFAULT 0,
  mp_mxtipork varchar(1) DEFAULT ' ',
  mp_mxanno smallint DEFAULT 0,
  mp_mxserie varchar(3) DEFAULT ' ',
  mp_mxnumdoc int DEFAULT 0,
  mp_colliriscr decimal(18,6) DEFAULT 0
);

CREATE TABLE tabpick (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codpick int NOT NULL DEFAULT 0,
  tb_chiuso varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, tb_codpick)
);

CREATE TABLE keycoll (
  codditt varchar(12) DEFAULT '',
  cm_annocoll smallint DEFAULT 0,
  cm_progrcoll int DEFAULT 0,
  cm_tipork varchar(1) DEFAULT ' ',
  cm_anno smallint DEFAULT 0,
  cm_serie varchar(3) DEFAULT ' ',
  cm_numdoc int DEFAULT 0,
  cm_riga int DEFAULT 0,
  cm_rigaa int DEFAULT 0,
  cm_fase int DEFAULT 0,
  cm_primario varchar(1) DEFAULT ' '
);

CREATE TABLE collaudi (
  codditt varchar(12) NOT NULL DEFAULT '',
  ce_annocoll smallint NOT NULL DEFAULT 0,
  ce_progrcoll int NOT NULL DEFAULT 0,
  ce_codtcon int DEFAULT 0,
  ce_codpcam int DEFAULT 0,
  ce_codclaq int DEFAULT 0,
  ce_codlivq int DEFAULT 0,
  ce_dtcontr datetime DEFAULT NULL,
  ce_qtadacon decimal(18,6) DEFAULT 0,
  ce_qtacontr decimal(18,6) DEFAULT 0,
  ce_result varchar(1) DEFAULT ' ',
  ce_qtanconf decimal(18,6) DEFAULT 0,
  ce_insdati varchar(1) DEFAULT ' ',
  ce_trattato varchar(1) DEFAULT ' ',
  ce_rilev varchar(50) DEFAULT NULL,
  ce_codtdif int DEFAULT 0,
  ce_numdif int DEFAULT 0,
  PRIMARY KEY (codditt, ce_annocoll, ce_progrcoll)
);

CREATE TABLE collsotl (
  codditt varchar(12) NOT NULL DEFAULT '',
  csl_annocoll smallint NOT NULL DEFAULT 0,
  csl_progrcoll int NOT NULL DEFAULT 0,
  csl_sottolotto int NOT NULL DEFAULT 0,
  csl_result varchar(1) DEFAULT ' ',
  csl_qtacontr decimal(18,6) DEFAULT 0,
  csl_codtdif int DEFAULT 0,
  PRIMARY KEY (codditt, csl_annocoll, csl_progrcoll, csl_sottolotto)
);

-- valcoll: the lot column is avl_sottolotto (not alv_), as the INSERT writes it
CREATE TABLE valcoll (
  codditt varchar(12) NOT NULL DEFAULT '',
  alv_annocoll smallint NOT NULL DEFAULT 0,
  alv_progrcoll int NOT NULL DEFAULT 0,
  alv_ncampo int NOT NULL DEFAULT 0,
  alv_valdouble decimal(18,6) DEFAULT 0,
  alv_valdata datetime DEFAULT NULL,
  alv_valtext text DEFAULT NULL,
  alv_valcombo varchar(50) DEFAULT '',
  alv_tipcamp int DEFAULT 0,
  alv_result varchar(1) DEFAULT ' ',
  alv_codtcon int DEFAULT 0,
  alv_desval varchar(100) DEFAULT '',
  alv_descamp varchar(100) DEFAULT '',
  avl_sottolotto int NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, alv_annocoll, alv_progrcoll, avl_sottolotto, alv_ncampo)
);

CREATE TABLE compcam (
  codditt varchar(12) NOT NULL DEFAULT '',
  cc_codpcam int NOT NULL DEFAULT 0,
  cc_codclaq int NOT NULL DEFAULT 0,
  cc_codlivq int NOT NULL DEFAULT 0,
  cc_finoaqta decimal(18,6) NOT NULL DEFAULT 0,
  cc_qtadacon decimal(18,6) DEFAULT 0,
  PRIMARY KEY (codditt, cc_codpcam, cc_codclaq, cc_codlivq, cc_finoaqta)
);

CREATE TABLE camtcon (
  codditt varchar(12) NOT NULL DEFAULT '',
  ct_codtcon int NOT NULL DEFAULT 0,
  ct_ncampo int NOT NULL DEFAULT 0,
  ct_tipcamp int DEFAULT 0,
  ct_descamp varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, ct_codtcon, ct_ncampo)
);

CREATE TABLE comtcon (
  codditt varchar(12) NOT NULL DEFAULT '',
  vt_codtcon int NOT NULL DEFAULT 0,
  vt_ncampo int NOT NULL DEFAULT 0,
  vt_item int NOT NULL DEFAULT 0,
  vt_valore varchar(50) DEFAULT '',
  vt_desval varchar(100) DEFAULT '',
  vt_result varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, vt_codtcon, vt_ncampo, vt_item)
);

-- contrda: quality agreements (CercaContrda): how an article's goods are inspected (type of inspection,
-- sampling plan, quality class and level) for a supplier, causale and phase (0 = any), from cd_dtinival
-- to cd_dtfinval (NULL = open)
CREATE TABLE contrda (
  codditt varchar(12) NOT NULL DEFAULT '',
  cd_codart varchar(50) NOT NULL DEFAULT '',
  cd_conto int NOT NULL DEFAULT 0,
  cd_causale int NOT NULL DEFAULT 0,
  cd_fase int NOT NULL DEFAULT 0,
  cd_dtinival datetime NOT NULL DEFAULT '1900-01-01',
  cd_dtfinval datetime DEFAULT NULL,
  cd_codtcon int DEFAULT 0,
  cd_codpcam int DEFAULT 0,
  cd_codclaq int DEFAULT 0,
  cd_codlivq int DEFAULT 0,
  PRIMARY KEY (codditt, cd_codart, cd_conto, cd_causale, cd_fase, cd_dtinival)
);

CREATE TABLE priana2 (
  codditt varchar(12) NOT NULL DEFAULT '',
  pa2_progr int NOT NULL DEFAULT 0,
  pa2_numreg int DEFAULT 0,
  pa2_mmtipork varchar(1) DEFAULT ' ',
  pa2_mmanno smallint DEFAULT 0,
  pa2_mmserie varchar(3) DEFAULT ' ',
  pa2_mmnumdoc int DEFAULT 0,
  pa2_mmriga int DEFAULT 0,
  pa2_datreg datetime DEFAULT NULL,
  pa2_conto int DEFAULT 0,
  pa2_commeca int DEFAULT 0,
  pa2_importo decimal(18,6) DEFAULT 0,
  pa2_ttkey int DEFAULT 0,
  PRIMARY KEY (codditt, pa2_progr)
);

CREATE TABLE pria2comp (
  codditt varchar(12) DEFAULT '',
  pac_progr int DEFAULT 0
);

-- tblinstid: the last instance id taken of each work table or key set (GetTblInstId/ResetTblInstId)
CREATE TABLE tblinstid (
  ti_nome varchar(30) NOT NULL DEFAULT '',
  ti_instid int NOT NULL DEFAULT 0,
  PRIMARY KEY (ti_nome)
);

CREATE TABLE nncontras (
  codditt varchar(12) NOT NULL DEFAULT '',
  nnc_numcontr int NOT NULL DEFAULT 0,
  nnc_fatratei varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, nnc_numcontr)
);

CREATE TABLE nnrinnovi (
  codditt varchar(12) NOT NULL DEFAULT '',
  nnr_numcontr int NOT NULL DEFAULT 0,
  nnr_rinnid int NOT NULL DEFAULT 0,
  nnr_canonefat decimal(18,6) DEFAULT 0,
  nnr_fatturato varchar(1) DEFAULT ' ',
  nnr_tpdetcan varchar(1) DEFAULT ' ',
  nnr_datadec datetime DEFAULT NULL,
  nnr_dtfcultf datetime DEFAULT NULL,
  nnr_periodfc varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, nnr_numcontr, nnr_rinnid)
);

-- nnmovctra: its columns carry the nnr_ names the UPDATE in DeleteDocCustomerServiceContratti writes
CREATE TABLE nnmovctra (
  codditt varchar(12) DEFAULT '',
  nnr_numcontr int DEFAULT 0,
  nnr_rinnid int DEFAULT 0,
  nnr_canonefat decimal(18,6) DEFAULT 0,
  nnr_fatturato varchar(1) DEFAULT ' '
);

CREATE TABLE nnchiam (
  codditt varchar(12) NOT NULL DEFAULT '',
  op_codchia int NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, op_codchia)
);

CREATE TABLE tabnuma (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_numtipo varchar(3) NOT NULL DEFAULT '',
  tb_numserie varchar(10) NOT NULL DEFAULT '',
  tb_numcodl int NOT NULL DEFAULT 0,
  tb_numval int DEFAULT 0,
  tb_alfpro varchar(3) DEFAULT '',
  tb_numflag varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, tb_numtipo, tb_numserie, tb_numcodl)
);

-- actlog: the activity log (ScriviActLog): who changed or deleted which document, and when
CREATE TABLE actlog (
  al_id int NOT NULL AUTO_INCREMENT,
  codditt varchar(12) DEFAULT '',
  al_data datetime DEFAULT NULL,
  al_opnome varchar(50) DEFAULT '',
  al_programma varchar(50) DEFAULT '',
  al_tabella varchar(50) DEFAULT '',
  al_nomefile varchar(50) DEFAULT '',
  al_chiave varchar(255) DEFAULT '',
  al_operaz varchar(1) DEFAULT ' ',
  al_tipo varchar(1) DEFAULT ' ',
  al_descr varchar(255) DEFAULT '',
  PRIMARY KEY (al_id)
);

CREATE TABLE tabmaga (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codmaga int NOT NULL DEFAULT 0,
  tb_desmaga varchar(100) DEFAULT '',
  tb_flclavo varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, tb_codmaga)
);

-- tabcaum: has codditt (ValCodiceDb filters on it) although most joins omit it
CREATE TABLE tabcaum (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codcaum int NOT NULL DEFAULT 0,
  tb_descaum varchar(100) DEFAULT '',
  tb_tipcaum varchar(1) DEFAULT ' ',
  tb_carfor smallint DEFAULT 0,
  tb_scacli smallint DEFAULT 0,
  tb_causec int DEFAULT 0,
  tb_esist smallint DEFAULT 0,
  PRIMARY KEY (codditt, tb_codcaum)
);

CREATE TABLE tabtpbf (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codtpbf int NOT NULL DEFAULT 0,
  tb_flacconto varchar(1) DEFAULT ' ',
  tb_flresocl varchar(1) DEFAULT ' ',
  tb_prestserv varchar(1) DEFAULT ' ',
  tb_tmagazz int DEFAULT 0,
  tb_tmagimp int DEFAULT 0,
  PRIMARY KEY (codditt, tb_codtpbf)
);

CREATE TABLE tabcove (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codcove int NOT NULL DEFAULT 0,
  tb_descove varchar(100) DEFAULT '',
  tb_concove int DEFAULT 0,
  tb_concova int DEFAULT 0,
  PRIMARY KEY (codditt, tb_codcove)
);

-- taberog: never filtered by codditt in this code
CREATE TABLE taberog (
  tb_coderog int NOT NULL DEFAULT 0,
  tb_deserog varchar(100) DEFAULT '',
  PRIMARY KEY (tb_coderog)
);

-- tabmodi: never filtered by codditt in this code
CREATE TABLE tabmodi (
  tb_codmodi int NOT NULL DEFAULT 0,
  tb_desmodi varchar(100) DEFAULT '',
  PRIMARY KEY (tb_codmodi)
);

-- tablavo: must NOT have tb_magterz
CREATE TABLE tablavo (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codlavo int NOT NULL DEFAULT 0,
  tb_deslavo varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, tb_codlavo)
);

CREATE TABLE tabcent (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codcent int NOT NULL DEFAULT 0,
  tb_descent varchar(100) DEFAULT '',
  tb_magterz int DEFAULT 0,
  PRIMARY KEY (codditt, tb_codcent)
);

CREATE TABLE tabcena (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codcena int NOT NULL DEFAULT 0,
  tb_descena varchar(100) DEFAULT '',
  tb_codtcdc int DEFAULT 0,
  PRIMARY KEY (codditt, tb_codcena)
);

-- tabtcdc: only ever joined without codditt
CREATE TABLE tabtcdc (
  tb_codtcdc int NOT NULL DEFAULT 0,
  tb_ttipcena varchar(1) DEFAULT ' ',
  PRIMARY KEY (tb_codtcdc)
);

CREATE TABLE tabcfam (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codcfam varchar(10) NOT NULL DEFAULT '',
  tb_descfam varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, tb_codcfam)
);

CREATE TABLE tabcope (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codcope int NOT NULL DEFAULT 0,
  tb_descope varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, tb_codcope)
);

CREATE TABLE tabtagl (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codtagl int NOT NULL DEFAULT 0,
  tb_destagl varchar(100) DEFAULT '',
  tb_dest01 varchar(20) DEFAULT '',
  tb_dest02 varchar(20) DEFAULT '',
  tb_dest03 varchar(20) DEFAULT '',
  tb_dest04 varchar(20) DEFAULT '',
  tb_dest05 varchar(20) DEFAULT '',
  tb_dest06 varchar(20) DEFAULT '',
  tb_dest07 varchar(20) DEFAULT '',
  tb_dest08 varchar(20) DEFAULT '',
  tb_dest09 varchar(20) DEFAULT '',
  tb_dest10 varchar(20) DEFAULT '',
  tb_dest11 varchar(20) DEFAULT '',
  tb_dest12 varchar(20) DEFAULT '',
  tb_dest13 varchar(20) DEFAULT '',
  tb_dest14 varchar(20) DEFAULT '',
  tb_dest15 varchar(20) DEFAULT '',
  tb_dest16 varchar(20) DEFAULT '',
  tb_dest17 varchar(20) DEFAULT '',
  tb_dest18 varchar(20) DEFAULT '',
  tb_dest19 varchar(20) DEFAULT '',
  tb_dest20 varchar(20) DEFAULT '',
  tb_dest21 varchar(20) DEFAULT '',
  tb_dest22 varchar(20) DEFAULT '',
  tb_dest23 varchar(20) DEFAULT '',
  tb_dest24 varchar(20) DEFAULT '',
  PRIMARY KEY (codditt, tb_codtagl)
);

CREATE TABLE tabpecs (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codpecs int NOT NULL DEFAULT 0,
  tb_agganmatr varchar(1) DEFAULT ' ',
  tb_agganmatrtpbf varchar(255) DEFAULT '',
  PRIMARY KEY (codditt, tb_codpecs)
);

-- tabciva: only ever joined without codditt
CREATE TABLE tabciva (
  tb_codciva int NOT NULL DEFAULT 0,
  PRIMARY KEY (tb_codciva)
);

CREATE TABLE tabtcon (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codtcon int NOT NULL DEFAULT 0,
  PRIMARY KEY (codditt, tb_codtcon)
);

CREATE TABLE tabesco (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codesco varchar(4) NOT NULL DEFAULT '',
  tb_dtineser datetime DEFAULT NULL,
  PRIMARY KEY (codditt, tb_codesco)
);

CREATE TABLE tabanaz (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_escomp varchar(4) DEFAULT '',
  PRIMARY KEY (codditt)
);

CREATE TABLE tabappr (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codappr int NOT NULL DEFAULT 0,
  tb_desappr varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, tb_codappr)
);

CREATE TABLE tabcage (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_codcage int NOT NULL DEFAULT 0,
  tb_descage varchar(100) DEFAULT '',
  PRIMARY KEY (codditt, tb_codcage)
);

-- tabpaga: MUST NOT have codditt: joined without it while WHERE has an unqualified codditt (CLDVEBOLL.Pagamenti.vb, RitornaCodicePagamentoPerScaglioni)
CREATE TABLE tabpaga (
  tb_codpaga int NOT NULL DEFAULT 0,
  tb_despaga varchar(100) DEFAULT '',
  PRIMARY KEY (tb_codpaga)
);

-- tabduri: a VAT register (tb_utipreg, tb_unumreg), which GetTabduri joins to moviva.mi_nregiva and IsFatturaFigurativa to
-- tabnuma.tb_numval; tb_udatreg and tb_unureg are the date and number of its last entry
CREATE TABLE tabduri (
  codditt varchar(12) NOT NULL DEFAULT '',
  tb_anno smallint NOT NULL DEFAULT 0,
  tb_utipreg varchar(1) NOT NULL DEFAULT ' ',
  tb_unumreg int NOT NULL DEFAULT 0,
  tb_udatreg datetime DEFAULT NULL,
  tb_unureg int DEFAULT 0,
  tb_ftfig varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, tb_anno, tb_utipreg, tb_unumreg)
);

-- tabvalu: Framework only (TrovaNdec*); never reached with nValuta<>0 from CLDVEBOLL
CREATE TABLE tabvalu (
  tb_codvalu int NOT NULL DEFAULT 0,
  tb_ndec smallint DEFAULT 0,
  tb_ndecpu smallint DEFAULT 0,
  PRIMARY KEY (tb_codvalu)
);

-- settbus: Framework GetSettingBus/GetSettingBusDitt (called from CLDVEBOLL.Movcla, .SalvaDocumento and .AccontiPicking)
CREATE TABLE settbus (
  codditt varchar(12) NOT NULL DEFAULT '',
  sb_programma varchar(50) NOT NULL DEFAULT '',
  sb_sezione varchar(50) NOT NULL DEFAULT '',
  sb_sottosez varchar(50) NOT NULL DEFAULT '',
  sb_chiave varchar(50) NOT NULL DEFAULT '',
  sb_valore varchar(255) DEFAULT '',
  PRIMARY KEY (codditt, sb_programma, sb_sezione, sb_sottosez, sb_chiave)
);
