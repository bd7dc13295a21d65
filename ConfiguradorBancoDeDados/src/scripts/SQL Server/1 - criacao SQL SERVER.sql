-- Galnelia Folha database on SQL Server (#NOME_BANCO# is replaced by the DB layer).
-- Statements end with ';'. Every id the code inserts without a value is an identity column.
-- No foreign keys: the code removes child rows itself and some deletes are not guarded.

CREATE DATABASE [#NOME_BANCO#];
USE [#NOME_BANCO#];

CREATE TABLE agenda_tarefas (
  id INT IDENTITY(1,1) PRIMARY KEY,
  tipo_tarefa SMALLINT,
  tipo_momento SMALLINT,
  data DATETIME,
  hora NVARCHAR(5),
  obs NVARCHAR(255),
  ultima_execucao DATETIME,
  resultado_execucao NVARCHAR(500),
  lido BIT DEFAULT 0,
  backup_remoto BIT DEFAULT 0);
CREATE TABLE arquivo_fotos (
  chave NVARCHAR(100) NOT NULL PRIMARY KEY,
  dados IMAGE);
CREATE TABLE bancos (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(50),
  numero NVARCHAR(10));
CREATE TABLE configs (
  nome NVARCHAR(60) NOT NULL PRIMARY KEY,
  valor NVARCHAR(1000));
CREATE TABLE contas_correntes (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(50),
  agencia NVARCHAR(10),
  n_conta_corrente NVARCHAR(20),
  banco_id INT,
  agencia_digito NVARCHAR(2),
  conta_corrente_digito NVARCHAR(2),
  numero_convenio NVARCHAR(30),
  mensagem NVARCHAR(500),
  layout_pagamentos NVARCHAR(100),
  saldo_inicial NUMERIC(15,2) DEFAULT 0);
CREATE TABLE departamentos (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(50));
CREATE TABLE des_cond_plano_saude (
  evento_id INT,
  limite_faltas NUMERIC(15,2),
  percentual_desconto NUMERIC(9,4));
CREATE TABLE empresas (
  id INT IDENTITY(1,1) PRIMARY KEY,
  nome NVARCHAR(100),
  inscricao NVARCHAR(20),
  cnpj NVARCHAR(20),
  endereco NVARCHAR(100),
  bairro NVARCHAR(50),
  cidade NVARCHAR(50),
  cep NVARCHAR(10),
  uf NVARCHAR(2),
  telefone NVARCHAR(20),
  fax NVARCHAR(20),
  obs NVARCHAR(500),
  responsavel NVARCHAR(100),
  tributacao_id INT,
  criacao_usu_id INT,
  criacao_data DATETIME,
  alteracao_usu_id INT,
  alteracao_data DATETIME);
CREATE TABLE estruturas (
  id INT IDENTITY(1,1) PRIMARY KEY,
  codigo NVARCHAR(20),
  descricao NVARCHAR(100),
  cod_estrutura NVARCHAR(30),
  responsavel_id INT,
  data_desativado DATETIME);
CREATE TABLE eventos (
  id INT IDENTITY(1,1) PRIMARY KEY,
  numero NVARCHAR(10),
  nome_reduzido NVARCHAR(20),
  descricao NVARCHAR(60),
  tipo SMALLINT,
  tipo_valor SMALLINT,
  agrupar BIT,
  incluir_auto BIT,
  coluna_p4 NVARCHAR(50),
  import_multiplicador FLOAT,
  import_uso_mensalista SMALLINT,
  ordem INT,
  ignorar_custo_mensal BIT,
  tipo_coluna_p4 SMALLINT,
  permite_lanc_futuro BIT,
  ignorar_impressao_holerite BIT,
  coluna_p4_dias BIT,
  percentual_desc_salario_base FLOAT,
  import_modo_calculo SMALLINT);
CREATE TABLE eventos_equivalencia (
  evento_id INT,
  tipo_importado SMALLINT,
  importado NUMERIC(15,4),
  equivalente NUMERIC(15,4));
CREATE TABLE eventos_tributos (
  evento_id INT,
  tributos_func_id INT);
CREATE TABLE exames_medicos (
  id INT IDENTITY(1,1) PRIMARY KEY,
  data DATETIME,
  hora NVARCHAR(5),
  tipo SMALLINT,
  local NVARCHAR(100),
  observacao NVARCHAR(500),
  resultado SMALLINT,
  funcionario_id INT,
  criacao_usu_id INT,
  criacao_data DATETIME,
  alteracao_usu_id INT,
  alteracao_data DATETIME);
CREATE TABLE feriados (
  id INT IDENTITY(1,1) PRIMARY KEY,
  data DATETIME,
  descricao NVARCHAR(60));
CREATE TABLE feriados_empresas (
  feriado_id INT,
  empresa_id INT);
CREATE TABLE filtro1 (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(50));
CREATE TABLE filtro2 (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(50));
CREATE TABLE filtro3 (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(50));
CREATE TABLE filtro4 (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(50));
CREATE TABLE filtro5 (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(50));
CREATE TABLE folha (
  id INT IDENTITY(1,1) PRIMARY KEY,
  periodo_inicio DATETIME,
  periodo_fim DATETIME,
  descricao NVARCHAR(60),
  decimo_terceiro BIT,
  encerrado_em DATETIME,
  data_pagamento DATETIME,
  criacao_usu_id INT,
  criacao_data DATETIME,
  alteracao_usu_id INT,
  alteracao_data DATETIME);
CREATE TABLE folha_itens (
  id INT IDENTITY(1,1) PRIMARY KEY,
  folha_id INT,
  evento_id INT,
  funcionario_id INT,
  data DATETIME,
  quantidade FLOAT,
  unitario FLOAT,
  total FLOAT,
  obs NVARCHAR(255),
  alteracao_usu_id INT,
  alteracao_data DATETIME);
CREATE TABLE folha_tributos_func (
  folha_id INT,
  funcionario_id INT,
  tributo_func_id INT,
  base NUMERIC(15,2),
  aliquota NUMERIC(9,4),
  total NUMERIC(15,2));
CREATE TABLE fotos_cadastro (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(50),
  ordem INT);
CREATE TABLE funcionarios (
  id INT IDENTITY(1,1) PRIMARY KEY,
  n_folha NVARCHAR(22),
  n_pis NVARCHAR(20),
  nome NVARCHAR(100),
  ctps NVARCHAR(20),
  empresa_id INT,
  funcao_id INT,
  departamento_id INT,
  admissao DATETIME,
  demissao DATETIME,
  tipo_contrato SMALLINT,
  carga_horaria NUMERIC(9,2),
  salario NUMERIC(15,2),
  especie_pagto SMALLINT,
  conta_empresa_id INT,
  banco_id INT,
  agencia NVARCHAR(10),
  agencia_digito NVARCHAR(2),
  n_conta_corrente NVARCHAR(20),
  conta_corrente_digito NVARCHAR(2),
  obs NVARCHAR(1000),
  estrutura_id INT,
  endereco NVARCHAR(100),
  bairro NVARCHAR(50),
  cidade NVARCHAR(50),
  cep NVARCHAR(10),
  uf NVARCHAR(2),
  pais NVARCHAR(50),
  telefone NVARCHAR(20),
  celular NVARCHAR(20),
  cpf NVARCHAR(14),
  nascimento DATETIME,
  email NVARCHAR(100),
  nome_pai NVARCHAR(100),
  nome_mae NVARCHAR(100),
  ramal NVARCHAR(10),
  rg NVARCHAR(20),
  rg_exped DATETIME,
  rg_ssp NVARCHAR(10),
  naturalidade NVARCHAR(50),
  estado_civil SMALLINT,
  sexo_masculino BIT,
  filtro1_id INT,
  filtro2_id INT,
  filtro3_id INT,
  filtro4_id INT,
  filtro5_id INT,
  invisivel BIT,
  calc_plano_saude_auto BIT,
  criacao_usu_id INT,
  criacao_data DATETIME,
  alteracao_usu_id INT,
  alteracao_data DATETIME);
CREATE TABLE funcionarios_dependentes (
  id INT IDENTITY(1,1) PRIMARY KEY,
  funcionario_id INT,
  nascimento DATETIME,
  grau_parentesco SMALLINT,
  nome NVARCHAR(100));
CREATE TABLE funcionarios_eventos (
  funcionario_id INT,
  evento_id INT,
  lancamento SMALLINT,
  valor NUMERIC(15,2),
  dia SMALLINT);
CREATE TABLE funcionarios_ferias (
  id INT IDENTITY(1,1) PRIMARY KEY,
  funcionario_id INT,
  tipo SMALLINT,
  data1 DATETIME,
  data2 DATETIME,
  dias INT,
  criacao_usu_id INT,
  criacao_data DATETIME,
  alteracao_usu_id INT,
  alteracao_data DATETIME);
CREATE TABLE funcionarios_historico (
  id INT IDENTITY(1,1) PRIMARY KEY,
  funcionario_id INT,
  data_alteracao DATETIME,
  usuario_alteracao_id INT,
  admissao DATETIME,
  demissao DATETIME,
  empresa_id INT,
  departamento_id INT,
  funcao_id INT,
  tipo_contrato SMALLINT,
  carga_horaria NUMERIC(9,2),
  salario NUMERIC(15,2));
CREATE TABLE funcionarios_respostas (
  funcionario_id INT,
  pergunta_id INT,
  resposta NVARCHAR(255));
CREATE TABLE funcoes (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(50));
CREATE TABLE holerites_layouts (
  id INT IDENTITY(1,1) PRIMARY KEY,
  nome NVARCHAR(50),
  comando SMALLINT,
  linha SMALLINT,
  ordem INT,
  formato NVARCHAR(100),
  tamanho INT,
  secao SMALLINT,
  alinhamento SMALLINT,
  textos_maiusculo BIT,
  linhas SMALLINT);
CREATE TABLE importacao_func_layout (
  id INT IDENTITY(1,1) PRIMARY KEY,
  campo SMALLINT,
  posicao INT,
  tamanho INT);
CREATE TABLE integracao_externa (
  n_folha NVARCHAR(22),
  leitura_status BIT DEFAULT 0,
  leitura_data DATETIME,
  leitura_resposta NVARCHAR(500),
  excluir_Funcionario BIT DEFAULT 0,
  nome NVARCHAR(100),
  n_pis NVARCHAR(20),
  rg NVARCHAR(20),
  cpf NVARCHAR(14),
  ctps NVARCHAR(20),
  rg_exped DATETIME,
  rg_ssp NVARCHAR(10),
  empresa_cnpj NVARCHAR(20),
  admissao DATETIME,
  demissao DATETIME,
  funcao NVARCHAR(50),
  departamento NVARCHAR(50),
  obs NVARCHAR(1000),
  tipo_contrato NVARCHAR(20),
  carga_horaria NUMERIC(9,2),
  salario NUMERIC(15,2),
  estrutura_codigo NVARCHAR(20),
  email NVARCHAR(100),
  ramal NVARCHAR(10),
  filtro1 NVARCHAR(50),
  filtro2 NVARCHAR(50),
  filtro3 NVARCHAR(50),
  filtro4 NVARCHAR(50),
  filtro5 NVARCHAR(50),
  endereco NVARCHAR(100),
  bairro NVARCHAR(50),
  cidade NVARCHAR(50),
  uf NVARCHAR(2),
  cep NVARCHAR(10),
  nascimento DATETIME,
  nome_pai NVARCHAR(100),
  nome_mae NVARCHAR(100),
  telefone NVARCHAR(20),
  celular NVARCHAR(20),
  naturalidade NVARCHAR(50),
  nacionalidade NVARCHAR(50),
  estado_civil NVARCHAR(20),
  sexo_masculino BIT DEFAULT 0,
  invisivel BIT DEFAULT 0,
  foto NVARCHAR(255));
CREATE TABLE logs (
  id INT IDENTITY(1,1) PRIMARY KEY,
  usuario_id INT,
  acao_id INT,
  obs NVARCHAR(255),
  data_hora DATETIME);
CREATE TABLE logs_acoes (
  id INT NOT NULL PRIMARY KEY,
  descricao NVARCHAR(100));
CREATE TABLE pagamentos_layouts (
  id INT IDENTITY(1,1) PRIMARY KEY,
  nome NVARCHAR(50),
  comando SMALLINT,
  valor NVARCHAR(255),
  ordem INT,
  secao SMALLINT,
  textos_maiusculo BIT);
CREATE TABLE perguntas_adicionais (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(60),
  grupo NVARCHAR(30),
  ordem SMALLINT,
  tamanho SMALLINT,
  nao_imprimir BIT);
CREATE TABLE plano_saude_faixas (
  id INT IDENTITY(1,1) PRIMARY KEY,
  evento_id INT,
  idade SMALLINT,
  custo NUMERIC(15,2));
CREATE TABLE registro_sistema (
  codigo_produto INT,
  chave NVARCHAR(100),
  empresa_id INT);
CREATE TABLE registro_sistema_config (
  acessos NVARCHAR(20),
  quantidade_pessoas SMALLINT,
  tipo_web BIT);
CREATE TABLE rel_personalizados (
  id INT IDENTITY(1,1) PRIMARY KEY,
  nome NVARCHAR(100),
  arquivo_mrt IMAGE,
  sql NTEXT);
CREATE TABLE rel_personalizados_parametros (
  rel_personalizado_id INT,
  nome NVARCHAR(50),
  tipo SMALLINT);
CREATE TABLE restricoes_cadastros (
  usuario_id INT,
  tela SMALLINT,
  acao SMALLINT);
CREATE TABLE servicos_logs (
  tipo SMALLINT,
  inicio DATETIME,
  fim DATETIME,
  obs NVARCHAR(500));
CREATE TABLE tributacao (
  id INT IDENTITY(1,1) PRIMARY KEY,
  descricao NVARCHAR(60),
  criacao_usu_id INT,
  criacao_data DATETIME,
  alteracao_usu_id INT,
  alteracao_data DATETIME);
CREATE TABLE tributacao_itens (
  id INT IDENTITY(1,1) PRIMARY KEY,
  tributacao_id INT,
  nome NVARCHAR(50),
  base NUMERIC(9,4),
  aliquota NUMERIC(9,4));
CREATE TABLE tributacoes_func (
  id INT IDENTITY(1,1) PRIMARY KEY,
  nome NVARCHAR(60),
  piso NUMERIC(15,2),
  teto NUMERIC(15,2),
  desconto_dependentes NUMERIC(15,2),
  criacao_usu_id INT,
  criacao_data DATETIME,
  alteracao_usu_id INT,
  alteracao_data DATETIME);
CREATE TABLE tributacoes_func_desc (
  tributacao_func_id INT,
  tributacao_func_id_desc INT);
CREATE TABLE tributacoes_func_faixa (
  tributacao_func_id INT,
  base_acima_de NUMERIC(15,2),
  aliquota NUMERIC(9,4),
  desconto NUMERIC(15,2));
CREATE TABLE usuarios (
  id INT IDENTITY(1,1) PRIMARY KEY,
  nome NVARCHAR(50),
  administrador BIT,
  senha_entrada NVARCHAR(100),
  senha_cadastro NVARCHAR(100),
  senha_exclusao NVARCHAR(100),
  dica_senha_entrada NVARCHAR(100),
  validade_senha_entrada DATETIME,
  bloqueado BIT DEFAULT 0,
  desativado BIT DEFAULT 0,
  ultimo_login DATETIME,
  criacao_usu_id INT,
  criacao_data DATETIME,
  alteracao_usu_id INT,
  alteracao_data DATETIME);
CREATE TABLE usuarios_mensagens (
  remetente_id INT,
  destino_id INT);
CREATE TABLE usuarios_menus (
  id INT IDENTITY(1,1) PRIMARY KEY,
  usuario_id INT,
  nome_menu NVARCHAR(100));
CREATE TABLE usuarios_restricoes_depart (
  usuario_id INT,
  departamento_id INT);
CREATE TABLE usuarios_restricoes_empresa (
  usuario_id INT,
  empresa_id INT);

-- User 1 is the internal user the service logs in as (the login refuses the name 'system').
-- It is inserted without an id so the identity gives it 1 and the administrator that
-- Sessao.InsereValoresIniciais adds gets 2.
INSERT INTO usuarios (nome, administrador) VALUES ('system', 1);
