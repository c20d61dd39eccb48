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
-- The user's e-mails that pass the filters both e-mail searches share: each applies only when it
-- is given, a flag only when it is 1. Those sent (pEnviado) and received (pRecebido); when
-- neither flag is 1, both. Dates bound the sending day.
CREATE FUNCTION EmailsFiltrados(pCodUsuario int, pEnviado int, pRecebido int, pRemetente text, pDestinatario text,
    pAssunto text, pComAnexo int, pSemAnexo int, pConteudo int, pAnexo int, pDataInicial timestamp,
    pDataFinal timestamp) RETURNS SETOF Email AS $$
    SELECT * FROM Email e
    WHERE (e.CodUsuario = pCodUsuario AND (pEnviado = 1 OR pRecebido IS DISTINCT FROM 1)
           OR EXISTS (SELECT 1 FROM EmailDestinatario d WHERE d.CodEmail = e.CodEmail AND d.CodUsuario = pCodUsuario)
              AND (pRecebido = 1 OR pEnviado IS DISTINCT FROM 1))
      AND (pRemetente IS NULL OR e.Remetente ILIKE '%' || pRemetente || '%')
      AND (pDestinatario IS NULL OR EXISTS (SELECT 1 FROM EmailDestinatario d
           WHERE d.CodEmail = e.CodEmail AND d.NomeDestinatario ILIKE '%' || pDestinatario || '%'))
      AND (pAssunto IS NULL OR e.Assunto ILIKE '%' || pAssunto || '%' OR pConteudo = 1 AND e.Conteudo ILIKE '%' || pAssunto || '%'
           OR pAnexo = 1 AND EXISTS (SELECT 1 FROM EmailAnexo a WHERE a.CodEmail = e.CodEmail AND a.NomeArquivo ILIKE '%' || pAssunto || '%'))
      AND (pComAnexo IS DISTINCT FROM 1 OR EXISTS (SELECT 1 FROM EmailAnexo a WHERE a.CodEmail = e.CodEmail))
      AND (pSemAnexo IS DISTINCT FROM 1 OR NOT EXISTS (SELECT 1 FROM EmailAnexo a WHERE a.CodEmail = e.CodEmail))
      AND (pDataInicial IS NULL OR CAST(e.DataEnvio AS date) >= CAST(pDataInicial AS date))
      AND (pDataFinal IS NULL OR CAST(e.DataEnvio AS date) <= CAST(pDataFinal AS date))
$$ LANGUAGE sql;
-- Page pPaginaAtual (from 1) of the e-mails, newest first; pEntregue keeps those delivered to
-- every recipient. pRegistros returns the number of all matches.
CREATE FUNCTION procBuscarEmail(pCodUsuario int, pEnviado int, pRecebido int, pRemetente text, pDestinatario text,
    pAssunto text, pComAnexo int, pSemAnexo int, pEntregue int, pConteudo int, pAnexo int,
    pDataInicial timestamp, pDataFinal timestamp, pPaginaAtual int, pTamanhoPagina int, INOUT pRegistros int,
    OUT CodEmail int, OUT Remetente text, OUT Assunto text, OUT DataEnvio timestamp) RETURNS SETOF record AS $$
    SELECT CAST(COUNT(*) OVER () AS int), e.CodEmail, e.Remetente, e.Assunto, e.DataEnvio
    FROM EmailsFiltrados(pCodUsuario, pEnviado, pRecebido, pRemetente, pDestinatario, pAssunto, pComAnexo, pSemAnexo,
        pConteudo, pAnexo, pDataInicial, pDataFinal) e
    WHERE pEntregue IS DISTINCT FROM 1
       OR NOT EXISTS (SELECT 1 FROM EmailDestinatario d WHERE d.CodEmail = e.CodEmail AND d.IndEntregue = 0)
    ORDER BY e.DataEnvio DESC NULLS LAST, e.CodEmail DESC
    OFFSET (pPaginaAtual - 1) * pTamanhoPagina LIMIT pTamanhoPagina
$$ LANGUAGE sql;
-- The same search with one row for each recipient; pEntregue keeps the recipients delivered to,
-- pPendente those not yet.
CREATE FUNCTION procBuscarEmailDestinatarioIndividual(pCodUsuario int, pEnviado int, pRecebido int, pRemetente text,
    pDestinatario text, pAssunto text, pComAnexo int, pSemAnexo int, pEntregue int, pPendente int,
    pConteudo int, pAnexo int, pDataInicial timestamp, pDataFinal timestamp, pPaginaAtual int, pTamanhoPagina int,
    INOUT pRegistros int, OUT CodEmail int, OUT Remetente text, OUT Assunto text, OUT DataEnvio timestamp,
    OUT CodEmailDestinat int, OUT NomeDestinatario text, OUT IndEntregue boolean) RETURNS SETOF record AS $$
    SELECT CAST(COUNT(*) OVER () AS int), e.CodEmail, e.Remetente, e.Assunto, e.DataEnvio, d.CodEmailDestinat,
        d.NomeDestinatario, d.IndEntregue = 1
    FROM EmailsFiltrados(pCodUsuario, pEnviado, pRecebido, pRemetente, pDestinatario, pAssunto, pComAnexo, pSemAnexo,
        pConteudo, pAnexo, pDataInicial, pDataFinal) e JOIN EmailDestinatario d ON d.CodEmail = e.CodEmail
    WHERE (pEntregue IS DISTINCT FROM 1 OR d.IndEntregue = 1) AND (pPendente IS DISTINCT FROM 1 OR d.IndEntregue = 0)
    ORDER BY e.DataEnvio DESC NULLS LAST, e.CodEmail DESC, d.CodEmailDestinat
    OFFSET (pPaginaAtual - 1) * pTamanhoPagina LIMIT pTamanhoPagina
$$ LANGUAGE sql;
