-- Calculations, their result functions and the rules of forms. Read and written by
-- _Apunte.cCalculo* (calculations run on this database), cCalculoAccionResultados and
-- cAccionResultadoCalculo (result functions), cEjecutorDeFuncionesResultado, cRegla*,
-- cGrupoReglaEjecucion (src/ReglaEjecuciones.vb).

-- Oracle's one-row table: calculations written for Oracle end in "FROM DUAL" (the code editor
-- adds it there), and run here unchanged.
CREATE VIEW DUAL AS SELECT 'X'::varchar(1) AS DUMMY;

-- The result functions of a calculation, [@PGSFunc!Nombre(p1, ...)]: one row per action
-- (TFR_ID, the value of cAccionResultadoCalculo.eTipoFuncion; TFR_NOMBRE, the name it is written
-- with, one of the enum's names). TFR_ASINCRONA false: the action can't be answered with browser
-- script in an ajax call; the form runs it in a postback instead.
CREATE TABLE a_TFR_TipoFuncionResultadoCalculo (
    TFR_ID           integer      NOT NULL PRIMARY KEY,
    TFR_NOMBRE       varchar(50)  NOT NULL,
    TFR_ASINCRONA    boolean      NOT NULL DEFAULT true,
    TFR_PARAMETROS   varchar(500),
    TFR_DESCRIPCION  varchar(500)
);
INSERT INTO a_TFR_TipoFuncionResultadoCalculo (TFR_ID, TFR_NOMBRE, TFR_ASINCRONA, TFR_PARAMETROS, TFR_DESCRIPCION) VALUES
 (0,  'DoNothing',                  true,  '', 'Stops the actions after it'),
 (1,  'Accion_continue',            true,  '', 'Nothing'),
 (2,  'Info',                       true,  'Mensaje', 'Shows a message (after a phase: MensajeAlUsuario; in a floating box: LightInfo)'),
 (3,  'OpenUrl',                    true,  'Url', 'Opens an address in a new window'),
 (4,  'Url',                        true,  'Url, Destino, Modal, Propiedades', 'Opens an address in a target (after a phase: AccionExecDirecturl)'),
 (5,  'OpenAgenda',                 true,  'IdAgenda, NuevaVentana', 'Opens an activity (after a phase: AccionExecDirecturl_Desdetarea)'),
 (6,  'ExeMacro',                   true,  'IdMacro, NuevaVentana', 'Creates the activity of a macro'),
 (7,  'UploadOpenPreview',          true,  'IdDato, Imprimir', 'Opens the print preview of an activity'),
 (8,  'Accion_OpenAttribute',       true,  'Atributo, IdRepositorio', 'Opens a first-glance attribute'),
 (9,  'Accion_OpenAttributeFolder', true,  'Carpeta, IdRepositorio', 'Opens a first-glance folder'),
 (10, 'Accion_OpenAttributeSearch', true,  'Busqueda', 'Opens a first-glance search'),
 (11, 'Accion_Download_File',       false, 'Tabla, Campo, Valor', 'Sends a file of a record'),
 (12, 'Accion_DownloadFileFromURL', true,  'Url', 'Downloads a file from an address'),
 (13, 'Accion_DownloadDBFile',      false, 'Tabla, CampoArchivo, Condicion, NombreFichero', 'Sends a file kept in the database'),
 (14, 'OpenRepositorio',            true,  'IdRepositorio, Campo, Valor', 'Opens a repository'),
 (15, 'Accion_OpenSubRepositorio',  false, '', 'Opens a sub-repository'),
 (16, 'OpenForm',                   true,  'Formulario, IdRegistro, Modo, Ventana', 'Opens a form for a record (in a floating box: LightAbrirFormulario)'),
 (17, 'ExportarExcel',              true,  'Formulario, CampoFormulario, IdRegistro, IdPadre', 'Exports a subform to Excel'),
 (18, 'Accion_OpenExceln',          true,  'Formulario, CampoFormulario, IdRegistro, IdPadre', 'Exports a subform to Excel'),
 (19, 'OpenReport',                 true,  'Titulo, Informe, Parametros, Atributos', 'Opens a report'),
 (20, 'Accion_OpenBe4Web',          false, 'Informe, Servidor, Base, Usuario, Password', 'Opens a Be4Web report'),
 (21, 'Accion_Upload_FileFromReport', true, 'Formulario, CampoXML, IdRegistro, Titulo, Informe, Parametros, Atributos', 'Stores a report in a file field'),
 (22, 'Accion_Inbox_Call',          false, 'IdConfiguracion, Usuario, CallMask, TelefonoInterno, TelefonoExterno, DatosExtra', 'Telephone call'),
 (23, 'Accion_Inbox_SMS',           false, 'IdConfiguracion, Usuario, IdSMS, Telefono, Remitente, Fecha, Mensaje', 'SMS'),
 (24, 'Accion_Invox_Contact',       false, 'IdConfiguracion, Usuario, CallMask, Telefono, Servicio, DatosExtra, IdContacto, Prioridad, FechaInicio, FechaExpiracion, FechaMaxima', 'Telephone contact'),
 (25, 'ExecUrl',                    true,  'Url', 'Calls an address'),
 (26, 'UpdateForm',                 false, 'Validar, Nivel', 'Saves the form'),
 (27, 'RebuildForm',                false, 'EnPadre', 'Rebuilds the form'),
 (28, 'RefreshForm',                false, 'EnPadre', 'Reloads the form'),
 (29, 'ReCalculaFormulario',        false, 'EnPadre', 'Runs the form''s calculations again'),
 (30, 'ChangeTab',                  true,  'Tab', 'Shows a tab of the form'),
 (31, 'CloseForm',                  false, 'EnPadre', 'Closes the form'),
 (32, 'ExecButton',                 false, 'Elemento, IdRegistro, IdPadre', 'Runs the OnClick of another button'),
 (39, 'SetValor',                   false, 'Formulario, IdRegistro, Campo, Valor', 'Writes a value in a record'),
 (40, 'Imprimir',                   true,  '', 'Print'),
 (41, 'Alert',                      true,  'Mensaje', 'Alert'),
 (42, 'EnviarMail',                 true,  '', 'Mail'),
 (43, 'Navegar',                    true,  '', 'Navigate'),
 (44, 'Confirmar',                  true,  '', 'Confirm'),
 (45, 'Copiar',                     true,  '', 'Copy'),
 (46, 'Borrar',                     true,  '', 'Delete'),
 (47, 'Nuevo',                      true,  '', 'New'),
 (48, 'ExcelGen',                   true,  'Plantilla, Formulario, IdRegistro, CampoFormulario, Hoja', 'Excel from a template');

-- Macros: predefined activities that exeMacro(IdMacro) creates, of an agenda type
-- (eCatalogAgenda) and, for a workflow or calendar, of a process.
CREATE TABLE MACRO (
    ID          serial       NOT NULL PRIMARY KEY,
    NOMBRE      varchar(200) NOT NULL,
    TIPO        integer      NOT NULL,
    WF_PROCESO  varchar(50)
);

-- Rules: conditions on the fields of a form (FORMULARIO) that give CAMPORESULTADO a value
-- (TIPO 0 assignment, 1 increment) and CAMPODICTAMEN a verdict. MOMENTO: 0 individual, 1 on
-- saving the form, 2 on advancing a phase, 3 in sequence. ORIGENTIPO: 0 one record, 1 several.
CREATE TABLE REGLA (
    ID              serial       NOT NULL PRIMARY KEY,
    NOMBRE          varchar(200) NOT NULL UNIQUE,
    TITULO          varchar(200),
    TIPO            integer      NOT NULL DEFAULT 0,
    MOMENTO         integer      NOT NULL DEFAULT 0,
    ORIGENTIPO      integer      NOT NULL DEFAULT 0,
    FORMULARIO      varchar(200) NOT NULL,
    CAMPORESULTADO  varchar(100),
    CAMPODICTAMEN   varchar(100),
    ACTIVA          boolean      NOT NULL DEFAULT true
);

-- The versions of a rule; the active one with the highest VERSION is in force.
CREATE TABLE REGLAVERSION (
    ID       serial    NOT NULL PRIMARY KEY,
    IDREGLA  integer   NOT NULL REFERENCES REGLA (ID),
    VERSION  integer   NOT NULL DEFAULT 1,
    FECHA    timestamp NOT NULL DEFAULT LOCALTIMESTAMP,
    ACTIVA   boolean   NOT NULL DEFAULT true,
    UNIQUE (IDREGLA, VERSION)
);

-- The conditions of a version (cReglaCondicion). IDPADRE: the condition that holds this one
-- (looked at only when it holds). Operand types: 0 none, 1 a field (NOMBREOPERADORn), 2 a value
-- (VALOROPERADORn). TIPOOPERADORCONDICION: 0 no condition, 1 =, 2 >, 3 >=, 4 <, 5 <=, 6 !=,
-- 7 between operands 2 and 3, 8 the SQL condition EXPRESION (with [@PGS!campo] variables).
-- TIPORESULTADO 1: when it holds it gives RESULTADO and DICTAMEN.
CREATE TABLE REGLACONDICION (
    ID                     serial        NOT NULL PRIMARY KEY,
    IDVERSION              integer       NOT NULL REFERENCES REGLAVERSION (ID),
    IDPADRE                integer       REFERENCES REGLACONDICION (ID),
    ORDEN                  integer       NOT NULL DEFAULT 0,
    DESCRIPCION            varchar(1000),
    TIPOOPERADOR1          integer       NOT NULL DEFAULT 1,
    NOMBREOPERADOR1        varchar(100),
    TIPOOPERADOR2          integer       NOT NULL DEFAULT 2,
    NOMBREOPERADOR2        varchar(100),
    VALOROPERADOR2         varchar(1000),
    TIPOOPERADOR3          integer       NOT NULL DEFAULT 2,
    NOMBREOPERADOR3        varchar(100),
    VALOROPERADOR3         varchar(1000),
    TIPOOPERADORCONDICION  integer       NOT NULL DEFAULT 0,
    EXPRESION              text,
    TIPORESULTADO          integer       NOT NULL DEFAULT 0,
    RESULTADO              varchar(1000),
    DICTAMEN               varchar(1000)
);

-- The rules run in a step of a process (IDHISTORIAL), each run as the XML that
-- cGrupoReglaEjecucion reads and ajxtool.EvaluacionDeReglas shows.
CREATE TABLE IF NOT EXISTS WF_HISTORIALPROCESO_REGLA (
    ID           serial       NOT NULL PRIMARY KEY,
    IDHISTORIAL  varchar(50)  NOT NULL,
    ORDEN        integer      NOT NULL DEFAULT 0,
    IDREGLA      integer,
    FECHA        timestamp    NOT NULL DEFAULT LOCALTIMESTAMP,
    XML          text         NOT NULL
);
CREATE INDEX IX_WF_HISTORIALPROCESO_REGLA ON WF_HISTORIALPROCESO_REGLA (IDHISTORIAL);

-- Plain data ---------------------------------------------------------------------------------

-- The buttons marked ASINCRONO run their OnClick without a postback (EjecutarCalculoAsincrono*);
-- the actions they can't answer with script go through the form's hidden button.
INSERT INTO SYS_OPCION (CLAVE, HABILITADO, VALOR, DESCRIPCION) VALUES
    ('CONFIG_FORM_BOTONES_ASINCRONOS', true, NULL, 'Buttons of forms marked asynchronous run their OnClick without a postback')
ON CONFLICT (CLAVE) DO NOTHING;

-- A macro: a new purchase request (the sample process of 040_process.sql, agenda type 5).
INSERT INTO MACRO (NOMBRE, TIPO, WF_PROCESO) VALUES ('Nueva solicitud de compra', 5, '1');

-- The sample form of calculations, ej_ficha.calculos, over the sample records of 020_forms.sql
-- (WFFormulario.aspx?form=ej_ficha.calculos&id=1):
--  * field importe: its calculation (run when unidades or precio change) gives its value, and
--    makes it read-only;
--  * the form's general calculation gives importe too (one column per field);
--  * tab "Cálculos": its OnLoad gives its title; tab "Condiciones" is hidden without units;
--  * label ED_RESUMEN: its OnLoad gives its text;
--  * buttons, each with its OnClick returning result functions: open the sample record, save
--    the amount and refresh (with a validation first), show a message, export the lines to
--    Excel, call an address, run another button.
INSERT INTO WF_CATALOGFORMULARIO (NOMBRE, TITULO, TABLADATOS, NBCAMPOID, ESTILO, MODORENDERIZACION, ANCHO, ALTO, CALCULO) VALUES
    ('ej_ficha.calculos', 'Cálculos de ejemplo', 'ej_ficha', 'id', 0, 0, 760, 360,
     'SELECT [@PGS!unidades] * [@PGS!precio] AS importe');

INSERT INTO WF_CATALOGFORMULARIOBLOQUE (IDFORMULARIO, TIPO, ORDEN, TITULO, CALCULO_ONLOAD)
SELECT ID, 0, 1, 'Cálculos', 'SELECT ''Cálculos de '' || [@PGS!nombre] AS resultado' FROM WF_CATALOGFORMULARIO WHERE NOMBRE = 'ej_ficha.calculos'
UNION ALL
SELECT ID, 0, 2, 'Condiciones', 'SELECT CASE WHEN [@PGS!unidades] > 0 THEN 1 ELSE 0 END AS visible' FROM WF_CATALOGFORMULARIO WHERE NOMBRE = 'ej_ficha.calculos';

INSERT INTO WF_CATALOGCAMPO (IDFORMULARIO, IDBLOQUE, NOMBRE, TITULO, COLUMNNAME, IDTIPODATOS, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, CALCULO, CALCULO_ASINCRONO)
SELECT F.ID, B.ID, C.NOMBRE, C.TITULO, C.NOMBRE, C.TIPO, C.ORDEN, C.PTOP, C.PLEFT, C.WIDTH, 0, C.CALCULO, C.ASINCRONO
FROM WF_CATALOGFORMULARIO F
JOIN WF_CATALOGFORMULARIOBLOQUE B ON B.IDFORMULARIO = F.ID AND B.ORDEN = 1
CROSS JOIN (VALUES
    ('nombre',   'Nombre',   1,  1, 40,  20, 320, NULL, false),
    ('unidades', 'Unidades', 3,  2, 90,  20, 120, NULL, false),
    ('precio',   'Precio',   4,  3, 90, 200, 120, NULL, false),
    ('importe',  'Importe',  26, 4, 90, 380, 120,
     'SELECT COALESCE([@PGS!unidades], 0) * COALESCE([@PGS!precio], 0) AS resultado, 0 AS escritura, CASE WHEN COALESCE([@PGS!unidades], 0) * COALESCE([@PGS!precio], 0) > 1000 THEN ''PWResaltado'' ELSE '''' END AS cssclass', true)
) AS C (NOMBRE, TITULO, TIPO, ORDEN, PTOP, PLEFT, WIDTH, CALCULO, ASINCRONO)
WHERE F.NOMBRE = 'ej_ficha.calculos';

INSERT INTO WF_CATALOGCAMPO (IDFORMULARIO, IDBLOQUE, NOMBRE, TITULO, COLUMNNAME, IDTIPODATOS, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT)
SELECT F.ID, B.ID, 'prioridad', 'Prioridad', 'prioridad', 103, 1, 40, 20, 200, 0
FROM WF_CATALOGFORMULARIO F JOIN WF_CATALOGFORMULARIOBLOQUE B ON B.IDFORMULARIO = F.ID AND B.ORDEN = 2
WHERE F.NOMBRE = 'ej_ficha.calculos';

INSERT INTO WF_CATALOGELEMENTODISENO (IDFORMULARIO, IDBLOQUE, TIPO, NOMBRE, TITULO, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, ASINCRONO, CALCULO_ONLOAD, CALCULO_ONCLICK, CALCULO_VALIDAR)
SELECT F.ID, B.ID, 1, E.NOMBRE, E.TITULO, E.ORDEN, E.PTOP, E.PLEFT, E.WIDTH, 20, E.ASINCRONO, E.ONLOAD, E.ONCLICK, E.VALIDAR
FROM WF_CATALOGFORMULARIO F
JOIN WF_CATALOGFORMULARIOBLOQUE B ON B.IDFORMULARIO = F.ID AND B.ORDEN = 1
CROSS JOIN (VALUES
    ('ED_RESUMEN', 'Resumen', 10, 140, 20, 700, false,
     'SELECT [@PGS!unidades] || '' x '' || [@PGS!precio] || '' = '' || [@PGS!importe] AS resultado', NULL, NULL),
    ('ED_ABRIR', 'Abrir la ficha', 11, 190, 20, 160, true, NULL,
     'SELECT ''[@PGSFunc!OpenForm(ej_ficha.ficha, '' || [@PGSCte!IDREGISTRO] || '', 1)]''', NULL),
    ('ED_GUARDAR', 'Guardar importe', 12, 190, 200, 160, false, NULL,
     'SELECT ''[@PGSFunc!SetValor(ej_ficha.calculos, '' || [@PGSCte!IDREGISTRO] || '', importe, '' || COALESCE([@PGS!unidades], 0) * COALESCE([@PGS!precio], 0) || '')][@PGSFunc!RefreshForm()]''',
     'SELECT CASE WHEN [@PGS!unidades] > 1000 THEN ''Demasiadas unidades'' END AS mensaje'),
    ('ED_INFO', 'Importe', 13, 190, 380, 160, true, NULL,
     'SELECT ''[@PGSFunc!Info(''''Importe de '' || [@PGS!nombre] || '': '' || COALESCE([@PGS!importe], 0) || '''''')]''', NULL),
    ('ED_EXCEL', 'Líneas a Excel', 14, 240, 20, 160, true, NULL,
     'SELECT ''[@PGSFunc!ExportarExcel(ej_ficha.ficha, lineas, '' || [@PGSCte!IDREGISTRO] || '')]''', NULL),
    ('ED_URL', 'Abrir la web', 15, 240, 200, 160, true, NULL,
     'SELECT ''[@PGSFunc!Url('' || [@PGS!web] || '', _blank)]''', NULL)
) AS E (NOMBRE, TITULO, ORDEN, PTOP, PLEFT, WIDTH, ASINCRONO, ONLOAD, ONCLICK, VALIDAR)
WHERE F.NOMBRE = 'ej_ficha.calculos';

INSERT INTO WF_CATALOGCAMPO (IDFORMULARIO, IDBLOQUE, NOMBRE, TITULO, COLUMNNAME, IDTIPODATOS, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT)
SELECT F.ID, B.ID, 'web', 'Web', 'web', 25, 5, 40, 380, 320, 0
FROM WF_CATALOGFORMULARIO F JOIN WF_CATALOGFORMULARIOBLOQUE B ON B.IDFORMULARIO = F.ID AND B.ORDEN = 1
WHERE F.NOMBRE = 'ej_ficha.calculos';

-- A field worked out in JScript (kept in no column): the VAT of importe, calculated again
-- whenever importe is (so a change of unidades or precio reaches it through importe's own
-- calculation).
INSERT INTO WF_CATALOGCAMPO (IDFORMULARIO, IDBLOQUE, NOMBRE, TITULO, COLUMNNAME, IDTIPODATOS, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, CALCULO, CALCULO_ASINCRONO)
SELECT F.ID, B.ID, 'iva', 'IVA (21%)', NULL, 26, 6, 90, 560, 120, 0,
       '/*[type=jscript]*/ ({resultado: Math.round(Number($F.getValue(''importe'')) * 21) / 100, escritura: 0})', true
FROM WF_CATALOGFORMULARIO F JOIN WF_CATALOGFORMULARIOBLOQUE B ON B.IDFORMULARIO = F.ID AND B.ORDEN = 1
WHERE F.NOMBRE = 'ej_ficha.calculos';

-- Tab "Condiciones" also lists the record's lines with a box to pick each one (property
-- modoseleccion 4: several rows, each with its box); a pick is kept at once, without saving the
-- form (ajxtool.SeleccionaEnBD), in the lines' column SELECCIONADA (property columnaseleccion).
ALTER TABLE EJ_FICHALINEA ADD COLUMN SELECCIONADA boolean NOT NULL DEFAULT false;
INSERT INTO WF_CATALOGCAMPO (IDFORMULARIO, IDBLOQUE, NOMBRE, TITULO, COLUMNNAME, IDTIPODATOS, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, FORMULARIO, CAMPOPADREID)
SELECT F.ID, B.ID, 'lineassel', 'Líneas a pedir', NULL, 20, 2, 90, 20, 700, 160, 'ej_fichalinea.linea', 'idficha'
FROM WF_CATALOGFORMULARIO F JOIN WF_CATALOGFORMULARIOBLOQUE B ON B.IDFORMULARIO = F.ID AND B.ORDEN = 2
WHERE F.NOMBRE = 'ej_ficha.calculos';
INSERT INTO WF_CATALOGPROPIEDAD (TIPOCOMPONENTE, IDCOMPONENTE, IDFORMULARIO, NOMBRE, VALOR)
SELECT 'C', C.ID, C.IDFORMULARIO, P.NOMBRE, P.VALOR
FROM WF_CATALOGCAMPO C JOIN WF_CATALOGFORMULARIO F ON F.ID = C.IDFORMULARIO
CROSS JOIN (VALUES ('modoseleccion', '4'), ('columnaseleccion', 'seleccionada')) AS P (NOMBRE, VALOR)
WHERE F.NOMBRE = 'ej_ficha.calculos' AND C.NOMBRE = 'lineassel';

