-- Taking a saved document back: DeleteDoc (deletion, or before the document is saved again) and
-- DocStornaImportExport. Each undoes exactly what bussp_bsveboll9_faggiorn2 applied, through the same inner
-- procedures (30_aggiorna.sql) with sign -1.

DELIMITER //

-- Removes a saved document. With p_storno 1 its effects are taken back first (faggiorn2 with storno 1:
-- movement keys, stock, orders); then its header and rows go: testmag/testmagc/movmag/keymag (the W tables
-- testprb/testprbc/movprb/keyprb for W), movmatr, movcona, movcla (as the unloading side) and lavcent.
-- p_tco is 'S' when the sizes-and-colours module is on (bModTCO): the size rows (movmagtc) go too; their size
-- totals are taken back by the caller (AggArtproTC/AggMovOrdTC) before this runs.
CREATE PROCEDURE bussp_bsveboll9_fcancella(IN p_tipork varchar(1), IN p_anno int, IN p_serie varchar(3), IN p_numdoc int,
                                           IN p_storno int, IN p_inizio datetime, IN p_ndec int, IN p_ditta varchar(12),
                                           IN p_tco varchar(1))
BEGIN
  IF p_storno = 1 THEN
    CALL bussp_bsveboll9_faggiorn2(p_tipork, p_anno, p_serie, p_numdoc, 1, p_inizio, p_ndec, p_ditta);
  END IF;
  IF p_tipork = 'W' THEN
    DELETE FROM keyprb WHERE codditt = p_ditta AND km_tipork = p_tipork AND km_anno = p_anno AND km_serie = p_serie AND km_numdoc = p_numdoc;
    DELETE FROM movprb WHERE codditt = p_ditta AND mm_tipork = p_tipork AND mm_anno = p_anno AND mm_serie = p_serie AND mm_numdoc = p_numdoc;
    DELETE FROM testprbc WHERE codditt = p_ditta AND tm_tipork = p_tipork AND tm_anno = p_anno AND tm_serie = p_serie AND tm_numdoc = p_numdoc;
    DELETE FROM testprb WHERE codditt = p_ditta AND tm_tipork = p_tipork AND tm_anno = p_anno AND tm_serie = p_serie AND tm_numdoc = p_numdoc;
  ELSE
    DELETE FROM keymag WHERE codditt = p_ditta AND km_tipork = p_tipork AND km_anno = p_anno AND km_serie = p_serie AND km_numdoc = p_numdoc;
    DELETE FROM movmag WHERE codditt = p_ditta AND mm_tipork = p_tipork AND mm_anno = p_anno AND mm_serie = p_serie AND mm_numdoc = p_numdoc;
    DELETE FROM testmagc WHERE codditt = p_ditta AND tm_tipork = p_tipork AND tm_anno = p_anno AND tm_serie = p_serie AND tm_numdoc = p_numdoc;
    DELETE FROM testmag WHERE codditt = p_ditta AND tm_tipork = p_tipork AND tm_anno = p_anno AND tm_serie = p_serie AND tm_numdoc = p_numdoc;
  END IF;
  IF p_tco = 'S' THEN
    DELETE FROM movmagtc WHERE codditt = p_ditta AND mm_tipork = p_tipork AND mm_anno = p_anno AND mm_serie = p_serie AND mm_numdoc = p_numdoc;
  END IF;
  DELETE FROM movmatr WHERE codditt = p_ditta AND mma_tipork = p_tipork AND mma_anno = p_anno AND mma_serie = p_serie AND mma_numdoc = p_numdoc;
  DELETE FROM movcona WHERE codditt = p_ditta AND mma_tipork = p_tipork AND mma_anno = p_anno AND mma_serie = p_serie AND mma_numdoc = p_numdoc;
  DELETE FROM movcla WHERE codditt = p_ditta AND mc_outipo = p_tipork AND mc_ouanno = p_anno AND mc_ouserie = p_serie AND mc_ounum = p_numdoc;
  DELETE FROM lavcent WHERE codditt = p_ditta AND lce_tipork = p_tipork AND lce_anno = p_anno AND lce_serie = p_serie AND lce_numdoc = p_numdoc;
END //

-- The order quantities of a document alone: p_storno 1 takes them back, 0 applies them again.
CREATE PROCEDURE bussp_aggmovord9(IN p_tipork varchar(1), IN p_anno int, IN p_serie varchar(3), IN p_numdoc int,
                                  IN p_storno int, IN p_ditta varchar(12))
BEGIN
  CALL bsveboll9_movord(p_ditta, p_tipork, p_anno, p_serie, p_numdoc, IF(p_storno = 0, 1, -1));
END //

-- The stock of a document alone (none for W, as faggiorn2): p_storno 1 takes it back, 0 applies it again.
-- p_inizio and p_ndec are taken as the callers pass them, as in faggiorn2.
CREATE PROCEDURE bussp_aggartpro9(IN p_tipork varchar(1), IN p_anno int, IN p_serie varchar(3), IN p_numdoc int,
                                  IN p_storno int, IN p_inizio datetime, IN p_ndec int, IN p_ditta varchar(12))
BEGIN
  IF p_tipork <> 'W' THEN
    CALL bsveboll9_artpro(p_ditta, p_tipork, p_anno, p_serie, p_numdoc, IF(p_storno = 0, 1, -1));
  END IF;
END //

DELIMITER ;
