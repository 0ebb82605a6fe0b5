-- Sample data for the example: company E11, its sale 1001 with two lines.
INSERT INTO documento (empresa, tipodocto, correlativo, glosa, DPfechavto, PRemolque, montoPago, CodPago, Dfechavto, Telefono)
VALUES ('E11', 'FACTURA ELECTRONICA DE VENTA', 1001, 'Despacho en bodega central', '2027-01-15', 'RM-1234', '17850', 'Credito 30 dias', '2027-01-15', '+56 2 2345 6789');
INSERT INTO documentod (empresa, tipodocto, correlativo, linea, analisis1, precio, subtotal, producto, total)
VALUES ('E11', 'FACTURA ELECTRONICA DE VENTA', 1001, 1, 'L2026-07', 1000, 10000, 'VT750', 10000);
INSERT INTO documentod (empresa, tipodocto, correlativo, linea, analisis1, precio, subtotal, producto, total)
VALUES ('E11', 'FACTURA ELECTRONICA DE VENTA', 1001, 2, 'L2026-09', 1000, 5000, 'VB750', 5000);
