-- The Evimail tables that VOL maps, for PostgreSQL. Names are left unquoted, so PostgreSQL folds
-- them to lower case, as it does the names that the SQL Server stand-in passes on. Bit columns
-- are smallint (1 or 0).
CREATE TABLE Usuario (CodUsuario serial PRIMARY KEY, Login text, Senha text, indAtivo smallint NOT NULL, UltIdEmailLido text);
CREATE TABLE ConfirmacaoCadastro (CodConfirmacao serial PRIMARY KEY, CodUsuario int NOT NULL REFERENCES Usuario,
    Identificador uuid NOT NULL, DataConfirmacao timestamp);
CREATE TABLE UsuarioEmail (CodUsuarioEmail bigserial PRIMARY KEY, CodUsuario int NOT NULL REFERENCES Usuario,
    EnderecoEmail text, IndTitular smallint NOT NULL, indAtivo smallint NOT NULL);
CREATE TABLE UsuarioPF (CodUsuario int PRIMARY KEY REFERENCES Usuario, CPF text);
CREATE TABLE UsuarioPJ (CodUsuario int PRIMARY KEY REFERENCES Usuario, CNPJ text);
CREATE TABLE TelefonesUsuario (CodTelefone serial PRIMARY KEY, CodUsuario int NOT NULL REFERENCES Usuario, Numero text);
CREATE TABLE TiposServico (CodTipoServico serial PRIMARY KEY, DescTipoServico text);
CREATE TABLE Servico (CodServico serial PRIMARY KEY, CodTipoServico int NOT NULL, Quantidade int NOT NULL, Preco numeric(12, 2) NOT NULL);
CREATE TABLE Pedido (CodPedido serial PRIMARY KEY, CodUsuario int NOT NULL REFERENCES Usuario, CodSituacaoPedido int NOT NULL,
    DataInclusao timestamp NOT NULL);
CREATE TABLE PedidoIten (CodPedidoItem serial PRIMARY KEY, CodPedido int NOT NULL REFERENCES Pedido,
    CodServico int NOT NULL REFERENCES Servico, IndAtivo smallint NOT NULL);
CREATE TABLE Email (CodEmail serial PRIMARY KEY, CodUsuario int NOT NULL REFERENCES Usuario, CodPedidoItem int REFERENCES PedidoIten,
    Remetente text, Assunto text, Conteudo text, DataEnvio timestamp, indAtivo smallint NOT NULL);
CREATE TABLE EmailAnexo (CodEmailAnexo serial PRIMARY KEY, CodEmail int NOT NULL REFERENCES Email, NomeArquivo text);
CREATE TABLE EmailDestinatario (CodEmailDestinat serial PRIMARY KEY, CodEmail int NOT NULL REFERENCES Email,
    CodUsuario int REFERENCES Usuario, NomeDestinatario text, IndEntregue smallint NOT NULL);
CREATE TABLE EnvioSolicitacao (CodEnvioSolic serial PRIMARY KEY, Identificador uuid NOT NULL);
CREATE TABLE Estado (CodEstado serial PRIMARY KEY, NomeEstado text, SiglaEstado text);
CREATE TABLE Pai (CodPais serial PRIMARY KEY, NomePais text);
CREATE TABLE Parametro (CodParametro serial PRIMARY KEY, Valor text);
CREATE TABLE ArquivoExtensao (CodExtensaoArquivo serial PRIMARY KEY, ExtensaoArquivo text);
CREATE TABLE TiposUsuario (CodTipoUsuario serial PRIMARY KEY, DescTipoUsuario text);
-- The codes are those of VOL.Enumeracao.EnumTipoTelefone.
CREATE TABLE TiposTelefone (CodTipoTel int PRIMARY KEY, DescTipoTel text);
INSERT INTO TiposTelefone VALUES (1, 'Celular'), (2, 'Residencial'), (3, 'Comercial');
CREATE TABLE Manutencao (CodManutencao serial PRIMARY KEY, NomeManutencao text);
CREATE TABLE UsuarioManutencao (CodUsuarioManutencao serial PRIMARY KEY, EmailUsuario text, Senha text);
CREATE TABLE Permissao (CodPermissao serial PRIMARY KEY, CodUsuarioManutencao int NOT NULL REFERENCES UsuarioManutencao,
    CodManutencao int NOT NULL REFERENCES Manutencao);

-- The procedures that VOL maps, as functions: the SQL Server stand-in calls each by its name.
-- Credits bought in paid orders (situation 2) on active items of credit services (type 2), less
-- the e-mails sent on those items.
CREATE FUNCTION procSaldoPorUsuario(pCodUsuario int) RETURNS TABLE (SaldoGeral int) AS $$
    SELECT CAST(COALESCE(SUM(s.Quantidade - (SELECT COUNT(*) FROM Email e WHERE e.CodPedidoItem = i.CodPedidoItem)), 0) AS int)
    FROM Pedido p JOIN PedidoIten i ON i.CodPedido = p.CodPedido JOIN Servico s ON s.CodServico = i.CodServico
    WHERE p.CodUsuario = pCodUsuario AND p.CodSituacaoPedido = 2 AND i.IndAtivo = 1 AND s.CodTipoServico = 2
$$ LANGUAGE sql;
-- The back-office resources that the user with this e-mail holds a permission for.
CREATE FUNCTION procListarRecursosPorUsuario(pEmailUsuario text) RETURNS SETOF Manutencao AS $$
    SELECT m.* FROM Manutencao m JOIN Permissao p ON p.CodManutencao = m.CodManutencao
    JOIN UsuarioManutencao u ON u.CodUsuarioManutencao = p.CodUsuarioManutencao
    WHERE u.EmailUsuario = pEmailUsuario ORDER BY m.CodManutencao
$$ LANGUAGE sql;
-- The back-office resources that the user does not hold yet.
CREATE FUNCTION procBuscarRecursosDisponiveis(pCodUsuarioManutencao int) RETURNS SETOF Manutencao AS $$
    SELECT * FROM Manutencao m WHERE NOT EXISTS (SELECT 1 FROM Permissao p
        WHERE p.CodManutencao = m.CodManutencao AND p.CodUsuarioManutencao = pCodUsuarioManutencao) ORDER BY m.CodManutencao
$$ LANGUAGE sql;
