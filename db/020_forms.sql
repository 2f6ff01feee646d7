-- Forms: the catalogue of forms (WF_CATALOGFORMULARIO) with their tabs and blocks, fields and
-- design elements, the data types of the fields with the options of combos and lists, the
-- properties of every component, and the users' preferences. Read and written by
-- _Apunte.cCatalogFormulario, cCatalogFormularioBloque/Tab, cCatalogProcesoCampo (and its _*
-- subclasses), cCatalogFormularioElementoDiseno, cCatalogFormularioTipoDatos, cListaDePropiedades
-- and cPreferenciasDeUsuario; shown by the form control (cControlFormulario, cControlCampo*) in
-- WFFormulario.aspx?form=&id=. Flags are boolean; sizes and positions are pixels.

-- Data types. TIPOCAMPO is the kind of data (eTipoCampoformulario), which decides the column type
-- and the control; CATALOGTIPOCONTROL picks another control for it (NIF, CIFNIF, CCC, CCCCORTO, IMAGEN,
-- MAIL, AUTOCOMPLETE, EMERGENTE, EMPLEADO, EMPLEADOAUTOCOMPLETE, CONTACTO, PROYECTO, AVANZADO,
-- CULTURA, DD, HTML, COMBOABIERTO, PADRECOMBO, VISOR, EDITABLE, KANBAN, AGENDA). The options of a
-- combo or list are the rows (clave, nombre[, clavepadre, idicon]) of SQLITEMS, else its
-- WF_CATALOGTIPODATOSITEM. A dependent combo's type names its parent type (IDTIPODATOSPADRE): its
-- options carry the parent option's key (CLAVEPADRE), or SQLINITHIJO gives them for a parent value
-- ([@PGSCte!VALORPADRE]). The basic types keep the id of their kind.
CREATE TABLE WF_CATALOGTIPODATOS (
    ID                    serial        NOT NULL PRIMARY KEY,
    NOMBRE                varchar(200)  NOT NULL,
    TIPOCAMPO             integer       NOT NULL DEFAULT 1,
    CATALOGTIPOCONTROL    varchar(50),
    SQLITEMS              text,
    SQLINITHIJO           text,
    IDTIPODATOSPADRE      integer       REFERENCES WF_CATALOGTIPODATOS (ID),
    LONGITUD              integer       NOT NULL DEFAULT 0,
    DECIMALES             integer       NOT NULL DEFAULT 0,
    MULTIPLE              boolean       NOT NULL DEFAULT false,
    AUTOCOMPLETE          boolean       NOT NULL DEFAULT false,
    VISTAENARBOL          boolean       NOT NULL DEFAULT false,
    VISTACONAGRUPACIONES  boolean       NOT NULL DEFAULT false,
    PERMITIRALTAS         boolean       NOT NULL DEFAULT false
);

-- The options of combos and lists: CLAVE is what the field keeps, NOMBRE the text shown (a word).
CREATE TABLE WF_CATALOGTIPODATOSITEM (
    ID           serial        NOT NULL PRIMARY KEY,
    IDTIPODATOS  integer       NOT NULL REFERENCES WF_CATALOGTIPODATOS (ID) ON DELETE CASCADE,
    CLAVE        varchar(100)  NOT NULL,
    NOMBRE       varchar(500)  NOT NULL,
    ORDEN        integer       NOT NULL DEFAULT 0,
    IDICON       varchar(100),
    CLAVEPADRE   varchar(100),
    UNIQUE (IDTIPODATOS, CLAVE)
);

