' Imports sales invoices from a SAF-T (PT) XML file into the business-management system reached
' through BaseXGCOApi, acting as an IDataProvider. Configuration arrives through the property
' setters, and ConnectionsOpen must run first because it sets the GcHlpDb connection fields,
' creates the logger and starts the API object that later document calls build on. Reading
' DocumentosParaImportar loads the XML into mxmlProcFile and builds mDocToImport with one row per
' Invoice. Every per-document call then finds its row there by id and reads that same loaded
' XmlDocument. For each id, DocumentoParaImportar reads and validates the document,
' DocumentoPreProcessar gives it a fresh DocumentoComercial, DocumentoImportar writes it, and
' DocumentoPosProcessar may delete it again when the file marks it as annulled.
' CustFile_GetHeader, CustFile_GetLines and CustFile_GetTerceiro read a separate, unnamespaced
' Invoice layout with Item and Address elements.
Imports elveVo
Imports isiXGCOCore2017
Imports System.Xml

Public Class DTMeldenoSaft
    Implements IDataProvider

#Region "Constantes para mensagens de erro"
    Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    ''' <summary>
    ''' DocumentoEmProcessamento, DocumentoParaImportar and DocumentoProcessado format this message
    ''' with the document id when DocToImportFindById finds no row for it.
    ''' </summary>
    Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Const errNoStkNoArmazem As String = "Não existe quantidade suficiente no armazém para os artigos:"

    Const errNoStkNoArtigo As String = "{0} necessita de {1} existem {2} no armazem {3}. "
    ''' <summary>
    ''' Both header readers format this message when no equivalence entry matches the file's
    ''' document type. The SAF-T reader passes the InvoiceNo, and the other reader passes the
    ''' header's ExternalId.
    ''' </summary>
    Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."
#End Region


#Region "Constantes para parametros programa"
    Const ParametrosArmazemOrigem As String = "001"
    Const ParametrosArmazemDestino As String = "002"
    Const ParametrosTransTipoDoc As String = "TRF"
    Const ParametrosTransSerie As Integer = 1
    Const ParametrosTransSector As String = "ANS"
#End Region

#Region "Variaveis com conteudos passados"
    ''' <summary>
    ''' ConnectionsOpen passes this value to GcHlpDb as the source database name.
    ''' </summary>
    Private mBook As String                 ' Livro origem
    ''' <summary>
    ''' This value is used twice: DocumentosParaImportar loads it as the path of the XML file, and
    ''' ConnectionsOpen hands the same string to GcHlpDb as the source server.
    ''' </summary>
    Private mDataSource As String           ' Servidor de Dados origem
    Private mInitialCatalog As String       ' Base de Dados origem
    Private mUser As String                 ' Utilizador Base Dados origem
    Private mPassword As String             ' Password Base Dados origem
    ''' <summary>
    ''' ConnectionsOpen copies the four working-database values below into GcHlpDb before it creates
    ''' the system logger.
    ''' </summary>
    Private mBDServer As String             ' Servidor da Base de Dados de Trabalho
    Private mBDDataBase As String           ' Base de Dados de Trabalho
    Private mBDUser As String               ' User para acesso á Base de Dados de Trabalho
    Private mBDPassword As String           ' Password para acesso á Base de Dados de Trabalho
    ''' <summary>
    ''' This value goes to BaseXGCOApi.Inicializar together with the six XGCO values below, in the
    ''' order they are declared here.
    ''' </summary>
    Private mXGCOPercWin As String          ' Localizaçao do Executável XIS
    ''' <summary>
    ''' This folder also holds the import log, because ConnectionsOpen appends isiBatchImporter.TXT
    ''' to it.
    ''' </summary>
    Private mXGCOPercLog As String          ' Localização do ficheiro de log do XIS
    Private mXGCOEmpresa As String          ' Código da Empresa onde pretendemos entrar
    Private mXGCOLogin As String            ' Utilizador para abertura do XIS (Admin, PRIMAVERA, etc)
    Private mXGCOPassword As String         ' Password do utilizador que vai abrir o XIS
    Private mXGCOLoginAlt As String         ' Utilizador alternativo para abertura na Base dados
    Private mXGCOPasswordAlt As String      ' Password do utilizador alternativo para abertura na Base de dados
    ''' <summary>
    ''' Code of the base article. When an article code does not exist yet, CustFile_ValidarArtigos
    ''' copies this article's row to create it.
    ''' </summary>
    Private mExtraParam01 As String
    ''' <summary>
    ''' Code of the base customer. CustFile_ValidarTerceiro falls back to it when no client has the
    ''' file's tax number.
    ''' </summary>
    Private mExtraParam02 As String
    ''' <summary>
    ''' Warehouse given to the article lines that are built from the file.
    ''' </summary>
    Private mExtraParam03 As String
    ''' <summary>
    ''' Article code put on note lines in CustFile_GetLines when a note has no code of its own.
    ''' </summary>
    Private mExtraParam04 As String
    ''' <summary>
    ''' DocumentoPreProcessar copies this value into DocumentoComercial.CodArtAjustes for each
    ''' document.
    ''' </summary>
    Private mExtraParam05 As String
    Private mExtraParam06 As String
    ''' <summary>
    ''' Semicolon-separated list of 'code,replacement' pairs. CustFile_SalesInvoiceGetLines uses it
    ''' to map product codes that start with '@' to real article codes.
    ''' </summary>
    Private mExtraParam07 As String
    Private mExtraParam08 As String
    Private mExtraParam09 As String
    Private mExtraParam10 As String
    Private mExtraParam11 As String
