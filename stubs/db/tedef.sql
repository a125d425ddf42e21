-- Stand-in for TEDEF's Oracle databases (Oracle, Oracle_2 and OracleVTime in Web.config), on
-- PostgreSQL: the tables the code reads and writes, the procedures it calls (computing their
-- answers from their inputs and these tables), Oracle's nvl and decode, and seed data.

-- Dates sent as text are read day first (dd/MM/yyyy), as Oracle's Peruvian settings read them.
DO $$ BEGIN
    EXECUTE format('ALTER DATABASE %I SET datestyle TO %L', current_database(), 'ISO, DMY');
END $$;
SET datestyle TO 'ISO, DMY';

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


CREATE PROCEDURE vexisteclinica(pruc varchar, pid bigint, OUT presultado smallint)
    LANGUAGE plpgsql AS $$
BEGIN
    presultado := CASE WHEN EXISTS (SELECT 1 FROM clinica WHERE ruc = pruc AND idclinica = pid) THEN 1 ELSE 0 END;
END $$;

CREATE PROCEDURE b_clinica_trabaja_con_trama_9(pruc varchar, pid bigint, OUT presultado smallint)
    LANGUAGE plpgsql AS $$
BEGIN
    presultado := coalesce((SELECT trabaja_trama_9 FROM clinica WHERE ruc = pruc AND idclinica = pid), 0);
END $$;

-- Diagnosis catalogue (CIE 10).
CREATE TABLE cie10 (
    cod_diagnostico    varchar(7) PRIMARY KEY,
    descripcion        varchar(200) NOT NULL
);

CREATE PROCEDURE vexiste_diagnostico(xcod_diagnostico varchar, OUT xsalida integer)
    LANGUAGE plpgsql AS $$
BEGIN
    xsalida := CASE WHEN EXISTS (SELECT 1 FROM cie10 WHERE cod_diagnostico = trim(xcod_diagnostico)) THEN 1 ELSE 0 END;
END $$;

-- Ramo (line of insurance) and its seccion.
CREATE TABLE ramo_seccion (
    ramo               integer PRIMARY KEY,
    seccion            integer NOT NULL
);

CREATE PROCEDURE sp_ramo_seccion(pramo integer, OUT pseccion integer)
    LANGUAGE plpgsql AS $$
BEGIN
    pseccion := coalesce((SELECT seccion FROM ramo_seccion WHERE ramo = pramo), -1);
END $$;

-- The lot files received: one row per file name, with its date (dd/MM/yyyy) and state
-- (0 received, 1 processed, 2 with errors).
CREATE TABLE archivosprocesados (
    idfile             serial PRIMARY KEY,
    nombrefile         varchar NOT NULL UNIQUE,
    fechacrea          varchar(10) NOT NULL,
    vc_estado          varchar(1) NOT NULL
);

CREATE PROCEDURE registra_archivo(p_nombre varchar, p_fecha varchar, p_estado varchar, INOUT p_idfile integer)
    LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO archivosprocesados (nombrefile, fechacrea, vc_estado) VALUES (p_nombre, p_fecha, p_estado)
    ON CONFLICT (nombrefile) DO UPDATE SET fechacrea = excluded.fechacrea, vc_estado = excluded.vc_estado
    RETURNING idfile INTO p_idfile;
END $$;

CREATE PROCEDURE sp_registra_archivo_procesado(p_vc_nombrefile varchar, p_vc_fecha varchar, p_vc_estado varchar, OUT n_result integer)
    LANGUAGE plpgsql AS $$
BEGIN
    CALL registra_archivo(p_vc_nombrefile, p_vc_fecha, p_vc_estado, n_result);
END $$;

CREATE PROCEDURE insertaarchivos(xnombrefile varchar, xfecha varchar, OUT xnum integer)
    LANGUAGE plpgsql AS $$
BEGIN
    CALL registra_archivo(xnombrefile, xfecha, '0', xnum);
END $$;

CREATE PROCEDURE vexiste_archivo(xnombrefile varchar, OUT xsalida integer)
    LANGUAGE plpgsql AS $$
BEGIN
    xsalida := CASE WHEN EXISTS (SELECT 1 FROM archivosprocesados WHERE nombrefile = xnombrefile AND vc_estado = '1') THEN 1 ELSE 0 END;
END $$;

-- Invoices (DFAC) and their detail (DATE), pharmacy products (DFAR), diagnoses (DDIA), services
-- and procedures (DSER) and dental services (DDEN).
CREATE TABLE cot_tedef_factura (
    d_fec_envio varchar, d_hora_envio varchar, c_nro_tipo_lote varchar, c_nro_lote varchar,
    c_nro_entidad_financia varchar, c_nro_ruc_presta_servi varchar NOT NULL,
    c_nro_sede_presta_servi varchar NOT NULL, c_nro_tip_docpago varchar NOT NULL,
    c_nro_doc_pago varchar NOT NULL, c_tip_entida_factura varchar, c_fec_emision varchar,
    c_nro_mecapago varchar, i_cant_servi_presta integer, c_fec_ini_peri_pacta varchar,
    f_monto_prepactado numeric(14,2), c_nro_tipomoneda varchar, f_monto_neto numeric(14,2),
    f_igv_monto numeric(14,2), f_monto_total numeric(14,2), c_nro_tipdoc_ref varchar,
    c_nro_docref varchar, c_ind_glob_docfac varchar, c_fec_recep_transa varchar,
    d_fec_recep_doc varchar, c_cod_seps_enti_prestaservi varchar, c_nro_recep_eps varchar,
    i_nro_estado integer NOT NULL DEFAULT 0, c_observacion varchar,
    PRIMARY KEY (c_nro_ruc_presta_servi, c_nro_sede_presta_servi, c_nro_tip_docpago, c_nro_doc_pago)
);

CREATE PROCEDURE vexiste_factura(xc_nro_ruc_presta_servi varchar, xc_nro_sede_presta_servi varchar,
        xc_nro_tip_docpago varchar, xc_nro_doc_pago varchar, OUT xsalida integer)
    LANGUAGE plpgsql AS $$
BEGIN
    SELECT count(*) INTO xsalida FROM cot_tedef_factura
    WHERE c_nro_ruc_presta_servi = xc_nro_ruc_presta_servi AND c_nro_sede_presta_servi = xc_nro_sede_presta_servi
      AND c_nro_tip_docpago = xc_nro_tip_docpago AND c_nro_doc_pago = xc_nro_doc_pago;
END $$;

