-- LandaRia's database: the tables, views, procedures and function that the classes call.
-- Written in PostgreSQL's dialect: the SQL Server stand-in (stubs/SqlServer) hands every statement on to
-- PostgreSQL, a stored procedure being a function with the caller's parameters in order and its output
-- parameters as INOUT. Loaded after stubs/SqlServer/compat.sql.
-- -1 is "none" for every id. Flags (FL...) are 0/1 numbers.

-- TimeStampCol stands for SQL Server's rowversion: 8 bytes from one sequence, new on every insert and update.
CREATE SEQUENCE RowVersion;

CREATE FUNCTION SetTimeStampCol() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
    NEW.TimeStampCol := int8send(nextval('RowVersion'));
    RETURN NEW;
END $$;

-- Master data of the wider program, which no class writes.
CREATE TABLE PuntoVendita (
    IDPV serial PRIMARY KEY,
    Codice text NOT NULL,
    Descrizione text NOT NULL
);

CREATE TABLE Utente (
    IDUtente serial PRIMARY KEY,
    CodLingua integer NOT NULL
);

CREATE TABLE ConsensoFidelity (
    IDConsensoFid serial PRIMARY KEY,
    Descrizione text NOT NULL
);

-- Descriptions by language; table 22 holds the states of the cards.
CREATE TABLE InfoComune (
    CodLingua integer NOT NULL,
    CodTabella integer NOT NULL,
    Codice integer NOT NULL,
    Descrizione text NOT NULL,
    PRIMARY KEY (CodLingua, CodTabella, Codice)
);

INSERT INTO InfoComune (CodLingua, CodTabella, Codice, Descrizione) VALUES
    (0, 22, 1, 'Attiva'), (0, 22, 2, 'Comportamento anomalo'), (0, 22, 3, 'Smarrimento'),
    (0, 22, 4, 'Sostituzione'), (0, 22, 99, 'Non attiva');

-- The description in the language asked for, else in language 0.
CREATE FUNCTION dbo.ufnGetLocDescrInfoComune(p_CodLingua integer, p_CodTabella integer, p_Codice integer, p_Riservato integer DEFAULT 0)
    RETURNS text LANGUAGE sql STABLE AS $$
    SELECT Descrizione FROM InfoComune
    WHERE CodLingua IN (p_CodLingua, 0) AND CodTabella = p_CodTabella AND Codice = p_Codice
    ORDER BY CodLingua = p_CodLingua DESC LIMIT 1 $$;

-- Customers
CREATE TABLE ClienteFidelity (
    IDClienteFid serial PRIMARY KEY,
    Codice integer NOT NULL,
    Nome text,
    Cognome text,
    Indirizzo text,
    Citta text,
    Prov text,
    CAP text,
    DataNascita date NOT NULL DEFAULT '1900-01-01',
    CittaNascita text,
    CodSesso smallint NOT NULL,
    CodProfessione smallint NOT NULL,
    CodLivelloIstruzione smallint NOT NULL,
    CodStatoCivile smallint NOT NULL,
    CodTitolo smallint NOT NULL,
    Telefono1 text,
    Telefono2 text,
    TelMobile text,
    IndirizzoEMail text,
    Nota text,
    DataInserimento timestamp(3) NOT NULL DEFAULT now(),
    DataModifica timestamp(3) NOT NULL DEFAULT now(),
    TimeStampCol bytea
);

CREATE TRIGGER ClienteFidelity_TimeStampCol BEFORE INSERT OR UPDATE ON ClienteFidelity
    FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();

