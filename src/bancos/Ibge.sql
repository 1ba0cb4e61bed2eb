-- Ibge.mdb: códigos IBGE dos municípios, pelo nome sem acentos e a UF.
PRAGMA journal_mode=WAL;

CREATE TABLE Ibge (nomemunic TEXT COLLATE NOCASE, estado TEXT COLLATE NOCASE, munic TEXT);
INSERT INTO Ibge (nomemunic, estado, munic) VALUES
  ('RIO DE JANEIRO', 'RJ', '3304557'),
  ('NITEROI', 'RJ', '3303302'),
  ('SAO PAULO', 'SP', '3550308');
