' Imports delimited text files from a folder as commercial documents in the XGCO system, each one
' drawn against an original document whose key is encoded in the file name, and acts as an
' IDataProvider whose steps share state through fields. The setters store the connection, XGCO and
' equivalence settings, and ConnectionsOpen then opens the database helper, the logger and the API
' session. For each file the code needs this order: DocumentosParaImportar lists it,
' DocumentoEmProcessamento renames it to _PROC, DocumentoParaImportar loads the original and reads
' the A, T and P records, DocumentoPreProcessar validates the lines against the original, and
' DocumentoImportar inserts the new document. DocumentoPosProcessar then consumes the imported
' quantities on the original and books location movements, or DocumentoCancelarProcessamento
' deletes the document and restores the file name, and DocumentoProcessado renames the file to
' _BAK.
Imports System.IO
Imports elveVo.BaseXGCOApi
Imports elveVo
Imports isiXGCOCore2017


Public Class DTQuavivoVendas
   Implements IDataProvider
   Dim mBook As String
   Dim mDataSource As String
   Dim mInitialCatalog As String
   Dim mUser As String
   Dim mPassword As String
   Dim mBDServer As String
   Dim mBDDataBase As String
   Dim mBDUser As String
   Dim mBDPassword As String
   Dim mXGCOPercWin As String
   Dim mXGCOPercLog As String
   Dim mXGCOEmpresa As String
   Dim mXGCOLogin As String
   Dim mXGCOPassword As String
   Dim mXGCOLoginAlt As String
   Dim mXGCOPasswordAlt As String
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
   ''' The XGCO API session that ApiInicializar creates or reuses; DocumentoComercial instances are
   ''' built on it, so ConnectionsOpen must run before any document is loaded.
   ''' </summary>
   Dim mApiXGCO As BaseXGCOApi
   ''' <summary>
   ''' Rebuilt on every read of DocumentosParaImportar, and DocToImportFindById searches it, so an
   ''' id is only meaningful against the latest listing.
   ''' </summary>
   Dim mDocToImport As DataTable
   ''' <summary>
   ''' Parsed document equivalences, replaced as a whole each time DocumentosEquivalencias is set;
   ''' CustFile_LoadToIsiDoc takes the destination type, series and sector from it.
   ''' </summary>
   Dim mDocsEquival As New List(Of IsiDocComKeyPar)
   ''' <summary>
   ''' Created for each document in DocumentoParaImportar and reused by DocumentoImportar,
   ''' DocumentoPosProcessar and DocumentoCancelarProcessamento, which therefore act on whichever
   ''' document was loaded last.
   ''' </summary>
   Dim mDocCom As DocumentoComercial = Nothing
   ''' <summary>
   ''' Late-bound original document returned by mDocCom.Load; its Cab members feed the new header,
   ''' and it is handed back to Release when the document finishes or is cancelled.
   ''' </summary>
   Dim mDocOriginal As Object
   ''' <summary>
   ''' The original's lines as read in DocumentoPreProcessar; CustFile_ValidaLinhas takes the
   ''' warehouse and price from them, and DocumentoImportar passes them to InsertFromIsiDoc.
   ''' </summary>
   Dim mDocOriginalLines As DataTable
   Dim mDocOriginalCpLiv As DataTable
   ''' <summary>
   ''' Set only after the original's reduced quantities are written in DocumentoPosProcessar; it
   ''' gates the check that marks the original converted.
   ''' </summary>
   Dim mAlterouLinhasOriginal As Boolean = False
   ''' <summary>
   ''' Created in ConnectionsOpen, so SysLog works only after that call; before it the field is
   ''' Nothing.
   ''' </summary>
   Dim mSysLog As Logger = Nothing

   ''' <summary>The type of the A record's third party: a customer. DTQuavivoCompras makes it a supplier.</summary>
   Protected Overridable ReadOnly Property TipoTerceiro As Integer
      Get
         Return IsiDocComHeader.EnumTipoTerceiro.Cliente
      End Get
   End Property

   ''' <summary>The movement of the documents, which their equivalences name: a sale, "S".</summary>
   Protected Overridable ReadOnly Property TipoMovimento As String
      Get
         Return "S"
      End Get
   End Property

   ''' <summary>The third parties of the A record's type that the filter selects.</summary>
   Private Function TerceirosGenericQuery(filtro As String) As DataTable
      ' Third-party lookups go through this, and creation passes the same choice as a flag, so a
      ' subclass that overrides TipoTerceiro with supplier works against the supplier table
      ' instead.
      If TipoTerceiro = IsiDocComHeader.EnumTipoTerceiro.Fornecedor Then Return GcHlpDb.FornecedoresGenericQuery(filtro, "", GcHlpDb.Atributos.Nenhum)
      Return GcHlpDb.ClientesGenericQuery(filtro, "", GcHlpDb.Atributos.Nenhum)
   End Function

#Region "Propriedades"

   ''' <summary>
   ''' Message templates filled by String.Format at the call site; errNoQntSuficiente takes the
   ''' imported quantity, the article, the quantity found, then the original's type, number, series
   ''' and year.
   ''' </summary>
   Private Const errCodBarrasSemArtigo As String = "Código de Barras < {0] > sem artigo associado. Na linha {1} do ficheiro de Contagens"
   Private Const errLocalNaoExiste As String = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
   Private Const errLocalDestinoNaoExiste As String = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
   Private Const errNaoComposto As String = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
   Private Const errDocIdInvalido As String = "Não existe documento com o Identificador < {0} >."
   Private Const errDocOrigId As String = "Surgiram problemas ao extrair identificação do documento original."
   Private Const errNoValidLines As String = "Ficheiro de leituras < {0} > sem linhas válidas."
   Private Const errNoStock As String = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
   Private Const errNoQntSuficiente As String = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
   Private Const errNoArtigo As String = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
   Private Const errNoEqvParaDoc As String = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

