-- Tables, and only the columns, that the program's SQL reads or writes: Saint's SACONF, SAPROD_11,
-- SAEXIS and SATAXCXC, and the program's own Ds_* tables and syncher_buffer.
CREATE TABLE SACONF (
    Descrip NVARCHAR(60),
    NroSerial NVARCHAR(30),
    Factor FLOAT,
    FactorM FLOAT,
    IdVersion INT
);

CREATE TABLE SAPROD_11 (
    CodProd NVARCHAR(15) NOT NULL PRIMARY KEY,
    gd_size_reference INT,
    VisibleWeb INT,
    Publicar BIT,
    Descripcion NVARCHAR(4000),
    Descripcion_Corta NVARCHAR(4000),
    Descripcion_Amplia NVARCHAR(4000)
);

CREATE TABLE SAEXIS (
    CodProd NVARCHAR(15) NOT NULL,
    CodUbic NVARCHAR(10) NOT NULL,
    Existen FLOAT
);

CREATE TABLE SATAXCXC (
    NroPpal INT NOT NULL,
    CodTaxs NVARCHAR(5),
    MtoTax FLOAT,
    TGravable FLOAT,
    Monto FLOAT
);

CREATE TABLE Ds_WooCommerce_Insta (
    CodInsta INT NOT NULL PRIMARY KEY,
    Id_Woo INT
);

CREATE TABLE Ds_WooCommerce_Prod (
    CodProd NVARCHAR(15) NOT NULL PRIMARY KEY
);

CREATE TABLE Ds_WooCommerce_Conf (
    TipoPvp INT,
    CodUbic NVARCHAR(10),
    conExisten BIT,
    esProdActivo BIT,
    conIva BIT,
    esDescrip2 BIT,
    esDescrip3 BIT,
    CodVend NVARCHAR(10),
    billing_tipodoc NVARCHAR(20),
    billing_doc NVARCHAR(20),
    esUsdRef BIT,
    esSaintRest BIT,
    esDsPrecio BIT,
    esBdUsd BIT,
    consumer_key NVARCHAR(100),
    consumer_secret NVARCHAR(100)
);

CREATE TABLE Ds_FactDigital_Conf (
    bannerFac NVARCHAR(100),
    bannerNC NVARCHAR(100),
    bannerND NVARCHAR(100),
    mensajeNC NVARCHAR(1000)
);

CREATE TABLE syncher_buffer (
    operacion INT,
    clave NVARCHAR(100),
    data NVARCHAR(4000)
);
