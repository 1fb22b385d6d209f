-- Opening a document (ApriDocumento, ApriDocumentoProd, GetMovmag): its header and its lines, with the
-- in-memory xx_/xxo_ columns the class fills in afterwards without adding them. Flag 1 reads the
-- type-W tables (testprb/movprb), 0 testmag/movmag. Number -1 (a new document) gives no rows, with
-- the same columns.
DELIMITER //

-- Header. xx_ columns: descriptions of invoice account, account, counterpart, first and second
-- destination, blank until ApriDocumento looks them up.
CREATE PROCEDURE bussp_bsveboll_apritestmag(IN p_prb INT, IN p_ditta VARCHAR(12), IN p_tipork VARCHAR(1),
                                            IN p_anno INT, IN p_serie VARCHAR(3), IN p_numdoc INT)
BEGIN
  SET @strSQL = CONCAT('SELECT t.*, CAST('''' AS CHAR(255)) AS xx_contfatt, CAST('''' AS CHAR(255)) AS xx_codcli,',
    ' CAST('''' AS CHAR(255)) AS xx_controp, CAST('''' AS CHAR(255)) AS xx_coddest, CAST('''' AS CHAR(255)) AS xx_coddest2',
    ' FROM ', IF(p_prb = 1, 'testprb', 'testmag'), ' t',
    ' WHERE t.codditt = ? AND t.tm_tipork = ? AND t.tm_anno = ? AND t.tm_serie = ? AND t.tm_numdoc = ? AND ? <> -1');
  PREPARE stmApri FROM @strSQL;
  EXECUTE stmApri USING p_ditta, p_tipork, p_anno, p_serie, p_numdoc, p_numdoc;
  DEALLOCATE PREPARE stmApri;
END //

-- Lines, ordered by p_ordrig: 0 by line number, any other value by item code and then line number.
-- xxo_ columns: supplier item code, pre-invoice and order timestamps (null until loaded), the item's
-- size table (artico.ar_codtagl), and the size index and label of the first size with a quantity.
CREATE PROCEDURE bussp_bsveboll_aprimovmag(IN p_prb INT, IN p_ditta VARCHAR(12), IN p_tipork VARCHAR(1),
                                           IN p_anno INT, IN p_serie VARCHAR(3), IN p_numdoc INT, IN p_ordrig INT)
BEGIN
  SET @strSQL = CONCAT('SELECT m.*, CAST('''' AS CHAR(255)) AS xxo_codarfo,',
    ' CAST(NULL AS DATETIME) AS xxo_npultagg, CAST(NULL AS DATETIME) AS xxo_orultagg,',
    ' CAST(IFNULL(a.ar_codtagl, 0) AS INT) AS xxo_codtagl, CAST(0 AS INT) AS xxo_tcindtaglf,',
    ' CAST('''' AS CHAR(255)) AS xxo_tctagliaf',
    ' FROM ', IF(p_prb = 1, 'movprb', 'movmag'), ' m',
    ' LEFT JOIN artico a ON a.codditt = m.codditt AND a.ar_codart = m.mm_codart',
    ' WHERE m.codditt = ? AND m.mm_tipork = ? AND m.mm_anno = ? AND m.mm_serie = ? AND m.mm_numdoc = ? AND ? <> -1',
    ' ORDER BY ', IF(p_ordrig = 0, 'm.mm_riga', 'm.mm_codart, m.mm_riga'));
  PREPARE stmApri FROM @strSQL;
  EXECUTE stmApri USING p_ditta, p_tipork, p_anno, p_serie, p_numdoc, p_numdoc;
  DEALLOCATE PREPARE stmApri;
END //

DELIMITER ;
