-- Stand-in for the ERP's SQL Server database, on PostgreSQL: what SQL Server gives the program's
-- SQL that Geral.AcessoDados' rewrite can't, and the ERP tables with just the columns it reads.
-- isi_CF_SEPA is not here: the program creates it.
CREATE EXTENSION IF NOT EXISTS citext;

-- SQL Server's text compares without regard to case; nvarchar(n) reaches here as nvarchar.
CREATE DOMAIN nvarchar AS citext;
CREATE DOMAIN datetime AS timestamp;

-- + joins strings.
CREATE FUNCTION junta_texto(text, text) RETURNS text AS 'SELECT $1 || $2' LANGUAGE sql IMMUTABLE STRICT;
CREATE OPERATOR + (LEFTARG = text, RIGHTARG = text, FUNCTION = junta_texto);

-- INFORMATION_SCHEMA as SQL Server shows it: names compared without regard to case, its type names.
CREATE SCHEMA sqlserver_information_schema;
CREATE VIEW sqlserver_information_schema.tables AS
    SELECT table_catalog::citext AS table_catalog, table_schema::citext AS table_schema,
           table_name::citext AS table_name, table_type::citext AS table_type
    FROM information_schema.tables WHERE table_schema = current_schema();
CREATE VIEW sqlserver_information_schema.columns AS
    SELECT table_name::citext AS table_name, column_name::citext AS column_name,
           coalesce(domain_name, CASE data_type WHEN 'integer' THEN 'int' ELSE data_type END)::citext AS data_type,
           character_maximum_length
    FROM information_schema.columns WHERE table_schema = current_schema();

CREATE TABLE doccccab (TpDoc nvarchar, NumDoc int, SeriePgt nvarchar, Ano smallint, Terceiro nvarchar, TpTerc int,
    NVias int, Data datetime, DtValor datetime, DtMvBn datetime, NumDocBn nvarchar, VlRegul numeric(19, 4),
    BncEmp nvarchar, AgebEmp nvarchar, CnbnEmp nvarchar);
CREATE TABLE Fornec (Codigo nvarchar PRIMARY KEY, Nome nvarchar, Iban nvarchar, Nib nvarchar, Bic nvarchar, NContrib nvarchar,
    Morada nvarchar, Local nvarchar, CdPostal nvarchar, Pais nvarchar, Email nvarchar, Fax nvarchar);
CREATE TABLE Contas (Banco nvarchar, Agencia nvarchar, NumConta nvarchar, Iban nvarchar, Bic nvarchar, OrgId nvarchar);
CREATE TABLE Bancos (Codigo nvarchar PRIMARY KEY, Abrev nvarchar, BIC nvarchar);
CREATE TABLE Balcoes (Banco nvarchar, Codigo nvarchar, Agencia nvarchar);
CREATE TABLE Empresa (Nome nvarchar, Morada nvarchar, CodPosta nvarchar, Pais nvarchar, NumContr nvarchar);
CREATE TABLE Tpdoc (Codigo nvarchar PRIMARY KEY, AreaG int, TpOper int, Entidade int, NatConta int);
