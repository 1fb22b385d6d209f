-- What a document's lines do to stock and to the orders they fulfil. The per-line work is in two inner
-- procedures that take a sign: +1 applies the lines, -1 takes exactly the same amounts back. So
-- bussp_bsveboll9_faggiorn2 with storno 0 applies a saved document and with storno 1 undoes it, and the
-- procedures that take a document back (bussp_bsveboll9_fcancella, bussp_aggartpro9, bussp_aggmovord9) only
-- need to call these with -1.

DELIMITER //

-- artpro: ap_esist of each article, warehouse and phase moves by the line quantity times the sign of the
-- line's causale (tabcaum.tb_esist: 1 load, -1 unload, 0 no stock), and by the second causale on the second
-- warehouse (mm_causale2/mm_magaz2). A missing artpro row is created.
CREATE PROCEDURE bsveboll9_artpro(IN p_ditta varchar(12), IN p_tipork varchar(1), IN p_anno int, IN p_serie varchar(3),
                                  IN p_numdoc int, IN p_segno int)
BEGIN
  INSERT INTO artpro (codditt, ap_codart, ap_magaz, ap_fase, ap_esist)
  SELECT p_ditta, r.codart, r.magaz, r.fase, p_segno * SUM(r.quant)
    FROM (SELECT m.mm_codart AS codart, m.mm_magaz AS magaz, m.mm_fase AS fase, m.mm_quant * c.tb_esist AS quant
            FROM movmag m JOIN tabcaum c ON c.codditt = m.codditt AND c.tb_codcaum = m.mm_causale
           WHERE m.codditt = p_ditta AND m.mm_tipork = p_tipork AND m.mm_anno = p_anno AND m.mm_serie = p_serie
             AND m.mm_numdoc = p_numdoc AND c.tb_esist <> 0
          UNION ALL
          SELECT m.mm_codart, m.mm_magaz2, m.mm_fase, m.mm_quant * c.tb_esist
            FROM movmag m JOIN tabcaum c ON c.codditt = m.codditt AND c.tb_codcaum = m.mm_causale2
           WHERE m.codditt = p_ditta AND m.mm_tipork = p_tipork AND m.mm_anno = p_anno AND m.mm_serie = p_serie
             AND m.mm_numdoc = p_numdoc AND m.mm_causale2 <> 0 AND c.tb_esist <> 0) r
   GROUP BY r.codart, r.magaz, r.fase
  ON DUPLICATE KEY UPDATE ap_esist = ap_esist + VALUES(ap_esist);
END //

-- movord: the order lines the document's lines fulfil (mm_ortipo/mm_oranno/mm_orserie/mm_ornum/mm_orriga).
-- Stock documents move the fulfilled quantity and packs (mo_quaeva, mo_coleva) and mo_flevas; picking notes
-- (W, movprb) move the picked ones (mo_quapre, mo_colpre) and mo_flevapre, fulfilled counting both. The flag
-- turns 'S' when applying makes the line fully fulfilled, and back to 'C' when taking back makes a fully
-- fulfilled line open again; otherwise it is left as it is (an order closed by hand stays closed).
CREATE PROCEDURE bsveboll9_movord(IN p_ditta varchar(12), IN p_tipork varchar(1), IN p_anno int, IN p_serie varchar(3),
                                  IN p_numdoc int, IN p_segno int)
BEGIN
  DECLARE v_fine int DEFAULT 0;
  DECLARE v_tipo varchar(1);
  DECLARE v_anno, v_num, v_riga int;
  DECLARE v_serie varchar(3);
  DECLARE v_quant, v_colli decimal(18,6);
  DECLARE cur CURSOR FOR
    SELECT mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_orriga, p_segno * SUM(mm_quant), p_segno * SUM(mm_colli)
      FROM movmag WHERE p_tipork <> 'W' AND codditt = p_ditta AND mm_tipork = p_tipork AND mm_anno = p_anno
       AND mm_serie = p_serie AND mm_numdoc = p_numdoc AND mm_ornum <> 0
     GROUP BY mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_orriga
    UNION ALL
    SELECT mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_orriga, p_segno * SUM(mm_quant), p_segno * SUM(mm_colli)
      FROM movprb WHERE p_tipork = 'W' AND codditt = p_ditta AND mm_tipork = p_tipork AND mm_anno = p_anno
       AND mm_serie = p_serie AND mm_numdoc = p_numdoc AND mm_ornum <> 0
     GROUP BY mm_ortipo, mm_oranno, mm_orserie, mm_ornum, mm_orriga;
  DECLARE CONTINUE HANDLER FOR NOT FOUND SET v_fine = 1;

  OPEN cur;
  righe: LOOP
    FETCH cur INTO v_tipo, v_anno, v_serie, v_num, v_riga, v_quant, v_colli;
    IF v_fine = 1 THEN LEAVE righe; END IF;
    -- the flag is assigned first, so that it reads the quantities as they were
    IF p_tipork = 'W' THEN
      UPDATE movord SET mo_flevapre = bsveboll9_flag(mo_flevapre, mo_quaeva + mo_quapre, v_quant, mo_quant),
                        mo_quapre = mo_quapre + v_quant, mo_colpre = mo_colpre + v_colli, mo_ultagg = NOW()
       WHERE codditt = p_ditta AND mo_tipork = v_tipo AND mo_anno = v_anno AND mo_serie = v_serie
         AND mo_numord = v_num AND mo_riga = v_riga;
    ELSE
      UPDATE movord SET mo_flevas = bsveboll9_flag(mo_flevas, mo_quaeva, v_quant, mo_quant),
                        mo_quaeva = mo_quaeva + v_quant, mo_coleva = mo_coleva + v_colli, mo_ultagg = NOW()
       WHERE codditt = p_ditta AND mo_tipork = v_tipo AND mo_anno = v_anno AND mo_serie = v_serie
         AND mo_numord = v_num AND mo_riga = v_riga;
    END IF;
  END LOOP;
  CLOSE cur;
