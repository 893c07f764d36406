-- Schema of the stand-in Estuder database: the ERP's menu entries (dbdbfile01) and its ribbon (dbRibbonConfiguration).
CREATE TABLE dbdbfile01 (Id INTEGER PRIMARY KEY, PARENT01 INTEGER, NOMBRE01 TEXT, DESC01 TEXT, Tipo01 INTEGER, TIPOOPC01 TEXT, ARCHIVO01 TEXT, PARAM01 TEXT, ICONO01 BLOB, URL01 TEXT, ProgramCode TEXT);
CREATE TABLE dbRibbonConfiguration (Id INTEGER PRIMARY KEY, Description TEXT, ParentId INTEGER, ItemType INTEGER, ProgramCode TEXT, MenuOptionId INTEGER, Orden INTEGER);
