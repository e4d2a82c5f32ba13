' Turns counting files in a folder into stock documents through the XGCO API. Each file yields a
' consumption exit for the summed components and a finished-goods entry for the counted composite
' articles, and both are drawn against an original document whose key is taken from the file name.
' DocumentosParaImportar lists the files in an in-memory table, and every method that takes an id
' looks the file up there. While a file is in work it carries the suffix "_PROC"; it becomes
' "_BAK" when done, or gets its name back on cancel. Per document the code needs this order:
' rename, read key and lines, pre-process (load the original, validate, build mDocCom and
' mDtcomp), import (consumption, then entry), and post-process (draw from the original's lines).
' ConnectionsOpen must run first, and the instance fields hold the state of one document between
' these calls.
Imports isiXGCOCore2017
Imports elveVo


Public Class DTCaltavoEncProducao
    Implements IDataProvider

    Private Const errCodBarrasSemArtigo = "Código de Barras < {0} > sem artigo associado. Na linha {1} do ficheiro de Contagens"
    Private Const errLocalNaoExiste = "O Local < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errLocalDestinoNaoExiste = "O Local Destino < {0} > indicado na linha {1} do ficheiro de Contagens, não existe."
    Private Const errNaoComposto = "O artigo < {0} > indicado na linha {1} do ficheiro de Contagens, não é um composto."
    Private Const errDocIdInvalido = "Não existe documento com o Identificador < {0} >."
    Private Const errDocOrigId = "Surgiram problemas ao extrair identificação do documento original."
    Private Const errNoValidLines = "Ficheiro de leituras < {0} > sem linhas válidas."
    Private Const errNoStock = "Artigo < {0} > indicado na linha {1}, sem existência suficiente {2}."
    Private Const errNoStockComp = "Componente < {0} > sem existência suficiente < {1} > no Armazem < {2} >."
    Private Const errNoQntSuficiente = "A quantidade {0} importada do artigo {1}, é superior á quantidade {2} existente no documento {3}-{4}-{5}-{6}."
    Private Const errNoArtigo = "Artigo < {0} > indicado na linha {1}, não existe no documento origem."
    Private Const errNoEqvParaDoc = "Documento com ID {0} não tem documento de equivalência. Não foi processado."

#Region "Definicoes do Utilizador"
    Private mBook As String
    ''' <summary>
    ''' Folder that DocumentosParaImportar scans, top level only.
    ''' </summary>
    Private mDataSource As String
    ''' <summary>
    ''' Used as the wildcard file pattern for that scan, not as a database name.
    ''' </summary>
    Private mInitialCatalog As String
    Private mUser As String
    Private mPassword As String
    ''' <summary>
    ''' Copied into GcHlpDb's shared connection fields by ConnectionsOpen, before the logger is
    ''' built from them.
    ''' </summary>
    Private mBDServer As String
    Private mBDDataBase As String
    Private mBDUser As String
    Private mBDPassword As String
    ''' <summary>
    ''' Handed, in declaration order with the logins and passwords below, to BaseXGCOApi.Inicializar
    ''' by ApiInicializar.
    ''' </summary>
    Private mXGCOPercWin As String
    Private mXGCOPercLog As String
    Private mXGCOEmpresa As String
    Private mXGCOLogin As String
    Private mXGCOPassword As String
    Private mXGCOLoginAlt As String
    Private mXGCOPasswordAlt As String
    ''' <summary>
    ''' Of these, 01 is the warehouse for the entry lines and 02 the warehouse where components are
    ''' checked and taken from. 03 and 04 are the destination definitions of the entry and
    ''' consumption documents, each in the form "type,series,sector,finish,print" read by
    ''' CustFile_DocACriar.
    ''' </summary>
    Private mExtraParam01 As String
    Private mExtraParam02 As String
    Private mExtraParam03 As String
    Private mExtraParam04 As String
    Private mExtraParam05 As String
    Private mExtraParam06 As String
    Private mExtraParam07 As String
    Private mExtraParam08 As String
    Private mExtraParam09 As String
    Private mExtraParam10 As String
    Private mExtraParam11 As String
#End Region

#Region "Variaveis Internas"
    ''' <summary>
    ''' Created once by ApiInicializar and reused if connections are opened again; mDocCom is built
    ''' on it.
    ''' </summary>
    Private mApiXGCO As BaseXGCOApi
    ''' <summary>
    ''' Rebuilt on every read of DocumentosParaImportar. DocToImportFindById searches it, so that
    ''' property must be read before any method that takes an id.
    ''' </summary>
    Private mDocToImport As DataTable
    ''' <summary>
    ''' Filled by the DocumentosEquivalencias setter and searched by CustFile_Equivalencia.
    ''' </summary>
    Private mDocsEquival As New List(Of IsiDocComKeyPar)
    ''' <summary>
    ''' Created in DocumentoPreProcessar. Import, post-processing and cancel all call it, so they
    ''' depend on pre-processing having run for the same document.
    ''' </summary>
    Private mDocCom As DocumentoComercial = Nothing
    ''' <summary>
    ''' The consumption exit built in DocumentoImportar, kept so DocumentoCancelarProcessamento can
    ''' delete it.
    ''' </summary>
    Private mCinDoc As IsiDocComercial
    ''' <summary>
    ''' Handle from mDocCom.Load, released through mDocCom.Release after post-processing and on
    ''' cancel.
    ''' </summary>
    Private mDocOriginal As Object
    ''' <summary>
    ''' The original's lines as read at pre-processing, passed to InsertFromIsiDoc when the entry
    ''' document is created.
    ''' </summary>
    Private mDocOriginalLines As DataTable
    Private mDocOriginalCpLiv As DataTable
    ''' <summary>
    ''' Set only after DocumentoPosProcessar has written reduced quantities back to the original's
    ''' lines. Cancel restores those quantities only when it is set, and DocumentoEmProcessamento
    ''' clears it.
    ''' </summary>
    Private mAlterouLinhasOriginal As Boolean = False
    ''' <summary>
    ''' Component needs summed over all counted lines, with columns Comp and Quant.
    ''' CustFile_ValidaLinhas builds it and DocumentoImportar turns each row into a consumption
    ''' line.
    ''' </summary>
    Private mDtcomp As DataTable
    ''' <summary>
    ''' Created by ConnectionsOpen, so SysLog depends on that call.
    ''' </summary>
    Private mSysLog As Logger = Nothing
