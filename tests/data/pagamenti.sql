-- Payment codes: 1 cash (counterpart 10).
INSERT INTO tabpaga (codditt, tb_codpaga, tb_tippaga, tb_concassp) VALUES ('PROVA', 1, 1, 10);