-- The descriptions of the codes, in the order of ClientiFid's enums.
CREATE VIEW viewClienteFidelity AS
SELECT ClienteFidelity.*,
    (ARRAY['Maschio', 'Femmina'])[CodSesso] AS DescrSesso,
    (ARRAY['Non dichiarata', 'Casalinga', 'Impiegato', 'Operaio', 'Pensionato', 'Imprenditore', 'Dirigente',
           'Commercialista', 'Autonomo', 'Professionista', 'Insegnante', 'Studente', 'Altro'])[CodProfessione] AS DescrProfessione,
    (ARRAY['Non dichiarato', 'Elementare/Media', 'Media superiore', 'Laurea'])[CodLivelloIstruzione] AS DescrLivelloIstruzione,
    (ARRAY['Non dichiarato', 'Nubile/Celibe', 'Sposato', 'Convivente', 'Separato/Divorziato', 'Vedovo'])[CodStatoCivile] AS DescrStatoCivile,
    (ARRAY['Sig.', 'Sig.ra', 'Sig.na', 'Dott.', 'Avv.'])[CodTitolo] AS DescrTitolo
FROM ClienteFidelity;

CREATE FUNCTION uspInsClienteFidelity(p_Codice integer, p_Nome text, p_Cognome text, p_Indirizzo text, p_Citta text,
    p_Prov text, p_CAP text, p_DataNascita date, p_CittaNascita text, p_CodSesso smallint, p_CodProfessione smallint,
    p_CodLivelloIstruzione smallint, p_CodStatoCivile smallint, p_CodTitolo smallint, p_Telefono1 text, p_Telefono2 text,
    p_TelMobile text, p_IndirizzoEMail text, p_Nota text, INOUT TimeStampCol bytea, INOUT IDClienteFid integer)
    LANGUAGE sql AS $$
    INSERT INTO ClienteFidelity (Codice, Nome, Cognome, Indirizzo, Citta, Prov, CAP, DataNascita, CittaNascita, CodSesso,
        CodProfessione, CodLivelloIstruzione, CodStatoCivile, CodTitolo, Telefono1, Telefono2, TelMobile, IndirizzoEMail, Nota)
    VALUES (p_Codice, p_Nome, p_Cognome, p_Indirizzo, p_Citta, p_Prov, p_CAP, p_DataNascita, p_CittaNascita, p_CodSesso,
        p_CodProfessione, p_CodLivelloIstruzione, p_CodStatoCivile, p_CodTitolo, p_Telefono1, p_Telefono2, p_TelMobile,
        p_IndirizzoEMail, p_Nota)
    RETURNING TimeStampCol, IDClienteFid $$;

CREATE FUNCTION uspUpdClienteFidelity(p_IDClienteFid integer, p_Nome text, p_Cognome text, p_Indirizzo text, p_Citta text,
    p_Prov text, p_CAP text, p_DataNascita date, p_CittaNascita text, p_CodSesso smallint, p_CodProfessione smallint,
    p_CodLivelloIstruzione smallint, p_CodStatoCivile smallint, p_CodTitolo smallint, p_Telefono1 text, p_Telefono2 text,
    p_TelMobile text, p_IndirizzoEMail text, p_Nota text, p_OriginalTimeStampCol bytea, INOUT TimeStampCol bytea)
    LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    UPDATE ClienteFidelity SET Nome = p_Nome, Cognome = p_Cognome, Indirizzo = p_Indirizzo, Citta = p_Citta, Prov = p_Prov,
        CAP = p_CAP, DataNascita = p_DataNascita, CittaNascita = p_CittaNascita, CodSesso = p_CodSesso,
        CodProfessione = p_CodProfessione, CodLivelloIstruzione = p_CodLivelloIstruzione, CodStatoCivile = p_CodStatoCivile,
        CodTitolo = p_CodTitolo, Telefono1 = p_Telefono1, Telefono2 = p_Telefono2, TelMobile = p_TelMobile,
        IndirizzoEMail = p_IndirizzoEMail, Nota = p_Nota, DataModifica = now()
    WHERE IDClienteFid = p_IDClienteFid AND TimeStampCol = p_OriginalTimeStampCol
    RETURNING TimeStampCol INTO TimeStampCol;
    IF NOT FOUND THEN RAISE EXCEPTION 'ClienteFidelity %: the row was changed or deleted by another user', p_IDClienteFid; END IF;
END $$;