-- A button that runs another: ExecButton(element, record) runs ED_GUARDAR's OnClick.
INSERT INTO WF_CATALOGELEMENTODISENO (IDFORMULARIO, IDBLOQUE, TIPO, NOMBRE, TITULO, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, CALCULO_ONCLICK)
SELECT F.ID, B.ID, 1, 'ED_OTRO', 'Como Guardar importe', 16, 240, 380, 160, 20,
       'SELECT ''[@PGSFunc!ExecButton(' || E.ID || ', '' || [@PGSCte!IDREGISTRO] || '')]'''
FROM WF_CATALOGFORMULARIO F
JOIN WF_CATALOGFORMULARIOBLOQUE B ON B.IDFORMULARIO = F.ID AND B.ORDEN = 1
JOIN WF_CATALOGELEMENTODISENO E ON E.IDFORMULARIO = F.ID AND E.NOMBRE = 'ED_GUARDAR'
WHERE F.NOMBRE = 'ej_ficha.calculos';

-- A rule on that form: the priority by amount (assignment: the first group that holds).
-- WSProceso_ExeRule('prioridad_por_importe', <record>) writes it in the record's field
-- prioridad (1 high, 2 medium, 3 low).
INSERT INTO REGLA (NOMBRE, TITULO, TIPO, MOMENTO, ORIGENTIPO, FORMULARIO, CAMPORESULTADO) VALUES
    ('prioridad_por_importe', 'Prioridad según el importe', 0, 0, 0, 'ej_ficha.calculos', 'prioridad');
