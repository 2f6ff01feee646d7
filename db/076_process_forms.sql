-- The forms of the workflow (after 075_process_sample.sql): a second sample process whose phases
-- show a form over the activity itself (WFProceso.aspx), with the lines of the expense as a
-- subform; and the form that draws and edits a kind of process with its process diagram field
-- (ajxtool.WFDiagram_*), with the forms the diagram opens to edit a phase or a branch (the
-- field's defaults wf_catalogfase.edicion and wf_catalogrespuesta.edicion).

-- The lines of an expense note, by activity.
CREATE TABLE EJ_GASTOLINEA (
    ID        serial         NOT NULL PRIMARY KEY,
    IDAGENDA  integer        NOT NULL REFERENCES AGENDA (IDAGENDA) ON DELETE CASCADE,
    CONCEPTO  varchar(200)   NOT NULL,
    IMPORTE   numeric(18,2)
);

INSERT INTO WF_CATALOGFORMULARIO (NOMBRE, TITULO, TABLADATOS, NBCAMPOID, NOMBRECOLUMNAPADREID, ANCHO, ALTO) VALUES
    ('agenda.gasto',                'Nota de gastos', 'agenda',              'idagenda', NULL,       760, 380),
    ('ej_gastolinea.linea',         'Gasto',          'ej_gastolinea',       'id',       'idagenda', 420, 160),
    ('wf_catalogproceso.diagrama',  'Proceso',        'wf_catalogproceso',   'id',       NULL,       900, 520),
    ('wf_catalogfase.edicion',      'Fase',           'wf_catalogfase',      'id',       NULL,       520, 160),
    ('wf_catalogrespuesta.edicion', 'Bifurcación',    'wf_catalogrespuesta', 'id',       NULL,       520, 160);

INSERT INTO WF_CATALOGFORMULARIOBLOQUE (IDFORMULARIO, TIPO, ORDEN, TITULO)
SELECT ID, 0, 1, TITULO FROM WF_CATALOGFORMULARIO
WHERE NOMBRE IN ('agenda.gasto', 'ej_gastolinea.linea', 'wf_catalogproceso.diagrama', 'wf_catalogfase.edicion', 'wf_catalogrespuesta.edicion');

INSERT INTO WF_CATALOGCAMPO (IDFORMULARIO, IDBLOQUE, NOMBRE, TITULO, COLUMNNAME, IDTIPODATOS, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, OBLIGATORIO, FORMULARIO, CAMPOPADREID)
SELECT F.ID, B.ID, C.NOMBRE, C.TITULO, C.COLUMNNAME, C.TIPO, C.ORDEN, C.PTOP, C.PLEFT, C.WIDTH, C.HEIGHT, C.OBLIGATORIO, C.FORMULARIO, C.CAMPOPADREID
FROM (VALUES
    -- The expense note: the activity's subject, the reason (to be written before it is sent)
    -- and its lines.
    ('agenda.gasto',                'asunto',      'Asunto',           'asunto',      1,  1,  40,  20, 700, 0,   true,  NULL,                  NULL),
    ('agenda.gasto',                'descripcion', 'Motivo del gasto', 'descripcion', 2,  2,  90,  20, 700, 60,  true,  NULL,                  NULL),
    ('agenda.gasto',                'lineas',      'Gastos',           NULL,          20, 3, 180,  20, 700, 180, false, 'ej_gastolinea.linea', 'idagenda'),
    ('ej_gastolinea.linea',         'concepto',    'Concepto',         'concepto',    1,  1,  40,  20, 380, 0,   true,  NULL,                  NULL),
    ('ej_gastolinea.linea',         'importe',     'Importe',          'importe',     26, 2,  90,  20, 120, 0,   false, NULL,                  NULL),
    -- A kind of process and its diagram.
    ('wf_catalogproceso.diagrama',  'nombre',      'Nombre',           'nombre',      1,  1,  40,  20, 400, 0,   true,  NULL,                  NULL),
    ('wf_catalogproceso.diagrama',  'descripcion', 'Descripción',      'descripcion', 2,  2,  40, 440, 440, 0,   false, NULL,                  NULL),
    ('wf_catalogproceso.diagrama',  'diagrama',    'Diagrama',         NULL,          23, 3,  90,  20, 860, 400, false, NULL,                  NULL),
    ('wf_catalogfase.edicion',      'nombre',      'Nombre',           'nombre',      1,  1,  40,  20, 300, 0,   true,  NULL,                  NULL),
    ('wf_catalogfase.edicion',      'rol',         'Rol',              'rol',         1,  2,  90,  20, 300, 0,   false, NULL,                  NULL),
    ('wf_catalogrespuesta.edicion', 'nombre',      'Nombre',           'nombre',      1,  1,  40,  20, 300, 0,   true,  NULL,                  NULL),
    ('wf_catalogrespuesta.edicion', 'msjayuda',    'Ayuda',            'msjayuda',    1,  2,  90,  20, 480, 0,   false, NULL,                  NULL)
) AS C (FORM, NOMBRE, TITULO, COLUMNNAME, TIPO, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, OBLIGATORIO, FORMULARIO, CAMPOPADREID)
JOIN WF_CATALOGFORMULARIO F ON F.NOMBRE = C.FORM
JOIN WF_CATALOGFORMULARIOBLOQUE B ON B.IDFORMULARIO = F.ID AND B.ORDEN = 1;

-- The expense note: written in its first phase (the reason must be there to send it), reviewed
-- by Ana (contract 2) with the form read-only, and paid.
INSERT INTO WF_CATALOGPROCESO (ID, NOMBRE, DESCRIPCION) VALUES
    (2, 'Nota de gastos', 'Gastos de un viaje: nota, revisión y pago');
ALTER SEQUENCE wf_catalogproceso_id_seq RESTART WITH 3;

INSERT INTO WF_CATALOGFASE (ID, IDCATALOGPROCESO, NOMBRE, CATALOGFORMULARIODESIGNER, SOLOLECTURA, ESFINAL, NIVEL, IDCONTRATORESPONSABLE, ROL, POSX, POSY) VALUES
    (4, 2, 'Borrador', 'agenda.gasto', 0, 0, 1, NULL, 'Solicitante', 40,  60),
    (5, 2, 'Revisión', 'agenda.gasto', 1, 0, 2, 2,    'Revisor',     280, 60),
    (6, 2, 'Pagada',   NULL,           1, 1, 3, NULL, NULL,          520, 60);
ALTER SEQUENCE wf_catalogfase_id_seq RESTART WITH 7;
UPDATE WF_CATALOGPROCESO SET IDFASEINICIAL = 4 WHERE ID = 2;

INSERT INTO WF_CATALOGRESPUESTA (ID, IDFASEORIGEN, IDFASEDESTINO, NOMBRE, ORDEN, MSJAYUDA, VALIDARFORMULARIO) VALUES
    (4, 4, 5, 'Enviar a revisión', 1, 'Envía la nota al revisor', 1),
    (5, 5, 6, 'Pagar',             1, 'Da la nota por pagada',    0);
ALTER SEQUENCE wf_catalogrespuesta_id_seq RESTART WITH 6;

INSERT INTO WF_CATALOGBOTON (IDCATALOGPROCESO, IDFASE, IDTIPO, NOMBRE, ORDEN) VALUES
    (2, NULL, 0, 'Asumir el control', 1);
