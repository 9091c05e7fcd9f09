-- Stand-in for SQL Server: a small demo company (groups, families, clients, suppliers, documents of each kind,
-- pending items, settlements, stock, components and sales conditions).
INSERT INTO GRUPOS (COD, DESCR) VALUES ('G1', 'Ferragens'), ('G2', 'Tintas'), ('G3', 'Madeiras');
INSERT INTO FAMILIA (COD, GRUPO, DESCR) VALUES ('F1', 'G1', 'Parafusos'), ('F2', 'G1', 'Dobradiças'),
    ('F1', 'G2', 'Tintas interiores'), ('F2', 'G2', 'Vernizes'), ('F3', 'G3', 'Pinho');
INSERT INTO CLIENTES (CODIGO, NOME) VALUES ('C001', 'Alfa Lda'), ('C002', 'Beta SA'), ('C003', 'Gama Unipessoal'), ('C004', 'Delta Lda');
INSERT INTO FORNEC (CODIGO, NOME) VALUES ('F001', 'Fornecedor Norte'), ('F002', 'Fornecedor Sul');
INSERT INTO TPDOC (CODIGO, DESCR) VALUES ('ORC', 'Orçamento'), ('ECL', 'Encomenda de cliente'), ('GR', 'Guia de remessa'),
    ('FT', 'Fatura'), ('NC', 'Nota de crédito'), ('GT', 'Guia de transporte'), ('DI', 'Documento interno'),
    ('OF', 'Orçamento de fornecedor'), ('EF', 'Encomenda a fornecedor'), ('GTF', 'Guia de transporte de fornecedor'),
    ('GE', 'Guia de entrada'), ('VFT', 'Fatura de fornecedor'), ('VNC', 'Nota de crédito de fornecedor'),
    ('II', 'Inventário inicial'), ('PE', 'Entrada de produção'), ('OP', 'Ordem de produção'), ('PC', 'Consumo de produção'),
    ('TR', 'Transferência'), ('GTS', 'Guia de transporte interna'), ('OE', 'Outras entradas'), ('OS', 'Outras saídas'),
    ('RE', 'Recibo'), ('PG', 'Pagamento');