-- Forms. NOMBRE is "table.name"; TABLADATOS is the table of its records, NBCAMPOID its key column,
-- NOMBRECOLUMNAPADREID the column that holds the parent record of a subform's rows. ESTILO is how
-- tabs are shown (cCatalogFormulario.eEstiloTabs), MODORENDERIZACION the layout (0 positions in
-- pixels, 1 responsive grid), NCOL the columns of a responsive layout, ANCHO/ALTO its size.
-- CALCULO is the form's general calculation, SQL_DESPUESDEMODIFICAR the action after a save that
-- changed something. ESQUEMAXML keeps the XSD of its XML (cEsquemaXMLGenerador).
CREATE TABLE WF_CATALOGFORMULARIO (
    ID                      serial        NOT NULL PRIMARY KEY,
    NOMBRE                  varchar(200)  NOT NULL UNIQUE,
    TITULO                  varchar(500),
    TABLADATOS              varchar(128),
    NBCAMPOID               varchar(128)  NOT NULL DEFAULT 'id',
    NOMBRECOLUMNAPADREID    varchar(128),
    ESTILO                  integer       NOT NULL DEFAULT 0,
    MODORENDERIZACION       integer       NOT NULL DEFAULT 0,
    NCOL                    integer       NOT NULL DEFAULT 1,
    ANCHO                   integer       NOT NULL DEFAULT 0,
    ALTO                    integer       NOT NULL DEFAULT 0,
    VERSIONESQUEMA          integer       NOT NULL DEFAULT 1,
    CALCULO                 text,
    SQL_DESPUESDEMODIFICAR  text,
    ESQUEMAXML              text,
    FECHAMODIFICACION       timestamp     NOT NULL DEFAULT LOCALTIMESTAMP
);

-- Tabs (TIPO 0) and blocks inside them (TIPO 1, IDBLOQUEPADRE). A tab is shown with TITULO (a
-- word); ESTATICO keeps it out of the tab bar; CALCULO_ONLOAD may hide it or make it read-only.
-- NCOLXS..NCOLLG: the grid columns it takes in a responsive form.
CREATE TABLE WF_CATALOGFORMULARIOBLOQUE (
    ID               serial        NOT NULL PRIMARY KEY,
    IDFORMULARIO     integer       NOT NULL REFERENCES WF_CATALOGFORMULARIO (ID) ON DELETE CASCADE,
    IDBLOQUEPADRE    integer       REFERENCES WF_CATALOGFORMULARIOBLOQUE (ID) ON DELETE CASCADE,
    TIPO             integer       NOT NULL DEFAULT 0,
    ORDEN            integer       NOT NULL DEFAULT 0,
    TITULO           varchar(500),
    VISIBLE          boolean       NOT NULL DEFAULT true,
    SOLOLECTURA      boolean       NOT NULL DEFAULT false,
    ESTATICO         boolean       NOT NULL DEFAULT false,
    CSSCLASS         varchar(200),
    CSSCLASSPULSADO  varchar(200),
    PRIMEROENLINEA   boolean       NOT NULL DEFAULT false,
    NCOLXS           integer,
    NCOLSM           integer,
    NCOLMD           integer,
    NCOLLG           integer,
    CALCULO_ONLOAD   text
);
CREATE INDEX IX_WF_CATALOGFORMULARIOBLOQUE_F ON WF_CATALOGFORMULARIOBLOQUE (IDFORMULARIO);

