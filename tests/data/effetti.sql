-- Test data of the effects and commissions (EffettiProvvigioniTests): effects cause 60 in the accounting
-- settings, customer 1601, agents 61 and 62, invoices of series E of 2026 and what is stored for them.
INSERT INTO tabcauc (codditt, tb_codcauc, tb_descauc) VALUES ('PROVA', 60, 'Emissione effetti');
UPDATE tabpecg SET tb_caueff = 60 WHERE codditt = 'PROVA';
INSERT INTO anagra (codditt, an_conto, an_descr1, an_tipo, an_partite, an_scaden) VALUES ('PROVA', 1601, 'Gialli srl', 'C', 'S', 'S');
INSERT INTO tabcage (codditt, tb_codcage, tb_tippro) VALUES ('PROVA', 61, 'F'), ('PROVA', 62, 'F');

-- E 1: bank receipts, its item with an open instalment and a settled one. E 2-4: bank transfer, agent 61
-- (E 3 also agent 62), base 1000, commissions 50 and 20. E 5: bank receipts, not posted yet.
INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_datdoc, tm_codpaga, tm_totdoc,
  tm_annpar, tm_alfpar, tm_numpar, tm_codagen, tm_codagen2, tm_impprov, tm_totprov, tm_totprov2, tm_flcont) VALUES
  ('PROVA', 'A', 2026, 'E', 1, 1601, '2026-02-10', 2, 1220, 2026, 'E', 1, 0, 0, 0, 0, 0, 'S'),
  ('PROVA', 'A', 2026, 'E', 2, 1601, '2026-02-10', 3, 1220, 2026, 'E', 2, 61, 0, 1000, 50, 0, 'N'),
  ('PROVA', 'A', 2026, 'E', 3, 1601, '2026-02-10', 3, 1220, 2026, 'E', 3, 61, 62, 1000, 50, 20, 'N'),
  ('PROVA', 'A', 2026, 'E', 4, 1601, '2026-02-10', 3, 1220, 2026, 'E', 4, 61, 0, 1000, 50, 0, 'N'),
  ('PROVA', 'A', 2026, 'E', 5, 1601, '2026-02-10', 2, 1220, 2026, 'E', 5, 0, 0, 0, 0, 0, 'N');
INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_integr, sc_numrata, sc_datsca, sc_importo,
  sc_tippaga, sc_darave, sc_flsaldato) VALUES
  ('PROVA', 1601, 2026, 'E', 1, 'N', 1, '2026-03-31', 700, 2, 'D', 'N'),
  ('PROVA', 1601, 2026, 'E', 1, 'N', 2, '2026-04-30', 520, 2, 'D', 'S');

-- Stored commissions: E 2 as the document says (matured), E 3 with another amount, E 4 likewise but paid.
INSERT INTO provvig (codditt, pv_tipork, pv_anno, pv_serie, pv_numdoc, pv_codage, pv_impopv, pv_provv, pv_datdoc, pv_conto,
  pv_totfatt, pv_codpaga, pv_origine, pv_tippaga, pv_impvpag, pv_impvmat) VALUES
  ('PROVA', 'A', 2026, 'E', 2, 61, 1000, 50, '2026-02-10', 1601, 1220, 3, 'M', 3, 0, 50),
  ('PROVA', 'A', 2026, 'E', 3, 61, 1000, 40, '2026-02-10', 1601, 1220, 3, 'M', 3, 0, 0),
  ('PROVA', 'A', 2026, 'E', 3, 62, 1000, 20, '2026-02-10', 1601, 1220, 3, 'M', 3, 0, 0),
  ('PROVA', 'A', 2026, 'E', 4, 61, 1000, 40, '2026-02-10', 1601, 1220, 3, 'M', 3, 40, 0);