INSERT INTO DOCGCCAB (TPDOC, SERIE, NNUMDOC, ANO, DATA, TERCEIRO, NCONTRIB, SECTOR, AREAG, TPTERC, TPOPER, NATCONTA, SINALCT, NVIAS, TPFSTC, VNUMDOC, MBORI) VALUES
    ('ORC', 'A', 1, 2026, '2026-01-05 00:00:00', 'C001', '500100200', 'S1', 1, 2, 2, 0, 0, 1, 0, '', 'Balcão'),
    ('ORC', 'A', 2, 2026, '2026-01-25 00:00:00', 'C002', '500300400', 'S2', 1, 2, 2, 0, 0, 1, 0, '', ''),
    ('ECL', 'A', 1, 2026, '2026-01-10 00:00:00', 'C001', '500100200', 'S1', 2, 2, 2, 0, 0, 1, 0, '', 'Balcão'),
    ('ECL', 'A', 2, 2026, '2026-02-01 00:00:00', 'C002', '500300400', 'S2', 2, 2, 2, 0, 0, 1, 0, '', 'Web'),
    ('ECL', 'A', 3, 2026, '2026-02-05 00:00:00', 'C002', '500300400', 'S1', 2, 2, 2, 0, 0, -1, 0, '', ''),
    ('GR', 'A', 1, 2026, '2026-01-15 00:00:00', 'C001', '500100200', 'S1', 4, 2, 2, 2, 0, 1, 0, '', 'Armazém'),
    ('GR', 'A', 2, 2026, '2026-01-16 00:00:00', 'C002', '500300400', 'S2', 4, 2, 2, 2, 0, -1, 0, '', ''),
    ('FT', 'A', 1, 2026, '2026-01-20 00:00:00', 'C001', '500100200', 'S1', 4, 2, 2, 1, 1, 1, 0, '', 'Faturação'),
    ('FT', 'A', 2, 2026, '2026-03-02 00:00:00', 'C002', '500300400', 'S2', 4, 2, 2, 1, 1, 1, 0, '', ''),
    ('NC', 'A', 1, 2026, '2026-02-10 00:00:00', 'C001', '500100200', 'S1', 4, 2, 2, 1, 2, 1, 0, '', 'Devolução'),
    ('GT', 'A', 1, 2026, '2026-02-15 00:00:00', 'C003', '500500600', 'S2', 3, 2, 2, 0, 0, 1, 0, '', ''),
    ('DI', 'A', 1, 2026, '2026-02-20 00:00:00', 'C003', '500500600', 'S1', 0, 2, 2, 0, 0, 1, 0, '', ''),
    ('DI', 'A', 2, 2027, '2027-03-01 00:00:00', 'C001', '500100200', 'S1', 0, 2, 2, 0, 0, 1, 0, '', ''),
    ('OF', 'A', 1, 2026, '2026-01-03 00:00:00', 'F001', '509000111', 'S1', 1, 1, 1, 0, 0, 1, 0, '', ''),
    ('OF', 'A', 2, 2026, '2026-01-04 00:00:00', 'F002', '509000222', 'S2', 1, 1, 1, 0, 0, 1, 1, '', ''),
    ('EF', 'A', 1, 2026, '2026-01-06 00:00:00', 'F001', '509000111', 'S1', 2, 1, 1, 0, 0, 1, 0, '', ''),
    ('EF', 'A', 2, 2026, '2026-02-03 00:00:00', 'F002', '509000222', 'S2', 2, 1, 1, 0, 0, 1, 0, '', ''),
    ('GTF', 'A', 1, 2026, '2026-01-07 00:00:00', 'F001', '509000111', 'S1', 3, 1, 1, 0, 0, 1, 0, '', ''),
    ('GE', 'A', 1, 2026, '2026-01-08 00:00:00', 'F001', '509000111', 'S1', 4, 1, 1, 2, 0, 1, 0, 'GRN-77', ''),
    ('VFT', 'A', 1, 2026, '2026-01-09 00:00:00', 'F001', '509000111', 'S1', 4, 1, 1, 1, 2, 1, 0, 'FN 2026/15', ''),
    ('VFT', 'A', 2, 2026, '2026-02-12 00:00:00', 'F002', '509000222', 'S2', 4, 1, 1, 1, 2, 1, 0, 'FS-88', ''),
    ('VNC', 'A', 1, 2026, '2026-02-14 00:00:00', 'F001', '509000111', 'S1', 4, 1, 1, 1, 1, 1, 0, 'NCF 3', ''),
    ('II', 'A', 1, 2026, '2026-01-01 00:00:00', '', '', 'S1', 4, 3, 3, 0, 0, 1, 0, '', ''),
    ('PE', 'A', 1, 2026, '2026-02-01 00:00:00', '', '', 'S1', 4, 3, 1, 5, 0, 1, 0, '', ''),
    ('OP', 'A', 1, 2026, '2026-02-20 00:00:00', '', '', 'S2', 2, 3, 1, 0, 0, 1, 0, '', ''),
    ('PC', 'A', 1, 2026, '2026-02-01 00:00:00', '', '', 'S1', 4, 3, 2, 5, 0, 1, 0, '', ''),
    ('TR', 'A', 1, 2026, '2026-02-05 00:00:00', '', '', 'S1', 4, 4, 4, 8, 0, 1, 0, '', ''),
    ('GTS', 'A', 1, 2026, '2026-02-06 00:00:00', '', '', 'S2', 3, 4, 2, 0, 0, 1, 0, '', ''),
    ('OE', 'A', 1, 2026, '2026-02-08 00:00:00', '', '', 'S1', 4, 3, 3, 7, 0, 1, 1, '', ''),
    ('OS', 'A', 1, 2026, '2026-02-09 00:00:00', '', '', 'S2', 4, 3, 3, 7, 0, 1, 2, '', '');
INSERT INTO TERCVDI (TPDOC, SERIE, ANO, NUMDOC, NOME) VALUES ('ORC', 'A', 2026, 1, 'Alfa, Lda'), ('ORC', 'A', 2026, 2, 'Beta, SA'),
    ('ECL', 'A', 2026, 1, 'Alfa, Lda'), ('ECL', 'A', 2026, 2, 'Beta, SA'), ('ECL', 'A', 2026, 3, 'Beta, SA'),
    ('GR', 'A', 2026, 1, 'Alfa, Lda'), ('GR', 'A', 2026, 2, 'Beta, SA'), ('FT', 'A', 2026, 1, 'Alfa, Lda'),
    ('FT', 'A', 2026, 2, 'Beta, SA'), ('NC', 'A', 2026, 1, 'Alfa, Lda'), ('GT', 'A', 2026, 1, 'Gama'),
    ('DI', 'A', 2026, 1, 'Gama'), ('DI', 'A', 2027, 2, 'Alfa, Lda'), ('OF', 'A', 2026, 1, 'Norte'), ('OF', 'A', 2026, 2, 'Sul'),
    ('EF', 'A', 2026, 1, 'Norte'), ('EF', 'A', 2026, 2, 'Sul'), ('GTF', 'A', 2026, 1, 'Norte'), ('GE', 'A', 2026, 1, 'Norte'),
    ('VFT', 'A', 2026, 1, 'Norte'), ('VFT', 'A', 2026, 2, 'Sul'), ('VNC', 'A', 2026, 1, 'Norte');
