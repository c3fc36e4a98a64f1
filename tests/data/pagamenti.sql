-- Payment codes: 1 cash (counterpart 10), 2 bank receipts (RiBa) at 30/60/90 days end of month with the
-- VAT on the first instalment, 3 bank transfer at 30 days.
INSERT INTO tabpaga (codditt, tb_codpaga, tb_tippaga, tb_concassp) VALUES ('PROVA', 1, 1, 10);
INSERT INTO tabpaga (codditt, tb_codpaga, tb_tippaga, tb_numrate, tb_ggprima, tb_ggrate, tb_fimese, tb_ivaprima)
    VALUES ('PROVA', 2, 2, 3, 30, 30, 'S', 'S');
INSERT INTO tabpaga (codditt, tb_codpaga, tb_tippaga, tb_ggprima) VALUES ('PROVA', 3, 3, 30);
