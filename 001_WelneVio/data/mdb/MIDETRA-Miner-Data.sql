-- MIDETRA-Miner-Data.mdb: directory of keys (SVZ) the program's statements read.
CREATE TABLE T_SVZ_T (SVZ_ID TEXT(10) NOT NULL, SVZ_DB TEXT(50) NOT NULL, SVZ_TEXT TEXT(255));
INSERT INTO T_SVZ_T VALUES ('PRI', 'FIBU_BUCHEN', 'Finanzbuchhaltung: Buchen');
INSERT INTO T_SVZ_T VALUES ('PRI', 'FIBU_LESEN', 'Finanzbuchhaltung: Lesen');
INSERT INTO T_SVZ_T VALUES ('PRI', 'FIBU_FREIGABE', 'Finanzbuchhaltung: Freigabe');
INSERT INTO T_SVZ_T VALUES ('PRI', 'KRED_ANLEGEN', 'Kredite: Anlegen');
INSERT INTO T_SVZ_T VALUES ('PRI', 'KRED_GENEHMIGEN', 'Kredite: Genehmigen');
INSERT INTO T_SVZ_T VALUES ('PRI', 'ZV_AUSFUEHREN', 'Zahlungsverkehr: Ausführen');
INSERT INTO T_SVZ_T VALUES ('KOT', 'PERS', 'Person');
INSERT INTO T_SVZ_T VALUES ('KOT', 'PROF', 'Profil');
INSERT INTO T_SVZ_T VALUES ('KOT', 'OE', 'Organisationseinheit');
INSERT INTO T_SVZ_T VALUES ('KOT', 'STEL', 'Stelle');
INSERT INTO T_SVZ_T VALUES ('MAT', 'INT', 'Interner Mitarbeiter');
INSERT INTO T_SVZ_T VALUES ('MAT', 'EXT', 'Externer Mitarbeiter');