#End Region


   ''' <summary>
   ''' Each setter stores its value in the matching field for later steps. Of the extra parameters,
   ''' the shown code reads 01 as the base article code, 02 as the base third-party code and 03 as
   ''' the warehouse first put on each line.
   ''' </summary>
   Public Property ExtraParam01() As String Implements IDataProvider.ExtraParam01
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mExtraParam01 = Value
      End Set
   End Property

   Public Property ExtraParam02() As String Implements IDataProvider.ExtraParam02
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mExtraParam02 = Value
      End Set
   End Property

   Public Property ExtraParam03() As String Implements IDataProvider.ExtraParam03
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mExtraParam03 = Value
      End Set
   End Property

   Public Property ExtraParam04() As String Implements IDataProvider.ExtraParam04
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mExtraParam04 = Value
      End Set
   End Property

   Public Property ExtraParam05() As String Implements IDataProvider.ExtraParam05
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mExtraParam05 = Value
      End Set
   End Property

   Public Property ExtraParam06() As String Implements IDataProvider.ExtraParam06
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mExtraParam06 = Value
      End Set
   End Property

   Public Property ExtraParam07() As String Implements IDataProvider.ExtraParam07
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mExtraParam07 = Value
      End Set
   End Property

   Public Property ExtraParam08() As String Implements IDataProvider.ExtraParam08
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mExtraParam08 = Value
      End Set
   End Property

   Public Property ExtraParam09() As String Implements IDataProvider.ExtraParam09
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mExtraParam09 = Value
      End Set
   End Property

   Public Property ExtraParam10() As String Implements IDataProvider.ExtraParam10
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mExtraParam10 = Value
      End Set
   End Property

   Public Property ExtraParam11() As String Implements IDataProvider.ExtraParam11
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mExtraParam11 = Value
      End Set
   End Property

   Public Property Book() As String Implements IDataProvider.Book
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mBook = Value
      End Set
   End Property

   ''' <summary>
   ''' Holds the folder whose top level DocumentosParaImportar scans for files.
   ''' </summary>
   Public Property DataSource() As String Implements IDataProvider.DataSource
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mDataSource = Value
      End Set
   End Property

   Public ReadOnly Property DocumentosParaImportar() As DataTable Implements IDataProvider.DocumentosParaImportar
      Get
         ' Seq counts every file GetFiles returns, including skipped ones, so IDs can have gaps:
         ' for a.txt, b.log and c.txt the IDs are "1" and "3".
         Dim Seq As Integer
         Seq = 0
         mDocToImport = BuildDocumentsList()
         ' The third argument is the wildcard pattern held in InitialCatalog; subfolders are not
         ' searched.
         For Each FoundFile As String In My.Computer.FileSystem.GetFiles(Me.mDataSource, FileIO.SearchOption.SearchTopLevelOnly, Me.mInitialCatalog)
            Seq += 1
            ' Only names ending in TXT, in any case, are listed; a file renamed to ..._PROC or
            ' ..._BAK ends in ROC or BAK and so drops out of later listings.
            If UCase(Right(FoundFile, 3)) = "TXT" Then
               ' Only ID and FileName are filled; the other columns from BuildDocumentsList stay
               ' empty.
               mDocToImport.Rows.Add(Seq.ToString, FoundFile)
            End If
         Next
         Return mDocToImport
      End Get
   End Property

   Public ReadOnly Property DocumentosTodos() As DataTable Implements IDataProvider.DocumentosTodos
      Get
         Throw New NotImplementedException()
      End Get
   End Property

   ''' <summary>
   ''' Holds the wildcard pattern, such as *.txt, that DocumentosParaImportar passes to GetFiles.
   ''' </summary>
   Public Property InitialCatalog() As String Implements IDataProvider.InitialCatalog
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mInitialCatalog = Value
      End Set
   End Property

   Public Property Password() As String Implements IDataProvider.Password
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mPassword = Value
      End Set
   End Property

   Public Property User() As String Implements IDataProvider.User
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mUser = Value
      End Set
   End Property

   ''' <summary>
   ''' The XGCO settings are passed unchanged to mApiXGCO.Inicializar in ApiInicializar.
   ''' </summary>
   Public Property XGCOPercWin() As String Implements IDataProvider.XGCOPercWin
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mXGCOPercWin = Value
      End Set
   End Property

   Public Property XGCOPercLog() As String Implements IDataProvider.XGCOPercLog
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mXGCOPercLog = Value
      End Set
   End Property

   Public Property XGCOEmpresa() As String Implements IDataProvider.XGCOEmpresa
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mXGCOEmpresa = Value
      End Set
   End Property

   Public Property XGCOLogin() As String Implements IDataProvider.XGCOLogin
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mXGCOLogin = Value
      End Set
   End Property

   Public Property XGCOPassword() As String Implements IDataProvider.XGCOPassword
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mXGCOPassword = Value
      End Set
   End Property

   Public Property XGCOLoginAlt() As String Implements IDataProvider.XGCOLoginAlt
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mXGCOLoginAlt = Value
      End Set
   End Property

   Public Property XGCOPasswordAlt() As String Implements IDataProvider.XGCOPasswordAlt
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mXGCOPasswordAlt = Value
      End Set
   End Property

   ''' <summary>
   ''' The BD settings are copied into GcHlpDb in ConnectionsOpen and serve its database calls and
   ''' the logger's connection string.
   ''' </summary>
   Public Property BDServer() As String Implements IDataProvider.BDServer
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mBDServer = Value
      End Set
   End Property

   Public Property BDDataBase() As String Implements IDataProvider.BDDataBase
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mBDDataBase = Value
      End Set
   End Property

   Public Property BDUser() As String Implements IDataProvider.BDUser
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mBDUser = Value
      End Set
   End Property

   Public Property BDPassword() As String Implements IDataProvider.BDPassword
      Get
         Throw New NotImplementedException()
      End Get
      Set(ByVal Value As String)
         mBDPassword = Value
      End Set
   End Property

   Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
      Get
         Throw New NotImplementedException()
      End Get
      Set(value As String())
         Dim conj As String()
         Dim sconj As String()
         Dim y As Integer = 0
         Dim nexo As IsiDocComKeyPar = Nothing

         ' Clearing first makes each assignment replace the whole set rather than add to it.
         mDocsEquival.Clear()
         conj = value
         ' Each entry is "origin;destination": four comma fields for the origin (type, series,
         ' sector, direction) and six for the destination (type, series, sector, then S flags for
         ' finalise, print and accounting). For "ENC,1,A,S;GTR,,B,S,N,S" the origin is ENC series
         ' 1 sector A direction S, and the destination is GTR series 0 sector B, finalising and
         ' generating accounting but not printing.
         For y = 0 To conj.Length - 1
            ' Empty entries are skipped, but they still take an index, so the error messages give
            ' the zero-based position y in the whole array.
            If conj(y) <> "" Then
               sconj = conj(y).Split(";")
               If sconj.Length <> 2 Then
                  Throw New Exception("Conjunto " & y.ToString & " de equivalência de documentos está mal definido.")
               End If

               Dim origoval() As String = sconj(0).Split(",")
               Dim destoval() As String = sconj(1).Split(",")

               If origoval.Length <> 4 Then
                  Throw New Exception("Documento origem do Conjunto " & y.ToString & " de equivalência de documentos está mal definido.")
               End If
               If destoval.Length <> 6 Then
                  Throw New Exception("Documento destino do Conjunto " & y.ToString & " de equivalência de documentos está mal definido.")
               End If

               nexo = New IsiDocComKeyPar
               nexo.Origem.TipoDocumento = origoval(0).Trim.ToUpper
               ' A blank series becomes 0, which CustFile_Equivalencia treats as the entry that
               ' serves any series.
               nexo.Origem.Serie = IIf(origoval(1).Trim = "", 0, origoval(1).Trim)
               nexo.Origem.Sector = origoval(2).Trim.ToUpper
               ' CustFile_LoadToIsiDoc compares this direction with TipoMovimento, so an origin
               ' meant for this class needs "S".
               nexo.Origem.DirecaoMovimento = origoval(3).ToUpper.Trim
               nexo.Destino.TipoDocumento = destoval(0).Trim.ToUpper
               nexo.Destino.Serie = IIf(destoval(1).Trim = "", 0, destoval(1).Trim)
               nexo.Destino.Sector = destoval(2).Trim.ToUpper
               ' Only "S", in any case, sets a flag; any other text leaves the IsiDocComKeyPar
               ' default.
               If destoval(3).Trim.ToUpper = "S" Then
                  nexo.Destino.Finaliza = True
               End If
               If destoval(4).Trim.ToUpper = "S" Then
                  nexo.Destino.Imprime = True
               End If
               If destoval(5).Trim.ToUpper = "S" Then
                  nexo.Destino.GeraMovContabilisticos = True
               End If

               mDocsEquival.Add(nexo)
            End If
         Next
      End Set
   End Property

   Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Dim row As DataRow = Nothing
      Dim flnamesplit As String()

      ' Each document starts anew, so only its own change to the order marks the order converted.
      mAlterouLinhasOriginal = False

      Try
         ' The row comes from the latest DocumentosParaImportar listing; an id from an older
         ' listing may name a different file or none.
         row = DocToImportFindById(id)
         If Not IsNothing(row) Then
            ' RenameFile takes only a new name, not a path, so the last path segment is taken and
            ' "_PROC" appended: folder\x.txt becomes folder\x.txt_PROC.
            flnamesplit = Split(row(1), IO.Path.DirectorySeparatorChar)
            ' CustFile_LoadToIsiDoc reads the file under this new name, so this must run before
            ' DocumentoParaImportar.
            My.Computer.FileSystem.RenameFile(row("FileName"), flnamesplit(UBound(flnamesplit)) & "_PROC")
         Else
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = String.Format(errDocIdInvalido, id)
         End If

      Catch ex As Exception
         res.Tipo = Result.EnumResultType.Erro
         res.Mensagem = ex.Message
         If Not IsNothing(ex.InnerException) Then
            res.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try

      Return res
   End Function

