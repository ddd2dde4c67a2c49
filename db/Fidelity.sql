-- The fidelity database: tables, views, function and stored procedures that the library uses.
-- Every ID that the library leaves empty holds -1, so there are no foreign keys.

-- Row version: 8 bytes from one database-wide sequence, new on every insert and update
CREATE SEQUENCE RowVersion;

CREATE FUNCTION SetTimeStampCol() RETURNS trigger
LANGUAGE plpgsql AS $$
BEGIN
	NEW.TimeStampCol := int8send(nextval('RowVersion'));
	RETURN NEW;
END $$;

CREATE TABLE PuntoVendita (
	IDPV serial PRIMARY KEY,
	Codice varchar(20) NOT NULL UNIQUE,
	Descrizione varchar(100) NOT NULL DEFAULT '',
	FLSede smallint NOT NULL DEFAULT 0
);

CREATE TABLE Utente (
	IDUtente integer PRIMARY KEY,
	CodLingua smallint NOT NULL DEFAULT 0
);

-- Descriptions of the codes of each group, in each language
CREATE TABLE InfoComuneDescrizione (
	CodLingua smallint NOT NULL,
	IDInfoComune integer NOT NULL,
	Codice integer NOT NULL,
	Descrizione varchar(100) NOT NULL,
	PRIMARY KEY (CodLingua, IDInfoComune, Codice)
);

CREATE FUNCTION dbo.ufnGetLocDescrInfoComune(CodLingua integer, IDInfoComune integer, Codice integer, CodLinguaDefault integer DEFAULT 0) RETURNS varchar
LANGUAGE sql STABLE AS $$
	SELECT Descrizione FROM InfoComuneDescrizione d
	WHERE d.IDInfoComune = $2 AND d.Codice = $3 AND d.CodLingua IN ($1, $4)
	ORDER BY d.CodLingua = $1 DESC LIMIT 1
$$;

CREATE TABLE CategoriaTessereFidelity (
	IDCategoriaTessFid serial PRIMARY KEY,
	Codice varchar(20) NOT NULL UNIQUE,
	Descrizione varchar(100) NOT NULL DEFAULT ''
);

CREATE TABLE CircuitoTessereFidelity (
	IDCircuitoTessFid serial PRIMARY KEY,
	Codice varchar(20) NOT NULL UNIQUE,
	Descrizione varchar(100) NOT NULL DEFAULT '',
	Nota varchar(500) NOT NULL DEFAULT '',
	TimeStampCol bytea
);

CREATE TABLE ClienteFidelity (
	IDClienteFid serial PRIMARY KEY,
	Codice integer NOT NULL UNIQUE,
	Nome varchar(50) NOT NULL,
	Cognome varchar(50) NOT NULL,
	Indirizzo varchar(100) NOT NULL,
	Citta varchar(50) NOT NULL,
	Prov varchar(5) NOT NULL,
	CAP varchar(10) NOT NULL,
	DataNascita timestamp(3) NOT NULL,
	CittaNascita varchar(50) NOT NULL,
	CodSesso smallint NOT NULL,
	CodProfessione smallint NOT NULL,
	CodLivelloIstruzione smallint NOT NULL,
	CodStatoCivile smallint NOT NULL,
	CodTitolo smallint NOT NULL,
	Telefono1 varchar(30) NOT NULL,
	Telefono2 varchar(30) NOT NULL,
	TelMobile varchar(30) NOT NULL,
	IndirizzoEMail varchar(100) NOT NULL,
	Nota varchar(500) NOT NULL,
	TimeStampCol bytea
);

CREATE TABLE ClienteFidelity_Consensi (
	IDConsensoClienteFid bigserial PRIMARY KEY,
	IDClienteFid integer NOT NULL,
	IDConsensoFid integer NOT NULL,
	FLConsenso smallint NOT NULL,
	Data timestamp(3) NOT NULL,
	TimeStampCol bytea,
	UNIQUE (IDClienteFid, IDConsensoFid)
);

