-- Test data: the company PROVA with its sales, purchase and accounting settings, accounts,
-- counterparts, payment codes and cash registers.
INSERT INTO tabanaz (codditt, tb_azprofes) VALUES ('PROVA', 'N');
INSERT INTO tabvalu (codditt, tb_codvalu, tb_ndec, tb_cambio) VALUES ('PROVA', 0, 2, 1);
INSERT INTO anaditac (codditt, ac_effchiucli, ac_provvig2) VALUES ('PROVA', 'N', 'N');

-- Accounts: customers 1001 (counterparts shifted by 100) and 1002, supplier 2001, ledger accounts.
INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo, an_agcontrop, an_partite, an_scaden) VALUES
  ('PROVA', 1001, 'Rossi Mario srl', 'C', 100, 'S', 'S'),
  ('PROVA', 1002, 'Bianchi spa', 'C', 0, 'S', 'S'),
  ('PROVA', 2001, 'Verdi forniture srl', 'F', 0, 'S', 'S'),
  ('PROVA', 3001, 'Abbuoni passivi', 'S', 0, 'N', 'N'),
  ('PROVA', 3002, 'Abbuoni attivi', 'S', 0, 'N', 'N'),
  ('PROVA', 3003, 'Abbuoni attivi su acquisti', 'S', 0, 'N', 'N'),
  ('PROVA', 3004, 'Abbuoni passivi su acquisti', 'S', 0, 'N', 'N'),
  ('PROVA', 4001, 'Ricavi vendite', 'S', 0, 'N', 'N'),
  ('PROVA', 4101, 'Ricavi vendite estero', 'S', 0, 'N', 'N'),
  ('PROVA', 4201, 'Spese bolli', 'S', 0, 'N', 'N'),
  ('PROVA', 5001, 'Cassa', 'S', 0, 'N', 'N'),
  ('PROVA', 5002, 'Banca', 'S', 0, 'N', 'N'),
  ('PROVA', 5003, 'Cassa negozio', 'S', 0, 'N', 'N'),
  ('PROVA', 5101, 'Effetti attivi', 'S', 0, 'N', 'N'),
  ('PROVA', 5201, 'Clienti c/RB', 'S', 0, 'N', 'N'),
  ('PROVA', 6001, 'Erario c/IVA', 'S', 0, 'N', 'N');

-- Counterparts: code -> account.
INSERT INTO tabcove (codditt, tb_codcove, tb_concove) VALUES
  ('PROVA', 1, 4001), ('PROVA', 101, 4101), ('PROVA', 2, 4201), ('PROVA', 10, 5001),
  ('PROVA', 11, 5002), ('PROVA', 12, 5003), ('PROVA', 20, 5101), ('PROVA', 21, 5201);

-- Sales settings: revenues on counterpart 1 (shifted to 101 for customer 1001), cash on 10.
INSERT INTO tabpeve (codditt, tb_codpeve, tb_contrribo, tb_conabpa, tb_conabat, tb_contrcas)
  VALUES ('PROVA', 1, 1, 3002, 3001, 10);
INSERT INTO tabpeac (codditt, tb_codpeac, tb_aconabpa, tb_aconabat, tb_acontrcas)
  VALUES ('PROVA', 1, 3003, 3004, 10);
INSERT INTO tabpecg (codditt, tb_codpecg, tb_contreff, tb_conclrb)
  VALUES ('PROVA', 1, 20, 5201);

-- Cash register NEGOZIO: payment 1 goes on counterpart 12.
INSERT INTO repcpaga (codditt, rp_codrepc, rp_codpaga, rp_controp, rp_contocassa)
  VALUES ('PROVA', 'NEGOZIO', 1, 12, 12);

-- Accounting year 2026, causes, document types, VAT codes, numbering and VAT register.
INSERT INTO tabesco (codditt, tb_codesco, tb_dtineser, tb_dtfieser) VALUES ('PROVA', 2026, '2026-01-01', '2026-12-31');
INSERT INTO tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipreg, tb_numregi) VALUES
  ('PROVA', 10, 'Emissione fattura', 'V', 1),
  ('PROVA', 11, 'Incasso fattura', ' ', 0),
  ('PROVA', 12, 'Nota di accredito emessa', 'V', 1),
  ('PROVA', 13, 'Storno omaggi', ' ', 0);
UPDATE tabpeve SET tb_cauemft = 10, tb_cauinc = 11, tb_caunoac = 12, tb_caustom = 13 WHERE codditt = 'PROVA';
UPDATE tabpeac SET tb_caurcft = 10, tb_caupag = 11 WHERE codditt = 'PROVA';
INSERT INTO tabtpbf (codditt, tb_codtpbf, tb_prestserv) VALUES ('PROVA', 1, 'N');
INSERT INTO tabciva (codditt, tb_codciva, tb_aliq) VALUES ('PROVA', 22, 22);
INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog, tb_numtregiva, tb_numnregiva) VALUES
  ('PROVA', 'A', ' ', 2026, 10, 'V', 1);
