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
