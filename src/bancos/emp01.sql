-- emp01.mdb (Garmevio): só as tabelas e colunas que o SQL dos trabalhos usa.
PRAGMA journal_mode=WAL;

CREATE TABLE status (PedidoVenda INTEGER);
INSERT INTO status (PedidoVenda) VALUES (1000);

CREATE TABLE pedidos (
  número INTEGER, lançamento INTEGER, produto TEXT, referência TEXT, cliente INTEGER, vendedor INTEGER,
  qte TEXT, valor TEXT, desconto TEXT, acrescimo TEXT, custo TEXT, data DATETIME, FormaPagto TEXT, Pagto TEXT,
  Operação TEXT, status TEXT, hora TEXT, nome TEXT, Transporte TEXT, Condição TEXT, obs TEXT, SeuPedido TEXT,
  flag TEXT, PerIcms TEXT, ValIcms TEXT, PerIpi TEXT, ValIpi TEXT, DatadeEntrega TEXT, comissao TEXT, tabela TEXT,
  representante TEXT, comissrepres TEXT, tipopedido TEXT, statuspedido TEXT, numnota TEXT, motivo TEXT, correio TEXT);

CREATE TABLE clientes (
  codigoCliente INTEGER, RazaoSocial TEXT, Pessoa TEXT, CgcCpf TEXT COLLATE NOCASE, Rg_inscr TEXT,
  classificação TEXT, sexo TEXT, nascto TEXT, anotações TEXT, Cadastro DATETIME, seguimento TEXT, Situação TEXT,
  Representante INTEGER, Sobrenome TEXT, profissão TEXT, UltCompra TEXT, Email TEXT, Regiao TEXT,
  LimiteCredito TEXT, correspondência TEXT, emailnfe TEXT, suframa TEXT, IpiSuspenso TEXT, Alteração TEXT);

CREATE TABLE enderecos (
  codcli INTEGER, codigo INTEGER, descricao TEXT, rua TEXT, numero TEXT, complemento TEXT, bairro TEXT,
  cidade TEXT, cep TEXT, estado TEXT, codmunicípio TEXT);

CREATE TABLE telefones (codcli INTEGER, codigo INTEGER, descricao TEXT, telefone TEXT);

CREATE TABLE produtos (
  estoque_codigo TEXT COLLATE NOCASE, estoque_codbarras TEXT COLLATE NOCASE, estoque_referência TEXT,
  estoque_descrição TEXT, estoque_descrição2 TEXT, ncm TEXT, sittributária TEXT, estoque_unidade TEXT,
  tributo TEXT, tributoST TEXT, cest TEXT, estoque_tabela TEXT, estoque_pesoliq TEXT, estoque_promocao REAL);

CREATE TABLE produtosSite (Descrição TEXT, ncm TEXT, cest TEXT, cst TEXT);

CREATE TABLE recebimento (
  NumeroTitulo INTEGER, IdCliente INTEGER, Tipo INTEGER, Emissao DATETIME, Valor TEXT, Vencimento DATETIME,
  Pagamento DATETIME, ValorPago TEXT, Desconto TEXT, ValidadeDesconto DATETIME, Acrescimo TEXT, Obs TEXT,
  banco TEXT, Agencia TEXT, conta TEXT, NumBanco TEXT, NumOrigem TEXT, flag TEXT, CCusto TEXT, Contábil TEXT,
  comissRepres TEXT, comissVend TEXT, bordero TEXT, vendedor INTEGER, CodRepres INTEGER, custo TEXT,
  contabil TEXT, NotaFiscal TEXT, Parcela TEXT);