-- Fields. NOMBRE names it in calculations ([@PGS!name]); COLUMNNAME is the column of the form's
-- table that keeps its value (none for a subform); IDTIPODATOS its data type. PTOP/PLEFT/WIDTH/
-- HEIGHT place it (YLABEL its label, above the field when null). CAMPOPADRE names the parent combo
-- of a dependent combo. A subform field (kind 20) shows the rows of form FORMULARIO whose column
-- CAMPOPADREID holds this record's id, with the columns of FORMULARIOCOLUMNAS (FORMULARIO when
-- null). CALCULO runs when the field changes (CALCULO_ASINCRONO: without a postback).
CREATE TABLE WF_CATALOGCAMPO (
    ID                  serial        NOT NULL PRIMARY KEY,
    IDFORMULARIO        integer       NOT NULL REFERENCES WF_CATALOGFORMULARIO (ID) ON DELETE CASCADE,
    IDBLOQUE            integer       REFERENCES WF_CATALOGFORMULARIOBLOQUE (ID) ON DELETE SET NULL,
    NOMBRE              varchar(200)  NOT NULL,
    TITULO              varchar(500),
    COLUMNNAME          varchar(128),
    IDTIPODATOS         integer       REFERENCES WF_CATALOGTIPODATOS (ID),
    TIPOCAMPOID         integer,
    ORDEN               integer       NOT NULL DEFAULT 0,
    PTOP                integer       NOT NULL DEFAULT 0,
    PLEFT               integer       NOT NULL DEFAULT 0,
    YLABEL              integer,
    WIDTH               integer       NOT NULL DEFAULT 0,
    HEIGHT              integer       NOT NULL DEFAULT 0,
    OBLIGATORIO         boolean       NOT NULL DEFAULT false,
    SOLOLECTURA         boolean       NOT NULL DEFAULT false,
    VISIBLE             boolean       NOT NULL DEFAULT true,
    VISIBLEENTABLA      boolean       NOT NULL DEFAULT true,
    VALORXDEFECTO       varchar(1000),
    AYUDA               varchar(1000),
    LONGITUD            integer,
    DECIMALES           integer,
    PASSWORD            boolean       NOT NULL DEFAULT false,
    CSSCLASS            varchar(200),
    CAMPOPADRE          varchar(200),
    FORMULARIO          varchar(200),
    FORMULARIOCOLUMNAS  varchar(200),
    CAMPOPADREID        varchar(128),
    CATALOGO            varchar(200),
    CALCULO             text,
    CALCULO_ASINCRONO   boolean       NOT NULL DEFAULT false,
    CALCULO_ONLOAD      text,
    CALCULO_ONCLICK     text,
    CALCULO_VALIDAR     text,
    NCOLXS              integer,
    NCOLSM              integer,
    NCOLMD              integer,
    NCOLLG              integer,
    UNIQUE (IDFORMULARIO, NOMBRE)
);
CREATE INDEX IX_WF_CATALOGCAMPO_F ON WF_CATALOGCAMPO (IDFORMULARIO);

-- Design elements (cCatalogFormularioElementoDiseno.eTipoElementoDiseno): 1 text, 2 line,
-- 3 image (DATOS), 4 iframe (URL), 5 HTML, 6 subform, 7 container, 8 embedded application. Their
-- calculations: CALCULO_ONLOAD (text, visibility), CALCULO_ONCLICK (actions, after MSJCONFIRM),
-- CALCULO_ONHOVER, CALCULO_VALIDAR.
CREATE TABLE WF_CATALOGELEMENTODISENO (
    ID               serial        NOT NULL PRIMARY KEY,
    IDFORMULARIO     integer       NOT NULL REFERENCES WF_CATALOGFORMULARIO (ID) ON DELETE CASCADE,
    IDBLOQUE         integer       REFERENCES WF_CATALOGFORMULARIOBLOQUE (ID) ON DELETE SET NULL,
    TIPO             integer       NOT NULL DEFAULT 1,
    NOMBRE           varchar(200),
    TITULO           varchar(1000),
    SUBTITULO        varchar(1000),
    ORDEN            integer       NOT NULL DEFAULT 0,
    PTOP             integer       NOT NULL DEFAULT 0,
    PLEFT            integer       NOT NULL DEFAULT 0,
    WIDTH            integer       NOT NULL DEFAULT 0,
    HEIGHT           integer       NOT NULL DEFAULT 0,
    CSSCLASS         varchar(200),
    VISIBLE          boolean       NOT NULL DEFAULT true,
    PRIMEROENLINEA   boolean       NOT NULL DEFAULT false,
    MSJAYUDA         varchar(1000),
    MSJCONFIRM       varchar(1000),
    FONTFAMILY       varchar(100),
    FONTSIZE         varchar(20),
    FONTCOLOR        varchar(50),
    FONTBOLD         boolean       NOT NULL DEFAULT false,
    FONTITALIC       boolean       NOT NULL DEFAULT false,
    FONTUNDERLINE    boolean       NOT NULL DEFAULT false,
    COLOR            varchar(50),
    HTML             text,
    URL              varchar(2000),
    DATOS            bytea,
    ASINCRONO        boolean       NOT NULL DEFAULT false,
    CALCULO_ONLOAD   text,
    CALCULO_ONCLICK  text,
    CALCULO_ONHOVER  text,
    CALCULO_VALIDAR  text,
    NCOLXS           integer,
    NCOLSM           integer,
    NCOLMD           integer,
    NCOLLG           integer
);
CREATE INDEX IX_WF_CATALOGELEMENTODISENO_F ON WF_CATALOGELEMENTODISENO (IDFORMULARIO);

