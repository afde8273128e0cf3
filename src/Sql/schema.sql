-- Schema of the DL54 services on PostgreSQL 15: database dl54, schemas ident, regular and profissional.
-- Applying it drops and recreates the three schemas (all data is lost).
SET client_min_messages = warning;
DROP SCHEMA IF EXISTS ident CASCADE;
DROP SCHEMA IF EXISTS regular CASCADE;
DROP SCHEMA IF EXISTS profissional CASCADE;
CREATE SCHEMA ident;
CREATE SCHEMA regular;
CREATE SCHEMA profissional;

-- The given SQL compares booleans with integers (pm.Decidida= 1); every search path holds ident.
CREATE FUNCTION ident.dl54_bool_eq_int(boolean, integer) RETURNS boolean
    LANGUAGE sql IMMUTABLE AS 'SELECT $1 = ($2 <> 0)';
CREATE OPERATOR ident.= (LEFTARG = boolean, RIGHTARG = integer, FUNCTION = ident.dl54_bool_eq_int);

-- == ident: DL54 tables (measures, sub-measures, referrals, processes, logs) ==
CREATE TABLE ident.DL54_Medida (
    Id serial PRIMARY KEY, IdCategoria integer NOT NULL, Descricao varchar(500), Oficial boolean NOT NULL DEFAULT false,
    Ativa boolean NOT NULL DEFAULT false, Ordem integer NOT NULL DEFAULT 0, CodigoInterno integer NOT NULL DEFAULT 0, AnoLetivo integer NOT NULL,
    createdby varchar(300), createdon timestamp, modifiedby varchar(300), modifiedon timestamp);
CREATE TABLE ident.DL54_AcomodacaoCategoria (
    Id serial PRIMARY KEY, Descricao varchar(500), Oficial boolean NOT NULL DEFAULT false, Ativa boolean NOT NULL DEFAULT false,
    Ordem integer NOT NULL DEFAULT 0, AnoLetivo integer NOT NULL, IdMedida integer NOT NULL,
    createdby varchar(300), createdon timestamp, modifiedby varchar(300), modifiedon timestamp);
CREATE TABLE ident.DL54_Acomodacao (
    Id serial PRIMARY KEY, IdCategoria integer NOT NULL, Descricao varchar(1000), Oficial boolean NOT NULL DEFAULT false,
    Ativa boolean NOT NULL DEFAULT false, Ordem integer NOT NULL DEFAULT 0, AnoLetivo integer NOT NULL, IdMedida integer NOT NULL,
    DisponivelDocentes boolean NOT NULL DEFAULT false,
    createdby varchar(300), createdon timestamp, modifiedby varchar(300), modifiedon timestamp);
CREATE TABLE ident.DL54_AcomodacaoAluno (
    Id serial PRIMARY KEY, IdAluno integer NOT NULL, AnoLetivo integer NOT NULL, IdTurma integer NOT NULL, AplicacaoOrigem integer NOT NULL,
    IdMatricula integer NOT NULL, IdDisciplina integer NOT NULL, IdGrupo integer NOT NULL, IdTipoDisciplina integer NOT NULL,
    IdProfessor integer NOT NULL DEFAULT 0, IdAcomodacao integer NOT NULL, Data timestamp,
    createdby varchar(300), createdon timestamp, modifiedby varchar(300), modifiedon timestamp);
CREATE TABLE ident.DL54_AcomodacaoAlunoLog (
    Id serial PRIMARY KEY, AnoLetivo integer NOT NULL, AplicacaoOrigem integer NOT NULL, IdTurma integer NOT NULL, IdAluno integer NOT NULL,
    IdMatricula integer NOT NULL, IdDisciplina integer NOT NULL, IdGrupo integer NOT NULL, IdTipoDisciplina integer NOT NULL,
    Descricao text, Deleted boolean NOT NULL DEFAULT false, Data timestamp NOT NULL, "user" varchar(300));
CREATE TABLE ident.DL54_Sinalizacao (
    Id serial PRIMARY KEY, IdAluno integer NOT NULL, AnoLetivo integer NOT NULL, Data timestamp NOT NULL,
    IdProfessor integer NOT NULL DEFAULT 0, IdUtilizador integer NOT NULL DEFAULT 0,
    createdby varchar(300), createdon timestamp, modifiedby varchar(300), modifiedon timestamp);
CREATE TABLE ident.DL54_Processo (
    Id serial PRIMARY KEY, IdSinalizacao integer NOT NULL, IdAluno integer NOT NULL, AnoLetivo integer NOT NULL, Ativo boolean NOT NULL DEFAULT false,
    Fundamentacao text, EstrategiasDificuldades text, IneficienciaMedidas text, Homologacao timestamp,
    RTPAprovadoPorEE boolean, RTPAprovadoPorEEData timestamp, RTP boolean NOT NULL DEFAULT false, PEI boolean NOT NULL DEFAULT false,
    PIT boolean NOT NULL DEFAULT false, NSE boolean NOT NULL DEFAULT false, RTP_ReduzTurma boolean NOT NULL DEFAULT false,
    createdby varchar(300), createdon timestamp, modifiedby varchar(300), modifiedon timestamp);
