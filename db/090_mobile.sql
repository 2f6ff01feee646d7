-- The mobile app's API (Service.asmx through _WebservicesIntegradoPlan.MyClass): the devices
-- signed in, the tables of data the app asks for by element, the holidays of outside staff, and
-- the place of an activity. The users, contracts and tokens are those of 010_core.sql and
-- 030_signin.sql; the agenda that of 070_agenda.sql.

-- Devices of the app: each device (UDID) is signed in for one contract, with its push token
-- (TOKENDISPOSITIVO, for notifications), its name and kind (TIPO, as the app sends it at login)
-- and the session token (SYS_TOKEN.CLAVE) it signed in with; Logout forgets it.
CREATE TABLE MOVIL_DISPOSITIVO (
    UDID              varchar(200) NOT NULL PRIMARY KEY,
    IDCONTRATO        integer      NOT NULL REFERENCES SYS_CONTRATO (IDCONTRATO),
    TOKENDISPOSITIVO  varchar(500),
    NOMBRE            varchar(200),
    TIPO              integer,
    CLAVETOKEN        varchar(200),
    FALTA             timestamp    NOT NULL DEFAULT LOCALTIMESTAMP,
    FACT              timestamp    NOT NULL DEFAULT LOCALTIMESTAMP
);
CREATE INDEX IX_MOVIL_DISPOSITIVO_CONTRATO ON MOVIL_DISPOSITIVO (IDCONTRATO);

-- Tables of data (ObtenerDatos): the query the app gets for an element id. The query names its
-- parameters @nombre, as the app sends them (<parametro><nombre/><valor/></parametro>, as text),
-- and @idcontrato, the user's contract.
CREATE TABLE MOVIL_CONSULTA (
    IDELEMENTO   varchar(50)  NOT NULL PRIMARY KEY,
    DESCRIPCION  varchar(500),
    SQL          text         NOT NULL
);

-- Holidays of outside staff, known by their phone (written without spaces, dots, dashes or
-- brackets), from the first to the last day, and who recorded them.
CREATE TABLE VACACIONES_FORANEOS (
    ID           serial      NOT NULL PRIMARY KEY,
    TELEFONO     varchar(30) NOT NULL,
    FECHAINICIO  date        NOT NULL,
    FECHAFIN     date        NOT NULL,
    IDCONTRATO   integer,
    FALTA        timestamp   NOT NULL DEFAULT LOCALTIMESTAMP,
    CHECK (FECHAFIN >= FECHAINICIO)
);
CREATE INDEX IX_VACACIONES_FORANEOS_TELEFONO ON VACACIONES_FORANEOS (TELEFONO);

-- Where an activity takes place (crearAgenda, Detalle).
ALTER TABLE AGENDA ADD COLUMN LUGAR varchar(500);

-- Plain data ---------------------------------------------------------------------------------

INSERT INTO SYS_OPCION (CLAVE, HABILITADO, VALOR, DESCRIPCION) VALUES
    ('MOVIL_VERSION_MINIMA', true, '1.0', 'Oldest version of the mobile app that may be used (ComprobarVersion14)');

INSERT INTO MOVIL_CONSULTA (IDELEMENTO, DESCRIPCION, SQL) VALUES
    ('1033', 'Actividades pendientes del usuario',
     'SELECT v.ID AS idagenda, v.TIPO AS tipo, v.NBACTIVIDAD AS nbactividad, v.ASUNTO AS asunto, '
     || 'CAST(to_char(v.FECHA, ''YYYYMMDD'') AS integer) AS fecha, '
     || 'CASE WHEN v.HORA IS NULL THEN -1 ELSE CAST(to_char(v.HORA, ''HH24MI'') AS integer) END AS hora, '
     || 'v.NBCLIENTE AS nbcliente, v.NBPROYECTO AS nbproyecto, v.VISTO AS visto '
     || 'FROM Vw_Tarea_Trabajo_Corta v WHERE v.IDCONTRATO = @idcontrato AND v.ESTADO = 0 '
     || 'ORDER BY v.FECHA, v.HORA NULLS FIRST, v.ID');

UPDATE AGENDA SET LUGAR = 'Oficinas de Construcciones Norte' WHERE IDAGENDA = 1;
UPDATE AGENDA SET LUGAR = 'Sala de reuniones' WHERE IDAGENDA = 2;

-- The manager of the Hotel Mirador (contact 3) is on holiday next month.
INSERT INTO VACACIONES_FORANEOS (TELEFONO, FECHAINICIO, FECHAFIN, IDCONTRATO, FALTA) VALUES
    ('600000003', CAST(date_trunc('month', CURRENT_DATE) + INTERVAL '1 month' AS date),
     CAST(date_trunc('month', CURRENT_DATE) + INTERVAL '1 month' + INTERVAL '13 days' AS date), 1, LOCALTIMESTAMP);