-- The properties of the components beyond their columns, by kind of component (F form, T tab,
-- B block, C field, E design element, D data type) and id; IDFORMULARIO is the form they belong
-- to (null for data types).
CREATE TABLE WF_CATALOGPROPIEDAD (
    ID              serial        NOT NULL PRIMARY KEY,
    TIPOCOMPONENTE  varchar(1)    NOT NULL,
    IDCOMPONENTE    integer       NOT NULL,
    IDFORMULARIO    integer,
    NOMBRE          varchar(100)  NOT NULL,
    VALOR           text,
    UNIQUE (TIPOCOMPONENTE, IDCOMPONENTE, NOMBRE)
);
CREATE INDEX IX_WF_CATALOGPROPIEDAD_F ON WF_CATALOGPROPIEDAD (IDFORMULARIO);

-- The properties each kind of component may have, as the designer offers them: TIPOVALOR is
-- cPropiedad.eTipoValor (0 text, 1 yes/no, 2 integer, 3 decimal, 4 combo, 5 editable combo,
-- 6 date, 7 date and time, 8 script), VALORESPARACOMBO "key=text;...". COLUMNA: the property is
-- that column of the component's catalog row.
CREATE TABLE WF_CATALOGPROPIEDADPOSIBLE (
    TIPOCOMPONENTE       varchar(1)     NOT NULL,
    NOMBRE               varchar(100)   NOT NULL,
    TITULO               varchar(200),
    GRUPO                varchar(100),
    DESCRIPCION          varchar(1000),
    TIPOVALOR            integer        NOT NULL DEFAULT 0,
    VALORXDEFECTO        varchar(1000),
    VALORESPARACOMBO     varchar(2000),
    MODIFICABLEXDISENIO  boolean        NOT NULL DEFAULT true,
    REFRESCAR            boolean        NOT NULL DEFAULT false,
    COLUMNA              varchar(128),
    ORDEN                integer        NOT NULL DEFAULT 0,
    PRIMARY KEY (TIPOCOMPONENTE, NOMBRE)
);

-- The preferences of each user (by DNI): a value by key.
CREATE TABLE SYS_PREFERENCIAUSUARIO (
    DNI    varchar(50)   NOT NULL,
    CLAVE  varchar(200)  NOT NULL,
    VALOR  text,
    PRIMARY KEY (DNI, CLAVE)
);

-- Plain data ---------------------------------------------------------------------------------

-- The basic data types, one per kind (id = kind); an image (17) is a file with the control IMAGEN.
INSERT INTO WF_CATALOGTIPODATOS (ID, NOMBRE, TIPOCAMPO, LONGITUD, DECIMALES) VALUES
    (1,  'Texto',                      1,  255, 0),
    (2,  'Texto largo',                2,  0,   0),
    (3,  'Número entero',              3,  0,   0),
    (4,  'Número decimal',             4,  0,   2),
    (5,  'Fecha',                      5,  0,   0),
    (6,  'Fecha y hora',               6,  0,   0),
    (7,  'Fecha y hora con segundos',  7,  0,   0),
    (8,  'Hora',                       8,  0,   0),
    (9,  'Sí/No',                      9,  0,   0),
    (15, 'Correo electrónico',         15, 200, 0),
    (16, 'Texto HTML',                 16, 0,   0),
    (18, 'Archivo',                    18, 255, 0),
    (19, 'PDF',                        19, 255, 0),
    (20, 'Formulario',                 20, 0,   0),
    (22, 'Diagrama',                   22, 0,   0),
    (23, 'Diagrama de proceso',        23, 0,   0),
    (24, 'Editor de código',           24, 0,   0),
    (25, 'Enlace web',                 25, 500, 0),
    (26, 'Moneda',                     26, 0,   2),
    (27, 'Contraseña',                 27, 100, 0),
    (28, 'Teléfono',                   28, 20,  0);
INSERT INTO WF_CATALOGTIPODATOS (ID, NOMBRE, TIPOCAMPO, CATALOGTIPOCONTROL, LONGITUD) VALUES
    (17, 'Imagen',                     18, 'IMAGEN', 255);

