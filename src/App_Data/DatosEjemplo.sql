-- Sample data. Keys: Ana 1234 (permissions 1002/1003/1004), Beto 5678 (none of them), Carlos 9999 (inactive).
INSERT INTO Empleados VALUES (1, 'Ana', 'López', 0, EncryptByPassPhrase('FRASE_EMPLEADOS_PLACEHOLDER', '1234'));
INSERT INTO Empleados VALUES (2, 'Beto', 'Ruiz', 0, EncryptByPassPhrase('FRASE_EMPLEADOS_PLACEHOLDER', '5678'));
INSERT INTO Empleados VALUES (3, 'Carlos', 'Díaz', 1, EncryptByPassPhrase('FRASE_EMPLEADOS_PLACEHOLDER', '9999'));
INSERT INTO PermisosEmpleados VALUES (1, 1002, 1), (1, 1003, 1), (1, 1004, 1), (2, 1002, 0), (2, 1003, 0), (2, 1004, 0), (3, 1002, 1);
INSERT INTO Parametros VALUES (48, 'Copias de la comanda maestra de alimentos', '1'), (49, 'Copias de la comanda maestra de bebidas', '2');
INSERT INTO Numeros VALUES (3, 'Cliente de mostrador', 1), (4, 'Unidad', 1);
INSERT INTO Estados VALUES (13, 'Pide motivo al corregir', '1');
INSERT INTO Motivos VALUES (1, 'Error del mesero'), (2, 'El cliente cambió de opinión');
INSERT INTO Versiones VALUES ('Movil', '2.0');
INSERT INTO Cajas VALUES (1, 'Caja principal', 'sin-codigo-1', 'CAJA', 'CAJA', 1, 0, 0, NULL), (2, 'Caja terraza', 'sin-codigo-2', 'CAJA2', 'CAJA2', 1, 0, 0, 2);
INSERT INTO GrupoProductos VALUES (1, 'Comida', 'A', 1), (2, 'Bebidas', 'B', 1), (3, 'Postres', 'A', 0), (4, 'Paquetes', 'A', 1), (5, 'Varios', 'A', 0);
INSERT INTO Productos VALUES (1, 'Hamburguesa', 1, 85, 1, 3), (2, 'Tacos', 1, 60, 0, 0), (3, 'Refresco', 2, 25, 0, 0), (4, 'Cerveza', 2, 40, 0, 0),
  (5, 'Pastel', 3, 50, 0, 0), (6, 'Combo 1', 4, 120, 0, 0), (7, 'Servicio a domicilio', 5, 30, 0, 0);
INSERT INTO PaquetesProductos VALUES (6, 1, 1), (6, 3, 2);
INSERT INTO GruposModificadores VALUES (1, 'Término', 1, 1), (2, 'Extras', 0, 0);
INSERT INTO Modificadores VALUES (1, 'TM', 'Término medio', 0, 1), (2, 'BC', 'Bien cocido', 0, 1), (3, 'XQ', 'Extra queso', 10, 2), (4, 'SC', 'Sin cebolla', NULL, 2);
INSERT INTO ModificadoresProductos VALUES (1, 1), (1, 2), (1, 3), (1, 4), (2, 4);
INSERT INTO GrupoModificadoresProductos VALUES (2, 1, 0, 2);
INSERT INTO Mesas VALUES (1, '1'), (2, '2'), (3, '3'), (4, '4'), (5, 'Barra'), (6, '6'), (7, '7'), (8, '8');
INSERT INTO Impresoras VALUES (1, 'Cocina', ''), (2, 'Barra', ''), (3, 'Caja', 'AB');
INSERT INTO ImpresorasPorCaja VALUES (1, 1, 'COCINA'), (2, 1, 'BARRA'), (3, 1, 'CAJA'), (3, 2, 'CAJA2');
-- Food and packages print in the kitchen, drinks at the bar; Pastel, by its own mapping, at the cash register.
INSERT INTO ImpresorasPorGrupoProducto VALUES (1, 1, NULL), (1, 3, NULL), (1, 4, NULL), (2, 2, NULL), (3, NULL, 5);
INSERT INTO Estaciones VALUES (1, 'Salón', 1), (2, 'Terraza', 2);
INSERT INTO EstacionesMesas (IdEstacion, Mesa) VALUES (1, '1'), (1, '2'), (1, '3'), (2, '4');
-- Pending lines: table 1 in the kitchen and at the bar, table 4 on a printer that its cash register lacks; table 2 printed already.
INSERT INTO Comandas (IdMesa, NumComanda, IdProducto, Cantidad, Modificadores, CodigosModificadores, Cantidades, Tiempo, Persona, IdEmpleado, QueHizo, Fecha)
VALUES (1, 1, 1, 2, 'Término medioSin cebolla', '[TM],[SC]', '', 1, 1, 1, 0, '2026-12-01 13:00:00'),
  (1, 1, 3, 1, '', '', '', 1, 2, 1, 0, '2026-12-01 13:00:00'),
  (2, 1, 2, 3, '', '', '', 1, 1, 1, 1, '2026-12-01 12:00:00'),
  (4, 1, 1, 1, '', '', '', 1, 1, 2, 0, '2026-12-01 13:30:00');
