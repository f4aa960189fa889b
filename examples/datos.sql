-- The little data the example needs: a customer and the tax of its items.
insert into clientes (id, nombre, apellido, cedula) values (1, 'Juan', 'Perez', '1712345678');
insert into clientes_datos (id_cliente, id_cliente_campo, dato_cliente) values (1, 1, 'Av. Amazonas 123');
insert into impuestos (id, nombre, orden, valor) values (1, 'IVA', 5, 0.12);
insert into formulados_impuestos (id_formulado, id_impuesto) values (1, 1), (2, 1), (3, 1);