-- Types with their own control or options (used by the sample form).
INSERT INTO WF_CATALOGTIPODATOS (ID, NOMBRE, TIPOCAMPO, CATALOGTIPOCONTROL, IDTIPODATOSPADRE, LONGITUD, MULTIPLE) VALUES
    (100, 'NIF',             1,  'NIF',  NULL, 15,  false),
    (101, 'Cuenta bancaria', 1,  'CCC',  NULL, 20,  false),
    (102, 'Color',           10, NULL,   NULL, 100, false),
    (103, 'Prioridad',       10, 'HTML', NULL, 100, false),
    (104, 'Provincia',       10, NULL,   NULL, 100, false),
    (105, 'Municipio',       10, NULL,   104,  100, false),
    (106, 'Categoría',       12, NULL,   NULL, 100, false),
    (107, 'Tamaño',          11, NULL,   NULL, 100, false),
    (108, 'CIF/NIF',         1,  'CIFNIF', NULL, 15, false),
    (109, 'Texto con sugerencias', 1, 'AUTOCOMPLETE', NULL, 100, false),
    (110, 'Empleado',        1,  'EMPLEADOAUTOCOMPLETE', NULL, 20, false);
SELECT setval('wf_catalogtipodatos_id_seq', 1000, false);

INSERT INTO WF_CATALOGTIPODATOSITEM (IDTIPODATOS, CLAVE, NOMBRE, ORDEN, CLAVEPADRE) VALUES
    (102, 'R', 'Rojo', 1, NULL), (102, 'V', 'Verde', 2, NULL), (102, 'A', 'Azul', 3, NULL),
    (103, '1', 'Alta', 1, NULL), (103, '2', 'Media', 2, NULL), (103, '3', 'Baja', 3, NULL),
    (104, '28', 'Madrid', 1, NULL), (104, '08', 'Barcelona', 2, NULL), (104, '46', 'Valencia', 3, NULL),
    (105, '28079', 'Madrid', 1, '28'), (105, '28005', 'Alcalá de Henares', 2, '28'), (105, '28065', 'Getafe', 3, '28'),
    (105, '08019', 'Barcelona', 1, '08'), (105, '08101', 'L''Hospitalet de Llobregat', 2, '08'), (105, '08279', 'Terrassa', 3, '08'),
    (105, '46250', 'Valencia', 1, '46'), (105, '46102', 'Gandia', 2, '46'), (105, '46220', 'Sagunto', 3, '46'),
    (106, 'CLI', 'Cliente', 1, NULL), (106, 'PRO', 'Proveedor', 2, NULL), (106, 'COL', 'Colaborador', 3, NULL),
    (107, 'S', 'Pequeño', 1, NULL), (107, 'M', 'Mediano', 2, NULL), (107, 'L', 'Grande', 3, NULL);

-- A few properties the designer offers (those the sample uses among them).
INSERT INTO WF_CATALOGPROPIEDADPOSIBLE (TIPOCOMPONENTE, NOMBRE, TITULO, GRUPO, DESCRIPCION, TIPOVALOR, VALORXDEFECTO, COLUMNA, ORDEN) VALUES
    ('F', 'titulo',        'Título',                'General', 'Título del formulario', 0, NULL, 'titulo', 1),
    ('F', 'sql_validar',   'Validación',            'Cálculos', 'SQL que devuelve el mensaje de error al validar (vacío: válido)', 8, NULL, NULL, 10),
    ('C', 'titulo',        'Título',                'General', 'Título del campo', 0, NULL, 'titulo', 1),
    ('C', 'obligatorio',   'Obligatorio',           'General', 'El campo debe tener valor para guardar', 1, '0', 'obligatorio', 2),
    ('C', 'sololectura',   'Sólo lectura',          'General', 'El campo no se puede modificar', 1, '0', 'sololectura', 3),
    ('C', 'ayuda',         'Ayuda',                 'General', 'Texto de ayuda del campo', 0, NULL, 'ayuda', 4),
    ('C', 'guardar_automaticamente', 'Guardar automáticamente', 'Archivos', 'Los archivos se guardan al elegirlos', 1, '0', NULL, 20),
    ('C', 'tamaniopagina', 'Filas por página',      'Subformulario', 'Filas de cada página de la tabla (0: todas)', 2, '0', NULL, 30),
    ('T', 'titulo',        'Título',                'General', 'Título de la pestaña', 0, NULL, 'titulo', 1),
    ('E', 'titulo',        'Texto',                 'General', 'Texto del elemento', 0, NULL, 'titulo', 1),
    ('D', 'nombre',        'Nombre',                'General', 'Nombre del tipo de datos', 0, NULL, 'nombre', 1);

