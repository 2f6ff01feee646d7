-- INVOX telephony: what WSInvoxToPLAN (ObtenerURL, ObtenerURLconApp) reads and writes through
-- WSInvoxToPlan_Utilidades. The stored procedures are functions called with named parameters
-- (SELECT * FROM name(param => value, ...)), as the DB layer runs them.

-- Origins admitted: INVOX sends the MD5 of its IdOrigen; URL is the page that its answers point to.
CREATE TABLE CTI_IdOrigen (
    IdOrigen     varchar(100)  NOT NULL PRIMARY KEY,
    Descripcion  varchar(255),
    URL          varchar(1000) NOT NULL,
    Activo       boolean       NOT NULL DEFAULT true
);

-- The procedure that answers each operation type, per configuration (-1: the general one, the
-- one the web service asks for).
CREATE TABLE CTI_TipoOperacion (
    IdConfiguracion integer      NOT NULL DEFAULT -1,
    TipoOperacion   varchar(100) NOT NULL,
    NombreSP        varchar(128) NOT NULL,
    Descripcion     varchar(255),
    PRIMARY KEY (IdConfiguracion, TipoOperacion)
);

-- Every request answered by the web service, with the XML received and the XML returned.
CREATE TABLE CTI_WS_Trazabilidad (
    IdTraza     serial    NOT NULL PRIMARY KEY,
    Fecha       timestamp NOT NULL DEFAULT LOCALTIMESTAMP,
    Resultado   varchar(10),
    XMLEntrada  text,
    XMLSalida   text
);

-- The origin whose MD5 is IdOrigenMd5 (no row when it is unknown or inactive).
CREATE FUNCTION PT_CTI_IdOrigen_Comprobar(IdOrigenMd5 text)
RETURNS TABLE (IdOrigen varchar) LANGUAGE sql STABLE AS $$
    SELECT o.IdOrigen FROM CTI_IdOrigen o
    WHERE o.Activo AND md5(o.IdOrigen) = lower(PT_CTI_IdOrigen_Comprobar.IdOrigenMd5)
$$;

-- The procedure configured for an operation type (no row when there is none).
CREATE FUNCTION PT_CTI_TipoOperacion_ObtenerSP(TipoOperacion text, IdConfiguracion integer)
RETURNS TABLE (NombreSP varchar) LANGUAGE sql STABLE AS $$
    SELECT t.NombreSP FROM CTI_TipoOperacion t
    WHERE t.TipoOperacion = PT_CTI_TipoOperacion_ObtenerSP.TipoOperacion
      AND t.IdConfiguracion = PT_CTI_TipoOperacion_ObtenerSP.IdConfiguracion
$$;

-- Writes one trace row and answers its id.
CREATE FUNCTION PT_CTI_WS_Trazabilidad_Insertar(Resultado text, XMLEntrada text, XMLSalida text)
RETURNS TABLE (IdTraza integer) LANGUAGE sql AS $$
    INSERT INTO CTI_WS_Trazabilidad (Resultado, XMLEntrada, XMLSalida)
    VALUES (PT_CTI_WS_Trazabilidad_Insertar.Resultado, PT_CTI_WS_Trazabilidad_Insertar.XMLEntrada,
            PT_CTI_WS_Trazabilidad_Insertar.XMLSalida)
    RETURNING CTI_WS_Trazabilidad.IdTraza
$$;

-- Operation LLAMADA: the page to show for a call from Telefono, under the URL of the origin.
-- Its parameters are the elements of the request's ObtenerURL (IdOrigen, Telefono). The answer
-- goes into the XML reply as it is, so the number keeps only digits and '+' (written %2B).
CREATE FUNCTION PT_CTI_ObtenerURL_Llamada(IdOrigen text, Telefono text DEFAULT '')
RETURNS TABLE (resultado text, descError text, URL text) LANGUAGE sql STABLE AS $$
    SELECT CASE WHEN tel = '' THEN 'KO' ELSE 'OK' END,
           CASE WHEN tel = '' THEN 'No se ha enviado el parámetro obligatorio ''Telefono''.' ELSE '' END,
           CASE WHEN tel = '' THEN '' ELSE o.URL || '?telefono=' || replace(tel, '+', '%2B') END
    FROM CTI_IdOrigen o,
         LATERAL (SELECT regexp_replace(coalesce(PT_CTI_ObtenerURL_Llamada.Telefono, ''), '[^0-9+]', '', 'g') AS tel) t
    WHERE o.Activo AND md5(o.IdOrigen) = lower(PT_CTI_ObtenerURL_Llamada.IdOrigen)
$$;

-- The INVOX switchboard of this machine and its one operation. It sends as IdOrigen
-- md5('INVOX') = edacc845ca0356336e703062ac90c4ca.
INSERT INTO CTI_IdOrigen (IdOrigen, Descripcion, URL)
VALUES ('INVOX', 'Centralita INVOX', 'http://127.0.0.1:8080/Default.aspx');

