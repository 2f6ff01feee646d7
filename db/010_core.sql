-- Core of the program: words, options, visibilities, users and their contracts, the log, the
-- audit trail, the credentials by URL and the database updates. Read and written by
-- _Apunte.cComunArea, cAuditoria, cUpd/cScript and src/cCredencial.vb.

-- Words (cComunArea.GetWord): the text of a key in a language. A key missing here is shown as
-- it is, so Spanish needs rows only where the key is not itself the text.
CREATE TABLE SYS_PALABRA (
    CLAVE   varchar(1000) NOT NULL,
    IDIOMA  varchar(10)   NOT NULL,
    TEXTO   text          NOT NULL,
    PRIMARY KEY (CLAVE, IDIOMA)
);

-- Options (Habilitado, Get_ConfigValue2*, GetOpcionValue): on or off, and a value. The
-- appSettings of web.config replace the options of the same name.
CREATE TABLE SYS_OPCION (
    CLAVE        varchar(100) NOT NULL PRIMARY KEY,
    HABILITADO   boolean      NOT NULL DEFAULT true,
    VALOR        text,
    DESCRIPCION  varchar(500)
);

-- Visibilities (EsVisible) of elements of the interface: for one contract, or for all
-- (IDCONTRATO null). An element without a row is shown.
CREATE TABLE SYS_VISIBILIDAD (
    ID          serial       NOT NULL PRIMARY KEY,
    CLAVE       varchar(100) NOT NULL,
    IDCONTRATO  integer,
    VISIBLE     boolean      NOT NULL DEFAULT true,
    UNIQUE (CLAVE, IDCONTRATO)
);

-- Users: a person (DNI), the alias and password they sign in with, their language and culture.
CREATE TABLE SYS_USUARIO (
    DNI        varchar(20)  NOT NULL PRIMARY KEY,
    ALIAS      varchar(50)  NOT NULL UNIQUE,
    PASSWORD   varchar(200) NOT NULL,
    NOMBRE     varchar(100) NOT NULL,
    APELLIDOS  varchar(200),
    EMAIL      varchar(200),
    IDIOMA     varchar(10)  NOT NULL DEFAULT 'es',
    CULTURA    varchar(10)  NOT NULL DEFAULT 'es-ES',
    ACTIVO     boolean      NOT NULL DEFAULT true
);

-- Contracts: the user's place in the program (BuscarDatosGenerales_*, MiContratoId). A person's
-- current contract is the active one not ended (FECHABAJA), the most recent first.
CREATE TABLE SYS_CONTRATO (
    IDCONTRATO          integer     NOT NULL PRIMARY KEY,
    DNI                 varchar(20) NOT NULL REFERENCES SYS_USUARIO (DNI),
    IDEMPRESA           varchar(20),
    FECHAALTA           date        NOT NULL DEFAULT CURRENT_DATE,
    FECHABAJA           date,
    SUPERADMINISTRADOR  boolean     NOT NULL DEFAULT false,
    ACTIVO              boolean     NOT NULL DEFAULT true
);

-- The log (cComunArea.Log): TRAZA, ERROR, LOGIN, LOGINERR, ...
CREATE TABLE SYS_LOG (
    ID          bigserial    NOT NULL PRIMARY KEY,
    FECHA       timestamp    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    TIPO        varchar(30)  NOT NULL,
    TEXTO       text         NOT NULL,
    ORIGEN      varchar(500),
    USUARIO     varchar(100),
    IDCONTRATO  integer
);
CREATE INDEX IX_SYS_LOG_FECHA ON SYS_LOG (FECHA);

-- The audit trail (cAuditoria), written while option CONFIG_AUDITORIA is on.
CREATE TABLE SYS_AUDITORIA (
    ID          bigserial    NOT NULL PRIMARY KEY,
    FECHA       timestamp    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    IDCONTRATO  integer,
    ACCION      varchar(50)  NOT NULL,
    TIPOOBJETO  varchar(50)  NOT NULL,
    OBJETO      varchar(200),
    FORMULARIO  varchar(200),
    IDREGISTRO  varchar(100),
    DETALLE     text
);

-- Credentials by URL (src/cCredencial.vb): the encrypted URL per contract, with its time.
CREATE TABLE SYS_CREDENCIAL (
    ID        varchar(2000) NOT NULL,
    CONTRATO  integer       NOT NULL,
    FECHA     timestamp     NOT NULL,
    PRIMARY KEY (ID, CONTRATO)
);

-- Database updates (cUpd, cScript): the version of the database, the scripts and their runs.
CREATE TABLE SYS_VERSION (
    CLAVE          varchar(50) NOT NULL PRIMARY KEY,
    VERSION        bigint      NOT NULL,
    FCOMPROBACION  timestamp
);

CREATE TABLE SYS_UPD_SCRIPT (
    NOMBRE       varchar(100) NOT NULL PRIMARY KEY,
    DESCRIPCION  varchar(500),
    FVERSION     bigint       NOT NULL,
    OPCIONAL     boolean      NOT NULL DEFAULT false,
    DATAMODEL    integer      NOT NULL DEFAULT 0,
    SQL          text         NOT NULL
);