CREATE FUNCTION uspDelClienteFidelity(p_IDClienteFid integer, p_TimeStampCol bytea) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
    DELETE FROM ClienteFidelity WHERE IDClienteFid = p_IDClienteFid AND TimeStampCol = p_TimeStampCol;
    IF NOT FOUND THEN RAISE EXCEPTION 'ClienteFidelity %: the row was changed or deleted by another user', p_IDClienteFid; END IF;
END $$;

-- The consents of each customer
CREATE TABLE ClienteFidelity_Consensi (
    IDConsensoClienteFid bigserial PRIMARY KEY,
    IDClienteFid integer NOT NULL,
    IDConsensoFid integer NOT NULL,
    FLConsenso smallint NOT NULL,
    Data timestamp(3) NOT NULL DEFAULT '1900-01-01',
    DataInserimento timestamp(3) NOT NULL DEFAULT now(),
    DataModifica timestamp(3) NOT NULL DEFAULT now(),
    TimeStampCol bytea,
    UNIQUE (IDClienteFid, IDConsensoFid)
);

CREATE TRIGGER ClienteFidelity_Consensi_TimeStampCol BEFORE INSERT OR UPDATE ON ClienteFidelity_Consensi
    FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();

CREATE VIEW viewClienteFidelity_Consensi AS
SELECT ClienteFidelity_Consensi.*, ConsensoFidelity.Descrizione
FROM ClienteFidelity_Consensi
LEFT JOIN ConsensoFidelity ON ConsensoFidelity.IDConsensoFid = ClienteFidelity_Consensi.IDConsensoFid;

CREATE FUNCTION uspInsClienteFidConsenso(p_IDClienteFid integer, p_IDConsensoFid integer, p_FLConsenso smallint,
    p_Data timestamp, INOUT TimeStampCol bytea, INOUT IDConsensoClienteFid bigint)
    LANGUAGE sql AS $$
    INSERT INTO ClienteFidelity_Consensi (IDClienteFid, IDConsensoFid, FLConsenso, Data)
    VALUES (p_IDClienteFid, p_IDConsensoFid, p_FLConsenso, p_Data)
    RETURNING TimeStampCol, IDConsensoClienteFid $$;

CREATE FUNCTION uspUpdClienteFidConsenso(p_IDClienteFid integer, p_IDConsensoFid integer, p_FLConsenso smallint,
    p_Data timestamp, p_OriginalTimeStampCol bytea, INOUT TimeStampCol bytea)
    LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    UPDATE ClienteFidelity_Consensi SET FLConsenso = p_FLConsenso, Data = p_Data, DataModifica = now()
    WHERE IDClienteFid = p_IDClienteFid AND IDConsensoFid = p_IDConsensoFid AND TimeStampCol = p_OriginalTimeStampCol
    RETURNING TimeStampCol INTO TimeStampCol;
    IF NOT FOUND THEN RAISE EXCEPTION 'ClienteFidelity_Consensi %/%: the row was changed or deleted by another user', p_IDClienteFid, p_IDConsensoFid; END IF;
END $$;

-- Collection campaigns and their accumulators
CREATE TABLE RaccoltaFidelity (
    IDRaccoltaFid serial PRIMARY KEY,
    Codice text NOT NULL,
    Descrizione text,
    DataInizio date NOT NULL DEFAULT '1900-01-01',
    DataFine date NOT NULL DEFAULT '1900-01-01',
    DataFineRitiroPremi date NOT NULL DEFAULT '1900-01-01',
    Nota text,
    PrioritaCasse smallint NOT NULL,
    DataInserimento timestamp(3) NOT NULL DEFAULT now(),
    DataModifica timestamp(3) NOT NULL DEFAULT now(),
    TimeStampCol bytea
);

CREATE TRIGGER RaccoltaFidelity_TimeStampCol BEFORE INSERT OR UPDATE ON RaccoltaFidelity
    FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();

CREATE VIEW viewRaccoltaFidelity AS
SELECT RaccoltaFidelity.*, Codice || ' - ' || Descrizione AS FullDescr
FROM RaccoltaFidelity;

