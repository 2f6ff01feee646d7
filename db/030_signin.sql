-- Sign-in: tokens, roles and their contracts, and what the authenticators ask of the database.
-- The users (SYS_USUARIO), their contracts (SYS_CONTRATO) and the administrator are in
-- 010_core.sql; more users come with 070_agenda.sql. Read and written by _Apunte.cLogin, cUsuario,
-- cToken, cTokenWebSeal, cCatalogRol and the authenticators (_UtilWS.cAutenticador and src).

-- The time of each user's last access (cLogin.ValidarLogin_XDNI, when asked to write it).
ALTER TABLE SYS_USUARIO ADD COLUMN ULTIMOACCESO timestamp;

-- Tokens (cToken, cTokenW, cTokenWebSeal): the key handed out at a sign-in, the contract it signs
-- in, how it was obtained (cToken.TiposDeAutenticacion: 0 Plan, 1 Login_Manual, 2 Login_Windows,
-- 3 Token_SinLogin, 4 Token_TrasLogin, 5 Token_PorURL_RedirectToHOME), whether it gives full
-- access, its expiry (when CADUCA) and what it runs on arrival (a label of a form with the record
-- it acts on, or an action).
CREATE TABLE SYS_TOKEN (
    CLAVE              varchar(100) NOT NULL PRIMARY KEY,
    IDCONTRATO         integer      NOT NULL,
    TIPOAUTENTICACION  integer      NOT NULL DEFAULT 0,
    ACCESOCOMPLETO     boolean      NOT NULL DEFAULT false,
    CADUCA             boolean      NOT NULL DEFAULT false,
    FECHACADUCIDAD     timestamp,
    HABILITADO         boolean      NOT NULL DEFAULT true,
    FECHACREACION      timestamp    NOT NULL DEFAULT LOCALTIMESTAMP,
    IDETIQUETA         varchar(100),
    IDASOCIADO         varchar(100),
    ACCION             text
);

-- Roles (cCatalogRol) and the contracts that hold each one (cContratoRolInfo).
CREATE TABLE SYS_ROL (
    IDROL        integer      NOT NULL PRIMARY KEY,
    NOMBRE       varchar(100) NOT NULL,
    DESCRIPCION  varchar(500)
);

CREATE TABLE SYS_ROL_CONTRATO (
    IDROL       integer NOT NULL REFERENCES SYS_ROL (IDROL),
    IDCONTRATO  integer NOT NULL,
    PRIMARY KEY (IDROL, IDCONTRATO)
);

-- The user of a client certificate (the procedure of setting ASPX_DEFCERT, called by
-- cAutenticadorCert with the subject of the certificate): the user whose alias is the CN.
CREATE FUNCTION PA_USUARIO_X_CERTIFICADO(subject text)
RETURNS TABLE (CODIGO varchar) LANGUAGE sql STABLE AS $$
    SELECT u.ALIAS FROM SYS_USUARIO u
    WHERE u.ACTIVO
      AND lower(u.ALIAS) = lower(trim(substring(PA_USUARIO_X_CERTIFICADO.subject FROM '(?i)CN=([^,/]+)')))
$$;

-- Stand-in for the bank's Oracle function that CAutenticadorVelnoLia calls (setting ASPX_DEFBC,
-- "form field|function|connection"): it turns the token posted by the bank's portal into the
-- user it was issued to, from the tokens the portal issued (BC_TOKEN); NULL for any other token
-- or one past its expiry.
CREATE TABLE BC_TOKEN (
    TOKEN      varchar(200) NOT NULL PRIMARY KEY,
    USUARIO    varchar(50)  NOT NULL,
    CADUCIDAD  timestamp    NOT NULL
);

CREATE FUNCTION DESENCRIPTAR_TOKEN_BC(token text)
RETURNS varchar LANGUAGE sql STABLE AS $$
    SELECT t.USUARIO FROM BC_TOKEN t
    WHERE t.TOKEN = DESENCRIPTAR_TOKEN_BC.token AND t.CADUCIDAD > LOCALTIMESTAMP
$$;

-- Plain data ---------------------------------------------------------------------------------

INSERT INTO SYS_ROL (IDROL, NOMBRE, DESCRIPCION) VALUES
    (1, 'Administradores', 'Administración del programa'),
    (2, 'Agenda',          'Personas que trabajan con la agenda');

-- Contract 1 is the administrator's (010_core.sql); 2 and 3 those of 070_agenda.sql.
INSERT INTO SYS_ROL_CONTRATO (IDROL, IDCONTRATO) VALUES
    (1, 1),
    (2, 1), (2, 2), (2, 3);

INSERT INTO BC_TOKEN (TOKEN, USUARIO, CADUCIDAD) VALUES
    ('BC-agarcia-0001', 'agarcia', TIMESTAMP '2099-12-31 00:00:00'),
    ('BC-agarcia-caducado', 'agarcia', TIMESTAMP '2020-01-01 00:00:00');

