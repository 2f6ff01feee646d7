-- The agenda: kinds of activity, employees (over the users and contracts of 010_core.sql),
-- clients, their contacts and projects, the activities with their participants, answers,
-- requests for answers and documents, and the views the activity lists and boards read
-- (Vw_Tarea_Trabajo_Corta, VW_AGENDA_VISTA). Read and written by _Apunte.cAgenda and the classes
-- beside it (cAgendaTrabajo, cAgendaArchivo, cAgendaSolicitudRespuesta, cEmpleado, cCliente,
-- cContacto, cProyecto, cCatalogAgenda) and by the lists (cListaActividades,
-- cTablaListaActividades).

-- Kinds of activity (eCatalogAgenda): name (a word), icon id, minutes an activity of the kind
-- takes when nobody says otherwise.
CREATE TABLE CATALOGAGENDA (
    TIPO                 integer      NOT NULL PRIMARY KEY,
    NOMBRE               varchar(100) NOT NULL,
    ICONO                varchar(200),
    MINUTOSPREDEFINIDOS  integer      NOT NULL DEFAULT 0
);

-- Employees: the company data of a contract (area, post, time zone). Names, alias, culture and
-- whether the contract is in force come from SYS_USUARIO and SYS_CONTRATO.
CREATE TABLE AREA (
    IDAREA  serial       NOT NULL PRIMARY KEY,
    NOMBRE  varchar(100) NOT NULL
);

CREATE TABLE PUESTO (
    IDPUESTO  serial       NOT NULL PRIMARY KEY,
    NOMBRE    varchar(100) NOT NULL
);

CREATE TABLE EMPLEADO (
    IDCONTRATO   integer     NOT NULL PRIMARY KEY REFERENCES SYS_CONTRATO (IDCONTRATO),
    IDAREA       integer     REFERENCES AREA (IDAREA),
    IDPUESTO     integer     REFERENCES PUESTO (IDPUESTO),
    ZONAHORARIA  varchar(64)
);

-- Every contract as an employee (cEmpleado). ACTIVO is 1 while the contract and its user are
-- active and the contract has not ended.
CREATE VIEW VW_EMPLEADO AS
SELECT c.IDCONTRATO,
       c.DNI,
       u.NOMBRE,
       u.APELLIDOS,
       u.ALIAS AS NBALIAS,
       u.EMAIL,
       CASE WHEN c.ACTIVO AND u.ACTIVO AND (c.FECHABAJA IS NULL OR c.FECHABAJA >= CURRENT_DATE) THEN 1 ELSE 0 END AS ACTIVO,
       u.CULTURA,
       e.ZONAHORARIA,
       a.NOMBRE AS NBAREA,
       p.NOMBRE AS NBPUESTO
FROM SYS_CONTRATO c
     JOIN SYS_USUARIO u ON u.DNI = c.DNI
     LEFT JOIN EMPLEADO e ON e.IDCONTRATO = c.IDCONTRATO
     LEFT JOIN AREA a ON a.IDAREA = e.IDAREA
     LEFT JOIN PUESTO p ON p.IDPUESTO = e.IDPUESTO;

-- Clients, their contact people and their projects. A project with people assigned
-- (PROYECTO_EMPLEADO) is available only to them.
CREATE TABLE CLIENTE (
    IDCLIENTE    serial       NOT NULL PRIMARY KEY,
    RAZONSOCIAL  varchar(200) NOT NULL,
    ACTIVO       integer      NOT NULL DEFAULT 1
);

CREATE TABLE CONTACTO (
    IDCONTACTO  serial       NOT NULL PRIMARY KEY,
    IDCLIENTE   integer      REFERENCES CLIENTE (IDCLIENTE),
    NOMBRE      varchar(100) NOT NULL,
    APELLIDOS   varchar(200),
    CARGO       varchar(100),
    TELEFONO    varchar(30),
    EMAIL       varchar(200)
);

CREATE TABLE PROYECTO (
    IDPROYECTO  serial       NOT NULL PRIMARY KEY,
    NOMBRE      varchar(200) NOT NULL,
    IDCLIENTE   integer      REFERENCES CLIENTE (IDCLIENTE),
    ACTIVO      integer      NOT NULL DEFAULT 1
);