CREATE TABLE SYS_UPD_EJECUCION (
    ID      serial       NOT NULL PRIMARY KEY,
    NOMBRE  varchar(100) NOT NULL,
    FECHA   timestamp    NOT NULL DEFAULT CURRENT_TIMESTAMP,
    OK      boolean      NOT NULL,
    ERROR   text
);

-- Plain data ---------------------------------------------------------------------------------

-- One administrator (alias admin, password admin), with one contract. The DNI is numeric: some
-- callers compare DNIs as numbers.
INSERT INTO SYS_USUARIO (DNI, ALIAS, PASSWORD, NOMBRE, APELLIDOS, EMAIL, IDIOMA, CULTURA)
VALUES ('10000001', 'admin', 'admin', 'Administrador', 'del Sistema', 'admin@localhost', 'es', 'es-ES');

INSERT INTO SYS_CONTRATO (IDCONTRATO, DNI, IDEMPRESA, FECHAALTA, SUPERADMINISTRADOR)
VALUES (1, '10000001', '1', DATE '2024-01-01', true);

INSERT INTO SYS_OPCION (CLAVE, HABILITADO, VALOR, DESCRIPCION) VALUES
    ('CONFIG_IDIOMA',                 true,  'es',    'Language of the words when the user has none'),
    ('CONFIG_CULTURA',                true,  'es-ES', 'Dates and numbers in the culture of the user'),
    ('CONFIG_AUDITORIA',              true,  NULL,    'Audit trail of forms and processes'),
    ('SEGURIDAD_CREDENCIALES',        true,  '15',    'Credentials by URL, hours they last'),
    ('ASPX_DEFAULT_PLAN_ALIAS',       true,  NULL,    'Users sign in with their alias'),
    ('CONFIG_SESSIONSTATE_TIMEOUTWS', true,  '20',    'Minutes of the sessions of the web services'),
    ('CONFIG_FILE_TIME_TMP_FILES',    true,  '60',    'Minutes temporary files are kept'),
    ('CONFIG_RUTA_FICHEROS_TEMPORALES', true, 'TmpFiles', 'Folder of temporary files'),
    ('SEGURIDAD_TIPOS_FICHERO_PROHIBIDOS', true, 'exe;bat;cmd;com;vbs;ps1;sh', 'Extensions of files that cannot be uploaded'),
    ('CONFIG_MENSAJE_ERROR_AVANZADO', false, NULL,    'Errors show their whole detail'),
    ('CONFIG_DESARROLLO_VISIBLE',     true,  NULL,    'Developer tools in forms for superadministrators'),
    ('CONFIG_CALCULOS_ASINCRONOS',    true,  NULL,    'Calculations of forms run asynchronously'),
    ('REGACCESOS_TLE_RUTA',           true,  '/var/tmp/accesos_tle_[*SUSTITUIR_X_FECHA*].log', 'File of the access register (one a day)'),
    ('REGACCESOS_TLE_SEPARADOR',      true,  '\t',   'Separator of the fields of the access register');

INSERT INTO SYS_PALABRA (CLAVE, IDIOMA, TEXTO) VALUES
    ('USUARIO_NO_EXISTE',        'es', 'El usuario no existe'),
    ('EXCEPCION_DE_VALIDACION',  'es', 'Se ha producido una excepción en la validación'),
    ('TOKEN INCORRECTO',         'es', 'El token es incorrecto'),
    ('Lista de actualizaciones', 'en', 'List of updates'),
    ('Actualizar modelo de datos', 'en', 'Update data model'),
    ('La sesión ha caducado',    'en', 'The session has expired'),
    ('El usuario no tiene acceso a la aplicación', 'en', 'The user has no access to the application'),
    ('El recurso al que intenta acceder no se encuentra o está deshabilitado', 'en', 'The resource you are trying to reach does not exist or is disabled'),
    ('Tipo de fichero no permitido', 'en', 'File type not allowed'),
    ('Contacto',                 'en', 'Contact'),
    ('Estado',                   'en', 'Status');

-- The database is at the version of this file; the one script after it is the example of a
-- pending update.
INSERT INTO SYS_VERSION (CLAVE, VERSION) VALUES ('VERSION_BBDD_PLANWEB', 2024010100);

INSERT INTO SYS_UPD_SCRIPT (NOMBRE, DESCRIPCION, FVERSION, OPCIONAL, DATAMODEL, SQL) VALUES
    ('2024010100_core', 'Núcleo de la base de datos', 2024010100, false, 0, 'SELECT 1'),
    ('2024060100_log_tipo', '¬Índice del log por tipo', 2024060100, false, 0,
     'CREATE INDEX IF NOT EXISTS IX_SYS_LOG_TIPO ON SYS_LOG (TIPO, FECHA)'),
    ('2024060101_auditoria_contrato', '¬Índice de la auditoría por contrato (opcional)', 2024060101, true, 0,
     'CREATE INDEX IF NOT EXISTS IX_SYS_AUDITORIA_CONTRATO ON SYS_AUDITORIA (IDCONTRATO, FECHA)');