INSERT INTO SYS_PALABRA (CLAVE, IDIOMA, TEXTO) VALUES
    ('Usuario o contraseña incorrectos', 'en', 'Wrong user name or password'),
    ('El usuario no existe',             'en', 'The user does not exist'),
    ('La licencia de la aplicación no es válida', 'en', 'The licence of the application is not valid'),
    ('Entrar',                           'en', 'Sign in'),
    ('Usuario',                          'en', 'User'),
    ('Contraseña',                       'en', 'Password');

-- The authenticators and what they need, all off (Habilitado false): turning one on (here, or with
-- an appSettings key of the same name) puts it in force (the first one on, in the order of
-- _UtilWS.cAutenticador.TiposConfigurables). The outside services are the stand-ins of stubs/,
-- served by the application on 127.0.0.1:8080 (the LDAP directory on 127.0.0.1:3890).
INSERT INTO SYS_OPCION (CLAVE, HABILITADO, VALOR, DESCRIPCION) VALUES
    ('ASPX_DEFLDAP',     false, 'localhost|LDAP://127.0.0.1:3890/dc=localhost|ou=usuarios,dc=localhost|None|0', 'Password checked by the directory, CN form: Dominio|ADPath|ADUsersPath|Modo|Reintentos'),
    ('ASPX_DEFLDAP0',    false, 'localhost:3890|1', 'Password checked by the directory, UPN form: Dominio|Reintentos'),
    ('ASPX_DEFLDAP2',    false, 'localhost|LDAP://127.0.0.1:3890/dc=localhost|ou=usuarios,dc=localhost|None|1', 'Password checked by the directory, CN form with retries'),
    ('ASPX_DEFLDAP3',    false, 'localhost|LDAP://127.0.0.1:3890/dc=localhost|[SUSTITUIRUSUARIO]@localhost|None|1', 'Password checked by the directory, name from a template: Dominio|ADPath|Plantilla|Modo|Reintentos'),
    ('ASPX_DEFLDAPIRIS', false, 'LOCALHOST|LDAP://127.0.0.1:3890/dc=localhost', 'Password checked by the directory of IRIS: Dominio|ADPath'),
    ('ASPX_DEFUF',       false, 'PLAN|srv-logon.example|', 'Password checked by LogonServices: Acronimo|Servidor|URL (no URL: appSettings LOGONSERVICES_URL)'),
    ('ASPX_DEFSOLVAREN', false, NULL, 'Password checked by the SOLVAREN servlet (SOLVAREN_URL_ISUSERGROUP_EX)'),
    ('SOLVAREN_URL_ISUSERGROUP_EX', true, 'http://127.0.0.1:8080/stubs/Solvaren.ashx?usuario=[SUSTITUIRXUSUARIO]&password=[SUSTITUIRXPASSWORD]', 'URL of the SOLVAREN servlet'),
    ('ASPX_DEFCUSTOM',   false, 'App.dll|cMELVEMEXPrueba|UnaPrueba', 'A library of its own checks the person (cAutenticadorReflection): dll|class|method|option; the program''s test class cMELVEMEXPrueba answers no sign-in'),
    ('ASPX_DEFLCALRETIA', false, 'http://127.0.0.1:8080/stubs/LdapCalretia.ashx', 'Calretia''s LDAP service: its URL'),
    ('ASPX_DEFBC',       false, 'tokenbc|DESENCRIPTAR_TOKEN_BC|TipoConexion=PostgreSQL;Host=127.0.0.1;Port=5433;Database=app;Username=app;Password=app', 'Token of the bank''s portal: form field|function|connection'),
    ('ASPX_DEFANAVWIN',  false, 'LOCALHOST', 'Windows user: domains admitted, separated by |'),
    ('ASPX_DEFCERT',     false, 'PA_USUARIO_X_CERTIFICADO', 'Client certificate: procedure that gives the user of a subject'),
    ('ASPX_DEFCERTSENAIN', false, 'PA_USUARIO_X_CERTIFICADO', 'Client certificate checked by the validation service: procedure that gives the user of a subject'),
    ('VISION_URLVALIDARCERTIFICADO', true, 'http://127.0.0.1:8080/stubs/ValidarCertificado.ashx', 'URL of the certificate validation service'),
    ('ASPX_DEFDALRETRA', false, '1', 'Intranet cookie (NewUniversalCookie)'),
    ('DALRETRA_LDAP_CLAVE_URL', true, 'LDAP://127.0.0.1:3890/ou=claves,dc=localhost', 'Directory of the public keys that sign the intranet cookie'),
    ('DALRETRA_LOGIN_VERIFICAR_FIRMA', false, '0', 'Check the signature of the intranet cookie (1)');