CREATE TABLE PROYECTO_EMPLEADO (
    IDPROYECTO  integer NOT NULL REFERENCES PROYECTO (IDPROYECTO),
    IDCONTRATO  integer NOT NULL REFERENCES SYS_CONTRATO (IDCONTRATO),
    PRIMARY KEY (IDPROYECTO, IDCONTRATO)
);

-- Activities. FECHA is the day (at 00:00); HORA, when the activity has one, is the day at that
-- time. DURACIONESTIMADA is in minutes. A following activity keeps the one it follows
-- (IDAGENDAANTERIOR); a process keeps its kind of process (IDCATALOGPROCESO) and when it ended
-- (FECHAHORAFINAL); an activity with a form keeps its name (NBFORMULARIO).
CREATE TABLE AGENDA (
    IDAGENDA          serial       NOT NULL PRIMARY KEY,
    TIPO              integer      NOT NULL,
    FECHA             timestamp    NOT NULL,
    HORA              timestamp,
    DURACIONESTIMADA  integer      NOT NULL DEFAULT 0,
    ASUNTO            varchar(500),
    DESCRIPCION       text,
    OBJETIVO          varchar(500),
    CLAVES            varchar(500),
    IDCREADOR         integer      NOT NULL,
    FNEW              timestamp    NOT NULL DEFAULT LOCALTIMESTAMP,
    FACT              timestamp    NOT NULL DEFAULT LOCALTIMESTAMP,
    IDCLIENTE         integer      REFERENCES CLIENTE (IDCLIENTE),
    IDPROYECTO        integer      REFERENCES PROYECTO (IDPROYECTO),
    IDCONTACTO        integer      REFERENCES CONTACTO (IDCONTACTO),
    ANULADA           integer      NOT NULL DEFAULT 0,
    NBFORMULARIO      varchar(200),
    IDCATALOGPROCESO  integer,
    IDAGENDAANTERIOR  integer      REFERENCES AGENDA (IDAGENDA),
    FECHAHORAFINAL    timestamp
);
CREATE INDEX IX_AGENDA_FECHA ON AGENDA (FECHA);

-- Participants (eModoAgenda in MODO). MINUTOS over 0: this person finished the activity and spent
-- that time. VISTO and MARCA are 0/1; CONFIRMADO is the answer to a meeting (1 attends, 0 does
-- not, -1 not answered); FULTACC the last access; who added the person and when.
CREATE TABLE AGENDA_TRABAJO (
    IDAGENDA             integer   NOT NULL REFERENCES AGENDA (IDAGENDA) ON DELETE CASCADE,
    IDCONTRATO           integer   NOT NULL,
    MODO                 integer   NOT NULL DEFAULT 0,
    MINUTOS              integer   NOT NULL DEFAULT 0,
    VISTO                integer   NOT NULL DEFAULT 0,
    MARCA                integer   NOT NULL DEFAULT 0,
    CONFIRMADO           integer   NOT NULL DEFAULT -1,
    FULTACC              timestamp,
    IDCONTRATOINCORPORA  integer,
    FINCORPORA           timestamp,
    PRIMARY KEY (IDAGENDA, IDCONTRATO)
);
CREATE INDEX IX_AGENDA_TRABAJO_CONTRATO ON AGENDA_TRABAJO (IDCONTRATO);

-- Answers of the participants, and the requests for an answer that one participant (the
-- requester) makes to another (the one pursued) until that one answers.
CREATE TABLE AGENDA_RESPUESTA (
    IDRESPUESTA  serial    NOT NULL PRIMARY KEY,
    IDAGENDA     integer   NOT NULL REFERENCES AGENDA (IDAGENDA) ON DELETE CASCADE,
    IDCONTRATO   integer   NOT NULL,
    FECHAHORA    timestamp NOT NULL DEFAULT LOCALTIMESTAMP,
    TEXTO        text      NOT NULL
);
CREATE INDEX IX_AGENDA_RESPUESTA_AGENDA ON AGENDA_RESPUESTA (IDAGENDA, FECHAHORA);

