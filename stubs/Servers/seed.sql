-- Seed of the command server stand-in's in-memory database: the tables that the sample commands read.
CREATE TABLE xxParam (ParamID TEXT PRIMARY KEY, ParamValue TEXT);
INSERT INTO xxParam VALUES ('CorpName', 'Test Corp');
INSERT INTO xxParam VALUES ('TaxRate', '5');
INSERT INTO xxParam VALUES ('StoreID', 'S001');
CREATE TABLE menutype (TypeID TEXT PRIMARY KEY, TypeName TEXT, SortNo INTEGER);
INSERT INTO menutype VALUES ('A', 'Drinks', 1);
INSERT INTO menutype VALUES ('B', 'Meals', 2);
INSERT INTO menutype VALUES ('C', 'Desserts', 3);
