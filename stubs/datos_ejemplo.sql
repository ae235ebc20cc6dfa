-- Datos de ejemplo para el arranque local y las pruebas: un parking de cada tipo y unos días de
-- movimientos en todas las bases (Parkingestion, saga, 3access, parkapp). Fechas relativas al día
-- en que se cargan (d1 = ayer, d2 = hace 2 días, d3 = hace 3 días...).
SET @d1 = CURDATE() - INTERVAL 1 DAY, @d2 = CURDATE() - INTERVAL 2 DAY, @d3 = CURDATE() - INTERVAL 3 DAY, @d4 = CURDATE() - INTERVAL 4 DAY;
USE Parkingestion;
INSERT INTO parking VALUES
  (1, 'Parking Centro', 1, NULL, 'Grupo Ralrovex', NULL, NULL, NULL, NULL, NULL),
  (2, 'Parking Estación', 1, 'saga', 'Equinsa', '127.0.0.1', 'historico', 'historico', NULL, '1'),
  (3, 'Parking Plaza', 1, '3access', 'ImasDtres', '127.0.0.1', 'historico', 'historico', 7, NULL),
  (4, 'Parkings Norte S.L.', 1, NULL, 'Grupo Ralrovex', NULL, NULL, NULL, NULL, NULL);
INSERT INTO gstr_prctj VALUES (2, 80, 0), (3, 50, 0);
INSERT INTO conceptos VALUES ('Ticket', 0), ('APARCAMIENTO', 0);
INSERT INTO exit_operacion VALUES (1, 1, @d3 + INTERVAL 10 HOUR), (2, 1, @d3 + INTERVAL 12 HOUR),
  (3, 1, @d2 + INTERVAL 9 HOUR), (4, 1, @d4 + INTERVAL 9 HOUR);
INSERT INTO exit_transaccion VALUES
  (1, 1, @d3 + INTERVAL 10 HOUR, 10.50, 0, 0, 0, 'Ticket'),
  (2, 2, @d3 + INTERVAL 12 HOUR, 20.00, 1, 0, 0, 'APARCAMIENTO'),
  (3, 3, @d2 + INTERVAL 9 HOUR, 5.00, 0, 0, 0, 'Ticket'),
  (4, 3, @d2 + INTERVAL 9 HOUR, 100.00, 0, 1, 0, 'Ticket'),
  (5, 4, @d4 + INTERVAL 9 HOUR, 50.00, 0, 0, 0, 'Ticket');
INSERT INTO exit_tickets VALUES (1, 1), (2, 2), (3, 3), (4, 5);
-- Día ya volcado en una ejecución anterior: se conserva tal cual
INSERT INTO historico_facturado (idparking, dia, total, facturado, freservas) VALUES (1, @d4, 9, 999, 0);
INSERT INTO vista_reservas_final VALUES
  ('TelPark', 1, @d4 - INTERVAL 1 DAY + INTERVAL 10 HOUR, @d3 + INTERVAL 10 HOUR, 15.00, NULL),
  ('ElParking', 2, @d4 + INTERVAL 8 HOUR, @d2 + INTERVAL 12 HOUR, 22.00, NULL),
  ('TelPark', 2, @d3 + INTERVAL 9 HOUR, CURDATE() + INTERVAL 5 DAY, 40.00, NULL);
INSERT INTO vista_facturas VALUES
  (1, 1001, 10, 'F-1', CURDATE() - INTERVAL 10 DAY, 121.00, 1, 'TARJETA', 'Cliente Uno', 'B12345678', '28010'),
  (1, 1002, 11, 'F-2', CURDATE() - INTERVAL 9 DAY, 60.50, NULL, NULL, 'Cliente Dos', '11111111H', NULL),
  (1, 1003, 12, 'F-3', CURDATE() - INTERVAL 8 DAY, 30.00, 0, 'EFECTIVO', 'Cliente Tres', '22222222J', '28002'),
  (1, 1004, 4055, 'F-4', CURDATE() - INTERVAL 8 DAY, 70.00, 0, 'EFECTIVO', 'Interno', '33333333P', '28003'),
  (1, 1005, 10, 'F-5', CURDATE() - INTERVAL 120 DAY, 80.00, 1, 'TARJETA', 'Cliente Uno', 'B12345678', '28010');
INSERT INTO gestoria VALUES (1, '0', 900, CURDATE() - INTERVAL 20 DAY, '0', 'Cliente contado', '0', '28001', 'EFECTIVO', 0, 7.00, 7.00);
INSERT INTO vista_recolectar_datos_total VALUES
  (1, 1, @d3 + INTERVAL 10 HOUR, NULL, 0, 'Cliente contado', '0', '28001', 'EFECTIVO', 0, 10.50, 10.50),
  (1, 2, @d3 + INTERVAL 12 HOUR, NULL, 0, 'Cliente contado', '0', '28001', 'TARJETA', 20.00, 0, 20.00),
  (1, 5, CURDATE() - INTERVAL 25 DAY, NULL, 0, 'Cliente contado', '0', '28001', 'EFECTIVO', 0, 3.00, 3.00),
  (1, 6, @d2 + INTERVAL 9 HOUR, 'F-9', 0, 'Cliente Uno', 'B12345678', '28010', 'TARJETA', 9.00, 0, 9.00);