-- English words of the sample form (the Spanish text is the key).
INSERT INTO SYS_PALABRA (CLAVE, IDIOMA, TEXTO) VALUES
    ('Ficha de ejemplo', 'en', 'Sample record'),
    ('Datos generales',  'en', 'General data'),
    ('Números y fechas', 'en', 'Numbers and dates'),
    ('Listas',           'en', 'Lists'),
    ('Documentos',       'en', 'Documents'),
    ('Líneas',           'en', 'Lines'),
    ('Nombre',           'en', 'Name'),
    ('Guardar',          'en', 'Save')
ON CONFLICT (CLAVE, IDIOMA) DO NOTHING;

-- The sample: a record (EJ_FICHA) with a column for each kind of field, and its lines
-- (EJ_FICHALINEA) shown as a subform. Form ej_ficha.ficha shows record 1 in
-- WFFormulario.aspx?form=ej_ficha.ficha&id=1 (no id: a new record).
CREATE TABLE EJ_FICHA (
    ID            serial         NOT NULL PRIMARY KEY,
    NOMBRE        varchar(100)   NOT NULL,
    DESCRIPCION   text,
    TELEFONO      varchar(20),
    EMAIL         varchar(200),
    WEB           varchar(500),
    CLAVE         varchar(100),
    NIF           varchar(15),
    CIF           varchar(15),
    LOCALIDAD     varchar(100),
    CCC           varchar(20),
    ACTIVO        boolean        NOT NULL DEFAULT false,
    UNIDADES      integer,
    PRECIO        numeric(18,2),
    IMPORTE       numeric(18,2),
    FECHA         date,
    FECHAHORA     timestamp,
    FECHAHORASEG  timestamp,
    HORA          time,
    COLOR         varchar(100),
    PRIORIDAD     varchar(100),
    PROVINCIA     varchar(100),
    MUNICIPIO     varchar(100),
    CATEGORIA     varchar(100),
    TAMANO        varchar(100),
    NOTAS         text,
    FOTO          varchar(255),
    CONTRATO      varchar(255),
    DOCUMENTO     varchar(255),
    CONSULTA      text,
    MAPA          integer,
    RESPONSABLE   varchar(20)
);

CREATE TABLE EJ_FICHALINEA (
    ID           serial         NOT NULL PRIMARY KEY,
    IDFICHA      integer        NOT NULL REFERENCES EJ_FICHA (ID) ON DELETE CASCADE,
    CONCEPTO     varchar(200)   NOT NULL,
    CANTIDAD     integer        NOT NULL DEFAULT 1,
    PRECIO       numeric(18,2)
);

INSERT INTO EJ_FICHA (ID, NOMBRE, DESCRIPCION, TELEFONO, EMAIL, WEB, NIF, CIF, LOCALIDAD, CCC, ACTIVO, UNIDADES, PRECIO, IMPORTE,
                      FECHA, FECHAHORA, FECHAHORASEG, HORA, COLOR, PRIORIDAD, PROVINCIA, MUNICIPIO, CATEGORIA, TAMANO, NOTAS, CONSULTA) VALUES
    (1, 'Papelería Central', 'Proveedor habitual de material de oficina.', '910000000', 'compras@papeleria.example',
     'https://papeleria.example', '12345678Z', 'B12345674', 'Madrid', '20800001181100000000', true, 12, 3.50, 42.00,
     DATE '2024-03-01', TIMESTAMP '2024-03-01 09:30', TIMESTAMP '2024-03-01 09:30:15', TIME '09:30',
     'A', '2', '28', '28079', 'PRO', 'M', '<p>Entrega los <b>lunes</b>.</p>', 'SELECT 1');
SELECT setval('ej_ficha_id_seq', 2, false);

