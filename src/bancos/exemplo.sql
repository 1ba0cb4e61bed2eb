-- Linhas de exemplo para uma execução pelo README (emp01.mdb): um cliente já cadastrado, com o
-- CNPJ com máscara, produtos (três em promoção, um deles o 00001) e os produtosSite dos pedidos.
INSERT INTO clientes (codigoCliente, RazaoSocial, Pessoa, CgcCpf, Email) VALUES
  (1, 'MERCADO BOA VISTA LTDA', 'J', '12.345.678/0001-95', 'compras@boavista.com.br');
INSERT INTO enderecos (codcli, codigo, descricao, rua, numero, complemento, bairro, cidade, cep, estado, codmunicípio) VALUES
  (1, 1, 'Residencial', 'Rua das Flores', '10', '', 'Centro', 'Rio de Janeiro', '20010-000', 'RJ', '3304557'),
  (1, 2, 'Entrega', 'Rua das Flores', '10', '', 'Centro', 'Rio de Janeiro', '20010-000', 'RJ', '3304557');
INSERT INTO telefones (codcli, codigo, descricao, telefone) VALUES (1, 1, 'Residencial', '2122221111');
INSERT INTO produtos (estoque_codigo, estoque_codbarras, estoque_descrição, ncm, estoque_promocao) VALUES
  ('00001', '7891000000017', 'PRODUTO DE TESTE', '19053100', 1.00),
  ('00010', '7891000200209', 'BISCOITO AMANTEIGADO 200g', '19053100', 4.49),
  ('00011', '7891000200308', 'BOLACHA DE AGUA E SAL 400g', '19053100', 0),
  ('00012', '7891000200407', 'WAFER DE CHOCOLATE 140g', '19053100', 3.29);
INSERT INTO produtosSite (Descrição, ncm, cest, cst) VALUES
  ('CAFE TORRADO E MOIDO 500g', '09012100', '17.096.00', '000'),
  ('BISCOITO AMANTEIGADO 200g', '19053100', '17.056.00', '000');
