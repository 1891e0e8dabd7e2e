-- Stand-in for the two SQL Server databases (integration and production), in PostgreSQL:
-- both get these tables and procedures. The procedures are functions of the same name; an
-- output parameter comes back as the column of its name.

CREATE SCHEMA dbo;

CREATE TABLE office_vorlage (
    office_vorlagenr int PRIMARY KEY,
    anwendungnr int,
    dokversion varchar(50)
);

CREATE TABLE office_vorlage_datei (
    office_vorlage_dateinr int PRIMARY KEY,
    office_vorlagenr int,
    datei bytea,
    aktiv boolean,
    freigegeben boolean,
    fragabe_am timestamp,
    freigabe_durch int,
    uebernahme_produktion timestamp,
    mutierer int,
    mutiert_am timestamp,
    dateiname varchar(255)
);

-- Schedule state: the interval in ms, the next run date, a pending express user, and whether
-- a handed-out express request still waits for its run.
CREATE TABLE uebernahme_status (
    intervall int NOT NULL,
    naechster_lauf timestamp NOT NULL,
    express_user varchar(100) NOT NULL,
    express_lauf boolean NOT NULL DEFAULT false
);
INSERT INTO uebernahme_status VALUES (60000, localtimestamp(0), '');

CREATE TABLE uebernahme_journal (
    id serial PRIMARY KEY,
    datum timestamp NOT NULL DEFAULT localtimestamp,
    laufjournal text,
    uebernahmejournal text
);

-- Mail outbox in place of Database Mail: typ 1 summary, 2 transfer.
CREATE TABLE mail_ausgang (
    id serial PRIMARY KEY,
    datum timestamp NOT NULL DEFAULT localtimestamp,
    typ int NOT NULL,
    anzahl int,
    inhalt text
);

CREATE FUNCTION dbo.sp_vorlagenuebernahme(fnkt int, param1 text, param2 text, param3 text, param4 text, INOUT result text)
LANGUAGE plpgsql AS $$
BEGIN
    CASE fnkt
    WHEN 1 THEN
        SELECT intervall INTO result FROM uebernahme_status;
    WHEN 2 THEN
        SELECT CASE WHEN naechster_lauf <= localtimestamp OR express_lauf THEN 'True' ELSE 'False' END INTO result FROM uebernahme_status;
        UPDATE uebernahme_status SET express_lauf = false;
    WHEN 3 THEN
        UPDATE uebernahme_status
        SET naechster_lauf = naechster_lauf + (floor(extract(epoch FROM localtimestamp - naechster_lauf) / 86400) + 1) * interval '1 day'
        WHERE naechster_lauf <= localtimestamp;
    WHEN 4 THEN
        INSERT INTO uebernahme_journal (laufjournal, uebernahmejournal) VALUES (param1, param2);
    WHEN 6, 7 THEN
        INSERT INTO mail_ausgang (typ, anzahl, inhalt) VALUES (fnkt - 5, param1::int, param2) RETURNING id::text INTO result;
    WHEN 20 THEN
        SELECT express_user INTO result FROM uebernahme_status FOR UPDATE;
        UPDATE uebernahme_status SET express_user = '', express_lauf = express_lauf OR result <> '';
    WHEN 21 THEN
        UPDATE office_vorlage SET dokversion = param2 WHERE office_vorlagenr = param1::int;
    ELSE
        NULL;
    END CASE;
END $$;

-- Fnkt 2: the active files that changed since their last transfer.
CREATE FUNCTION dbo.sp_office_vorlage_datei(fnkt int)
RETURNS TABLE (dateinr int, nr int, dokversion varchar)
LANGUAGE sql AS $$
    SELECT d.office_vorlage_dateinr, d.office_vorlagenr, v.dokversion
    FROM office_vorlage_datei d LEFT JOIN office_vorlage v ON v.office_vorlagenr = d.office_vorlagenr
    WHERE fnkt = 2 AND d.aktiv AND (d.uebernahme_produktion IS NULL OR d.mutiert_am > d.uebernahme_produktion)
    ORDER BY d.office_vorlage_dateinr
$$;