-- IDClienteFid is held encrypted with the pass phrase
CREATE TABLE TesseraFidelity (
	IDTessFid serial PRIMARY KEY,
	Codice varchar(20) NOT NULL UNIQUE,
	IDCategoriaTessFid integer NOT NULL,
	IDCircuitoTessFid integer NOT NULL,
	CodStato smallint NOT NULL,
	IDClienteFid bytea,
	IDPV integer NOT NULL,
	IDTessFidMadre integer NOT NULL,
	DataEmissione timestamp(3) NOT NULL,
	DataPrimaSpesa timestamp(3) NOT NULL,
	DataUltimaSpesa timestamp(3) NOT NULL,
	DataCreazione timestamp(3) NOT NULL,
	DataScadenza timestamp(3) NOT NULL,
	FLModificato smallint NOT NULL,
	Nota varchar(500) NOT NULL,
	TimeStampCol bytea
);

CREATE TABLE RaccoltaFidelity (
	IDRaccoltaFid serial PRIMARY KEY,
	Codice varchar(20) NOT NULL,
	Descrizione varchar(100) NOT NULL,
	DataInizio timestamp(3) NOT NULL,
	DataFine timestamp(3) NOT NULL,
	DataFineRitiroPremi timestamp(3) NOT NULL,
	Nota varchar(500) NOT NULL,
	PrioritaCasse smallint NOT NULL,
	TimeStampCol bytea
);

-- a collection may have no code (RaccolteFid.CheckItem with CodRequired False): the codes given are unique
CREATE UNIQUE INDEX UQ_RaccoltaFidelity_Codice ON RaccoltaFidelity (Codice) WHERE Codice <> '';

CREATE TABLE AccumulatoreFidelity (
	IDAccumulatoreFid serial PRIMARY KEY,
	IDRaccoltaFid integer NOT NULL,
	Codice varchar(20) NOT NULL UNIQUE,
	Descrizione varchar(100) NOT NULL,
	ValorePuntiRifat numeric(18, 4) NOT NULL,
	FLSaldoCasse smallint NOT NULL,
	TimeStampCol bytea
);

CREATE TABLE TesseraFidelity_Movimenti (
	IDTessFidMov bigserial PRIMARY KEY,
	IDTessFid integer NOT NULL,
	IDAccumulatoreFid integer NOT NULL,
	CodTipo smallint NOT NULL,
	CodStato smallint NOT NULL,
	CodContatoreSaldo smallint NOT NULL,
	IDPVExec integer NOT NULL,
	IDPVDest integer NOT NULL,
	Data timestamp(3) NOT NULL,
	IDScontrino bigint NOT NULL,
	NumRigaScontrino integer NOT NULL,
	IDArtPremio integer NOT NULL,
	Valore numeric(18, 4) NOT NULL,
	Nota varchar(500) NOT NULL,
	IDTessFidMovRitiro bigint NOT NULL DEFAULT -1,
	FLEsportato smallint NOT NULL DEFAULT 0,
	TimeStampCol bytea
);

CREATE TABLE ArticoloPremioFidelity (
	IDArtPremio serial PRIMARY KEY,
	Codice varchar(20) NOT NULL UNIQUE,
	Descrizione varchar(100) NOT NULL
);

CREATE TABLE PrenotazioneArtFidelity (
	IDTessFid integer NOT NULL,
	IDAccumulatoreFid integer NOT NULL,
	IDArtPremio integer NOT NULL,
	FLRitirata smallint NOT NULL DEFAULT 0,
	Qta integer NOT NULL,
	Valore integer NOT NULL,
	PRIMARY KEY (IDTessFid, IDAccumulatoreFid, IDArtPremio, FLRitirata)
);

CREATE TRIGGER TimeStampCol BEFORE INSERT OR UPDATE ON CircuitoTessereFidelity FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();
CREATE TRIGGER TimeStampCol BEFORE INSERT OR UPDATE ON ClienteFidelity FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();
CREATE TRIGGER TimeStampCol BEFORE INSERT OR UPDATE ON ClienteFidelity_Consensi FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();
CREATE TRIGGER TimeStampCol BEFORE INSERT OR UPDATE ON TesseraFidelity FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();
CREATE TRIGGER TimeStampCol BEFORE INSERT OR UPDATE ON RaccoltaFidelity FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();
CREATE TRIGGER TimeStampCol BEFORE INSERT OR UPDATE ON AccumulatoreFidelity FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();
CREATE TRIGGER TimeStampCol BEFORE INSERT OR UPDATE ON TesseraFidelity_Movimenti FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();

-- Views