#Region "Importação"

   Function DocumentoParaImportar(id As String) As IsiDocComercial Implements IDataProvider.DocumentoParaImportar
      Dim isiDoc As New IsiDocComercial
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Dim drow As DataRow = Nothing

      Try
         drow = DocToImportFindById(id)
         If IsNothing(drow) Then
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = String.Format(errDocIdInvalido, id)
         End If
         ' ExternalId is set even for an unknown id, so DocumentoCancelarProcessamento can still
         ' look the row up and report the id.
         isiDoc.Header.ExternalId = id
         If res.Tipo = Result.EnumResultType.Sucesso Then
            ' The original's type, series, number and year come from fixed positions in the file
            ' name; see CustFile_GetDocOriginal.
            Dim docOrig As IsiDocComKey = CustFile_GetDocOriginal(drow("FileName"))
            If docOrig.Tipo = Result.EnumResultType.Sucesso Then
               isiDoc.DocsOriginais.Add(docOrig)
               ' The order is loaded before CustFile_LoadToIsiDoc copies its header values, and stays
               ' loaded until DocumentoPosProcessar or DocumentoCancelarProcessamento releases it.
               mDocCom = New DocumentoComercial(mApiXGCO)
               mDocOriginal = mDocCom.Load(docOrig.TipoDocumento, docOrig.Numero, docOrig.Serie, docOrig.Ano, res)
            Else
               res.Tipo = Result.EnumResultType.Erro
               res.Mensagem = errDocOrigId & vbCrLf & docOrig.Mensagem
            End If
         End If

         ' The file is read only once the original's key was parsed and its load left res as
         ' success.
         If res.Tipo = Result.EnumResultType.Sucesso Then
            res = Me.CustFile_LoadToIsiDoc(drow("Filename"), isiDoc)
         End If
         If res.Tipo = Result.EnumResultType.Sucesso Then
            ' A file whose header reads cleanly but that holds no usable P record is rejected
            ' here.
            If isiDoc.Lines.Count = 0 Then
               res.Tipo = Result.EnumResultType.Erro
               res.Mensagem = String.Format(errNoValidLines, drow("FileName"))
            End If
         End If

      Catch ex As Exception
         res.Tipo = Result.EnumResultType.Erro
         res.Mensagem = ex.Message
         If Not IsNothing(ex.InnerException) Then
            res.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try

      ' The outcome returns in isiDoc.Res rather than as an exception; every failure above ends up
      ' here.
      isiDoc.Res.Tipo = res.Tipo
      isiDoc.Res.Mensagem = res.Mensagem
      isiDoc.Res.Erro = res.Erro

      Return isiDoc
   End Function

   Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Dim drow As DataRow = Nothing
      Dim flnamesplit As String()

      ' Unlike the other steps this one has no Try, so a failed rename reaches the caller as an
      ' exception; an unknown id returns success without renaming anything.
      drow = DocToImportFindById(id)
      If Not IsNothing(drow) Then
         flnamesplit = Split(drow(1), IO.Path.DirectorySeparatorChar)
         ' The ..._PROC file from DocumentoEmProcessamento becomes ..._BAK, for example x.txt_PROC
         ' to x.txt_BAK, which keeps it out of later listings.
         My.Computer.FileSystem.RenameFile(drow(1) & "_PROC", flnamesplit(UBound(flnamesplit)) & "_BAK")
      End If
      Return res
   End Function

   Sub DocumentoPreProcessar(doc As IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Try
         ' A Nothing document is ignored and gets no result.
         If Not IsNothing(doc) Then
            If doc.DocsOriginais.Count > 0 Then
               ' Only the first listed original document is used, as DocumentoParaImportar loaded it.
               If res.Tipo = Result.EnumResultType.Sucesso Then
                  ' The date is copied from the document DocumentoParaImportar loaded; if no load
                  ' happened, mDocOriginal is Nothing, the late-bound call throws, and the Catch
                  ' below reports it.
                  doc.DocsOriginais(0).Data = mDocOriginal.cab.data
                  ' Read here so validation sees the original's current lines; DocumentoImportar
                  ' reuses this same table.
                  mDocOriginalLines = GcHlpDb.DocGcLinGenericGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)
                  If res.Tipo = Result.EnumResultType.Sucesso Then
                     ' CustFile_ValidaLinhas also overwrites each line's warehouse and unit price
                     ' from the original, so it must run before DocumentoImportar.
                     res = CustFile_ValidaLinhas(doc)
                     doc.Res.Tipo = res.Tipo
                     doc.Res.Mensagem = res.Mensagem
                  End If
               Else
                  doc.Res.Tipo = Result.EnumResultType.Erro
                  doc.Res.Mensagem = res.Mensagem
               End If
               mDocOriginalCpLiv = GcHlpDb.DocGcCabCpLivresGet(doc.DocsOriginais(0).TipoDocumento, doc.DocsOriginais(0).Numero, doc.DocsOriginais(0).Serie, doc.DocsOriginais(0).Ano)
            Else
               doc.Res.Tipo = Result.EnumResultType.Erro
               doc.Res.Mensagem = "Não existe documento original definido."
            End If
         End If
      Catch ex As Exception
         doc.Res.Tipo = Result.EnumResultType.Erro
         doc.Res.Mensagem = ex.Message
         If Not IsNothing(ex.InnerException) Then
            doc.Res.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try
   End Sub

   Sub DocumentoImportar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoImportar
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Try
         ' The third party and the destination stay as CustFile_LoadToIsiDoc took them from the
         ' file's A record and from the equivalence of its T record's type.
         With isiDoc.Header
            ' These assignments replace values CustFile_LoadToIsiDoc copied from the original,
            ' such as its load date, price type, currency and VAT-included flag, and set the
            ' movement type to "T".
            .TipoMovimento = "T"
            ' Dates are kept as dd-MM-yyyy text, the same form used throughout this class.
            .Data = Format(Now(), "dd-MM-yyyy")
            .TipoPreco = 6
            .Moeda = "EUR"
            .IVAIncluido = 0
            .DataCarga = Format(Now(), "dd-MM-yyyy")
            .DataDescarga = Format(Now(), "dd-MM-yyyy")
            .Origem = NextOrigemDocumento.OrigemInternaVenda
         End With
         For Each lin As IsiDocComLine In isiDoc.Lines
            lin.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
            lin.UseDefaultDesconto = True
            lin.UseDefaultDescricao = True
            ' The unit price is kept off the default so the price CustFile_ValidaLinhas took from
            ' the original's line is the one inserted; the other values fall back to defaults.
            lin.UseDefaultPrecoUnitario = False
            lin.UseDefaultTaxaIva = True
            lin.UseDefaultUnidade = True
         Next
         ' mDocCom is created in DocumentoParaImportar, so this fails with an exception when no
         ' original document was loaded there.
         res = mDocCom.InsertFromIsiDoc(isiDoc, mDocOriginalLines)
      Catch e As Exception
         res.Tipo = Result.EnumResultType.Erro
         res.Mensagem = "DTCaltavoEncMatPrima::DocumentoImportar Erro: " & e.Message
         If Not IsNothing(e.InnerException) Then
            res.Mensagem &= vbCrLf & e.InnerException.Message
         End If
      End Try
      isiDoc.Res.Tipo = res.Tipo
      isiDoc.Res.Mensagem = res.Mensagem
   End Sub

   Public Sub DocumentoPosProcessar(isiDoc As IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Dim dtGcLin As DataTable = Nothing
      Dim drow As DataRow = Nothing

      Try
         ' The original's lines are read again rather than reusing mDocOriginalLines, and the row
         ' states of this fresh table are what later select the rows to write back.
         dtGcLin = GcHlpDb.DocGcLinGenericGet(isiDoc.DocsOriginais(0).TipoDocumento, isiDoc.DocsOriginais(0).Numero, isiDoc.DocsOriginais(0).Serie, isiDoc.DocsOriginais(0).Ano)
         If Not IsNothing(dtGcLin) Then
            Dim dlist() As DataRow

            For Each lisi As IsiDocComLine In isiDoc.Lines
               Dim quantimp As Double
               quantimp = lisi.QuantidadeOriginal
               ' Quotes in the article code are doubled so the code fits inside the filter's
               ' quoted literal.
               dlist = dtGcLin.Select("ARTIGO='" & Replace(lisi.Artigo, "'", "''") & "' ")
               ' Matching rows are consumed in table order. For an import of 6 against rows of 4
               ' and 10, the first row drops to 0, quantimp falls to 2, the second row drops to 8
               ' and quantimp ends at 0.
               For Each drow In dlist
                  If quantimp > 0 Then
                     ' Rows already at zero or below are skipped and keep their value.
                     If drow("QUANT") > 0 Then
                        If drow("QUANT") < quantimp Then
                           quantimp -= drow("QUANT")
                           drow("QUANT") = 0
                        Else
                           If drow("QUANT") = quantimp Then
                              quantimp = 0
                              drow("QUANT") = 0
                           Else
                              If drow("QUANT") > quantimp Then
                                 drow("QUANT") = drow("QUANT") - quantimp
                                 quantimp = 0
                              End If
                           End If
                        End If
                     End If
                  Else
                     Exit For
                  End If
               Next
               ' Quantity is left over only when the original has less open quantity than was
               ' imported. qntdisp is what the loop above took. With rows of 5 and 10 and an
               ' import of 20 it reports 15.
               If quantimp > 0 Then
                  Dim qntdisp As Double = lisi.QuantidadeOriginal - quantimp
                  res.Tipo = Result.EnumResultType.Erro
                  ' Each short line overwrites the message, so with several only the last one is
                  ' reported, and no quantity is written to the database.
                  res.Mensagem = String.Format(errNoQntSuficiente, lisi.QuantidadeOriginal, lisi.Artigo, qntdisp, isiDoc.DocsOriginais(0).TipoDocumento, isiDoc.DocsOriginais(0).Numero, isiDoc.DocsOriginais(0).Serie, isiDoc.DocsOriginais(0).Ano)
               End If
            Next
            If res.Tipo = Result.EnumResultType.Sucesso Then
               ' The filter picks only the rows changed above; indexing a row still reads its
               ' current QUANT, so the reduced quantity is what gets written.
               dlist = dtGcLin.Select("", "", DataViewRowState.ModifiedOriginal)
               For Each drow In dlist
                  GcHlpDb.DocGcLinQuantUpd(drow("TPDOCUM"), drow("NNUMDOC"), drow("SERIE"), drow("ANO"), drow("NUMLINHA"), drow("QUANT"))
               Next
               ' Accepting after the writes clears the row states, so the same changes are not
               ' picked up again.
               dtGcLin.AcceptChanges()
               mAlterouLinhasOriginal = True
            End If
         End If

         ' The original is marked converted only when none of its lines has a positive QUANT left;
         ' -1 is the value written for that.
         If mAlterouLinhasOriginal Then
            Dim allfinished As Boolean = True
            For Each drow In dtGcLin.Rows
               If drow("QUANT") > 0 Then
                  allfinished = False
                  Exit For
               End If
            Next
            If allfinished Then
               GcHlpDb.DocGcCabConvertidoUpd(isiDoc.DocsOriginais(0).TipoDocumento, isiDoc.DocsOriginais(0).Numero, isiDoc.DocsOriginais(0).Serie, isiDoc.DocsOriginais(0).Ano, -1)
            End If
         End If

         ' The original is released here whether or not its quantities were written.
         If Not IsNothing(mDocOriginal) Then
            mDocCom.Release(mDocOriginal)
         End If

         ' Location stock and movements are booked only when every line was covered; by then the
         ' original's quantities are already written.
         If res.Tipo = Result.EnumResultType.Sucesso Then
            '-----------------------------
            '--- Transferencia de Local
            '-----------------------------
            For Each lin As IsiDocComLine In isiDoc.Lines
               ' Each line removes its full QuantidadeOriginal from the location, lot and roll,
               ' and records a movement with the same negative quantity under the new document's
               ' key and line number.
               GcHlpDb.CaltaVoLocalExistQuantUpd(lin.Artigo, lin.NossoLote, lin.VossoLote, lin.CaltaVoLocal, lin.CaltaVoRolo, lin.Armazem, -lin.QuantidadeOriginal)
               GcHlpDb.CaltaVoLocalMovimIns(isiDoc.Header.TipoDocumento, isiDoc.Header.NossoNoDocumento, isiDoc.Header.Serie, isiDoc.Header.Ano, lin.NumeroDaLinhaIns, lin.Artigo, lin.NossoLote, lin.VossoLote, lin.CaltaVoLocal, lin.CaltaVoRolo, -lin.QuantidadeOriginal)
            Next
         Else
            isiDoc.Res.Tipo = Result.EnumResultType.Erro
            isiDoc.Res.Mensagem = res.Mensagem
         End If

      Catch ex As Exception
         isiDoc.Res.Tipo = Result.EnumResultType.Erro
         isiDoc.Res.Mensagem = ex.Message
         If Not IsNothing(ex.InnerException) Then
            isiDoc.Res.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try
   End Sub

   Public Function DocumentoCancelarProcessamento(isiDoc As IsiDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Dim row As DataRow = Nothing
      Dim filesplit As String()

      Try
         ' CustFile_LoadToIsiDoc starts the number at 0, so only a non-zero number is treated as
         ' an inserted document and deleted.
         If isiDoc.Header.NossoNoDocumento <> 0 Then
            With isiDoc.Header
               res = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
            End With
         End If
         ' A failed Delete leaves its error in res while the release and rename still run.
         If Not IsNothing(mDocOriginal) Then
            mDocCom.Release(mDocOriginal)
         End If

         ' The file is renamed from ..._PROC back to its own name, so it ends in TXT again and the
         ' next listing offers it once more.
         row = DocToImportFindById(isiDoc.Header.ExternalId)
         If Not IsNothing(row) Then
            filesplit = Split(row("FileName"), IO.Path.DirectorySeparatorChar)
            My.Computer.FileSystem.RenameFile(row("FileName") & "_PROC", filesplit(UBound(filesplit)))
         Else
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = String.Format(errDocIdInvalido, isiDoc.Header.ExternalId)
         End If
      Catch ex As Exception
         res.Tipo = Result.EnumResultType.Erro
         res.Mensagem = ex.Message
         If Not IsNothing(ex.InnerException) Then
            res.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try

      Return res
   End Function

#End Region

#Region "Connections"

   Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
      ' The settings are assigned on GcHlpDb itself, so every later GcHlpDb call made by this
      ' class uses this database.
      GcHlpDb.mDbServer = mBDServer
      GcHlpDb.mDbDataBase = mBDDataBase
      GcHlpDb.mDbUserId = mBDUser
      GcHlpDb.mDbPassword = mBDPassword
      ' The logger writes to the database named by these same settings.
      mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString(), "Quavivo Vendas", "Sistema")
      ' The API session is opened last and its result is what the caller gets; the database
      ' settings stay assigned even if it fails.
      Return ApiInicializar()
   End Function

   Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
      Return ApiFinalizar()
   End Function

#End Region

#Region "private"

   Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
      ' Writes through the logger built in ConnectionsOpen, always passing True as the third
      ' argument.
      mSysLog.WriteEntry(texto, tipo, True)
   End Sub

#Region "Funções Específicas Instalação"

   Public Function CustFile_LoadToIsiDoc(sFileName As String, resdoc As IsiDocComercial) As Result
      '------------------------------------------------------------------------------------
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Dim sLinhasFile As String = ""
      Dim tLinhas() As String = New String() {}
      Dim tCabFields() As String
      Dim tCpLivresFields() As String
      Dim tMoradaDoc() As String
      Dim tFinalizaDoc() As String
      Dim tLinhasDoc() As String = New String() {}
      Dim lin As IsiDocComLine = Nothing
      Dim tLinFields() As String = New String() {}

      Try
         ' The file is read under its _PROC name, the one DocumentoEmProcessamento gave it.
         Dim objReader As New System.IO.StreamReader(sFileName & "_PROC")
         sLinhasFile = objReader.ReadToEnd()
         objReader.Close()
         objReader.Dispose()
         ' Splitting on LF alone leaves a CR at the end of CRLF lines; CustFile_GetLinesTipo
         ' removes it.
         tLinhas = sLinhasFile.Split(vbLf)

      Catch ex As Exception
         res.Tipo = Result.EnumResultType.Erro
         res.Mensagem = "Erro na leitura do ficheiro " + sFileName + vbCrLf
         res.Mensagem &= ex.Message
         If Not IsNothing(ex.InnerException) Then
            res.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try

      If res.Tipo = Result.EnumResultType.Sucesso Then
         Try
            tCabFields = New String() {}
            ' The first A record gives the third party: field 9 its code, 14 its tax number, and
            ' the fields CustFile_CriarCliente copies. With no A record the empty result makes (0)
            ' throw, which the Catch reports as a header error.
            tCabFields = CustFile_GetLinesTipo(tLinhas, "A", 1)(0).Split("^")

            ' Not_Implemented means the third party is missing or its code and tax number do not
            ' both match; in either case creation is attempted.
            res = CustFile_ClienteExists(tCabFields(9), tCabFields(14))
            If res.Tipo = Result.EnumResultType.Not_Implemented Then
               res = CustFile_CriarCliente(tCabFields)
            End If

            tCpLivresFields = New String() {}
            If res.Tipo = Result.EnumResultType.Sucesso Then
               ' The first T record carries in field 1 the document type matched against each
               ' equivalence's origin below.
               tMoradaDoc = CustFile_GetLinesTipo(tLinhas, "T", 1)
               If tMoradaDoc.Length >= 0 Then
                  tCpLivresFields = tMoradaDoc(0).Split("^")
               End If
               tLinhasDoc = CustFile_GetLinesTipo(tLinhas, "L", 1)
               tLinhasDoc = CustFile_GetLinesTipo(tLinhas, "F", 1)
               tFinalizaDoc = CustFile_GetLinesTipo(tLinhas, "E", 1)
            End If

            Dim movtoequival As String = TipoMovimento

            ' A T record whose field 1 is ENC matches an equivalence with origin type ENC and
            ' direction S when TipoMovimento is "S"; the comparison is exact and case-sensitive,
            ' and the first such entry wins.
            Dim eq As IsiDocComKeyPar = Me.mDocsEquival.Find(Function(x) (x.Origem.TipoDocumento = tCpLivresFields(1) AndAlso x.Origem.DirecaoMovimento = movtoequival))
            If IsNothing(eq) Then
               res.Tipo = Result.EnumResultType.Erro
               res.Mensagem = String.Format(errNoEqvParaDoc, resdoc.Header.ExternalId)
            Else
               With resdoc.Header

                  .TipoMovimento = Me.TipoMovimento
                  .TipoTerceiro = Me.TipoTerceiro
                  ' The third party is the A record's code as read from the file, not a code found
                  ' in the database.
                  .Terceiro = tCabFields(9)
                  .TipoDocumento = eq.Destino.TipoDocumento
                  .Serie = eq.Destino.Serie
                  .Sector = eq.Destino.Sector
                  .Finaliza = eq.Destino.Finaliza
                  .Data = Now.ToString("dd-MM-yyyy")
                  .Origem = NextOrigemDocumento.OrigemInternaVenda
                  ' Zero marks the document as not yet inserted; DocumentoCancelarProcessamento
                  ' relies on this.
                  .NossoNoDocumento = 0

                  ' The header is filled from the original document, which DocumentoParaImportar
                  ' loaded before this; without one listed, from the third party's record below.
                  If resdoc.DocsOriginais.Count > 0 Then
                     If Not IsNothing(mDocOriginal) Then
                        .CodigoPostalDescarga = mDocOriginal.Cab.CodigoPostalDescarga
                        .MoradaDescarga = mDocOriginal.Cab.MoradaDescarga
                        .LocalDescarga = mDocOriginal.Cab.LocalDescarga
                        .PaisDescarga = mDocOriginal.Cab.PaisDescarga
                        .Observacoes = mDocOriginal.Cab.Observacoes
                        .OndeCobrar = mDocOriginal.Cab.OndeCobrar
                        .OndeEntregarDoc = mDocOriginal.Cab.OndeEntregarDoc
                        .OndeEnviarDoc = mDocOriginal.Cab.OndeEnviarDoc
                        .TipoTerceiro = mDocOriginal.Cab.TipoTerceiro
                        .Moeda = mDocOriginal.Cab.Moeda
                        .RegimeIva = mDocOriginal.Cliente.REGIVA
                        .VossoNoDocumento = mDocOriginal.Cab.VossoNoDocumento
                        .DescontoCabecalho = mDocOriginal.Cab.DescontoCabecalho
                        .Vendedor = mDocOriginal.Cab.Vendedor
                        .NumeroContribuinte = mDocOriginal.Cab.NumeroContribuinte
                        ' When the original has no load date, loading is set to 30 minutes from
                        ' now.
                        If mDocOriginal.Cab.DataCarga = "" Then
                           .DataCarga = DateAdd("n", 30, Now()).ToString("dd-MM-yyyy")
                           .HoraCarga = Format(DateAdd("n", 30, Now()), "HH:mm")
                        Else
                           .DataCarga = mDocOriginal.Cab.DataCarga
                           .HoraCarga = mDocOriginal.Cab.HoraCarga
                        End If
                        .IVAIncluido = mDocOriginal.Cab.IvaIncluido
                        .Matricula = mDocOriginal.Cab.Matricula
                        .MatriculaReboque = mDocOriginal.Cab.MatriculaReboque
                        .MeioDeTransporte = mDocOriginal.Cab.MeioDeTransporte
                        .ModoExpedicao = mDocOriginal.Cab.ModoExpedicao
                        .TipoPreco = mDocOriginal.Cab.TipoPreco
                        .Processo = mDocOriginal.Cab.Processo
                        .DOCREFNUMBERCODE_ORIGINAL = mDocOriginal.cab.DocRefNumberCodeOriginal
                        .DOCREFNUMBER_ORIGINAL = mDocOriginal.cab.DocRefNumberOriginal
                        .FEGLNEMPRESA = mDocOriginal.cab.FEGLNEmpresa
                        .FEIDDEPTERCEIRO = mDocOriginal.cab.FEIdDepTerceiro
                        .FETPDOCOUTRO = mDocOriginal.cab.FETpDocOutro
                        .DTPRESTACAO = mDocOriginal.cab.DtPrestacao
                     End If

                  Else
                     ' This branch runs only when no original is listed; it reads the third
                     ' party's discount, tax number and, for a customer, salesperson.
                     Dim rowTer As DataRow
                     If .TipoTerceiro = IsiDocComHeader.EnumTipoTerceiro.Fornecedor Then
                        Dim dtTerc As DataTable
                        dtTerc = GcHlpDb.FornecedoresGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                        If dtTerc.Rows.Count > 0 Then
                           rowTer = dtTerc.Rows(0)
                           ' A discount that does not parse as a number becomes 0.
                           If Not Double.TryParse(rowTer("DESCCOM"), .DescontoCabecalho) Then
                              .DescontoCabecalho = 0
                           End If
                           .NumeroContribuinte = rowTer("NCONTRIB")
                        End If
                     Else
                        If .TipoTerceiro = IsiDocComHeader.EnumTipoTerceiro.Cliente Then
                           Dim dtTerc As DataTable

                           dtTerc = GcHlpDb.ClientesGenericQuery("CODIGO='" & Replace(.Terceiro, "'", "''") & "'", "", GcHlpDb.Atributos.Nenhum)
                           If dtTerc.Rows.Count > 0 Then
                              rowTer = dtTerc.Rows(0)
                              If Not Double.TryParse(rowTer("DESCCOMP"), .DescontoCabecalho) Then
                                 .DescontoCabecalho = 0
                              End If
                              .Vendedor = rowTer("VENDEDOR")
                              .NumeroContribuinte = rowTer("NCONTRIB")
                           End If
                        End If
                     End If

                     ' Without an original, loading is set to 30 minutes from now, and price type,
                     ' currency, VAT-included flag and reference fields take fixed values.
                     .DataCarga = DateAdd("n", 30, Now()).ToString("dd-MM-yyyy")
                     .HoraCarga = Format(DateAdd("n", 30, Now()), "HH:mm")
                     .TipoPreco = 6
                     .Moeda = "EUR"
                     .IVAIncluido = 0
                     .DOCREFNUMBERCODE_ORIGINAL = ""
                     .DOCREFNUMBER_ORIGINAL = ""
                     .FEGLNEMPRESA = ""
                     .FEIDDEPTERCEIRO = ""
                     .FETPDOCOUTRO = ""
                     .DTPRESTACAO = ""
                  End If
               End With
            End If

         Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "Erro na extração de cabeçalho de " + sFileName + vbCrLf
            res.Mensagem &= ex.Message
            If Not IsNothing(ex.InnerException) Then
               res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If
         End Try
      End If

      If res.Tipo = Result.EnumResultType.Sucesso Then
         Try
            ' Up to 9999 P records are read, each one becoming a line in file order.
            For Each LinhaArtigo As String In CustFile_GetLinesTipo(tLinhas, "P", 9999)
               tLinFields = LinhaArtigo.Split("^")
               ' Field 4 is cut to 15 characters for the article code, while the full value is
               ' kept as the roll; for a 20-character value the code is its first 15 characters.
               Dim strCodigoArt As String = tLinFields(4)
               If strCodigoArt.Length > 15 Then
                  strCodigoArt = strCodigoArt.Substring(0, 15)
               End If

               'Ver se artigo existe, e criar caso não exista
               res = CustFile_ArtigoExists(strCodigoArt)
               ' Any Erro from the lookup, whether the article is missing or the query failed,
               ' leads to an attempt to create it from the record's fields.
               If res.Tipo = Result.EnumResultType.Erro Then
                  res = CustFile_CriarArtigo(tLinFields)
               End If
               ' The first line that cannot be resolved stops the loop; lines added before it stay
               ' in resdoc and the error is returned.
               If res.Tipo <> Result.EnumResultType.Sucesso Then
                  Exit For
               End If

               lin = New IsiDocComLine
               ' The warehouse from ExtraParam03 lasts only until CustFile_ValidaLinhas replaces
               ' it with the original line's warehouse.
               lin.Armazem = mExtraParam03
               lin.Artigo = strCodigoArt
               lin.CaltaVoRolo = tLinFields(4)
               lin.Descricao = tLinFields(5)
               lin.Estado = 0
               lin.Factor = 1
               ' TryParse sets the value to 0 when a field is not a number, so a bad price,
               ' quantity or discount becomes 0 without an error.
               Double.TryParse(tLinFields(13), lin.PrecoUnitario)
               Double.TryParse(tLinFields(16), lin.Quantidade)
               ' QuantidadeOriginal keeps the file's quantity for DocumentoPosProcessar, which
               ' consumes it on the original and moves it out of the location.
               lin.QuantidadeOriginal = lin.Quantidade
               Double.TryParse(tLinFields(14), lin.TaxaDesconto)
               lin.TaxaIva = 0
               lin.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
               lin.Unidade = tLinFields(11)
               lin.UseDefaultDesconto = False
               lin.UseDefaultDescricao = False
               lin.UseDefaultPrecoUnitario = False
               lin.UseDefaultTaxaIva = False
               lin.UseDefaultUnidade = True

               resdoc.Lines.Add(lin)

            Next

         Catch ex As Exception
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "Erro na extração de linhas de " + sFileName + vbCrLf
            res.Mensagem &= ex.Message
            If Not IsNothing(ex.InnerException) Then
               res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If
         End Try
      End If

      Return res
   End Function

   Private Function CustFile_GetLinesTipo(linhas() As String, tipo As String, maxocurencias As Integer) As String()
      Dim res() As String = New String() {}
      Dim i As Integer = 0
      Dim s() As String
      Dim idx As Integer = -1

      For Each linha As String In linhas
         ' CR is removed first so CRLF files compare the same as LF files.
         linha = linha.Replace(Convert.ToString(ChrW(13)), "")
         If linha.Length > 0 Then
            ' A quote followed by a comma becomes a quote followed by ^, then all quotes are
            ' dropped: "A","X",5 turns into A^X^5. Commas after unquoted values are left as they
            ' are, so such values need ^ as their separator already.
            linha = linha.Replace(""",", """^")
            linha = linha.Replace("""", "")
            s = linha.Split("^")
            If s.Length > 0 Then
               ' The record type is the first field, compared trimmed and without regard to case.
               If s(0).ToUpper.Trim = tipo.ToUpper.Trim Then
                  idx += 1
                  ReDim Preserve res(idx)
                  ' The converted line is returned, so callers split it on ^.
                  res(idx) = linha
                  i += 1
                  ' Collection stops after maxocurencias matches; a count of 1 returns only the
                  ' first record of that type, and no match returns an empty array.
                  If i >= maxocurencias Then
                     Exit For
                  End If
               End If
            End If
         End If
      Next
      Return res
   End Function

   Private Function CustFile_ClienteExists(codigo As String, nif As String) As Result
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Try
         ' Code and tax number are both searched, and only the first row found is compared.
         Dim dtClientes As DataTable = TerceirosGenericQuery("CODIGO='" & Replace(codigo, "'", "''") & "' OR NCONTRIB='" & Replace(nif, "'", "''") & "' ")
         If dtClientes.Rows.Count > 0 Then
            Dim drow As DataRow = dtClientes.Rows(0)
            ' Database values are compared as stored against the file's values trimmed and
            ' upper-cased: " c01" and "500" match a row with CODIGO C01 and NCONTRIB 500, but not
            ' a row with code C02 and the same tax number.
            If Not ((drow("CODIGO").ToString = codigo.ToUpper.Trim) And (drow("NCONTRIB").ToString = nif.ToUpper.Trim)) Then
               ' Not_Implemented is the status CustFile_LoadToIsiDoc reads as a request to create
               ' the third party.
               res.Tipo = Result.EnumResultType.Not_Implemented
               res.Mensagem = "O par (Codigo,NºContribuinte) do ficheiro (" & codigo & "," & nif & ") não coincidem com os da base dados (" & drow("CODIGO").ToString & "," & drow("NCONTRIB").ToString & ")" & vbCrLf
               res.Mensagem &= "Cliente não vai ser criado."
            End If
         Else
            res.Tipo = Result.EnumResultType.Not_Implemented
            res.Mensagem = "Cliente <" & codigo & "> não existe."
         End If

      Catch ex As Exception
         res.Tipo = Result.EnumResultType.Erro
         res.Mensagem = ex.Message
         If Not IsNothing(ex.InnerException) Then
            res.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try

      Return res
   End Function

   Function CustFile_CriarCliente(ByVal cli() As String) As Result
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Dim dtClientes As DataTable = Nothing
      Dim drow As DataRow
      Dim intUltimoCliente As Integer

      Try
         ' The row of the base third party named by ExtraParam02 is the template; its values
         ' remain in every column not set below.
         dtClientes = TerceirosGenericQuery("CODIGO='" + mExtraParam02 + "'")
         If dtClientes.Rows.Count = 0 Then
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_CriarCliente Erro: Não foi possivel criar o Cliente <" & cli(9) & ">. Não existe o Cliente Base <" + mExtraParam02 + ">."
         Else
            drow = dtClientes.Rows(0)
            ' A record fields: 1 and 2 are names, 4 address, 5 postcode, 6 locality, 7 country, 10
            ' phone, 11 fax, 13 e-mail and 14 tax number; field 9 becomes the code.
            drow.Item("NOME") = cli(1)
            drow.Item("NOME2") = cli(2)
            drow.Item("MORADA") = cli(4)
            drow.Item("CDPOSTAL") = cli(5)
            drow.Item("LOCAL") = cli(6)
            drow.Item("PAIS") = cli(7)
            drow.Item("TELEF") = cli(10)
            drow.Item("FAX") = cli(11)
            drow.Item("EMAIL") = cli(13)
            drow.Item("NCONTRIB") = cli(14)

            If res.Tipo = Result.EnumResultType.Sucesso Then
               ' A blank name or tax number stops creation before any number is taken or any row
               ' inserted.
               If drow.Item("NOME").ToString.Length = 0 Then
                  res.Tipo = Result.EnumResultType.Erro
                  res.Mensagem = "CustFile_CriarCliente Erro: Nome do cliente não está definido no ficheiro de importação." & _
                                 "Não foi possivel criar o Cliente <" & cli(9) & ">."
               End If
            End If
            If res.Tipo = Result.EnumResultType.Sucesso Then
               If drow.Item("NCONTRIB").ToString.Length = 0 Then
                  res.Tipo = Result.EnumResultType.Erro
                  res.Mensagem = "CustFile_CriarCliente Erro: Nº Contribuinte do cliente não está definido no ficheiro de importação." & _
                                 "Não foi possivel criar o Cliente <" & cli(9) & ">."
               End If
            End If

            If res.Tipo = Result.EnumResultType.Sucesso Then
               ' The next number is the highest existing one plus 1, with 0 used when none is
               ' read: a maximum of 120 gives 121. The flag chooses customer or supplier
               ' numbering.
               Dim dtUltimoCliente As DataTable = GcHlpDb.TerceirosUltimoNumero(TipoTerceiro = IsiDocComHeader.EnumTipoTerceiro.Cliente)
               intUltimoCliente = 0
               If dtUltimoCliente.Rows.Count > 0 Then
                  Int32.TryParse(dtUltimoCliente.Rows(0)("MAXIMO").ToString, intUltimoCliente)
               End If
               intUltimoCliente += 1
               drow.Item("Numero") = intUltimoCliente

               ' The code is set only after validation passed, so a rejected record inserts
               ' nothing.
               drow.Item("CODIGO") = cli(9)
               GcHlpDb.TerceirosInsereNovo(drow, TipoTerceiro = IsiDocComHeader.EnumTipoTerceiro.Cliente)
            End If
         End If

      Catch ex As Exception
         res.Tipo = Result.EnumResultType.Erro
         res.Mensagem = "CustFile_CriarCliente Erro: " & ex.Message
         If Not IsNothing(ex.InnerException) Then
            res.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try
      Return res
   End Function

   Private Function CustFile_ArtigoExists(codigo As String) As Result
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Dim dtArtigo As DataTable

      Try
         ' A missing article returns Erro rather than Not_Implemented, and Erro is what
         ' CustFile_LoadToIsiDoc tests for.
         dtArtigo = GcHlpDb.ArtigosGenericQuery("CODIGO='" + Replace(codigo, "'", "''") + "'", "", GcHlpDb.Atributos.Nenhum)
         If dtArtigo.Rows.Count <= 0 Then
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "Artigo <" & codigo & "> não existe."
         End If
      Catch ex As Exception
         res.Tipo = Result.EnumResultType.Erro
         res.Mensagem = ex.Message
         If Not IsNothing(ex.InnerException) Then
            res.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try
      Return res
   End Function

   Function CustFile_CriarArtigo(ByVal artfield() As String) As Result
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      Dim dtArtBase As DataTable = Nothing
      Dim drow As DataRow

      Try
         ' The base article named by ExtraParam01 is the template for every new article.
         dtArtBase = GcHlpDb.ArtigosGenericQuery("CODIGO='" + mExtraParam01.Trim + "'", "", GcHlpDb.Atributos.Nenhum)
         If dtArtBase.Rows.Count = 0 Then
            res.Tipo = Result.EnumResultType.Erro
            res.Mensagem = "CustFile_CriarArtigo Erro: O artigo base <" + mExtraParam01 + ">. Não existe."
         Else
            drow = dtArtBase.Rows(0)
            Dim dtUltimoArtigo As DataTable = GcHlpDb.ArtigosUltimoNumero()
            Dim intUltimoArtigo = 0
            If dtUltimoArtigo.Rows.Count > 0 Then
               ' The same numbering rule as for third parties applies: the highest number plus
               ' one.
               Int32.TryParse(dtUltimoArtigo.Rows(0)("MAXIMO").ToString, intUltimoArtigo)
            End If
            intUltimoArtigo += 1
            drow.Item("NUMERO") = intUltimoArtigo
            ' The code is cut to 15 characters exactly as in CustFile_LoadToIsiDoc, so the new
            ' article carries the code the line uses.
            If artfield(4).Length > 15 Then
               drow.Item("CODIGO") = artfield(4).Substring(0, 15)
            Else
               drow.Item("CODIGO") = artfield(4)
            End If
            ' The name is limited to 80 characters, and the unit comes from field 11.
            If artfield(5).Trim.Length > 80 Then
               drow.Item("NOME") = artfield(5).Substring(0, 80)
            Else
               drow.Item("NOME") = artfield(5).Trim
            End If
            drow.Item("UNIDADEV") = artfield(11).Trim

            GcHlpDb.ArtigosInsereNovo(drow)

         End If

      Catch ex As Exception
         res.Tipo = Result.EnumResultType.Erro
         res.Mensagem = "CustFile_CriarArtigo Erro: " & ex.Message
         If Not IsNothing(ex.InnerException) Then
            res.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try
      Return res
   End Function

#Region "FileSync"

   Private Function BuildDocumentsList() As DataTable
      ' Holds the listing; ID is the key DocToImportFindById searches and FileName the full path.
      Dim dtl As New DataTable
      With dtl
         With .Columns
            .Add("ID", GetType(String))
            .Add("FileName", GetType(String))
            .Add("Terminal", GetType(String))
            .Add("DataSync", GetType(String))
            .Add("Terceiro", GetType(String))
            .Add("TerceiroNome", GetType(String))
            .Add("DocOrTipo", GetType(String))
            .Add("DocOrSerie", GetType(String))
            .Add("DocOrNumero", GetType(String))
            .Add("DocOrAno", GetType(String))
            .Add("Estado", GetType(Integer))
         End With
      End With
      Return dtl
   End Function

   Private Function CustFile_GetDocOriginal(sFilename As String) As IsiDocComKey
      Dim avar() As String
      Dim rKey As New IsiDocComKey

      Try
         ' Only the last path segment is parsed, by fixed positions: character 0 is skipped, 1 to
         ' 3 give the type, 4 and 5 the series, 6 to 11 the number and 12 to 15 the year. For
         ' xENC01000123... the type is ENC, the series 01 and the number 000123.
         avar = sFilename.Split(IO.Path.DirectorySeparatorChar)
         Dim auxstr As String
         auxstr = avar(UBound(avar))
         ' A name too short for these positions makes Substring throw, which comes back as an Erro
         ' key and stops DocumentoParaImportar.
         rKey.TipoDocumento = auxstr.Substring(1, 3).ToUpper
         rKey.Serie = auxstr.Substring(4, 2)
         rKey.Numero = auxstr.Substring(6, 6)
         rKey.Ano = auxstr.Substring(12, 4)
         ' Both branches give "T", so the direction is T for every type.
         rKey.DirecaoMovimento = IIf(rKey.TipoDocumento = "EMP", "T", "T")
      Catch ex As Exception
         rKey.Tipo = Result.EnumResultType.Erro
         rKey.Mensagem = ex.Message
         If Not IsNothing(ex.InnerException) Then
            rKey.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try

      Return rKey
   End Function

   Private Function CustFile_ValidaLinhas(docimp As IsiDocComercial) As Result
      Dim resp As New Result(Result.EnumResultType.Sucesso, "")
      Dim dtLocal As DataTable = Nothing
      Dim dlist() As DataRow

      Try
         ' All locations are read once and searched per line.
         dtLocal = GcHlpDb.CaltavoLocalizacoesGet("", "")

         ' Every line is checked and each problem is appended on a new line of the message, so one
         ' result reports all failures.
         For Each artLin As IsiDocComLine In docimp.Lines
            'Validar Local existe
            dlist = dtLocal.Select("LOCAL='" + artLin.CaltaVoLocal + "' ")
            If dlist.Count = 0 Then
               resp.Tipo = Result.EnumResultType.Erro
               resp.Mensagem &= IIf(resp.Mensagem.Length = 0, _
                                    String.Format(errLocalNaoExiste, artLin.CaltaVoLocal, artLin.LinhaDeContagem), _
                                    vbCrLf & String.Format(errLocalNaoExiste, artLin.CaltaVoLocal, artLin.LinhaDeContagem))
            End If
            If Not IsNothing(artLin.CaltaVoLocalDest) Then
               dlist = dtLocal.Select("LOCAL='" + artLin.CaltaVoLocalDest + "' ")
               If dlist.Count = 0 Then
                  resp.Tipo = Result.EnumResultType.Erro
                  resp.Mensagem &= IIf(resp.Mensagem.Length = 0, _
                                       String.Format(errLocalDestinoNaoExiste, artLin.CaltaVoLocalDest, artLin.LinhaDeContagem), _
                                       vbCrLf & String.Format(errLocalDestinoNaoExiste, artLin.CaltaVoLocalDest, artLin.LinhaDeContagem))
               End If
            End If
            'Validar se artigo é composto
            If GcHlpDb.ArtigoTemComposicao(artLin.Artigo) Then
               ' An article that has a composition is refused here.
               resp.Tipo = Result.EnumResultType.Erro
               resp.Mensagem &= IIf(resp.Mensagem.Length = 0, _
                                    String.Format(errNaoComposto, artLin.Artigo, artLin.LinhaDeContagem), _
                                    vbCrLf & String.Format(errNaoComposto, artLin.Artigo, artLin.LinhaDeContagem))
            End If

            ' The article must appear on the original; its first matching row supplies the
            ' warehouse and unit price for the new line.
            dlist = mDocOriginalLines.Select("ARTIGO='" + Replace(artLin.Artigo, "'", "''") + "'")
            If dlist.Count = 0 Then
               resp.Tipo = Result.EnumResultType.Erro
               resp.Mensagem &= IIf(resp.Mensagem.Length = 0, _
                                    String.Format(errNoArtigo, artLin.Artigo, artLin.LinhaDeContagem), _
                                    vbCrLf & String.Format(errNoArtigo, artLin.Artigo, artLin.LinhaDeContagem))
            Else
               artLin.Armazem = dlist(0)("ARMAZEM")
               artLin.PrecoUnitario = dlist(0)("PRUNIT")

               ' Stock is checked for the line's quantity in the warehouse just taken from the
               ' original.
               If Not GcHlpDb.ArtigoTemExistenciaSuficiente(artLin.Artigo, artLin.Quantidade, artLin.Armazem) Then
                  resp.Tipo = Result.EnumResultType.Erro
                  resp.Mensagem &= IIf(resp.Mensagem.Length = 0,
                                       String.Format(errNoStock, artLin.Artigo, artLin.LinhaDeContagem, artLin.Armazem),
                                       vbCrLf & String.Format(errNoStock, artLin.Artigo, artLin.LinhaDeContagem, artLin.Armazem))
               End If
            End If

         Next

      Catch ex As Exception
         resp.Tipo = Result.EnumResultType.Erro
         resp.Mensagem = ex.Message
         If Not IsNothing(ex.InnerException) Then
            resp.Mensagem &= vbCrLf & ex.InnerException.Message
         End If
      End Try

      Return resp
   End Function

   Private Function CustFile_Equivalencia(isiDoc As IsiDocComercial) As IsiDocComKeyPar

      Dim tipodocori As String = String.Empty
      Dim movidtoori As Integer = 0
      Dim sectordocori As String = String.Empty
      Dim direcaomov As String = String.Empty
      Dim eq As IsiDocComKeyPar = Nothing

      If isiDoc.DocsOriginais.Count > 0 Then
         tipodocori = isiDoc.DocsOriginais(0).TipoDocumento.ToUpper
         movidtoori = isiDoc.DocsOriginais(0).Serie
         sectordocori = isiDoc.DocsOriginais(0).Sector.ToUpper
         direcaomov = isiDoc.DocsOriginais(0).DirecaoMovimento.ToUpper
         ' An exact match on type, series, sector and direction is tried first.
         eq = Me.mDocsEquival.Find(Function(x) (x.Origem.TipoDocumento = tipodocori _
                                                AndAlso x.Origem.Serie = movidtoori _
                                                AndAlso x.Origem.Sector = sectordocori _
                                                AndAlso x.Origem.DirecaoMovimento = direcaomov))
         If IsNothing(eq) Then
            ' Otherwise an entry with series 0, which a blank series produces, serves any series:
            ' an original ENC series 3 falls back to an ENC entry written with no series. Nothing
            ' is returned when no original is listed or nothing matches.
            eq = Me.mDocsEquival.Find(Function(x) (x.Origem.TipoDocumento = tipodocori _
                                                   AndAlso x.Origem.Serie = 0 _
                                                   AndAlso x.Origem.Sector = sectordocori _
                                                   AndAlso x.Origem.DirecaoMovimento = direcaomov))
         End If
      End If
      Return eq
   End Function

#End Region

    Private Function DocToImportFindById(id As String) As DataRow
      Dim res As DataRow = Nothing
      ' The id is placed into the quoted filter as given.
      Dim filter As String = "Id ='" + id + "'"
      Dim founds() As DataRow
      Dim i As Integer

      ' mDocToImport exists only after DocumentosParaImportar has been read; before that this call
      ' throws.
      founds = mDocToImport.Select(filter)
      ' Only the first matching row is returned; no match returns Nothing.
      For i = 0 To founds.GetUpperBound(0)
         res = founds(i)
         Exit For
      Next
      Return res
   End Function

   Private Function ApiInicializar() As Result
      ' An existing session object is reused, so a second ConnectionsOpen initialises the same
      ' instance again.
      If IsNothing(mApiXGCO) Then
         mApiXGCO = New BaseXGCOApi
      End If
      mApiXGCO.VersaoGestaoEmpresarial = 2

      Return mApiXGCO.Inicializar(mXGCOPercWin, mXGCOPercLog, mXGCOEmpresa, mXGCOLogin, mXGCOPassword, mXGCOLoginAlt, mXGCOPasswordAlt)
   End Function

   Private Function ApiFinalizar() As Result
      Dim res As New Result(Result.EnumResultType.Sucesso, "")
      ' The result is always success; a failure in Terminar surfaces only as an exception, and
      ' calling this before ApiInicializar finds mApiXGCO still Nothing.
      mApiXGCO.Terminar()
      Return res
   End Function

#End Region

#End Region
End Class
