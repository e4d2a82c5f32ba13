' Imports count files of raw-material readings from a folder and turns each one into a transfer
' document drawn against an original document whose key is encoded in the file name. Files are
' tracked through renames: DocumentoEmProcessamento adds _PROC, DocumentoProcessado turns _PROC
' into _BAK, and DocumentoCancelarProcessamento restores the plain name; only names ending in TXT
' are listed. For each document, DocumentoParaImportar parses the _PROC file,
' DocumentoPreProcessar loads the original and its lines into shared fields and validates them,
' DocumentoImportar creates the new document from those fields, and DocumentoPosProcessar
' subtracts the imported quantities from the original's lines and from location stock. These calls
' must run in that order after ConnectionsOpen. Because mDocCom, mDocOriginal, mDocOriginalLines
' and mAlterouLinhasOriginal each hold a single document, documents must be processed one after
' another.
Imports elveVo
Imports isiXGCOCore2017

Public Class DTCaltavoEncMatPrima
    Implements IDataProvider

#Region "Mensagens de erro"

    ''' <summary>
    ''' Format templates for the Result messages built below. {0} is the offending value and {1} is
    ''' LinhaDeContagem, the 1-based line number in the count file with the header counted. Several
    ''' filled templates can be joined with new lines into one message.
    ''' </summary>
    Const errCodBarrasSemArtigo As String = "Código de Barras < {0} > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
    Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
    Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
    ''' <summary>
    ''' {2} receives the warehouse (Armazem) that was taken from the original document line and used
    ''' for the stock check.
    ''' </summary>
    Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    ''' <summary>
    ''' {0} is the imported quantity, {1} the article, {2} what the original lines could cover, and
    ''' {3} to {6} the original's type, number, series and year.
    ''' </summary>
    Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Const errNoArtigo As String = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
    ''' <summary>
    ''' {0} receives the ExternalId of the document, which is the list ID of its file.
    ''' </summary>
    Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."