CREATE TABLE ident.DL54_ProcessoMedidas (
    Id serial PRIMARY KEY, IdProcesso integer NOT NULL, IdMedida integer NOT NULL, Proposta boolean NOT NULL DEFAULT false,
    Decidida boolean NOT NULL DEFAULT false, Fundamentacao text,
    createdby varchar(300), createdon timestamp, modifiedby varchar(300), modifiedon timestamp);
CREATE TABLE ident.DL54_Responsavel (
    Id serial PRIMARY KEY, IdTipo integer NOT NULL, IdProcesso integer NOT NULL, Nome varchar(500), Funcao varchar(500), IdUtilizador integer NOT NULL DEFAULT 0,
    createdby varchar(300), createdon timestamp, modifiedby varchar(300), modifiedon timestamp);
CREATE TABLE ident.DL54_Estagio (
    Id serial PRIMARY KEY, IdProcesso integer NOT NULL, Local text, Atividades text, Competencias text, Calendarizacao text, Responsavel text,
    createdby varchar(300), createdon timestamp, modifiedby varchar(300), modifiedon timestamp);
CREATE TABLE ident.DL54_FundamentacaoAlunoDisciplina (
    Id serial PRIMARY KEY, IdAluno integer NOT NULL, AnoLetivo integer NOT NULL, IdTurma integer NOT NULL, AplicacaoOrigem integer NOT NULL,
    IdMatricula integer NOT NULL, IdDisciplina integer NOT NULL, IdGrupo integer NOT NULL, IdTipoDisciplina integer NOT NULL,
    IdProfessor integer NOT NULL DEFAULT 0, Fundamentacao text, EstrategiasDificuldades text,
    createdby varchar(300), createdon timestamp, modifiedby varchar(300), modifiedon timestamp);
CREATE TABLE ident.DL54_ProcessoLog (
    Id serial PRIMARY KEY, AnoLetivo integer NOT NULL, IdAluno integer NOT NULL, IdSinalizacao integer NOT NULL, IdProcesso integer NOT NULL,
    Descricao text, Data timestamp NOT NULL, "user" varchar(300));
CREATE TABLE ident.DL54_ConfiguracoesLog (
    Id serial PRIMARY KEY, AnoLetivo integer NOT NULL, Tipo varchar(100), Descricao text, Data timestamp NOT NULL, "user" varchar(300));

-- == ident: EMAEI team, users and internal messages ==
CREATE TABLE ident.utilizador (
    id serial PRIMARY KEY,
    username varchar(100) NOT NULL UNIQUE,
    nome varchar(250),
    email varchar(250),
    idprofessor integer
);
CREATE TABLE ident.mensagem (
    id serial PRIMARY KEY,
    idutilizador integer NOT NULL,
    titulo varchar(250),
    texto text,
    data timestamp NOT NULL
);
CREATE TABLE ident.dl54_equipaemaei (
    id serial PRIMARY KEY,
    idutilizador integer NOT NULL,
    inicio date NOT NULL,
    termo date NOT NULL,
    iscoordenador boolean NOT NULL DEFAULT false,
    createdby varchar(250),
    createdon timestamp,
    modifiedby varchar(250),
    modifiedon timestamp
);

-- == ident: questionnaire answers ==
CREATE TABLE ident.DL54_QuestionarioRespostas (
    Id serial PRIMARY KEY,
    Tipo integer NOT NULL,
    IdProcesso integer NOT NULL,
    IdAluno integer NOT NULL,
    AnoLetivo integer NOT NULL,
    IdQuestionario varchar(100),
    Data timestamp,
    Respostas text
);

-- == ident: student identities and schools ==
CREATE TABLE ident.Aluno (Pk_Aluno integer PRIMARY KEY, Nome text, NumeroProcesso integer, DataNascimento date);
CREATE TABLE ident.Escola (Pk_Escola integer PRIMARY KEY, Nome text, NomeOrgaoGestao text);

