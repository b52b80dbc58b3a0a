-- Rows for the lookup tests, on top of schema.sql.
INSERT INTO SACONF (Descrip, NroSerial, Factor, FactorM, IdVersion) VALUES ('Empresa Demo', 'SN-123', 36.5, 40.25, 9);

INSERT INTO SAPROD_11 (CodProd, gd_size_reference, VisibleWeb, Publicar, Descripcion, Descripcion_Corta, Descripcion_Amplia)
    VALUES ('P1', 1, 1, 1, 'Producto uno', 'Corta uno', 'Amplia uno');
INSERT INTO SAPROD_11 (CodProd, gd_size_reference, VisibleWeb, Publicar) VALUES ('P2', 2, 0, 0);
INSERT INTO SAPROD_11 (CodProd, gd_size_reference) VALUES ('P0', 0);
INSERT INTO SAPROD_11 (CodProd, gd_size_reference) VALUES ('P3', 3);
INSERT INTO SAPROD_11 (CodProd, gd_size_reference) VALUES ('P4', 4);
INSERT INTO SAPROD_11 (CodProd, gd_size_reference) VALUES ('P9', 9);
INSERT INTO SAPROD_11 (CodProd) VALUES ('PN');
INSERT INTO SAPROD_11 (CodProd, gd_size_reference, VisibleWeb, Publicar, Descripcion) VALUES ('O''NEIL', 4, 1, 1, 'Bota O''Neil');

INSERT INTO SAEXIS (CodProd, CodUbic, Existen) VALUES ('P1', '01', 5.5);
INSERT INTO SAEXIS (CodProd, CodUbic, Existen) VALUES ('P1', '02', 2);
INSERT INTO SAEXIS (CodProd, CodUbic, Existen) VALUES ('P1', '05', 100);
INSERT INTO SAEXIS (CodProd, CodUbic, Existen) VALUES ('P1', '12', 100);
INSERT INTO SAEXIS (CodProd, CodUbic, Existen) VALUES ('P1', '15', 100);
INSERT INTO SAEXIS (CodProd, CodUbic, Existen) VALUES ('P2', '01', 3);

INSERT INTO SATAXCXC (NroPpal, CodTaxs, MtoTax, TGravable, Monto) VALUES (1, 'IVA', 16, 100, 16);
INSERT INTO SATAXCXC (NroPpal, CodTaxs, MtoTax, TGravable, Monto) VALUES (2, 'IVA8', 8, 100, 8);
INSERT INTO SATAXCXC (NroPpal, CodTaxs, MtoTax, TGravable, Monto) VALUES (3, 'EXO', 0, 100, 0);

INSERT INTO Ds_WooCommerce_Insta (CodInsta, Id_Woo) VALUES (3, 77);
INSERT INTO Ds_WooCommerce_Prod (CodProd) VALUES ('P1');

INSERT INTO Ds_WooCommerce_Conf (TipoPvp, CodUbic, conExisten, esProdActivo, conIva, esDescrip2, esDescrip3, CodVend,
    billing_tipodoc, billing_doc, esUsdRef, esSaintRest, esDsPrecio, esBdUsd, consumer_key, consumer_secret)
    VALUES (3, '01', 1, 1, 0, 1, 1, 'V01', 'RIF', 'J-123', 1, 1, 1, 1, 'ck_demo', 'cs_demo');

INSERT INTO Ds_FactDigital_Conf (bannerFac, bannerNC, bannerND, mensajeNC) VALUES (
    'Gracias por su compra en Empresa Demo, vuelva pronto',
    'Nota de credito emitida por Empresa Demo C.A.',
    'Nota de debito',
    '0123456789012345678901234567890123456789012345678901234567890123456789012345678901234567890123456789012345678901234567890123456789012345678901234567890123456789012345678901234567890123456789012345678901234567890123456789012345678901234567890123456789012345678901234567890123456789');
