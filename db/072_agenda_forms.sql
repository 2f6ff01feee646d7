-- Sample forms with the agenda's fields (after 020_forms.sql and 070_agenda.sql): a board of
-- tasks (EJ_TABLERO) whose form ej_tablero.tablero shows its tasks (EJ_TAREA) as a Kanban board,
-- one lane per state (cControlCampoFormularioKanban, KanbanBoard), and the current user's
-- activities of the board's project as an agenda view (cControlCampoFormularioVistaAgenda, over
-- VW_AGENDA_VISTA). WFFormulario.aspx?form=ej_tablero.tablero&id=1 shows board 1. Moving a card
-- to another lane runs the field's sql_almovercard, which stores the lane's state in the task.

CREATE TABLE EJ_TABLERO (
    ID          serial        NOT NULL PRIMARY KEY,
    NOMBRE      varchar(100)  NOT NULL,
    IDPROYECTO  integer       REFERENCES PROYECTO (IDPROYECTO)
);

CREATE TABLE EJ_TAREA (
    ID         serial        NOT NULL PRIMARY KEY,
    IDTABLERO  integer       NOT NULL REFERENCES EJ_TABLERO (ID) ON DELETE CASCADE,
    TITULO     varchar(200)  NOT NULL,
    ESTADO     varchar(20)
);

INSERT INTO EJ_TABLERO (ID, NOMBRE, IDPROYECTO) VALUES (1, 'Reforma de oficinas', 1);
SELECT setval('ej_tablero_id_seq', 2, false);

INSERT INTO EJ_TAREA (IDTABLERO, TITULO, ESTADO) VALUES
    (1, 'Pedir presupuestos', 'Pendiente'),
    (1, 'Elegir el mobiliario', 'En curso'),
    (1, 'Pintar la sala de reuniones', 'Hecha');

-- The task's state (a combo: the board's lanes, found by the state's name, which the state
-- keeps), and the controls of the two fields.
INSERT INTO WF_CATALOGTIPODATOS (NOMBRE, TIPOCAMPO, CATALOGTIPOCONTROL, LONGITUD) VALUES
    ('Estado de tarea',  10, NULL,     20),
    ('Tablero Kanban',   20, 'KANBAN', 0),
    ('Vista de agenda',  20, 'AGENDA', 0);

INSERT INTO WF_CATALOGTIPODATOSITEM (IDTIPODATOS, CLAVE, NOMBRE, ORDEN)
SELECT t.ID, i.CLAVE, i.NOMBRE, i.ORDEN
FROM WF_CATALOGTIPODATOS t,
     (VALUES ('Pendiente', 'Pendiente', 1), ('En curso', 'En curso', 2), ('Hecha', 'Hecha', 3)) AS i (CLAVE, NOMBRE, ORDEN)
WHERE t.NOMBRE = 'Estado de tarea';

-- The forms: the board's, the task's (the cards), and the columns of the agenda view.
INSERT INTO WF_CATALOGFORMULARIO (NOMBRE, TITULO, TABLADATOS, NBCAMPOID, NOMBRECOLUMNAPADREID, ANCHO, ALTO) VALUES
    ('ej_tablero.tablero',        'Tablero',    'ej_tablero',      'id',     NULL,        760, 700),
    ('ej_tarea.tarea',            'Tarea',      'ej_tarea',        'id',     'idtablero', 420, 160),
    ('vw_agenda_vista.actividad', 'Actividad',  'vw_agenda_vista', 'agenda', NULL,        600, 160);

INSERT INTO WF_CATALOGFORMULARIOBLOQUE (IDFORMULARIO, TIPO, ORDEN, TITULO)
SELECT ID, 0, 1, TITULO FROM WF_CATALOGFORMULARIO
WHERE NOMBRE IN ('ej_tablero.tablero', 'ej_tarea.tarea', 'vw_agenda_vista.actividad');