CREATE TABLE AGENDA_SOLICITUDRESPUESTA (
    IDSOLICITUD    serial    NOT NULL PRIMARY KEY,
    IDAGENDA       integer   NOT NULL REFERENCES AGENDA (IDAGENDA) ON DELETE CASCADE,
    IDSOLICITANTE  integer   NOT NULL,
    IDPERSEGUIDO   integer   NOT NULL,
    FECHAHORA      timestamp NOT NULL DEFAULT LOCALTIMESTAMP,
    OBSERVACIONES  text
);

-- Documents, by origin (TIPOORIGEN 0: an activity, IDORIGEN its id), with their content and who
-- added them (IDCONTRATO).
CREATE TABLE AGENDA_ARCHIVO (
    IDARCHIVO    serial        NOT NULL PRIMARY KEY,
    TIPOORIGEN   integer       NOT NULL DEFAULT 0,
    IDORIGEN     varchar(50)   NOT NULL,
    NOMBRE       varchar(500)  NOT NULL,
    DESCRIPCION  varchar(1000),
    FECHA        timestamp     NOT NULL DEFAULT LOCALTIMESTAMP,
    TAMANO       bigint        NOT NULL DEFAULT 0,
    IDCONTRATO   integer,
    CONTENIDO    bytea
);
CREATE INDEX IX_AGENDA_ARCHIVO_ORIGEN ON AGENDA_ARCHIVO (TIPOORIGEN, IDORIGEN);

-- The activities as each participant has them: one row per activity and participant
-- (IDCONTRATO), which the lists of activities filter. ID and AGENDA are the activity;
-- ATRASADAHOYPLANIFICADA is 0 overdue, 1 today, 2 later (eCatalogVenceOHoy); ESTADO is the state
-- for that participant (eEstadoActividad: 0 pending, 1 finished, 2 informative, 3 cancelled).
CREATE VIEW Vw_Tarea_Trabajo_Corta AS
SELECT a.IDAGENDA AS ID,
       a.IDAGENDA AS AGENDA,
       t.IDCONTRATO,
       a.TIPO,
       a.FECHA,
       a.HORA,
       a.ASUNTO,
       a.OBJETIVO,
       a.CLAVES,
       ca.NOMBRE AS NBACTIVIDAD,
       a.IDCLIENTE,
       cl.RAZONSOCIAL AS NBCLIENTE,
       a.IDPROYECTO,
       p.NOMBRE AS NBPROYECTO,
       TRIM(COALESCE(co.NOMBRE, '') || ' ' || COALESCE(co.APELLIDOS, '')) AS CONTACTO,
       a.IDCREADOR AS CREADOR,
       cr.NOMBRE AS NBCREADOR,
       cr.APELLIDOS AS APELLCREADOR,
       a.FNEW,
       a.FACT,
       t.FULTACC,
       t.MODO,
       t.MARCA,
       t.VISTO,
       t.MINUTOS,
       t.CONFIRMADO,
       a.FECHAHORAFINAL,
       CASE WHEN a.FECHA < CURRENT_DATE THEN 0
            WHEN a.FECHA < CURRENT_DATE + 1 THEN 1
            ELSE 2 END AS ATRASADAHOYPLANIFICADA,
       CASE WHEN a.ANULADA <> 0 THEN 3
            WHEN t.MODO = 2 THEN 2
            WHEN t.MINUTOS > 0 THEN 1
            ELSE 0 END AS ESTADO
FROM AGENDA a
     JOIN AGENDA_TRABAJO t ON t.IDAGENDA = a.IDAGENDA
     LEFT JOIN CATALOGAGENDA ca ON ca.TIPO = a.TIPO
     LEFT JOIN CLIENTE cl ON cl.IDCLIENTE = a.IDCLIENTE
     LEFT JOIN PROYECTO p ON p.IDPROYECTO = a.IDPROYECTO
     LEFT JOIN CONTACTO co ON co.IDCONTACTO = a.IDCONTACTO
     LEFT JOIN VW_EMPLEADO cr ON cr.IDCONTRATO = a.IDCREADOR;

