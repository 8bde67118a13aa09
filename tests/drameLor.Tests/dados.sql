-- Test data for the stand-in database: the company, two document types, suppliers, and one company
-- account per bank file (BIC), each with its documents of January 2026.
DROP TABLE IF EXISTS isi_CF_SEPA;
DELETE FROM doccccab; DELETE FROM Fornec; DELETE FROM Contas; DELETE FROM Bancos; DELETE FROM Balcoes;
DELETE FROM Empresa; DELETE FROM Tpdoc;
INSERT INTO Empresa VALUES ('Drâmelor, Lda.', 'Rua da Sé, 1', '1100-001 Lisboa', 'PT', '500000000');
INSERT INTO Tpdoc VALUES ('PAG', 7, 5, 1, 1), ('FAT', 1, 1, 1, 1);
INSERT INTO Fornec VALUES
 ('F001', 'Café & Companhia, Lda.', 'PT50000700000000000000001', '000700000000000000001', 'CGDIPTPL', '501000001', 'Rua Um', 'Porto', '4000-001', 'PT', 'f1@exemplo.pt', '220000001'),
 ('F002', 'Fábrica São João de Deus, Serralharia e Metalomecânica, S.A.', 'PT50000700000000000000002', '000700000000000000002', 'BESCPTPL', '501000002', 'Avenida Dois', 'Braga', '4700-002', 'PT', 'f2@exemplo.pt', '253000002'),
 ('F009', 'Sem Banco', '', '', '', '501000009', 'Rua Nove', 'Faro', '8000-009', 'PT', '', '');
INSERT INTO Bancos VALUES ('01', 'BES', 'BESCPTPL'), ('02', 'CGD', 'CGDIPTPL'), ('03', 'TOTTA', 'TOTAPTPL'), ('04', 'BCP', 'BCOMPTPL'), ('05', 'OUTRO', 'OUTRPTPL');
INSERT INTO Balcoes VALUES ('01', '001', 'Sede BES'), ('02', '001', 'Sede CGD'), ('03', '001', 'Sede Totta'), ('04', '001', 'Sede BCP'), ('05', '001', 'Sede Outro');
INSERT INTO Contas VALUES
 ('01', '001', '100', 'PT50000100000000000000100', 'BESCPTPL', 'ORG-BES'),
 ('02', '001', '200', 'PT50000200000000000000200', 'CGDIPTPL', 'ORG-CGD'),
 ('03', '001', '300', 'PT50000300000000000000300', 'TOTAPTPL', 'ORG-TOTTA'),
 ('04', '001', '400', 'PT50000400000000000000400', 'BCOMPTPL', 'ORG-BCP'),
 ('05', '001', '500', 'PT50000500000000000000500', 'OUTRPTPL', 'ORG-OUTRO');
INSERT INTO doccccab (TpDoc, NumDoc, SeriePgt, Ano, Terceiro, TpTerc, NVias, Data, DtValor, VlRegul, BncEmp, AgebEmp, CnbnEmp) VALUES
 ('PAG', 1, 'A', 2026, 'F001', 1, 1, '2026-01-10', '2026-02-10', 100.50, '01', '001', '100'),
 ('PAG', 2, 'A', 2026, 'F002', 1, 1, '2026-01-11', '2026-02-11', 200.25, '01', '001', '100'),
 ('PAG', 3, 'A', 2026, 'F001', 1, 1, '2026-01-12', '2026-02-12', 300, '02', '001', '200'),
 ('PAG', 4, 'A', 2026, 'F002', 1, 1, '2026-01-13', '2026-02-13', 400, '02', '001', '200'),
 ('PAG', 5, 'A', 2026, 'F001', 1, 1, '2026-01-14', '2026-02-14', 500, '03', '001', '300'),
 ('PAG', 6, 'A', 2026, 'F002', 1, 1, '2026-01-15', '2026-02-15', 600, '04', '001', '400'),
 ('PAG', 7, 'A', 2026, 'F001', 1, 1, '2026-01-16', '2026-02-16', 700, '05', '001', '500'),
 ('PAG', 8, 'A', 2026, 'F009', 1, 1, '2026-03-01', '2026-04-01', 800, '01', '001', '100');
