-- Repositories, first glance, plans and reports: read and written by _Apunte.cRepositorio,
-- cRepositorioElemento, cPrimerVistazo, cReportIdentity (JasperVisualize4Plan),
-- _WebservicesGANTT.WebServiceGANTT (WSGantt) and the pages WFRepositorioForm and
-- WFPrimerVistazoForm.

-- Repositories: the entries of the header menu. TIPO names the kind (cRepositorio.eTipo:
-- ESTRUCTURA, PRIMERVISTAZO, BUSCADOR, CALENDARIO, DIAGRAMA, Documental, NOTICIAS, RECURSOS, WIKI),
-- which decides the page that opens it. A repository hangs from another (IDPADRE) in the menu;
-- MODOPRESENTACIONHIJOS is how an entry shows its children (0 dropdown, 1 panel by ORDENGRUPO).
-- NIVEL2EXPAND: the levels of its tree that start expanded. Development repositories (ids "DEV...")
-- are kept apart from the menu.
CREATE TABLE REPOSITORIO (
    ID                     varchar(20)  NOT NULL PRIMARY KEY,
    NOMBRE                 varchar(200) NOT NULL,
    DESCRIPCION            varchar(500),
    TIPO                   varchar(20)  NOT NULL DEFAULT 'ESTRUCTURA',
    IDPADRE                varchar(20)  REFERENCES REPOSITORIO (ID),
    ORDEN                  integer      NOT NULL DEFAULT 0,
    ORDENGRUPO             integer      NOT NULL DEFAULT 0,
    MODOPRESENTACIONHIJOS  integer      NOT NULL DEFAULT 0,
    ICONO                  varchar(100),
    NIVEL2EXPAND           integer      NOT NULL DEFAULT 1,
    DESARROLLO             boolean      NOT NULL DEFAULT false,
    ACTIVO                 boolean      NOT NULL DEFAULT true
);

-- The elements of a repository of structure: the kinds of records that make its tree. SQLNODOS
-- answers a row per node (ID, DESCRIPCION; optionally ICONO and IDSUPERIOR, another node of the
-- same rows it hangs from). An element hangs from another (IDPADRE): its SQL reads the node of the
-- element above that was expanded as [@PGS!IDPADRE] (the one above that as [@PGS!IDPADRE2]).
CREATE TABLE REPOSITORIO_ELEMENTO (
    ID             integer      NOT NULL PRIMARY KEY,
    IDREPOSITORIO  varchar(20)  NOT NULL REFERENCES REPOSITORIO (ID),
    IDPADRE        integer      REFERENCES REPOSITORIO_ELEMENTO (ID),
    NOMBRE         varchar(200) NOT NULL,
    ICONO          varchar(100),
    ORDEN          integer      NOT NULL DEFAULT 0,
    SQLNODOS       text         NOT NULL
);

-- The first glance of a repository: folders (TIPO 'C') and attributes (TIPO 'A'), nested by
-- IDPADRE. An attribute is a search over the activities: SQLSELECT (with its FROM; empty: the short
-- view Vw_Tarea_Trabajo_Corta), SQLCOND (what follows the FROM, "WHERE ..."), SQLORDEN, the columns
-- it groups by (SQLGROUP, separated by ";") and the FROM of that grouping (SQLFROMGROUP, empty: the
-- one of SQLSELECT), the form of its columns (FORMULARIO) and whether the tree shows its number of
-- activities (ACTUALIZARNUMERO). The texts may use the variables of the calculations
-- ([@PGSCte!IDCONTRATO], ...).
CREATE TABLE PRIMERVISTAZO_ITEM (
    ID                integer      NOT NULL PRIMARY KEY,
    IDREPOSITORIO     varchar(20)  NOT NULL REFERENCES REPOSITORIO (ID),
    IDPADRE           integer      REFERENCES PRIMERVISTAZO_ITEM (ID),
    TIPO              char(1)      NOT NULL CHECK (TIPO IN ('C', 'A')),
    NOMBRE            varchar(200) NOT NULL,
    ICONO             varchar(100),
    ORDEN             integer      NOT NULL DEFAULT 0,
    SQLSELECT         text,
    SQLCOND           text,
    SQLORDEN          text,
    SQLGROUP          text,
    SQLFROMGROUP      text,
    FORMULARIO        varchar(100),
    ACTUALIZARNUMERO  boolean      NOT NULL DEFAULT true
);
CREATE INDEX IX_PRIMERVISTAZO_ITEM_REPOSITORIO ON PRIMERVISTAZO_ITEM (IDREPOSITORIO);

