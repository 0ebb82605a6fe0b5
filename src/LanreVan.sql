-- The ERP database tables and procedure that LanreVan reads and writes, with only the columns
-- the library names. Batches are split on GO lines.
CREATE TABLE gen_tabcod (
    empresa varchar(10) NOT NULL,
    tipo varchar(40) NOT NULL,
    codigo varchar(40) NOT NULL,
    descripcion varchar(100) NULL,
    texto varchar(250) NULL,
    texto1 varchar(250) NULL,
    texto3 varchar(250) NULL,
    valor1 numeric(18, 4) NULL
);
CREATE TABLE documento (
    empresa varchar(10) NOT NULL,
    tipodocto varchar(60) NOT NULL,
    correlativo int NOT NULL,
    glosa varchar(250) NULL,
    comentario1 varchar(250) NULL,
    comentario2 varchar(250) NULL,
    comentario3 varchar(250) NULL,
    comentario4 varchar(250) NULL,
    DPfechavto varchar(10) NULL,
    PRemolque varchar(60) NULL,
    montoPago varchar(20) NULL,
    CodPago varchar(60) NULL,
    Dfechavto varchar(10) NULL,
    Telefono varchar(60) NULL,
    impresora varchar(60) NULL
);
CREATE TABLE documentod (
    empresa varchar(10) NOT NULL,
    tipodocto varchar(60) NOT NULL,
    correlativo int NOT NULL,
    linea int NOT NULL,
    analisis1 varchar(60) NULL,
    precio numeric(18, 4) NULL,
    subtotal numeric(18, 4) NULL,
    producto varchar(40) NULL,
    total numeric(18, 4) NULL
);
CREATE TABLE producto (
    empresa varchar(10) NOT NULL,
    producto varchar(40) NOT NULL,
    factor7 numeric(18, 4) NULL,
    factor9 numeric(18, 4) NULL
);
CREATE TABLE tipodocumentoformula (
    empresa varchar(10) NOT NULL,
    tipodocto varchar(60) NOT NULL,
    nombre varchar(20) NOT NULL,
    porcentaje numeric(18, 4) NULL
);
CREATE TABLE tipodocumento (
    empresa varchar(10) NOT NULL,
    tipodocto varchar(60) NOT NULL,
    largoserie int NULL,
    largonumero int NULL,
    sistema varchar(20) NULL,
    tipodoctodte varchar(20) NULL
);
CREATE TABLE aud_logFe (
    empresa varchar(10) NULL,
    usuario varchar(40) NULL,
    aplicacion varchar(60) NULL,
    campo varchar(60) NULL,
    texto varchar(500) NULL,
    fechamodif datetime NULL
);
GO
-- Additional data of one document for CompletarXmlPE.
CREATE PROCEDURE SP_PE_Get_DatoAdj_FE @Empresa varchar(10), @TipoDocto varchar(60), @Correlativo varchar(20)
AS
SELECT DPfechavto, PRemolque, montoPago, CodPago, Dfechavto, Telefono, impresora
FROM documento
WHERE empresa = @Empresa AND tipodocto = @TipoDocto AND correlativo = @Correlativo
GO
