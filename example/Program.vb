Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports elveVo
Imports isiXGCOCore2017
Imports lanreTo

''' <summary>
''' The example calling program: builds the provider that the command line names with
''' Importer.Create, sets its properties from a settings file, imports every document the
''' provider lists and prints each result. Usage: Exemplo.exe provider settings-file, where provider
''' is an Importer.CustumerProviders name or value.
''' </summary>
Public Module Program

    Public Function Main(args As String()) As Integer
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-PT")
        If args.Length <> 2 Then
            Console.Error.WriteLine("Uso: Exemplo.exe <fornecedor de dados> <ficheiro de definições>")
            Return 2
        End If
        Try
            Dim dp As IDataProvider = New Importer().Create([Enum].Parse(GetType(Importer.CustumerProviders), args(0)))
            Configura(dp, File.ReadAllLines(args(1)))
            Dim res As Result = dp.ConnectionsOpen()
            If Not Sucesso(res) Then
                Console.Error.WriteLine(res.Mensagem)
                Return 1
            End If
            Dim total As Integer = 0
            Dim falhas As Integer = 0
            For Each r As DataRow In dp.DocumentosParaImportar.Rows
                Dim doc As IsiDocComercial = Importa(dp, r("ID").ToString())
                total += 1
                If Not Sucesso(doc.Res) Then falhas += 1
                With doc.Header
                    Console.WriteLine("{0}: {1} {2} {3} {4}/{5} de {6}", r("ID"), If(Sucesso(doc.Res), "Sucesso", "Erro " & CInt(doc.Res.Tipo)),
                                      doc.Res.Mensagem, .TipoDocumento, .Serie, .NossoNoDocumento, .Ano)
                End With
            Next
            dp.SysLog(String.Format("Importação terminada: {0} documentos, {1} com erro.", total, falhas),
                      If(falhas = 0, Logger.LogEntryType.Information, Logger.LogEntryType.Warning))
            dp.ConnectionsClose()
            Return If(falhas = 0, 0, 1)
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Sets the provider's properties from Property=Value lines; each DocumentosEquivalencias line
    ''' is the next element of that array. Blank lines and lines starting with # are skipped.
    ''' </summary>
    Public Sub Configura(dp As IDataProvider, linhas As String())
        Dim equivalencias As New List(Of String)
        For Each linha As String In linhas
            If linha.Trim() = "" OrElse linha.TrimStart().StartsWith("#") Then Continue For
            Dim i As Integer = linha.IndexOf("="c)
            Dim nome As String = linha.Substring(0, i).Trim()
            Dim valor As String = linha.Substring(i + 1)
            If nome = "DocumentosEquivalencias" Then
                equivalencias.Add(valor)
            Else
                CallByName(dp, nome, CallType.Let, valor)
            End If
        Next
        If equivalencias.Count > 0 Then dp.DocumentosEquivalencias = equivalencias.ToArray()
    End Sub

    Public Function Sucesso(r As Result) As Boolean
        Return r.Tipo = Result.EnumResultType.Sucesso
    End Function

    ''' <summary>
    ''' The steps for one listed document, each while the document is still a success; then
    ''' DocumentoProcessado on success or DocumentoCancelarProcessamento otherwise.
    ''' </summary>
    Public Function Importa(dp As IDataProvider, id As String) As IsiDocComercial
        Dim res As Result = dp.DocumentoEmProcessamento(id)
        If Not Sucesso(res) Then
            Dim falhado As New IsiDocComercial
            falhado.Res.Tipo = res.Tipo
            falhado.Res.Mensagem = res.Mensagem
            Return falhado
        End If
        Dim doc As IsiDocComercial = dp.DocumentoParaImportar(id)
        If Sucesso(doc.Res) Then dp.DocumentoPreProcessar(doc)
        If Sucesso(doc.Res) Then dp.DocumentoImportar(doc)
        If Sucesso(doc.Res) Then dp.DocumentoPosProcessar(doc)
        If Sucesso(doc.Res) Then
            dp.DocumentoProcessado(id)
        Else
            dp.DocumentoCancelarProcessamento(doc)
        End If
        Return doc
    End Function

End Module