CREATE PROCEDURE insertafactura(d_fec_envio varchar, d_hora_envio varchar, c_nro_tipo_lote varchar,
        c_nro_lote varchar, c_nro_entidad_financia varchar, c_nro_ruc_presta_servi varchar,
        c_nro_sede_presta_servi varchar, c_nro_tip_docpago varchar, c_nro_doc_pago varchar,
        c_tip_entida_factura varchar, c_fec_emision varchar, c_nro_mecapago varchar,
        i_cant_servi_presta integer, c_fec_ini_peri_pacta varchar, f_monto_prepactado numeric,
        c_nro_tipomoneda varchar, f_monto_neto numeric, f_igv_monto numeric, f_monto_total numeric,
        c_nro_tipdoc_ref varchar, c_nro_docref varchar, c_ind_glob_docfac varchar,
        c_fec_recep_transa varchar, d_fec_recep_doc varchar, c_cod_seps_enti_prestaservi varchar,
        c_nro_recep_eps varchar)
    LANGUAGE sql AS $$
    INSERT INTO cot_tedef_factura (d_fec_envio, d_hora_envio, c_nro_tipo_lote, c_nro_lote,
        c_nro_entidad_financia, c_nro_ruc_presta_servi, c_nro_sede_presta_servi, c_nro_tip_docpago,
        c_nro_doc_pago, c_tip_entida_factura, c_fec_emision, c_nro_mecapago, i_cant_servi_presta,
        c_fec_ini_peri_pacta, f_monto_prepactado, c_nro_tipomoneda, f_monto_neto, f_igv_monto,
        f_monto_total, c_nro_tipdoc_ref, c_nro_docref, c_ind_glob_docfac, c_fec_recep_transa,
        d_fec_recep_doc, c_cod_seps_enti_prestaservi, c_nro_recep_eps)
    VALUES (d_fec_envio, d_hora_envio, c_nro_tipo_lote, c_nro_lote, c_nro_entidad_financia,
        c_nro_ruc_presta_servi, c_nro_sede_presta_servi, c_nro_tip_docpago, c_nro_doc_pago,
        c_tip_entida_factura, c_fec_emision, c_nro_mecapago, i_cant_servi_presta, c_fec_ini_peri_pacta,
        f_monto_prepactado, c_nro_tipomoneda, f_monto_neto, f_igv_monto, f_monto_total,
        c_nro_tipdoc_ref, c_nro_docref, c_ind_glob_docfac, c_fec_recep_transa, d_fec_recep_doc,
        c_cod_seps_enti_prestaservi, c_nro_recep_eps)
$$;

CREATE TABLE detalle_factura (
    c_nro_ruc_presta_servi varchar NOT NULL, c_nro_sede_presta_servi varchar NOT NULL,
    c_nro_tip_docpago varchar NOT NULL, c_nro_doc_pago varchar NOT NULL, i_nro_correla_presta integer,
    c_cod_enti_vincu varchar, c_cod_seguro_paci varchar, c_nro_tip_afilia varchar,
    c_nro_histo_clini varchar, c_cod_doc_autori_presta varchar, c_nro_doc_autori_presta varchar,
    c_cod_doc_autoripresta_segun varchar, c_nro_doc_autoripresta_segun varchar,
    c_nro_autogenera_autori varchar, c_codtip_serv_presta varchar, c_codtip_ori_serv_presta varchar,
    c_nro_clasi_presta varchar, c_codtip_cobertura varchar, c_cod_cobertura varchar,
    c_fec_ini_presta varchar, c_hora_ini_presta varchar, c_cod_resp_presta varchar,
    c_nro_resp_presta varchar, c_cod_especialidad varchar, c_nro_ruc_enti_refe varchar,
    c_fec_transferencia varchar, c_codtip_hospi varchar, c_fec_ing_hospi varchar,
    c_fec_egre_hospi varchar, c_codtip_egre_hospi varchar, i_nro_dias_estancia integer,
    f_pago_fijo numeric(14,2), f_pago_variable numeric(14,2), f_montos_cubiertos numeric(14,2),
    c_nro_ruc_prove varchar, c_nro_sede_prove varchar, c_cod_presta_origen varchar,
    c_nro_ruc_origen_presta varchar, c_cod_sede_origen_presta varchar, f_monto_pre_pactado numeric(14,2),
    c_apaterno_paci varchar, c_amaterno_paci varchar, c_nombres_paci varchar, c_nro_esta_paci varchar,
    c_fec_naci_paci varchar, c_nro_sexo varchar, c_cod_filiacion varchar, c_nro_recepcion varchar,
    seccion varchar, nro_poliza varchar, nro_certificado varchar
);

CREATE PROCEDURE insertadetallefac(ic_nro_ruc_presta_servi varchar, ic_nro_sede_presta_servi varchar,
        ic_nro_tip_docpago varchar, ic_nro_doc_pago varchar, ii_nro_correla_presta integer,
        ic_cod_enti_vincu varchar, ic_cod_seguro_paci varchar, ic_nro_tip_afilia varchar,
        ic_nro_histo_clini varchar, ic_cod_doc_autori_presta varchar, ic_nro_doc_autori_presta varchar,
        ic_cod_doc_autoripresta_segun varchar, ic_nro_doc_autoripresta_segun varchar,
        ic_nro_autogenera_autori varchar, ic_codtip_serv_presta varchar, ic_codtip_ori_serv_presta varchar,
        ic_nro_clasi_presta varchar, ic_codtip_cobertura varchar, ic_cod_cobertura varchar,
        ic_fec_ini_presta varchar, ic_hora_ini_presta varchar, ic_cod_resp_presta varchar,
        ic_nro_resp_presta varchar, ic_cod_especialidad varchar, ic_nro_ruc_enti_refe varchar,
        ic_fec_transferencia varchar, ic_codtip_hospi varchar, ic_fec_ing_hospi varchar,
        ic_fec_egre_hospi varchar, ic_codtip_egre_hospi varchar, ii_nro_dias_estancia integer,
        if_pago_fijo numeric, if_pago_variable numeric, if_montos_cubiertos numeric,
        ic_nro_ruc_prove varchar, ic_nro_sede_prove varchar, ic_cod_presta_origen varchar,
        ic_nro_ruc_origen_presta varchar, ic_cod_sede_origen_presta varchar, if_monto_pre_pactado numeric,
        ic_apaterno_paci varchar, ic_amaterno_paci varchar, ic_nombres_paci varchar,
        ic_nro_esta_paci varchar, ic_fec_naci_paci varchar, ic_nro_sexo varchar, ic_cod_filiacion varchar,
        ic_nro_recepcion varchar, iseccion varchar, inro_poliza varchar, inro_certificado varchar)
    LANGUAGE sql AS $$
    INSERT INTO detalle_factura VALUES (ic_nro_ruc_presta_servi, ic_nro_sede_presta_servi,
        ic_nro_tip_docpago, ic_nro_doc_pago, ii_nro_correla_presta, ic_cod_enti_vincu, ic_cod_seguro_paci,
        ic_nro_tip_afilia, ic_nro_histo_clini, ic_cod_doc_autori_presta, ic_nro_doc_autori_presta,
        ic_cod_doc_autoripresta_segun, ic_nro_doc_autoripresta_segun, ic_nro_autogenera_autori,
        ic_codtip_serv_presta, ic_codtip_ori_serv_presta, ic_nro_clasi_presta, ic_codtip_cobertura,
        ic_cod_cobertura, ic_fec_ini_presta, ic_hora_ini_presta, ic_cod_resp_presta, ic_nro_resp_presta,
        ic_cod_especialidad, ic_nro_ruc_enti_refe, ic_fec_transferencia, ic_codtip_hospi, ic_fec_ing_hospi,
        ic_fec_egre_hospi, ic_codtip_egre_hospi, ii_nro_dias_estancia, if_pago_fijo, if_pago_variable,
        if_montos_cubiertos, ic_nro_ruc_prove, ic_nro_sede_prove, ic_cod_presta_origen,
        ic_nro_ruc_origen_presta, ic_cod_sede_origen_presta, if_monto_pre_pactado, ic_apaterno_paci,
        ic_amaterno_paci, ic_nombres_paci, ic_nro_esta_paci, ic_fec_naci_paci, ic_nro_sexo,
        ic_cod_filiacion, ic_nro_recepcion, iseccion, inro_poliza, inro_certificado)
$$;

