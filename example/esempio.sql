-- Sample data of the README's example run, company DEMO. Dates are relative to today.
-- A table (TAVOLO) made of a top (PIANO, made of 2 boards LEGNO) and 4 legs (GAMBA);
-- LEGNO, GAMBA and VERNICE are bought from supplier 20001.
INSERT INTO TABMAGA (codditt, tb_codmaga, tb_desmaga) VALUES ('DEMO', 1, 'Magazzino sede');
INSERT INTO ANAGRA (codditt, an_conto, an_descr1, an_valuta, an_listino, an_clascon) VALUES
  ('DEMO', 20001, 'Legnami Rossi', 0, 1, 0),
  ('DEMO', 10001, 'Cliente Bianchi', 0, 0, 0),
  ('DEMO', 10002, 'Cliente Verdi', 0, 0, 0);
INSERT INTO TABVALU (codditt, tb_codvalu, tb_desvalu, tb_decimp) VALUES ('DEMO', 0, 'Euro', 2);
INSERT INTO TABCOVE (codditt, tb_codcove, tb_descove, tb_concova) VALUES ('DEMO', 1, 'Acquisti', 60100), ('DEMO', 2, 'Scarichi', 60200);
INSERT INTO ARTICO (codditt, ar_codart, ar_descr, ar_unmis, ar_tipoart, ar_coddb, ar_forn, ar_rrfence, ar_fcorrlt,
  ar_magprod, ar_polriord, ar_minord, ar_controa, ar_contros, ar_controp) VALUES
  ('DEMO', 'TAVOLO', 'Tavolo', 'PZ', 'P', 'TAVOLO', 0, 3, 0, 1, 'G', 0, 1, 2, 1),
  ('DEMO', 'PIANO', 'Piano del tavolo', 'PZ', 'S', 'PIANO', 0, 2, 0, 1, 'G', 0, 1, 2, 1),
  ('DEMO', 'LEGNO', 'Asse di legno', 'PZ', 'M', NULL, 20001, 4, 0, 1, 'G', 0, 1, 2, 1),
  ('DEMO', 'GAMBA', 'Gamba', 'PZ', 'M', NULL, 20001, 5, 0, 1, 'F', 10, 1, 2, 1),
  ('DEMO', 'VERNICE', 'Vernice', 'LT', 'M', NULL, 20001, 5, 0, 1, 'G', 0, 1, 2, 1);
INSERT INTO DISTBAS (codditt, db_coddb, db_riga, db_codart, db_coeff, db_fase) VALUES
  ('DEMO', 'TAVOLO', 1, 'PIANO', 1, 10),
  ('DEMO', 'TAVOLO', 2, 'GAMBA', 4, 10),
  ('DEMO', 'PIANO', 1, 'LEGNO', 2, 10);
INSERT INTO TABCENT (codditt, tb_codcent, tb_descent, tb_cmacora, tb_pagaora) VALUES
  ('DEMO', 1, 'Montaggio', 30, 25), ('DEMO', 2, 'Taglio', 40, 25);
INSERT INTO CICLI (codditt, dd_coddb, dd_fase, dd_codcent, dd_tempatt, dd_tempese, dd_perqta, dd_terzista) VALUES
  ('DEMO', 'TAVOLO', 10, 1, 0.5, 1, 1, ' '),
  ('DEMO', 'PIANO', 10, 2, 0.25, 0.5, 1, ' ');
INSERT INTO ESISTENZE (codditt, es_codart, es_codmaga, es_fase, es_commeca, es_esist, es_prenot) VALUES
  ('DEMO', 'TAVOLO', 1, 0, 0, 2, 0),
  ('DEMO', 'GAMBA', 1, 0, 0, 6, 0);
INSERT INTO LISTINI (codditt, lc_listino, lc_codart, lc_codvalu, lc_datini, lc_prezzo) VALUES
  ('DEMO', 1, 'LEGNO', 0, '2000-01-01', 12.5),
  ('DEMO', 1, 'GAMBA', 0, '2000-01-01', 4.2),
  ('DEMO', 1, 'VERNICE', 0, '2000-01-01', 9);
-- Two customer orders for the table.
INSERT INTO ORDTES (codditt, ot_tipork, ot_anno, ot_serie, ot_numord, ot_conto, ot_datdoc, ot_flconf) VALUES
  ('DEMO', 'R', 2026, ' ', 1, 10001, date('now'), 'S'),
  ('DEMO', 'R', 2026, ' ', 2, 10002, date('now'), 'S'),
  ('DEMO', 'O', 2026, ' ', 1, 20001, date('now'), 'S');
INSERT INTO ORDRIG (codditt, or_tipork, or_anno, or_serie, or_numord, or_riga, or_codart, or_codmaga, or_fase, or_commeca,
  or_datcons, or_unmis, or_ump, or_colli, or_quant, or_quaeva, or_quapre, or_flevas) VALUES
  ('DEMO', 'R', 2026, ' ', 1, 1, 'TAVOLO', 1, 0, 0, date('now', '+30 days'), 'PZ', 'PZ', 5, 5, 0, 0, 'N'),
  ('DEMO', 'R', 2026, ' ', 2, 1, 'TAVOLO', 1, 0, 0, date('now', '+40 days'), 'PZ', 'PZ', 3, 3, 0, 0, 'N'),
-- An open supplier order of paint, which nothing needs.
  ('DEMO', 'O', 2026, ' ', 1, 1, 'VERNICE', 1, 0, 0, date('now', '+10 days'), 'LT', 'LT', 20, 20, 0, 0, 'N');
