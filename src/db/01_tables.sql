CREATE TABLE testmag (codditt varchar(12) NOT NULL, tm_tipork varchar(1) NOT NULL, tm_anno smallint NOT NULL, tm_serie varchar(3) NOT NULL DEFAULT ' ', tm_numdoc int NOT NULL, tm_datdoc datetime NULL, PRIMARY KEY (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc));
CREATE TABLE testprb LIKE testmag;
CREATE TABLE movmag (codditt varchar(12) NOT NULL, mm_tipork varchar(1) NOT NULL, mm_anno smallint NOT NULL, mm_serie varchar(3) NOT NULL DEFAULT ' ', mm_numdoc int NOT NULL, mm_riga int NOT NULL, mm_codart varchar(50) NOT NULL DEFAULT '', PRIMARY KEY (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga));
CREATE TABLE movprb LIKE movmag;
CREATE TABLE tabnuma (codditt varchar(12) NOT NULL, tb_numtipo varchar(3) NOT NULL, tb_numserie varchar(10) NOT NULL DEFAULT ' ', tb_numcodl int NOT NULL, tb_numval int NOT NULL DEFAULT 0, tb_alfpro varchar(3) NOT NULL DEFAULT ' ', PRIMARY KEY (codditt, tb_numtipo, tb_numserie, tb_numcodl));