CREATE FUNCTION uspInsRaccoltaFidelity(p_Codice text, p_Descrizione text, p_DataInizio date, p_DataFine date,
    p_DataFineRitiroPremi date, p_Nota text, p_PrioritaCasse smallint, INOUT TimeStampCol bytea, INOUT IDRaccoltaFid integer)
    LANGUAGE sql AS $$
    INSERT INTO RaccoltaFidelity (Codice, Descrizione, DataInizio, DataFine, DataFineRitiroPremi, Nota, PrioritaCasse)
    VALUES (p_Codice, p_Descrizione, p_DataInizio, p_DataFine, p_DataFineRitiroPremi, p_Nota, p_PrioritaCasse)
    RETURNING TimeStampCol, IDRaccoltaFid $$;

CREATE FUNCTION uspUpdRaccoltaFidelity(p_IDRaccoltaFid integer, p_Codice text, p_Descrizione text, p_DataInizio date,
    p_DataFine date, p_DataFineRitiroPremi date, p_Nota text, p_PrioritaCasse smallint, p_Original_TimeStampCol bytea,
    INOUT TimeStampCol bytea)
    LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    UPDATE RaccoltaFidelity SET Codice = p_Codice, Descrizione = p_Descrizione, DataInizio = p_DataInizio,
        DataFine = p_DataFine, DataFineRitiroPremi = p_DataFineRitiroPremi, Nota = p_Nota,
        PrioritaCasse = p_PrioritaCasse, DataModifica = now()
    WHERE IDRaccoltaFid = p_IDRaccoltaFid AND TimeStampCol = p_Original_TimeStampCol
    RETURNING TimeStampCol INTO TimeStampCol;
    IF NOT FOUND THEN RAISE EXCEPTION 'RaccoltaFidelity %: the row was changed or deleted by another user', p_IDRaccoltaFid; END IF;
END $$;

CREATE FUNCTION uspDelRaccoltaFid(p_IDRaccoltaFid integer, p_TimeStampCol bytea) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
    DELETE FROM RaccoltaFidelity WHERE IDRaccoltaFid = p_IDRaccoltaFid AND TimeStampCol = p_TimeStampCol;
    IF NOT FOUND THEN RAISE EXCEPTION 'RaccoltaFidelity %: the row was changed or deleted by another user', p_IDRaccoltaFid; END IF;
END $$;

-- FLSaldoCasse: whether the balance goes to the tills.
CREATE TABLE AccumulatoreFidelity (
    IDAccumulatoreFid serial PRIMARY KEY,
    IDRaccoltaFid integer NOT NULL,
    Codice text NOT NULL,
    Descrizione text,
    FLSaldoCasse smallint NOT NULL
);

-- Card categories and circuits
CREATE TABLE CategoriaTessereFidelity (
    IDCategoriaTessFid serial PRIMARY KEY,
    Codice text NOT NULL,
    Descrizione text,
    Nota text
);

CREATE TABLE CircuitoTessereFidelity (
    IDCircuitoTessFid serial PRIMARY KEY,
    Codice text NOT NULL,
    Descrizione text,
    Nota text,
    TimeStampCol bytea
);

CREATE TRIGGER CircuitoTessereFidelity_TimeStampCol BEFORE INSERT OR UPDATE ON CircuitoTessereFidelity
    FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();

CREATE FUNCTION uspInsCircuitoTessFid(p_Codice text, p_Descrizione text, p_Nota text,
    INOUT TimeStampCol bytea, INOUT IDCircuitoTessFid integer)
    LANGUAGE sql AS $$
    INSERT INTO CircuitoTessereFidelity (Codice, Descrizione, Nota) VALUES (p_Codice, p_Descrizione, p_Nota)
    RETURNING TimeStampCol, IDCircuitoTessFid $$;