CREATE TABLE productos_farmacia (
    c_nro_ruc_presta_servi varchar NOT NULL, c_nro_sede_presta_servi varchar NOT NULL,
    c_nro_tip_docpago varchar NOT NULL, c_nro_doc_pago varchar NOT NULL, c_nro_correla_presta integer,
    c_cod_correla_produc integer, c_cod_tipo_prod varchar, c_cod_producto varchar, i_cant_prod integer,
    f_monto_unit numeric(14,2), f_cod_pago_prod numeric(14,2), f_monto_cubre_prod_farma numeric(14,2),
    f_monto_nocubre_prod_farma numeric(14,2), c_cod_diagnostico varchar, c_nro_ruc_farma varchar,
    c_prod_exclu_igv varchar, c_nro_recep_eps varchar
);

CREATE PROCEDURE insertaproductos(c_nro_ruc_presta_servi varchar, c_nro_sede_presta_servi varchar,
        c_nro_tip_docpago varchar, c_nro_doc_pago varchar, c_nro_correla_presta integer,
        c_cod_correla_produc integer, c_cod_tipo_prod varchar, c_cod_producto varchar, i_cant_prod integer,
        f_monto_unit numeric, f_cod_pago_prod numeric, f_monto_cubre_prod_farma numeric,
        f_monto_nocubre_prod_farma numeric, c_cod_diagnostico varchar, c_nro_ruc_farma varchar,
        c_prod_exclu_igv varchar, c_nro_recep_eps varchar)
    LANGUAGE sql AS $$
    INSERT INTO productos_farmacia VALUES (c_nro_ruc_presta_servi, c_nro_sede_presta_servi,
        c_nro_tip_docpago, c_nro_doc_pago, c_nro_correla_presta, c_cod_correla_produc, c_cod_tipo_prod,
        c_cod_producto, i_cant_prod, f_monto_unit, f_cod_pago_prod, f_monto_cubre_prod_farma,
        f_monto_nocubre_prod_farma, c_cod_diagnostico, c_nro_ruc_farma, c_prod_exclu_igv, c_nro_recep_eps)
$$;

CREATE TABLE diagnostico (
    c_nro_ruc_presta_servi varchar NOT NULL, c_nro_sede_presta_servi varchar NOT NULL,
    c_nro_tip_docpago varchar NOT NULL, c_nro_doc_pago varchar NOT NULL, c_cod_corre_atencion integer,
    c_cod_enfermdad varchar, c_cod_tipo_diagnostico varchar, c_nro_clasi_diagno varchar,
    c_nro_recep_eps varchar
);

CREATE PROCEDURE insertadiagnsoticos(ic_nro_ruc_presta_servi varchar, ic_nro_sede_presta_servi varchar,
        ic_nro_tip_docpago varchar, ic_nro_doc_pago varchar, ic_cod_corre_atencion integer,
        ic_cod_enfermdad varchar, ic_cod_tipo_diagnostico varchar, ic_nro_clasi_diagno varchar,
        ic_nro_recep_eps varchar)
    LANGUAGE sql AS $$
    INSERT INTO diagnostico VALUES (ic_nro_ruc_presta_servi, ic_nro_sede_presta_servi, ic_nro_tip_docpago,
        ic_nro_doc_pago, ic_cod_corre_atencion, ic_cod_enfermdad, ic_cod_tipo_diagnostico,
        ic_nro_clasi_diagno, ic_nro_recep_eps)
$$;

CREATE TABLE procedimientos_servicios (
    c_nro_ruc_presta_servi varchar NOT NULL, c_nro_sede_presta_servi varchar NOT NULL,
    c_nro_tip_docpago varchar NOT NULL, c_nro_doc_pago varchar NOT NULL, c_nro_correla_presta integer,
    c_nro_correla_serviproc integer, c_tip_clasi_gastos varchar, c_cod_clasi_gastos varchar,
    c_tip_resp_presta varchar, c_nro_resp_presta varchar, c_fec_proce_comple date,
    c_tip_doc_autori_presta varchar, c_nro_doc_autoriza varchar, i_nro_veces_servpresta integer,
    f_monto_unitario numeric(14,2), f_pago_serv_comple numeric(14,2),
    f_monto_cubre_servproc_comple numeric(14,2), f_monto_nocubre_serv_comple numeric(14,2),
    c_cod_cata_esta_proce varchar, c_cod_diagnostico varchar, c_cod_doc_sustenta_comple varchar,
    c_nro_doc_sustenta_comple varchar, c_nro_ruc_presta_serv_comple varchar, f_nro_cancela1 numeric(14,2),
    f_nro_cancela2 numeric(14,2), c_nro_rubro_servi varchar, c_cod_cacenla3 varchar, c_nro_recep_eps varchar
);

CREATE PROCEDURE insertaserviciosprocedimientos(c_nro_ruc_presta_servi varchar,
        c_nro_sede_presta_servi varchar, c_nro_tip_docpago varchar, c_nro_doc_pago varchar,
        c_nro_correla_presta integer, c_nro_correla_serviproc integer, c_tip_clasi_gastos varchar,
        c_cod_clasi_gastos varchar, c_tip_resp_presta varchar, c_nro_resp_presta varchar,
        c_fec_proce_comple date, c_tip_doc_autori_presta varchar, c_nro_doc_autoriza varchar,
        i_nro_veces_servpresta integer, f_monto_unitario numeric, f_pago_serv_comple numeric,
        f_monto_cubre_servproc_comple numeric, f_monto_nocubre_serv_comple numeric,
        c_cod_cata_esta_proce varchar, c_cod_diagnostico varchar, c_cod_doc_sustenta_comple varchar,
        c_nro_doc_sustenta_comple varchar, c_nro_ruc_presta_serv_comple varchar, f_nro_cancela1 numeric,
        f_nro_cancela2 numeric, c_nro_rubro_servi varchar, c_cod_cacenla3 varchar, c_nro_recep_eps varchar)
    LANGUAGE sql AS $$
    INSERT INTO procedimientos_servicios VALUES (c_nro_ruc_presta_servi, c_nro_sede_presta_servi,
        c_nro_tip_docpago, c_nro_doc_pago, c_nro_correla_presta, c_nro_correla_serviproc, c_tip_clasi_gastos,
        c_cod_clasi_gastos, c_tip_resp_presta, c_nro_resp_presta, c_fec_proce_comple,
        c_tip_doc_autori_presta, c_nro_doc_autoriza, i_nro_veces_servpresta, f_monto_unitario,
        f_pago_serv_comple, f_monto_cubre_servproc_comple, f_monto_nocubre_serv_comple,
        c_cod_cata_esta_proce, c_cod_diagnostico, c_cod_doc_sustenta_comple, c_nro_doc_sustenta_comple,
        c_nro_ruc_presta_serv_comple, f_nro_cancela1, f_nro_cancela2, c_nro_rubro_servi, c_cod_cacenla3,
        c_nro_recep_eps)
$$;

-- Validation errors of each invoice.
CREATE TABLE tedef_errores (
    c_nro_ruc_presta_servi varchar, c_nro_sede_presta_servi varchar, c_nro_tip_docpago varchar,
    idfactura varchar, fecharegistro varchar, descripcion varchar, observaciones varchar,
    nombrefile varchar, c_nro_corre_presta integer, c_nro_corre_ate integer, i_envia integer,
    i_estado_doc integer, obs_externa varchar
);