#End Region

    Dim mBook As String
    ''' <summary>
    ''' Folder whose top level DocumentosParaImportar scans for files.
    ''' </summary>
    Dim mDataSource As String
    ''' <summary>
    ''' File-name pattern handed to GetFiles as the wildcard when listing the folder.
    ''' </summary>
    Dim mInitialCatalog As String
    Dim mUser As String
    Dim mPassword As String

    ''' <summary>
    ''' Copied into the GcHlpDb connection fields by ConnectionsOpen before any database helper is
    ''' used.
    ''' </summary>
    Dim mBDServer As String
    Dim mBDDataBase As String
    Dim mBDUser As String
    Dim mBDPassword As String

    ''' <summary>
    ''' Passed in this order to BaseXGCOApi.Inicializar by ApiInicializar.
    ''' </summary>
    Dim mXGCOPercWin As String
    Dim mXGCOPercLog As String
    Dim mXGCOEmpresa As String
    Dim mXGCOLogin As String
    Dim mXGCOPassword As String
    Dim mXGCOLoginAlt As String
    Dim mXGCOPasswordAlt As String

    ''' <summary>
    ''' Of the extra parameters, only two are read: ExtraParam01 becomes the header's Terceiro, and
    ''' ExtraParam02 is the five-field destination definition parsed by CustFile_DocACriar.
    ''' </summary>
    Dim mExtraParam01 As String
    Dim mExtraParam02 As String
    Dim mExtraParam03 As String
    Dim mExtraParam04 As String
    Dim mExtraParam05 As String
    Dim mExtraParam06 As String
    Dim mExtraParam07 As String
    Dim mExtraParam08 As String
    Dim mExtraParam09 As String
    Dim mExtraParam10 As String
    Dim mExtraParam11 As String

    ''' <summary>
    ''' Created once by ApiInicializar and reused on later connects. Each per-document
    ''' DocumentoComercial is built on it.
    ''' </summary>
    Dim mApiXGCO As BaseXGCOApi
    ''' <summary>
    ''' Rebuilt on every read of DocumentosParaImportar. DocToImportFindById searches it, so an ID
    ''' only has meaning against the most recent listing.
    ''' </summary>
    Dim mDocToImport As DataTable

    ''' <summary>
    ''' Filled by the DocumentosEquivalencias setter and searched by CustFile_Equivalencia.
    ''' </summary>
    Dim mDocsEquival As New List(Of IsiDocComKeyPar)
    ''' <summary>
    ''' Replaced for each document in DocumentoPreProcessar. DocumentoImportar,
    ''' DocumentoPosProcessar and DocumentoCancelarProcessamento call through it, so preprocessing
    ''' must come first.
    ''' </summary>
    Dim mDocCom As DocumentoComercial = Nothing
    ''' <summary>
    ''' Loaded original document object. Its cab.data supplies the original's date, and it is handed
    ''' back through mDocCom.Release in post-processing and cancel.
    ''' </summary>
    Dim mDocOriginal As Object
    ''' <summary>
    ''' Lines of the original as loaded in DocumentoPreProcessar. Post-processing and cancel do not
    ''' write to this table; they re-read the lines from the database.
    ''' </summary>
    Dim mDocOriginalLines As DataTable
    ''' <summary>
    ''' Free header fields of the original. DocumentoPreProcessar fetches them whether or not
    ''' loading the original succeeded.
    ''' </summary>
    Dim mDocOriginalCpLiv As DataTable

    ''' <summary>
    ''' True once the document being processed has taken its quantities from the original lines;
    ''' then DocumentoCancelarProcessamento adds them back. DocumentoEmProcessamento clears it.
    ''' </summary>
    Dim mAlterouLinhasOriginal As Boolean = False
    ''' <summary>
    ''' Created in ConnectionsOpen, so SysLog can only be called after a connect.
    ''' </summary>
    Dim mSysLog As isiXGCOCore2017.Logger = Nothing

    ''' <summary>
    ''' All properties of this interface that have a setter work the same way: the setter stores the
    ''' value in its m field and the getter throws. The class therefore reads the fields, never the
    ''' properties.
    ''' </summary>
    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mExtraParam01 = value
        End Set
    End Property
    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mExtraParam02 = value
        End Set
    End Property
    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mExtraParam03 = value
        End Set
    End Property
    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mExtraParam04 = value
        End Set
    End Property
    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mExtraParam05 = value
        End Set
    End Property
    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mExtraParam06 = value
        End Set
    End Property
    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mExtraParam07 = value
        End Set
    End Property
    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mExtraParam08 = value
        End Set
    End Property
    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mExtraParam09 = value
        End Set
    End Property
    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mExtraParam10 = value
        End Set
    End Property
    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mExtraParam11 = value
        End Set
    End Property

    Public Property Book As String Implements IDataProvider.Book
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mBook = value
        End Set
    End Property

    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mDataSource = value
        End Set
    End Property

    ''' <summary>
    ''' Each read discards the previous list and builds a new one from the top-level files in
    ''' mDataSource that match the mInitialCatalog pattern.
    ''' </summary>
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Dim cnt As Integer = 0
            mDocToImport = BuildDocumentsList()
            ' cnt counts every file returned, not only the listed ones, so an ID is the file's
            ' position in the listing. For files a.txt, b.log and c.txt the IDs are "1" and "3".
            For Each file As String In My.Computer.FileSystem.GetFiles(mDataSource, Microsoft.VisualBasic.FileIO.SearchOption.SearchTopLevelOnly, mInitialCatalog)
                cnt += 1
                ' A renamed file such as x.txt_PROC or x.txt_BAK ends in ROC or BAK, so files
                ' already taken or processed drop out of later listings.
                If UCase(Right(file, 3)) = "TXT" Then
                    ' Only ID and FileName are filled; the other columns of BuildDocumentsList
                    ' stay empty.
                    mDocToImport.Rows.Add(cnt.ToString, file)
                End If
            Next

            Return mDocToImport

        End Get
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
        Set(ByVal value As String)
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mPassword = value
        End Set
    End Property

    Public Property User As String Implements IDataProvider.User
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mUser = value
        End Set
    End Property

    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mXGCOPassword = value
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mBDServer = value
        End Set
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mBDDataBase = value
        End Set
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mBDUser = value
        End Set
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Throw New NotImplementedException
        End Get
        Set(ByVal value As String)
            mBDPassword = value
        End Set
    End Property

    ''' <summary>
    ''' The setter parses equivalence sets of the form "origin;destination". The origin has four
    ''' comma-separated fields (type, series, sector, direction) and the destination has five (type,
    ''' series, sector, finish flag, and a fifth field not read here).
    ''' </summary>
    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get
            Throw New NotImplementedException
        End Get

        Set(ByVal value As String())
            Dim doc() As String
            Dim key() As String
            Dim idx As Integer = 0
            Dim orig() As String
            Dim dest() As String
            Dim docPar As IsiDocComKeyPar = Nothing

            ' Clearing first makes each assignment replace the whole set rather than add to it.
            mDocsEquival.Clear()

            doc = value
            ' The loop starts at index 1, so element 0 of the array is never parsed. Blank entries
            ' are skipped, and the index in the error messages refers to the array position.
            For idx = 1 To doc.Length - 1
                If doc(idx) = "" Then
                    Continue For
                End If
                ' Example: "EMP,1,A,t;TRF,,B,S,N" gives origin EMP, series 1, sector A, direction
                ' T, and destination TRF, series 0, sector B, with Finaliza True.
                key = doc(idx).Split(";")
                If key.Length <> 2 Then
                    Throw (New Exception("Conjunto " & idx.ToString & " de equivalência de documentos está mal definido."))
                End If

                orig = key(0).Split(",")
                dest = key(1).Split(",")

                If orig.Length <> 4 Then
                    Throw (New Exception("Documento origem do Conjunto " & idx.ToString & " de equivalência de documentos está mal definido."))
                End If
                If dest.Length <> 5 Then
                    Throw (New Exception("Documento destino do Conjunto " & idx.ToString & " de equivalência de documentos está mal definido."))
                End If

                docPar = New IsiDocComKeyPar
                docPar.Origem.TipoDocumento = orig(0).Trim
                ' A blank series becomes 0. CustFile_Equivalencia treats 0 as the any-series
                ' fallback entry.
                docPar.Origem.Serie = IIf(orig(1).Trim = "", 0, orig(1).Trim)
                docPar.Origem.Sector = orig(2).Trim
                ' The direction is upper-cased here to match the upper-cased value that
                ' CustFile_Equivalencia compares it against.
                docPar.Origem.DirecaoMovimento = orig(3).ToUpper.Trim

                docPar.Destino.TipoDocumento = dest(0).Trim
                docPar.Destino.Serie = IIf(dest(1).Trim = "", 0, dest(1).Trim)
                docPar.Destino.Sector = dest(2).Trim
                ' Finaliza is set only for "S" in any case; any other value leaves the default.
                If dest(3).Trim.ToUpper = "S" Then
                    docPar.Destino.Finaliza = True
                End If

                mDocsEquival.Add(docPar)
            Next
        End Set
    End Property

    ''' <summary>
    ''' Marks a listed file as taken by renaming it to its own name plus _PROC in the same folder.
    ''' CustFile_GetLines reads that renamed name, so this must run before DocumentoParaImportar.
    ''' </summary>
    Public Function DocumentoEmProcessamento(id As String) As isiXGCOCore2017.Result Implements IDataProvider.DocumentoEmProcessamento
        Dim ret As New Result
        Dim d As DataRow = Nothing

        ' Each document starts anew, so a cancel undoes only what its own document did.
        mAlterouLinhasOriginal = False

        Try
            d = DocToImportFindById(id)
            If Not IsNothing(d) Then
                ' Column 1 is FileName. RenameFile takes a bare new name, so only the last path
                ' segment is kept.
                Dim aSplited As String() = Split(CType(d(1), String), (IO.Path.DirectorySeparatorChar))
                ' Any exception from the rename, such as an existing file with the _PROC name, is
                ' caught below and returned as Err.
                My.Computer.FileSystem.RenameFile(CType(d("FileName"), String), aSplited(UBound(aSplited)) & "_PROC")
            Else
                ret.Tipo = Result.EnumResultType.Err
                ret.Mensagem = String.Format(errDocIdInvalido, id)
            End If

        Catch ex As Exception
            ret.Tipo = Result.EnumResultType.Err
            ret.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                ret.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Builds the import document from the _PROC file: ExternalId is the list ID, the original's
    ''' key comes from the file name, and the lines come from the file body. Failures are returned
    ''' in the document's Res instead of being thrown, and each step runs only while the previous
    ''' ones left the result Ok.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As elveVo.IsiDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim velvovoDoc As New IsiDocComercial
        Dim ret As New Result
        Dim d As DataRow = Nothing

        Try
            d = DocToImportFindById(id)
            If IsNothing(d) Then
                ret.Tipo = Result.EnumResultType.Err
                ret.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            ' ExternalId is set even for an unknown ID, because DocumentoCancelarProcessamento
            ' uses it to find the file again.
            velvovoDoc.Header.ExternalId = id

            If ret.Tipo = Result.EnumResultType.Ok Then
                ' Only the file name is parsed here. The original is actually loaded later, in
                ' DocumentoPreProcessar.
                Dim docOrig As IsiDocComKey = CustFile_GetDocOriginal(d("FileName"))
                If docOrig.Tipo = Result.EnumResultType.Ok Then
                    velvovoDoc.DocsOriginais.Add(docOrig)
                Else
                    ret.Tipo = Result.EnumResultType.Err
                    ret.Mensagem = String.Format(errDocOrigId) & vbNewLine & docOrig.Mensagem
                End If
            End If

            If ret.Tipo = Result.EnumResultType.Ok Then
                ' ret is replaced by the parse result. Unknown barcodes make it Err, but the valid
                ' lines are still appended to Lines.
                ret = CustFile_GetLines(d("Filename"), velvovoDoc.Lines)
            End If
            ' A file holding only the header or blank lines parses without error but yields no
            ' lines, so it is turned into an Err here.
            If ret.Tipo = Result.EnumResultType.Ok AndAlso velvovoDoc.Lines.Count = 0 Then
                ret.Tipo = Result.EnumResultType.Err
                ret.Mensagem = String.Format(errNoValidLines, d("FileName"))
            End If

        Catch ex As Exception
            ret.Tipo = Result.EnumResultType.Err
            ret.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                ret.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try

        ' The host reads the outcome from Res, including Erro, which only this method copies.
        velvovoDoc.Res.Tipo = ret.Tipo
        velvovoDoc.Res.Mensagem = ret.Mensagem
        velvovoDoc.Res.Erro = ret.Erro

        Return velvovoDoc
    End Function

    ''' <summary>
    ''' Renames the _PROC file to its original name plus _BAK. There is no Try here, so rename
    ''' exceptions reach the caller. An unknown ID does nothing and returns the new Result
    ''' unchanged.
    ''' </summary>
    Public Function DocumentoProcessado(id As String) As isiXGCOCore2017.Result Implements IDataProvider.DocumentoProcessado
        Dim ret As New Result
        Dim d As DataRow = Nothing

        d = DocToImportFindById(id)
        If Not IsNothing(d) Then
            Dim aSplited As String() = Split(d(1), (IO.Path.DirectorySeparatorChar))
            ' The source name is rebuilt from FileName plus _PROC, so this expects
            ' DocumentoEmProcessamento to have renamed the file and cancel not to have restored
            ' it.
            My.Computer.FileSystem.RenameFile(d(1) & "_PROC", aSplited(UBound(aSplited)) & "_BAK")
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Loads the first original document through a new DocumentoComercial, stamps the original's
    ''' date onto the key, loads the original's lines and validates the imported lines against them.
    ''' The outcome goes into doc.Res. A Nothing doc is left untouched.
    ''' </summary>
    Public Sub DocumentoPreProcessar(doc As elveVo.IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim ret As New Result

        Try
            If Not IsNothing(doc) Then

                If doc.DocsOriginais.Count > 0 Then

                    mDocCom = New DocumentoComercial(mApiXGCO)
                    ' Only DocsOriginais(0) is used, both here and in every later step.
                    mDocOriginal = mDocCom.Load(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano, ret)
                    If ret.Tipo = Result.EnumResultType.Ok Then
                        doc.DocsOriginais(0).Data = mDocOriginal.cab.data

                        ' mDocOriginalLines supplies the warehouse and unit price in
                        ' CustFile_ValidaLinhas and is passed to InsertFromIsiDoc.
                        mDocOriginalLines = GcHlpDb.DocGcLinGenericGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)

                        If ret.Tipo = Result.EnumResultType.Ok Then
                            ' Besides checking the lines, validation fills each line's Armazem and
                            ' PrecoUnitario from the original, and DocumentoImportar relies on
                            ' those values.
                            ret = CustFile_ValidaLinhas(doc)
                            doc.Res.Tipo = ret.Tipo
                            doc.Res.Mensagem = ret.Mensagem
                        End If
                    Else
                        doc.Res.Tipo = Result.EnumResultType.Err
                        doc.Res.Mensagem = ret.Mensagem
                    End If

                    'CPLiv para saber se há lotes
                    mDocOriginalCpLiv = GcHlpDb.DocGcCabCpLivresGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)
                Else
                    ' Without a parsed original key there is nothing to validate against, so the
                    ' document is failed.
                    doc.Res.Tipo = Result.EnumResultType.Err
                    doc.Res.Mensagem = "Não existe documento original definido."
                End If

            End If

        Catch ex As Exception
            ' An exception with a Nothing doc would fail again here. Otherwise the message, plus
            ' any inner message, is stored in Res.
            doc.Res.Tipo = Result.EnumResultType.Err
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Creates the destination document. The destination type, series and sector come from
    ''' ExtraParam02 rather than from the equivalence list. The header is filled as a transfer dated
    ''' today, and the lines are inserted through mDocCom together with the original's lines.
    ''' </summary>
    Public Sub DocumentoImportar(velvovoDoc As elveVo.IsiDocComercial) Implements IDataProvider.DocumentoImportar

        Dim ret As New Result
        Dim docPar As IsiDocComKeyPar = Nothing

        Try
            ' CustFile_DocACriar throws on a malformed ExtraParam02, and the Catch below turns
            ' that into an Err result.
            docPar = CustFile_DocACriar(mExtraParam02)
            If IsNothing(docPar) Then
                ret.Tipo = Result.EnumResultType.Err
                ret.Mensagem = String.Format(errNoEqvParaDoc, velvovoDoc.Header.ExternalId)
            Else
                With velvovoDoc.Header
                    'o preenchido pelo utilizador a preparar a informação
                    .TipoMovimento = "T"
                    .Terceiro = mExtraParam01
                    'coisas que customizam o tipo de documento final
                    .TipoDocumento = docPar.Destino.TipoDocumento
                    .Serie = docPar.Destino.Serie
                    .Sector = docPar.Destino.Sector
                    'default deste cliente
                    .Data = Format(Now(), "dd-MM-yyyy")
                    ' Fixed header values for this import: price type 6, EUR, IVAIncluido 0, and
                    ' the transfers origin.
                    .TipoPreco = 6
                    .Moeda = "EUR"
                    .IVAIncluido = 0
                    .DataCarga = Format(Now(), "dd-MM-yyyy")
                    .DataDescarga = Format(Now, "dd-MM-yyyy")
                    .Origem = BaseXGCOApi.NextOrigemDocumento.Transferencias
                End With

                For Each l As IsiDocComLine In velvovoDoc.Lines
                    l.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                    l.UseDefaultDesconto = True
                    l.UseDefaultDescricao = True
                    ' Unit price is the one exception to the defaults, so the PrecoUnitario taken
                    ' from the original line in CustFile_ValidaLinhas is the price used.
                    l.UseDefaultPrecoUnitario = False
                    l.UseDefaultTaxaIva = True
                    l.UseDefaultUnidade = True
                Next

                'o velvovoDoc tem no final informação de retorno
                ret = mDocCom.InsertFromIsiDoc(velvovoDoc, mDocOriginalLines)

            End If

        Catch ex As Exception
            ' The method name is prefixed so that the message can be told apart in the host's log.
            ret.Tipo = Result.EnumResultType.Err
            ret.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                ret.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try

        velvovoDoc.Res.Tipo = ret.Tipo
        velvovoDoc.Res.Mensagem = ret.Mensagem

    End Sub

    ''' <summary>
    ''' Consumes the imported quantities from the original document's lines, writing them back only
    ''' if every article was fully covered. It marks the original as converted once all its lines
    ''' reach zero, releases the original, and on success posts negative movements to the location
    ''' stock tables.
    ''' </summary>
    Public Sub DocumentoPosProcessar(velvovoDoc As elveVo.IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim ret As New Result
        Dim tblOrigLns As DataTable = Nothing
        Dim lineOrig As DataRow = Nothing

        Try
            'Ler toda a informação dos documentos originais
            tblOrigLns = GcHlpDb.DocGcLinGenericGet(velvovoDoc.DocsOriginais(0).TipoDocumento, velvovoDoc.DocsOriginais(0).Numero, velvovoDoc.DocsOriginais(0).Serie, velvovoDoc.DocsOriginais(0).Ano)

            If Not IsNothing(tblOrigLns) Then
                Dim sel() As DataRow
                For Each lin As IsiDocComLine In velvovoDoc.Lines
                    'escrever as linhas
                    Dim quantPorAfectar As Double = lin.QuantidadeOriginal

                    ' An article can have several original rows. They are consumed first-fit, in
                    ' the order Select returns them.
                    sel = tblOrigLns.Select("ARTIGO='" & lin.Artigo & "' ")
                    For Each lineOrig In sel
                        ' Example: 10 imported over rows with QUANT 4 and 8. The first row goes to
                        ' 0 and 6 remain; the second row, 8 > 6, becomes 2 and nothing remains.
                        If quantPorAfectar <= 0 Then
                            Exit For
                        End If
                        ' Rows with zero or negative QUANT are passed over and left unchanged.
                        If lineOrig("QUANT") > 0 Then
                            If lineOrig("QUANT") < quantPorAfectar Then
                                quantPorAfectar -= lineOrig("QUANT")
                                lineOrig("QUANT") = 0
                            ElseIf lineOrig("QUANT") = quantPorAfectar Then
                                quantPorAfectar = 0
                                lineOrig("QUANT") = 0
                            ElseIf lineOrig("QUANT") > quantPorAfectar Then
                                lineOrig("QUANT") -= quantPorAfectar
                                quantPorAfectar = 0
                            End If
                        End If
                    Next

                    'listar quantidade disponível para esse artigo
                    If quantPorAfectar > 0 Then
                        ' What the original lines held for the article is what the loop above took.
                        Dim quantDisp As Double = lin.QuantidadeOriginal - quantPorAfectar

                        ret.Tipo = Result.EnumResultType.Err
                        ret.Mensagem = String.Format(errNoQntSuficiente, lin.QuantidadeOriginal, lin.Artigo, quantDisp, velvovoDoc.DocsOriginais(0).TipoDocumento, velvovoDoc.DocsOriginais(0).Numero, velvovoDoc.DocsOriginais(0).Serie, velvovoDoc.DocsOriginais(0).Ano)
                    End If

                Next

                ' After any shortfall, none of the in-memory decrements are written; they are lost
                ' with the table.
                If ret.Tipo = Result.EnumResultType.Ok Then

                    'update das quantidades actualizadas
                    sel = tblOrigLns.Select("", "", DataViewRowState.ModifiedOriginal)

                    For Each lineOrig In sel
                        GcHlpDb.DocGcLinQuantUpd(lineOrig("TPDOCUM"), lineOrig("NNUMDOC"), lineOrig("SERIE"), lineOrig("ANO"), lineOrig("NUMLINHA"), lineOrig("QUANT"))
                    Next

                    ' Accepting after the writes leaves the table clean, so the zero check below
                    ' sees the stored values.
                    tblOrigLns.AcceptChanges()
                    mAlterouLinhasOriginal = True

                End If

            End If

            ' The flag is true only when this document's decrements were written, because
            ' DocumentoEmProcessamento cleared it.
            If mAlterouLinhasOriginal Then
                Dim allZeros As Boolean = True
                ' Any positive QUANT left keeps the original open; negative values count as used
                ' up.
                For Each lineOrig In tblOrigLns.Rows
                    If lineOrig("QUANT") > 0 Then
                        allZeros = False
                        Exit For
                    End If
                Next

                If allZeros Then
                    ' -1 is the value written when the original is fully used. Cancel writes 0.
                    GcHlpDb.DocGcCabConvertidoUpd(velvovoDoc.DocsOriginais(0).TipoDocumento, velvovoDoc.DocsOriginais(0).Numero, velvovoDoc.DocsOriginais(0).Serie, velvovoDoc.DocsOriginais(0).Ano, -1)
                End If
            End If

            ' The original is released whether or not the quantities fitted, so cancel may call
            ' Release on it again.
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

            ' Stock is only moved on success. ret here carries only this method's shortfall
            ' errors, not any earlier error already stored in Res.
            If ret.Tipo = Result.EnumResultType.Ok Then 'So atualiza stocks, se foi sucesso
                For Each ln As IsiDocComLine In velvovoDoc.Lines
                    'Actualizar a tabela especifica de localizações
                    GcHlpDb.CaltaVoLocalExistQuantUpd(ln.Artigo, ln.NossoLote, ln.VossoLote, ln.CaltaVoLocal, ln.CaltaVoRolo, ln.Armazem, -ln.QuantidadeOriginal)
                    ' The movement row links to the newly created document and to the line number
                    ' that InsertFromIsiDoc assigned.
                    GcHlpDb.CaltaVoLocalMovimIns(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano, ln.NumeroDaLinhaIns, ln.Artigo, ln.NossoLote, ln.VossoLote, ln.CaltaVoLocal, ln.CaltaVoRolo, -ln.QuantidadeOriginal)
                Next
            Else
                velvovoDoc.Res.Tipo = Result.EnumResultType.Err
                velvovoDoc.Res.Mensagem = ret.Mensagem
            End If

        Catch ex As Exception
            velvovoDoc.Res.Tipo = Result.EnumResultType.Err
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                velvovoDoc.Res.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Undoes a document: deletes the created document if it has a number, gives back the
    ''' quantities if this document's post-processing took them, writes 0 to the original's
    ''' converted mark, releases the original, and renames the _PROC file back so the next listing
    ''' shows it again.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As elveVo.IsiDocComercial) As isiXGCOCore2017.Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim ret As New Result
        Dim d As DataRow = Nothing
        Dim tblOrigLns As DataTable = Nothing
        Dim lineOrig As DataRow = Nothing

        Try

            'Apagar o documento gerado
            If velvovoDoc.Header.NossoNoDocumento <> 0 Then
                With velvovoDoc.Header
                    ' ret receives the delete result, but the later steps run regardless, and a
                    ' later error overwrites its message.
                    ret = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            ' Without the flag, the original's line quantities are left as they are and only the
            ' converted mark is reset.
            If mAlterouLinhasOriginal Then
                tblOrigLns = GcHlpDb.DocGcLinGenericGet(velvovoDoc.DocsOriginais(0).TipoDocumento, velvovoDoc.DocsOriginais(0).Numero, velvovoDoc.DocsOriginais(0).Serie, velvovoDoc.DocsOriginais(0).Ano)
                If Not IsNothing(tblOrigLns) Then
                    Dim sel() As DataRow
                    For Each lin As IsiDocComLine In velvovoDoc.Lines
                        'escrever as linhas
                        Dim quantPorAfectar As Double = lin.QuantidadeOriginal

                        sel = tblOrigLns.Select("ARTIGO='" & lin.Artigo & "' ")
                        ' Quantity is given back up to each row's QTDORIG, in the same row order
                        ' the consuming pass used.
                        For Each lineOrig In sel
                            If quantPorAfectar <= 0 Then
                                Exit For
                            End If
                            ' Example: returning 10 to a row with QTDORIG 8 and QUANT 2 fills it
                            ' to 8 and leaves 4. A next row with QTDORIG 4 and QUANT 0 then takes
                            ' all 4.
                            If lineOrig("QUANT") + quantPorAfectar <= lineOrig("QTDORIG") Then
                                lineOrig("QUANT") += quantPorAfectar
                                quantPorAfectar = 0
                            Else
                                quantPorAfectar -= (lineOrig("QTDORIG") - lineOrig("QUANT"))
                                lineOrig("QUANT") = lineOrig("QTDORIG")
                            End If
                        Next
                    Next

                    'update das quantidades actualizadas
                    sel = tblOrigLns.Select("", "", DataViewRowState.ModifiedOriginal)

                    For Each lineOrig In sel
                        GcHlpDb.DocGcLinQuantUpd(lineOrig("TPDOCUM"), lineOrig("NNUMDOC"), lineOrig("SERIE"), lineOrig("ANO"), lineOrig("NUMLINHA"), lineOrig("QUANT"))
                    Next

                    tblOrigLns.AcceptChanges()
                End If
            End If

            ' This runs even when no quantities were restored, so the original's mark returns to 0
            ' after any cancel.
            GcHlpDb.DocGcCabConvertidoUpd(velvovoDoc.DocsOriginais(0).TipoDocumento, velvovoDoc.DocsOriginais(0).Numero, velvovoDoc.DocsOriginais(0).Serie, velvovoDoc.DocsOriginais(0).Ano, 0)

            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

            ' The file is found through ExternalId, which DocumentoParaImportar set to the list
            ' ID.
            d = DocToImportFindById(velvovoDoc.Header.ExternalId)
            If Not IsNothing(d) Then
                Dim aSplited As String() = Split(d("FileName"), (IO.Path.DirectorySeparatorChar))
                ' The target is the bare original name. If a file with that name already exists
                ' again, the exception is caught as Err.
                My.Computer.FileSystem.RenameFile(d("FileName") & "_PROC", aSplited(UBound(aSplited)))
            Else
                ret.Tipo = Result.EnumResultType.Err
                ret.Mensagem = String.Format(errDocIdInvalido, velvovoDoc.Header.ExternalId)
            End If

        Catch ex As Exception
            ret.Tipo = Result.EnumResultType.Err
            ret.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                ret.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try


        Return ret
    End Function

    ''' <summary>
    ''' Sets the database helper's connection fields, which are assigned on the GcHlpDb class
    ''' itself, then creates the system logger and initializes the API. It must precede every other
    ''' operation of the class.
    ''' </summary>
    Public Function ConnectionsOpen() As isiXGCOCore2017.Result Implements IDataProvider.ConnectionsOpen
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword

        ' The logger is created before the API starts, so SysLog works even when API
        ' initialization returns an error.
        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString(), "Caltavo Mat.Prima", "Sistema")

        Return ApiInicializar()
    End Function

    ''' <summary>
    ''' Needs mApiXGCO, which only exists after ConnectionsOpen has run.
    ''' </summary>
    Public Function ConnectionsClose() As isiXGCOCore2017.Result Implements IDataProvider.ConnectionsClose
        Return ApiFinalizar()
    End Function

    ''' <summary>
    ''' Needs mSysLog from ConnectionsOpen; before a connect this call fails.
    ''' </summary>
    Public Sub SysLog(texto As String, tipo As isiXGCOCore2017.Logger.LogEntryType) Implements IDataProvider.SysLog
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub

#Region "Funções privadas de preparação"

    ''' <summary>
    ''' Schema of the import list. ID is text because DocToImportFindById filters on it as a quoted
    ''' string.
    ''' </summary>
    Private Function BuildDocumentsList() As DataTable
        Dim tbl As New DataTable
        With tbl
            .Columns.Add("ID", GetType(String))
            .Columns.Add("FileName", GetType(String))
            .Columns.Add("Terminal", GetType(String))
            .Columns.Add("DataSync", GetType(String))
            .Columns.Add("Terceiro", GetType(String))
            .Columns.Add("TerceiroNome", GetType(String))
            .Columns.Add("DocOrTipo", GetType(String))
            .Columns.Add("DocOrSerie", GetType(String))
            .Columns.Add("DocOrNumero", GetType(String))
            .Columns.Add("DocOrAno", GetType(String))
            .Columns.Add("Estado", GetType(Integer))
        End With

        Return tbl

    End Function

#End Region

#Region "Funções customizadas"

    'validação  específica para os Caltavo
    Private Function CustFile_GetDocOriginal(sFilename As String) As IsiDocComKey
        ' The file name encodes the original's key at fixed positions after its first character: 3
        ' characters of type, 2 of series, 6 of number and 4 of year. For example, "_EMP01000123"
        ' followed by four year characters gives type EMP, series 01 and number 000123.
        Dim ret As New IsiDocComKey

        Try
            Dim a() As String = sFilename.Split(IO.Path.DirectorySeparatorChar)
            Dim nome As String = a(UBound(a))

            ' A name shorter than 16 characters makes Substring throw, and the Catch below reports
            ' that as Err.
            ret.TipoDocumento = nome.Substring(1, 3).ToUpper
            ret.Serie = nome.Substring(4, 2)
            ret.Numero = nome.Substring(6, 6)
            ret.Ano = nome.Substring(12, 4)
            ' Both branches give "T", so the direction is T for every file.
            ret.DirecaoMovimento = IIf(ret.TipoDocumento = "EMP", "T", "T")

        Catch ex As Exception

            ret.Tipo = Result.EnumResultType.Err
            ret.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                ret.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Reads the whole _PROC file, splits it on LF, strips CR, and splits each line on "|" into
    ''' barcode, our lot, their lot, roll, location and quantity. Lines are appended to Lns, the
    ''' caller's list.
    ''' </summary>
    Public Function CustFile_GetLines(sFileName As String, Lns As List(Of IsiDocComLine)) As isiXGCOCore2017.Result
        Dim ret As New Result()
        Dim line As IsiDocComLine = Nothing
        Dim reader As IO.StreamReader
        Dim content As String
        Dim lines As String()
        Dim fields As String()
        Dim artigo As DataTable = Nothing

        Try

            ' The content is read and the reader closed before parsing, so the file is not held
            ' open while the database is queried.
            reader = New IO.StreamReader(sFileName & "_PROC")
            content = reader.ReadToEnd
            reader.Close()
            reader.Dispose()

            lines = content.Split(vbLf)
            Dim Ln As Integer = 0
            For Each l As String In lines
                Ln += 1
                ' Ln counts every line, including the header and blank lines, so LinhaDeContagem
                ' matches the line number in the file. The first line is always skipped as a
                ' header.
                If Ln = 1 OrElse l.Length = 0 Then
                    Continue For
                End If
                ' A line with fewer than six fields throws on a missing index. The Catch then
                ' replaces all the messages gathered so far and stops parsing.
                fields = l.Replace(Convert.ToString(Chr(13)), "").Split("|")
                '0-Cod-2280301
                '1-N_Lote-USI_1510
                '2-V_Lote-    
                '3-Rolo-      1
                '4-Local-     2T-08-01
                '5-Quant-     144

                artigo = GcHlpDb.ArtigosByCodBarrasActivo(fields(0))
                ' The lookup is by barcode among active articles only, and column 0 of the first
                ' row found is taken as the article code.
                If artigo.Rows.Count > 0 Then 'Só importa se o artigo estiver ACTIVO
                    line = New IsiDocComLine
                    line.Artigo = artigo.Rows(0).Item(0)
                    line.NossoLote = fields(1)
                    line.VossoLote = fields(2)
                    line.CaltaVoRolo = fields(3)
                    line.CaltaVoLocal = fields(4)
                    line.Quantidade = fields(5)
                    ' Both quantities start equal. QuantidadeOriginal is the one that
                    ' post-processing and cancel consume and give back.
                    line.QuantidadeOriginal = fields(5)
                    line.LinhaDeContagem = Ln
                    Lns.Add(line)
                Else
                    ret.Tipo = Result.EnumResultType.Err
                    ' Unknown barcodes do not stop the loop, so every bad line is reported. The
                    ' first message has no leading new line.
                    ret.Mensagem &= IIf(ret.Mensagem.Length = 0, String.Format(errCodBarrasSemArtigo, fields(0), Ln), vbNewLine & String.Format(errCodBarrasSemArtigo, fields(0), Ln))
                End If
            Next

        Catch ex As Exception

            ret.Tipo = Result.EnumResultType.Err
            ret.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                ret.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Checks every imported line against the location table, article composition, the original's
    ''' lines and warehouse stock, gathering all errors into one message. Requires mDocOriginalLines
    ''' to be loaded and fills each line's Armazem and PrecoUnitario as it goes.
    ''' </summary>
    Private Function CustFile_ValidaLinhas(docimp As IsiDocComercial) As isiXGCOCore2017.Result
        Dim ret As New Result
        Dim localizacoes As DataTable = Nothing
        Dim rows() As DataRow

        Try

            'Localização é obrigática
            localizacoes = GcHlpDb.CaltavoLocalizacoesGet("", "")

            For Each lin As IsiDocComLine In docimp.Lines
                ' The location code is placed between quotes in the filter; a line whose location
                ' is not in the table is failed.
                rows = localizacoes.Select("LOCAL='" & lin.CaltaVoLocal & "' ")
                If rows.Count = 0 Then
                    ret.Tipo = Result.EnumResultType.Err
                    ret.Mensagem &= IIf(ret.Mensagem.Length = 0, String.Format(errLocalNaoExiste, lin.CaltaVoLocal, lin.LinhaDeContagem), vbNewLine & String.Format(errLocalNaoExiste, lin.CaltaVoLocal, lin.LinhaDeContagem))
                End If

                ' The destination location is checked only when the line has one.
                If Not IsNothing(lin.CaltaVoLocalDest) Then
                    rows = localizacoes.Select("LOCAL='" & lin.CaltaVoLocalDest & "' ")
                    If rows.Count = 0 Then
                        ret.Tipo = Result.EnumResultType.Err
                        ret.Mensagem &= IIf(ret.Mensagem.Length = 0, String.Format(errLocalDestinoNaoExiste, lin.CaltaVoLocalDest, lin.LinhaDeContagem), vbNewLine & String.Format(errLocalDestinoNaoExiste, lin.CaltaVoLocalDest, lin.LinhaDeContagem))
                    End If
                End If

                'Só artigos do tipo "Artigo simples"
                If GcHlpDb.ArtigoTemComposicao(lin.Artigo) Then
                    ' Articles that have a composition are rejected; only simple articles pass.
                    ret.Tipo = Result.EnumResultType.Err
                    ret.Mensagem &= IIf(ret.Mensagem.Length = 0, String.Format(errNaoComposto, lin.Artigo, lin.LinhaDeContagem), vbNewLine & String.Format(errNaoComposto, lin.Artigo, lin.LinhaDeContagem))
                End If

                'e esse artigo têm de existir no documento original
                rows = mDocOriginalLines.Select("ARTIGO='" & lin.Artigo & "'")
                If rows.Count = 0 Then
                    ret.Tipo = Result.EnumResultType.Err
                    ret.Mensagem &= IIf(ret.Mensagem.Length = 0, String.Format(errNoArtigo, lin.Artigo, lin.LinhaDeContagem), vbNewLine & String.Format(errNoArtigo, lin.Artigo, lin.LinhaDeContagem))
                Else
                    ' When the article appears on several original rows, the first row's warehouse
                    ' and price are used, including for the stock check below.
                    lin.Armazem = rows(0)("ARMAZEM")
                    lin.PrecoUnitario = rows(0)("PRUNIT")

                    'Que tenham quantidade nos movimentos genéricos
                    If Not GcHlpDb.ArtigoTemExistenciaSuficiente(lin.Artigo, lin.Quantidade, lin.Armazem) Then
                        ret.Tipo = Result.EnumResultType.Err
                        ret.Mensagem &= IIf(ret.Mensagem.Length = 0, String.Format(errNoStock, lin.Artigo, lin.LinhaDeContagem, lin.Armazem), vbNewLine & String.Format(errNoStock, lin.Artigo, lin.LinhaDeContagem, lin.Armazem))
                    End If
                End If
            Next

        Catch ex As Exception
            ret.Tipo = Result.EnumResultType.Err
            ret.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                ret.Mensagem += vbNewLine & ex.InnerException.Message
            End If
        End Try

        Return ret
    End Function

    'Determina o documento a importar tendo em conta o tipo/serie/sector, direccao e finaliza, do documento
    Private Function CustFile_Equivalencia(velvovoDoc As IsiDocComercial) As IsiDocComKeyPar
        ' Finds the equivalence set for the first original document: first an exact match on type,
        ' series, sector and direction, then the set with series 0 for that type, sector and
        ' direction. Returns Nothing when neither exists or when there is no original.
        Dim var As IsiDocComKeyPar = Nothing
        Dim strTipo As String = String.Empty
        ' Assigning Nothing to an Integer gives 0.
        Dim numSerie As Integer = Nothing
        Dim strSector As String = String.Empty
        Dim strDirMov As String = String.Empty

        If velvovoDoc.DocsOriginais.Count > 0 Then
            strTipo = velvovoDoc.DocsOriginais(0).TipoDocumento.ToUpper
            numSerie = velvovoDoc.DocsOriginais(0).Serie
            strSector = velvovoDoc.DocsOriginais(0).Sector.ToUpper
            strDirMov = velvovoDoc.DocsOriginais(0).DirecaoMovimento.ToUpper

            var = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = strTipo AndAlso x.Origem.Serie = numSerie AndAlso x.Origem.Sector = strSector AndAlso x.Origem.DirecaoMovimento = strDirMov)
            If IsNothing(var) Then
                ' Example: for EMP series 3, a set declared as EMP with a blank series (stored as
                ' 0) is found here if no set names series 3.
                var = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = strTipo AndAlso x.Origem.Serie = 0 AndAlso x.Origem.Sector = strSector AndAlso x.Origem.DirecaoMovimento = strDirMov)
            End If
        End If

        Return var
    End Function

    ''' <summary>
    ''' Parses a destination definition of five comma-separated fields: type, series, sector, finish
    ''' flag and print flag. For example, "TRF,,A,S,n" gives TRF, series 0, sector A, Finaliza True,
    ''' Imprime left default. Only the Destino half is filled.
    ''' </summary>
    Private Function CustFile_DocACriar(param As String) As IsiDocComKeyPar
        Dim var As IsiDocComKeyPar = Nothing
        Dim campos() As String = param.Split(",")

        ' Any other field count throws, which the caller turns into an Err result.
        If campos.Length <> 5 Then
            Throw (New Exception("Documento destino para Saída de Consumo, está mal definido."))
        End If

        var = New IsiDocComKeyPar
        var.Destino.TipoDocumento = campos(0).Trim
        ' A blank series becomes 0, the same rule as in the equivalence parser.
        var.Destino.Serie = IIf(campos(1).Trim = "", 0, campos(1).Trim)
        var.Destino.Sector = campos(2).Trim
        If campos(3).Trim.ToUpper = "S" Then
            var.Destino.Finaliza = True
        End If
        If campos(4).Trim.ToUpper = "S" Then
            var.Destino.Imprime = True
        End If

        Return var
    End Function

#End Region

    ''' <summary>
    ''' Returns the first row of the current list whose ID equals id, or Nothing. The id is placed
    ''' between quotes in a Select filter.
    ''' </summary>
    Private Function DocToImportFindById(id As String) As DataRow
        Dim dr As DataRow = Nothing
        Dim strFilter As String = "Id ='" & id & "'"
        Dim rows() As DataRow = mDocToImport.Select(strFilter)

        ' The loop body runs at most once and takes element 0; an empty result skips it and leaves
        ' Nothing.
        For i As Integer = 0 To rows.GetUpperBound(0) Step 1
            dr = rows(i)
            Exit For
        Next

        Return dr

    End Function

#Region "Inicializacao e Finalizacao do Motor da API"

    ''' <summary>
    ''' Reuses the existing API object on a reconnect but calls Inicializar each time, returning its
    ''' result unchanged.
    ''' </summary>
    Private Function ApiInicializar() As isiXGCOCore2017.Result
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi
        End If
        Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
    End Function
    ''' <summary>
    ''' The returned Result is always a new one, whatever Terminar did. Terminar fails on a Nothing
    ''' API, which is the case if no connect ran first.
    ''' </summary>
    Private Function ApiFinalizar() As isiXGCOCore2017.Result
        Dim ret As New isiXGCOCore2017.Result
        mApiXGCO.Terminar()
        Return ret
    End Function

#End Region


End Class
