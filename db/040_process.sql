-- Workflow (processes): the catalogue of processes with their phases, branches (answers) and
-- buttons, the process of each activity of kind process (AGENDA.IDCATALOGPROCESO) with the
-- history of its phases and who holds its control, and the files of the file fields of forms.
-- Read and written by _Apunte.cProceso, cCatalogProceso, cCatalogProcesoFase,
-- cCatalogProcesoRespuesta, cCatalogProcesoBoton, cProcesoHistorialApunte, cDatoProcesoArchivo,
-- cDiagrama and cDatosFirmaXDocumento. The activities (AGENDA) come later (070_agenda.sql): the
-- links to them and the sample activity with its process are in 075_process_sample.sql.

-- Kinds of process. IDFASEINICIAL is the phase a new process starts in.
CREATE TABLE WF_CATALOGPROCESO (
    ID             serial       NOT NULL PRIMARY KEY,
    NOMBRE         varchar(200) NOT NULL,
    DESCRIPCION    varchar(1000),
    IDFASEINICIAL  integer,
    ACTIVO         integer      NOT NULL DEFAULT 1
);

-- Phases. NOMBRE is a word (it may carry an icon, see cUtilCaracteresEspeciales).
-- CATALOGFORMULARIODESIGNER names the form the phase shows (its record is the activity: the form's
-- id is IDAGENDA), read-only with SOLOLECTURA. ESFINAL ends the process. NIVEL orders the phases
-- (a branch to a lower level goes back). IDCONTRATORESPONSABLE takes the control of the process
-- when it reaches the phase (null: who advanced it keeps it); ROL is the word that names that role.
-- CALCULO_ACCION runs when the process reaches the phase. POSX/POSY place it in the diagram.
CREATE TABLE WF_CATALOGFASE (
    ID                         serial       NOT NULL PRIMARY KEY,
    IDCATALOGPROCESO           integer      NOT NULL REFERENCES WF_CATALOGPROCESO (ID) ON DELETE CASCADE,
    NOMBRE                     varchar(200) NOT NULL,
    CATALOGFORMULARIODESIGNER  varchar(200),
    SOLOLECTURA                integer      NOT NULL DEFAULT 0,
    ESFINAL                    integer      NOT NULL DEFAULT 0,
    NIVEL                      integer      NOT NULL DEFAULT 0,
    IDCONTRATORESPONSABLE      integer,
    ROL                        varchar(200),
    CALCULO_ACCION             text,
    POSX                       integer      NOT NULL DEFAULT 0,
    POSY                       integer      NOT NULL DEFAULT 0
);
CREATE INDEX IX_WF_CATALOGFASE_PROCESO ON WF_CATALOGFASE (IDCATALOGPROCESO);

-- Branches (answers) from a phase to the next one. VISIBLE 0 hides the branch from the user.
-- CONFIRMAR asks before advancing, with MSJCONFIRM; MSJAYUDA is its help. PEDIRRESPUESTA: the
-- branch needs a written answer. VALIDARFORMULARIO: the phase's form must be complete to take it.
-- CALCULO_VALIDAR can refuse it (a message); CALCULO_ACCION runs when it is taken. FORMULARIO is a
-- form shown (and saved) before the branch is taken.
CREATE TABLE WF_CATALOGRESPUESTA (
    ID                 serial        NOT NULL PRIMARY KEY,
    IDFASEORIGEN       integer       NOT NULL REFERENCES WF_CATALOGFASE (ID) ON DELETE CASCADE,
    IDFASEDESTINO      integer       REFERENCES WF_CATALOGFASE (ID) ON DELETE SET NULL,
    NOMBRE             varchar(200)  NOT NULL,
    ORDEN              integer       NOT NULL DEFAULT 0,
    VISIBLE            integer       NOT NULL DEFAULT 1,
    CONFIRMAR          integer       NOT NULL DEFAULT 0,
    MSJCONFIRM         varchar(1000),
    MSJAYUDA           varchar(1000),
    PEDIRRESPUESTA     integer       NOT NULL DEFAULT 0,
    VALIDARFORMULARIO  integer       NOT NULL DEFAULT 1,
    CALCULO_VALIDAR    text,
    CALCULO_ACCION     text,
    FORMULARIO         varchar(200)
);
CREATE INDEX IX_WF_CATALOGRESPUESTA_ORIGEN ON WF_CATALOGRESPUESTA (IDFASEORIGEN);

-- Buttons of the process page. IDTIPO is the button's kind (eCatalogProceso, or a number of the
-- process's own); IDFASE null shows it in every phase. CALCULO_VALIDAR can refuse or ask for a
-- confirmation; CALCULO_ACCION gives the actions it runs.
CREATE TABLE WF_CATALOGBOTON (
    ID                serial        NOT NULL PRIMARY KEY,
    IDCATALOGPROCESO  integer       NOT NULL REFERENCES WF_CATALOGPROCESO (ID) ON DELETE CASCADE,
    IDFASE            integer       REFERENCES WF_CATALOGFASE (ID) ON DELETE CASCADE,
    IDTIPO            integer       NOT NULL,
    NOMBRE            varchar(200)  NOT NULL,
    ORDEN             integer       NOT NULL DEFAULT 0,
    VISIBLE           integer       NOT NULL DEFAULT 1,
    CALCULO_VALIDAR   text,
    CALCULO_ACCION    text
);