CREATE FUNCTION uspUpdCircuitoTessFid(p_IDCircuitoTessFid integer, p_Codice text, p_Descrizione text, p_Nota text,
    p_OriginalTimeStampCol bytea, INOUT TimeStampCol bytea)
    LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    UPDATE CircuitoTessereFidelity SET Codice = p_Codice, Descrizione = p_Descrizione, Nota = p_Nota
    WHERE IDCircuitoTessFid = p_IDCircuitoTessFid AND TimeStampCol = p_OriginalTimeStampCol
    RETURNING TimeStampCol INTO TimeStampCol;
    IF NOT FOUND THEN RAISE EXCEPTION 'CircuitoTessereFidelity %: the row was changed or deleted by another user', p_IDCircuitoTessFid; END IF;
END $$;

CREATE FUNCTION uspDelCircuitoTessFid(p_IDCircuitoTessFid integer, p_TimeStampCol bytea) RETURNS void LANGUAGE plpgsql AS $$
BEGIN
    DELETE FROM CircuitoTessereFidelity WHERE IDCircuitoTessFid = p_IDCircuitoTessFid AND TimeStampCol = p_TimeStampCol;
    IF NOT FOUND THEN RAISE EXCEPTION 'CircuitoTessereFidelity %: the row was changed or deleted by another user', p_IDCircuitoTessFid; END IF;
END $$;

-- Cards. IDClienteFid holds the customer's id (-1: none) encrypted with the passphrase of TessereFid.
CREATE TABLE TesseraFidelity (
    IDTessFid serial PRIMARY KEY,
    Codice text NOT NULL UNIQUE,
    IDCategoriaTessFid integer NOT NULL,
    IDCircuitoTessFid integer NOT NULL,
    CodStato smallint NOT NULL,
    IDClienteFid bytea NOT NULL,
    IDPV integer NOT NULL,
    IDTessFidMadre integer NOT NULL DEFAULT -1,
    DataEmissione date NOT NULL DEFAULT '1900-01-01',
    DataPrimaSpesa date NOT NULL DEFAULT '1900-01-01',
    DataUltimaSpesa date NOT NULL DEFAULT '1900-01-01',
    DataCreazione date NOT NULL DEFAULT '1900-01-01',
    DataScadenza date NOT NULL DEFAULT '1900-01-01',
    FLModificato smallint NOT NULL DEFAULT 0,
    Nota text,
    DataInserimento timestamp(3) NOT NULL DEFAULT now(),
    DataModifica timestamp(3) NOT NULL DEFAULT now(),
    TimeStampCol bytea
);

CREATE TRIGGER TesseraFidelity_TimeStampCol BEFORE INSERT OR UPDATE ON TesseraFidelity
    FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();

CREATE VIEW viewTesseraFidelity AS
SELECT TesseraFidelity.*,
    CategoriaTessereFidelity.Codice AS CodCatTessFid, CategoriaTessereFidelity.Descrizione AS DescrCatTessFid,
    CircuitoTessereFidelity.Codice AS CodCircuitoTessFid, CircuitoTessereFidelity.Descrizione AS DescrCircuitoTessFid,
    PuntoVendita.Codice AS CodPV, PuntoVendita.Descrizione AS DescrPV,
    PuntoVendita.Codice || ' - ' || PuntoVendita.Descrizione AS FullDescrPV,
    TesseraMadre.Codice AS CodTessFidMadre
FROM TesseraFidelity
LEFT JOIN CategoriaTessereFidelity ON CategoriaTessereFidelity.IDCategoriaTessFid = TesseraFidelity.IDCategoriaTessFid
LEFT JOIN CircuitoTessereFidelity ON CircuitoTessereFidelity.IDCircuitoTessFid = TesseraFidelity.IDCircuitoTessFid
LEFT JOIN PuntoVendita ON PuntoVendita.IDPV = TesseraFidelity.IDPV
LEFT JOIN TesseraFidelity AS TesseraMadre ON TesseraMadre.IDTessFid = TesseraFidelity.IDTessFidMadre;