-- The card with its category, circuit, point of sale and mother card; no customer columns
CREATE VIEW viewTesseraFidelity AS
SELECT t.*,
	cat.Codice AS CodCatTessFid, cat.Descrizione AS DescrCatTessFid,
	cir.Codice AS CodCircuitoTessFid, cir.Descrizione AS DescrCircuitoTessFid,
	pv.Codice AS CodPV, pv.Descrizione AS DescrPV,
	madre.Codice AS CodTessFidMadre
FROM TesseraFidelity t
LEFT JOIN CategoriaTessereFidelity cat ON cat.IDCategoriaTessFid = t.IDCategoriaTessFid
LEFT JOIN CircuitoTessereFidelity cir ON cir.IDCircuitoTessFid = t.IDCircuitoTessFid
LEFT JOIN PuntoVendita pv ON pv.IDPV = t.IDPV
LEFT JOIN TesseraFidelity madre ON madre.IDTessFid = t.IDTessFidMadre;

CREATE VIEW viewClienteFidelity AS
SELECT c.*, dbo.ufnGetLocDescrInfoComune(0, 23, c.CodTitolo) AS DescrTitolo
FROM ClienteFidelity c;

CREATE VIEW viewClienteFidelity_Consensi AS
SELECT * FROM ClienteFidelity_Consensi;

CREATE VIEW viewRaccoltaFidelity AS
SELECT * FROM RaccoltaFidelity;

CREATE VIEW viewAccumulatoreFidelity AS
SELECT * FROM AccumulatoreFidelity;

CREATE VIEW viewTesseraFidelity_Movimenti AS
SELECT * FROM TesseraFidelity_Movimenti;

CREATE VIEW viewPrenotazioniArtFidelity AS
SELECT p.IDTessFid, p.IDAccumulatoreFid, p.IDArtPremio, p.FLRitirata, p.Qta, p.Valore,
	t.Codice AS TessFidCod, a.FLSaldoCasse, a.IDRaccoltaFid,
	r.Codice AS RaccoltaFidCod, r.Descrizione AS RaccoltaFidDescr, r.DataFineRitiroPremi AS RaccoltaFidDataFineRitiroPremi,
	art.Codice AS ArtPremioCod, art.Descrizione AS ArtPremioDescr
FROM PrenotazioneArtFidelity p
LEFT JOIN TesseraFidelity t ON t.IDTessFid = p.IDTessFid
LEFT JOIN AccumulatoreFidelity a ON a.IDAccumulatoreFid = p.IDAccumulatoreFid
LEFT JOIN RaccoltaFidelity r ON r.IDRaccoltaFid = a.IDRaccoltaFid
LEFT JOIN ArticoloPremioFidelity art ON art.IDArtPremio = p.IDArtPremio;

-- Each card's balance on each accumulator: the sum of its movements. Reliable while the card is active.
CREATE VIEW viewAccumulatoreFidelity_Saldo AS
SELECT m.IDTessFid, t.IDClienteFid, t.IDPV AS IDPVTessFid, m.IDAccumulatoreFid, a.FLSaldoCasse,
	a.IDRaccoltaFid, r.DataInizio AS DataInizioRaccoltaFid, r.DataFineRitiroPremi AS DataFineRitiroPremiRaccoltaFid,
	r.PrioritaCasse AS PrioritaCasseRaccoltaFid,
	CAST(CASE WHEN t.CodStato = 1 THEN 1 ELSE 0 END AS smallint) AS FLAttendibile,
	SUM(m.Valore) AS Saldo
FROM TesseraFidelity_Movimenti m
JOIN TesseraFidelity t ON t.IDTessFid = m.IDTessFid
LEFT JOIN AccumulatoreFidelity a ON a.IDAccumulatoreFid = m.IDAccumulatoreFid
LEFT JOIN RaccoltaFidelity r ON r.IDRaccoltaFid = a.IDRaccoltaFid
GROUP BY m.IDTessFid, t.IDClienteFid, t.IDPV, t.CodStato, m.IDAccumulatoreFid, a.FLSaldoCasse, a.IDRaccoltaFid,
	r.DataInizio, r.DataFineRitiroPremi, r.PrioritaCasse;

-- Stored procedures. Updates and deletes compare TimeStampCol with the one sent and fail when
-- it differs or the row is gone; inserts and updates return the new TimeStampCol.

CREATE FUNCTION RowChanged(TableName text, ID bigint) RETURNS void
LANGUAGE plpgsql AS $$
BEGIN
	RAISE EXCEPTION 'Row % of % was changed or deleted by another user.', ID, TableName;