CREATE PROCEDURE insertaerrores(v_c_nro_ruc_presta_servi varchar, v_c_nro_sede_presta_servi varchar,
        v_c_nro_tip_docpago varchar, v_idfactura varchar, v_fecharegistro varchar, v_descripcion varchar,
        v_observaciones varchar, v_nombrefile varchar, v_c_nro_corre_presta integer,
        v_c_nro_corre_ate integer, v_i_envia integer, v_i_estado_doc integer, v_obs_externa varchar)
    LANGUAGE sql AS $$
    INSERT INTO tedef_errores VALUES (v_c_nro_ruc_presta_servi, v_c_nro_sede_presta_servi,
        v_c_nro_tip_docpago, v_idfactura, v_fecharegistro, v_descripcion, v_observaciones, v_nombrefile,
        v_c_nro_corre_presta, v_c_nro_corre_ate, v_i_envia, v_i_estado_doc, v_obs_externa)
$$;

-- The accounting interface (supplier documents).
CREATE TABLE intrfaz_coa_tedef (
    compania smallint, sucursal smallint, seccion smallint, serie varchar, nmro_dcmnto varchar,
    tpo_dcmnto varchar, moneda varchar, fcha_emsion date, fcha_vncmnto date, fcha_trmte date,
    monto_opgr numeric(14,2), igv_opgr numeric(14,2), monto_opng numeric(14,2), igv_opng numeric(14,2),
    total numeric(14,2), ruc varchar, condicion smallint, monto_adsivg numeric(14,2), usrio_crdor varchar,
    ir numeric(14,2), tpo_dcmnto_rfrncia varchar, nmro_srie_rfrncia varchar, nmro_dcmnto_rfrncia varchar,
    cuenta_contable varchar, ciiu integer, flag_dtrccion varchar, mnto_dtrccion numeric(14,2),
    flag_crga smallint, tpo_actlzcion varchar, mnsje_error varchar, estdo_aprbcion varchar,
    fcha_crcion date, fcha_trmno date, observaciones varchar, fcha_vldez_imprsion date,
    tpo_rfrncia varchar, fcha_aprbcion date, glosa varchar, lote_tedef varchar, proveedor bigint
);

CREATE PROCEDURE insertaintrfaz_coa_tedef(compania smallint, sucursal smallint, seccion smallint,
        serie varchar, nmro_dcmnto varchar, tpo_dcmnto varchar, moneda varchar, fcha_emsion date,
        fcha_vncmnto date, fcha_trmte date, monto_opgr numeric, igv_opgr numeric, monto_opng numeric,
        igv_opng numeric, total numeric, ruc varchar, condicion smallint, monto_adsivg numeric,
        usrio_crdor varchar, ir numeric, tpo_dcmnto_rfrncia varchar, nmro_srie_rfrncia varchar,
        nmro_dcmnto_rfrncia varchar, cuenta_contable varchar, ciiu integer, flag_dtrccion varchar,
        mnto_dtrccion numeric, flag_crga smallint, tpo_actlzcion varchar, mnsje_error varchar,
        estdo_aprbcion varchar, fcha_crcion date, fcha_trmno date, observaciones varchar,
        fcha_vldez_imprsion date, tpo_rfrncia varchar, fcha_aprbcion date, glosa varchar,
        plote_tedef varchar, pproveedor bigint)
    LANGUAGE sql AS $$
    INSERT INTO intrfaz_coa_tedef VALUES (compania, sucursal, seccion, serie, nmro_dcmnto, tpo_dcmnto,
        moneda, fcha_emsion, fcha_vncmnto, fcha_trmte, monto_opgr, igv_opgr, monto_opng, igv_opng, total,
        ruc, condicion, monto_adsivg, usrio_crdor, ir, tpo_dcmnto_rfrncia, nmro_srie_rfrncia,
        nmro_dcmnto_rfrncia, cuenta_contable, ciiu, flag_dtrccion, mnto_dtrccion, flag_crga,
        tpo_actlzcion, mnsje_error, estdo_aprbcion, fcha_crcion, fcha_trmno, observaciones,
        fcha_vldez_imprsion, tpo_rfrncia, fcha_aprbcion, glosa, plote_tedef, pproveedor)
$$;

-- INSUNIX's supplier document table, written by POS5I900.
CREATE TABLE insunix_documento (
    compania smallint, sucursal smallint, seccion smallint, serie varchar, nmro_dcmnto varchar,
    tpo_dcmnto varchar, moneda varchar, fcha_emsion date, fcha_vncmnto date, fcha_trmte date,
    monto_opgr numeric(14,2), igv_opgr numeric(14,2), monto_opng numeric(14,2), igv_opng numeric(14,2),
    total numeric(14,2), ruc varchar, condicion smallint, monto_adsigv numeric(14,2), usrio_crdor varchar,
    ir numeric(14,2), tpo_dcmnto_rfrncia varchar, nmro_srie_rfrncia varchar, nmro_dcmnto_rfrncia varchar,
    cuenta_contable varchar, ciiu integer, flag_dtrccion varchar, mnto_dtrccion numeric(14,2),
    tpo_actlzcion varchar, fcha_vldez_imprsion date, tpo_rfrncia varchar, observaciones varchar,
    estdo_aprbcion varchar, fcha_aprbcion date, glosa varchar, lote_tedef varchar, proveedor bigint
);

CREATE PROCEDURE pos5i900(pcompania smallint, psucursal smallint, pseccion smallint, pserie varchar,
        pnmro_dcmnto varchar, ptpo_dcmnto varchar, pmoneda varchar, pfcha_emsion date, pfcha_vncmnto date,
        pfcha_trmte date, pmonto_opgr numeric, pigv_opgr numeric, pmonto_opng numeric, pigv_opng numeric,
        ptotal numeric, pruc varchar, pcondicion smallint, pmonto_adsigv numeric, pusrio_crdor varchar,
        pir numeric, ptpo_dcmnto_rfrncia varchar, pnmro_srie_rfrncia varchar, pnmro_dcmnto_rfrncia varchar,
        pcuenta_contable varchar, pciiu integer, pflag_dtrccion varchar, pmnto_dtrccion numeric,
        ptpo_actlzcion varchar, OUT pflag_crga smallint, OUT pmnsje_error varchar,
        pfcha_vldez_imprsion date, ptpo_rfrncia varchar, pobservaciones varchar, pestdo_aprbcion varchar,
        pfcha_aprbcion date, pglosa varchar, plote_tedef varchar, pproveedor bigint)
    LANGUAGE plpgsql AS $$
BEGIN
    IF EXISTS (SELECT 1 FROM insunix_documento d WHERE d.compania = pcompania AND d.ruc = pruc
               AND d.tpo_dcmnto = ptpo_dcmnto AND d.serie = pserie AND d.nmro_dcmnto = pnmro_dcmnto) THEN
        pflag_crga := 1;
        pmnsje_error := 'El documento ' || ptpo_dcmnto || ' ' || pserie || '-' || pnmro_dcmnto
                        || ' del proveedor ' || pruc || ' ya se encuentra registrado';
        RETURN;
    END IF;
    INSERT INTO insunix_documento VALUES (pcompania, psucursal, pseccion, pserie, pnmro_dcmnto, ptpo_dcmnto,
        pmoneda, pfcha_emsion, pfcha_vncmnto, pfcha_trmte, pmonto_opgr, pigv_opgr, pmonto_opng, pigv_opng,
        ptotal, pruc, pcondicion, pmonto_adsigv, pusrio_crdor, pir, ptpo_dcmnto_rfrncia, pnmro_srie_rfrncia,
        pnmro_dcmnto_rfrncia, pcuenta_contable, pciiu, pflag_dtrccion, pmnto_dtrccion, ptpo_actlzcion,
        pfcha_vldez_imprsion, ptpo_rfrncia, pobservaciones, pestdo_aprbcion, pfcha_aprbcion, pglosa,
        plote_tedef, pproveedor);
    pflag_crga := 0;
    pmnsje_error := NULL;
