-- The document database of JalveVan, for PostgreSQL: the tables the program reads and writes,
-- its three stored procedures and the reference rows its code lookups need.
CREATE SCHEMA dbo;
SET search_path TO dbo;

-- Text compared the way SQL Server's default collation does, without regard to case.
CREATE COLLATION ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false);

CREATE TABLE partner (
    nrpar00 integer PRIMARY KEY,
    nrparad varchar(20), nradr00 integer, validto date, saldiert boolean NOT NULL DEFAULT false,
    cdvig00 varchar(10), cdvsa00 integer, azepl00 integer, savrs00 varchar(10), cdbal00 varchar(10),
    idmsg00 varchar(10), bkpar00 varchar(255),
    txadz011 varchar(255), txadz021 varchar(255), txadz031 varchar(255), txadz041 varchar(255),
    txadz051 varchar(255), txadz061 varchar(255), txadz071 varchar(255),
    txadz012 varchar(255), txadz022 varchar(255), txadz032 varchar(255), txadz042 varchar(255),
    txadz052 varchar(255), txadz062 varchar(255), txadz072 varchar(255),
    beban011 varchar(150), beban21 varchar(150), beban012 varchar(150), beban022 varchar(150),
    tsmut00 varchar(26), vdmuter varchar(20)
);

CREATE TABLE etparn (
    nrpar00 integer PRIMARY KEY,
    beberal varchar(255), dmgeb00 date, dmgebjj integer, nrsex00 integer, sarec00 integer,
    nrabe00 integer, nrvrn00 integer, dmtodjj integer, begeb00 varchar(255), bebgo00 varchar(255),
    nrzvs00 integer, nrgst00 integer, nrabd00 integer, nrber01 integer, nrber02 integer,
    nrerw00 integer, cdahv00 varchar(20), nrbvg00 integer, cdipa00 varchar(10),
    cdmuter varchar(20), tsmut00 varchar(26), dmerf00 varchar(10)
);

CREATE TABLE etparu (
    nrpar00 integer PRIMARY KEY,
    dmgrd00 date, dmgrdjj integer, cdnog01 varchar(6), sarec00 integer, nrvrn00 integer,
    dmafljj integer, cdipa00 varchar(10), cdswi00 varchar(11), nrsic00 integer,
    cdmuter varchar(20), tsmut00 varchar(26), dmerf00 varchar(10)
);

CREATE TABLE edoka_etpar0 (
    nrpar00 integer PRIMARY KEY,
    nrbeu01 integer, nrdom00 integer, nrnat01 integer, nrnat02 integer, cdpaw00 varchar(1),
    nrspa00 integer, sarec00 integer, bkpar00 varchar(255), bkparsq varchar(255), cdparsq varchar(255),
    nrvrn00 integer, dmpareo varchar(30), nrerf00 integer, nrafg00 integer, nrrst00 integer,
    nrgsr00 integer, nrbon00 integer, nrbbg00 integer, cddomkt varchar(10), nrdomri integer,
    nrdomge integer, sawbg00 varchar(10), nrbee00 integer, saint00 varchar(10), saktrna integer,
    cdmuter varchar(20), tsmut00 varchar(26), dmerf00 varchar(10)
);

CREATE TABLE partner_hauptadresse (
    nrpar00 integer PRIMARY KEY,
    cdpaw00 varchar(1), benam01 varchar(255), benam02 varchar(255), benam03 varchar(255),
    bennm01 varchar(255), bennm02 varchar(255), bennmz1 varchar(255), betrznn varchar(255),
    bevnm01 varchar(255), bevnm02 varchar(255), bevnm03 varchar(255), bevnm04 varchar(255),
    beban01 varchar(150), beban02 varchar(150), nrfog01 integer, nrttv00 integer, nrttz00 integer,
    bestr00 varchar(255), nrhau00 varchar(6), cdplz00 varchar(10), beortpt varchar(255),
    beortzs varchar(255), bewei00 varchar(255), nrlnd00 integer, sarec00 integer,
    cdmuter varchar(20), tsmut00 varchar(26), dmerf00 varchar(10)
);

CREATE TABLE edoka_etbez0 (
    nrbez00 numeric(10) PRIMARY KEY,
    nrpar00 integer, nrbeu01 integer, nrbeo00 integer, nrvrn00 integer, sarec00 integer,
    cdmuter varchar(20), tsmut00 varchar(26), dmerf00 varchar(10)
);