END $$;

CREATE FUNCTION uspInsTesseraFidelity(Codice varchar, IDCategoriaTessFid integer, IDCircuitoTessFid integer, CodStato smallint,
	IDClienteFid integer, IDPV integer, IDTessFidMadre integer, DataEmissione timestamp, DataPrimaSpesa timestamp,
	DataUltimaSpesa timestamp, DataCreazione timestamp, DataScadenza timestamp, FLModificato smallint, Nota varchar,
	PassPhrase varchar, INOUT TimeStampCol bytea, INOUT IDTessFid integer)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	INSERT INTO TesseraFidelity (Codice, IDCategoriaTessFid, IDCircuitoTessFid, CodStato, IDClienteFid, IDPV, IDTessFidMadre,
		DataEmissione, DataPrimaSpesa, DataUltimaSpesa, DataCreazione, DataScadenza, FLModificato, Nota)
	VALUES (Codice, IDCategoriaTessFid, IDCircuitoTessFid, CodStato, ENCRYPTBYPASSPHRASE(PassPhrase, IDClienteFid::text), IDPV, IDTessFidMadre,
		DataEmissione, DataPrimaSpesa, DataUltimaSpesa, DataCreazione, DataScadenza, FLModificato, Nota)
	RETURNING TesseraFidelity.TimeStampCol, TesseraFidelity.IDTessFid INTO TimeStampCol, IDTessFid;
END $$;

CREATE FUNCTION uspUpdTesseraFidelity(IDTessFid integer, Codice varchar, IDCategoriaTessFid integer, IDCircuitoTessFid integer,
	CodStato smallint, IDClienteFid integer, IDPV integer, IDTessFidMadre integer, DataEmissione timestamp, DataPrimaSpesa timestamp,
	DataUltimaSpesa timestamp, DataCreazione timestamp, DataScadenza timestamp, FLModificato smallint, Nota varchar,
	PassPhrase varchar, OriginalTimeStampCol bytea, INOUT TimeStampCol bytea)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	UPDATE TesseraFidelity t SET Codice = Codice, IDCategoriaTessFid = IDCategoriaTessFid, IDCircuitoTessFid = IDCircuitoTessFid,
		CodStato = CodStato, IDClienteFid = ENCRYPTBYPASSPHRASE(PassPhrase, IDClienteFid::text), IDPV = IDPV, IDTessFidMadre = IDTessFidMadre,
		DataEmissione = DataEmissione, DataPrimaSpesa = DataPrimaSpesa, DataUltimaSpesa = DataUltimaSpesa, DataCreazione = DataCreazione,
		DataScadenza = DataScadenza, FLModificato = FLModificato, Nota = Nota
	WHERE t.IDTessFid = IDTessFid AND t.TimeStampCol = OriginalTimeStampCol
	RETURNING t.TimeStampCol INTO TimeStampCol;
	IF NOT FOUND THEN PERFORM RowChanged('TesseraFidelity', IDTessFid); END IF;
END $$;

-- NumTessere active cards with no customer, from ProgIniziale: the code is PrefCostante and the
-- number zero-padded to LenghtCodTess characters, the last one an EAN-13 check digit when asked
CREATE FUNCTION uspGeneraTessereFidelity(IDPV integer, IDCircuitoTessFid integer, IDCategoriaTessFid integer, ProgIniziale integer,
	NumTessere integer, LenghtCodTess integer, PrefCostante varchar, FLWithCheckDigit smallint, DataCreazione timestamp,
	AnniValidita smallint, PassPhrase varchar) RETURNS void
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE
	Body text;
	Somma integer;
BEGIN
	FOR Prog IN ProgIniziale .. ProgIniziale + NumTessere - 1 LOOP
		Body := PrefCostante || lpad(Prog::text, LenghtCodTess - length(PrefCostante) - FLWithCheckDigit, '0');
		IF FLWithCheckDigit = 1 THEN
			Somma := 0;
			FOR I IN 1 .. length(Body) LOOP
				Somma := Somma + substr(Body, length(Body) - I + 1, 1)::integer * CASE WHEN I % 2 = 1 THEN 3 ELSE 1 END;
			END LOOP;
			Body := Body || ((10 - Somma % 10) % 10)::text;
		END IF;
		INSERT INTO TesseraFidelity (Codice, IDCategoriaTessFid, IDCircuitoTessFid, CodStato, IDClienteFid, IDPV, IDTessFidMadre,
			DataEmissione, DataPrimaSpesa, DataUltimaSpesa, DataCreazione, DataScadenza, FLModificato, Nota)
		VALUES (Body, IDCategoriaTessFid, IDCircuitoTessFid, 1, ENCRYPTBYPASSPHRASE(PassPhrase, '-1'), IDPV, -1,
			'19000101', '19000101', '19000101', DataCreazione, DataCreazione + make_interval(years => AnniValidita), 0, '');
	END LOOP;