CREATE FUNCTION uspInsTesseraFidelity(p_Codice text, p_IDCategoriaTessFid integer, p_IDCircuitoTessFid integer,
    p_CodStato smallint, p_IDClienteFid integer, p_IDPV integer, p_IDTessFidMadre integer, p_DataEmissione date,
    p_DataPrimaSpesa date, p_DataUltimaSpesa date, p_DataCreazione date, p_DataScadenza date, p_FLModificato smallint,
    p_Nota text, p_PassPhrase text, INOUT TimeStampCol bytea, INOUT IDTessFid integer)
    LANGUAGE sql AS $$
    INSERT INTO TesseraFidelity (Codice, IDCategoriaTessFid, IDCircuitoTessFid, CodStato, IDClienteFid, IDPV, IDTessFidMadre,
        DataEmissione, DataPrimaSpesa, DataUltimaSpesa, DataCreazione, DataScadenza, FLModificato, Nota)
    VALUES (p_Codice, p_IDCategoriaTessFid, p_IDCircuitoTessFid, p_CodStato, ENCRYPTBYPASSPHRASE(p_PassPhrase, p_IDClienteFid::text),
        p_IDPV, p_IDTessFidMadre, p_DataEmissione, p_DataPrimaSpesa, p_DataUltimaSpesa, p_DataCreazione, p_DataScadenza,
        p_FLModificato, p_Nota)
    RETURNING TimeStampCol, IDTessFid $$;

CREATE FUNCTION uspUpdTesseraFidelity(p_IDTessFid integer, p_Codice text, p_IDCategoriaTessFid integer,
    p_IDCircuitoTessFid integer, p_CodStato smallint, p_IDClienteFid integer, p_IDPV integer, p_IDTessFidMadre integer,
    p_DataEmissione date, p_DataPrimaSpesa date, p_DataUltimaSpesa date, p_DataCreazione date, p_DataScadenza date,
    p_FLModificato smallint, p_Nota text, p_PassPhrase text, p_OriginalTimeStampCol bytea, INOUT TimeStampCol bytea)
    LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    UPDATE TesseraFidelity SET Codice = p_Codice, IDCategoriaTessFid = p_IDCategoriaTessFid,
        IDCircuitoTessFid = p_IDCircuitoTessFid, CodStato = p_CodStato,
        IDClienteFid = ENCRYPTBYPASSPHRASE(p_PassPhrase, p_IDClienteFid::text), IDPV = p_IDPV,
        IDTessFidMadre = p_IDTessFidMadre, DataEmissione = p_DataEmissione, DataPrimaSpesa = p_DataPrimaSpesa,
        DataUltimaSpesa = p_DataUltimaSpesa, DataCreazione = p_DataCreazione, DataScadenza = p_DataScadenza,
        FLModificato = p_FLModificato, Nota = p_Nota, DataModifica = now()
    WHERE IDTessFid = p_IDTessFid AND TimeStampCol = p_OriginalTimeStampCol
    RETURNING TimeStampCol INTO TimeStampCol;
    IF NOT FOUND THEN RAISE EXCEPTION 'TesseraFidelity %: the row was changed or deleted by another user', p_IDTessFid; END IF;
END $$;

-- NumTessere new active cards without a customer, from ProgIniziale on: PrefCostante and the progressive
-- zero-padded to LenghtCodTess characters, the last being the EAN-13 check digit when FLWithCheckDigit.
CREATE FUNCTION uspGeneraTessereFidelity(p_IDPV integer, p_IDCircuitoTessFid integer, p_IDCategoriaTessFid integer,
    p_ProgIniziale integer, p_NumTessere integer, p_LenghtCodTess integer, p_PrefCostante text, p_FLWithCheckDigit smallint,
    p_DataCreazione date, p_AnniValidita integer, p_PassPhrase text) RETURNS void LANGUAGE plpgsql AS $$
DECLARE
    Codice text;