INSERT INTO REGLAVERSION (IDREGLA, VERSION) SELECT ID, 1 FROM REGLA WHERE NOMBRE = 'prioridad_por_importe';
INSERT INTO REGLACONDICION (IDVERSION, ORDEN, DESCRIPCION, TIPOOPERADOR1, NOMBREOPERADOR1, TIPOOPERADOR2, VALOROPERADOR2, TIPOOPERADOR3, VALOROPERADOR3, TIPOOPERADORCONDICION, EXPRESION, TIPORESULTADO, RESULTADO, DICTAMEN)
SELECT V.ID, C.ORDEN, C.DESCRIPCION, C.T1, C.OP1, 2, C.V2, 2, C.V3, C.COND, C.EXPR, 1, C.RES, C.DICT
FROM REGLAVERSION V JOIN REGLA R ON R.ID = V.IDREGLA
CROSS JOIN (VALUES
    (1, 'Importe alto',  1, 'importe', '1000', NULL,  3, NULL, '1', 'Requiere aprobación'),
    (2, 'Importe medio', 1, 'importe', '100',  '999.99', 7, NULL, '2', NULL),
    (3, 'Resto',         0, NULL,      NULL,   NULL,  0, NULL, '3', NULL)
) AS C (ORDEN, DESCRIPCION, T1, OP1, V2, V3, COND, EXPR, RES, DICT)
WHERE R.NOMBRE = 'prioridad_por_importe';
-- Within the high group, a record with more than 100 units is also high, with its own verdict
-- (an SQL condition).
INSERT INTO REGLACONDICION (IDVERSION, IDPADRE, ORDEN, DESCRIPCION, TIPOOPERADOR1, TIPOOPERADORCONDICION, EXPRESION, TIPORESULTADO, RESULTADO, DICTAMEN)
SELECT C.IDVERSION, C.ID, 1, 'Muchas unidades', 0, 8, '[@PGS!unidades] > 100', 1, '1', 'Pedido grande'
FROM REGLACONDICION C JOIN REGLAVERSION V ON V.ID = C.IDVERSION JOIN REGLA R ON R.ID = V.IDREGLA
WHERE R.NOMBRE = 'prioridad_por_importe' AND C.ORDEN = 1 AND C.IDPADRE IS NULL;