-- The agenda view's columns XCONTRATO, XTIPO, XMARCA and XVISTO are read by the field (whose
-- row it is, its kind, its mark, seen) and not shown as columns.
INSERT INTO WF_CATALOGCAMPO (IDFORMULARIO, IDBLOQUE, NOMBRE, TITULO, COLUMNNAME, IDTIPODATOS, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, OBLIGATORIO, VISIBLEENTABLA, FORMULARIO, CAMPOPADREID)
SELECT f.ID, b.ID, c.NOMBRE, c.TITULO, c.COLUMNNAME, t.ID, c.ORDEN, c.PTOP, c.PLEFT, c.WIDTH, c.HEIGHT, c.OBLIGATORIO, c.VISIBLEENTABLA, c.FORMULARIO, c.CAMPOPADREID
FROM (VALUES
    ('ej_tablero.tablero',        'nombre',      'Nombre',      'nombre',      'Texto',           1,  40,  20, 320, 0,   true,  true,  NULL,                        NULL),
    ('ej_tablero.tablero',        'tareas',      'Tareas',      NULL,          'Tablero Kanban',  2,  90,  20, 700, 260, false, true,  'ej_tarea.tarea',            'idtablero'),
    ('ej_tablero.tablero',        'actividades', 'Actividades', NULL,          'Vista de agenda', 3, 380,  20, 700, 240, false, true,  'vw_agenda_vista.actividad', NULL),
    ('ej_tarea.tarea',            'estado',      'Estado',      'estado',      'Estado de tarea', 1,  40,  20, 200, 0,   false, true,  NULL,                        NULL),
    ('ej_tarea.tarea',            'titulo',      'Título',      'titulo',      'Texto',           2,  90,  20, 380, 0,   true,  true,  NULL,                        NULL),
    ('vw_agenda_vista.actividad', 'fecha',       'Fecha',       'fecha',       'Fecha',           1,  40,  20, 140, 0,   false, true,  NULL,                        NULL),
    ('vw_agenda_vista.actividad', 'asunto',      'Asunto',      'asunto',      'Texto',           2,  40, 180, 300, 0,   false, true,  NULL,                        NULL),
    ('vw_agenda_vista.actividad', 'nbestado',    'Estado',      'nbestado',    'Texto',           3,  40, 500, 100, 0,   false, true,  NULL,                        NULL),
    ('vw_agenda_vista.actividad', 'xcontrato',   'Participante', 'xcontrato',  'Número entero',   4,  90,  20, 100, 0,   false, false, NULL,                        NULL),
    ('vw_agenda_vista.actividad', 'xtipo',       'Tipo',        'xtipo',       'Número entero',   5,  90, 140, 100, 0,   false, false, NULL,                        NULL),
    ('vw_agenda_vista.actividad', 'xmarca',      'Marca',       'xmarca',      'Número entero',   6,  90, 260, 100, 0,   false, false, NULL,                        NULL),
    ('vw_agenda_vista.actividad', 'xvisto',      'Visto',       'xvisto',      'Número entero',   7,  90, 380, 100, 0,   false, false, NULL,                        NULL)
) AS c (FORMULARIO_DE, NOMBRE, TITULO, COLUMNNAME, TIPO, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, OBLIGATORIO, VISIBLEENTABLA, FORMULARIO, CAMPOPADREID)
JOIN WF_CATALOGFORMULARIO f ON f.NOMBRE = c.FORMULARIO_DE
JOIN WF_CATALOGFORMULARIOBLOQUE b ON b.IDFORMULARIO = f.ID
JOIN WF_CATALOGTIPODATOS t ON t.NOMBRE = c.TIPO;

-- The board reads the board's tasks with the state first, as the first column groups the cards
-- (nivelagrupacion 1); it titles them with the task's title, and moving one stores its new state ([@PGSCte!DESTINO], the lane's
-- value) in the task ([@PGSCte!IDREGISTRO]). The agenda view lists the user's activities of the
-- board's project ([@PGSCte!IDPADRE] is the board), with their marks.
INSERT INTO WF_CATALOGPROPIEDAD (TIPOCOMPONENTE, IDCOMPONENTE, IDFORMULARIO, NOMBRE, VALOR)
SELECT 'C', c.ID, c.IDFORMULARIO, p.NOMBRE, p.VALOR
FROM WF_CATALOGCAMPO c
JOIN (VALUES
    ('tareas', 'sql_vista', 'SELECT estado, id, titulo FROM ej_tarea WHERE idtablero = [@PGSCte!IDPADRE] ORDER BY id'),
    ('tareas', 'nivelagrupacion', '1'),
    ('tareas', 'kanban_title', 'titulo'),
    ('tareas', 'sql_almovercard', 'UPDATE ej_tarea SET estado = [@PGSCte!DESTINO] WHERE id = [@PGSCte!IDREGISTRO] RETURNING id'),
    ('actividades', 'sql_vista', 'SELECT agenda, xcontrato, xtipo, xmarca, xvisto, fecha, asunto, nbestado FROM vw_agenda_vista WHERE xcontrato = [@PGSCte!IDCONTRATO] AND idproyecto = (SELECT idproyecto FROM ej_tablero WHERE id = [@PGSCte!IDPADRE]) ORDER BY fecha, agenda'),
    ('actividades', 'ag_tipo', '1')
) AS p (CAMPO, NOMBRE, VALOR) ON p.CAMPO = c.NOMBRE
JOIN WF_CATALOGFORMULARIO f ON f.ID = c.IDFORMULARIO AND f.NOMBRE = 'ej_tablero.tablero';