END $$;

-- The lots each user uploaded and the errors found in them, with the error catalogue.
CREATE TABLE t_web_lotes_x_usuario (
    nidusuario             numeric(15) NOT NULL,
    nitem                  integer NOT NULL,
    vnombrearchivo         varchar NOT NULL,
    vrutaarchivopccliente  varchar,
    ntamanioarchivobites   numeric,
    dfecha                 timestamp NOT NULL DEFAULT localtimestamp,
    PRIMARY KEY (nidusuario, nitem)
);

CREATE PROCEDURE inserta_web_lotes_x_usuario(p_nidusuario numeric, p_vnombrearchivo varchar,
        p_vrutaarchivopccliente varchar, p_tamanioarchivobites numeric, OUT p_nitem integer)
    LANGUAGE plpgsql AS $$
BEGIN
    SELECT coalesce(max(nitem), 0) + 1 INTO p_nitem FROM t_web_lotes_x_usuario WHERE nidusuario = p_nidusuario;
    INSERT INTO t_web_lotes_x_usuario (nidusuario, nitem, vnombrearchivo, vrutaarchivopccliente, ntamanioarchivobites)
    VALUES (p_nidusuario, p_nitem, p_vnombrearchivo, p_vrutaarchivopccliente, p_tamanioarchivobites);
END $$;

CREATE TABLE t_web_lotes_x_usuario_errores (
    nidusuario      numeric(15) NOT NULL,
    nitemcab        integer NOT NULL,
    niderror        integer NOT NULL,
    ruc             varchar, sede varchar, tipo_docpago varchar, nro_docpago varchar, prestacion varchar,
    observaciones   varchar, linea_de_datos varchar, digitos integer, fila integer, campo integer, dato varchar,
    dfecha          timestamp NOT NULL DEFAULT localtimestamp,
    FOREIGN KEY (nidusuario, nitemcab) REFERENCES t_web_lotes_x_usuario
);

CREATE PROCEDURE inserta_web_lotes_x_usr_err(p_nidusuario numeric, p_nitemcab integer, p_niderror integer,
        p_ruc varchar, p_sede varchar, p_tipo_docpago varchar, p_nro_docpago varchar, p_prestacion varchar,
        p_observaciones varchar, p_linea_de_datos varchar, p_digitos integer, p_fila integer,
        p_campo integer, p_dato varchar)
    LANGUAGE sql AS $$
    INSERT INTO t_web_lotes_x_usuario_errores (nidusuario, nitemcab, niderror, ruc, sede, tipo_docpago,
        nro_docpago, prestacion, observaciones, linea_de_datos, digitos, fila, campo, dato)
    VALUES (p_nidusuario, p_nitemcab, p_niderror, p_ruc, p_sede, p_tipo_docpago, p_nro_docpago,
        p_prestacion, p_observaciones, p_linea_de_datos, p_digitos, p_fila, p_campo, p_dato)
$$;

CREATE PROCEDURE eliminarloteusuarioerrores(pnidusuario numeric, pvnombrearchivo varchar, OUT xnum integer)
    LANGUAGE plpgsql AS $$
BEGIN
    DELETE FROM t_web_lotes_x_usuario_errores e
    USING t_web_lotes_x_usuario c
    WHERE c.nidusuario = e.nidusuario AND c.nitem = e.nitemcab
      AND c.nidusuario = pnidusuario AND c.vnombrearchivo = pvnombrearchivo;
    GET DIAGNOSTICS xnum = ROW_COUNT;
END $$;

CREATE TABLE mt_web_errores_validacion (
    niderror        integer PRIMARY KEY,
    vcodigoerror    varchar NOT NULL,
    vtabla          varchar NOT NULL,
    ncampo          integer NOT NULL,
    vdescripcion    varchar NOT NULL
);

-- Payment document types.
CREATE TABLE tipodocumento (
    idnrodoc           varchar(2) PRIMARY KEY,
    descripcion        varchar(60) NOT NULL
);

CREATE PROCEDURE actualizafactura(v_i_nro_estado integer, v_c_observacion varchar, v_c_nro_tipo_lote varchar,
        v_c_nro_lote varchar, v_c_nro_ruc_presta_servi varchar, v_c_nro_sede_presta_servi varchar,
        v_c_nro_tip_docpago varchar, v_c_nro_doc_pago varchar)
    LANGUAGE sql AS $$
    UPDATE cot_tedef_factura SET i_nro_estado = v_i_nro_estado, c_observacion = v_c_observacion
    WHERE c_nro_tipo_lote = v_c_nro_tipo_lote AND c_nro_lote = v_c_nro_lote
      AND c_nro_ruc_presta_servi = v_c_nro_ruc_presta_servi AND c_nro_sede_presta_servi = v_c_nro_sede_presta_servi
      AND c_nro_tip_docpago = v_c_nro_tip_docpago AND c_nro_doc_pago = v_c_nro_doc_pago
$$;

CREATE PROCEDURE insertamecanismopagofactura(pc_nro_ruc_presta_servi varchar, pc_nro_sede_presta_servi varchar,
        pc_nro_tip_docpago varchar, pc_nro_doc_pago varchar, pc_nro_mecapago varchar)
    LANGUAGE sql AS $$
    UPDATE cot_tedef_factura SET c_nro_mecapago = pc_nro_mecapago
    WHERE c_nro_ruc_presta_servi = pc_nro_ruc_presta_servi AND c_nro_sede_presta_servi = pc_nro_sede_presta_servi
      AND c_nro_tip_docpago = pc_nro_tip_docpago AND c_nro_doc_pago = pc_nro_doc_pago
$$;

CREATE PROCEDURE getseccion(ic_nro_ruc_presta_servi varchar, ic_nro_sede_presta_servi varchar,
        ic_nro_tip_docpago varchar, ic_nro_doc_pago varchar, OUT pseccion integer)
    LANGUAGE plpgsql AS $$
BEGIN
    SELECT seccion::integer INTO pseccion FROM detalle_factura
    WHERE c_nro_ruc_presta_servi = ic_nro_ruc_presta_servi AND c_nro_sede_presta_servi = ic_nro_sede_presta_servi
      AND c_nro_tip_docpago = ic_nro_tip_docpago AND c_nro_doc_pago = ic_nro_doc_pago AND seccion IS NOT NULL
    ORDER BY i_nro_correla_presta LIMIT 1;
END $$;

CREATE PROCEDURE vexiste_error(xc_nro_ruc_presta_servi varchar, xc_nro_sede_presta_servi varchar,
        xc_nro_tip_docpago varchar, xidfactura varchar, xidprestacion integer, xidatencion integer,
        OUT xsalida integer)
    LANGUAGE plpgsql AS $$
BEGIN
    SELECT count(*) INTO xsalida FROM tedef_errores
    WHERE c_nro_ruc_presta_servi = xc_nro_ruc_presta_servi AND c_nro_sede_presta_servi = xc_nro_sede_presta_servi
      AND c_nro_tip_docpago = xc_nro_tip_docpago AND idfactura = xidfactura
      AND c_nro_corre_presta = xidprestacion AND c_nro_corre_ate = xidatencion;
END $$;

-- The folders registered for the lots.
CREATE TABLE rutas (
    idruta             serial PRIMARY KEY,
    descripcion        varchar NOT NULL,
    carpeta            varchar NOT NULL
);