BEGIN
    FOR Progressivo IN p_ProgIniziale .. p_ProgIniziale + p_NumTessere - 1 LOOP
        Codice := p_PrefCostante || lpad(Progressivo::text, p_LenghtCodTess - length(p_PrefCostante) - p_FLWithCheckDigit, '0');
        IF p_FLWithCheckDigit = 1 THEN
            -- weights 3, 1, 3, ... from the rightmost digit
            Codice := Codice || (10 - (SELECT sum(substr(Codice, i, 1)::integer * CASE WHEN (length(Codice) - i) % 2 = 0 THEN 3 ELSE 1 END)
                                       FROM generate_series(1, length(Codice)) AS i) % 10) % 10;
        END IF;
        INSERT INTO TesseraFidelity (Codice, IDCategoriaTessFid, IDCircuitoTessFid, CodStato, IDClienteFid, IDPV,
            DataCreazione, DataScadenza)
        VALUES (Codice, p_IDCategoriaTessFid, p_IDCircuitoTessFid, 1, ENCRYPTBYPASSPHRASE(p_PassPhrase, '-1'), p_IDPV,
            p_DataCreazione, p_DataCreazione + make_interval(years => p_AnniValidita));
    END LOOP;
END $$;

-- Card movements
CREATE TABLE TesseraFidelity_Movimenti (
    IDTessFidMov bigserial PRIMARY KEY,
    IDTessFid integer NOT NULL,
    IDAccumulatoreFid integer NOT NULL,
    CodTipo smallint NOT NULL,
    CodStato smallint NOT NULL,
    CodContatoreSaldo smallint NOT NULL,
    IDPVExec integer NOT NULL,
    IDPVDest integer NOT NULL,
    Data timestamp(3) NOT NULL DEFAULT '1900-01-01',
    IDScontrino bigint NOT NULL,
    NumRigaScontrino integer NOT NULL,
    IDRitiroArtPremio integer NOT NULL,
    Valore numeric(18, 2) NOT NULL,
    Nota text,
    FLEsportato smallint NOT NULL DEFAULT 0,
    DataInserimento timestamp(3) NOT NULL DEFAULT now(),
    DataModifica timestamp(3) NOT NULL DEFAULT now(),
    TimeStampCol bytea
);

CREATE TRIGGER TesseraFidelity_Movimenti_TimeStampCol BEFORE INSERT OR UPDATE ON TesseraFidelity_Movimenti
    FOR EACH ROW EXECUTE FUNCTION SetTimeStampCol();

CREATE VIEW viewTesseraFidelity_Movimenti AS
SELECT TesseraFidelity_Movimenti.*,
    TesseraFidelity.Codice AS CodTessFid,
    AccumulatoreFidelity.Codice AS CodAccumulatoreFid, AccumulatoreFidelity.IDRaccoltaFid,
    PVExec.Codice AS CodPVExec, PVExec.Descrizione AS DescrPVExec,
    PVDest.Codice AS CodPVDest
FROM TesseraFidelity_Movimenti
LEFT JOIN TesseraFidelity ON TesseraFidelity.IDTessFid = TesseraFidelity_Movimenti.IDTessFid
LEFT JOIN AccumulatoreFidelity ON AccumulatoreFidelity.IDAccumulatoreFid = TesseraFidelity_Movimenti.IDAccumulatoreFid
LEFT JOIN PuntoVendita AS PVExec ON PVExec.IDPV = TesseraFidelity_Movimenti.IDPVExec
LEFT JOIN PuntoVendita AS PVDest ON PVDest.IDPV = TesseraFidelity_Movimenti.IDPVDest;

