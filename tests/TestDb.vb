Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Npgsql
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The test database: settings from the environment with loopback defaults, the schema files
''' loaded once per run, and small helpers to put rows in and read them back.
''' </summary>
Public Module TestDb

    Private mLoaded As Boolean = False

    Public ReadOnly Property Root As String
        Get
            Dim d As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
            While Not File.Exists(Path.Combine(d.FullName, "lanreTo.sln"))
                d = d.Parent
            End While
            Return d.FullName
        End Get
    End Property

    Private Function Env(name As String, defaultValue As String) As String
        Dim v As String = Environment.GetEnvironmentVariable(name)
        Return If(String.IsNullOrEmpty(v), defaultValue, v)
    End Function

    ''' <summary>
    ''' Points GcHlpDb at the test database, runs under pt-PT as the users do, loads the schema
    ''' files into an empty database on the first call of the run and empties every table.
    ''' </summary>
    Public Sub Prepare()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-PT")
        elveVo.GcHlpDb.mDbServer = Env("PGHOST", "localhost")
        elveVo.GcHlpDb.mDbDataBase = Env("PGDATABASE", "xgco_test")
        elveVo.GcHlpDb.mDbUserId = Env("PGUSER", "xgco")
        elveVo.GcHlpDb.mDbPassword = Env("PGPASSWORD", "xgco")
        If Not mLoaded Then
            Exec("drop schema public cascade; create schema public;")
            For Each f As String In SchemaFiles
                Exec(File.ReadAllText(Path.Combine(Root, f)))
            Next
            mLoaded = True
        End If
        Exec("do $$ begin execute (select 'truncate ' || string_agg(quote_ident(tablename), ', ') || ' restart identity' from pg_tables where schemaname = 'public'); end $$")
    End Sub

    Public ReadOnly SchemaFiles As String() = {"stubs/XGCO/xgco.sql", "stubs/Tellelio/tellelio.sql", "001_elveVo/sql/schema.sql"}

    ''' <summary>An API session opened as the providers open it.</summary>
    Public Function NovaApi() As elveVo.BaseXGCOApi
        Dim api As New elveVo.BaseXGCOApi
        Assert.Equal(isiXGCOCore2017.Result.EnumResultType.NoError, api.Inicializar("", "", "", "", "", "", "").Tipo)
        Return api
    End Function

    ''' <summary>A document of today saved through DocumentoComercial and the ERP stand-in, as an order is.</summary>
    Public Function Grava(tipo As String, tipoTerceiro As Integer, terceiro As String, ParamArray linhas As elveVo.IsiDocComLine()) As elveVo.IsiDocComercial
        Dim api As elveVo.BaseXGCOApi = NovaApi()
        Dim doc As New elveVo.IsiDocComercial
        With doc.Header
            .TipoDocumento = tipo : .Serie = 1 : .Data = Today.ToString("dd-MM-yyyy") : .TipoTerceiro = tipoTerceiro : .Terceiro = terceiro
        End With
        doc.Lines.AddRange(linhas)
        Dim res As isiXGCOCore2017.Result = New elveVo.DocumentoComercial(api).InsertFromIsiDoc(doc, Nothing)
        api.Terminar()
        Assert.True(res.Tipo = isiXGCOCore2017.Result.EnumResultType.NoError, res.Mensagem)
        Return doc
    End Function

    ''' <summary>An article line with its own price and the article's description, VAT and unit.</summary>
    Public Function LinhaDe(artigo As String, armazem As String, quantidade As Double, preco As Double) As elveVo.IsiDocComLine
        Return New elveVo.IsiDocComLine With {.TipoDeLinha = 1, .Artigo = artigo, .Armazem = armazem, .Quantidade = quantidade, .PrecoUnitario = preco,
            .UseDefaultDescricao = True, .UseDefaultTaxaIva = True, .UseDefaultUnidade = True}
    End Function

    ''' <summary>Runs the action while the database refuses to delete (or insert) documents of that type, as for a closed one.</summary>
    Public Sub Recusa(operacao As String, tipo As String, acao As Action)
        Exec("create function recusa() returns trigger language plpgsql as $$ begin raise exception 'documento fechado'; end $$; " &
             "create trigger recusa before " & operacao & " on gc_cab for each row when (" & If(operacao = "delete", "old", "new") &
             ".tpdoc = '" & tipo & "') execute function recusa()")
        Try
            acao()
        Finally
            Exec("drop function recusa() cascade")
        End Try
    End Sub

    ''' <summary>A new empty folder for a provider's files.</summary>
    Public Function Pasta() As String
        Dim p As String = Path.Combine(Path.GetTempPath(), "lanreTo-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(p)
        Return p
    End Function

    ''' <summary>The names of the files in the folder, sorted.</summary>
    Public Function Ficheiros(pasta As String) As String()
        Return Directory.GetFiles(pasta).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray()
    End Function

    Public Sub Exec(sql As String, ParamArray values As Object())
        Using cn As New NpgsqlConnection(elveVo.GcHlpDb.DbSysBuildConnectionString())
            cn.Open()
            Using cmd As NpgsqlCommand = Comando(cn, sql, values)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Query(sql As String, ParamArray values As Object()) As DataTable
        Dim dt As New DataTable
        Using cn As New NpgsqlConnection(elveVo.GcHlpDb.DbSysBuildConnectionString())
            cn.Open()
            Using cmd As NpgsqlCommand = Comando(cn, sql, values)
                dt.Load(cmd.ExecuteReader())
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>The command with values as the parameters @p0, @p1, ...; Nothing is NULL.</summary>
    Private Function Comando(cn As NpgsqlConnection, sql As String, values As Object()) As NpgsqlCommand
        Dim cmd As New NpgsqlCommand(sql, cn)
        For i As Integer = 0 To values.Length - 1
            cmd.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
        Next
        Return cmd
    End Function

End Module