USE saga;
INSERT INTO grupro VALUES (1, 'ROTACION', 1), (2, 'ABONO MENSUAL', 1), (3, 'LAVADO', 1), (4, 'APP ROTACION', 16);
INSERT INTO cli VALUES (1, 'Empresa Cliente', 'B87654321', '28004'), (2, 'Cliente sin NIF', NULL, '28005');
INSERT INTO cob VALUES
  (1, 1, @d3 + INTERVAL 10 HOUR, 0, 'Normal', NULL, NULL, 12.00, 0),
  (1, 2, @d3 + INTERVAL 11 HOUR, 1, 'Normal', NULL, NULL, 8.00, 0),
  (1, 3, @d3 + INTERVAL 12 HOUR, 0, 'Normal', 1, 501, 40.00, 0),
  (1, 4, @d2 + INTERVAL 9 HOUR, 0, 'Telpark', NULL, NULL, 30.00, 1),
  (1, 5, @d2 + INTERVAL 10 HOUR, 3, 'Normal', 2, NULL, 25.00, 0);
INSERT INTO detcob VALUES (1, 1, 1, 12.00), (1, 2, 1, 8.00), (1, 3, 2, 40.00), (1, 4, 1, 30.00), (1, 5, 1, 25.00);
INSERT INTO entsal VALUES (1, @d3 + INTERVAL 8 HOUR, 0), (2, @d3 + INTERVAL 9 HOUR, 0), (4, @d3 + INTERVAL 10 HOUR, 6.50);
INSERT INTO opecaj VALUES (420, 'Retirada caja', @d3 + INTERVAL 20 HOUR, 100.00);

USE `3access`;
INSERT INTO payment VALUES
  (1, 10.00, 1, @d3 + INTERVAL 10 HOUR, 0, 0), (2, 20.00, 2, @d3 + INTERVAL 11 HOUR, 0, 0),
  (3, 30.00, 1, @d3 + INTERVAL 12 HOUR, 0, 0), (4, 15.00, 3, @d2 + INTERVAL 9 HOUR, 0, 0),
  (5, 99.00, 1, @d2 + INTERVAL 10 HOUR, 1, 0), (6, 50.00, 8, @d2 + INTERVAL 11 HOUR, 0, 0),
  (7, 12.00, 1, @d1 + INTERVAL 9 HOUR, 0, 0);
INSERT INTO payment_product VALUES (3, 30.00, 'Actualización de suscripción'), (2, 5.00, 'Lavado exterior');
INSERT INTO terminal VALUES (1, 3);
INSERT INTO cashTransaction VALUES (1, 200.00, 2, @d3 + INTERVAL 18 HOUR, 'retirada'), (1, 80.00, 2, @d1 + INTERVAL 18 HOUR, 'retirada');
INSERT INTO access VALUES (1, NULL, 1, @d3 + INTERVAL 9 HOUR), (2, 5, 1, @d3 + INTERVAL 10 HOUR),
  (3, NULL, 2, @d3 + INTERVAL 11 HOUR), (4, NULL, 1, @d2 + INTERVAL 8 HOUR), (5, NULL, 1, @d1 + INTERVAL 9 HOUR);
INSERT INTO client VALUES (1, 'Ana', 'López', '12345678Z', '28020');
INSERT INTO invoice VALUES
  (101, 1, @d3 + INTERVAL 10 HOUR, 1, NULL, 'T-101', NULL, 1, 1, 0, 10.00, 1),
  (102, 1, @d3 + INTERVAL 11 HOUR, 2, NULL, 'T-102', NULL, 2, 2, 1, 20.00, 1),
  (103, 1, @d3 + INTERVAL 12 HOUR, 3, NULL, 'T-103', NULL, 3, 1, 1, 30.00, 1),
  (104, 1, @d2 + INTERVAL 9 HOUR, 4, NULL, 'F-104', 1, NULL, 1, 0, 15.00, 1),
  (105, 1, @d2 + INTERVAL 10 HOUR, 5, 101, 'F-105', 1, NULL, 1, 1, 10.00, 1),
  (106, 1, @d2 + INTERVAL 11 HOUR, 6, NULL, 'F-106', 1, 6, 4, 1, 50.00, 1),
  (107, 1, @d2 + INTERVAL 12 HOUR, 7, NULL, 'T-107', NULL, 5, 1, 1, 99.00, 1);

USE parkapp;
INSERT INTO parkings VALUES (7, 'Plaza'), (8, 'Otro');
INSERT INTO complete_bookings VALUES
  (1, 7, NULL, NULL, @d4, @d4 + INTERVAL 23 HOUR + INTERVAL 30 MINUTE, 1234.50, 2),
  (2, 7, 5, 'Elparking', @d3, @d3 + INTERVAL 10 HOUR, 15.25, 2),
  (3, 7, NULL, NULL, @d3, @d3 + INTERVAL 11 HOUR, 70.00, 3),
  (4, 8, NULL, NULL, @d3, @d3 + INTERVAL 12 HOUR, 12.00, 2);
INSERT INTO access_operations VALUES (1, @d3 + INTERVAL 9 HOUR, @d3 + INTERVAL 10 HOUR, 4.50, NULL),
  (2, @d3 + INTERVAL 10 HOUR, @d3 + INTERVAL 11 HOUR, 3.00, NULL);
INSERT INTO access VALUES (1, 1, 7, 2), (2, 2, 7, 2);
INSERT INTO access_credentials VALUES (1, '1234ABC', 'plate'), (2, '5678DEF', 'plate');
INSERT INTO access_extra_fields VALUES (1, 'externally_validated_by', 'local_app'), (2, 'externally_validated_by', 'easypark');