END $$;

-- A customer sent with Codice -1 gets the next free code
CREATE FUNCTION uspInsClienteFidelity(Codice integer, Nome varchar, Cognome varchar, Indirizzo varchar, Citta varchar, Prov varchar,
	CAP varchar, DataNascita timestamp, CittaNascita varchar, CodSesso smallint, CodProfessione smallint, CodLivelloIstruzione smallint,
	CodStatoCivile smallint, CodTitolo smallint, Telefono1 varchar, Telefono2 varchar, TelMobile varchar, IndirizzoEMail varchar,
	Nota varchar, INOUT TimeStampCol bytea, INOUT IDClienteFid integer)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	IF Codice = -1 THEN
		SELECT COALESCE(MAX(c.Codice), 0) + 1 INTO Codice FROM ClienteFidelity c;
	END IF;
	INSERT INTO ClienteFidelity (Codice, Nome, Cognome, Indirizzo, Citta, Prov, CAP, DataNascita, CittaNascita, CodSesso, CodProfessione,
		CodLivelloIstruzione, CodStatoCivile, CodTitolo, Telefono1, Telefono2, TelMobile, IndirizzoEMail, Nota)
	VALUES (Codice, Nome, Cognome, Indirizzo, Citta, Prov, CAP, DataNascita, CittaNascita, CodSesso, CodProfessione,
		CodLivelloIstruzione, CodStatoCivile, CodTitolo, Telefono1, Telefono2, TelMobile, IndirizzoEMail, Nota)
	RETURNING ClienteFidelity.TimeStampCol, ClienteFidelity.IDClienteFid INTO TimeStampCol, IDClienteFid;
END $$;

CREATE FUNCTION uspUpdClienteFidelity(IDClienteFid integer, Nome varchar, Cognome varchar, Indirizzo varchar, Citta varchar, Prov varchar,
	CAP varchar, DataNascita timestamp, CittaNascita varchar, CodSesso smallint, CodProfessione smallint, CodLivelloIstruzione smallint,
	CodStatoCivile smallint, CodTitolo smallint, Telefono1 varchar, Telefono2 varchar, TelMobile varchar, IndirizzoEMail varchar,
	Nota varchar, OriginalTimeStampCol bytea, INOUT TimeStampCol bytea)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	UPDATE ClienteFidelity c SET Nome = Nome, Cognome = Cognome, Indirizzo = Indirizzo, Citta = Citta, Prov = Prov, CAP = CAP,
		DataNascita = DataNascita, CittaNascita = CittaNascita, CodSesso = CodSesso, CodProfessione = CodProfessione,
		CodLivelloIstruzione = CodLivelloIstruzione, CodStatoCivile = CodStatoCivile, CodTitolo = CodTitolo, Telefono1 = Telefono1,
		Telefono2 = Telefono2, TelMobile = TelMobile, IndirizzoEMail = IndirizzoEMail, Nota = Nota
	WHERE c.IDClienteFid = IDClienteFid AND c.TimeStampCol = OriginalTimeStampCol
	RETURNING c.TimeStampCol INTO TimeStampCol;
	IF NOT FOUND THEN PERFORM RowChanged('ClienteFidelity', IDClienteFid); END IF;
END $$;

CREATE FUNCTION uspDelClienteFidelity(IDClienteFid integer, TimeStampCol bytea) RETURNS void
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	DELETE FROM ClienteFidelity c WHERE c.IDClienteFid = IDClienteFid AND c.TimeStampCol = TimeStampCol;
	IF NOT FOUND THEN PERFORM RowChanged('ClienteFidelity', IDClienteFid); END IF;
END $$;