INSERT INTO CTI_TipoOperacion (IdConfiguracion, TipoOperacion, NombreSP, Descripcion)
VALUES (-1, 'LLAMADA', 'PT_CTI_ObtenerURL_Llamada', 'Página que se muestra al recibir una llamada');

-- The web service answers only while this option is on (cComunArea.Habilitado).
INSERT INTO SYS_OPCION (CLAVE, HABILITADO, VALOR, DESCRIPCION)
VALUES ('CONFIG_INVOX', true, NULL, 'INVOX telephony: WSInvoxToPLAN answers')
ON CONFLICT (CLAVE) DO NOTHING;

-- The sample form of telephony, ej_ficha.invox, over the sample record of 020_forms.sql
-- (WFFormulario.aspx?form=ej_ficha.invox&id=1): its name and telephone, and three buttons whose
-- OnClick asks INVOX (stubs/INVOX) for a call from extension 100 to that telephone, an SMS to it,
-- and a contact to dial it from the automatic-dialling service VENTAS. These actions run in a
-- postback of the form (a_TFR_TipoFuncionResultadoCalculo.TFR_ASINCRONA false).
INSERT INTO WF_CATALOGFORMULARIO (NOMBRE, TITULO, TABLADATOS, NBCAMPOID, ESTILO, MODORENDERIZACION, ANCHO, ALTO) VALUES
    ('ej_ficha.invox', 'Telefonía de ejemplo', 'ej_ficha', 'id', 0, 0, 560, 200);

INSERT INTO WF_CATALOGFORMULARIOBLOQUE (IDFORMULARIO, TIPO, ORDEN, TITULO)
SELECT ID, 0, 1, 'Telefonía' FROM WF_CATALOGFORMULARIO WHERE NOMBRE = 'ej_ficha.invox';

INSERT INTO WF_CATALOGCAMPO (IDFORMULARIO, IDBLOQUE, NOMBRE, TITULO, COLUMNNAME, IDTIPODATOS, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT)
SELECT F.ID, B.ID, C.NOMBRE, C.TITULO, C.NOMBRE, C.TIPO, C.ORDEN, 40, C.PLEFT, C.WIDTH, 0
FROM WF_CATALOGFORMULARIO F
JOIN WF_CATALOGFORMULARIOBLOQUE B ON B.IDFORMULARIO = F.ID AND B.ORDEN = 1
CROSS JOIN (VALUES
    ('nombre',   'Nombre',   1,  1,  20, 320),
    ('telefono', 'Teléfono', 28, 2, 360, 160)
) AS C (NOMBRE, TITULO, TIPO, ORDEN, PLEFT, WIDTH)
WHERE F.NOMBRE = 'ej_ficha.invox';

INSERT INTO WF_CATALOGELEMENTODISENO (IDFORMULARIO, IDBLOQUE, TIPO, NOMBRE, TITULO, ORDEN, PTOP, PLEFT, WIDTH, HEIGHT, ASINCRONO, CALCULO_ONCLICK)
SELECT F.ID, B.ID, 1, E.NOMBRE, E.TITULO, E.ORDEN, 90, E.PLEFT, 160, 20, false, E.ONCLICK
FROM WF_CATALOGFORMULARIO F
JOIN WF_CATALOGFORMULARIOBLOQUE B ON B.IDFORMULARIO = F.ID AND B.ORDEN = 1
CROSS JOIN (VALUES
    ('ED_LLAMAR', 'Llamar', 10, 20,
     'SELECT ''[@PGSFunc!Accion_Inbox_Call(1, '' || [@PGSCte!DNI] || '', , 100, '' || [@PGS!telefono] || '', ficha '' || [@PGSCte!IDREGISTRO] || '')]'''),
    ('ED_SMS', 'Enviar SMS', 11, 200,
     'SELECT ''[@PGSFunc!Accion_Inbox_SMS(1, '' || [@PGSCte!DNI] || '', ficha'' || [@PGSCte!IDREGISTRO] || '', '' || [@PGS!telefono] || '', PLAN, '' || to_char(CURRENT_DATE, ''DD/MM/YYYY'') || '', ''''Pedido de '' || replace([@PGS!nombre], '''''''', '''''''''''') || '' listo'''')]'''),
    ('ED_CONTACTO', 'Contactar', 12, 380,
     'SELECT ''[@PGSFunc!Accion_Invox_Contact(1, '' || [@PGSCte!DNI] || '', , '' || [@PGS!telefono] || '', VENTAS, ficha '' || [@PGSCte!IDREGISTRO] || '', '' || [@PGSCte!IDREGISTRO] || '', 3, '' || to_char(CURRENT_DATE, ''DD/MM/YYYY'') || '', '' || to_char(CURRENT_DATE + 7, ''DD/MM/YYYY'') || '')]''')
) AS E (NOMBRE, TITULO, ORDEN, PLEFT, ONCLICK)
WHERE F.NOMBRE = 'ej_ficha.invox';
