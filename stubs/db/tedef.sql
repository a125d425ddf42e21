-- Stand-in for TEDEF's Oracle databases (Oracle, Oracle_2 and OracleVTime in Web.config), on
-- PostgreSQL: the tables the code reads and writes, the procedures it calls (computing their
-- answers from their inputs and these tables), Oracle's nvl and decode, and seed data.

-- Oracle functions that the code's SQL uses.
CREATE FUNCTION nvl(anycompatible, anycompatible) RETURNS anycompatible
    LANGUAGE sql IMMUTABLE AS 'SELECT coalesce($1, $2)';

CREATE FUNCTION decode(expresion text, VARIADIC pares text[]) RETURNS text
    LANGUAGE plpgsql IMMUTABLE AS $$
DECLARE
    n integer := coalesce(array_length(pares, 1), 0);
    i integer := 1;
BEGIN
    WHILE i < n LOOP
        IF expresion IS NOT DISTINCT FROM pares[i] THEN
            RETURN pares[i + 1];
        END IF;
        i := i + 2;
    END LOOP;
    IF n % 2 = 1 THEN
        RETURN pares[n];
    END IF;
    RETURN NULL;
END $$;

-- Clinics: each RUC and sede (idclinica) that may upload lots; ruc and clave are the login.
CREATE TABLE clinica (
    ruc                varchar(11) NOT NULL,
    idclinica          integer     NOT NULL,
    nombreclinica      varchar(100) NOT NULL,
    clave              varchar(30) NOT NULL,
    cod_proveedor_lp   bigint      NOT NULL,
    vsucursal          varchar(5)  NOT NULL,
    trabaja_trama_9    smallint    NOT NULL DEFAULT 0,
    PRIMARY KEY (ruc, idclinica)
);

CREATE PROCEDURE validar_login(p_vusuario varchar, p_vpassword varchar, OUT p_nresultado integer)
    LANGUAGE plpgsql AS $$
BEGIN
    SELECT count(*) INTO p_nresultado FROM clinica WHERE ruc = p_vusuario AND clave = p_vpassword;
END $$;

-- Seed data.
INSERT INTO clinica (ruc, idclinica, nombreclinica, clave, cod_proveedor_lp, vsucursal, trabaja_trama_9) VALUES
    ('20100000001', 1, 'Clinica San Borja', 'clave123', 700101, '1', 0),
    ('20100000002', 2, 'Clinica Miraflores', 'miraflores', 700202, '2', 1);
