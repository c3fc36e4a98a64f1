-- Test data of the analytic accounting (AnalyticaTests): ledger accounts 7001-7004 followed by the
-- analytic accounting, their counterparts 701-703, CA accounts 8001-8003, links, budgets, warehouse
-- causes, documents of series Z of 2026 and a customer item with its journal.
INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo, an_partite, an_scaden, an_flci, an_accperi, an_noivaind) VALUES
  ('PROVA', 7001, 'Ricavi merci CA', 'S', 'N', 'N', 'S', ' ', ' '),
  ('PROVA', 7002, 'Ricavi canoni CA', 'S', 'N', 'N', 'S', 'S', ' '),
  ('PROVA', 7003, 'Ricavi diversi CA', 'S', 'N', 'N', 'S', ' ', 'S'),
  ('PROVA', 7004, 'Cliente analitica', 'C', 'S', 'S', ' ', ' ', ' ');
INSERT INTO tabcove (codditt, tb_codcove, tb_concove, tb_concova) VALUES
  ('PROVA', 701, 7001, 0), ('PROVA', 702, 7002, 8002), ('PROVA', 703, 7003, 0);
INSERT INTO anagca (codditt, ac_conto, ac_flci, ac_accperi, ac_unmis, ac_codmaca) VALUES
  ('PROVA', 8001, '1', 'N', 'PZ', 80), ('PROVA', 8002, '2', 'S', 'MES', 80), ('PROVA', 8003, '4', 'N', ' ', 80);
INSERT INTO analink (codditt, al_conto, al_riga, al_contoca) VALUES
  ('PROVA', 7001, 1, 8001), ('PROVA', 7001, 2, 8003);
INSERT INTO budget (codditt, bu_escomp, bu_tipo, bu_conto, bu_codcena, bu_codcfam, bu_commeca, bu_subcommeca) VALUES
  ('PROVA', 2026, 'E', 8001, 10, ' ', 0, ' '),
  ('PROVA', 2026, 'L', 8003, 0, 'FAM1', 0, ' '),
  ('PROVA', 2026, 'C', 8002, 0, ' ', 5, 'S1');
-- Warehouse causes: 70 credit at posting, 71 credit recorded by the warehouse, 72 no analytic.
INSERT INTO tabcaum (codditt, tb_codcaum, tb_codcacadd, tb_testci) VALUES
  ('PROVA', 70, 700, 'B'), ('PROVA', 71, 0, 'A'), ('PROVA', 72, 0, ' ');
-- Document type 700: advance invoices.
INSERT INTO tabtpbf (codditt, tb_codtpbf, tb_flacconto) VALUES ('PROVA', 700, 'S');

-- Invoice 1 (centre 10): counterpart 701 (a transfer row with CA and a row without), 702 over two
-- half-year periods, 703 recorded by the warehouse. Invoice 2: same day, counterpart 701.
INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_datdoc, tm_codcena, tm_cambio, tm_tipobf, tm_valuta, tm_ccontr_1) VALUES
  ('PROVA', 'A', 2026, 'Z', 1, 1002, '2026-03-10', 10, 1, 0, 0, 701),
  ('PROVA', 'A', 2026, 'Z', 2, 1002, '2026-03-10', 10, 1, 0, 0, 701),
  ('PROVA', 'A', 2026, 'Z', 3, 1002, '2026-02-01', 10, 1.1, 700, 1, 702),
  ('PROVA', 'A', 2026, 'Z', 4, 1002, '2026-03-10', 10, 1.2, 0, 1, 701),
  ('PROVA', 'B', 2026, 'Z', 1, 1002, '2026-03-01', 10, 1.15, 0, 1, 701);
INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_causale, mm_codiva, mm_controp, mm_contocontr,
                    mm_datini, mm_datfin, mm_codcena, mm_commeca, mm_subcommeca, mm_quant, mm_valore, mm_valorev, mm_magaz2) VALUES
  ('PROVA', 'A', 2026, 'Z', 1, 1, 70, 22, 701, 8001, '1900-01-01', '1900-01-01', 10, 0, ' ', 2, 100, 0, 2),
  ('PROVA', 'A', 2026, 'Z', 1, 2, 70, 4, 701, 0, '1900-01-01', '1900-01-01', 0, 0, ' ', 1, 50, 0, 0),
  ('PROVA', 'A', 2026, 'Z', 1, 3, 70, 4, 702, 8002, '2026-01-01', '2026-06-30', 10, 5, 'S1', 6, 300, 0, 0),
  ('PROVA', 'A', 2026, 'Z', 1, 4, 70, 4, 702, 8002, '2026-07-01', '2026-12-31', 10, 5, 'S1', 6, 200, 0, 0),
  ('PROVA', 'A', 2026, 'Z', 1, 5, 71, 0, 703, 8001, '1900-01-01', '1900-01-01', 10, 0, ' ', 1, 30, 0, 0),
  ('PROVA', 'A', 2026, 'Z', 2, 1, 72, 0, 701, 0, '1900-01-01', '1900-01-01', 0, 0, ' ', 1, 40, 0, 0);
INSERT INTO keymag (codditt, km_tipork, km_anno, km_serie, km_numdoc, km_riga, km_magaz, km_carscar) VALUES
  ('PROVA', 'A', 2026, 'Z', 1, 1, 1, -1), ('PROVA', 'A', 2026, 'Z', 1, 1, 2, 1);
-- Invoice 4 in currency deducts the advance invoice 3 and bills DDT 1.
INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_controp, mm_valore, mm_valorev, mm_ortipo, mm_oranno, mm_orserie, mm_ornum) VALUES
  ('PROVA', 'A', 2026, 'Z', 4, 1, 701, 1000, 1200, 'B', 2026, 'Z', 1),
  ('PROVA', 'A', 2026, 'Z', 4, 2, 702, -450, -500, 'A', 2026, 'Z', 3);

-- Item 2026/Z/5 of account 7004: the invoice (deferred VAT, registration 7001) and a collection of 200.
INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_conto, pn_annpar, pn_alfpar, pn_numpar, pn_dare, pn_avere,
                    pn_ieddatregr, pn_iednumregr, pn_iedrigaregr) VALUES
  ('PROVA', '2026-03-10', 7001, 1, 7004, 2026, 'Z', 5, 1220, 0, '2026-03-10', 7001, 1),
  ('PROVA', '2026-03-10', 7001, 2, 7001, 0, ' ', 0, 0, 1000, NULL, 0, 0),
  ('PROVA', '2026-04-10', 7002, 1, 7004, 2026, 'Z', 5, 0, 200, NULL, 0, 0);
INSERT INTO moviva (codditt, mi_datreg, mi_numreg, mi_riga, mi_conto, mi_codiva, mi_aliqiva, mi_imponib, mi_importo) VALUES
  ('PROVA', '2026-03-10', 7001, 3, 6001, 22, 22, 1000, 220);
INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_integr, sc_numrata, sc_importo) VALUES
  ('PROVA', 7004, 2026, 'Z', 5, 'N', 1, 610), ('PROVA', 7004, 2026, 'Z', 5, 'N', 3, 410);