CREATE PROCEDURE inserta_ruta(v_descripcion varchar, v_carpeta varchar, OUT v_salida integer)
    LANGUAGE plpgsql AS $$
BEGIN
    INSERT INTO rutas (descripcion, carpeta) VALUES (v_descripcion, v_carpeta) RETURNING idruta INTO v_salida;
END $$;

CREATE TABLE servicios_odontologicos (
    c_nro_ruc_presta_servi varchar NOT NULL, c_nro_sede_presta_servi varchar NOT NULL,
    c_nro_tip_docpago varchar NOT NULL, c_nro_doc_pago varchar NOT NULL, c_nro_correla_aten smallint,
    c_nro_correla_serproc_aten varchar, c_cod_pieza_dent varchar, c_cod_super_denta varchar,
    c_nro_recep_eps varchar
);

CREATE PROCEDURE insertaservicioodontologico(c_nro_ruc_presta_servi varchar, c_nro_sede_presta_servi varchar,
        c_nro_tip_docpago varchar, c_nro_doc_pago varchar, c_nro_correla_aten smallint,
        c_nro_correla_serproc_aten varchar, c_cod_pieza_dent varchar, c_cod_super_denta varchar,
        c_nro_recep_eps varchar)
    LANGUAGE sql AS $$
    INSERT INTO servicios_odontologicos VALUES (c_nro_ruc_presta_servi, c_nro_sede_presta_servi,
        c_nro_tip_docpago, c_nro_doc_pago, c_nro_correla_aten, c_nro_correla_serproc_aten, c_cod_pieza_dent,
        c_cod_super_denta, c_nro_recep_eps)
$$;

-- The supplier-document checks (ValidaDRALARIA): 0 valid, 1 not.
CREATE PROCEDURE prueba(OUT xruc varchar)
    LANGUAGE plpgsql AS $$
BEGIN
    SELECT ruc INTO xruc FROM clinica ORDER BY idclinica LIMIT 1;
END $$;

CREATE PROCEDURE btsprcvalcor001(xpcompania integer, xpcorrentista varchar, OUT xpmensaje integer)
    LANGUAGE plpgsql AS $$
BEGIN
    xpmensaje := CASE WHEN EXISTS (SELECT 1 FROM clinica WHERE ruc = xpcorrentista) THEN 0 ELSE 1 END;
END $$;

CREATE PROCEDURE btsprcvalfec001(xpcompania integer, xptpo_dcmnto varchar, xpcorrentista varchar,
        vpfcha_emision date, vpfcha_rcpcion date, vpfcha_trmte date, vpfcha_vncmnto date,
        vpfcha_atrzcion date, OUT xpmenaje varchar)
    LANGUAGE plpgsql AS $$
BEGIN
    xpmenaje := CASE WHEN vpfcha_emision <= vpfcha_rcpcion AND vpfcha_rcpcion <= vpfcha_trmte
                      AND vpfcha_emision <= vpfcha_vncmnto THEN '0' ELSE '1' END;
END $$;

CREATE PROCEDURE btsprcvalmon001(xpvlor_cmpra numeric, xpigv numeric, xpttal_dcmnto numeric, OUT xpmensaje varchar)
    LANGUAGE plpgsql AS $$
BEGIN
    xpmensaje := CASE WHEN round(xpvlor_cmpra + xpigv, 2) = round(xpttal_dcmnto, 2) THEN '0' ELSE '1' END;
END $$;

CREATE PROCEDURE btsprcdocdup001(xpcompania integer, xpcdgo_crrntsta varchar, xptpo_dcmnto varchar,
        xpnmro_srie integer, xpnumero integer, OUT xpmensaje integer)
    LANGUAGE plpgsql AS $$
BEGIN
    xpmensaje := CASE WHEN EXISTS (SELECT 1 FROM intrfaz_coa_tedef WHERE ruc = xpcdgo_crrntsta
        AND tpo_dcmnto = xptpo_dcmnto AND serie = xpnmro_srie::varchar AND nmro_dcmnto = xpnumero::varchar)
        THEN 1 ELSE 0 END;
END $$;

CREATE PROCEDURE btsprccamobl001(xpcompania integer, xpcondicion integer, xpmdldad_pgo varchar, OUT xpmensaje varchar)
    LANGUAGE plpgsql AS $$
BEGIN
    xpmensaje := CASE WHEN trim(coalesce(xpmdldad_pgo, '')) <> '' THEN '0' ELSE '1' END;
END $$;

CREATE PROCEDURE btsprccavalnc001(xpcompania integer, xpcdgo_crrntsta varchar, xptpo_dcmnto varchar,
        xpnmro_srie integer, xpnumero integer, OUT xpmensaje integer)
    LANGUAGE plpgsql AS $$
BEGIN
    xpmensaje := CASE WHEN EXISTS (SELECT 1 FROM intrfaz_coa_tedef WHERE ruc = xpcdgo_crrntsta
        AND tpo_dcmnto = xptpo_dcmnto AND serie = xpnmro_srie::varchar AND nmro_dcmnto = xpnumero::varchar)
        THEN 0 ELSE 1 END;
END $$;

-- Seed data.
INSERT INTO clinica (ruc, idclinica, nombreclinica, clave, cod_proveedor_lp, vsucursal, trabaja_trama_9) VALUES
    ('20100000001', 1, 'Clinica San Borja', 'clave123', 700101, '1', 0),
    ('20100000002', 2, 'Clinica Miraflores', 'miraflores', 700202, '2', 1);

INSERT INTO tipodocumento (idnrodoc, descripcion) VALUES
    ('01', 'Factura'),
    ('02', 'Recibo por Honorarios'),
    ('03', 'Boleta de Venta'),
    ('04', 'Liquidacion de Compra'),
    ('05', 'Ticket'),
    ('06', 'Nota de Credito'),
    ('07', 'Nota de Debito'),
    ('08', 'Otros');

INSERT INTO cie10 (cod_diagnostico, descripcion) VALUES
    ('A09', 'Diarrea y gastroenteritis de presunto origen infeccioso'),
    ('E11.9', 'Diabetes mellitus tipo 2 sin complicaciones'),
    ('I10', 'Hipertension esencial (primaria)'),
    ('J06.9', 'Infeccion aguda de las vias respiratorias superiores'),
    ('K29.7', 'Gastritis, no especificada'),
    ('R51', 'Cefalea');

INSERT INTO ramo_seccion (ramo, seccion) VALUES
    (23, 7),
    (10, 3),
    (66, 9);