CREATE TABLE edoka_etmia0_data (
    nrpar00 integer PRIMARY KEY,
    nrvrn00 integer, cdidf00 varchar(20), nrspa00 integer, bkmia00 varchar(255), nrbti00 integer,
    nrtel00 varchar(30), nrtfx00 varchar(30), sabeu00 varchar(1), beeml00 varchar(255), sarec00 integer,
    cdmuter varchar(20), tsmut00 varchar(26), dmerf00 varchar(10)
);

CREATE TABLE etmia0 (
    nrpar00 integer PRIMARY KEY
);

CREATE TABLE edoka_etvip0_data (
    nrpar00 integer PRIMARY KEY,
    nrvrn00 integer, nrvip00 integer, sarec00 integer,
    cdmuter varchar(20), tsmut00 varchar(26), dsmut00 varchar(26)
);

CREATE TABLE avq_pnrmapping (
    adressid varchar(255),
    nrpar00 integer,
    PRIMARY KEY (adressid, nrpar00)
);

CREATE TABLE vv (
    nrvvg00 numeric(10) PRIMARY KEY,
    nevvg00 varchar(16), navvg00 varchar(16), nrprd00 integer, beprdlg varchar(35),
    txrbk00 varchar(35), sarec00 integer, nrpar00 integer, validto date
);

-- The UID of each partner, written by sp_partneruid.
CREATE TABLE partneruid (
    nrpar00 integer PRIMARY KEY,
    uid varchar(255)
);

-- Lookups
CREATE TABLE av_partner_mapping (
    element varchar(50) COLLATE ci,
    wert1 varchar(50),
    wert2 varchar(50)
);
CREATE TABLE etxsex (avcode varchar(10), nrsex00 integer);
CREATE TABLE etxttv (nrttv00 integer, bettv00 varchar(50), sarec00 integer);
CREATE TABLE etxttz (nrttz00 integer, bettz00 varchar(50), sarec00 integer);
CREATE TABLE etxttn (nrttn00 integer, bettn00 varchar(50), sarec00 integer);
-- Country codes and their numbers, read by sp_privetec04_get_nationalitaet.
CREATE TABLE etxlnd (cdlnd00 varchar(3) PRIMARY KEY, nrlnd00 integer);
-- The address a branch holds mail at, by the branch's partner number.
CREATE TABLE edex_bl_blpartner (nrpar00 integer PRIMARY KEY, nradr00 integer);

-- Closes a partner.
CREATE PROCEDURE sp_saldierter_partner(nrpar00 integer)
LANGUAGE sql AS $$
    UPDATE dbo.partner SET saldiert = true WHERE partner.nrpar00 = sp_saldierter_partner.nrpar00;
$$;

-- Turns a country code into the country's number.
CREATE PROCEDURE sp_privetec04_get_nationalitaet(code varchar, INOUT land varchar)
LANGUAGE sql AS $$
    SELECT nrlnd00::varchar FROM dbo.etxlnd WHERE cdlnd00 = upper(code);
$$;

-- Stores the partner's UID.
CREATE PROCEDURE sp_partneruid(nrpar00 integer, uid varchar)
LANGUAGE sql AS $$
    INSERT INTO dbo.partneruid VALUES (nrpar00, uid)
    ON CONFLICT (nrpar00) DO UPDATE SET uid = EXCLUDED.uid;
$$;

-- Reference rows
INSERT INTO av_partner_mapping VALUES
    ('cardone2SAREC00', 'A', '2'), ('cardone2SAREC00', 'S', '7'),
    ('cardone2saldiert', 'A', '0'), ('cardone2saldiert', 'S', '1'),
    ('cardone2CDVIG00', 'POST', 'P'), ('cardone2CDVIG00', 'BANKLAGERND', 'B'),
    ('cardone2CDBAL00', 'true', 'Y'), ('cardone2CDBAL00', 'false', 'N'),
    ('cardone2SAVRS00', 'true', 'Y'), ('cardone2SAVRS00', 'false', 'N');
INSERT INTO etxsex VALUES ('M', 1), ('F', 2);
INSERT INTO etxttv VALUES (1, 'Dr.', 2), (2, 'Prof.', 2);
INSERT INTO etxttz VALUES (1, 'von', 2);
INSERT INTO etxttn VALUES (1, 'sen.', 2);
INSERT INTO etxlnd VALUES ('CH', 756), ('LI', 438), ('DE', 276), ('AT', 40), ('FR', 250), ('IT', 380);
