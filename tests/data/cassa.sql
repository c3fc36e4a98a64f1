-- Cash register NEGOZIO: closings of 5 and 20 February and 10 March 2026, one cash movement each,
-- posted with registrations 100, 101 and 102.
INSERT INTO chiucassa (codditt, mc_codrepc, mc_datapertura, mc_datchiusura) VALUES
  ('PROVA', 'NEGOZIO', '2026-02-05', '2026-02-05'),
  ('PROVA', 'NEGOZIO', '2026-02-20', '2026-02-20'),
  ('PROVA', 'NEGOZIO', '2026-03-10', '2026-03-10');
INSERT INTO movcassa (codditt, mv_codrepc, mv_datmov, mv_progr, mv_importo, mv_datreg, mv_numreg) VALUES
  ('PROVA', 'NEGOZIO', '2026-02-05 10:00', 1, 122, '2026-02-05', 100),
  ('PROVA', 'NEGOZIO', '2026-02-20 11:00', 1, 61, '2026-02-20', 101),
  ('PROVA', 'NEGOZIO', '2026-03-10 12:00', 1, 244, '2026-03-10', 102);
INSERT INTO prinot (codditt, pn_datreg, pn_numreg, pn_riga, pn_conto, pn_darave, pn_importo) VALUES
  ('PROVA', '2026-02-05', 100, 1, 5003, 'D', 122), ('PROVA', '2026-02-05', 100, 2, 4001, 'A', 122),
  ('PROVA', '2026-02-20', 101, 1, 5003, 'D', 61), ('PROVA', '2026-02-20', 101, 2, 4001, 'A', 61),
  ('PROVA', '2026-03-10', 102, 1, 5003, 'D', 244), ('PROVA', '2026-03-10', 102, 2, 4001, 'A', 244);
INSERT INTO moviva (codditt, mi_datreg, mi_numreg, mi_riga, mi_codiva, mi_imponib, mi_importo) VALUES
  ('PROVA', '2026-02-05', 100, 1, 22, 100, 22), ('PROVA', '2026-03-10', 102, 1, 22, 200, 44);
INSERT INTO scaden (codditt, sc_conto, sc_annpar, sc_alfpar, sc_numpar, sc_integr, sc_numrata, sc_importo, sc_datreg, sc_numreg) VALUES
  ('PROVA', 1001, 2026, 'C', 101, 'N', 1, 61, '2026-02-20', 101), ('PROVA', 1001, 2026, 'C', 102, 'N', 1, 244, '2026-03-10', 102);
