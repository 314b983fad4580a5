-- The tables of the operations database (BDOpe_<licence>_<year>) that OpeCompras reads: the
-- purchase documents and their lines. For the SQL Server stand-in, the database is an SQLite file
-- made from this, <folder>/BDOpe_<licence>_<year>.db. Fecha is written as 'yyyy-MM-dd HH:mm:ss'.
CREATE TABLE OpeDoc (
    Consecutivo INTEGER PRIMARY KEY,
    Folio VARCHAR(128) NOT NULL,
    Fecha DATETIME NOT NULL,
    SubTotal DECIMAL(18,2) NOT NULL,
    Iva DECIMAL(18,2) NOT NULL,
    Total DECIMAL(18,2) NOT NULL
);

CREATE TABLE OpeMov (
    Consecutivo INTEGER NOT NULL REFERENCES OpeDoc (Consecutivo),
    Articulo VARCHAR(50) NOT NULL,
    Descripcion VARCHAR(200),
    Cantidad DECIMAL(18,4) NOT NULL,
    Costo DECIMAL(18,4) NOT NULL,
    Importe DECIMAL(18,2) NOT NULL
);
