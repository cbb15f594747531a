-- MIDETRA-Miner-Ext.mdb: explanations of privileges.
CREATE TABLE EX_KURS_Privilegienerläuterung (Berechtigung TEXT(100) NOT NULL, Erläuterung MEMO, Bemerkung TEXT(255));
INSERT INTO EX_KURS_Privilegienerläuterung VALUES ('FIBU_BUCHEN', 'Buchungen in der Finanzbuchhaltung erfassen', NULL);
INSERT INTO EX_KURS_Privilegienerläuterung VALUES ('FIBU_FREIGABE', 'Buchungen freigeben (Vier-Augen-Prinzip)', 'kritisch');
INSERT INTO EX_KURS_Privilegienerläuterung VALUES ('KRED_GENEHMIGEN', 'Kreditanträge genehmigen', 'kritisch');
