-- The order status kept by the order-handling program (NetPro) in its own database, here a second
-- database on the same server, named by the strNetProDB the screens pass. SalvaOrdineAggNetPro writes
-- it on save and delete: one row per order line the document fulfils, as movord has it afterwards.
-- stubs/start-db.sh recreates only sytavan, so the table is dropped and made again here.
CREATE DATABASE IF NOT EXISTS sytavan_netpro CHARACTER SET utf8mb4;

DROP TABLE IF EXISTS sytavan_netpro.statoord;
CREATE TABLE sytavan_netpro.statoord (
  codditt varchar(12) NOT NULL DEFAULT '',
  so_tipork varchar(1) NOT NULL DEFAULT ' ',
  so_anno smallint NOT NULL DEFAULT 0,
  so_serie varchar(3) NOT NULL DEFAULT ' ',
  so_numord int NOT NULL DEFAULT 0,
  so_riga int NOT NULL DEFAULT 0,
  so_quant decimal(18,6) DEFAULT 0,
  so_quaeva decimal(18,6) DEFAULT 0,
  so_flevas varchar(1) DEFAULT ' ',
  PRIMARY KEY (codditt, so_tipork, so_anno, so_serie, so_numord, so_riga)
);