INSERT INTO tabduri (codditt, tb_tregiva, tb_nregiva, tb_anno, tb_tipoprot) VALUES ('PROVA', 'V', 1, 2026, '1');

-- Documents of 2026 to post: invoice A 1 (1002, three instalments), invoice A 2 (1001, cash,
-- collected), deferred invoice D 3 (1002, bank transfer, 100 collected), purchase invoice L 1.
INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_tipobf, tm_conto, tm_datdoc, tm_codpaga,
  tm_totdoc, tm_pagato, tm_codiva_1, tm_imponib_1, tm_imposta_1, tm_ccontr_1, tm_impcont_1, tm_dtcomiva, tm_flcont) VALUES
  ('PROVA', 'A', 2026, ' ', 1, 1, 1002, '2026-01-15', 2, 1220, 0, 22, 1000, 220, 1, 1000, '2026-01-15', 'N'),
  ('PROVA', 'A', 2026, ' ', 2, 1, 1001, '2026-01-20', 1, 122, 122, 22, 100, 22, 1, 100, '2026-01-20', 'N'),
  ('PROVA', 'D', 2026, ' ', 3, 1, 1002, '2026-01-31', 3, 610, 100, 22, 500, 110, 1, 500, '2026-01-31', 'N'),
  ('PROVA', 'L', 2026, ' ', 1, 1, 2001, '2026-01-31', 3, 244, 0, 22, 200, 44, 1, 200, '2026-01-31', 'N');

-- Receipts of 5 February 2026 at register NEGOZIO of shop 1, both collected: posted grouped by
-- BNREPNCO on the shop's account 1003 with the cause of document type 2.
INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo, an_partite, an_scaden) VALUES ('PROVA', 1003, 'Clienti corrispettivi', 'C', 'S', 'S');
INSERT INTO tabstab (codditt, tb_codstab, tb_contocorrinc) VALUES ('PROVA', 1, 1003);
INSERT INTO tabcauc (codditt, tb_codcauc, tb_descauc, tb_tipreg, tb_numregi) VALUES ('PROVA', 20, 'Corrispettivi', 'C', 1);
INSERT INTO tabtpbf (codditt, tb_codtpbf, tb_codcauc, tb_prestserv) VALUES ('PROVA', 2, 20, 'N');
INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_tipobf, tm_conto, tm_datdoc, tm_codpaga, tm_codrepc, tm_codstab,
  tm_totdoc, tm_pagato, tm_codiva_1, tm_imponib_1, tm_imposta_1, tm_ccontr_1, tm_impcont_1, tm_dtcomiva, tm_flcont) VALUES
  ('PROVA', 'C', 2026, ' ', 1, 2, 1003, '2026-02-05', 1, 'NEGOZIO', 1, 122, 122, 22, 100, 22, 1, 100, '2026-02-05', 'N'),
  ('PROVA', 'C', 2026, ' ', 2, 2, 1003, '2026-02-05', 1, 'NEGOZIO', 1, 61, 61, 22, 50, 11, 1, 50, '2026-02-05', 'N');

-- Parcels (BNPAPNPA): settings of a firm that is not a professional (TABPEPA row 2), parcel 11 of
-- type 1 for customer 1002 with its row, and notula 12 of type 3.
INSERT INTO tabpepa (codditt, tb_codpepa, tb_cauemft, tb_cauemnt, tb_contrribo) VALUES ('PROVA', 2, 10, 13, 1);
INSERT INTO anaditpa (codditt) VALUES ('PROVA');
INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numtregiva, tb_numnregiva) VALUES ('PROVA', 'P1', ' ', 2026, 'V', 1);
INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_tipobf, tm_conto, tm_datdoc, tm_codpaga,
  tm_totdoc, tm_compens, tm_codiva_1, tm_imponib_1, tm_imposta_1, tm_dtcomiva, tm_flcont) VALUES
  ('PROVA', '1', 2026, ' ', 11, 1, 1002, '2026-02-10', 3, 610, 500, 22, 500, 110, '2026-02-10', 'N'),
  ('PROVA', '3', 2026, ' ', 12, 1, 1002, '2026-02-10', 3, 300, 300, 0, 0, 0, '2026-02-10', 'N');
INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_controp, mm_valore) VALUES
  ('PROVA', '1', 2026, ' ', 11, 1, 1, 500);