-- One row for every code that the validators and the lot checks report, with the text of the
-- check that reports it (98 is reported by two checks of the DSER file).
INSERT INTO mt_web_errores_validacion (niderror, vcodigoerror, vtabla, ncampo, vdescripcion) VALUES
    (1, '1', 'DFAC', 1, 'Factura = La Fecha Registrada no Corresponde la Formato AAAAMMDD'),
    (2, '2', 'DFAC', 2, 'La Hora Registrada no Corresponde la Formato HHMMSS'),
    (3, '3', 'DFAC', 3, 'Tipo de lote Registrado es diferente a ''01'',''02'''),
    (4, '4', 'DFAC', 4, 'Número de Lote no corresponde al rango Númerico del [0-9]'),
    (5, '5', 'DFAC', 5, 'Codigo de Financiador es Diferente a ''LP'''),
    (6, '6', 'DFAC', 6, 'Nº de Ruc No Valido o el Nº está en blanco'),
    (8, '8', 'DFAC', 7, 'La Clínica no esta registrada en la Base de Datos'),
    (9, '9', 'DFAC', 8, 'Tipo Documento de pago es diferente a ''01'',''02'',''03'',''04'',''05'',''06'',''07'',''08'''),
    (10, '10', 'DFAC', 9, 'Factura = Número Documento de no corresponde al rango Númerico del [0-9] o el cuarto caracter es diferente a [ ''-'' ]'),
    (11, '11', 'DFAC', 10, 'El Tipo de Entidad es Diferente de [''T'',''S'']'),
    (12, '12', 'DFAC', 11, 'La Fecha de Emisión no corresponde al Formato AAAAMMDD'),
    (13, '13', 'DFAC', 12, 'Codigo Mecanismo de Pago es Diferente de ''01'',''02'',''05'',''06'',''07'',''08'''),
    (14, '14', 'DFAC', 13, 'Cantidad de Prestaciones no corresponde al rango Númerico del [0-9]'),
    (15, '15', 'DFAC', 14, 'Fecha de Inicio del Periodo no corresponde al Formato AAAAMMDD'),
    (16, '16', 'DFAC', 15, 'Monto Prepactado no corresponde al Rango Númerico [0-9]'),
    (17, '17', 'DFAC', 15, 'Monto Prepactado debe estar en blanco'),
    (18, '18', 'DFAC', 16, 'Tipo de moneda es Diferente de ''01'',''02'''),
    (19, '19', 'DFAC', 17, 'El Monto neto no corresponde al rango Númerico [0-9]'),
    (20, '20', 'DFAC', 18, 'El Monto IGV no corresponde al rango Númerico [0-9]'),
    (21, '21', 'DFAC', 19, 'El Monto Total no corresponde al rango Númerico [0-9]'),
    (22, '22', 'DFAC', 19, 'El Monto Total no es igual a la sumatoria del Monto Prepactado mas el IGV del Monto Neto'),
    (23, '23', 'DFAC', 19, 'El Monto Total no es igual a la sumatoria del Monto Neto mas el IGV del Monto Neto'),
    (24, '24', 'DFAC', 20, 'Documento de Referencia Diferente a [''F'',''N'',''C'',''D'',''R'',''P'',''E'',''O'']'),
    (25, '25', 'DFAC', 21, 'Nº Documento Referencia no corresponde al rango númerico [0-9]'),
    (26, '26', 'DFAC', 21, 'Nº Documento Referencia debe ser Nulo o Vacio'),
    (27, '27', 'DFAC', 22, 'Indicador Global es diferente a ''S'',''N'''),
    (28, '28', 'DATE', 1, 'Número de Ruc no Valido, debe tener 11 dígitos'),
    (29, '29', 'DATE', 2, 'Sede No Valido, debe tener 5 dígitos'),
    (30, '30', 'DATE', 2, 'La Clínica no esta registrada en la Base de Datos'),
    (31, '31', 'DATE', 3, 'Tipo Documento de pago es diferente a ''01'',''02'',''03'',''04'',''05'',''06'',''07'',''08'''),
    (32, '32', 'DATE', 4, 'Número Documento de Pago no corresponde al formato [0-9]-[0-9] de 11 caracteres'),
    (33, '33', 'DATE', 5, 'Correlativo de Prestación no pertenece al rango númerico [0-9]'),
    (34, '34', 'DATE', 6, 'Código de Entidad Vinculada esta en blanco'),
    (35, '35', 'DATE', 7, 'Código de Asegurado del Paciente esta en blanco'),
    (36, '36', 'DATE', 8, 'Tipo de Afiliación esta en blanco'),
    (37, '37', 'DATE', 9, 'Número de Historia Clínica esta en blanco'),
    (38, '38', 'DATE', 10, 'Tipo de Documento de Autorización no pertenece al rango númerico [0-9]'),
    (39, '39', 'DATE', 11, 'Nº de Autorización debe estar en blanco cuando el Tipo de Documento de Autorización es 99 / Nº de Autorización esta en blanco'),
    (40, '40', 'DATE', 12, 'Tipo de Documento de Autorización (segundo) no pertenece al rango númerico [0-9]'),
    (43, '43', 'DATE', 15, 'Tipo de Servicio de la Prestación esta en blanco'),
    (44, '44', 'DATE', 16, 'Tipo de Origen del Servicio esta en blanco'),
    (45, '45', 'DATE', 17, 'Clasificación de la Prestación esta en blanco'),
    (46, '46', 'DATE', 18, 'Tipo de Cobertura esta en blanco'),
    (47, '47', 'DATE', 19, 'Código de Cobertura esta en blanco'),
    (48, '48', 'DATE', 20, 'La Fecha de Inicio de la Prestación no corresponde al Formato AAAAMMDD'),
    (49, '49', 'DATE', 21, 'La Hora de Inicio de la Prestación no corresponde al Formato HHMMSS'),
    (50, '50', 'DATE', 22, 'Tipo de Documento del Responsable de la Prestación esta en blanco'),
    (51, '51', 'DATE', 23, 'Número de Documento del Responsable de la Prestación esta en blanco'),
    (53, '53', 'DATE', 25, 'Ruc de la Entidad de Referencia debe tener 11 dígitos o estar en blanco'),
    (54, '54', 'DATE', 26, 'La Fecha de Transferencia no corresponde al Formato AAAAMMDD'),
    (56, '56', 'DATE', 28, 'La Fecha de Ingreso Hospitalario no corresponde al Formato AAAAMMDD'),
    (57, '57', 'DATE', 29, 'La Fecha de Egreso Hospitalario no corresponde al Formato AAAAMMDD'),
    (59, '59', 'DATE', 31, 'Días de Estancia no pertenece al rango númerico [0-9]'),
    (60, '60', 'DATE', 32, 'Pago Fijo no se encuentra dentro el rango numerico de [0-9] con dos decimales'),
    (61, '61', 'DATE', 33, 'Pago Variable no se encuentra dentro el rango numerico de [0-9] con dos decimales'),
    (62, '62', 'DATE', 34, 'Montos Cubiertos no se encuentra dentro el rango numerico de [0-9] con dos decimales'),
    (63, '63', 'DATE', 35, 'Ruc del Proveedor debe tener 11 dígitos o estar en blanco'),
    (64, '64', 'DATE', 36, 'Sede del Proveedor debe tener 5 dígitos o estar en blanco'),
    (66, '66', 'DATE', 38, 'Ruc de Origen de la Prestación debe tener 11 dígitos o estar en blanco'),
    (67, '67', 'DATE', 39, 'Sede de Origen de la Prestación debe tener 5 dígitos o estar en blanco'),
    (68, '68', 'DATE', 40, 'Monto Pre Pactado no se encuentra dentro el rango numerico de [0-9] con dos decimales'),
    (69, '69', 'DATE', 41, 'Apellido Paterno del Paciente esta en blanco'),
    (70, '70', 'DFAR', 1, 'Número de Ruc no Valido'),
    (71, '71', 'DFAR', 2, 'Sede No Valido'),
    (72, '72', 'DFAR', 2, 'La Clínica no esta registrada en la Base de Datos'),
    (73, '73', 'DFAR', 3, 'Tipo Documento Pago No Valido'),
    (74, '74', 'DFAR', 4, 'Número Documento Pago No Valido'),
    (75, '75', 'DFAR', 5, 'Correlativo de Prestación No pertenece al rango númerico [0-9]'),
    (76, '76', 'DFAR', 6, 'Correlativo de Producto No pertenece ala rango númerico [0-9]'),
    (77, '77', 'DFAR', 7, 'Tipo de Producto de farmacia no valido'),
    (78, '78', 'DFAR', 8, 'Codigo de Producto no pertenece a la tabla ProductosFarmacia'),
    (79, '79', 'DFAR', 9, 'Cantidad de Pruducto no se encuentra dentro el rango numerico de [0-9]'),
    (80, '80', 'DFAR', 10, 'Monto Unitario no se encuentra dentro el rango numerico de [0-9]'),
    (81, '81', 'DFAR', 11, 'CodPago no se encuentra dentro el rango numerico de [0-9]'),
    (82, '82', 'DFAR', 12, 'Monto Cubierto  se encuentra fuera del rango numerico de [0-9]'),
    (83, '83', 'DFAR', 13, 'Monto No Cubierto se encuentra fuera del rango numerico de [0-9]'),
    (84, '84', 'DFAR', 14, 'Diagnostico Asociado No se encuentra registrada en la tabla Diagnosticos'),
    (85, '85', 'DFAR', 15, 'Número de Ruc no Valido'),
    (86, '86', 'DFAR', 16, 'Excluye Igv No Valido'),
    (87, '87', 'DDIA', 1, 'Diagnosticos = El Valor consignado no pertenece al rango numerico [0-9] o la longitud es menor a 11 caracteres'),
    (88, '88', 'DDIA', 2, 'Diagnosticos = Sede del Facturador no Valido'),
    (89, '89', 'DDIA', 2, 'La Clínica no esta registrada en la Base de Datos'),
    (90, '90', 'DDIA', 3, 'Diagnosticos = El Valor consigando es diferente a [''01'',''02'',''03'',''04'',''05'',''06'',''07'',''08'']'),
    (91, '91', 'DDIA', 4, 'Diagnosticos = El Valor consigando está fuera del rango numerico [0-9] o el cuarto caracter es diferente de ''-'''),
    (92, '92', 'DDIA', 5, 'Diagnosticos = El Valor consigando está fuera del rango numerico [0-9]'),
    (93, '93', 'DDIA', 6, 'Diagnosticos = El Valor consigando no se encuentra registrado en la tabla de enferemdades segun el CIE 10'),
    (94, '94', 'DDIA', 7, 'Diagnosticos = El Valor consigando es diferente de [''P'',''D'']'),
    (95, '95', 'DDIA', 8, 'Diagnosticos = El Valor consigando es diferente de [''1'',''2'']'),
    (96, '96', 'DSER', 1, 'Número de Ruc no Valido, debe tener 11 dígitos'),
    (97, '97', 'DSER', 2, 'Sede No Valido, debe tener 5 dígitos'),
    (98, '98', 'DSER', 3, 'La Clínica no esta registrada en la Base de Datos / Tipo Documento de pago es diferente a ''01'',''02'',''03'',''04'',''05'',''06'',''07'',''08'''),
    (99, '99', 'DSER', 4, 'Número Documento de Pago no corresponde al formato [0-9]-[0-9] de 11 caracteres'),
    (100, '100', 'DSER', 5, 'Correlativo de Prestación no pertenece al rango númerico [0-9]'),
    (101, '101', 'DSER', 6, 'Correlativo de Servicio no pertenece al rango númerico [0-9]'),
    (102, '102', 'DSER', 7, 'Tipo de Clasificación de Gastos esta en blanco'),
    (103, '103', 'DSER', 8, 'Código de Clasificación de Gastos esta en blanco'),
    (104, '104', 'DSER', 9, 'Tipo de Documento del Responsable de la Prestación esta en blanco'),
    (105, '105', 'DSER', 10, 'Número de Documento del Responsable de la Prestación esta en blanco'),
    (106, '106', 'DSER', 11, 'La Fecha del Procedimiento no corresponde al Formato AAAAMMDD'),
    (107, '107', 'DSER', 12, 'Tipo de Documento de Autorización no pertenece al rango númerico [0-9]'),
    (108, '108', 'DSER', 13, 'Nº de Autorización debe estar en blanco cuando el Tipo de Documento de Autorización es 99 / Nº de Autorización esta en blanco'),
    (109, '109', 'DSER', 14, 'Cantidad de Servicios no se encuentra dentro el rango numerico de [0-9]'),
    (110, '110', 'DSER', 15, 'Monto Unitario no se encuentra dentro el rango numerico de [0-9] con dos decimales'),
    (111, '111', 'DSER', 16, 'Pago del Servicio no se encuentra dentro el rango numerico de [0-9] con dos decimales'),
    (112, '112', 'DSER', 17, 'Monto Cubierto no se encuentra dentro el rango numerico de [0-9] con dos decimales'),
    (113, '113', 'DSER', 18, 'Monto No Cubierto no se encuentra dentro el rango numerico de [0-9] con dos decimales'),
    (115, '115', 'DSER', 20, 'Diagnostico No se encuentra registrado en la tabla Diagnosticos'),
    (118, '118', 'DSER', 23, 'Ruc del Prestador Complementario debe tener 11 dígitos o estar en blanco'),
    (119, '119', 'DSER', 24, 'Monto Cancelado (1) no se encuentra dentro el rango numerico de [0-9] con dos decimales'),
    (120, '120', 'DSER', 25, 'Monto Cancelado (2) no se encuentra dentro el rango numerico de [0-9] con dos decimales'),
    (131, '131', 'DDEN', 1, 'Número de Ruc en blanco o Nulo'),
    (132, '132', 'DDEN', 2, 'Número de Sede en blanco o Nulo'),
    (133, '133', 'DDEN', 2, 'La Clínica no esta registrada en la Base de Datos'),
    (134, '134', 'DDEN', 3, 'Tipo Documento Pago No Valido'),
    (135, '135', 'DDEN', 4, 'Nº Documento Pago No Valido'),
    (136, '136', 'DDEN', 5, 'Número Correlativo de Atención no Valido'),
    (137, '137', 'DDEN', 6, 'Número Correlativo de Servicios no Valido'),
    (138, '138', 'DDEN', 7, 'Codigo Pieza Dental No Valido'),
    (139, '139', 'DDEN', 8, 'Superficie Dental No Valido'),
    (140, '140', 'LOTE', 0, 'NO EXISTE TRAMA Factura (DFAC TXT)'),
    (141, '141', 'LOTE', 0, 'NO EXISTE TRAMA Detalle Factura (DATE TXT)'),
    (142, '142', 'LOTE', 0, 'NO EXISTE TRAMA Productos de Farmacia (DFAR TXT)'),
    (143, '143', 'LOTE', 0, 'NO EXISTE TRAMA Diagnosticos (DDIA TXT)'),
    (144, '144', 'LOTE', 0, 'NO EXISTE TRAMA Servicios Proced. (DSER TXT)'),
    (145, '145', 'LOTE', 0, 'NO EXISTE TRAMA Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAC TXT)'),
    (146, '146', 'LOTE', 0, 'LA TRAMA Detalle Factura NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DATE TXT)'),
    (147, '147', 'LOTE', 0, 'LA TRAMA Productos de farmacia NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DFAR TXT)'),
    (148, '148', 'LOTE', 0, 'LA TRAMA Diagnosticos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDIA TXT)'),
    (149, '149', 'LOTE', 0, 'LA TRAMA Servicios Proced. NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DSER TXT)'),
    (150, '150', 'LOTE', 0, 'LA TRAMA Servicios Odontologicos NO TIENE LA ESTRUCTURA DESEADA, VERIFICAR NOMBRE (DDEN TXT)');