#End Region

    Public Property ExtraParam01 As String Implements IDataProvider.ExtraParam01
        Get
            Return mExtraParam01
        End Get
        Set(value As String)
            mExtraParam01 = value
        End Set
    End Property

    Public Property ExtraParam02 As String Implements IDataProvider.ExtraParam02
        Get
            Return mExtraParam02
        End Get
        Set(value As String)
            mExtraParam02 = value
        End Set
    End Property

    Public Property ExtraParam03 As String Implements IDataProvider.ExtraParam03
        Get
            Return mExtraParam03
        End Get
        Set(value As String)
            mExtraParam03 = value
        End Set
    End Property

    Public Property ExtraParam04 As String Implements IDataProvider.ExtraParam04
        Get
            Return mExtraParam04
        End Get
        Set(value As String)
            mExtraParam04 = value
        End Set
    End Property

    Public Property ExtraParam05 As String Implements IDataProvider.ExtraParam05
        Get
            Return mExtraParam05
        End Get
        Set(value As String)
            mExtraParam05 = value
        End Set
    End Property

    Public Property ExtraParam06 As String Implements IDataProvider.ExtraParam06
        Get
            Return mExtraParam06
        End Get
        Set(value As String)
            mExtraParam06 = value
        End Set
    End Property

    Public Property ExtraParam07 As String Implements IDataProvider.ExtraParam07
        Get
            Return mExtraParam07
        End Get
        Set(value As String)
            mExtraParam07 = value
        End Set
    End Property

    Public Property ExtraParam08 As String Implements IDataProvider.ExtraParam08
        Get
            Return mExtraParam08
        End Get
        Set(value As String)
            mExtraParam08 = value
        End Set
    End Property

    Public Property ExtraParam09 As String Implements IDataProvider.ExtraParam09
        Get
            Return mExtraParam09
        End Get
        Set(value As String)
            mExtraParam09 = value
        End Set
    End Property

    Public Property ExtraParam10 As String Implements IDataProvider.ExtraParam10
        Get
            Return mExtraParam10
        End Get
        Set(value As String)
            mExtraParam10 = value
        End Set
    End Property

    Public Property ExtraParam11 As String Implements IDataProvider.ExtraParam11
        Get
            Return mExtraParam11
        End Get
        Set(value As String)
            mExtraParam11 = value
        End Set
    End Property

    Public Property Book As String Implements IDataProvider.Book
        Get
            Return mBook
        End Get
        Set(value As String)
            mBook = value
        End Set
    End Property

    Public Property DataSource As String Implements IDataProvider.DataSource
        Get
            Return mDataSource
        End Get
        Set(value As String)
            mDataSource = value
        End Set
    End Property
    Public ReadOnly Property DocumentosParaImportar As DataTable Implements IDataProvider.DocumentosParaImportar
        Get
            Dim Seq As Integer = 0
            ' Each read discards the previous list, so IDs stay valid only until the next read.
            mDocToImport = BuildDocumentsList()
            For Each sFile In My.Computer.FileSystem.GetFiles(mDataSource, FileIO.SearchOption.SearchTopLevelOnly, mInitialCatalog)
                ' Seq counts every file the pattern matches, TXT or not, so IDs follow the
                ' enumeration order and can skip. With a.csv then b.txt, b.txt gets ID "2".
                Seq += 1
                'so dá para importar ficheiros de texto
                If UCase(Right(sFile, 3)) = "TXT" Then
                    ' Only the last three characters are compared, ignoring case. Files renamed to
                    ' "_PROC" or "_BAK" end in "ROC" or "BAK" and drop out of the list. Only ID
                    ' and FileName are filled; the other columns stay empty.
                    mDocToImport.Rows.Add(Seq.ToString, sFile)
                End If

            Next

            Return mDocToImport
        End Get

    End Property

    Public ReadOnly Property DocumentosTodos As DataTable Implements IDataProvider.DocumentosTodos
        Get

        End Get
    End Property

    Public Property InitialCatalog As String Implements IDataProvider.InitialCatalog
        Get
            Return mInitialCatalog
        End Get
        Set(value As String)
            mInitialCatalog = value
        End Set
    End Property

    Public Property Password As String Implements IDataProvider.Password
        Get
            Return mPassword
        End Get
        Set(value As String)
            mPassword = value
        End Set
    End Property

    Public Property User As String Implements IDataProvider.User
        Get
            Return mUser
        End Get
        Set(value As String)
            mUser = value
        End Set
    End Property

    Public Property XGCOPercWin As String Implements IDataProvider.XGCOPercWin
        Get
            Return mXGCOPercWin
        End Get
        Set(value As String)
            mXGCOPercWin = value
        End Set
    End Property

    Public Property XGCOPercLog As String Implements IDataProvider.XGCOPercLog
        Get
            Return mXGCOPercLog
        End Get
        Set(value As String)
            mXGCOPercLog = value
        End Set
    End Property

    Public Property XGCOEmpresa As String Implements IDataProvider.XGCOEmpresa
        Get
            Return mXGCOEmpresa
        End Get
        Set(value As String)
            mXGCOEmpresa = value
        End Set
    End Property

    Public Property XGCOLogin As String Implements IDataProvider.XGCOLogin
        Get
            Return mXGCOLogin
        End Get
        Set(value As String)
            mXGCOLogin = value
        End Set
    End Property

    Public Property XGCOPassword As String Implements IDataProvider.XGCOPassword
        Get
            Return mXGCOPassword
        End Get
        Set(value As String)
            mXGCOPassword = value
        End Set
    End Property

    Public Property XGCOLoginAlt As String Implements IDataProvider.XGCOLoginAlt
        Get
            Return mXGCOLoginAlt
        End Get
        Set(value As String)
            mXGCOLoginAlt = value
        End Set
    End Property

    Public Property XGCOPasswordAlt As String Implements IDataProvider.XGCOPasswordAlt
        Get
            Return mXGCOPasswordAlt
        End Get
        Set(value As String)
            mXGCOPasswordAlt = value
        End Set
    End Property

    Public Property BDServer As String Implements IDataProvider.BDServer
        Get
            Return mBDServer
        End Get
        Set(value As String)
            mBDServer = value
        End Set
    End Property

    Public Property BDDataBase As String Implements IDataProvider.BDDataBase
        Get
            Return mBDDataBase
        End Get
        Set(value As String)
            mBDDataBase = value
        End Set
    End Property

    Public Property BDUser As String Implements IDataProvider.BDUser
        Get
            Return mBDUser
        End Get
        Set(value As String)
            mBDUser = value
        End Set
    End Property

    Public Property BDPassword As String Implements IDataProvider.BDPassword
        Get
            Return mBDPassword
        End Get
        Set(value As String)
            mBDPassword = value
        End Set
    End Property

    Public Property DocumentosEquivalencias As String() Implements IDataProvider.DocumentosEquivalencias
        Get

        End Get
        Set(value As String())
            Dim sLinha() As String
            Dim cab As String()
            Dim tmp As String()
            Dim iSeq As Integer = 0
            Dim dq As IsiDocComKeyPar = Nothing

            ' Setting the property replaces the whole list. A malformed entry throws with its
            ' index, and the entries before it stay added.
            mDocsEquival.Clear()
            ' A primeira linha vai ser sempre o cabeçalho do CSV (Linha 0)
            For iSeq = 1 To value.Length - 1
                ' Each non-empty entry after the header has the form "origin;destination". The
                ' origin holds type, series, sector and direction; the destination holds type,
                ' series, sector, a finish flag and a fifth field whose presence is checked.
                If value(iSeq) <> "" Then
                    sLinha = value(iSeq).Split(";")
                    If sLinha.Length <> 2 Then
                        Throw New Exception("Conjunto " & iSeq.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    ' For example, "ABC,1,S1,p;DEF,,S2,s,N" gives origin ABC, series 1, sector S1,
                    ' direction "P". It gives destination DEF, series 0, sector S2, with Finaliza
                    ' set.
                    cab = sLinha(0).Split(",")
                    tmp = sLinha(1).Split(",")
                    If cab.Length <> 4 Then
                        Throw New Exception("Documento origem do Conjunto " & iSeq.ToString & " de equivalência de documentos está mal definido.")
                    End If
                    If tmp.Length <> 5 Then
                        Throw New Exception("Documento destino do Conjunto " & iSeq.ToString & " de equivalência de documentos está mal definido.")
                    End If

                    dq = New IsiDocComKeyPar
                    dq.Origem.TipoDocumento = cab(0).Trim
                    ' An empty series becomes 0, which CustFile_Equivalencia uses as the entry for
                    ' any series.
                    dq.Origem.Serie = IIf(cab(1).Trim = "", 0, cab(1).Trim)
                    dq.Origem.Sector = cab(2).Trim
                    dq.Origem.DirecaoMovimento = cab(3).ToUpper().Trim
                    dq.Destino.TipoDocumento = tmp(0).Trim
                    dq.Destino.Serie = IIf(tmp(1).Trim = "", 0, tmp(1).Trim)
                    dq.Destino.Sector = tmp(2).Trim
                    ' Only "S", in either case, sets Finaliza; any other value leaves it at its
                    ' default.
                    If tmp(3).Trim.ToUpper = "S" Then dq.Destino.Finaliza = True

                    mDocsEquival.Add(dq)
                End If
            Next

            ' A partir de agora mDocequival contem todas as associações de documento
        End Set
    End Property

    Public Function DocumentoEmProcessamento(id As String) As Result Implements IDataProvider.DocumentoEmProcessamento
        Dim cRet As New Result(Result.EnumResultType.Information)
        Dim myRow As DataRow = Nothing

        ' Each document starts anew, so a cancel undoes only what its own document did.
        mCinDoc = Nothing
        ' Cancel checks this flag to decide whether to give quantities back, so a value left over
        ' from an earlier file must not reach this one.
        mAlterouLinhasOriginal = False

        Try
            ' Procura o documento que está a ser processado e faz o rename do ficheiro
            myRow = DocToImportFindById(id)
            If Not IsNothing(myRow) Then
                Dim tmp() As String
                tmp = Split(CStr(myRow(1)), IO.Path.DirectorySeparatorChar, -1)
                ' RenameFile takes only the new name, hence the last path segment. For example,
                ' "...\x.txt" becomes "...\x.txt_PROC", which is the name CustFile_GetLines opens.
                My.Computer.FileSystem.RenameFile(CStr(myRow("FileName")), tmp(UBound(tmp)) & "_PROC")
            Else
                ' An unknown id changes nothing on disk.
                cRet.Tipo = Result.EnumResultType.Erro
                cRet.Mensagem = String.Format(errDocIdInvalido, id)
            End If

        Catch ex As Exception
            ' Rename failures, such as a missing file or an existing target name, come back here
            ' as an error result instead of being thrown.
            cRet.Tipo = Result.EnumResultType.Erro
            cRet.Mensagem = ex.Message

            If Not IsNothing(ex.InnerException) Then
                cRet.Mensagem &= vbCrLf & ex.InnerException.Message
            End If
        End Try

        Return cRet
    End Function

    ''' <summary>
    ''' Failures are not thrown. They end up in velvovoDoc.Res, which is Information only when the
    ''' key was parsed and at least one line was read.
    ''' </summary>
    Public Function DocumentoParaImportar(id As String) As IsiDocComercial Implements IDataProvider.DocumentoParaImportar
        Dim velvovoDoc As New IsiDocComercial()
        Dim cRet As New Result(Result.EnumResultType.Information)
        Dim myRow As DataRow = Nothing

        Try
            ' Procura o documento que está a ser processado
            myRow = DocToImportFindById(id)

            If IsNothing(myRow) Then
                cRet.Tipo = Result.EnumResultType.Erro
                cRet.Mensagem = String.Format(errDocIdInvalido, id)
            End If

            ' ExternalId is set even on failure, so cancel can still find the file by id and
            ' rename it back.
            velvovoDoc.Header.ExternalId = id

            ' Obtem a identificação do Documento Original
            If cRet.Tipo = Result.EnumResultType.Information Then
                ' The key is parsed from the file name alone; no database check happens here.
                Dim cRes As IsiDocComKey = CustFile_GetDocOriginal(CStr(myRow("FileName")))
                If cRes.Tipo = Result.EnumResultType.Information Then
                    velvovoDoc.DocsOriginais.Add(cRes)
                Else
                    cRet.Tipo = Result.EnumResultType.Erro
                    cRet.Mensagem = String.Format(errDocOrigId) & vbCrLf & cRes.Mensagem
                End If
            End If

            If cRet.Tipo = Result.EnumResultType.Information Then
                ' When some barcodes fail, the lines that matched stay in Lines, but the result is
                ' Erro and carries every unmatched barcode.
                cRet = CustFile_GetLines(myRow("Filename"), velvovoDoc.Lines)
            End If

            ' Reached when the file holds only the header or blank lines, because a line that
            ' failed to match already made the result an error.
            If cRet.Tipo = Result.EnumResultType.Information AndAlso velvovoDoc.Lines.Count = 0 Then
                cRet.Tipo = Result.EnumResultType.Erro
                cRet.Mensagem = String.Format(errNoValidLines, myRow("FileName"))
            End If

        Catch ex As Exception
            cRet.Tipo = Result.EnumResultType.Erro
            cRet.Mensagem = ex.Message

            If Not IsNothing(ex.InnerException) Then
                cRet.Mensagem &= vbCrLf & ex.InnerException.Message
            End If
        End Try

        ' Copia o estado e mensagem do resultado para a saida
        velvovoDoc.Res.Tipo = cRet.Tipo
        velvovoDoc.Res.Mensagem = cRet.Mensagem
        velvovoDoc.Res.Erro = cRet.Erro

        Return velvovoDoc
    End Function

    Public Function DocumentoProcessado(id As String) As Result Implements IDataProvider.DocumentoProcessado
        Dim cRet As New Result(Result.EnumResultType.Information)
        Dim myRow As DataRow = Nothing

        ' Procura o documento que está a ser processado e faz o rename do ficheiro
        myRow = DocToImportFindById(id)
        ' This is not inside a Try, so rename exceptions reach the caller. The result is
        ' Information even when the id is not found.
        If Not IsNothing(myRow) Then
            Dim tmp() As String
            tmp = Split(CStr(myRow(1)), IO.Path.DirectorySeparatorChar, -1)
            ' "x.txt_PROC" becomes "x.txt_BAK", which no longer ends in TXT, so later listings
            ' skip it.
            My.Computer.FileSystem.RenameFile(myRow(1) & "_PROC", tmp(UBound(tmp)) & "_BAK")
        End If

        Return cRet
    End Function

    Public Sub DocumentoPreProcessar(doc As IsiDocComercial) Implements IDataProvider.DocumentoPreProcessar
        Dim myResult As Result = New Result()

        Try
            ' A Nothing document is ignored and keeps no result.
            If Not IsNothing(doc) Then
                If doc.DocsOriginais.Count > 0 Then

                    ' Carregua o Documento que se vai alterar
                    mDocCom = New DocumentoComercial(mApiXGCO)
                    ' Only the first key in DocsOriginais is loaded, and the handle is kept until
                    ' Release.
                    mDocOriginal = mDocCom.Load(doc.DocsOriginais(0).TipoDocumento,
                                                    doc.DocsOriginais(0).Numero,
                                                    doc.DocsOriginais(0).Serie,
                                                    doc.DocsOriginais(0).Ano, myResult)

                    If myResult.Tipo = Result.EnumResultType.Information Then
                        ' Guarda informação com origem no documento original
                        doc.DocsOriginais(0).Data = mDocOriginal.cab.data

                        ' These lines are read straight from the database and are later passed to
                        ' the entry document's insert.
                        mDocOriginalLines = GcHlpDb.DocGcLinGenericGet(doc.DocsOriginais(0).TipoDocumento,
                                                                           doc.DocsOriginais(0).Numero,
                                                                           doc.DocsOriginais(0).Serie,
                                                                           doc.DocsOriginais(0).Ano)

                        If myResult.Tipo = Result.EnumResultType.Information Then
                            ' Validation also builds mDtcomp and the unit prices. Its result
                            ' replaces doc.Res, so one call reports every location, composition
                            ' and stock problem at once.
                            myResult = CustFile_ValidaLinhas(doc)
                            doc.Res.Tipo = myResult.Tipo
                            doc.Res.Mensagem = myResult.Mensagem
                        End If

                    Else
                        ' A failed load skips validation, so mDtcomp keeps whatever an earlier
                        ' document left in it.
                        doc.Res.Tipo = Result.EnumResultType.Erro
                        doc.Res.Mensagem = myResult.Mensagem
                    End If

                    ' These are read whether or not the load succeeded.
                    mDocOriginalCpLiv = GcHlpDb.DocGcCabCpLivresGet(doc.DocsOriginais(0).TipoDocumento,
                                                                    doc.DocsOriginais(0).Numero,
                                                                    doc.DocsOriginais(0).Serie,
                                                                    doc.DocsOriginais(0).Ano)


                Else
                    ' Without a key, nothing is loaded and mDocCom is not created.
                    doc.Res.Tipo = Result.EnumResultType.Erro
                    doc.Res.Mensagem = "Não existe documento original definido."
                End If
            End If

        Catch ex As Exception
            ' Exceptions are reported through doc.Res rather than thrown.
            doc.Res.Tipo = Result.EnumResultType.Erro
            doc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                doc.Res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try
    End Sub

    Public Sub DocumentoImportar(velvovoDoc As IsiDocComercial) Implements IDataProvider.DocumentoImportar
        Dim cRet As Result = New Result()
        Dim docEquivCab As IsiDocComKeyPar = Nothing
        Dim sErros As String
        Dim velvovoLin As IsiDocComLine
        Dim dt As DataTable
        Dim docCriado As IsiDocComKey


        ' CREATE Documentos
        '=====================
        ' 1.  Saída de Consumo

        Try
            ' A new consumption document is built on every import; cancel later reads its number
            ' from here.
            mCinDoc = New IsiDocComercial

            ' A definition without exactly five fields throws, and the Catch below reports it as a
            ' consumption failure.
            docEquivCab = CustFile_DocACriar(mExtraParam04)

            With mCinDoc.Header
                ' "S" is the movement direction. The sector doubles as the third party, and the
                ' three dates are today's in dd-MM-yyyy. Price type 6, euro and IVAIncluido 0 are
                ' fixed.
                .TipoMovimento = "S"
                .Terceiro = docEquivCab.Destino.Sector
                .TipoDocumento = docEquivCab.Destino.TipoDocumento
                .Serie = docEquivCab.Destino.Serie
                .Sector = docEquivCab.Destino.Sector
                .Data = Format(Now, "dd-MM-yyyy")
                .TipoPreco = 6
                .Moeda = "EUR"
                .IVAIncluido = 0
                .DataCarga = Format(Now, "dd-MM-yyyy")
                .DataDescarga = Format(Now, "dd-MM-yyyy")
                .Origem = BaseXGCOApi.NextOrigemDocumento.NaoDefinida
            End With

            sErros = String.Empty

            ' One line per summed component, taken from warehouse mExtraParam02, where the stock
            ' was checked. LinhaDeContagem is -1 because the line comes from no file line.
            For Each dr As DataRow In mDtcomp.Rows
                velvovoLin = New IsiDocComLine
                velvovoLin.Artigo = dr.Item("Comp")
                velvovoLin.NossoLote = ""
                velvovoLin.VossoLote = ""
                velvovoLin.CaltaVoRolo = ""
                velvovoLin.CaltaVoLocal = ""
                velvovoLin.Quantidade = dr.Item("Quant")
                velvovoLin.QuantidadeOriginal = dr.Item("Quant")
                velvovoLin.LinhaDeContagem = -1
                velvovoLin.Armazem = mExtraParam02
                velvovoLin.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                velvovoLin.UseDefaultDesconto = True
                velvovoLin.UseDefaultDescricao = True
                velvovoLin.UseDefaultPrecoUnitario = True
                velvovoLin.UseDefaultTaxaIva = True
                velvovoLin.UseDefaultUnidade = True

                ' For lot-tracked components, the first row that ArtigoLoteMaisAntigo returns for
                ' the quantity supplies both lot codes. When it returns no row, an error is
                ' recorded and the line is not added.
                If GcHlpDb.ArtigoTemLotes(velvovoLin.Artigo) Then
                    dt = GcHlpDb.ArtigoLoteMaisAntigo(velvovoLin.Artigo, velvovoLin.Armazem, velvovoLin.Quantidade)
                    If dt.Rows.Count > 0 Then
                        velvovoLin.NossoLote = dt.Rows(0).Item("CODLOTE")
                        velvovoLin.VossoLote = dt.Rows(0).Item("VOSSLOTE")
                    Else
                        cRet.Tipo = Result.EnumResultType.Erro
                        sErros &= "Não existe quantidade <" & velvovoLin.Quantidade & "> para satisfazer lote do artigo <" & velvovoLin.Artigo & "> no Armazem <" & velvovoLin.Armazem & "> ." & vbCrLf
                    End If
                End If

                ' The loop stops at the first failing component, so the message names only that
                ' one and later components go unchecked.
                If cRet.Tipo <> Result.EnumResultType.Information Then
                    Exit For
                End If

                mCinDoc.Lines.Add(velvovoLin)
            Next

            ' Any recorded error means no document is inserted at all.
            If sErros <> String.Empty Then
                cRet.Mensagem = sErros
            Else
                ' Criação do documento com um API XGCO
                cRet = mDocCom.InsertFromIsiDoc(mCinDoc, Nothing)


                ' Anota key do documento para posterior eliminação
                If cRet.Tipo = Result.EnumResultType.Information Then
                    ' The key is read from the header after the insert and appended to DocsCriados
                    ' alongside the original.
                    docCriado = New IsiDocComKey
                    docCriado.Ano = mCinDoc.Header.Ano
                    docCriado.Data = mCinDoc.Header.Data
                    docCriado.DirecaoMovimento = mCinDoc.Header.TipoMovimento
                    docCriado.Numero = mCinDoc.Header.NossoNoDocumento
                    docCriado.TipoDocumento = mCinDoc.Header.TipoDocumento
                    docCriado.Serie = mCinDoc.Header.Serie
                    docCriado.Sector = mCinDoc.Header.Sector
                    velvovoDoc.DocsCriados.Add(docCriado)
                End If
            End If


        Catch ex As Exception
            ' The prefix tells consumption failures apart from entry failures in the returned
            ' message.
            cRet.Tipo = Result.EnumResultType.Erro
            cRet.Mensagem = "DTCaltavoEncProducao::DocumentoImportar Saída de Consumo Erro: " & ex.Message
            If Not IsNothing(ex.InnerException) Then
                cRet.Mensagem &= vbCrLf & ex.InnerException.Message
            End If
        End Try


        ' 2.  Entrada Produto Acabado
        If cRet.Tipo = Result.EnumResultType.Information Then
            ' The finished-goods entry is created only if consumption succeeded. It reuses
            ' velvovoDoc itself and overwrites its header, so the number assigned here is the one
            ' used by DocumentoPosProcessar and DocumentoCancelarProcessamento. If this step
            ' fails, the consumption document already exists and stays until cancellation.
            Try
                ' The entry definition comes from mExtraParam03, in the same five-field format.
                docEquivCab = CustFile_DocACriar(mExtraParam03)

                With velvovoDoc.Header
                    ' "E" marks an entry. Price type 4 is fixed, and the other header values
                    ' follow the consumption document.
                    .TipoMovimento = "E"
                    .Terceiro = docEquivCab.Destino.Sector
                    .TipoDocumento = docEquivCab.Destino.TipoDocumento
                    .Serie = docEquivCab.Destino.Serie
                    .Sector = docEquivCab.Destino.Sector
                    .Data = Format(Now, "dd-MM-yyyy")
                    .TipoPreco = 4
                    .Moeda = "EUR"
                    .IVAIncluido = 0
                    .DataCarga = Format(Now, "dd-MM-yyyy")
                    .DataDescarga = Format(Now, "dd-MM-yyyy")
                    .Origem = BaseXGCOApi.NextOrigemDocumento.NaoDefinida
                End With

                ' Criação das linhas novas de preco
                For Each velvovoLin In velvovoDoc.Lines
                    ' Counted lines go into warehouse mExtraParam01. With UseDefaultPrecoUnitario
                    ' off, the PrecoUnitario set by CustFile_ValidaLinhas is kept. That price is
                    ' the sum of QUANTIDA times CUSTOTEO over the components.
                    velvovoLin.TipoDeLinha = IsiDocComLine.TipoDeLinhas.Artigo
                    velvovoLin.Armazem = mExtraParam01
                    velvovoLin.UseDefaultDesconto = True
                    velvovoLin.UseDefaultDescricao = True
                    velvovoLin.UseDefaultPrecoUnitario = False
                    velvovoLin.UseDefaultTaxaIva = True
                    velvovoLin.UseDefaultUnidade = True
                Next

                ' Criação do documento com um API XGCO
                cRet = mDocCom.InsertFromIsiDoc(velvovoDoc, mDocOriginalLines)

            Catch ex As Exception
                ' When this step fails, only the consumption document exists, and cancel finds it
                ' through mCinDoc.
                cRet.Tipo = Result.EnumResultType.Erro
                cRet.Mensagem = "DTCaltavoEncProducao::DocumentoImportar Erro: " & ex.Message
                If Not IsNothing(ex.InnerException) Then
                    cRet.Mensagem &= vbCrLf & ex.InnerException.Message
                End If
            End Try
        End If


        ' Retorno dos detalhes do processamento
        velvovoDoc.Res.Tipo = cRet.Tipo
        ' Res reflects the last step that ran. If consumption failed, the entry step was skipped
        ' and the message is the consumption error.
        velvovoDoc.Res.Mensagem = cRet.Mensagem
    End Sub


    Public Sub DocumentoPosProcessar(velvovoDoc As IsiDocComercial) Implements IDataProvider.DocumentoPosProcessar
        Dim cRet As Result = New Result()
        Dim dt As DataTable = Nothing
        Dim dr As DataRow = Nothing
        Dim drw() As DataRow
        Dim QntOri As Double
        Dim tot As Double


        ' Alteração de Documento
        Try
            ' Carrega as linhas do Documento original
            '=======================
            dt = GcHlpDb.DocGcLinGenericGet(velvovoDoc.DocsOriginais(0).TipoDocumento,
                                            velvovoDoc.DocsOriginais(0).Numero,
                                            velvovoDoc.DocsOriginais(0).Serie,
                                            velvovoDoc.DocsOriginais(0).Ano)

            ' The lines are reread instead of using mDocOriginalLines, so the quantities reflect
            ' what the original holds now.
            If Not IsNothing(dt) Then

                For Each velvovoLin In velvovoDoc.Lines
                    ' Each counted quantity is drawn from the original's lines for the same
                    ' article, in the order they are returned. For rows of 5 and 8 and a count of
                    ' 10, the first row drops to 0 leaving 5, then the second drops to 3.
                    QntOri = velvovoLin.QuantidadeOriginal

                    drw = dt.Select("ARTIGO='" & velvovoLin.Artigo & "' ")

                    For Each dr In drw
                        If QntOri <= 0 Then
                            Exit For
                        End If

                        ' Rows already at 0 or below are passed over.
                        If dr("QUANT") > 0 Then
                            If dr("QUANT") < QntOri Then
                                QntOri -= dr("QUANT")
                                dr("QUANT") = 0
                            ElseIf dr("QUANT") = QntOri Then
                                QntOri = 0
                                dr("QUANT") = 0
                            ElseIf dr("QUANT") > QntOri Then
                                dr("QUANT") -= QntOri
                                QntOri = 0
                            End If
                        End If
                    Next

                    If QntOri > 0 Then
                        ' Não existe quantidade para satisfazer os artigos existentes no documento que falta converter.
                        ' What the original lines held for the article is what the loop above took.
                        tot = velvovoLin.QuantidadeOriginal - QntOri
                        ' With rows of 5 and 3 and a count of 10, both rows go to 0, 2 remains and
                        ' tot is 8, so the message says 10 exceeds 8. Each short article
                        ' overwrites the message, so only the last one is reported.
                        cRet.Tipo = Result.EnumResultType.Erro
                        cRet.Mensagem = String.Format(errNoQntSuficiente, velvovoLin.QuantidadeOriginal, velvovoLin.Artigo, tot, velvovoDoc.DocsOriginais(0).TipoDocumento, velvovoDoc.DocsOriginais(0).Numero, velvovoDoc.DocsOriginais(0).Serie, velvovoDoc.DocsOriginais(0).Ano)
                    End If
                Next

                If cRet.Tipo = Result.EnumResultType.Information Then
                    ' Nothing is written when any article is short, although dt was changed in
                    ' memory. ModifiedOriginal selects the edited rows, and dr("QUANT") reads
                    ' their current value, so the reduced quantities are the ones stored.
                    drw = dt.Select("", "", DataViewRowState.ModifiedOriginal)

                    For Each dr In drw
                        GcHlpDb.DocGcLinQuantUpd(CStr(dr("TPDOCUM")), dr("NNUMDOC"), CInt(dr("SERIE")), CInt(dr("ANO")), CInt(dr("NUMLINHA")), CDbl(dr("QUANT")))
                    Next
                    ' After this, the edits count as saved, and the flag tells cancel that the
                    ' database now holds reduced quantities.
                    dt.AcceptChanges()
                    mAlterouLinhasOriginal = True
                End If
            End If

            If mAlterouLinhasOriginal Then

                Dim converte As Boolean = True

                ' The original is complete only when every one of its lines is at 0 or below; one
                ' positive line keeps it open.
                For Each dr In dt.Rows
                    If (dr("QUANT") > 0) Then
                        converte = False
                        Exit For
                    End If
                Next

                If converte Then
                    ' -1 is written as the converted mark. Cancel sets it back to 0.
                    GcHlpDb.DocGcCabConvertidoUpd(velvovoDoc.DocsOriginais(0).TipoDocumento,
                                              velvovoDoc.DocsOriginais(0).Numero,
                                              velvovoDoc.DocsOriginais(0).Serie,
                                              velvovoDoc.DocsOriginais(0).Ano,
                                              -1)
                End If
            End If


            ' liberta o documento original do GCO
            If Not IsNothing(mDocOriginal) Then
                ' The original is released whether or not quantities were taken.
                mDocCom.Release(mDocOriginal)
            End If

            'Cria movimento de património
            If cRet.Tipo = Result.EnumResultType.Information Then
                ' For each counted line, the local stock is updated and a movement row is
                ' inserted. The row carries the lot, local and roll read from the file, plus the
                ' entry document's number and NumeroDaLinhaIns.
                For Each velvovoLin In velvovoDoc.Lines
                    Call GcHlpDb.CaltaVoLocalExistQuantUpd(velvovoLin.Artigo, velvovoLin.NossoLote, velvovoLin.VossoLote, velvovoLin.CaltaVoLocal, velvovoLin.CaltaVoRolo, velvovoLin.Armazem, velvovoLin.QuantidadeOriginal)
                    Call GcHlpDb.CaltaVoLocalMovimIns(velvovoDoc.Header.TipoDocumento, velvovoDoc.Header.NossoNoDocumento, velvovoDoc.Header.Serie, velvovoDoc.Header.Ano, velvovoLin.NumeroDaLinhaIns, velvovoLin.Artigo, velvovoLin.NossoLote, velvovoLin.VossoLote, velvovoLin.CaltaVoLocal, velvovoLin.CaltaVoRolo, velvovoLin.QuantidadeOriginal)
                Next
            Else
                ' On a shortage, no local movements are written and the shortage message becomes
                ' the document's result.
                velvovoDoc.Res.Tipo = cRet.Tipo
                velvovoDoc.Res.Mensagem = cRet.Mensagem
            End If

        Catch ex As Exception
            ' An exception can come after quantities were written, in which case the flag is
            ' already set and cancel will restore them.
            velvovoDoc.Res.Tipo = Result.EnumResultType.Erro
            velvovoDoc.Res.Mensagem = ex.Message
            If Not IsNothing(ex.InnerException) Then
                velvovoDoc.Res.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Undoes an import. It deletes the entry document, then the consumption document, gives the
    ''' original's lines back what post-processing took and resets the converted mark, releases the
    ''' original and renames the file back from "_PROC" so the next listing finds it again.
    ''' </summary>
    Public Function DocumentoCancelarProcessamento(velvovoDoc As IsiDocComercial) As Result Implements IDataProvider.DocumentoCancelarProcessamento
        Dim myResult As Result = New Result()
        Dim myRow As DataRow = Nothing
        Dim tmp() As String

        Try
            ' Apaga NDG criada
            If velvovoDoc.Header.NossoNoDocumento <> Nothing Then
                With velvovoDoc.Header
                    ' The entry document is deleted only once its header carries a document
                    ' number.
                    myResult = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                End With
            End If

            ' Apaga NDGAnterior criada
            If Not IsNothing(mCinDoc) Then
                ' mCinDoc is Nothing when import never ran for this document, because
                ' DocumentoEmProcessamento cleared it.
                If mCinDoc.Header.NossoNoDocumento <> Nothing Then
                    With mCinDoc.Header
                        ' A failed delete of the entry document above stays the result.
                        Dim cinResult As Result = mDocCom.Delete(.TipoDocumento, .NossoNoDocumento, .Serie, .Ano)
                        If myResult.Tipo = Result.EnumResultType.Information Then myResult = cinResult
                    End With
                End If
            End If

            If mAlterouLinhasOriginal Then
                ' The quantities that DocumentoPosProcessar took from the original's lines go back,
                ' each line up to its QTDORIG.
                Dim dt As DataTable = GcHlpDb.DocGcLinGenericGet(velvovoDoc.DocsOriginais(0).TipoDocumento, velvovoDoc.DocsOriginais(0).Numero, velvovoDoc.DocsOriginais(0).Serie, velvovoDoc.DocsOriginais(0).Ano)
                ' Each counted quantity is given back row by row, never beyond a row's QTDORIG.
                ' With rows QTDORIG 5/QUANT 0 and QTDORIG 8/QUANT 3 and a count of 10, the first
                ' row gets 5 and the second gets 5, reaching 8.
                For Each velvovoLin As IsiDocComLine In velvovoDoc.Lines
                    Dim QntOri As Double = velvovoLin.QuantidadeOriginal
                    For Each dr As DataRow In dt.Select("ARTIGO='" & velvovoLin.Artigo & "' ")
                        ' Rows already at QTDORIG give nothing back, and the remainder moves on to
                        ' the next row for the article.
                        Dim devolve As Double = Math.Min(QntOri, dr("QTDORIG") - dr("QUANT"))
                        If devolve > 0 Then
                            dr("QUANT") += devolve
                            QntOri -= devolve
                            GcHlpDb.DocGcLinQuantUpd(CStr(dr("TPDOCUM")), dr("NNUMDOC"), CInt(dr("SERIE")), CInt(dr("ANO")), CInt(dr("NUMLINHA")), CDbl(dr("QUANT")))
                        End If
                    Next
                Next
                ' The converted mark goes back to 0 whatever post-processing set.
                GcHlpDb.DocGcCabConvertidoUpd(velvovoDoc.DocsOriginais(0).TipoDocumento,
                                                  velvovoDoc.DocsOriginais(0).Numero,
                                                  velvovoDoc.DocsOriginais(0).Serie,
                                                  velvovoDoc.DocsOriginais(0).Ano,
                                                  0)
            End If

            ' The handle is released here too, so cancel works when post-processing never ran.
            If Not IsNothing(mDocOriginal) Then
                mDocCom.Release(mDocOriginal)
            End If

            ' restabele estado do ficheiro
            myRow = DocToImportFindById(velvovoDoc.Header.ExternalId)
            If Not IsNothing(myRow) Then
                tmp = Split(CStr(myRow("FileName")), IO.Path.DirectorySeparatorChar, -1)
                ' "x.txt_PROC" gets back the name "x.txt", which ends in TXT and is listed again.
                My.Computer.FileSystem.RenameFile(myRow("FileName") & "_PROC", tmp(UBound(tmp)))
            Else
                ' An unknown id overrides any earlier delete result with this error.
                myResult.Tipo = Result.EnumResultType.Erro
                myResult.Mensagem = String.Format(errDocIdInvalido, velvovoDoc.Header.ExternalId)
            End If


        Catch ex As Exception
            myResult.Tipo = Result.EnumResultType.Erro
            myResult.Mensagem = ex.Message

            If Not IsNothing(ex.InnerException) Then
                myResult.Mensagem &= vbCrLf & ex.InnerException.Message
            End If
        End Try

        Return myResult
    End Function

    Public Function ConnectionsOpen() As Result Implements IDataProvider.ConnectionsOpen
        ' These shared fields must be set first, because the logger's connection string is built
        ' from them.
        GcHlpDb.mDbServer = mBDServer
        GcHlpDb.mDbDataBase = mBDDataBase
        GcHlpDb.mDbUserId = mBDUser
        GcHlpDb.mDbPassword = mBDPassword

        mSysLog = New Logger(GcHlpDb.DbSysBuildConnectionString, "Caltavo Enc. Produção", "Sistema")

        ' The result of the API session start is returned as the connection result.
        Return ApiInicializar()
    End Function

    Public Function ConnectionsClose() As Result Implements IDataProvider.ConnectionsClose
        ' Always reports Information; it relies on ConnectionsOpen having created the API.
        Return ApiFinalizar()
    End Function

    Public Sub SysLog(texto As String, tipo As Logger.LogEntryType) Implements IDataProvider.SysLog
        ' The message goes to the system log created by ConnectionsOpen.
        mSysLog.WriteEntry(texto, tipo, True)
    End Sub


#Region "Funções Auxiliares"
    Private Function BuildDocumentsList() As DataTable
        ' Only ID and FileName are filled by the listing. Lookups use "Id" and "Filename", which
        ' DataTable resolves regardless of case.
        Dim dt As New DataTable
        ' Campos de controle
        dt.Columns.Add("ID", GetType(String))
        dt.Columns.Add("FileName", GetType(String))
        dt.Columns.Add("Terminal", GetType(String))
        dt.Columns.Add("DataSync", GetType(String))
        dt.Columns.Add("Terceiro", GetType(String))
        dt.Columns.Add("TerceiroNome", GetType(String))
        dt.Columns.Add("DocOrTipo", GetType(String))
        dt.Columns.Add("DocOrSerie", GetType(String))
        dt.Columns.Add("DocOrNumero", GetType(String))
        dt.Columns.Add("DocOrAno", GetType(String))
        dt.Columns.Add("Estado", GetType(Integer))
        Return dt

    End Function

    Private Function CustFile_GetDocOriginal(sFilename As String) As IsiDocComKey
        Dim cReg As New IsiDocComKey
        Dim sTemp As String
        Dim tmp() As String

        Try
            ' Fixed positions in the bare file name: the first character is skipped, then 3
            ' characters give the type, 2 the series, 6 the number and 4 the year. For example,
            ' "xABC07000042" followed by four digits gives type ABC, series 7, number 42.
            tmp = sFilename.Split(IO.Path.DirectorySeparatorChar)
            sTemp = tmp(UBound(tmp))
            cReg.TipoDocumento = sTemp.Substring(1, 3).ToUpper
            cReg.Serie = CInt(sTemp.Substring(4, 2))
            cReg.Numero = CInt(sTemp.Substring(6, 6))
            cReg.Ano = CInt(sTemp.Substring(12, 4))
            ' Type "EMP" gives direction "T"; every other type gives "P".
            cReg.DirecaoMovimento = IIf(cReg.TipoDocumento = "EMP", "T", "P")

        Catch ex As Exception
            ' Names that are too short make Substring throw, and non-digits make CInt throw; both
            ' end here as Erro.
            cReg.Tipo = Result.EnumResultType.Erro
            cReg.Mensagem = ex.Message

            If Not IsNothing(ex.InnerException) Then
                cReg.Mensagem &= vbCrLf & ex.InnerException.Message
            End If

        End Try

        Return cReg
    End Function


    Public Function CustFile_GetLines(sFileName As String, Lns As List(Of IsiDocComLine)) As Result
        Dim cRes As New Result(Result.EnumResultType.Information)
        Dim cReg As IsiDocComLine = Nothing
        Dim dtArt As DataTable = Nothing

        Try
            ' The file is read under its "_PROC" name, so DocumentoEmProcessamento must have
            ' renamed it first.
            Dim sFile As New System.IO.StreamReader(sFileName & "_PROC")
            Dim sTemp As String = sFile.ReadToEnd
            sFile.Close()
            sFile.Dispose()
            ' Lines are split on LF and any CR is stripped per line, so both LF and CRLF files are
            ' read.
            Dim sLns As String() = sTemp.Split(vbLf)
            Dim val As String()
            Dim idxRec As Integer = 0

            For Each sLn As String In sLns
                idxRec += 1
                ' The first line is the header and is never parsed.
                If idxRec = 1 Then
                    Continue For
                End If

                If sLn.Length = 0 Then
                    Continue For
                End If

                ' The fields are barcode, our lot, your lot, roll, local and quantity, separated
                ' by "|".
                val = sLn.Replace(vbCr, "").Split("|"c)

                ' A primeira coluna deve conter o código de barras para pesquisa do artigo
                dtArt = GcHlpDb.ArtigosByCodBarrasActivo(val(0))
                ' The first active article found for the barcode is used.
                If dtArt.Rows.Count > 0 Then
                    cReg = New IsiDocComLine
                    cReg.Artigo = dtArt.Rows(0).Item(0)
                    cReg.NossoLote = val(1)
                    cReg.VossoLote = val(2)
                    cReg.CaltaVoRolo = val(3)
                    cReg.CaltaVoLocal = val(4)
                    ' CDbl reads the value using the current culture's decimal separator.
                    ' QuantidadeOriginal keeps the counted value, and post-processing and cancel
                    ' work from it.
                    cReg.Quantidade = CDbl(val(5))
                    cReg.QuantidadeOriginal = CDbl(val(5))
                    cReg.LinhaDeContagem = idxRec
                    Lns.Add(cReg)
                Else
                    cRes.Tipo = Result.EnumResultType.Erro
                    ' Each unmatched barcode adds its own message on a new line, and scanning goes
                    ' on with the next line.
                    cRes.Mensagem &= IIf(cRes.Mensagem.Length = 0,
                                        String.Format(errCodBarrasSemArtigo, val(0), idxRec),
                                        vbCrLf & String.Format(errCodBarrasSemArtigo, val(0), idxRec))
                End If
            Next

        Catch ex As Exception
            ' A line with fewer than six fields aborts the read; lines added before it stay in
            ' Lns.
            cRes.Tipo = Result.EnumResultType.Erro
            cRes.Mensagem = ex.Message

            If Not IsNothing(ex.InnerException) Then
                cRes.Mensagem &= vbCrLf & ex.InnerException.Message
            End If
        End Try

        Return cRes
    End Function

    Private Function CustFile_ValidaLinhas(docimp As IsiDocComercial) As Result
        Dim myret As New Result(Result.EnumResultType.Information)

        Dim dtlocal As DataTable = Nothing
        Dim tmp() As DataRow
        Dim dtLinOr As New DataTable

        Try
            ' Rebuilt on each call, so it holds only this document's needs.
            mDtcomp = New DataTable
            mDtcomp.Columns.Add("Comp", GetType(String))
            mDtcomp.Columns.Add("Quant", GetType(Double))

            ' All locations are loaded once and searched per line.
            dtlocal = GcHlpDb.CaltavoLocalizacoesGet("", "")

            For Each velvovo In docimp.Lines
                ' Valida se o campo local existe
                tmp = dtlocal.Select("LOCAL='" & velvovo.CaltaVoLocal & "' ")
                If tmp.Count = 0 Then
                    myret.Tipo = Result.EnumResultType.Erro
                    myret.Mensagem &= IIf(myret.Mensagem.Length = 0,
                                            String.Format(errLocalNaoExiste, velvovo.CaltaVoLocal, velvovo.LinhaDeContagem),
                                            vbCrLf & String.Format(errLocalNaoExiste, velvovo.CaltaVoLocal, velvovo.LinhaDeContagem))
                End If

                ' Valida se o artigo é composto
                If Not GcHlpDb.ArtigoTemComposicao(velvovo.Artigo) Then
                    ' A non-composite article is reported here, yet its components are still
                    ' looked up below.
                    myret.Tipo = Result.EnumResultType.Erro
                    myret.Mensagem &= IIf(myret.Mensagem.Length = 0,
                                            String.Format(errNaoComposto, velvovo.Artigo, velvovo.LinhaDeContagem),
                                            vbCrLf & String.Format(errNaoComposto, velvovo.Artigo, velvovo.LinhaDeContagem))
                End If

                ' Obtem os componentes e aglutina as quantidades necessárias
                velvovo.PrecoUnitario = 0

                ' Pega todos componentes de um produto e aglutina-os em dtcomp
                dtLinOr = GcHlpDb.ArtigoComponentes(velvovo.Artigo)

                ' Needs add up by FACTOR over all lines. Take 10 of A with X at QUANTIDA 2 and Y
                ' at 0.5, then 4 of B with X at 1: X needs 24 and Y needs 5. If X costs 3 and Y
                ' costs 4, A's price is 2×3+0.5×4=8 per unit.
                For Each lin As DataRow In dtLinOr.Rows

                    ' soma o custo teorico para constituir o novo preço para o local
                    velvovo.PrecoUnitario += lin("QUANTIDA") * lin("CUSTOTEO")

                    ' Soma as quantidades
                    tmp = mDtcomp.Select("Comp='" & lin("FACTOR") & "' ")
                    If tmp.Count = 0 Then
                        mDtcomp.Rows.Add(lin("FACTOR"), lin("QUANTIDA") * velvovo.Quantidade)
                    Else
                        tmp(0)("Quant") = tmp(0)("Quant") + (lin("QUANTIDA") * velvovo.Quantidade)
                    End If
                Next
            Next

            ' Stock is checked on the summed totals in warehouse mExtraParam02, so lines sharing a
            ' component are checked together. Every short component is listed.
            For Each dr As DataRow In mDtcomp.Rows
                If Not GcHlpDb.ArtigoTemExistenciaSuficiente(dr("Comp"), dr("Quant"), mExtraParam02) Then
                    myret.Tipo = Result.EnumResultType.Erro
                    myret.Mensagem &= IIf(myret.Mensagem.Length = 0,
                                           String.Format(errNoStockComp, dr("Comp"), dr("Quant"), mExtraParam02),
                                           vbCrLf & String.Format(errNoStockComp, dr("Comp"), dr("Quant"), mExtraParam02))
                End If
            Next

        Catch ex As Exception
            myret.Tipo = Result.EnumResultType.Erro
            myret.Mensagem = ex.Message

            If Not IsNothing(ex.InnerException) Then
                myret.Mensagem &= vbCrLf & ex.InnerException.Message
            End If
        End Try

        Return myret
    End Function

    Private Function CustFile_DocACriar(param As String) As IsiDocComKeyPar
        Dim dc As IsiDocComKeyPar = Nothing
        ' For example, "DEF,2,S2,S,N" gives type DEF, series 2, sector S2, with Finaliza set and
        ' Imprime left at its default. An empty series becomes 0.
        Dim cabdc() As String = param.Split(",")

        ' The count must be exactly five even when the last flags are unused; otherwise this
        ' throws to the caller.
        If cabdc.Length <> 5 Then
            Throw New Exception("Documento destino para Saída de Consumo, está mal definido.")
        End If

        dc = New IsiDocComKeyPar
        dc.Destino.TipoDocumento = cabdc(0).Trim
        dc.Destino.Serie = IIf(cabdc(1).Trim = "", 0, cabdc(1).Trim)
        dc.Destino.Sector = cabdc(2).Trim
        If cabdc(3).Trim.ToUpper = "S" Then dc.Destino.Finaliza = True
        If cabdc(4).Trim.ToUpper = "S" Then dc.Destino.Imprime = True

        Return dc
    End Function

    Private Function CustFile_Equivalencia(velvovoDoc As IsiDocComercial) As IsiDocComKeyPar
        Dim myCab As IsiDocComKeyPar = Nothing
        Dim tpDoc As String = String.Empty
        Dim serieDoc As Integer = 0
        Dim sectDoc As String = String.Empty
        Dim direcDoc As String = String.Empty

        ' With no original key, the result is Nothing.
        If velvovoDoc.DocsOriginais.Count > 0 Then
            tpDoc = velvovoDoc.DocsOriginais(0).TipoDocumento.ToUpper
            serieDoc = velvovoDoc.DocsOriginais(0).Serie
            sectDoc = velvovoDoc.DocsOriginais(0).Sector.ToUpper
            direcDoc = velvovoDoc.DocsOriginais(0).DirecaoMovimento.ToUpper

            ' pesquisa documento de equivalencia
            myCab = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = tpDoc _
                                                  AndAlso x.Origem.Serie = serieDoc _
                                                  AndAlso x.Origem.Sector = sectDoc _
                                                  AndAlso x.Origem.DirecaoMovimento = direcDoc)

            ' Se não houver com a serie tenta sem 
            If IsNothing(myCab) Then
                ' When no entry matches the exact series, an entry defined with series 0 is
                ' accepted for any series. When neither matches, the result is Nothing.
                myCab = mDocsEquival.Find(Function(x) x.Origem.TipoDocumento = tpDoc _
                                                      AndAlso x.Origem.Serie = 0 _
                                                      AndAlso x.Origem.Sector = sectDoc _
                                                      AndAlso x.Origem.DirecaoMovimento = direcDoc)
            End If
        End If

        Return myCab

    End Function


    Private Function DocToImportFindById(id As String) As DataRow
        Dim dr As DataRow = Nothing
        Dim sWhere As String
        sWhere = "Id ='" & id & "'"
        Dim myRows() As DataRow

        ' The first matching row is returned, or Nothing when the id is not in the current list.
        myRows = mDocToImport.Select(sWhere)
        For i As Integer = 0 To myRows.GetUpperBound(0)
            dr = myRows(i)
            Exit For
        Next

        Return dr
    End Function

#End Region

#Region "XGCO - API"
    Private Function ApiInicializar() As Result
        ' An existing session object is reused and initialised again with the current settings.
        If IsNothing(mApiXGCO) Then
            mApiXGCO = New BaseXGCOApi()
        End If

        Return mApiXGCO.Inicializar(mXGCOPercWin,
                                     mXGCOPercLog,
                                     mXGCOEmpresa,
                                     mXGCOLogin,
                                     mXGCOPassword,
                                     mXGCOLoginAlt,
                                     mXGCOPasswordAlt)
    End Function

    Private Function ApiFinalizar() As Result
        Dim cRes As New Result(Result.EnumResultType.Information)
        ' The returned result is Information regardless of what Terminar does.
        mApiXGCO.Terminar()
        Return cRes
    End Function
#End Region

End Class
