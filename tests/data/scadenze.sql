-- Due dates of payment code 2 (PostingTests): invoices A 21 and A 22 of series S of 31 January 2026 for
-- customer 1002, A 21 unpaid and A 22 with 1100 of its 1220 already paid, and the numbering of series S.
INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_tipobf, tm_conto, tm_datdoc, tm_codpaga,
  tm_totdoc, tm_pagato, tm_codiva_1, tm_imponib_1, tm_imposta_1, tm_ccontr_1, tm_impcont_1, tm_dtcomiva, tm_flcont) VALUES
  ('PROVA', 'A', 2026, 'S', 21, 1, 1002, '2026-01-31', 2, 1220, 0, 22, 1000, 220, 1, 1000, '2026-01-31', 'N'),
  ('PROVA', 'A', 2026, 'S', 22, 1, 1002, '2026-01-31', 2, 1220, 1100, 22, 1000, 220, 1, 1000, '2026-01-31', 'N');
INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog, tb_numtregiva, tb_numnregiva) VALUES
  ('PROVA', 'A', 'S', 2026, 22, 'V', 1);