-- == regular: the regular school subsystem ==
-- Tables of the generated InovarDal.DALENSINOBASICO classes (SubSonic queries of DL54_Service_PorAplicacao and DL54_SintesesGlobaisService).
CREATE TABLE regular.Turma (Pk_Turma integer PRIMARY KEY, AnoLectivo integer, Fk_ProfessorDirectorTurma integer, Nome text, Fk_Ano integer, Fk_Escola integer);
CREATE TABLE regular.Matricula (Pk_Matricula integer PRIMARY KEY, Fk_Aluno integer, Fk_Turma integer, Fk_SituacaoDaMatricula integer, NumeroOrdemTurma integer, NomeEncarregadoEducacao text);
CREATE TABLE regular.Disciplina (Pk_Disciplina integer PRIMARY KEY, NomeExtenso text, NomeReduzido text, Sigla text);
CREATE TABLE regular.MatrizCurricular (Pk_MatrizCurricular integer PRIMARY KEY, Fk_Disciplina integer, Fk_GrupoOpcaoDisciplinar integer, Ordem integer);
CREATE TABLE regular.CorrespondenciaTipoDisciplinasSecundario (Fk_MatrizCurricular integer, Fk_TipoDisciplina integer);
CREATE TABLE regular.OfertaCurricular (Pk_OfertaCurricular integer PRIMARY KEY, Fk_MatrizCurricular integer, Fk_Turma integer);
CREATE TABLE regular.OfertaTurno (Pk_OfertaTurno integer PRIMARY KEY, Fk_OfertaCurricular integer);
CREATE TABLE regular.OfertaProfessor (Fk_OfertaTurno integer, Fk_Professor integer, Activo integer);
CREATE TABLE regular.LinhaMatricula (Fk_Matricula integer, Fk_OfertaTurno integer, Fk_SituacaoMatricula integer, DataSituacao date);
CREATE TABLE regular.EquipaPedagogicaSintese (Fk_Matricula integer, Periodo integer, ApreciacaoGlobal text, MedidasApoio text);
CREATE TABLE regular.EquipaPedagogicaSintesesIntercalare (Fk_Matricula integer, Periodo integer, ApreciacaoGlobal text, MedidasApoio text);
-- Read by the school services (class years and levels, option groups).
CREATE TABLE regular.Ano (Pk_Ano integer PRIMARY KEY, Nome text, NivelEnsino text);
CREATE TABLE regular.GrupoOpcaoDisciplinar (Pk_GrupoOpcaoDisciplinar integer PRIMARY KEY, Nome text, Sigla text);
-- Teachers' names (UtilService.HashNomesProfessores).
CREATE TABLE regular.Professor (Pk_Professor integer PRIMARY KEY, Nome text);

-- == profissional: the vocational subsystem ==
-- Tables of the generated InovarProfissionalDAL.DAL classes (SubSonic queries of DL54_Service_PorAplicacao and DL54_SintesesGlobaisProfissionalService).
CREATE TABLE profissional.Turma (Pk_Turma integer PRIMARY KEY, AnoLectivo integer, Fk_ProfessorDirectorTurma integer, Nome text, Fk_Ano integer, Fk_Escola integer);
CREATE TABLE profissional.Matricula (Pk_Matricula integer PRIMARY KEY, Fk_Aluno integer, NumeroOrdemTurma integer, NomeEncarregadoEducacao text);
CREATE TABLE profissional.Disciplina (Pk_Disciplina integer PRIMARY KEY, NomeExtenso text, Sigla text);
CREATE TABLE profissional.MatrizCurricular (Pk_MatrizCurricular integer PRIMARY KEY, Fk_Disciplina integer, Fk_ComponenteFormacao integer, Fk_GrupoOpcaoDisciplinar integer);
CREATE TABLE profissional.DistribuicaoCurricular (Pk_DistribuicaoCurricular integer PRIMARY KEY, Fk_MatrizCurricular integer);
CREATE TABLE profissional.OfertaCurricular (Pk_OfertaCurricular integer PRIMARY KEY, Fk_DistribuicaoCurricular integer, Fk_Turma integer, CargaHoraria numeric, Ordem integer);
CREATE TABLE profissional.OfertaTurno (Pk_OfertaTurno integer PRIMARY KEY, Fk_OfertaCurricular integer);
CREATE TABLE profissional.ProfessorTurno (Fk_OfertaTurno integer, Fk_Professor integer, Activo integer);
CREATE TABLE profissional.LinhaMatricula (Fk_Matricula integer, Fk_OfertaTurno integer, Fk_SituacaoMatricula integer, DataSituacao date);
CREATE TABLE profissional.EquipaPedagogicaSintese (Pk_EquipaPedagogicaSinteses serial PRIMARY KEY, Fk_Matricula integer, Fk_Turma integer, Fk_Aluno integer, Periodo integer, Observacoes text, ModifiedBy text);
-- Read by the school services (class years and levels; intercalar syntheses, Tipo 1 = global).
CREATE TABLE profissional.Ano (Pk_Ano integer PRIMARY KEY, Nome text, NivelEnsino text);
CREATE TABLE profissional.SinteseIntercalar (Pk_SinteseIntercalar serial PRIMARY KEY, Tipo integer NOT NULL, Fk_MomentoAvaliacao text, Fk_Matricula integer,
    Fk_Aluno integer, Fk_Turma integer, Observacoes text, Utilizador text);