-- The plan (Gantt diagram) of a repository, as the JSON the diagram hands over (WSGantt).
CREATE TABLE GANTT_PROYECTO (
    IDREPOSITORIO      varchar(20) NOT NULL PRIMARY KEY REFERENCES REPOSITORIO (ID),
    JSON               text        NOT NULL,
    FECHAMODIFICACION  timestamp   NOT NULL DEFAULT LOCALTIMESTAMP
);

-- The reports a user keeps for JasperReports' visualize.js (JasperVisualize4Plan): a name and the
-- content the client saved, for the contract of the token that signs the calls.
CREATE TABLE JASPER_INFORME (
    ID                 serial       NOT NULL PRIMARY KEY,
    IDCONTRATO         integer      NOT NULL,
    NOMBRE             varchar(200) NOT NULL,
    CONTENIDO          text,
    FECHAALTA          timestamp    NOT NULL DEFAULT LOCALTIMESTAMP,
    FECHAMODIFICACION  timestamp
);
CREATE INDEX IX_JASPER_INFORME_CONTRATO ON JASPER_INFORME (IDCONTRATO);

-- Plain data ---------------------------------------------------------------------------------

-- Reports (cReportInfo.Configuracion). The report server's address is CONFIG_REPORTING_URL in
-- web.config (the stand-in of stubs/Jasper). With a user and password the reports are asked for
-- with them; without a password, Jasper gets a token of this format.
INSERT INTO SYS_OPCION (CLAVE, HABILITADO, VALOR, DESCRIPCION) VALUES
    ('CONFIG_REPORTING_TIPO',               true,  'reporting services', 'Report server: "reporting services" (ReportViewer) or "jasper reports"'),
    ('CONFIG_REPORTING_USUARIO',            true,  'informes',  'User of the report server'),
    ('CONFIG_REPORTING_PASSWORD',           true,  'informes',  'Password of the report server (empty: Jasper signs in by token)'),
    ('CONFIG_REPORTING_DOMINIO',            false, NULL,        'Domain (ReportViewer) or organization (Jasper) of that user'),
    ('CONFIG_REPORTING_ROLES',              true,  'ROLE_USER', 'Roles of the Jasper token'),
    ('CONFIG_REPORTING_TOKEN_PREAUTH',      true,  NULL,        'The Jasper token pre-authenticates'),
    ('CONFIG_REPORTING_TOKEN_NOMBRE',       true,  'pp',        'Name under which the Jasper token is sent'),
    ('CONFIG_REPORTING_TOKEN_FORMATO',      true,  'u=[USER]|r=[ROLE]|o=[ORGANIZATION]|exp=[DATE]', 'Format of the Jasper token'),
    ('CONFIG_REPORTING_TOKEN_HORASVALIDEZ', true,  '1',         'Hours the Jasper token lasts'),
    ('CONFIG_REPORTING_TOKEN_FORMATOFECHA', true,  'yyyyMMddHHmmss', 'Date format of the Jasper token');

-- The sample repositories: a first glance of the user's activities, the clients with their
-- projects and activities, and (in the menu under the clients) a plan.
INSERT INTO REPOSITORIO (ID, NOMBRE, DESCRIPCION, TIPO, IDPADRE, ORDEN, ORDENGRUPO, MODOPRESENTACIONHIJOS, ICONO, NIVEL2EXPAND) VALUES
    ('1', 'Primer vistazo',       'Mis actividades de un vistazo',      'PRIMERVISTAZO', NULL, 1, 0, 0, NULL, 1),
    ('2', 'Clientes y proyectos', 'Los clientes, sus proyectos y sus actividades', 'ESTRUCTURA', NULL, 2, 0, 0, NULL, 1),
    ('3', 'Plan de proyectos',    'Diagrama de Gantt de los proyectos', 'DIAGRAMA',      '2',  1, 0, 0, NULL, 1);

INSERT INTO REPOSITORIO_ELEMENTO (ID, IDREPOSITORIO, IDPADRE, NOMBRE, ICONO, ORDEN, SQLNODOS) VALUES
    (1, '2', NULL, 'Cliente',   NULL, 1,
     'SELECT IDCLIENTE AS ID, RAZONSOCIAL AS DESCRIPCION FROM CLIENTE ORDER BY RAZONSOCIAL'),
    (2, '2', 1,    'Proyecto',  NULL, 1,
     'SELECT IDPROYECTO AS ID, NOMBRE AS DESCRIPCION, ACTIVO FROM PROYECTO WHERE IDCLIENTE = [@PGS!IDPADRE] ORDER BY NOMBRE'),
    (3, '2', 2,    'Actividad', NULL, 1,
     'SELECT IDAGENDA AS ID, ASUNTO AS DESCRIPCION, FECHA, HORA FROM AGENDA WHERE IDPROYECTO = [@PGS!IDPADRE] ORDER BY FECHA, HORA');