END //

-- The fulfilment flag of an order line after adding p_delta to its fulfilled quantity p_evaso.
CREATE FUNCTION bsveboll9_flag(p_flag varchar(1), p_evaso decimal(18,6), p_delta decimal(18,6), p_ordinato decimal(18,6))
  RETURNS varchar(1) DETERMINISTIC
BEGIN
  IF p_delta > 0 AND p_evaso + p_delta >= p_ordinato THEN RETURN 'S'; END IF;
  IF p_delta < 0 AND p_evaso >= p_ordinato AND p_evaso + p_delta < p_ordinato THEN RETURN 'C'; END IF;
  RETURN p_flag;
END //

-- Applies (p_storno 0) or undoes (p_storno 1) a saved document: its movement keys (keymag, keyprb for W:
-- article, phase, warehouse, causale, account, date and the causale's sign, as the serial-number register
-- and the balances read them), stock (not for W) and orders. p_inizio and p_ndec are taken as the callers
-- pass them; artpro here keeps the running stock only, which needs neither.
CREATE PROCEDURE bussp_bsveboll9_faggiorn2(IN p_tipork varchar(1), IN p_anno int, IN p_serie varchar(3), IN p_numdoc int,
                                           IN p_storno int, IN p_inizio datetime, IN p_ndec int, IN p_ditta varchar(12))
BEGIN
  DECLARE v_segno int DEFAULT IF(p_storno = 0, 1, -1);
  IF p_tipork = 'W' THEN
    DELETE FROM keyprb WHERE codditt = p_ditta AND km_tipork = p_tipork AND km_anno = p_anno AND km_serie = p_serie AND km_numdoc = p_numdoc;
    IF p_storno = 0 THEN
      INSERT INTO keyprb (codditt, km_tipork, km_anno, km_serie, km_numdoc, km_riga, km_codart, km_fase, km_magaz, km_causale,
                          km_conto, km_aammgg, km_carscar)
      SELECT m.codditt, m.mm_tipork, m.mm_anno, m.mm_serie, m.mm_numdoc, m.mm_riga, m.mm_codart, m.mm_fase, m.mm_magaz, m.mm_causale,
             t.tm_conto, t.tm_datdoc, COALESCE(c.tb_esist, 0)
        FROM movprb m JOIN testprb t ON t.codditt = m.codditt AND t.tm_tipork = m.mm_tipork AND t.tm_anno = m.mm_anno
                                    AND t.tm_serie = m.mm_serie AND t.tm_numdoc = m.mm_numdoc
        LEFT JOIN tabcaum c ON c.codditt = m.codditt AND c.tb_codcaum = m.mm_causale
       WHERE m.codditt = p_ditta AND m.mm_tipork = p_tipork AND m.mm_anno = p_anno AND m.mm_serie = p_serie AND m.mm_numdoc = p_numdoc;
    END IF;
  ELSE
    DELETE FROM keymag WHERE codditt = p_ditta AND km_tipork = p_tipork AND km_anno = p_anno AND km_serie = p_serie AND km_numdoc = p_numdoc;
    IF p_storno = 0 THEN
      INSERT INTO keymag (codditt, km_tipork, km_anno, km_serie, km_numdoc, km_riga, km_codart, km_fase, km_magaz, km_causale,
                          km_conto, km_aammgg, km_carscar)
      SELECT m.codditt, m.mm_tipork, m.mm_anno, m.mm_serie, m.mm_numdoc, m.mm_riga, m.mm_codart, m.mm_fase, m.mm_magaz, m.mm_causale,
             t.tm_conto, t.tm_datdoc, COALESCE(c.tb_esist, 0)
        FROM movmag m JOIN testmag t ON t.codditt = m.codditt AND t.tm_tipork = m.mm_tipork AND t.tm_anno = m.mm_anno
                                    AND t.tm_serie = m.mm_serie AND t.tm_numdoc = m.mm_numdoc
        LEFT JOIN tabcaum c ON c.codditt = m.codditt AND c.tb_codcaum = m.mm_causale
       WHERE m.codditt = p_ditta AND m.mm_tipork = p_tipork AND m.mm_anno = p_anno AND m.mm_serie = p_serie AND m.mm_numdoc = p_numdoc;
    END IF;
    CALL bsveboll9_artpro(p_ditta, p_tipork, p_anno, p_serie, p_numdoc, v_segno);
  END IF;
  CALL bsveboll9_movord(p_ditta, p_tipork, p_anno, p_serie, p_numdoc, v_segno);
END //

DELIMITER ;
