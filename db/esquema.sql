-- Schema of the tables that the printing library reads.
create table clientes (
    id serial primary key,
    nombre text not null default '',
    apellido text not null default '',
    cedula text not null default ''
);
-- The customer's fields (address, phones), and each customer's value of them.
create table clientes_campos (
    id serial primary key,
    descripcion text not null
);
insert into clientes_campos (descripcion) values ('Direccion'), ('Telefono'), ('Celular');
create table clientes_datos (
    id serial primary key,
    id_cliente integer not null references clientes (id),
    id_cliente_campo integer not null references clientes_campos (id),
    dato_cliente text
);
create table facturacion (
    id serial primary key,
    idcliente integer not null references clientes (id),
    fecha timestamp not null default now(),
    establecimiento text not null default '',
    caja text not null default '',
    factura_no text not null default '',
    total double precision not null default 0
);
-- idformapago: 1 cash (negative for the change), 4 cheque.
create table pagos (
    id serial primary key,
    idfactura integer not null references facturacion (id),
    idcaja integer not null default 0,
    idformapago integer not null,
    valor double precision not null
);
create table facturacion_sub_total (
    id serial primary key,
    id_factura integer not null references facturacion (id),
    nombre text not null,
    nombre_fijo text not null,
    no_sumar boolean not null default false,
    negativo boolean not null default false,
    id_impuesto integer,
    valor double precision not null default 0
);
-- valor is the rate (0.12) or, for a fixed tax, the amount a unit.
create table impuestos (
    id serial primary key,
    nombre text not null,
    orden integer not null default 0,
    fijo boolean not null default false,
    con_subtotal boolean not null default false,
    orden_sub integer not null default 0,
    sub_diferencia boolean not null default false,
    orden_diferencia integer not null default 0,
    valor double precision not null,
    nombre_dif text
);
create table formulados_impuestos (
    id_formulado integer not null,
    id_impuesto integer not null references impuestos (id),
    activo boolean not null default true
);
create table formulados_tamanos (
    id serial primary key,
    simbolo text
);
create table diccionario (
    palabra text primary key,
    traduccion text not null
);
-- The receipt printer's invoice layout. The rows with ids 1 to 14 print a datum of the customer
-- or of the sale (TMU.Datos); any other row prints its valor. formato_*: 0 normal, 1 bold,
-- 2 italic, 3 underline, 4 and 5 condensed; alineacion: 0 left, 1 centre, 2 right.
create table formato_tmu (
    id integer primary key,
    etiqueta text not null default '',
    valor text not null default '',
    formato_etiqueta integer not null default 0,
    formato_valor integer not null default 0,
    orden_tmu integer not null,
    encabezado boolean not null,
    tabla_id integer not null default 0,
    alineacion integer not null default 0,
    retorno boolean not null default false,
    espacios integer not null default 0
);
insert into formato_tmu (id, etiqueta, orden_tmu, encabezado, tabla_id) values
    (1, 'Cliente', 1, true, 1),
    (2, 'CI/RUC', 2, true, 1),
    (3, 'Direccion', 3, true, 1),
    (4, 'Telefono', 4, true, 1),
    (5, 'Factura No', 5, true, 2),
    (6, 'Cajero', 6, true, 2),
    (8, 'Mesa', 7, true, 2),
    (9, 'Personas', 8, true, 2),
    (10, 'Forma de pago', 9, false, 2);
insert into formato_tmu (id, valor, orden_tmu, encabezado, alineacion) values
    (20, 'Gracias por su visita', 10, false, 1);