-- The history of each process: one row per phase it went through. The row whose FECHAHORA is
-- null is the current phase (pending); answering it (IDCATALOGRESPUESTA, RESPUESTA, who,
-- when) closes it and opens the row of the next phase. A final phase's row is closed at once.
CREATE TABLE WF_HISTORIALPROCESO (
    ID                  serial     NOT NULL PRIMARY KEY,
    IDAGENDA            integer    NOT NULL,
    IDCATALOGFASE       integer    NOT NULL REFERENCES WF_CATALOGFASE (ID),
    NIVEL               integer    NOT NULL DEFAULT 0,
    FECHAHORAINI        timestamp  NOT NULL DEFAULT LOCALTIMESTAMP,
    FECHAHORA           timestamp,
    IDCATALOGRESPUESTA  integer    REFERENCES WF_CATALOGRESPUESTA (ID) ON DELETE SET NULL,
    RESPUESTA           text,
    IDCONTRATO          integer
);
CREATE INDEX IX_WF_HISTORIALPROCESO_AGENDA ON WF_HISTORIALPROCESO (IDAGENDA, ID);

-- Who holds the control of the current phase of a process: the holder (DELEGADO 0) and the
-- delegates added by them (DELEGADO 1). Emptied when the process advances.
CREATE TABLE WF_PROCESO_CONTROL (
    IDAGENDA    integer   NOT NULL,
    IDCONTRATO  integer   NOT NULL,
    DELEGADO    integer   NOT NULL DEFAULT 0,
    FECHA       timestamp NOT NULL DEFAULT LOCALTIMESTAMP,
    PRIMARY KEY (IDAGENDA, IDCONTRATO)
);

-- The files of the file and image fields of forms: the form's table (TABLA) and column
-- (COLUMNA) hold the file's name, this table its content, by record (IDREGISTRO).
CREATE TABLE WF_ARCHIVOCAMPO (
    TABLA       varchar(128)  NOT NULL,
    COLUMNA     varchar(128)  NOT NULL,
    IDREGISTRO  varchar(50)   NOT NULL,
    NOMBRE      varchar(500)  NOT NULL,
    TAMANO      bigint        NOT NULL DEFAULT 0,
    MD5         varchar(64),
    FECHA       timestamp     NOT NULL DEFAULT LOCALTIMESTAMP,
    IDCONTRATO  integer,
    CONTENIDO   bytea,
    PRIMARY KEY (TABLA, COLUMNA, IDREGISTRO)
);

-- Mind maps and other diagrams of the diagram fields (cDiagrama): the field keeps the id.
CREATE TABLE WF_DIAGRAMA (
    ID      serial        NOT NULL PRIMARY KEY,
    TIPO    integer       NOT NULL DEFAULT 0,
    TITULO  varchar(500),
    DATOS   text
);

-- Plain data ---------------------------------------------------------------------------------

INSERT INTO SYS_OPCION (CLAVE, HABILITADO, VALOR, DESCRIPCION) VALUES
    ('CONFIG_PROCESO_MOTOR_DE_REGLAS', false, NULL, 'Rules run when a process advances a phase'),
    ('CONFIG_PROCESO_AVISO_ASUMIR', false, NULL, 'Message shown when a user takes over the control of a process');

-- A sample process of three phases: a request is filled in, then approved or sent back, and
-- ends. Ana (contract 2) approves.
INSERT INTO WF_CATALOGPROCESO (ID, NOMBRE, DESCRIPCION) VALUES
    (1, 'Solicitud de compra', 'Solicitud, aprobación y cierre de una compra');
ALTER SEQUENCE wf_catalogproceso_id_seq RESTART WITH 2;

INSERT INTO WF_CATALOGFASE (ID, IDCATALOGPROCESO, NOMBRE, SOLOLECTURA, ESFINAL, NIVEL, IDCONTRATORESPONSABLE, ROL, POSX, POSY) VALUES
    (1, 1, 'Solicitud',  0, 0, 1, NULL, 'Solicitante', 40,  60),
    (2, 1, 'Aprobación', 1, 0, 2, 2,    'Aprobador',   280, 60),
    (3, 1, 'Cerrada',    1, 1, 3, NULL, NULL,          520, 60);
ALTER SEQUENCE wf_catalogfase_id_seq RESTART WITH 4;
UPDATE WF_CATALOGPROCESO SET IDFASEINICIAL = 1 WHERE ID = 1;

INSERT INTO WF_CATALOGRESPUESTA (ID, IDFASEORIGEN, IDFASEDESTINO, NOMBRE, ORDEN, CONFIRMAR, MSJCONFIRM, MSJAYUDA, PEDIRRESPUESTA) VALUES
    (1, 1, 2, 'Enviar a aprobación', 1, 0, NULL, 'Envía la solicitud al aprobador', 0),
    (2, 2, 3, 'Aprobar',             1, 1, '¿Aprobar la solicitud?', 'Aprueba y cierra la solicitud', 0),
    (3, 2, 1, 'Devolver',            2, 0, NULL, 'Devuelve la solicitud al solicitante', 1);
ALTER SEQUENCE wf_catalogrespuesta_id_seq RESTART WITH 4;

INSERT INTO WF_CATALOGBOTON (IDCATALOGPROCESO, IDFASE, IDTIPO, NOMBRE, ORDEN) VALUES
    (1, NULL, 0, 'Asumir el control', 1);