CREATE FUNCTION uspInsAccumulatoreFidelity(IDRaccoltaFid integer, Codice varchar, Descrizione varchar, ValorePuntiRifat numeric,
	FLSaldoCasse smallint, INOUT TimeStampCol bytea, INOUT IDAccumulatoreFid integer)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	INSERT INTO AccumulatoreFidelity (IDRaccoltaFid, Codice, Descrizione, ValorePuntiRifat, FLSaldoCasse)
	VALUES (IDRaccoltaFid, Codice, Descrizione, ValorePuntiRifat, FLSaldoCasse)
	RETURNING AccumulatoreFidelity.TimeStampCol, AccumulatoreFidelity.IDAccumulatoreFid INTO TimeStampCol, IDAccumulatoreFid;
END $$;

CREATE FUNCTION uspUpdAccumulatoreFidelity(IDAccumulatoreFid integer, IDRaccoltaFid integer, Codice varchar, Descrizione varchar,
	ValorePuntiRifat numeric, FLSaldoCasse smallint, OriginalTimeStampCol bytea, INOUT TimeStampCol bytea)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	UPDATE AccumulatoreFidelity a SET IDRaccoltaFid = IDRaccoltaFid, Codice = Codice, Descrizione = Descrizione,
		ValorePuntiRifat = ValorePuntiRifat, FLSaldoCasse = FLSaldoCasse
	WHERE a.IDAccumulatoreFid = IDAccumulatoreFid AND a.TimeStampCol = OriginalTimeStampCol
	RETURNING a.TimeStampCol INTO TimeStampCol;
	IF NOT FOUND THEN PERFORM RowChanged('AccumulatoreFidelity', IDAccumulatoreFid); END IF;
END $$;

CREATE FUNCTION uspDelAccumulatoreFidelity(IDAccumulatoreFid integer, TimeStampCol bytea) RETURNS void
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	DELETE FROM AccumulatoreFidelity a WHERE a.IDAccumulatoreFid = IDAccumulatoreFid AND a.TimeStampCol = TimeStampCol;
	IF NOT FOUND THEN PERFORM RowChanged('AccumulatoreFidelity', IDAccumulatoreFid); END IF;
END $$;

CREATE FUNCTION uspInsRaccoltaFidelity(Codice varchar, Descrizione varchar, DataInizio timestamp, DataFine timestamp,
	DataFineRitiroPremi timestamp, Nota varchar, PrioritaCasse smallint, INOUT TimeStampCol bytea, INOUT IDRaccoltaFid integer)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	INSERT INTO RaccoltaFidelity (Codice, Descrizione, DataInizio, DataFine, DataFineRitiroPremi, Nota, PrioritaCasse)
	VALUES (Codice, Descrizione, DataInizio, DataFine, DataFineRitiroPremi, Nota, PrioritaCasse)
	RETURNING RaccoltaFidelity.TimeStampCol, RaccoltaFidelity.IDRaccoltaFid INTO TimeStampCol, IDRaccoltaFid;
END $$;

CREATE FUNCTION uspUpdRaccoltaFidelity(IDRaccoltaFid integer, Codice varchar, Descrizione varchar, DataInizio timestamp, DataFine timestamp,
	DataFineRitiroPremi timestamp, Nota varchar, PrioritaCasse smallint, OriginalTimeStampCol bytea, INOUT TimeStampCol bytea)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	UPDATE RaccoltaFidelity r SET Codice = Codice, Descrizione = Descrizione, DataInizio = DataInizio, DataFine = DataFine,
		DataFineRitiroPremi = DataFineRitiroPremi, Nota = Nota, PrioritaCasse = PrioritaCasse
	WHERE r.IDRaccoltaFid = IDRaccoltaFid AND r.TimeStampCol = OriginalTimeStampCol
	RETURNING r.TimeStampCol INTO TimeStampCol;
	IF NOT FOUND THEN PERFORM RowChanged('RaccoltaFidelity', IDRaccoltaFid); END IF;
END $$;

CREATE FUNCTION uspDelRaccoltaFid(IDRaccoltaFid integer, TimeStampCol bytea) RETURNS void
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	DELETE FROM RaccoltaFidelity r WHERE r.IDRaccoltaFid = IDRaccoltaFid AND r.TimeStampCol = TimeStampCol;
	IF NOT FOUND THEN PERFORM RowChanged('RaccoltaFidelity', IDRaccoltaFid); END IF;
END $$;

