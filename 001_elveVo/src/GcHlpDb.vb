Imports isiXGCOCore2017
Imports Npgsql

''' <summary>
''' The database helper: the connection settings the providers fill in ConnectionsOpen, and the
''' queries over the ERP's tables and this project's own.
''' </summary>
Public Module GcHlpDb

    Public mDbServer As String
    Public mDbDataBase As String
    Public mDbUserId As String
    Public mDbPassword As String

    Public mDbServerSource As String
    Public mDbDataBaseSource As String
    Public mDbUserIdSource As String
    Public mDbPasswordSource As String

    Public mModulo As String
    Public mLogFile As String

    ''' <summary>
    ''' Which attribute columns a query brings. The tables here hold only the columns that some
    ''' code reads, so every value brings them all.
    ''' </summary>
    Public Enum Atributos
        Nenhum = 0
        All = 1
        Todos = 1
        TodosAtributos = 1
        CLI_ALL = 1
    End Enum

    Public Enum GcEnumTiposTerceiros
        Fornecedor = 1
        Cliente = 2
    End Enum

    Public Enum GcEnumTipoPreco
        PrecoBase = 0
    End Enum

    ''' <summary>Line types of a commercial document: Produto is the article line.</summary>
    Public Enum DocGcLinType
        Produto = 1
    End Enum

    ''' <summary>The import state of a batch of readings; names for one state share its value.</summary>
    Public Enum EstadoLeitura
        Importar = 0
        aprovada = 0
        Obtido = 0
        Processamento = 1
        EmProcessamento = 1
        Importando = 1
        Processado = 2
        Importado = 2
    End Enum

    Public Function DbSysBuildConnectionString() As String
        Return BuildConnectionString(mDbServer, mDbDataBase, mDbUserId, mDbPassword)
    End Function

    ''' <summary>The connection string of the second database that a provider reads (the ...Source settings).</summary>
    Public Function DbSourceBuildConnectionString() As String
        Return BuildConnectionString(mDbServerSource, mDbDataBaseSource, mDbUserIdSource, mDbPasswordSource)
    End Function

    Private Function BuildConnectionString(server As String, dataBase As String, userId As String, password As String) As String
        Dim csb As New NpgsqlConnectionStringBuilder()
        csb.Host = server
        csb.Database = dataBase
        csb.Username = userId
        csb.Password = password
        Return csb.ConnectionString
    End Function

    ''' <summary>
    ''' The value itself unless it is Nothing or DBNull; nothing is converted to the default's type.
    ''' </summary>
    Public Function NotNull(Of T)(value As T, defaultValue As T) As T
        If IsNothing(value) OrElse IsDBNull(value) Then Return defaultValue
        Return value
    End Function

    ''' <summary>The rows of a query on the ERP database; values go in as @p0, @p1, ...</summary>
    Private Function Consulta(sql As String, ParamArray valores As Object()) As DataTable
        Return ConsultaEm(DbSysBuildConnectionString(), sql, valores)
    End Function

    Private Function ConsultaEm(connectionString As String, sql As String, ParamArray valores As Object()) As DataTable
        Dim dt As New DataTable
        Using cn As New NpgsqlConnection(connectionString)
            cn.Open()
            Using cmd As NpgsqlCommand = Comando(cn, sql, valores)
                dt.Load(cmd.ExecuteReader())
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Runs a statement on the ERP database; a failure comes back as an error Result.</summary>
    Private Function Executa(sql As String, ParamArray valores As Object()) As Result
        Return Resultado(Sub() ExecutaSql(sql, valores))
    End Function

    ''' <summary>Runs the action; an exception comes back as an error Result.</summary>
    Private Function Resultado(acao As Action) As Result
        Try
            acao()
            Return New Result()
        Catch ex As Exception
            Return New Result(Result.EnumResultType.Error, ex.Message)
        End Try
    End Function

    Private Sub ExecutaSql(sql As String, valores As Object())
        Using cn As New NpgsqlConnection(DbSysBuildConnectionString())
            cn.Open()
            Using cmd As NpgsqlCommand = Comando(cn, sql, valores)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Inserts the row's values into the table, a column for each of the row's columns.</summary>
    Private Sub InsereLinha(tabela As String, row As DataRow)
        Dim colunas As List(Of String) = (From c As DataColumn In row.Table.Columns Select c.ColumnName).ToList()
        Dim marcas As IEnumerable(Of String) = Enumerable.Range(0, colunas.Count).Select(Function(i) "@p" & i)
        ExecutaSql("insert into " & tabela & " (" & String.Join(", ", colunas) & ") values (" & String.Join(", ", marcas) & ")",
                   colunas.Select(Function(c) row(c)).ToArray())
    End Sub

    Private Function Comando(cn As NpgsqlConnection, sql As String, valores As Object()) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(sql, cn)
        For i As Integer = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue("p" & i, If(valores(i), DBNull.Value))
        Next
        Return cmd
    End Function

    ''' <summary>The rows of a table that the caller's WHERE fragment selects, in the caller's order.</summary>
    Private Function GenericQuery(tabela As String, where As String, order As String) As DataTable
        Dim sql As String = "select * from " & tabela
        If Not String.IsNullOrEmpty(where) Then sql &= " where " & where
        If Not String.IsNullOrEmpty(order) Then sql &= " order by " & order
        Return Consulta(sql)
    End Function

    Public Function ArtigosGenericQuery(where As String, Optional order As String = "", Optional atributos As Atributos = Atributos.Nenhum) As DataTable
        Return GenericQuery("artigos", where, order)
    End Function

    Public Function SeriesGenericQuery(where As String, order As String) As DataTable
        Return GenericQuery("series", where, order)
    End Function

    Public Function ClientesGenericQuery(where As String, Optional order As String = "", Optional atributos As Atributos = Atributos.Nenhum) As DataTable
        Return GenericQuery("clientes", where, order)
    End Function

    Public Function FornecedoresGenericQuery(where As String, order As String, atributos As Atributos) As DataTable
        Return GenericQuery("fornecedores", where, order)
    End Function

    ''' <summary>The highest client (or supplier) number, in column MAXIMO.</summary>
    Public Function TerceirosUltimoNumero(isCliente As Boolean) As DataTable
        Return Consulta("select max(numero) as maximo from " & If(isCliente, "clientes", "fornecedores"))
    End Function

    ''' <summary>Inserts a client (or supplier) row, such as a copy of a base record with a new number and code.</summary>
    Public Sub TerceirosInsereNovo(row As DataRow, isCliente As Boolean)
        InsereLinha(If(isCliente, "clientes", "fornecedores"), row)
    End Sub

    ''' <summary>The highest article number, in column MAXIMO.</summary>
    Public Function ArtigosUltimoNumero() As DataTable
        Return Consulta("select max(numero) as maximo from artigos")
    End Function

    ''' <summary>Inserts an article row, such as a copy of a base article with a new number and code.</summary>
    Public Sub ArtigosInsereNovo(row As DataRow)
        InsereLinha("artigos", row)
    End Sub

    Public Function DocGcCabGenericQuery(where As String, order As String) As DataTable
        Return GenericQuery("gc_cab", where, order)
    End Function

    Public Function TiposDocumentoGet(where As String, order As String) As DataTable
        Return GenericQuery("tiposdoc", where, order)
    End Function

    ''' <summary>The document's lines in line order, unchanged, so that later edits show as changes.</summary>
    Public Function DocGcLinGenericGet(tipo As String, numero As Long, serie As Integer, ano As Integer) As DataTable
        Return Consulta("select * from gc_lin where tpdocum = @p0 and nnumdoc = @p1 and serie = @p2 and ano = @p3 order by numlinha", tipo, numero, serie, ano)
    End Function

    ''' <summary>The document's header free fields: every column, even when the document has no row.</summary>
    Public Function DocGcCabCpLivresGet(tipo As String, numero As Long, serie As Integer, ano As Integer) As DataTable
        Return Consulta("select * from gc_cab_cplivres where tipodoc = @p0 and ndoc = @p1 and serie = @p2 and ano = @p3", tipo, numero, serie, ano)
    End Function

    Public Function DocGcCabCpLivresAdd(row As DataRow) As Result
        Return Resultado(Sub() InsereLinha("gc_cab_cplivres", row))
    End Function

    Public Function DocGcCabCpLivresDel(tipo As String, numero As Long, serie As Integer, ano As Integer) As Result
        Return Executa("delete from gc_cab_cplivres where tipodoc = @p0 and ndoc = @p1 and serie = @p2 and ano = @p3", tipo, numero, serie, ano)
    End Function

    ''' <summary>
    ''' The batches of terminal readings in the given state whose movement type is in the list
    ''' (a quoted SQL list such as 'S','E'): one row each, Id unique per batch, DataSync as text.
    ''' </summary>
    Public Function GenericBusinessLeiturasNotImportedGet(tiposMovimento As String, estado As EstadoLeitura) As DataTable
        Return Consulta("select min(l.id)::text as id, null::text as filename, l.terminal, l.datasync::text as datasync, " &
                        "min(l.terceiro) as terceiro, min(coalesce(c.nome, f.nome)) as terceironome, " &
                        "min(l.docorigtipo) as docortipo, min(l.docorigserie)::text as docorserie, " &
                        "min(l.docorignumero)::text as docornumero, min(l.docorigano)::text as docorano, min(l.estadoimportacao) as estado " &
                        "from leituras l left join clientes c on l.tpterc = 2 and c.codigo = l.terceiro " &
                        "left join fornecedores f on l.tpterc = 1 and f.codigo = l.terceiro " &
                        "where l.tipomov in (" & tiposMovimento & ") and l.estadoimportacao = @p0 " &
                        "group by l.terminal, l.datasync order by min(l.id)", CInt(estado))
    End Function

    ''' <summary>The readings of one batch in the order they were read; DataValidade as yyyy-mm-dd text.</summary>
    Public Function GenericBusinessLeiturasGet(terminal As String, dataSync As String) As DataTable
        Return Consulta("select id, terminal, datasync::text as datasync, estado, numerolinha, ordenaca, tipomov, tpterc, terceiro, " &
                        "armazem, artigo, descricao, quantidade, precounitario, desclin, desclintxt, desccab, tplinha, unidade, " &
                        "nossolote, vossolote, to_char(datavalidade, 'YYYY-MM-DD') as datavalidade, numeroserie, unembalagem, " &
                        "untransporte, factoremb, factortrp, stockarm, ctrlstock, artoudesc, artassoc, docorigtipo, docorigserie, " &
                        "docorignumero, docorigano, dest_tpdoc, dest_serie, dest_sector, dest_finaliza, dest_geractb, dest_imprime " &
                        "from leituras l where l.terminal = @p0 and l.datasync = cast(@p1 as timestamp) order by l.id", terminal, dataSync)
    End Function

    Public Function GenericBusinessLeiturasEstadoSet(terminal As String, dataSync As String, estado As EstadoLeitura) As Result
        Return Executa("update leituras set estadoimportacao = @p2 where terminal = @p0 and datasync = cast(@p1 as timestamp)", terminal, dataSync, CInt(estado))
    End Function

    ''' <summary>The active articles with that barcode; column 0 is the article's code.</summary>
    Public Function ArtigosByCodBarrasActivo(codBarras As String) As DataTable
        Return Consulta("select a.codigo from codbarras b join artigos a on a.codigo = b.artigo where b.codbarras = @p0 and a.activo order by a.codigo", codBarras)
    End Function

    ''' <summary>The articles that the supplier knows by that reference; column 0 is the article's code.</summary>
    Public Function ArtigosByRefFornecedor(fornecedor As String, referencia As String) As DataTable
        Return Consulta("select artigo from refsfornecedor where fornecedor = @p0 and referencia = @p1 order by artigo", fornecedor, referencia)
    End Function

    Public Function ArtigoTemComposicao(artigo As String) As Boolean
        Return Consulta("select 1 from composicoes where artigo = @p0", artigo).Rows.Count > 0
    End Function

    ''' <summary>The article's components: FACTOR the component's code, QUANTIDA per unit, CUSTOTEO its cost.</summary>
    Public Function ArtigoComponentes(artigo As String) As DataTable
        Return Consulta("select c.componente as factor, c.quantidade as quantida, a.custoteo from composicoes c " &
                        "join artigos a on a.codigo = c.componente where c.artigo = @p0 order by c.componente", artigo)
    End Function

    Public Function ArtigoTemLotes(artigo As String) As Boolean
        Return Consulta("select 1 from artigos where codigo = @p0 and lotes", artigo).Rows.Count > 0
    End Function

    ''' <summary>The oldest lot of the article in the warehouse that holds the quantity (CODLOTE, VOSSLOTE).</summary>
    Public Function ArtigoLoteMaisAntigo(artigo As String, armazem As String, quantidade As Double) As DataTable
        Return Consulta("select codlote, vosslote from lotes where artigo = @p0 and armazem = @p1 and quantidade >= @p2 " &
                        "order by dataentrada, codlote limit 1", artigo, armazem, quantidade)
    End Function

    Public Function ArtigoTemExistenciaSuficiente(artigo As String, quantidade As Double, armazem As String) As Boolean
        Return Consulta("select 1 from stocks where artigo = @p0 and armazem = @p1 and quantidade >= @p2", artigo, armazem, quantidade).Rows.Count > 0
    End Function

    Public Function DocGcLinQuantUpd(tipo As String, numero As Long, serie As Integer, ano As Integer, numLinha As Integer, quantidade As Double) As Result
        Return Executa("update gc_lin set quant = @p5 where tpdocum = @p0 and nnumdoc = @p1 and serie = @p2 and ano = @p3 and numlinha = @p4",
                       tipo, numero, serie, ano, numLinha, quantidade)
    End Function

    ''' <summary>Marks the document converted (-1) or not (0).</summary>
    Public Function DocGcCabConvertidoUpd(tipo As String, numero As Long, serie As Integer, ano As Integer, convertido As Integer) As Result
        Return Executa("update gc_cab set convertido = @p4 where tpdoc = @p0 and nnumdoc = @p1 and serie = @p2 and ano = @p3", tipo, numero, serie, ano, convertido)
    End Function

    ''' <summary>The Caltavo locations, filtered by location and warehouse where these are given.</summary>
    Public Function CaltavoLocalizacoesGet(local As String, armazem As String) As DataTable
        Return Consulta("select * from caltavo_localizacoes where (@p0 = '' or local = @p0) and (@p1 = '' or armazem = @p1) order by local", local, armazem)
    End Function

    ''' <summary>Adds the quantity to the stock of that article, lots, location, roll and warehouse; a missing row is created.</summary>
    Public Function CaltaVoLocalExistQuantUpd(artigo As String, nossoLote As String, vossoLote As String, local As String, rolo As String, armazem As String, quantidade As Double) As Result
        Return Executa("insert into caltavo_local_exist (artigo, nossolote, vossolote, local, rolo, armazem, quantidade) " &
                       "values (@p0, coalesce(@p1, ''), coalesce(@p2, ''), coalesce(@p3, ''), coalesce(@p4, ''), coalesce(@p5, ''), @p6) " &
                       "on conflict (artigo, nossolote, vossolote, local, rolo, armazem) do update set quantidade = caltavo_local_exist.quantidade + excluded.quantidade",
                       artigo, nossoLote, vossoLote, local, rolo, armazem, quantidade)
    End Function

    Public Function CaltaVoLocalMovimIns(tipo As String, numero As Long, serie As Integer, ano As Integer, numLinha As Integer, artigo As String, nossoLote As String,
                                         vossoLote As String, local As String, rolo As String, quantidade As Double) As Result
        Return Executa("insert into caltavo_local_movim (tpdoc, nnumdoc, serie, ano, numlinha, artigo, nossolote, vossolote, local, rolo, quantidade) " &
                       "values (@p0, @p1, @p2, @p3, @p4, @p5, coalesce(@p6, ''), coalesce(@p7, ''), coalesce(@p8, ''), coalesce(@p9, ''), @p10)",
                       tipo, numero, serie, ano, numLinha, artigo, nossoLote, vossoLote, local, rolo, quantidade)
    End Function

    ''' <summary>Daltanor: the extension of a document's header, with its CONTRAMARCA.</summary>
    Public Function DaltanorDocGcCabExtInsert(tipo As String, numero As Long, serie As Integer, ano As Integer, contraMarca As String) As Result
        Return Executa("insert into daltanor_cab_ext (tpdoc, nnumdoc, serie, ano, contramarca) values (@p0, @p1, @p2, @p3, @p4)", tipo, numero, serie, ano, contraMarca)
    End Function

    ''' <summary>Daltanor: the extension of a document's line, with the order line of the sheet row it came from.</summary>
    Public Function DaltanorDocGcLinExtInsert(tipo As String, numero As Long, serie As Integer, ano As Integer, numLinha As Integer, linha As DataRow) As Result
        Return Executa("insert into daltanor_lin_ext (tpdoc, nnumdoc, serie, ano, numlinha, dataorigem, tipodocorigem, numdocorigem, numlinhaorigem, contramarca) " &
                       "values (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9)", tipo, numero, serie, ano, numLinha, linha("Data"),
                       Convert.ToString(linha("TipoDoc")), Convert.ToString(linha("NumDoc")), Convert.ToString(linha("NumLinha")), Convert.ToString(linha("CONTRAMARCA")))
    End Function

    ''' <summary>Tellelio: the import history, in the ERP database; created when missing.</summary>
    Public Sub TellelioCriarHistoricoDocumentos()
        ExecutaSql(HistoricoTellelio, {})
    End Sub

    Private Const HistoricoTellelio As String =
        "create table if not exists tellelio_historico (tipo varchar(10) not null, serie integer not null, numero integer not null, " &
        "estado integer not null, dttipo varchar(10), dtserie integer, dtano integer, dtnumero bigint, " &
        "datahora timestamp not null default now(), primary key (tipo, serie, numero))"

    ''' <summary>
    ''' Tellelio: the shop documents of those types and series (an empty list, or "", takes all)
    ''' dated from desde (dd-MM-yyyy; "" takes all) that the history does not hold; the columns
    ''' Estado and DocDt* are for the caller to fill.
    ''' </summary>
    Public Function TellelioDocumentosParaImportar(tipos As String(), series As String(), desde As String) As DataTable
        Dim dt As DataTable = ConsultaEm(DbSourceBuildConnectionString(),
            "select tipo || '-' || serie || '-' || numero as id, data as datasync, tipo as docortipo, serie::text as docorserie, " &
            "numero::text as docornumero, desconto_linhas as descontolinhas, desconto_cab as descontocab, 0 as estado, " &
            "null::text as docdttipo, null::text as docdtserie, null::text as docdtnumero, null::text as docdtano from documentos " &
            "where (cardinality(@p0) = 0 or tipo = any(@p0)) and (cardinality(@p1) = 0 or serie::text = any(@p1)) " &
            "and (cast(@p2 as timestamp) is null or data >= @p2) order by data, tipo, serie, numero",
            Preenchidos(tipos), Preenchidos(series), If(String.IsNullOrEmpty(desde), Nothing, CObj(CDate(desde))))
        Dim historico As New HashSet(Of String)(From r As DataRow In Consulta("select tipo || '-' || serie || '-' || numero from tellelio_historico").Rows Select CStr(r(0)))
        For Each r As DataRow In dt.Select()
            If historico.Contains(r("id")) Then dt.Rows.Remove(r)
        Next
        For Each c As DataColumn In dt.Columns
            c.ReadOnly = False
            c.MaxLength = -1
        Next
        Return dt
    End Function

    Private Function Preenchidos(valores As String()) As String()
        Return valores.Select(Function(v) v.Trim()).Where(Function(v) v <> "").ToArray()
    End Function

    ''' <summary>Tellelio: the lines of a shop document, with its type (doc) and customer (cliente) and the season's initial.</summary>
    Public Function TellelioLeiturasGet(tipo As String, serie As String, numero As String) As DataTable
        Return ConsultaEm(DbSourceBuildConnectionString(),
            "select d.tipo as doc, l.ref, l.ref_fabricante, l.descritivo, l.cor, l.estacao, l.coleccao, l.pr_unit, l.quant, l.txiva, " &
            "left(l.estacao, 1) as iniestacao, l.codintrastat, d.cliente from linhas l " &
            "join documentos d on d.tipo = l.tipo and d.serie = l.serie and d.numero = l.numero " &
            "where l.tipo = @p0 and l.serie = cast(@p1 as integer) and l.numero = cast(@p2 as integer) order by l.linha", tipo, serie, numero)
    End Function

    Public Function TellelioArtigoExGet(ref As String) As DataTable
        Return ConsultaEm(DbSourceBuildConnectionString(), "select ref, ref_fabricante from amostrastodasestacoes where ref = @p0", ref)
    End Function

    Public Function TellelioTerceiroGet(codigo As String) As DataTable
        Return ConsultaEm(DbSourceBuildConnectionString(), "select * from terceiros where codigo = @p0", codigo)
    End Function

    ''' <summary>Tellelio: records the state of a shop document and the ERP document made from it.</summary>
    Public Function TellelioDocumentoSetEstado(orTipo As String, orSerie As String, orNumero As String, estado As Integer,
                                               dtTipo As String, dtSerie As String, dtAno As String, dtNumero As String) As Result
        Return Executa("insert into tellelio_historico (tipo, serie, numero, estado, dttipo, dtserie, dtano, dtnumero) " &
                       "values (@p0, cast(@p1 as integer), cast(@p2 as integer), @p3, @p4, cast(@p5 as integer), cast(@p6 as integer), cast(@p7 as bigint)) " &
                       "on conflict (tipo, serie, numero) do update set estado = excluded.estado, dttipo = excluded.dttipo, dtserie = excluded.dtserie, " &
                       "dtano = excluded.dtano, dtnumero = excluded.dtnumero, datahora = now()",
                       orTipo, orSerie, orNumero, estado, dtTipo, dtSerie, dtAno, dtNumero)
    End Function

End Module