-- One recorded execution of that rule in the first step of the sample process (history 1), as
-- ajxtool.EvaluacionDeReglas('1') shows it.
INSERT INTO WF_HISTORIALPROCESO_REGLA (IDHISTORIAL, ORDEN, IDREGLA, XML)
SELECT '1', 1, ID,
 '<gre momento="2" nombre="prioridad_por_importe" fecha="01/03/2024 09:30:00" regla="Prioridad según el importe" respuesta="Enviar" tregla="0" ejecmultiple="0" nres="Prioridad" ndict="">'
 || '<grupo><cond op1nb="Importe" op1="42.00" cond="¬&gt;=" op2="1000" eval="0" asig="0" /></grupo>'
 || '<grupo><cond op1nb="Importe" op1="42.00" cond="¬Entre" op2="100" op3="999.99" eval="0" asig="0" /></grupo>'
 || '<grupo><cond op1nb="Resto" cond="¬Sin condición" eval="1" asig="1" res="3" dict="" /></grupo></gre>'
FROM REGLA WHERE NOMBRE = 'prioridad_por_importe';

-- The HTML a form loads after it is shown (ajxtool.ContenidoHTMLAsincrono(Id, procedure)): a
-- summary of a sample record, for the user's contract.
CREATE FUNCTION PA_EJ_FICHA_RESUMEN(ID integer, CONTRATO double precision) RETURNS TABLE (HTML text) AS $$
    SELECT '<div class="PWResumen"><b>' || replace(replace(replace(F.NOMBRE, '&', '&amp;'), '<', '&lt;'), '>', '&gt;') || '</b>: '
           || COALESCE(F.UNIDADES, 0) || ' x ' || COALESCE(F.PRECIO, 0) || ' = ' || COALESCE(F.IMPORTE, 0)
           || ' (' || (SELECT COUNT(*) FROM EJ_FICHALINEA L WHERE L.IDFICHA = F.ID) || ' líneas)</div>'
    FROM EJ_FICHA F WHERE F.ID = PA_EJ_FICHA_RESUMEN.ID
$$ LANGUAGE sql STABLE;