-- The same rows as the agenda view field of forms reads them (cControlCampoFormularioVistaAgenda):
-- the activity (AGENDA), whose row it is (XCONTRATO), its kind (XTIPO), and that person's mark
-- and seen flag (XMARCA, XVISTO), with the participant's name and the state as a word.
CREATE VIEW VW_AGENDA_VISTA AS
SELECT v.AGENDA,
       v.IDCONTRATO AS XCONTRATO,
       v.TIPO AS XTIPO,
       v.MARCA AS XMARCA,
       v.VISTO AS XVISTO,
       v.FECHA,
       v.HORA,
       v.ASUNTO,
       v.NBACTIVIDAD,
       v.IDCLIENTE,
       v.NBCLIENTE,
       v.IDPROYECTO,
       v.NBPROYECTO,
       TRIM(COALESCE(e.NOMBRE, '') || ' ' || COALESCE(e.APELLIDOS, '')) AS PARTICIPANTE,
       v.ESTADO,
       CASE v.ESTADO WHEN 1 THEN 'Finalizada' WHEN 2 THEN 'Informativa' WHEN 3 THEN 'Anulada' ELSE 'Pendiente' END AS NBESTADO
FROM Vw_Tarea_Trabajo_Corta v
     LEFT JOIN VW_EMPLEADO e ON e.IDCONTRATO = v.IDCONTRATO;

-- Plain data ---------------------------------------------------------------------------------

INSERT INTO CATALOGAGENDA (TIPO, NOMBRE, ICONO, MINUTOSPREDEFINIDOS) VALUES
    (1, 'Visita',      'agenda_visita',      60),
    (2, 'Reunión',     'agenda_reunion',     60),
    (3, 'Incidencia',  'agenda_incidencia',  30),
    (4, 'Vacaciones',  'agenda_vacaciones',  0),
    (5, 'Proceso',     'agenda_proceso',     15),
    (6, 'Calendario',  'agenda_calendario',  30);

INSERT INTO SYS_OPCION (CLAVE, HABILITADO, VALOR, DESCRIPCION) VALUES
    ('LISTAACTIVIDADES_REGISTROS_POR_PAGINA', true, '20', 'Rows per page of the lists of activities'),
    ('CONFIG_AGENDA_GUARDAR_PARTICIPANTES_AL_INCORPORAR', true, NULL, 'Participants added to a stored activity are stored at once'),
    ('CONFIG_AGENDA_GUARDAR_ARCHIVOS_AL_INCORPORAR', true, NULL, 'Documents added to a stored activity are stored at once'),
    ('CONFIG_PAGINA_DE_INICIO', true, './WFListaActividades.aspx?IdRep=1', 'The home page: after signing in, and on leaving an activity');

INSERT INTO AREA (IDAREA, NOMBRE) VALUES (1, 'Dirección'), (2, 'Comercial'), (3, 'Técnica');
ALTER SEQUENCE area_idarea_seq RESTART WITH 4;
INSERT INTO PUESTO (IDPUESTO, NOMBRE) VALUES (1, 'Director'), (2, 'Comercial'), (3, 'Técnico');
ALTER SEQUENCE puesto_idpuesto_seq RESTART WITH 4;

-- Three more people to take part in activities (the administrator is contract 1); the last one's
-- contract has ended.
INSERT INTO SYS_USUARIO (DNI, ALIAS, PASSWORD, NOMBRE, APELLIDOS, EMAIL, IDIOMA, CULTURA) VALUES
    ('10000002', 'agarcia', 'agarcia', 'Ana',   'García López', 'agarcia@localhost', 'es', 'es-ES'),
    ('10000003', 'lmartin', 'lmartin', 'Luis',  'Martín Pérez', 'lmartin@localhost', 'es', 'es-ES'),
    ('10000004', 'mruiz',   'mruiz',   'Marta', 'Ruiz Sanz',    'mruiz@localhost',   'es', 'es-ES');