INSERT INTO DOCGCLIN (TPDOCUM, SERIE, NNUMDOC, ANO, NUMLINHA, ARTIGO, DESCR, QUANT, QTDRES, QTDORIG, PRUNIT, DESCONTO, VALOR, ORDOC, ORSERIE, ORNUM, ORANO) VALUES
    ('ORC', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 10, 0, 10, 2, 0, 20, '', '', 0, 0),
    ('ORC', 'A', 2, 2026, 1, 'B100', 'Tinta branca 5L', 5, 0, 5, 12, 0, 60, '', '', 0, 0),
    ('ECL', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 10, 4, 10, 2, 0, 20, 'ORC', 'A', 1, 2026),
    ('ECL', 'A', 1, 2026, 2, 'A200', 'Dobradiça inox', 5, 0, 5, 8, 10, 36, '', '', 0, 0),
    ('ECL', 'A', 2, 2026, 1, 'A100', 'Parafuso 4x40', 4, 1, 4, 2, 0, 8, '', '', 0, 0),
    ('ECL', 'A', 3, 2026, 1, 'A100', 'Parafuso 4x40', 3, 0, 3, 2, 0, 6, '', '', 0, 0),
    ('GR', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 10, 0, 10, 2, 0, 20, 'ECL', 'A', 1, 2026),
    ('GR', 'A', 1, 2026, 2, 'A200', 'Dobradiça inox', 5, 0, 5, 8, 10, 0, 'ECL', 'A', 1, 2026),
    ('GR', 'A', 2, 2026, 1, 'A100', 'Parafuso 4x40', 1, 0, 1, 2, 0, 2, '', '', 0, 0),
    ('FT', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 10, 0, 10, 2, 0, 20, 'GR', 'A', 1, 2026),
    ('FT', 'A', 1, 2026, 2, 'A200', 'Dobradiça inox', 5, 0, 5, 8, 10, 36, 'GR', 'A', 1, 2026),
    ('FT', 'A', 1, 2026, 3, 'B100', 'Tinta branca 5L', 3, 0, 3, 12.5, 6.67, 35, '', '', 0, 0),
    ('FT', 'A', 2, 2026, 1, 'B100', 'Tinta branca 5L', 2, 0, 2, 12.5, 0, 25, '', '', 0, 0),
    ('FT', 'A', 2, 2026, 2, 'B200', 'Verniz mate 1L', 0, 0, 0, 9, 0, 0, '', '', 0, 0),
    ('NC', 'A', 1, 2026, 1, 'A200', 'Dobradiça inox', 1, 0, 1, 6.5, 0, 6.5, 'FT', 'A', 1, 2026),
    ('GT', 'A', 1, 2026, 1, 'B200', 'Verniz mate 1L', 6, 0, 6, 5, 0, 30, '', '', 0, 0),
    ('DI', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 2, 0, 2, 0, 0, 0, '', '', 0, 0),
    ('DI', 'A', 2, 2027, 1, 'A100', 'Parafuso 4x40', 1, 0, 1, 2, 0, 2, 'GR', 'A', 1, 2026),
    ('OF', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 100, 0, 100, 1, 0, 100, '', '', 0, 0),
    ('OF', 'A', 2, 2026, 1, 'A100', 'Parafuso 4x40', 50, 0, 50, 1.1, 0, 55, '', '', 0, 0),
    ('EF', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 100, 0, 100, 1, 5, 95, 'OF', 'A', 1, 2026),
    ('EF', 'A', 2, 2026, 1, 'B100', 'Tinta branca 5L', 20, 0, 20, 6, 0, 120, '', '', 0, 0),
    ('GTF', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 100, 0, 100, 0, 0, 0, 'EF', 'A', 1, 2026),
    ('GE', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 100, 0, 100, 1, 5, 95, 'EF', 'A', 1, 2026),
    ('VFT', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 100, 0, 100, 1, 5, 95, 'GE', 'A', 1, 2026),
    ('VFT', 'A', 1, 2026, 2, 'A200', 'Dobradiça inox', 10, 0, 10, 6, 0, 60, '', '', 0, 0),
    ('VFT', 'A', 2, 2026, 1, 'B100', 'Tinta branca 5L', 20, 0, 20, 6, 0, 120, '', '', 0, 0),
    ('VNC', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 5, 0, 5, 0.95, 0, 4.75, 'VFT', 'A', 1, 2026);