#End Region

    ''' <summary>
    ''' ApiInicializar creates this object once, and it is kept across
    ''' ConnectionsOpen/ConnectionsClose cycles. Each DocumentoComercial is built on it.
    ''' </summary>
    Private mApiXGCO As BaseXGCOApi                 '  Objecto API para entrar na Instancia
    ''' <summary>
    ''' Rebuilt on every read of DocumentosParaImportar. DocToImportFindById searches it, and
    ''' DocumentoImportar writes the created document's keys back into it.
    ''' </summary>
    Private mDocToImport As DataTable               ' Tabela com lista de documentos a importar
    ''' <summary>
    ''' The DocumentosEquivalencias setter fills this list, both header readers search it by
    ''' document type, and ConnectionsClose clears it.
    ''' </summary>
    Private mDocsEquival As New List(Of IsiDocComKeyPar) ' Lista com equivalência de documentos
    ''' <summary>
    ''' DocumentoPreProcessar replaces this with a new instance for each document.
    ''' DocumentoImportar, DocumentoPosProcessar and LibertarEstruturasEntreDocumentos use that
    ''' instance, so pre-processing has to come first.
    ''' </summary>
    Private mDocCom As DocumentoComercial = Nothing ' Funções relativas a documentos comerciais.
    Private mDocOriginal As Object                  ' Objecto do documento gerado no XGCO
    ''' <summary>
    ''' Handed to DocumentoComercial.InsertFromIsiDoc, then cleared and disposed between documents.
    ''' </summary>
    Private mDocOriginalLines As DataTable          ' Tabela com linhas a processar no documento gerado
    ''' <summary>
    ''' When this table holds rows, DocumentoPosProcessar deletes the free fields of an annulled
    ''' document. It is cleared and disposed between documents.
    ''' </summary>
    Private mDocOriginalCpLiv As DataTable          ' Tabela com dados de Campos Livres do documento gerado
    Private mAlterouLinhasOriginal As Boolean = False ' Indica que fez alterações nas linhas originais por causa de algo
    Private mSysLog As Logger = Nothing             ' Log de sistema
    ''' <summary>
    ''' Holds the whole SAF-T file between calls. DocumentosParaImportar loads it and
    ''' DocumentoParaImportar queries it again for each invoice, so the list must be read before any
    ''' document is requested.
    ''' </summary>
    Private mxmlProcFile As XmlDocument = New XmlDocument   ' Objecto com Documento XML

#Region " Parametros do programa - Devolvem os 11 extras do programa gerados automaticamente"
    ''' <summary>
    ''' Each ExtraParam setter only stores its value in the matching mExtraParamNN field; the roles
    ''' of those fields are described where they are declared.
    ''' </summary>
    Public Property ExtraParam01() As String Implements IDataProvider.ExtraParam01
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String)
            mExtraParam01 = value
        End Set
    End Property

    Public Property ExtraParam02() As String Implements IDataProvider.ExtraParam02
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String)
            mExtraParam02 = value

        End Set
    End Property

    Public Property ExtraParam03() As String Implements IDataProvider.ExtraParam03
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String)
            mExtraParam03 = value
        End Set
    End Property

    Public Property ExtraParam04() As String Implements IDataProvider.ExtraParam04
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String)
            mExtraParam04 = value
        End Set
    End Property

    Public Property ExtraParam05() As String Implements IDataProvider.ExtraParam05
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String)
            mExtraParam05 = value
        End Set
    End Property

    Public Property ExtraParam06() As String Implements IDataProvider.ExtraParam06
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String)
            mExtraParam06 = value
        End Set
    End Property

    Public Property ExtraParam07() As String Implements IDataProvider.ExtraParam07
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String)
            mExtraParam07 = value
        End Set
    End Property

    Public Property ExtraParam08() As String Implements IDataProvider.ExtraParam08
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String)
            mExtraParam08 = value
        End Set
    End Property

    Public Property ExtraParam09() As String Implements IDataProvider.ExtraParam09
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String)
            mExtraParam09 = value
        End Set
    End Property

    Public Property ExtraParam10() As String Implements IDataProvider.ExtraParam10
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String)
            mExtraParam10 = value
        End Set
    End Property

    Public Property ExtraParam11() As String Implements IDataProvider.ExtraParam11
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String)
            mExtraParam11 = value
        End Set
    End Property
#End Region

#Region "Parametros de pesquisa"
    Public Property Book As String Implements IDataProvider.Book
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property

    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property

    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get
            Throw New NotImplementedException
        End Get
    End Property

    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property

    Public Property User As String Implements IDataProvider.User
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mUser = value
        End Set
    End Property
#End Region

#Region " Parametros do XGCO "
    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOPassword = value
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Parses the document equivalences into mDocsEquival, one array entry per set. For example,
    ''' 'FT,1,,S;FAC,,VND,S,N,S' gives origin type FT with series 1, an empty sector and direction
    ''' S. Its destination is type FAC with series 0 and sector VND, with Finaliza and
    ''' GeraMovContabilisticos set and Imprime left unset.
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Throw New NotImplementedException
        End Get
        Set(value As String())
            Dim docLines() As String, equBuffer() As String
            Dim i As Integer = 0
            Dim itemRow As IsiDocComKeyPar = Nothing
            ' Clearing first makes each assignment replace the whole list rather than add to it.
            mDocsEquival.Clear()
            ' Formato da linha de documentos a associar
            ' TipoDoc,Serie,Sector,DirecaoMovimento;TipoDoc,Serie,Sector,Finaliza,Imprime,GeraMovContabilisticoImpressao
            ' Conjuntos separados por ';'
            docLines = value
            Dim docOrig() As String, docDest() As String

            For i = 0 To docLines.Length - 1
                ' Empty entries are skipped, but i still counts them, so the error messages report
                ' the zero-based position in the array that was passed.
                If docLines(i) <> "" Then
                    ' Exactly one ';' is allowed. An entry with none, or with two, gives a length
                    ' other than 2 and throws.
                    equBuffer = docLines(i).Split(";")
                    ' Tem que ter os dois conjuntos senão esta mal definido.
                    If equBuffer.Length <> 2 Then Throw New Exception("Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    ' Tratar dados Origem...
                    docOrig = equBuffer(0).Split(",")
                    docDest = equBuffer(1).Split(",")
                    ' The origin needs exactly four fields and the destination exactly six. A
                    ' trailing comma still counts as a field, so 'FT,1,,S,' fails with five.
                    If docOrig.Length <> 4 Then Throw New Exception("Documento origem do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")
                    If docDest.Length <> 6 Then Throw New Exception("Documento destino do Conjunto " & i.ToString & " de equivalência de documentos está mal definido.")

                    itemRow = New IsiDocComKeyPar

                    itemRow.Origem.TipoDocumento = docOrig(0).Trim.ToUpper
                    ' A blank series becomes 0. Any other trimmed text is assigned to Serie as it
                    ' stands.
                    itemRow.Origem.Serie = IIf(docOrig(1).Trim = "", 0, docOrig(1).Trim)
                    itemRow.Origem.Sector = docOrig(2).Trim.ToUpper
                    ' When this entry matches, its direction is later copied to the header's
                    ' TipoMovimento.
                    itemRow.Origem.DirecaoMovimento = docOrig(3).ToUpper.Trim

                    itemRow.Destino.TipoDocumento = docDest(0).Trim.ToUpper
                    itemRow.Destino.Serie = IIf(docDest(1).Trim = "", 0, docDest(1).Trim)
                    itemRow.Destino.Sector = docDest(2).Trim.ToUpper

                    ' Only the letter S, in either case, switches a flag on. Any other value
                    ' leaves the flag as a new IsiDocComKeyPar has it.
                    If docDest(3).Trim.ToUpper = "S" Then itemRow.Destino.Finaliza = True
                    If docDest(4).Trim.ToUpper = "S" Then itemRow.Destino.Imprime = True
                    If docDest(5).Trim.ToUpper = "S" Then itemRow.Destino.GeraMovContabilisticos = True

                    mDocsEquival.Add(itemRow)
                End If
            Next


        End Set
    End Property

#End Region


    ' *******************************************
    ' *** IDataProvider : Funções e subrotinas 
    ' *******************************************
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            ' Each read rebuilds the list from the file, so ids start again at 1 and any
            ' destination keys written by DocumentoImportar are lost.
            Try
                mDocToImport = BuildDocumentsList() ' Construir equema do DataTable

                ' A missing file is not an error; the caller simply gets the empty table.
                If IO.File.Exists(mDataSource) Then
                    ' With no resolver, the XmlDocument does not fetch external resources, such as
                    ' DTDs or entities, that the file refers to.
                    mxmlProcFile.XmlResolver = Nothing
                    mxmlProcFile.Load(mDataSource)  ' Carregar ficheiro XML
                    ' Adds one row for each Invoice element that has an InvoiceNo, numbered in
                    ' file order.
                    CustFile_SalesInvoiceToImport(mDocToImport)
                End If

            Catch ex As Exception
                ' On any failure, for example a file that is not well-formed XML, the caller
                ' receives an empty table with the full column schema.
                mDocToImport = BuildDocumentsList() ' Construir equema do DataTable
            End Try

            Return mDocToImport
        End Get    ' Tabela com lista de documentos a importar
    End Property

    ''' <summary>
    ''' Only checks that the id is in the list built by DocumentosParaImportar; nothing is changed.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            If IsNothing(DocToImportFindById(id)) Then
                res.Tipo = Result.EnumResultType.Erro
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Builds the IsiDocComercial for one listed invoice in three steps, stopping at the first
    ''' failure. First the header and equivalence come from the Invoice node, then the customer is
    ''' resolved from the matching Customer node, and finally the lines are read. Errors are
    ''' returned in the document's Res instead of being thrown.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As IsiDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim importDoc As New IsiDocComercial
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Dim nRow As DataRow = Nothing
        Try
            nRow = DocToImportFindById(id)
            If IsNothing(nRow) Then
                res.Tipo = Result.EnumResultType.Erro
                res.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            ' ExternalId carries the list id, so DocumentoImportar can find the row again and
            ' store the created document's keys.
            importDoc.Header.ExternalId = id

            Dim importNsMgr As XmlNamespaceManager = New XmlNamespaceManager(mxmlProcFile.NameTable)
            ' The SAF-T elements live in this namespace, and XPath 1.0 only matches namespaced
            ' elements through a prefix, so the queries below use 'ab:'.
            importNsMgr.AddNamespace("ab", "urn:OECD:StandardAuditFile-Tax:PT_1.04_01")

            ' The FileName column holds the InvoiceNo, so this selects the Invoice node or nodes
            ' whose InvoiceNo child equals it. DataTable column names are matched without regard
            ' to case, so 'Filename' finds the FileName column.
            Dim xmlInvoiceNodes As XmlNodeList = mxmlProcFile.SelectNodes("descendant::ab:Invoice[ab:InvoiceNo='" + nRow("Filename").ToString() + "']", importNsMgr)
            If res.Tipo = Result.EnumResultType.Sucesso Then res = CustFile_SalesInvoiceGetHeader(xmlInvoiceNodes, importDoc.Header)
            If res.Tipo = Result.EnumResultType.Sucesso Then
                Dim customerNodes As XmlNodeList
                ' At this point Terceiro holds the file's CustomerID, set by the header reader.
                ' CustFile_ValidarTerceiro may replace it with an existing client code or with the
                ' base customer.
                customerNodes = mxmlProcFile.SelectNodes("descendant::ab:Customer[ab:CustomerID ='" + importDoc.Header.Terceiro + "'] ", importNsMgr)
                res = CustFile_ValidarTerceiro(customerNodes, importDoc.Header)
            End If
            If res.Tipo = Result.EnumResultType.Sucesso Then res = CustFile_SalesInvoiceGetLines(xmlInvoiceNodes, importDoc)
            ' A document whose lines were all skipped, for example because every ProductCode was
            ' empty, is rejected with errNoValidLines.
            If res.Tipo = Result.EnumResultType.Sucesso AndAlso importDoc.Lines.Count = 0 Then
                res.Tipo = Result.EnumResultType.Erro
                res.Mensagem = String.Format(errNoValidLines, nRow("FileName").ToString)
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try

        ' The outcome always reaches the caller through importDoc.Res, whether a step failed
        ' through its Result or through an exception.
        importDoc.Res.Tipo = res.Tipo
        importDoc.Res.Mensagem = res.Mensagem
        importDoc.Res.Erro = res.Erro

        Return importDoc
    End Function

    ''' <summary>
    ''' Like DocumentoEmProcessamento, this only reports whether the id is in the import list.
    ''' </summary>
    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim res As New Result(Result.EnumResultType.Sucesso, "")

        If IsNothing(DocToImportFindById(id)) Then
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = String.Format(errDocIdInvalido, id)
        End If

        Return res

    End Function

    ''' <summary>
    ''' Must run for every document before DocumentoImportar. It gives each document a new
    ''' DocumentoComercial on the API object from ConnectionsOpen and copies ExtraParam05 into
    ''' CodArtAjustes.
    ''' </summary>
    Public Sub DocumentoPreProcessar(doc As IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Try
            mDocCom = New DocumentoComercial(mApiXGCO)
            mDocCom.CodArtAjustes = mExtraParam05

            If IsNothing(doc) Then
            End If

        Catch ex As Exception
            doc.Res.Tipo = Result.EnumResultType.Erro
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then doc.Res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try
    End Sub

    ''' <summary>
    ''' Writes the prepared document through mDocCom and, on success, records in the import list
    ''' which destination document was created.
    ''' </summary>
    Public Sub DocumentoImportar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoImportar
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Dim auxDocRow As DataRow
        Dim corLinha As IsiDocComLine

        Try
            ' Every line has its description, price and discount UseDefault flags turned off here,
            ' whatever the readers set, before the insert sees the document.
            For Each corLinha In isiDoc.Lines
                corLinha.UseDefaultDesconto = False
                corLinha.UseDefaultDescricao = False
                corLinha.UseDefaultPrecoUnitario = False
            Next


            If res.Tipo = Result.EnumResultType.Sucesso Then res = mDocCom.InsertFromIsiDoc(isiDoc, mDocOriginalLines)
            If res.Tipo = Result.EnumResultType.Sucesso Then
                ' The row is found through the ExternalId set in DocumentoParaImportar. The
                ' header's type, series, number and year after the insert are stored as text in
                ' the four DocDt columns.
                auxDocRow = DocToImportFindById(isiDoc.Header.ExternalId)
                auxDocRow("DocDtTipo") = isiDoc.Header.TipoDocumento
                auxDocRow("DocDtSerie") = isiDoc.Header.Serie.ToString
                auxDocRow("DocDtNumero") = isiDoc.Header.NossoNoDocumento.ToString
                auxDocRow("DocDtAno") = isiDoc.Header.Ano.ToString
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try

        isiDoc.Res.Tipo = res.Tipo
        isiDoc.Res.Mensagem = res.Mensagem
    End Sub

    ''' <summary>
    ''' After the insert, a document that the file marks with InvoiceStatus A is deleted again and
    ''' recorded in DocsCriados. The per-document structures are then released whether or not it was
    ''' annulled.
    ''' </summary>
    Public Sub DocumentoPosProcessar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            If isiDoc.Header.SaftInvoiceStatus.ToUpper = "A" Then    ' Apagar Documentos Anulados
                ' Deletion needs both a non-zero document number and the CriouDocumento flag, so a
                ' header without that flag is never deleted here.
                If isiDoc.Header.NossoNoDocumento <> 0 AndAlso isiDoc.Header.CriouDocumento Then
                    With isiDoc.Header
                        res = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                    End With
                    If res.Tipo = Result.EnumResultType.Sucesso Then
                        Dim newDoc As New IsiDocComKey
                        newDoc.Ano = isiDoc.Header.Ano
                        newDoc.Data = isiDoc.Header.Data
                        ' The record copies the deleted document's key fields and date and uses
                        ' direction D.
                        newDoc.DirecaoMovimento = "D"
                        newDoc.Numero = isiDoc.Header.NossoNoDocumento
                        newDoc.TipoDocumento = isiDoc.Header.TipoDocumento
                        newDoc.Serie = isiDoc.Header.Serie
                        newDoc.Sector = isiDoc.Header.Sector
                        isiDoc.DocsCriados.Add(newDoc)
                    End If

                End If
                ' Free fields are deleted only for annulled documents, and only when
                ' mDocOriginalCpLiv holds rows.
                If Not IsNothing(mDocOriginalCpLiv) AndAlso mDocOriginalCpLiv.Rows.Count > 0 Then
                    GcHlpDb.DocGcCabCpLivresDel(isiDoc.Header.TipoDocumento, isiDoc.Header.NossoNoDocumento, isiDoc.Header.Serie, isiDoc.Header.Ano)
                End If

            End If

            ' Runs for annulled and ordinary documents alike, so objects from one document do not
            ' carry into the next. An exception earlier in the block skips it.
            LibertarEstruturasEntreDocumentos()

        Catch ex As Exception
            isiDoc.Res.Tipo = Result.EnumResultType.Erro
            isiDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then isiDoc.Res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try
    End Sub

    ''' <summary>
    ''' Cancelling needs no clean-up in this provider and always reports success.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(isiDoc As IsiDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Return res
    End Function
    ''' <summary>
    ''' Must be called before any document work. It fills the static GcHlpDb connection fields, sets
    ''' the log file, builds the system logger and then starts the XGCO API, returning that start-up
    ''' Result.
    ''' </summary>
    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        ' Inicializar Objecto DTSQL
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword

        GcHlpDb.mDbServerSource = mDataSource
        GcHlpDb.mDbDataBaseSource = mBook
        GcHlpDb.mDbUserIdSource = mUser
        GcHlpDb.mDbPasswordSource = mPassword

        ' A backslash is added only when missing, so a log folder of 'Logs' or 'Logs\' both give
        ' 'Logs\isiBatchImporter.TXT'.
        GcHlpDb.mLogFile = IIf(Right(mXGCOPercLog, 1) = "\", mXGCOPercLog, mXGCOPercLog & "\") & "isiBatchImporter.TXT"
        ' Created only after the GcHlpDb fields are set, because its connection string comes from
        ' DbSysBuildConnectionString.
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString, "MeldenoSaft", "Sistema")

        Return ApiInicializar()
    End Function

    ''' <summary>
    ''' Clears the equivalence list and then stops the API, so the DocumentosEquivalencias setter
    ''' has to run again before another session imports. ConnectionsOpen must have run first, since
    ''' it creates the API object.
    ''' </summary>
    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        If Not IsNothing(mDocsEquival) Then
            mDocsEquival.Clear()
        End If

        Return ApiFinalizar()

    End Function

    ''' <summary>
    ''' Needs ConnectionsOpen first, because that is where mSysLog is created.
    ''' </summary>
    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

    ''' <summary>
    ''' Schema of the import list. DocumentosParaImportar fills ID, FileName and Estado, and
    ''' DocumentoImportar fills the four DocDt columns. The class itself leaves the remaining
    ''' columns empty.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim dTable As New DataTable
        dTable.Columns.Add("ID", GetType(String))
        dTable.Columns.Add("FileName", GetType(String))
        dTable.Columns.Add("Terminal", GetType(String))
        dTable.Columns.Add("DataSync", GetType(String))
        dTable.Columns.Add("Terceiro", GetType(String))
        dTable.Columns.Add("TerceiroNome", GetType(String))
        dTable.Columns.Add("DocOrTipo", GetType(String))
        dTable.Columns.Add("DocOrSerie", GetType(String))
        dTable.Columns.Add("DocOrNumero", GetType(String))
        dTable.Columns.Add("DocOrAno", GetType(String))
        dTable.Columns.Add("DocDtTipo", GetType(String))
        dTable.Columns.Add("DocDtSerie", GetType(String))
        dTable.Columns.Add("DocDtNumero", GetType(String))
        dTable.Columns.Add("DocDtAno", GetType(String))
        dTable.Columns.Add("Estado", GetType(Integer))
        Return dTable
    End Function

    Private Function DocComercialBuildHeader(isiDoc As IsiDocComercial) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")


        Return res
    End Function

    ''' <summary>
    ''' Resolves the document's customer by tax number. The Customer node is read into a one-row
    ''' table, and a client whose NCONTRIB equals the file's CustomerTaxID is looked up; if one is
    ''' found, its CODIGO is used. Otherwise the base customer from ExtraParam02 is taken and the
    ''' file's data is laid over its row. A name and tax number are then required, and the base code
    ''' and the file's tax number go on the header.
    ''' </summary>
    Public Function CustFile_ValidarTerceiro(nodes As XmlNodeList, docheader As IsiDocComHeader) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            Dim customerRow As DataRow

            Dim terc02Tbl As DataTable = Nothing
            Dim codTerceiro As String = docheader.Terceiro
            Dim terceiroBase As DataTable = Nothing


            CustFile_CustomerGet(nodes, terceiroBase)
            ' CustFile_CustomerGet always adds a row unless it throws, so Rows(0) exists. With no
            ' matching Customer node every field is empty, and the lookup runs with an empty tax
            ' number.
            customerRow = terceiroBase.Rows(0)
            ' Doubling single quotes keeps a tax number that contains an apostrophe inside the SQL
            ' literal.
            terc02Tbl = GcHlpDb.ClientesGenericQuery("NCONTRIB='" & customerRow("NIF").ToString.Replace("'", "''") & "'", "", GcHlpDb.Atributos.CLI_ALL)

            If terc02Tbl.Rows.Count = 0 Then ' Não existe o terceiro

                terc02Tbl = GcHlpDb.ClientesGenericQuery("CODIGO='" & mExtraParam02 & "'", "", GcHlpDb.Atributos.CLI_ALL)

                If terc02Tbl.Rows.Count = 0 Then
                    res.Tipo = Result.EnumResultType.Erro
                    res.Mensagem = "CustFile_ValidarTerceiro Erro:  Não existe o Cliente Base <" & mExtraParam02 & ">."
                Else
                    Dim terc02Row As DataRow = terc02Tbl.Rows(0)

                    CustFile_CustomerGet(nodes, terceiroBase)

                    If terceiroBase.Rows.Count > 0 Then
                        customerRow = terceiroBase.Rows(0)

                        ' The base customer's row is overwritten in memory with the file's values.
                        ' The checks below therefore test the file's name and tax number, not the
                        ' base customer's.
                        terc02Row("NOME") = customerRow("Nome")
                        terc02Row("TELEF") = customerRow("Telefone")
                        terc02Row("MORADA") = customerRow("Morada")
                        terc02Row("NCONTRIB") = customerRow("NIF")
                        terc02Row("LOCAL") = customerRow("Localidade")
                        terc02Row("CDPOSTAL") = customerRow("CodPostal")
                        terc02Row("PAIS") = customerRow("Pais")
                        terc02Row("CONTACTO") = customerRow("Contacto")

                    Else
                        res.Tipo = Result.EnumResultType.Erro
                        res.Mensagem = "CustFile_ValidarTerceiro Erro: Não existem dados do Cliente no ficheiro de importação."
                    End If

                    If res.Tipo = Result.EnumResultType.Sucesso Then
                        If terc02Row("NOME").ToString.Length = 0 Then
                            res.Tipo = Result.EnumResultType.Erro
                            res.Mensagem = "CustFile_ValidarTerceiro Erro: " & _
                                            "Nome do cliente não está definido no ficheiro de importação." & _
                                            "Não foi possivel criar o Cliente <" & codTerceiro & ">."
                        End If
                    End If

                    If res.Tipo = Result.EnumResultType.Sucesso Then
                        If terc02Row("NCONTRIB").ToString.Length = 0 Then
                            res.Tipo = Result.EnumResultType.Erro
                            res.Mensagem = "CustFile_ValidarTerceiro Erro: " & _
                                            "Nº Contribuinte do cliente não está definido no ficheiro de importação." & _
                                            "Não foi possivel criar o Cliente <" & codTerceiro & ">."
                        End If
                    End If

                    ' Reached only when both checks passed. The document is booked to the base
                    ' customer code, with the file's tax number on the header.
                    If res.Tipo = Result.EnumResultType.Sucesso Then
                        docheader.Terceiro = mExtraParam02
                        docheader.NumeroContribuinte = terc02Row("NCONTRIB").ToString
                    End If

                End If

            Else ' Já existe o terceiro

                ' An existing client with the same tax number wins, even when its code differs
                ' from the file's CustomerID.
                Dim terc02Row As DataRow = terc02Tbl.Rows(0)
                docheader.Terceiro = terc02Row("CODIGO").ToString

            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_ValidarTerceiro Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try


        Return res

    End Function


    ''' <summary>
    ''' Makes sure an article code exists, creating it from the base article in ExtraParam01 when it
    ''' does not. An existing code returns success untouched, and a missing base article is an
    ''' error.
    ''' </summary>
    Public Function CustFile_ValidarArtigos(sCodArt As String, sDesignacao As String) As Result

        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            Dim artTable As DataTable = GcHlpDb.ArtigosGenericQuery("CODIGO='" & sCodArt.Trim.Replace("'", "''") & "'", "", GcHlpDb.Atributos.CLI_ALL)
            If artTable.Rows.Count = 0 Then
                artTable = GcHlpDb.ArtigosGenericQuery("CODIGO='" & mExtraParam01.Trim & "'", "", GcHlpDb.Atributos.CLI_ALL)
                If artTable.Rows.Count = 0 Then
                    res.Tipo = Result.EnumResultType.Erro
                    res.Mensagem = "CustFile_ValidarArtigos Erro: O artigo base <" & mExtraParam01 & ">. Não existe."
                Else
                    Dim artRow As DataRow = artTable.Rows(0)
                    Dim maxTable As DataTable = GcHlpDb.ArtigosUltimoNumero
                    Dim maxNum As Integer = 0

                    If maxTable.Rows.Count > 0 Then
                        ' The new article number is one above the current maximum. MAXIMO 41 gives
                        ' 42, and an empty or non-numeric result gives 1.
                        Integer.TryParse(maxTable.Rows(0)("MAXIMO").ToString, maxNum)
                    End If
                    maxNum += 1

                    artRow("NUMERO") = maxNum
                    artRow("CODIGO") = sCodArt.Trim
                    ' A designation longer than 80 characters after trimming is stored as the
                    ' first 80 characters of the text as passed. Shorter designations are stored
                    ' trimmed.
                    If sDesignacao.Trim.Length > 80 Then
                        artRow("NOME") = sDesignacao.Substring(0, 80)
                    Else
                        artRow("NOME") = sDesignacao.Trim
                    End If

                    ' The inserted row is the base article's row with only NUMERO, CODIGO and NOME
                    ' changed, so every other column comes from the base article.
                    GcHlpDb.ArtigosInsereNovo(artRow)

                End If
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_ValidarArtigos Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Reads customer contact data from the unnamespaced Invoice/AddressInvoice/Address layout into
    ''' a new one-row table. Each XPath takes the first match in the document, and a missing element
    ''' leaves its column empty.
    ''' </summary>
    Public Function CustFile_GetTerceiro(xmlProcFile As XmlDocument, ByRef table As DataTable) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            table = New DataTable

            table.Columns.Add("Contacto", GetType(String))
            table.Columns.Add("Telefone", GetType(String))
            table.Columns.Add("Morada", GetType(String))
            table.Columns.Add("Localidade", GetType(String))
            table.Columns.Add("CodPostal", GetType(String))
            table.Columns.Add("Pais", GetType(String))
            table.Columns.Add("Nome", GetType(String))

            Dim xmlNodeTemp As XmlNode
            Dim tableRow As DataRow = table.NewRow

            'FirstName
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/FirstName")
            If Not IsNothing(xmlNodeTemp) Then tableRow("Contacto") = xmlNodeTemp.InnerText

            ' FamilyName
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/FamilyName")
            ' Contacto becomes the first name, a space, then the family name.
            If Not IsNothing(xmlNodeTemp) Then tableRow("Contacto") &= " " & xmlNodeTemp.InnerText

            'PhoneNumber
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PhoneNumber")
            If Not IsNothing(xmlNodeTemp) Then tableRow("Telefone") &= " " & xmlNodeTemp.InnerText

            ' PhoneNumberPrefix
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PhoneNumberPrefix")
            ' The number was appended after a space, and the prefix, when present, now goes in
            ' front with another space, so the prefix ends up before the number.
            If Not IsNothing(xmlNodeTemp) Then tableRow("Telefone") = xmlNodeTemp.InnerText & " " & tableRow("Telefone")

            ' Street
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Street")
            If Not IsNothing(xmlNodeTemp) Then tableRow("Morada") = xmlNodeTemp.InnerText

            ' HouseNumber
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/HouseNumber")
            If Not IsNothing(xmlNodeTemp) Then tableRow("Morada") &= " " & xmlNodeTemp.InnerText

            'City
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/City")
            If Not IsNothing(xmlNodeTemp) Then tableRow("Localidade") = xmlNodeTemp.InnerText

            'PostCode
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PostCode")
            If Not IsNothing(xmlNodeTemp) Then tableRow("CodPostal") = xmlNodeTemp.InnerText

            ' Country
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Country")
            If Not IsNothing(xmlNodeTemp) Then tableRow("Pais") = xmlNodeTemp.InnerText

            ' Company Name
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/CompanyName")
            ' CompanyName fills Nome. This table has no NIF column.
            If Not IsNothing(xmlNodeTemp) Then tableRow("Nome") = xmlNodeTemp.InnerText

            table.Rows.Add(tableRow)

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_GetTerceiro Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Builds document lines from the item table of CustFile_ProcessaXml, in a fixed order. Each
    ''' product comes first with its attached notes and property text, followed by generic notes,
    ''' cancellation texts and then discounts. One counter, passed by reference to the helpers,
    ''' numbers every line including blank separators, so NumeroDaLinha, NumeroOriginal and
    ''' LinhaDeContagem stay equal and consecutive.
    ''' </summary>
    Public Function CustFile_GetLines(xmlProcFile As XmlDocument, d As IsiDocComercial) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Dim table As New DataTable
        Dim tRow As DataRow
        Dim lnContagem As Integer = 0
        Dim corLinha As IsiDocComLine = Nothing
        Dim chkRes As New Result(Result.EnumResultType.Sucesso, "")
        Try

            res = CustFile_ProcessaXml(xmlProcFile, table)

            If res.Tipo = Result.EnumResultType.Sucesso Then

                ' Products are the rows whose ItemData type attribute is 'product'.
                For Each tRow In table.Select("type='product'")

                    ' DisplayNumber is the article code and ItemKind its designation. A code that
                    ' does not exist yet is created from the base article first.
                    chkRes = CustFile_ValidarArtigos(tRow("DisplayNumber"), tRow("ItemKind"))

                    If chkRes.Tipo = Result.EnumResultType.Sucesso Then
                        lnContagem += 1
                        corLinha = New IsiDocComLine

                        corLinha.Armazem = mExtraParam03
                        corLinha.Artigo = tRow("DisplayNumber")
                        corLinha.Descricao = tRow("ItemKind")
                        corLinha.UseDefaultDescricao = False
                        corLinha.Estado = EstadoLinha.Estado1
                        corLinha.NumeroDaLinha = lnContagem
                        corLinha.NumeroOriginal = lnContagem
                        ' The net price is gross minus tax, both taken as absolute values. Gross
                        ' 12.30 with tax 2.30 gives 10.00, and gross -12.30 with tax -2.30 gives
                        ' the same 10.00.
                        corLinha.PrecoUnitario = Math.Abs(tRow("PrGross")) - Math.Abs(tRow("PrTaxVal"))  ' Preço sem Iva
                        corLinha.UseDefaultPrecoUnitario = False
                        corLinha.Quantidade = 1
                        corLinha.UseDefaultDesconto = False
                        ' TaxRate is stored as a fraction and multiplied by 100, so 0.23 becomes
                        ' 23.
                        corLinha.TaxaIva = GcHlpDb.NotNull(tRow("PrTaxRate"), 0) * 100
                        corLinha.UseDefaultTaxaIva = False
                        corLinha.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                        corLinha.UseDefaultUnidade = True
                        corLinha.LinhaDeContagem = lnContagem
                        d.Lines.Add(corLinha)

                        ' Notas do produto
                        For Each tRowNota In table.Select("type='service' AND idSource='" & tRow("id") & "'")
                            ' Each service row whose idSource equals this product's id becomes a
                            ' line right after the product. It always uses the article code from
                            ' ExtraParam04 and has no warehouse.
                            lnContagem += 1
                            corLinha = New IsiDocComLine

                            corLinha.Armazem = ""
                            corLinha.Artigo = mExtraParam04
                            corLinha.Descricao = tRowNota("ItemKind")
                            corLinha.UseDefaultDescricao = False
                            corLinha.Estado = EstadoLinha.Estado1
                            corLinha.NumeroDaLinha = lnContagem
                            corLinha.NumeroOriginal = lnContagem
                            corLinha.PrecoUnitario = Math.Abs(tRowNota("PrGross")) - Math.Abs(tRowNota("PrTaxVal"))  ' Preço sem Iva
                            corLinha.UseDefaultPrecoUnitario = False
                            corLinha.Quantidade = 1
                            corLinha.UseDefaultDesconto = False
                            corLinha.TaxaIva = GcHlpDb.NotNull(tRowNota("PrTaxRate"), 0) * 100
                            corLinha.UseDefaultTaxaIva = False
                            corLinha.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                            corLinha.UseDefaultUnidade = True
                            corLinha.LinhaDeContagem = lnContagem
                            d.Lines.Add(corLinha)

                        Next

                        ' The product's property text follows its notes. CustFile_PlainText ends
                        ' with its own blank line, and another blank follows right after, so two
                        ' blank lines close each product.
                        CustFile_PlainText(lnContagem, d, tRow("PlainText"))
                    Else
                        ' An invalid article marks the whole result as failed, but the loop goes
                        ' on, so the remaining products still get lines and the separating blank
                        ' line is still added.
                        res.Tipo = Result.EnumResultType.Erro
                        res.Mensagem = "CustFile_GetLines Erro: Artigos inválidos."
                    End If

                    CustFile_LinhaEmBranco(lnContagem, d)
                Next

                ' Notas genericas
                Dim codInSys As String = String.Empty
                ' Generic notes are service rows not attached to a product. An empty DisplayNumber
                ' uses the ExtraParam04 article without validation; any other code is validated or
                ' created as for a product.
                For Each tRow In table.Select("type='service' AND idSource= ''")
                    codInSys = GcHlpDb.NotNull(tRow("DisplayNumber"), "")
                    If codInSys = "" Then
                        codInSys = mExtraParam04
                    Else
                        chkRes = CustFile_ValidarArtigos(codInSys, tRow("ItemKind"))
                    End If


                    If chkRes.Tipo = Result.EnumResultType.Sucesso Then
                        lnContagem += 1
                        corLinha = New IsiDocComLine

                        corLinha.Armazem = mExtraParam03
                        corLinha.Artigo = codInSys
                        corLinha.Descricao = tRow("ItemKind")
                        corLinha.UseDefaultDescricao = False
                        corLinha.Estado = EstadoLinha.Estado1
                        corLinha.PrecoUnitario = Math.Abs(tRow("PrGross")) - Math.Abs(tRow("PrTaxVal"))  ' Preço sem Iva
                        corLinha.UseDefaultPrecoUnitario = False
                        corLinha.Quantidade = 1
                        corLinha.TaxaIva = GcHlpDb.NotNull(tRow("PrTaxRate"), 0) * 100
                        corLinha.UseDefaultTaxaIva = False
                        ' A negative gross price switches the line type, while the price stays
                        ' positive because it comes from the absolute values. Gross -5.00 with tax
                        ' 0 gives type 3 and price 5.00.
                        If tRow("PrGross") >= 0 Then
                            corLinha.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                        Else
                            corLinha.TipoDeLinha = 3    ' Linha de desconto
                        End If

                        corLinha.UseDefaultUnidade = True
                        corLinha.NumeroDaLinha = lnContagem
                        corLinha.NumeroOriginal = lnContagem
                        corLinha.LinhaDeContagem = lnContagem
                        d.Lines.Add(corLinha)
                    Else
                        res.Tipo = Result.EnumResultType.Erro
                        res.Mensagem = "CustFile_GetLines Erro: Artigos inválidos."
                    End If

                Next

                ' One blank line separates the generic notes from the closing text and discount
                ' lines.
                CustFile_LinhaEmBranco(lnContagem, d)

                ' PlainText genérica para o resumo final
                For Each tRow In table.Select("type='TextCancelation' AND idSource= ''")
                    ' Cancellation texts become description-only lines with no article, warehouse
                    ' or price, and quantity 0.
                    codInSys = ""
                    lnContagem += 1
                    corLinha = New IsiDocComLine

                    corLinha.Armazem = ""
                    corLinha.Artigo = codInSys
                    corLinha.Descricao = tRow("PlainText")
                    corLinha.UseDefaultDescricao = False
                    corLinha.Estado = EstadoLinha.Estado1
                    corLinha.UseDefaultPrecoUnitario = False
                    corLinha.Quantidade = 0
                    corLinha.UseDefaultTaxaIva = False
                    corLinha.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                    corLinha.UseDefaultUnidade = True
                    corLinha.NumeroDaLinha = lnContagem
                    corLinha.NumeroOriginal = lnContagem
                    corLinha.LinhaDeContagem = lnContagem
                    d.Lines.Add(corLinha)
                Next

                ' Descontos
                For Each tRow In table.Select("type='discount'")
                    ' Discounts do not reduce the line total. Each becomes a zero-price line whose
                    ' description shows the net amount, and the absolute gross amount is added to
                    ' the header's Abatimentos.
                    lnContagem += 1
                    corLinha = New IsiDocComLine

                    corLinha.Armazem = ""
                    corLinha.Artigo = ""
                    ' ItemKind 'Promo' with gross -6 and tax -1 gives the description 'Promo ( -5
                    ' )', and Abatimentos grows by 6.
                    corLinha.Descricao = tRow("ItemKind") & " ( -" & (Math.Abs(tRow("PrGross")) - Math.Abs(tRow("PrTaxVal"))) & " )"
                    corLinha.UseDefaultDescricao = False
                    corLinha.Estado = EstadoLinha.Estado1
                    corLinha.PrecoUnitario = 0  ' Preço sem Iva
                    corLinha.UseDefaultPrecoUnitario = False
                    corLinha.Quantidade = 1
                    corLinha.TaxaIva = 0
                    corLinha.UseDefaultTaxaIva = False
                    corLinha.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                    corLinha.UseDefaultUnidade = True
                    corLinha.NumeroDaLinha = lnContagem
                    corLinha.NumeroOriginal = lnContagem
                    corLinha.LinhaDeContagem = lnContagem
                    d.Lines.Add(corLinha)

                    d.Header.Abatimentos += Math.Abs(tRow("PrGross"))

                Next

            End If


        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_GetLines :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Appends a line that carries only the next number, used as a separator. lnContagem is ByRef,
    ''' so the caller's counter advances with it: 4 becomes 5, and the blank line is number 5.
    ''' </summary>
    Private Sub CustFile_LinhaEmBranco(ByRef lnContagem As Integer, ByVal d As IsiDocComercial)
        Dim corLinha As IsiDocComLine = Nothing
        lnContagem += 1
        corLinha = New IsiDocComLine

        corLinha.NumeroDaLinha = lnContagem
        corLinha.NumeroOriginal = lnContagem
        corLinha.LinhaDeContagem = lnContagem
        d.Lines.Add(corLinha)
    End Sub

    ''' <summary>
    ''' Turns a product's accumulated 'Name: Value|' text into description lines. Text with at least
    ''' two non-empty segments gets a blank line, one line per segment and then a closing blank, so
    ''' 'Cor: Azul|Tam: M|' adds four lines. With fewer segments only the closing blank is added, so
    ''' a single property is not shown. Any exception is swallowed, leaving the lines already added.
    ''' </summary>
    Private Sub CustFile_PlainText(ByRef lnContagem As Integer, ByVal d As IsiDocComercial, text As String)
        Dim corLinha As IsiDocComLine = Nothing
        Try

            Dim sep(0) As String
            Dim plainTextSplitted() As String

            sep(0) = "|"
            ' RemoveEmptyEntries drops the empty piece that the trailing bar leaves behind.
            plainTextSplitted = text.Split(sep, System.StringSplitOptions.RemoveEmptyEntries)

            If plainTextSplitted.Length > 1 Then

                CustFile_LinhaEmBranco(lnContagem, d)

                For i As Integer = 0 To plainTextSplitted.Length - 1
                    lnContagem += 1
                    corLinha = New IsiDocComLine
                    corLinha.Descricao = plainTextSplitted(i)
                    corLinha.NumeroDaLinha = lnContagem
                    corLinha.NumeroOriginal = lnContagem
                    corLinha.LinhaDeContagem = lnContagem
                    d.Lines.Add(corLinha)
                Next

            End If

            CustFile_LinhaEmBranco(lnContagem, d)
        Catch ex As Exception
            ' Do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Fills the import list with one row per SAF-T Invoice element. Each row gets a sequential
    ''' text id ('1', '2' and so on), the InvoiceNo in FileName and Estado 0. An invoice without an
    ''' InvoiceNo child gets no row and uses no id.
    ''' </summary>
    Private Function CustFile_SalesInvoiceToImport(ByRef table As DataTable) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Dim tempNodesList As XmlNodeList
        Dim tempNode As XmlNode
        Dim tempNodeChild As XmlNode
        Dim tempRow As DataRow
        Dim auxSeq As Integer = 0

        Try
            Dim importNsMgr As XmlNamespaceManager = New XmlNamespaceManager(mxmlProcFile.NameTable)
            ' The prefix is needed because XPath 1.0 cannot match the SAF-T namespace through an
            ' unprefixed name.
            importNsMgr.AddNamespace("ab", "urn:OECD:StandardAuditFile-Tax:PT_1.04_01")
            tempNodesList = mxmlProcFile.SelectNodes("//ab:Invoice", importNsMgr)

            For Each tempNode In tempNodesList
                For Each tempNodeChild In tempNode.ChildNodes
                    ' Node.Name is the qualified name. It equals InvoiceNo when the file declares
                    ' the namespace as its default, without a prefix.
                    If tempNodeChild.Name = "InvoiceNo" Then
                        tempRow = table.NewRow
                        auxSeq += 1
                        tempRow("ID") = auxSeq.ToString
                        tempRow("FileName") = tempNodeChild.InnerText
                        tempRow("Estado") = 0
                        table.Rows.Add(tempRow)
                        ' Only the first InvoiceNo child of an invoice is used.
                        Exit For
                    End If
                Next

            Next

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_SalesInvoiceToImport Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try

        Return res

    End Function

    ''' <summary>
    ''' Copies header data from the selected Invoice node into the header. It then maps the SAF-T
    ''' InvoiceType through mDocsEquival to the destination type, series, sector and flags, and
    ''' takes the document number from InvoiceNo. A type with no equivalence sets an error, but the
    ''' fields already read stay on the header.
    ''' </summary>
    Public Function CustFile_SalesInvoiceGetHeader(nodes As XmlNodeList, dh As IsiDocComHeader) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")

        Dim auxString As String = String.Empty
        Dim auxDate As DateTime
        Dim totalNumber As Double = 0
        Dim equVals As IsiDocComKeyPar = Nothing

        Try

            dh.Origem = BaseXGCOApi.NextOrigemDocumento.Next_Importacao_SAFT

            ' If several Invoice nodes match, each one's values overwrite the previous ones.
            For Each node As XmlNode In nodes

                For Each nodeChild As XmlNode In node.ChildNodes
                    Select Case nodeChild.Name
                        Case "CustomerID" : dh.Terceiro = nodeChild.InnerText
                        Case "InvoiceDate"
                            ' The text date is converted to a Date implicitly, which follows the
                            ' current culture, and stored as dd-MM-yyyy. DataDescarga starts equal
                            ' to it, and a ShipTo DeliveryDate may then replace it.
                            auxDate = nodeChild.InnerText
                            dh.Data = Format(auxDate, "dd-MM-yyyy")
                            dh.DataCarga = dh.Data
                            dh.DataDescarga = dh.Data
                        Case "InvoiceNo" : dh.Processo = nodeChild.InnerText
                        Case "ShipFrom"
                        Case "ShipTo"   ' Campos relativos ao Local de Descarga
                            For Each shipChild As XmlNode In nodeChild.ChildNodes
                                Select Case shipChild.Name
                                    Case "DeliveryDate"
                                        auxDate = shipChild.InnerText
                                        dh.DataDescarga = Format(auxDate, "dd-MM-yyyy")
                                    Case "Address"
                                        For Each addressChild As XmlNode In shipChild.ChildNodes
                                            Select Case addressChild.Name
                                                Case "AddressDetail" : dh.MoradaDescarga = addressChild.InnerText
                                                Case "City" : dh.LocalDescarga = addressChild.InnerText
                                                Case "PostalCode" : dh.CodigoPostalDescarga = addressChild.InnerText
                                                Case "Country" : dh.PaisDescarga = addressChild.InnerText
                                            End Select
                                        Next
                                End Select
                            Next
                        ' InvoiceType, for example FT, is kept only as the key for the equivalence
                        ' lookup.
                        Case "InvoiceType" : auxString = nodeChild.InnerText
                        Case "DocumentStatus"
                            For Each docStatChild As XmlNode In nodeChild.ChildNodes
                                Select Case docStatChild.Name
                                    ' The status is kept for DocumentoPosProcessar, which deletes
                                    ' documents whose status is A.
                                    Case "InvoiceStatus" : dh.SaftInvoiceStatus = docStatChild.InnerText

                                End Select
                            Next
                        Case "DocumentTotals"
                            For Each docTotChild As XmlNode In nodeChild.ChildNodes
                                Select Case docTotChild.Name
                                    Case "TaxPayable"
                                        totalNumber = 0
                                        ' SAF-T amounts use a dot, which is swapped for a comma
                                        ' before parsing, so a comma-decimal current culture is
                                        ' assumed. For example, '123.45' becomes 123,45, and text
                                        ' that cannot be parsed gives 0.
                                        Double.TryParse(docTotChild.InnerText.Replace(".", ","), totalNumber)
                                        dh.SaftDocTotTaxPayable = totalNumber

                                    Case "NetTotal"
                                        totalNumber = 0
                                        Double.TryParse(docTotChild.InnerText.Replace(".", ","), totalNumber)
                                        dh.SaftDocTotNetTotal = totalNumber

                                    Case "GrossTotal"
                                        totalNumber = 0
                                        Double.TryParse(docTotChild.InnerText.Replace(".", ","), totalNumber)
                                        dh.SaftDocTotGrossTotal = totalNumber
                                End Select
                            Next
                    End Select
                Next
            Next

            dh.DataCarga = dh.Data
            ' Load time is now plus 30 minutes.
            dh.HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
            ' These defaults apply to every document. TipoMovimento S is replaced by the
            ' equivalence's direction when one is found.
            dh.TipoPreco = 6
            dh.Moeda = "EUR"
            dh.IVAIncluido = 0
            dh.SaidaDeStock = True
            dh.TipoMovimento = "S"

            equVals = Nothing
            ' The first equivalence whose origin type matches InvoiceType, ignoring case, is used.
            equVals = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento.ToUpper = auxString.ToUpper)

            If IsNothing(equVals) Then
                res.Tipo = Result.EnumResultType.Erro
                res.Mensagem = String.Format(errNoEqvParaDoc, dh.Processo)
            Else
                dh.NumeracaoExterna = True

                dh.TipoDocumento = equVals.Destino.TipoDocumento
                dh.Serie = equVals.Destino.Serie
                dh.Sector = equVals.Destino.Sector
                dh.Finaliza = equVals.Destino.Finaliza
                dh.TipoMovimento = equVals.Origem.DirecaoMovimento
                dh.GeraMovContabilistico = equVals.Destino.GeraMovContabilisticos

                ' The document number is the text after the last slash of InvoiceNo, so 'FT A/123'
                ' gives 123.
                Dim arrDocOrig() As String = dh.Processo.Split("/")
                dh.NossoNoDocumento = arrDocOrig(arrDocOrig.Length - 1)
            End If

            ' External numbering and total adjustment are set whether or not an equivalence was
            ' found.
            dh.NumeracaoExterna = True
            dh.SaftAjustaTotais = True

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_SalesInvoiceGetHeader Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Converts the Line elements of the selected Invoice nodes into document lines. Each line's
    ''' fields are collected first, and an '@' code may then be replaced through ExtraParam07. An
    ''' empty code drops the line; code '0' gives a text line followed by the Description split into
    ''' 80-character lines; any other code gives an article line. NumeroDaLinha repeats the file's
    ''' LineNumber, while LinhaDeContagem counts the lines actually added.
    ''' </summary>
    Public Function CustFile_SalesInvoiceGetLines(nodes As XmlNodeList, d As IsiDocComercial) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Dim lineCounter As Integer = 0
        Dim isiDocLine As IsiDocComLine = Nothing
        Dim internalLineNumber As Integer = 0
        Dim codArtigo As String = String.Empty
        Dim descArtigo As String = String.Empty
        Dim descArtigoExt As String = String.Empty
        Dim lineQnt As Double = 0
        Dim linePrice As Decimal = 0
        Dim taxRate As Double = 0
        ' ExtraParam07 is split into its 'code,replacement' entries once per call.
        Dim descExcepts() As String = mExtraParam07.Split(";")

        Try

            For Each n In nodes
                'Aqui é a perdição do sistema, devido ao tratamento dos NameSpaces 
                For Each nlines As XmlNode In n.ChildNodes
                    If nlines.Name = "Line" Then
                        ' Values are reset for each Line, so an element missing from one line does
                        ' not inherit the previous line's value.
                        internalLineNumber = 0
                        codArtigo = String.Empty
                        descArtigo = String.Empty
                        descArtigoExt = String.Empty
                        lineQnt = 0
                        linePrice = 0.0
                        taxRate = 0.0

                        For Each linhasChild As XmlNode In nlines.ChildNodes
                            Select Case linhasChild.Name
                                ' *** Dados da Linha ***
                                Case "LineNumber" : internalLineNumber = 0 : Integer.TryParse(linhasChild.InnerText, internalLineNumber)
                                Case "ProductCode" : codArtigo = linhasChild.InnerText
                                Case "ProductDescription" : descArtigo = linhasChild.InnerText
                                Case "Quantity" : Double.TryParse(linhasChild.InnerText.Replace(".", ","), lineQnt)
                                Case "UnitOfMeasure"
                                Case "UnitPrice"
                                Case "TaxPointDate"
                                Case "Description" : descArtigoExt = linhasChild.InnerText
                                ' CreditAmount is parsed with the same dot-to-comma swap as the
                                ' totals and becomes the line's unit price.
                                Case "CreditAmount" : Decimal.TryParse(linhasChild.InnerText.Replace(".", ","), linePrice)
                                Case "Tax"
                                    For Each taxChild As XmlNode In linhasChild.ChildNodes
                                        Select Case taxChild.Name
                                            Case "TaxType"
                                            Case "TaxCountryRegion"
                                            Case "TaxCode"
                                            ' TaxPercentage is kept as a percentage, so 23 stays
                                            ' 23, whereas CustFile_GetLines multiplies a fraction
                                            ' by 100.
                                            Case "TaxPercentage" : Double.TryParse(taxChild.InnerText.Replace(".", ","), taxRate)
                                        End Select
                                    Next
                                Case "SettlementAmount"
                            End Select
                        Next

                        ' Linha ***
                        If Left(codArtigo, 1) = "@" Then
                            ' With ExtraParam07 'A;@X1,ART9' and ProductCode '@X1', the first
                            ' entry starting with '@X1' is '@X1,ART9', and removing '@X1,' leaves
                            ' ART9 as the code. A code that has no entry stays as it is.
                            Dim auxCodArt = Array.Find(descExcepts, Function(y) y.StartsWith(codArtigo))
                            If Not IsNothing(auxCodArt) Then
                                If auxCodArt.Length > 0 Then auxCodArt = auxCodArt.Replace(codArtigo & ",", "")
                                If auxCodArt.Length > 0 Then codArtigo = auxCodArt
                            End If
                        End If

                        ' An empty ProductCode, after any replacement, adds no line and does not
                        ' advance the counter.
                        If codArtigo <> "" Then
                            If codArtigo <> "0" Then
                                lineCounter += 1
                                isiDocLine = New IsiDocComLine

                                isiDocLine.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                                isiDocLine.LinhaDeContagem = lineCounter
                                isiDocLine.Estado = EstadoLinha.Estado1
                                isiDocLine.Armazem = mExtraParam03
                                isiDocLine.UseDefaultDescricao = False
                                isiDocLine.UseDefaultPrecoUnitario = False
                                isiDocLine.UseDefaultUnidade = True
                                isiDocLine.UseDefaultTaxaIva = False
                                isiDocLine.UseDefaultDesconto = False

                                isiDocLine.NumeroDaLinha = internalLineNumber
                                isiDocLine.NumeroOriginal = isiDocLine.NumeroDaLinha

                                isiDocLine.Artigo = codArtigo
                                isiDocLine.Descricao = descArtigo
                                ' Quantity is fixed at 1 and CreditAmount is the unit price, so
                                ' the line total equals the file's CreditAmount. Quantity 3 with
                                ' CreditAmount 30.00 gives 1 x 30.00.
                                isiDocLine.Quantidade = 1
                                isiDocLine.PrecoUnitario = linePrice
                                isiDocLine.TaxaIva = taxRate

                                d.Lines.Add(isiDocLine)
                            Else
                                ' Code 0 marks a text line: it has no article and shows the
                                ' ProductDescription, with the same price, tax and quantity 1 as
                                ' an article line.
                                lineCounter += 1
                                isiDocLine = New IsiDocComLine

                                isiDocLine.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                                isiDocLine.LinhaDeContagem = lineCounter
                                isiDocLine.Estado = EstadoLinha.Estado1
                                isiDocLine.Armazem = mExtraParam03
                                isiDocLine.UseDefaultDescricao = False
                                isiDocLine.UseDefaultPrecoUnitario = False
                                ' Unlike article lines, text lines turn off the default unit as
                                ' well.
                                isiDocLine.UseDefaultUnidade = False
                                isiDocLine.UseDefaultTaxaIva = False
                                isiDocLine.UseDefaultDesconto = False

                                isiDocLine.NumeroDaLinha = internalLineNumber
                                isiDocLine.NumeroOriginal = isiDocLine.NumeroDaLinha

                                isiDocLine.Artigo = ""
                                isiDocLine.Descricao = descArtigo
                                isiDocLine.Quantidade = 1
                                isiDocLine.PrecoUnitario = linePrice
                                isiDocLine.TaxaIva = taxRate

                                d.Lines.Add(isiDocLine)

                                ' Descrição Estendida
                                While descArtigoExt.Length > 0
                                    ' The Description is emitted as zero-quantity, zero-price
                                    ' lines of at most 80 characters, all with the same
                                    ' NumeroDaLinha. For example, 170 characters give lines of 80,
                                    ' 80 and 10.
                                    lineCounter += 1
                                    isiDocLine = New IsiDocComLine

                                    isiDocLine.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                                    isiDocLine.LinhaDeContagem = lineCounter
                                    isiDocLine.Estado = EstadoLinha.Estado1
                                    isiDocLine.Armazem = mExtraParam03
                                    isiDocLine.UseDefaultDescricao = False
                                    isiDocLine.UseDefaultPrecoUnitario = False
                                    isiDocLine.UseDefaultUnidade = False
                                    isiDocLine.UseDefaultTaxaIva = False
                                    isiDocLine.UseDefaultDesconto = False

                                    isiDocLine.NumeroDaLinha = internalLineNumber
                                    isiDocLine.NumeroOriginal = isiDocLine.NumeroDaLinha

                                    isiDocLine.Artigo = ""
                                    isiDocLine.Descricao = Left(descArtigoExt, 80)
                                    isiDocLine.Quantidade = 0
                                    isiDocLine.PrecoUnitario = 0
                                    isiDocLine.TaxaIva = 0

                                    d.Lines.Add(isiDocLine)
                                    If descArtigoExt.Length > 80 Then
                                        descArtigoExt = Mid(descArtigoExt, 81)
                                    Else
                                        descArtigoExt = ""
                                    End If


                                End While

                            End If

                        End If
                        ' *** Fim de Linha
                    End If

                Next

            Next

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_SalesInvoiceGetLines :: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try

        Return res
    End Function


    ''' <summary>
    ''' Reads the matched Customer nodes into a new one-row table: CustomerTaxID goes to NIF,
    ''' CompanyName to Nome, and the BillingAddress parts to Morada, Localidade, CodPostal and Pais.
    ''' Contacto and Telefone are never filled, and when several nodes match, the last value read
    ''' wins.
    ''' </summary>
    Public Function CustFile_CustomerGet(nodes As XmlNodeList, ByRef table As DataTable) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Try
            ' The ByRef table is always replaced with a new one, so a table the caller passed in
            ' is not reused.
            table = New DataTable

            'Contacto
            table.Columns.Add("Contacto", GetType(String))
            'Telefone
            table.Columns.Add("Telefone", GetType(String))
            'Morada
            table.Columns.Add("Morada", GetType(String))
            'Localidade
            table.Columns.Add("Localidade", GetType(String))
            'CodPostal
            table.Columns.Add("CodPostal", GetType(String))
            'Pais
            table.Columns.Add("Pais", GetType(String))

            table.Columns.Add("Nome", GetType(String))
            table.Columns.Add("NIF", GetType(String))

            Dim tableRow As DataRow = table.NewRow

            For Each n As XmlNode In nodes
                For Each nChild As XmlNode In n.ChildNodes
                    Select Case nChild.Name
                        Case "CustomerID"
                        Case "AccountID"
                        ' CustFile_ValidarTerceiro looks clients up by this tax number.
                        Case "CustomerTaxID" : tableRow("NIF") = nChild.InnerText
                        Case "CompanyName" : tableRow("Nome") = nChild.InnerText
                        Case "BillingAddress"
                            For Each bAddress As XmlNode In nChild.ChildNodes
                                Select Case bAddress.Name
                                    Case "AddressDetail" : tableRow("Morada") = bAddress.InnerText
                                    Case "City" : tableRow("Localidade") = bAddress.InnerText
                                    Case "PostalCode" : tableRow("CodPostal") = bAddress.InnerText
                                    Case "Country" : tableRow("Pais") = bAddress.InnerText
                                End Select
                            Next
                        Case "ShipToAddress"
                            For Each sAddress As XmlNode In nChild.ChildNodes
                                Select Case sAddress.Name
                                    Case "AddressDetail"
                                    Case "City"
                                    Case "PostalCode"
                                    Case "Country"
                                End Select
                            Next
                        Case "SelfBillingIndicator"
                    End Select
                Next

            Next

            ' The row is added even when no node matched, leaving every column empty.
            table.Rows.Add(tableRow)

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_CustomerGet Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Flattens the unnamespaced Invoice/Item and Invoice/TextCancelation elements into rows for
    ''' CustFile_GetLines. Items take their type, id and idSource from ItemData attributes and their
    ''' prices from Pricing, while TextCancelation rows get the type 'TextCancelation'. Seq numbers
    ''' the rows in the order they are added.
    ''' </summary>
    Private Function CustFile_ProcessaXml(xmlProcFile As XmlDocument, ByRef table As DataTable) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        Dim nodeList As XmlNodeList
        Dim nodeTemp As XmlNode
        Dim nodeTempChild As XmlNode
        Dim nodeDataTemp As XmlNode
        Dim tableRow As DataRow
        Dim seq As Integer = 0

        Try

            ' The schema is added here, so the caller must pass a table without columns; a second
            ' call on the same table would try to add duplicate columns.
            table.Columns.Add("Seq", GetType(Integer))
            table.Columns.Add("type", GetType(String))
            table.Columns.Add("id", GetType(String))
            table.Columns.Add("idSource", GetType(String))
            table.Columns.Add("ItemKind", GetType(String))
            table.Columns.Add("ItemName", GetType(String))
            table.Columns.Add("Name", GetType(String))
            table.Columns.Add("Value", GetType(String))
            table.Columns.Add("DisplayNumber", GetType(String))
            table.Columns.Add("PrNet", GetType(Double))
            table.Columns.Add("PrGross", GetType(Double))
            table.Columns.Add("PrTaxVal", GetType(Double))
            table.Columns.Add("PrTaxRate", GetType(Double))
            table.Columns.Add("PlainText", GetType(String))
            '***** Itens da Fatura ****

            '*** Produtos
            nodeList = xmlProcFile.SelectNodes("//Invoice/Item")
            For Each nodeTemp In nodeList
                tableRow = table.NewRow
                ' id, idSource and PlainText start as empty strings, so the Select filters in
                ' CustFile_GetLines compare against '' rather than DBNull, which never equals ''.
                tableRow("id") = ""
                tableRow("idSource") = ""
                tableRow("PlainText") = ""

                For Each nodeTempChild In nodeTemp.ChildNodes

                    ' *** ItemData ***
                    If nodeTempChild.Name = "ItemData" Then
                        ' Only the idSource, id and type attributes are read; any others are
                        ' ignored.
                        For Each nodeDataTempChild As XmlAttribute In nodeTempChild.Attributes
                            Select Case nodeDataTempChild.Name
                                Case "idSource" : tableRow("idSource") = nodeTempChild.Attributes("idSource").Value
                                Case "id" : tableRow("id") = nodeTempChild.Attributes("id").Value
                                Case "type" : tableRow("type") = nodeTempChild.Attributes("type").Value
                            End Select
                        Next


                        For Each nodeDataTemp In nodeTempChild.ChildNodes

                            Select Case nodeDataTemp.Name
                                Case "ItemKind" : tableRow("ItemKind") = nodeDataTemp.InnerText
                                Case "ItemName" : tableRow("ItemName") = nodeDataTemp.InnerText

                                Case "Pricing"
                                    For Each nodePricing As XmlNode In nodeDataTemp.ChildNodes
                                        Select Case nodePricing.Name
                                            ' Double.Parse throws on an unreadable price. That
                                            ' ends the method with an error and keeps only the
                                            ' rows added so far.
                                            Case "PriceNet" : tableRow("PrNet") = Double.Parse(nodePricing.InnerText.Replace(".", ","))
                                            Case "PriceGross" : tableRow("PrGross") = Double.Parse(nodePricing.InnerText.Replace(".", ","))
                                            Case "TaxValue" : tableRow("PrTaxVal") = Double.Parse(nodePricing.InnerText.Replace(".", ","))
                                            Case "TaxRate" : tableRow("PrTaxRate") = Double.Parse(nodePricing.InnerText.Replace(".", ","))
                                        End Select
                                    Next

                                Case "DisplayNumber" : tableRow("DisplayNumber") = nodeDataTemp.InnerText
                                Case "Property"

                                    For Each nodeProperty As XmlNode In nodeDataTemp.ChildNodes
                                        Select Case nodeProperty.Name
                                            ' Each Property adds 'Name: Value|'. Names Cor and Tam
                                            ' with values Azul and M give 'Cor: Azul|Tam: M|',
                                            ' which CustFile_PlainText splits on the bar.
                                            Case "Name" : tableRow("PlainText") &= nodeProperty.InnerText
                                            Case "Value" : tableRow("PlainText") = tableRow("PlainText") & ": " & nodeProperty.InnerText & "|"
                                        End Select
                                    Next
                            End Select
                        Next

                    End If

                Next

                ' Every Item node becomes a row, even when it has no ItemData and so no type.
                seq += 1
                tableRow("Seq") = seq
                table.Rows.Add(tableRow)
            Next


            '*** Notas da Fatura com código seguido de referência
            nodeList = xmlProcFile.SelectNodes("//Invoice/TextCancelation")
            For Each nodeTemp In nodeList
                tableRow = table.NewRow
                tableRow("id") = ""
                tableRow("idSource") = ""
                tableRow("PlainText") = ""
                tableRow("type") = "TextCancelation"
                For Each nodeTempChild In nodeTemp.ChildNodes
                    Select Case nodeTempChild.Name
                        Case "Plain" : tableRow("PlainText") = nodeTempChild.InnerText
                    End Select
                Next

                ' A TextCancelation without Plain text, or with empty text, adds no row and uses
                ' no Seq number.
                If tableRow("PlainText") <> "" Then
                    seq += 1
                    tableRow("Seq") = seq
                    table.Rows.Add(tableRow)
                End If
            Next


        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_ProcessaXml Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try


        Return res
    End Function

    ''' <summary>
    ''' Fills a header from the unnamespaced Invoice layout: tax number, customer number, payment
    ''' method, date, reference numbers, delivery address and document type, each skipped when its
    ''' element is missing. The document type is mapped through mDocsEquival as in the SAF-T reader.
    ''' Here, however, numbering is internal and no document number is taken from the file.
    ''' </summary>
    Public Function CustFile_GetHeader(xmlProcFile As XmlDocument, dh As IsiDocComHeader) As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")

        Try
            Dim auxString As String = String.Empty
            Dim auxStringDesc As String = String.Empty

            dh.Origem = BaseXGCOApi.NextOrigemDocumento.Next_Importacao_SAFT

            Dim xmlNodeTemp As XmlNode

            ' *** Numero de Contribuinte
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/TaxNumberCustomer/TaxNumber")
            If Not IsNothing(xmlNodeTemp) Then
                dh.NumeroContribuinte = xmlNodeTemp.InnerText
                ' Removes ': ' from the tax number text, so ': 123' becomes '123'.
                dh.NumeroContribuinte = dh.NumeroContribuinte.Replace(": ", "")
            End If

            ' *** Código de Terceiro 
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/CustomerNumber/CustomerNumberValue")
            If Not IsNothing(xmlNodeTemp) Then dh.Terceiro = xmlNodeTemp.InnerText

            ' *** ModoDePagamento
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/PaymentMethod/PaymentMethodId")
            If Not IsNothing(xmlNodeTemp) Then dh.ModoDePagamento = xmlNodeTemp.InnerText

            ' *** Data do Documento
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/DateInvoice/Date")
            If Not IsNothing(xmlNodeTemp) Then
                ' CDate follows the current culture when it reads the date text.
                Dim tdate = CDate(xmlNodeTemp.InnerText)
                dh.Data = Format(tdate, "dd-MM-yyyy")
                dh.DataCarga = dh.Data
                dh.DataDescarga = dh.Data
            End If
            '' *** FIM de Tratamento da Data

            ' *** Número de Referencia
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/InvoiceNumber/InvoiceNumberValue")
            If Not IsNothing(xmlNodeTemp) Then dh.Processo = xmlNodeTemp.InnerText
            '' *** FIM de Numero de Referencia

            ' *** Referencia ao documento original
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/InvoiceNumberSource/InvoiceNumberSourceValue")
            If Not IsNothing(xmlNodeTemp) Then dh.DocReference = xmlNodeTemp.InnerText
            '' *** FIM da Referencia ao documento original

            ''*** Motivo de Anulação
            dh.Reason = "  "

            ''*** Local de Descarga
            ''** Pais
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Country")
            If Not IsNothing(xmlNodeTemp) Then dh.PaisDescarga = xmlNodeTemp.InnerText
            ''** Morada e Número morada
            auxString = String.Empty
            auxStringDesc = String.Empty    ' Usado para numero da porta
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/Street")
            If Not IsNothing(xmlNodeTemp) Then auxString = xmlNodeTemp.InnerText

            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/HouseNumber")
            If Not IsNothing(xmlNodeTemp) Then auxStringDesc = xmlNodeTemp.InnerText
            ' Street and house number are joined with a space, which remains even when both are
            ' missing.
            dh.MoradaDescarga = auxString & " " & auxStringDesc

            ''**CodigoPostal
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/PostCode")
            If Not IsNothing(xmlNodeTemp) Then dh.CodigoPostalDescarga = xmlNodeTemp.InnerText

            ''** Cidade
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/AddressInvoice/Address/City")
            If Not IsNothing(xmlNodeTemp) Then dh.LocalDescarga = xmlNodeTemp.InnerText

            ''** Determinar tipo de documento
            auxString = String.Empty
            xmlNodeTemp = xmlProcFile.SelectSingleNode("//Invoice/Meta/DocumentType")
            ' Meta/DocumentType is the key looked up in the equivalences.
            If Not IsNothing(xmlNodeTemp) Then auxString = xmlNodeTemp.InnerText


            dh.DataCarga = dh.Data
            dh.HoraCarga = Format(DateAdd("n", 30, Now), "HH:mm")
            dh.TipoPreco = 6
            dh.Moeda = "EUR"
            dh.IVAIncluido = 0
            dh.SaidaDeStock = True
            dh.TipoMovimento = "S"

            Dim equVals As IsiDocComKeyPar = Nothing

            equVals = Nothing
            equVals = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento.ToUpper = auxString.ToUpper)

            If IsNothing(equVals) Then
                res.Tipo = Result.EnumResultType.Erro
                ' The error names ExternalId, which this method does not set, so it shows whatever
                ' the caller put on the header.
                res.Mensagem = String.Format(errNoEqvParaDoc, dh.ExternalId)
            Else
                dh.NumeracaoExterna = False
                dh.TipoDocumento = equVals.Destino.TipoDocumento
                dh.Serie = equVals.Destino.Serie
                dh.Sector = equVals.Destino.Sector
                dh.Finaliza = equVals.Destino.Finaliza
                dh.TipoMovimento = equVals.Origem.DirecaoMovimento
                dh.GeraMovContabilistico = equVals.Destino.GeraMovContabilisticos
            End If

        Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_GetHeader Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then res.Mensagem &= vbCrLf & ex.InnerException.Message
        End Try

        Return res
    End Function


#Region "Funções e Subrotinas de uso geral dentro do programa. "

    ''' <summary>
    ''' Returns the first import-list row whose ID equals id, or Nothing. Column names in a Select
    ''' filter are matched without regard to case, so 'Id' finds the ID column. mDocToImport must
    ''' already have been built by DocumentosParaImportar.
    ''' </summary>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim iCnt As Integer
        Dim result As DataRow = Nothing
        Dim findRow As String = "Id ='" & id & "'"
        Dim foundRows() As DataRow = mDocToImport.Select(findRow)

        ' The loop takes only the first match. With no match it does not run, and Nothing is
        ' returned.
        For iCnt = 0 To foundRows.GetUpperBound(0)
            result = foundRows(iCnt)
            Exit For
        Next

        Return result

    End Function

#Region "Motor XGCO "
    ''' <summary>
    ''' Creates the API object on first use and reuses it afterwards, selects the seNominal2017
    ''' variant, and returns the Result of Inicializar with the seven XGCO settings.
    ''' </summary>
    Private Function ApiInicializar() As Result
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
        End If

        mApiXGCO.VersaoGestaoEmpresarial = BaseXGCOApi.VersoesGestaoEmpresarial.seNominal2017

        'Abre Interface com XGCO

        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function

    ''' <summary>
    ''' Always returns success. Only an exception from Terminar would reach the caller, since
    ''' nothing here catches it.
    ''' </summary>
    Private Function ApiFinalizar() As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")

        'Termina interface com XGCO
        mApiXGCO.Terminar()

        Return res
    End Function

    ''' <summary>
    ''' Releases the per-document objects after DocumentoPosProcessar: the document object through
    ''' mDocCom, and the free-field and line tables by clearing and disposing them. Always returns
    ''' success.
    ''' </summary>
    Private Function LibertarEstruturasEntreDocumentos() As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")
        'Libertar documento em processamento
        If Not IsNothing(mDocOriginal) Then
            ' mDocCom must still be the instance from this document's DocumentoPreProcessar when
            ' the release runs.
            mDocCom.Release(mDocOriginal)
        End If
        'Libertar Campos Livres
        If Not IsNothing(mDocOriginalCpLiv) Then
            mDocOriginalCpLiv.Clear()
            mDocOriginalCpLiv.Dispose()
        End If
        'Libertar Linhas
        If Not IsNothing(mDocOriginalLines) Then
            mDocOriginalLines.Clear()
            mDocOriginalLines.Dispose()
        End If

        Return res
    End Function

    Private Function LibertarEstruturasEntreExecucoes() As Result
        Dim res As New Result(Result.EnumResultType.Sucesso, "")

        Return res

    End Function
#End Region

#End Region
End Class
