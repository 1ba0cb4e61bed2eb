-- imposto.mdb: alíquotas IBPT por NCM da UF de [NotaFiscal] ImpostoIBPTEstado (RJ).
PRAGMA journal_mode=WAL;

CREATE TABLE IBPTRJ (codigo TEXT, ex TEXT, nacionalFederal REAL, importadosfederal REAL, estadual REAL, municipal REAL);
INSERT INTO IBPTRJ (codigo, ex, nacionalFederal, importadosfederal, estadual, municipal) VALUES
  ('09012100', NULL, 4.2, 6.1, 20.0, 0.0),
  ('19053100', NULL, 6.5, 8.4, 20.0, 0.0);
