-- Sample school of the stand-in: the school itself (id 1, the one every builder exports).
-- Each format's rows are in <database>.<format>.sql beside this file.
INSERT INTO Escola (Pk_Escola, CodigoEscola, CodigoAgrupamento) VALUES (1, '100377', '100377');