INSERT INTO SYS_CONTRATO (IDCONTRATO, DNI, IDEMPRESA, FECHAALTA, FECHABAJA) VALUES
    (2, '10000002', '1', DATE '2024-01-01', NULL),
    (3, '10000003', '1', DATE '2024-01-01', NULL),
    (4, '10000004', '1', DATE '2022-01-01', DATE '2023-12-31');

INSERT INTO EMPLEADO (IDCONTRATO, IDAREA, IDPUESTO, ZONAHORARIA) VALUES
    (1, 1, 1, 'Europe/Madrid'),
    (2, 2, 2, 'Europe/Madrid'),
    (3, 3, 3, 'Atlantic/Canary'),
    (4, 2, 2, 'Europe/Madrid');

INSERT INTO CLIENTE (IDCLIENTE, RAZONSOCIAL) VALUES
    (1, 'Construcciones Norte S.L.'),
    (2, 'Distribuciones Levante S.A.'),
    (3, 'Hotel Mirador');
ALTER SEQUENCE cliente_idcliente_seq RESTART WITH 4;

INSERT INTO CONTACTO (IDCONTACTO, IDCLIENTE, NOMBRE, APELLIDOS, CARGO, TELEFONO, EMAIL) VALUES
    (1, 1, 'Pedro', 'Alonso Gil',    'Jefe de obra', '600000001', 'palonso@example.com'),
    (2, 2, 'Lucía', 'Navarro Vidal', 'Compras',      '600000002', 'lnavarro@example.com'),
    (3, 3, 'Jorge', 'Santos Rey',    'Gerente',      '600000003', 'jsantos@example.com');
ALTER SEQUENCE contacto_idcontacto_seq RESTART WITH 4;

INSERT INTO PROYECTO (IDPROYECTO, NOMBRE, IDCLIENTE, ACTIVO) VALUES
    (1, 'Reforma de oficinas',      1, 1),
    (2, 'Mantenimiento anual',      1, 1),
    (3, 'Catálogo online',          2, 1),
    (4, 'Renovación de la web',     3, 1),
    (5, 'Ampliación del almacén',   2, 0);
ALTER SEQUENCE proyecto_idproyecto_seq RESTART WITH 6;

-- The online catalogue is only for the administrator and Ana.
INSERT INTO PROYECTO_EMPLEADO (IDPROYECTO, IDCONTRATO) VALUES (3, 1), (3, 2);

-- Sample activities around today: one overdue, two today, one tomorrow, a holiday of Luis today
-- and a cancelled visit next week.
INSERT INTO AGENDA (IDAGENDA, TIPO, FECHA, HORA, DURACIONESTIMADA, ASUNTO, DESCRIPCION, OBJETIVO, CLAVES, IDCREADOR, FNEW, FACT, IDCLIENTE, IDPROYECTO, IDCONTACTO, ANULADA) VALUES
    (1, 1, CURRENT_DATE - 1, CURRENT_DATE - 1 + TIME '10:00', 60, 'Visita de obra',
        'Revisión del avance de la reforma con el jefe de obra.', 'Cerrar el calendario de la segunda fase', 'obra reforma',
        1, CURRENT_DATE - 3 + TIME '09:00', CURRENT_DATE - 1 + TIME '12:00', 1, 1, 1, 0),
    (2, 2, CURRENT_DATE, CURRENT_DATE + TIME '12:00', 90, 'Reunión de seguimiento del catálogo',
        'Seguimiento semanal del catálogo online.', 'Aprobar las fichas de producto', 'catálogo',
        2, CURRENT_DATE - 2 + TIME '16:30', CURRENT_DATE - 1 + TIME '18:00', 2, 3, 2, 0),
    (3, 3, CURRENT_DATE, NULL, 0, 'Incidencia en la caldera',
        'La caldera del hotel no arranca.', NULL, 'caldera',
        1, CURRENT_DATE + TIME '08:15', CURRENT_DATE + TIME '08:15', 3, 4, 3, 0),
    (4, 2, CURRENT_DATE + 1, CURRENT_DATE + 1 + TIME '09:30', 60, 'Presentación del catálogo',
        'Presentación al cliente de la primera versión.', NULL, 'catálogo presentación',
        1, CURRENT_DATE - 1 + TIME '11:00', CURRENT_DATE - 1 + TIME '11:00', 2, 3, 2, 0),
    (5, 4, CURRENT_DATE, NULL, 0, 'Vacaciones',
        NULL, NULL, NULL,
        3, CURRENT_DATE - 10 + TIME '10:00', CURRENT_DATE - 10 + TIME '10:00', NULL, NULL, NULL, 0),
    (6, 1, CURRENT_DATE + 7, CURRENT_DATE + 7 + TIME '17:00', 45, 'Visita comercial',
        'Visita anulada por el cliente.', NULL, NULL,
        1, CURRENT_DATE - 5 + TIME '10:00', CURRENT_DATE - 1 + TIME '10:00', 2, NULL, NULL, 1);