CREATE FUNCTION uspInsTessFidMov(p_IDTessFid integer, p_IDAccumulatoreFid integer, p_CodTipo smallint, p_CodStato smallint,
    p_CodContatoreSaldo smallint, p_IDPVExec integer, p_IDPVDest integer, p_Data timestamp, p_IDScontrino bigint,
    p_NumRigaScontrino integer, p_IDRitiroArtPremio integer, p_Valore numeric, p_Nota text,
    INOUT TimeStampCol bytea, INOUT IDTessFidMov bigint)
    LANGUAGE sql AS $$
    INSERT INTO TesseraFidelity_Movimenti (IDTessFid, IDAccumulatoreFid, CodTipo, CodStato, CodContatoreSaldo, IDPVExec,
        IDPVDest, Data, IDScontrino, NumRigaScontrino, IDRitiroArtPremio, Valore, Nota)
    VALUES (p_IDTessFid, p_IDAccumulatoreFid, p_CodTipo, p_CodStato, p_CodContatoreSaldo, p_IDPVExec, p_IDPVDest, p_Data,
        p_IDScontrino, p_NumRigaScontrino, p_IDRitiroArtPremio, p_Valore, p_Nota)
    RETURNING TimeStampCol, IDTessFidMov $$;

CREATE FUNCTION uspUpdTessFidMov(p_IDTessFidMov bigint, p_IDTessFid integer, p_IDAccumulatoreFid integer,
    p_CodTipo smallint, p_CodStato smallint, p_CodContatoreSaldo smallint, p_IDPVExec integer, p_IDPVDest integer,
    p_Data timestamp, p_IDScontrino bigint, p_NumRigaScontrino integer, p_IDRitiroArtPremio integer, p_Valore numeric,
    p_Nota text, p_OriginalTimeStampCol bytea, INOUT TimeStampCol bytea)
    LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
    UPDATE TesseraFidelity_Movimenti SET IDTessFid = p_IDTessFid, IDAccumulatoreFid = p_IDAccumulatoreFid,
        CodTipo = p_CodTipo, CodStato = p_CodStato, CodContatoreSaldo = p_CodContatoreSaldo, IDPVExec = p_IDPVExec,
        IDPVDest = p_IDPVDest, Data = p_Data, IDScontrino = p_IDScontrino, NumRigaScontrino = p_NumRigaScontrino,
        IDRitiroArtPremio = p_IDRitiroArtPremio, Valore = p_Valore, Nota = p_Nota, DataModifica = now()
    WHERE IDTessFidMov = p_IDTessFidMov AND TimeStampCol = p_OriginalTimeStampCol
    RETURNING TimeStampCol INTO TimeStampCol;
    IF NOT FOUND THEN RAISE EXCEPTION 'TesseraFidelity_Movimenti %: the row was changed or deleted by another user', p_IDTessFidMov; END IF;
END $$;

-- Each card's balance on each accumulator: the sum of its valid movements (CodStato 0).
CREATE VIEW viewAccumulatoreFidelity_Saldi AS
SELECT TesseraFidelity_Movimenti.IDTessFid, TesseraFidelity_Movimenti.IDAccumulatoreFid, TesseraFidelity.IDPV,
    AccumulatoreFidelity.IDRaccoltaFid, AccumulatoreFidelity.FLSaldoCasse,
    RaccoltaFidelity.DataInizio AS DataInizioRaccoltaFid, RaccoltaFidelity.PrioritaCasse AS PrioritaCasseRaccoltaFid,
    CAST(sum(TesseraFidelity_Movimenti.Valore) AS numeric(18, 2)) AS Saldo
FROM TesseraFidelity_Movimenti
JOIN TesseraFidelity ON TesseraFidelity.IDTessFid = TesseraFidelity_Movimenti.IDTessFid
JOIN AccumulatoreFidelity ON AccumulatoreFidelity.IDAccumulatoreFid = TesseraFidelity_Movimenti.IDAccumulatoreFid
JOIN RaccoltaFidelity ON RaccoltaFidelity.IDRaccoltaFid = AccumulatoreFidelity.IDRaccoltaFid
WHERE TesseraFidelity_Movimenti.CodStato = 0
GROUP BY TesseraFidelity_Movimenti.IDTessFid, TesseraFidelity_Movimenti.IDAccumulatoreFid, TesseraFidelity.IDPV,
    AccumulatoreFidelity.IDRaccoltaFid, AccumulatoreFidelity.FLSaldoCasse, RaccoltaFidelity.DataInizio,
    RaccoltaFidelity.PrioritaCasse;