INSERT INTO DOCGCLIN (TPDOCUM, SERIE, NNUMDOC, ANO, NUMLINHA, ARTIGO, DESCR, QUANT, MOVSTC) VALUES
    ('II', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 50, 1), ('II', 'A', 1, 2026, 2, 'A200', 'Dobradiça inox', 20, 1),
    ('II', 'A', 1, 2026, 3, 'B100', 'Tinta branca 5L', 10, 1), ('PE', 'A', 1, 2026, 1, 'K1', 'Kit montagem', 5, 1),
    ('OP', 'A', 1, 2026, 1, 'K1', 'Kit montagem', 2, 1), ('PC', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 20, 1),
    ('PC', 'A', 1, 2026, 2, 'A200', 'Dobradiça inox', 10, 1), ('TR', 'A', 1, 2026, 1, 'A100', 'Parafuso 4x40', 10, 1),
    ('TR', 'A', 1, 2026, 2, 'A100', 'Parafuso 4x40', 10, 0), ('GTS', 'A', 1, 2026, 1, 'B100', 'Tinta branca 5L', 4, 1),
    ('OE', 'A', 1, 2026, 1, 'B200', 'Verniz mate 1L', 3, 1), ('OS', 'A', 1, 2026, 1, 'B200', 'Verniz mate 1L', 1, 1);
INSERT INTO CARTEIRA (CODIGO, DESCRI) VALUES ('CC', 'Conta corrente'), ('LT', 'Letras'), ('CH', 'Cheques');
INSERT INTO PENDENTE (TERCEIRO, TPTERC, TPCNT, DEBCRED, VLPENDE) VALUES ('C001', 2, 'CC', 1, 91), ('C001', 2, 'CC', 2, 6.5),
    ('C001', 2, 'LT', 1, 100), ('C001', 2, 'CH', 1, 0), ('C002', 2, 'CC', 1, 25), ('F001', 1, 'CC', 2, 60);
INSERT INTO DOCCCCAB (TPDOC, SERIE, NNUMDOC, ANO, DATA, TERCEIRO, VALOR) VALUES ('RE', 'A', 1, 2026, '2026-02-15 00:00:00', 'C001', 84.5),
    ('RE', 'A', 2, 2026, '2026-03-10 00:00:00', 'C002', 25), ('PG', 'A', 1, 2026, '2026-02-20 00:00:00', 'F001', 95);
INSERT INTO DOCCCLIN (TPDOCL, SERIEL, NUMDOCL, ANOL, TIPOD, SERIED, NUMD, ANO, VLPAGO) VALUES ('RE', 'A', 1, 2026, 'FT', 'A', 1, 2026, 91),
    ('RE', 'A', 1, 2026, 'NC', 'A', 1, 2026, -6.5), ('RE', 'A', 2, 2026, 'FT', 'A', 2, 2026, 25), ('PG', 'A', 1, 2026, 'VFT', 'A', 1, 2026, 95);
INSERT INTO ARTIGOS (CODIGO, NOME, STDISP) VALUES ('A100', 'Parafuso 4x40', 55), ('A200', 'Dobradiça inox', 14),
    ('B100', 'Tinta branca 5L', 10), ('B200', 'Verniz mate 1L', 0), ('K1', 'Kit montagem', 5), ('K2', 'Kit duplo', NULL);
INSERT INTO ARTARM (ARTIGO, ARMAZEM, EXISTENC, STRESENC, ARMENCCL, ARMENCFO) VALUES ('A100', 1, 40, 4, 6, 10),
    ('A100', 2, 15, 0, 0, 0), ('A200', 1, 14, 2, 2, 5), ('B100', 1, 10, 0, 1, 0);
INSERT INTO OPERAFAC (ARTIGO, OPERACAO, FACTOR, QUANTIDA, TIMPUTAC, CUSTOTEO, SEQ) VALUES ('K1', 'MONT', 'A100', 4, 0.5, 0.4, 1),
    ('K1', 'MONT', 'A200', 2, 0.5, 1.6, 2), ('K1', 'EMB', 'X999', 1, 0.1, 0.2, 3), ('K2', 'MONT', 'A100', 8, 1, 0.8, 1);
INSERT INTO U_VELVOVO_CONDVND (ENTVIGOR, GRUPO, FAMILIA, A, B, C, D) VALUES ('2026-01-01 00:00:00', 'G1', 'F1', '10+5', '5', '', ''),
    ('2026-01-01 00:00:00', 'G1', 'F2', '12', '', '', ''), ('2026-01-01 00:00:00', 'G2', 'F1', '8', '4', '2', ''),
    ('2026-06-01 00:00:00', 'G1', 'F1', '15', '', '', '');
INSERT INTO U_VELVOVO_CONDVNDCLI (CLIENTE, GRUPO, FAMILIA, LETRA, PERC) VALUES ('C001', 'G1', 'F1', 'A', '2'),
    ('C001', 'G2', 'F1', 'B', '3+1'), ('C002', 'G1', 'F2', '', '5');
