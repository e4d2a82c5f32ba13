' Stand-in for the ERP's API session (the ERP is a host program that is not rebuilt here): it saves,
' reads and deletes commercial documents and records accounting entries in the ERP's tables
' (xgco.sql) on PostgreSQL.
Imports Npgsql

Public Class Sessao
    Implements IDisposable

    ''' <summary>Header columns of gc_cab and the Cabecalho properties they hold.</summary>
    Private Shared ReadOnly CamposCab As String(,) = {
        {"sector", "Sector"}, {"tipoterceiro", "TipoTerceiro"}, {"terceiro", "Terceiro"},
        {"ncontrib", "NumeroContribuinte"}, {"vendedor", "Vendedor"}, {"regiva", "RegimeIva"},
        {"moeda", "Moeda"}, {"tipopreco", "TipoPreco"}, {"ivaincluido", "IvaIncluido"},
        {"descontocab", "DescontoCabecalho"}, {"vossonodoc", "VossoNoDocumento"}, {"processo", "Processo"},
        {"observacoes", "Observacoes"}, {"cpdescarga", "CodigoPostalDescarga"}, {"moradadescarga", "MoradaDescarga"},
        {"localdescarga", "LocalDescarga"}, {"paisdescarga", "PaisDescarga"}, {"ondecobrar", "OndeCobrar"},
        {"ondeentregardoc", "OndeEntregarDoc"}, {"ondeenviardoc", "OndeEnviarDoc"}, {"datacarga", "DataCarga"},
        {"horacarga", "HoraCarga"}, {"matricula", "Matricula"}, {"matriculareboque", "MatriculaReboque"},
        {"meiodetransporte", "MeioDeTransporte"}, {"modoexpedicao", "ModoExpedicao"},
        {"docrefnumbercodeoriginal", "DocRefNumberCodeOriginal"}, {"docrefnumberoriginal", "DocRefNumberOriginal"},
        {"feglnempresa", "FEGLNEmpresa"}, {"feiddepterceiro", "FEIdDepTerceiro"}, {"fetpdocoutro", "FETpDocOutro"},
        {"dtprestacao", "DtPrestacao"}, {"referencia", "Reference"}, {"motivo", "Reason"}}

    ''' <summary>Line columns of gc_lin and the LinhaDocComercial properties they hold.</summary>
    Private Shared ReadOnly CamposLin As String(,) = {
        {"tipolinha", "TipoDeLinha"}, {"artigo", "Artigo"}, {"descr", "Descricao"}, {"armazem", "Armazem"},
        {"unidade", "Unidade"}, {"quant", "Quantidade"}, {"qtdorig", "QuantidadeOrigem"}, {"prunit", "PrecoUnitario"},
        {"txdesc", "TaxaDesconto"}, {"desconto", "Desconto"}, {"iva", "TaxaIva"}, {"factor", "Factor"},
        {"vendedor", "Vendedor"}, {"motivoisencao", "MotivoIsencao"}, {"ordoc", "Ordoc"}, {"orserie", "Orserie"},
        {"ornum", "Ornum"}, {"orano", "Orano"}, {"linhaoriginal", "LinhaOriginal"}}

    Private ReadOnly mLigacao As NpgsqlConnection

    Public Sub New(connectionString As String)
        mLigacao = New NpgsqlConnection(connectionString)
        mLigacao.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mLigacao.Dispose()
    End Sub

    Friend Function Consulta(sql As String, ParamArray valores As Object()) As DataTable
        Dim dt As New DataTable
        Using cmd As NpgsqlCommand = Comando(sql, Nothing, valores)
            dt.Load(cmd.ExecuteReader())
        End Using
        Return dt
    End Function

    Private Function Comando(sql As String, tx As NpgsqlTransaction, valores As Object()) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(sql, mLigacao, tx)
        For i As Integer = 0 To valores.Length - 1
            cmd.Parameters.AddWithValue("p" & i, If(valores(i), CObj("")))
        Next
        Return cmd
    End Function

    Private Function Executa(tx As NpgsqlTransaction, sql As String, ParamArray valores As Object()) As Integer
        Using cmd As NpgsqlCommand = Comando(sql, tx, valores)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Inserts one row into the table, a column for each value.</summary>
    Private Sub Insere(tx As NpgsqlTransaction, tabela As String, colunas As List(Of String), valores As List(Of Object))
        Dim marcas As IEnumerable(Of String) = Enumerable.Range(0, colunas.Count).Select(Function(i) "@p" & i)
        Executa(tx, "insert into " & tabela & " (" & String.Join(", ", colunas) & ") values (" & String.Join(", ", marcas) & ")", valores.ToArray())
    End Sub

    Private Shared Function Chave(tabela As String) As String
        Return If(tabela = "gc_cab", "tpdoc", "tpdocum") & "=@p0 and nnumdoc=@p1 and serie=@p2 and ano=@p3"
    End Function

    Public Function NovoDocumento() As DocComercial
        Return New DocComercial(Me)
    End Function

    ''' <summary>The document with its lines, or Nothing when it does not exist.</summary>
    Public Function Ler(tipo As String, numero As Long, serie As Integer, ano As Integer) As DocComercial
        Dim cab As DataTable = Consulta("select * from gc_cab where " & Chave("gc_cab"), tipo, numero, serie, ano)
        If cab.Rows.Count = 0 Then Return Nothing
        Dim doc As New DocComercial(Me)
        Dim r As DataRow = cab.Rows(0)
        doc.Cab.TipoDocumento = tipo
        doc.Cab.Serie = serie
        doc.Cab.NossoNoDocumento = numero
        doc.Cab.Ano = ano
        doc.Cab.Data = CDate(r("data")).ToString("dd-MM-yyyy")
        doc.Origem = r("origem")
        For i As Integer = 0 To CamposCab.GetUpperBound(0)
            CallByName(doc.Cab, CamposCab(i, 1), CallType.Let, r(CamposCab(i, 0)))
        Next
        For Each l As DataRow In Consulta("select * from gc_lin where " & Chave("gc_lin") & " order by numlinha", tipo, numero, serie, ano).Rows
            Dim lin As New LinhaDocComercial With {.NumeroDaLinha = l("numlinha")}
            For i As Integer = 0 To CamposLin.GetUpperBound(0)
                CallByName(lin, CamposLin(i, 1), CallType.Let, l(CamposLin(i, 0)))
            Next
            doc.TodasLinhas.Add(lin)
        Next
        doc.LinhasGravadas = doc.TodasLinhas.Count
        Return doc
    End Function

    ''' <summary>
    ''' Saves the document. A new one without a number gets the next number of its type, series
    ''' and year; a number given with it is kept. The year comes from the date, read under the
    ''' current culture. An existing document gets its header updated and its new lines added.
    ''' </summary>
    Public Sub Gravar(doc As DocComercial, origem As Integer, criando As Boolean, finaliza As Boolean)
        Dim cab As Cabecalho = doc.Cab
        Dim data As Date = CDate(cab.Data)
        cab.Ano = data.Year
        doc.Validar()
        Using tx As NpgsqlTransaction = mLigacao.BeginTransaction()
            If criando AndAlso cab.NossoNoDocumento = 0 Then
                cab.NossoNoDocumento = Consulta("select coalesce(max(nnumdoc), 0) + 1 from gc_cab where tpdoc=@p0 and serie=@p1 and ano=@p2", cab.TipoDocumento, cab.Serie, cab.Ano).Rows(0)(0)
            End If
            Dim chaveDoc As Object() = {cab.TipoDocumento, cab.NossoNoDocumento, cab.Serie, cab.Ano}
            Dim colunas As New List(Of String) From {"tpdoc", "nnumdoc", "serie", "ano", "data", "origem", "finalizado", "totaldoc"}
            Dim valores As New List(Of Object)(chaveDoc.Concat({data, origem, finaliza, doc.TotalDocumentoComIVA}))
            For i As Integer = 0 To CamposCab.GetUpperBound(0)
                colunas.Add(CamposCab(i, 0))
                valores.Add(CallByName(cab, CamposCab(i, 1), CallType.Get))
            Next
            If Not criando Then Executa(tx, "delete from gc_cab where " & Chave("gc_cab"), chaveDoc)
            Insere(tx, "gc_cab", colunas, valores)

            For Each lin As LinhaDocComercial In doc.TodasLinhas.Skip(doc.LinhasGravadas)
                colunas = New List(Of String) From {"tpdocum", "nnumdoc", "serie", "ano", "numlinha"}
                valores = New List(Of Object)(chaveDoc.Concat({lin.NumeroDaLinha}))
                For i As Integer = 0 To CamposLin.GetUpperBound(0)
                    colunas.Add(CamposLin(i, 0))
                    valores.Add(CallByName(lin, CamposLin(i, 1), CallType.Get))
                Next
                Insere(tx, "gc_lin", colunas, valores)
            Next
            For Each lote As LoteLinhaDocComercial In doc.Lotes
                With lote.Campos
                    Insere(tx, "gc_lin_lotes", New List(Of String) From {"tpdocum", "nnumdoc", "serie", "ano", "numlinha", "artigo", "codlote", "vosslote", "armazem", "dataentrada", "fornecedor", "datavalidade", "quantidade"},
                           New List(Of Object)(chaveDoc.Concat({lote.NumeroLinhaDocComercial, .Artigo, .CodigoLote, .VossoLote, .Armazem, .DataEntrada, .Fornecedor, .DataValidade, lote.QuantidadeMovimentada})))
                End With
            Next
            For Each ns As NumSerieLinhaDocComercial In doc.NumerosSerie
                Insere(tx, "gc_lin_numseries", New List(Of String) From {"tpdocum", "nnumdoc", "serie", "ano", "numlinha", "artigo", "armazem", "noserie", "tipolinha"},
                       New List(Of Object)(chaveDoc.Concat({ns.NumeroLinhaDocComercial, ns.Campos.Artigo, ns.Campos.Armazem, ns.Campos.Noserie, ns.TipoDeLinha})))
            Next
            tx.Commit()
        End Using
        doc.LinhasGravadas = doc.TodasLinhas.Count
        doc.Lotes.Clear()
        doc.NumerosSerie.Clear()
    End Sub

    ''' <summary>Deletes the document with its lines, lots and serial numbers; False when it does not exist.</summary>
    Public Function Apagar(tipo As String, numero As Long, serie As Integer, ano As Integer) As Boolean
        Using tx As NpgsqlTransaction = mLigacao.BeginTransaction()
            For Each tabela As String In {"gc_lin_numseries", "gc_lin_lotes", "gc_lin"}
                Executa(tx, "delete from " & tabela & " where " & Chave(tabela), tipo, numero, serie, ano)
            Next
            Dim apagados As Integer = Executa(tx, "delete from gc_cab where " & Chave("gc_cab"), tipo, numero, serie, ano)
            tx.Commit()
            Return apagados > 0
        End Using
    End Function

    ''' <summary>Records the accounting entry of a saved document: its key, date, third party and total.</summary>
    Public Sub CriarDocContabilistico(doc As DocComercial)
        With doc.Cab
            Executa(Nothing, "insert into contabilidade (tpdoc, serie, nnumdoc, ano, data, terceiro, valor) values (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                    .TipoDocumento, .Serie, .NossoNoDocumento, .Ano, CDate(.Data), .Terceiro, doc.TotalDocumentoComIVA)
        End With
    End Sub

End Class
