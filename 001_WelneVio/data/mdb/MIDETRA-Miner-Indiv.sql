-- MIDETRA-Miner-Indiv.mdb: the institute's own settings: who is responsible for a privilege.
CREATE TABLE IND_Verantwortliche (Berechtigung TEXT(100) NOT NULL, Verantwortlich TEXT(100));
INSERT INTO IND_Verantwortliche VALUES ('FIBU_FREIGABE', 'Revision');
INSERT INTO IND_Verantwortliche VALUES ('KRED_GENEHMIGEN', 'Marktfolge');