INSERT INTO PRIMERVISTAZO_ITEM (ID, IDREPOSITORIO, IDPADRE, TIPO, NOMBRE, ORDEN, SQLCOND, SQLGROUP) VALUES
    (1, '1', NULL, 'C', 'Mis actividades', 1, NULL, NULL),
    (2, '1', 1,    'A', 'Pendientes',      1, 'WHERE IDCONTRATO = [@PGSCte!IDCONTRATO] AND ESTADO = 0', NULL),
    (3, '1', 1,    'A', 'Para hoy',        2, 'WHERE IDCONTRATO = [@PGSCte!IDCONTRATO] AND ESTADO = 0 AND ATRASADAHOYPLANIFICADA = 1', NULL),
    (4, '1', 1,    'A', 'Atrasadas',       3, 'WHERE IDCONTRATO = [@PGSCte!IDCONTRATO] AND ESTADO = 0 AND ATRASADAHOYPLANIFICADA = 0', NULL),
    (5, '1', NULL, 'C', 'Clientes',        2, NULL, NULL),
    (6, '1', 5,    'A', 'Por cliente y proyecto', 1, 'WHERE IDCONTRATO = [@PGSCte!IDCONTRATO]', 'NBCLIENTE;NBPROYECTO'),
    (7, '1', NULL, 'A', 'Todas',           3, 'WHERE IDCONTRATO = [@PGSCte!IDCONTRATO]', NULL);

-- A form to see a report and export a subform to Excel (on the sample records of ej_ficha): a
-- report element whose on-load calculation names the report (RUTAINFORME, TITULO, PARAMETROS,
-- ATRIBUTOS; shown by ReportViewer, or by Jasper with CONFIG_REPORTING_TIPO "jasper reports"),
-- and the record's lines as a subform with the Excel export button (property exportarexcel).
-- WFFormulario.aspx?form=ej_ficha.informe&id=1
INSERT INTO WF_CATALOGFORMULARIO (ID, NOMBRE, TITULO, TABLADATOS, NBCAMPOID, NOMBRECOLUMNAPADREID, ESTILO, MODORENDERIZACION, ANCHO, ALTO) VALUES
    (80, 'ej_ficha.informe', 'Informe de la ficha', 'ej_ficha', 'id', NULL, 0, 0, 760, 700);
INSERT INTO WF_CATALOGFORMULARIOBLOQUE (ID, IDFORMULARIO, TIPO, ORDEN, TITULO) VALUES
    (80, 80, 0, 1, 'Informe');
INSERT INTO WF_CATALOGCAMPO (IDFORMULARIO, IDBLOQUE, NOMBRE, TITULO, COLUMNNAME, IDTIPODATOS, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, OBLIGATORIO, FORMULARIO, CAMPOPADREID) VALUES
    (80, 80, 'nombre', 'Nombre', 'nombre', 1,  1,  20, 20, 320, 0,   false, NULL, NULL),
    (80, 80, 'lineas', 'Líneas', NULL,     20, 3, 400, 20, 700, 200, false, 'ej_fichalinea.linea', 'idficha');
INSERT INTO WF_CATALOGPROPIEDAD (TIPOCOMPONENTE, IDCOMPONENTE, IDFORMULARIO, NOMBRE, VALOR)
    SELECT 'C', ID, 80, 'exportarexcel', '1' FROM WF_CATALOGCAMPO WHERE IDFORMULARIO = 80 AND NOMBRE = 'lineas';
INSERT INTO WF_CATALOGELEMENTODISENO (IDFORMULARIO, IDBLOQUE, TIPO, NOMBRE, TITULO, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, CALCULO_ONLOAD) VALUES
    (80, 80, 7, 'INFORME', 'Informe', 2, 70, 20, 700, 300,
     'SELECT ''/Fichas/Resumen'' AS RUTAINFORME, ''Resumen de la ficha'' AS TITULO, ''ficha='' || [@PGSCte!IDREGISTRO] || '';nombre='' || [@PGS!nombre] AS PARAMETROS, ''showtoolbar=1'' AS ATRIBUTOS');
-- A button that opens the same report in a page of its own (the action OpenReport: title, path,
-- parameters, attributes): xls/WFReport.aspx, or WFJRView2.aspx with Jasper.
INSERT INTO WF_CATALOGELEMENTODISENO (IDFORMULARIO, IDBLOQUE, TIPO, NOMBRE, TITULO, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, ASINCRONO, CALCULO_ONCLICK) VALUES
    (80, 80, 1, 'ED_INFORME', 'Abrir el informe', 3, 20, 360, 160, 20, true,
     'SELECT ''[@PGSFunc!OpenReport(Resumen de la ficha, /Fichas/Resumen, ficha='' || [@PGSCte!IDREGISTRO] || '';nombre='' || [@PGS!nombre] || '', showtoolbar=1)]''');