INSERT INTO EJ_FICHALINEA (IDFICHA, CONCEPTO, CANTIDAD, PRECIO) VALUES
    (1, 'Folios A4 (caja)', 4, 21.00),
    (1, 'Bolígrafos (paquete)', 2, 6.50);

-- The forms: the record's (five tabs) and the line's, shown as the record's subform.
INSERT INTO WF_CATALOGFORMULARIO (ID, NOMBRE, TITULO, TABLADATOS, NBCAMPOID, NOMBRECOLUMNAPADREID, ESTILO, MODORENDERIZACION, ANCHO, ALTO) VALUES
    (1, 'ej_ficha.ficha',      'Ficha de ejemplo', 'ej_ficha',      'id', NULL,      0, 0, 760, 420),
    (2, 'ej_fichalinea.linea', 'Línea',            'ej_fichalinea', 'id', 'idficha', 0, 0, 420, 200);
SELECT setval('wf_catalogformulario_id_seq', 100, false);

INSERT INTO WF_CATALOGFORMULARIOBLOQUE (ID, IDFORMULARIO, TIPO, ORDEN, TITULO) VALUES
    (1, 1, 0, 1, 'Datos generales'),
    (2, 1, 0, 2, 'Números y fechas'),
    (3, 1, 0, 3, 'Listas'),
    (4, 1, 0, 4, 'Documentos'),
    (5, 1, 0, 5, 'Líneas'),
    (6, 2, 0, 1, 'Línea');
SELECT setval('wf_catalogformulariobloque_id_seq', 100, false);