ALTER SEQUENCE agenda_idagenda_seq RESTART WITH 7;

INSERT INTO AGENDA_TRABAJO (IDAGENDA, IDCONTRATO, MODO, MINUTOS, VISTO, MARCA, CONFIRMADO, FULTACC, IDCONTRATOINCORPORA, FINCORPORA) VALUES
    (1, 1, 0, 60, 1, 0, -1, CURRENT_DATE - 1 + TIME '12:00', 1, CURRENT_DATE - 3 + TIME '09:00'),
    (1, 2, 0,  0, 0, 0, -1, NULL,                            1, CURRENT_DATE - 3 + TIME '09:00'),
    (2, 2, 0,  0, 1, 0,  1, CURRENT_DATE - 1 + TIME '18:00', 2, CURRENT_DATE - 2 + TIME '16:30'),
    (2, 1, 0,  0, 0, 1, -1, CURRENT_DATE - 2 + TIME '17:00', 2, CURRENT_DATE - 2 + TIME '16:30'),
    (2, 3, 1,  0, 0, 0, -1, NULL,                            2, CURRENT_DATE - 1 + TIME '18:00'),
    (3, 1, 0,  0, 1, 0, -1, CURRENT_DATE + TIME '08:15',     1, CURRENT_DATE + TIME '08:15'),
    (3, 3, 0,  0, 0, 0, -1, NULL,                            1, CURRENT_DATE + TIME '08:15'),
    (4, 1, 0,  0, 1, 0, -1, CURRENT_DATE - 1 + TIME '11:00', 1, CURRENT_DATE - 1 + TIME '11:00'),
    (4, 2, 0,  0, 0, 0, -1, NULL,                            1, CURRENT_DATE - 1 + TIME '11:00'),
    (5, 3, 0,  0, 1, 0, -1, CURRENT_DATE - 10 + TIME '10:00', 3, CURRENT_DATE - 10 + TIME '10:00'),
    (6, 1, 0,  0, 1, 0, -1, CURRENT_DATE - 1 + TIME '10:00', 1, CURRENT_DATE - 5 + TIME '10:00');

INSERT INTO AGENDA_RESPUESTA (IDAGENDA, IDCONTRATO, FECHAHORA, TEXTO) VALUES
    (2, 2, CURRENT_DATE - 1 + TIME '18:00', 'Adjunto el orden del día. Revisad las fichas antes de la reunión.');

INSERT INTO AGENDA_SOLICITUDRESPUESTA (IDAGENDA, IDSOLICITANTE, IDPERSEGUIDO, FECHAHORA, OBSERVACIONES) VALUES
    (2, 2, 1, CURRENT_DATE - 1 + TIME '18:05', '');

INSERT INTO AGENDA_ARCHIVO (TIPOORIGEN, IDORIGEN, NOMBRE, DESCRIPCION, FECHA, TAMANO, IDCONTRATO, CONTENIDO)
SELECT 0, '1', 'acta_visita.txt', 'Acta de la visita de obra', CURRENT_DATE - 1 + TIME '12:00', octet_length(c), 1, c
FROM (SELECT convert_to('Acta de la visita de obra: sin incidencias.', 'UTF8') AS c) f;