CREATE FUNCTION uspInsClienteFidConsenso(IDClienteFid integer, IDConsensoFid integer, FLConsenso smallint, Data timestamp,
	INOUT TimeStampCol bytea, INOUT IDConsensoClienteFid bigint)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	INSERT INTO ClienteFidelity_Consensi (IDClienteFid, IDConsensoFid, FLConsenso, Data)
	VALUES (IDClienteFid, IDConsensoFid, FLConsenso, Data)
	RETURNING ClienteFidelity_Consensi.TimeStampCol, ClienteFidelity_Consensi.IDConsensoClienteFid INTO TimeStampCol, IDConsensoClienteFid;
END $$;

CREATE FUNCTION uspUpdClienteFidConsenso(IDClienteFid integer, IDConsensoFid integer, FLConsenso smallint, Data timestamp,
	OriginalTimeStampCol bytea, INOUT TimeStampCol bytea)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	UPDATE ClienteFidelity_Consensi c SET FLConsenso = FLConsenso, Data = Data
	WHERE c.IDClienteFid = IDClienteFid AND c.IDConsensoFid = IDConsensoFid AND c.TimeStampCol = OriginalTimeStampCol
	RETURNING c.TimeStampCol INTO TimeStampCol;
	IF NOT FOUND THEN PERFORM RowChanged('ClienteFidelity_Consensi', IDClienteFid); END IF;
END $$;

CREATE FUNCTION uspInsTessFidMov(IDTessFid integer, IDAccumulatoreFid integer, CodTipo smallint, CodStato smallint,
	CodContatoreSaldo smallint, IDPVExec integer, IDPVDest integer, Data timestamp, IDScontrino bigint, NumRigaScontrino integer,
	IDArtPremio integer, Valore numeric, Nota varchar, INOUT TimeStampCol bytea, INOUT IDTessFidMov bigint)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	INSERT INTO TesseraFidelity_Movimenti (IDTessFid, IDAccumulatoreFid, CodTipo, CodStato, CodContatoreSaldo, IDPVExec, IDPVDest,
		Data, IDScontrino, NumRigaScontrino, IDArtPremio, Valore, Nota)
	VALUES (IDTessFid, IDAccumulatoreFid, CodTipo, CodStato, CodContatoreSaldo, IDPVExec, IDPVDest,
		Data, IDScontrino, NumRigaScontrino, IDArtPremio, Valore, Nota)
	RETURNING TesseraFidelity_Movimenti.TimeStampCol, TesseraFidelity_Movimenti.IDTessFidMov INTO TimeStampCol, IDTessFidMov;
END $$;

CREATE FUNCTION uspUpdTessFidMov(IDTessFidMov bigint, IDTessFid integer, IDAccumulatoreFid integer, CodTipo smallint, CodStato smallint,
	CodContatoreSaldo smallint, IDPVExec integer, IDPVDest integer, Data timestamp, IDScontrino bigint, NumRigaScontrino integer,
	IDArtPremio integer, Valore numeric, Nota varchar, OriginalTimeStampCol bytea, INOUT TimeStampCol bytea)
LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
	UPDATE TesseraFidelity_Movimenti m SET IDTessFid = IDTessFid, IDAccumulatoreFid = IDAccumulatoreFid, CodTipo = CodTipo,
		CodStato = CodStato, CodContatoreSaldo = CodContatoreSaldo, IDPVExec = IDPVExec, IDPVDest = IDPVDest, Data = Data,
		IDScontrino = IDScontrino, NumRigaScontrino = NumRigaScontrino, IDArtPremio = IDArtPremio, Valore = Valore, Nota = Nota
	WHERE m.IDTessFidMov = IDTessFidMov AND m.TimeStampCol = OriginalTimeStampCol
	RETURNING m.TimeStampCol INTO TimeStampCol;
	IF NOT FOUND THEN PERFORM RowChanged('TesseraFidelity_Movimenti', IDTessFidMov); END IF;
END $$;

-- Seed: the descriptions of the card states (group 22) in language 0, and the head office
INSERT INTO InfoComuneDescrizione (CodLingua, IDInfoComune, Codice, Descrizione) VALUES
	(0, 22, 1, 'Attiva'),
	(0, 22, 2, 'Non valida');

INSERT INTO PuntoVendita (Codice, Descrizione, FLSede) VALUES ('SEDE', 'Sede', 1);