INSERT INTO WF_CATALOGCAMPO (IDFORMULARIO, IDBLOQUE, NOMBRE, TITULO, COLUMNNAME, IDTIPODATOS, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, OBLIGATORIO, AYUDA, CAMPOPADRE, FORMULARIO, CAMPOPADREID) VALUES
    -- Datos generales
    (1, 1, 'nombre',       'Nombre',                 'nombre',       1,   1,  40,  20, 320, 0,   true,  'Nombre o razón social', NULL, NULL, NULL),
    (1, 1, 'telefono',     'Teléfono',               'telefono',     28,  2,  40, 380, 160, 0,   false, NULL, NULL, NULL, NULL),
    (1, 1, 'descripcion',  'Descripción',            'descripcion',  2,   3,  90,  20, 700, 60,  false, NULL, NULL, NULL, NULL),
    (1, 1, 'email',        'Correo electrónico',     'email',        15,  4, 180,  20, 320, 0,   false, NULL, NULL, NULL, NULL),
    (1, 1, 'web',          'Web',                    'web',          25,  5, 180, 380, 320, 0,   false, NULL, NULL, NULL, NULL),
    (1, 1, 'nif',          'NIF',                    'nif',          100, 6, 230,  20, 160, 0,   false, NULL, NULL, NULL, NULL),
    (1, 1, 'ccc',          'Cuenta bancaria',        'ccc',          101, 7, 230, 380, 320, 0,   false, NULL, NULL, NULL, NULL),
    (1, 1, 'clave',        'Contraseña',             'clave',        27,  8, 280,  20, 160, 0,   false, NULL, NULL, NULL, NULL),
    (1, 1, 'activo',       'Activo',                 'activo',       9,   9, 280, 380, 20,  0,   false, NULL, NULL, NULL, NULL),
    (1, 1, 'cif',          'CIF',                    'cif',          108, 10, 330, 20, 160, 0,   false, NULL, NULL, NULL, NULL),
    (1, 1, 'localidad',    'Localidad',              'localidad',    109, 11, 330, 380, 240, 0,  false, 'Sugiere las localidades ya escritas', NULL, NULL, NULL),
    -- Números y fechas
    (1, 2, 'unidades',     'Unidades',               'unidades',     3,   1,  40,  20, 120, 0,   false, NULL, NULL, NULL, NULL),
    (1, 2, 'precio',       'Precio',                 'precio',       4,   2,  40, 200, 120, 0,   false, NULL, NULL, NULL, NULL),
    (1, 2, 'importe',      'Importe',                'importe',      26,  3,  40, 380, 120, 0,   false, NULL, NULL, NULL, NULL),
    (1, 2, 'fecha',        'Fecha',                  'fecha',        5,   4,  90,  20, 140, 0,   false, NULL, NULL, NULL, NULL),
    (1, 2, 'fechahora',    'Fecha y hora',           'fechahora',    6,   5,  90, 200, 170, 0,   false, NULL, NULL, NULL, NULL),
    (1, 2, 'fechahoraseg', 'Fecha y hora (segundos)', 'fechahoraseg', 7,  6,  90, 400, 190, 0,   false, NULL, NULL, NULL, NULL),
    (1, 2, 'hora',         'Hora',                   'hora',         8,   7, 140,  20, 100, 0,   false, NULL, NULL, NULL, NULL),
    -- Listas
    (1, 3, 'color',        'Color',                  'color',        102, 1,  40,  20, 200, 0,   false, NULL, NULL, NULL, NULL),
    (1, 3, 'prioridad',    'Prioridad',              'prioridad',    103, 2,  40, 380, 200, 0,   false, NULL, NULL, NULL, NULL),
    (1, 3, 'provincia',    'Provincia',              'provincia',    104, 3,  90,  20, 200, 0,   false, NULL, NULL, NULL, NULL),
    (1, 3, 'municipio',    'Municipio',              'municipio',    105, 4,  90, 380, 240, 0,   false, NULL, 'provincia', NULL, NULL),
    (1, 3, 'categoria',    'Categoría',              'categoria',    106, 5, 140,  20, 200, 24,  false, NULL, NULL, NULL, NULL),
    (1, 3, 'tamano',       'Tamaño',                 'tamano',       107, 6, 140, 380, 200, 0,   false, NULL, NULL, NULL, NULL),
    (1, 3, 'responsable',  'Responsable',            'responsable',  110, 7, 190,  20, 240, 0,   false, 'Empleado que lleva la ficha', NULL, NULL, NULL),
    -- Documentos
    (1, 4, 'notas',        'Notas',                  'notas',        16,  1,  40,  20, 700, 120, false, NULL, NULL, NULL, NULL),
    (1, 4, 'foto',         'Foto',                   'foto',         17,  2, 200,  20, 200, 120, false, NULL, NULL, NULL, NULL),
    (1, 4, 'contrato',     'Contrato (PDF)',         'contrato',     19,  3, 200, 260, 200, 0,   false, NULL, NULL, NULL, NULL),
    (1, 4, 'documento',    'Documento',              'documento',    18,  4, 200, 500, 200, 0,   false, NULL, NULL, NULL, NULL),
    (1, 4, 'consulta',     'Consulta SQL',           'consulta',     24,  5, 360,  20, 700, 100, false, NULL, NULL, NULL, NULL),
    (1, 4, 'mapa',         'Mapa',                   'mapa',         22,  6, 500,  20, 700, 200, false, NULL, NULL, NULL, NULL),
    -- Líneas
    (1, 5, 'lineas',       'Líneas',                 NULL,           20,  1,  40,  20, 700, 240, false, NULL, NULL, 'ej_fichalinea.linea', 'idficha'),
    -- The line's form
    (2, 6, 'concepto',     'Concepto',               'concepto',     1,   1,  40,  20, 380, 0,   true,  NULL, NULL, NULL, NULL),
    (2, 6, 'cantidad',     'Cantidad',               'cantidad',     3,   2,  90,  20, 100, 0,   true,  NULL, NULL, NULL, NULL),
    (2, 6, 'precio',       'Precio',                 'precio',       4,   3,  90, 160, 120, 0,   false, NULL, NULL, NULL, NULL);

-- The documents field takes a file dropped on it (property upload_filedrop).
INSERT INTO WF_CATALOGPROPIEDAD (TIPOCOMPONENTE, IDCOMPONENTE, IDFORMULARIO, NOMBRE, VALOR)
SELECT 'C', ID, IDFORMULARIO, 'upload_filedrop', '1' FROM WF_CATALOGCAMPO WHERE IDFORMULARIO = 1 AND NOMBRE = 'documento';

INSERT INTO WF_CATALOGELEMENTODISENO (IDFORMULARIO, IDBLOQUE, TIPO, NOMBRE, TITULO, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, FONTBOLD) VALUES
    (1, 1, 1, 'ED1', 'Los campos marcados son obligatorios.', 20, 380, 20, 400, 20, false);
